' Provides currency and currency-rate services: it validates edited currency and rate lists and
' items, answers whether a currency or rate already exists, finds the rate in effect on a date,
' and converts or rounds amounts. The public ValidateData overloads send lists to
' ValidateData_CurrencyList or ValidateData_CurrencyRateList, and items to ValidateData_Currency
' or ValidateData_CurrencyRate. The list validators first reject duplicates inside the list and
' then call back into ValidateData for each item. Validating a currency also validates its
' associated rate list through the same path, so the calls nest. Each step brackets its work with
' Errors.BeginUse and Errors.EndUse, so logged errors are collected across the nested calls.
Option Explicit On
Option Strict On

Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

Imports MELRETIXInterfaces.MELRETIXCollection
Imports MELRETIXInterfaces.MELRETIXDataObjects
Imports MELRETIXInterfaces.MELRETIXFinancialObjects
Imports MELRETIXInterfaces.MELRETIXGeneralObjects
Imports MELRETIXInterfaces.MELRETIXObjects
Imports MELRETIXInterfaces.MELRETIXSystemObjects

Imports MELRETIXNetEnums
Imports MELRETIXNetEnumsAdditonal
Imports MELRETIXNetSystem

''' <summary>
''' Runs without COM+ transaction support. The public methods either carry AutoComplete or call
''' CompleteTransaction(True) in a Finally block, so the context is completed whether the call
''' returns or throws.
''' </summary>
<MELRETIXContext()>
<Transaction(TransactionOption.NotSupported)>
<ComVisible(False)>
Public Class PSFBO_Currencies_Base
  Inherits MELRETIXBusinessObjectBase
  Implements IPSFBO_Currencies_Base

#Region "Internal Functions"

  ''' <summary>
  ''' The class declares no fields of its own, so there is nothing extra to release here.
  ''' </summary>
  Protected Overrides Sub Cleanup()
  End Sub

  ''' <summary>
  ''' Reports PossiblyInUse when a rate row already exists for exactly this currency and start date,
  ''' and DoesNotExist otherwise. Selecting the constant 1 with a limit of one row only tests that a
  ''' row exists. Two rates for the same currency are allowed as long as their start dates differ.
  ''' </summary>
  Protected Shared Function CheckCurrencyRate(ByVal currencyCode As String, ByVal effectiveStartDate As Date) As IsInUse
    Using FNSqlHelper = New MelretixSqlHelper(Session.ActiveDatabase)
      FNSqlHelper.AddStatement()
      FNSqlHelper.NoTableLocks = True
      FNSqlHelper.SetLimit(1)
      FNSqlHelper.AddTable("[D_CURRENCY]")
      FNSqlHelper.AddField("1")
      FNSqlHelper.AddStatementPredicate(String.Format("[CURRENCY]={0} AND [STARTDATE]={1}", FNSqlHelper.AddParameter(currencyCode), FNSqlHelper.AddParameter(effectiveStartDate)))
      ' Only a returned value of 1 means a row was found. Any other result falls through to
      ' DoesNotExist after the helper is disposed.
      If QueryDataItemInteger(FNSqlHelper) = 1 Then Return IsInUse.PossiblyInUse
    End Using
    Return IsInUse.DoesNotExist
  End Function

  ''' <summary>
  ''' Pass one looks for repeated currency codes within the list. Pass two, which runs only if pass
  ''' one found none, validates each item.
  ''' </summary>
  Protected Function ValidateData_CurrencyList(ByVal currencyDataList As IPSFNetDataList) As StatusUpdateResult
    Dim rValue = StatusUpdateResult.OK
    Try
      Errors.BeginUse()
      'Set up some mandatory checks:
      'Duplicate objects
      For i = 0 To currencyDataList.Count - 1
        ' Only new items can add a duplicate. Existing items are already stored, so an edited
        ' existing item is never the left side of a comparison.
        If currencyDataList.ItemState(i) = DataStates.PSFDS_NEW Then
          ' Field 1 holds the currency code, which is the key compared across the list.
          Dim current = CUtils.DataValueAsStr(currencyDataList.Item(i), 1)
          For j = 0 To currencyDataList.Count - 1
            ' Items marked for deletion are ignored, so replacing a deleted currency with a new
            ' one of the same code in the same list is not reported.
            If i <> j AndAlso currencyDataList.ItemState(j) <> DataStates.PSFDS_FORDELETION Then
              ' Skipping earlier new items means each pair of new duplicates is reported once. For
              ' new items at 0 and 1 with code "abc" and "ABC", i=0 finds j=1 and logs the error,
              ' and i=1 skips j=0.
              If Not (j < i AndAlso currencyDataList.ItemState(j) = DataStates.PSFDS_NEW) Then
                ' The comparison ignores case, so "eur" and "EUR" count as the same code.
                If String.Compare(current, CUtils.DataValueAsStr(currencyDataList.Item(j), 1), StringComparison.OrdinalIgnoreCase) = 0 Then
                  Errors.LogError(2210, current)
                  SetUpdateResult(rValue, StatusUpdateResult.FatalError)
                  ' Leaves only the inner loop, so each new item logs at most one duplicate, and
                  ' the outer loop goes on to check the remaining items.
                  Exit For
                End If
              End If
            End If
          Next
        End If
      Next
      'Validate contained data items
      If rValue = StatusUpdateResult.OK Then
        For i = 0 To currencyDataList.Count - 1
          ' Each item goes back through the public ValidateData, so items already marked Validated
          ' are skipped and each result is merged into rValue.
          SetUpdateResult(rValue, ValidateData(currencyDataList.Item(i)))
        Next
      End If
    Catch ex As MelretixDataAccessLayerException
      CUtils.TraceException(ex)
      Errors.LogException(ex)
      rValue = StatusUpdateResult.FatalError
    Catch ex As Exception
      CUtils.TraceException(ex)
      Errors.LogException(ex, 1037)
      rValue = StatusUpdateResult.FatalError
    Finally
      Errors.EndUse()
    End Try
    Return rValue
  End Function

  ''' <summary>
  ''' Works like ValidateData_CurrencyList, but the duplicate key is the start date in field 2
  ''' instead of the code, since every rate in the list belongs to one currency.
  ''' </summary>
  Protected Function ValidateData_CurrencyRateList(ByVal currencyRateDataList As IPSFNetDataList) As StatusUpdateResult
    Dim rValue = StatusUpdateResult.OK
    Try
      Errors.BeginUse()
      'We use the currency code as the unique key for all currency rate items retrieved but the code can only be set during 
      'insert as such it needs to be retrieved outside the loop for currency rate items
      Dim currency = String.Empty
      'Set up some mandatory checks:
      'Duplicate objects
      For i = 0 To currencyRateDataList.Count - 1
        ' The first non-empty code found in the list is kept and used only for the error message,
        ' not for the comparison.
        If String.IsNullOrEmpty(currency) Then currency = CUtils.DataValueAsStr(currencyRateDataList.Item(i), 1)
        If currencyRateDataList.ItemState(i) = DataStates.PSFDS_NEW Then
          Dim current = CUtils.DataValueAsDate(currencyRateDataList.Item(i), 2)
          For j = 0 To currencyRateDataList.Count - 1
            If i <> j AndAlso currencyRateDataList.ItemState(j) <> DataStates.PSFDS_FORDELETION Then
              If Not (j < i AndAlso currencyRateDataList.ItemState(j) = DataStates.PSFDS_NEW) Then
                ' Dates must be exactly equal. Two rates starting on the same date clash even if
                ' their values differ.
                If current = CUtils.DataValueAsDate(currencyRateDataList.Item(j), 2) Then
                  Errors.LogError(2211, currency, current)
                  SetUpdateResult(rValue, StatusUpdateResult.FatalError)
                  Exit For
                End If
              End If
            End If
          Next
        End If
      Next
      'Validate contained data items
      If rValue = StatusUpdateResult.OK Then
        For i = 0 To currencyRateDataList.Count - 1
          SetUpdateResult(rValue, ValidateData(currencyRateDataList.Item(i)))
        Next
      End If
    Catch ex As MelretixDataAccessLayerException
      CUtils.TraceException(ex)
      Errors.LogException(ex)
      rValue = StatusUpdateResult.FatalError
    Catch ex As Exception
      CUtils.TraceException(ex)
      Errors.LogException(ex, 1037)
      rValue = StatusUpdateResult.FatalError
    Finally
      Errors.EndUse()
    End Try
    Return rValue
  End Function

  ''' <summary>
  ''' Validates one currency item and then its rates. Bad decimal-place settings are silently reset
  ''' to defaults, while a bad code, a missing name or an out-of-range access level are logged as
  ''' errors.
  ''' </summary>
  Protected Function ValidateData_Currency(ByVal currencyDataItem As IPSFNetDataItem) As StatusUpdateResult
    Dim rValue = StatusUpdateResult.OK
    Try
      Errors.BeginUse()
      ' Items that are missing or marked for deletion pass with OK, because nothing about them
      ' will be written.
      If currencyDataItem IsNot Nothing AndAlso currencyDataItem.State <> DataStates.PSFDS_FORDELETION Then
        Dim currency = CUtils.DataValueAsStr(currencyDataItem, 1)
        'Set up some mandatory checks:
        'CURRENCY code specified in a valid format (only for new data items!)
        If currencyDataItem.State = DataStates.PSFDS_NEW AndAlso Not IsCodeValidPattern(currency, PatternCheckCode.Currencies) Then
          Errors.LogError(1066, currency, "currency code")
          SetUpdateResult(rValue, StatusUpdateResult.FatalError)
        End If
        'NAME not empty
        If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(currencyDataItem, 2)) Then
          Errors.LogError(2203)
          SetUpdateResult(rValue, StatusUpdateResult.RecoverableError)
        End If
        'Check ACCESSLEVEL
        Dim accesslevel = CUtils.DataValueAsInt(currencyDataItem, 3)
        ' The access level must lie between 0 and the session group's own level, which keeps a
        ' user from setting a level higher than their own.
        If accesslevel < 0 OrElse accesslevel > Session.GroupAccessLevel Then
          Errors.LogError(1038, accesslevel, Session.GroupAccessLevel)
          SetUpdateResult(rValue, StatusUpdateResult.RecoverableError)
        End If
        'Validate REPORTINGDP
        Dim reportingdp = CUtils.DataValueAsInt(currencyDataItem, 5, 2)
        If reportingdp < 0 OrElse reportingdp > 6 Then
          currencyDataItem.SetValue(5, 2)
        End If
        'Validate CURRENCYDP
        Dim currencydp = CUtils.DataValueAsInt(currencyDataItem, 6, 4)
        If currencydp < 0 OrElse currencydp > 6 Then
          currencyDataItem.SetValue(6, 4)
        End If
        'Perform further checks if all mandatory checks are successful before:
        If rValue = StatusUpdateResult.OK AndAlso currencyDataItem.State = DataStates.PSFDS_NEW AndAlso CheckCurrency(currency) <> IsInUse.DoesNotExist Then
          'Validate that we are not trying to add a currency that already exists
          'if we are trying to create a new CurrencyCode/ISOCode
          Errors.LogError(2208, currency)
          SetUpdateResult(rValue, StatusUpdateResult.FatalError)
        End If
        'Validate CurrencyRateList
        If Not String.IsNullOrWhiteSpace(currency) Then
          Dim currencyRateDataList = currencyDataItem.AssocList(DataTypes.PSFDT_CURRENCYRATE)
          For Each currencyRate As IPSFNetDataItem In currencyRateDataList
            ' The currency code is written into each associated rate before validation. A rate
            ' added under a new currency may not have the code yet, and ValidateData_CurrencyRate
            ' would reject a blank code.
            currencyRate.SetValue(1, currency)
          Next
          ' Goes through the public list overload, so empty rate lists pass and duplicate start
          ' dates are caught before each rate is checked.
          SetUpdateResult(rValue, ValidateData(currencyRateDataList))
        End If
      End If
    Catch ex As MelretixDataAccessLayerException
      CUtils.TraceException(ex)
      Errors.LogException(ex)
      rValue = StatusUpdateResult.FatalError
    Catch ex As Exception
      CUtils.TraceException(ex)
      Errors.LogException(ex, 1037)
      rValue = StatusUpdateResult.FatalError
    Finally
      Errors.EndUse()
    End Try
    Return rValue
  End Function

  ''' <summary>
  ''' Checks a single rate: code present, start date set, value above zero. It clamps the decimal
  ''' places and, for new rates, looks for a stored rate with the same start date.
  ''' </summary>
  Protected Function ValidateData_CurrencyRate(ByVal currencyRateDataItem As IPSFNetDataItem) As StatusUpdateResult
    Dim rValue = StatusUpdateResult.OK
    Try
      Errors.BeginUse()
      If currencyRateDataItem IsNot Nothing AndAlso currencyRateDataItem.State <> DataStates.PSFDS_FORDELETION Then
        'Set up some mandatory checks:
        'CURRENCY code specified
        If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(currencyRateDataItem, 1)) Then
          Errors.LogError(2204)
          SetUpdateResult(rValue, StatusUpdateResult.FatalError)
        End If
        'STARTDATE is mandatory
        Dim startdate = CUtils.DataValueAsDate(currencyRateDataItem, 2, False)
        ' A date left unset compares equal to Nothing, the default Date value, so this catches a
        ' missing start date.
        If startdate = Nothing Then
          Errors.LogError(2205)
          SetUpdateResult(rValue, StatusUpdateResult.RecoverableError)
        End If
        'VALUE is mandatory and must be greater than zero
        If CUtils.DataValueAsDecimal(currencyRateDataItem, 3) <= 0 Then
          Errors.LogError(2206)
          SetUpdateResult(rValue, StatusUpdateResult.RecoverableError)
        End If
        'Validate DP
        Dim dp = CUtils.DataValueAsInt(currencyRateDataItem, 4, 4)
        ' Field 4 falls back to 4 when it lies outside 0 to 6, in the same way as the currency
        ' decimal-place fields.
        If dp < 0 OrElse dp > 6 Then
          currencyRateDataItem.SetValue(4, 4)
        End If
        'Perform further checks if all mandatory checks are successful before:
        If rValue = StatusUpdateResult.OK AndAlso currencyRateDataItem.State = DataStates.PSFDS_NEW Then
          ' The code is read again here because the earlier check only tested it for blanks.
          ' ValidateData_Currency has already copied it in when the rate came with its currency.
          Dim currency = CUtils.DataValueAsStr(currencyRateDataItem, 1)
          'check if we are trying to create a currency rate that has a duplicate effective start date
          If CheckCurrencyRate(currency, startdate) <> IsInUse.DoesNotExist Then
            Errors.LogError(2207, currency, startdate.ToLongDateString())
            SetUpdateResult(rValue, StatusUpdateResult.FatalError)
          End If
        End If
      End If
    Catch ex As MelretixDataAccessLayerException
      CUtils.TraceException(ex)
      Errors.LogException(ex)
      rValue = StatusUpdateResult.FatalError
    Catch ex As Exception
      CUtils.TraceException(ex)
      Errors.LogException(ex, 1037)
      rValue = StatusUpdateResult.FatalError
    Finally
      Errors.EndUse()
    End Try
    Return rValue
  End Function

#End Region

#Region "Overloads"

  <AutoComplete()>
  Public Function CurrencyDP(ByVal currencyCode As String) As Integer Implements IPSFBO_Currencies_Base.CurrencyDP
    ' The number of decimal places comes from GetCurrencyDp, the same source RoundToCurrency uses.
    Return GetCurrencyDp(currencyCode)
  End Function

  <AutoComplete()>
  Public Function CurrencyDP() As Integer Implements IPSFBO_Currencies_Base.CurrencyDP
    ' Passes an empty code and leaves GetCurrencyDp to decide what an empty code means.
    Return CurrencyDP(String.Empty)
  End Function

  <AutoComplete()>
  Public Function Currency(ByVal currencyCode As String) As IPSFNetDataItem Implements IPSFBO_Currencies_Base.Currency
    ' Returns an item keyed by the requested code without checking that the currency exists. The
    ' data is read later, when the item is used.
    Try
      'Get a new currency code/ISO code data item
      Currency = CreateNewDataItem(GetType(PSFCI_Currency), False)
      'Init the key value with the requested currency code/ISO code
      Currency.InitValue(1, currencyCode)
      'Change state to request data read
      Currency.State = DataStates.PSFDS_OK
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  <AutoComplete()>
  Public Function CurrencyList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Currencies_Base.CurrencyList
    ' Every CurrencyList overload ends here. An empty filter or order string is passed through
    ' unchanged, and ShowAll is the default security filter.
    Return CreateNewDataList(GetType(PSFCL_Currencies), filter, order, False, securityFilter)
  End Function

  <AutoComplete()>
  Public Function CurrencyList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Currencies_Base.CurrencyList
    Return CurrencyList(filter, order, SecurityAccessFilter.ShowAll)
  End Function

  <AutoComplete()>
  Public Function CurrencyList(ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Currencies_Base.CurrencyList
    Return CurrencyList(String.Empty, String.Empty, securityFilter)
  End Function

  <AutoComplete()>
  Public Function CurrencyList() As IPSFNetDataList Implements IPSFBO_Currencies_Base.CurrencyList
    Return CurrencyList(String.Empty, String.Empty, SecurityAccessFilter.ShowAll)
  End Function

  <AutoComplete()>
  Public Function CheckDP(ByVal currencyCode As String, ByVal amount As Decimal) As Boolean Implements IPSFBO_Currencies_Base.CheckDP
    ' The arguments are passed in the reverse order from this method's own parameters.
    Return CheckCurrencyDp(amount, currencyCode)
  End Function

  <AutoComplete()>
  Public Function ToBase(ByVal currencyCode As String, ByVal amount As Decimal, ByVal effectiveDate As Date, ByRef errorAmount As Decimal) As Decimal Implements IPSFBO_Currencies_Base.ToBase
    ' ToBase and FromBase differ only in the conversion direction. Any error from the conversion
    ' comes back through the ByRef errorAmount.
    Return ConvertCurrency(amount,
                           currencyCode,
                           effectiveDate,
                           CurrencyConversionDirection.FromCurrencyToBase,
                           errorAmount)
  End Function

  <AutoComplete()>
  Public Function FromBase(ByVal currencyCode As String, ByVal amount As Decimal, ByVal effectiveDate As Date, ByRef errorAmount As Decimal) As Decimal Implements IPSFBO_Currencies_Base.FromBase
    Return ConvertCurrency(amount,
                           currencyCode,
                           effectiveDate,
                           CurrencyConversionDirection.FromBaseToCurrency,
                           errorAmount)
  End Function

  ''' <summary>
  ''' Returns DoesNotExist for a blank code or when no master row exists, NotInUse when the row
  ''' exists but nothing refers to it, and DefinitelyInUse otherwise.
  ''' </summary>
  Public Function CheckCurrency(ByVal currencyCode As String) As IsInUse Implements IPSFBO_Currencies_Base.CheckCurrency
    ' Returns before any database access, so blank codes never reach the query.
    If String.IsNullOrWhiteSpace(currencyCode) Then Return IsInUse.DoesNotExist
    Try
      Using FNSqlHelper = New MelretixSqlHelper(Session.ActiveDatabase)
        FNSqlHelper.NoTableLocks = True
        FNSqlHelper.AddStatement()
        FNSqlHelper.SetLimit(1)
        FNSqlHelper.AddTable("[M_CURRENCY]")
        ' Each subquery adds 1 if any row in that table uses the currency and 0 otherwise, so
        ' USAGE runs from 0 to 4. A currency used by documents and accounts only gives 2.
        FNSqlHelper.AddField(String.Format("ISNULL((SELECT TOP 1 1 FROM [{0}]..[M_DOCTYPE] WITH (NOLOCK) WHERE [CURRENCY]={1}),0) + " &
                                           "ISNULL((SELECT TOP 1 1 FROM [{2}]..[M_NOMINAL] WITH (NOLOCK) WHERE [CURRENCY]={3}),0) + " &
                                           "ISNULL((SELECT TOP 1 1 FROM [{4}]..[M_DOCUMENT] WITH (NOLOCK) WHERE [CURRENCY]={5}),0) + " &
                                           "ISNULL((SELECT TOP 1 1 FROM [{6}]..[M_ACCOUNT] WITH (NOLOCK) WHERE [CURRENCY]={7}),0) [USAGE]",
                                           Session.ActiveDatabase,
                                           FNSqlHelper.AddParameter(currencyCode),
                                           Session.ActiveDatabase,
                                           FNSqlHelper.AddParameter(currencyCode),
                                           Session.ActiveDatabase,
                                           FNSqlHelper.AddParameter(currencyCode),
                                           Session.ActiveDatabase,
                                           FNSqlHelper.AddParameter(currencyCode)))
        ' The outer query filters on the master currency table. If the code has no master row, no
        ' row is returned and the default -1 applies.
        FNSqlHelper.AddStatementPredicate("[CURRENCY]=" & FNSqlHelper.AddParameter(currencyCode))
        ' Results from -1 down map to DoesNotExist and 0 maps to NotInUse. Any positive count,
        ' such as 2, falls through to DefinitelyInUse.
        Select Case QueryDataItemInteger(FNSqlHelper, -1)
          Case Is < 0
            Return IsInUse.DoesNotExist
          Case 0
            Return IsInUse.NotInUse
        End Select
      End Using
      Return IsInUse.DefinitelyInUse
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  <AutoComplete()>
  Public Function RoundToCurrency(ByVal amount As Decimal, ByVal currencyCode As String) As Decimal Implements IPSFBO_Currencies_Base.RoundToCurrency
    ' Rounds to the currency's own decimal places, so the result agrees with CurrencyDP for the
    ' same code.
    Return CUtils.Round(amount, GetCurrencyDp(currencyCode))
  End Function

  <AutoComplete()>
  Public Function RoundToCurrency(ByVal amount As Decimal) As Decimal Implements IPSFBO_Currencies_Base.RoundToCurrency
    Return RoundToCurrency(amount, String.Empty)
  End Function

  ''' <summary>
  ''' Finds the ID of one rate row for the currency with a start date on or before the document
  ''' date, and returns an item keyed on that ID. If no such row exists, it throws instead of
  ''' returning Nothing.
  ''' </summary>
  Public Function Rate(ByVal currencyCode As String, ByVal documentDate As Date) As IPSFNetDataItem Implements IPSFBO_Currencies_Base.Rate
    Dim result As Integer
    Try
      'Get the record id of the currency rate for the given currency effective for the given date
      Using FNSqlHelper = New MelretixSqlHelper(Session.ActiveDatabase)
        FNSqlHelper.NoTableLocks = True
        FNSqlHelper.AddStatement()
        FNSqlHelper.AddTable("[D_CURRENCY]")
        FNSqlHelper.SetLimit(1)
        FNSqlHelper.AddField("[ID]")
        FNSqlHelper.AddStatementPredicate(String.Format("[CURRENCY]={0} AND [STARTDATE]<={1}", FNSqlHelper.AddParameter(currencyCode), FNSqlHelper.AddParameter(documentDate)))
        ' The ordering and the one-row limit together decide which qualifying start date is
        ' chosen. Changing either changes which rate applies.
        FNSqlHelper.AddOrder("[STARTDATE]", True)
        ' Integer.MinValue is the "no row" sentinel, since a real record ID is not expected to
        ' take that value.
        result = QueryDataItemInteger(FNSqlHelper, Integer.MinValue)
        If result <> Integer.MinValue Then
          Rate = CreateNewDataItem(GetType(PSFCI_CurrencyRate), False)
          Rate.SetKey(String.Format("[ID]={0}", result))
          ' Leaves the method with Rate already assigned. The Finally block still completes the
          ' transaction.
          Exit Function
        End If
      End Using
    Finally
      CompleteTransaction(True)
    End Try
    ' Reached only when no rate qualified. By then the Using block has disposed the helper and the
    ' transaction has been completed.
    Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(2200, currencyCode))
  End Function

  <AutoComplete()>
  Public Overrides Function ValidateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult
    Errors.BeginUse()
    Try
      'First some default checks:
      If dataList Is Nothing Then
        Errors.LogError(1041)
        Return StatusUpdateResult.FatalError
      End If
      'Return success if there is nothing in the list
      If dataList.Count = 0 Then Return StatusUpdateResult.OK
      'Next perform either currency or currency rate specific checks:
      Dim rValue = StatusUpdateResult.FatalError
      ' The first item type decides the branch. An unsupported type logs an error and keeps the
      ' FatalError that was set first.
      Select Case dataList.DataType
        Case DataTypes.PSFDT_CURRENCY
          rValue = ValidateData_CurrencyList(dataList)
        Case DataTypes.PSFDT_CURRENCYRATE
          rValue = ValidateData_CurrencyRateList(dataList)
        Case Else
          Errors.LogError(1044, dataList.DataType)
      End Select
      Return rValue
    Finally
      Errors.EndUse()
    End Try
  End Function

  <AutoComplete()>
  Public Overrides Function ValidateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult
    Errors.BeginUse()
    Try
      'First some default checks:
      If dataItem Is Nothing Then
        Errors.LogError(1043)
        Return StatusUpdateResult.FatalError
      End If
      ' Items in an error, unavailable or unset state cannot be validated and are rejected before
      ' any type-specific work.
      If dataItem.State = DataStates.PSFDS_ERROR OrElse
         dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse
         dataItem.State = DataStates.PSFDS_NOTSET Then
        Errors.LogError(1063, dataItem.DataType, dataItem.State)
        Return StatusUpdateResult.FatalError
      End If
      'This applies only to data items that are new or updated
      'onlychanged items or those not marked for deletion can be changed.
      CheckObjectUpdateableState(dataItem)

      'Data items do not need to be validated again if they
      'have already been validated

      If dataItem.Validated Then Return StatusUpdateResult.OK

      ' Defaults to FatalError so that an unsupported type, which only logs an error, still fails.
      Dim rValue = StatusUpdateResult.FatalError
      Select Case dataItem.DataType
        Case DataTypes.PSFDT_CURRENCY
          rValue = ValidateData_Currency(dataItem)
        Case DataTypes.PSFDT_CURRENCYRATE
          rValue = ValidateData_CurrencyRate(dataItem)
        Case Else
          Errors.LogError(1044, dataItem.DataType)
      End Select
      ' Only a fully OK result marks the item as validated. An item with a recoverable error is
      ' checked again on the next call, and later calls return early after an OK.
      dataItem.Validated = (rValue = StatusUpdateResult.OK)
      Return rValue
    Finally
      Errors.EndUse()
    End Try
  End Function

#End Region

End Class
