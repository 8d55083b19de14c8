''' <summary>
''' Loads a list of stock nominal split rows from DD_STOCKNOMSPLIT for the current company, filtered
''' to purchase or sales item types by the application mode. Each row's first three columns become
''' list columns. CreateListItem later copies these into a PSFCI_StockNomSplit when an item is
''' opened. With PreCache set, extra columns are read in the same query and placed straight into the
''' item's fields.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class PSFCL_StockNomSplits
    Inherits MELRETIXDataListBase

    Public Sub New()
        MyBase.New()
    End Sub

    Private Shared ReadOnly Property TheItemType As Type
        Get
            Return GetType(PSFCI_StockNomSplit)
        End Get
    End Property

    '*** Overrides ***
    '******************
    ''' <summary>
    ''' Load the list data.
    ''' </summary>
    Protected Overrides Sub LoadData()
        ' Loading runs only once per list, until something resets the loaded flag.
        If ListHasBeenLoaded Then
            Exit Sub
        End If

        ' With no application mode the item type filter cannot be chosen, so the list is left
        ' empty and marked loaded without touching the database.
        If TheAppMode = AppModes.APPMODE_NONE Then
            '*** No app-mode ***
            '*** ===========  ***
            SetListSizeToZero()
            MarkListAsLoaded()
            Exit Sub
        End If

        Try
            SetListSizeToZero()

            ' Set up the sql statement
            Using SqlStmt As New MelretixSqlHelper(MyBase.TheDatabase)
                SqlStmt.AddStatement()
                SqlStmt.NoTableLocks = True

                ' Set the max number of rows to be returned
                If MyBase.MaxSize > 0 Then SqlStmt.SetLimit(MyBase.MaxSize)

                ' Table name
                SqlStmt.AddTable("[DD_STOCKNOMSPLIT]")

                ' Fields
                SqlStmt.AddField("[ID],[STOCKTYPE],[STOCKITEM]")
                SqlStmt.AddCompanyPredicate(MyBase.TheCompany)
                If MyBase.TheAppMode = AppModes.APPMODE_PURCH Then
                    ' Purchase mode selects rows whose ITEMTYPE is "P". Every other mode selects
                    ' "S". The value is passed as a parameter, and the predicate holds the
                    ' placeholder that AddParameter returns.
                    SqlStmt.AddStatementPredicate($"[ITEMTYPE]={ SqlStmt.AddParameter("P") }")
                Else
                    SqlStmt.AddStatementPredicate($"[ITEMTYPE]={ SqlStmt.AddParameter("S") }")
                End If
                If MyBase.KeyHasBeenSet Then SqlStmt.AddStatementPredicate(MyBase.TheKey)

                ' Set the order
                If Not String.IsNullOrWhiteSpace(MyBase.ListOrderSql) Then
                    SqlStmt.AddOrder(MyBase.ListOrderSql)
                Else
                    ' The default order groups rows by stock type, then stock item, then nominal.
                    SqlStmt.AddOrder("[STOCKTYPE],[STOCKITEM],[NOMINAL]")
                End If

                ' If we are precaching then retrieve all of the fields
                If MyBase.PreCache Then
                    ' These five columns come after the three list columns, so they appear at
                    ' reader positions 3 to 7.
                    SqlStmt.AddField("[NOMINAL],[NOMINAL_ID],[ACCOUNT],[ACCOUNT_ID],[RATE]")
                End If

                ' Retrieve the data
                Using TheNetDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                    Using MyReader As IDalDataReader = TheNetDal.GetReader(SqlStmt)

                        ' Marked as loaded before the rows are read, so an item created while
                        ' reading does not start another load.
                        MarkListAsLoaded()

                        '*** [WARNING] Code sensitive to field order ***
                        '***                      ====               ***
                        While MyReader.HasRows AndAlso MyReader.Read()
                            ' Reader columns 0 to 2 fill list columns 0 to 2, in the order given
                            ' to AddField.
                            Dim NewStockNomSplit As MELRETIXDataListBase.DataListItem = AddNewItemToList()
                            NewStockNomSplit(0) = MyReader.GetValue(0)
                            NewStockNomSplit(1) = MyReader.GetValue(1)
                            NewStockNomSplit(2) = MyReader.GetValue(2)

                            If MyBase.PreCache Then
                                Dim Item As IPSFNetDataItem = LastItemInList()
                                ' Reader positions 3 to 7 map to item field indices 3, 4, 7, 8 and
                                ' 9. For example, the sixth selected column, NOMINAL_ID...
                                ' position 4... goes to field 4, and position 5 goes to field 7.
                                ' Item field indices 5 and 6 are not filled here.
                                Item.InitValue(3, MyReader.GetValue(3))
                                Item.InitValue(4, MyReader.GetValue(4))
                                Item.InitValue(7, MyReader.GetValue(5))
                                Item.InitValue(8, MyReader.GetValue(6))
                                Item.InitValue(9, MyReader.GetValue(7))
                            End If
                        End While
                    End Using
                End Using
            End Using

        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try
        ' The list is marked loaded even after a traced failure, so it keeps whatever rows were
        ' read rather than querying again on every access.
        MarkListAsLoaded()
    End Sub

    Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
        Dim newItem As IPSFNetDataItem = New PSFCI_StockNomSplit()
        ' List columns 0 to 2 are copied into item fields 0 to 2 for the row at this index.
        InitialiseItemKeyField(newItem, 0, index, 0)
        InitialiseItemKeyField(newItem, 1, index, 1)
        InitialiseItemKeyField(newItem, 2, index, 2)
        Return newItem
    End Function


End Class
