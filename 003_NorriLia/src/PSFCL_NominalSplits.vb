''' <summary>
''' Loads DD_NOMINALSPLIT rows for the current company into a list of PSFCI_NominalSplit items,
''' optionally filtered by TheKey and capped by MaxSize. LoadData stores six key columns per row in
''' list slots, and CreateListItem turns those slots into item fields. With PreCache, the remaining
''' columns are written straight into the item just added. New items get their type, value and rate
''' from the SetItemDefaults handler.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_NominalSplits
    Inherits MELRETIXDataListBase

    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_NominalSplit)
        End Get
    End Property

    Protected Overrides Sub LoadData()
        If Not ListHasBeenLoaded Then
            Try
                ' The list is emptied first, so a reload never appends to old rows.
                SetListSizeToZero()
                Using sqlHelper = New MelretixSqlHelper(Me.TheDatabase)
                    sqlHelper.AddStatement()
                    sqlHelper.NoTableLocks = True
                    If Me.MaxSize > 0 Then
                        sqlHelper.SetLimit(Me.MaxSize)
                    End If
                    sqlHelper.AddTable("[DD_NOMINALSPLIT]")
                    ' These six columns are copied into list slots 0 to 5 below in this order;
                    ' keep both in step.
                    sqlHelper.AddField("[ID],[DOCTYPE],[DOCNUM],[REFNO],[NOMINAL],[ACCOUNT]")
                    sqlHelper.AddCompanyPredicate(Me.TheCompany)
                    If Me.KeyHasBeenSet Then
                        sqlHelper.AddStatementPredicate(Me.TheKey)
                    End If
                    If Not String.IsNullOrWhiteSpace(Me.ListOrderSql) Then
                        sqlHelper.AddOrder(Me.ListOrderSql)
                    Else
                        ' Without a caller-supplied order, rows come sorted by nominal code.
                        sqlHelper.AddOrder("[NOMINAL]")
                    End If
                    If Me.PreCache Then
                        ' These nine columns are read by ordinals 6 to 14, so they must follow the
                        ' six key columns and keep this order.
                        sqlHelper.AddField("[LEDGER],[RATE],[TYPE],[VALUE],[DETAIL_ID]," &
                        "[NOMINAL_ID],[ACCOUNT_ID],[NOMINAL_DB_ID],[AUTHUSER]")
                    End If
                    Using theDal = MELRETIXNetDal.CreateInstance(Me.TheSession.DbConnectionString)
                        Using dataReader = theDal.GetReader(sqlHelper)
                            ' The list is flagged loaded before reading. The second call after the
                            ' Try makes sure a failed query also leaves it flagged, with any rows
                            ' read so far, so it is not queried again.
                            Me.MarkListAsLoaded()
                            Do While dataReader.HasRows AndAlso dataReader.Read()
                                Dim newItem As DataListItem = Me.AddNewItemToList()
                                newItem(0) = dataReader.GetValue(0)
                                newItem(1) = dataReader.GetValue(1)
                                newItem(2) = dataReader.GetValue(2)
                                newItem(3) = dataReader.GetValue(3)
                                newItem(4) = dataReader.GetValue(4)
                                newItem(5) = dataReader.GetValue(5)
                                ' If pre-caching then load remaining fields
                                If Me.PreCache Then
                                    ' Precached values go into the last item in the list, the one
                                    ' just added, by field index rather than by slot.
                                    With Me.LastItemInList
                                        .InitValue(PSFCI_NominalSplit.FieldIndices.ciLedger, dataReader.GetValue(6))
                                        .InitValue(PSFCI_NominalSplit.FieldIndices.ciRate, dataReader.GetValue(7))
                                        .InitValue(PSFCI_NominalSplit.FieldIndices.ciType, dataReader.GetValue(8))
                                        .InitValue(PSFCI_NominalSplit.FieldIndices.ciValue, dataReader.GetValue(9))
                                        .InitValue(PSFCI_NominalSplit.FieldIndices.ciDetailId, dataReader.GetValue(10))
                                        .InitValue(PSFCI_NominalSplit.FieldIndices.ciNominalId, dataReader.GetValue(11))
                                        .InitValue(PSFCI_NominalSplit.FieldIndices.ciAccountId, dataReader.GetValue(12))
                                        .InitValue(PSFCI_NominalSplit.FieldIndices.ciDbId, dataReader.GetValue(13))
                                        .InitValue(PSFCI_NominalSplit.FieldIndices.ciAuthUser, dataReader.GetValue(14))
                                    End With
                                End If
                            Loop
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                TraceException(ex)
            End Try
            Me.MarkListAsLoaded()
        End If
    End Sub

    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        '	{ID, DetailID,DocType,DocNum,RefNo,Account,Ledger,Nominal,Rate,Type,
        ' UpCount,Value,NominalID,AccountID,DBID,AuthUser}
        Dim newItem As IPSFNetDataItem = New PSFCI_NominalSplit

        ' Slot numbers differ from field indexes: slot 1 holds DOCTYPE and goes to field 2, and
        ' slot 4 holds NOMINAL and goes to field 7.
        InitialiseItemKeyField(newItem, PSFCI_NominalSplit.FieldIndices.ciId, index, 0)
        InitialiseItemKeyField(newItem, PSFCI_NominalSplit.FieldIndices.ciDocType, index, 1)
        InitialiseItemKeyField(newItem, PSFCI_NominalSplit.FieldIndices.ciDocNum, index, 2)
        InitialiseItemKeyField(newItem, PSFCI_NominalSplit.FieldIndices.ciRefNo, index, 3)
        InitialiseItemKeyField(newItem, PSFCI_NominalSplit.FieldIndices.ciNominal, index, 4)
        InitialiseItemKeyField(newItem, PSFCI_NominalSplit.FieldIndices.ciAccount, index, 5)

        Return newItem
    End Function

    Private Shared Sub PSFCL_NominalSplits_OnSetItemDefaults(ByVal sender As Object, ByVal e As NorriLia.SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
        With e.DataItem
            ' New splits start as type P with zero value and rate.
            .InitValue(PSFCI_NominalSplit.FieldIndices.ciType, "P")
            .InitValue(PSFCI_NominalSplit.FieldIndices.ciValue, 0)
            .InitValue(PSFCI_NominalSplit.FieldIndices.ciRate, 0)
        End With
    End Sub
End Class
