''' <summary>
''' Loads a list of stock types from the stock type table. It keeps ID, STOCKTYPE, TITLE and NODE as
''' list columns and creates a PSFCI_StockType for a row when it is needed. With PreCache set, eight
''' more columns are read in the same query and written straight into the item's fields by
''' FieldIndices position. PreCountRows counts rows with the same key filter, and new items receive
''' default values through the SetItemDefaults event.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class PSFCL_StockTypes
    Inherits MELRETIXDataListBase

    Public Sub New()
        MyBase.New()
    End Sub

    Private Shared ReadOnly Property TheItemType As Type
        Get
            Return GetType(PSFCI_StockType)
        End Get
    End Property

    '*** Overrides ***
    '******************
    ''' <summary>
    ''' Load the list data.
    ''' </summary>
    Protected Overrides Sub LoadData()
        ' The query runs only once, until the loaded flag is reset.
        If ListHasBeenLoaded Then
            Exit Sub
        End If

        Try
            SetListSizeToZero()

            ' Set up the sql statement
            Using SqlStmt As New MelretixSqlHelper(TheDatabase)
                SqlStmt.AddStatement()
                SqlStmt.NoTableLocks = True

                ' Set the max number of rows to be returned
                If MaxSize > 0 Then SqlStmt.SetLimit(MaxSize)

                ' Table name
                SqlStmt.AddTable(TableName(TableNames.TBL_STKTYPE))

                ' Fields
                SqlStmt.AddField("[ID],[STOCKTYPE],[TITLE],[NODE]")
                ' Without a key the whole table is listed, subject only to MaxSize.
                If KeyHasBeenSet Then SqlStmt.AddStatementPredicate(TheKey)

                ' Set the order
                If Not String.IsNullOrWhiteSpace(value:=ListOrderSql) Then
                    SqlStmt.AddOrder(ListOrderSql)
                Else
                    SqlStmt.AddOrder("[STOCKTYPE]")
                End If

                ' If we are precaching then retrieve all of the fields
                If PreCache Then
                    ' The eight extra columns follow the four list columns, so they occupy reader
                    ' positions 4 to 11.
                    SqlStmt.AddField("[ALLOCATEDQTY],[COSTPRICE],[NAME],[PARENT],[TAXTYPE],[UNIT],[UNITDP],[VATCODE]")
                End If

                ' Retrieve the data
                Using TheNetDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                    Using MyReader As IDalDataReader = TheNetDal.GetReader(SqlStmt)

                        ' Marked as loaded before reading rows, so items created during the read
                        ' do not start a second load.
                        MarkListAsLoaded()

                        '*** [WARNING] Code sensitive to field order ***
                        '***                      ====               ***
                        While MyReader.HasRows AndAlso MyReader.Read()
                            ' List column positions 0 to 3 follow the order of the first AddField
                            ' call, not the FieldIndices numbering.
                            Dim NewItem As DataListItem = AddNewItemToList()
                            NewItem(0) = MyReader.GetValue(0)   ' ID
                            NewItem(1) = MyReader.GetValue(1)   ' Stock Type
                            NewItem(2) = MyReader.GetValue(2)   ' Title
                            NewItem(3) = MyReader.GetValue(3)   ' Node
                            If PreCache Then
                                Dim Item As IPSFNetDataItem = LastItemInList()
                                ' The target indices are FieldIndices values: 2 AllocatedQty, 4
                                ' CostPrice, 10 Name, 13 Parent, 22 TaxType, 24 Unit, 25 UnitDP
                                ' and 26 VatCode. They must stay in step with both the enum and
                                ' the AddField order.
                                Item.InitValue(2, MyReader.GetValue(4))
                                Item.InitValue(4, MyReader.GetValue(5))
                                Item.InitValue(10, MyReader.GetValue(6))
                                Item.InitValue(13, MyReader.GetValue(7))
                                Item.InitValue(22, MyReader.GetValue(8))
                                Item.InitValue(24, MyReader.GetValue(9))
                                Item.InitValue(25, MyReader.GetValue(10))
                                Item.InitValue(26, MyReader.GetValue(11))
                            End If
                        End While
                    End Using
                End Using
            End Using

        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try
        ' The list is marked loaded even when the query fails, so a failed read is not retried on
        ' every access.
        MarkListAsLoaded()
    End Sub

    Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
        Dim newItem As IPSFNetDataItem = New PSFCI_StockType()
        ' Maps list columns to item fields. Column 2 (TITLE) goes to ciTitle, which is 23, and
        ' column 3 (NODE) goes to ciNode, which is 11.
        InitialiseItemKeyField(newItem, PSFCI_StockType.FieldIndices.ciId, index, 0)
        InitialiseItemKeyField(newItem, PSFCI_StockType.FieldIndices.ciStockType, index, 1)
        InitialiseItemKeyField(newItem, PSFCI_StockType.FieldIndices.ciTitle, index, 2)
        InitialiseItemKeyField(newItem, PSFCI_StockType.FieldIndices.ciNode, index, 3)
        Return newItem
    End Function

    Protected Overrides Function PreCountRows() As Integer
        Try
            Using SqlStmt As New MelretixSqlHelper(TheDatabase)
                SqlStmt.AddStatement()
                SqlStmt.NoTableLocks = True
                SqlStmt.AddTable(TableName(TableNames.TBL_STKTYPE))
                ' Counts every row that matches the key, without applying MaxSize, so the count
                ' can be larger than the number of rows LoadData returns.
                SqlStmt.AddField("COUNT(*)")
                If KeyHasBeenSet Then SqlStmt.AddStatementPredicate(TheKey)
                Return QueryDataItemInteger(SqlStmt, 0)
            End Using
        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try
        ' Reached only after a traced failure, so an error is reported as zero rows.
        Return 0
    End Function

    Private Shared Sub PSFCL_StockTypes_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
        ' Sets the starting values for items added to this list. UnitDP is given as a Long,
        ' because the field is defined as an integer type.
        Dim NewItem As IPSFNetDataItem = e.DataItem
        NewItem.InitValue(PSFCI_StockType.FieldIndices.ciTitle, "New Item")
        NewItem.InitValue(PSFCI_StockType.FieldIndices.ciName, "STOCK")
        NewItem.InitValue(PSFCI_StockType.FieldIndices.ciUnit, "Each")
        NewItem.InitValue(PSFCI_StockType.FieldIndices.ciUnitDP, CLng(0))
        NewItem.InitValue(PSFCI_StockType.FieldIndices.ciDiminishing, "N")
        NewItem.InitValue(PSFCI_StockType.FieldIndices.ciPrintStatus, "N")
    End Sub
End Class
