' Models keylist folders stored as rows of D_KEYLISTKEY, restricted to FOLDER = 1 and to rows
' whose COMPANY_ID is null or equals the current company. A folder item loads its fields lazily.
' Its child keys and its child folders are two separate lists, both keyed on PARENT_NODE_ID equal
' to this folder's ID, so folders nest. The two child lists are cached, released and marked
' deleted together with the folder. The list reads all five columns of each folder row, ordered by
' TITLE by default, and gives new folders the title "New Folder".
Option Strict On
Option Explicit On

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCI_KeylistFolder
    Inherits MELRETIXDataItemBase

    Friend Const MyType As DataTypes = DataTypes.PSFDT_KEYLISTFOLDER
    ''' <summary>
    ''' The order must match FieldIndices, since the static helpers and LoadData index this array by
    ''' enum value. The five entries match FieldCount = 5.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
      {New DataItemFieldDefinition("ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, , , , 0, True, , True, True), _
       New DataItemFieldDefinition("KEYLIST", MELRETIXDataItemBase.ItemDataTypes.dtString, , , , 0, True, -12, True, True), _
       New DataItemFieldDefinition("COMPANY_ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, , , , 0, True, , True, False), _
       New DataItemFieldDefinition("TITLE", MELRETIXDataItemBase.ItemDataTypes.dtString, , , , 1, False, 40, True, False), _
       New DataItemFieldDefinition("KEYLISTKEY", MELRETIXDataItemBase.ItemDataTypes.dtString, , , , 0, True, -12, True, False)}
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum FieldIndices
        ciId
        ciKeylist
        ciCompanyId
        ciTitle
        ''' <summary>
        ''' ciKey is the index of the KEYLISTKEY entry, not a field named KEY.
        ''' </summary>
        ciKey
        FieldCount
    End Enum

    ''' <summary>
    ''' Follows the same loading rules as other items: new or unavailable items are skipped, an item
    ''' without a key becomes new, and errors set the error state. When no query value applies
    ''' before the state is tested, the value 1 (ciKeylist) is used.
    ''' </summary>
    Protected Overrides Sub LoadData(ByVal index As Integer)
        If TheCurrentState <> DataStates.PSFDS_NEW AndAlso _
           TheCurrentState <> DataStates.PSFDS_UNAVAILABLE Then
            If Not KeyHasBeenSet Then
                TheCurrentState = DataStates.PSFDS_NEW
            Else
                Try
                    Dim fieldPos As Integer = MyFieldDefinitions(index).Query
                    If fieldPos <= 0 Then
                        If TheStateHasBeenTested Then Exit Sub
                        fieldPos = FieldIndices.ciKeylist
                    End If
                    Using sqlHelper As New MelretixSqlHelper(TheDatabase)
                        ' Always load from the keylistkeys table
                        sqlHelper.AddStatement()
                        sqlHelper.NoTableLocks = True
                        sqlHelper.AddTable("[D_KEYLISTKEY]")
                        sqlHelper.SetLimit(1)
                        ' Both predicates restrict the query, so a key naming a row that is not a
                        ' folder, or that belongs to another company, finds nothing.
                        sqlHelper.AddStatementPredicate( _
                            String.Format("[FOLDER]={0} AND ([COMPANY_ID] IS NULL OR [COMPANY_ID]={1})", _
                             sqlHelper.AddParameter(1), _
                             sqlHelper.AddParameter(TheCompanyId)))
                        sqlHelper.AddStatementPredicate(TheKey)
                        OnLoadData(fieldPos, sqlHelper)
                    End Using
                Catch ex As Exception
                    CUtils.TraceException(ex)
                    TheCurrentState = DataStates.PSFDS_ERROR
                End Try
            End If
        End If
    End Sub

    Protected Overrides Sub SetKeyFromData()
        If FieldHasValue(FieldIndices.ciId) Then
            TheKey = "[ID]=" & FieldValueAsString(FieldIndices.ciId)
        Else
            TheKey = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Cached child lists: keys and subfolders under this folder. They stay Nothing until first
    ''' requested.
    ''' </summary>
    Private m_Keys As IPSFNetDataList
    Private m_Folders As IPSFNetDataList
    ''' <summary>
    ''' Both child lists are created and marked, whether or not they were cached beforehand.
    ''' </summary>
    Private Sub PSFCI_KeylistFolder_OnMarkDeleted(ByVal Sender As Object, ByVal e As EventArgs) Handles Me.MarkedAsDeleted
        '' Mark all keys/ folders for deletion
        __GetKeys().MarkAllDeleted()
        __GetFolders().MarkAllDeleted()
    End Sub

    ''' <summary>
    ''' Monitoring is switched off before each list is freed, mirroring the monitoring switched on
    ''' when the list is created.
    ''' </summary>
    Private Sub PSFCI_KeylistFolder_OnClearData(ByVal Sender As Object, ByVal e As EventArgs) Handles Me.DataCleared
        ' Clear all keys and folders
        MonitorChildPropertyChanged(m_Keys, False)
        MonitorChildPropertyChanged(m_Folders, False)
        FreeObject(m_Keys)
        FreeObject(m_Folders)
    End Sub

    ''' <summary>
    ''' Changes in either loaded child list count as changes to the folder. Lists not yet created
    ''' are not checked and not fetched.
    ''' </summary>
    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get
            If MyBase.IsModified Then Return True
            If (m_Keys IsNot Nothing) AndAlso m_Keys.Modified Then Return True
            If (m_Folders IsNot Nothing) AndAlso m_Folders.Modified Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Asking a folder for folders returns its subfolders, not a list of all folders.
    ''' </summary>
    Protected Overrides Function AssocList(ByVal typeOfData As NorriLia.DataTypes) As NorriLia.IPSFNetDataList
        Select Case typeOfData
            Case DataTypes.PSFDT_KEYLISTKEY
                Return __GetKeys()
            Case DataTypes.PSFDT_KEYLISTFOLDER
                Return __GetFolders()
            Case Else
                Return MyBase.AssocList(typeOfData)
        End Select
    End Function
    ''' <summary>
    ''' Keys are written before subfolders, and each subfolder adds its own children in turn.
    ''' </summary>
    Protected Overrides Sub GetChildXmlData(ByVal xmlParent As System.Xml.XmlElement, ByVal forTemplate As Boolean)
        CUtils.AddInXml(xmlParent, CType(AssocList(DataTypes.PSFDT_KEYLISTKEY), Global.NorriLia.IPSFSerialiseXml).XmlData(forTemplate))
        CUtils.AddInXml(xmlParent, CType(AssocList(DataTypes.PSFDT_KEYLISTFOLDER), Global.NorriLia.IPSFSerialiseXml).XmlData(forTemplate))
    End Sub

    ' Get the keylist keys
    Private Function __GetKeys() As IPSFNetDataList
        ' We will cache this
        If m_Keys IsNot Nothing Then
            Return m_Keys
        End If
        ' A folder not yet in the database gets the key "1=0", which matches no rows. For an
        ' existing folder the KEYLIST field is loaded if missing.
        Try
            m_Keys = NewDataList(GetType(PSFCL_KeylistKeys))
            m_Keys.PreCache = True
            If Not IsDataExisting Then
                m_Keys.Key = "1=0"
            Else
                ' We need to get the data lines for this item
                If Not FieldHasValue(FieldIndices.ciKeylist) Then LoadData(FieldIndices.ciKeylist)
                ' The child key uses this folder's ID, e.g. ID 7 gives "[PARENT_NODE_ID]=7".
                m_Keys.Key = "[PARENT_NODE_ID]=" & FieldValueAsString(FieldIndices.ciId)
            End If
        Catch ex As Exception
            CUtils.TraceException(ex)
            ' On failure the cache is released, and monitoring in Finally and the return then see
            ' the released field.
            FreeObject(m_Keys)
        Finally
            MonitorChildPropertyChanged(m_Keys, True)
        End Try
        Return m_Keys
    End Function
    ''' <summary>
    ''' Same scheme as __GetKeys, with the same PARENT_NODE_ID key, so subfolders of folder 7 are
    ''' folder rows whose parent is 7.
    ''' </summary>
    Private Function __GetFolders() As IPSFNetDataList
        ' We will cache this
        If m_Folders IsNot Nothing Then
            Return m_Folders
        End If
        Try
            m_Folders = NewDataList(GetType(PSFCL_KeylistFolders))
            m_Folders.PreCache = True
            If Not IsDataExisting Then
                m_Folders.Key = "1=0"
            Else
                ' We need to get the data lines for this item
                If Not FieldHasValue(FieldIndices.ciKeylist) Then LoadData(FieldIndices.ciKeylist)
                m_Folders.Key = "[PARENT_NODE_ID]=" & FieldValueAsString(FieldIndices.ciId)
            End If
        Catch ex As Exception
            CUtils.TraceException(ex)
            FreeObject(m_Folders)
        Finally
            MonitorChildPropertyChanged(m_Folders, True)
        End Try
        Return m_Folders
    End Function

#Region "Static definition"
    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return CInt(FieldIndices.FieldCount)
        End Get
    End Property
    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property
    ''' <summary>
    ''' Returns "??" for an index outside 0 to FieldCount - 1.
    ''' </summary>
    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        Dim s As String = "??"
        If (fieldIndex >= 0) AndAlso (fieldIndex < FieldCount) Then
            s = MyFieldDefinitions(fieldIndex).Field
        End If
        Return s
    End Function
    ''' <summary>
    ''' Matches the column name ignoring case, e.g. "title" returns 3, and returns -1 when no field
    ''' matches.
    ''' </summary>
    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        For pos As Integer = 0 To (FieldCount - 1)
            If String.Compare(MyFieldDefinitions(pos).Field, _
                    fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return pos
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Indexes out of range are reported as read-only.
    ''' </summary>
    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then Return True
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function
    ''' <summary>
    ''' Indexes out of range are reported as dtString.
    ''' </summary>
    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then Return ItemDataTypes.dtString
        Return MyFieldDefinitions(fieldIndex).Type
    End Function
    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return MyType
        End Get
    End Property
#End Region

End Class
''' <summary>
''' A list of keylist folders built from D_KEYLISTKEY. It is also the type behind each folder's list
''' of subfolders.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCL_KeylistFolders
    Inherits MELRETIXDataListBase

    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_KeylistFolder)
        End Get
    End Property

    ''' <summary>
    ''' The list is emptied and loaded at most once. MaxSize limits the row count only when
    ''' positive, and the list is marked loaded both before reading and after the Try, so a failed
    ''' query still ends the load.
    ''' </summary>
    Protected Overrides Sub LoadData()
        If Not ListHasBeenLoaded Then
            Try
                SetListSizeToZero()
                Using sqlHelper As New MelretixSqlHelper(TheDatabase)
                    sqlHelper.AddStatement()
                    sqlHelper.NoTableLocks = True
                    If MaxSize > 0 Then
                        sqlHelper.SetLimit(MaxSize)
                    End If
                    sqlHelper.AddTable("[D_KEYLISTKEY]")
                    sqlHelper.AddField("[ID],[KEYLIST],[COMPANY_ID],[TITLE],[KEYLISTKEY]")
                    ' Restricts the list to folder rows shared across companies or owned by the
                    ' current one, before any key set by the owner is applied.
                    sqlHelper.AddStatementPredicate( _
                        String.Format("[FOLDER]={0} AND ([COMPANY_ID] IS NULL OR [COMPANY_ID]={1})", _
                         sqlHelper.AddParameter(1), _
                         sqlHelper.AddParameter(TheCompanyId)))
                    If KeyHasBeenSet Then sqlHelper.AddStatementPredicate(TheKey)
                    If Not String.IsNullOrWhiteSpace(Me.ListOrderSql) Then
                        sqlHelper.AddOrder(ListOrderSql)
                    Else
                        ' Without a custom ListOrderSql, folders are ordered by their title.
                        sqlHelper.AddOrder("TITLE")
                    End If
                    Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                        Using dr As IDalDataReader = dal.GetReader(sqlHelper)
                            MarkListAsLoaded()
                            While dr.HasRows AndAlso dr.Read
                                Dim newLine As DataListItem = AddNewItemToList()
                                ' All five columns are stored as key data, so every field of the
                                ' item comes from this one query.
                                newLine.KeyData(CInt(PSFCI_KeylistFolder.FieldIndices.ciId)) = dr.GetValue(0)
                                newLine.KeyData(CInt(PSFCI_KeylistFolder.FieldIndices.ciKeylist)) = dr.GetValue(1)
                                newLine.KeyData(CInt(PSFCI_KeylistFolder.FieldIndices.ciCompanyId)) = dr.GetValue(2)
                                newLine.KeyData(CInt(PSFCI_KeylistFolder.FieldIndices.ciTitle)) = dr.GetValue(3)
                                newLine.KeyData(CInt(PSFCI_KeylistFolder.FieldIndices.ciKey)) = dr.GetValue(4)
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                CUtils.TraceException(ex)
            End Try
            MarkListAsLoaded()
        End If
    End Sub

    ''' <summary>
    ''' Seeds all five fields of the new item from columns 0 to 4 of entry index, matching the
    ''' column order read in LoadData.
    ''' </summary>
    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        Dim itm As IPSFNetDataItem = New PSFCI_KeylistFolder()
        InitialiseItemKeyField(itm, PSFCI_KeylistFolder.FieldIndices.ciId, index, 0)
        InitialiseItemKeyField(itm, PSFCI_KeylistFolder.FieldIndices.ciKeylist, index, 1)
        InitialiseItemKeyField(itm, PSFCI_KeylistFolder.FieldIndices.ciCompanyId, index, 2)
        InitialiseItemKeyField(itm, PSFCI_KeylistFolder.FieldIndices.ciTitle, index, 3)
        InitialiseItemKeyField(itm, PSFCI_KeylistFolder.FieldIndices.ciKey, index, 4)
        Return itm
    End Function

    Private Shared Sub PSFCL_KeylistFolders_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
        ' Field index 3 is ciTitle, so each newly added folder starts with the title "New Folder".
        e.DataItem.InitValue(3, "New Folder")
    End Sub

End Class
