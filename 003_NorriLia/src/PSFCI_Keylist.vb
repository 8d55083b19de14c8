' Represents one row of the M_KEYLIST table as a data item with three fields, loaded on demand by
' LoadData using the predicate built by SetKeyFromData. Two child lists, one of keylist keys and
' one of keylist folders, are built lazily by Keys and Folders and handed to the base class
' through AssocList. Both are filtered on this item's KEYLIST value. The children count towards
' IsModified, are marked deleted with the parent, are released when data is cleared, and are
' written under the parent's XML element. Setting HIERARCHICAL drops the cached folder list, so
' the next Folders call rebuilds it.
Imports MELRETIXNetDal
Imports System.Xml

<System.Runtime.InteropServices.ComVisible(False)> Public Class PSFCI_Keylist
    Inherits MELRETIXDataItemBase
    'This is a Dataitem class for PSFDT_KEYLIST Data
#Region "Private Declarations"
    'PSFDT_KEYLIST specific declarations
    Private m_Keys As IPSFNetDataList
    Private m_Folders As IPSFNetDataList

    'Base class property declaration
    Friend Const MyType As DataTypes = DataTypes.PSFDT_KEYLIST
    ''' <summary>
    ''' Entries must stay in the same order as FieldIndices, because every lookup indexes this array
    ''' with an enum value. The sixth argument is read in LoadData as the Query stage for that
    ''' field.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition =
    { _
         New DataItemFieldDefinition("KEYLIST", ItemDataTypes.dtString, "", "", "", 0, True, -12, True, False), 'Index 0, KeylistField
         New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, "", "", "", 1, False, 40, True, False), 'Index 1
         New DataItemFieldDefinition("HIERARCHICAL", ItemDataTypes.dtBoolean, "", "", "", 0, True, 0, True, False) 'Index 2
    }

    ''' <summary>
    ''' Each value is the position of its field in MyFieldDefinitions. FieldCount must stay last so
    ''' that it equals the number of fields (3 here), which the shared helpers use as their upper
    ''' bound.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> Public Enum FieldIndices
        ciKeyList        'Index 0
        ciTitle          'Index 1
        ciHierarchical   'Index 2
        FieldCount   'Count of number of fields
    End Enum

    ''' <summary>
    ''' Nothing is loaded for items that are new or unavailable. An item whose key has not been set
    ''' is switched to the new state instead of being queried.
    ''' </summary>
    Protected Overrides Sub LoadData(index As Integer)
        'Basic load
        If (TheCurrentState <> DataStates.PSFDS_NEW) AndAlso (TheCurrentState <> DataStates.PSFDS_UNAVAILABLE) Then
            If KeyHasBeenSet = False Then
                TheCurrentState = DataStates.PSFDS_NEW
                Exit Sub
            End If
            Try
                Dim stage As Integer = MyFieldDefinitions(index).Query
                ' KEYLIST and HIERARCHICAL have Query 0, so asking for them loads stage 1, but
                ' only when the state has not been tested yet. TITLE has Query 1 and always loads
                ' stage 1.
                If stage <= 0 Then
                    If TheStateHasBeenTested Then Exit Sub
                    stage = 1
                End If
                ' Builds a single-row select on M_KEYLIST restricted by TheKey, and leaves
                ' OnLoadData in the base class to run it for the chosen stage.
                Using LoadDataCommand As New MelretixSqlHelper(TheDatabase)
                    LoadDataCommand.AddStatement()
                    LoadDataCommand.NoTableLocks = True
                    LoadDataCommand.AddTable("[M_KEYLIST]")
                    LoadDataCommand.SetLimit(1)
                    LoadDataCommand.AddStatementPredicate(TheKey)
                    OnLoadData(stage, LoadDataCommand)
                End Using
            Catch ex As Exception
                ' Failures are traced and recorded as the error state rather than thrown to the
                ' caller.
                CUtils.TraceException(ex)
                TheCurrentState = DataStates.PSFDS_ERROR
            End Try
        End If
    End Sub


    ''' <summary>
    ''' The key is a SQL predicate on the KEYLIST column, with the value quoted through
    ''' CUtils.QuoteForSQL. It stays empty while the field has no value.
    ''' </summary>
    Protected Overrides Sub SetKeyFromData()
        If FieldHasValue(FieldIndices.ciKeyList) Then
            TheKey = "[KEYLIST]=" + CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciKeyList))
        Else
            TheKey = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Calls Keys and Folders rather than the fields, so both lists are created if they were not
    ''' yet built, and then every entry is marked deleted along with the parent.
    ''' </summary>
    Private Sub PSFCI_Keylist_OnMarkDeleted(Sender As Object, e As System.EventArgs) Handles Me.MarkedAsDeleted
        Keys.MarkAllDeleted()
        Folders.MarkAllDeleted()
    End Sub

    ''' <summary>
    ''' Monitoring is switched off before the lists are freed. Keys and Folders recreate them on
    ''' their next call.
    ''' </summary>
    Private Sub PSFCI_Keylist_OnClearData(Sender As Object, e As System.EventArgs) Handles Me.DataCleared
        MonitorChildPropertyChanged(m_Keys, False)
        MonitorChildPropertyChanged(m_Folders, False)
        FreeObject(m_Keys)
        FreeObject(m_Folders)
    End Sub

    ''' <summary>
    ''' Child lists are checked only if they already exist. A list that was never created is not
    ''' built here and counts as unmodified.
    ''' </summary>
    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get
            If MyBase.IsModified Then Return True
            'Now check if the things which are linked to Keylist are modified
            If m_Keys IsNot Nothing Then If m_Keys.Modified Then Return True
            If m_Folders IsNot Nothing Then If m_Folders.Modified Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Keys and Folders build their list on the first request. Other data types fall through to the
    ''' base class.
    ''' </summary>
    Protected Overrides Function AssocList(typeOfData As DataTypes) As IPSFNetDataList
        Select Case typeOfData
            Case DataTypes.PSFDT_KEYLISTKEY
                Return Keys
            Case DataTypes.PSFDT_KEYLISTFOLDER
                Return Folders
            Case Else
                Return MyBase.AssocList(typeOfData)
        End Select
    End Function

    Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles Me.ValueSet
        'Check if the hierarchical field has changed - if it has we need to recreate folders
        'The way this is done (including the event handler) is so that derived objects can reuse the logic if they just change the index
        Const hierarchicalIndex As Integer = FieldIndices.ciHierarchical
        Select Case e.FieldIndex
            ' Only a change to HIERARCHICAL frees the folder list. Any other field leaves both
            ' lists as they are.
            Case hierarchicalIndex
                FreeObject(m_Folders)
            Case Else
                Return 'Do nothing
        End Select
    End Sub

    ''' <summary>
    ''' Goes through AssocList, so the lists are created if needed. Keys are appended before
    ''' folders, and each list must implement IPSFSerialiseXml for the casts to succeed.
    ''' </summary>
    Protected Overrides Sub GetChildXmlData(xmlParent As Xml.XmlElement, forTemplate As Boolean)
        CUtils.AddInXml(xmlParent, DirectCast(AssocList(DataTypes.PSFDT_KEYLISTKEY), IPSFSerialiseXml).XmlData(forTemplate))
        CUtils.AddInXml(xmlParent, DirectCast(AssocList(DataTypes.PSFDT_KEYLISTFOLDER), IPSFSerialiseXml).XmlData(forTemplate))
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' For an item not yet in the database, the predicate "1=0" matches no rows, so the list starts
    ''' empty. Otherwise KEYLIST is loaded first if missing, and the list is limited to this
    ''' keylist's rows that have no PARENT_NODE_ID. If creation fails the list is traced and freed,
    ''' but the Finally block still registers monitoring. The cached list is returned on later
    ''' calls.
    ''' </summary>
    Private Function Keys() As IPSFNetDataList
        If m_Keys Is Nothing Then
            Try
                m_Keys = NewDataList(GetType(PSFCL_KeylistKeys))
                ' PreCache makes PSFCL_KeylistKeys read TITLE, KEYLISTNUMBER, KEYLISTVALUE and
                ' KEYLISTTEXT together with the key columns.
                m_Keys.PreCache = True
                'Now create the key for the keys
                If Not IsDataExisting Then
                    m_Keys.Key = "1=0"
                Else
                    If Not FieldHasValue(FieldIndices.ciKeyList) Then LoadData(FieldIndices.ciKeyList)
                    m_Keys.Key = String.Format("[KEYLIST]={0} AND [PARENT_NODE_ID] IS NULL", CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciKeyList)))
                End If
            Catch ex As Exception
                CUtils.TraceException(ex)
                FreeObject(m_Keys)
            Finally
                MonitorChildPropertyChanged(m_Keys, True)
            End Try
        End If
        Return m_Keys

    End Function

    ''' <summary>
    ''' Follows the same lazy pattern and predicate as Keys, but uses PSFCL_KeylistFolders. After
    ''' HIERARCHICAL changes, this rebuilds the list because _OnValueSet freed it.
    ''' </summary>
    Private Function Folders() As IPSFNetDataList
        If m_Folders Is Nothing Then
            Try
                m_Folders = NewDataList(GetType(PSFCL_KeylistFolders))
                m_Folders.PreCache = True       'Not really required in the same way as Keys, but makes it easier if the listcontrol is changed to have a grid and tree view.
                'Now create the key for the folders
                If Not IsDataExisting Then
                    m_Folders.Key = "1=0"
                Else
                    If Not FieldHasValue(FieldIndices.ciKeyList) Then LoadData(FieldIndices.ciKeyList)
                    m_Folders.Key = String.Format("[KEYLIST]={0} AND [PARENT_NODE_ID] IS NULL", CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciKeyList)))
                End If
            Catch ex As Exception
                CUtils.TraceException(ex)
                FreeObject(m_Folders)
            Finally
                MonitorChildPropertyChanged(m_Folders, True)

            End Try
        End If
        Return m_Folders

    End Function


#End Region

    ''' <summary>
    ''' Equals 3 for this item.
    ''' </summary>
    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property

    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    Public Shared Function GetFieldName(fieldIndex As Integer) As String
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
            ' Out-of-range indexes, such as -1 or 3, give "??" instead of throwing.
            Return "??"
        Else
            Return MyFieldDefinitions(fieldIndex).Field
        End If
    End Function

    ''' <summary>
    ''' Matching is ordinal and ignores case, so "title" returns 1. An unknown name returns -1.
    ''' </summary>
    Public Shared Function GetFieldIndex(fieldName As String) As Integer
        For i As Integer = 0 To FieldCount - 1 Step 1
            If String.Compare(MyFieldDefinitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then Return i
        Next
        Return -1
    End Function

    Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
            ' Unknown indexes are treated as read-only.
            Return True
        Else
            Return MyFieldDefinitions(fieldIndex).Readonly
        End If
    End Function

    Public Shared Function GetFieldType(fieldIndex As Integer) As ItemDataTypes
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
            ' Unknown indexes report the string type.
            Return ItemDataTypes.dtString
        Else
            Return MyFieldDefinitions(fieldIndex).Type
        End If
    End Function

    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return MyType
        End Get
    End Property
End Class
