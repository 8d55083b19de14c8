' The interfaces of the business objects that write data: each adds nothing to its base
' interface, which brings the reads, and UpdateData comes through IPSFBO_Base.

Public Interface IPSFBO_Accounts
    Inherits IPSFBO_Accounts_Base
End Interface

Public Interface IPSFBO_Budgets
    Inherits IPSFBO_Budgets_Base
End Interface

Public Interface IPSFBO_Currencies
    Inherits IPSFBO_Currencies_Base
End Interface

Public Interface IPSFBO_Indices
    Inherits IPSFBO_Indices_Base
End Interface

Public Interface IPSFBO_Keylists
    Inherits IPSFBO_Keylists_Base
End Interface

Public Interface IPSFBO_Ledgers
    Inherits IPSFBO_Ledgers_Base
End Interface

Public Interface IPSFBO_Locations
    Inherits IPSFBO_Locations_Base
End Interface

Public Interface IPSFBO_Nominals
    Inherits IPSFBO_Nominals_Base
End Interface

Public Interface IPSFBO_Periods
    Inherits IPSFBO_Periods_Base
End Interface

Public Interface IPSFBO_Stock
    Inherits IPSFBO_Stock_Base
End Interface

Public Interface IPSFBO_Taxes
    Inherits IPSFBO_Taxes_Base
End Interface
