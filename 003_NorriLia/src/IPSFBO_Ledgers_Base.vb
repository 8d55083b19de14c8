''' <summary>
''' Lookup contract for ledgers. A ledger can be reached by its code or by its numeric id, and the
''' contract also gives title, type and in-use checks.
''' </summary>
Public Interface IPSFBO_Ledgers_Base
    Inherits IPSFBO_Base
#Region "Psf16: Ledgers"

    Function Ledger(ByVal ledgerCode As String) As IPSFNetDataItem
    ''' <summary>
    ''' The id overloads of Ledger and CheckLedger let a caller that already holds the record id
    ''' skip a lookup by code.
    ''' </summary>
    Function Ledger(ByVal ledgerId As Integer) As IPSFNetDataItem
    Function LedgerList(ByVal filter As String) As IPSFNetDataList
    Function LedgerList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function LedgerList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    Function LedgerTitle(ByVal ledgerCode As String) As String
    Function CheckLedger(ByVal ledgerCode As String) As MELRETIXBusinessObjectBase.IsInUse
    Function CheckLedger(ByVal ledgerId As Integer) As MELRETIXBusinessObjectBase.IsInUse
    Function Type(ByVal ledgerCode As String) As String

#End Region

End Interface
