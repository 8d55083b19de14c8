''' <summary>
''' Lookup contract for keylists and their keys: one keylist or a filtered list, a single key value,
''' the keylist's type and in-use checks.
''' </summary>
Public Interface IPSFBO_Keylists_Base
    Inherits IPSFBO_Base

#Region "Psf15: Keylists"

    Function Keylist(ByVal keylistName As String) As IPSFNetDataItem
    Function KeylistList(ByVal filter As String) As IPSFNetDataList
    Function KeylistList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function KeylistList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    Function KeyValue(ByVal keylistName As String, ByVal keyName As String) As IPSFNetDataItem
    Function KeylistType(ByVal keylistName As String) As PSFBO_Keylists_Base.KeylistTypes
    ''' <summary>
    ''' The CheckKeylist overloads narrow step by step: keylist, then keyName, then companyId, then
    ''' parentNodeId. Every one of them answers with a MELRETIXBusinessObjectBase.IsInUse value.
    ''' </summary>
    Function CheckKeylist(ByVal keylistName As String) As MELRETIXBusinessObjectBase.IsInUse
    Function CheckKeylist(ByVal keylistName As String, ByVal keyName As String) As MELRETIXBusinessObjectBase.IsInUse
    Function CheckKeylist(ByVal keylistName As String, ByVal keyName As String, ByVal companyId As Integer) As MELRETIXBusinessObjectBase.IsInUse
    Function CheckKeylist(ByVal keylistName As String, ByVal keyName As String, ByVal companyId As Integer, ByVal parentNodeId As Integer) As MELRETIXBusinessObjectBase.IsInUse

#End Region

End Interface
