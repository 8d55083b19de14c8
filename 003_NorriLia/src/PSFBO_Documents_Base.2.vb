Imports System.Globalization
Imports NorriLia.Utility
Imports NorriLia.DataTypes
Imports NorriLia.MELRETIXBusinessObjectBase

Partial Public Class PSFBO_Documents_Base
    Inherits MELRETIXBusinessObjectBase
    Implements IPSFBO_Documents_Base

    ''' <summary>
    ''' Given a linkDetailDataItem of a statement line (that was tagged as a linked line) and a masterDetailDataItem
    ''' of a master document detailline, the value of the combined distribution lines in the line array (excluding those
    ''' belonging to the master detailLine) can be computed (on quantity or value). If the matchstatus is not empty, then only
    ''' the detail lines with this matchstatus will be included in the sum.
    ''' The method will use the distribution lines of all the detaillines (in the document list) of the original document.
    ''' </summary>
    Protected Overloads Shared Function LinkedForwardValueOfLine(onQuantity As Boolean, linkDetailDataItem As IPSFNetDataItem, masterDetailDataItem As IPSFNetDataItem, _
                                            documentList As IPSFNetDataList, Optional matchStatus As String = "") As Decimal
        If linkDetailDataItem Is Nothing Then Return 0
        LinkedForwardValueOfLine = 0
        Dim lineArray As IPSFNetDataList = linkDetailDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
        Dim toLineStatus As String = matchStatus
        Dim toLineNumber As Integer = CUtils.DataValueAsInt(masterDetailDataItem, 0)
        Dim linkedDocINdex As Integer
        Dim linkedDetailDataItem As IPSFNetDataItem
        For idx2 As Integer = 0 To lineArray.Count - 1
            ' LocateDetailInDocumentList can append documents to documentList, so the caller's
            ' list grows, and repeated calls reuse the documents already loaded.
            linkedDetailDataItem = LocateDetailInDocumentList(lineArray.Item(idx2), documentList, linkedDocINdex)
            ' Only the detail number (field 0) is compared, so any line carrying the master line's
            ' number is left out of the sum.
            If CUtils.DataValueAsInt(linkedDetailDataItem, 0) = toLineNumber Then Continue For
            'only match the given status if we have one to match:  
            If String.IsNullOrEmpty(toLineStatus) OrElse toLineStatus = CUtils.DataValueAsStr(linkedDetailDataItem, 26) Then
                LinkedForwardValueOfLine += PSFBO_Documents_Base.ValueOfDistributionLine(onQuantity, linkedDetailDataItem)
            End If
        Next
    End Function

    ''' <summary>
    ''' Locate a document for a detailDataItem in the document list. If the same document has more than one line this will increase
    ''' the efficiency. 
    ''' </summary>
    Protected Overloads Shared Function LocateDetailInDocumentList(detailDataItem As IPSFNetDataItem, documentList As IPSFNetDataList, ByRef linkedDocumentIndex As Integer) As IPSFNetDataItem
        If detailDataItem Is Nothing OrElse documentList Is Nothing Then Return Nothing

        Dim linkedDocNumber As Integer = CUtils.DataValueAsInt(detailDataItem, 1)
        Dim linkedDetailNumber As Integer = CUtils.DataValueAsInt(detailDataItem, 0)
        Dim linkedDocumentDataItem As IPSFNetDataItem
        ' Documents are matched on field 0 against the document number in the detail's field 1. A
        ' document not yet in the list is loaded through its association and appended, and
        ' linkedDocumentIndex points at it either way.
        linkedDocumentIndex = documentList.FindItemIndex(0, linkedDocNumber)
        If linkedDocumentIndex >= 0 Then
            linkedDocumentDataItem = documentList.Item(linkedDocumentIndex)
        Else
            linkedDocumentDataItem = detailDataItem.AssocItem(DataTypes.PSFDT_DOCUMENT)
            documentList.Append(linkedDocumentDataItem)
            linkedDocumentIndex = documentList.Count - 1
        End If
        ' The detail returned is the one held in the listed document's detail list, matched on
        ' detail number.
        Return linkedDocumentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL).FindItem(0, linkedDetailNumber)
    End Function

    ''' <summary>
    ''' Does a docStatus exists (calls GetCachedDocStatus).
    ''' </summary>
    Protected Shared Function DocStatusExists(documentStatus As String) As Boolean
        ' In accounts mode this always reports False without consulting the cache.
        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then Return False
        Return Not GetCachedDocStatus(documentStatus, Nothing) Is Nothing
    End Function

    ''' <summary>
    ''' Checks whether a given reference number exists in the appropriate table.
    ''' </summary>
    ''' <param name="refNo">The value of the posted reference number.</param>
    ''' <param name="holdData">Posting to hold? Table name should be used</param>
    ''' <returns>True if the reference number exists.</returns>
    Private Overloads Shared Function RefNoExists(refNo As Integer, holdData As Boolean) As Boolean
        Using sqlQuery As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            sqlQuery.AddStatement()
            sqlQuery.NoTableLocks = True
            sqlQuery.SetLimit(1)
            sqlQuery.AddTable(DetailTable(holdData), "[D]")
            sqlQuery.AddField("1")
            sqlQuery.AddStatementPredicate("[REFNO]=" & sqlQuery.AddParameter(refNo))
            ' The query selects the constant 1 with a limit of one row, so the result equals 1
            ' only when at least one row holds this reference number.
            Return QueryDataItemInteger(sqlQuery) = 1
        End Using
    End Function

    ''' <summary>
    ''' Returns a PSFCIDocument dataitem for a doctype/docnumber pair. 
    ''' </summary>
    ''' <param name="fromHold">does the item come from hold?</param>
    Protected Overloads Function GetPsDocument(documentType As String, documentNumber As Integer, fromHold As Boolean) As IPSFNetDataItem
        Dim melretixDocument As IPSFNetDataItem = PSFBO_Documents_Base.CreateNewDataItem(GetType(PSFCI_Document), fromHold)
        melretixDocument.InitValue(2, documentType)
        melretixDocument.InitValue(1, documentNumber)
        ' The state is set to OK so the item is treated as an existing document and not a new one.
        melretixDocument.State = DataStates.PSFDS_OK
        Return melretixDocument
    End Function

    ''' <summary>
    ''' Returns a PSFCIDocument dataitem for a document id. The state of the dataitem is PSFDS_OK. 
    ''' Note that this function does not check whether a given id exists in the database.
    ''' </summary>
    Protected Overloads Function GetPsDocument(documentId As Integer, fromHold As Boolean) As IPSFNetDataItem
        Dim melretixDocument As IPSFNetDataItem = PSFBO_Documents_Base.CreateNewDataItem(GetType(PSFCI_Document), fromHold)
        melretixDocument.InitValue(0, documentId)
        melretixDocument.State = DataStates.PSFDS_OK
        Return melretixDocument
    End Function

    ''' <summary>
    ''' Compute currencies as used in validateMELRETIXDocAccounting. Business rule: If the document currency is specified,
    ''' however currency- and nominal value are not equal, the currency value is the one that is FIXED: The one that 
    ''' should remain the same after 2 following conversions.
    ''' 
    ''' Symbol: at = amountPosted (posted value in account currency). 
    '''         nt = amountInNominalCurrency (posted value in nominal  currency). 
    '''         ht = amountOfHomeValue (posted home value) 
    '''         ct = amountInCurrency (posted value in document  currency)
    ''' 
    ''' if documentCurrency is specified then
    '''   if amountInCurrency (ct) IsNot ZERO then
    '''      amountOfHomevalue (ht) = amountInCurrency (ct) convert documentCurrency -> 
    '''                                 Base AT DOCUMENTDATE (-> used errorAdjustment)
    '''      if amountOfHomevalue (ht) is not equal to the original value then
    '''         homeValueConverted = true, the original value is kept in errorAdjustment
    '''      end if
    ''' else
    '''   amountOfHomevalue (ht) = AmountInCurrency (ct) (there is no document currency)
    '''   amountInCurrency (ct) = zero
    ''' End If
    '''
    ''' If nominalCurrency is specified then
    '''   if nominalCurrency equals documentCurrency then
    '''      amountInNominalalue (nt) = amountInCurrency (ct)
    ''' else    
    '''      amountInNominal (nt) = amountOfHomeValue (ht) [convert base -> NominalCurrency]
    '''End if
    '''Else
    '''   amountInNominalValue (nt) = zero
    ''' End if
    ''' 
    '''If accountCurrency is specified then
    '''   if accountcurrency equals documentCurrency then
    '''      amountPosted (at) = amountInCurrency (ct)
    '''   Else
    '''      If accounCurrency equals nominalCurrency then
    '''        amountPosted (at) = amountInNominalValue
    '''      Else
    '''        amountPosted (at) = amountOfHomeValue (ht) [convert base -> accountCurrency]
    '''      End if
    '''   End if
    '''Else
    '''   amountPosted = zero
    ''' End if
    ''' 
    ''' </summary>
    ''' <param name="documentDate">posted document date</param>
    ''' <param name="documentCurrency">currency code specified on the document</param>
    ''' <param name="nominalCurrency">currency code of the nominalaccount</param>
    ''' <param name="accountCurrency">currency code of the bankAccount</param>
    Private Sub ComputeCurrenciesForPosting(documentDate As Date, documentCurrency As String, nominalCurrency As String, accountCurrency As String, _
                                            ByRef homeValue As Decimal, ByRef documentValue As Decimal, ByRef nominalValue As Decimal, ByRef accountValue As Decimal, ByRef errorAdjustment As Decimal, _
                                            ByRef homeValueConverted As Boolean, ignoreDocumentValue As Boolean)

        'if there is a document currency, the home value must be computed from an EXISTING home value, to avoid rounding errors
        If Not ignoreDocumentValue Then
            ' With ignoreDocumentValue set, homeValue is taken as passed in, and documentValue and
            ' homeValueConverted are left unchanged.
            If Not String.IsNullOrWhiteSpace(documentCurrency) Then
                If documentValue = 0 Then
                    homeValue = 0
                    homeValueConverted = False
                Else
                    ' The error adjustment is taken off before converting, so the home value comes
                    ' from the unadjusted amount. For example, a document value of 100.00 with
                    ' adjustment 0.01 converts 99.99.
                    Dim originalValue As Decimal = documentValue - errorAdjustment
                    homeValue = ConvertCurrency(originalValue, documentCurrency, documentDate, CurrencyConversionDirection.FromCurrencyToBase, errorAdjustment)
                    ' This flag is only ever raised here and never cleared, so a True value passed
                    ' in survives even when this line converts without difference.
                    If homeValue <> documentValue Then homeValueConverted = True
                End If
            Else
                homeValue = documentValue
                homeValueConverted = False
                ' Without a document currency there is no separate document amount, so the value
                ' moves to home and the document value is zeroed before the nominal and account
                ' values are derived.
                documentValue = 0
            End If
        End If

        If Not String.IsNullOrWhiteSpace(nominalCurrency) Then
            If nominalCurrency = documentCurrency Then
                nominalValue = documentValue
            Else
                nominalValue = ConvertCurrency(homeValue, nominalCurrency, documentDate, CurrencyConversionDirection.FromBaseToCurrency, 0D)
            End If
        Else
            nominalValue = 0
        End If

        If Not String.IsNullOrWhiteSpace(accountCurrency) Then
            ' Precedence is document currency, then nominal currency, then conversion from home. A
            ' matching currency copies an amount instead of converting again, so it gets no second
            ' rounding.
            If accountCurrency = documentCurrency Then
                accountValue = documentValue
            Else
                If accountCurrency = nominalCurrency Then
                    accountValue = nominalValue
                Else
                    accountValue = ConvertCurrency(homeValue, accountCurrency, documentDate, CurrencyConversionDirection.FromBaseToCurrency, 0D)
                End If
            End If
        Else
            accountValue = 0
        End If
    End Sub

    Protected Function NominalBalanceCheck(documentDataItem As IPSFNetDataItem, minimumCheck As NomBalanceCheckType, maximumCheck As NomBalanceCheckType) As StatusUpdateResult
        NominalBalanceCheck = StatusUpdateResult.OK
        If documentDataItem Is Nothing Then Exit Function
        ' This throws outside accounts mode. When called from ValidateData_MELRETIXDoc_Accounting, the
        ' exception is caught there and reported as a fatal error with message 1037.
        If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then Throw New MelretixInvalidModeException(MELRETIXErrors.FormatMessage(1009, ContextUtilities.Session.AppMode))
        Dim xmlBalanceValues As New Xml.XmlDocument
        xmlBalanceValues.LoadXml("<BALANCES />")
        Dim detailDataList = documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
        Dim nominalCode As String
        Dim amountLocalAnal As Decimal
        For Each detailDataItem As IPSFNetDataItem In detailDataList
            If CUtils.DataValueAsInt(detailDataItem, 51, 0) = 0 Then
                'test the amount on local account even if the analysis line was marked as ok
                nominalCode = CUtils.DataValueAsStr(detailDataItem, 5)
                If Not String.IsNullOrWhiteSpace(nominalCode) Then
                    ' One N element per nominal code collects the summed home value (field 23) of
                    ' the lines in attribute T1. For example, lines of 150 and -50 on the same
                    ' code give T1 = "100". The code is passed through XmlMatchValue before it
                    ' goes into the XPath predicate.
                    Dim balanceValueXMLElement As Xml.XmlElement = DirectCast(xmlBalanceValues.DocumentElement.SelectSingleNode(String.Format("{0}[@{1}={2}]", "N", "K1", CUtils.XmlMatchValue(nominalCode))), Xml.XmlElement)
                    'new balance element? set initial value and append
                    amountLocalAnal = 0
                    If balanceValueXMLElement Is Nothing Then
                        balanceValueXMLElement = DirectCast(xmlBalanceValues.DocumentElement.AppendChild(xmlBalanceValues.CreateElement("N")), Xml.XmlElement)
                        balanceValueXMLElement.SetAttribute("K1", nominalCode)
                    Else
                        amountLocalAnal = CUtils.StrAsDec(balanceValueXMLElement.GetAttribute("T1"), 0D)
                    End If
                    amountLocalAnal += CUtils.DataValueAsDecimal(detailDataItem, 23)
                    ' The invariant culture keeps the stored decimal separator independent of the
                    ' thread culture.
                    balanceValueXMLElement.SetAttribute("T1", amountLocalAnal.ToString(CultureInfo.InvariantCulture))
                End If
            End If
        Next
        'then read the nominals to see if checking is necessary
        Using boNominal As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base
            Dim nominalDataItem As IPSFNetDataItem
            Dim nominalMinimumBalance As Decimal
            Dim nominalMaximumBalance As Decimal
            Dim nominalMin As Boolean
            Dim balanceTestResult As Boolean
            For Each nominalBalanceValue As Xml.XmlElement In xmlBalanceValues.DocumentElement.SelectNodes("N")
                nominalCode = nominalBalanceValue.GetAttribute("K1")
                amountLocalAnal = CUtils.StrAsDec(nominalBalanceValue.GetAttribute("T1"), 0D)
                'only test if balancechange <> 0
                If amountLocalAnal <> 0 Then
                    nominalDataItem = boNominal.Nominal(nominalCode)
                    If CUtils.DataValueAsBoolean(nominalDataItem, 13) Then
                        nominalMinimumBalance = CUtils.DataValueAsDecimal(nominalDataItem, 14)
                        nominalMaximumBalance = CUtils.DataValueAsDecimal(nominalDataItem, 15)
                        ' When the minimum is not above the maximum, the new balance must lie
                        ' between them. Otherwise the comparisons are flipped. For example, with
                        ' min 1000 and max 0, the balance must be at most 1000 and at least 0.
                        nominalMin = (nominalMinimumBalance <= nominalMaximumBalance)
                        ' The limits apply to the balance after posting: the current balance plus
                        ' this document's change.
                        amountLocalAnal += boNominal.CalculateBalance(False, nominalCode)
                        'nominalTest for Minimum value
                        balanceTestResult = True
                        ' The minimum limit is tested only when minimumCheck is above zero. A Warn
                        ' mode logs a warning; any other mode logs an error and raises
                        ' RecoverableError.
                        If minimumCheck > 0 Then
                            If nominalMin Then
                                balanceTestResult = amountLocalAnal >= nominalMinimumBalance
                            Else
                                balanceTestResult = amountLocalAnal <= nominalMinimumBalance
                            End If
                            If Not balanceTestResult Then
                                If minimumCheck = NomBalanceCheckType.Warn Then
                                    Errors.LogWarning(1420, nominalCode)
                                Else 'assuming error
                                    Errors.LogError(1420, nominalCode)
                                    SetUpdateResult(NominalBalanceCheck, StatusUpdateResult.RecoverableError)
                                End If
                            End If
                        End If
                        ' The maximum limit is tested only when maximumCheck is above zero and the
                        ' minimum test passed, so each nominal gives at most one message.
                        If balanceTestResult AndAlso maximumCheck > 0 Then
                            If nominalMin Then
                                balanceTestResult = amountLocalAnal <= nominalMaximumBalance
                            Else
                                balanceTestResult = amountLocalAnal >= nominalMaximumBalance
                            End If
                            If Not balanceTestResult Then
                                If maximumCheck = NomBalanceCheckType.Warn Then
                                    Errors.LogWarning(1421, nominalCode)
                                Else 'assuming error
                                    Errors.LogError(1421, nominalCode)
                                    SetUpdateResult(NominalBalanceCheck, StatusUpdateResult.RecoverableError)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End Using
    End Function

    ''' <summary>
    ''' Main routine for accounting document validation.
    ''' </summary>
    ''' <param name="accountingDocumentDataItem">The PSFDI_Document object to be validated.</param>
    ''' <returns>StatusUpdateResult indicating success/failure.</returns>
    ''' <remarks>
    ''' <para>The callingprocedure should check whether the method was called for a delete operation.</para>
    ''' <para>Important note on using the Options class.</para>
    ''' <para>The options.ReversePosting,ReverseDocumentDate, ReversingDocNum, ReversingDocType,ReversingDocYear and ReversingDocPeriod options are filled with values from the dataItem if this is necessary:
    ''' if the document itself must be reversed (ReversePosting =  optReversePosting.REVERSEDOCUMENT),these options determine the posting date, type, year and period for the reversing document.</para>
    ''' <para>The option ComputeCurrencies determines whether currency values must be computed 
    ''' </para>
    ''' </remarks>
    Protected Function ValidateData_MELRETIXDoc_Accounting(accountingDocumentDataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult

        Dim updateResult As MELRETIXBusinessObjectBase.StatusUpdateResult = StatusUpdateResult.OK
        Try
            ' BeginUse is paired with EndUse in the Finally block, so every Return inside this Try
            ' still reaches it.
            Errors.BeginUse()
            If accountingDocumentDataItem Is Nothing Then Exit Try

            ' A template is validated as if posted to hold.
            Dim isToHold As Boolean = Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD OrElse Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE

            'if a document must be deleted from hold, assume posting to hold
            If accountingDocumentDataItem.State = DataStates.PSFDS_FORDELETION AndAlso accountingDocumentDataItem.FromHold Then
                Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD
                isToHold = True
            End If

            ' When the barring parameter is nonzero, an existing document can only be changed when
            ' posting to hold or template.
            If Not isToHold AndAlso accountingDocumentDataItem.State <> DataStates.PSFDS_NEW AndAlso ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_ACC_DOC_CHANGE_BARRED) <> 0 Then
                Errors.LogError(1494)
                Return StatusUpdateResult.FatalError
            ElseIf accountingDocumentDataItem.State <> DataStates.PSFDS_NEW AndAlso accountingDocumentDataItem.FromHold AndAlso Not isToHold AndAlso Not Options.PostingFromHold Then
                Errors.LogError(1488, CUtils.DataValueAsStr(accountingDocumentDataItem, 2), CUtils.DataValueAsStr(accountingDocumentDataItem, 1))
                Return StatusUpdateResult.FatalError
            End If

            ' Posting to hold switches off reversal, date and closed-period checks, and forces
            ' user values.
            If isToHold Then
                accountingDocumentDataItem.FromHold = True
                Options.ReversePosting = MELRETIXOpts_Documents.optReversePosting.OFF
                Options.PostingFromHold = False
                Options.RelaxValidation = True
                Options.CheckAllDates = False
                Options.AllowPostToClosedPeriod = True
                Options.ForceUserValues = True
            End If

            'VALIDATION OF THE DOCUMENT: it has data in a number of fields and at least one line
            'this line may not be marked for deletion from the lines array
            If Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE Then
                accountingDocumentDataItem.ISV(1, 0)
            End If
            ' A document marked for deletion skips all further checks and returns the current
            ' result.
            If accountingDocumentDataItem.State = DataStates.PSFDS_FORDELETION Then Exit Try
            ' The Int32.MinValue default means a missing number is not treated as zero; only an
            ' explicit zero is rejected.
            If (Options.PostingDestination <> MELRETIXOpts_Documents.optPostingDestination.TEMPLATE) AndAlso
                                    (accountingDocumentDataItem.State = DataStates.PSFDS_NEW AndAlso CUtils.DataValueAsInt(accountingDocumentDataItem, 1, Int32.MinValue) = 0) Then
                Errors.LogError(1481, CUtils.DataValueAsStr(accountingDocumentDataItem, 2))
                Return StatusUpdateResult.FatalError
            End If


            'test if the document will have at least 1 line after posting: 
            Dim detailDataList As IPSFNetDataList = accountingDocumentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
            Dim postedLineCount As Integer = 0
            Dim newLineCount As Integer = 0
            Dim firstActiveLineIndex As Integer = -1
            ' A new document counts every line as new. An existing one counts only OK and NEW
            ' lines, and the first of these is kept for the rounding correction further down.
            If accountingDocumentDataItem.State = DataStates.PSFDS_NEW Then
                newLineCount = detailDataList.Count
                firstActiveLineIndex = 0
            Else
                Dim detailIndex As Integer = 0
                For Each detailDataItem As IPSFNetDataItem In detailDataList
                    Select Case detailDataItem.State
                        Case DataStates.PSFDS_OK
                            postedLineCount += 1
                            If firstActiveLineIndex < 0 Then firstActiveLineIndex = detailIndex
                        Case DataStates.PSFDS_NEW
                            newLineCount += 1
                            If firstActiveLineIndex < 0 Then firstActiveLineIndex = detailIndex
                    End Select
                    detailIndex += 1
                Next
            End If
            If postedLineCount + newLineCount < 1 Then
                Errors.LogError(1409)
                Return StatusUpdateResult.FatalError
            End If

            'make sure that all doclines have the same transactionType
            Dim transactionType As DocumentTransactionType? = Nothing
            For Each aDetailDataItem As IPSFNetDataItem In detailDataList
                ' Every line must carry the same field 51 value as the first line; the first
                ' mismatch ends validation with 1499.
                If transactionType Is Nothing Then transactionType = DirectCast(aDetailDataItem.Value(51), DocumentTransactionType) Else If transactionType <> DirectCast(aDetailDataItem.Value(51), DocumentTransactionType) Then Errors.LogError(1499) : Return MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
            Next

            If accountingDocumentDataItem.State <> DataStates.PSFDS_NEW Then
                ' The original id is used, so the document is looked up as it is stored, not as
                ' edited.
                If Not DocExists(CUtils.DataOriginalValueAsInt(accountingDocumentDataItem, 0), isToHold) Then
                    Errors.LogError(1407, CUtils.DataOriginalValueAsStr(accountingDocumentDataItem, 2), CUtils.DataOriginalValueAsInt(accountingDocumentDataItem, 1))
                    Return StatusUpdateResult.FatalError
                End If
                'To avoid double posting
                Options.ReversePosting = MELRETIXOpts_Documents.optReversePosting.OFF
            End If

            'if reversing: check different assumptions about the reversing document-status, apart from dates  (posting to books, choosing a valid status code, valid type...)
            Dim reverseDocument As Boolean = Options.ReversePosting <> MELRETIXOpts_Documents.optReversePosting.OFF
            ' Reversal is only allowed when posting to the books.
            If reverseDocument AndAlso Options.PostingDestination <> MELRETIXOpts_Documents.optPostingDestination.BOOKS Then
                Errors.LogError(1424)
                Return StatusUpdateResult.FatalError
            End If
            If reverseDocument Then
                'DATES : set to original value if not specificly set as option values (if dates are equal, we assume that 
                'no choice was made. In this case the original values must be entered

                If Options.ReversingDocDate = Date.MinValue Then Options.ReversingDocDate = CUtils.DataValueAsDate(accountingDocumentDataItem, 5)
                If Options.ReversingDocNum < 0 Then Options.ReversingDocNum = CUtils.DataValueAsInt(accountingDocumentDataItem, 1)
                If String.IsNullOrWhiteSpace(Options.ReversingDocYear) Then Options.ReversingDocYear = CUtils.DataValueAsStr(accountingDocumentDataItem, 7)
                If String.IsNullOrWhiteSpace(Options.ReversingDocPeriod) Then Options.ReversingDocPeriod = CUtils.DataValueAsStr(accountingDocumentDataItem, 6)
                If String.IsNullOrWhiteSpace(Options.ReversingDocType) Then Options.ReversingDocType = CUtils.DataValueAsStr(accountingDocumentDataItem, 2)

            End If

            'GetDocType Checks and dependencies OPTION REVERSINGDOCTYPE  
            Dim docTypes() As String = New String() {CUtils.DataValueAsStr(accountingDocumentDataItem, 2), String.Empty}
            If accountingDocumentDataItem.State = DataStates.PSFDS_NEW Then
                If reverseDocument Then docTypes(1) = Options.ReversingDocType
                If Not ValidateDocumentType(docTypes(0), docTypes(1)) Then SetUpdateResult(updateResult, StatusUpdateResult.FatalError)
            End If

            'currency
            If accountingDocumentDataItem.State = DataStates.PSFDS_NEW OrElse accountingDocumentDataItem.ValueHasChanged(17) Then SetUpdateResult(updateResult, ValidateDocumentCurrency(accountingDocumentDataItem))

            'DOCUMENT DATES
            Dim docDates() As Date = {CUtils.DataValueAsDate(accountingDocumentDataItem, 5), Date.MinValue}
            If accountingDocumentDataItem.State = DataStates.PSFDS_NEW OrElse accountingDocumentDataItem.ValueHasChanged(5) Then
                ' When posting to hold, an invalid date is not an error, and the value is written
                ' back anyway.
                If Not ValidateDocumentDate(docDates(0), False) AndAlso Not isToHold Then
                    SetUpdateResult(updateResult, StatusUpdateResult.RecoverableError)
                Else
                    accountingDocumentDataItem.ISV(5, docDates(0))
                End If
            End If

            'REVERSING DOCDATE
            If reverseDocument Then
                If Options.ReversingDocDate = Date.MinValue Then Options.ReversingDocDate = CUtils.DataValueAsDate(accountingDocumentDataItem, 5)
                docDates(1) = Options.ReversingDocDate
                'check date only if different from date 1
                If docDates(1) <> docDates(0) Then
                    If Not ValidateDocumentDate(docDates(1), False) Then
                        SetUpdateResult(updateResult, StatusUpdateResult.RecoverableError)
                    Else
                        Options.ReversingDocDate = docDates(1)
                    End If
                End If
            End If

            'PERIOD AND year (first part)
            Dim postYears(1) As String
            Dim postPeriods(1) As String
            Dim registerPeriodIsPosted As Boolean = False
            postYears(0) = CUtils.DataValueAsStr(accountingDocumentDataItem, 7)
            postPeriods(0) = CUtils.DataValueAsStr(accountingDocumentDataItem, 6)
            'year validation:depends on dates and year that were set before
            If accountingDocumentDataItem.State = DataStates.PSFDS_NEW OrElse accountingDocumentDataItem.ValueHasChanged(6) OrElse accountingDocumentDataItem.ValueHasChanged(7) Then
                If Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.REGISTER Then
                    'Post to register
                    registerPeriodIsPosted = True
                    ' registerPeriodIsPosted stops the register period from being fetched again
                    ' further down.
                    If Not TheRegisterPeriod(postYears(0), postPeriods(0), True) Then
                        Errors.LogError(2406)
                        SetUpdateResult(updateResult, StatusUpdateResult.FatalError)
                    End If
                Else
                    If Not ValidatePeriod(postYears(0), postPeriods(0), docDates(0)) AndAlso Not isToHold Then
                        SetUpdateResult(updateResult, StatusUpdateResult.RecoverableError)
                    End If
                End If
                accountingDocumentDataItem.ISV(7, postYears(0))
                accountingDocumentDataItem.ISV(6, postPeriods(0))
            End If

            If reverseDocument Then
                ' The reversing year and period default to the document's values as just
                ' validated. Unlike the document period, they are validated every time.
                If String.IsNullOrWhiteSpace(Options.ReversingDocYear) Then Options.ReversingDocYear = CUtils.DataValueAsStr(accountingDocumentDataItem, 7)
                If String.IsNullOrWhiteSpace(Options.ReversingDocPeriod) Then Options.ReversingDocPeriod = CUtils.DataValueAsStr(accountingDocumentDataItem, 6)
                postYears(1) = Options.ReversingDocYear
                postPeriods(1) = Options.ReversingDocPeriod
                'year and period 2 will have been set then
                If Not ValidatePeriod(postYears(1), postPeriods(1), docDates(1)) Then SetUpdateResult(updateResult, StatusUpdateResult.RecoverableError)
            End If


            ' Line validation is not started while the header has errors.
            If updateResult <> StatusUpdateResult.OK Then Return updateResult

            Dim totalPurchaseValue As Decimal = 0
            Dim totalSalesValue As Decimal = 0
            Dim lineVatTotal As Decimal = 0
            Dim conversionError As Decimal = 0
            Dim linepaymentTerms As Decimal
            Dim homeValueConverted As Boolean = False
            Dim ignoreDocumentvalue As Boolean = Options.IgnorePaymentTerms OrElse Not ShouldCalculateDiscount(docTypes(0))

            If updateResult = StatusUpdateResult.OK Then
                Dim netLineList As New List(Of IPSFNetDataItem)
                Dim lineCount As Integer = detailDataList.Count
                'account validate operating on lines
                For lineIndex As Integer = 1 To lineCount
                    ' The line loop stops once the error list limit is reached. The remaining
                    ' lines are neither validated nor flagged as FromHold.
                    If Errors.ListLimitExceeded Then Exit For
                    'homeValueConverted is flagged to true if a line was converted into baseCurrency

                    If isToHold Then detailDataList.Item(lineIndex - 1).FromHold = True
                    SetUpdateResult(updateResult, _
                      ValidateMELRETIXDetailLine_Acc(lineIndex, accountingDocumentDataItem, detailDataList.Item(lineIndex - 1), totalPurchaseValue, _
                                                totalSalesValue, conversionError, homeValueConverted, ignoreDocumentvalue, netLineList, lineVatTotal))
                Next
                'recalculate VAT values for netpayment lines
                If netLineList.Count > 0 Then
                    Trace.WriteLine(String.Format("VAT total for net discounts is {0}", lineVatTotal))
                    'lines that are marked with netpayment terms ("discount")
                    Using boCurrencies As PSFBO_Currencies_Base = New PSFBO_Currencies_Base
                        For Each discountLine In netLineList
                            ' Field 31 is read as a factor and then overwritten with the rounded
                            ' amount, so a second pass over the same line would multiply by that
                            ' amount instead of the factor.
                            linepaymentTerms = CUtils.DataValueAsDecimal(discountLine, 31)
                            Dim detailValue As Decimal = CUtils.DataValueAsDecimal(discountLine, 22)
                            ' Field 22 is used first; the value in field 23 is the fallback only
                            ' when field 22 is zero.
                            If detailValue = 0 Then detailValue = CUtils.DataValueAsDecimal(discountLine, 23)
                            Dim preVatValue As Decimal = detailValue + lineVatTotal
                            ' Adding the VAT total must not flip the sign of the line value; if it
                            ' would, the base becomes zero. For example, detail -100 with VAT
                            ' total 121 gives 21, which is clamped to 0. When both fields 22 and
                            ' 23 are zero, any nonzero VAT total is clamped to 0 as well.
                            If detailValue >= 0 AndAlso preVatValue < 0 OrElse detailValue <= 0 And preVatValue > 0 Then preVatValue = 0
                            discountLine.SetValue(31, boCurrencies.RoundToCurrency(preVatValue * linepaymentTerms, CUtils.DataValueAsStr(accountingDocumentDataItem, 17)))
                        Next
                    End Using
                    If netLineList.Count > 1 Then
                        Trace.WriteLine("Warning: there are multiple lines with net payment terms (discount)")
                        Errors.LogWarning(1496)
                    End If
                End If
            End If

            'if period check did not pass validation before set now to register period
            If Not registerPeriodIsPosted AndAlso Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.REGISTER Then
                If Not TheRegisterPeriod(postYears(0), postPeriods(0), True) Then
                    SetUpdateResult(updateResult, StatusUpdateResult.FatalError)
                    Errors.LogError(2406)
                End If
                'if reversing: use same value
                accountingDocumentDataItem.ISV(7, postYears(0))
                accountingDocumentDataItem.ISV(6, postPeriods(0))
                If reverseDocument Then
                    postYears(1) = postYears(0)
                    postPeriods(1) = postPeriods(0)
                End If
            End If

            ' When not posting to hold, any nonzero sales total left by the lines is an error.
            If updateResult = StatusUpdateResult.OK AndAlso Not isToHold Then
                If totalSalesValue <> 0 Then
                    Errors.LogError(1425)
                    SetUpdateResult(updateResult, StatusUpdateResult.RecoverableError)
                    Return updateResult
                End If
            End If

            'COMPUTECURRENCIES
            If updateResult = StatusUpdateResult.OK AndAlso totalPurchaseValue <> 0 Then
                'Total value computation if not absolute: the home value will be reset. The difference has all info on conversion errors 
                'and the home value must be recreated from scratch
                If Not isToHold OrElse (totalSalesValue = 0 AndAlso homeValueConverted AndAlso Options.ComputeCurrencies) Then
                    If homeValueConverted AndAlso Options.ComputeCurrencies Then
                        ' The rounding residual left in totalPurchaseValue is moved onto the first
                        ' line still in OK or NEW state, so lines that are deleted or otherwise
                        ' inactive never absorb it. For example, a residual of 0.01 against a home
                        ' value of 100.00 leaves 99.99 on that line. Its nominal and account
                        ' values are then recomputed from the new home value.
                        Dim lineIndexUsed As Integer = firstActiveLineIndex
                        Dim detailDataItem As IPSFNetDataItem = detailDataList.Item(lineIndexUsed)
                        Dim homeValue As Decimal = CUtils.DataValueAsDecimal(detailDataItem, 23)
                        Dim documentValue As Decimal = CUtils.DataValueAsDecimal(detailDataItem, 22)
                        Dim nominalValue As Decimal = CUtils.DataValueAsDecimal(detailDataItem, 24)
                        Dim accountValue As Decimal = CUtils.DataValueAsDecimal(detailDataItem, 21)
                        homeValue -= totalPurchaseValue
                        Trace.WriteLine(String.Format("Conversion error of {0} subtracted from line #{1}", totalPurchaseValue, lineIndexUsed + 1), TraceCategory)
                        detailDataItem.ISV(23, homeValue)
                        Dim nominalCode As String = CUtils.DataValueAsStr(detailDataItem, 5)
                        Dim accountCode As String = CUtils.DataValueAsStr(detailDataItem, 7)
                        Dim nominalCurrency As String
                        Dim accountCurrency As String = String.Empty
                        'add currency if it exists of one of the account accounts for which an amount is recorded
                        Dim documentCurrency As String = CUtils.DataValueAsStr(accountingDocumentDataItem, 17)
                        Using boNominals As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base
                            nominalCurrency = boNominals.CurrencyCode(nominalCode)
                            If Not String.IsNullOrWhiteSpace(accountCode) Then accountCurrency = boNominals.CurrencyCode(nominalCode, accountCode)
                        End Using
                        ' ignoreDocumentValue is passed as True so the corrected home value is
                        ' kept and the document value is not touched. Where the nominal or account
                        ' currency equals the document currency, that value is copied from the
                        ' unchanged document value, not from the corrected home value.
                        ComputeCurrenciesForPosting(docDates(0), documentCurrency, nominalCurrency, accountCurrency, _
                        homeValue, documentValue, nominalValue, accountValue, conversionError, homeValueConverted, True)

                        detailDataItem.ISV(24, nominalValue)
                        detailDataItem.ISV(21, accountValue)
                    Else
                        Errors.LogError(1426)
                        SetUpdateResult(updateResult, StatusUpdateResult.RecoverableError)
                        Return updateResult
                    End If
                End If
            End If

            ' A document posted from hold must already carry a document number of at least 1.
            If Options.PostingFromHold AndAlso CUtils.DataValueAsInt(accountingDocumentDataItem, 1) < 1 Then
                Errors.LogError(1472, docTypes(0))
                Return StatusUpdateResult.FatalError
            End If

            'NOMINAL BALANCE checking:only if not to hold and the document is not reversed
            Dim checkMinBalanceChangeMode As MELRETIXBusinessObjectBase.NomBalanceCheckType = MELRETIXBusinessObjectBase.NomBalanceCheckType.NoCheck
            Dim checkMaxBalanceChangeMode As MELRETIXBusinessObjectBase.NomBalanceCheckType = MELRETIXBusinessObjectBase.NomBalanceCheckType.NoCheck
            ' Balance limits are not checked for hold or reversal. The check modes come from doc
            ' type fields 23 and 24, and zero is the default when a field is empty.
            If Not isToHold AndAlso Not reverseDocument Then
                'get parameters from doctype
                Dim docTypeDataItem As IPSFNetDataItem = DocType(docTypes(0))
                checkMinBalanceChangeMode = CType(CUtils.DataValueAsInt(docTypeDataItem, 23, 0), MELRETIXBusinessObjectBase.NomBalanceCheckType)
                checkMaxBalanceChangeMode = CType(CUtils.DataValueAsInt(docTypeDataItem, 24, 0), MELRETIXBusinessObjectBase.NomBalanceCheckType)
                MELRETIXBusinessObjectBase.FreeObject(docTypeDataItem, True)
            End If

            If checkMinBalanceChangeMode <> MELRETIXBusinessObjectBase.NomBalanceCheckType.NoCheck OrElse checkMaxBalanceChangeMode <> MELRETIXBusinessObjectBase.NomBalanceCheckType.NoCheck Then
                SetUpdateResult(updateResult, NominalBalanceCheck(accountingDocumentDataItem, checkMinBalanceChangeMode, checkMaxBalanceChangeMode))
            End If

        Catch dale As MelretixDataAccessLayerException
            CUtils.TraceException(dale)
            Errors.LogException(dale)
            updateResult = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            updateResult = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try

        Return updateResult
    End Function

End Class
