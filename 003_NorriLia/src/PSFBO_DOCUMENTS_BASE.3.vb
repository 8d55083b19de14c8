Partial Public Class PSFBO_Documents_Base
    Inherits MELRETIXBusinessObjectBase

    'ReturnCode 1427 - &H593 -  The selected reversing document defines a different currency from the current document.
    'ReturnCode 1404 - &H57C - The please specify a Document Type.
    'ReturnCode 1405 - &H57D - Every Recurring Document needs to have a name.
    'ReturnCode 1407 - &H57F - Document not found in the target schedule 
    'ReturnCode 1406 - &H57E - Document status {0} does not exist for documents of type SINV. Please specify.

    Private Function ValidateDocumentCurrency(ByVal documentDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim sCurrencyId As String
        ' With no currency source the currency field is reset and nothing else is checked.
        If Options.DocCurrencySource = MELRETIXOpts_Documents.optDocCurrencySource.NONE Then
            'Curr is intended to remain 0 or 0.0000
            documentDataItem.ResetValue(17)
            Return StatusUpdateResult.OK
        End If

        sCurrencyId = CUtils.DataValueAsStr(documentDataItem, 17)

        ' With DOCTYPE as the source, any supplied currency is replaced by the document type's
        ' currency.
        If Options.DocCurrencySource = MELRETIXOpts_Documents.optDocCurrencySource.DOCTYPE Then
            Dim docType As String
            'Retrieve the child Document Type
            docType = CUtils.DataValueAsStr(documentDataItem, 2)

            'Get currency associated with this document type
            sCurrencyId = CurrencyFromDocType(docType)

            documentDataItem.ISV(17, sCurrencyId)

            ' The mismatch check runs only while reversing, and only when the current type is not
            ' itself the reversing type.
            If Options.ReversePosting <> MELRETIXOpts_Documents.optReversePosting.OFF AndAlso docType <> Options.ReversingDocType Then
                'We're reversing so the reversing (new) document type being used needs to have the 
                'same currency as the original, reversing, document otherwise we'd mess up that original
                'documents currency amounts
                Dim reversingCurrencyId As String
                reversingCurrencyId = CurrencyFromDocType(Options.ReversingDocType)

                If reversingCurrencyId <> sCurrencyId Then
                    Errors.LogError(1427, sCurrencyId)
                    Return StatusUpdateResult.FatalError
                End If
            End If
        End If

        ' A blank currency is not checked at all. Otherwise a result of 0 from CheckCurrency is
        ' fatal.
        If Not String.IsNullOrWhiteSpace(sCurrencyId) Then
            Using currency As IPSFBO_Currencies_Base = New PSFBO_Currencies_Base
                'Check Currencies passes
                If currency.CheckCurrency(sCurrencyId) = 0 Then
                    Errors.LogError(2201, sCurrencyId)
                    Return StatusUpdateResult.FatalError
                End If
            End Using
        End If

        Return StatusUpdateResult.OK
    End Function

    ''' <summary>
    ''' Validates a sales document header, then its lines, then the budget. Errors accumulate
    ''' through SetUpdateResult, and the line and budget steps run only while the result is still
    ''' OK. The Options flags are reset first, so every path leaves them in the same state.
    ''' </summary>
    Private Function ValidateData_MELRETIXDoc_Sales(ByVal salesDocumentDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim resultStatus As StatusUpdateResult = StatusUpdateResult.OK
        Dim detailDataList As IPSFNetDataList = Nothing
        Dim detailDataItemIndex As Integer

        Try
            ' This BeginUse is paired with the EndUse in Finally, which also runs on the early
            ' returns.
            Errors.BeginUse()

            'Set some global values
            Options.PostingFromHold = False
            'Set up status variable to OFF (Not Reversing)
            Options.ReversePosting = MELRETIXOpts_Documents.optReversePosting.OFF
            'Need to set to record comments based on comments
            Options.NoDeleteHoldComments = False

            ' Any destination other than BOOKS or REGISTER is replaced by BOOKS.
            If Options.PostingDestination <> MELRETIXOpts_Documents.optPostingDestination.BOOKS AndAlso _
                Options.PostingDestination <> MELRETIXOpts_Documents.optPostingDestination.REGISTER Then
                'Default post to batch
                Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.BOOKS
            End If

            ' Deletions return before any check, but the option resets above have already run.
            ' Finally still closes the error scope.
            If salesDocumentDataItem.State = DataStates.PSFDS_FORDELETION Then
                Return StatusUpdateResult.OK
            End If

            ' Get Document Lines
            detailDataList = salesDocumentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)

            ' A missing line list is logged without stopping the header checks, so all header
            ' errors are reported in one pass.
            If detailDataList.Count < 1 Then
                ' Error Message Missing Detail Rows
                Errors.LogError(1408)

                SetUpdateResult(resultStatus, StatusUpdateResult.RecoverableError)
            End If

            Dim documentType As String = CUtils.DataValueAsStr(salesDocumentDataItem, 2)

            If Not ValidateDocumentType(documentType) Then
                SetUpdateResult(resultStatus, StatusUpdateResult.FatalError)
            End If

            'Documents of type IDC  do not require a value in the Document Status
            If documentType <> InterDatabaseCommitmentDocumentType Then
                Dim documentStatus As String = CUtils.DataValueAsStr(salesDocumentDataItem, 11)

                ' Only a blank status is defaulted here. A supplied status is not looked up on
                ' sales documents, unlike purchasing.
                If String.IsNullOrWhiteSpace(documentStatus) Then
                    'If Status was empty find the first POP status
                    Dim firstStatus As String = String.Empty

                    If CanCreate(documentType, firstStatus) Then
                        salesDocumentDataItem.ISV(11, firstStatus)
                    Else
                        'Return an Error. If we don't return an error, the transaction will succeed,
                        'and the document status will be inserted as NULL, and the document will appear
                        'as if it was posted.
                        Errors.LogError(1428, documentType)

                        SetUpdateResult(resultStatus, StatusUpdateResult.FatalError)
                    End If
                End If
            Else
                ' IDC documents always get the status IDC*, whatever was supplied.
                salesDocumentDataItem.ISV(11, InterDatabaseCommitmentDocumentType + "*")
            End If

            Dim documentDate As Date = CUtils.DataValueAsDate(salesDocumentDataItem, 5, False)

            ' The date is checked only for new documents or when it changed. The value written
            ' back is what documentDate holds after the check.
            If salesDocumentDataItem.State = DataStates.PSFDS_NEW OrElse salesDocumentDataItem.ValueHasChanged(5) Then
                'New or Date Changed
                If Not ValidateDocumentDate(documentDate, False) Then
                    SetUpdateResult(resultStatus, StatusUpdateResult.RecoverableError)
                Else
                    salesDocumentDataItem.ISV(5, documentDate)
                End If
            End If

            Dim documentYear As String = CUtils.DataValueAsStr(salesDocumentDataItem, 7)
            Dim documentPeriod As String = CUtils.DataValueAsStr(salesDocumentDataItem, 6)

            ' This check uses documentDate even when the date check above failed. Year and period
            ' are written back only when it passes.
            If salesDocumentDataItem.State = DataStates.PSFDS_NEW OrElse salesDocumentDataItem.ValueHasChanged(6) OrElse salesDocumentDataItem.ValueHasChanged(7) Then
                'New or PERIOD or YEARID Changed
                If Not ValidatePeriod(documentYear, documentPeriod, documentDate) Then
                    SetUpdateResult(resultStatus, StatusUpdateResult.RecoverableError)
                Else
                    salesDocumentDataItem.ISV(7, documentYear)
                    salesDocumentDataItem.ISV(6, documentPeriod)
                End If
            End If

            'Now process Location and Contact
            'User Enterable Fields are Location, Contact and Currency
            'for Sales and Purchasing just Location and Contact
            Dim locationId As String = CUtils.DataValueAsStr(salesDocumentDataItem, 19)

            ' A blank location clears the contact, so a contact is never kept without a location.
            ' On a valid location the header's fields 10 and 3 are overwritten from the location's
            ' fields 8 and 2.
            If Not String.IsNullOrWhiteSpace(locationId) Then
                'the documents by definition is a single location per document design,
                'so the detail line location must match the header location
                Dim locationDataItem As IPSFNetDataItem = salesDocumentDataItem.AssocItem(DataTypes.PSFDT_LOCATION)

                If locationDataItem.State <> DataStates.PSFDS_OK Then
                    Errors.LogError(10630, locationId, ContextUtilities.Session.ActiveCompany)
                    SetUpdateResult(resultStatus, StatusUpdateResult.FatalError)
                Else
                    'Now process Contact
                    Dim contactId As String = CUtils.DataValueAsStr(salesDocumentDataItem, 16)
                    If Not String.IsNullOrWhiteSpace(contactId) Then
                        'the document by definition is a single contact per document design,
                        'so the detail line contact must match the header contact
                        Dim contactDataItem As IPSFNetDataItem = salesDocumentDataItem.AssocItem(DataTypes.PSFDT_CONTACT)

                        If contactDataItem.State <> DataStates.PSFDS_OK Then
                            'We session-cache contacts, but cheaper to revalidate then pickup error than check cache first
                            Errors.LogError(10631, locationId, contactId, ContextUtilities.Session.ActiveCompany)
                            SetUpdateResult(resultStatus, StatusUpdateResult.FatalError)
                        End If
                    End If

                    'Update Document Location Description based on ID
                    salesDocumentDataItem.ISV(10, CUtils.DataValueAsStr(locationDataItem, 8))
                    'Update Document Location Department 
                    salesDocumentDataItem.ISV(3, CUtils.DataValueAsStr(locationDataItem, 2))
                End If
            Else
                'Clear any contact
                salesDocumentDataItem.ISV(16, String.Empty)
            End If

            '------------------------------------------------------------------------
            '2. Now Validate The Detail Line Data
            Dim piece As Decimal = 0.0D
            ' Both values start at zero, and the same two variables go to every line call.
            Dim cost As Decimal = 0.0D

            ' Lines are checked only when the header produced no error. An empty line list has
            ' already set RecoverableError, so the loop never runs on it.
            If resultStatus = StatusUpdateResult.OK Then
                'Provided there are no errors yet
                Dim lastrow As Integer = detailDataList.Count
                ' The counter is 1-based and goes to the line validator as the line number, while
                ' the list itself is read 0-based.
                For detailDataItemIndex = 1 To lastrow
                    'For large Document we need to check that the maximum error count has not been reached
                    If Errors.ListLimitExceeded Then
                        Exit For
                    End If

                    ' Validate each document detail line's data.
                    SetUpdateResult(resultStatus, ValidateMELRETIXDetailLine_SalesPurch(detailDataItemIndex, salesDocumentDataItem, detailDataList.Item(detailDataItemIndex - 1), piece, cost))
                Next
            End If

            'check budget
            If resultStatus = StatusUpdateResult.OK AndAlso Not Options.DisableBudgetCheck Then
                Using budget As IPSFBO_Budgets_Base = New PSFBO_Budgets_Base
                    Dim budStatus As PSFBO_Budgets_Base.BUDSTATUS = budget.CheckDocument(salesDocumentDataItem)
                    ' Budget messages are copied for every outcome except BC_OK, but only
                    ' BC_ERRORS lowers the result. Any other outcome adds messages without failing
                    ' the save.
                    If budStatus <> PSFBO_Budgets_Base.BUDSTATUS.BC_OK Then
                        Errors.CopyFrom(budget.Errors)
                    End If

                    If budStatus = PSFBO_Budgets_Base.BUDSTATUS.BC_ERRORS Then
                        SetUpdateResult(resultStatus, StatusUpdateResult.RecoverableError)
                    End If
                End Using
            End If
        Catch dataLayerException As MelretixDataAccessLayerException
            ' A data layer exception is logged without a message code and any other exception with
            ' 1037. Either way the result is forced to FatalError, replacing any earlier status.
            CUtils.TraceException(dataLayerException)
            Errors.LogException(dataLayerException)
            resultStatus = StatusUpdateResult.FatalError
        Catch dataException As Exception
            CUtils.TraceException(dataException)
            Errors.LogException(dataException, 1037)
            resultStatus = StatusUpdateResult.FatalError
        Finally
            ' Runs on every exit, including the deletion return, where detailDataList is still
            ' Nothing.
            FreeObject(detailDataList, False)
            Errors.EndUse()
        End Try

        Return resultStatus
    End Function

    ''' <summary>
    ''' Same flow as the sales check, with three differences. A supplied status must exist in the
    ''' cached status list, the header is not updated from the location, and a second location and
    ''' contact are handled.
    ''' </summary>
    Private Function ValidateData_MELRETIXDoc_Purchasing(ByVal purchasingDocumentDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim resultStatus As StatusUpdateResult = StatusUpdateResult.OK
        Dim detailDataList As IPSFNetDataList = Nothing
        Dim detailDataItemIndex As Integer

        Try
            Errors.BeginUse()

            'Set some global values
            Options.PostingFromHold = False
            Options.ReversePosting = MELRETIXOpts_Documents.optReversePosting.OFF
            Options.NoDeleteHoldComments = False

            If Options.PostingDestination <> MELRETIXOpts_Documents.optPostingDestination.BOOKS AndAlso _
                Options.PostingDestination <> MELRETIXOpts_Documents.optPostingDestination.REGISTER Then
                'Default post to batch
                Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.BOOKS
            End If

            If purchasingDocumentDataItem.State = DataStates.PSFDS_FORDELETION Then
                Return StatusUpdateResult.OK
            End If

            ' Get document detail lines.
            detailDataList = purchasingDocumentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)

            If detailDataList.Count < 1 Then
                ' Error Message Missing Detail Rows
                Errors.LogError(1408)

                SetUpdateResult(resultStatus, StatusUpdateResult.RecoverableError)
            End If

            Dim documentType As String = CUtils.DataValueAsStr(purchasingDocumentDataItem, 2)
            If Not ValidateDocumentType(documentType) Then
                SetUpdateResult(resultStatus, StatusUpdateResult.FatalError)
            End If

            Dim documentStatus As String = CUtils.DataValueAsStr(purchasingDocumentDataItem, 11)

            'Documents of type IDC do not require a value in the Document Status
            If documentType <> InterDatabaseCommitmentDocumentType Then
                ' A blank status is defaulted through CanCreate. A supplied one must be found by
                ' GetCachedDocStatus, or error 1403 makes the result fatal.
                If String.IsNullOrWhiteSpace(documentStatus) Then
                    'If Status was empty find the first POP status
                    Dim firstStatus As String = String.Empty

                    If CanCreate(documentType, firstStatus) Then
                        purchasingDocumentDataItem.ISV(11, firstStatus)
                    Else
                        'Return an Error. If we don't return an error, the transaction will succeed,
                        'and the document status will be inserted as NULL, and the document will appear
                        'as if it was posted.
                        Errors.LogError(1428, documentType)

                        SetUpdateResult(resultStatus, StatusUpdateResult.FatalError)
                    End If
                ElseIf GetCachedDocStatus(documentStatus, Nothing) Is Nothing Then
                    'Why bother checking the status if we just found it ... maybe in the case when user edits an XML request ...
                    Errors.LogError(1403, documentStatus)
                    SetUpdateResult(resultStatus, StatusUpdateResult.FatalError)
                End If
            Else
                purchasingDocumentDataItem.ISV(11, InterDatabaseCommitmentDocumentType + "*")
            End If

            Dim documentDate As Date = CUtils.DataValueAsDate(purchasingDocumentDataItem, 5, False)

            If purchasingDocumentDataItem.State = DataStates.PSFDS_NEW OrElse purchasingDocumentDataItem.ValueHasChanged(5) Then
                'New or Date Changed
                If Not ValidateDocumentDate(documentDate, False) Then
                    SetUpdateResult(resultStatus, StatusUpdateResult.RecoverableError)
                Else
                    purchasingDocumentDataItem.ISV(5, documentDate)
                End If
            End If

            Dim documentYear As String = CUtils.DataValueAsStr(purchasingDocumentDataItem, 7)
            Dim documentPeriod As String = CUtils.DataValueAsStr(purchasingDocumentDataItem, 6)

            If purchasingDocumentDataItem.State = DataStates.PSFDS_NEW OrElse purchasingDocumentDataItem.ValueHasChanged(6) OrElse purchasingDocumentDataItem.ValueHasChanged(7) Then
                'New or PERIOD or YEARID Changed
                If Not ValidatePeriod(documentYear, documentPeriod, documentDate) Then
                    SetUpdateResult(resultStatus, StatusUpdateResult.RecoverableError)
                Else
                    purchasingDocumentDataItem.ISV(7, documentYear)
                    purchasingDocumentDataItem.ISV(6, documentPeriod)
                End If
            End If

            'Now process Location and Contact
            'User Enterable Fields are Location, Contact and Currency
            'for Sales and Purchasing just Location and Contact
            Dim locationId As String = CUtils.DataValueAsStr(purchasingDocumentDataItem, 19)

            If Not String.IsNullOrWhiteSpace(locationId) Then
                'the documents by definition is a single location per document design,
                'so the detail line location must match the header location
                Dim locationDataItem As IPSFNetDataItem = purchasingDocumentDataItem.AssocItem(DataTypes.PSFDT_LOCATION)

                If locationDataItem.State <> DataStates.PSFDS_OK Then
                    Errors.LogError(10630, locationId, ContextUtilities.Session.ActiveCompany)
                    SetUpdateResult(resultStatus, StatusUpdateResult.FatalError)
                Else
                    'Now process Contact
                    Dim contactId As String = CUtils.DataValueAsStr(purchasingDocumentDataItem, 16)
                    If Not String.IsNullOrWhiteSpace(contactId) Then
                        'the documents by definition is a single contact per document design,
                        'so the detail line contact must match the header contact
                        Dim contactDataItem As IPSFNetDataItem = purchasingDocumentDataItem.AssocItem(DataTypes.PSFDT_CONTACT)

                        If contactDataItem.State <> DataStates.PSFDS_OK Then
                            'We session-cache contacts, but cheaper to revalidate then pickup error than check cache first
                            Errors.LogError(10631, locationId, contactId, ContextUtilities.Session.ActiveCompany)
                            SetUpdateResult(resultStatus, StatusUpdateResult.FatalError)
                        End If
                    End If

                    'Design decision not to update Document Location data on Purchasing documents
                    '- factor is Transfer in IC transactions when a Detail line location may be different 
                    'than the main Master/Alt location required by Commitments and transactions like
                    '- ARS
                End If
            Else
                'Clear any contact
                purchasingDocumentDataItem.ISV(16, String.Empty)
            End If

            'This level of module
            'User Enterable Fields are Location, Contact and Currency
            'Now Process Location 2

            Dim location2Id As String = CUtils.DataValueAsStr(purchasingDocumentDataItem, 14)
            ' When field 14 is blank, a value in field 3 is moved there and field 3 is cleared.
            ' Afterwards location2Id holds that moved value or stays blank.
            If String.IsNullOrWhiteSpace(location2Id) Then
                'Put any erroneous hdr info back into location 2
                location2Id = CUtils.DataValueAsStr(purchasingDocumentDataItem, 3)

                If Not String.IsNullOrWhiteSpace(location2Id) Then
                    'Move Any values into the correct place
                    purchasingDocumentDataItem.ISV(14, location2Id)
                    purchasingDocumentDataItem.ISV(3, String.Empty)
                End If
            End If

            ' Unlike the first location, a blank second location leaves the second contact
            ' untouched.
            If Not String.IsNullOrWhiteSpace(location2Id) Then
                'LOCID (Location 2) is used for purchasing documents as the source location for Intco Transfer invoice document
                Dim location2DataItem As IPSFNetDataItem = purchasingDocumentDataItem.AssocItem(DataTypes.PSFDT_LOCATION2)

                If location2DataItem.State <> DataStates.PSFDS_OK Then
                    'Report error if location is not a valid location in the company, 
                    'note also that dept is supplied from the location table in data load
                    Errors.LogError(10633, location2Id, ContextUtilities.Session.ActiveCompany)
                    SetUpdateResult(resultStatus, StatusUpdateResult.FatalError)
                Else
                    'Now process CONTACT2
                    Dim contact2Id As String = CUtils.DataValueAsStr(purchasingDocumentDataItem, 10)

                    ' A blank second contact takes field 8 of the second location. A supplied one
                    ' is kept and not checked here.
                    If String.IsNullOrWhiteSpace(contact2Id) Then
                        'Insert Location 2 (Primary) Contact here 
                        contact2Id = CUtils.DataValueAsStr(location2DataItem, 8)
                        purchasingDocumentDataItem.ISV(10, contact2Id)
                    End If
                End If
            End If


            '------------------------------------------------------------------------
            '2. Now Validate The Detail Line Data
            Dim piece As Decimal = 0.0D
            Dim cost As Decimal = 0.0D

            If resultStatus = StatusUpdateResult.OK Then
                'Provided there are no errors yet
                Dim lastrow As Integer = detailDataList.Count

                For detailDataItemIndex = 1 To lastrow
                    'For large Document we need to check that the maximum error count has not been reached
                    If Errors.ListLimitExceeded Then
                        Exit For
                    End If

                    ' Validate each document detail line's data.
                    SetUpdateResult(resultStatus, ValidateMELRETIXDetailLine_SalesPurch(detailDataItemIndex, purchasingDocumentDataItem, detailDataList.Item(detailDataItemIndex - 1), piece, cost))
                Next
            End If

            'check budget
            If resultStatus = StatusUpdateResult.OK AndAlso Not Options.DisableBudgetCheck Then
                Using budget As IPSFBO_Budgets_Base = New PSFBO_Budgets_Base
                    Dim budStatus As PSFBO_Budgets_Base.BUDSTATUS = budget.CheckDocument(purchasingDocumentDataItem)

                    If budStatus <> PSFBO_Budgets_Base.BUDSTATUS.BC_OK Then
                        Errors.CopyFrom(budget.Errors)
                    End If

                    If budStatus = PSFBO_Budgets_Base.BUDSTATUS.BC_ERRORS Then
                        SetUpdateResult(resultStatus, StatusUpdateResult.RecoverableError)
                    End If
                End Using
            End If
        Catch dataLayerException As MelretixDataAccessLayerException
            CUtils.TraceException(dataLayerException)
            Errors.LogException(dataLayerException)
            resultStatus = StatusUpdateResult.FatalError
        Catch dataException As Exception
            CUtils.TraceException(dataException)
            Errors.LogException(dataException, 1037)
            resultStatus = StatusUpdateResult.FatalError
        Finally
            FreeObject(detailDataList, False)
            Errors.EndUse()
        End Try

        Return resultStatus
    End Function

    ''' <summary>
    ''' Validates a recurring document definition. It needs a name and an existing QUOT document,
    ''' gets QUOT and SINV written as its types, and has its SINV status replaced when the stored
    ''' one is not allowed for the user group.
    ''' </summary>
    Private Function ValidateData_RecurringDoc(ByVal recurringDocumentDataItem As IPSFNetDataItem) As StatusUpdateResult

        Dim resultStatus As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If recurringDocumentDataItem.State = DataStates.PSFDS_FORDELETION Then
                Return StatusUpdateResult.OK
            End If

            ' A blank name fails before any default is written.
            If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(recurringDocumentDataItem, 0)) Then
                Errors.LogError(1405)
                Return StatusUpdateResult.FatalError
            End If
            '--------------------------------------------------------------------

            'Our target doctype - set it always
            recurringDocumentDataItem.ISV(8, "QUOT")

            Dim quotNo As Integer = CUtils.DataValueAsInt(recurringDocumentDataItem, 1)

            'We might have no such quote document ...
            If Not DocExists("QUOT", quotNo) Then
                ' A missing quote returns at once as recoverable, so the dates, status and field
                ' 11 stay as supplied, while field 8 is already set.
                Errors.LogError(1407, "QUOT", quotNo)
                Return StatusUpdateResult.RecoverableError
            End If

            Dim minDate As Date = DateTime.MinValue
            Dim nextDate As Date = CUtils.DataValueAsDate(recurringDocumentDataItem, 9, True)

            recurringDocumentDataItem.ISV(9, nextDate)

            Dim nextDocumentDate As Date = CUtils.DataValueAsDate(recurringDocumentDataItem, 2, False)

            ' DateTime.MinValue stands for no date set, and an unset date is left alone. A set
            ' next document date earlier than field 9 is cleared. For example, field 9 of 10 March
            ' and field 2 of 1 March resets field 2.
            If nextDocumentDate <> minDate AndAlso nextDocumentDate < nextDate Then
                recurringDocumentDataItem.ResetValue(2)
            End If

            Dim sinvstatus As String = CUtils.DataValueAsStr(recurringDocumentDataItem, 10)

            If Not CheckDocStatus("SINV", sinvstatus) Then
                'Status doesn't exist - how'd it soft-delete between query and this method ?
                Dim currStatus As String = sinvstatus
                ' currStatus keeps the value that failed, so error 1406 can still name it after
                ' sinvstatus has been handed to CanCreate.
                CanCreate("SINV", sinvstatus)

                ' A blank result means CanCreate found no status for SINV, which is fatal.
                If String.IsNullOrWhiteSpace(sinvstatus) Then
                    Errors.LogError(1406, currStatus)
                    Return StatusUpdateResult.FatalError
                Else
                    'Reset to a starting - valid status
                    recurringDocumentDataItem.ISV(10, sinvstatus)
                End If
            End If

            ' Always of type SINV
            recurringDocumentDataItem.SetValue(11, "SINV")
        Catch dataLayerException As MelretixDataAccessLayerException
            CUtils.TraceException(dataLayerException)
            Errors.LogException(dataLayerException)
            resultStatus = StatusUpdateResult.FatalError
        Catch dataException As Exception
            CUtils.TraceException(dataException)
            Errors.LogException(dataException, 1037)
            resultStatus = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try

        Return resultStatus
    End Function

    ''' <summary>
    ''' Checks whether the user group may use the given status for the given document type.
    ''' </summary>
    Private Shared Function CheckDocStatus(ByVal documentType As String, ByVal documentStatus As String) As Boolean
        ' In accounts mode this always returns False, so ValidateData_RecurringDoc always goes on to
        ' CanCreate for the SINV status.
        If ContextUtilities.Session.AppMode = AppModes.APPMODE_ACC Then
            Return False
        Else

            Using psfsql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                psfsql.AddStatement()
                psfsql.NoTableLocks = True
                psfsql.AddTable("[DP_DOCUSERSTATUS]")
                psfsql.SetLimit(1)
                ' Selecting the constant 1 with a one-row limit means the query yields 1 only when
                ' a row exists for this user group, type and status.
                psfsql.AddField("1")

                psfsql.AddStatementPredicate(String.Format("[SQSUSERGROUP]={0} AND [DOCTYPE]={1} AND [POPSTATUS]={2}", psfsql.AddParameter(ContextUtilities.Session.UserGroup), psfsql.AddParameter(documentType), psfsql.AddParameter(documentStatus)))

                Return QueryDataItemInteger(psfsql) = 1
            End Using
        End If
    End Function

    ''' <summary>
    ''' Validates a document type definition and fills defaults for blank or unrecognised codes
    ''' before its numbering ranges are checked.
    ''' </summary>
    Private Function ValidateData_DocType(ByVal documentTypeDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim resultStatus As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If documentTypeDataItem.State = DataStates.PSFDS_FORDELETION Then
                Return StatusUpdateResult.OK
            End If

            Dim documentType As String = CUtils.DataValueAsStr(documentTypeDataItem, 0)

            If String.IsNullOrWhiteSpace(documentType) Then
                Errors.LogError(1404)

                Return StatusUpdateResult.FatalError
            End If

            Dim accessLevel As Integer = CUtils.DataValueAsInt(documentTypeDataItem, 1)

            ' The access level must lie between 0 and the user group's level. With a group level
            ' of 5, a value of 7 fails and 5 passes.
            If accessLevel < 0 OrElse accessLevel > ContextUtilities.Session.GroupAccessLevel Then
                Errors.LogError(1038, accessLevel, ContextUtilities.Session.GroupAccessLevel)

                SetUpdateResult(resultStatus, StatusUpdateResult.RecoverableError)
            End If

            Dim currencyId As String = CUtils.DataValueAsStr(documentTypeDataItem, 3)

            If Not String.IsNullOrWhiteSpace(currencyId) Then '1.4.8 Only validate if supplied - NON Required field starting with this release
                Using currency As IPSFBO_Currencies_Base = New PSFBO_Currencies_Base
                    If currency.CheckCurrency(currencyId) = 0 Then
                        Errors.LogError(2201, currencyId) 'Invalid Currency ID
                        SetUpdateResult(resultStatus, StatusUpdateResult.RecoverableError)
                    End If
                End Using
            End If

            Dim detailStatus As String = CUtils.DataValueAsStr(documentTypeDataItem, 4)

            ' A blank or unmatched detail status becomes N. The range type and reversal type below
            ' get A and N the same way.
            If String.IsNullOrWhiteSpace(detailStatus) OrElse ValidDetailStatuses.IndexOf(detailStatus, StringComparison.OrdinalIgnoreCase) < 0 Then
                documentTypeDataItem.SetValue(4, "N")
            End If

            ' Blank values in fields 15 and 13 are stored as the text "( None )".
            If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(documentTypeDataItem, 15)) Then
                documentTypeDataItem.SetValue(15, "( None )")
            End If

            Dim docTypeRangeType As String = CUtils.DataValueAsStr(documentTypeDataItem, 7)

            If String.IsNullOrWhiteSpace(docTypeRangeType) OrElse ValidRangeTypes.IndexOf(docTypeRangeType, StringComparison.OrdinalIgnoreCase) < 0 Then
                docTypeRangeType = "A" ' Automatic Doc Numbering
                documentTypeDataItem.SetValue(7, docTypeRangeType)
            End If

            If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(documentTypeDataItem, 13)) Then
                documentTypeDataItem.SetValue(13, "( None )")
            End If

            Dim reversalType As String = CUtils.DataValueAsStr(documentTypeDataItem, 9)

            If String.IsNullOrWhiteSpace(reversalType) OrElse ValidReversalTypes.IndexOf(reversalType, StringComparison.OrdinalIgnoreCase) < 0 Then
                documentTypeDataItem.SetValue(9, "N")
            End If

            ' A blank description becomes the type plus " document", so SINV gives "SINV
            ' document".
            If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(documentTypeDataItem, 12)) Then
                documentTypeDataItem.ISV(12, documentType & " document")
            End If

            'Populate RangeList if Automatic Numbering is desired
            Dim documentTypeRangeList As IPSFNetDataList = documentTypeDataItem.AssocList(DataTypes.PSFDT_DOCTYPERANGE)
            'No ranges - requires a default range
            Dim needsDefaultDocRange As Boolean = False

            ' Each range type has its own rule for the range list. N leaves it empty, A needs
            ' exactly one entry, and any other accepted type needs at least one. An empty list for
            ' A or the other types gets a default range below.
            Select Case docTypeRangeType
                Case "N" 'No Automatic Numbering - we expect empty range list, else, even for 'N', remove all
                    If documentTypeRangeList.Count > 0 Then
                        documentTypeRangeList.ClearAll()
                    End If

                    Exit Select

                Case "A" 'Automatic Numbering - we expect a SINGLE list entry
                    Select Case documentTypeRangeList.Count
                        Case 0
                            needsDefaultDocRange = True
                            Exit Select

                        Case 1
                            'Already setup - cool
                            Exit Select

                        Case Else
                            'Can't have more than 1 range defined
                            Errors.LogError(1431, documentType)
                            SetUpdateResult(resultStatus, StatusUpdateResult.FatalError)
                            ' More than one automatic range is fatal at once. The defaults set
                            ' above stay on the item, but the range list is never checked.
                            Return resultStatus
                    End Select
                    Exit Select

                Case Else
                    If documentTypeRangeList.Count = 0 Then
                        needsDefaultDocRange = True
                    End If
                    Exit Select
            End Select

            ' A default range is added only when the list was empty, and an added default is not
            ' passed through ValidateData_DocTypeRangeList. For N the cleared list has nothing
            ' left to check.
            If needsDefaultDocRange Then
                'Start the numbering at document # 1
                Dim docTypeRangeDataItem As IPSFNetDataItem = documentTypeRangeList.AddNew()

                ' Field 1 of the new range takes the document type's field 1, the same value
                ' checked as the access level above.
                docTypeRangeDataItem.SetValue(1, CUtils.DataValueAsInt(documentTypeDataItem, 1))
                docTypeRangeDataItem.SetValue(2, 1)
                docTypeRangeDataItem.SetValue(3, 1)
                'End the numbering at such 7 digit # as to be reasonably unlimited ...
                docTypeRangeDataItem.SetValue(4, 9999999)
            ElseIf documentTypeRangeList.Count > 0 Then
                ' An existing range list is checked only when no default was added.
                SetUpdateResult(resultStatus, ValidateData_DocTypeRangeList(documentTypeRangeList))
            End If
        Catch dataLayerException As MelretixDataAccessLayerException
            CUtils.TraceException(dataLayerException)
            Errors.LogException(dataLayerException)
            resultStatus = StatusUpdateResult.FatalError
        Catch dataException As Exception
            CUtils.TraceException(dataException)
            Errors.LogException(dataException, 1037)
            resultStatus = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try

        Return resultStatus
    End Function
End Class
