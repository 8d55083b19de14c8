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

        Dim pointerV As Integer
        Dim pointerO As Integer
        Dim detailId As Integer
        Dim documentDate As Date
        Dim commitOrder As Boolean
        Dim commitCurrency As String

        ' A session is required, and this method rejects accounting mode. The delete method
        ' below accepts only accounting mode.
        If Not (documentDataItem.HasSession) Then Throw New MelretixNullSessionStateException(TypeName(documentDataItem))
        If ContextUtilities.Session.AppMode = AppModes.APPMODE_ACCT Then Throw New MelretixInvalidModeException(MELRETIXErrors.FormatMessage(1009, ContextUtilities.Session.AppMode))
        Dim success As Boolean = True

        Try
            Errors.BeginUse()
            BeginDocumentEventQueue()

            ' Do we need to update commitments?
            Dim documentDateChange As Boolean = documentDataItem.ValueHasChanged(DH_DOCDATE)

            ' The document date is used for all detail changes. This is consistent with the audit trail
            ' (which should reflect changes in the commitments)
            documentDate = CUtils.DataValueAsDate(documentDataItem, DH_DOCDATE)
            ' The commitment currency is read once per document and is used for every split's
            ' commitment.
            commitCurrency = GetCommitmentCurrency(documentDataItem)

            Dim detailList As IPSFNetDataList = documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
            Dim processedSomething As Boolean = False
            Dim detailItem As IPSFNetDataItem

            Using melretixSQL As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                With melretixSQL
                    ' The system will not populate empty parameters automatically when INSERTing
                    ' unless requested
                    .NoAutoValueParameters = True

                    ' The loop counter is 1-based and the list index is 0-based. An empty list
                    ' writes nothing but still returns True.
                    For pointerV = 1 To detailList.Count
                        ' A failed line stops the processing of any later lines.
                        If Not success Then Exit For
                        detailItem = detailList.Item(pointerV - 1)

                        ' The document detail item doesn't know anything about commitments, so the
                        ' decision is taken from the calling code or from the detail status

                        Select Case commitAmounts
                            Case TriState.True
                                commitOrder = True ' Force commitments from the calling code
                            Case TriState.False
                                commitOrder = False ' Force no commitments from the calling code
                            Case TriState.UseDefault
                                ' With no override from the caller, the line's status decides
                                ' whether commitments are made.
                                commitOrder = CanCommit(CUtils.DataValueAsStr(detailItem, DD_SOPSTATUS))
                        End Select

                        If detailItem.State = DataStates.PSFDS_NEW Then
                            SaveCommentData(detailItem, DD_COMMID)
                            ' Original values are used because these are the keys of the
                            ' stored row, even if they were edited in memory.
                            pointerO = CUtils.DataOriginalValueAsInt(detailItem, DD_ID)
                            ' This parent line number is written to the split's REFNO and is
                            ' used as REFNOTO in the link table.
                            detailId = CUtils.DataOriginalValueAsInt(detailItem, DD_PARENTIID)
                            If detailItem.Modified Then
                                .AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                                .AddTable(DetailTable(False))
                                .AddStatementPredicate("[ID]=" & .AddParameter(pointerO))
                                ' With PreserveInputDate set, the input date, time and user
                                ' stay as stored.
                                If Not Options.PreserveInputDate Then
                                    ' SQL Server style 106 produces an 11-character day,
                                    ' month-name, year string, which exactly fills
                                    ' nvarchar(11).
                                    .AddValue("[INPUTDATE]", "convert(nvarchar(11),getdate(),106)")
                                    .AddValue("[INPUTTIME]", "getdate()")
                                    .AddValue("[USERID]", .AddParameter(ContextUtilities.Session.LoggedUserId))
                                End If

                                '[ICTS-64
                                'Adding YearCode and Period to document detail
                                If detailItem.ValueHasChanged(DD_YEARCODE) Then
                                    .AddValue("[YEARCODE]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_YEARCODE)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Year", DD_YEARCODE)
                                End If

                                If detailItem.ValueHasChanged(DD_PERIOD) Then
                                    .AddValue("[PERIOD]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_PERIOD)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Period", DD_PERIOD)
                                End If
                                '/ICTS-64

                                ' V621 the detail follows the document header date if that changed
                                If documentDateChange Then .AddValue("[DOCDATE]", .AddParameter(documentDate))
                                If detailItem.ValueHasChanged(DD_COMMID) Then
                                    .AddValue("[COMMID]", .AddParameter(CUtils.DataValueAsInt(detailItem, DD_COMMID)))
                                End If
                                If detailItem.ValueHasChanged(DD_DESCRIPTION) Then
                                    .AddValue("[DESCRIPTION]", .AddParameter(CUtils.DataValueAsStr(detailItem, DD_DESCRIPTION)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Description", DD_DESCRIPTION)
                                End If
                                If detailItem.ValueHasChanged(DD_DUEDATE) Then
                                    .AddValue("[DUEDATE]", .AddParameter(CUtils.DataValueAsDate(detailItem, DD_DUEDATE, False)))
                                End If
                                If detailItem.ValueHasChanged(DD_TAXTYPE) Then
                                    .AddValue("[TAXTYPE]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_TAXTYPE)))
                                End If
                                If detailItem.ValueHasChanged(DD_USERFIELD1) Then
                                    .AddValue("[USERFIELD1]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_USERFIELD1)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "User Field 1", DD_USERFIELD1)
                                End If
                                If detailItem.ValueHasChanged(DD_USERFIELD2) Then
                                    .AddValue("[USERFIELD2]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_USERFIELD2)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "User Field 2", DD_USERFIELD2)
                                End If
                                If detailItem.ValueHasChanged(DD_USERFIELD3) Then
                                    .AddValue("[USERFIELD3]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_USERFIELD3)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "User Field 3", DD_USERFIELD3)
                                End If
                                If detailItem.ValueHasChanged(DD_AUTHUSER) Then
                                    .AddValue("[AUTHUSER]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_AUTHUSER)))
                                End If

                                Dim quantityChanged As Boolean = False

                                If detailItem.ValueHasChanged(DD_QUANTITY) Then
                                    ' A missing quantity is stored as 0.
                                    .AddValue("[QUANTITY]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, DD_QUANTITY, 0D)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Quantity", DD_QUANTITY)
                                    quantityChanged = True
                                End If

                                If detailItem.ValueHasChanged(DD_BUDGETCODE) Then
                                    .AddValue("[BUDGETCODE]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_BUDGETCODE)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Budget Code", DD_BUDGETCODE)
                                End If

                                If detailItem.ValueHasChanged(DD_DISCAMOUNT) Then
                                    .AddValue("[DISCOUNTAMOUNT]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, DD_DISCAMOUNT, 0D)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Discount Amount", DD_DISCAMOUNT)
                                End If
                                If detailItem.ValueHasChanged(DD_DISCRATE) Then
                                    .AddValue("[DISCOUNTRATE]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, DD_DISCRATE, 0D)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Discount Rate", DD_DISCRATE)
                                End If
                                If detailItem.ValueHasChanged(DD_STOCKITEM) Then
                                    .AddValue("[STOCKITEM]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_STOCKITEM)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Stock Item", DD_STOCKITEM)
                                End If
                                If detailItem.ValueHasChanged(DD_STOCKTYPE) Then
                                    .AddValue("[STOCKTYPE]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_STOCKTYPE)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "Stock Type", DD_STOCKTYPE)
                                End If
                                If detailItem.ValueHasChanged(DD_UNIT) Then
                                    .AddValue("[UNIT]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_UNIT)))
                                End If
                                If detailItem.ValueHasChanged(DD_VATRATE) Then
                                    .AddValue("[VATRATE]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, DD_VATRATE, 0D)))
                                    QueueDocumentEvent(documentDataItem, detailItem, "VAT Rate", DD_VATRATE)
                                End If

                                ' The counter is incremented in SQL, so the increment applies
                                ' to the stored value and not to a value held in memory.
                                .AddValue("[UPCOUNT]", "[UPCOUNT]+1")

                                If ContextUtilities.Session.AppMode = AppModes.APPMODE_DIST Then
                                    If detailItem.ValueHasChanged(DD_NOMINAL) Then
                                        .AddValue("[NOMINAL]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_NOMINAL)))
                                        QueueDocumentEvent(documentDataItem, detailItem, "Nominal", DD_NOMINAL)
                                    End If
                                    If detailItem.ValueHasChanged(DD_ACCOUNT) Then
                                        .AddValue("[ACCOUNT]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_ACCOUNT)))
                                        QueueDocumentEvent(documentDataItem, detailItem, "Account", DD_ACCOUNT)
                                    End If
                                    If detailItem.ValueHasChanged(DD_AMOUNT) Then
                                        .AddValue("[AMOUNT]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, DD_AMOUNT, 0D)))
                                        QueueDocumentEvent(documentDataItem, detailItem, "Amount", DD_AMOUNT)
                                        ' A change of amount also forces the total amount to
                                        ' be recomputed below, just as a quantity change does.
                                        quantityChanged = True
                                    End If
                                    ' The same status value goes to SOPSTATUS in distribution
                                    ' mode and to POPSTATUS in purchasing mode.
                                    If detailItem.ValueHasChanged(DD_SOPSTATUS) Then .AddValue("[SOPSTATUS]", .AddParameter(CUtils.DataValueAsStr(detailItem, DD_SOPSTATUS)))
                                    If quantityChanged Then
                                        ' This may need to change if we allow variable (exchange)
                                        .AddValue("[TOTALAMOUNT]", .AddParameter(CUtils.Round(CUtils.DataValueAsDecimal(detailItem, DD_QUANTITY) * CUtils.DataValueAsDecimal(detailItem, DD_AMOUNT), 2)))
                                    End If
                                End If ' APPMODE_DIST
                                If ContextUtilities.Session.AppMode = AppModes.APPMODE_PURCH Then
                                    If detailItem.ValueHasChanged(DD_NOMINAL) Then
                                        .AddValue("[PNOMINAL]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_NOMINAL)))
                                        QueueDocumentEvent(documentDataItem, detailItem, "Posting Nominal", DD_NOMINAL)
                                    End If
                                    If detailItem.ValueHasChanged(DD_ACCOUNT) Then
                                        .AddValue("[PACCOUNT]", .AddParameterN(CUtils.DataValueAsStr(detailItem, DD_ACCOUNT)))
                                        QueueDocumentEvent(documentDataItem, detailItem, "Posting Account", DD_ACCOUNT)
                                    End If
                                    If detailItem.ValueHasChanged(DD_SOPSTATUS) Then .AddValue("[POPSTATUS]", .AddParameter(CUtils.DataValueAsStr(detailItem, DD_SOPSTATUS)))
                                    If detailItem.ValueHasChanged(DD_PRICE) Then
                                        .AddValue("[PRICEPERBATCH]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, DD_PRICE, 0D)))
                                        QueueDocumentEvent(documentDataItem, detailItem, "Price", DD_PRICE)
                                    End If
                                    ' The flag is stored as Y/N. A missing value counts as
                                    ' True.
                                    If detailItem.ValueHasChanged(DD_SHOWPRICES) Then .AddValue("[SHOWPRICES]", .AddParameterYN(CUtils.DataValueAsBoolean(detailItem, DD_SHOWPRICES, True)))
                                    If detailItem.ValueHasChanged(19) Then .AddValue("[TOTALCOST]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, 19, 0D)))
                                    If detailItem.ValueHasChanged(DD_BULK) Then .AddValue("[ITEMSPERBATCH]", .AddParameter(CUtils.DataValueAsDecimal(detailItem, DD_BULK, 0D)))
                                End If ' APPMODE_PURCH

                                ' Delete any commitments and recreate them as necessary (we assume that the nominal
                                ' split defines any commitments for this type of document, to be consistent with
                                ' previous versions of the software)
                                .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                                ' Every commitment row for this line and document type is
                                ' deleted first and then rebuilt from the splits below. The
                                ' delete must stay ahead of the split statements in the same
                                ' batch, or it would remove the commitments just added. A
                                ' split that is deleted gets no new commitment.
                                .AddTable("[M_COMMITMENTS]")
                                .AddStatementPredicate("[DETAIL_ID]=" & .AddParameter(pointerO))
                                .AddStatementPredicate("[DOCTYPE]=" & .AddParameter(documentType))

                                Dim splitList As IPSFNetDataList = detailItem.AssocList(DataTypes.PSFDT_NOMSPLIT)
                                Dim nominalItem As IPSFNetDataItem
                                Dim nominalId As Integer

                                Dim splitPointerV As Integer
                                For splitPointerV = 0 To splitList.Count - 1

                                    nominalItem = splitList.Item(splitPointerV)

                                    ' If the user hasn't chosen a new database (e.g. if the default value remains
                                    ' the active one), set the value to the default database to enable normal searches

                                    If CUtils.DataValueAsInt(nominalItem, ID_NOMINAL_DB_ID, ContextUtilities.Session.ActiveDatabaseId) = ContextUtilities.Session.ActiveDatabaseId Then nominalItem.ISV(ID_NOMINAL_DB_ID, -1)

                                    ' The original id identifies the stored split row for the
                                    ' update and delete statements below.
                                    nominalId = CUtils.DataOriginalValueAsInt(nominalItem, DS_ID)

                                    Select Case nominalItem.State

                                        Case DataStates.PSFDS_NEW
                                            ' The keys and counter are written back into the
                                            ' item, so that after the save it matches the
                                            ' inserted row (UPCOUNT starts at 1).
                                            nominalItem.ISV(ID_DETAIL_ID, pointerO)
                                            nominalItem.ISV(ID_DOC_TYPE, documentType)
                                            nominalItem.ISV(ID_DOC_NUMBER, documentNumber)
                                            nominalItem.ISV(ID_DETAIL_LINENO, detailId)
                                            nominalItem.ISV(ID_UPCOUNT, 1)

                                            .AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                                            .AddTable("[DD_NOMINALSPLIT]")
                                            .AddValue("[UPCOUNT]", .AddParameter(1))
                                            .AddValue("[DOCTYPE]", .AddParameter(documentType))
                                            .AddValue("[DOCNUM]", .AddParameter(documentNumber))
                                            .AddValue("[REFNO]", .AddParameter(detailId))

                                            ' The insert and update branches map each split
                                            ' field to the same column. Keep the two branches
                                            ' matched.
                                            .AddValue("[NOMINAL]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, ID_NSPLIT_ACCOUNT)), True)
                                            .AddValue("[LEDGER]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, ID_NSPLIT_LEDGER)), True)
                                            .AddValue("[ACCOUNT]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, ID_NSPLIT_NOMINAL)), True)
                                            .AddValue("[TYPE]", .AddParameter(CUtils.DataValueAsStr(nominalItem, ID_NSPLIT_CODETYPE)))
                                            ' ICBM-25 remove rounding
                                            .AddValue("[VALUE]", .AddParameter(CUtils.DataValueAsDecimal(nominalItem, ID_NSPLIT_VALUE)))
                                            ' The split line number is kept in the RATE column,
                                            ' here and in the update branch.
                                            .AddValue("[RATE]", .AddParameter(CUtils.DataValueAsDecimal(nominalItem, ID_NSPLIT_LINENUMBER))) ' Line number
                                            .AddValue("[COMPANYCODE]", .AddParameter(ContextUtilities.Session.ActiveCompany))
                                            .AddValue("[DETAIL_ID]", .AddParameter(pointerO))
                                            .AddValue("[NOMINAL_ID]", .AddParameter(CUtils.DataValueAsInt(nominalItem, ID_NOMINAL_ID)))
                                            ' Integer.MinValue is the fallback when the split
                                            ' holds no account id.
                                            .AddValue("[ACCOUNT_ID]", .AddParameterN(CUtils.DataValueAsInt(nominalItem, ID_ACCOUNT_ID, Integer.MinValue)))
                                            .AddValue("[NOMINAL_DB_ID]", .AddParameter(CUtils.DataValueAsInt(nominalItem, ID_NOMINAL_DB_ID)))
                                            .AddValue("[AUTHUSER]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, ID_AUTHUSER)), True)

                                            ' V6.x: commitments
                                            ' We create a commitment SQL per split (nominal)

                                            If commitOrder = True AndAlso Not String.IsNullOrEmpty(CUtils.DataValueAsStr(detailItem, DD_YEARCODE)) Then AddCommitmentSQL(melretixSQL, detailItem, nominalItem, documentDate, commitCurrency)

                                        Case DataStates.PSFDS_OK
                                            ' V621 Update the split for changes in the following fields
                                            If nominalItem.Modified Then

                                                .AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                                                .AddTable("[DD_NOMINALSPLIT]")
                                                .AddStatementPredicate("[ID]=" & .AddParameter(nominalId))

                                                If nominalItem.ValueHasChanged(ID_NSPLIT_ACCOUNT) Then .AddValue("[NOMINAL]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, ID_NSPLIT_ACCOUNT)))

                                                If nominalItem.ValueHasChanged(ID_NSPLIT_LEDGER) Then .AddValue("[LEDGER]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, ID_NSPLIT_LEDGER)))

                                                If nominalItem.ValueHasChanged(ID_NSPLIT_NOMINAL) Then .AddValue("[ACCOUNT]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, ID_NSPLIT_NOMINAL)))

                                                If nominalItem.ValueHasChanged(ID_NSPLIT_CODETYPE) Then .AddValue("[TYPE]", .AddParameter(CUtils.DataValueAsStr(nominalItem, ID_NSPLIT_CODETYPE)))

                                                ' ICBM-25 remove rounding
                                                If nominalItem.ValueHasChanged(ID_NSPLIT_VALUE) Then .AddValue("[VALUE]", .AddParameter(CUtils.DataValueAsDecimal(nominalItem, ID_NSPLIT_VALUE)))

                                                ' Line number
                                                If nominalItem.ValueHasChanged(ID_NSPLIT_LINENUMBER) Then .AddValue("[RATE]", .AddParameter(CUtils.DataValueAsDecimal(nominalItem, ID_NSPLIT_LINENUMBER)))

                                                If nominalItem.ValueHasChanged(ID_NOMINAL_ID) Then .AddValue("[NOMINAL_ID]", .AddParameter(CUtils.DataValueAsInt(nominalItem, ID_NOMINAL_ID)))

                                                If nominalItem.ValueHasChanged(ID_ACCOUNT_ID) Then .AddValue("[ACCOUNT_ID]", .AddParameterN(CUtils.DataValueAsInt(nominalItem, ID_ACCOUNT_ID, Integer.MinValue)))

                                                If nominalItem.ValueHasChanged(ID_NOMINAL_DB_ID) Then .AddValue("[NOMINAL_DB_ID]", .AddParameter(CUtils.DataValueAsInt(nominalItem, ID_NOMINAL_DB_ID)))

                                                If nominalItem.ValueHasChanged(ID_AUTHUSER) Then .AddValue("[AUTHUSER]", .AddParameterN(CUtils.DataValueAsStr(nominalItem, ID_AUTHUSER)))

                                                .AddValue("[UPCOUNT]", "[UPCOUNT]+1")

                                            End If

                                            ' Unchanged splits also get their commitment
                                            ' re-added, because all of the line's commitments
                                            ' were deleted above. Skipping this for unmodified
                                            ' splits would drop their commitments.
                                            If commitOrder = True AndAlso Not String.IsNullOrEmpty(CUtils.DataValueAsStr(detailItem, DD_YEARCODE)) Then AddCommitmentSQL(melretixSQL, detailItem, nominalItem, documentDate, commitCurrency)

                                        Case DataStates.PSFDS_FORDELETION
                                            ' V621 delete the split
                                            .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                                            .AddTable("[DD_NOMINALSPLIT]")
                                            .AddStatementPredicate("[ID]=" & .AddParameter(nominalId))

                                    End Select

                                Next

                                ' We fire the document detail change event so we can rely on the state change code
                                Select Case ContextUtilities.Session.AppMode
                                    Case AppModes.APPMODE_DIST
                                        ' The change event is keyed by the detail ID and
                                        ' carries an empty reference.
                                        MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.SalesDetail, PSFBO_Misc_Base.MELRETIXEventType.Change,
                                                         pointerO, String.Empty)
                                    Case AppModes.APPMODE_PURCH
                                        MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.PurchasingDetail, PSFBO_Misc_Base.MELRETIXEventType.Change,
                                                         pointerO, String.Empty)
                                End Select

                                processedSomething = True

                            End If

                            ' User field values are only stored in purchasing mode. New,
                            ' modified and deleted values are each written against this detail
                            ' ID.
                            If ContextUtilities.Session.AppMode = AppModes.APPMODE_PURCH Then
                                For Each ufvNewItem As IPSFNetDataItem In detailItem.AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE)
                                    Select Case ufvNewItem.State
                                        Case DataStates.PSFDS_NEW
                                            .AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                                            .AddTable(DetailUserfieldValueTable(False))
                                            .AddValue("[DETAIL_ID]", .AddParameter(pointerO))
                                            .AddValue("[USERFIELD_ID]", .AddParameter(CUtils.DataValueAsInt(ufvNewItem, ISV_UDV_USERFIELDID)))
                                            .AddValue("[USERFIELD_VALUE]", .AddParameter(CUtils.DataValueAsStr(ufvNewItem, ISV_UDV_VALUE)))
                                            ufvNewItem.ISV(1, pointerO)
                                            processedSomething = True

                                        Case DataStates.PSFDS_OK
                                            If ufvNewItem.Modified Then
                                                .AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                                                .AddTable(DetailUserfieldValueTable(False))
                                                ' Updates and deletes use the value's original ID,
                                                ' so the stored row is matched even if the ID was
                                                ' edited.
                                                .AddStatementPredicate("[ID]=" & .AddParameter(CUtils.DataOriginalValueAsInt(ufvNewItem, ISV_UDV_ID)))
                                                .AddValue("[USERFIELD_VALUE]", .AddParameter(CUtils.DataValueAsStr(ufvNewItem, ISV_UDV_VALUE)))
                                                processedSomething = True
                                            End If

                                        Case DataStates.PSFDS_FORDELETION
                                            .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                                            .AddTable(DetailUserfieldValueTable(False))
                                            .AddStatementPredicate("[ID]=" & .AddParameter(CUtils.DataOriginalValueAsInt(ufvNewItem, ISV_UDV_ID)))
                                            processedSomething = True

                                    End Select
                                Next

                            End If

                            If processedSomething Then

                                ' For records flowing down from the order to the invoice we populate the
                                ' referential integrity table data M_DETAILREF. Where the quantity changes we
                                ' update the value for the line to reflect changed quantities on the invoice side

                                If detailItem.ValueHasChanged(DD_QUANTITY) Then

                                    ' Retrieve the order reference for the line we've changed
                                    Dim referenceFromDetailId As Integer

                                    ' The line's reference id falls back to Integer.MinValue
                                    ' when it holds none.
                                    referenceFromDetailId = RefNoFromDetailId(CUtils.DataValueAsInt(detailItem, ISV_DD_REFSL_ID,
                                                                                                    Integer.MinValue))

                                    ' Integer.MinValue means the line has no order reference,
                                    ' so there is no link row to update.
                                    If referenceFromDetailId <> Integer.MinValue Then

                                        ' This is a quick update (we always assume one order - many invoices) on
                                        ' the referential integrity table

                                        .AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                                        .AddTable(DetailRefTable)
                                        .AddStatementPredicate("[REFNOFROM]=" & .AddParameter(referenceFromDetailId))
                                        ' The link row is matched by the order reference and
                                        ' this line's parent line number. Its link quantity is
                                        ' then overwritten with the new invoice quantity.
                                        .AddStatementPredicate("[REFNOTO]=" & .AddParameter(detailId))
                                        .AddValue("[LINKQTY]", .AddParameter(CUtils.DataValueAsDecimal(detailItem,
                                                                                    DD_QUANTITY, 0D)))

                                    End If

                                End If ' Quantity has changed

                            End If ' processedSomething

                        End If

                        ' Each detail line is executed as its own batch. By contrast, the
                        ' delete method below runs a single batch for all lines.
                        If processedSomething Then
                            ExecQuery(melretixSQL)
                        End If

                        ' The helper is reset after every detail line, whether or not it ran.
                        ' This keeps one line's statements out of the next line's batch.
                        melretixSQL.Reset()
                    Next

                End With
            End Using

        Catch pex As MelretixDataAccessLayerException
            CUtils.TraceException(pex)
            success = False
            Errors.LogException(pex)
            ' Data access exceptions wrap the database error, so the deadlock text is looked
            ' for in the inner exception's message. The flag is only ever set here, never
            ' cleared.
            If pex.InnerException.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True

        Catch ex As Exception
            CUtils.TraceException(ex)
            success = False
            Errors.LogException(ex, 1037)
            ' Other exceptions carry the database text in their own message.
            If ex.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True

        Finally
            ' This runs on both success and failure, so the event queue opened above is always
            ' closed. The success flag tells it whether the save completed.
            EndDocumentEventQueue(success)
            ' Pairs with Errors.BeginUse above, including when an exception was thrown.
            Errors.EndUse()

        End Try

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

        ' A session is required, and this method only runs in accounting mode.
        If Not (documentDataItem.HasSession) Then Throw New MelretixNullSessionStateException(TypeName(documentDataItem))
        If ContextUtilities.Session.AppMode <> AppModes.APPMODE_ACCT Then Throw New MelretixInvalidModeException(MELRETIXErrors.FormatMessage(1009, ContextUtilities.Session.AppMode))

        Dim success As Boolean = True

        ' Are we dealing with hold (aka held or template) documents

        Dim usingPostingDestinationTable As Boolean = (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD OrElse
                                                       Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE)
        If ContextUtilities.Session.AppMode <> AppModes.APPMODE_ACCT Then usingPostingDestinationTable = False

        Try
            Errors.BeginUse()
            MELRETIXBusinessObjectBase.BeginEventQueue()

            Dim documentDetail As IPSFNetDataList = documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)

            ' Direct the deletes to the hold tables
            If usingPostingDestinationTable Then documentDetail.FromHold = True

            Dim processedSomething As Boolean = False

            Dim state_detailRefno As String

            Dim detailId As Integer

            ' Original values are used so the event reference describes the document as
            ' stored, not as edited.
            Dim documentType As String = CUtils.DataOriginalValueAsStr(documentDataItem, DH_DOCTYPE)
            Dim documentNumber As Integer = CUtils.DataOriginalValueAsInt(documentDataItem, DH_DOCNUMBER)

            ' For efficiency reasons we store the company used during event generation locally
            Dim state_company As String = CUtils.DataItemCompany(documentDataItem)

            Dim detailItem As IPSFNetDataItem

            Using melretixSQL As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                With melretixSQL

                    For pointerV As Integer = 1 To documentDetail.Count

                        If Not success Then Exit For
                        detailItem = documentDetail.Item(pointerV - 1)

                        If detailItem.State = DataStates.PSFDS_FORDELETION Then

                            ' The original ID is the key of the stored row. It is used for the
                            ' detail delete, the user field delete and the event.
                            detailId = CUtils.DataOriginalValueAsInt(detailItem, DD_ID)

                            ' The default database is set before each line's statements, so
                            ' every delete targets the active database.
                            .DefaultDatabase = ContextUtilities.Session.ActiveDatabase

                            ' Delete document comment data
                            MELRETIXBusinessObjectBase.ZapCommentSql(melretixSQL, CUtils.DataValueAsInt(detailItem, DD_COMMID))

                            ' Delete user field data
                            .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                            .AddTable(DetailUserfieldValueTable(usingPostingDestinationTable))
                            .AddStatementPredicate("[DETAIL_ID]=" & .AddParameter(detailId))

                            ' Delete document detail
                            .DefaultDatabase = ContextUtilities.Session.ActiveDatabase

                            .AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                            .AddTable(DetailTable(usingPostingDestinationTable))
                            .AddStatementPredicate("[ID]=" & .AddParameter(detailId))

                            ' The event reference joins company, document type, document
                            ' number, nominal, account and one more field, separated by "|".
                            ' For example: "C1|INV|42|4000|AC1|X".
                            state_detailRefno = String.Format("{0}|{1}|{2}|{3}|{4}|{5}",
                                                              state_company,
                                                              documentType,
                                                              documentNumber,
                                                              CUtils.DataOriginalValueAsStr(detailItem, DD_NOMINAL),
                                                              CUtils.DataOriginalValueAsStr(detailItem, DD_ACCOUNT),
                                                              CUtils.DataOriginalValueAsStr(detailItem, 23))

                            ' Held or template lines raise an AccountingHoldDetail event
                            ' instead of an AccountingDetail event.
                            If Not usingPostingDestinationTable Then
                                MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingDetail, PSFBO_Misc_Base.MELRETIXEventType.Delete, detailId, state_detailRefno)
                            Else
                                MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingHoldDetail, PSFBO_Misc_Base.MELRETIXEventType.Delete, detailId, state_detailRefno)
                            End If

                            processedSomething = True

                        End If ' detailItem.State = DataStates.PSFDS_FORDELETION

                    Next ' pointerV

                    ' One batch deletes every marked line. If no line is marked, nothing is
                    ' executed.
                    If processedSomething Then MELRETIXBusinessObjectBase.ExecQuery(melretixSQL)

                End With
            End Using

        Catch pex As MelretixDataAccessLayerException
            CUtils.TraceException(pex)
            success = False
            Errors.LogException(pex)
            ' The deadlock text is looked for in the wrapped database error. The flag stays
            ' set for the rest of the object's use.
            If pex.InnerException.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True

        Catch ex As Exception
            CUtils.TraceException(ex)
            success = False
            Errors.LogException(ex, 1037)
            If ex.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True

        Finally
            ' Always closes the queue opened above. Success decides how the queued delete
            ' events are completed.
            MELRETIXBusinessObjectBase.EndEventQueue(success)
            Errors.EndUse()

        End Try

        Return success

    End Function

#End Region ' Data save/update operations

End Class ' NorriLia.PSFBO_Documents
