Imports System.Numerics
Imports PSFLicenceClient

''' <summary>
''' Currency lookups, decimal-place checks, rounding and conversion between the base currency and
''' other currencies.
''' </summary>
Public Interface IPSFBO_Currencies_Base
    Inherits IPSFBO_Base
#Region "Psf19: Currencies"
    Function Currency(ByVal currencyCode As String) As IPSFNetDataItem
    Function CurrencyList() As IPSFNetDataList
    Function CurrencyList(ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    Function CurrencyList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function CurrencyList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    ''' <summary>
    ''' CurrencyDP gives a count of decimal places, while CheckDP only reports whether an amount
    ''' passes for a currency. The parameterless overload takes no currency code.
    ''' </summary>
    Function CurrencyDP() As Integer
    Function CurrencyDP(ByVal currencyCode As String) As Integer
    Function CheckDP(ByVal currencyCode As String, ByVal amount As Decimal) As Boolean
    ''' <summary>
    ''' Returns the shared IsInUse result rather than a Boolean, so callers compare against its
    ''' members.
    ''' </summary>
    Function CheckCurrency(ByVal currencyCode As String) As MELRETIXBusinessObjectBase.IsInUse
    ''' <summary>Converts supplied amount from the Base currency to the supplied currency.</summary>
    ''' <param name="currencyCode">Currency to convert to.</param>
    ''' <param name="amount">Amount in base currency to be converted.</param>
    ''' <param name="effectiveDate">Effective date used to filter relevant rate.</param>
    ''' <returns>Currency amount.</returns>
    Function FromBase(ByVal currencyCode As String, ByVal amount As Decimal, ByVal effectiveDate As Date, ByRef errorAmount As Decimal) As Decimal
    ''' <summary>Converts supplied amount from the supplied currency to the base currency.</summary>
    ''' <param name="currencyCode">Currency to convert from.</param>
    ''' <param name="amount">Amount in supplied currency to be converted.</param>
    ''' <param name="effectiveDate">Effective date used to filter relevant rate.</param>
    ''' <returns>Currency amount.</returns>
    Function ToBase(ByVal currencyCode As String, ByVal amount As Decimal, ByVal effectiveDate As Date, ByRef errorAmount As Decimal) As Decimal
    ''' <summary>
    ''' This overload takes no currency code, so the decimal places used cannot follow the currency
    ''' of any particular document.
    ''' </summary>
    Function RoundToCurrency(ByVal amount As Decimal) As Decimal
    Function RoundToCurrency(ByVal amount As Decimal, ByVal currencyCode As String) As Decimal
    ''' <summary>
    ''' The rate is looked up by currency and document date, so one currency can give different
    ''' rates for documents on different dates.
    ''' </summary>
    Function Rate(ByVal currencyCode As String, ByVal documentDate As Date) As IPSFNetDataItem
#End Region
End Interface
