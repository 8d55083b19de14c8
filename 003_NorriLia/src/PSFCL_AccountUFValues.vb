''' <summary>
''' Lists the user fields that apply to accounts or to ledgers, one PSFCI_AccountUFValue per user
''' field. When Fx(HaveAccount) is true, rows come from accounts joined to their ledger's user
''' fields; otherwise they come from ledgers alone. In both cases, each row supplies account ID,
''' ledger ID, user field ID and the mandatory flag, ordered by user field position. CreateListItem
''' copies those four columns into the item's fields, leaving the title, type and stored value to
''' the item's own LoadData.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCL_AccountUFValues
    Inherits MELRETIXDataListBase

    '=============
    ' Constructor
    '=============
    Public Sub New()
        MyBase.New()
    End Sub

    '=============
    ' Item Type
    '=============
    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_AccountUFValue)
        End Get
    End Property

    ''' <summary>
    ''' Argument passed to Fx in LoadData to choose between the account query and the ledger query.
    ''' </summary>
    Public Const HaveAccount As Integer = 0

    '==============
    ' Data Loader
    '==============
    Protected Overrides Sub LoadData()
        If ListHasBeenLoaded Then Exit Sub

        Try
            SetListSizeToZero()

            Using sqlh As New MelretixSqlHelper(TheDatabase)
                sqlh.AddStatement()
                sqlh.NoTableLocks = True
                ' A MaxSize of zero or less means no row limit.
                If MaxSize > 0 Then sqlh.SetLimit(MaxSize)
                If Fx(HaveAccount) Then
                    sqlh.AddTable("[M_ACCOUNT]", "[A]")
                    sqlh.AddField("[A].[ID],[A].[LEDGER_ID],[LF].[USERFIELD_ID],[LF].[MANDATORY]")
                    sqlh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_LEDGERUSERFIELDS]", "[LF]")
                    sqlh.AddJoinPredicate("[LF].[LEDGER_ID]=[A].[LEDGER_ID]")
                    ' In account mode, rows are ordered by account code first and then by user
                    ' field position; in ledger mode, by position only.
                    sqlh.AddOrder("[A].[ACCOUNT]")
                Else
                    sqlh.AddTable("[M_LEDGER]", "[L]")
                    ' The literal NULL keeps the same four-column layout as the account query.
                    ' Ledger rows therefore carry a null account ID.
                    sqlh.AddField("NULL,[L].[ID],[LF].[USERFIELD_ID],[LF].[MANDATORY]")
                    sqlh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_LEDGERUSERFIELDS]", "[LF]")
                    sqlh.AddJoinPredicate("[LF].[LEDGER_ID]=[L].[ID]")
                End If
                sqlh.AddOrder("[LF].[USERFIELD_POSITION]")
                If KeyHasBeenSet Then
                    ' TheKey is added as a further condition on whichever tables were chosen
                    ' above.
                    sqlh.AddStatementPredicate(TheKey)
                End If
                Using dl As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                    Using rdr As IDalDataReader = dl.GetReader(sqlh)
                        ' The list is marked loaded before reading and again after the Try block,
                        ' so a failed read keeps any rows already added and is not retried.
                        MarkListAsLoaded()
                        Do While rdr.HasRows AndAlso rdr.Read()
                            Dim l As DataListItem = AddNewItemToList()
                            l.KeyData(0) = rdr.GetValue(0) ' Account ID
                            l.KeyData(1) = rdr.GetValue(1) ' Ledger ID
                            l.KeyData(2) = rdr.GetValue(2) ' User Field ID
                            l.KeyData(3) = rdr.GetValue(3) ' Mandatory
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try

        MarkListAsLoaded()

    End Sub

    '=============
    ' List Item
    '=============
    Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
        Dim i As IPSFNetDataItem
        i = New PSFCI_AccountUFValue
        ' The four stored columns map to account ID, ledger ID, user field ID and mandatory,
        ' matching the column order of both queries.
        InitialiseItemKeyField(i, PSFCI_AccountUFValue.FieldIndices.ciAccountId, index, 0)
        InitialiseItemKeyField(i, PSFCI_AccountUFValue.FieldIndices.ciLedgerId, index, 1)
        InitialiseItemKeyField(i, PSFCI_AccountUFValue.FieldIndices.ciUserFieldId, index, 2)
        InitialiseItemKeyField(i, PSFCI_AccountUFValue.FieldIndices.ciMandatory, index, 3)
        ' Ledger rows have no account ID, so VALUE is set to an empty string.
        ' PSFCI_AccountUFValue.LoadData likewise sets the original VALUE to Nothing when no
        ' account ID is present.
        If String.IsNullOrWhiteSpace(CUtils.VarAsStr(i.Value(PSFCI_AccountUFValue.FieldIndices.ciAccountId))) Then
            i.ISV(PSFCI_AccountUFValue.FieldIndices.ciValue, String.Empty) ' Nothing will see no action!
        End If
        Return i
    End Function

End Class
