' Fills the document-status list from MP_DOCSTATUS once until the list is marked unloaded again.
' LoadData selects status and title, with an optional row limit, the caller's key filter and
' ordering. With PreCache it also reads the nine detail columns and pushes them into each item
' through InitValue. CreateListItem later builds a PSFCI_DocumentStatus for a list position,
' seeding its status and title from that entry.
Imports System.Runtime.InteropServices

<ComVisible(False)> Partial Public Class PSFCL_DocumentStatuses
    Inherits MELRETIXDataListBase

    Protected Overrides Sub LoadData()
        If ListHasBeenLoaded = False Then
            Try
                ' The list is emptied first, so a reload replaces earlier rows instead of
                ' appending to them.
                SetListSizeToZero()
                Using sql As New MelretixSqlHelper(TheDatabase)
                    sql.AddStatement()
                    sql.NoTableLocks = True
                    ' A MaxSize of zero or less means no row limit.
                    If MaxSize > 0 Then
                        sql.SetLimit(MaxSize)
                    End If
                    sql.AddTable("[MP_DOCSTATUS]")
                    sql.AddField("[POPSTATUS],[TITLE]")
                    If KeyHasBeenSet Then
                        sql.AddStatementPredicate(TheKey)
                    End If
                    ' A caller-supplied order replaces the default ordering by status code.
                    If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
                        sql.AddOrder(ListOrderSql)
                    Else
                        sql.AddOrder("[POPSTATUS]")
                    End If
                    If PreCache Then
                        ' The reads below assume columns 0 and 1 are status and title and columns
                        ' 2 to 10 follow this list in order, e.g. DISPUTE at 10.
                        sql.AddField("[SETDETAILS],[SETDOCUMENT],[SETLINKED],[AUTOPRINT],[COMMITAMOUNT],[FIXED],[ADVANCE],[STOCKLINK],[DISPUTE]")
                    End If
                    Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                        Using reader As IDalDataReader = dal.GetReader(sql)
                            ' The list is marked loaded before any row is read and again after the
                            ' Try. If a read fails, the list keeps the rows read so far and
                            ' LoadData does not query again.
                            MarkListAsLoaded()
                            While reader.HasRows AndAlso reader.Read()
                                Dim listItem As DataListItem = AddNewItemToList()
                                listItem(PSFCI_DocumentStatus.FieldIndices.ciStatus) = reader.GetValue(0)
                                listItem(PSFCI_DocumentStatus.FieldIndices.ciTitle) = reader.GetValue(1)
                                If PreCache Then
                                    ' LastItemInList gives the data item behind the row just
                                    ' added, so the precached values land on the matching status.
                                    Dim dataItem As IPSFNetDataItem = LastItemInList()
                                    dataItem.InitValue(PSFCI_DocumentStatus.FieldIndices.ciSetDetails, reader.GetValue(2))
                                    dataItem.InitValue(PSFCI_DocumentStatus.FieldIndices.ciSetDocument, reader.GetValue(3))
                                    dataItem.InitValue(PSFCI_DocumentStatus.FieldIndices.ciSetLinked, reader.GetValue(4))
                                    dataItem.InitValue(PSFCI_DocumentStatus.FieldIndices.ciAutoPrint, reader.GetValue(5))
                                    dataItem.InitValue(PSFCI_DocumentStatus.FieldIndices.ciCommitAmount, reader.GetValue(6))
                                    dataItem.InitValue(PSFCI_DocumentStatus.FieldIndices.ciFixed, reader.GetValue(7))
                                    dataItem.InitValue(PSFCI_DocumentStatus.FieldIndices.ciAdvance, reader.GetValue(8))
                                    dataItem.InitValue(PSFCI_DocumentStatus.FieldIndices.ciStockLink, reader.GetValue(9))
                                    dataItem.InitValue(PSFCI_DocumentStatus.FieldIndices.ciDispute, reader.GetValue(10))
                                End If
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                CUtils.TraceException(ex)
            End Try
            MarkListAsLoaded()
        End If
    End Sub

    Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
        Dim dataItem As IPSFNetDataItem = New PSFCI_DocumentStatus()
        ' Seeds the item's status and title from the list entry at this index, so SetKeyFromData
        ' can build its key without a separate load.
        InitialiseItemKeyField(dataItem, PSFCI_DocumentStatus.FieldIndices.ciStatus, index, 0)
        InitialiseItemKeyField(dataItem, PSFCI_DocumentStatus.FieldIndices.ciTitle, index, 1)
        Return dataItem
    End Function

End Class 'PSFCL_DocumentStatuses
