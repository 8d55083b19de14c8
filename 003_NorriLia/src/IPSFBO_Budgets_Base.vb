Imports IsInUse = NorriLia.MELRETIXBusinessObjectBase.IsInUse

''' <summary>
''' Budgets and budget profiles, and the budget check of a document.
''' </summary>
Public Interface IPSFBO_Budgets_Base
    Inherits IPSFBO_Base

    ''' <summary>
    ''' A read-only budget code string, not a data item.
    ''' </summary>
    ReadOnly Property DefaultBudget() As String
    Function Budget(ByVal budgetCode As String) As IPSFNetDataItem
    Function BudgetExists(ByVal budgetCode As String) As Boolean
    Function BudgetList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    ''' <summary>
    ''' CheckBudgetCode and CheckProfile return the IsInUse of MELRETIXBusinessObjectBase, which is
    ''' imported under that alias.
    ''' </summary>
    Function CheckBudgetCode(ByVal budgetCode As String) As IsInUse
    ''' <summary>
    ''' Takes a document data item and returns a PSFBO_Budgets_Base.BUDSTATUS rather than a Boolean.
    ''' </summary>
    Function CheckDocument(ByVal documentDataItem As IPSFNetDataItem) As PSFBO_Budgets_Base.BUDSTATUS
    Function CheckProfile(ByVal profileName As String) As IsInUse
    Function Profile(ByVal profileCode As String) As IPSFNetDataItem
    Function ProfileList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList

End Interface
