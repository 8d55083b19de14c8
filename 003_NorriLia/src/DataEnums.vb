Imports System.Runtime.InteropServices

''' <summary>
''' The kind of a data item or list. Values are serialised by name (the "psftype" attribute).
''' </summary>
<ComVisible(False)>
Public Enum DataTypes
    PSFDT_ACCOUNT
    PSFDT_ACCOUNT2
    PSFDT_ACCOUNTTURNOVER
    PSFDT_ACCTINDEX
    PSFDT_ACCTTERMS
    PSFDT_ACCTUF
    PSFDT_BANKACCOUNT
    PSFDT_BANKDETAIL
    PSFDT_BANKSHEET
    PSFDT_BANK_ANALYSIS_VALUE
    PSFDT_BUDGET
    PSFDT_BUDGETPROFILE
    PSFDT_COMMENT
    PSFDT_COMMITMENT
    PSFDT_CONTACT
    PSFDT_CURRENCY
    PSFDT_CURRENCYRATE
    PSFDT_DA_USERFIELD_VALUE
    PSFDT_DOCDETAIL
    PSFDT_DOCDETAIL2
    PSFDT_DOCRECUR
    PSFDT_DOCSTATUS
    PSFDT_DOCTYPE
    PSFDT_DOCTYPERANGE
    PSFDT_DOCUMENT
    PSFDT_INDEX
    PSFDT_INDEXVALUE
    PSFDT_INTERIMDET
    PSFDT_INTERIMDOC
    PSFDT_KEYLIST
    PSFDT_KEYLISTFOLDER
    PSFDT_KEYLISTKEY
    PSFDT_LEDGER
    PSFDT_LEDGERUFDEFN
    PSFDT_LOCATION
    PSFDT_LOCATION2
    PSFDT_NOMAN
    PSFDT_NOMINAL
    PSFDT_NOMINAL2
    PSFDT_NOMINDEX
    PSFDT_NOMSPLIT
    PSFDT_PERIOD
    PSFDT_PERIOD2
    PSFDT_STOCKITEM
    PSFDT_STOCKNOMSPLIT
    PSFDT_STOCKTYPE
    PSFDT_TASK
    PSFDT_USERFIELDDEF
    PSFDT_USERFIELD_SET
    PSFDT_USERFIELD_SET_ENTRY
End Enum

''' <summary>
''' The state of a data item: OK (0) is a saved record as read, NEW one not yet saved,
''' FORDELETION one marked for deletion.
''' </summary>
<ComVisible(False)>
Public Enum DataStates
    PSFDS_OK = 0
    PSFDS_NEW
    PSFDS_FORDELETION
    PSFDS_ERROR
    PSFDS_UNAVAILABLE
    PSFDS_NOTSET
    PSFDS_LIVE
    PSFDS_ORIGINAL
    PSFDS_UNCHANGED
End Enum

<ComVisible(False)>
Public Enum AuthorisationMode
    Standard
    DetailLevel
End Enum

<ComVisible(False)>
Public Enum SessionEndReason
    NormalSessionEnd
    LogonFailure
    Unexpected
End Enum

''' <summary>
''' Session events, written as numbers to the audit table.
''' </summary>
<ComVisible(False)>
Public Enum PSFSESSION_EVENT
    PSFSE_START = 1
    PSFSE_END
    PSFSE_ABNORMALEND
    PSFSE_DATABASE
    PSFSE_LOGINFAIL
    PSFSE_INFORMATIONAL
End Enum

<ComVisible(False)>
Public Enum DocumentTransactionType
    Actual
    Budget = 99
End Enum
