Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

''' <summary>
''' This object provides the implementation of the services that support access
''' to the PERIODS entity and its subordinates.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> <TransactionAttribute(TransactionOption.NotSupported), MELRETIXContextAttribute()> _
Public Class PSFBO_Periods_Base
    Inherits NorriLia.MELRETIXBusinessObjectBase
    Implements IPSFBO_Periods_Base

#Region "Private methods"
    Protected Overrides Sub Cleanup()
    End Sub

    ''' <summary>
    ''' Returns True if the Period data refers to the Register Period of the Year
    ''' </summary>
    ''' <param name="yearCode">The Period's Year Code</param>
    ''' <param name="periodCode">The Period's Code</param>
    ''' <returns></returns>
    ''' <remarks> 
    ''' Under the assumption that the rule about Register period codes/R/ is enforced
    ''' </remarks>
    Protected Shared Function PeriodCodeIsRegister(ByVal yearCode As String, ByVal periodCode As String) As Boolean

        ' A period counts as the register period when either its period code or its year code
        ' starts with "R", in any case. For example, year "2024" with period "r1" counts, and so
        ' does year "R" with period "05".
        Const REGISTER_PREFIX As String = "R"

        If Not String.IsNullOrWhiteSpace(periodCode) AndAlso periodCode.StartsWith(REGISTER_PREFIX, StringComparison.OrdinalIgnoreCase) Then
            Return True
        ElseIf Not String.IsNullOrWhiteSpace(yearCode) AndAlso yearCode.StartsWith(REGISTER_PREFIX, StringComparison.OrdinalIgnoreCase) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' If this returns true then the period code cannot have an inferred end date
    ''' </summary>
    ''' <param name="periodCode">The period code to test</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Under the assumption that the rule about Period Codes 00 and 9x is enforced
    ''' </remarks>
    Protected Shared Function IsPeriodCodeSpecial(ByVal periodCode As String) As Boolean

        ' Null or blank codes are never special. Otherwise only the exact code "00" or any code
        ' whose first character is "9" qualifies, such as "9", "95" or "9A". DateInPeriod rejects
        ' these before inferring a start date.
        Return Not String.IsNullOrWhiteSpace(periodCode) AndAlso
               (periodCode = "00" OrElse periodCode(0) = "9"c)

    End Function

#Region "Validation of Data Objects"

    ''' <summary>
    ''' Validates a PERIOD data item
    ''' </summary>
    ''' <param name="periodDataItem">The item to validate</param>
    ''' <returns>OK if validation succeeds (or if there is no data). RecoverableError or FatalError if request fails.</returns>
    Protected Function ValidateData_Period(ByVal periodDataItem As IPSFNetDataItem) As StatusUpdateResult

        Dim status As StatusUpdateResult = StatusUpdateResult.OK

        Try
            ' Every exit, including the exception handlers, passes through the Finally block that
            ' calls EndUse, so BeginUse and EndUse stay paired.
            Errors.BeginUse()

            If (periodDataItem Is Nothing) Then
                ' No data nothing more to do. Validation OK
            ElseIf (periodDataItem.State = DataStates.PSFDS_FORDELETION) Then
                ' The item is marked for deletion. Nothing more to validate
            Else

                ' Values 1 and 2 are the year and period codes. Value 6 is what Add_Period and
                ' Update_Period write to [MNEMONIC]; here it only fills the text of error 2402.
                Dim yearCode As String = CUtils.DataValueAsStr(periodDataItem, 1)
                Dim periodCode As String = CUtils.DataValueAsStr(periodDataItem, 2)
                Dim title As String = CUtils.DataValueAsStr(periodDataItem, 6)

                ' Data (dependent) validation activity.
                If String.IsNullOrWhiteSpace(yearCode) Then
                    ' The Year for the Period must be entered
                    Errors.LogError(2402 _
                                    , title)

                    ' A missing year is fatal, but validation carries on so the end-date rule
                    ' below can log its own error in the same pass.
                    SetUpdateResult(status, StatusUpdateResult.FatalError)
                End If

                ' This runs even when the year is blank, so a period code starting with "R" is
                ' treated as a register period. Clearing value 4 first means a register period
                ' never fails the end-date rule.
                If PeriodCodeIsRegister(yearCode, periodCode) Then
                    ' The End Date becomes null if a register period
                    periodDataItem.ResetValue(4)
                ElseIf (CUtils.DataValueAsDate(periodDataItem, 4, False) = Date.MinValue) Then
                    ' The period end date must be entered for all other periods.
                    Errors.LogError(2407 _
                                    , yearCode _
                                    , periodCode)

                    ' A missing end date is only recoverable, unlike a missing year.
                    SetUpdateResult(status, StatusUpdateResult.RecoverableError)
                End If

            End If

        Catch ex As MelretixDataAccessLayerException
            ' Data access layer exceptions are logged as they are; any other exception is logged
            ' under 1037. Either way the status becomes fatal and replaces any earlier result.
            CUtils.TraceException(ex)
            Errors.LogException(ex)
            status = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, 1037)
            status = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()

        End Try

        Return status

    End Function

#End Region

#End Region

#Region "Period Information"

    ''' <summary>Returns a PERIOD data item that defines the latest period for use on a transaction originating in the
    ''' session company with the indicated document date.</summary>
    ''' <param name="documentDate">Date the document was processed or was received.</param>
    ''' <param name="applyUserRestriction">This flag can be used, if not in the administrator mode, to have the function
    ''' search for the latest period not merely in the year based on system wide access level, but at a level acceptable to
    ''' the currently logged on user.</param>
    ''' <returns>A period data item found or null if there is not period that can be returned given the parameters
    ''' to the call.</returns>
    <AutoComplete()>
    Function LatestPeriod(ByVal documentDate As Date, ByVal applyUserRestriction As Boolean) As IPSFNetDataItem Implements IPSFBO_Periods_Base.LatestPeriod
        Try
            ' Admin mode always searches without the user's access level, whatever the caller
            ' asked for.
            If ContextUtilities.Session.InAdminMode Then applyUserRestriction = False

            ' Find the latest period, returning information about the year and the period.
            ' If the applyUserRestriction is true then the period must be acceptable to the user
            ' at his Security level. Else the found period can be any period.

            Dim yearCode As String = String.Empty
            Dim periodCode As String = String.Empty

            ' When no period qualifies, Nothing is returned and no data item is built.
            If Not TheLatestPeriod(documentDate, periodCode, yearCode, applyUserRestriction) Then
                Return Nothing
            End If

            Dim options As IPSFNetDataItem = Period(periodCode, yearCode)
            ' Admin mode cleared the flag above, so admin callers always receive this key.
            If Not applyUserRestriction Then options.SetKey("NHD")

            Return options

        Finally
            ' This runs on every exit, including the early return of Nothing and any exception.
            CompleteTransaction(True)
        End Try
    End Function

    ''' <summary>Returns a PERIOD data item that defines the latest period for use on a transaction originating in the
    ''' session company with the indicated document date.</summary>
    ''' <param name="documentDate">Date the document was processed or was received.</param>
    ''' <returns>A period data item found or null if there is not period that can be returned given the parameters
    ''' to the call.</returns>
    <AutoComplete()>
    Function LatestPeriod(ByVal documentDate As Date) As IPSFNetDataItem Implements IPSFBO_Periods_Base.LatestPeriod

        ' The short overload never applies the user's access level.
        Return LatestPeriod(documentDate, False)

    End Function

    ''' <summary>
    ''' Returns the global register period
    ''' </summary>
    ''' <param name="forceToExist">When True the register period is returned even if it does not yet exist in the system.</param>
    ''' <returns>A period data item for the register period</returns>
    <AutoComplete()>
    Function RegisterPeriod(ByVal forceToExist As Boolean) As IPSFNetDataItem Implements IPSFBO_Periods_Base.RegisterPeriod
        ' Find the register period
        ' If forceToExist is true then return the register period even if isn't yet in the
        ' database, else return null if the register period is not in the DB

        Try
            Dim yearCode As String = String.Empty
            Dim periodCode As String = String.Empty

            ' With forceToExist False, a register period that is not in the database gives
            ' Nothing.
            If Not TheRegisterPeriod(periodCode, yearCode, forceToExist) Then
                Return Nothing
            Else
                Return Period(periodCode, yearCode)
            End If

        Finally
            CompleteTransaction(True)
        End Try
    End Function

    ''' <summary>
    ''' Returns the global register period
    ''' </summary>
    ''' <returns>A period data item for the register period</returns>
    <AutoComplete()>
    Function RegisterPeriod() As IPSFNetDataItem Implements IPSFBO_Periods_Base.RegisterPeriod

        ' Defaults to returning Nothing when the register period is not stored.
        Return RegisterPeriod(False)

    End Function

    ''' <summary>Returns a PERIOD data item that defines the period that is correct for use on a transaction originating in the
    ''' session company today.</summary>
    ''' <param name="applyUserRestriction">This flag can be used, if not in the administrator mode, to have the function
    ''' search for the latest period not merely in the year based on system wide access level, but at a level acceptable to
    ''' the currently logged on user.</param>
    ''' <returns>A period data item found or null if there is not period that can be returned given the parameters
    ''' to the call.</returns>
    <AutoComplete()>
    Function TodaysPeriod(ByVal applyUserRestriction As Boolean) As IPSFNetDataItem Implements IPSFBO_Periods_Base.TodaysPeriod

        Try
            If ContextUtilities.Session.InAdminMode Then applyUserRestriction = False

            ' Find today's period, returning information about the year and the period.
            ' If the applyUserRestriction is true then the period must be acceptable to the user
            ' at his Security level.

            Dim yearCode As String = String.Empty
            Dim periodCode As String = String.Empty

            If Not GetTodaysPeriod(periodCode, yearCode, applyUserRestriction) Then
                Return Nothing
            Else
                Return Period(periodCode, yearCode)
            End If

        Finally
            CompleteTransaction(True)
        End Try
    End Function

    ''' <summary>Returns a PERIOD data item that defines the period that is correct for use on a transaction originating in the
    ''' session company today.</summary>
    ''' <returns>A period data item found or null if there is not period that can be returned given the parameters
    ''' to the call.</returns>
    <AutoComplete()>
    Function TodaysPeriod() As IPSFNetDataItem Implements IPSFBO_Periods_Base.TodaysPeriod

        ' The short overload never applies the user's access level.
        Return TodaysPeriod(False)

    End Function

    ''' <summary>Returns a PERIOD data item for the specified period.</summary>
    ''' <param name="yearCode">The related YearCode</param>
    ''' <param name="periodCode">The Period</param>
    ''' <returns>A period data item tied to the specified period.</returns>
    ''' <remarks>This will return a data item positioned to a specific period.
    ''' The user logging in to operate in that period may not have normal access
    ''' to that period.
    ''' </remarks>
    <AutoComplete()>
    Function Period(ByVal yearCode As String _
                    , ByVal periodCode As String) As IPSFNetDataItem Implements IPSFBO_Periods_Base.Period

        Try
            ' No query runs here. The item is built from the two codes alone.
            Dim options As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_Period), False)

            With options
                .InitValue(1, yearCode)
                .InitValue(2, periodCode)

                ' The OK state marks the item as existing. If it is later modified and saved,
                ' UpdateData_Period sends it to Update_Period, never to Add_Period.
                .State = DataStates.PSFDS_OK
            End With

            Return options

        Finally
            CompleteTransaction(True)
        End Try
    End Function

    ''' <summary>Returns True if the specified period (or, without a period code, the year) is in use.</summary>
    ''' <param name="yearCode">The related YearCode</param>
    ''' <param name="periodCode">The Period</param>
    ''' <returns>True if at least one record refers to the period.</returns>
    <AutoComplete()>
    Function PeriodIsActive(ByVal yearCode As String _
                            , ByVal periodCode As String) As Boolean Implements IPSFBO_Periods_Base.PeriodIsActive

        ' Note: No transaction because nothing will be updated.

        Using sqlH As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            ' This only reads. The limit of one row and the constant field make the result 1 when
            ' any matching row exists.
            sqlH.NoTableLocks = True
            sqlH.AddStatement()
            sqlH.SetLimit(1)   ' In theory there could be more than one, but we only need to know if there is at least one

            ' If a period is provided then check to see if it is in the transactions table
            ' Otherwise, look for the year in the Periods table
            If Not String.IsNullOrWhiteSpace(periodCode) Then
                ' With a period code, activity means at least one [D_DETAILS] row posted to that
                ' year and period.
                sqlH.AddTable("[D_DETAILS]")
                sqlH.AddStatementPredicate("[PERIOD]=" & sqlH.AddParameter(periodCode))
            Else
                ' Without a period code, the year counts as active while [M_PERIOD] holds any
                ' period row for it. The year's own row has a NULL period and is excluded.
                ' Delete_Period relies on this to block deleting a year that still has periods.
                sqlH.AddTable("[M_PERIOD]")
                sqlH.AddStatementPredicate("[PERIOD] IS NOT NULL")
            End If

            sqlH.AddStatementPredicate("[YEARCODE]=" & sqlH.AddParameter(yearCode))
            sqlH.AddField("1")

            ' With per-company periods, both tables are limited to the active company.
            If ContextUtilities.Session.PeriodsByCompany() Then sqlH.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)

            ' Any value other than 1 means no row was found, so the period is reported as
            ' inactive.
            Return QueryDataItemInteger(sqlH) = 1 ' If record(s) found, then it is active.
        End Using

    End Function

    ''' <summary>
    ''' Checks the year only: true while the year has at least one period row.
    ''' </summary>
    Function PeriodIsActive(ByVal yearCode As String) As Boolean Implements IPSFBO_Periods_Base.PeriodIsActive
        Return PeriodIsActive(yearCode, String.Empty)
    End Function

    ''' <summary>Returns a PERIOD data item for the specified period.</summary>
    ''' <param name="periodId">Period ID</param>
    ''' <returns>A period data item tied to the specified period.</returns>
    ''' <remarks>This will return a data item positioned to a specific period.
    ''' The user logging in to operate in that period may not have normal access
    ''' to that period.
    ''' </remarks>
    <AutoComplete()> _
    Public Function Period(ByVal periodId As Integer) As IPSFNetDataItem Implements IPSFBO_Periods_Base.Period
        Try
            Dim options As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_Period), False)

            With options
                ' Only the ID is set. The year and period codes stay unset on this item.
                .InitValue(0, periodId)

                .State = DataStates.PSFDS_OK
            End With

            Return options

        Finally
            CompleteTransaction(True)
        End Try
    End Function

    ''' <summary>Returns a list of PERIOD data items.
    ''' <param name="filter">The WHERE clause for the search.</param>
    ''' <param name="order">The ORDER clause for the search.</param>
    ''' <param name="securityFilter">The security filter for the search.</param>
    ''' </summary>
    <AutoComplete()> _
    Public Function PeriodList(ByVal filter As String _
                                     , ByVal order As String _
                                     , ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Periods_Base.PeriodList

        ' Defining the statement for return and fields to return while also defining the security to be applied.
        Return CreateNewDataList(GetType(PSFCL_Periods) _
                                 , filter _
                                 , order _
                                 , False _
                                 , securityFilter)
    End Function

    <AutoComplete()> _
    Public Function PeriodList(ByVal filter As String _
                                     , ByVal order As String) As IPSFNetDataList Implements IPSFBO_Periods_Base.PeriodList

        ' The shorter overloads apply no security filter.
        Return PeriodList(filter, order, SecurityAccessFilter.ShowAll)
    End Function

    <AutoComplete()> _
    Public Function PeriodList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Periods_Base.PeriodList

        Return PeriodList(filter, String.Empty, SecurityAccessFilter.ShowAll)
    End Function

    <AutoComplete()> _
    Public Function PeriodList() As IPSFNetDataList Implements IPSFBO_Periods_Base.PeriodList

        Return PeriodList(String.Empty, String.Empty, SecurityAccessFilter.ShowAll)
    End Function

    ''' <summary>
    ''' Returns an additional where clause statement that defines security on periods
    ''' using the @PeriodSF in the package definitions.
    ''' </summary>
    ''' <returns>Also security clause for appending to package where clauses.</returns>
    <AutoComplete()> _
    Public Function PeriodSecFilter() As String Implements IPSFBO_Periods_Base.PeriodSecFilter

        Try

            If Not ContextUtilities.Session.InAdminMode Then
                ' Example: group access level 5 gives "([M_PERIOD].[ACCESS]<=5)". In admin mode
                ' the result is empty, so callers must handle an empty clause.
                Return String.Format("([M_PERIOD].[ACCESS]<={0})", ContextUtilities.Session.GroupAccessLevel)
            Else
                Return String.Empty
            End If

        Finally
            CompleteTransaction(True)
        End Try

    End Function

    <AutoComplete()> _
    Public Function CheckPeriod(ByVal yearCode As String _
                                , ByVal periodCode As String _
                                , ByVal applyUserRestrictions As Boolean) As PeriodTypes Implements IPSFBO_Periods_Base.CheckPeriod

        ' Admin mode always ignores the access level.
        If ContextUtilities.Session.InAdminMode Then applyUserRestrictions = False

        Using sqlH As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            sqlH.NoTableLocks = True
            sqlH.AddStatement()
            sqlH.AddTable("[M_PERIOD]")
            ' The query codes 1 and 2 are not the enum values: 1 maps to Register (2) and 2 maps
            ' to Normal (1). The Select below translates them, so the integer must not be cast
            ' directly.
            sqlH.AddField("CASE WHEN [PERIODEND] IS NULL THEN 1 ELSE 2 END")
            sqlH.AddStatementPredicate("[YEARCODE]" & _
                                       "=" & _
                                       sqlH.AddParameter(yearCode))
            If Not String.IsNullOrWhiteSpace(periodCode) Then
                sqlH.AddStatementPredicate("[PERIOD]" & _
                                           "=" & _
                                           sqlH.AddParameter(periodCode))
            Else
                ' Without a period code, this looks up the year's own row, which is stored with a
                ' NULL period.
                sqlH.AddStatementPredicate("[PERIOD] IS NULL")
            End If

            ' With the restriction on, periods above the user's group access level read as
            ' DoesNotExist.
            If applyUserRestrictions Then sqlH.AddAccessPredicate(ContextUtilities.Session.GroupAccessLevel)

            If ContextUtilities.Session.PeriodsByCompany() Then sqlH.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)

            Select Case QueryDataItemInteger(sqlH)
                Case 1
                    Return PeriodTypes.Register

                Case 2
                    Return PeriodTypes.Normal

                Case Else
                    ' No matching row, or any other value, is reported as DoesNotExist.
                    Return PeriodTypes.DoesNotExist

            End Select
        End Using

    End Function

    <AutoComplete()> _
    Public Function CheckPeriod(ByVal yearCode As String _
                                , ByVal periodCode As String) As PeriodTypes Implements IPSFBO_Periods_Base.CheckPeriod

        ' The shorter overloads never apply the access level. Add_Period relies on this, so a
        ' period hidden from the user still counts as a duplicate.
        Return CheckPeriod(yearCode, periodCode, False)
    End Function

    <AutoComplete()> _
    Public Function CheckPeriod(ByVal yearCode As String) As PeriodTypes Implements IPSFBO_Periods_Base.CheckPeriod
        Return CheckPeriod(yearCode, String.Empty, False)
    End Function

    ''' <summary>
    ''' Tests to see if the document date is within the specified yearcode/period date range. Special
    ''' rules apply to registry "fiscal periods" and other fiscal periods.
    ''' </summary>
    ''' <param name="yearCode">The yearcode of the test period (this cannot be empty or null)</param>
    ''' <param name="periodCode">The period code of the test period (can be null or empty is a year change) </param>
    ''' <param name="documentDate">The date of the object being committed to the system (using the system calendar)</param>
    ''' <param name="allowBeforePeriodStart">Forces the method to ignore the "before" status AND forces the method to ignore being before inferred periods</param>
    ''' <param name="allowAfterPeriodEnd">Forces the method to ignore being "after" the periods end</param>
    ''' <returns>Test results, True is the date is either within or close enough to be an accepted document date (as far as this method is concerned)</returns>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>If the allowBeforePeriodStart AND the allowAfterPeriodEnd are both true..</item>   
    ''' <item>  ..THEN the test returns true immediately.</item>   
    ''' <item>The indicated period must always exist.</item>
    ''' </list>   
    ''' </remarks>
    <AutoComplete()> _
    Public Function DateInPeriod(ByVal yearCode As String _
                                 , ByVal periodCode As String _
                                 , ByVal documentDate As Date _
                                 , ByVal allowBeforePeriodStart As Boolean _
                                 , ByVal allowAfterPeriodEnd As Boolean) As Boolean Implements IPSFBO_Periods_Base.DateInPeriod

        ' The year code is checked before any other argument or query.
        If String.IsNullOrWhiteSpace(yearCode) Then Throw New ArgumentException("A year code is required", "yearCode") ' Per the remarks

        ' No query runs on this path, so the period is not looked up.
        If allowBeforePeriodStart And allowAfterPeriodEnd Then Return True ' Per the remarks

        ' Reduce the document date to a date only value, (remove any time portions)
        documentDate = documentDate.Date

        Using sqlH As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

            ' Only the end date of the single matching row is needed.
            sqlH.AddBasicSelectStatement("[M_PERIOD]", 1, New String() {"[PERIODEND]"})
            sqlH.AddStatementPredicate("[YEARCODE]=" & sqlH.AddParameter(yearCode))

            If String.IsNullOrWhiteSpace(periodCode) Then
                sqlH.AddStatementPredicate("[PERIOD] IS NULL")

            Else
                sqlH.AddStatementPredicate("[PERIOD]=" & sqlH.AddParameter(periodCode))
            End If
            If ContextUtilities.Session.PeriodsByCompany() Then sqlH.AddCompanyPredicate(ContextUtilities.Session.Company)


            ' A register period is stored with a NULL end date, so it reads here as no date and
            ' returns False, the same as a missing row.
            Dim periodEnd As Date = QueryDataItemDate(sqlH)

            ' If the query above answers a Null (00:00:00.0000000) date, then there is no period, no need to continue.
            If periodEnd = Nothing Then Return False

            ' If the document date equals the period end, then it is within the period
            If documentDate = periodEnd Then Return True

            ' If the document date is after the period end, then it is a function of allowAfterPeriodEnd
            If documentDate > periodEnd Then Return allowAfterPeriodEnd

            ' If the document date is before the period end then it is a function of allowBeforePeriodStart
            If allowBeforePeriodStart Then Return True

            ' Test an "inferred period", a period without an explicit start date, which is every period except the register period
            ' and period 00 or 9x.
            If IsPeriodCodeSpecial(periodCode) OrElse PeriodCodeIsRegister(yearCode, periodCode) Then Return False

            ' Find the end of the preceding period; the document date must be after it.
            sqlH.Reset()
            ' There is no year predicate, so the preceding period can belong to an earlier year.
            ' Register rows have a NULL end and never match the "<" test.
            sqlH.AddBasicSelectStatement("[M_PERIOD]", 1, New String() {"[PERIODEND]"})

            If ContextUtilities.Session.PeriodsByCompany() Then sqlH.AddCompanyPredicate(ContextUtilities.Session.Company)
            sqlH.AddStatementPredicate("[PERIODEND]<" & sqlH.AddParameter(periodEnd))

            ' For a year-level row, only other year rows count as the preceding period. Otherwise
            ' periods 00 and 9x are skipped, as they are never inferred.
            If String.IsNullOrWhiteSpace(periodCode) Then
                sqlH.AddStatementPredicate("[PERIOD] IS NULL")
            Else
                sqlH.AddStatementPredicate("[PERIOD]<>'00'")
                sqlH.AddStatementPredicate("[PERIOD] NOT LIKE '9%'")
            End If
            ' With one row returned, the sort direction decides which earlier end date bounds the
            ' start. Example: a period ends 31 Mar and the previous one 28 Feb. Then 1 Mar is
            ' inside, but 28 Feb is not, because equality with the earlier end is excluded.
            sqlH.AddOrder("[PERIODEND]", True)
            periodEnd = QueryDataItemDate(sqlH)

            ' If there is no preceding period or the document date is beyond its end then true
            Return periodEnd = Nothing OrElse documentDate > periodEnd

        End Using
    End Function

    <AutoComplete()> _
    Public Function DateInPeriod(ByVal yearCode As String _
                                 , ByVal periodCode As String _
                                 , ByVal documentDate As Date) As Boolean Implements IPSFBO_Periods_Base.DateInPeriod
        Return DateInPeriod(yearCode, periodCode, documentDate, False, False)
    End Function

    <AutoComplete()> _
    Function Compare(ByVal yearCode1 As String _
                      , ByVal periodCode1 As String _
                      , ByVal yearCode2 As String _
                      , ByVal periodCode2 As String) As ComparisonResult Implements IPSFBO_Periods_Base.Compare
        Const firstIsLarger As Integer = 1

        ' Identical codes are Equal without a query, even when the period does not exist.
        If yearCode1 = yearCode2 AndAlso periodCode1 = periodCode2 Then
            Return ComparisonResult.[Equal]
        End If

        Using sqlH As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            sqlH.NoTableLocks = True
            sqlH.AddStatement()
            sqlH.SetLimit(1)
            sqlH.AddTable("[M_PERIOD]")
            ' The field is 1 only on the first period's row. Only the row that sorts first under
            ' PERIODEND, then PERIOD, is read, and ties on the end date are settled by the period
            ' code.
            sqlH.AddField(String.Format("CASE WHEN [YEARCODE]={0} AND [PERIOD]={1} THEN {2} ELSE {3} END", _
                                        sqlH.AddParameter(yearCode1), _
                                        sqlH.AddParameter(periodCode1), _
                                        sqlH.AddParameter(firstIsLarger), _
                                        sqlH.AddParameter(0)))
            sqlH.AddStatementPredicate(String.Format("[YEARCODE]={0} AND [PERIOD]={1}", _
                                                      sqlH.AddParameter(yearCode1), _
                                                      sqlH.AddParameter(periodCode1)))
            sqlH.AddStatementPredicate("OR", String.Format("[YEARCODE]={0} AND [PERIOD]={1}", _
                                                            sqlH.AddParameter(yearCode2), _
                                                            sqlH.AddParameter(periodCode2)))
            sqlH.AddOrder("[PERIODEND]", True)
            sqlH.AddOrder("[PERIOD]", True)

            If ContextUtilities.Session.PeriodsByCompany() Then sqlH.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)

            ' If that row is the second period, or neither period exists, the result is
            ' FirstIsLesser. If only the first period exists, the result is FirstIsGreater.
            If QueryDataItemInteger(sqlH) <> firstIsLarger Then
                Return ComparisonResult.FirstIsLesser
            Else
                Return ComparisonResult.FirstIsGreater
            End If
        End Using
    End Function

#End Region

#Region "ValidateData Methods"

    ''' <summary>Validates that the indicated list of defined data objects contains appropriate data for its
    ''' update. Unless otherwise noted, individual data items may be validated more than once so multiple item
    ''' validations should be idempotent. That is, two (or more) validations of an individual data item should
    ''' return the same result and not change the content of the data item.</summary>
    ''' <param name="dataList">The list of data items to test for compliance</param>
    ''' <returns>OK if validation succeeds (or if there is no data). FatalError if the request fails.</returns>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>If the validation fails then errors are logged that characterize the failure</item>
    ''' </list>
    ''' </remarks>
    <AutoComplete()> _
    Public Overrides Function ValidateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult
        Errors.BeginUse()
        Try

            ' A missing list is fatal, while an empty list is fine.
            If (dataList Is Nothing) Then
                ' No data is very wrong.
                Errors.LogError(1041)
                Return StatusUpdateResult.FatalError

            ElseIf (dataList.Count = 0) Then
                ' No data nothing more to do. Validation OK
                Return StatusUpdateResult.OK

            Else
                Dim status As StatusUpdateResult = StatusUpdateResult.OK

                ' Validate each of the data items and track the return codes.
                For rowIndex As Integer = 0 To dataList.Count - 1

                    ' Every item is validated even after a failure, so all errors are logged in
                    ' one pass.
                    SetUpdateResult(status, ValidateData(dataList.Item(rowIndex)))

                Next

                Return status

            End If

        Finally
            Errors.EndUse()
        End Try

    End Function

    ''' <summary>Validates that the indicated data object contains appropriate data for its
    ''' update. Unless otherwise noted, individual data items may be validated more than once so multiple item
    ''' validations should be idempotent. That is, two (or more) validations of an individual data item should
    ''' return the same result and not change the content of the data item.</summary>
    ''' <param name="dataItem">The data item to test for compliance</param>
    ''' <returns>OK if validation succeeds (or if there is no data). FatalError if the request fails.</returns>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>If the validation fails then errors are logged that characterize the failure</item>
    ''' </list>
    ''' </remarks>
    <AutoComplete()> _
    Public Overrides Function ValidateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult
        Errors.BeginUse()
        Try

            ' A null item logs 1043, distinct from the 1041 for a null list.
            If (dataItem Is Nothing) Then
                ' No data is very wrong.
                Errors.LogError(1043)
                Return StatusUpdateResult.FatalError

            ElseIf ((dataItem.State = DataStates.PSFDS_ERROR) OrElse _
                    (dataItem.State = DataStates.PSFDS_UNAVAILABLE) OrElse _
                    (dataItem.State = DataStates.PSFDS_NOTSET)) Then
                ' There is NO VALID DATA
                Errors.LogError(1063, dataItem.DataType, dataItem.State)
                Return StatusUpdateResult.FatalError

            Else
                ' A "normal" request.
                CheckObjectUpdateableState(dataItem)

                ' Loop prevention. If a dataItem is validated, then disregard revalidate requests.
                If dataItem.Validated Then
                    Return StatusUpdateResult.OK
                Else
                    Dim actionResult As StatusUpdateResult
                    ' An unknown data type stays fatal after error 1044 is logged.
                    actionResult = StatusUpdateResult.FatalError

                    ' Data item validation is type specific.
                    Select Case dataItem.DataType
                        Case DataTypes.PSFDT_PERIOD

                            actionResult = ValidateData_Period(dataItem)

                        Case Else
                            ' Unknown SINGLE item object.
                            Errors.LogError(1044, dataItem.DataType)
                    End Select
                    ' The item is validated only if the validation was successful.
                    dataItem.Validated = (actionResult = StatusUpdateResult.OK)
                    ' Failed items stay unvalidated and are checked again on the next call.
                    Return actionResult

                End If
            End If

        Finally
            Errors.EndUse()
        End Try

    End Function

#End Region

    ''' <summary>
    ''' DoesNotExist is 0, the default. These values differ from the codes returned by the SQL in
    ''' CheckPeriod.
    ''' </summary>
    Public Enum PeriodTypes As Integer
        DoesNotExist = 0
        Normal = 1
        Register = 2
    End Enum

End Class
