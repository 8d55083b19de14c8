' Represents one row of the D_KEYLISTKEY table as a data item with eight fields, identified by its
' numeric ID. LoadData reads a single row restricted to FOLDER 0, to rows whose COMPANY_ID is null
' or equals TheCompanyId, and to the key built by SetKeyFromData. The shared helpers expose field
' metadata by index or by name. PSFCL_KeylistKeys creates these items and fills in their key
' fields.
Imports MELRETIXNetDal

<System.Runtime.InteropServices.ComVisible(False)> Public Class PSFCI_KeylistKey
    Inherits MELRETIXDataItemBase
    'This is a Dataitem class for PSFDT_KEYLISTKEY Data
#Region "Private Declarations"
    'PSFDT_KEYLISTKEY specific declarations

    'Base class property declaration
    Friend Const MyType As DataTypes = DataTypes.PSFDT_KEYLISTKEY
    ''' <summary>
    ''' The order must match FieldIndices. PSFCL_KeylistKeys also writes fields 2 to 5 by number
    ''' (TITLE, KEYLISTNUMBER, KEYLISTVALUE, KEYLISTTEXT), so reordering would put its precached
    ''' values into the wrong fields. The sixth argument is the Query stage read by LoadData.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition =
    {
        New DataItemFieldDefinition("KEYLIST", ItemDataTypes.dtString, "", "", "", 0, True, -12, True, True), 'Index 0, KeyListField
        New DataItemFieldDefinition("KEYLISTKEY", ItemDataTypes.dtString, "", "", "", 0, True, -12, True, False), 'Index 1, KeyListKeyField
        New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, "", "", "", 1, False, 40, True, False), 'Index 2
        New DataItemFieldDefinition("KEYLISTNUMBER", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, False, False), 'Index 3
        New DataItemFieldDefinition("KEYLISTVALUE", ItemDataTypes.dtDecimal, "", "", "", 1, False, 0, False, False), 'Index 4
        New DataItemFieldDefinition("KEYLISTTEXT", ItemDataTypes.dtString, "", "", "", 1, False, 40, False, False), 'Index 5
        New DataItemFieldDefinition("COMPANY_ID", ItemDataTypes.dtInteger, "", "", "", 1, True, 0, True, False), 'Index 6, CompanyIdField
        New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True) 'Index 7, IdField
    }

    <System.Runtime.InteropServices.ComVisible(False)> Public Enum FieldIndices
        ciKeyList        'Index 0
        ciKeyListKey     'Index 1
        ciTitle          'Index 2
        ciKeylistNumber  'Index 3
        ciKeylistValue   'Index 4
        ciKeylistText    'Index 5
        ciCompanyId     'Index 6
        ciId            'Index 7
        ''' <summary>
        ''' Equals 8, the number of entries in MyFieldDefinitions.
        ''' </summary>
        FieldCount   'Count of number of fields
    End Enum

    ''' <summary>
    ''' Nothing is loaded for new or unavailable items. An item without a key becomes new instead of
    ''' being queried.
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
                ' KEYLIST, KEYLISTKEY and ID have Query 0 and load stage 1 only while the state is
                ' untested. The descriptive fields and COMPANY_ID have Query 1.
                If stage <= 0 Then
                    If TheStateHasBeenTested Then Exit Sub
                    stage = 1
                End If
                Using LoadDataCommand As New MelretixSqlHelper(TheDatabase)
                    LoadDataCommand.AddStatement()
                    LoadDataCommand.NoTableLocks = True
                    LoadDataCommand.AddTable("[D_KEYLISTKEY]")
                    LoadDataCommand.SetLimit(1)
                    ' Two parameters are bound: 0 for FOLDER, and TheCompanyId. This lets rows
                    ' with a null COMPANY_ID match every company. The predicate is added alongside
                    ' TheKey on the next line.
                    LoadDataCommand.AddStatementPredicate(String.Format("[FOLDER]={0} AND ([COMPANY_ID] IS NULL OR [COMPANY_ID]={1})", LoadDataCommand.AddParameter(0), LoadDataCommand.AddParameter(TheCompanyId)))
                    LoadDataCommand.AddStatementPredicate(TheKey)
                    OnLoadData(stage, LoadDataCommand)
                End Using
            Catch ex As Exception
                CUtils.TraceException(ex)
                ' Exceptions are traced and turned into the error state.
                TheCurrentState = DataStates.PSFDS_ERROR
            End Try
        End If
    End Sub

    ''' <summary>
    ''' ID is an integer field, so its value goes into the predicate unquoted, for example
    ''' "[ID]=42". The key stays empty while ID has no value.
    ''' </summary>
    Protected Overrides Sub SetKeyFromData()
        If FieldHasValue(FieldIndices.ciId) Then
            TheKey = "[ID]=" + FieldValueAsString(FieldIndices.ciId)
        Else
            TheKey = String.Empty
        End If
    End Sub

#End Region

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
            ' An out-of-range index returns "??".
            Return "??"
        Else
            Return MyFieldDefinitions(fieldIndex).Field
        End If
    End Function

    ''' <summary>
    ''' Matching is ordinal and ignores case, so "keylisttext" returns 5. An unknown name returns
    ''' -1.
    ''' </summary>
    Public Shared Function GetFieldIndex(fieldName As String) As Integer
        For i As Integer = 0 To FieldCount - 1 Step 1
            If String.Compare(MyFieldDefinitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then Return i
        Next
        Return -1
    End Function

    Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
            ' Unknown indexes count as read-only.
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
