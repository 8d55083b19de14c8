Imports IsInUse = NorriLia.MELRETIXBusinessObjectBase.IsInUse

''' <summary>
''' Account and bank account lookups, lists and checks.
''' </summary>
Public Interface IPSFBO_Accounts_Base
    Inherits IPSFBO_Base

    ''' <summary>
    ''' The three Account overloads find the same kind of item by id, by ledger and account code, or
    ''' by ledger, an alternative code and a user field title.
    ''' </summary>
    Function Account(ByVal accountId As Integer) As IPSFNetDataItem
    Function Account(ByVal ledgerCode As String, ByVal accountCode As String) As IPSFNetDataItem
    Function Account(ByVal ledgerCode As String, ByVal alternativeCode As String, ByVal userfieldTitle As String) As IPSFNetDataItem
    ''' <summary>
    ''' The second overload also takes a databaseId, so the account can be looked up in a database
    ''' other than the session's active one.
    ''' </summary>
    Function AccountId(ByVal ledgerCode As String, ByVal accountCode As String) As Integer
    Function AccountId(ByVal ledgerCode As String, ByVal accountCode As String, ByVal databaseId As Integer) As Integer
    ''' <summary>
    ''' Like BankAccountList, it takes a filter, an order and a SecurityAccessFilter and returns a
    ''' data list rather than a single item.
    ''' </summary>
    Function AccountList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    Function AccountTitle(ByVal ledgerCode As String, ByVal accountCode As String) As String
    Function BankAccount(ByVal bankAccountCode As String) As IPSFNetDataItem
    Function BankAccountList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    Function CanModifyAccountsInLedger(ByVal ledgerCode As String, ByVal creatingNewAccount As Boolean) As Boolean
    Function CanPostToAccount(ByVal ledgerCode As String, ByVal accountCode As String) As Boolean
    ''' <summary>
    ''' The CheckAccount overloads name the account by id, by ledger code and account code, or by
    ''' ledger id and account code, optionally with a databaseId, and answer with an IsInUse value
    ''' rather than a Boolean.
    ''' </summary>
    Function CheckAccount(ByVal accountId As Integer) As IsInUse
    Function CheckAccount(ByVal accountId As Integer, ByVal databaseId As Integer) As IsInUse
    Function CheckAccount(ByVal ledgerCode As String, ByVal accountCode As String) As IsInUse
    Function CheckAccount(ByVal ledgerCode As String, ByVal accountCode As String, ByVal databaseId As Integer) As IsInUse
    Function CheckAccount(ByVal ledgerId As Integer, ByVal accountCode As String) As IsInUse
    Function CheckBankAccount(ByVal bankAccountCode As String) As IsInUse
    Function IsAccountCodeValid(ByVal ledgerCode As String, ByVal accountCode As String) As Boolean
    Function IsAccountInUse(ByVal ledgerCode As String, ByVal accountCode As String) As Boolean
    ''' <summary>
    ''' This overload also takes the account's id next to its ledger and code.
    ''' </summary>
    Function IsAccountInUse(ByVal ledgerCode As String, ByVal accountCode As String, ByVal accountId As Integer) As Boolean
    Function IsAccountUnique(ByVal accountCode As String) As Boolean
    Function NominalAccount(ByVal nominalCode As String, ByVal accountCode As String) As IPSFNetDataItem
    ''' <summary>
    ''' The tax account depends on the document date as well as the nominal code.
    ''' </summary>
    Function TaxAccount(ByVal nominalCode As String, ByVal documentDate As Date) As IPSFNetDataItem
    ''' <summary>
    ''' ledgerCode is passed ByRef, so an implementation can hand a ledger code back alongside the
    ''' account code it returns.
    ''' </summary>
    Function TaxAccountCode(ByVal nominalCode As String, ByVal documentDate As Date, ByRef ledgerCode As String) As String
    Function UserFieldValue(ByVal ledgerCode As String, ByVal accountCode As String, ByVal userfieldName As String) As String

End Interface
