' Wraps PSFBO_Taxes_Base in a transaction-required component and inherits all its tax lookups
' unchanged.
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

<ComVisible(False)>
<Transaction(TransactionOption.Required)>
<MELRETIXContext>
Public Class PSFBO_Taxes
    Inherits PSFBO_Taxes_Base
    Implements IPSFBO_Taxes

End Class
