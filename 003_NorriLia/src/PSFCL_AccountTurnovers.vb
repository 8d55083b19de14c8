''' <summary>
''' Loads a list of account turnover items from D_NAMETURNOVER, each identified by ledger, account
''' and year code. LoadData reads the three key columns, optionally filtered by TheKey, ordered, and
''' capped by MaxSize. When PreCache is set, it also reads three value columns and seeds them
''' straight into each new item. CreateListItem builds a PSFCI_AccountTurnover whose fields 0 to 2
''' take the stored key values.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCL_AccountTurnovers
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
            Return GetType(PSFCI_AccountTurnover)
        End Get
    End Property

    '==============
    ' Data Loader
    '==============
    Protected Overrides Sub LoadData()
        ' The list is read once; later calls keep the rows already loaded.
        If ListHasBeenLoaded Then Exit Sub

        Try
            SetListSizeToZero()

            Using sqlh As New MelretixSqlHelper(TheDatabase)
                sqlh.AddStatement()
                sqlh.NoTableLocks = True
                ' A MaxSize of zero or less means no row limit.
                If MaxSize > 0 Then sqlh.SetLimit(MaxSize)
                sqlh.AddTable("[D_NAMETURNOVER]")
                sqlh.AddField("[LEDGER],[ACCOUNT],[YEARCODE]")
                If KeyHasBeenSet Then sqlh.AddStatementPredicate(TheKey)
                ' A caller-supplied order replaces the default key order.
                If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
                    sqlh.AddOrder(ListOrderSql)
                Else
                    sqlh.AddOrder("[LEDGER],[ACCOUNT],[YEARCODE]")
                End If
                ' The value columns are added after the key columns, so reader columns 3 to 5 line
                ' up with item fields 3 to 5.
                If PreCache Then sqlh.AddField("[TURNOVER],[ACCCURRENCY],[USERVALUE]")
                Using dl As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                    Using rdr As IDalDataReader = dl.GetReader(sqlh)
                        ' The list is marked loaded before rows are read, and again after the Try
                        ' block. A failed read therefore keeps any rows added so far and is not
                        ' retried.
                        MarkListAsLoaded()
                        Do While rdr.HasRows AndAlso rdr.Read
                            Dim i As DataListItem = AddNewItemToList()
                            i.KeyData(0) = rdr.GetValue(0)
                            i.KeyData(1) = rdr.GetValue(1)
                            i.KeyData(2) = rdr.GetValue(2)
                            If PreCache Then
                                Dim b As IPSFNetDataItem = LastItemInList()
                                b.InitValue(3, rdr.GetValue(3))
                                b.InitValue(4, rdr.GetValue(4))
                                b.InitValue(5, rdr.GetValue(5))
                            End If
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
        i = New PSFCI_AccountTurnover
        ' Stored key columns 0 to 2 become the item's fields 0 to 2: ledger, account and year
        ' code.
        InitialiseItemKeyField(i, 0, index, 0)
        InitialiseItemKeyField(i, 1, index, 1)
        InitialiseItemKeyField(i, 2, index, 2)
        Return i
    End Function

End Class
