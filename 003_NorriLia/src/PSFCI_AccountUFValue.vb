''' <summary>
''' Represents one user-defined field for an account or, when no account ID is set, for a ledger,
''' together with the value stored for that account. A shared table of field definitions, indexed by
''' FieldIndices, maps each field to a column of the joined account, ledger user field, user field
''' and account user field tables, and the shared lookup functions all read that table. LoadData
''' builds a single-row query from whichever of account ID or ledger ID is present plus the user
''' field ID. It hands the query to the base class, then sets the original VALUE to Nothing when
''' there is no account or the stored value is null. PSFCL_AccountUFValues creates these items and
''' seeds their key fields from its own query.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCI_AccountUFValue
    Inherits MELRETIXDataItemBase

#Region "Global constants"

    ''' <summary>
    ''' Data type tag returned by ItemDataType.
    ''' </summary>
    Friend Const MyType As DataTypes = DataTypes.PSFDT_ACCTUF

#End Region

#Region "Class building"

    ''' <summary>
    ''' Entries must stay in FieldIndices order, because every lookup indexes this array by enum
    ''' value. The column expressions use the aliases A, LF, UF and AF that LoadData assigns to the
    ''' account, ledger user field, user field and account user field tables.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
        {
            New DataItemFieldDefinition(
                "ACCOUNTID", MELRETIXDataItemBase.ItemDataTypes.dtInteger,
                "A.ID", "A.ID", "A.ID",
                0, True, 0, True, True
            ),
            New DataItemFieldDefinition(
                "LEDGERID", MELRETIXDataItemBase.ItemDataTypes.dtInteger,
                "A.LEDGER_ID", "A.LEDGER_ID", "A.LEDGER_ID",
                0, True, 0, True, True
            ),
            New DataItemFieldDefinition(
                "USERFIELDID", MELRETIXDataItemBase.ItemDataTypes.dtInteger,
                "LF.USERFIELD_ID", "LF.USERFIELD_ID", "LF.USERFIELD_ID",
                0, True, 0, True, False
            ),
            New DataItemFieldDefinition(
                "TITLE", MELRETIXDataItemBase.ItemDataTypes.dtString,
                "UF.TITLE", "UF.TITLE", "UF.TITLE",
                1, True, 40, True, False
            ),
            New DataItemFieldDefinition(
                "DESCRIPTION", MELRETIXDataItemBase.ItemDataTypes.dtString,
                "UF.DESCRIPTION", "UF.DESCRIPTION", "UF.DESCRIPTION",
                1, True, 64, True, False
            ),
            New DataItemFieldDefinition(
                "MANDATORY", MELRETIXDataItemBase.ItemDataTypes.dtBoolean,
                "LF.MANDATORY", "LF.MANDATORY", "LF.MANDATORY",
                1, True, 0, True, False
            ),
            New DataItemFieldDefinition(
                "TYPE", MELRETIXDataItemBase.ItemDataTypes.dtInteger,
                "UF.DATA_TYPE", "UF.DATA_TYPE", "UF.DATA_TYPE",
                1, True, 0, True, False
            ),
            New DataItemFieldDefinition(
                "KEYLIST", MELRETIXDataItemBase.ItemDataTypes.dtString,
                "UF.KEYLIST", "UF.KEYLIST", "UF.KEYLIST",
                1, True, 12, True, False
            ),
            New DataItemFieldDefinition(
                "VALUE", MELRETIXDataItemBase.ItemDataTypes.dtString,
                "AF.USERFIELD_VALUE", "AF.USERFIELD_VALUE", "AF.USERFIELD_VALUE",
                1, False, 256, False, False
            ),
            New DataItemFieldDefinition(
                "UF_LEDGER_ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger,
                "UF.LEDGER_ID", "UF.LEDGER_ID", "UF.LEDGER_ID",
                1, True, 0, True, False
            )
        }

    '---------------------------------------------------------------------------------------------------
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum FieldIndices
        ''' <summary>
        ''' Each value is the position of its field in MyFieldDefinitions. For example, ciValue is
        ''' 8, which is the VALUE entry.
        ''' </summary>
        ciAccountId = 0
        ciLedgerId
        ciUserFieldId
        ciTitle
        ciDescription
        ciMandatory
        ciType
        ciKeylist
        ciValue
        ciUserfieldLedgerId
        ''' <summary>
        ''' Equals the number of definitions, 10, which the shared FieldCount property also returns.
        ''' </summary>
        FieldCount
    End Enum

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "MELRETIX Class Framework Support - data loading"

    ''' <summary>
    ''' MELRETIX Class FW support: Query the database to load the required data into the object
    ''' </summary>
    ''' <param name="index">The field index for which a query is required</param>
    ''' <remarks></remarks>
    Protected Overrides Sub LoadData(ByVal index As Integer)
        ' Loading only happens for an item that is neither new nor unavailable.
        If TheCurrentState <> DataStates.PSFDS_NEW AndAlso TheCurrentState <> DataStates.PSFDS_UNAVAILABLE Then
            ' An item with no key has nothing to look up, so it is treated as new.
            If Not KeyHasBeenSet Then
                TheCurrentState = DataStates.PSFDS_NEW
            Else
                Try
                    Dim queryToUse As Integer = MyFieldDefinitions(index).Query
                    ' A field whose definition gives query 0 or less needs no query of its own.
                    ' Once the state has been tested, such a field returns at once; otherwise
                    ' query 1 runs so the row's existence is established.
                    If queryToUse <= 0 Then
                        If TheStateHasBeenTested Then Exit Sub
                        queryToUse = 1
                    End If

                    ' One row at most is read, without table locks.
                    Using sqlh As New MelretixSqlHelper(TheDatabase)
                        sqlh.AddStatement()
                        sqlh.NoTableLocks = True
                        sqlh.SetLimit(1)
                        ' With an account ID, the query starts from the account, and the ledger
                        ' user field row must match both the account's ledger and the requested
                        ' user field. The stored value is outer-joined, so a user field with no
                        ' value yet for this account still returns its definition.
                        If FieldHasValue(FieldIndices.ciAccountId) Then
                            sqlh.AddTable("[M_ACCOUNT]", "[A]")
                            sqlh.AddStatementPredicate("[A].[ID]=" & sqlh.AddParameter(FieldValueAsInteger(FieldIndices.ciAccountId)))
                            sqlh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_LEDGERUSERFIELDS]", "[LF]")
                            sqlh.AddJoinPredicate("[LF].[LEDGER_ID]=[A].[LEDGER_ID] AND [LF].[USERFIELD_ID]=" & sqlh.AddParameter(FieldValueAsInteger(FieldIndices.ciUserFieldId)))
                            sqlh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_USERFIELDS]", "[UF]")
                            sqlh.AddJoinPredicate("[LF].[USERFIELD_ID]=[UF].[ID]")
                            sqlh.AddJoin(MelretixSqlHelper.JoinType.Outer, "[D_ACCOUNTUSERFIELDS]", "[AF]")
                            sqlh.AddJoinPredicate("[AF].[ACCOUNT_ID]=[A].[ID] AND [AF].[USERFIELD_ID]=[LF].[USERFIELD_ID]")
                        Else
                            ' Without an account ID, the query starts from the ledger instead. The
                            ' account and stored-value joins only test their own columns for NULL,
                            ' so no account or value is tied to the row, and their columns come
                            ' back empty.
                            sqlh.AddTable("[M_LEDGER]", "[L]")
                            sqlh.AddStatementPredicate("[L].[ID]=" & sqlh.AddParameter(FieldValueAsInteger(FieldIndices.ciLedgerId)))
                            sqlh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_LEDGERUSERFIELDS]", "[LF]")
                            sqlh.AddJoinPredicate("[LF].[LEDGER_ID]=[L].[ID] AND [LF].[USERFIELD_ID]=" & sqlh.AddParameter(FieldValueAsInteger(FieldIndices.ciUserFieldId)))
                            sqlh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_USERFIELDS]", "[UF]")
                            sqlh.AddJoinPredicate("[LF].[USERFIELD_ID]=[UF].[ID]")
                            sqlh.AddJoin(MelretixSqlHelper.JoinType.Outer, "[M_ACCOUNT]", "[A]")
                            sqlh.AddJoinPredicate("[A].[ID] IS NULL")
                            sqlh.AddJoin(MelretixSqlHelper.JoinType.Outer, "[D_ACCOUNTUSERFIELDS]", "[AF]")
                            sqlh.AddJoinPredicate("[AF].[ACCOUNT_ID] IS NULL")
                        End If

                        ' The built statement and the chosen query number go to the base class's
                        ' OnLoadData.
                        OnLoadData(queryToUse, sqlh)

                    End Using

                    ' After loading, VALUE's original value becomes Nothing in two cases: when
                    ' there is no account to own a value, and when the database returned null.
                    ' Both cases therefore compare the same way afterwards.
                    If Not FieldHasValue(FieldIndices.ciAccountId) Then
                        OriginalValueArray(FieldIndices.ciValue) = Nothing
                    ElseIf CUtils.VarIsNull(OriginalValueArray(FieldIndices.ciValue)) Then
                        OriginalValueArray(FieldIndices.ciValue) = Nothing
                    End If

                Catch ex As Exception
                    ' Failures are traced and leave the item in the error state instead of
                    ' propagating to the caller.
                    CUtils.TraceException(ex)
                    TheCurrentState = DataStates.PSFDS_ERROR
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' MELRETIX Class FW support: Make any modifications needed to the key
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub SetKeyFromData()
        ' LoadData builds its predicates from the field values, not from TheKey, so a fixed key
        ' string is stored here.
        TheKey = "???"
    End Sub

#End Region

#Region "Field information"

    ''' <summary>
    ''' Must match FieldIndices.FieldCount and the length of MyFieldDefinitions.
    ''' </summary>
    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return 10
        End Get
    End Property

    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        ' Out-of-range indexes give "??" rather than raising an error.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return "??"
        Else
            Return MyFieldDefinitions(fieldIndex).Field
        End If
    End Function

    ''' <summary>
    ''' Names are matched case-insensitively. For example, "title" returns 3; an unknown name
    ''' returns -1.
    ''' </summary>
    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        For i As Integer = 0 To FieldCount - 1
            If String.Compare(MyFieldDefinitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' An index outside the table is reported as read-only, so callers will not try to write
        ' it.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return True
        Else
            Return MyFieldDefinitions(fieldIndex).Readonly
        End If
    End Function

    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As MELRETIXDataItemBase.ItemDataTypes
        ' Unknown indexes are reported as string-typed.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return MELRETIXDataItemBase.ItemDataTypes.dtString
        Else
            Return MyFieldDefinitions(fieldIndex).Type
        End If
    End Function

    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return MyType
        End Get
    End Property

#End Region

End Class
