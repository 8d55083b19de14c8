' Loads lists of stock items from the stock item table and creates a PSFCI_StockItem for each row.
' LoadData reads the three key columns of every matching row. When PreCache is set, it also reads
' price, stock and mode-dependent columns and stores them on each new list entry. CreateListItem
' copies the key values into the item's fields. PreCountRows counts matching rows under the same
' key, and a shared handler fills default values whenever the list creates a new item.
Option Explicit On
Imports System.Runtime.InteropServices
Imports MELRETIXLicenceClient.LicenceKeyData
<ComVisibleAttribute(False)> Public Class PSFCL_StockItems
    Inherits MELRETIXDataListBase

    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_StockItem)
        End Get
    End Property

    Public Sub New()
        ' Wires the defaults handler once for each list instance.
        AddHandler SetItemDefaults, AddressOf PSFCL_StockItems_OnSetItemDefaults
    End Sub

    Protected Overrides Sub LoadData()
        'Don't reload if we are fully populated
        If ListHasBeenLoaded Then Exit Sub
        'Can't do anything if we are not attached to the database
        'This can happen in single user mode where some data
        'items are created before the database is available
        If TheAppMode = 0 Then
            ' With no database the list is left empty but marked loaded, so later calls return
            ' early instead of retrying.
            SetListSizeToZero()
            MarkListAsLoaded()
            Exit Sub
        End If
        Try
            SetListSizeToZero()
            'populate the list
            Using sh As New MelretixSqlHelper(TheDatabase)
                sh.AddStatement()
                sh.NoTableLocks = True
                ' A MaxSize of zero or less means no row limit.
                If MaxSize > 0 Then sh.SetLimit(MaxSize)
                sh.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_STKITEM))
                ' Column order matters because the reader loop reads values by position. Columns 0
                ' to 2 are the keys, 3 to 7 the common cached fields, and 8 onward the
                ' mode-dependent ones. Changing an AddField call means changing the matching
                ' GetValue ordinal.
                sh.AddField("[STOCKITEM],[STOCKTYPE],[TITLE]")
                If KeyHasBeenSet Then
                    sh.AddStatementPredicate(TheKey)
                End If
                ' An order set by the caller takes priority; otherwise rows are sorted by stock
                ' type, then stock item.
                If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
                    sh.AddOrder(ListOrderSql)
                Else
                    sh.AddOrder("[STOCKTYPE],[STOCKITEM]")
                End If
                'Add dependent fields
                If PreCache Then
                    sh.AddField("[PRICE],[PRODUCTREF],[QUANTITY],[UNIT],[UNITDP]")
                    ' Distribution mode caches SUPPUNITS and VOLUME at ordinals 8 and 9; every
                    ' other mode caches four different fields at ordinals 8 to 11.
                    If TheAppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST Then
                        sh.AddField("[SUPPUNITS],[VOLUME]")
                    Else
                        sh.AddField("[ITEMSPERBATCH],[PRODUCTTITLE],[LEDGER],[ACCOUNT]")
                    End If
                End If
                Using cn As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString),
                    dr As IDalDataReader = cn.GetReader(sh)
                    ' The list is marked loaded before any row is read and again after the Try. An
                    ' exception while reading still leaves it marked loaded, holding the rows
                    ' added so far.
                    MarkListAsLoaded()
                    Do While dr.HasRows() AndAlso dr.Read
                        'First add the key values
                        With AddNewItemToList()
                            ' Key positions 0 to 2 here are the same positions CreateListItem
                            ' passes to InitialiseItemKeyField.
                            .KeyData(0) = dr.GetValue(0)
                            .KeyData(1) = dr.GetValue(1)
                            .KeyData(2) = dr.GetValue(2)
                            'Now add any extra fields populated from caching
                            If PreCache Then
                                With LastItemInList()
                                    .InitValue(PSFCI_StockItem.FieldIndices.ciPrice, dr.GetValue(3))
                                    .InitValue(PSFCI_StockItem.FieldIndices.ciProductRef, dr.GetValue(4))
                                    .InitValue(PSFCI_StockItem.FieldIndices.ciQuantity, dr.GetValue(5))
                                    .InitValue(PSFCI_StockItem.FieldIndices.ciUnit, dr.GetValue(6))
                                    .InitValue(PSFCI_StockItem.FieldIndices.ciUnitDP, dr.GetValue(7))
                                    If TheAppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST Then
                                        .InitValue(PSFCI_StockItem.FieldIndices.ciSuppUnits, dr.GetValue(8))
                                        .InitValue(PSFCI_StockItem.FieldIndices.ciVolume, dr.GetValue(9))
                                    Else
                                        .InitValue(PSFCI_StockItem.FieldIndices.ciItemsPerBatch, dr.GetValue(8))
                                        .InitValue(PSFCI_StockItem.FieldIndices.ciProductTitle, dr.GetValue(9))
                                        .InitValue(PSFCI_StockItem.FieldIndices.ciLedger, dr.GetValue(10))
                                        .InitValue(PSFCI_StockItem.FieldIndices.ciAccount, dr.GetValue(11))
                                    End If
                                End With
                            End If
                        End With
                    Loop
                End Using
            End Using
        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try
        MarkListAsLoaded()
    End Sub

    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        Dim result As IPSFNetDataItem = New PSFCI_StockItem()
        'Initialise the key values
        InitialiseItemKeyField(result, PSFCI_StockItem.FieldIndices.ciStockItem, index, 0)
        InitialiseItemKeyField(result, PSFCI_StockItem.FieldIndices.ciStockType, index, 1)
        InitialiseItemKeyField(result, PSFCI_StockItem.FieldIndices.ciTitle, index, 2)
        Return result
    End Function

    ''' <summary>
    ''' Counts rows matching the same key as LoadData, without its MaxSize limit. Any error is
    ''' traced and reported as 0.
    ''' </summary>
    Protected Overrides Function PreCountRows() As Integer
        Try
            'Establish db connection
            Using sh As New MelretixSqlHelper(TheDatabase)
                sh.AddStatement()
                sh.NoTableLocks = True
                sh.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_STKITEM))
                sh.AddField("COUNT(*)")
                If KeyHasBeenSet Then
                    sh.AddStatementPredicate(TheKey)
                End If
                Return QueryDataItemInteger(sh, 0)
            End Using
        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try
        Return 0
    End Function

    Private Shared Sub PSFCL_StockItems_OnSetItemDefaults(ByVal sender As Object, ByVal e As SetItemDefaultsEventArgs)
        ' The handler is Shared, so it works only through e.DataItem. A new stock item starts with
        ' unit EACH at zero decimal places, a quantity and both order amounts of 1, the title "New
        ' item", and zero for the other numeric defaults.
        With e.DataItem
            .InitValue(PSFCI_StockItem.FieldIndices.ciProcessTime, 0)
            .InitValue(PSFCI_StockItem.FieldIndices.ciUnit, "EACH")
            .InitValue(PSFCI_StockItem.FieldIndices.ciUnitDP, 0)
            .InitValue(PSFCI_StockItem.FieldIndices.ciQuantity, 1)
            .InitValue(PSFCI_StockItem.FieldIndices.ciPrice, 0)
            .InitValue(PSFCI_StockItem.FieldIndices.ciNetMass, 0)
            .InitValue(PSFCI_StockItem.FieldIndices.ciVolume, 0)
            .InitValue(PSFCI_StockItem.FieldIndices.ciSuppUnits, 0)
            .InitValue(PSFCI_StockItem.FieldIndices.ciTitle, "New item")
            .InitValue(PSFCI_StockItem.FieldIndices.ciOrderMin, 1)
            .InitValue(PSFCI_StockItem.FieldIndices.ciOrderEco, 1)
            .InitValue(PSFCI_StockItem.FieldIndices.ciLeadTime, 0)
        End With
    End Sub
End Class
