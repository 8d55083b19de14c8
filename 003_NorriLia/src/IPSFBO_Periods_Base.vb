''' <summary>
''' Contract for accounting periods, identified either by year and period codes or by id. It covers
''' lookups, tests of whether a date falls in a period, classifying a year or period, and comparing
''' two periods. It also finds the latest, register or current period. Several members take an
''' applyUserRestriction flag, so the caller chooses whether user restrictions apply.
''' </summary>
Public Interface IPSFBO_Periods_Base
    Inherits IPSFBO_Base

#Region "Psf14: Periods"
    Function Period(ByVal yearCode As String, ByVal periodCode As String) As IPSFNetDataItem
    Function Period(ByVal periodId As Integer) As IPSFNetDataItem
    Function PeriodList() As IPSFNetDataList
    Function PeriodList(ByVal filter As String) As IPSFNetDataList
    Function PeriodList(ByVal filter As String, ByVal order As String) As IPSFNetDataList
    Function PeriodList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
    Function PeriodSecFilter() As String
    Function DateInPeriod(ByVal yearCode As String, ByVal periodCode As String, ByVal documentDate As Date) As Boolean
    ''' <summary>
    ''' allowBeforePeriodStart and allowAfterPeriodEnd let a date beyond either edge still count as
    ''' in the period; the three-argument form leaves both choices to the implementation.
    ''' </summary>
    Function DateInPeriod(ByVal yearCode As String, ByVal periodCode As String, ByVal documentDate As Date, ByVal allowBeforePeriodStart As Boolean, ByVal allowAfterPeriodEnd As Boolean) As Boolean
    Function CheckPeriod(ByVal yearCode As String) As PSFBO_Periods_Base.PeriodTypes
    Function CheckPeriod(ByVal yearCode As String, ByVal periodCode As String) As PSFBO_Periods_Base.PeriodTypes
    Function CheckPeriod(ByVal yearCode As String, ByVal periodCode As String, ByVal applyUserRestrictions As Boolean) As PSFBO_Periods_Base.PeriodTypes
    ''' <summary>
    ''' Returns a ComparisonResult for the order of two year and period pairs, rather than a signed
    ''' Integer.
    ''' </summary>
    Function Compare(ByVal yearCode1 As String, ByVal periodCode1 As String, ByVal yearCode2 As String, ByVal periodCode2 As String) As MELRETIXBusinessObjectBase.ComparisonResult
    Function PeriodIsActive(ByVal yearCode As String) As Boolean
    Function PeriodIsActive(ByVal yearCode As String, ByVal periodCode As String) As Boolean
    Function LatestPeriod(ByVal documentDate As Date) As IPSFNetDataItem
    Function LatestPeriod(ByVal documentDate As Date, ByVal applyUserRestriction As Boolean) As IPSFNetDataItem
    Function RegisterPeriod() As IPSFNetDataItem
    ''' <summary>
    ''' forceToExist is only available on this overload; the parameterless form above does not take
    ''' it.
    ''' </summary>
    Function RegisterPeriod(ByVal forceToExist As Boolean) As IPSFNetDataItem
    Function TodaysPeriod() As IPSFNetDataItem
    Function TodaysPeriod(ByVal applyUserRestriction As Boolean) As IPSFNetDataItem

#End Region

End Interface
