''' <summary>
''' Loads document detail rows for the current company into a list, reading from the held table when
''' FromHold is set and from the live table otherwise, optionally narrowed by a key and capped by
''' MaxSize. LoadData builds one query, puts the five key columns into each item's key slots, and,
''' when PreCache is on, copies extra columns into numbered value slots whose choice depends on the
''' application mode. CreateListItem later turns a stored row into a PSFCI_DocumentDetail from those
''' key values. PreCountRows repeats the table, company and key filter as a COUNT(*). A defaults
''' handler sets slot 51 to Actual in accounts mode.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCL_DocumentDetails
    Inherits MELRETIXDataListBase

    ''' <summary>
    ''' Runs only while the list is not yet loaded. Any exception is traced and swallowed, and the
    ''' rows read before it stay in the list.
    ''' </summary>
    Protected Overrides Sub LoadData()
        If Not Me.ListHasBeenLoaded Then
            Try
                'initialise the list
                Me.SetListSizeToZero()

                'construct the sql statement
                Using lSql As New MelretixSqlHelper(Me.TheDatabase)
                    lSql.AddStatement()
                    lSql.NoTableLocks = True

                    'set limit if appropriate
                    If Me.MaxSize > 0 Then lSql.SetLimit(Me.MaxSize)

                    ' Both tables are aliased [DT], so every field and order string below works
                    ' unchanged for either source.
                    If Me.FromHold Then
                        lSql.AddTable(Me.TableName(MELRETIXNetSystem.TableNames.TBL_DTLS_HOLD), "[DT]")
                    Else
                        lSql.AddTable(Me.TableName(MELRETIXNetSystem.TableNames.TBL_DTLS), "[DT]")
                    End If

                    ' These five columns must stay first and in this order, because the read loop
                    ' takes them as reader ordinals 0 to 4.
                    lSql.AddField("[DT].[ID],[DT].[DOC_ID],[DT].[DOCTYPE],[DT].[DOCNUM],[DT].[REFNO]")
                    lSql.AddCompanyPredicate(Me.TheCompany)
                    ' Without a key, every row of the company is returned.
                    If Me.KeyHasBeenSet Then lSql.AddStatementPredicate(Me.TheKey)

                    'if order not specified use default
                    If Not String.IsNullOrWhiteSpace(Me.ListOrderSql) Then
                        lSql.AddOrder(Me.ListOrderSql)
                    Else
                        ' Used when ListOrderSql is null, empty or only whitespace.
                        lSql.AddOrder("[DT].[DOCTYPE],[DT].[DOCNUM],[DT].[REFNO]")
                    End If

                    If Me.PreCache Then
                        ' These four columns become ordinals 5 to 8, so each mode's list below
                        ' starts at ordinal 9.
                        lSql.AddField("[DT].[DESCRIPTION],[DT].[DUEDATE],[DT].[TAXTYPE],[DT].[COMMID]")
                        ' If the mode matches no case, only ordinals 0 to 8 are selected and read,
                        ' because the loop switches on the same TheAppMode.
                        Select Case Me.TheAppMode
                            Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                                ' Eleven columns, ordinals 9 to 19, matching the accounts branch
                                ' of the read loop one for one.
                                lSql.AddField("[DT].[DETAILSTATUS],[DT].[ACCOUNT],[DT].[LEDGER],[DT].[NOMINAL],[DT].[ACCCURRENCY],[DT].[DOCCURRENCY],[DT].[VALUE],[DT].[NOMCURRENCY],[DT].[USERVALUE],[DT].[ALLOCATION],[DT].[TRANSACTIONTYPE]")
                            Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                                ' Twelve columns, ordinals 9 to 20, matching the distribution
                                ' branch of the read loop.
                                lSql.AddField("[DT].[ACCOUNT],[DT].[AMOUNT],[DT].[NOMINAL],[DT].[QUANTITY],[DT].[STOCKITEM],[DT].[STOCKTYPE],[DT].[TOTALAMOUNT],[DT].[UNIT],[DT].[VATRATE],[DT].[SOPSTATUS],[DT].[YEARCODE],[DT].[PERIOD]")
                            Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
                                ' Thirteen columns, ordinals 9 to 21, matching the purchase branch
                                ' of the read loop.
                                lSql.AddField("[DT].[PACCOUNT],[DT].[ITEMSPERBATCH],[DT].[PNOMINAL],[DT].[PRICEPERBATCH],[DT].[QUANTITY],[DT].[STOCKITEM],[DT].[STOCKTYPE],[DT].[TOTALCOST],[DT].[UNIT],[DT].[VATRATE],[DT].[POPSTATUS],[DT].[YEARCODE],[DT].[PERIOD]")
                        End Select
                    End If

                    ' The data access object comes from the session's connection string and is
                    ' disposed, with the reader, once reading ends.
                    Using lDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(Me.TheSession.DbConnectionString)
                        'populate the list
                        Using lRdr As IDalDataReader = lDal.GetReader(lSql)
                            Me.MarkListAsLoaded()
                            ' With no rows, HasRows is false and the loop ends at once, leaving
                            ' the list empty but marked loaded.
                            Do While lRdr.HasRows AndAlso lRdr.Read
                                'add item to list
                                Dim lItem As MELRETIXDataListBase.DataListItem = Me.AddNewItemToList()

                                'and initialise the key fields
                                lItem.KeyData(0) = lRdr.GetValue(0) ' id
                                lItem.KeyData(1) = lRdr.GetValue(1) ' docid
                                lItem.KeyData(2) = lRdr.GetValue(2) ' type
                                lItem.KeyData(3) = lRdr.GetValue(3) ' num
                                lItem.KeyData(4) = lRdr.GetValue(4) ' ref

                                If Me.PreCache Then
                                    With Me.LastItemInList
                                        .InitValue(9, lRdr.GetValue(5)) 'desc
                                        .InitValue(10, lRdr.GetValue(6)) 'date
                                        .InitValue(17, lRdr.GetValue(7)) 'vat
                                        .InitValue(49, lRdr.GetValue(8)) 'commid

                                        Select Case Me.TheAppMode
                                            Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                                                .InitValue(14, lRdr.GetValue(9)) 'lstatus
                                                .InitValue(7, lRdr.GetValue(10)) 'acc
                                                .InitValue(6, lRdr.GetValue(11)) 'ledger
                                                .InitValue(5, lRdr.GetValue(12)) 'nom
                                                .InitValue(21, lRdr.GetValue(13)) 'accc
                                                .InitValue(22, lRdr.GetValue(14)) 'doccc
                                                .InitValue(23, lRdr.GetValue(15)) 'value
                                                .InitValue(24, lRdr.GetValue(16)) 'nomc
                                                .InitValue(25, lRdr.GetValue(17)) 'uval
                                                .InitValue(29, lRdr.GetValue(18)) 'alloc
                                                .InitValue(51, lRdr.GetValue(19)) 'trtype

                                            Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                                                .InitValue(7, lRdr.GetValue(9)) 'acc
                                                .InitValue(8, lRdr.GetValue(10)) 'amnt
                                                .InitValue(5, lRdr.GetValue(11)) 'nom
                                                .InitValue(13, lRdr.GetValue(12)) 'qty
                                                .InitValue(15, lRdr.GetValue(13)) 'stk
                                                .InitValue(16, lRdr.GetValue(14)) 'sty
                                                .InitValue(18, lRdr.GetValue(15)) 'tamt
                                                .InitValue(20, lRdr.GetValue(16)) 'unit
                                                .InitValue(45, lRdr.GetValue(17)) 'vatrate
                                                .InitValue(26, lRdr.GetValue(18)) 'sostatus
                                                .InitValue(52, lRdr.GetValue(19)) 'yrcode
                                                .InitValue(53, lRdr.GetValue(20)) 'period

                                            Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
                                                ' PACCOUNT and PNOMINAL go into slots 7 and 5, the
                                                ' same slots that ACCOUNT and NOMINAL fill in the
                                                ' other modes. Users of an item therefore find the
                                                ' account and nominal in one place whatever the
                                                ' mode.
                                                .InitValue(7, lRdr.GetValue(9)) 'acc
                                                .InitValue(11, lRdr.GetValue(10)) 'pitemsbat
                                                .InitValue(5, lRdr.GetValue(11)) 'nom
                                                .InitValue(12, lRdr.GetValue(12)) 'ppbat
                                                .InitValue(13, lRdr.GetValue(13)) 'qty
                                                .InitValue(15, lRdr.GetValue(14)) 'stk
                                                .InitValue(16, lRdr.GetValue(15)) 'sty
                                                .InitValue(19, lRdr.GetValue(16)) 'tcost
                                                .InitValue(20, lRdr.GetValue(17)) 'unit
                                                .InitValue(45, lRdr.GetValue(18)) 'vatrate
                                                .InitValue(26, lRdr.GetValue(19)) 'postatus
                                                .InitValue(52, lRdr.GetValue(20)) 'yrcode
                                                .InitValue(53, lRdr.GetValue(21)) 'period

                                        End Select
                                    End With
                                End If
                            Loop
                            ' Closing the reader here, inside the Using blocks, ends it before the
                            ' data access object is disposed.
                            lRdr.Close()
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                CUtils.TraceException(ex)
            End Try
            ' Marking the list as loaded after an exception as well stops a later call from
            ' running the query again.
            Me.MarkListAsLoaded()
        End If
    End Sub

    ''' <summary>
    ''' Builds the item for list position index from the five key values stored by LoadData, and
    ''' gives it the list's FromHold setting so it matches the list's source.
    ''' </summary>
    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        Dim lItem As IPSFNetDataItem = New PSFCI_DocumentDetail()

        If Me.FromHold Then
            lItem.FromHold = True
        End If

        'set key data - note the item may have been sub-classed
        Me.InitialiseItemKeyField(lItem, 0, index, 0) 'row id
        Me.InitialiseItemKeyField(lItem, 1, index, 1) 'document id
        Me.InitialiseItemKeyField(lItem, 2, index, 2) 'transaction type
        Me.InitialiseItemKeyField(lItem, 3, index, 3) 'transaction number
        Me.InitialiseItemKeyField(lItem, 4, index, 4) 'reference number
        Return lItem
    End Function

    ''' <summary>
    ''' Uses the same table, company and key filter as LoadData but applies no limit, so the count
    ''' can be larger than MaxSize.
    ''' </summary>
    Protected Overrides Function PreCountRows() As Integer
        Try
            Using lSql As New MelretixSqlHelper(Me.TheDatabase)
                lSql.AddStatement()
                lSql.NoTableLocks = True
                If Me.FromHold Then
                    lSql.AddTable(Me.TableName(MELRETIXNetSystem.TableNames.TBL_DTLS_HOLD), "[DT]")
                Else
                    lSql.AddTable(Me.TableName(MELRETIXNetSystem.TableNames.TBL_DTLS), "[DT]")
                End If

                lSql.AddField("COUNT(*)")
                lSql.AddCompanyPredicate(Me.TheCompany)
                If Me.KeyHasBeenSet Then lSql.AddStatementPredicate(Me.TheKey)

                ' The query returns the single COUNT(*) value.
                Return Me.QueryDataItemInteger(lSql, 0)
            End Using
        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try
        ' Reached only after an exception, since the normal path returns inside the Using block.
        Return 0
    End Function

    ''' <summary>Default Transaction Type to Actual for Documents entered before Budget/Forecasting enhancement implemented</summary>
    Private Sub PSFCL_Documents_OnSetItemDefaults(ByVal sender As Object, ByVal e As NorriLia.SetItemDefaultsEventArgs) Handles MyBase.SetItemDefaults
        ' Checks the session's AppMode, whereas LoadData checks TheAppMode.
        If Me.TheSession.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then
            ' Slot 51 is the slot that LoadData fills from TRANSACTIONTYPE when it precaches in
            ' accounts mode.
            e.DataItem.InitValue(51, DocumentTransactionType.Actual)
        End If
    End Sub

    ' The type of the item objects that are held in this list.
    Private Shared ReadOnly Property TheItemType() As Type
        Get
            ' The same type that CreateListItem creates.
            Return GetType(PSFCI_DocumentDetail)
        End Get
    End Property

End Class
