' Validation helpers for document saves: checking interim documents with their detail lines,
' document types, document dates, posting periods and single sales or purchase detail lines. Each
' validator logs problems through the shared Errors list and reports back through a Boolean or a
' StatusUpdateResult. The methods that open Errors with BeginUse close it with EndUse in a Finally
' block, so early returns keep the calls balanced. The line validator reads and writes a running
' total that the caller carries from one line to the next. It also asks DetailHasForwardLink
' whether other records point at the line before it allows changes to locked fields.
Imports System.EnterpriseServices
Imports System.Xml

Imports MELRETIX.DataAccess
Imports MELRETIX.Misc

' 600.22.5
' Added code to ValidateMELRETIXDetailLine_SalesPurch to check the "non-MELRETIX application" 
' fields on the document for maintenance from an outside source. 
' Udated ValidateData_DocDelete error text (new wording for error #1451)
'
'600.22.0
'Included the changes to mpatching from other database with associated data
'Ported the ValidateData_InterimDoc method from perEnterprise
'Included DetailRefTable, DocTypeTable and InterDatabaseCommitmentDocumentType variables
'Added new method ValidateDocumentType, ValidateDocumentDate,
'ValidatePeriod, ValidateMELRETIXDetailLine_SalesPurch, DetailHasForwardLink
'Added the configuration validation for invalid Nominal/Account selected in transaction detail. 
' 600.22.1
' Added check to validate the Analysis Category access for the user.  
Partial Public Class PSFBO_Documents_Base
    Inherits MELRETIXBusinessObjectBase
    Implements IPSFBO_Documents_Base

    ''' <summary>
    ''' Items marked for deletion skip every check and return OK. The early exits return FatalError
    ''' before any field is normalised. Later problems are recorded and the checks go on, so one
    ''' call can log several errors.
    ''' </summary>
    Private Function ValidateData_InterimDoc(interimDocumentDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            If interimDocumentDataItem.State <> DataStates.PSFDS_FORDELETION Then
                Dim details As IPSFNetDataList = interimDocumentDataItem.AssocList(DataTypes.PSFDT_INTERIMDET)
                ' A document with no detail lines at all is rejected, and so is one whose field 1
                ' is blank.
                If details.Count < 1 Then
                    Errors.LogError(1408)
                    SetUpdateResult(result, StatusUpdateResult.FatalError)
                    Return result
                End If
                If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(interimDocumentDataItem, 1)) Then
                    Errors.LogError(1437)
                    SetUpdateResult(result, StatusUpdateResult.FatalError)
                    Return result
                End If
                ' Reading the date with the True flag and writing it straight back through ISV
                ' stores the normalised value on the item, so later steps and the save use the
                ' same date.
                Dim documentDate As Date = CUtils.DataValueAsDate(interimDocumentDataItem, 3, True)
                interimDocumentDataItem.ISV(3, documentDate)
                ' The nominals object is kept open for the header check and for the whole detail
                ' loop, and the Using block disposes it afterwards.
                Using nominals As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base()
                    ' With no value in field 11, field 12 is cleared, so an account is never kept
                    ' without the value it is checked against.
                    If CUtils.DataValueAsInt(interimDocumentDataItem, 11, Integer.MinValue) = Integer.MinValue Then
                        interimDocumentDataItem.ResetValue(12)
                    Else
                        ' Fields 11 and 12 go to CheckNominalAccountAccess as a pair. Each failing
                        ' status picks a message number (1281–1285) and an argument: the code from
                        ' NominalCode for the nominal cases, attribute "e" of the cached account
                        ' for the ledger cases, and attribute "b" for the account cases.
                        Dim accessStatus As NominalAccountAccessStatus = nominals.CheckNominalAccountAccess(SecurityCheckType.Post, CUtils.DataValueAsInt(interimDocumentDataItem, 11, Integer.MinValue), CUtils.DataValueAsInt(interimDocumentDataItem, 12, Integer.MinValue))
                        If accessStatus <> NominalAccountAccessStatus.AccessIsOk Then
                            Dim account As XmlElement = GetCachedAccount(CUtils.DataValueAsInt(interimDocumentDataItem, 12, Integer.MinValue))
                            Select Case accessStatus
                                Case NominalAccountAccessStatus.InvalidNominal
                                    Errors.LogError(1281, CUtils.DataValueAsInt(interimDocumentDataItem, 11, -1))
                                Case NominalAccountAccessStatus.InvalidAccount
                                    Errors.LogError(1282, CUtils.DataValueAsInt(interimDocumentDataItem, 11, -1), CUtils.DataValueAsInt(interimDocumentDataItem, 12, -1))
                                Case NominalAccountAccessStatus.NoInputAllowedToNominal
                                    Errors.LogError(1283, nominals.NominalCode(CUtils.DataValueAsInt(interimDocumentDataItem, 11)), "nominal")
                                Case NominalAccountAccessStatus.AccessLevelTooLowForNominal
                                    Errors.LogError(1284, nominals.NominalCode(CUtils.DataValueAsInt(interimDocumentDataItem, 11)), "Nominal")
                                Case NominalAccountAccessStatus.NominalAccessBlocked
                                    Errors.LogError(1285, nominals.NominalCode(CUtils.DataValueAsInt(interimDocumentDataItem, 11)), "nominal")
                                Case NominalAccountAccessStatus.NoInputAllowedToLedger
                                    Errors.LogError(1283, account.GetAttribute("e"), "ledger")
                                Case NominalAccountAccessStatus.AccessLevelTooLowForLedger
                                    Errors.LogError(1284, account.GetAttribute("e"), "ledger")
                                Case NominalAccountAccessStatus.LedgerAccessBlocked
                                    Errors.LogError(1285, account.GetAttribute("e"), "ledger")
                                Case NominalAccountAccessStatus.NoInputAllowedToAccount
                                    Errors.LogError(1283, account.GetAttribute("b"), "account")
                                Case NominalAccountAccessStatus.AccessLevelTooLowForAccount
                                    Errors.LogError(1284, account.GetAttribute("b"), "account")
                                Case NominalAccountAccessStatus.AccountAccessBlocked
                                    Errors.LogError(1285, account.GetAttribute("b"), "account")
                            End Select
                        End If
                    End If
                    ' Field 8 is an optional link to another document. When it is set, that
                    ' document must exist, or the result becomes FatalError.
                    Dim linkedDocumentId As Integer = CUtils.DataValueAsInt(interimDocumentDataItem, 8, Integer.MinValue)
                    If linkedDocumentId <> Integer.MinValue AndAlso Not DocExists(linkedDocumentId, False) Then
                        Errors.LogError(1438, linkedDocumentId)
                        SetUpdateResult(result, StatusUpdateResult.FatalError)
                    End If
                    ' lineNum counts every detail, including the ones skipped as deleted, so error
                    ' messages give the position of the line in the list.
                    Dim lineNum As Integer = 0
                    For Each detail As IPSFNetDataItem In details
                        ' The loop stops once the error list reports its limit has been reached.
                        ' Errors logged so far stay in the list.
                        If Errors.ListLimitExceeded Then
                            Exit For
                        End If
                        lineNum += 1
                        If detail.State <> DataStates.PSFDS_FORDELETION Then
                            Dim detailDate As Date = CUtils.DataValueAsDate(detail, 2, True)
                            detail.ISV(2, detailDate)
                            Dim detailInt As Integer = CUtils.DataValueAsInt(detail, 11)
                            detail.ISV(11, detailInt)
                            ' The same pairing rule applies to lines: a blank field 13 clears
                            ' field 3. A failed access check here only marks the result
                            ' RecoverableError, with the line number.
                            If CUtils.DataValueAsInt(detail, 13, Integer.MinValue) = Integer.MinValue Then
                                detail.ResetValue(3)
                            ElseIf nominals.CheckNominalAccountAccess(SecurityCheckType.Post, CUtils.DataValueAsInt(detail, 13, Integer.MinValue), CUtils.DataValueAsInt(detail, 3, Integer.MinValue)) <> NominalAccountAccessStatus.AccessIsOk Then
                                Errors.LogError(1439, lineNum)
                                SetUpdateResult(result, StatusUpdateResult.RecoverableError)
                            End If
                            ' Fields 8, 9 and 10 are read as decimals and written back, so blank
                            ' or non-numeric values are stored in their converted form.
                            Dim value8 As Decimal = CUtils.DataValueAsDecimal(detail, 8)
                            detail.ISV(8, value8)
                            Dim value9 As Decimal = CUtils.DataValueAsDecimal(detail, 9)
                            detail.ISV(9, value9)
                            Dim value10 As Decimal = CUtils.DataValueAsDecimal(detail, 10)
                            detail.ISV(10, value10)
                        End If
                    Next
                End Using
            End If
        Catch ex As MelretixDataAccessLayerException
            ' A data-access exception is logged without an extra message number. Any other
            ' exception also logs 1037. Both make the result FatalError.
            CUtils.TraceException(ex)
            Errors.LogException(ex)
            result = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            result = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Checks first that documentType1 exists and allows input. When reverse posting is on, it then
    ''' checks that documentType1 and documentType2 have the same RANGETYPE. A blank DocTypeTable or
    ''' RelaxValidation makes every type valid without a query.
    ''' </summary>
    Private Function ValidateDocumentType(documentType1 As String, documentType2 As String) As Boolean
        If String.IsNullOrWhiteSpace(DocTypeTable) OrElse Options.RelaxValidation Then
            Return True
        End If
        Try
            Errors.BeginUse()
            Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sql.AddStatement()
                sql.NoTableLocks = True
                sql.AddTable(DocTypeTable)
                sql.SetLimit(1)
                ' When input-allowed is ignored, or an application mode is set, the query selects
                ' the literal 'Y' instead of the column. A matching row then always passes the
                ' input test.
                If Options.IgnoreInputAllowed OrElse ContextUtilities.Session.AppMode <> 0 Then
                    sql.AddField(String.Format("{0} [INPUTALLOWED]", CUtils.QuoteForSQL("Y")))
                Else
                    sql.AddField("[INPUTALLOWED]")
                End If
                sql.AddStatementPredicate("[DOCTYPE]=" & sql.AddParameter(documentType1))
                Dim inputAllowed As String = CUtils.MakeUpper(QueryDataItemString(sql))
                ' "N" logs 1486. Any other value that is not "Y" logs 1400. Both return False.
                If inputAllowed <> "Y" Then
                    If inputAllowed = "N" Then
                        Errors.LogError(1486, documentType1)
                        Return False
                    End If
                    Errors.LogError(1400, documentType1)
                    Return False
                End If
                ' The range comparison is skipped when ReversePosting is 0, when both types are
                ' the same, or when an application mode is set.
                If Options.ReversePosting = 0 OrElse documentType1 = documentType2 OrElse ContextUtilities.Session.AppMode <> 0 Then
                    Return True
                End If
                ' Each lookup calls Reset and AddStatement again before it adds its table, field
                ' and parameter, so the earlier predicate and parameter do not carry over.
                sql.Reset()
                sql.AddStatement()
                sql.NoTableLocks = True
                sql.AddTable(DocTypeTable)
                sql.AddField("[RANGETYPE]")
                sql.AddStatementPredicate("[DOCTYPE]=" & sql.AddParameter(documentType1))
                Dim fromRangeType As String = QueryDataItemString(sql)
                If String.IsNullOrWhiteSpace(fromRangeType) Then
                    Errors.LogError(1400, documentType1)
                    Return False
                End If
                sql.Reset()
                sql.NoTableLocks = True
                sql.AddStatement()
                sql.AddTable(DocTypeTable)
                sql.AddField("[RANGETYPE]")
                sql.AddStatementPredicate("[DOCTYPE]=" & sql.AddParameter(documentType2))
                Dim toRangeType As String = QueryDataItemString(sql)
                If String.IsNullOrWhiteSpace(toRangeType) Then
                    Errors.LogError(1400, documentType2)
                    Return False
                End If
                ' Example: types "A" and "B" with range types "X" and "X" pass, while "X" and "Y"
                ' log 1440 and fail.
                If fromRangeType <> toRangeType Then
                    Errors.LogError(1440)
                    Return False
                End If
            End Using
        Finally
            Errors.EndUse()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Forwards with "****" as the second type. The range comparison then runs against that type's
    ''' row whenever ReversePosting is nonzero and no application mode is set.
    ''' </summary>
    Private Function ValidateDocumentType(documentType As String) As Boolean
        Return ValidateDocumentType(documentType, "****")
    End Function

    ''' <summary>
    ''' The date is passed ByRef: an unset date (Date.MinValue) becomes today, and the time part is
    ''' always removed, so the caller gets the value it must store. With warnOnly the range checks
    ''' log warnings and still return True.
    ''' </summary>
    Private Function ValidateDocumentDate(ByRef dateToValidate As Date, warnOnly As Boolean) As Boolean
        If Date.Compare(dateToValidate, Date.MinValue) = 0 Then
            dateToValidate = Date.Now
        End If
        dateToValidate = CUtils.DateOnly(dateToValidate)
        ' The future-date test runs even when validation is relaxed, because RelaxValidation is
        ' only checked after it.
        If Not Options.AllowAfterToday AndAlso Date.Compare(dateToValidate, CUtils.DateOnly(Now, True)) > 0 Then
            If warnOnly Then
                Errors.LogWarning(1422, dateToValidate)
            Else
                Errors.LogError(1422, dateToValidate)
                Return False
            End If
        End If
        If Options.RelaxValidation Then
            Return True
        End If
        If Not Options.AllowBeforeOldDays Then
            ' Example: with PK_DAYSTOOLDDOC set to 30, a date more than 30 days before today fails
            ' 1423. A date exactly 30 days back passes, since only a result below zero from
            ' Compare is rejected.
            Dim daysTooOld As Integer = ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_DAYSTOOLDDOC)
            Dim oldestDate As Date = CUtils.DateOnly(Now, False).AddDays(0 - daysTooOld)
            If Date.Compare(dateToValidate, oldestDate) < 0 Then
                If warnOnly Then
                    Errors.LogWarning(1423, dateToValidate, daysTooOld)
                Else
                    Errors.LogError(1423, dateToValidate, daysTooOld)
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' yearCode and periodCode are ByRef: when the year is blank they are filled in, and the caller
    ''' receives them.
    ''' </summary>
    Private Function ValidatePeriod(ByRef yearCode As String, ByRef periodCode As String, documentDate As Date) As Boolean
        Dim appModeSet As Boolean = ContextUtilities.Session.AppMode <> 0
        ' Filling order: when DefaultPeriodMethod is nonzero, today's period is tried first. If
        ' that is not used or fails, TheLatestPeriod is tried from the document date. Only when
        ' both fail with no application mode set does it log 1441.
        If String.IsNullOrWhiteSpace(yearCode) Then
            If Options.DefaultPeriodMethod = 0 OrElse Not GetTodaysPeriod(yearCode, periodCode, True) Then
                If Not TheLatestPeriod(documentDate, yearCode, periodCode, True) AndAlso Not appModeSet Then
                    Errors.LogError(1441)
                    Return False
                End If
            End If
        End If
        ' With an application mode set, a blank year and period are accepted as they are.
        If appModeSet AndAlso String.IsNullOrWhiteSpace(yearCode) AndAlso String.IsNullOrWhiteSpace(periodCode) Then
            Return True
        End If
        If Options.RelaxValidation Then
            Return True
        End If
        Using periods As IPSFBO_Periods_Base = New PSFBO_Periods_Base()
            ' Passing Not AllowPostToClosedPeriod lets CheckPeriod reject closed periods unless
            ' posting to them is allowed. A zero result means the period is not valid.
            Dim periodType As PSFBO_Periods_Base.PeriodTypes = periods.CheckPeriod(yearCode, periodCode, Not Options.AllowPostToClosedPeriod)
            If periodType = 0 Then
                Errors.LogError(2401, yearCode, periodCode)
                Return False
            End If
            ' The date-in-period test runs only for period types below 2. The allowances for dates
            ' before the start and after the end come from Options.
            If periodType < 2 AndAlso Not periods.DateInPeriod(yearCode, periodCode, documentDate, Options.AllowBeforePeriodStart, Options.AllowAfterPeriodEnd) Then
                Errors.LogError(1442, documentDate, yearCode, periodCode)
                Return False
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Validates one sales or purchase detail line. It works out and stores the line value, and
    ''' adds that value to total and docTotal. Most field checks and write-backs happen only when
    ''' the line is Modified. The line value is still always added to the total.
    ''' </summary>
    Private Function ValidateMELRETIXDetailLine_SalesPurch(lineNum As Integer, doc As IPSFNetDataItem, detailLine As IPSFNetDataItem, ByRef total As Decimal, ByRef docTotal As Decimal) As StatusUpdateResult
        Dim result As StatusUpdateResult = StatusUpdateResult.OK
        Try
            Errors.BeginUse()
            ' isModified is a snapshot taken before this method writes fields through ISV. Every
            ' later modified-only branch uses the snapshot.
            Dim isModified As Boolean = detailLine.Modified
            ' A changed line whose State is 0 and that is referenced elsewhere may not alter any
            ' field in lockedFields or its nominal splits. The first changed field found is
            ' reported, and the method returns FatalError.
            If isModified AndAlso detailLine.State = 0 AndAlso DetailHasForwardLink(detailLine) Then
                Dim lockedFields As Integer() = New Integer() {13, 12, 8, 31, 32, 10, 5, 7, 16, 15}
                For Each field As Integer In lockedFields.Where(Function(f) detailLine.ValueHasChanged(f))
                    Errors.LogError(1495, lineNum, detailLine.FieldName(field))
                    Return StatusUpdateResult.FatalError
                Next
                If detailLine.AssocList(DataTypes.PSFDT_NOMSPLIT).Modified Then
                    Errors.LogError(1495, lineNum, "nominal splits")
                    Return StatusUpdateResult.FatalError
                End If
            End If
            ' A non-blank line status (field 26) must be a known cached status. This check does
            ' not apply when the document type (doc field 2) equals
            ' InterDatabaseCommitmentDocumentType.
            If isModified AndAlso CUtils.DataValueAsStr(doc, 2) <> InterDatabaseCommitmentDocumentType Then
                Dim lineStatus As String = CUtils.DataValueAsStr(detailLine, 26)
                If Not String.IsNullOrWhiteSpace(lineStatus) AndAlso GetCachedDocStatus(lineStatus, Nothing) Is Nothing Then
                    Errors.LogError(1447, lineNum, lineStatus)
                    Return StatusUpdateResult.FatalError
                End If
            End If
            Dim quantity As Decimal = CUtils.DataValueAsDecimal(detailLine, 13)
            Dim price As Decimal
            ' In purchase mode the price comes from field 12 and the stored value from field 19.
            ' Otherwise they come from fields 8 and 18.
            If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then
                price = CUtils.DataValueAsDecimal(detailLine, 12)
            Else
                price = CUtils.DataValueAsDecimal(detailLine, 8)
            End If
            Dim lineValue As Decimal
            If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then
                lineValue = CUtils.DataValueAsDecimal(detailLine, 19)
            Else
                lineValue = CUtils.DataValueAsDecimal(detailLine, 18)
            End If
            ' The value is worked out only when none is stored and a price exists. A percentage in
            ' field 32 takes priority and clears the fixed discount in field 31.
            If lineValue = 0D AndAlso price <> 0D Then
                lineValue = quantity * price
                Dim discountPercent As Decimal = CUtils.DataValueAsDecimal(detailLine, 32)
                Dim discount As Decimal
                If discountPercent <> 0D Then
                    detailLine.ISV(31, 0D)
                    If discountPercent < 0D OrElse discountPercent > 100D Then
                        Errors.LogError(1443, lineNum, discountPercent)
                        Return StatusUpdateResult.RecoverableError
                    End If
                    ' Example: quantity 4 at price 25 gives 100. A 10 percent discount is 10, so
                    ' the line value is 90.
                    discount = lineValue * (discountPercent / 100D)
                Else
                    discount = CUtils.DataValueAsDecimal(detailLine, 31)
                    ' A fixed discount must lie between zero and the line value on the same side
                    ' of zero. For a line value of -50, a discount of -10 passes, while -60 or 5
                    ' logs 1444.
                    If lineValue >= 0D AndAlso (discount < 0D OrElse discount > lineValue) OrElse lineValue < 0D AndAlso (discount < lineValue OrElse discount > 0D) Then
                        Errors.LogError(1444, lineNum, discount)
                        Return StatusUpdateResult.RecoverableError
                    End If
                End If
                lineValue = lineValue - discount
            End If
            ' Rounding to 2 places happens before the write-back and before the value is added to
            ' the totals. A stored value of 12.345 is therefore counted as 12.35, or 12.34,
            ' depending on how CUtils.Round rounds.
            lineValue = CUtils.Round(lineValue, 2)
            If isModified Then
                If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then
                    detailLine.ISV(19, lineValue)
                Else
                    detailLine.ISV(18, lineValue)
                End If
            End If
            Dim nominalCode As String = CUtils.DataValueAsStr(detailLine, 5)
            ' The nominal and account are validated only when the line has no nominal splits. A
            ' failure in ValidateNomAcct or in the user's posting rights is fatal. Writing the
            ' codes back with ISV stores any values ValidateNomAcct set through them.
            If isModified AndAlso detailLine.AssocList(DataTypes.PSFDT_NOMSPLIT).Count = 0 AndAlso Not String.IsNullOrWhiteSpace(nominalCode) Then
                Dim accountCode As String = CUtils.DataValueAsStr(detailLine, 7)
                Dim documentDate As Date = CUtils.DataValueAsDate(doc, 5)
                If Not ValidateNomAcct(lineNum, nominalCode, accountCode, documentDate) Then
                    Return StatusUpdateResult.FatalError
                End If
                If Not UserCanPostToNominalAccount(nominalCode, accountCode) Then
                    If Not String.IsNullOrWhiteSpace(accountCode) Then
                        Errors.LogError(1482, lineNum, nominalCode, accountCode)
                    Else
                        Errors.LogError(1483, lineNum, nominalCode)
                    End If
                    Return StatusUpdateResult.FatalError
                End If
                detailLine.ISV(5, nominalCode)
                detailLine.ISV(7, accountCode)
            End If
            ' Purchase lines on "PORD" or "GRN" documents must have a nominal code.
            If isModified AndAlso String.IsNullOrWhiteSpace(nominalCode) AndAlso ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then
                Dim documentType As String = CUtils.DataValueAsStr(doc, 2)
                If documentType = "PORD" OrElse documentType = "GRN" Then
                    Errors.LogError(1435, lineNum)
                    Return StatusUpdateResult.FatalError
                End If
            End If
            ' The line takes the document's status (doc field 11) when the document is new or the
            ' line has no status yet.
            If doc.State = DataStates.PSFDS_NEW OrElse String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(detailLine, 26)) Then
                detailLine.ISV(26, CUtils.DataValueAsStr(doc, 11))
            End If
            If isModified Then
                ' A stock item (field 15) is checked together with its type (field 16). A type
                ' with no item must exist by itself. With no type, the item is cleared.
                Dim stockType As String = CUtils.DataValueAsStr(detailLine, 16)
                If Not String.IsNullOrWhiteSpace(stockType) Then
                    Dim stockItem As String = CUtils.DataValueAsStr(detailLine, 15)
                    Using stock As IPSFBO_Stock_Base = New PSFBO_Stock_Base()
                        If Not String.IsNullOrWhiteSpace(stockItem) Then
                            If Not stock.ItemExists(stockType, stockItem) Then
                                Errors.LogError(1445, lineNum, stockType, stockItem)
                                Return StatusUpdateResult.FatalError
                            End If
                        ElseIf Not stock.TypeExists(stockType) Then
                            Errors.LogError(1446, lineNum, stockType)
                            Return StatusUpdateResult.FatalError
                        End If
                    End Using
                Else
                    detailLine.ISV(15, String.Empty)
                End If
            End If
            ' With an application mode set, a line with both year and period blank inherits them
            ' from doc fields 7 and 6. A line with its own year or period that differs from the
            ' document's must give a valid CheckPeriod result.
            If isModified AndAlso ContextUtilities.Session.AppMode <> 0 Then
                Dim lineYear As String = CUtils.DataValueAsStr(detailLine, 52)
                Dim linePeriod As String = CUtils.DataValueAsStr(detailLine, 53)
                If String.IsNullOrEmpty(lineYear) And String.IsNullOrEmpty(linePeriod) Then
                    detailLine.SetValue(52, doc.Value(7))
                    detailLine.SetValue(53, doc.Value(6))
                ElseIf lineYear <> CUtils.DataValueAsStr(doc, 7) OrElse linePeriod <> CUtils.DataValueAsStr(doc, 6) Then
                    Using periods As New PSFBO_Periods_Base()
                        If periods.CheckPeriod(lineYear, linePeriod) = 0 Then
                            Errors.LogError(1497, lineYear, linePeriod, lineNum)
                            Return StatusUpdateResult.FatalError
                        End If
                    End Using
                End If
            End If
            ' docTotal is set to the running total rather than increased separately, so after each
            ' line both hold the same figure.
            total = total + lineValue
            docTotal = total
            ' This reads Modified from the line again instead of using the earlier snapshot. The
            ' user-field result passes through SetUpdateResult, so it can change the result this
            ' method returns.
            If detailLine.Modified Then
                If Not ValidateNomSplits(lineNum, detailLine) Then
                    Return StatusUpdateResult.FatalError
                End If
                SetUpdateResult(result, ValidateData_DetailUserFieldValues(lineNum, String.Empty, detailLine.AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE), False))
            End If
        Finally
            Errors.EndUse()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reports whether another record refers to this detail line, by looking up DetailRefTable for
    ''' a row whose REFNOFROM equals field 4. New lines cannot be referenced yet, so they return
    ''' False without a query.
    ''' </summary>
    Private Shared Function DetailHasForwardLink(detailLine As IPSFNetDataItem) As Boolean
        If detailLine Is Nothing OrElse detailLine.State = DataStates.PSFDS_NEW Then
            Return False
        End If
        Try
            ' The query runs on the database that owns the detail item, not on the session's
            ' active database.
            Using sql As New MelretixSqlHelper(CUtils.DataItemDatabase(detailLine))
                sql.AddStatement()
                sql.NoTableLocks = True
                sql.AddTable(DetailRefTable)
                sql.SetLimit(1)
                sql.AddField("1")
                sql.AddStatementPredicate("[REFNOFROM]=" & sql.AddParameter(CUtils.DataValueAsInt(detailLine, 4)))
                Return QueryDataItemInteger(sql) = 1
            End Using
        Catch ex As Exception
            ' When the lookup throws, the line is treated as linked, so the locked-field checks in
            ' the line validator still apply.
            CUtils.TraceException(ex)
            Return True
        End Try
        Return False
    End Function
End Class
