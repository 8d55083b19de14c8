' Writes a document's pending changes back to the database: it deletes detail lines marked for
' deletion along with their dependent rows, builds commitment inserts and deletes for nominal
' splits, and updates the header columns of an edited document. Each writer method collects its
' statements in one MelretixSqlHelper and sends them with a single ExecQuery. That work sits
' between BeginEventQueue/BeginDocumentEventQueue and their End calls, which receive the success
' flag, all inside an Errors.BeginUse/EndUse pair. Commitment amounts come from GetValueOfSplit,
' reduced by GetLinkedActualValue, which walks linked detail lines back to invoices. Caught
' failures are logged and returned as False, and deadlock messages set _deadLockError.
Imports System.Data.SqlClient
Imports NorriLia.PositionsForString

Partial Public Class PSFBO_Documents
    Inherits PSFBO_Documents_Base

    ''' <summary>
    ''' Delete MELRETIX details of a document
    ''' </summary>
    ''' <param name="documentDataItem">data item referring to document to be deleted</param>
    ''' <returns>
    ''' True, if successful
    ''' </returns>
    Private Function DeleteMELRETIXDetails_SalesPurch(ByVal documentDataItem As IPSFNetDataItem) As Boolean
        ' These precondition checks run before any queue or error scope is opened, so their
        ' exceptions reach the caller directly and the Finally block below never runs for them.
        If Not documentDataItem.HasSession Then
            Throw New MelretixNullSessionStateException(TypeName(documentDataItem))
        ElseIf ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_NONE Then
            ' A mode of NONE is rejected up front because the per-line event chosen below depends
            ' on the mode being a real application mode.
            Throw New MelretixInvalidModeException(MELRETIXErrors.FormatMessage(MELRETIXErrors.PSFERR_APPMODE_NONE, ContextUtilities.Session.AppMode))
        End If

        ' success is set to False only in the Catch blocks. The Finally block passes it on when
        ' the event queues are closed, and the method returns it.
        Dim success As Boolean = True
        Try
            ' Both queues are opened inside the Try and closed in reverse order in Finally, so
            ' events queued for deleted lines end with the same outcome as the SQL.
            BeginEventQueue()
            BeginDocumentEventQueue()

            ' Paired with Errors.EndUse in Finally, so the error scope is closed on both success
            ' and failure.
            Errors.BeginUse()


            Dim detailsDataList As IPSFNetDataList

            ' The detail lines come from the document's associated PSFDT_DOCDETAIL list, and the
            ' loop below works over that list.
            detailsDataList = documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)

            Dim detailDataItem As IPSFNetDataItem
            ' Original values are used so the key names the stored document even if the user has
            ' edited its type or number in memory.
            Dim documentType As String = DataOriginalValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciDocType)
            Dim documentNumber As Int32 = DataOriginalValueAsInt(documentDataItem, PSFCI_Document.FieldIndices.ciDocNum)
            ' The company comes from the document item itself rather than from the session.
            Dim companyCode As String = DataItemCompany(documentDataItem)

            Dim anyDeleted As Boolean = False

            ' With company "C1", type "PO" and number 42 the key is "C1|PO|42". Each deleted
            ' line's event appends a further "|value" to it.
            Dim documentActualKey As String = String.Format("{0}|{1}|{2}", companyCode, documentType, documentNumber)

            ' Delete details that are marked for deletion here, at this level; the MELRETIX handles the details' VAT-items etc
            ' Also delete and MELRETIX Nominal Split details here, so that a (user-abandoned) new transaction line that
            ' is rolled back is handled
            Dim relatedDetails As IPSFNetDataList

            ' One helper collects the delete statements for every marked line. Nothing is sent to
            ' the database until the single ExecQuery after the loop, and Using disposes the
            ' helper afterwards.
            Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                ' The loop counts from 1 and indexes with i - 1. An empty list skips the loop, so
                ' anyDeleted stays False and no query is run.
                For i As Integer = 1 To detailsDataList.Count
                    If Not success Then Exit For ' something went wrong

                    detailDataItem = detailsDataList.Item(i - 1)

                    ' Only lines in the FORDELETION state produce statements. Lines in any other
                    ' state are left as they are.
                    If (detailDataItem.State = DataStates.PSFDS_FORDELETION) Then
                        ' The original ID is used because it is the key of the stored row, which
                        ' is what the deletes must match.
                        Dim detailId As Integer = DataOriginalValueAsInt(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciId)

                        sql.DefaultDatabase = ContextUtilities.Session.ActiveDatabase

                        ' The line's comment removal is added first, using the comment id
                        ' currently on the detail item.
                        ZapCommentSql(sql, DataValueAsInt(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciCommId))

                        ' Dependent rows are deleted before the detail row itself, in this order:
                        ' user field values, commitments, nominal splits, this line's outgoing
                        ' references, references to it from related lines, and finally the detail
                        ' row.
                        sql.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                        sql.AddTable(PSFBO_Documents_Base.DetailUserfieldValueTable(False))
                        sql.AddStatementPredicate("[DETAIL_ID]=" & sql.AddParameter(detailId))

                        sql.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                        ' Commitments are matched on both DETAIL_ID and the document's original
                        ' type.
                        sql.AddTable("[M_COMMITMENTS]")
                        sql.AddStatementPredicate("[DETAIL_ID]=" & sql.AddParameter(detailId))
                        sql.AddStatementPredicate("[DOCTYPE]=" & sql.AddParameter(documentType))

                        sql.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                        sql.AddTable("[DD_NOMINALSPLIT]")
                        sql.AddStatementPredicate("[DETAIL_ID]=" & sql.AddParameter(detailId))

                        sql.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                        sql.AddTable(PSFBO_Documents_Base.DetailRefTable())
                        ' References in which this line is the source are matched by its reference
                        ' number, not by its ID.
                        sql.AddStatementPredicate("[REFNOFROM]=" & sql.AddParameter(DataValueAsInt(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciRefNo)))

                        ' in the MELRETIX_DOCDETAILREF table, also delete the reference to 
                        ' this detail line from any other Detail lines' 'references to' lists
                        relatedDetails = detailDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL2)
                        ' Each related line adds one delete for the reference row whose source is
                        ' that line and whose target is this one. An empty related list adds
                        ' nothing.
                        For q As Integer = 0 To relatedDetails.Count - 1
                            sql.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                            sql.AddTable(PSFBO_Documents_Base.DetailRefTable())
                            sql.AddStatementPredicate(String.Format("[REFNOFROM]={0} AND [REFNOTO]={1}", sql.AddParameter(DataValueAsInt(relatedDetails.Item(q), PSFCI_DocumentDetail.FieldIndices.ciRefNo)), sql.AddParameter(DataValueAsInt(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciRefNo))))
                        Next

                        ' The detail row goes last, after all rows that point to it have been
                        ' queued for deletion.
                        sql.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                        sql.AddTable(PSFBO_Documents_Base.DetailTable())
                        sql.AddStatementPredicate("[ID]=" & sql.AddParameter(detailId))

                        ' A document-level event for the removed line is queued with no field name
                        ' and an index of -1, in contrast to the named field events used for
                        ' header updates.
                        QueueDocumentEvent(documentDataItem, detailDataItem, Nothing, -1)
                        ' In DIST mode a SalesDetail delete event is queued with the stock item
                        ' appended to the key. In every other mode that got past the check above,
                        ' a PurchasingDetail event is queued with the tax field appended, for
                        ' example "C1|PO|42|" followed by that field's original value.
                        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST Then
                            MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.SalesDetail, PSFBO_Misc_Base.MELRETIXEventType.Delete, detailId, String.Format("{0}|{1}", documentActualKey, DataOriginalValueAsStr(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciStockItem)))
                        Else
                            MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.PurchasingDetail, PSFBO_Misc_Base.MELRETIXEventType.Delete, detailId, String.Format("{0}|{1}", documentActualKey, DataOriginalValueAsStr(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciTax)))
                        End If

                        ' Flag an actual delete
                        anyDeleted = True
                    End If
                Next

                ' if any line has been deleted, execute the collected statements here
                If anyDeleted Then ExecQuery(sql)
            End Using
        Catch driveDisplayerException As MelretixDataAccessLayerException ' DbLayer error - either MISC op return or Dbase, nevertheless quite an error
            ' Data-access failures are logged without the generic function-failed code. The
            ' deadlock check for them reads the inner exception's message.
            CUtils.TraceException(driveDisplayerException)
            success = False
            Errors.LogException(driveDisplayerException)
            ' A deadlock marker found anywhere in the message, compared case-insensitively, sets
            ' _deadLockError. The method still returns False.
            If driveDisplayerException.InnerException.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True
        Catch ex As Exception
            ' Any other exception is logged with PSFERR_FUNC_FAILED, and its own message is
            ' checked for the deadlock marker.
            CUtils.TraceException(ex)
            success = False
            Errors.LogException(ex, MELRETIXErrors.PSFERR_FUNC_FAILED)
            If ex.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True
        Finally
            ' The queues are closed in the reverse of their opening order, each told whether the
            ' work succeeded.
            EndDocumentEventQueue(success)
            EndEventQueue(success)

            ' Closes the error scope opened before the loop.
            Errors.EndUse()
        End Try

        ' Returns True only if no exception was caught. The precondition exceptions above are not
        ' caught and are never turned into False.
        Return success
    End Function

    ''' <summary>
    ''' Adds one INSERT into M_COMMITMENTS for the outstanding value of a split on a detail line,
    ''' converted to base currency. It adds nothing when the value left after linked actuals is
    ''' zero.
    ''' </summary>
    Private Sub AddCommitmentSQL(ByVal sql As MelretixSqlHelper,
                                 ByVal detailLine As IPSFNetDataItem,
                                 ByVal split As IPSFNetDataItem,
                                 ByVal documentDate As Date,
                                 ByVal currency As String)
        ' A missing split, a missing line, or a line already marked for deletion adds no
        ' statement.
        If split Is Nothing OrElse detailLine Is Nothing OrElse detailLine.State = DataStates.PSFDS_FORDELETION Then
            'No details or already deleted, nothing to do.
            Return
        End If
        'Is this a linked split, in which case, is it from this database?
        Dim dbId As Integer = DataValueAsInt(split, PSFCI_NominalSplit.FieldIndices.ciDbId)
        ' A negative database id counts as a local split. A non-negative id that differs from the
        ' active database marks a linked split owned elsewhere, and no commitment is written for
        ' it here.
        If dbId >= 0 AndAlso dbId <> ContextUtilities.Session.ActiveDatabaseId Then
            'This is a linked split from a different database, get out
            Return
        End If
        'Calculate the value
        Dim valueOfSplit As Decimal = GetValueOfSplit(detailLine, split)

        Dim linkedActual As Decimal

        ' When the line has several splits, linked actuals are matched to this split's nominal id.
        ' With a single split, Integer.MinValue makes GetLinkedActualValue use each invoice line's
        ' whole total cost.
        If detailLine.AssocList(DataTypes.PSFDT_NOMSPLIT).Count > 1 Then
            linkedActual = GetLinkedActualValue(detailLine, DataValueAsInt(split, PSFCI_NominalSplit.FieldIndices.ciNominalId))
        Else
            linkedActual = GetLinkedActualValue(detailLine, Integer.MinValue)
        End If

        ' The actual is subtracted and the result is clamped so the sign never flips. A split of
        ' 100 with an actual of 30 gives 70, while an actual of 120 gives 0. A split of -50 with
        ' an actual of -80 gives 30, which is clamped to 0.
        If linkedActual <> 0 Then
            'Reduce the commitment amount! E.g, user has done a Goods Receipt (Actual value) that reduces the Outstanding Value.
            If valueOfSplit >= 0D Then
                valueOfSplit = valueOfSplit - linkedActual
                If (valueOfSplit < 0D) Then valueOfSplit = 0D
            Else
                valueOfSplit = valueOfSplit - linkedActual
                If (valueOfSplit > 0D) Then valueOfSplit = 0D
            End If
        End If

        ' No row is written for a zero commitment.
        If valueOfSplit = 0 Then Return 'Nothing to commit
        'Convert to base currency
        If Not String.IsNullOrWhiteSpace(currency) Then
            ' dummy only receives ConvertCurrency's extra output, which is not used here. A blank
            ' currency leaves the value unconverted.
            Dim dummy As Decimal = 0
            valueOfSplit = ConvertCurrency(valueOfSplit, currency, documentDate, CurrencyConversionDirection.FromCurrencyToBase, dummy)
        End If
        'Build the Commitment insert statement
        sql.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
        ' Every column below is set through a parameter or value added to this one INSERT, which
        ' runs only when the caller executes the helper.
        sql.AddTable("M_COMMITMENTS")
        ' The company comes from the active session, not from the detail line.
        sql.AddValue("[COMPANYCODE]", sql.AddParameter(ContextUtilities.Session.ActiveCompany))
        sql.AddValue("[DOCTYPE]", sql.AddParameter(DataValueAsStr(detailLine, PSFCI_DocumentDetail.FieldIndices.ciDocType)))
        sql.AddValue("[DOCNUM]", sql.AddParameter(DataValueAsInt(detailLine, PSFCI_DocumentDetail.FieldIndices.ciDocNum)))
        sql.AddValue("[REFNO]", sql.AddParameter(DataValueAsInt(detailLine, PSFCI_DocumentDetail.FieldIndices.ciRefNo)))
        sql.AddValue("[LEDGER]", sql.AddParameterN(DataValueAsStr(split, PSFCI_NominalSplit.FieldIndices.ciLedger)))
        sql.AddValue("[NOMINAL]", sql.AddParameter(DataValueAsStr(split, PSFCI_NominalSplit.FieldIndices.ciNominal)))
        sql.AddValue("[NOMINAL_ID]", sql.AddParameter(DataValueAsInt(split, PSFCI_NominalSplit.FieldIndices.ciNominalId)))
        sql.AddValue("[ACCOUNT]", sql.AddParameterN(DataValueAsStr(split, PSFCI_NominalSplit.FieldIndices.ciAccount)), True)
        sql.AddValue("YEARCODE", sql.AddParameterN(DataValueAsStr(detailLine, PSFCI_DocumentDetail.FieldIndices.ciYearCode)), True)
        sql.AddValue("PERIOD", sql.AddParameterN(DataValueAsStr(detailLine, PSFCI_DocumentDetail.FieldIndices.ciPeriod)), True)
        ' -1 is passed as the default when the line has no detail ID value.
        sql.AddValue("[DETAIL_ID]", sql.AddParameter(DataValueAsInt(detailLine, PSFCI_DocumentDetail.FieldIndices.ciId, -1)))
        ' COMMITVAL holds the value after the actual reduction and any base-currency conversion.
        sql.AddValue("COMMITVAL", sql.AddParameter(valueOfSplit))
    End Sub

    ''' <summary>
    ''' Sums the actual value already invoiced against a line by walking its PSFDT_DOCDETAIL links.
    ''' A line of type "INV" is a leaf and contributes, while any other linked line is recursed
    ''' into. It returns 0 outside PURCH mode or for a missing line.
    ''' </summary>
    Private Shared Function GetLinkedActualValue(ByVal startingDetailLine As IPSFNetDataItem,
                                                 Optional ByVal nominalId As Integer = Integer.MinValue) As Decimal
        If startingDetailLine Is Nothing OrElse ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_PURCH Then Return 0

        'Work back through the document tree until we get to an invoice (which has a GR reference, which in turn has an actual value
        Dim returnValue As Decimal = 0
        For Each refTo As IPSFNetDataItem In startingDetailLine.AssocList(DataTypes.PSFDT_DOCDETAIL)
            ' For example, if a starting line links to one non-invoice line, which links to
            ' invoice lines with total costs of 40 and 25, the result is 65.
            Dim docType As String = DataValueAsStr(refTo, PSFCI_DocumentDetail.FieldIndices.ciDocType)
            ' The type is compared exactly as "INV", so a case difference is treated as a
            ' non-invoice line and recursed into.
            If docType = "INV" Then
                'Get the Actual for the split being reduced
                If nominalId = Integer.MinValue Then
                    'Maybe being called the pre-PSFNB-233 way, just do the whole value
                    returnValue += DataValueAsDecimal(refTo, PSFCI_DocumentDetail.FieldIndices.ciTotalCost)
                Else
                    'Find the individual matching splits
                    For Each spl As IPSFNetDataItem In refTo.AssocList(DataTypes.PSFDT_NOMSPLIT)
                        'Work out the value of the split in this line.
                        If DataValueAsInt(spl, 12) = nominalId Then returnValue += GetValueOfSplit(refTo, spl)
                    Next
                End If
            Else
                ' The same nominal id is passed down, so filtering by split applies at every depth
                ' of the walk.
                returnValue += GetLinkedActualValue(refTo, nominalId)
            End If
        Next
        ' Returns the sum across all linked lines, or 0 if the line has no links.
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns a split's amount. A type of "A" means the stored value is the amount itself.
    ''' Otherwise the split is a proportion of the line value, rounded to two decimals.
    ''' </summary>
    Private Shared Function GetValueOfSplit(ByVal detail As IPSFNetDataItem, ByVal split As IPSFNetDataItem) As Decimal
        ' A missing detail or split yields 0 rather than an exception.
        If detail Is Nothing OrElse split Is Nothing Then Return 0

        If DataValueAsStr(split, PSFCI_NominalSplit.FieldIndices.ciType) = "A" Then
            'It's the whole value, not a percentage
            Return DataValueAsDecimal(split, PSFCI_NominalSplit.FieldIndices.ciValue)
        End If

        'It's a percentage of the line value.
        Dim lineValue As Decimal
        ' The line value is the total amount in DIST mode and the total cost in every other mode.
        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST Then
            lineValue = DataValueAsDecimal(detail, PSFCI_DocumentDetail.FieldIndices.ciTotalAmount)
        Else
            lineValue = DataValueAsDecimal(detail, PSFCI_DocumentDetail.FieldIndices.ciTotalCost)
        End If
        Dim percentage As Decimal = DataValueAsDecimal(split, 8)
        ' The stored figure is divided by 100 and applied to the line value. A line value of 250
        ' and a figure of 40 give 100.00, and 99.99 with 12.5 gives 12.49875, which rounds to
        ' 12.50.
        Return CUtils.Round(lineValue * (percentage / 100), 2)

    End Function

    ''' <summary>
    ''' Adds a DELETE for the commitment of one split. It adds nothing for a missing helper or
    ''' split, for a split linked from another database, or when the split's commitment item
    ''' state is not OK.
    ''' </summary>
    Private Shared Sub AddSqlToDeleteNomSplitCommitment(ByVal sql As MelretixSqlHelper, ByVal split As IPSFNetDataItem)
        If sql Is Nothing OrElse split Is Nothing Then Return
        'Is this a linked split from a different database, in which case, don't delete the commitment. It's our own we want to remove, if it's still ours to delete!
        Dim dbId As Integer = DataValueAsInt(split, PSFCI_NominalSplit.FieldIndices.ciDbId, -1)
        If dbId >= 0 AndAlso dbId <> ContextUtilities.Session.ActiveDatabaseId Then Return
        If split.AssocItem(DataTypes.PSFDT_COMMITMENT).State = DataStates.PSFDS_OK Then
            sql.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
            sql.AddTable("[M_COMMITMENTS]")
            ' Original doc type, reference number and nominal id are used so the delete matches
            ' the stored commitment row even after the split has been edited in memory.
            sql.AddStatementPredicate(String.Format("[DOCTYPE]={0} AND [REFNO]={1} AND [NOMINAL_ID]={2}", sql.AddParameter(DataOriginalValueAsStr(split, PSFCI_NominalSplit.FieldIndices.ciDocType)), sql.AddParameter(DataOriginalValueAsInt(split, PSFCI_NominalSplit.FieldIndices.ciRefNo)), sql.AddParameter(DataOriginalValueAsInt(split, PSFCI_NominalSplit.FieldIndices.ciNominalId))))
            Dim acc As String
            acc = DataValueAsStr(split, PSFCI_NominalSplit.FieldIndices.ciAccount)
            ' The account predicate is added only when the current account is not blank. Otherwise
            ' every account matching the other predicates is covered.
            If Not String.IsNullOrWhiteSpace(acc) Then sql.AddStatementPredicate("[ACCOUNT]=" & sql.AddParameter(acc))
            ' Restricts the delete to the active session's company.
            sql.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
        End If
    End Sub

    ''' <summary>
    ''' Looks up the reference number of a stored detail line by its ID. Integer.MinValue acts as
    ''' the "none" value both for input and output.
    ''' </summary>
    Private Shared Function RefNoFromDetailId(ByVal detailId As Integer) As Integer
        If detailId = Integer.MinValue Then Return Integer.MinValue

        Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            ' Builds a single-row SELECT of [REFNO] from the detail table.
            sql.AddBasicSelectStatement(PSFBO_Documents_Base.DetailTable(), 1, "[REFNO]")
            sql.AddStatementPredicate("[ID]=" & sql.AddParameter(detailId))

            ' Integer.MinValue is passed as the fallback result of the query.
            Return MELRETIXBusinessObjectBase.QueryDataItemInteger(sql, Integer.MinValue)

        End Using
    End Function

    ''' <summary>
    ''' Update ps document's data from  data item
    ''' </summary>
    ''' <param name="documentDataItem">Data item containing information for document</param>
    ''' <returns></returns>
    Private Function UpdatePsDocumentData(ByVal documentDataItem As IPSFNetDataItem) As Boolean
        ' Throws before the error scope and queues are opened, so this failure propagates to the
        ' caller instead of being returned as False.
        If Not documentDataItem.HasSession Then
            Throw New MelretixNullSessionStateException(TypeName(documentDataItem))
        End If

        Dim success As Boolean = True

        ' The hold table is chosen for the HOLD and TEMPLATE posting destinations, but only in ACC
        ' mode. The flag selects the table to update, whether AUTHSTATUS is written, and which ACC
        ' event type is queued.
        Dim holdTable As Boolean = (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD) OrElse _
                                   (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE)

        If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then holdTable = False

        ' Opened before the Try and closed in Finally, so every path through the Try ends the
        ' error scope.
        Errors.BeginUse()
        Try
            BeginEventQueue()
            BeginDocumentEventQueue()
            ' The original value read here is used both as the UPDATE key and as the id on the
            ' queued change event.
            Dim documentId As Integer = DataOriginalValueAsInt(documentDataItem, 0)
            ' Comment data is saved before the UPDATE is built. COMMID is written below only if
            ' the item reports a changed comment id.
            SaveCommentData(documentDataItem, PSFCI_Document.FieldIndices.ciCommId)

            Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                ' The AddValue calls on this statement pass either names returned by AddParameter
                ' or raw SQL expressions such as getdate() and [UPCOUNT]+1.
                sql.NoAutoValueParameters = True
                sql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                sql.AddTable(PSFBO_Documents_Base.DocumentTable(holdTable))

                ' The UPDATE is limited to the single row with this id.
                sql.AddStatementPredicate("[ID]=" & sql.AddParameter(documentId))

                ' only these fields should ever be changed under these circumstances. Edit only in PS anyway, not in MELRETIX SOP etc
                If Not Options.PreserveInputDate Then
                    ' In ACC mode the current input date and time are copied into the PREVIOUS
                    ' columns. Because SQL Server reads right-hand column references in a SET as
                    ' pre-update values, this copy is not affected by the overwrite that follows
                    ' in the same statement.
                    If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then
                        sql.AddValue("[PREVIOUSDATE]", "[INPUTDATE]")
                        sql.AddValue("[PREVIOUSTIME]", "[INPUTTIME]")
                    End If
                    'Delete routine will restore it to the value other applications used
                    sql.AddValue("[INPUTDATE]", "convert(nvarchar(11),getdate(),106)")
                    ' Both stamps use the database server's clock, not the client's.
                    sql.AddValue("[INPUTTIME]", "getdate()")
                    ' The user stamp is updated together with the input date and time, and all
                    ' three are skipped when PreserveInputDate is set.
                    sql.AddValue("[USERID]", sql.AddParameter(ContextUtilities.Session.LoggedUserId))
                End If

                ' Each column is written only when its field reports a change, so unchanged
                ' columns keep their stored values. Most changes also queue a document event
                ' labelled with a display name.
                If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciDocDate) Then
                    sql.AddValue("[DOCDATE]", sql.AddParameter(DataValueAsDate(documentDataItem, PSFCI_Document.FieldIndices.ciDocDate)))
                End If

                ' A changed comment id is written without queuing any event.
                If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciCommId) Then sql.AddValue("[COMMID]", sql.AddParameter(DataValueAsInt(documentDataItem, PSFCI_Document.FieldIndices.ciCommId)))

                If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciDocYear) Then
                    ' Year and period changes are written as text columns, each paired with its
                    ' own event.
                    sql.AddValue("[YEARCODE]", sql.AddParameterN(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciDocYear)))
                    QueueDocumentEvent(documentDataItem, Nothing, "Year", PSFCI_Document.FieldIndices.ciDocYear)
                End If

                If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciDocPeriod) Then
                    sql.AddValue("[PERIOD]", sql.AddParameterN(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciDocPeriod)))
                    QueueDocumentEvent(documentDataItem, Nothing, "Period", PSFCI_Document.FieldIndices.ciDocPeriod)
                End If

                If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciUF1) Then
                    ' The three user fields follow the same pattern, one column and one event
                    ' each.
                    sql.AddValue("[USERFIELD1]", sql.AddParameterN(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciUF1)))
                    QueueDocumentEvent(documentDataItem, Nothing, "User Field 1", PSFCI_Document.FieldIndices.ciUF1)
                End If

                If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciUF2) Then
                    sql.AddValue("[USERFIELD2]", sql.AddParameterN(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciUF2)))
                    QueueDocumentEvent(documentDataItem, Nothing, "User Field 2", PSFCI_Document.FieldIndices.ciUF2)
                End If

                If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciUF3) Then
                    sql.AddValue("[USERFIELD3]", sql.AddParameterN(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciUF3)))
                    QueueDocumentEvent(documentDataItem, Nothing, "User Field 3", PSFCI_Document.FieldIndices.ciUF3)
                End If

                'AUTHUSER is updated by MELRETIX.
                If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciAuthUser) OrElse
                   documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciAuthStatus) Then
                    ' AUTHUSER is rewritten when either the user or the status changed. AUTHSTATUS
                    ' is skipped for the hold table.
                    sql.AddValue("[AUTHUSER]", sql.AddParameterN(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciAuthUser)))
                    If Not holdTable Then
                        sql.AddValue("[AUTHSTATUS]", sql.AddParameterN(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciAuthStatus)))
                    End If
                End If

                ' The currency column is written only in ACC mode.
                If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciCurrency) Then
                        sql.AddValue("[CURRENCY]", sql.AddParameterN(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciCurrency)))
                    End If
                End If

                'This update concerns the header part of the MELRETIX table, but the data logically belongs to detail level (nominal, sales/purch. amount)
                If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_NONE Then
                    ' This block covers every mode except NONE and writes shared header columns
                    ' such as nominal, contact, location and person.
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciNominal) Then
                        'Updates on the content (empty if more than one) of the "Nominal" field
                        sql.AddValue("[NOMINAL]", sql.AddParameterN(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciNominal)))
                        QueueDocumentEvent(documentDataItem, Nothing, "Nominal", PSFCI_Document.FieldIndices.ciNominal)
                    End If
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciContact) Then
                        sql.AddValue("[CONTACTCODE]", sql.AddParameterN(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciContact)))
                        QueueDocumentEvent(documentDataItem, Nothing, "Contact Code", PSFCI_Document.FieldIndices.ciContact)
                    End If
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciLocation) Then
                        sql.AddValue("[LOCATION]", sql.AddParameterN(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciLocation)))
                        QueueDocumentEvent(documentDataItem, Nothing, "Location", PSFCI_Document.FieldIndices.ciLocation)
                    End If
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciPerson) Then
                        sql.AddValue("[PERSON]", sql.AddParameter(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciPerson)))
                        QueueDocumentEvent(documentDataItem, Nothing, "Person", PSFCI_Document.FieldIndices.ciPerson)
                    End If

                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciReqDate) Then
                        sql.AddValue("[REQUIREDDATE]", sql.AddParameter(DataValueAsDate(documentDataItem, PSFCI_Document.FieldIndices.ciReqDate, False)))
                    End If

                    ' -1 is passed as the default settlement amount when the field has no value.
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciSAmount) Then sql.AddValue("[SETTLEMENTAMOUNT]", sql.AddParameter(DataValueAsDecimal(documentDataItem, PSFCI_Document.FieldIndices.ciSAmount, -1)))
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciSourceRef) Then
                        sql.AddValue("[SOURCEREF]", sql.AddParameter(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciSourceRef)))
                        ' The source reference is labelled "Customer Ref." in its event.
                        QueueDocumentEvent(documentDataItem, Nothing, "Customer Ref.", PSFCI_Document.FieldIndices.ciSourceRef)
                    End If
                    ' In every mode except NONE the counter is incremented on each update, even
                    ' when no other field changed, for example from 5 to 6.
                    sql.AddValue("[UPCOUNT]", "[UPCOUNT]+1")
                End If

                ' DIST-only columns: ACCOUNT from the account field, DELIVERYCOST, NOTES and
                ' SOPSTATUS.
                If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST Then
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciAccount) Then
                        sql.AddValue("[ACCOUNT]", sql.AddParameterN(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciAccount)))
                        QueueDocumentEvent(documentDataItem, Nothing, "Account", PSFCI_Document.FieldIndices.ciAccount)
                    End If
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciExtraCost) Then
                        ' A missing value is written as 0.
                        sql.AddValue("[DELIVERYCOST]", sql.AddParameter(DataValueAsDecimal(documentDataItem, PSFCI_Document.FieldIndices.ciExtraCost, 0)))
                        QueueDocumentEvent(documentDataItem, Nothing, "Delivery Cost", PSFCI_Document.FieldIndices.ciExtraCost)
                    End If

                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciNotes) Then
                        sql.AddValue("[NOTES]", sql.AddParameter(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciNotes)))
                    End If

                    'Have to know more about timing of writing header vs. detail OS etc. with respect to this implicit update of header status value. E.g, events are fired by MELRETIX on all documents.
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciOpStatus) Then
                        sql.AddValue("[SOPSTATUS]", sql.AddParameter(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciOpStatus)))
                        QueueDocumentEvent(documentDataItem, Nothing, "Status", PSFCI_Document.FieldIndices.ciOpStatus)
                    End If
                End If     'APPMODE_DIST

                ' In PURCH mode ACCOUNT is filled from the second location field rather than the
                ' account field, the status goes to POPSTATUS, and the extra cost goes to
                ' SOURCINGCOST under the same "Delivery Cost" event label used in DIST.
                If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then

                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciLocation2) Then
                        sql.AddValue("[ACCOUNT]", sql.AddParameterN(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciLocation2)))
                        QueueDocumentEvent(documentDataItem, Nothing, "Account", PSFCI_Document.FieldIndices.ciLocation2)
                    End If
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciAddress) Then
                        sql.AddValue("[ADDRESS]", sql.AddParameter(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciAddress)))
                        QueueDocumentEvent(documentDataItem, Nothing, "Address", PSFCI_Document.FieldIndices.ciAddress)
                    End If
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciAmount) Then
                        sql.AddValue("[AMOUNT]", sql.AddParameter(DataValueAsDecimal(documentDataItem, PSFCI_Document.FieldIndices.ciAmount, 0)))
                        QueueDocumentEvent(documentDataItem, Nothing, "Amount", PSFCI_Document.FieldIndices.ciAmount)
                    End If
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciOpStatus) Then
                        sql.AddValue("[POPSTATUS]", sql.AddParameter(DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciOpStatus)))
                        QueueDocumentEvent(documentDataItem, Nothing, "Status", PSFCI_Document.FieldIndices.ciOpStatus)
                    End If
                    If documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciExtraCost) Then
                        sql.AddValue("[SOURCINGCOST]", sql.AddParameter(DataValueAsDecimal(documentDataItem, PSFCI_Document.FieldIndices.ciExtraCost, 0)))
                        QueueDocumentEvent(documentDataItem, Nothing, "Delivery Cost", PSFCI_Document.FieldIndices.ciExtraCost)
                    End If
                End If     'APPMODE_PURCH

                ' The whole header change is sent as one UPDATE statement inside the Try, so a
                ' failure is caught and logged below.
                ExecQuery(sql)

            End Using
            ' After the UPDATE, one Change event is queued for the document type of the current
            ' mode. ACC splits this between the normal and hold document types, and NONE queues
            ' nothing.
            Select Case ContextUtilities.Session.AppMode
                Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                    If Not holdTable Then
                        MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingDocument, PSFBO_Misc_Base.MELRETIXEventType.Change, documentId, String.Empty)
                    Else
                        MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingHoldDocument, PSFBO_Misc_Base.MELRETIXEventType.Change, documentId, String.Empty)
                    End If
                Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
                    MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.PurchasingDocument, PSFBO_Misc_Base.MELRETIXEventType.Change, documentId, String.Empty)
                Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                    MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.SalesDocument, PSFBO_Misc_Base.MELRETIXEventType.Change, documentId, String.Empty)
            End Select
        Catch driveDisplayerException As MelretixDataAccessLayerException ' DbLayer error - either MISC op return or Dbase, nevertheless quite an error
            ' Data-access failures are logged without the generic code, and the deadlock check
            ' reads the inner exception's message.
            CUtils.TraceException(driveDisplayerException)
            success = False
            Errors.LogException(driveDisplayerException)
            If driveDisplayerException.InnerException.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True
        Catch ex As Exception
            ' Any other failure is logged with PSFERR_FUNC_FAILED, and its own message is checked
            ' for the deadlock marker.
            CUtils.TraceException(ex)
            success = False
            Errors.LogException(ex, MELRETIXErrors.PSFERR_FUNC_FAILED)
            If ex.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True
        Finally
            ' The queues are closed in reverse order with the outcome, and then the error scope is
            ' ended.
            EndDocumentEventQueue(success)
            EndEventQueue(success)
            Errors.EndUse()
        End Try

        ' Returns True only if the UPDATE and the event queuing raised nothing.
        Return success

    End Function

End Class
