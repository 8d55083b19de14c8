''' <summary>
''' Lookup contract for named indices: get one index or a filtered list, test whether an index is a
''' closed set, validate a value against an index and get a value's title.
''' </summary>
Public Interface IPSFBO_Indices_Base
    Inherits IPSFBO_Base

#Region "Psf12: Indices"

    Function Index(ByVal indexName As String) As IPSFNetDataItem
    Function IndexList(ByVal filter As String) As IPSFNetDataList
    Function IndexList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function IndexList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    Function IsClosedSet(ByVal indexName As String) As Boolean
    ''' <summary>
    ''' Validation returns a PSFBO_Indices_Base.IndexValueValid enum, not a Boolean.
    ''' </summary>
    Function ValidateIndexValue(ByVal indexName As String, ByVal indexValue As String) As PSFBO_Indices_Base.IndexValueValid
    Function ValueTitle(ByVal indexName As String, ByVal valueName As String) As String

#End Region

End Interface
