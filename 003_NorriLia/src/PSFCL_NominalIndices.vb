' Loads the [D_NOMKEYS] rows of the current company, filtered by the list key, into list rows
' whose columns follow the PSFCI_NominalIndex field order. With PreCache set, the query also joins
' [M_KEYS] to fetch each key's title. CreateListItem turns a row into a PSFCI_NominalIndex seeded
' with its key fields.
Imports MELRETIXNetDal

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCL_NominalIndices
    Inherits MELRETIXDataListBase
    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_NominalIndex)
        End Get
    End Property
    Public Sub New()
    End Sub
    Protected Overrides Sub LoadData()
        ' A list that is already loaded is not queried again; any previous rows are cleared before
        ' a fresh load.
        If ListHasBeenLoaded Then Return
        Try
            SetListSizeToZero()
            Using SqlHelper As New MelretixSqlHelper(TheDatabase)
                SqlHelper.AddStatement()
                SqlHelper.NoTableLocks = True
                ' A MaxSize of zero or less means no row limit.
                If MaxSize > 0 Then
                    SqlHelper.SetLimit(MaxSize)
                End If
                SqlHelper.AddTable("[D_NOMKEYS]")
                SqlHelper.AddField("[D_NOMKEYS].[ID],[NOMINAL],[D_NOMKEYS].[KEYNAME],[D_NOMKEYS].[KEYVALUE]")
                SqlHelper.AddCompanyPredicate(TheCompany)
                ' Without a key, every index row of the company is read.
                If KeyHasBeenSet Then SqlHelper.AddStatementPredicate(TheKey)
                If Not String.IsNullOrWhiteSpace(MyBase.ListOrderSql) Then
                    SqlHelper.AddOrder(MyBase.ListOrderSql)
                Else
                    ' The default order is by nominal, then key name, then value.
                    SqlHelper.AddOrder("[NOMINAL],[D_NOMKEYS].[KEYNAME],[D_NOMKEYS].[KEYVALUE]")
                End If

                ' Precaching adds TITLE as column 4, and the inner join drops rows whose key name
                ' has no [M_KEYS] entry for ledgers N or Z.
                If PreCache Then
                    SqlHelper.AddField("[K].[TITLE]")
                    SqlHelper.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_KEYS]", "[K]")
                    SqlHelper.AddJoinPredicate(String.Format("[K].[KEYNAME]=[D_NOMKEYS].[KEYNAME] AND [K].[KEYLEDGER] IN ({0},{1})", SqlHelper.AddParameter("N"), SqlHelper.AddParameter("Z")))
                End If


                Using conn As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                    Using dr As IDalDataReader = conn.GetReader(SqlHelper)
                        ' The list is marked loaded before reading and again after any failure, so
                        ' a failed or partial load is not retried on its own.
                        MarkListAsLoaded()
                        While dr.HasRows AndAlso dr.Read
                            Dim listItem As DataListItem = AddNewItemToList()
                            ' Columns 0 to 3 line up with ciId, ciNominal, ciName and ciValue; the
                            ' title goes in with InitValue at index 4, which is ciTitle.
                            listItem(0) = dr.GetValue(0)
                            listItem(1) = dr.GetValue(1)
                            listItem(2) = dr.GetValue(2)
                            listItem(3) = dr.GetValue(3)
                            If PreCache Then
                                LastItemInList.InitValue(4, dr.GetValue(4))
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch e As Exception
            CUtils.TraceException(e)
        End Try
        MarkListAsLoaded()
    End Sub
    Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
        ' Only the four key fields are copied from the row, which lets the item build its own key
        ' and load the rest, including TITLE, through its LoadData.
        Dim DataItem As IPSFNetDataItem = New PSFCI_NominalIndex()
        InitialiseItemKeyField(DataItem, PSFCI_NominalIndex.FieldIndices.ciId, index, PSFCI_NominalIndex.FieldIndices.ciId)
        InitialiseItemKeyField(DataItem, PSFCI_NominalIndex.FieldIndices.ciNominal, index, PSFCI_NominalIndex.FieldIndices.ciNominal)
        InitialiseItemKeyField(DataItem, PSFCI_NominalIndex.FieldIndices.ciName, index, PSFCI_NominalIndex.FieldIndices.ciName)
        InitialiseItemKeyField(DataItem, PSFCI_NominalIndex.FieldIndices.ciValue, index, PSFCI_NominalIndex.FieldIndices.ciValue)
        Return DataItem
    End Function
End Class
