''' <summary>
''' Single facade covering session setup through Initialise and connection or company changes,
''' company and user administration, and settings at application, company and database level. It
''' also provides generic data access by DataTypes or System.Type, currency conversion, period and
''' nominal helpers, allocation, transactions, and saving or validating items and lists. Many
''' members repeat operations from the IPSFBO interfaces but fold their overloads into Optional
''' parameters. ComVisible(False) keeps the interface out of COM type libraries. Dispose is declared
''' as a plain method, and the interface does not inherit IDisposable, so a Using block cannot take
''' a variable of this type.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IPSFNetAPI
    Function AccountId(ByVal ledgerCode As String, ByVal accountCode As String) As Integer
    Function AccountTitle(ByVal ledgerCode As String, ByVal accountCode As String) As String
    Function AccountIsUnique(ByVal accountCode As String) As Boolean
    Function AccountUserfieldValue(ByVal ledgerCode As String, ByVal accountCode As String, ByVal userfield As String) As String
    ReadOnly Property ActiveCompany() As String
    ReadOnly Property ActiveCompanyId() As Integer
    ReadOnly Property ActiveDatabase() As String
    ReadOnly Property AllowedToUpdate() As Boolean
    ''' <summary>
    ''' Settings come in getter and setter pairs at three levels, application, company and database,
    ''' each addressed by a setting name string.
    ''' </summary>
    Function ApplicationSetting(ByVal settingName As String) As String
    Sub SetApplicationSetting(ByVal settingName As String, ByVal value As String)
    Property AppMode() As MELRETIXNetSystem.AppModes
    Property AppName() As String
    Property AutoError() As Boolean
    Function CompanyExists(ByVal companyCode As String) As MELRETIXNetSystem.PSFCOMPANY_CHECK
    Function CompanySetting(ByVal settingName As String) As String
    Sub SetCompanySetting(ByVal settingName As String, ByVal value As String)
    Function DatabaseSetting(ByVal settingName As String) As String
    Sub SetDatabaseSetting(ByVal settingName As String, ByVal value As String)
    ''' <summary>
    ''' Up to four keys are passed as Object, all defaulting to Nothing. How many must be filled
    ''' depends on what the implementation expects for the given DataTypes value.
    ''' </summary>
    Function DataItem(ByVal dataType As DataTypes, Optional ByVal key1 As Object = Nothing, Optional ByVal key2 As Object = Nothing, Optional ByVal key3 As Object = Nothing, Optional ByVal key4 As Object = Nothing) As IPSFNetDataItem
    Function DataItemFromId(ByVal dataType As DataTypes, ByVal recordId As Integer) As IPSFNetDataItem
    ''' <summary>
    ''' When the call goes through this interface, its defaults apply: empty filter, empty order and
    ''' SecurityAccessFilter.ShowAll. So leaving out securityFilter passes ShowAll.
    ''' </summary>
    Function DataList(ByVal dataType As DataTypes, Optional ByVal filter As String = "", Optional ByVal order As String = "", Optional ByVal securityFilter As SecurityAccessFilter = SecurityAccessFilter.ShowAll) As IPSFNetDataList
    ''' <summary>
    ''' Takes a System.Type instead of a DataTypes value, with the same optional filter, order and
    ''' security defaults as DataList.
    ''' </summary>
    Function DirectList(ByVal systemDataType As System.Type, Optional ByVal filter As String = "", Optional ByVal order As String = "", Optional ByVal securityFilter As SecurityAccessFilter = SecurityAccessFilter.ShowAll) As IPSFNetDataList
    ReadOnly Property DocPostingOptions() As MELRETIXOpts_Documents
    ReadOnly Property Errors() As MELRETIXErrors
    ReadOnly Property IsInitialised() As Boolean
    Function IsUserValueRequired(ByVal nominalCode As String) As MELRETIXBusinessObjectBase.IsRequiredStates
    Function KeylistType(ByVal keylist As String) As PSFBO_Keylists_Base.KeylistTypes
    Property MasqueradeAs() As String
    Function NewDataItem(ByVal dataType As DataTypes) As IPSFNetDataItem
    ''' <summary>
    ''' Returns the number directly, unlike GetDocNum on IPSFBO_Documents, which returns a result
    ''' code and writes the number through a ByRef argument.
    ''' </summary>
    Function NextDocNum(ByVal documentType As String) As Integer
    Function NominalAccountList(ByVal nominal As String, Optional ByVal securityFilter As SecurityAccessFilter = SecurityAccessFilter.ShowAll) As IPSFNetDataList
    Function NominalAnalysisCodeTitle(ByVal index As Integer) As String
    Function NominalAnalysisKeys(ByVal index As Integer) As DataSet
    Function NominalTitle(ByVal nominal As String) As String
    ReadOnly Property PurchaseNominal() As String
    ReadOnly Property PSFSession() As IPSFSession
    Property ReduceLocking() As Boolean
    ReadOnly Property SalesNominal() As String
    Property UseTax() As Boolean
    ReadOnly Property Version() As String
    Function AddCompany(ByVal companyCode As String, ByVal title As String) As Boolean
    Function AddUser(ByVal userIdCode As String, ByVal title As String, ByVal userGroupCode As String, Optional ByVal windowsAuthenticated As Boolean = False) As Boolean
    ''' <summary>
    ''' Allocate2, AllocateDetails and SimpleAllocate have the same parameter lists as Allocate2,
    ''' Allocate1 and Allocate0 on IPSFBO_Documents.
    ''' </summary>
    Function Allocate2(ByVal detailIds As String, ByVal currencyWO As String, ByVal allocationWO As String) As Boolean
    Function AllocateDetails(ByVal docCriteria As String, ByVal nominalCode As String, ByVal accountCode As String) As Boolean
    ''' <summary>
    ''' One signature, with Optional account, year and period codes, stands in for the three
    ''' CalculateBalance overloads on IPSFBO_Nominals_Base.
    ''' </summary>
    Function CalculateBalance(ByVal currencyBalance As Boolean, ByVal nominalCode As String, Optional ByVal accountCode As String = "", Optional ByVal yearCode As String = "", Optional ByVal periodCode As String = "") As Decimal
    Function ChangeCompany(ByVal company As String) As Boolean
    ''' <summary>
    ''' Both database and company are Optional, so a caller can change just one of them or neither.
    ''' </summary>
    Function ChangeConnection(Optional ByVal database As String = "", Optional ByVal company As String = "") As Boolean
    Function CheckAccount(ByVal ledgerCode As String, ByVal accountCode As String) As MELRETIXBusinessObjectBase.IsInUse
    Function CheckKeyList(ByVal list As String, Optional ByVal key As String = "") As MELRETIXBusinessObjectBase.IsInUse
    ''' <summary>
    ''' Returns NominalAccountAccessStatus even though no account is passed, unlike
    ''' CheckNominalAccess on IPSFBO_Nominals_Base, which returns NominalAccessStatus.
    ''' </summary>
    Function CheckNominal(ByVal nominalCode As String) As NominalAccountAccessStatus
    Function CheckNominalAccount(ByVal nominalCode As String, ByVal accountCode As String) As NominalAccountAccessStatus
    ''' <summary>
    ''' These conversions have no ByRef errorAmount, unlike FromBase and ToBase on
    ''' IPSFBO_Currencies_Base, so the caller gets no error amount back.
    ''' </summary>
    Function ConvertFromCurrency(ByVal currencyCode As String, ByVal amount As Decimal, ByVal effectiveDate As Date) As Decimal
    Function ConvertToCurrency(ByVal currencyCode As String, ByVal amount As Decimal, ByVal effectiveDate As Date) As Decimal
    Function CurrencyDecimals(ByVal currencyCode As String) As Integer
    Function DeleteCompany(ByVal companyCode As String) As Boolean
    Sub Dispose()
    Function GetCompanies(Optional ByVal server As String = "", Optional ByVal database As String = "") As DataSet
    Function GetDatabases(Optional ByVal server As String = "") As DataSet
    ''' <summary>
    ''' Server, database, company, user id and password are all passed as plain strings, and the
    ''' result is only a Boolean.
    ''' </summary>
    Function Initialise(ByVal server As String, ByVal database As String, ByVal company As String, ByVal userId As String, ByVal password As String) As Boolean
    Function IsAccountCodeValid(ByVal ledgerCode As String, ByVal accountCode As String) As Boolean
    ''' <summary>
    ''' Returns a String and also fills yearCode through ByRef; TodaysPeriod has the same shape.
    ''' </summary>
    Function LatestPeriod(ByVal docDate As Date, ByRef yearCode As String) As String
    ''' <summary>
    ''' Integer.MinValue is the default port, so the implementation cannot tell a port left out from
    ''' an explicit Integer.MinValue.
    ''' </summary>
    Sub LicenceConfigOverride(Optional ByVal server As String = "", Optional ByVal port As Integer = Integer.MinValue)
    Sub LogEvent(ByVal message As String)
    Sub ShowLastError(Optional ByVal caption As String = "", Optional ByVal applicationModal As Boolean = True)
    Function SimpleAllocate(ByVal detailIds As String) As Boolean
    Function TodaysPeriod(ByRef yearCode As String) As String
    ''' <summary>
    ''' A single method takes every PSFAPITransState value, instead of separate methods for each
    ''' transaction step.
    ''' </summary>
    Sub Transaction(ByVal state As PSFAPITransState)
    ''' <summary>
    ''' UpdateData and ValidateData each accept either one item or a whole list, and both return
    ''' StatusUpdateResult.
    ''' </summary>
    Function UpdateData(ByVal dataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
    Function UpdateData(ByVal dataList As IPSFNetDataList) As MELRETIXBusinessObjectBase.StatusUpdateResult
    ''' <summary>
    ''' When this method is called through the interface, the Optional defaults declared here are
    ''' used, whatever defaults the implementing method declares.
    ''' </summary>
    Function UserCanPostToNominalAccount(ByVal nominalCode As String, Optional ByVal accountCode As String = "", Optional ByVal companyCode As String = "") As Boolean
    Function ValidateData(ByVal dataItem As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
    Function ValidateData(ByVal dataList As IPSFNetDataList) As MELRETIXBusinessObjectBase.StatusUpdateResult
    Function ValidateUser(ByVal userIdCode As String, ByVal password As String) As Boolean
    Function GetUserfieldId(ByVal title As String) As Integer
End Interface
