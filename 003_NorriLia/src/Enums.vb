#Region " IMPORTS "
Imports MELRETIXLicenceClient
Imports System.Runtime.InteropServices
Imports System.ComponentModel
#End Region

''' <summary>
''' SecurityAccessFilter enumeration
''' </summary>
''' <remarks>
''' Enum describing the Security Access Filters used on Menu transaction lines, to filter out read-only transactions etc.<para/>
''' <list type="table">
''' <listheader><term>Member Name</term><description>Description</description></listheader>
''' <item><term>ShowAll</term><description>Show both modification transactions and read-only transactions.</description></item>
''' <item><term>ViewOnly</term><description>Show read-only transactions only.</description></item>
''' <item><term>ViewAndModifyOnly</term><description>Show modification transactions only.</description></item>
''' <item><term>PostOnly</term><description>Show Post Only transactions. Valid for SOP, PIN and PCR only.</description></item>
''' </list></remarks>
<ComVisible(False)> _
Public Enum SecurityAccessFilter
    ''' <summary>
    ''' The ampersand marks Long literals, but with no As clause the enum is Integer, so every
    ''' value must stay within Integer range. The numbers are explicit, so stored or compared
    ''' values do not depend on member order.
    ''' </summary>
    ShowAll = 0&
    ViewOnly = 1&
    ViewAndModifyOnly = 2&
    PostOnly = 3&
End Enum

''' <summary>
''' NominalAccountAccessStatus enumeration
''' </summary>
''' <remarks>
''' Enum describing nominal account access status for a particular user<para/>
''' <list type="table">
''' <listheader><term>Member Name</term><description>Description</description></listheader>
''' <item><term>InvalidNominal</term><description>A sub system entity (validator or function) was not available.</description></item>
''' <item><term>AccessIsOk</term><description>Access is acceptable. No restrictions apply.</description></item>
''' <item><term>AccessLevelTooLowForNominal</term><description>The present Access Level is too low to access the nominal entity.</description></item>
''' <item><term>NoInputAllowedToNominal</term><description>There can be no transaction input to the nominal.</description></item>
''' <item><term>NominalAccessBlocked</term><description>Access to the nominal has been blocked (by the value of the nominal).</description></item>
''' <item><term>AccessLevelTooLowForLedger</term><description>The present Access Level is too low to access the ledger entity.</description></item>
''' <item><term>NoInputAllowedToLedger</term><description>There can be no transaction input to the ledger. (e.g inactive ledger)</description></item>
''' <item><term>LedgerAccessBlocked</term><description>Access to the ledger has been blocked (by the value of the ledger).</description></item>
''' <item><term>AccessLevelTooLowForAccount</term><description>The present Access Level is too low to access the account entity.</description></item>
''' <item><term>NoInputAllowedToAccount</term><description>There can be no transaction input to the account. (e.g inactive account)</description></item>
''' <item><term>AccountAccessBlocked</term><description>Access to the account has been blocked (by the value of the account).</description></item>
''' </list></remarks>
Public Enum NominalAccountAccessStatus
    ''' <summary>
    ''' InvalidAccount is -1, so it sorts below every other status. It is also the only member
    ''' with no entry in the remarks table.
    ''' </summary>
    InvalidAccount = -1
    ''' <summary>
    ''' Values 0 to 4 equal the NominalAccessStatus members of the same name, so converting
    ''' between the two enums by integer keeps the meaning. Keep the two enums aligned.
    ''' </summary>
    InvalidNominal = 0
    AccessIsOk = 1
    AccessLevelTooLowForNominal = 2
    NoInputAllowedToNominal = 3
    NominalAccessBlocked = 4
    ''' <summary>
    ''' The ledger statuses (5 to 7) and the account statuses (8 to 10) repeat the nominal order
    ''' of too low, no input, then blocked. Any new group should follow the same order.
    ''' </summary>
    AccessLevelTooLowForLedger = 5
    NoInputAllowedToLedger = 6
    LedgerAccessBlocked = 7
    AccessLevelTooLowForAccount = 8
    NoInputAllowedToAccount = 9
    AccountAccessBlocked = 10
End Enum

''' <summary>
''' NominalAccessStatus enumeration
''' </summary>
''' <remarks>
''' Enum describing nominal access status for a particular user<para/>
''' <list type="table">
''' <listheader><term>Member Name</term><description>Description</description></listheader>
''' <item><term>InvalidNominal</term><description>A sub system entity (validator or function) was not available.</description></item>
''' <item><term>AccessIsOk</term><description>Access is acceptable. No restrictions apply.</description></item>
''' <item><term>AccessLevelTooLowForNominal</term><description>The present Access Level is too low to access the nominal entity.</description></item>
''' <item><term>NoInputAllowedToNominal</term><description>There can be no transaction input to the nominal.</description></item>
''' <item><term>NominalAccessBlocked</term><description>Access to the nominal has been blocked (by the value of the nominal or ledger).</description></item>
''' </list></remarks>
Public Enum NominalAccessStatus
    ''' <summary>
    ''' These five members and their values are the same as the first five of
    ''' NominalAccountAccessStatus.
    ''' </summary>
    InvalidNominal = 0
    AccessIsOk = 1
    AccessLevelTooLowForNominal = 2
    NoInputAllowedToNominal = 3
    NominalAccessBlocked = 4
End Enum

''' <summary>
''' UFTypes enumeration
''' </summary>
''' <remarks>
''' Enum describing UDF data types<para/>
''' <list type="table">
''' <listheader><term>Member Name</term><description>Description</description></listheader>
''' <item><term>PSFUFT_TEXT</term><description>The UDF type is plain text</description></item>
''' <item><term>PSFUFT_DATE</term><description>The UDF type is date</description></item>
''' <item><term>PSFUFT_INT</term><description>The UDF type is integer</description></item>
''' <item><term>PSFUFT_DEC</term><description>The UDF type is decimal</description></item>
''' <item><term>PSFUFT_KEY</term><description>The UDF type is a key to a generic company data table</description></item>
''' <item><term>PSFUFT_YN</term><description>The UDF type is boolean Yes/No</description></item>
''' <item><term>PSFUFT_ACCOUNT_CODE_FROM_LEDGER</term><description>The UDF type is used to validate codes that contain a ledger code as part of the code. e.g a nominal code like SALES|UK|CORP a budget code like 2007|SALES|01|UK|CORP account code like SL12345|UK|CORP</description></item>
''' <item><term>PSFUFT_NOMINAL_CODE_FROM_LEDGER</term><description>The UDF type is a nominal code that contains a ledger code</description></item>
''' <item><term>PSFUFT_NOMINAL_CODE</term><description>The UDF type is a nominal code but can contain one optional ledger code</description></item>
''' <item><term>PSFUFT_LEDGER_CODE</term><description>The UDF type is a ledger code</description></item>
''' <item><term>PSFUFT_BUDGET_CODE</term><description>The UDF type is a budget code that contains a ledger code as part of the code.</description></item>
''' </list></remarks>
<ComVisible(False)> _
Public Enum UFTypes
    ''' <summary>
    ''' Only the first value is explicit, and each later member counts up by one, so PSFUFT_DATE
    ''' is 2 and PSFUFT_BUDGET_CODE is 11. Inserting a member in the middle renumbers everything
    ''' after it, so add new members at the end. Zero is not a member, so an unset UFTypes
    ''' variable holds no named type.
    ''' </summary>
    PSFUFT_TEXT = 1
    PSFUFT_DATE
    PSFUFT_INT
    PSFUFT_DEC
    PSFUFT_KEY
    PSFUFT_YN
    PSFUFT_ACCOUNT_CODE_FROM_LEDGER
    PSFUFT_NOMINAL_CODE_FROM_LEDGER
    PSFUFT_NOMINAL_CODE
    PSFUFT_LEDGER_CODE
    PSFUFT_BUDGET_CODE
End Enum

''' <summary>
''' Result of validating a security token.
''' </summary>
Public Enum SecurityTokenValidationResult
    ''' <summary>
    ''' With no explicit values NotToken is 0, so an unset result reads as NotToken rather than
    ''' as a token that was checked.
    ''' </summary>
    NotToken
    ValidToken
    InvalidToken
End Enum

''' <summary>
''' Enum TransactionOption
''' </summary>
<ComVisible(False)> _
<EditorBrowsable(EditorBrowsableState.Never)> _
Public Enum TransactionOption
    ''' <summary>
    ''' The values are implicit, 0 to 4 in declaration order, so reordering the members changes
    ''' them. EditorBrowsable Never only hides the enum from IntelliSense; it can still be used.
    ''' </summary>
    Disabled
    NotSupported
    Required
    RequiresNew
    Supported
End Enum

''' <summary>
''' Enum PSFAPITransState
''' </summary>
<ComVisible(False)> _
Public Enum PSFAPITransState
    ''' <summary>
    ''' Abort is 0, so an unset state defaults to Abort. Reordering the members changes the
    ''' numbers.
    ''' </summary>
    Abort
    Begin
    Commit
End Enum

''' <summary>
''' The values are explicit and 3 is skipped, so do not assume the numbering is consecutive.
''' Friend limits this enum to the declaring assembly.
''' </summary>
Friend Enum QueuedDocumentEventChangeType
    Add = 0
    Change = 1
    Delete = 2
    Print = 4
End Enum
