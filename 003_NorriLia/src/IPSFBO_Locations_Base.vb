''' <summary>
''' Lookup contract for locations and their contacts, plus mapping a ledger account to a location
''' code.
''' </summary>
Public Interface IPSFBO_Locations_Base
    Inherits IPSFBO_Base

#Region "Psf13: Locations"
    Function Location(ByVal locationCode As String) As IPSFNetDataItem
    Function LocationList(ByVal filter As String) As IPSFNetDataList
    Function LocationList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function LocationList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    Function Contact(ByVal locationCode As String, ByVal contactCode As String) As IPSFNetDataItem
    ''' <summary>
    ''' Returns only a String, so getting the location's details needs a further call to Location.
    ''' </summary>
    Function LocnFromAccount(ByVal ledgerCode As String, ByVal accountCode As String) As String
#End Region
End Interface
