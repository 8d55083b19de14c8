' Validates one document detail line before posting: its nominal and account, values, currency
' decimal places, payment terms and userfield values. ValidateMELRETIXDetailLine_Acc runs the
' checks in a fixed order and calls ValidateNomAcct, ComputePaymentTerms and
' ValidateData_DetailUserFieldValues. The line and the caller's ByRef running totals are updated
' as it goes. Results merge through SetUpdateResult, and each routine pairs Errors.BeginUse with
' EndUse in a Finally. In accounts mode, a HOLD or TEMPLATE posting destination relaxes most
' checks, and a missing mandatory userfield can switch the shared Options.PostingDestination to
' REGISTER.
Imports System.Xml
Imports MELRETIX.CommonBuilder
Imports MELRETIX.AzManWrapper
Imports MELRETIXLicenceClient

Partial Public Class PSFBO_Documents_Base
  Inherits MELRETIXBusinessObjectBase

#Region "Privates - Private Validation Routines"

  ''' <summary>
  ''' Validates and normalises one detail line. The caller passes total, docTotal and totalVat by
  ''' reference and receives this line's amounts added to them. errAdj and homeValueConverted go on
  ''' to ComputeCurrenciesForPosting. Some checks return at once, while others only lower retVal and
  ''' let the remaining checks run.
  ''' </summary>
  Private Function ValidateMELRETIXDetailLine_Acc(ByVal lineNum As Integer, ByVal doc As IPSFNetDataItem, ByVal detailLine As IPSFNetDataItem, _
                                          ByRef total As Decimal, ByRef docTotal As Decimal, ByRef errAdj As Decimal, _
                                         ByRef homeValueConverted As Boolean, ByVal ignoreTerms As Boolean, _
                                         ByVal netDiscountLines As ICollection(Of IPSFNetDataItem), ByRef totalVat As Decimal) _
                                      As MELRETIXBusinessObjectBase.StatusUpdateResult
    Dim retVal As MELRETIXBusinessObjectBase.StatusUpdateResult = StatusUpdateResult.OK

    ' HOLD and TEMPLATE destinations do not write to the books, so several failures below are
    ' tolerated rather than reported. These include a bad nominal or account, posting rights, the
    ' detail status, decimal places and payment terms.
    Dim doNotSaveToDatabase As Boolean = (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD _
                                      OrElse Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE)
    ' Outside accounts mode the line is always checked as if it would be saved.
    If ContextUtilities.Session.AppMode <> AppModes.APPMODE_ACC Then doNotSaveToDatabase = False

    Try
      ' Paired with EndUse in the Finally block, so every early Return below still closes the
      ' error scope.
      Errors.BeginUse()

      ' The original (saved) values are read here, not the edited ones, so a line counts as
      ' already posted by what the database held.
      Dim originalDocRef As Integer = CUtils.DataOriginalValueAsInt(detailLine, 29)
      Dim docRef As Integer = CUtils.DataOriginalValueAsInt(detailLine, 4)
      ' The line is VAT-chargeable only when field 51 is zero. docType below reads the same field
      ' as a DocumentTransactionType.
      Dim vatChargable As Boolean = CUtils.DataValueAsInt(detailLine, 51) = 0

      'Check deleted lines
      If detailLine.State = DataStates.PSFDS_FORDELETION Then
        ' A deleted line that was already given a reference is refused. A deleted line without one
        ' is skipped entirely, so it adds nothing to the totals.
        If originalDocRef <> 0 Then
          Errors.LogError(1477, lineNum, docRef)
          Return StatusUpdateResult.FatalError
        Else
          Return StatusUpdateResult.OK
        End If
      End If

      'Check changed document reference
      If detailLine.State <> DataStates.PSFDS_NEW AndAlso originalDocRef <> 0 Then
        ' Only the first changed field among home value, document value, nominal and account is
        ' reported. The check order decides which one that is.
        If detailLine.ValueHasChanged(23) Then
          Errors.LogError(1478, lineNum, docRef, "home value")
          Return StatusUpdateResult.RecoverableError
        ElseIf detailLine.ValueHasChanged(22) Then
          Errors.LogError(1478, lineNum, docRef, "doc value")
          Return StatusUpdateResult.RecoverableError
        ElseIf detailLine.ValueHasChanged(5) Then
          Errors.LogError(1478, lineNum, docRef, "nominal")
          Return StatusUpdateResult.RecoverableError
        ElseIf detailLine.ValueHasChanged(7) Then
          Errors.LogError(1478, lineNum, docRef, "account")
          Return StatusUpdateResult.RecoverableError
        End If
      End If

      'Check detail destination when posting from hold
      If detailLine.State = DataStates.PSFDS_NEW AndAlso Options.PostingFromHold Then
        ' When posting from hold, a new line's field 4 must be non-negative and must not already
        ' exist according to RefNoExists.
        Dim detailDestination As Integer = CUtils.DataValueAsInt(detailLine, 4)
        If detailDestination < 0 Then
          Errors.LogError(1479, lineNum)
          Return StatusUpdateResult.FatalError

        ElseIf RefNoExists(detailDestination, False) Then
          Errors.LogError(1480, lineNum, detailDestination)
          Return StatusUpdateResult.FatalError
        End If
      End If

      'Store lines values locally
      Dim homeValue As Decimal = CUtils.DataValueAsDecimal(detailLine, 23)
      Dim docValue As Decimal = CUtils.DataValueAsDecimal(detailLine, 22)
      Dim vat As Decimal = CUtils.DataValueAsDecimal(detailLine, 24)
      Dim userValue As Decimal = CUtils.DataValueAsDecimal(detailLine, 25)
      Dim userVat As Decimal = CUtils.DataValueAsDecimal(detailLine, 21)

      Dim docDate As Date = CUtils.DataValueAsDate(doc, 5)
      Dim docType As DocumentTransactionType = CType(CUtils.DataValueAsInt(detailLine, 51), DocumentTransactionType)

      ' Example: home value 100 with document value 0 becomes document value 100, so both totals
      ' and the currency conversion see the amount.
      If Options.ComputeCurrencies AndAlso homeValue <> 0 AndAlso docValue = 0 Then
        'If this line has been entered in home currency, set the document value to the same 
        docValue = homeValue
      End If

      Dim nominalCode As String = CUtils.DataValueAsStr(detailLine, 5)
      Dim accountCode As String = CUtils.DataValueAsStr(detailLine, 7)

      ' A saved line starts with modifiedNomAcct True, so it still gets payment terms below. A new
      ' line only gets True if ValidateNomAcct succeeds.
      Dim detailLineSavedAndCommited As Boolean = (detailLine.State <> DataStates.PSFDS_NEW)
      Dim modifiedNomAcct As Boolean = detailLineSavedAndCommited
      If Not detailLineSavedAndCommited OrElse detailLine.ValueHasChanged(5) OrElse detailLine.ValueHasChanged(7) Then
        'Need to validate nominal/account if nominal or account have changed or if line has been added
        If ValidateNomAcct(lineNum, nominalCode, accountCode, docDate) Then
          modifiedNomAcct = True
        ElseIf Not doNotSaveToDatabase Then
          Return StatusUpdateResult.RecoverableError
        End If

        ' Writes back whatever ValidateNomAcct resolved, such as a nominal taken from the account
        ' or a tax account.
        detailLine.ISV(5, nominalCode)
        detailLine.ISV(7, accountCode)

        ' The posting-rights check is skipped for HOLD and TEMPLATE. The error wording depends on
        ' whether an account is present.
        If Not doNotSaveToDatabase AndAlso Not UserCanPostToNominalAccount(nominalCode, accountCode) Then
          If Not String.IsNullOrWhiteSpace(accountCode) Then
            Errors.LogError(1482, lineNum, nominalCode, accountCode)
          Else
            Errors.LogError(1483, lineNum, nominalCode)
          End If
          Return StatusUpdateResult.FatalError
        End If
      End If

      ' In explicit cross-reference mode, a new or edited line with either cross-reference field
      ' filled must match a cached account. A miss is fatal, but the remaining checks still run.
      If Options.XRefMode = MELRETIXOpts_Documents.optXRefMode.Explicit Then
        'check ledger x-ref code and ledger x-ref account
        If detailLine.State = DataStates.PSFDS_NEW OrElse detailLine.ValueHasChanged(47) _
        OrElse detailLine.ValueHasChanged(46) Then
          Dim xRef As String = CUtils.DataValueAsStr(detailLine, 47)
          Dim xRefAcct As String = CUtils.DataValueAsStr(detailLine, 46)
          If Not String.IsNullOrWhiteSpace(xRef) OrElse Not String.IsNullOrWhiteSpace(xRefAcct) Then
            If GetCachedAccount(xRef, xRefAcct) Is Nothing Then
              Errors.LogError(1498, lineNum, xRef, xRefAcct)
              SetUpdateResult(retVal, StatusUpdateResult.FatalError)
            End If
          End If
        End If
      End If

      'Check detail status
      Dim detailStatus As String = CUtils.DataValueAsStr(detailLine, 14)
      ' An invalid status is reported only when the line would be saved. The status is written
      ' back in either case.
      If Not ValidateDetailStatus(detailStatus, nominalCode, accountCode) Then
        If Not doNotSaveToDatabase Then
          Errors.LogError(1447, lineNum, detailStatus)
          SetUpdateResult(retVal, StatusUpdateResult.FatalError)
        End If
      End If

      detailLine.ISV(14, detailStatus)

      Using nominals As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base
        ' When the nominal does not require a user value and the option does not force one, the
        ' user value is cleared, so its decimal check below sees 0.
        If Not Options.ForceUserValues AndAlso nominals.IsUserValueRequired(nominalCode) = IsRequiredStates.NotRequired Then
          userValue = 0D
        End If

        'Check decimal places
        Dim docCCY As String = CUtils.DataValueAsStr(doc, 17)
        ' "USER" and "HOME" are passed as currency codes to CheckCurrencyDp for the user and home
        ' values. The document value is checked against the document's own currency.
        If Not Options.RelaxValidation AndAlso Not doNotSaveToDatabase AndAlso Not CheckCurrencyDp(docValue, docCCY) Then
          Errors.LogError(1448, lineNum, docValue)
          SetUpdateResult(retVal, StatusUpdateResult.RecoverableError)
        End If
        If Not Options.RelaxValidation AndAlso Not doNotSaveToDatabase AndAlso Not CheckCurrencyDp(userValue, "USER") Then
          Errors.LogError(1448, lineNum, userValue)
          SetUpdateResult(retVal, StatusUpdateResult.RecoverableError)
        End If

        ' When currency computation is on, all four amounts go to ComputeCurrenciesForPosting with
        ' the nominal and account currencies. Otherwise only decimal places are checked.
        If Options.ComputeCurrencies Then
          Dim nomCCY As String = nominals.CurrencyCode(nominalCode)
          Dim accCCY As String = String.Empty
          If Not String.IsNullOrWhiteSpace(accountCode) Then accCCY = nominals.CurrencyCode(nominalCode, accountCode)

          ComputeCurrenciesForPosting(docDate, docCCY, nomCCY, accCCY, homeValue, docValue, vat, userVat, errAdj, homeValueConverted, False)
        Else
          'Check decimal places
          If Not Options.RelaxValidation AndAlso Not doNotSaveToDatabase AndAlso Not CheckCurrencyDp(homeValue, "HOME") Then
            Errors.LogError(1450, lineNum, homeValue)
            SetUpdateResult(retVal, StatusUpdateResult.RecoverableError)
          End If

          If Not Options.RelaxValidation AndAlso Not doNotSaveToDatabase Then
            'Only check the vat values if tax computations are not triggered
            'Do only if the decimal place can be determined (NC, NA or AC)
            Dim vatCCY As String = nominals.CurrencyCode(nominalCode)
            ' A nominal without a currency code leaves no precision to check against, so the VAT
            ' is cleared. The user VAT is treated the same way against the account's currency.
            If String.IsNullOrWhiteSpace(vatCCY) Then
              vat = 0D
            ElseIf Not MELRETIXBusinessObjectBase.CheckCurrencyDp(vat, vatCCY) Then
              Errors.LogError(1451, lineNum, vat)
              SetUpdateResult(retVal, StatusUpdateResult.RecoverableError)
            End If
            If Not String.IsNullOrWhiteSpace(accountCode) Then
              vatCCY = nominals.CurrencyCode(nominalCode, accountCode)
              If String.IsNullOrWhiteSpace(vatCCY) Then
                userVat = 0D
              ElseIf Not MELRETIXBusinessObjectBase.CheckCurrencyDp(userVat, vatCCY) Then
                Errors.LogError(1452, lineNum, userVat)
                SetUpdateResult(retVal, StatusUpdateResult.RecoverableError)
              End If
            End If
          End If
        End If

        'Add values to totals
        total += homeValue
        docTotal += docValue

        'Add tax codes to total VAT
        If vatChargable AndAlso nominals.IsTaxNominal(nominalCode) Then
          If docValue <> 0D Then
            totalVat += docValue
          Else
            totalVat += homeValue
          End If
        End If
      End Using

      'Update line to avoid DB errors
      detailLine.ISV(5, nominalCode)
      ' All adjusted amounts are written back together so the stored line matches the values that
      ' were checked and totalled.
      detailLine.ISV(23, homeValue)
      detailLine.ISV(22, docValue)
      detailLine.ISV(24, vat)
      detailLine.ISV(21, userVat)
      detailLine.ISV(25, userValue)
      detailLine.ISV(14, detailStatus)

      ' Payment terms are computed only for lines that will be saved, that are VAT-chargeable, and
      ' whose nominal and account passed or were already saved.
      If Not doNotSaveToDatabase Then
        If vatChargable Then
          If modifiedNomAcct AndAlso Not ComputePaymentTerms(doc, detailLine, nominalCode, accountCode, ignoreTerms, netDiscountLines) Then
            Errors.LogError(1453, lineNum) : retVal = StatusUpdateResult.FatalError
          End If
        End If

      End If
      '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
      '           Calculate Analysis and Userfield Values
      SetUpdateResult(retVal, ValidateData_DetailUserFieldValues(lineNum, nominalCode, detailLine.AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE),
                                                               (docType = DocumentTransactionType.Budget)))
      '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

    Finally
      Errors.EndUse()
    End Try

    Return retVal

  End Function

  ''' <summary>
  ''' Checks a line's userfield values against the global userfield set and then the nominal's own
  ''' set. It counts how many live values those sets account for and enforces the budget rules.
  ''' Outside accounts mode it validates only against the global set.
  ''' </summary>
  Private Function ValidateData_DetailUserFieldValues(ByVal lineNum As Integer, ByVal nominalCode As String _
                                                    , ByVal userfieldValuesList As IPSFNetDataList _
                                                    , ByVal isBudgetLine As Boolean) As MELRETIXBusinessObjectBase.StatusUpdateResult

    Dim retVal As MELRETIXBusinessObjectBase.StatusUpdateResult = StatusUpdateResult.OK

    Dim doNotSaveToDatabase As Boolean = (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD _
                                      OrElse Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE)
    If ContextUtilities.Session.AppMode <> AppModes.APPMODE_ACC Then
      doNotSaveToDatabase = False
      'clear nominal code so that all userfields in global are validated
      nominalCode = String.Empty
    End If


    ' Missing mandatory values are ignored for HOLD, TEMPLATE and any destination other than
    ' BOOKS, such as REGISTER.
    Dim ignoreMissing As Boolean = doNotSaveToDatabase OrElse Options.PostingDestination <> MELRETIXOpts_Documents.optPostingDestination.BOOKS
    Dim userfieldValuesCount As Integer = 0
    Dim ufCountCheck As Integer = 0

    Dim accounts As IPSFBO_Accounts_Base = Nothing
    Try
      Errors.BeginUse()

      ' Integer.MinValue marks "no nominal set", either when there is no nominal or when the
      ' cached nominal has no set id, so the second pass is skipped.
      Dim nominalUserfieldSetId As Integer = Integer.MinValue
      If Not String.IsNullOrWhiteSpace(nominalCode) Then
        Dim nominalNode As XmlElement = GetCachedNominal(nominalCode)
        If nominalNode IsNot Nothing Then nominalUserfieldSetId = CUtils.StrAsInt(nominalNode.GetAttribute(AttributeUserfieldSetId), Integer.MinValue)
      End If
      Dim hasBudgetFields As Boolean = False

      ' Pass 1 uses the global set for the app mode. Pass 2 uses the nominal's set, so an entry
      ' present in both is checked and counted twice.
      For cnt As Integer = 1 To 2
        Dim setNode As XmlElement = Nothing
        If cnt = 1 Then
          setNode = GetCachedUserfieldSet(GetGlobalUserfieldSetId(String.Empty, ContextUtilities.Session.AppMode))
        ElseIf nominalUserfieldSetId <> Integer.MinValue Then
          setNode = GetCachedUserfieldSet(nominalUserfieldSetId)
        End If
        If setNode IsNot Nothing Then
          For Each entryNode As XmlElement In setNode.SelectNodes(NodeUserfieldSetEntry)
            Dim userfieldId As Integer = CUtils.StrAsInt(entryNode.GetAttribute(AttributeUserfieldId))
            Dim description As String = entryNode.GetAttribute("d")
            Dim dataType As UFTypes = CType(CUtils.StrAsInt(entryNode.GetAttribute("h")), UFTypes)
            Dim keyList As String = entryNode.GetAttribute(AttributeKeyList)
            Dim formatLen As Integer = CUtils.StrAsInt(entryNode.GetAttribute("y"))
            Dim ufMandatory As Boolean = CUtils.StrAsBoolean(entryNode.GetAttribute(AttributeMandatory))

            'Find input value
            Dim userfieldValuesItem As IPSFNetDataItem = userfieldValuesList.FindItem(2, userfieldId)
            Dim value As String = String.Empty

            'If we have input in this analysis field, check it
            If userfieldValuesItem IsNot Nothing Then
              ' Counts set entries that have a matching value. This is compared later with the
              ' number of live items in the list.
              userfieldValuesCount += 1
              value = CUtils.DataValueAsStr(userfieldValuesItem, 3)
            End If

            'Set Userfield flags
            If String.Compare(description, "MELRETIX_BUDGET", StringComparison.OrdinalIgnoreCase) = 0 Then
              hasBudgetFields = True
              'Set as mandatory to prevent posting partial budget lines
              If isBudgetLine Then ufMandatory = True
            End If

            If String.IsNullOrWhiteSpace(value) Then
              If ufMandatory AndAlso Not ignoreMissing Then
                ' ForceToRegister changes the shared posting destination to REGISTER and stops
                ' further missing values from being checked. Because REGISTER is not BOOKS, later
                ' calls also ignore missing values.
                Select Case Options.MissingMandatoryUserfield
                  Case MELRETIXOpts_Documents.optMissingMandatoryUserfield.ForceToRegister
                    Trace.WriteLine("Forcing document to register because of missing userfield values", TraceCategory)
                    Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.REGISTER : ignoreMissing = True
                  Case MELRETIXOpts_Documents.optMissingMandatoryUserfield.RaiseError
                    Errors.LogError(1078, description, lineNum)
                    SetUpdateResult(retVal, StatusUpdateResult.RecoverableError)
                End Select
              End If
            Else 'Check value against userfield setup
              ' The value is validated and then written back, since ValidateAnalysisFieldValue may
              ' normalise it.
              SetUpdateResult(retVal, ValidateAnalysisFieldValue(value, description, dataType, keyList, formatLen, lineNum _
                              , doNotSaveToDatabase))
              userfieldValuesItem.ISV(3, value)
            End If
          Next
        End If
      Next

      'Retrieving number of user field values from list
      For Each userfieldValuesItem As IPSFNetDataItem In userfieldValuesList
        ' Only OK and NEW items count, so items in other states, such as those marked for
        ' deletion, are excluded from the comparison.
        If (userfieldValuesItem.State = DataStates.PSFDS_OK OrElse userfieldValuesItem.State = DataStates.PSFDS_NEW) Then
          ufCountCheck += 1
        End If
      Next
      ' Example: three live items but only two matched by set entries gives 2 against 3. That is
      ' fatal when the line would be saved and only a warning for HOLD or TEMPLATE.
      If userfieldValuesCount <> ufCountCheck Then
        'may be due to duplicated userfield
        If Not doNotSaveToDatabase Then
          If Not String.IsNullOrWhiteSpace(nominalCode) Then
            Errors.LogError(1076, lineNum, nominalCode)
          Else
            Errors.LogError(1084, lineNum)
          End If
          retVal = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
        Else
          Errors.LogWarning(1076, lineNum, nominalCode)
        End If
      End If

      ' A budget line needs at least one MELRETIX_BUDGET field in its sets. Otherwise it is fatal
      ' when saving and a warning for HOLD or TEMPLATE.
      If Not hasBudgetFields AndAlso isBudgetLine Then
        If Not doNotSaveToDatabase Then
          Errors.LogError(1083, lineNum, "MELRETIX_BUDGET") : retVal = StatusUpdateResult.FatalError : GoTo Exit_Function
        Else : Errors.LogWarning(1083, lineNum, "MELRETIX_BUDGET")
        End If
      End If
    Finally
      Errors.EndUse()
      If accounts IsNot Nothing Then accounts.Dispose()
    End Try
Exit_Function:
    Return retVal
  End Function

  ''' <summary>
  ''' Every path here returns True, so a line never fails on payment terms once it gets here.
  ''' Outside accounts mode, with ignoreTerms, or with no nominal or account, nothing is written to
  ''' the line.
  ''' </summary>
  Private Function ComputePaymentTerms(ByVal doc As IPSFNetDataItem, ByVal detailLine As IPSFNetDataItem, _
                                       ByVal nominalCode As String, ByVal accountCode As String, _
                                       ByVal ignoreTerms As Boolean, _
                                       ByVal netDiscountLines As ICollection(Of IPSFNetDataItem)) As Boolean
    ' Sets the line's due date and settlement discount from the account's payment terms for the
    ' active company. Of all those terms, the one giving the earliest date wins.
    If ContextUtilities.Session.AppMode <> AppModes.APPMODE_ACC Then Return True

    'Cannot check payment terms.. so get out
    If ignoreTerms OrElse String.IsNullOrWhiteSpace(accountCode) OrElse String.IsNullOrWhiteSpace(nominalCode) Then Return True

    Dim ledgerCode As String = GetCachedNominal(nominalCode).GetAttribute("e")

    Dim paymentTermList As XmlNodeList = GetCachedAccount(ledgerCode, accountCode).SelectNodes(String.Format("{0}[@{1}={2}]", NodeTerm, "c", CUtils.XmlMatchValue(ContextUtilities.Session.ActiveCompany)))
    If paymentTermList.Count = 0 Then Return True

    Dim earliest As Date = Date.MaxValue
    Dim decimalRate As Decimal = 0D, netDiscount As Decimal = 0D
    Dim discountType As String = "G", xmlLedger As XmlElement
    Dim fromTransDate As Boolean


    'Switch POSTED Date and Transaction Date if Posting register and set for payment terms to be calculated from Posted Date
    xmlLedger = GetCachedLedger(ledgerCode)
    ' When bit 1 of the ledger flags is set, term dates are counted from the current time.
    ' Otherwise they start from the document date, the same doc field 5 used as docDate during
    ' validation.
    fromTransDate = (CUtils.StrAsInt(xmlLedger.GetAttribute(AttributeFlags)) And 1) <> 0

    ' A line that already has a date in field 10 is left untouched, so terms are applied only
    ' once.
    If CUtils.DataValueAsDate(detailLine, 10, False) = Date.MinValue Then
      Dim amount As Decimal = CUtils.DataValueAsDecimal(detailLine, 22)
      ' The discount base falls back to the home value when the document value is zero.
      If amount = 0 Then amount = CUtils.DataValueAsDecimal(detailLine, 23)

      For Each paymentTerm As XmlElement In paymentTermList
        Dim term As String = paymentTerm.GetAttribute(AttributeTerms)
        Dim days As Integer = CUtils.StrAsInt(paymentTerm.GetAttribute(AttributeTermDays))
        Dim months As Integer = CUtils.StrAsInt(paymentTerm.GetAttribute(AttributeTermMonths))
        Dim type As String = paymentTerm.GetAttribute(AttributeTermType)

        Dim newDate As Date = CType(IIf(fromTransDate, Date.Now, CUtils.DataValueAsDate(doc, 5)), Date)

        Select Case term
          ' Example: day 15 plus one month gives day 15 of the next month. With days = 28,
          ' AddDays(28 - 15) lands on day 28. A days value outside the month's range keeps the day
          ' reached by AddMonths.
          Case "O" 'By date in Next month(s)
            newDate = newDate.AddMonths(months)
            'Guard against moving down too much. 
            If days <> newDate.Day AndAlso _
               days >= 1 AndAlso _
               days <= Date.DaysInMonth(newDate.Year, newDate.Month) Then
              newDate = newDate.AddDays(days - newDate.Day)
            End If

          Case "D" 'Day Term 
            newDate = newDate.AddDays(days)

          Case "M" 'Month(s) 
            newDate = newDate.AddMonths(months)

          ' Example: day 10 in a 30-day month moves forward by 20 to day 30, so this term always
          ' ends on a month's last day.
          Case Else 'A Specific day in a month (e.g 30 days)
            newDate = newDate.AddMonths(months)
            ' Don't let the day move down a month
            Dim lastDayofMonth = Date.DaysInMonth(newDate.Year, newDate.Month)
            If newDate.Day <> lastDayofMonth Then
              ' d-m could be 30-2 - move the day forward by the difference
              newDate = newDate.AddDays(lastDayofMonth - newDate.Day)
            End If
        End Select

        ' Store the earliest date
        If Date.Compare(newDate, earliest) < 0 Then
          earliest = CUtils.DateOnly(newDate, True)
          decimalRate = CUtils.StrAsDec(paymentTerm.GetAttribute(AttributeTermRate), 0D) / 100
          discountType = type
        End If
      Next

      ' Type "G" stores a rounded amount. Example: amount 200 at rate 2.5 gives 0.025 × 200 = 5,
      ' rounded in the document's currency. Other types store the rate and hand the line back
      ' through netDiscountLines.
      If discountType = "G" Then
        Using currencies As IPSFBO_Currencies_Base = New PSFBO_Currencies_Base
          netDiscount = currencies.RoundToCurrency(amount * decimalRate, CUtils.DataValueAsStr(doc, 17))
          detailLine.ISV(31, netDiscount)
        End Using
      Else 'store the percentage in the detail line - will be calculated during import
        detailLine.ISV(31, decimalRate)

        'Add line
        netDiscountLines.Add(detailLine)
      End If

      detailLine.ISV(10, earliest)
    End If

    Return True
  End Function

  ''' <summary>
  ''' Resolves and authorises a nominal and account for posting on docDate. It may fill nominal from
  ''' the account, and account from the nominal's tax account, through its ByRef parameters. It
  ''' returns False after logging the first problem it finds.
  ''' </summary>
  Private Function ValidateNomAcct(ByVal lineNum As Integer _
                                    , ByRef nominal As String _
                                    , ByRef account As String _
                                    , ByVal docDate As Date) As Boolean

    Try
      Errors.BeginUse()
      Using nominals As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base
        ' A blank nominal with an account is taken from that account's nominal before the blank
        ' check.
        If String.IsNullOrWhiteSpace(nominal) AndAlso Not String.IsNullOrWhiteSpace(account) Then nominal = nominals.AccountNominal(account)

        If String.IsNullOrWhiteSpace(nominal) Then
          ' Outside accounts mode a missing nominal is accepted, and the account is cleared to
          ' match.
          If ContextUtilities.Session.AppMode <> AppModes.APPMODE_ACC Then
            account = String.Empty
            Return True
          Else
            Errors.LogError(1435, lineNum) : Return False
          End If
        End If

        'Check that the account access allows posting
        Dim isTaxNominal As Boolean = False
        Dim ignoreTaxDates As Boolean = Options.IgnoreTaxDates
        ' Under relaxed validation, the tax-nominal lookup runs only when the account is blank,
        ' because it is needed there to choose a tax account.
        If Not Options.RelaxValidation OrElse String.IsNullOrWhiteSpace(account) Then isTaxNominal = nominals.IsTaxNominal(nominal)
        ' A tax nominal with no account takes the tax account for the document date. Its tax-date
        ' check is then skipped through ignoreTaxDates.
        If isTaxNominal AndAlso String.IsNullOrWhiteSpace(account) Then
          Dim tranDesc As String = String.Empty
          Using accounts As IPSFBO_Accounts_Base = New PSFBO_Accounts_Base
            account = accounts.TaxAccountCode(nominal, docDate, tranDesc)
          End Using
          ignoreTaxDates = True
        End If

        ' Each access failure logs an error naming the nominal, ledger or account at fault and
        ' returns False. Any other status passes to the tax-date check.
        Select Case nominals.CheckNominalAccountAccess(MELRETIXBusinessObjectBase.SecurityCheckType.Post, _
                                                       nominal, _
                                                       account, _
                                                       Options.IgnoreInputAllowed)
          Case NominalAccountAccessStatus.InvalidNominal : Errors.LogError(1490, lineNum, CUtils.BlankAs(nominal, "<None>"), "nominal") : Return False
          Case NominalAccountAccessStatus.InvalidAccount : Errors.LogError(1490, lineNum, CUtils.BlankAs(account, "<None>"), "account (for nominal " & CUtils.BlankAs(nominal, "<None>") & ")") : Return False
          Case NominalAccountAccessStatus.NoInputAllowedToNominal : Errors.LogError(1491, lineNum, CUtils.BlankAs(nominal, "<None>"), "nominal") : Return False
          Case NominalAccountAccessStatus.AccessLevelTooLowForNominal : Errors.LogError(1492, lineNum, CUtils.BlankAs(nominal, "<None>"), "nominal") : Return False
          Case NominalAccountAccessStatus.NominalAccessBlocked : Errors.LogError(1493, lineNum, CUtils.BlankAs(nominal, "<None>"), "nominal") : Return False
          Case NominalAccountAccessStatus.NoInputAllowedToLedger : Errors.LogError(1491, lineNum, CUtils.BlankAs(nominal, "<None>"), "ledger of nominal") : Return False
          Case NominalAccountAccessStatus.AccessLevelTooLowForLedger : Errors.LogError(1492, lineNum, CUtils.BlankAs(nominal, "<None>"), "ledger of nominal") : Return False
          Case NominalAccountAccessStatus.LedgerAccessBlocked : Errors.LogError(1493, lineNum, CUtils.BlankAs(nominal, "<None>"), "ledger of nominal") : Return False
          Case NominalAccountAccessStatus.NoInputAllowedToAccount : Errors.LogError(1491, lineNum, CUtils.BlankAs(account, "<None>"), "account (for nominal " & CUtils.BlankAs(nominal, "<None>") & ")") : Return False
          Case NominalAccountAccessStatus.AccessLevelTooLowForAccount : Errors.LogError(1492, lineNum, CUtils.BlankAs(account, "<None>"), "account (for nominal " & CUtils.BlankAs(nominal, "<None>") & ")") : Return False
          Case NominalAccountAccessStatus.AccountAccessBlocked : Errors.LogError(1493, lineNum, CUtils.BlankAs(account, "<None>"), "account (for nominal " & CUtils.BlankAs(nominal, "<None>") & ")") : Return False
          Case Else
        End Select

        'Check tax date
        If Not Options.RelaxValidation Then
          ' A tax nominal posted with a user-supplied account must pass CheckTaxDate for the
          ' document date, unless validation is relaxed or the IgnoreTaxDates option is set.
          If isTaxNominal AndAlso Not ignoreTaxDates Then
            If Not nominals.CheckTaxDate(nominal, account, docDate) Then
              Errors.LogError(1457, lineNum, nominal, account, docDate) : Return False
            End If
          End If
        End If
      End Using
    Finally
      Errors.EndUse()
    End Try

    Return True

  End Function

#End Region 'Privates - Private Validation Routines

End Class
