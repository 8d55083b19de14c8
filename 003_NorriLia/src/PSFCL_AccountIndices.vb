' Loads a list of account index rows from D_ACCTKEYS in one query and hands out PSFCI_AccountIndex
' items built from them. LoadData fills each list entry with the five key columns, plus the TITLE
' from M_KEYS when PreCache is set. CreateListItem later copies those key values into a new item
' for a given position. The optional key, MaxSize and ListOrderSql settings shape the query, and
' ListHasBeenLoaded stops it from running again.
Option Explicit On
Option Infer Off

Imports System.Data
Imports System.Runtime.InteropServices
Imports MELRETIXNetDAL

<ComVisible(False)> _
Public Class PSFCL_AccountIndices
    Inherits MELRETIXDataListBase

    Public Sub New()
    End Sub

    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_AccountIndex)
        End Get
    End Property

    Protected Overrides Sub LoadData()
        If ListHasBeenLoaded Then
            Return
        End If
        Try
            ' Existing entries are discarded first, so a reload never appends to old rows.
            SetListSizeToZero()

            Using Sh As New MelretixSqlHelper(TheDatabase)
                Sh.AddStatement()
                Sh.NoTableLocks = True
                ' A MaxSize of 0 or less means no row limit.
                If MaxSize > 0 Then
                    Sh.SetLimit(MaxSize)
                End If
                Sh.AddTable("[D_ACCTKEYS]")
                Sh.AddField("[D_ACCTKEYS].[ID],[D_ACCTKEYS].[LEDGER],[D_ACCTKEYS].[ACCOUNT],[D_ACCTKEYS].[KEYNAME],[D_ACCTKEYS].[KEYVALUE]")
                If KeyHasBeenSet Then
                    Sh.AddStatementPredicate(TheKey)
                End If
                ' A caller-supplied order replaces the default ledger, account, key name and key
                ' value ordering.
                If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
                    Sh.AddOrder(ListOrderSql)
                Else
                    Sh.AddOrder("[D_ACCTKEYS].[LEDGER],[D_ACCTKEYS].[ACCOUNT],[D_ACCTKEYS].[KEYNAME],[D_ACCTKEYS].[KEYVALUE]")
                End If
                ' TITLE is added after the five key columns, so it is read back as column 5.
                ' Because the join is inner, turning PreCache on also drops rows that have no
                ' matching M_KEYS entry.
                If PreCache Then
                    Sh.AddField("[K].[TITLE]")
                    Sh.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_KEYS]", "[K]")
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
                End If

                Using Dx As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                    Using Sr As IDalDataReader = Dx.GetReader(Sh)
                        ' The list is marked as loaded here and again after the Catch. It
                        ' therefore counts as loaded even when the query or a read fails: errors
                        ' are only traced, and the list keeps whatever rows were read.
                        MarkListAsLoaded()
                        While Sr.HasRows AndAlso Sr.Read
                            Dim DLI As DataListItem = AddNewItemToList()
                            ' Reader column positions follow the AddField order above.
                            DLI.KeyData(PSFCI_AccountIndex.FieldIndices.ciId) = Sr.GetValue(0)
                            DLI.KeyData(PSFCI_AccountIndex.FieldIndices.ciLedger) = Sr.GetValue(1)
                            DLI.KeyData(PSFCI_AccountIndex.FieldIndices.ciAccount) = Sr.GetValue(2)
                            DLI.KeyData(PSFCI_AccountIndex.FieldIndices.ciName) = Sr.GetValue(3)
                            DLI.KeyData(PSFCI_AccountIndex.FieldIndices.ciValue) = Sr.GetValue(4)
                            If PreCache Then
                                LastItemInList.InitValue(PSFCI_AccountIndex.FieldIndices.ciTitle, Sr.GetValue(5))
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try
        MarkListAsLoaded()
    End Sub

    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        ' Only the five key fields are copied from the list entry at index; TITLE is not passed on
        ' here.
        Dim Pas As IPSFNetDataItem = New PSFCI_AccountIndex
        InitialiseItemKeyField(Pas, PSFCI_AccountIndex.FieldIndices.ciId, index, PSFCI_AccountIndex.FieldIndices.ciId)
        InitialiseItemKeyField(Pas, PSFCI_AccountIndex.FieldIndices.ciLedger, index, PSFCI_AccountIndex.FieldIndices.ciLedger)
        InitialiseItemKeyField(Pas, PSFCI_AccountIndex.FieldIndices.ciAccount, index, PSFCI_AccountIndex.FieldIndices.ciAccount)
        InitialiseItemKeyField(Pas, PSFCI_AccountIndex.FieldIndices.ciName, index, PSFCI_AccountIndex.FieldIndices.ciName)
        InitialiseItemKeyField(Pas, PSFCI_AccountIndex.FieldIndices.ciValue, index, PSFCI_AccountIndex.FieldIndices.ciValue)
        Return Pas
    End Function
End Class
