Option Strict On
Option Explicit On

Imports System.Xml
Imports System.Globalization

Partial Public Class PSFBO_Documents
    Inherits PSFBO_Documents_Base

    ''' <summary>
    ''' Set to True by either Catch block of InsertMELRETIXDetails when the exception text contains
    ''' DeadlockIndicator; this function only ever sets it to True and never clears it.
    ''' </summary>
    Private _deadLockError As Boolean

    ''' <summary>
    ''' Inserts every detail line whose state is new and returns True, or False once any exception
    ''' has been caught. commitAmount forces commitment on or off, or with UseDefault asks CanCommit
    ''' per line. documentId = Integer.MinValue means "read it from field 0 of the document". refNo
    ''' is ByRef: each inserted line consumes one value, so the caller gets the next unused
    ''' reference back. xmlAcctAlloc must already have a root element when reverse-and-allocate
    ''' posting reaches a "P" line.
    ''' </summary>
    Private Function InsertMELRETIXDetails(ByVal documentDataItem As IPSFNetDataItem, ByRef refNo As Integer, ByVal documentNumber As Integer, ByVal isReversePost As Boolean, ByVal commitAmount As TriState, ByVal xmlAcctAlloc As XmlDocument, ByVal documentId As Integer) As Boolean

        Dim bHoldOrTemplate As Boolean
        Dim sNominal As String
        Dim sXRefLedger As String
        Dim sXRefAccount As String
        Dim sDescription As String
        Dim sUserField1 As String
        Dim sUserField2 As String
        Dim sUserField3 As String
        Dim sTaxType As String
        Dim sAuthUser As String
        Dim bCommitAmount As Boolean
        Dim sDefaultBudget As String
        Dim sDocType As String
        Dim dDocDate As Date
        Dim sPeriod As String
        Dim sYearCode As String
        Dim sCurrencyCode As String
        Dim sXFilingLocation As String
        Dim sXFilingSubLocation As String
        Dim dtFilingWhen As Date
        Dim sFilingPeriod As String
        Dim sFilingYearCode As String

        ' The session check throws before Errors.BeginUse and before the Try, so no EndUse or
        ' event-queue cleanup is owed when it fires.
        If Not documentDataItem.HasSession Then Throw New MelretixNullSessionStateException(TypeName(documentDataItem))

        ' The result starts as True; only the two Catch blocks change it, and the Finally passes
        ' it to both event-queue closers.
        InsertMELRETIXDetails = True

        ' Hold or template posting only counts in accounting mode; in every other mode the lines
        ' go to the normal detail tables and raise the normal detail events even if the
        ' destination option says hold. The flag picks the detail table, the user-field table,
        ' FromHold and the accounting event type.
        bHoldOrTemplate = ((Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD) OrElse (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE))
        If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then bHoldOrTemplate = False

        ' Integer.MinValue is the sentinel for "no id supplied", so the DOC_ID column then takes
        ' field 0 of the document.
        If documentId = Integer.MinValue Then documentId = CUtils.DataValueAsInt(documentDataItem, 0)

        ' Paired with Errors.EndUse in the Finally, so every path that gets past the session check
        ' releases it.
        Errors.BeginUse()

        Try

            ' Both event queues are opened before any row is written, so the events queued per
            ' line below are collected and then closed in the Finally together with the success
            ' flag.
            MELRETIXBusinessObjectBase.BeginEventQueue()

            BeginDocumentEventQueue()

            Dim detailList As IPSFNetDataList = documentDataItem.AssocList(NorriLia.DataTypes.PSFDT_DOCDETAIL)

            If bHoldOrTemplate Then detailList.FromHold = True

            Dim detailItem As IPSFNetDataItem

            ' The budgets object is disposed at once; only the default budget code is kept, as the
            ' BUDGETCODE fallback for lines with a blank field 30 in non-accounting modes.
            Using budgets As IPSFBO_Budgets_Base = New PSFBO_Budgets_Base

                sDefaultBudget = budgets.DefaultBudget

            End Using

            ' A reverse post ignores the document's own type, date, year and period and uses the
            ' reversing values from Options for every line and every nominal split row.
            If Not isReversePost Then
                sDocType = CUtils.DataValueAsStr(documentDataItem, 2)
                dDocDate = CUtils.DataValueAsDate(documentDataItem, 5, False)
                sYearCode = CUtils.DataValueAsStr(documentDataItem, 7)
                sPeriod = CUtils.DataValueAsStr(documentDataItem, 6)
            Else
                sDocType = Options.ReversingDocType
                dDocDate = Options.ReversingDocDate
                sYearCode = Options.ReversingDocYear
                sPeriod = Options.ReversingDocPeriod
            End If

            ' The commitment currency is resolved once per document and is only consumed by
            ' AddCommitmentSQL.
            sCurrencyCode = GetCommitmentCurrency(documentDataItem)

            ' These defaults stand when no cross reference or filing values are derived. An empty
            ' location gives empty XLEDGER/XACCOUNT values, and Date.MinValue keeps the HIGH
            ' columns out of the insert unless DirectAllocation supplies a date.
            sXFilingLocation = String.Empty
            sXFilingSubLocation = String.Empty
            dtFilingWhen = Date.MinValue
            sFilingYearCode = String.Empty
            sFilingPeriod = String.Empty

            Using nominals As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base

                If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then

                    If Options.XRefMode = MELRETIXOpts_Documents.optXRefMode.Automatic Then

                        ' The automatic cross reference is derived once for the whole document,
                        ' and only for new or original documents; for other states the location
                        ' stays empty.
                        If documentDataItem.State = NorriLia.DataStates.PSFDS_NEW OrElse documentDataItem.State = NorriLia.DataStates.PSFDS_ORIGINAL Then

                            ' The list is 1-based here and indexed with i - 1; lines marked for
                            ' deletion are skipped. The first qualifying line wins and Exit For
                            ' stops the scan.
                            For i As Integer = 1 To detailList.Count

                                detailItem = detailList.Item(i - 1)

                                If detailItem.State <> NorriLia.DataStates.PSFDS_FORDELETION Then

                                    ' For an original document, a cross reference already stored
                                    ' on a line (original values of fields 47 and 46, both
                                    ' non-blank) takes priority over deriving a new one.
                                    If documentDataItem.State = NorriLia.DataStates.PSFDS_ORIGINAL Then
                                        sXRefLedger = CUtils.DataOriginalValueAsStr(detailItem, 47)
                                        sXRefAccount = CUtils.DataOriginalValueAsStr(detailItem, 46)
                                        If Not String.IsNullOrWhiteSpace(sXRefLedger) AndAlso Not String.IsNullOrWhiteSpace(sXRefAccount) Then
                                            sXFilingLocation = sXRefLedger
                                            sXFilingSubLocation = sXRefAccount
                                            Exit For
                                        End If
                                    End If

                                    If String.IsNullOrWhiteSpace(sXFilingLocation) Then
                                        sNominal = CUtils.DataValueAsStr(detailItem, 5)
                                        sXRefAccount = CUtils.DataValueAsStr(detailItem, 7)

                                        If nominals.CouldBeUsedAsXRef(sNominal, sXRefAccount) Then

                                            sXFilingLocation = nominals.Ledger(sNominal)
                                            sXFilingSubLocation = sXRefAccount

                                            Exit For

                                        End If

                                    End If

                                End If

                            Next

                        End If

                    End If

                    If Options.ReversePosting = MELRETIXOpts_Documents.optReversePosting.REVERSE_AND_ALLOC Then

                        ' The filing date is the later of the document date and the
                        ' reversing date.
                        If dDocDate >= Options.ReversingDocDate Then
                            ' Ties go to the document date. On a reverse post dDocDate already
                            ' equals the reversing date, so both branches give the same value.
                            dtFilingWhen = dDocDate
                        Else
                            dtFilingWhen = Options.ReversingDocDate
                        End If

                        Using periods As IPSFBO_Periods_Base = New PSFBO_Periods_Base

                            ' The filing year and period are the later of the two. The
                            ' reversing period is used only when the document's period comes
                            ' before it. So date and period are chosen in the same direction.
                            If periods.Compare(sYearCode, sPeriod, Options.ReversingDocYear, Options.ReversingDocPeriod) = MELRETIXBusinessObjectBase.ComparisonResult.FirstIsLesser Then
                                ' On a reverse post the document year and period already equal the
                                ' reversing ones, so the comparison cannot return FirstIsLesser
                                ' and the Else branch yields the same values.
                                sFilingYearCode = Options.ReversingDocYear
                                sFilingPeriod = Options.ReversingDocPeriod
                            Else
                                sFilingYearCode = sYearCode
                                sFilingPeriod = sPeriod
                            End If

                        End Using

                    End If

                End If

                ' One helper serves every statement of every line. Reset after each ExecQuery
                ' clears the built statements, so each line's insert and its dependent batch run
                ' separately.
                Using db As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                    ' The stock object serves two lookups: the unit fallback in non-accounting
                    ' modes and ItemsPerBatch in purchasing mode.
                    Using stockBO As IPSFBO_Stock_Base = New NorriLia.PSFBO_Stock_Base
                        For j As Integer = 1 To detailList.Count

                            detailItem = detailList.Item(j - 1)

                            ' Only lines in the new state are inserted. Original, changed or
                            ' deleted lines are skipped and do not consume a refNo.
                            If detailItem.State = NorriLia.DataStates.PSFDS_NEW Then

                                ' SaveCommentData runs before the insert reads COMMID from the
                                ' same field 49; it is skipped when posting from hold.
                                If Not Options.PostingFromHold Then PSFBO_Documents_Base.SaveCommentData(detailItem, 49)

                                Dim sLGRSTAT As String

                                Dim sItemType As String
                                Dim sStockItem As String
                                Dim sUnit As String

                                ' The commit decision is made per line; UseDefault passes the
                                ' line's status field 26 to CanCommit. bCommitAmount is only read
                                ' when nominal split rows are built in non-accounting modes.
                                Select Case commitAmount
                                    Case TriState.True
                                        bCommitAmount = True
                                    Case TriState.False
                                        bCommitAmount = False
                                    Case TriState.UseDefault
                                        bCommitAmount = CanCommit(CUtils.DataValueAsStr(detailItem, 26))
                                End Select

                                db.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)

                                db.AddTable(DetailTable(bHoldOrTemplate))

                                sNominal = CUtils.DataValueAsStr(detailItem, 5)

                                ' A blank nominal gives an empty ledger and, below, an empty
                                ' account too, so an account is never written without its nominal.
                                If Not String.IsNullOrWhiteSpace(sNominal) Then
                                    sXRefLedger = nominals.Ledger(sNominal)
                                Else
                                    sXRefLedger = String.Empty
                                End If

                                sDescription = CUtils.DataValueAsStr(detailItem, 9)
                                sUserField1 = CUtils.DataValueAsStr(detailItem, 40)
                                sUserField2 = CUtils.DataValueAsStr(detailItem, 41)
                                sUserField3 = CUtils.DataValueAsStr(detailItem, 42)
                                sTaxType = CUtils.DataValueAsStr(detailItem, 17)
                                sAuthUser = CUtils.DataValueAsStr(detailItem, 48)

                                If Not String.IsNullOrWhiteSpace(sNominal) Then
                                    sXRefAccount = CUtils.DataValueAsStr(detailItem, 7)
                                Else
                                    sXRefAccount = String.Empty
                                End If

                                sLGRSTAT = CUtils.DataValueAsStr(detailItem, 14)

                                ' Under reverse-and-allocate, every status except "N" is forced to
                                ' "P". For example, blank or "A" becomes "P" while "N" stays "N";
                                ' only "P" lines get an allocation number below.
                                If Options.ReversePosting = MELRETIXOpts_Documents.optReversePosting.REVERSE_AND_ALLOC Then
                                    If sLGRSTAT <> "N" Then
                                        sLGRSTAT = "P"
                                    End If
                                End If

                                db.AddValue("[DOC_ID]", db.AddParameter(documentId))

                                db.AddValue("[DOCTYPE]", db.AddParameter(sDocType))
                                db.AddValue("[DOCNUM]", db.AddParameter(documentNumber))
                                ' Normally the running refNo is used. When posting from hold, the
                                ' line keeps its own reference from field 4 (0 if missing), and
                                ' the running refNo is not pushed back into the line at field 4.
                                If Not Options.PostingFromHold Then
                                    db.AddValue("[REFNO]", db.AddParameter(refNo))
                                Else
                                    db.AddValue("[REFNO]", db.AddParameter(CUtils.DataValueAsInt(detailItem, 4, 0)))
                                End If
                                db.AddValue("[COMPANYCODE]", db.AddParameter(ContextUtilities.Session.ActiveCompany))
                                db.AddValue("[COMMID]", db.AddParameter(CUtils.DataValueAsInt(detailItem, 49, 0)))
                                ' A blank description adds no DESCRIPTION column, leaving it to
                                ' the table's default.
                                If Not String.IsNullOrWhiteSpace(sDescription) Then db.AddValue("[DESCRIPTION]", db.AddParameter(sDescription))

                                db.AddValue("[DOCDATE]", db.AddParameter(dDocDate))

                                db.AddValue("[DUEDATE]", db.AddParameter(CUtils.DataValueAsDate(detailItem, 10, False)))
                                ' Input date and time are SQL expressions evaluated by the
                                ' database server, not parameters; convert style 106 produces a
                                ' "dd mon yyyy" string.
                                db.AddValue("[INPUTDATE]", "convert(nvarchar(11),getdate(),106)")
                                db.AddValue("[INPUTTIME]", "getdate()")

                                db.AddValue("[TAXTYPE]", db.AddParameterN(sTaxType), True)
                                db.AddValue("[USERFIELD1]", db.AddParameterN(sUserField1))
                                db.AddValue("[USERFIELD2]", db.AddParameterN(sUserField2))
                                db.AddValue("[USERFIELD3]", db.AddParameterN(sUserField3))
                                db.AddValue("[AUTHUSER]", db.AddParameterN(sAuthUser))

                                ' The line is given the same doc type and number that the row is
                                ' inserted with; refNo goes to field 4 only when not posting from
                                ' hold, matching the REFNO choice above.
                                detailItem.ISV(2, sDocType)
                                detailItem.ISV(3, documentNumber)
                                If Not Options.PostingFromHold Then
                                    detailItem.ISV(4, refNo)
                                End If

                                ' Outside purchasing, NOMINAL and ACCOUNT come from the line. In
                                ' purchasing they come from the document header further down, and
                                ' the line's values go to PNOMINAL and PACCOUNT instead.
                                If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_PURCH Then
                                    db.AddValue("[NOMINAL]", db.AddParameterN(sNominal))
                                    db.AddValue("[ACCOUNT]", db.AddParameterN(sXRefAccount))
                                End If

                                ' Accounting-only columns use the document-level period and year,
                                ' not the per-line fields 53 and 52 used in other modes.
                                If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then

                                    db.AddValue("PERIOD", db.AddParameterN(sPeriod))
                                    db.AddValue("YEARCODE", db.AddParameterN(sYearCode))

                                    db.AddValue("[DETAILSTATUS]", db.AddParameter(sLGRSTAT))
                                    ' The DISCOUNT column is added only for a non-zero field 31.
                                    If Not CUtils.DataValueAsDecimal(detailItem, 31) = 0 Then
                                        db.AddValue("DISCOUNT", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 31)))
                                    End If
                                    db.AddValue("[LEDGER]", db.AddParameterN(sXRefLedger))

                                    If Not String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(detailItem, 38)) Then
                                        db.AddValue("[PAYLIST]", db.AddParameter(CUtils.DataValueAsStr(detailItem, 38)))
                                    End If

                                    ' Automatic mode stamps the document-wide cross reference onto
                                    ' each line. Explicit mode reads each line's own fields 47 and
                                    ' 46. None omits the XLEDGER and XACCOUNT columns entirely.
                                    If Options.XRefMode = MELRETIXOpts_Documents.optXRefMode.Automatic Then
                                        detailItem.ISV(47, sXFilingLocation)
                                        detailItem.ISV(46, sXFilingSubLocation)
                                    ElseIf Options.XRefMode = MELRETIXOpts_Documents.optXRefMode.Explicit Then
                                        sXFilingLocation = CUtils.DataValueAsStr(detailItem, 47)
                                        sXFilingSubLocation = CUtils.DataValueAsStr(detailItem, 46)
                                    End If

                                    If Options.XRefMode <> MELRETIXOpts_Documents.optXRefMode.None Then
                                        db.AddValue("[XLEDGER]", db.AddParameterN(sXFilingLocation), True)
                                        db.AddValue("[XACCOUNT]", db.AddParameterN(sXFilingSubLocation), True)
                                    End If

                                    ' A reverse post inserts all five amounts with their signs
                                    ' flipped. For example, VALUE 100.00 and DOCCURRENCY -25.00
                                    ' are stored as -100.00 and 25.00.
                                    If Not isReversePost Then
                                        db.AddValue("[VALUE]", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 23, 0)))
                                        db.AddValue("[NOMCURRENCY]", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 24, 0)))
                                        db.AddValue("[ACCCURRENCY]", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 21, 0)))
                                        db.AddValue("[DOCCURRENCY]", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 22, 0)))
                                        db.AddValue("[USERVALUE]", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 25, 0)))
                                    Else
                                        db.AddValue("[VALUE]", db.AddParameter(-CUtils.DataValueAsDecimal(detailItem, 23, 0)))
                                        db.AddValue("[NOMCURRENCY]", db.AddParameter(-CUtils.DataValueAsDecimal(detailItem, 24, 0)))
                                        db.AddValue("[ACCCURRENCY]", db.AddParameter(-CUtils.DataValueAsDecimal(detailItem, 21, 0)))
                                        db.AddValue("[DOCCURRENCY]", db.AddParameter(-CUtils.DataValueAsDecimal(detailItem, 22, 0)))
                                        db.AddValue("[USERVALUE]", db.AddParameter(-CUtils.DataValueAsDecimal(detailItem, 25, 0)))
                                    End If

                                    ' 0 means "no allocation" and is what the ALLOCATION column
                                    ' gets unless a "P" line or DirectAllocation supplies a
                                    ' number.
                                    Dim iAlloc As Integer = 0
                                    Dim elAlloc As XmlElement
                                    Dim sNodeSelect As String

                                    Dim transactionType As DocumentTransactionType

                                    ' Allocation numbers are cached in xmlAcctAlloc, keyed by
                                    ' account and ledger when the line has a ledger, otherwise by
                                    ' nominal. The first line for a key calls
                                    ' GetNextAllocationNumber and stores the result in the anum
                                    ' attribute. Later lines with the same key reuse it, so for
                                    ' example two "P" lines on account X, ledger L share one
                                    ' number and make one call.
                                    If Options.ReversePosting = MELRETIXOpts_Documents.optReversePosting.REVERSE_AND_ALLOC Then

                                        If sLGRSTAT = "P" Then

                                            If Not String.IsNullOrWhiteSpace(sXRefLedger) Then

                                                ' XmlMatchValue builds the XPath literals for the a
                                                ' and l attribute comparison, so the lookup matches
                                                ' exactly the values stored by SetAttribute below.
                                                sNodeSelect = String.Format("ACCT[@a={0} and @l={1}]", CUtils.XmlMatchValue(sXRefAccount), CUtils.XmlMatchValue(sXRefLedger))

                                                elAlloc = DirectCast(xmlAcctAlloc.DocumentElement.SelectSingleNode(sNodeSelect), Xml.XmlElement)

                                                If elAlloc Is Nothing Then
                                                    elAlloc = xmlAcctAlloc.CreateElement("ACCT")

                                                    elAlloc.SetAttribute("a", sXRefAccount)
                                                    elAlloc.SetAttribute("l", sXRefLedger)
                                                    elAlloc.SetAttribute("anum", "0")

                                                    xmlAcctAlloc.DocumentElement.AppendChild(elAlloc)

                                                    iAlloc = GetNextAllocationNumber(String.Empty, sXRefLedger, sXRefAccount)

                                                    elAlloc.SetAttribute("anum", iAlloc.ToString(CultureInfo.InvariantCulture))
                                                Else
                                                    ' An existing cache entry returns its stored number;
                                                    ' an unparsable anum becomes 0.
                                                    iAlloc = CUtils.StrAsInt(elAlloc.GetAttribute("anum"), 0)
                                                End If

                                            Else

                                                sNodeSelect = String.Format("NOM[@n={0}]", CUtils.XmlMatchValue(sNominal))

                                                elAlloc = DirectCast(xmlAcctAlloc.DocumentElement.SelectSingleNode(sNodeSelect), Xml.XmlElement)

                                                If elAlloc Is Nothing Then
                                                    elAlloc = xmlAcctAlloc.CreateElement("NOM")

                                                    elAlloc.SetAttribute("n", sNominal)
                                                    elAlloc.SetAttribute("anum", "0")

                                                    xmlAcctAlloc.DocumentElement.AppendChild(elAlloc)

                                                    ' Nominal-keyed entries ask for the next number with
                                                    ' an empty ledger and account, the reverse of the
                                                    ' account-keyed call above.
                                                    iAlloc = GetNextAllocationNumber(sNominal, String.Empty, String.Empty)

                                                    elAlloc.SetAttribute("anum", iAlloc.ToString(CultureInfo.InvariantCulture))
                                                Else
                                                    iAlloc = CUtils.StrAsInt(elAlloc.GetAttribute("anum"), 0)
                                                End If

                                            End If

                                        End If

                                    End If

                                    ' DirectAllocation takes the allocation number and filing
                                    ' date, year and period straight from the line (fields 29, 33,
                                    ' 35, 34), replacing both the cached number and the values
                                    ' derived from the reversing options.
                                    If Options.DirectAllocation Then
                                        iAlloc = CUtils.DataValueAsInt(detailItem, 29)
                                        dtFilingWhen = CUtils.DataValueAsDate(detailItem, 33, False)
                                        sFilingYearCode = CUtils.DataValueAsStr(detailItem, 35)
                                        sFilingPeriod = CUtils.DataValueAsStr(detailItem, 34)
                                    End If

                                    ' ALLOCATION is always written in accounting mode, as 0 when
                                    ' nothing applies.
                                    db.AddValue("[ALLOCATION]", db.AddParameter(iAlloc))

                                    ' HIGHDATE, HIGHYEAR and HIGHPERIOD are written only for an
                                    ' allocated line with a real filing date; Date.MinValue marks
                                    ' "none derived".
                                    If iAlloc > 0 Then
                                        If dtFilingWhen <> Date.MinValue Then
                                            db.AddValue("[HIGHDATE]", db.AddParameter(dtFilingWhen))
                                            db.AddValue("[HIGHYEAR]", db.AddParameter(sFilingYearCode))
                                            db.AddValue("[HIGHPERIOD]", db.AddParameter(sFilingPeriod))
                                        End If
                                    End If

                                    ' Field 51 defaults to 0, and a zero transaction type leaves
                                    ' the TRANSACTIONTYPE column out.
                                    transactionType = CType(CUtils.DataValueAsInt(detailItem, 51, 0), DocumentTransactionType)

                                    If transactionType <> 0 Then db.AddValue("[TRANSACTIONTYPE]", db.AddParameter(CInt(transactionType)))

                                End If

                                ' Distribution lines start with zero allocated quantity and take
                                ' their location from document header field 19.
                                If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST Then

                                    Dim dTotalAmount As Decimal

                                    dTotalAmount = CUtils.DataValueAsDecimal(detailItem, 18)

                                    db.AddValue("[ALLOCATEDQTY]", db.AddParameter(0))
                                    db.AddValue("[AMOUNT]", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 8, 0)))
                                    db.AddValue("[LOCATION]", db.AddParameter(CUtils.DataValueAsStr(documentDataItem, 19)))
                                    db.AddValue("[SOPSTATUS]", db.AddParameter(CUtils.DataValueAsStr(detailItem, 26)))
                                    db.AddValue("[TOTALAMOUNT]", db.AddParameter(dTotalAmount))

                                End If

                                ' Cleared for every line so a previous line's item type and stock
                                ' item never carry into this line's insert.
                                sItemType = String.Empty
                                sStockItem = String.Empty

                                If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then

                                    sItemType = CUtils.DataValueAsStr(detailItem, 16)
                                    sStockItem = CUtils.DataValueAsStr(detailItem, 15)
                                    sUnit = CUtils.DataValueAsStr(detailItem, 20)

                                    ' A blank unit falls back to the stock item's own unit.
                                    If String.IsNullOrEmpty(sUnit) Then
                                        sUnit = stockBO.Unit(sItemType, sStockItem)
                                    End If

                                    ' Non-accounting modes take period and year from the line
                                    ' itself (fields 53 and 52) rather than from the document.
                                    db.AddValue("PERIOD", db.AddParameterN(CUtils.DataValueAsStr(detailItem, 53)), True)
                                    db.AddValue("YEARCODE", db.AddParameterN(CUtils.DataValueAsStr(detailItem, 52)), True)
                                    db.AddValue("[ACTIONEDQTY]", db.AddParameter(0))
                                    db.AddValue("[BUDGETCODE]", db.AddParameterN(CUtils.DataValueAsStr(detailItem, 30, sDefaultBudget)), True)
                                    db.AddValue("[DISCOUNTAMOUNT]", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 31, 0)))
                                    db.AddValue("[DISCOUNTRATE]", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 32, 0)))
                                    db.AddValue("[QUANTITY]", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 13, 0)))
                                    db.AddValue("[STOCKITEM]", db.AddParameterN(sStockItem), True)
                                    db.AddValue("[STOCKTYPE]", db.AddParameterN(sItemType), True)
                                    db.AddValue("[UNIT]", db.AddParameterN(sUnit), True)
                                    db.AddValue("[UPCOUNT]", db.AddParameter(1))
                                    db.AddValue("[USERID]", db.AddParameter(ContextUtilities.Session.LoggedUserId))
                                    db.AddValue("[VATRATE]", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 45, 0)))

                                End If

                                If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then

                                    db.AddValue("[NOMINAL]", db.AddParameterN(CUtils.DataValueAsStr(documentDataItem, 10)), True)
                                    db.AddValue("[ACCOUNT]", db.AddParameterN(CUtils.DataValueAsStr(documentDataItem, 14)), True)

                                    db.AddValue("[PNOMINAL]", db.AddParameterN(sNominal), True)
                                    db.AddValue("[PACCOUNT]", db.AddParameterN(sXRefAccount), True)

                                    db.AddValue("[POPSTATUS]", db.AddParameter(CUtils.DataValueAsStr(detailItem, 26)))
                                    db.AddValue("[PRICEPERBATCH]", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 12, 0)))
                                    ' SHOWPRICES is stored as a Y/N value and defaults to shown
                                    ' when field 39 is missing.
                                    db.AddValue("[SHOWPRICES]", db.AddParameterYN(CUtils.DataValueAsBoolean(detailItem, 39, True)))
                                    db.AddValue("[TOTALCOST]", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 19, 0)))

                                    ' Items per batch are looked up from the stock item rather
                                    ' than taken from the line.
                                    db.AddValue("[ITEMSPERBATCH]", db.AddParameter(stockBO.ItemsPerBatch(sItemType, sStockItem)))

                                End If

                                ' Appending SelectIdentity makes this ExecQuery return the new
                                ' row's identity. That id is needed before the dependent rows
                                ' below, which all reference it.
                                db.SelectIdentity()

                                Dim detailId As Integer

                                detailId = CInt(ExecQuery(db))
                                detailItem.ISV(0, detailId)

                                ' Reset clears the executed insert so the dependent statements for
                                ' this line start a fresh batch.
                                db.Reset()

                                ' Nominal split rows are only written outside accounting mode.
                                ' Each is linked to the new detail id, doc type, number and
                                ' running refNo, and is batched with the user-field and reference
                                ' inserts into the single ExecQuery further down.
                                If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then

                                    db.DefaultDatabase = ContextUtilities.Session.ActiveDatabase

                                    Dim analReporting As IPSFNetDataList
                                    Dim analReportingItem As IPSFNetDataItem

                                    analReporting = detailItem.AssocList(NorriLia.DataTypes.PSFDT_NOMSPLIT)
                                    analReportingItem = Nothing

                                    For reportingIndex As Integer = 0 To analReporting.Count - 1

                                        analReportingItem = analReporting.Item(reportingIndex)

                                        analReportingItem.ISV(1, detailId)

                                        analReportingItem.ISV(2, sDocType)
                                        analReportingItem.ISV(3, documentNumber)
                                        analReportingItem.ISV(4, refNo)
                                        analReportingItem.ISV(10, 1)

                                        ' A split pointing at the active database, or with no
                                        ' database id (the default is the active id), is stored
                                        ' with -1. For example, with active id 3, a value of 3 or
                                        ' blank becomes -1 while 5 stays 5; NOMINAL_DB_ID then
                                        ' takes that value.
                                        If CUtils.DataValueAsInt(analReportingItem, 14, ContextUtilities.Session.ActiveDatabaseId) = ContextUtilities.Session.ActiveDatabaseId Then analReportingItem.ISV(14, -1)

                                        db.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)

                                        db.AddTable("[DD_NOMINALSPLIT]")

                                        db.AddValue("[UPCOUNT]", db.AddParameter(1))
                                        db.AddValue("[DOCTYPE]", db.AddParameter(sDocType))
                                        db.AddValue("[DOCNUM]", db.AddParameter(documentNumber))
                                        db.AddValue("[REFNO]", db.AddParameter(refNo))
                                        db.AddValue("[NOMINAL]", db.AddParameterN(CUtils.DataValueAsStr(analReportingItem, 7)), True)
                                        db.AddValue("[LEDGER]", db.AddParameterN(CUtils.DataValueAsStr(analReportingItem, 6)), True)
                                        db.AddValue("[ACCOUNT]", db.AddParameterN(CUtils.DataValueAsStr(analReportingItem, 5)), True)
                                        db.AddValue("[TYPE]", db.AddParameter(CUtils.DataValueAsStr(analReportingItem, 9)))
                                        db.AddValue("[VALUE]", db.AddParameter(CUtils.DataValueAsDecimal(analReportingItem, 11)))
                                        db.AddValue("[RATE]", db.AddParameter(CUtils.DataValueAsDecimal(analReportingItem, 8)))
                                        db.AddValue("[COMPANYCODE]", db.AddParameter(ContextUtilities.Session.ActiveCompany))

                                        ' DETAIL_ID is read back from field 1, which was just set
                                        ' to detailId above.
                                        db.AddValue("[DETAIL_ID]", db.AddParameter(CUtils.DataValueAsInt(analReportingItem, 1)))
                                        db.AddValue("[NOMINAL_ID]", db.AddParameter(CUtils.DataValueAsInt(analReportingItem, 12)))
                                        db.AddValue("[ACCOUNT_ID]", db.AddParameterN(CUtils.DataValueAsInt(analReportingItem, 13, Integer.MinValue)))
                                        db.AddValue("[NOMINAL_DB_ID]", db.AddParameter(CUtils.DataValueAsInt(analReportingItem, 14)))
                                        db.AddValue("[AUTHUSER]", db.AddParameterN(CUtils.DataValueAsStr(analReportingItem, 15)), True)

                                        ' Commitment SQL is added per split row, and only when
                                        ' this line commits and the document has a non-blank year
                                        ' code.
                                        If bCommitAmount Then
                                            If Not String.IsNullOrWhiteSpace(sYearCode) Then
                                                AddCommitmentSQL(db, detailItem, analReportingItem, dDocDate, sCurrencyCode)
                                            End If
                                        End If

                                    Next

                                    ' Only the last split item and the list are passed to
                                    ' FreeObject after the loop; when the list is empty the item
                                    ' is still Nothing.
                                    FreeObject(analReportingItem, False)
                                    FreeObject(analReporting, False)

                                End If

                                ' User-field values are inserted for accounting and purchasing
                                ' lines only, and only those in the new state, each tied to the
                                ' new detail id.
                                If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC OrElse ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then

                                    For Each userField As NorriLia.IPSFNetDataItem In detailItem.AssocList(NorriLia.DataTypes.PSFDT_DA_USERFIELD_VALUE)

                                        If userField.State = NorriLia.DataStates.PSFDS_NEW Then

                                            db.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)

                                            db.AddTable(DetailUserfieldValueTable(bHoldOrTemplate))

                                            db.AddValue("[DETAIL_ID]", db.AddParameter(detailId))
                                            db.AddValue("[USERFIELD_ID]", db.AddParameter(CUtils.DataValueAsInt(userField, 2)))
                                            db.AddValue("[USERFIELD_VALUE]", db.AddParameter(CUtils.DataValueAsStr(userField, 3)))

                                            userField.ISV(1, detailId)

                                        End If

                                    Next

                                End If

                                ' Document events are queued per line outside accounting mode;
                                ' accounting lines only get the detail event below.
                                If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then

                                    QueueDocumentEvent(documentDataItem, detailItem, Nothing, -1)

                                End If

                                If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then

                                    ' Field 50 holds the source detail id. RefNoFromDetailId maps
                                    ' it to that detail's reference, and Integer.MinValue means
                                    ' there is no link, so no reference row is written.
                                    Dim iFromDetailRef = RefNoFromDetailId(CUtils.DataValueAsInt(detailItem, 50, Integer.MinValue))

                                    If iFromDetailRef <> Integer.MinValue Then

                                        db.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)

                                        db.AddTable(DetailRefTable)

                                        db.AddValue("[REFNOFROM]", db.AddParameter(iFromDetailRef))
                                        db.AddValue("[REFNOTO]", db.AddParameter(refNo))
                                        db.AddValue("[LINKQTY]", db.AddParameter(CUtils.DataValueAsDecimal(detailItem, 13, 0)))

                                    End If

                                End If

                                ' This second ExecQuery runs whatever dependent statements were
                                ' batched for the line; in accounting mode with no new user fields
                                ' that batch may be empty.
                                ExecQuery(db)

                                db.Reset()

                                ' Each mode queues its own detail insert event. In accounting mode
                                ' the hold/template flag selects the hold-detail event type.
                                Select Case ContextUtilities.Session.AppMode

                                    Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                                        If Not bHoldOrTemplate Then
                                            QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingDetail, PSFBO_Misc_Base.MELRETIXEventType.Insert, detailId, String.Empty)
                                        Else
                                            QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingHoldDetail, PSFBO_Misc_Base.MELRETIXEventType.Insert, detailId, String.Empty)
                                        End If
                                    Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                                        QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.SalesDetail, PSFBO_Misc_Base.MELRETIXEventType.Insert, detailId, String.Empty)
                                    Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
                                        QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.PurchasingDetail, PSFBO_Misc_Base.MELRETIXEventType.Insert, detailId, String.Empty)
                                End Select

                                ' refNo advances only after a new line and its dependent rows are
                                ' written. For example, starting at 10 with three new lines uses
                                ' 10, 11 and 12 and returns 13; if an exception stops the loop,
                                ' the caller sees the value reached so far.
                                refNo += 1

                            End If

                        Next
                    End Using

                End Using

            End Using

        Catch exDAL As MelretixDataAccessLayerException

            CUtils.TraceException(exDAL)

            InsertMELRETIXDetails = False

            Errors.LogException(exDAL)

            ' Data-layer errors carry the database message in the inner exception, so the deadlock
            ' check looks there rather than at the outer message.
            If exDAL.InnerException.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True

        Catch ex As Exception

            CUtils.TraceException(ex)

            InsertMELRETIXDetails = False

            Errors.LogException(ex, 1037)

            ' For any other exception the deadlock check uses the exception's own message, matched
            ' case-insensitively.
            If ex.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then _deadLockError = True

        Finally

            ' The queues are closed in the reverse of the order they were opened, each given the
            ' success flag, and Errors.EndUse runs last to balance BeginUse.
            EndDocumentEventQueue(InsertMELRETIXDetails)

            MELRETIXBusinessObjectBase.EndEventQueue(InsertMELRETIXDetails)

            Errors.EndUse()

        End Try

    End Function

End Class
