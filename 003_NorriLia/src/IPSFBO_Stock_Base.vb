''' <summary>
''' Lookup contract for stock types and stock items. It covers records by code or id, filtered
''' lists, existence checks, and unit and items-per-batch queries. It can also derive an item code
''' from a stock type and a ledger account.
''' </summary>
Public Interface IPSFBO_Stock_Base
    Inherits IPSFBO_Base

#Region "Psf17: Stock"
    Function StockType(ByVal stockTypeCode As String) As IPSFNetDataItem
    Function StockType(ByVal stockTypeRecordId As Integer) As IPSFNetDataItem
    Function StockTypeList(ByVal filter As String) As IPSFNetDataList
    Function StockTypeList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function StockTypeList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    Function StockItem(ByVal stockTypeCode As String, ByVal stockItemCode As String) As IPSFNetDataItem
    Function StockItemList(ByVal filter As String) As IPSFNetDataList
    Function StockItemList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function StockItemList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    Function TypeExists(ByVal stockTypeCode As String) As Boolean
    Function ItemExists(ByVal stockTypeCode As String, ByVal stockItemCode As String) As Boolean
    ''' <summary>
    ''' Returns an item code as a String, worked out from a stock type plus ledger and account
    ''' codes.
    ''' </summary>
    Function ItemFromType(ByVal stockTypeCode As String, ByVal ledgerCode As String, ByVal accountCode As String) As String
    ''' <summary>
    ''' Unit and ItemsPerBatch can each be asked at stock type level or for a specific item.
    ''' </summary>
    Function Unit(ByVal stockTypeCode As String) As String
    Function Unit(ByVal stockTypeCode As String, ByVal stockItemCode As String) As String
    ''' <summary>
    ''' Returns a Decimal, so a batch size is not limited to whole numbers.
    ''' </summary>
    Function ItemsPerBatch(ByVal stockTypeCode As String) As Decimal
    Function ItemsPerBatch(ByVal stockTypeCode As String, ByVal stockItemCode As String) As Decimal

#End Region

End Interface
