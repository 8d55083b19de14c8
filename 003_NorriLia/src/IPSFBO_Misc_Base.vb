' Read contract for tasks and userfields: task lookups, userfield definitions by record id or
' title, and userfield sets by id or name. It also covers set membership, global-set and usage
' checks, and the analysis fields for a nominal. Single records come back as IPSFNetDataItem and
' sets as IPSFNetDataList. The filter, order and securityFilter overloads follow the same pattern
' as the other IPSFBO interfaces.
Imports System.Data.SqlClient

Public Interface IPSFBO_Misc_Base
    Inherits IPSFBO_Base

#Region "Psf29: Miscellaneous"

    Function TaskList(ByVal filter As String) As IPSFNetDataList
    Function TaskList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function TaskList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    Function Task(ByVal taskId As Integer) As IPSFNetDataItem

#End Region

#Region "New for Payroll: Userfields"
    Function UserfieldDefinitionList() As IPSFNetDataList
    Function UserfieldDefinitionList(ByVal filter As String) As IPSFNetDataList
    Function UserfieldDefinitionList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function UserfieldDefinitionList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    Function UserfieldDefinition(ByVal recordId As Integer) As IPSFNetDataItem
    Function UserfieldDefinition(ByVal title As String) As IPSFNetDataItem

    ''' <summary>
    ''' Membership is reported as a PSFBO_Misc_Base.UserfieldSetMembership value rather than a
    ''' Boolean.
    ''' </summary>
    Function UserfieldIsInSet(ByVal userfieldId As Integer) As PSFBO_Misc_Base.UserfieldSetMembership

    ''' <summary>
    ''' The parameterless form returns a set without naming one; which set that is, is decided by
    ''' the implementation.
    ''' </summary>
    Function UserfieldSet() As IPSFNetDataItem
    Function UserfieldSet(ByVal setId As Integer) As IPSFNetDataItem
    Function UserfieldSet(ByVal setName As String) As IPSFNetDataItem

    Function UserfieldSetList() As IPSFNetDataList
    Function UserfieldSetList(ByVal filter As String) As IPSFNetDataList
    Function UserfieldSetList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function UserfieldSetList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    ''' <summary>
    ''' IsAnyGlobalUserfieldSet and IsTheGlobalUserfieldSet both take a set id and return a Boolean.
    ''' Read the implementation before using one in place of the other.
    ''' </summary>
    Function IsAnyGlobalUserfieldSet(ByVal setId As Integer) As Boolean
    ''' <summary>
    ''' checkUsage must be passed on both overloads; the set can be named either by id or by name.
    ''' </summary>
    Function IsUserfieldSetInUse(ByVal setId As Integer, ByVal checkUsage As Boolean) As MELRETIXBusinessObjectBase.IsInUse
    Function IsUserfieldSetInUse(ByVal setName As String, ByVal checkUsage As Boolean) As MELRETIXBusinessObjectBase.IsInUse


#End Region

    Function GetDetailAnalysisFieldsForNominal(ByVal nominalCode As String) As IPSFNetDataList
    ''' <summary>
    ''' Goes from a title to an id, the opposite direction to UserfieldDefinition(recordId).
    ''' </summary>
    Function GetUserfieldId(ByVal title As String) As Integer
    Function IsTheGlobalUserfieldSet(ByVal setId As Integer) As Boolean


End Interface
