' Fills the document-type range list using the same load-once pattern as the status list. Each
' list row carries only the ID, ordered by DOCTYPE then FIRSTNUMBER unless ListOrderSql is set.
' With PreCache, access and the three numbering fields are read as columns 1 to 4 and pushed into
' each item. CreateListItem builds a PSFCI_DocumentTypeRange from a list position with its ID
' filled in.
Imports System.Runtime.InteropServices

<ComVisible(False)> Partial Public Class PSFCL_DocumentTypeRanges
    Inherits MELRETIXDataListBase

    Protected Overrides Sub LoadData()
        If ListHasBeenLoaded = False Then
            Try
                SetListSizeToZero()
                Using sql As New MelretixSqlHelper(TheDatabase)
                    sql.AddStatement()
                    sql.NoTableLocks = True
                    If MaxSize > 0 Then
                        sql.SetLimit(MaxSize)
                    End If
                    sql.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_DTRNG))
                    sql.AddField("[ID]")
                    If KeyHasBeenSet Then
                        sql.AddStatementPredicate(TheKey)
                    End If
                    If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
                        sql.AddOrder(ListOrderSql)
                    Else
                        ' DOCTYPE is used only for the default ordering and is not one of the
                        ' item's defined fields.
                        sql.AddOrder("[DOCTYPE],[FIRSTNUMBER]")
                    End If
                    If PreCache Then
                        ' The reads below expect ACCESS, FIRSTNUMBER, NEXTNUMBER and LASTNUMBER as
                        ' columns 1 to 4 in this order. COMMID is not precached.
                        sql.AddField("[ACCESS],[FIRSTNUMBER],[NEXTNUMBER],[LASTNUMBER]")
                    End If
                    Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                        Using reader As IDalDataReader = dal.GetReader(sql)
                            ' As in the status list, the list counts as loaded even if reading
                            ' stops on an exception, and LoadData will not query again.
                            MarkListAsLoaded()
                            While reader.HasRows AndAlso reader.Read()
                                Dim listItem As DataListItem = AddNewItemToList()
                                listItem(PSFCI_DocumentTypeRange.FieldIndices.ciId) = reader.GetValue(0)
                                If PreCache Then
                                    Dim dataItem As IPSFNetDataItem = LastItemInList()
                                    dataItem.InitValue(PSFCI_DocumentTypeRange.FieldIndices.ciAccess, reader.GetValue(1))
                                    dataItem.InitValue(PSFCI_DocumentTypeRange.FieldIndices.ciFirstNumber, reader.GetValue(2))
                                    dataItem.InitValue(PSFCI_DocumentTypeRange.FieldIndices.ciNextNumber, reader.GetValue(3))
                                    dataItem.InitValue(PSFCI_DocumentTypeRange.FieldIndices.ciLastNumber, reader.GetValue(4))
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
        Dim dataItem As IPSFNetDataItem = New PSFCI_DocumentTypeRange()
        ' Only the ID is seeded, which is all SetKeyFromData needs to build "[ID]=n" for a later
        ' load.
        InitialiseItemKeyField(dataItem, PSFCI_DocumentTypeRange.FieldIndices.ciId, index, 0)
        Return dataItem
    End Function

End Class 'PSFCL_DocumentTypeRanges
