' Contract for nominal codes and the accounts under them: access checks, balances, tax and
' intercompany settings, conversions between codes and ids, lookups and analysis codes. Nominals
' are addressed by code or by numeric id, and many overloads add a company or database qualifier.
' Access checks return NominalAccessStatus for a nominal alone and NominalAccountAccessStatus for
' a nominal with an account. In both cases a SecurityCheckType argument picks the kind of check.
' Analysis keys come back as a raw DataSet, while the other collections are IPSFNetDataList.
Imports System.Data.SqlClient
Imports PSFLicenceClient
Imports System.Data

Public Interface IPSFBO_Nominals_Base
    Inherits IPSFBO_Base

    '- Psf03: Nominals 
    Function CheckNominalAccess(ByVal securityCheck As MELRETIXBusinessObjectBase.SecurityCheckType, ByVal nominalCode As String) As NominalAccessStatus
    ''' <summary>
    ''' This form takes nominalCode, nominalId and databaseId together. When both a code and an id
    ''' are given, the implementation decides how they are used.
    ''' </summary>
    Function CheckNominalAccess(ByVal securityCheck As MELRETIXBusinessObjectBase.SecurityCheckType, ByVal nominalCode As String, ByVal nominalId As Integer, ByVal databaseId As Integer) As NominalAccessStatus
    ''' <summary>
    ''' Id-only forms come with and without databaseId, so the database can be chosen explicitly.
    ''' </summary>
    Function CheckNominalAccess(ByVal securityCheck As MELRETIXBusinessObjectBase.SecurityCheckType, ByVal nominalId As Integer) As NominalAccessStatus
    Function CheckNominalAccess(ByVal securityCheck As MELRETIXBusinessObjectBase.SecurityCheckType, ByVal nominalId As Integer, ByVal databaseId As Integer) As NominalAccessStatus

    Function CheckNominalAccountAccess(ByVal securityCheck As MELRETIXBusinessObjectBase.SecurityCheckType, ByVal nominalCode As String, ByVal accountCode As String) As NominalAccountAccessStatus
    ''' <summary>
    ''' The longest form takes both codes, both ids and ignoreInputAllowed; each shorter overload
    ''' supplies a subset of these.
    ''' </summary>
    Function CheckNominalAccountAccess(ByVal securityCheck As MELRETIXBusinessObjectBase.SecurityCheckType, ByVal nominalCode As String, ByVal accountCode As String, ByVal nominalId As Integer, ByVal accountId As Integer, ByVal ignoreInputAllowed As Boolean) As NominalAccountAccessStatus
    Function CheckNominalAccountAccess(ByVal securityCheck As MELRETIXBusinessObjectBase.SecurityCheckType, ByVal nominalId As Integer, ByVal accountId As Integer) As NominalAccountAccessStatus
    Function CheckNominalAccountAccess(ByVal securityCheck As MELRETIXBusinessObjectBase.SecurityCheckType, ByVal nominalId As Integer, ByVal accountId As Integer, ByVal ignoreInputAllowed As Boolean) As NominalAccountAccessStatus
    Function CheckNominalAccountAccess(ByVal securityCheck As MELRETIXBusinessObjectBase.SecurityCheckType, ByVal nominalCode As String, ByVal accountCode As String, ByVal ignoreInputAllowed As Boolean) As NominalAccountAccessStatus

    ''' <summary>
    ''' currencyBalance must be passed on every overload. The account, and then the year and period
    ''' codes, narrow the balance further.
    ''' </summary>
    Function CalculateBalance(ByVal currencyBalance As Boolean, ByVal nominalCode As String) As Decimal
    Function CalculateBalance(ByVal currencyBalance As Boolean, ByVal nominalCode As String, ByVal accountCode As String) As Decimal
    Function CalculateBalance(ByVal currencyBalance As Boolean, ByVal nominalCode As String, ByVal accountCode As String, ByVal yearCode As String, ByVal periodCode As String) As Decimal
    ''' <summary>
    ''' Takes a tax nominal and account together with a document date, and answers only with a
    ''' Boolean.
    ''' </summary>
    Function CheckTaxDate(ByVal taxNominalCode As String, ByVal taxAccountCode As String, ByVal documentDate As Date) As Boolean
    ''' <summary>
    ''' The database is a name string here, while other members take an Integer databaseId or a
    ''' databaseCode string, so check which form each call needs.
    ''' </summary>
    Function CompanyFromNomId(ByVal database As String, ByVal nominalId As Integer) As String
    Function CouldBeUsedAsXRef(ByVal nominalCode As String, ByVal accountCode As String) As Boolean
    Function CurrencyCode(ByVal nominalCode As String) As String
    Function CurrencyCode(ByVal nominalCode As String, ByVal accountCode As String) As String
    Function DefaultTaxNominal(ByVal documentDate As Date) As String
    Function DetailStatus(ByVal nominalCode As String) As String
    Function DetailStatus(ByVal nominalCode As String, ByVal accountCode As String) As String
    Function FirstOfType(ByVal nominalType As String) As String
    ''' <summary>
    ''' IdOfNominal widens by companyCode and then by databaseCode, both strings. Ledger and
    ''' NominalCode instead take an Integer databaseId.
    ''' </summary>
    Function IdOfNominal(ByVal nominalCode As String) As Integer
    Function IdOfNominal(ByVal nominalCode As String, ByVal companyCode As String) As Integer
    Function IdOfNominal(ByVal nominalCode As String, ByVal companyCode As String, ByVal databaseCode As String) As Integer
    Function IsIntercompany(ByVal nominalCode As String) As Boolean
    Function IsNominalInUse(ByVal nominalCode As String) As Boolean
    Function IsNominalInUse(ByVal nominalCode As String, ByVal companyCode As String) As Boolean
    Function IsTaxNominal(ByVal nominalCode As String) As Boolean
    Function IsUserValueRequired(ByVal nominalCode As String) As MELRETIXBusinessObjectBase.IsRequiredStates
    ''' <summary>
    ''' Returns a String, not a ledger record. The full record comes from IPSFBO_Ledgers_Base.
    ''' </summary>
    Function Ledger(ByVal nominalCode As String) As String
    Function Ledger(ByVal nominalCode As String, ByVal databaseId As Integer) As String
    Function Ledger(ByVal nominalId As Integer) As String
    Function Ledger(ByVal nominalId As Integer, ByVal databaseId As Integer) As String
    Function NominalCode(ByVal nominalId As Integer) As String
    Function NominalCode(ByVal nominalId As Integer, ByVal databaseId As Integer) As String
    ''' <summary>
    ''' Returns a Boolean and fills serverName, databaseCode and companyCode through ByRef
    ''' arguments, so callers must pass variables and read them after the call. What they hold on a
    ''' False result is up to the implementation.
    ''' </summary>
    Function NominalIntercompanySettings(ByVal nominalCode As String, ByRef serverName As String, ByRef databaseCode As String, ByRef companyCode As String) As Boolean
    Function Nominal(ByVal nominalCode As String) As IPSFNetDataItem
    Function Nominal(ByVal nominalId As Integer) As IPSFNetDataItem
    Function NominalList(ByVal filter As String) As IPSFNetDataList
    Function NominalList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function NominalList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    Function NominalTitle(ByVal nominalCode As String) As String
    ''' <summary>
    ''' Goes from an account code alone to a nominal code string, with no ledger argument.
    ''' </summary>
    Function AccountNominal(ByVal accountCode As String) As String
    ''' <summary>
    ''' Analysis codes are addressed by an Integer number in AnalysisCodeTitle, AnalysisCode and
    ''' AnalysisKeys, or by title in the other AnalysisCode overload.
    ''' </summary>
    Function AnalysisCodeTitle(ByVal analysisCodeNumber As Integer) As String
    Function AnalysisCode(ByVal index As Integer) As IPSFNetDataItem
    Function AnalysisCode(ByVal title As String) As IPSFNetDataItem
    Function AnalysisCodeList() As IPSFNetDataList
    Function AnalysisCodeList(ByVal filter As String) As IPSFNetDataList
    Function AnalysisCodeList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function AnalysisCodeList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    ''' <summary>
    ''' Returns a plain DataSet, so the result lacks IPSFNetDataList members such as FindItem or
    ''' Requery.
    ''' </summary>
    Function AnalysisKeys(ByVal analysisCodeNumber As Integer) As DataSet
    Function AnalysisKeyTitle(ByVal analysisCodeNumber As Integer, ByVal keyValue As String) As String

End Interface
