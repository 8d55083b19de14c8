' Saves changes to the detail lines of a document for the sales, purchasing and accounting modes
' of this partial class. UpdateMELRETIXDetails_SalesPurch walks the detail list and, for each
' existing detail, builds one statement batch. The batch holds the changed detail columns, a fresh
' set of commitments, the nominal split rows and, in purchasing mode, the user field values; it
' runs before the helper is reset for the next detail. DeleteMELRETIXDetails_Acc gathers the
' deletes for every flagged detail of an accounting document into a single batch and runs it once.
' Both methods throw if the session or mode is wrong, but report any later failure through their
' Boolean result. They record deadlocks in the shared _deadLockError field and close their event
' queue with the outcome.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.EnterpriseServices
Imports ADODB

Imports MELRETIX
Imports MELRETIX.CommandC
Imports MELRETIX.CommandArgument
Imports MELRETIX.CommandArguments
Imports MELRETIX.Errors
Imports MELRETIX.ErrorsC
Imports MELRETIX.MELRETIXErrors
Imports MELRETIX.FieldValidation
Imports MELRETIX.FieldValidationC
Imports MELRETIX.Numeric
Imports MELRETIX.MELRETIXData
Imports MELRETIX.PropertyBag
Imports MELRETIX.PSFRESTParamsC

Imports MELRETIXLicVerifyClient

Imports MELRETIXNetSystem
Imports PSFNOMINAL70Lib
Imports PSFACCOUNT64Lib
Imports MELRETIXNetAccessLayer

Partial Public Class PSFBO_Documents
    Inherits PSFBO_Documents_Base
    Implements IPSFBO_Authorisation
    Implements IPSFBO_Documents

#Region "Data Save/Update Functionality"

    ''' <summary>
    ''' Updates the document details (PSFDT_DOCDETAIL and its nested lists) based on the state of the nested items
    ''' at the time. This method handles a SAVE operation routed to the data access layer during the document save
    ''' operation.
    ''' </summary>
    ''' <param name="documentDataItem">The document data item (PSFDT_HEADER or PSFDT_HEADINGS) whose details
    ''' need to be updated</param>
    Private Function UpdateMELRETIXDetails_SalesPurch(ByVal documentDataItem As IPSFNetDataItem,
                                                 ByVal commitAmounts As TriState,
                                                 ByVal documentType As String,
                                                 ByVal documentNumber As Integer) As Boolean

        ' pointerV is the 1-based loop counter over the detail list; pointerO holds the detail's
        ' original ID and keys every statement that refers to that detail row.
        Dim pointerV As Integer
        Dim pointerO As Integer
        ' Despite its name, detailId holds the detail's original reference number, not its ID; it
        ' is written to split rows and used to match the detail reference row.
        Dim detailId As Integer
        Dim documentDate As Date
        Dim commitOrder As Boolean
        Dim commitCurrency As String

        ' Preconditions checked before the Try, so they reach the caller as exceptions rather than
        ' as a False result: the item must carry a session, and accounting mode is rejected here
        ' because accounting deletes go through DeleteMELRETIXDetails_Acc.
        If Not (documentDataItem.HasSession) Then Throw New MelretixNullSessionStateException(TypeName(documentDataItem))
        If ContextUtilities.Session.AppMode = AppModes.APPMODE_ACC Then Throw New MelretixInvalidModeException(MELRETIXErrors.FormatMessage(1009, ContextUtilities.Session.AppMode))
        Dim success As Boolean = True

        ' Errors.BeginUse and the document event queue opened here are paired with
        ' EndDocumentEventQueue and Errors.EndUse in the Finally block, so they are closed on
        ' every exit path.
        Try
            Errors.BeginUse()
            BeginDocumentEventQueue()

            ' Do we need to update commitments?
            Dim documentDateChange As Boolean = documentDataItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciDocDate)

            ' The document date is used for all detail changes. This is consistent with the audit trail
            ' (which should reflect changes in the commitments)
            documentDate = CUtils.DataValueAsDate(documentDataItem, PSFCI_Document.FieldIndices.ciDocDate)
            ' Computed once for the whole document and passed to every AddCommitmentSQL call
            ' below, so all recreated commitments share one currency.
            commitCurrency = GetCommitmentCurrency(documentDataItem)

            ' Only the PSFDT_DOCDETAIL list is walked; each detail's nominal split and user field
            ' lists are reached through the detail itself.
            Dim detailList As IPSFNetDataList = documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
            Dim processedSomething As Boolean = False
            Dim detailItem As IPSFNetDataItem

            ' A single helper is reused for every detail; it is emptied with Reset at the end of
            ' each iteration and disposed when the Using block ends.
            Using melretixSQL As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                With melretixSQL
                    ' The system will not populate empty parameters automatically when INSERTing
                    ' unless requested
                    .NoAutoValueParameters = True

                    ' Details are visited in list order, and each existing detail produces its own
                    ' batch of statements.
                    For pointerV = 1 To detailList.Count
                        If Not success Then Exit For
                        ' The list is zero-based, hence pointerV - 1.
                        detailItem = detailList.Item(pointerV - 1)

                        ' The document detail item doesn't know anything about commitments, so the
                        ' decision is taken from the calling code or from the detail status

                        Select Case commitAmounts
                            ' commitOrder is recomputed for every detail, so under UseDefault two
                            ' lines of the same document can differ, one committing and one not,
                            ' according to their own operation status.
                            Case TriState.True
                                commitOrder = True ' Force commitments from the calling code
                            Case TriState.False
                                commitOrder = False ' Force no commitments from the calling code
                            Case TriState.UseDefault
                                ' The UseDefault case asks CanCommit about the detail's current
                                ' operation status.
                                commitOrder = CanCommit(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciOpStatus))
                        End Select

                        ' Only details already stored (PSFDS_OK) are handled here; details in any
                        ' other state are skipped by this method. User field values and the
                        ' order-link quantity update below also run only for such details.
                        If detailItem.State = DataStates.PSFDS_OK Then
                            ' Comment text is saved before the detail statements are built.
                            SaveCommentData(detailItem, PSFCI_DocumentDetail.FieldIndices.ciCommId)
                            ' Original rather than current values are read, so the row is located
                            ' by the key it was loaded with even if the item's current ID or
                            ' reference number was edited.
                            pointerO = CUtils.DataOriginalValueAsInt(detailItem, PSFCI_DocumentDetail.FieldIndices.ciId)
                            detailId = CUtils.DataOriginalValueAsInt(detailItem, PSFCI_DocumentDetail.FieldIndices.ciRefNo)
                            ' No UPDATE is produced for an unmodified detail, and then its
                            ' commitments and splits are left untouched as well.
                            If detailItem.Modified Then
                                .AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                                .AddTable(DetailTable(False))
                                .AddStatementPredicate("[ID]=" & .AddParameter(pointerO))
                                ' Unless the PreserveInputDate option is set, each save restamps
                                ' the row with the server's date, the server's time and the
                                ' logged-in user. Style 106 in the SQL convert call gives a
                                ' day-month-year text date.
                                If Not Options.PreserveInputDate Then
                                    .AddValue("[INPUTDATE]", "convert(nvarchar(11),getdate(),106)")
                                    .AddValue("[INPUTTIME]", "getdate()")
                                    .AddValue("[USERID]", .AddParameter(ContextUtilities.Session.LoggedUserId))
                                End If

                                '[ICTS-64
                                'Adding YearCode and Period to document detail
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciYearCode) Then
                                    ' Each changed field that has a display label is also queued
                                    ' as a document event naming that label. Fields such as due
                                    ' date, tax type, unit, comment ID and authorising user are
                                    ' written without an event.
                                    .AddValue("[YEARCODE]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciYearCode)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Year", PSFCI_DocumentDetail.FieldIndices.ciYearCode)
                                End If

                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciPeriod) Then
                                    .AddValue("[PERIOD]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciPeriod)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Period", PSFCI_DocumentDetail.FieldIndices.ciPeriod)
                                End If
                                '/ICTS-64

                                ' V621 the detail follows the document header date if that changed
                                If documentDateChange Then .AddValue("[DOCDATE]", .AddParameter(documentDate))
                                ' The comment ID is written only when it changed; SaveCommentData
                                ' above may have assigned a new one.
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciCommId) Then
                                    .AddValue("[COMMID]", .AddParameter(CUtils.DataValueAsInt(detailItem, PSFCI_DocumentDetail.FieldIndices.ciCommId)))
                                End If
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciDescription) Then
                                    .AddValue("[DESCRIPTION]", .AddParameter(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciDescription)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Description", PSFCI_DocumentDetail.FieldIndices.ciDescription)
                                End If
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciDueDate) Then
                                    .AddValue("[DUEDATE]", .AddParameter(CUtils.DataValueAsDate(detailItem, PSFCI_DocumentDetail.FieldIndices.ciDueDate, False)))
                                End If
                                ' Tax type, user fields and the authorising user are passed
                                ' through AddParameterN, while decimals and dates use AddParameter
                                ' with a default of 0D where the value may be missing.
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciTax) Then
                                    .AddValue("[TAXTYPE]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciTax)))
                                End If
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciUF1) Then
                                    .AddValue("[USERFIELD1]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciUF1)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "User Field 1", PSFCI_DocumentDetail.FieldIndices.ciUF1)
                                End If
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciUF2) Then
                                    .AddValue("[USERFIELD2]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciUF2)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "User Field 2", PSFCI_DocumentDetail.FieldIndices.ciUF2)
                                End If
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciUF3) Then
                                    .AddValue("[USERFIELD3]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciUF3)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "User Field 3", PSFCI_DocumentDetail.FieldIndices.ciUF3)
                                End If
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciAuthUser) Then
                                    .AddValue("[AUTHUSER]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciAuthUser)))
                                End If

                                ' quantityChanged decides whether TOTALAMOUNT is recomputed in
                                ' sales mode; it is also set when the amount changes, because
                                ' either factor alters the product.
                                Dim quantityChanged As Boolean = False

                                ' A missing quantity is written as 0.
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciQuantity) Then
                                    .AddValue("[QUANTITY]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, PSFCI_DocumentDetail.FieldIndices.ciQuantity, 0D)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Quantity", PSFCI_DocumentDetail.FieldIndices.ciQuantity)
                                    quantityChanged = True
                                End If

                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciBudgetCode) Then
                                    .AddValue("[BUDGETCODE]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciBudgetCode)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Budget Code", PSFCI_DocumentDetail.FieldIndices.ciBudgetCode)
                                End If

                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciDiscountAmount) Then
                                    .AddValue("[DISCOUNTAMOUNT]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, PSFCI_DocumentDetail.FieldIndices.ciDiscountAmount, 0D)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Discount Amount", PSFCI_DocumentDetail.FieldIndices.ciDiscountAmount)
                                End If
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciDiscountRate) Then
                                    .AddValue("[DISCOUNTRATE]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, PSFCI_DocumentDetail.FieldIndices.ciDiscountRate, 0D)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Discount Rate", PSFCI_DocumentDetail.FieldIndices.ciDiscountRate)
                                End If
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciStockItem) Then
                                    .AddValue("[STOCKITEM]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciStockItem)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Stock Item", PSFCI_DocumentDetail.FieldIndices.ciStockItem)
                                End If
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciStockType) Then
                                    .AddValue("[STOCKTYPE]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciStockType)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Stock Type", PSFCI_DocumentDetail.FieldIndices.ciStockType)
                                End If
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciUnit) Then
                                    .AddValue("[UNIT]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciUnit)))
                                End If
                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciVatRate) Then
                                    .AddValue("[VATRATE]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, PSFCI_DocumentDetail.FieldIndices.ciVatRate, 0D)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "VAT Rate", PSFCI_DocumentDetail.FieldIndices.ciVatRate)
                                End If

                                ' The update counter is always incremented in SQL for a modified
                                ' detail, even when none of the tracked fields above changed.
                                .AddValue("[UPCOUNT]", "[UPCOUNT]+1")

                                ' Sales mode writes nominal, account and amount to the NOMINAL,
                                ' ACCOUNT and AMOUNT columns; purchasing mode below writes the
                                ' same item fields to PNOMINAL and PACCOUNT instead.
                                If ContextUtilities.Session.AppMode = AppModes.APPMODE_DIST Then
                                    If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciNominal) Then
                                        .AddValue("[NOMINAL]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciNominal)))
                                        QueueDocumentEvent(documentDataItem, detailItem, "Nominal", PSFCI_DocumentDetail.FieldIndices.ciNominal)
                                    End If
                                    If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciAccount) Then
                                        .AddValue("[ACCOUNT]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciAccount)))
                                        QueueDocumentEvent(documentDataItem, detailItem, "Account", PSFCI_DocumentDetail.FieldIndices.ciAccount)
                                    End If
                                    If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciAmount) Then
                                        .AddValue("[AMOUNT]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, PSFCI_DocumentDetail.FieldIndices.ciAmount, 0D)))
                                        QueueDocumentEvent(documentDataItem, detailItem, "Amount", PSFCI_DocumentDetail.FieldIndices.ciAmount)
                                        quantityChanged = True
                                    End If
                                    ' The operation status goes to SOPSTATUS in sales mode and to
                                    ' POPSTATUS in purchasing mode.
                                    If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciOpStatus) Then .AddValue("[SOPSTATUS]", .AddParameter(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciOpStatus)))
                                    ' TOTALAMOUNT is quantity times amount rounded to 2 places,
                                    ' using the item's current values for both fields even if only
                                    ' one changed. For example, quantity 3 and amount 1.237 give
                                    ' 3.711, which is stored as 3.71.
                                    If quantityChanged Then
                                        ' This may need to change if we allow variable (exchange)
                                        .AddValue("[TOTALAMOUNT]", .AddParameter(CUtils.Round(CUtils.DataValueAsDecimal(detailItem, PSFCI_DocumentDetail.FieldIndices.ciQuantity) * CUtils.DataValueAsDecimal(detailItem, PSFCI_DocumentDetail.FieldIndices.ciAmount), 2)))
                                    End If
                                End If ' APPMODE_DIST
                                ' The purchasing-only columns: posting nominal and account, price,
                                ' show-prices flag, total cost and items per batch.
                                If ContextUtilities.Session.AppMode = AppModes.APPMODE_PURCH Then
                                    If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciNominal) Then
                                        .AddValue("[PNOMINAL]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciNominal)))
                                        QueueDocumentEvent(documentDataItem, detailItem, "Posting Nominal", PSFCI_DocumentDetail.FieldIndices.ciNominal)
                                    End If
                                    If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciAccount) Then
                                        .AddValue("[PACCOUNT]", .AddParameterN(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciAccount)))
                                        QueueDocumentEvent(documentDataItem, detailItem, "Posting Account", PSFCI_DocumentDetail.FieldIndices.ciAccount)
                                    End If
                                    If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciOpStatus) Then .AddValue("[POPSTATUS]", .AddParameter(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciOpStatus)))
                                    If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciPricePerBatch) Then
                                        .AddValue("[PRICEPERBATCH]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, PSFCI_DocumentDetail.FieldIndices.ciPricePerBatch, 0D)))
                                        QueueDocumentEvent(documentDataItem, detailItem, "Price", PSFCI_DocumentDetail.FieldIndices.ciPricePerBatch)
                                    End If
                                    ' The show-prices flag defaults to True when it has no value
                                    ' and is written through AddParameterYN.
                                    If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciShowPrices) Then .AddValue("[SHOWPRICES]", .AddParameterYN(CUtils.DataValueAsBoolean(detailItem, PSFCI_DocumentDetail.FieldIndices.ciShowPrices, True)))
                                    If detailItem.ValueHasChanged(19) Then .AddValue("[TOTALCOST]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, 19, 0D)))
                                    If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciItemsPerBatch) Then .AddValue("[ITEMSPERBATCH]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, PSFCI_DocumentDetail.FieldIndices.ciItemsPerBatch, 0D)))
                                End If ' APPMODE_PURCH

                                ' Delete any commitments and recreate them as necessary (we assume that the nominal
                                ' split defines any commitments for this type of document, to be consistent with
                                ' previous versions of the software)
                                .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                                ' Every modified detail first loses all its commitment rows for
                                ' this document type. Commitments are then rebuilt split by split
                                ' inside the loop below, so a split that produces no commitment
                                ' SQL leaves none behind.
                                .AddTable("[M_COMMITMENTS]")
                                .AddStatementPredicate("[DETAIL_ID]=" & .AddParameter(pointerO))
                                .AddStatementPredicate("[DOCTYPE]=" & .AddParameter(documentType))

                                ' Each nominal split of the detail is inserted, updated or deleted
                                ' according to its state, within the same batch as the detail
                                ' update.
                                Dim splitList As IPSFNetDataList = detailItem.AssocList(DataTypes.PSFDT_NOMSPLIT)
                                Dim nominalItem As IPSFNetDataItem
                                Dim nominalId As Integer

                                Dim splitPointerV As Integer
                                For splitPointerV = 0 To splitList.Count - 1

                                    nominalItem = splitList.Item(splitPointerV)

                                    ' If the user hasn't chosen a new database (e.g. if the default value remains
                                    ' the active one), set the value to the default database to enable normal searches

                                    If CUtils.DataValueAsInt(nominalItem, PSFCI_NominalSplit.FieldIndices.ciDbId, ContextUtilities.Session.ActiveDatabaseId) = ContextUtilities.Session.ActiveDatabaseId Then nominalItem.ISV(PSFCI_NominalSplit.FieldIndices.ciDbId, -1)

                                    ' The original split ID keys the UPDATE and DELETE statements;
                                    ' new splits have no stored row yet.
                                    nominalId = CUtils.DataOriginalValueAsInt(nominalItem, PSFCI_NominalSplit.FieldIndices.ciId)

                                    Select Case nominalItem.State

                                        ' A new split is stamped in memory with its parent keys
                                        ' (detail ID, document type and number, reference number)
                                        ' and an update count of 1, so the item matches the row
                                        ' inserted next.
                                        Case DataStates.PSFDS_NEW
                                            nominalItem.ISV(PSFCI_NominalSplit.FieldIndices.ciDetailId, pointerO)
                                            nominalItem.ISV(PSFCI_NominalSplit.FieldIndices.ciDocType, documentType)
                                            nominalItem.ISV(PSFCI_NominalSplit.FieldIndices.ciDocNum, documentNumber)
                                            nominalItem.ISV(PSFCI_NominalSplit.FieldIndices.ciRefNo, detailId)
                                            nominalItem.ISV(PSFCI_NominalSplit.FieldIndices.ciUpCount, 1)

                                            .AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                                            .AddTable("[DD_NOMINALSPLIT]")
                                            .AddValue("[UPCOUNT]", .AddParameter(1))
                                            .AddValue("[DOCTYPE]", .AddParameter(documentType))
                                            .AddValue("[DOCNUM]", .AddParameter(documentNumber))
                                            .AddValue("[REFNO]", .AddParameter(detailId))

                                            ' Text columns go through AddParameterN; the split's
                                            ' company code is always taken from the session's
                                            ' active company.
                                            .AddValue("[NOMINAL]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, PSFCI_NominalSplit.FieldIndices.ciNominal)), True)
                                            .AddValue("[LEDGER]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, PSFCI_NominalSplit.FieldIndices.ciLedger)), True)
                                            .AddValue("[ACCOUNT]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, PSFCI_NominalSplit.FieldIndices.ciAccount)), True)
                                            .AddValue("[TYPE]", .AddParameter(CUtils.DataValueAsStr(nominalItem, PSFCI_NominalSplit.FieldIndices.ciType)))
                                            ' ICBM-25 remove rounding
                                            .AddValue("[VALUE]", .AddParameter(CUtils.DataValueAsDecimal(nominalItem, PSFCI_NominalSplit.FieldIndices.ciValue)))
                                            ' The split's rate (percentage) goes to the RATE column,
                                            ' here and in the update branch.
                                            .AddValue("[RATE]", .AddParameter(CUtils.DataValueAsDecimal(nominalItem, PSFCI_NominalSplit.FieldIndices.ciRate)))
                                            .AddValue("[COMPANYCODE]", .AddParameter(ContextUtilities.Session.ActiveCompany))
                                            .AddValue("[DETAIL_ID]", .AddParameter(pointerO))
                                            .AddValue("[NOMINAL_ID]", .AddParameter(CUtils.DataValueAsInt(nominalItem, PSFCI_NominalSplit.FieldIndices.ciNominalId)))
                                            ' Integer.MinValue is the default passed when the
                                            ' split has no account ID.
                                            .AddValue("[ACCOUNT_ID]", .AddParameterN(CUtils.DataValueAsInt(nominalItem, PSFCI_NominalSplit.FieldIndices.ciAccountId, Integer.MinValue)))
                                            ' This writes the database ID after the replacement
                                            ' above, so a split on the active database is stored
                                            ' with -1.
                                            .AddValue("[NOMINAL_DB_ID]", .AddParameter(CUtils.DataValueAsInt(nominalItem, PSFCI_NominalSplit.FieldIndices.ciDbId)))
                                            .AddValue("[AUTHUSER]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, PSFCI_NominalSplit.FieldIndices.ciAuthUser)), True)

                                            ' V6.x: commitments
                                            ' We create a commitment SQL per split (nominal)

                                            If commitOrder = True AndAlso Not String.IsNullOrEmpty(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciYearCode)) Then AddCommitmentSQL(melretixSQL, detailItem, nominalItem, documentDate, commitCurrency)

                                        ' Commitment creation rests on two conditions: commitOrder
                                        ' must be True and the detail must have a non-empty year
                                        ' code.
                                        Case DataStates.PSFDS_OK
                                            ' V621 Update the split for changes in the following fields
                                            If nominalItem.Modified Then

                                                .AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                                                .AddTable("[DD_NOMINALSPLIT]")
                                                .AddStatementPredicate("[ID]=" & .AddParameter(nominalId))

                                                If nominalItem.ValueHasChanged(PSFCI_NominalSplit.FieldIndices.ciNominal) Then .AddValue("[NOMINAL]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, PSFCI_NominalSplit.FieldIndices.ciNominal)))

                                                If nominalItem.ValueHasChanged(PSFCI_NominalSplit.FieldIndices.ciLedger) Then .AddValue("[LEDGER]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, PSFCI_NominalSplit.FieldIndices.ciLedger)))

                                                If nominalItem.ValueHasChanged(PSFCI_NominalSplit.FieldIndices.ciAccount) Then .AddValue("[ACCOUNT]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, PSFCI_NominalSplit.FieldIndices.ciAccount)))

                                                If nominalItem.ValueHasChanged(PSFCI_NominalSplit.FieldIndices.ciType) Then .AddValue("[TYPE]", .AddParameter(CUtils.DataValueAsStr(nominalItem, PSFCI_NominalSplit.FieldIndices.ciType)))

                                                ' ICBM-25 remove rounding
                                                If nominalItem.ValueHasChanged(PSFCI_NominalSplit.FieldIndices.ciValue) Then .AddValue("[VALUE]", .AddParameter(CUtils.DataValueAsDecimal(nominalItem, PSFCI_NominalSplit.FieldIndices.ciValue)))

                                                ' Rate (percentage)
                                                If nominalItem.ValueHasChanged(PSFCI_NominalSplit.FieldIndices.ciRate) Then .AddValue("[RATE]", .AddParameter(CUtils.DataValueAsDecimal(nominalItem, PSFCI_NominalSplit.FieldIndices.ciRate)))

                                                If nominalItem.ValueHasChanged(PSFCI_NominalSplit.FieldIndices.ciNominalId) Then .AddValue("[NOMINAL_ID]", .AddParameter(CUtils.DataValueAsInt(nominalItem, PSFCI_NominalSplit.FieldIndices.ciNominalId)))

                                                If nominalItem.ValueHasChanged(PSFCI_NominalSplit.FieldIndices.ciAccountId) Then .AddValue("[ACCOUNT_ID]", .AddParameterN(CUtils.DataValueAsInt(nominalItem, PSFCI_NominalSplit.FieldIndices.ciAccountId, Integer.MinValue)))

                                                If nominalItem.ValueHasChanged(PSFCI_NominalSplit.FieldIndices.ciDbId) Then .AddValue("[NOMINAL_DB_ID]", .AddParameter(CUtils.DataValueAsInt(nominalItem, PSFCI_NominalSplit.FieldIndices.ciDbId)))

                                                If nominalItem.ValueHasChanged(PSFCI_NominalSplit.FieldIndices.ciAuthUser) Then .AddValue("[AUTHUSER]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, PSFCI_NominalSplit.FieldIndices.ciAuthUser)))

                                                .AddValue("[UPCOUNT]", "[UPCOUNT]+1")

                                            End If

                                            ' This runs for every stored split, modified or not,
                                            ' because the DELETE above removed all commitments of
                                            ' the detail. Skipping an unmodified split here would
                                            ' lose its commitment.
                                            If commitOrder = True AndAlso Not String.IsNullOrEmpty(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciYearCode)) Then AddCommitmentSQL(melretixSQL, detailItem, nominalItem, documentDate, commitCurrency)

                                        ' A split marked for deletion has its row removed and gets
                                        ' no commitment, so after the earlier DELETE none remains
                                        ' for it.
                                        Case DataStates.PSFDS_FORDELETION
                                            ' V621 delete the split
                                            .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                                            .AddTable("[DD_NOMINALSPLIT]")
                                            .AddStatementPredicate("[ID]=" & .AddParameter(nominalId))

                                    End Select

                                Next

                                ' We fire the document detail change event so we can rely on the state change code
                                Select Case ContextUtilities.Session.AppMode
                                    ' One change event per modified detail, keyed by its original
                                    ' ID and typed by mode, is queued after all its split
                                    ' statements have been added.
                                    Case AppModes.APPMODE_DIST
                                        MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.SalesDetail, PSFBO_Misc_Base.MELRETIXEventType.Change,
                                                         pointerO, String.Empty)
                                    Case AppModes.APPMODE_PURCH
                                        MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.PurchasingDetail, PSFBO_Misc_Base.MELRETIXEventType.Change,
                                                         pointerO, String.Empty)
                                End Select

                                ' Set only when a modified detail produced statements; later the
                                ' batch runs only if this flag is set.
                                processedSomething = True

                            End If

                            ' In purchasing mode the detail's user field values are synced whether
                            ' or not the detail itself was modified, and any new, changed or
                            ' deleted value marks the batch as worth running.
                            If ContextUtilities.Session.AppMode = AppModes.APPMODE_PURCH Then
                                ' Inserted values are tied to the detail by pointerO; stored
                                ' values are updated or deleted by their original ID.
                                For Each ufvNewItem As IPSFNetDataItem In detailItem.AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE)
                                    Select Case ufvNewItem.State
                                        Case DataStates.PSFDS_NEW
                                            .AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                                            .AddTable(DetailUserfieldValueTable(False))
                                            .AddValue("[DETAIL_ID]", .AddParameter(pointerO))
                                            .AddValue("[USERFIELD_ID]", .AddParameter(CUtils.DataValueAsInt(ufvNewItem, PSFCI_DAUserfieldValue.FieldIndices.ciUserfieldId)))
                                            .AddValue("[USERFIELD_VALUE]", .AddParameter(CUtils.DataValueAsStr(ufvNewItem, PSFCI_DAUserfieldValue.FieldIndices.ciValue)))
                                            ' The detail's original ID is also written into the
                                            ' new value item so it carries the same link as the
                                            ' inserted row.
                                            ufvNewItem.ISV(1, pointerO)
                                            processedSomething = True

                                        Case DataStates.PSFDS_OK
                                            ' Only the value column is updated; the user field a
                                            ' row belongs to is never changed here.
                                            If ufvNewItem.Modified Then
                                                .AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                                                .AddTable(DetailUserfieldValueTable(False))
                                                .AddStatementPredicate("[ID]=" & .AddParameter(CUtils.DataOriginalValueAsInt(ufvNewItem, PSFCI_DAUserfieldValue.FieldIndices.ciId)))
                                                .AddValue("[USERFIELD_VALUE]", .AddParameter(CUtils.DataValueAsStr(ufvNewItem, PSFCI_DAUserfieldValue.FieldIndices.ciValue)))
                                                processedSomething = True
                                            End If

                                        Case DataStates.PSFDS_FORDELETION
                                            .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                                            .AddTable(DetailUserfieldValueTable(False))
                                            .AddStatementPredicate("[ID]=" & .AddParameter(CUtils.DataOriginalValueAsInt(ufvNewItem, PSFCI_DAUserfieldValue.FieldIndices.ciId)))
                                            processedSomething = True

                                    End Select
                                Next

                            End If

                            ' The order-to-invoice link is updated only when this detail produced
                            ' statements and its quantity changed.
                            If processedSomething Then

                                ' For records flowing down from the order to the invoice we populate the
                                ' referential integrity table data M_DETAILREF. Where the quantity changes we
                                ' update the value for the line to reflect changed quantities on the invoice side

                                If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciQuantity) Then

                                    ' Retrieve the order reference for the line we've changed
                                    Dim referenceFromDetailId As Integer

                                    ' The source detail ID defaults to Integer.MinValue when it is
                                    ' empty, and RefNoFromDetailId turns it into the source line's
                                    ' reference number.
                                    referenceFromDetailId = RefNoFromDetailId(CUtils.DataValueAsInt(detailItem, PSFCI_DocumentDetail.FieldIndices.ciSrcDetailId,
                                                                                                    Integer.MinValue))

                                    ' A result of Integer.MinValue means the line has no source
                                    ' line, so there is no link row to update.
                                    If referenceFromDetailId <> Integer.MinValue Then

                                        ' This is a quick update (we always assume one order - many invoices) on
                                        ' the referential integrity table

                                        .AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                                        ' The link row is found by the source reference number and
                                        ' this line's reference number, and its linked quantity is
                                        ' set to the new quantity, 0 when the quantity is empty.
                                        .AddTable(DetailRefTable)
                                        .AddStatementPredicate("[REFNOFROM]=" & .AddParameter(referenceFromDetailId))
                                        .AddStatementPredicate("[REFNOTO]=" & .AddParameter(detailId))
                                        .AddValue("[LINKQTY]", .AddParameter(CUtils.DataValueAsDecimal(detailItem,
                                                                                    PSFCI_DocumentDetail.FieldIndices.ciQuantity, 0D)))

                                    End If

                                End If ' Quantity has changed

                            End If ' processedSomething

                        End If

                        ' The detail's batch runs here, before the next detail is processed; any
                        ' failure in ExecQuery jumps to the Catch blocks and ends the loop.
                        If processedSomething Then
                            ExecQuery(melretixSQL)
                        End If

                        ' Reset clears the helper's statements so the next detail starts with an
                        ' empty batch.
                        melretixSQL.Reset()
                    Next

                End With
            End Using

        Catch pex As MelretixDataAccessLayerException
            ' For data-layer exceptions the deadlock text is looked for in the inner exception's
            ' message, while other exceptions are checked on their own message. In both cases the
            ' result is recorded in _deadLockError and the method returns False instead of
            ' throwing.
            CUtils.TraceException(pex)
            success = False
            Errors.LogException(pex)
            If pex.InnerException.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True

        Catch ex As Exception
            CUtils.TraceException(ex)
            success = False
            ' Errors not raised by the data layer are logged with message number 1037.
            Errors.LogException(ex, 1037)
            If ex.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True

        Finally
            ' The event queue is closed with the outcome in every case, so it learns whether the
            ' save succeeded even when an exception was raised.
            EndDocumentEventQueue(success)
            Errors.EndUse()

        End Try

        ' True only if every batch ran without an exception.
        Return success

    End Function


    ''' <summary>
    ''' Deletes all required document detail records. Document header records are handled independently.
    ''' This method only applies to accounting type documents. This function deletes ALL items marked for deletion
    ''' in the associated list PSFDT_DOCDETAIL.
    ''' </summary>
    ''' <param name="documentDataItem">The document data item (PSFDT_HEADER or PSFDT_HEADINGS) whose
    ''' child items need to be deleted</param>
    Private Function DeleteMELRETIXDetails_Acc(ByVal documentDataItem As IPSFNetDataItem) As Boolean

        ' Preconditions mirror the update method but in reverse: this method accepts accounting
        ' mode only, and a wrong mode throws before the Try.
        If Not (documentDataItem.HasSession) Then Throw New MelretixNullSessionStateException(TypeName(documentDataItem))
        If ContextUtilities.Session.AppMode <> AppModes.APPMODE_ACC Then Throw New MelretixInvalidModeException(MELRETIXErrors.FormatMessage(1009, ContextUtilities.Session.AppMode))

        Dim success As Boolean = True

        ' Are we dealing with hold (aka held or template) documents

        Dim usingPostingDestinationTable As Boolean = (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD OrElse
                                                       Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE)
        ' Hold tables are chosen when the posting destination option is HOLD or TEMPLATE.
        If ContextUtilities.Session.AppMode <> AppModes.APPMODE_ACC Then usingPostingDestinationTable = False

        ' Errors.BeginUse and the business object event queue are closed again in the Finally
        ' block, whatever the outcome.
        Try
            Errors.BeginUse()
            MELRETIXBusinessObjectBase.BeginEventQueue()

            ' When hold tables are in use, the detail list is switched to them, and the same flag
            ' picks the hold versions of the detail and user field value tables below.
            Dim documentDetail As IPSFNetDataList = documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)

            ' Direct the deletes to the hold tables
            If usingPostingDestinationTable Then documentDetail.FromHold = True

            Dim processedSomething As Boolean = False

            Dim state_detailRefno As String

            Dim detailId As Integer

            ' Original values of document type and number are used so the queued events name the
            ' document as it is stored, even if these fields were edited.
            Dim documentType As String = CUtils.DataOriginalValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciDocType)
            Dim documentNumber As Integer = CUtils.DataOriginalValueAsInt(documentDataItem, PSFCI_Document.FieldIndices.ciDocNum)

            ' For efficiency reasons we store the company used during event generation locally
            Dim state_company As String = CUtils.DataItemCompany(documentDataItem)

            Dim detailItem As IPSFNetDataItem

            ' Unlike the update method, this helper is never reset inside the loop: all deletes
            ' for the document build up in one batch.
            Using melretixSQL As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                With melretixSQL

                    ' Only details marked PSFDS_FORDELETION are touched; details in any other
                    ' state are ignored by this method.
                    For pointerV As Integer = 1 To documentDetail.Count

                        If Not success Then Exit For
                        detailItem = documentDetail.Item(pointerV - 1)

                        If detailItem.State = DataStates.PSFDS_FORDELETION Then

                            ' The original ID keys both the user field value delete and the detail
                            ' delete.
                            detailId = CUtils.DataOriginalValueAsInt(detailItem, PSFCI_DocumentDetail.FieldIndices.ciId)

                            ' The default database is set to the active one before the comment and
                            ' user field statements, and again before the detail delete.
                            .DefaultDatabase = ContextUtilities.Session.ActiveDatabase

                            ' Delete document comment data
                            MELRETIXBusinessObjectBase.ZapCommentSql(melretixSQL, CUtils.DataValueAsInt(detailItem, PSFCI_DocumentDetail.FieldIndices.ciCommId))

                            ' Delete user field data
                            .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                            .AddTable(DetailUserfieldValueTable(usingPostingDestinationTable))
                            .AddStatementPredicate("[DETAIL_ID]=" & .AddParameter(detailId))

                            ' Delete document detail
                            .DefaultDatabase = ContextUtilities.Session.ActiveDatabase

                            .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                            ' DetailTable receives the hold flag, so held and template documents
                            ' delete from the hold version of the table.
                            .AddTable(DetailTable(usingPostingDestinationTable))
                            .AddStatementPredicate("[ID]=" & .AddParameter(detailId))

                            ' The event reference joins company, document type, document number
                            ' and the detail's original nominal, account and field 23 with pipes.
                            ' For example, company 01, type INV, number 42, nominal 4000, account
                            ' ACC1 and field value 7 give 01|INV|42|4000|ACC1|7.
                            state_detailRefno = String.Format("{0}|{1}|{2}|{3}|{4}|{5}",
                                                              state_company,
                                                              documentType,
                                                              documentNumber,
                                                              CUtils.DataOriginalValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciNominal),
                                                              CUtils.DataOriginalValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciAccount),
                                                              CUtils.DataOriginalValueAsStr(detailItem, 23))

                            ' The event object type follows the table used: accounting detail for
                            ' posted tables and accounting hold detail for hold or template
                            ' tables.
                            If Not usingPostingDestinationTable Then
                                MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingDetail, PSFBO_Misc_Base.MELRETIXEventType.Delete, detailId, state_detailRefno)
                            Else
                                MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingHoldDetail, PSFBO_Misc_Base.MELRETIXEventType.Delete, detailId, state_detailRefno)
                            End If

                            ' Marks that the batch holds at least one delete worth running.
                            processedSomething = True

                        End If ' detailItem.State = DataStates.PSFDS_FORDELETION

                    Next ' pointerV

                    ' One query runs for all flagged details; when none were flagged, nothing is
                    ' sent to the database.
                    If processedSomething Then MELRETIXBusinessObjectBase.ExecQuery(melretixSQL)

                End With
            End Using

        Catch pex As MelretixDataAccessLayerException
            ' Exception handling matches the update method: the error is traced and logged, the
            ' result becomes False, and a deadlock found in the message is recorded in
            ' _deadLockError.
            CUtils.TraceException(pex)
            success = False
            Errors.LogException(pex)
            If pex.InnerException.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True

        Catch ex As Exception
            CUtils.TraceException(ex)
            success = False
            ' Errors not raised by the data layer are logged with message number 1037.
            Errors.LogException(ex, 1037)
            If ex.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True

        Finally
            ' The event queue opened at the start is closed with the outcome, on success and on
            ' failure alike.
            MELRETIXBusinessObjectBase.EndEventQueue(success)
            Errors.EndUse()

        End Try

        ' False only when an exception was caught during the batch build or the query.
        Return success

    End Function

#End Region ' Data save/update operations

End Class ' NorriLia.PSFBO_Documents
