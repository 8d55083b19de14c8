' Checks a purchasing, distribution or accounts document against configured budgets, and creates,
' lists, checks and validates budgets and budget profiles. CheckDocument drives the check in
' stages that share one in-memory XML document of totals, keyed by nominal or ledger, account,
' year, period and budget code. It first adds the document's own line or split amounts, then
' posted balances, then commitments from other documents, and finally compares each total with its
' period and year-to-date budget limits. Per user group and document status, settings decide
' whether a breach is ignored, logged as a warning, or logged as an error. The result status is
' taken from the counts in the shared Errors collection, which each check clears first.
Imports MELRETIX.MELRETIXAccess
Imports MELRETIXNet.Framework
Imports System.Data.SqlClient
Imports System.EnterpriseServices
Imports System.Globalization
Imports System.Xml

''' <summary>
''' Business object for budgets and budget profiles; every public member ends its work through
''' AutoComplete or CompleteTransaction(True), and most database reads set NoTableLocks.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
<Transaction(TransactionOption.NotSupported)> _
<MELRETIXContext()> _
Public Class PSFBO_Budgets_Base
    Inherits MELRETIXBusinessObjectBase
    Implements IPSFBO_Budgets_Base

#Region "Public enumerations"

    ''' <summary>
    ''' How a budget breach is treated: None skips the check, Check logs a warning, Enforce logs an
    ''' error; budchkUnspecified is only a starting value before the settings are read.
    ''' </summary>
    Public Enum BudCheckSettings
        budchkNone
        budchkCheck
        budchkEnforce
        budchkUnspecified = 999
    End Enum

    ''' <summary>
    ''' Overall result of CheckDocument, derived from the warning and error counts it leaves behind.
    ''' </summary>
    Public Enum BUDSTATUS
        BC_OK
        BC_WARNINGS
        BC_ERRORS
    End Enum

#End Region

#Region "Private enumerations"

    ''' <summary>
    ''' Whether actual balances for the register period are added to the balance sums, taken from
    ''' the INCLUDE_REGISTER setting.
    ''' </summary>
    Private Enum BudgetCheckRegisterOptions
        Exclude
        Include
    End Enum

    ''' <summary>
    ''' Year-to-date span: Standard sums periods up to and including the checked one, All sums the
    ''' whole year.
    ''' </summary>
    Private Enum BudgetCheckYtdModes
        Standard
        All
    End Enum

    ''' <summary>
    ''' Message numbers for the texts in MelretixErrors.resx.
    ''' </summary>
    Private Enum MsgNos
        Msg_BudCheck_LedgerAccountPeriod = 3000
        Msg_BudCheck_LedgerAccountPeriodThreshold = 3001
        Msg_BudCheck_LedgerAccountYearPeriod = 3002
        Msg_BudCheck_LedgerAccountYearPeriodThreshold = 3003
        Msg_BudCheck_NominalPeriod = 3004
        Msg_BudCheck_NominalPeriodThreshold = 3005
        Msg_BudCheck_NominalYearPeriod = 3006
        Msg_BudCheck_NominalYearPeriodThreshold = 3007
        Msg_BudgetProfile_EntryModeMissingOrWrong = 3008
        Msg_BudgetProfile_NameNotPresent = 3009
        Msg_Budget_CheckDate_NoPeriodFound = 3010
        Msg_Budget_CheckDocTooBig = 3011
        Msg_Budget_NameNotPresent = 3012
        Msg_Generic_BadDataItemState = 3013
        Msg_Generic_InvalidAccessLevel = 3014
        Msg_Generic_NothingSupplied = 3015
        Msg_Generic_UnknownException = 3016
        Msg_Generic_ValidationUnsupported = 3017
    End Enum

#End Region

#Region "Private constants"

    ''' <summary>
    ''' Element and attribute names for the totals document; each V element is one budget bucket
    ''' holding the period total in v and the year-to-date total in vy.
    ''' </summary>
    Private Const NodeValue As String = "V"
    Private Const AttValue As String = "v"
    Private Const AttValueYtd As String = "vy"
    Private Const AttType As String = "t"
    Private Const AttBudget As String = "b"
    Private Const AttNominal As String = "n"
    Private Const AttLedger As String = "l"
    Private Const AttAccount As String = "a"
    Private Const AttYear As String = "y"
    Private Const AttPeriod As String = "p"

    ''' <summary>
    ''' Valid profile entry modes; a value passes validation when it occurs inside this string,
    ''' ignoring case.
    ''' </summary>
    Private Const EntryModes As String = "PW"

    ''' <summary>
    ''' Key name in D_NOMKEYS that marks the nominals taking part in ledger/account-level checking.
    ''' </summary>
    Private Const BudgetCheckIndex As String = "BUDGETCHECK"

    ''' <summary>
    ''' The limit lookups return this when no budget row exists. Decimal.MinValue is the
    ''' project's no-value marker.
    ''' </summary>
    Private Const CDecimal_Unknown As Decimal = Decimal.MinValue

#End Region

#Region "Constructor"

    Public Sub New()
    End Sub

#End Region

#Region "Poor man's destructor"

    Protected Overrides Sub Cleanup()
    End Sub

#End Region

#Region "Private properties"

    ''' <summary>
    ''' Read on every access; only the exact, case-sensitive value ALL selects the whole-year mode,
    ''' and anything else, including a missing setting, gives Standard.
    ''' </summary>
    Private ReadOnly Property BudgetCheckYtdMode() As BudgetCheckYtdModes
        Get
            If String.Compare(GetCachedGlobalSetting("MELRETIX_BUDCHECK", "YTD_MODE"), "ALL") = 0 Then
                Return BudgetCheckYtdModes.All
            Else
                Return BudgetCheckYtdModes.Standard
            End If
        End Get
    End Property

    ''' <summary>
    ''' Compared ignoring case, so yes or Yes also turns the register period on.
    ''' </summary>
    Private ReadOnly Property BudgetCheckRegisterOption() As BudgetCheckRegisterOptions
        Get
            If String.Equals(GetCachedGlobalSetting("MELRETIX_BUDCHECK", "INCLUDE_REGISTER"), "YES", StringComparison.OrdinalIgnoreCase) Then
                Return BudgetCheckRegisterOptions.Include
            Else
                Return BudgetCheckRegisterOptions.Exclude
            End If
        End Get
    End Property

    ''' <summary>
    ''' Case-sensitive match on YES; this flag switches the grouping, balance, limit and commitment
    ''' queries from nominal to ledger wherever an account is present.
    ''' </summary>
    Private ReadOnly Property BudgetCheckAtLedgerAccountLevel() As Boolean
        Get
            Return (String.Compare(GetCachedGlobalSetting("MELRETIX_BUDCHECK", "LEDGER_ACCOUNT_MODE"), "YES") = 0)
        End Get
    End Property

#End Region

#Region "Private static methods"

    ''' <summary>
    ''' Reads the budget settings for the document type, status and the session's user group from
    ''' DP_DOCUSERSTATUS; the return value governs period checks, while the ByRef outputs carry the
    ''' document amount limit, the threshold percentage and the year-to-date mode.
    ''' </summary>
    Private Shared Function GetBudgetCheckSettings( _
     ByVal documentTypeCode As String, _
     ByVal statusCode As String, _
     ByRef maxAmount As Decimal, _
     ByRef threshold As Decimal, _
     ByRef yearToDateBudget As BudCheckSettings) _
     As BudCheckSettings

        ' Any BUDGET value other than C or E leaves the period mode at None.
        Dim retvalue As BudCheckSettings = BudCheckSettings.budchkNone

        Using da As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            da.AddStatement()
            da.NoTableLocks = True
            da.AddTable("[DP_DOCUSERSTATUS]")
            da.AddStatementPredicate(String.Format("[DOCTYPE]={0} AND [POPSTATUS]={1} AND [SQSUSERGROUP]={2}", _
             da.AddParameter(documentTypeCode), _
             da.AddParameter(statusCode), _
             da.AddParameter(ContextUtilities.Session.UserGroup)))
            da.AddField("[BUDGET],[AMOUNT],[THRESHOLD],[YTD_BUDGET]")

            Using ds As DataSet = QueryDataSet(da)
                Select Case CUtils.DsFieldString(ds, "BUDGET")
                    Case "C"
                        retvalue = BudCheckSettings.budchkCheck
                    Case "E"
                        retvalue = BudCheckSettings.budchkEnforce
                End Select

                Select Case CUtils.DsFieldString(ds, "YTD_BUDGET")
                    Case "C"
                        yearToDateBudget = BudCheckSettings.budchkCheck
                    Case "E"
                        yearToDateBudget = BudCheckSettings.budchkEnforce
                    Case Else
                        yearToDateBudget = BudCheckSettings.budchkNone
                End Select

                ' The amount and threshold are only read when some check is active; otherwise they
                ' are reset so that a zero limit skips the document-total check and a threshold of
                ' 100 skips the threshold checks.
                If retvalue <> BudCheckSettings.budchkNone OrElse yearToDateBudget <> BudCheckSettings.budchkNone Then
                    maxAmount = CUtils.DsFieldDecimal(ds, "AMOUNT")
                    threshold = CUtils.DsFieldDecimal(ds, "THRESHOLD")
                Else
                    maxAmount = 0
                    threshold = 100
                End If
            End Using
        End Using

        Return retvalue

    End Function

    ''' <summary>
    ''' Sums one detail field over all document lines, choosing the field by application mode: home
    ''' value in accounts, total amount in distribution, total cost in purchasing; any other mode
    ''' returns 0.
    ''' </summary>
    Private Shared Function GetDocTotal(ByVal documentDataItem As IPSFNetDataItem) As Decimal
        If documentDataItem Is Nothing Then Return 0

        Dim total As Decimal = 0
        Dim list As IPSFNetDataList = documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)

        Select Case ContextUtilities.Session.AppMode
            Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                For n As Integer = 0 To list.Count - 1
                    total += CUtils.DataValueAsDecimal(list.Item(n), PSFCI_DocumentDetail.FieldIndices.ciValue_Home)
                Next
            Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                For n As Integer = 0 To list.Count - 1
                    total += CUtils.DataValueAsDecimal(list.Item(n), PSFCI_DocumentDetail.FieldIndices.ciTotalAmount)
                Next
            Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
                For n As Integer = 0 To list.Count - 1
                    total += CUtils.DataValueAsDecimal(list.Item(n), PSFCI_DocumentDetail.FieldIndices.ciTotalCost)
                Next
            Case Else
                ' NOP
        End Select

        ' The detail list is released before returning; only the summed decimal leaves this
        ' method.
        FreeObject(list, False)

        Return total
    End Function

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Adds value and valueYtd to the totals node for one budget bucket, creating the node on first
    ''' use; every stage of CheckDocument accumulates through this method so that all amounts for a
    ''' bucket end up on one element.
    ''' </summary>
    Private Sub LogBudAmt2Xml( _
     ByVal xmlTotals As XmlDocument, _
     ByVal nominalCode As String, _
     ByVal ledgerCode As String, _
     ByVal accountCode As String, _
     ByVal budgetCode As String, _
     ByVal yearCode As String, _
     ByVal periodCode As String, _
     ByVal value As Decimal, _
     ByVal valueYtd As Decimal)

        ' Without a nominal or budget code there is no bucket to charge, so the amount is dropped.
        If String.IsNullOrWhiteSpace(nominalCode) OrElse String.IsNullOrWhiteSpace(budgetCode) Then
            Return
        End If

        ' Zero amounts would not change any total, so no empty node is created for them.
        If value = Decimal.Zero AndAlso valueYtd = Decimal.Zero Then
            Return
        End If

        Trace.WriteLine(String.Format("__LogBudAmt2Xml: n={0} l={1} a={2} y={3} p={4}, v={5} yv={6}", nominalCode, ledgerCode, accountCode, yearCode, periodCode, value, valueYtd), TraceCategory)

        ' Codes are upper-cased before matching and storing, so the same code entered in different
        ' case lands on one node.
        budgetCode = CUtils.MakeUpper(budgetCode)
        nominalCode = CUtils.MakeUpper(nominalCode)
        ledgerCode = CUtils.MakeUpper(ledgerCode)
        accountCode = CUtils.MakeUpper(accountCode)
        yearCode = CUtils.MakeUpper(yearCode)
        periodCode = CUtils.MakeUpper(periodCode)

        ' Builds an XPath predicate for the bucket; in ledger/account mode with an account, the
        ' match uses the ledger instead of the nominal, so several nominals posting to the same
        ' ledger and account share one node, which keeps the nominal of whichever arrived first.
        Dim sb As New Text.StringBuilder(256)
        sb.Append(NodeValue)
        sb.Append("[@")
        If BudgetCheckAtLedgerAccountLevel AndAlso Not String.IsNullOrWhiteSpace(accountCode) Then
            sb.Append(AttLedger)
            sb.Append(" = ")
            sb.Append(CUtils.XmlMatchValue(ledgerCode))
        Else
            sb.Append(AttNominal)
            sb.Append(" = ")
            sb.Append(CUtils.XmlMatchValue(nominalCode))
        End If
        sb.Append(" and @")
        sb.Append(AttYear)
        sb.Append(" = ")
        sb.Append(CUtils.XmlMatchValue(yearCode))
        sb.Append(" and @")
        sb.Append(AttPeriod)
        sb.Append(" = ")
        sb.Append(CUtils.XmlMatchValue(periodCode))
        ' Account buckets are typed A and nominal buckets N, so an account-level amount and a
        ' nominal-only amount for the same nominal stay on separate nodes.
        If Not String.IsNullOrWhiteSpace(accountCode) Then
            sb.Append(" and @")
            sb.Append(AttAccount)
            sb.Append(" = ")
            sb.Append(CUtils.XmlMatchValue(accountCode))
            sb.Append(" and @")
            sb.Append(AttType)
            sb.Append(" = ")
            sb.Append(CUtils.XmlMatchValue("A"))
        Else
            sb.Append(" and @")
            sb.Append(AttType)
            sb.Append(" = ")
            sb.Append(CUtils.XmlMatchValue("N"))
        End If
        sb.Append(" and @")
        sb.Append(AttBudget)
        sb.Append(" = ")
        sb.Append(CUtils.XmlMatchValue(budgetCode))
        sb.Append("]")

        Dim node As XmlElement = xmlTotals.DocumentElement.SelectSingleNode(sb.ToString())

        If node Is Nothing Then
            ' New nodes start with v set to 0 and no vy attribute; the reads below treat a missing
            ' or empty attribute as 0.
            node = xmlTotals.DocumentElement.AppendChild(xmlTotals.CreateElement(NodeValue))
            node.SetAttribute(AttValue, "0")
            node.SetAttribute(AttNominal, nominalCode)
            node.SetAttribute(AttLedger, ledgerCode)
            If Not String.IsNullOrWhiteSpace(accountCode) Then
                node.SetAttribute(AttType, "A")
                node.SetAttribute(AttAccount, accountCode)
            Else
                node.SetAttribute(AttType, "N")
            End If
            node.SetAttribute(AttYear, yearCode)
            node.SetAttribute(AttPeriod, periodCode)
            node.SetAttribute(AttBudget, budgetCode)
        End If

        ' Running totals are kept as invariant-culture strings; for example a node holding 150
        ' that receives 50 is rewritten as 200, whatever the session culture.
        Dim amount As Decimal = CUtils.StrAsDec(node.GetAttribute(AttValue), 0)
        amount += value
        node.SetAttribute(AttValue, amount.ToString(CultureInfo.InvariantCulture))

        amount = CUtils.StrAsDec(node.GetAttribute(AttValueYtd), 0)
        amount += valueYtd
        node.SetAttribute(AttValueYtd, amount.ToString(CultureInfo.InvariantCulture))

    End Sub

    ''' <summary>
    ''' Sums posted values from D_DETAILS for one bucket with TRANSACTIONTYPE 0, for the given
    ''' period or for the year to date, and optionally for the register period as well.
    ''' </summary>
    Private Function GetBalanceValue( _
     ByVal nominal As String, _
     ByVal ledger As String, _
     ByVal account As String, _
     ByVal year As String, _
     ByVal period As String, _
     ByVal yearToDate As Boolean) As Decimal

        ' True unless the year is blank while a period is given; in that one case no year or
        ' period filter is added at all.
        Dim includeYearPeriod As Boolean = (Not String.IsNullOrWhiteSpace(year) OrElse String.IsNullOrWhiteSpace(period))

        Using da As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            da.AddStatement()
            da.NoTableLocks = True
            da.SetLimit(1)

            da.AddTable("[D_DETAILS]", "[D]")
            da.AddField("SUM([D].[VALUE])")
            da.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany, "[D]")

            ' Mirrors the bucket key used by LogBudAmt2Xml: ledger in ledger/account mode with an
            ' account, otherwise nominal.
            If BudgetCheckAtLedgerAccountLevel AndAlso Not String.IsNullOrWhiteSpace(account) Then
                da.AddStatementPredicate("[D].[LEDGER]=" & da.AddParameter(ledger))
            Else
                da.AddStatementPredicate("[D].[NOMINAL]=" & da.AddParameter(nominal))
            End If

            If Not String.IsNullOrWhiteSpace(account) Then
                da.AddStatementPredicate("[D].[ACCOUNT]=" & da.AddParameter(account))
            End If

            If includeYearPeriod Then
                ' The period filters go into a grouped predicate so that the register-period
                ' branch below can be OR-ed in without loosening the other conditions.
                Dim p As Integer = da.AddStatementPredicate("AND", "PH")
                If yearToDate Then
                    ' For year to date, All takes every period of the year, Standard only periods
                    ' up to and including the checked one; for example period 3 covers periods 1
                    ' to 3.
                    If BudgetCheckYtdMode = BudgetCheckYtdModes.All Then
                        da.AddPredicate(p, "AND", String.Format("[D].[YEARCODE]={0}", da.AddParameter(year)))
                    Else
                        da.AddPredicate(p, "AND", String.Format("[D].[YEARCODE]={0} AND [D].[PERIOD]<={1}", da.AddParameter(year), da.AddParameter(period)))
                    End If
                Else
                    Dim subp As Integer
                    ' A blank year or period is matched against NULL columns rather than ignored,
                    ' so a blank period selects only rows without a period.
                    If Not String.IsNullOrWhiteSpace(year) Then
                        subp = da.AddPredicate(p, "AND", "[D].[YEARCODE]=" & da.AddParameter(year))
                    Else
                        subp = da.AddPredicate(p, "AND", "[D].[YEARCODE] IS NULL")
                    End If
                    If Not String.IsNullOrWhiteSpace(period) Then
                        da.AddPredicate(subp, "AND", "[D].[PERIOD]=" & da.AddParameter(period))
                    Else
                        da.AddPredicate(subp, "AND", "[D].[PERIOD] IS NULL")
                    End If
                End If

                If BudgetCheckRegisterOption = BudgetCheckRegisterOptions.Include Then
                    Dim registerYear As String = String.Empty
                    Dim registerPeriod As String = String.Empty
                    ' The register year and period are added as an alternative only when
                    ' TheRegisterPeriod finds them; otherwise the group keeps just the checked
                    ' period.
                    If TheRegisterPeriod(registerYear, registerPeriod, True) Then
                        Dim subp As Integer = da.AddPredicate(p, "OR", "[D].[YEARCODE]=" & da.AddParameter(registerYear))
                        da.AddPredicate(subp, "AND", "[D].[PERIOD]=" & da.AddParameter(registerPeriod))
                    End If
                End If
            End If

            ' In ledger/account mode the join keeps only nominals flagged under BudgetCheckIndex,
            ' the same set IncludeNominalInBudgetCheck admits.
            If BudgetCheckAtLedgerAccountLevel Then
                da.AddJoin(MelretixSqlHelper.JoinType.Inner, "[D_NOMKEYS]", "[I]")
                da.AddJoinPredicate("[I].[KEYNAME]=" & da.AddParameter(BudgetCheckIndex))
                da.AddJoinPredicate("[I].[NOMINAL]=[D].[NOMINAL]")
                da.AddJoinPredicate("[I].[COMPANYCODE]=[D].[COMPANYCODE]")
            End If

            da.AddStatementPredicate("[D].[TRANSACTIONTYPE]=" & da.AddParameter(0))

            Return QueryDataItemDecimal(da)
        End Using

    End Function

    ''' <summary>
    ''' Looks up the budget amount for one bucket in M_APBUDGET when an account is given, otherwise
    ''' in M_NPBUDGET, for the period or year to date; defaultValue is returned when no row matches.
    ''' </summary>
    Private Function GetBudgetLimit( _
     ByVal nominal As String, _
     ByVal ledger As String, _
     ByVal account As String, _
     ByVal budgetCode As String, _
     ByVal year As String, _
     ByVal period As String, _
     ByVal yearToDate As Boolean, _
     ByVal defaultValue As Decimal) _
     As Decimal

        ' Ledger-level grouping only applies when an account is present, matching the bucket keys
        ' built in LogBudAmt2Xml.
        Dim budgetByLedgerAccount As Boolean = (BudgetCheckAtLedgerAccountLevel AndAlso Not String.IsNullOrWhiteSpace(account))

        Using da As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

            da.AddStatement()
            da.NoTableLocks = True

            If Not String.IsNullOrWhiteSpace(account) Then
                da.AddTable("[M_APBUDGET]", "[B]")
            Else
                da.AddTable("[M_NPBUDGET]", "[B]")
            End If

            ' Year to date and ledger grouping can match several budget rows, so their balances
            ' are summed; a single-period nominal lookup reads the one balance directly.
            If yearToDate OrElse budgetByLedgerAccount Then
                da.AddField("SUM([B].[BALANCE]) [BALANCE]")
            Else
                da.AddField("[B].[BALANCE]")
            End If

            da.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany, "[B]")

            If budgetByLedgerAccount Then
                da.AddStatementPredicate("[B].[LEDGER]=" & da.AddParameter(ledger))
                ' Limits only count budget rows for nominals flagged under BudgetCheckIndex, so
                ' the limit covers the same nominals as the actual and commitment sums.
                da.AddJoin(MelretixSqlHelper.JoinType.Inner, "[D_NOMKEYS]", "[I]")
                da.AddJoinPredicate("[I].[KEYNAME]=" & da.AddParameter(BudgetCheckIndex))
                da.AddJoinPredicate("[I].[COMPANYCODE]=[B].[COMPANYCODE] AND [I].[NOMINAL]=[B].[NOMINAL]")
            Else
                da.AddStatementPredicate("[B].[NOMINAL]=" & da.AddParameter(nominal))
            End If

            da.AddStatementPredicate("[B].[BUDGETCODE]=" & da.AddParameter(budgetCode))

            If Not String.IsNullOrWhiteSpace(account) Then
                da.AddStatementPredicate("[B].[ACCOUNT]=" & da.AddParameter(account))
            End If

            ' Uses the same year and period rules as GetBalanceValue, so limit and spending cover
            ' the same span.
            If yearToDate Then
                If BudgetCheckYtdMode = BudgetCheckYtdModes.All Then
                    da.AddStatementPredicate(String.Format("[B].[YEARCODE]={0}", da.AddParameter(year)))
                Else
                    da.AddStatementPredicate(String.Format("[B].[YEARCODE]={0} AND [B].[PERIOD]<={1}", da.AddParameter(year), da.AddParameter(period)))
                End If
            Else
                If Not String.IsNullOrWhiteSpace(year) Then
                    da.AddStatementPredicate("[B].[YEARCODE]=" & da.AddParameter(year))
                Else
                    da.AddStatementPredicate("[B].[YEARCODE] IS NULL")
                End If
                If Not String.IsNullOrWhiteSpace(period) Then
                    da.AddStatementPredicate("[B].[PERIOD]=" & da.AddParameter(period))
                Else
                    da.AddStatementPredicate("[B].[PERIOD] IS NULL")
                End If
            End If

            ' CheckDocument passes CDecimal_Unknown here, so no row means the bucket is skipped
            ' rather than compared with zero.
            Dim retvalue As Decimal = QueryDataItemDecimal(da, defaultValue)

            Trace.WriteLine(String.Format("__GetBudgetLimit: n={0} l={1} a={2} y={3} p={4} ytd={5}  => {6}", nominal, ledger, account, year, period, yearToDate, retvalue), TraceCategory)

            Return retvalue
        End Using

    End Function

#End Region

#Region "Private methods ... validation"

    ''' <summary>
    ''' Checks a budget item's code and access level; items that are Nothing or marked for deletion
    ''' pass without checks.
    ''' </summary>
    Private Function ValidateData_Budget(ByVal budgetDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim retvalue As StatusUpdateResult = StatusUpdateResult.OK

        Try
            ' Each BeginUse is matched by EndUse in Finally, including the early returns below.
            Errors.BeginUse()

            If budgetDataItem Is Nothing Then Return retvalue
            If budgetDataItem.State = DataStates.PSFDS_FORDELETION Then Return retvalue

            ' ValidateData_Budget() already incurred by the time we get here:
            ' * Mandatory data is present
            ' Still outstanding:
            ' * The budget code has to be unique - we will check this in SaveData_Budget() for obvious reasons.

            ' Name has to be present

            If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(budgetDataItem, PSFCI_Budget.FieldIndices.ciCode)) Then
                Errors.LogError(MsgNos.Msg_Budget_NameNotPresent)
                SetUpdateResult(retvalue, StatusUpdateResult.FatalError)
            End If

            ' Access level has to be between 0 and the group access level;

            Dim accessLevel As Integer = CUtils.DataValueAsInt(budgetDataItem, PSFCI_Budget.FieldIndices.ciAccess)

            ' Both checks run, so one item can log both errors; for example an access level of 7
            ' against a group access level of 5 is rejected, as is any negative level.
            If accessLevel < 0 OrElse accessLevel > ContextUtilities.Session.GroupAccessLevel Then
                Errors.LogError(MsgNos.Msg_Generic_InvalidAccessLevel, accessLevel, ContextUtilities.Session.GroupAccessLevel)
                SetUpdateResult(retvalue, StatusUpdateResult.FatalError)
            End If

        Catch ex As MelretixDataAccessLayerException
            CUtils.TraceException(ex)
            Errors.LogException(ex)
            retvalue = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, MsgNos.Msg_Generic_UnknownException)
            retvalue = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try

        Return retvalue
    End Function

    ''' <summary>
    ''' Checks a profile item's name and entry mode; items that are Nothing or marked for deletion
    ''' pass without checks.
    ''' </summary>
    Private Function ValidateData_BudgetProfile(ByVal profileDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim retvalue As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If profileDataItem Is Nothing Then Return retvalue
            If profileDataItem.State = DataStates.PSFDS_FORDELETION Then Return retvalue

            ' ValidateData_BudgetProfile() already incurred by the time we get here:
            ' * Mandatory data is present
            ' Still outstanding:
            ' * The profile code has to be unique - we will check this in SaveData_BudgetProfile() for obvious reasons.

            ' Name has to be present

            If String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(profileDataItem, PSFCI_BudgetProfile.FieldIndices.ciProfile)) Then
                Errors.LogError(MsgNos.Msg_BudgetProfile_NameNotPresent)
                SetUpdateResult(retvalue, StatusUpdateResult.FatalError)
            End If

            ' Entrymode has to be present

            Dim entryMode As String = CUtils.DataValueAsStr(profileDataItem, PSFCI_BudgetProfile.FieldIndices.ciEntryMode)

            ' A bad entry mode is only a recoverable error, unlike a missing name; for example a
            ' lowercase w is accepted, while X gives -1 from IndexOf and is rejected.
            If String.IsNullOrEmpty(entryMode) OrElse EntryModes.IndexOf(entryMode, StringComparison.OrdinalIgnoreCase) < 0 Then
                Errors.LogError(MsgNos.Msg_BudgetProfile_EntryModeMissingOrWrong, entryMode)
                SetUpdateResult(retvalue, StatusUpdateResult.RecoverableError)
            End If

        Catch ex As MelretixDataAccessLayerException
            CUtils.TraceException(ex)
            Errors.LogException(ex)
            retvalue = StatusUpdateResult.FatalError
        Catch ex As Exception
            CUtils.TraceException(ex)
            Errors.LogException(ex, MsgNos.Msg_Generic_UnknownException)
            retvalue = StatusUpdateResult.FatalError
        Finally
            Errors.EndUse()
        End Try

        Return retvalue

    End Function

#End Region

#Region "IPSFBO_Budgets_Base"

    ''' <summary>
    ''' The default budget code from the string parameters, or empty in FIN mode, where no budget
    ''' checking happens.
    ''' </summary>
    Public ReadOnly Property DefaultBudget() As String Implements IPSFBO_Budgets_Base.DefaultBudget
        Get
            Try
                If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_FIN Then
                    Return String.Empty
                End If
                Return ValueOfStringParameter(PSFBO_Params_Base.MELRETIXStringParams.PK_DEFAULT_BUDGET)
            Finally
                CompleteTransaction(True)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the whole budget check for one document and returns OK, WARNINGS or ERRORS from the
    ''' messages it logs.
    ''' </summary>
    <AutoComplete()> _
    Public Function CheckDocument( _
     ByVal documentDataItem As IPSFNetDataItem) As BUDSTATUS _
     Implements IPSFBO_Budgets_Base.CheckDocument

        ' A missing document, or FIN mode, returns OK at once without clearing earlier messages.
        If documentDataItem Is Nothing OrElse ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_FIN Then Return BUDSTATUS.BC_OK

        ' Cleared here because the result at the end is taken from the error and warning counts.
        Errors.Clear()
        Dim doProcess As Boolean = True

        '
        ' Check if there are any budgets to bother with
        '

        Dim documentType As String = CUtils.DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciDocType)
        Dim docNum As Integer = CUtils.DataValueAsInt(documentDataItem, PSFCI_Document.FieldIndices.ciDocNum)
        Dim statusCode As String = CUtils.DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciOpStatus)
        Dim year As String = CUtils.DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciDocYear)
        Dim period As String = CUtils.DataValueAsStr(documentDataItem, PSFCI_Document.FieldIndices.ciDocPeriod)
        Dim docDate As Date = CUtils.DataValueAsDate(documentDataItem, PSFCI_Document.FieldIndices.ciDocDate)

        ' Read once and used by the commitment and comparison stages; GetBalanceValue and
        ' GetBudgetLimit read the setting again themselves.
        Dim ledgerAccountMode As Boolean = Me.BudgetCheckAtLedgerAccountLevel

        '
        ' A bit hacky - currently doesn't use year/monthcode - get the current open year/period.
        '

        If String.IsNullOrWhiteSpace(year) AndAlso _
         Not GetTodaysPeriod(year, period, True) AndAlso _
         Not TheLatestPeriod(docDate, year, period, True) Then

            ' No year was on the document and neither today's period nor the latest period for the
            ' document date was found; this error alone makes the result ERRORS, and the blank
            ' year and period stop processing below.
            Errors.LogError(MsgNos.Msg_Budget_CheckDate_NoPeriodFound)

        End If

        Dim docLimit As Decimal = 0
        Dim docThreshold As Decimal = 0
        ' GetBudgetCheckSettings always overwrites this starting value.
        Dim ytdBudget As BudCheckSettings = BudCheckSettings.budchkUnspecified

        '
        ' Read general budgeting parameters
        '

        Dim budgetCheckMode As BudCheckSettings = GetBudgetCheckSettings(documentType, statusCode, docLimit, docThreshold, ytdBudget)

        ' With neither a period nor a year-to-date check configured, no totals are built and only
        ' earlier messages can affect the result.
        If budgetCheckMode = BudCheckSettings.budchkNone AndAlso _
            ytdBudget = BudCheckSettings.budchkNone Then

            doProcess = False
        End If

        ' Only both being blank stops processing; a period without a year still goes ahead.
        If String.IsNullOrWhiteSpace(year) AndAlso String.IsNullOrWhiteSpace(period) Then
            doProcess = False
        End If

        Dim defaultBudgetCode As String = String.Empty

        If doProcess Then
            '
            ' We will need the default budget name
            '
            defaultBudgetCode = Me.DefaultBudget
        End If

        '
        ' Check document total against document limit
        '

        Trace.WriteLine("Checking document limit not exceeded...", TraceCategory)

        ' The document-total check runs only for an active period mode and a non-zero amount
        ' limit; for example a total of 1200 against a limit of 1000 logs a warning in Check mode,
        ' while Enforce logs an error and skips all later stages.
        If doProcess AndAlso budgetCheckMode <> BudCheckSettings.budchkNone AndAlso _
         docLimit <> 0 Then

            Dim docTotal As Decimal = GetDocTotal(documentDataItem)

            Trace.WriteLine("Document total = " & docTotal, TraceCategory)
            Trace.WriteLine("Document limit = " & docLimit, TraceCategory)

            If docTotal > docLimit Then
                If budgetCheckMode = BudCheckSettings.budchkCheck Then
                    Errors.LogWarning(MsgNos.Msg_Budget_CheckDocTooBig, docTotal, docLimit)
                Else
                    Errors.LogError(MsgNos.Msg_Budget_CheckDocTooBig, docTotal, docLimit)
                    doProcess = False
                End If
            End If
        End If

        '
        ' Total up document values first - must be detailed totals
        '
        Dim xmlTotals As XmlDocument = Nothing
        Dim budgetCode As String = String.Empty

        Trace.WriteLine("Totalling up values for document...", TraceCategory)

        If doProcess Then

            ' Shared accumulator for all later stages; its V children are the buckets.
            xmlTotals = New XmlDocument()
            xmlTotals.LoadXml("<BudVals />")

            Dim detailList As IPSFNetDataList = documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
            Dim detailDataItem As IPSFNetDataItem = Nothing
            Dim splitList As IPSFNetDataList = Nothing
            Dim splitDataItem As IPSFNetDataItem = Nothing

            Dim cLineNos As Integer
            Dim cSplitNos As Integer

            ' Caches the per-nominal D_NOMKEYS lookup so each nominal is queried at most once per
            ' check.
            Dim includedNominals As New Dictionary(Of String, Boolean)(detailList.Count)

            For cLineNos = 0 To detailList.Count - 1

                detailDataItem = detailList.Item(cLineNos)

                ' Logging budget amounts depends on two things:
                ' (a) the budget code - detail line item or default - and
                ' (b) the splits associated with the detail line item.
                '
                ' If the entire detail line item budget code is to be applied (ie. non-split NL/OL), generate nominal split info
                ' artificially and log the amount;  otherwise, cycle through the splits to generate the nominal information.

                splitList = detailDataItem.AssocList(DataTypes.PSFDT_NOMSPLIT)

                ' A line without its own budget code falls back to the default budget; if both are
                ' blank, the line is ignored.
                budgetCode = CUtils.DataValueAsStr(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciBudgetCode, defaultBudgetCode)

                If Not String.IsNullOrWhiteSpace(budgetCode) Then

                    For cSplitNos = 0 To splitList.Count - 1

                        splitDataItem = splitList.Item(cSplitNos)

                        ' This only applies to splits in this company and database

                        If CUtils.DataValueAsInt(splitDataItem, PSFCI_NominalSplit.FieldIndices.ciDbId) = ContextUtilities.Session.ActiveDatabaseId Then

                            ' Besides matching the active database, a split must belong to a
                            ' nominal in the active company to count.
                            Dim companyCode_ As String = GetNominalCompany(CUtils.DataValueAsInt(splitDataItem, PSFCI_NominalSplit.FieldIndices.ciNominalId))

                            If companyCode_ = ContextUtilities.Session.ActiveCompany Then

                                Dim nominal_ As String = CUtils.DataValueAsStr(splitDataItem, PSFCI_NominalSplit.FieldIndices.ciNominal)
                                Dim ledger_ As String = CUtils.DataValueAsStr(splitDataItem, PSFCI_NominalSplit.FieldIndices.ciLedger)

                                ' A split without a ledger takes the one derived from its nominal,
                                ' so ledger-level buckets still have a key.
                                If String.IsNullOrWhiteSpace(ledger_) Then
                                    ledger_ = LedgerFromNominal(nominal_)
                                End If

                                Dim account_ As String = CUtils.DataValueAsStr(splitDataItem, PSFCI_NominalSplit.FieldIndices.ciAccount)
                                Dim itemType As String = CUtils.DataValueAsStr(splitDataItem, PSFCI_NominalSplit.FieldIndices.ciType)

                                If IncludeNominalInBudgetCheck(nominal_, includedNominals) Then

                                    Dim itemAmount As Decimal
                                    Dim ytdAmount As Decimal

                                    ' A percentage split takes its share of the line total; for
                                    ' example a rate of 25 on a line costing 400 gives 100, using
                                    ' the total amount in distribution mode and the total cost
                                    ' otherwise.
                                    If itemType = "P" Then

                                        Dim itemPercent As Decimal = CUtils.DataValueAsDecimal(splitDataItem, PSFCI_NominalSplit.FieldIndices.ciRate)

                                        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST Then
                                            itemAmount = CUtils.DataValueAsDecimal(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciTotalAmount)
                                        Else
                                            itemAmount = CUtils.DataValueAsDecimal(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciTotalCost)
                                        End If

                                        itemAmount *= (itemPercent / 100)

                                    Else

                                        itemAmount = CUtils.DataValueAsDecimal(splitDataItem, PSFCI_NominalSplit.FieldIndices.ciValue)

                                    End If

                                    ' One amount feeds both totals; each is then zeroed when its
                                    ' check is off, so only active checks collect values.
                                    ytdAmount = itemAmount

                                    If budgetCheckMode = BudCheckSettings.budchkNone Then
                                        itemAmount = 0
                                    End If

                                    If ytdBudget = BudCheckSettings.budchkNone Then
                                        ytdAmount = 0
                                    End If

                                    LogBudAmt2Xml(xmlTotals, nominal_, ledger_, account_, budgetCode, year, period, itemAmount, ytdAmount)

                                End If

                            End If

                        End If

                    Next

                    ' A line with no splits is charged in full to its own nominal, ledger and
                    ' account.
                    If splitList.Count < 1 Then

                        ' This is the detail amount - post against detail nominal / account

                        Dim nominal_ As String = CUtils.DataValueAsStr(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciNominal)

                        If IncludeNominalInBudgetCheck(nominal_, includedNominals) Then

                            Dim ledger_ As String = CUtils.DataValueAsStr(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciLedger)

                            If String.IsNullOrWhiteSpace(ledger_) Then
                                ledger_ = LedgerFromNominal(nominal_)
                            End If

                            Dim account_ As String = CUtils.DataValueAsStr(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciAccount)
                            Dim itemAmount As Decimal

                            If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST Then
                                itemAmount = CUtils.DataValueAsDecimal(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciTotalAmount)
                            Else
                                itemAmount = CUtils.DataValueAsDecimal(detailDataItem, PSFCI_DocumentDetail.FieldIndices.ciTotalCost)
                            End If

                            Dim ytdAmount As Decimal = itemAmount

                            If budgetCheckMode = BudCheckSettings.budchkNone Then
                                itemAmount = 0
                            End If

                            If ytdBudget = BudCheckSettings.budchkNone Then
                                ytdAmount = 0
                            End If

                            LogBudAmt2Xml(xmlTotals, nominal_, ledger_, account_, budgetCode, year, period, itemAmount, ytdAmount)

                        End If

                    End If

                End If

            Next

            ' Releases the last items and lists used by the loops.
            FreeObject(splitDataItem, False)
            FreeObject(splitList, False)
            FreeObject(detailDataItem, False)
            FreeObject(detailList, False)

        End If

        '
        ' Account for actual balances
        '

        Trace.WriteLine("Adding in current actual balances...", TraceCategory)

        If doProcess Then

            ' Second pass adds posted balances to each bucket found so far; every node's own
            ' attributes rebuild its key, so each call adds to the same node.
            For Each node As XmlElement In xmlTotals.DocumentElement.SelectNodes(NodeValue)

                Dim nominal_ As String = node.GetAttribute(AttNominal)
                Dim ledger_ As String = node.GetAttribute(AttLedger)
                Dim account_ As String

                If node.GetAttribute(AttType) = "A" Then
                    account_ = node.GetAttribute(AttAccount)
                Else
                    account_ = String.Empty
                End If

                budgetCode = node.GetAttribute(AttBudget)

                Dim itemThisPeriod As Decimal
                Dim itemYearToDate As Decimal

                If budgetCheckMode <> BudCheckSettings.budchkNone Then
                    itemThisPeriod = GetBalanceValue(nominal_, ledger_, account_, year, period, False)
                Else
                    itemThisPeriod = 0
                End If
                If ytdBudget <> BudCheckSettings.budchkNone Then
                    itemYearToDate = GetBalanceValue(nominal_, ledger_, account_, year, period, True)
                Else
                    itemYearToDate = 0
                End If
                LogBudAmt2Xml(xmlTotals, nominal_, ledger_, account_, budgetCode, year, period, itemThisPeriod, itemYearToDate)

            Next

        End If

        '
        ' Account for existing commitments
        '

        Trace.WriteLine("Adding in existing commitments...", TraceCategory)

        If doProcess Then
            ' Third pass adds committed values from other documents; one SQL helper is reset and
            ' reused for every bucket.
            Using da As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                For Each node As XmlElement In xmlTotals.DocumentElement.SelectNodes(NodeValue)

                    Dim nominal_ As String = node.GetAttribute(AttNominal)
                    Dim ledger_ As String = node.GetAttribute(AttLedger)
                    Dim account_ As String

                    If node.GetAttribute(AttType) = "A" Then
                        account_ = node.GetAttribute(AttAccount)
                    Else
                        account_ = String.Empty
                    End If

                    budgetCode = node.GetAttribute(AttBudget)

                    da.Reset()
                    da.NoTableLocks = True

                    da.AddTable("[M_COMMITMENTS]", "[C]")
                    da.AddField("SUM([COMMITVAL]) TOTAL")
                    ' Uses the same ledger-or-nominal key as the balance and limit queries for
                    ' this bucket.
                    If ledgerAccountMode AndAlso Not String.IsNullOrWhiteSpace(account_) Then
                        da.AddStatementPredicate("[C].[LEDGER]=" & da.AddParameter(ledger_))
                    Else
                        da.AddStatementPredicate("[C].[NOMINAL]=" & da.AddParameter(nominal_))
                    End If

                    da.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany, "[C]")

                    If Not String.IsNullOrWhiteSpace(account_) Then
                        da.AddStatementPredicate("[C].[ACCOUNT]=" & da.AddParameter(account_))
                    End If

                    ' Exclude checked document from this search
                    If docNum >= 0 Then
                        ' With docNum of 0 or more, the checked document's own commitments are
                        ' left out, since its amounts were already added in the first pass.
                        da.AddStatementPredicate(String.Format("([C].[DOCTYPE]<>{0} OR [C].[DOCNUM]<>{1})", _
                         da.AddParameter(documentType), _
                         da.AddParameter(docNum)))
                    End If

                    ' Only commitments whose source detail line, in DP_DETAILS or DS_DETAILS of
                    ' the active database, carries this bucket's budget code count towards it.
                    da.AddStatementPredicate(String.Format("(EXISTS(SELECT * FROM [{0}]..[DP_DETAILS] [D] WITH (NOLOCK) WHERE [C].[DOCTYPE]=[D].[DOCTYPE] AND [C].[DOCNUM]=[D].[DOCNUM] AND [C].[REFNO]=[D].[REFNO] AND [C].[COMPANYCODE]=[D].[COMPANYCODE] AND [D].[BUDGETCODE]={1}) OR EXISTS(SELECT * FROM [{2}]..[DS_DETAILS] D WITH (NOLOCK) WHERE [C].[DOCTYPE]=[D].[DOCTYPE] AND [C].[DOCNUM]=[D].[DOCNUM] AND [C].[REFNO]=[D].[REFNO] AND [C].[COMPANYCODE]=[D].[COMPANYCODE] AND [D].[BUDGETCODE]={3}))", _
                     ContextUtilities.Session.ActiveDatabase, _
                     da.AddParameter(budgetCode), _
                     ContextUtilities.Session.ActiveDatabase, _
                     da.AddParameter(budgetCode)))


                    If ledgerAccountMode Then
                        da.AddJoin(MelretixSqlHelper.JoinType.Inner, "[D_NOMKEYS]", "[I]")
                        da.AddJoinPredicate("[I].[KEYNAME]=" & da.AddParameter(BudgetCheckIndex))
                        da.AddJoinPredicate("[I].[NOMINAL]=[C].[NOMINAL]")
                        da.AddJoinPredicate("[I].[COMPANYCODE]=" & da.AddParameter(ContextUtilities.Session.ActiveCompany))
                    End If

                    ' Commitments have no period filter, so the same sum is added to both the
                    ' period and the year-to-date total when each check is active.
                    Dim itemThisPeriod As Decimal = QueryDataItemDecimal(da)
                    Dim itemYearToDate As Decimal = itemThisPeriod

                    If ytdBudget = BudCheckSettings.budchkNone Then
                        itemYearToDate = 0
                    End If
                    If budgetCheckMode = BudCheckSettings.budchkNone Then
                        itemThisPeriod = 0
                    End If

                    LogBudAmt2Xml(xmlTotals, nominal_, ledger_, account_, budgetCode, year, period, itemThisPeriod, itemYearToDate)

                Next
            End Using
        End If

        '
        ' Now we have fully qualified totals for the document in XML form.
        ' Next step is to loop through and actually compare the totals to budgets.
        '

        Trace.WriteLine("Comparing totals to budgets...", TraceCategory)

        If doProcess Then

            Dim budAmount As Decimal
            Dim budLimit As Decimal
            Dim budCheck As Boolean

            ' Final pass compares each bucket's accumulated totals with its budget limits and logs
            ' the breaches.
            For Each node As XmlElement In xmlTotals.DocumentElement.SelectNodes(NodeValue)

                budCheck = False

                Dim nominal_ As String = node.GetAttribute(AttNominal)
                Dim ledger_ As String = node.GetAttribute(AttLedger)
                Dim account_ As String

                If node.GetAttribute(AttType) = "A" Then
                    account_ = node.GetAttribute(AttAccount)
                Else
                    account_ = String.Empty
                End If

                budgetCode = node.GetAttribute(AttBudget)

                ' Do this period

                budAmount = CUtils.StrAsDec(node.GetAttribute(AttValue), 0)
                ' With no budget row, the limit stays CDecimal_Unknown and the period comparison
                ' is skipped.
                budLimit = GetBudgetLimit(nominal_, ledger_, account_, budgetCode, year, period, False, CDecimal_Unknown)

                Trace.WriteLine("Period value = " & budAmount, TraceCategory)

                ' The code shown in account-level messages is the ledger in ledger/account mode
                ' and the nominal otherwise.
                Dim code As String = IIf(ledgerAccountMode, ledger_, nominal_)

                If budgetCheckMode <> BudCheckSettings.budchkNone AndAlso budLimit <> CDecimal_Unknown Then

                    If budAmount > budLimit Then
                        If budgetCheckMode = BudCheckSettings.budchkCheck Then
                            If Not String.IsNullOrWhiteSpace(account_) Then
                                Errors.LogWarning(MsgNos.Msg_BudCheck_LedgerAccountPeriod, budgetCode, code, account_, budAmount, budLimit)
                            Else
                                Errors.LogWarning(MsgNos.Msg_BudCheck_NominalPeriod, budgetCode, nominal_, budAmount, budLimit)
                            End If
                        Else
                            If Not String.IsNullOrWhiteSpace(account_) Then
                                Errors.LogError(MsgNos.Msg_BudCheck_LedgerAccountPeriod, budgetCode, code, account_, budAmount, budLimit)
                            Else
                                Errors.LogError(MsgNos.Msg_BudCheck_NominalPeriod, budgetCode, nominal_, budAmount, budLimit)
                            End If
                            ' Only an enforced period breach suppresses the year-to-date check;
                            ' after a warning the year-to-date figures are still checked.
                            budCheck = True         ' Don't bother checking ytd figures - no point logging same self!
                        End If
                    ElseIf docThreshold < 100 AndAlso docThreshold > 0 Then
                        budLimit = budLimit * (docThreshold / 100)

                        Trace.WriteLine("Period threshold limit = " & budLimit, TraceCategory)

                        If budAmount > budLimit Then
                            If budgetCheckMode = BudCheckSettings.budchkCheck Then
                                If Not String.IsNullOrWhiteSpace(account_) Then
                                    Errors.LogWarning(MsgNos.Msg_BudCheck_LedgerAccountPeriodThreshold, budgetCode, code, account_, budAmount, budLimit)
                                Else
                                    Errors.LogWarning(MsgNos.Msg_BudCheck_NominalPeriodThreshold, budgetCode, nominal_, budAmount, budLimit)
                                End If
                            Else
                                If Not String.IsNullOrWhiteSpace(account_) Then
                                    Errors.LogError(MsgNos.Msg_BudCheck_LedgerAccountPeriodThreshold, budgetCode, code, account_, budAmount, budLimit)
                                Else
                                    Errors.LogError(MsgNos.Msg_BudCheck_NominalPeriodThreshold, budgetCode, nominal_, budAmount, budLimit)
                                End If
                                budCheck = True         ' Don't bother checking ytd figures - no point logging same self!
                            End If
                        End If

                    End If

                End If

                ' Year-to-date check runs unless an enforced period breach was already logged for
                ' this bucket.
                If Not budCheck AndAlso ytdBudget <> BudCheckSettings.budchkNone Then

                    ' Do ytd

                    budAmount = CUtils.StrAsDec(node.GetAttribute(AttValueYtd), 0)
                    budLimit = GetBudgetLimit(nominal_, ledger_, account_, budgetCode, year, period, True, CDecimal_Unknown)

                    Trace.WriteLine("YTD value = " & budAmount, TraceCategory)

                    ' With no year-to-date budget row, the bucket's year-to-date total is not
                    ' compared.
                    If budLimit <> CDecimal_Unknown Then

                        If budAmount > budLimit Then
                            If ytdBudget = BudCheckSettings.budchkCheck Then
                                If Not String.IsNullOrWhiteSpace(account_) Then
                                    Errors.LogWarning(MsgNos.Msg_BudCheck_LedgerAccountYearPeriod, budgetCode, code, account_, budAmount, budLimit)
                                Else
                                    Errors.LogWarning(MsgNos.Msg_BudCheck_NominalYearPeriod, budgetCode, nominal_, budAmount, budLimit)
                                End If
                            Else
                                If Not String.IsNullOrWhiteSpace(account_) Then
                                    Errors.LogError(MsgNos.Msg_BudCheck_LedgerAccountYearPeriod, budgetCode, code, account_, budAmount, budLimit)
                                Else
                                    Errors.LogError(MsgNos.Msg_BudCheck_NominalYearPeriod, budgetCode, nominal_, budAmount, budLimit)
                                End If
                            End If
                        ElseIf docThreshold < 100 AndAlso docThreshold > 0 Then
                            budLimit = budLimit * (docThreshold / 100)

                            Trace.WriteLine("YTD threshold limit = " & budLimit, TraceCategory)

                            If budAmount > budLimit Then
                                If ytdBudget = BudCheckSettings.budchkCheck Then
                                    If Not String.IsNullOrWhiteSpace(account_) Then
                                        Errors.LogWarning(MsgNos.Msg_BudCheck_LedgerAccountYearPeriodThreshold, budgetCode, code, account_, budAmount, budLimit)
                                    Else
                                        Errors.LogWarning(MsgNos.Msg_BudCheck_NominalYearPeriodThreshold, budgetCode, nominal_, budAmount, budLimit)
                                    End If
                                Else
                                    If Not String.IsNullOrWhiteSpace(account_) Then
                                        Errors.LogError(MsgNos.Msg_BudCheck_LedgerAccountYearPeriodThreshold, budgetCode, code, account_, budAmount, budLimit)
                                    Else
                                        Errors.LogError(MsgNos.Msg_BudCheck_NominalYearPeriodThreshold, budgetCode, nominal_, budAmount, budLimit)
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If

            Next

        End If

        ' Any error gives ERRORS, warnings alone give WARNINGS, no messages give OK; this includes
        ' the period and document-total messages logged earlier.
        If Errors.TotalCount = 0 Then
            Return BUDSTATUS.BC_OK
        ElseIf Errors.ErrorCount > 0 Then
            Return BUDSTATUS.BC_ERRORS
        Else
            Return BUDSTATUS.BC_WARNINGS
        End If
    End Function

    ''' <summary>
    ''' In nominal mode every nominal takes part; in ledger/account mode only those with a
    ''' BudgetCheckIndex key row in the active company, with each answer cached in the caller's
    ''' dictionary.
    ''' </summary>
    Private Function IncludeNominalInBudgetCheck(ByVal nominal As String, ByVal includedNominals As Dictionary(Of String, Boolean)) As Boolean
        If Not BudgetCheckAtLedgerAccountLevel Then
            Return True
        End If
        ' The dictionary is keyed on the exact nominal string, so codes differing only in case are
        ' looked up separately.
        If includedNominals.ContainsKey(nominal) Then
            Return includedNominals(nominal)
        End If
        Using da As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            da.AddBasicSelectStatement("[D_NOMKEYS]", 1, "1")
            da.AddStatementPredicate("[KEYNAME]=" & da.AddParameter(BudgetCheckIndex))
            da.AddStatementPredicate("[NOMINAL]=" & da.AddParameter(nominal))
            da.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
            Dim retvalue As Boolean = (QueryDataItemInteger(da) = 1)
            includedNominals(nominal) = retvalue
            Return retvalue
        End Using
    End Function

    ''' <summary>
    ''' Returns a new, unsaved budget item carrying only the given code, with its state set to OK.
    ''' </summary>
    <AutoComplete()> _
    Public Function Budget( _
     ByVal budgetCode As String) As IPSFNetDataItem Implements IPSFBO_Budgets_Base.Budget

        Try
            Dim di As IPSFNetDataItem

            di = CreateNewDataItem(GetType(PSFCI_Budget), False)
            di.InitValue(PSFCI_Budget.FieldIndices.ciCode, budgetCode)

            di.State = DataStates.PSFDS_OK

            Return di

        Finally
            CompleteTransaction(True)
        End Try

    End Function

    ''' <summary>
    ''' Returns a new, unsaved profile item carrying only the given profile code, with its state set
    ''' to OK.
    ''' </summary>
    <AutoComplete()> _
    Public Function Profile( _
     ByVal profileCode As String) As IPSFNetDataItem Implements IPSFBO_Budgets_Base.Profile

        Try
            Dim di As IPSFNetDataItem

            di = CreateNewDataItem(GetType(PSFCI_BudgetProfile), False)
            di.InitValue(PSFCI_BudgetProfile.FieldIndices.ciProfile, profileCode)

            di.State = DataStates.PSFDS_OK

            Return di

        Finally
            CompleteTransaction(True)
        End Try

    End Function

    ''' <summary>
    ''' Filtered, ordered budget list with the security filter applied; the transaction is completed
    ''' even if creating the list throws.
    ''' </summary>
    <AutoComplete()> _
    Public Function BudgetList( _
     ByVal filter As String, _
     ByVal order As String, _
     ByVal securityFilter As SecurityAccessFilter) _
     As IPSFNetDataList Implements IPSFBO_Budgets_Base.BudgetList

        Try
            Return CreateNewDataList(GetType(PSFCL_Budgets), filter, order, False, securityFilter)
        Finally
            CompleteTransaction(True)
        End Try

    End Function

    ''' <summary>
    ''' Filtered, ordered profile list with the security filter applied; the transaction is
    ''' completed even if creating the list throws.
    ''' </summary>
    <AutoComplete()> _
    Public Function ProfileList( _
     ByVal filter As String, _
     ByVal order As String, _
     ByVal securityFilter As SecurityAccessFilter) _
     As IPSFNetDataList Implements IPSFBO_Budgets_Base.ProfileList

        Try
            Return CreateNewDataList(GetType(PSFCL_BudgetProfiles), filter, order, False, securityFilter)
        Finally
            CompleteTransaction(True)
        End Try

    End Function

    ''' <summary>
    ''' Reports whether a profile exists and is used by any nominal, from one query over
    ''' M_BUDPROFILE with a nested lookup in M_NOMINAL.
    ''' </summary>
    <AutoComplete()> _
    Public Function CheckProfile(ByVal profileName As String) As IsInUse Implements IPSFBO_Budgets_Base.CheckProfile
        Using da As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            da.AddStatement()
            da.NoTableLocks = True
            da.SetLimit(1)
            da.AddTable("[M_BUDPROFILE]", "[BP]")
            da.AddStatementPredicate("[BP].[PROFILE]=" & da.AddParameter(profileName))

            ' The selected value is 1 plus the nested result, so a profile row gives 1 when no
            ' nominal uses it and 2 when at least one does.
            Dim i As Integer = da.AddSelectedField("1+ISNULL(", ",0)")
            da.SetLimit(i, 1, False)
            da.AddTable(i, "[M_NOMINAL]", "[N]")
            da.AddField(i, "1")
            da.AddPredicate(i, String.Empty, "[N].[PROFILE]=" & da.AddParameter(profileName))

            Select Case QueryDataItemInteger(da)
                Case 1
                    Return IsInUse.NotInUse
                Case 2
                    Return IsInUse.DefinitelyInUse
                ' Any other result, such as no profile row, means the profile does not exist.
                Case Else
                    Return IsInUse.DoesNotExist
            End Select
        End Using
    End Function

    ''' <summary>
    ''' Reports whether a budget code exists and whether account or nominal budget rows refer to it.
    ''' </summary>
    <AutoComplete()> _
    Public Function CheckBudgetCode(ByVal budgetCode As String) As IsInUse Implements IPSFBO_Budgets_Base.CheckBudgetCode

        Using da As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

            da.AddStatement()
            da.NoTableLocks = True
            da.AddTable("[M_BUDGET]", "[B]")
            da.SetLimit(1)
            da.AddStatementPredicate("[B].[BUDGETCODE]=" & da.AddParameter(budgetCode))
            ' Adds 1 for any M_APBUDGET row and 1 for any M_NPBUDGET row with this code, giving 0,
            ' 1 or 2 for an existing budget.
            da.AddField(String.Format("ISNULL((SELECT TOP 1 1 FROM [{0}]..[M_APBUDGET] WITH (NOLOCK) WHERE [BUDGETCODE]=[B].[BUDGETCODE]),0) + ISNULL((SELECT TOP 1 1 FROM [{1}]..[M_NPBUDGET] WITH (NOLOCK) WHERE [BUDGETCODE]=[B].[BUDGETCODE]),0) [BP]", ContextUtilities.Session.ActiveDatabase, ContextUtilities.Session.ActiveDatabase))
            ' -1 is the fallback when no M_BUDGET row exists; 0 means the budget exists with no
            ' budget rows, and 1 or 2 means rows refer to it.
            Select Case QueryDataItemInteger(da, -1)
                Case -1
                    Return IsInUse.DoesNotExist
                Case 0
                    Return IsInUse.PossiblyInUse
                Case Else
                    Return IsInUse.DefinitelyInUse
            End Select
        End Using

    End Function

    ''' <summary>
    ''' True only when an M_BUDGET row with the code exists.
    ''' </summary>
    <AutoComplete()> _
    Public Function BudgetExists(ByVal budgetCode As String) As Boolean Implements IPSFBO_Budgets_Base.BudgetExists
        Try
            Using da As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                da.AddStatement()
                da.NoTableLocks = True
                da.AddTable("[M_BUDGET]", "[B]")
                da.SetLimit(1)
                da.AddStatementPredicate("[B].[BUDGETCODE]=" & da.AddParameter(budgetCode))
                da.AddField("1")
                Return (QueryDataItemInteger(da, 0) = 1)
            End Using
        Finally
            CompleteTransaction(True)
        End Try
    End Function

#End Region

#Region "IPSFBO_Base overrides"

    ''' <summary>
    ''' Validates each item in the list and merges the results through SetUpdateResult; a Nothing
    ''' list is fatal, while an empty list is OK.
    ''' </summary>
    <AutoComplete()> _
    Public Overrides Function ValidateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult

        Errors.BeginUse()
        Try

            If dataList Is Nothing Then
                Errors.LogError(MsgNos.Msg_Generic_NothingSupplied)
                Return StatusUpdateResult.FatalError
            End If

            If dataList.Count = 0 Then
                Return StatusUpdateResult.OK
            End If

            Dim rc As StatusUpdateResult = StatusUpdateResult.OK

            For n As Integer = 0 To dataList.Count - 1
                SetUpdateResult(rc, Me.ValidateData(dataList.Item(n)))
            Next

            Return rc

        Finally
            Errors.EndUse()
        End Try

    End Function

    ''' <summary>
    ''' Validates one item after checking its state and updatability, dispatching by data type and
    ''' caching success in the Validated flag.
    ''' </summary>
    <AutoComplete()> _
    Public Overrides Function ValidateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult

        Errors.BeginUse()
        Try

            If dataItem Is Nothing Then
                Errors.LogError(MsgNos.Msg_Generic_NothingSupplied)
                Return StatusUpdateResult.FatalError
            End If

            ' Items in an error, unavailable or unset state are rejected before any further
            ' checks.
            If dataItem.State = DataStates.PSFDS_ERROR OrElse dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse dataItem.State = DataStates.PSFDS_NOTSET Then
                Errors.LogError(MsgNos.Msg_Generic_BadDataItemState, dataItem.DataType.ToString(), dataItem.State.ToString())
                Return StatusUpdateResult.FatalError
            End If

            CheckObjectUpdateableState(dataItem)

            ' An item already marked as validated is not checked again.
            If dataItem.Validated Then
                Return StatusUpdateResult.OK
            End If

            ' Starts as fatal, so an unsupported data type fails after its message is logged.
            Dim result As StatusUpdateResult = StatusUpdateResult.FatalError

            Select Case dataItem.DataType

                Case DataTypes.PSFDT_BUDGET

                    result = ValidateData_Budget(dataItem)

                Case DataTypes.PSFDT_BUDGETPROFILE

                    result = ValidateData_BudgetProfile(dataItem)

                Case Else

                    Errors.LogError(MsgNos.Msg_Generic_ValidationUnsupported, dataItem.DataType.ToString())

            End Select

            ' Only a fully OK result marks the item as validated; recoverable errors leave it to
            ' be checked again.
            dataItem.Validated = (result = StatusUpdateResult.OK)
            Return result

        Finally
            Errors.EndUse()
        End Try

    End Function

#End Region

End Class
