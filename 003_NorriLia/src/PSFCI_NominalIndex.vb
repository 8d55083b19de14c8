' Represents one row of [D_NOMKEYS], an index name and value attached to a nominal code, with a
' title taken from the matching [M_KEYS] entry. SetKeyFromData builds the row key from the ID or
' from the nominal, name and value triple, and LoadData reads one matching row through that key.
' PSFCL_NominalIndices creates these items for its rows and seeds their key fields from the list
' data.
Imports MELRETIXNetDal

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCI_NominalIndex
    Inherits MELRETIXDataItemBase
    Friend Const MyType As DataTypes = DataTypes.PSFDT_NOMINDEX
    ''' <summary>
    ''' Order must match FieldIndices; the TITLE entry refers to the K alias, which only exists when
    ''' the [M_KEYS] join in LoadData is part of the query.
    ''' </summary>
    Friend Shared MyFieldDefinitions As DataItemFieldDefinition() = New DataItemFieldDefinition() { _
            New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "D_NOMKEYS.ID", "D_NOMKEYS.ID", "D_NOMKEYS.ID", 0, True, 0, True, True), _
            New DataItemFieldDefinition("NOMINAL", ItemDataTypes.dtString, "", "", "", 0, True, -12, True, True), _
            New DataItemFieldDefinition("NAME", ItemDataTypes.dtString, "D_NOMKEYS.KEYNAME", "D_NOMKEYS.KEYNAME", "D_NOMKEYS.KEYNAME", 0, True, 12, True, False), _
            New DataItemFieldDefinition("VALUE", ItemDataTypes.dtString, "D_NOMKEYS.KEYVALUE", "D_NOMKEYS.KEYVALUE", "D_NOMKEYS.KEYVALUE", 0, False, 12, False, False), _
            New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, "K.TITLE", "K.TITLE", "K.TITLE", 2, True, 12, True, False) _
        }
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum FieldIndices
        ciId
        ciNominal
        ciName
        ciValue
        ciTitle
        FieldCount
    End Enum
    Public Sub New()
    End Sub
    Protected Overrides Sub LoadData(ByVal index As Integer)
        ' A new or unavailable item, or one without a key, is not queried; the key-less case is
        ' marked new.
        If TheCurrentState = DataStates.PSFDS_NEW OrElse TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then Return
        If Not KeyHasBeenSet Then
            TheCurrentState = DataStates.PSFDS_NEW
            Return
        End If

        Try
            Dim iQuery As Integer = MyFieldDefinitions(index).Query
            ' Fields without a positive Query run query 1 only the first time, to test the state.
            If iQuery <= 0 Then
                If TheStateHasBeenTested Then Return
                iQuery = 1
            End If
            Using SqlHelper As New MelretixSqlHelper(TheDatabase)
                SqlHelper.AddStatement()
                SqlHelper.NoTableLocks = True
                SqlHelper.AddTable("[D_NOMKEYS]")
                SqlHelper.SetLimit(1)
                ' Rows are limited to the current company first and then to the key.
                SqlHelper.AddCompanyPredicate(TheCompany)
                SqlHelper.AddStatementPredicate(TheKey)

                ' The inner join supplies the K alias used by TITLE and keeps only rows whose
                ' KEYNAME exists in [M_KEYS] for the ledger codes N or Z, passed as parameters; a
                ' row without such an entry loads nothing.
                SqlHelper.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_KEYS]", "[K]")
                SqlHelper.AddJoinPredicate(String.Format("[K].[KEYNAME]=[D_NOMKEYS].[KEYNAME] AND [K].[KEYLEDGER] IN ({0},{1})", SqlHelper.AddParameter("N"), SqlHelper.AddParameter("Z")))

                OnLoadData(iQuery, SqlHelper)
            End Using

        Catch e As Exception
            CUtils.TraceException(e)
            TheCurrentState = DataStates.PSFDS_ERROR
        End Try
    End Sub
    Protected Overrides Sub SetKeyFromData()
        ' The ID alone identifies a row; otherwise nominal, name and value together do, for
        ' example NOMINAL 4000, KEYNAME DEPT and KEYVALUE SALES, and with neither the key is
        ' empty.
        If FieldHasValue(PSFCI_NominalIndex.FieldIndices.ciId) Then
            TheKey = "[D_NOMKEYS].[ID]=" & FieldValueAsString(FieldIndices.ciId)
        ElseIf FieldHasValue(FieldIndices.ciNominal) Then
            TheKey = String.Format("[D_NOMKEYS].[NOMINAL]={0} AND [D_NOMKEYS].[KEYNAME]={1} AND [D_NOMKEYS].[KEYVALUE]={2}", _
                CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciNominal)), _
                 CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciName)), _
                 CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciValue)))
        Else
            TheKey = String.Empty
        End If
    End Sub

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
    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        ' Out-of-range indices give ?? instead of throwing.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return "??"
        Else
            Return MyFieldDefinitions(fieldIndex).Field
        End If
    End Function
    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        ' Case-insensitive match, so value returns 3; an unknown name returns -1.
        For iIndex As Integer = 0 To FieldCount - 1
            If String.Compare(MyFieldDefinitions(iIndex).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return iIndex
            End If
        Next
        Return -1
    End Function
    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' Indices outside the table are reported as read-only.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return True
        Else
            Return MyFieldDefinitions(fieldIndex).Readonly
        End If
    End Function
    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        ' Unknown indices fall back to dtString.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return ItemDataTypes.dtString
        Else
            Return MyFieldDefinitions(fieldIndex).Type
        End If
    End Function
    Public Shared Shadows ReadOnly Property ItemDataType() As DataTypes
        Get
            Return MyType
        End Get
    End Property
End Class
