' Represents one row of D_ACCTKEYS as a data item: its ID, ledger, account, key name and key
' value, plus a TITLE looked up from M_KEYS. A static table of six field definitions, matched by
' position to the FieldIndices enum and to FieldCount, drives the shared lookup helpers.
' SetKeyFromData turns the field values into a SQL predicate. LoadData then uses that predicate to
' build a single-row joined query and passes it to the base class's OnLoadData.
Option Explicit On
Option Infer Off

Imports System.Data
Imports System.Runtime.InteropServices
Imports MELRETIXNetDAL

<ComVisible(False)> _
Public Class PSFCI_AccountIndex
    Inherits MELRETIXDataItemBase

    Friend Const MyType As DataTypes = DataTypes.PSFDT_ACCTINDEX
    ''' <summary>
    ''' Order must match FieldIndices, because each enum value is used as an index into this array
    ''' and FieldCount returns 6 on the same basis. TITLE is the only field read from the joined
    ''' M_KEYS alias K rather than from D_ACCTKEYS.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = { _
      New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger,
      "D_ACCTKEYS.ID", "D_ACCTKEYS.ID", "D_ACCTKEYS.ID", 0,
      True, 0, True, True),
      New DataItemFieldDefinition("LEDGER", ItemDataTypes.dtString,
      "D_ACCTKEYS.LEDGER", "D_ACCTKEYS.LEDGER", "D_ACCTKEYS.LEDGER", 0,
      True, -12, True, True),
      New DataItemFieldDefinition("ACCOUNT", ItemDataTypes.dtString,
      "D_ACCTKEYS.ACCOUNT", "D_ACCTKEYS.ACCOUNT", "D_ACCTKEYS.ACCOUNT", 0,
      True, -12, True, True),
      New DataItemFieldDefinition("NAME", ItemDataTypes.dtString,
      "D_ACCTKEYS.KEYNAME", "D_ACCTKEYS.KEYNAME", "D_ACCTKEYS.KEYNAME", 0,
      True, 12, True, False),
      New DataItemFieldDefinition("VALUE", ItemDataTypes.dtString,
      "D_ACCTKEYS.KEYVALUE", "D_ACCTKEYS.KEYVALUE", "D_ACCTKEYS.KEYVALUE", 0,
      False, 12, False, False),
      New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString,
      "K.TITLE", "K.TITLE", "K.TITLE", 2,
      True, 12, False, False)}

    <ComVisible(False)> _
    Public Enum FieldIndices
        ciId
        ciLedger
        ciAccount
        ciName
        ciValue
        ciTitle
        ''' <summary>
        ''' Equals 6, the number of field definitions; the shared FieldCount property hardcodes the
        ''' same number, so adding a field means changing the array, this enum and that property
        ''' together.
        ''' </summary>
        FieldCount
    End Enum

    Public Sub New()
    End Sub

    Protected Overrides Sub LoadData(ByVal index As Integer)
        ' A new or unavailable item has nothing to read, so loading is skipped and the state is
        ' left unchanged.
        If TheCurrentState = DataStates.PSFDS_NEW OrElse _
        TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then
            Return
        End If
        ' Without a key there is no row to select, so the item is treated as new.
        If Not KeyHasBeenSet Then
            TheCurrentState = DataStates.PSFDS_NEW
            Return
        End If
        Dim qry As Integer
        Try
            qry = MyFieldDefinitions(index).Query
            ' A field whose query number is below 1 only triggers a load if the state has not yet
            ' been tested; in that case query 1 is run instead.
            If qry < 1 Then
                If TheStateHasBeenTested Then
                    Return
                End If
                qry = 1
            End If
            Using Sh As New MelretixSqlHelper(TheDatabase)
                Sh.AddStatement()
                Sh.NoTableLocks = True
                Sh.AddTable("[D_ACCTKEYS]")
                Sh.SetLimit(1)
                Sh.AddStatementPredicate(TheKey)
                Sh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_KEYS]", "K")
                ' The join is inner, so a D_ACCTKEYS row is found only if M_KEYS has an entry with
                ' the same key name, a KEYLEDGER among the nine parameter values, and either no
                ' ledger or the row's own ledger.
                Sh.AddJoinPredicate(String.Format("[K].[KEYNAME]=[D_ACCTKEYS].[KEYNAME] AND [K].[KEYLEDGER] IN ({0},{1},{2},{3},{4},{5},{6},{7},{8}) AND ([K].[LEDGER] IS NULL OR [K].[LEDGER]=[D_ACCTKEYS].[LEDGER])", _
                    Sh.AddParameter("L"), _
                    Sh.AddParameter("C"), _
                    Sh.AddParameter("Z"), _
                    Sh.AddParameter("S"), _
                    Sh.AddParameter("P"), _
                    Sh.AddParameter("A"), _
                    Sh.AddParameter("Y"), _
                    Sh.AddParameter("T"), _
                    Sh.AddParameter("X")))
                OnLoadData(qry, Sh)
            End Using
        Catch ex As Exception
            ' Failures are traced rather than rethrown, so callers learn of them only through the
            ' ERROR state.
            CUtils.TraceException(ex)
            TheCurrentState = DataStates.PSFDS_ERROR
        End Try
    End Sub

    Protected Overrides Sub SetKeyFromData()
        ' ID takes priority and is written unquoted, so an ID of 42 gives [ID]=42. Otherwise
        ' ledger and account must both be present, and the key also matches name and value, each
        ' quoted through QuoteForSQL. With neither, the key is cleared.
        If FieldHasValue(FieldIndices.ciId) Then
            TheKey = "[ID]=" & FieldValueAsString(FieldIndices.ciId)
        ElseIf FieldHasValue(FieldIndices.ciLedger) AndAlso FieldHasValue(FieldIndices.ciAccount) Then
            TheKey = String.Format("[D_ACCTKEYS].[LEDGER]={0} AND [D_ACCTKEYS].[ACCOUNT]={1} AND [D_ACCTKEYS].[KEYNAME]={2} AND [D_ACCTKEYS].[KEYVALUE]={3}", _
                CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciLedger)), _
                CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciAccount)), _
                CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciName)), _
                CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciValue)))
        Else
            TheKey = String.Empty
        End If
    End Sub

    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return 6
        End Get
    End Property

    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        ' Out-of-range indices return a placeholder instead of throwing; the neighbouring helpers
        ' likewise fall back to read-only and to the string type.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return "??"
        End If
        Return MyFieldDefinitions(fieldIndex).Field
    End Function

    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        ' Case-insensitive linear search over the definitions; returns -1 when no field matches.
        For i As Integer = 0 To FieldCount - 1
            If String.Compare(MyFieldDefinitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return True
        End If
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function

    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As MELRETIXDataItemBase.ItemDataTypes
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return ItemDataTypes.dtString
        End If
        Return MyFieldDefinitions(fieldIndex).Type
    End Function

    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return DataTypes.PSFDT_ACCTINDEX
        End Get
    End Property
End Class
