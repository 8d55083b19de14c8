' Supplies the common base for business objects: session and transaction-context handling,
' accounting period, currency and location lookups, wrappers that run a MelretixSqlHelper
' statement through a new DAL instance, default ValidateData and UpdateData entry points, and a
' per-thread event queue. Most lookups go through a per-thread XmlDocument cache: a GetCached
' method asks a Find method, which drops expired nodes; on a miss a Preload method batches codes
' or ids into IN filters and a Load method writes each row as attributes. Nominals, ledgers,
' accounts and roles also get invalid placeholder nodes for misses. ContextUtilities.Session must
' be set, normally through SetSession, before nearly any other member runs.
Imports System.Runtime.InteropServices
Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Reflection
Imports System.Xml

''' <summary>
''' Derived classes must supply Cleanup, which Dispose runs, and override ValidateData and
''' InternalUpdateData to do real work; the base versions only log message 1042 and report
''' FatalError. Instance members use the per-instance Errors collection, while the Shared members
''' share only the thread-static cache and event-queue fields, so they behave the same whichever
''' instance calls them.
''' </summary>
<ComVisible(False)> _
Public MustInherit Class MELRETIXBusinessObjectBase
    Inherits ContextBoundObject
    Implements IPSFBO_Base
    Implements IDisposable

    ''' <summary>
    ''' Each read constructs a PSFBO_Params_Base, asks it for the key and disposes it; nothing is
    ''' held between reads, so a method such as ConvertCurrency that reads PK_HOMEDECIMAL and
    ''' PK_CURRENCYCONVERT creates one parameter object per read.
    ''' </summary>
    Protected Shared ReadOnly Property ValueOfNumericParameter(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams) As Integer
        Get
            Using paramBo As IPSFBO_Params_Base = New PSFBO_Params_Base
                Return paramBo.GetNumericParam(parameterKey)
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Works like ValueOfNumericParameter but for string keys: a new PSFBO_Params_Base per read,
    ''' disposed by the Using block before the value reaches the caller.
    ''' </summary>
    Protected Shared ReadOnly Property ValueOfStringParameter(ByVal parameterKey As PSFBO_Params_Base.MELRETIXStringParams) As String
        Get
            Using paramBo As IPSFBO_Params_Base = New PSFBO_Params_Base
                Return paramBo.GetStringParam(parameterKey)
            End Using
        End Get
    End Property

    ''' <summary>
    ''' The values follow the sign convention of CompareTo, so a result can be tested against zero
    ''' as well as by name: -1 when the first operand is lesser, 1 when greater.
    ''' </summary>
    Public Enum ComparisonResult
        Equal = 0
        FirstIsGreater = 1
        FirstIsLesser = -1
    End Enum

    ''' <summary>
    ''' CheckUserfieldDef returns these: NotInUse and DefinitelyInUse come from the usage
    ''' subqueries, PossiblyInUse marks a definition found without a usage check, and DoesNotExist
    ''' covers no matching row and any exception.
    ''' </summary>
    Public Enum IsInUse
        DoesNotExist = 0
        PossiblyInUse = 1
        DefinitelyInUse = 2
        NotInUse = 3
    End Enum

    Public Enum IsRequiredStates
        NotRequired = 0
        IsCompulsory = 1
        IsOptional = 2
    End Enum

    Public Enum SecurityCheckType
        NoCheck = 0
        Post = 1
        Change = 2
        View = 3
    End Enum

    Protected Enum NomBalanceCheckType
        NoCheck = 0
        Warn = 1
        Enforce = 2
    End Enum

    ''' <summary>
    ''' The values rise with severity, OK 0, RecoverableError 1, FatalError 2; SetUpdateResult
    ''' relies on this order to keep the worst result reported across a series of checks.
    ''' </summary>
    Public Enum StatusUpdateResult
        OK = 0
        RecoverableError = 1
        FatalError = 2
    End Enum

#Region "XML attribute names"

    ''' <summary>
    ''' Attribute names on cache nodes are one or two characters and are shared across node kinds,
    ''' so 'b' holds a nominal, ledger, account, currency, document-status or role code depending on
    ''' the element it sits on. Private ones are only read and written inside this class; Protected
    ''' ones let derived classes read the nodes returned by the GetCached methods.
    ''' </summary>
    Protected Const AttributeId As String = "a"
    Protected Const AttributeCode As String = "b"
    Protected Const AttributeCompany As String = "c"
    Protected Const AttributeTitle As String = "d"
    Protected Const AttributeLedger As String = "e"
    Protected Const AttributeInputAllowed As String = "f"
    Protected Const AttributeAccess As String = "g"
    Protected Const AttributeType As String = "h"
    Private Const AttributeExpiryTime As String = "i"
    Private Const AttributeValid As String = "j"
    Protected Const AttributeRoleView As String = "k"
    Protected Const AttributeRoleModify As String = "l"
    Private Const AttributeRoleAddLedger As String = "m"
    Protected Const AttributeRolePost As String = "n"
    Protected Const AttributeShowUserValue As String = "o"
    Protected Const AttributeCurrency As String = "p"
    Protected Const AttributeDetailStatus As String = "q"
    Private Const AttributeKey As String = "r"
    Protected Const AttributeValue As String = "s"
    Private Const AttributeServer As String = "t"
    Private Const AttributeDatabase As String = "u"
    Protected Const AttributeRoleViewAccount As String = "w"
    Protected Const AttributeRoleModifyAccount As String = "x"
    Protected Const AttributeLedgerId As String = "y"
    Protected Const AttributeValidation As String = "z"
    Protected Const AttributeFlags As String = "a1"
    Private Const AttributeBankDetailsRequired As String = "c1"
    Protected Const AttributeUserfieldSetId As String = "d1"
    Private Const AttributeSymbol As String = "e1"
    Private Const AttributeRateDecimals As String = "f1"
    Private Const AttributeDisplayDecimals As String = "g1"
    Private Const AttributeDate As String = "h1"
    Protected Const AttributeTerms As String = "i1"
    Protected Const AttributeTermMonths As String = "j1"
    Protected Const AttributeTermDays As String = "k1"
    Protected Const AttributeTermRate As String = "l1"
    Protected Const AttributeTermType As String = "m1"
    Private Const AttributeProfile As String = "n1"
    Private Const AttributeGracePeriod As String = "o1"
    Private Const AttributeWriteoffType As String = "p1"
    Private Const AttributeWriteoffValue As String = "q1"
    Protected Const AttributeUserfieldId As String = "r1"
    Protected Const AttributeMandatory As String = "s1"
    Private Const AttributeVisibility As String = "t1"
    Private Const AttributeDescription As String = "u1"
    Private Const AttributeName As String = "v1"
    Protected Const AttributeKeyList As String = "w1"
    Private Const AttributeUserfieldSetIdPurchasing As String = "x1"
    Protected Const AttributeSetDetails As String = "y1"
    Protected Const AttributeSetDocument As String = "z1"
    Protected Const AttributeSetLinked As String = "a2"
    Protected Const AttributeCommitAmount As String = "b2"
    Private Const AttributeAdvance As String = "c2"
    Private Const AttributeClass As String = "d2"

#End Region

#Region "XML element names"

    ''' <summary>
    ''' Element kinds in the cache tree: the CACHE root holds D nodes, one per database code, plus
    ''' NP parameter, GS global-setting and SR role nodes; each D holds N, L, A, C, DS and US nodes;
    ''' C holds CR rate children, A holds AT term children and US holds USE entry children.
    ''' </summary>
    Private Const NodeDatabase As String = "D"
    Private Const NodeNominal As String = "N"
    Private Const NodeLedger As String = "L"
    Private Const NodeAccount As String = "A"
    Private Const NodeNumParam As String = "NP"
    Private Const NodeCurrency As String = "C"
    Private Const NodeCurrencyRate As String = "CR"
    Private Const NodeUserfieldSet As String = "US"
    Protected Const NodeUserfieldSetEntry As String = "USE"
    Protected Const NodeTerm As String = "AT"
    Private Const NodeDocumentStatus As String = "DS"
    Private Const NodeGlobalSetting As String = "GS"
    Private Const NodeRole As String = "SR"

#End Region

    Protected Const DeadlockIndicator As String = "deadlock victim"

    ''' <summary>
    ''' Every Trace.WriteLine in this class passes this category, so filtering on it collects the
    ''' session, access, cache and event-queue messages together.
    ''' </summary>
    Protected Const TraceCategory As String = "PSFBO"

    ''' <summary>
    ''' One per thread, so every instance on a thread reads and writes the same cache document and
    ''' no two threads change one at once. It stays Nothing until the Cache property first runs on
    ''' the thread.
    ''' </summary>
    <ThreadStatic()> Private Shared _cache As XmlDocument
    ''' <summary>
    ''' Also one per thread. Nesting depth is tracked in _eventQueueUsage.
    ''' </summary>
    <ThreadStatic()> Private Shared _eventQueue As Queue(Of QueuedMelretixEvent)
    ''' <summary>
    ''' Count of open BeginEventQueue scopes on this thread; zero or less means no scope is open,
    ''' and QueueEvent then drops events. EndEventQueue flushes only when the count falls back below
    ''' one.
    ''' </summary>
    <ThreadStatic()> Private Shared _eventQueueUsage As Integer

    ''' <summary>
    ''' Created on first read of the Errors property and kept for the life of the instance, so
    ''' messages logged by several validation calls on one object accumulate in one collection.
    ''' </summary>
    Private _errors As MELRETIXErrors

    ''' <summary>
    ''' Dispose(True) is the only caller here, so each derived class releases whatever it holds in
    ''' this method; the base class has nothing of its own to release.
    ''' </summary>
    Protected MustOverride Sub Cleanup()

    ''' <summary>
    ''' The session goes into ContextUtilities rather than a field of this object, so the Shared
    ''' helpers, which have no instance, read the same session through ContextUtilities.Session. A
    ''' null session throws MelretixInvalidArgumentException and leaves any session already stored
    ''' in place.
    ''' </summary>
    <AutoComplete()> _
    <NoMELRETIXContext()> _
    Public Sub SetSession(ByVal session As IPSFSession) Implements IPSFBO_Base.SetSession

        If session Is Nothing Then
            Throw New MelretixInvalidArgumentException("Session")
        Else
            ContextUtilities.Session = session
        End If

    End Sub

    ''' <summary>
    ''' Call before touching ContextUtilities.Session. The banner and Environment.StackTrace are
    ''' traced before the throw so the log shows which call path reached a business object without a
    ''' session, and the exception carries the runtime type name.
    ''' </summary>
    Protected Sub EnsureHaveSession()
        If ContextUtilities.Session Is Nothing Then
            Trace.WriteLine("!!", TraceCategory)
            Trace.WriteLine("*************************************************", TraceCategory)
            Trace.WriteLine("**** MELRETIX business object has no session set *****", TraceCategory)
            Trace.WriteLine("*************************************************", TraceCategory)
            Trace.WriteLine(Environment.StackTrace, TraceCategory)

            Throw New MelretixNullSessionStateException(TypeName(Me))
        End If
    End Sub

    ''' <summary>
    ''' Lets an outside caller enlist this object in its own SqlTransaction: the connection and
    ''' transaction are handed to ContextUtilities, commit is inhibited and the next close is
    ''' inhibited. A null transaction leaves the context untouched, so the object then runs under
    ''' whatever transaction handling ContextUtilities already has.
    ''' </summary>
    <AutoComplete()> _
    Private Sub IPSFBO_Base_InjectTransaction(ByVal connection As IMelretixDbConnection, ByVal transaction As SqlTransaction) Implements IPSFBO_Base.InjectTransaction
        If transaction IsNot Nothing Then
            ContextUtilities.SetManualConnection(connection)
            ContextUtilities.StartManualTrans(transaction)
            ContextUtilities.InhibitCommit(True)
            ContextUtilities.InhibitNextClose()
        End If
    End Sub

    ''' <summary>
    ''' Returns text of the form 'TypeName in version running on machine', built from the runtime
    ''' type name, CUtils.AssemblyVersion and the machine name. The Finally marks the context
    ''' complete whether or not formatting succeeds.
    ''' </summary>
    <NoMELRETIXContext()> _
    Public ReadOnly Property Version() As String Implements IPSFBO_Base.Version
        Get
            Try
                Version = _
                    String.Format("{0} in {1} running on {2}", _
                        Me.GetType().Name, _
                        CUtils.AssemblyVersion, _
                        Environment.MachineName)
            Finally
                CompleteTransaction(True)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Marks the context complete on every read, including the first read that creates the
    ''' collection.
    ''' </summary>
    <NoMELRETIXContext()> _
    Public ReadOnly Property Errors() As MELRETIXErrors Implements IPSFBO_Base.Errors
        Get
            Try
                If _errors Is Nothing Then
                    _errors = New MELRETIXErrors
                End If
                Return _errors
            Finally
                CompleteTransaction(True)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Marks the current transaction context as complete or aborted.
    ''' </summary>
    ''' <param name="complete">True to complete the transaction, False to abort it.</param>
    Protected Shared Sub CompleteTransaction(ByVal complete As Boolean)
        If complete Then
            ContextUtilities.SetComplete()
        Else
            ContextUtilities.SetAbort()
        End If
    End Sub

    ''' <summary>
    ''' Updates the current status, which may be affected by the passed-in new status.
    ''' </summary>
    ''' <param name="currentStatus">The value of the current status, as a parameter which
    ''' is updated with a new value as necessary.</param>
    ''' <param name="newStatus">The new status.</param>
    Protected Shared Sub SetUpdateResult(ByRef currentStatus As StatusUpdateResult, ByVal newStatus As StatusUpdateResult)
        ' Keeps the more severe of the two results: FatalError is never overwritten,
        ' RecoverableError is only replaced by FatalError, and OK takes whatever arrives. For
        ' example OK then RecoverableError gives RecoverableError; a following OK leaves
        ' RecoverableError; a following FatalError gives FatalError, which then sticks.
        If Not currentStatus = StatusUpdateResult.FatalError Then
            If Not (currentStatus = StatusUpdateResult.RecoverableError _
                                    And Not newStatus = StatusUpdateResult.FatalError) Then
                currentStatus = newStatus
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gets the database code for a given database ID.
    ''' </summary>
    ''' <param name="databaseId">The Id of the database of interest, or int32.MinValue to
    ''' use the currently-active database.</param>
    ''' <returns>The database code.</returns>
    ''' <remarks>An exception is thrown if the specified database ID cannot be found.</remarks>
    Protected Default ReadOnly Property DatabaseCode(ByVal databaseId As Integer) As String
        Get
            ' Int32.MinValue and the active database id both resolve to the session's active
            ' database without asking Session.Database, so callers can pass either to mean the
            ' current database.
            If databaseId = Int32.MinValue OrElse databaseId = ContextUtilities.Session.ActiveDatabaseId Then
                Return ContextUtilities.Session.ActiveDatabase
            Else
                ' Any other id is looked up through the session; a blank or null name is treated
                ' as unknown and raises MelretixExceptionBase with message 1002 formatted with the
                ' id, rather than returning an empty code.
                Dim databaseName As String = ContextUtilities.Session.Database(databaseId)
                If Not String.IsNullOrWhiteSpace(databaseName) Then
                    Return databaseName
                Else
                    Throw New MelretixExceptionBase(MELRETIXErrors.FormatMessage(1002, databaseId))
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Retrieves the currently-active accounting period.
    ''' </summary>
    ''' <param name="yearCode">A variable to receive the year code.</param>
    ''' <param name="periodCode">A variable to receive the period code.</param>
    ''' <param name="applyUserRestriction">A boolean indicating if the process should
    ''' be restricted by the user's access level or not.</param>
    ''' <returns>A boolean indicating success or not. If false is returned, no
    ''' valid period is available within the current database.</returns>
    ''' <remarks>The active period is deemed to be the first defined accounting
    ''' period that is current (that is, its end date is not before today).</remarks>
    Protected Shared Function GetTodaysPeriod(ByRef yearCode As String, ByRef periodCode As String, ByVal applyUserRestriction As Boolean) As Boolean
        ' Stays True unless the query yields no period code or throws. yearCode and periodCode are
        ' only written through CUtils.SplitPeriod, so an exception raised before that call leaves
        ' them as the caller passed them.
        Dim success As Boolean = True
        Try
            Using helper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                helper.AddStatement()
                helper.NoTableLocks = True
                ' With the limit of one and the ordering added further down, only the first
                ' qualifying period in that order comes back.
                helper.SetLimit(1)
                helper.AddTable("[M_PERIOD]")
                ' The select list joins year and period with a dot, e.g. year Y1 and period 05
                ' give 'Y1.05', which SplitPeriod separates again into the two ByRef outputs.
                helper.AddField("[YEARCODE]+'." & _
                    "'+[PERIOD]")
                ' The period codes 00, 98 and 99 are excluded by value. Today's date is converted
                ' on the server with style 106, which renders day, month name and year with no
                ' time, so a period whose end falls on today still qualifies.
                helper.AddStatementPredicate(String.Format( _
                   "[PERIOD] IS NOT NULL" & _
                   " AND [PERIOD] NOT IN ({0},{1},{2})" & _
                   " AND [PERIODEND]>={3}", _
                  CUtils.QuoteForSQL("00"), _
                  CUtils.QuoteForSQL("98"), _
                  CUtils.QuoteForSQL("99"), _
                  "convert(nvarchar(11),getdate(),106)"))
                ' When the database keeps periods per company, only rows of the session's active
                ' company are considered.
                If ContextUtilities.Session.PeriodsByCompany() Then
                    helper.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
                End If
                ' Admin mode skips the access-level predicate even when the caller asks for the
                ' user restriction.
                If applyUserRestriction AndAlso Not ContextUtilities.Session.InAdminMode Then
                    helper.AddAccessPredicate(ContextUtilities.Session.GroupAccessLevel)
                End If
                ' Ordering by end date, then period code, makes the single row the period ending
                ' soonest on or after today; ties on end date go to the lower period code.
                helper.AddOrder("[PERIODEND],[PERIOD]")
                ' QueryDataItemString runs the statement non-transactionally on a new DAL instance
                ' and converts the scalar with CUtils.VarAsStr before SplitPeriod sees it.
                CUtils.SplitPeriod(QueryDataItemString(helper), yearCode, periodCode)
            End Using

            ' A blank period code is the sign that no row matched; only periodCode is tested here,
            ' not yearCode.
            If String.IsNullOrWhiteSpace(periodCode) Then
                success = False
            End If

        Catch ex As Exception
            ' Any failure, including a null session when ActiveDatabase is read, is traced and
            ' reported as False instead of propagating.
            success = False
            CUtils.TraceException(ex)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Gets the period to include a given date.
    ''' </summary>
    ''' <param name="documentDate">The date to be within the period returned.</param>
    ''' <param name="yearCode">A string variable that will receive the financial year code.</param>
    ''' <param name="periodCode">A string variable that will receive the period code.</param>
    ''' <param name="applyUserRestriction">A boolean indicating if the accounting period
    ''' should be be restricted by the user's access level or not</param>
    ''' <returns>True if a period is successfully retrieved, false if the specific date fails
    ''' to fall within any period, or another error occurs.</returns>
    Protected Shared Function TheLatestPeriod(ByVal documentDate As Date, ByRef yearCode As String, ByRef periodCode As String, ByVal applyUserRestriction As Boolean) As Boolean
        ' Same query as GetTodaysPeriod except that the cut-off is documentDate instead of the
        ' server's date, so the result is the earliest-ending period whose end is on or after that
        ' date.
        Dim result As Boolean = True

        Try
            Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sql.AddStatement()
                sql.NoTableLocks = True
                sql.SetLimit(1)
                sql.AddTable("[M_PERIOD]")
                sql.AddField("[YEARCODE]+'.'+[PERIOD]")
                ' sql.AddParameter returns the placeholder text for documentDate, which
                ' String.Format splices in where {3} stands, so the date is bound rather than
                ' written into the SQL; the three excluded codes are quoted literals.
                sql.AddStatementPredicate(String.Format( _
                    "[PERIOD] IS NOT NULL" & _
                    " AND [PERIOD] NOT IN ({0},{1},{2})" & _
                    " AND [PERIODEND]>={3}", _
                        CUtils.QuoteForSQL("00"), _
                        CUtils.QuoteForSQL("98"), _
                        CUtils.QuoteForSQL("99"), _
                        sql.AddParameter(documentDate)))
                If ContextUtilities.Session.PeriodsByCompany() Then
                    sql.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
                End If
                If applyUserRestriction AndAlso Not ContextUtilities.Session.InAdminMode Then
                    sql.AddAccessPredicate(ContextUtilities.Session.GroupAccessLevel)
                End If
                sql.AddOrder("[PERIODEND],[PERIOD]")
                CUtils.SplitPeriod(QueryDataItemString(sql), yearCode, periodCode)
            End Using

            ' As in GetTodaysPeriod, a blank periodCode after the split means the date falls in no
            ' usable period.
            If String.IsNullOrWhiteSpace(periodCode) Then
                result = False
            End If

        Catch ex As Exception
            result = False
            CUtils.TraceException(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Gets the current register period.
    ''' </summary>
    ''' <param name="yearCode">The year code of the register period.</param>
    ''' <param name="periodCode">The period code of the register period.</param>
    ''' <param name="forceToExist">True to force the "R.R" period to be created if it
    ''' does not exist (if no register period exists). False to return False if no register
    ''' period exists.</param>
    ''' <returns>True unless there is no register period and forceToExists is False.</returns>
    ''' <remarks>In an SBS database, a false return indicates that the database is damaged.
    ''' In an SPS database, a false return is legitimate if the database is set to track
    ''' periods per company and the specified company has not yet been created. (The register
    ''' period is created automatically when a new company is defined.)
    '''   In an SBS database, the register period should always exists so there is no need
    ''' to force it to exist.</remarks>
    Protected Shared Function TheRegisterPeriod(ByRef yearCode As String, ByRef periodCode As String, ByVal forceToExist As Boolean) As Boolean
        ' Starts True and is cleared when the lookup finds nothing; the force branch sets it back
        ' to True only after the insert has run.
        Dim result As Boolean = True

        Try
            Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                'Select the top register period
                sql.AddStatement()
                sql.NoTableLocks = True
                sql.SetLimit(1)
                sql.AddTable("[M_PERIOD]")
                sql.AddField("[YEARCODE]+'.'+[PERIOD]")
                ' The register period is recognised by a non-null period code with no end date; no
                ' date cut-off and no access predicate apply here.
                sql.AddStatementPredicate("[PERIOD] IS NOT NULL AND [PERIODEND] IS NULL")
                If ContextUtilities.Session.PeriodsByCompany() Then
                    sql.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
                End If
                'Could add another order by year, but periods are created sequentially by year
                'so there should never be more than one, except in the unusual circumstance that
                'the select above gets called before a new period is applied (?)
                sql.AddOrder("[PERIODEND],[PERIOD]")
                ' The read goes through QueryDataItemString, which is non-transactional, while the
                ' insert below uses ExecQuery with nonTransactional False.
                CUtils.SplitPeriod(QueryDataItemString(sql), yearCode, periodCode)

                'Check for a register period
                If String.IsNullOrWhiteSpace(periodCode) _
                            OrElse String.IsNullOrWhiteSpace(yearCode) Then
                    result = False
                End If

                ' When forcing, both outputs become 'R' before the insert, so on success the
                ' caller receives R and R, matching the row written.
                If Not result Then
                    If forceToExist Then
                        Trace.WriteLine("Forcing register period to exist.", TraceCategory)
                        periodCode = "R"
                        yearCode = "R"
                        ' Reset comes first so the INSERT starts from an empty helper rather than
                        ' the SELECT built above.
                        sql.Reset()
                        sql.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                        sql.AddTable("[M_PERIOD]")
                        sql.AddValue("[YEARCODE]", sql.AddParameter(yearCode))
                        sql.AddValue("[PERIOD]", sql.AddParameter(periodCode))
                        sql.AddValue("[TITLE]", sql.AddParameter("Register Period"))
                        sql.AddValue("[MNEMONIC]", sql.AddParameter("RR"))
                        ' The company column is written only when periods are kept per company,
                        ' mirroring the company predicate of the lookup above, so the new row is
                        ' found by the same query next time.
                        If ContextUtilities.Session.PeriodsByCompany() Then
                            sql.AddValue("[COMPANYCODE]", sql.AddParameter(ContextUtilities.Session.ActiveCompany))
                        End If
                        sql.AddValue("[ACCESS]", sql.AddParameter(0))
                        ' ExecQuery runs inside the current transaction; its row count is ignored,
                        ' and result becomes True once it returns without throwing.
                        ExecQuery(sql)
                        result = True
                    End If
                End If
            End Using
        Catch ex As Exception
            ' On any failure, including a failed insert, both outputs are cleared so the caller
            ' never keeps the 'R' codes set just before the insert.
            result = False
            yearCode = String.Empty
            periodCode = String.Empty
            CUtils.TraceException(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Looks the nominal up by id in the active database through the cache; an unknown id or an
    ''' invalid placeholder node gives String.Empty rather than Nothing.
    ''' </summary>
    Protected Overloads ReadOnly Property GetNominalCompany(ByVal nominalId As Integer) As String
        Get
            Dim nomElement As XmlElement = GetCachedNominal(nominalId)
            If nomElement Is Nothing Then
                Return String.Empty
            Else
                Return nomElement.GetAttribute(AttributeCompany)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Resolves a sales or purchasing location to its nominal, ledger and account in the active
    ''' company: the location row supplies the nominal and account codes, the nominal join supplies
    ''' the ledger, and the account join requires the account to exist in that ledger.
    ''' </summary>
    Protected Shared Overloads Function GetLocationAccount( _
                    ByVal purchasingLocation As Boolean, _
                    ByVal locationCode As String, _
                    ByRef nominalCode As String, _
                    ByRef ledgerCode As String) As String

        Try
            Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sql.NoTableLocks = True
                sql.AddStatement()
                sql.SetLimit(1)
                ' The purchasing flag only switches the location table; both tables are aliased
                ' [L] so every predicate and join below works for either.
                If purchasingLocation Then
                    sql.AddTable("[MP_LOCATION]", "[L]")
                Else
                    sql.AddTable("[MS_LOCATION]", "[L]")
                End If
                ' The column order fixes the reader indexes used below: 0 nominal, 1 ledger, 2
                ' account.
                sql.AddField("[N].[NOMINAL],[N].[LEDGER],[A].[ACCOUNT]")
                sql.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany, "[L]")
                sql.AddStatementPredicate("[L].[LOCATION]=" & sql.AddParameter(locationCode))
                sql.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_NOMINAL]", "[N]")
                sql.AddJoinPredicate("[N].[COMPANYCODE]=[L].[COMPANYCODE]" & _
                        " AND [N].[NOMINAL]=[L].[NOMINAL]")
                ' The account must belong to the nominal's ledger, not just share the code, so a
                ' location pointing at an account of another ledger returns no row.
                sql.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_ACCOUNT]", "[A]")
                sql.AddJoinPredicate("[A].[ACCOUNT]=[L].[ACCOUNT]" & _
                        " AND [A].[LEDGER]=[N].[LEDGER]")

                Dim account As String = String.Empty

                ' A reader is used instead of QueryDataItemString because three columns are needed
                ' from one row.
                Using database As IPSFNetDal = MELRETIXNetDal.CreateInstance()
                    Using reader As IDalDataReader = database.GetReader(sql)
                        ' Only the first row is read; SetLimit(1) already caps the result.
                        If (reader IsNot Nothing) _
                                    AndAlso reader.Read() Then
                            nominalCode = reader.GetString(0)
                            ledgerCode = reader.GetString(1)
                            account = reader.GetString(2)
                        End If
                    End Using
                End Using

                ' Returns from inside the Using blocks, so the outputs are set only when a row was
                ' read; with no row the result is String.Empty and nominalCode and ledgerCode keep
                ' the values the caller passed in.
                Return account

            End Using


        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try

        ' Reached only after an exception has been caught and traced, since every other path
        ' returns above; both outputs are then cleared.
        nominalCode = String.Empty
        ledgerCode = String.Empty
        Return String.Empty

    End Function

    ''' <summary>
    ''' Reads the cached ledger's bank-details flag through CUtils.StrAsBoolean; a ledger that
    ''' cannot be found counts as not requiring bank details.
    ''' </summary>
    Protected Function AreBankDetailsMandatory(ByVal ledgerCode As String) As Boolean
        Dim ledgerElement As XmlElement = GetCachedLedger(ledgerCode)
        If ledgerElement Is Nothing Then
            Return False
        Else
            Return (CUtils.StrAsBoolean(ledgerElement.GetAttribute(AttributeBankDetailsRequired)))

        End If
    End Function

    ''' <summary>
    ''' Used by ValidateAnalysisFieldValue for account checks and message text; an unknown id yields
    ''' String.Empty, which is then passed on as the ledger code.
    ''' </summary>
    Private Function LedgerCodeFromId(ByVal ledgerId As Integer) As String
        Dim ledgerElement As XmlElement = GetCachedLedger(ledgerId)
        If ledgerElement Is Nothing Then
            Return String.Empty
        Else
            Return ledgerElement.GetAttribute(AttributeCode)
        End If
    End Function

    ''' <summary>
    ''' DatabaseCode throws for an unknown database id before any cache lookup, whereas an unknown
    ''' nominal in a known database gives String.Empty.
    ''' </summary>
    Protected Function NominalCodeFromId(ByVal nominalId As Integer, ByVal databaseId As Integer) As String
        Dim nomElement As XmlElement = GetCachedNominal(nominalId, DatabaseCode(databaseId))
        If nomElement Is Nothing Then
            Return String.Empty
        Else
            ' 'b' is the value of AttributeCode, the nominal code written by the nominal loader.
            Return nomElement.GetAttribute("b")
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing, not String.Empty, for a blank code or an unknown nominal, so callers must
    ''' test for Nothing. The lookup uses the active company and database.
    ''' </summary>
    Protected Function LedgerFromNominal(ByVal nominalCode As String) As String
        Dim nomElement As XmlElement
        If String.IsNullOrWhiteSpace(nominalCode) Then
            Return Nothing
        Else
            nomElement = GetCachedNominal(nominalCode)
            If nomElement Is Nothing Then
                Return Nothing
            Else
                Return nomElement.GetAttribute(AttributeLedger)
            End If
        End If
    End Function

    ''' <summary>
    ''' Chooses both the arithmetic and whose decimal places govern rounding in ConvertCurrency:
    ''' FromCurrencyToBase divides by the rate and rounds to home decimals, FromBaseToCurrency
    ''' multiplies and rounds to the currency's display decimals.
    ''' </summary>
    Protected Enum CurrencyConversionDirection
        FromCurrencyToBase
        FromBaseToCurrency
    End Enum

    ''' <summary>
    ''' Given a currency string and amount, converts that amount to or from the home
    ''' currency, and rounds to the correct number of decimal places according to
    ''' the conversion direction.
    ''' </summary>
    ''' <param name="value">The original value.</param>
    ''' <param name="currency">The x_Currency field for the original value. If this field
    ''' is empty, no conversion is performed.</param>
    ''' <param name="effectiveDate">The effective date for the conversion.</param>
    ''' <param name="direction">If direction is "FromCurrencyToBase", converts from the
    ''' passed-in currency to the home currency, and rounds to the number of decimal places
    ''' of the home currency. If direction is "FromBaseToCurrency", converts from the
    ''' home currency to the passed-in currency, and rounds to the number of decimal places
    ''' of the passed-in currency."
    ''' </param>
    ''' <param name="errorAmount">A variable that will be set to the value of the rounding
    ''' error, (originalAmount - convertedAmount) using the origianl currency.</param>
    ''' <returns>The converted value.</returns>
    Protected Function ConvertCurrency(ByVal value As Decimal, ByVal currency As String, _
            ByVal effectiveDate As Date, ByVal direction As CurrencyConversionDirection, _
            ByRef errorAmount As Decimal) As Decimal

        ' Two is the starting precision; the branches below may replace it, and the final clamp
        ' keeps it between 0 and 6.
        Dim decimalPlaces As Integer = 2
        Dim rateMult As Decimal
        Dim result As Decimal

        ' A blank currency skips all lookups and converts at a rate of one.
        If Not String.IsNullOrWhiteSpace(currency) Then
            'See if we can get the currency rate
            Dim currencyElement As XmlElement = GetCachedCurrency(currency)
            If currencyElement IsNot Nothing Then
                ' For a known currency when converting into it, its display-decimal attribute sets
                ' the precision, with 2 when the attribute does not parse.
                If direction = CurrencyConversionDirection.FromBaseToCurrency Then
                    'Get decimal points on the conversion currency
                    decimalPlaces = CUtils.StrAsInt(currencyElement.GetAttribute(AttributeDisplayDecimals), 2)
                End If
                'Look for a rate below the currency node that has a date matching the
                'effective date
                Dim xpath As String = String.Format("{0}[@{1}={2}]", _
                        NodeCurrencyRate, AttributeDate, effectiveDate.Ticks.ToString)
                ' Rates already fetched for this currency are kept as CR children keyed by the
                ' effective date's tick count, so repeat conversions on the same date skip the
                ' query. A different time of day on the same calendar date is a different key.
                Dim rateElement As XmlElement = DirectCast(currencyElement.SelectSingleNode(xpath), XmlElement)
                If rateElement Is Nothing Then
                    'Get rate for the effective date. The table entries have dates of the start date
                    Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                        sql.NoTableLocks = True
                        sql.AddStatement()
                        sql.AddTable("[D_CURRENCY]")
                        sql.AddField("[RATE]")
                        ' Only non-zero rates whose start date is on or before effectiveDate
                        ' qualify. Decimal.One is returned when none qualify, so a missing rate
                        ' converts one-for-one.
                        sql.AddStatementPredicate("[STARTDATE]<=" & sql.AddParameter(effectiveDate))
                        sql.AddStatementPredicate("[RATE]<>" & sql.AddParameter(0D))
                        sql.AddStatementPredicate("[CURRENCY]=" & sql.AddParameter(currency))
                        ' The scalar read takes the value of the first row returned, so the order
                        ' set here decides which qualifying rate is used.
                        sql.AddOrder("STARTDATE", True)

                        rateMult = QueryDataItemDecimal(sql, Decimal.One)
                    End Using
                    ' When PK_CURRENCYCONVERT is non-zero, the stored rate is inverted before use,
                    ' e.g. a stored 0.8 becomes 1.25.
                    If ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_CURRENCYCONVERT) _
                                    <> 0 AndAlso rateMult <> 0 Then
                        rateMult = 1 / rateMult
                    End If
                    ' Add in this rate
                    rateElement = _cache.CreateElement(NodeCurrencyRate)
                    rateElement.SetAttribute(AttributeDate, effectiveDate.Ticks.ToString(CultureInfo.InvariantCulture))
                    rateElement.SetAttribute(AttributeValue, rateMult.ToString(CultureInfo.InvariantCulture))
                    currencyElement.AppendChild(rateElement)
                Else
                    rateMult = CUtils.StrAsDec(rateElement.GetAttribute(AttributeValue), 0D)
                End If
            Else
                'Currency not found
                If direction = CurrencyConversionDirection.FromBaseToCurrency Then
                    'Get decimal points on the conversion currency
                    decimalPlaces = ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_HOMEDECIMAL)
                End If
                ' An unknown currency code converts one-for-one; for FromBaseToCurrency the
                ' precision falls back to the home decimals because there is no currency record to
                ' read.
                rateMult = Decimal.One
            End If
        Else
            'No currency
            If direction = CurrencyConversionDirection.FromBaseToCurrency Then
                'Get decimal points on the conversion currency
                decimalPlaces = ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_HOMEDECIMAL)
            End If
            rateMult = Decimal.One
        End If

        'Decimal places on home currency
        If direction = CurrencyConversionDirection.FromCurrencyToBase Then
            ' Whatever currency was involved, results converted into base always round to the
            ' home-currency decimals.
            decimalPlaces = ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_HOMEDECIMAL)
        End If
        'Decimal places from parameter to be sure
        If decimalPlaces < 0 Then decimalPlaces = 2
        ' Clamped to 0..6: a parameter of -1 becomes 2 and a parameter of 8 becomes 6, so
        ' CUtils.Round always receives a precision in that range.
        If decimalPlaces > 6 Then decimalPlaces = 6

        'Convert and round
        If direction = CurrencyConversionDirection.FromBaseToCurrency Then
            ' GetRoundingErrorValue rounds result in place through its ByRef argument, so the
            ' value returned is already rounded; the difference is divided by the rate to express
            ' it in the original home-currency units.
            result = value * rateMult
            errorAmount = GetRoundingErrorValue(result, decimalPlaces) / rateMult
        Else
            ' Worked example: value 100, cached rate 3, home decimals 2. The division gives
            ' 33.3333…, which rounds to 33.33; the difference of -0.00333… is multiplied by 3,
            ' giving an errorAmount of about -0.01 in the original currency, and 33.33 is
            ' returned.
            result = value / rateMult
            errorAmount = GetRoundingErrorValue(result, decimalPlaces) * rateMult
        End If
        Return result
    End Function

    ''' <summary>
    ''' Rounds value through CUtils.Round, writes the rounded figure back into the caller's variable
    ''' and returns rounded minus unrounded; e.g. 2.3449 at two places becomes 2.34 and the return
    ''' is -0.0049.
    ''' </summary>
    Private Shared Function GetRoundingErrorValue(ByRef value As Decimal, ByVal decimalPlaces As Integer) As Decimal
        ' The rounding error value is the difference between the rounded and unrounded values
        Dim roundResult As Decimal = CUtils.Round(value, decimalPlaces)
        ' Return this difference
        Dim difference As Decimal = roundResult - value
        ' Return the rounded value
        value = roundResult
        Return difference
    End Function

    ''' <summary>
    ''' Delegates to CUtils.AmountFitsDecimals with the precision from GetCurrencyDp, so the
    ''' pseudo-codes HOME, BASE and USER are honoured here too.
    ''' </summary>
    Protected Overloads Shared Function CheckCurrencyDp(ByVal value As Decimal, ByVal currency As String) As Boolean

        Return (CUtils.AmountFitsDecimals(value, GetCurrencyDp(currency)))

    End Function


    Protected Overloads Shared Function GetCurrencyDp(ByVal currency As String) As Integer

        Dim decimalPlaces As Integer = 2
        ' Blank, 'HOME' and 'BASE' mean home precision and 'USER' means the user decimal
        ' parameter; these comparisons are exact, so any other spelling is looked up as a real
        ' currency code.
        If String.IsNullOrWhiteSpace(currency) _
                        OrElse currency = "HOME" _
                        OrElse currency = "BASE" Then
            decimalPlaces = ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_HOMEDECIMAL)
        ElseIf currency = "USER" Then
            decimalPlaces = ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_DECIMALPLACES)
        Else
            ' An unknown currency leaves the default of 2; a known one with unparsable display
            ' decimals also gives 2.
            Dim currencyElement As XmlElement = GetCachedCurrency(currency)
            If currencyElement IsNot Nothing Then
                decimalPlaces = CUtils.StrAsInt(currencyElement.GetAttribute(AttributeDisplayDecimals), 2)
            End If
        End If
        ' Same clamp as ConvertCurrency: -1 becomes 2, and 9 becomes 6.
        If decimalPlaces < 0 Then decimalPlaces = 2     'Bad entry
        If decimalPlaces > 6 Then decimalPlaces = 6     'Currently the highest.
        Return decimalPlaces

    End Function

    ''' <summary>
    ''' Runs an SQL query, returning a string as the result.
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <param name="nonTransactional"></param>
    ''' <returns></returns>
    Private Shared Overloads Function QueryDataItemString(ByVal sql As MelretixSqlHelper, ByVal nonTransactional As Boolean) As String
        ' Each call creates and disposes its own DAL instance; the nonTransactional flag is passed
        ' straight to ExecScalarQuery and the scalar is converted with CUtils.VarAsStr.
        Using database As IPSFNetDal = MELRETIXNetDal.CreateInstance()
            Return CUtils.VarAsStr(database.ExecScalarQuery(sql, nonTransactional))
        End Using
    End Function

    Protected Shared Overloads Function QueryDataItemString( _
                ByVal sql As MelretixSqlHelper) As String
        ' The short form reads outside the transaction, as do the other short QueryDataItem
        ' overloads; the period lookups use it.
        Return QueryDataItemString(sql, True)
    End Function


    ''' <summary>
    ''' Runs an SQL query, returning an integer as the result.
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <param name="defaultValue"></param>
    ''' <param name="nonTransactional"></param>
    ''' <returns></returns>
    Protected Shared Overloads Function QueryDataItemInteger(ByVal sql As MelretixSqlHelper, ByVal defaultValue As Integer, ByVal nonTransactional As Boolean) As Integer
        ' defaultValue goes to CUtils.VarAsInt along with the scalar; CheckUserfieldDef passes -1
        ' and reads any value other than 0, 1, 2 and 9 as a missing definition.
        Using database As IPSFNetDal = MELRETIXNetDal.CreateInstance()
            Return CUtils.VarAsInt(database.ExecScalarQuery(sql, nonTransactional), defaultValue)
        End Using
    End Function

    Protected Shared Overloads Function QueryDataItemInteger(ByVal sql As MelretixSqlHelper, ByVal defaultValue As Integer) As Integer
        Return QueryDataItemInteger(sql, defaultValue, True)
    End Function

    Protected Shared Overloads Function QueryDataItemInteger(ByVal sql As MelretixSqlHelper) As Integer
        ' Defaults to 0 and a non-transactional read.
        Return QueryDataItemInteger(sql, 0, True)
    End Function

    ''' <summary>
    ''' Runs an SQL query, returning a decimal as the result.
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <param name="defaultValue"></param>
    ''' <param name="nonTransactional"></param>
    ''' <returns></returns>
    Protected Shared Overloads Function QueryDataItemDecimal(ByVal sql As MelretixSqlHelper, ByVal defaultValue As Decimal, ByVal nonTransactional As Boolean) As Decimal
        Using database As IPSFNetDal = MELRETIXNetDal.CreateInstance()
            ' ConvertCurrency passes Decimal.One here so a currency with no qualifying rate row
            ' converts one-for-one.
            Return CUtils.VarAsDecimal(database.ExecScalarQuery(sql, nonTransactional), defaultValue)
        End Using
    End Function

    Protected Shared Overloads Function QueryDataItemDecimal(ByVal sql As MelretixSqlHelper, ByVal defaultValue As Decimal) As Decimal
        Return QueryDataItemDecimal(sql, defaultValue, True)
    End Function

    Protected Shared Overloads Function QueryDataItemDecimal(ByVal sql As MelretixSqlHelper) As Decimal
        Return QueryDataItemDecimal(sql, Decimal.Zero, True)
    End Function

    ''' <summary>
    ''' Runs an SQL query, returning a date as the result.
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <param name="defaultToToday">True if the function should return today's date if the query result
    ''' is null, or false to return the minimum date. (This is for the result from the database; the
    ''' default return value if no match is found is always DateTime.MinValue.</param>
    ''' <param name="nonTransactional"></param>
    ''' <returns></returns>
    Private Shared Overloads Function QueryDataItemDate(ByVal sql As MelretixSqlHelper, ByVal defaultToToday As Boolean, ByVal nonTransactional As Boolean) As Date
        Using database As IPSFNetDal = MELRETIXNetDal.CreateInstance()
            ' defaultToToday is passed to CUtils.VarAsDate; the protected overload always passes
            ' False.
            Return CUtils.VarAsDate(database.ExecScalarQuery(sql, nonTransactional), defaultToToday)
        End Using
    End Function

    Protected Shared Overloads Function QueryDataItemDate(ByVal sql As MelretixSqlHelper) As Date
        Return QueryDataItemDate(sql, False, True)
    End Function

    ''' <summary>
    ''' Runs an SQL multiple-row query, returning a DataSet containing all the returned rows.
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <param name="tableName"></param>
    ''' <returns></returns>
    Protected Shared Overloads Function QueryDataSet(ByVal sql As MelretixSqlHelper, ByVal tableName As String) As DataSet
        Using database As IPSFNetDal = MELRETIXNetDal.CreateInstance()
            ' Each call opens its own DAL instance and the DataSet returned holds the rows under
            ' tableName.
            Return database.GetDataset(sql, tableName)
        End Using
    End Function

    Protected Shared Overloads Function QueryDataSet(ByVal sql As MelretixSqlHelper) As DataSet
        ' Rows land in a table named TABLE1 when no name is given.
        Return QueryDataSet(sql, "TABLE1")
    End Function

    ''' <summary>
    ''' Runs an SQL statement that updates the database only.
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <param name="nonTransactional"></param>
    ''' <returns></returns>
    Protected Shared Overloads Function ExecQuery(ByVal sql As MelretixSqlHelper, ByVal nonTransactional As Boolean) As Integer
        Using database As IPSFNetDal = MELRETIXNetDal.CreateInstance()
            ' The caller chooses whether the statement runs inside the current transaction.
            Return database.ExecQuery(sql, nonTransactional)
        End Using
    End Function

    Protected Shared Overloads Function ExecQuery(ByVal sql As MelretixSqlHelper) As Integer
        Using database As IPSFNetDal = MELRETIXNetDal.CreateInstance()
            ' The one-argument form writes inside the current transaction (nonTransactional
            ' False), the opposite default to the read helpers; the register-period insert goes
            ' through it.
            Return database.ExecQuery(sql, False)
        End Using
    End Function

    ''' <summary>
    ''' Checks to see if the current user has database 'update' access.
    ''' </summary>
    ''' <returns>True if yes, false if no.</returns>
    ''' <remarks>If no, the error is logged.</remarks>
    Protected Function CheckUpdateAccess(ByVal nameOfMethodBeingInvoked As String) As Boolean
        ' Fails with MelretixNullSessionStateException rather than a NullReferenceException on the
        ' next line.
        If ContextUtilities.Session Is Nothing Then
            Throw New MelretixNullSessionStateException(TypeName(Me))
        End If
        ' AllowedAccess is a flag set: masking with PSFAA_UPDATE keeps only that bit, so the test
        ' passes whenever the update flag is present alongside any others.
        If (ContextUtilities.Session.AllowedAccess And MELRETIXNetSystem.PSFALLOWED_ACCESS.PSFAA_UPDATE) = MELRETIXNetSystem.PSFALLOWED_ACCESS.PSFAA_UPDATE Then
            Return True
        Else
            Trace.WriteLine("@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@", TraceCategory)
            Trace.WriteLine( _
                    String.Format(CultureInfo.InvariantCulture, _
                    "MELRETIX database UPDATE access is needed in order to invoke {0} method", _
                    nameOfMethodBeingInvoked), TraceCategory)
            ' Logs message 1001 on this object's Errors with the method name, then returns False;
            ' no exception is raised here.
            Me.Errors.LogError(1001, nameOfMethodBeingInvoked)
            Return False
        End If
    End Function

    Protected Sub NeedsUpdateAccess()
        ' The name reported is that of the method that called NeedsUpdateAccess, formed from its
        ' declaring type's short name and its own name, e.g. 'SomeBo.UpdateData' for a call made
        ' inside UpdateData.
        Dim callingMethod As MethodBase = CUtils.CallingMethod()
        Dim declaringType As Type = callingMethod.DeclaringType
        Dim methodName As String = String.Format("{0}.{1}", declaringType.Name, callingMethod.Name)
        ' Denied access is both logged to Errors by CheckUpdateAccess and raised as
        ' MelretixSecurityException with the same message 1001.
        If Not CheckUpdateAccess(methodName) Then
            Throw New MelretixSecurityException(MELRETIXErrors.FormatMessage(1001, methodName))
        End If
    End Sub

    ''' <summary>
    ''' Creates a new IPSFNetDataList object. The object is a child class of MELRETIXNetDataList,
    ''' and implements the IPSFNetDataList interface.
    ''' </summary>
    ''' <param name="typeOfListToCreate">The type of data list to be created.</param>
    ''' <param name="fromHold">A boolean indicating if hold or database data is required.</param>
    ''' <returns></returns>
    ''' <remarks>If the requested object is derived from MELRETIXNetLinkedList, currently the access
    ''' checks are not passed into the object.</remarks>
    Protected Overloads Shared Function CreateNewDataList(ByVal typeOfListToCreate As System.Type, ByVal filter As String, ByVal order As String, ByVal fromHold As Boolean, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList
        ' The type needs a public parameterless constructor and must implement IPSFNetDataList;
        ' any failure, including a bad cast or a null session, is traced and Nothing is returned.
        Try
            Dim newList As IPSFNetDataList = DirectCast(Activator.CreateInstance(typeOfListToCreate), IPSFNetDataList)
            If fromHold Then newList.FromHold = True
            newList.Session = ContextUtilities.Session
            ' Admin mode overrides the caller's filter with ShowAll.
            If ContextUtilities.Session.InAdminMode Then
                newList.SecurityFilter = SecurityAccessFilter.ShowAll
            Else
                newList.SecurityFilter = securityFilter
            End If
            ' A blank filter or order leaves the list's own defaults in place.
            If Not String.IsNullOrWhiteSpace(filter) Then newList.Key = filter
            If Not String.IsNullOrWhiteSpace(order) Then newList.Order = order
            Return newList
        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Creates a new IPSFNetDataItem object. The object is a child class of MELRETIXNetDataItem,
    ''' and implements the IPSFNetDataItem interface.
    ''' </summary>
    ''' <param name="typeOfItemToCreate">The type of data item to be created.</param>
    ''' <param name="fromHold">A boolean indicating if hold or database data is required.</param>
    ''' <returns></returns>
    Protected Overloads Shared Function CreateNewDataItem(ByVal typeOfItemToCreate As System.Type, ByVal fromHold As Boolean) As IPSFNetDataItem
        ' Same construction rules as CreateNewDataList; only the hold flag and session are set.
        Try
            Dim newItem As IPSFNetDataItem = DirectCast(Activator.CreateInstance(typeOfItemToCreate), IPSFNetDataItem)
            If fromHold Then newItem.FromHold = True
            newItem.Session = ContextUtilities.Session
            Return newItem
        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Called if the user is holding objects then wishes to cancel the hold - releases the 
    ''' locked data from the databases.
    ''' </summary>
    Protected Overloads Shared Sub FreeObject(ByRef objectToFree As IPSFNetDataItem, ByVal disposeData As Boolean)
        ' The argument is ByRef so the caller's variable is cleared; the object is disposed only
        ' when disposeData is True, otherwise it is just released from that variable.
        Dim poolObject As IDisposable
        If objectToFree IsNot Nothing Then
            poolObject = objectToFree

            If disposeData Then
                poolObject.Dispose()
            End If

            objectToFree = Nothing
        End If
    End Sub

    ''' <summary>
    ''' List counterpart of the item overload, with the same ByRef clearing and optional dispose.
    ''' </summary>
    Protected Overloads Shared Sub FreeObject(ByRef objectToFree As IPSFNetDataList, ByVal disposeData As Boolean)
        Dim poolObject As IDisposable
        If objectToFree IsNot Nothing Then
            poolObject = objectToFree

            If disposeData Then
                poolObject.Dispose()
            End If

            objectToFree = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Looks for documentComment attached to the supplied dataItem.  If one exists, or
    ''' an istance of it IS reqired, and the field specified by the keyFieldIndex is empty,
    ''' a value is inserted from the commentID field in the DOCUMENTCOMMENT. Assumes the
    ''' context is set to 'complete'.
    ''' </summary>
    ''' <param name="ownerDataItem"></param>
    ''' <param name="keyFieldIndex"></param>
    ''' <remarks>If the comment is entirely blank, it is deleted</remarks>
    Protected Overloads Shared Sub SaveCommentData(ByVal ownerDataItem As IPSFNetDataItem, ByVal keyFieldIndex As Integer)

        ' A null owner is ignored silently.
        If ownerDataItem Is Nothing Then
            Exit Sub
        End If

        ' Without an associated comment commIDFinal stays 0, so the owner's key field below is
        ' cleared if it held an id.
        Dim commentDataItem As IPSFNetDataItem = ownerDataItem.AssocItem(DataTypes.PSFDT_COMMENT)
        Dim commIDFinal As Integer = 0
        If commentDataItem IsNot Nothing Then
            Dim commentNeedsUpdate As Boolean
            Dim stateValue As DataStates = commentDataItem.State
            ' New and for-deletion comments always need saving; others only when modified.
            Select Case stateValue
                Case DataStates.PSFDS_NEW, DataStates.PSFDS_FORDELETION
                    commentNeedsUpdate = True
                Case Else
                    commentNeedsUpdate = commentDataItem.Modified
            End Select
            'An empty new comment is effectively a no-op
            If stateValue = DataStates.PSFDS_NEW AndAlso String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(commentDataItem, 1)) Then
                commentNeedsUpdate = False
            End If
            ' The save goes through a PSFBO_Misc instance and the id is read back from field 0
            ' afterwards; for a deleted comment commIDFinal stays 0.
            If commentNeedsUpdate Then
                Using bo As IPSFBO_Misc = New PSFBO_Misc
                    bo.UpdateData(commentDataItem)
                    If stateValue <> DataStates.PSFDS_FORDELETION Then
                        commIDFinal = CUtils.DataValueAsInt(commentDataItem, 0)
                    End If
                End Using
            Else
                ' An unchanged comment, or a blank new one, still supplies its field-0 value, so
                ' the owner receives whatever id the comment item holds.
                commIDFinal = CUtils.DataValueAsInt(commentDataItem, 0)
            End If
        End If
        'Set it in the dataItem, if needed
        If ownerDataItem.State = DataStates.PSFDS_NEW _
                    OrElse commIDFinal <> CUtils.DataValueAsInt(ownerDataItem, keyFieldIndex) Then
            ' Written when the owner is new or the id differs; e.g. an owner holding 42 whose
            ' comment was deleted gets commIDFinal 0 written to field keyFieldIndex through ISV.
            ownerDataItem.ISV(keyFieldIndex, commIDFinal)
        End If

    End Sub


    ''' <summary>
    ''' Returns the SQL statement necessary to delete a comment record from the database,
    ''' given the comment id.
    ''' </summary>
    ''' <param name="sql">The SQL command object to be loaded.</param>
    ''' <param name="filter">The where filter for the command.</param>
    Protected Overloads Shared Sub ZapCommentSql(ByVal sql As MelretixSqlHelper, ByVal filter As String)

        ' Refused input leaves sql untouched and raises nothing.
        If sql Is Nothing Then Exit Sub
        ' A filter under three characters is refused, so a blank or trivially short filter can
        ' never become an unrestricted DELETE on M_COMMENTS.
        If String.IsNullOrWhiteSpace(filter) _
                OrElse filter.Length < 3 Then
            Exit Sub
        End If

        sql.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
        sql.AddTable("[M_COMMENTS]")
        sql.AddStatementPredicate(filter)

    End Sub

    Protected Overloads Shared Sub ZapCommentSql(ByVal sql As MelretixSqlHelper, ByVal commentId As Integer)

        If sql Is Nothing Then Exit Sub
        ' Ids of zero or less are ignored; a positive id becomes the filter '[COMMID]=' plus a
        ' bound parameter, which always passes the three-character minimum.
        If commentId <= 0 Then Exit Sub

        ZapCommentSql(sql, "[COMMID]=" & sql.AddParameter(commentId))

    End Sub

    ''' <summary>
    ''' Looks for a userfield def: if the title OR id is found, returns true if it is used
    ''' </summary>    
    Protected Shared Function CheckUserfieldDef(ByVal fieldTitle As String, ByVal fieldId As Integer, ByVal checkUsage As Boolean) As IsInUse

        ' With a non-negative fieldId the definition is matched by ID and fieldTitle is ignored; a
        ' negative id matches by title instead.
        Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

            Try

                'Get the current userfield def
                sql.AddStatement()
                sql.NoTableLocks = True
                sql.AddTable("[M_USERFIELDS]", "[UF]")
                If fieldId >= 0 Then
                    sql.AddStatementPredicate("[UF].[ID]=" & sql.AddParameter(fieldId))
                Else
                    sql.AddStatementPredicate("[UF].[TITLE]=" & sql.AddParameter(fieldTitle))
                End If
                sql.SetLimit(1)
                ' With usage checking, two sub-selects are added as output fields, each wrapped in
                ' ISNULL(…,0) and yielding 1 for the first matching row in M_LEDGERUSERFIELDS or
                ' D_USERFIELD_SETS.
                If checkUsage Then
                    Dim selectFieldNumber As Integer
                    selectFieldNumber = sql.AddSelectedField("ISNULL(", ",0)")
                    sql.AddTable(selectFieldNumber, "[M_LEDGERUSERFIELDS]", "[LF]")
                    sql.SetLimit(selectFieldNumber, 1, False)
                    sql.AddField(selectFieldNumber, "1")
                    sql.AddPredicate(selectFieldNumber, String.Empty, "[LF].[USERFIELD_ID]=[UF].[ID]")
                    selectFieldNumber = sql.AddSelectedField("ISNULL(", ",0) UFS", True)
                    sql.AddTable(selectFieldNumber, "[D_USERFIELD_SETS]", "[US]")
                    sql.SetLimit(selectFieldNumber, 1, False)
                    sql.AddField(selectFieldNumber, "1")
                    sql.AddPredicate(selectFieldNumber, String.Empty, "[US].[USERFIELD_ID]=[UF].[ID]")
                Else
                    ' Without usage checking the query selects the constant 9 for a matching
                    ' definition, which the mapping below turns into PossiblyInUse.
                    sql.AddField("9")
                End If

                'Get results
                Dim useCount As Integer = _
                        QueryDataItemInteger(sql, -1)
                'Return results

                If useCount = 0 Then
                    ' Mapping of the scalar: 0 gives NotInUse, 1 or 2 DefinitelyInUse, 9
                    ' PossiblyInUse; anything else, including the -1 default when no definition
                    ' matched, gives DoesNotExist.
                    Return IsInUse.NotInUse
                ElseIf useCount >= 1 AndAlso useCount <= 2 Then
                    Return IsInUse.DefinitelyInUse
                ElseIf useCount = 9 Then
                    Return IsInUse.PossiblyInUse
                Else
                    Return IsInUse.DoesNotExist
                End If

            Catch ex As Exception
                CUtils.TraceException(ex)
            End Try
            ' Reached only after an exception, since every branch of the If returns; failures are
            ' reported as DoesNotExist.
            Return IsInUse.DoesNotExist
        End Using

    End Function


    ''' <summary>
    ''' The base versions accept any list or item and only log message 1042 naming ValidateData,
    ''' returning FatalError; derived business objects override them to validate.
    ''' </summary>
    <AutoComplete()> _
    Public Overridable Function ValidateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult Implements IPSFBO_Base.ValidateData
        Errors.LogError(1042, "ValidateData")
        Return StatusUpdateResult.FatalError
    End Function

    <AutoComplete()> _
    Public Overridable Function ValidateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult Implements IPSFBO_Base.ValidateData
        Errors.LogError(1042, "ValidateData")
        Return StatusUpdateResult.FatalError
    End Function

    ''' <summary>
    ''' Provides the actual implementation of the UpdateData function.
    ''' </summary>
    ''' <param name="dataList">The data list to update.</param>
    ''' <returns>The result of the update.</returns>
    Protected Overridable Function InternalUpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult
        ' Base version logs message 1042 naming UpdateData and reports FatalError.
        Errors.LogError(1042, "UpdateData")
        Return StatusUpdateResult.FatalError
    End Function

    ''' <summary>
    ''' Interface calls are routed through this private implementation to the protected overridable
    ''' InternalUpdateData, so a derived class changes the behaviour by overriding rather than
    ''' re-implementing IPSFBO_Base.UpdateData.
    ''' </summary>
    Private Function IPSFBO_Base_UpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult Implements IPSFBO_Base.UpdateData
        Return InternalUpdateData(dataList)
    End Function

    ''' <summary>
    ''' Provides the actual implementation of the UpdateData function.
    ''' </summary>
    ''' <param name="dataItem">The data item to update.</param>
    ''' <returns>The result of the update.</returns>
    Protected Overridable Function InternalUpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult
        Errors.LogError(1042, "UpdateData")
        Return StatusUpdateResult.FatalError
    End Function

    Private Function IPSFBO_Base_UpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult Implements IPSFBO_Base.UpdateData
        Return InternalUpdateData(dataItem)
    End Function

    ''' <summary>
    ''' Checks that the object is in a state which will allow it to post. If an
    ''' exception is raised, the calling procedure is passed to the trace log.
    ''' </summary>
    ''' <param name="dataItem">The object to be checked.</param>
    ''' <remarks>It is assumed that the database status has already been checked
    ''' by a call to FullPopulate with CheckAccess set to False. If the call to
    ''' FullPopulate did not specify No Check, it should have been specified when
    ''' FullPopulate was called.</remarks>
    Protected Shared Sub CheckObjectUpdateableState(ByVal dataItem As IPSFNetDataItem)
        ' A null item passes unchecked.
        If dataItem IsNot Nothing Then
            ' Error, not-set and unavailable states block the update; any other state, including
            ' new and for-deletion, is let through.
            If dataItem.State = DataStates.PSFDS_ERROR _
                        OrElse dataItem.State = DataStates.PSFDS_NOTSET _
                        OrElse dataItem.State = DataStates.PSFDS_UNAVAILABLE Then
                Trace.WriteLine( _
                            String.Format(CultureInfo.InvariantCulture, _
                                    "Attempt to update a {0} when in state {1}", _
                                    dataItem.DataType, dataItem.State), _
                            TraceCategory)
                Trace.WriteLine(Environment.StackTrace, TraceCategory)
                ' The trace records the data type, state and stack before the security exception,
                ' which is built from message 1053 with the same two values.
                Throw New MelretixSecurityException(MELRETIXErrors.FormatMessage(1053, dataItem.DataType, dataItem.State))
            End If
        End If
    End Sub

    Protected Function ValidateAnalysisFieldValue(ByRef fieldValue As String, ByVal fieldTitle As String, ByVal fieldType As UFTypes, ByVal keylist As String, ByVal ledgerId As Integer, ByVal lineNumber As Integer, ByVal warnOnly As Boolean) As StatusUpdateResult
        Try
            ' BeginUse and the EndUse in Finally bracket every message logged here, including the
            ' early Returns on fatal errors.
            Errors.BeginUse()
            Select Case fieldType
                Case UFTypes.PSFUFT_DATE
                    ' Date.MinValue from StrAsDate is the failure mark; a failing date is fatal
                    ' unless warnOnly, in which case a warning is logged and the value is left as
                    ' entered.
                    If CUtils.StrAsDate(fieldValue) = Date.MinValue Then
                        If Not warnOnly Then
                            Errors.LogError(1487, _
                                            fieldTitle, fieldValue, lineNumber, "date")
                            Return StatusUpdateResult.FatalError
                        Else
                            Errors.LogWarning(1487, _
                                            fieldTitle, fieldValue, lineNumber, "date")
                        End If
                    End If
                Case UFTypes.PSFUFT_INT
                    ' Int32.MinValue from StrAsInt is the failure mark, so text that parses to
                    ' Int32.MinValue itself is rejected too. A valid value is rewritten through
                    ' ToString with the invariant culture.
                    If CUtils.StrAsInt(fieldValue) = Int32.MinValue Then
                        If Not warnOnly Then
                            Errors.LogError(1487, _
                                            fieldTitle, fieldValue, lineNumber, "integer")
                            Return StatusUpdateResult.FatalError
                        Else
                            Errors.LogWarning(1487, _
                                            fieldTitle, fieldValue, lineNumber, "integer")
                        End If
                    Else
                        'Make sure it is of standard format, eliminate leading "+"s
                        fieldValue = CUtils.StrAsInt(fieldValue).ToString(CultureInfo.InvariantCulture)
                    End If
                Case UFTypes.PSFUFT_DEC
                    ' Decimal.MinValue is passed as the default so a failure can be told from a
                    ' genuine zero; accepted values are re-rendered with the invariant culture.
                    If CUtils.StrAsDec(fieldValue, Decimal.MinValue) = Decimal.MinValue Then
                        If Not warnOnly Then
                            Errors.LogError(1487, _
                                            fieldTitle, fieldValue, lineNumber, "decimal")
                            Return StatusUpdateResult.FatalError
                        Else
                            Errors.LogWarning(1487, _
                                            fieldTitle, fieldValue, lineNumber, "decimal")
                        End If
                    Else
                        'Make sure it is of standard format, eliminate leading "+"s
                        fieldValue = CUtils.StrAsDec(fieldValue, 0D).ToString(CultureInfo.InvariantCulture)
                    End If
                Case UFTypes.PSFUFT_KEY
                    Using keyBo As IPSFBO_Keylists_Base = New PSFBO_Keylists_Base
                        ' A zero from CheckKeylist is treated as the value not being in the
                        ' keylist; the keylist name goes into the message.
                        If keyBo.CheckKeylist(keylist, fieldValue) = 0 Then
                            If Not warnOnly Then
                                Errors.LogError(1487, _
                                                fieldTitle, fieldValue, lineNumber, String.Format(CultureInfo.InvariantCulture, "value in the {0} keylist", keylist))
                                Return StatusUpdateResult.FatalError
                            Else
                                Errors.LogWarning(1487, _
                                                fieldTitle, fieldValue, lineNumber, String.Format(CultureInfo.InvariantCulture, "value in the {0} keylist", keylist))
                            End If
                        End If
                    End Using
                Case UFTypes.PSFUFT_YN
                    ' Yes/No fields are never rejected: any text is normalised to 'Yes' or 'No' by
                    ' StrAsBoolean.
                    fieldValue = CStr(IIf(CUtils.StrAsBoolean(fieldValue), "Yes", "No"))
                Case UFTypes.PSFUFT_ACCOUNT_CODE_FROM_LEDGER
                    Using actBo As IPSFBO_Accounts_Base = New PSFBO_Accounts_Base
                        ' The ledger code comes from the cached ledger for ledgerId; an unknown id
                        ' gives String.Empty, which is then passed to both account checks.
                        Dim ledgerCode As String = LedgerCodeFromId(ledgerId)
                        ' Two checks in order: a zero from CheckAccount gives message 1487, and an
                        ' account that passes that check but is refused by CanPostToAccount gives
                        ' message 1500 instead.
                        If actBo.CheckAccount(ledgerCode, fieldValue) = 0 Then
                            If Not warnOnly Then
                                Errors.LogError(1487, _
                                                fieldTitle, fieldValue, lineNumber, String.Format(CultureInfo.InvariantCulture, "account in the {0} ledger", ledgerCode))
                                Return StatusUpdateResult.FatalError
                            Else
                                Errors.LogWarning(1487, _
                                                fieldTitle, fieldValue, lineNumber, String.Format(CultureInfo.InvariantCulture, "account in the {0} ledger", ledgerCode))
                            End If
                        ElseIf Not actBo.CanPostToAccount(ledgerCode, fieldValue) Then
                            If Not warnOnly Then
                                Errors.LogError(1500, _
                                                fieldTitle, ledgerCode, fieldValue, lineNumber)
                                Return StatusUpdateResult.FatalError
                            Else
                                Errors.LogWarning(1500, _
                                                fieldTitle, ledgerCode, fieldValue, lineNumber)
                            End If
                        End If
                    End Using
                Case UFTypes.PSFUFT_NOMINAL_CODE_FROM_LEDGER
                    ' The nominal is looked up in the active company and database; an unknown code
                    ' leaves thisLedgerId at Int32.MinValue, which fails the ledger comparison.
                    Dim nominalElement As XmlElement = GetCachedNominal(fieldValue)
                    Dim thisLedgerId As Integer = Int32.MinValue
                    If nominalElement IsNot Nothing Then
                        thisLedgerId = CUtils.StrAsInt(nominalElement.GetAttribute(AttributeLedgerId))
                    End If
                    ' Passes only when the nominal's cached ledger id equals ledgerId; e.g. a
                    ' nominal cached with ledger id 7 fails for ledgerId 8.
                    If thisLedgerId <> ledgerId Then
                        If Not warnOnly Then
                            Errors.LogError(1487, _
                                            fieldTitle, fieldValue, lineNumber, String.Format(CultureInfo.InvariantCulture, "nominal for the {0} ledger", LedgerCodeFromId(ledgerId)))
                            Return StatusUpdateResult.FatalError
                        Else
                            Errors.LogWarning(1487, _
                                            fieldTitle, fieldValue, lineNumber, String.Format(CultureInfo.InvariantCulture, "nominal for the {0} ledger", LedgerCodeFromId(ledgerId)))
                        End If
                    End If
                Case UFTypes.PSFUFT_LEDGER_CODE
                    ' Ledger and nominal codes are checked only for presence in the cache;
                    ' placeholder nodes count as missing.
                    If GetCachedLedger(fieldValue) Is Nothing Then
                        If Not warnOnly Then
                            Errors.LogError(1487, _
                                            fieldTitle, fieldValue, lineNumber, "ledger")
                            Return StatusUpdateResult.FatalError
                        Else
                            Errors.LogWarning(1487, _
                                            fieldTitle, fieldValue, lineNumber, "ledger")
                        End If
                    End If
                Case UFTypes.PSFUFT_NOMINAL_CODE
                    If GetCachedNominal(fieldValue) Is Nothing Then
                        If Not warnOnly Then
                            Errors.LogError(1487, _
                                            fieldTitle, fieldValue, lineNumber, "nominal")
                            Return StatusUpdateResult.FatalError
                        Else
                            Errors.LogWarning(1487, _
                                            fieldTitle, fieldValue, lineNumber, "nominal")
                        End If
                    End If
                Case UFTypes.PSFUFT_BUDGET_CODE
                    Using budgetBo As IPSFBO_Budgets_Base = New PSFBO_Budgets_Base
                        ' Budget existence is decided by PSFBO_Budgets_Base.BudgetExists.
                        If Not budgetBo.BudgetExists(fieldValue) Then
                            If Not warnOnly Then
                                Errors.LogError(1487, _
                                                fieldTitle, fieldValue, lineNumber, "budget code")
                                Return StatusUpdateResult.FatalError
                            Else
                                Errors.LogWarning(1487, _
                                                fieldTitle, fieldValue, lineNumber, "budget code")
                            End If
                        End If
                    End Using
            End Select

        Finally
            Errors.EndUse()
        End Try
        ' Every type not listed, and every failed check under warnOnly, ends here as OK.
        Return StatusUpdateResult.OK
    End Function


#Region "Caching"

    ''' <summary>
    ''' Gets the root of the cache document, creating the document if necessary.
    ''' </summary>
    ''' <value>The root of the cache document. This is the node with tag "CACHE".</value>
    Private Shared ReadOnly Property Cache() As XmlElement
        Get
            ' Created lazily on first use per thread; ResetCache then loads the empty CACHE root,
            ' so DocumentElement is never Nothing when returned.
            If _cache Is Nothing Then
                _cache = New XmlDocument
                'Set default cache content
                ResetCache()
            End If
            Return _cache.DocumentElement
        End Get
    End Property

    Private Shared Sub SetCacheItemExpiry(ByVal item As XmlElement, ByVal expirySeconds As Integer)
        ' Expiry is stored as an absolute tick count of the local clock; e.g. 60 seconds gives
        ' Date.Now plus 600000000 ticks, and a negative count, as ExpireCachedParameter passes,
        ' puts the expiry in the past.
        item.SetAttribute(AttributeExpiryTime, Date.Now.AddSeconds(expirySeconds).Ticks.ToString(CultureInfo.CurrentCulture))
    End Sub

    ''' <summary>
    ''' Lifetimes in seconds for the cached kinds; ParamCacheDurationMin is multiplied by 60 where
    ''' parameters are cached, and the global-setting lifetime is written inline as 2 * 60.
    ''' </summary>
    Private Const NomAcctCacheDurationSecs As Integer = 60
    Private Const ParamCacheDurationMin As Integer = 2
    Private Const CurrencyCacheDurationSecs As Integer = 60
    Private Const UfSetCacheDurationSecs As Integer = 60
    Private Const DocStatusCacheDurationSecs As Integer = 60
    ''' <summary>
    ''' Most codes or ids put into one IN filter; e.g. 120 codes give three queries of 50, 50 and
    ''' 20.
    ''' </summary>
    Private Const PrecacheBatchSize As Integer = 50

    Private Shared Function IsCacheItemExpired(ByVal item As XmlElement) As Boolean
        ' A node is expired once its stored tick count is below Now.Ticks. Every node passed here
        ' must carry the expiry attribute, because Long.Parse throws on an empty value.
        Return (Long.Parse(item.GetAttribute(AttributeExpiryTime), NumberStyles.Any, CultureInfo.InvariantCulture) < (Now.Ticks))
    End Function

    ''' <summary>
    ''' Loads an empty CACHE root into the current thread's document, dropping every cached node,
    ''' placeholder and per-database attribute; on a thread that has not used the cache yet it does
    ''' nothing, and the Cache property later creates a fresh document anyway.
    ''' </summary>
    Public Shared Sub ResetCache()
        If _cache IsNot Nothing Then
            _cache.LoadXml("<CACHE />")
        End If
    End Sub

    Protected Shared Sub ClearItemFromCache(ByVal dataItem As IPSFNetDataItem)
        ' Items in error or unavailable states are skipped without touching the cache.
        If dataItem Is Nothing OrElse dataItem.State = DataStates.PSFDS_ERROR OrElse _
                    dataItem.State = DataStates.PSFDS_UNAVAILABLE Then
            Exit Sub
        End If

        ' The database code comes from the item itself, so edits in a non-active database evict
        ' from that database's node.
        Dim dbCode As String = CUtils.DataItemDatabase(dataItem)
        Select Case dataItem.DataType
            Case DataTypes.PSFDT_NOMINDEX
                Exit Sub
            Case DataTypes.PSFDT_NOMINAL
                ' Nominals are found by id in field 0 first and by code in field 1 with the item's
                ' company as a fallback, so a new record without an id can still evict a cached
                ' entry or placeholder of the same code.
                Dim nomNode As XmlElement = MELRETIXBusinessObjectBase.FindNominalInCache(CUtils.DataValueAsInt(dataItem, 0), dbCode)
                If nomNode Is Nothing Then
                    nomNode = MELRETIXBusinessObjectBase.FindNominalInCache(CUtils.DataValueAsStr(dataItem, 1), CUtils.DataItemCompany(dataItem), dbCode)
                End If
                If nomNode Is Nothing Then
                    Exit Sub
                End If
                ' The node found is a child of that database node, so RemoveChild detaches it and
                ' the next lookup reloads from the database.
                FindDatabaseInCache(dbCode).RemoveChild(nomNode)

            Case DataTypes.PSFDT_LEDGER
                ' Ledger items hold their id in field 18 and their code in field 0.
                Dim ledgerNode As XmlElement = MELRETIXBusinessObjectBase.FindLedgerInCache(CUtils.DataValueAsInt(dataItem, 18), dbCode)
                If ledgerNode Is Nothing Then
                    ledgerNode = MELRETIXBusinessObjectBase.FindLedgerInCache(CUtils.DataValueAsStr(dataItem, 0), dbCode)
                End If
                If ledgerNode Is Nothing Then
                    Exit Sub
                End If
                FindDatabaseInCache(CUtils.DataItemDatabase(dataItem)).RemoveChild(ledgerNode)

            Case DataTypes.PSFDT_ACCOUNT
                Dim acctNode As XmlElement = MELRETIXBusinessObjectBase.FindAccountInCache(CUtils.DataValueAsInt(dataItem, 0), dbCode)
                If acctNode Is Nothing Then
                    ' Accounts fall back to ledger code in field 1 and account code in field 2.
                    acctNode = MELRETIXBusinessObjectBase.FindAccountInCache(CUtils.DataValueAsStr(dataItem, 1), CUtils.DataValueAsStr(dataItem, 2), dbCode)
                End If
                If acctNode Is Nothing Then
                    Exit Sub
                End If
                FindDatabaseInCache(dbCode).RemoveChild(acctNode)

            Case DataTypes.PSFDT_CURRENCY
                ' Currencies are matched by code in field 1 only.
                Dim curncyNode As XmlElement = MELRETIXBusinessObjectBase.FindCurrencyInCache(CUtils.DataValueAsStr(dataItem, 1), dbCode)
                If curncyNode Is Nothing Then
                    Exit Sub
                End If
                MELRETIXBusinessObjectBase.FindDatabaseInCache(dbCode).RemoveChild(curncyNode)

            Case DataTypes.PSFDT_USERFIELD_SET
                ' Userfield sets are matched by id in field 0; a set not cached is ignored.
                Dim setNode As XmlElement = MELRETIXBusinessObjectBase.FindUserfieldSetInCache(CUtils.DataValueAsInt(dataItem, 0), dbCode)
                If setNode IsNot Nothing Then
                    MELRETIXBusinessObjectBase.FindDatabaseInCache(dbCode).RemoveChild(setNode)
                End If

            ' Other data types, like the nominal index items handled above, have nothing to evict.
            Case Else
                Exit Sub
        End Select
    End Sub


    ''' <summary>
    ''' Loads nominal codes of one company in batches, then leaves an invalid placeholder for each
    ''' code still missing, so repeat lookups of an unknown code hit the cache for
    ''' NomAcctCacheDurationSecs instead of querying again. Blank company and database fall back to
    ''' the session's active ones.
    ''' </summary>
    Private Shared Sub PreloadNominalCache(ByVal nominalCodes() As String, ByVal companyCode As String, ByVal database As String)
        If nominalCodes Is Nothing OrElse nominalCodes.Length < 1 Then Exit Sub
        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If
        If String.IsNullOrWhiteSpace(companyCode) Then
            companyCode = ContextUtilities.Session.ActiveCompany
        End If

        'Form the condition to find all the nominals
        Dim filterBuilder As New Text.StringBuilder(1024)
        ' pass steps by PrecacheBatchSize; each batch builds one company-and-code filter, with
        ' every value passed through CUtils.QuoteForSQL.
        For pass As Integer = 0 To nominalCodes.Length - 1 Step PrecacheBatchSize
            filterBuilder.Append("[N].[COMPANYCODE]=" & CUtils.QuoteForSQL(companyCode))
            filterBuilder.Append(" AND [N].[NOMINAL] IN (")
            Dim count As Integer = 0
            For subIndex As Integer = 0 To PrecacheBatchSize - 1
                ' Stops early on the last, partial batch; count records how many codes went into
                ' it and becomes the SQL row limit.
                If pass + subIndex >= nominalCodes.Length Then Exit For
                If subIndex > 0 Then
                    filterBuilder.Append(","c)
                End If
                filterBuilder.Append(CUtils.QuoteForSQL(nominalCodes(pass + subIndex)))
                count += 1
            Next
            filterBuilder.Append(")"c)
            If count > 0 Then
                LoadNominalDataIntoCache(filterBuilder.ToString, database, count)
            End If
            ' Clearing the builder reuses it for the next batch.
            filterBuilder.Length = 0
        Next

        'Go through the input list, adding a default invalid node for any nominals not
        'added above
        For Each nominalCode As String In nominalCodes
            ' Checked after all batches so codes that matched a row are left alone and only misses
            ' get a placeholder.
            Dim nomElement As XmlElement = _
                        FindNominalInCache(nominalCode, companyCode, database)
            If nomElement Is Nothing Then
                ' _cache is non-null here because FindNominalInCache above reached it through
                ' FindDatabaseInCache.
                nomElement = _cache.CreateElement(NodeNominal)
                nomElement.SetAttribute(AttributeCode, nominalCode)
                nomElement.SetAttribute(AttributeCompany, companyCode)
                ' Placeholders carry id Int32.MinValue and Valid False; GetCachedNominal turns
                ' such a node into Nothing.
                nomElement.SetAttribute(AttributeId, Int32.MinValue.ToString(CultureInfo.InvariantCulture))
                SetCacheItemExpiry(nomElement, NomAcctCacheDurationSecs)
                nomElement.SetAttribute(AttributeValid, False.ToString())
                FindDatabaseInCache(database).AppendChild(nomElement)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Id-based counterpart: ids are appended as plain integers, e.g. [N].[ID] IN (3,7,12), and
    ''' each id with no row gets a placeholder whose code and company are '??' and whose id is the
    ''' requested one, so the by-id lookup finds it.
    ''' </summary>
    Private Shared Sub PreloadNominalCache(ByVal nominalIds() As Integer, ByVal database As String)
        If nominalIds Is Nothing OrElse nominalIds.Length < 1 Then
            Exit Sub
        End If
        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        'Form the condition to find all the nominals
        Dim filterBuilder As New System.Text.StringBuilder(1024)
        For pass As Integer = 0 To nominalIds.Length - 1 Step PrecacheBatchSize
            filterBuilder.Append("[N].[ID] IN (")
            Dim count As Integer = 0
            For subIndex As Integer = 0 To PrecacheBatchSize - 1
                If pass + subIndex >= nominalIds.Length Then Exit For
                If subIndex > 0 Then filterBuilder.Append(","c)
                filterBuilder.Append(nominalIds(pass + subIndex))
                count += 1
            Next
            filterBuilder.Append(")"c)
            If count > 0 Then
                LoadNominalDataIntoCache(filterBuilder.ToString, database, count)
            End If
            filterBuilder.Length = 0
        Next

        'Go through the input list, adding a default invalid node for any nominals not
        'added above
        For Each nominalId As Integer In nominalIds
            Dim nomElement As XmlElement = FindNominalInCache(nominalId, database)
            If nomElement Is Nothing Then
                nomElement = _cache.CreateElement(NodeNominal)
                nomElement.SetAttribute(AttributeCode, "??")
                nomElement.SetAttribute(AttributeCompany, "??")
                nomElement.SetAttribute(AttributeId, nominalId.ToString(CultureInfo.InvariantCulture))
                SetCacheItemExpiry(nomElement, NomAcctCacheDurationSecs)
                nomElement.SetAttribute(AttributeValid, False.ToString())
                FindDatabaseInCache(database).AppendChild(nomElement)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Preloads the cache with the nominals, ledgers and accounts used by the lines
    ''' of the specified document.
    ''' </summary>
    ''' <param name="documentDataItem"></param>
    Protected Sub PreloadCache(ByVal documentDataItem As IPSFNetDataItem)
        ' Only document items are handled; anything else returns without touching the cache.
        If documentDataItem Is Nothing OrElse documentDataItem.DataType <> DataTypes.PSFDT_DOCUMENT Then
            Exit Sub
        End If


        'Get all the nominal codes mentioned in the document (note that if the company is
        'blank the active company is assumed).
        Dim nominalCodeList As New StringCollection
        ' Entries have the form 'nominal\account' and tie an account code to the nominal whose
        ' ledger it belongs to; they are used further down to batch account lookups per ledger.
        Dim nominalCompPairList As New StringCollection
        Dim mode As MELRETIXNetSystem.AppModes = CUtils.DataItemMode(documentDataItem)
        ' Nominals are looked up under the document's company, not a per-line company.
        Dim companyCode As String = CUtils.DataItemCompany(documentDataItem)
        ' Can take the nomcode from the docdetail record, but only if a single split, or none defined
        For Each detailDataItem As IPSFNetDataItem In documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
            ' Sales documents, and other lines with fewer than two nominal splits, take nominal
            ' and account from the detail line (fields 5 and 7); lines with two or more splits
            ' take them from each split instead.
            If mode = MELRETIXNetSystem.AppModes.APPMODE_SALES OrElse detailDataItem.AssocList(DataTypes.PSFDT_NOMSPLIT).Count < 2 Then
                Dim nominalCodeDocDet As String = CUtils.DataValueAsStr(detailDataItem, 5)

                If Not String.IsNullOrWhiteSpace(nominalCodeDocDet) Then
                    If Not nominalCodeList.Contains(nominalCodeDocDet) Then
                        nominalCodeList.Add(nominalCodeDocDet)
                    End If
                    Dim nominalCodeCompandDP As String = CUtils.DataValueAsStr(detailDataItem, 7)
                    If Not String.IsNullOrWhiteSpace(nominalCodeCompandDP) AndAlso _
                                Not nominalCompPairList.Contains(String.Format(CultureInfo.InvariantCulture, "{0}\{1}", nominalCodeDocDet, nominalCodeCompandDP)) Then
                        nominalCompPairList.Add(String.Format(CultureInfo.InvariantCulture, "{0}\{1}", nominalCodeDocDet, nominalCodeCompandDP))
                    End If
                End If
            Else
                For Each splitdataItem As IPSFNetDataItem In detailDataItem.AssocList(DataTypes.PSFDT_NOMSPLIT)
                    ' In a split, field 7 is the nominal and field 5 is the account code paired
                    ' with it.
                    Dim nominalCodeNomSplit As String = CUtils.DataValueAsStr(splitdataItem, 7)
                    Dim comp As String = CUtils.DataValueAsStr(splitdataItem, 5)
                    Dim databaseId As Integer = CUtils.DataValueAsInt(splitdataItem, 14)
                    If Not String.IsNullOrWhiteSpace(nominalCodeNomSplit) Then
                        ' Splits aimed at another database are skipped; a negative database id
                        ' counts as the active database.
                        If databaseId < 0 OrElse
                            databaseId = ContextUtilities.Session.ActiveDatabaseId Then
                            If Not nominalCodeList.Contains(nominalCodeNomSplit) Then
                                nominalCodeList.Add(nominalCodeNomSplit)
                            End If
                            If Not String.IsNullOrWhiteSpace(comp) AndAlso _
                                        Not nominalCompPairList.Contains(String.Format(CultureInfo.InvariantCulture, "{0}\{1}", nominalCodeNomSplit, comp)) Then
                                nominalCompPairList.Add(String.Format(CultureInfo.InvariantCulture, "{0}\{1}", nominalCodeNomSplit, comp))
                            End If
                        End If
                    End If
                Next
            End If
        Next


        'Preload nominal and account information for nominal's company
        If nominalCodeList.Count >= 1 Then
            ' Copies the distinct codes into an array for one batched preload under the document's
            ' company in the active database.
            Dim nomCodes(nominalCodeList.Count - 1) As String
            nominalCodeList.CopyTo(nomCodes, 0)
            PreloadNominalCache(nomCodes, companyCode, ContextUtilities.Session.ActiveDatabase)

            Dim ledgerIds As New StringCollection
            ' The query is evaluated lazily while the loop adds to ledgerIds, so its Contains test
            ' sees ids added earlier and each ledger id is kept once. GetCachedNominal reads nodes
            ' just preloaded, so it normally finds them without querying.
            For Each ledgerId As String In From cachedNominal As XmlElement In nominalCodeList.Cast(Of String)().Select(Function(nominalCode As String) Me.GetCachedNominal(nominalCode, companyCode))
                                           Where cachedNominal IsNot Nothing
                                           Select ledgerId1 = cachedNominal.GetAttribute(AttributeLedgerId)
                                           Where Not String.IsNullOrWhiteSpace(ledgerId1) AndAlso Not ledgerIds.Contains(ledgerId1)
                ledgerIds.Add(ledgerId)
            Next

            If ledgerIds.Count >= 1 Then
                Dim ledIds(ledgerIds.Count - 1) As Integer
                Dim idx As Integer = 0
                For Each ledID As String In ledgerIds
                    ' Ledger ids were cached as text and are parsed back to integers for the
                    ' id-based preload.
                    ledIds(idx) = CUtils.StrAsInt(ledID)
                    idx += 1
                Next
                PreloadLedgerCache(ledIds, ContextUtilities.Session.ActiveDatabase)

                ' Account preloading is nested under the ledger branch, so no accounts are loaded
                ' when none of the nominals resolved to a ledger.
                If nominalCompPairList.Count >= 1 Then
                    ' A scratch document, separate from the cache, groups account codes under
                    ' their ledger code as L nodes holding A children, with XPath lookups removing
                    ' duplicates.
                    Dim nominallCompairsAccts As New XmlDocument
                    nominallCompairsAccts.LoadXml("<ACCTS />")
                    For Each nomWithComp As String In nominalCompPairList
                        ' Only the first two parts of the split are used, nominal then account.
                        Dim nomWithComparr As String() = nomWithComp.Split("\".ToCharArray())
                        Dim nominalCodeWithComp As String = nomWithComparr(0)
                        Dim accountcodeWithComp As String = nomWithComparr(1)
                        ' The nominal is read from the cache under the document company; a pair
                        ' whose nominal was not found contributes no account.
                        Dim cachedNominalWithComp As System.Xml.XmlElement = GetCachedNominal(nominalCodeWithComp, companyCode)
                        If cachedNominalWithComp IsNot Nothing Then
                            Dim ledgercodewComp As String = cachedNominalWithComp.GetAttribute(AttributeLedger)
                            Dim ledgerNode As XmlElement = DirectCast(nominallCompairsAccts.DocumentElement.SelectSingleNode(String.Format(CultureInfo.InvariantCulture, "{0}[@{1}={2}]", NodeLedger, AttributeCode, CUtils.XmlMatchValue(ledgercodewComp))), XmlElement)
                            If ledgerNode Is Nothing Then
                                ledgerNode = nominallCompairsAccts.CreateElement(NodeLedger)
                                ledgerNode.SetAttribute(AttributeCode, ledgercodewComp)
                                nominallCompairsAccts.DocumentElement.AppendChild(ledgerNode)
                            End If
                            Dim accountNode As XmlElement = DirectCast(ledgerNode.SelectSingleNode(String.Format(CultureInfo.InvariantCulture, "{0}[@{1}={2}]", NodeAccount, AttributeCode, CUtils.XmlMatchValue(accountcodeWithComp))), XmlElement)
                            If accountNode Is Nothing Then
                                accountNode = nominallCompairsAccts.CreateElement(NodeAccount)
                                accountNode.SetAttribute(AttributeCode, accountcodeWithComp)
                                ledgerNode.AppendChild(accountNode)
                            End If
                        End If
                    Next

                    ' One PreloadAccountCache call per ledger; e.g. pairs N1\A1 and N2\A2 whose
                    ' nominals both sit in ledger SL give a single call for SL with A1 and A2.
                    For Each ledgerWithComp As XmlElement In nominallCompairsAccts.DocumentElement.SelectNodes(NodeLedger)
                        Dim ledgerCodeComp As String = ledgerWithComp.GetAttribute(AttributeCode)
                        ' The array is sized from the ledger's children, all of which are A nodes
                        ' created above.
                        Dim accountCodes(ledgerWithComp.ChildNodes.Count - 1) As String
                        idx = 0
                        For Each accountWModComp As XmlElement In ledgerWithComp.ChildNodes
                            accountCodes(idx) = accountWModComp.GetAttribute(AttributeCode)
                            idx += 1
                        Next
                        PreloadAccountCache(accountCodes, ledgerCodeComp, ContextUtilities.Session.ActiveDatabase)
                    Next
                End If
            End If
        End If

    End Sub

    Private Shared Sub LoadNominalDataIntoCache(ByVal filter As String, ByVal database As String, ByVal numberOfExpectedMatches As Integer)
        ' Runs one SELECT on M_NOMINAL with the prepared filter and writes each row into the
        ' cache, updating an existing node with the same id in place; exceptions are traced and
        ' rethrown to the caller.
        Using sql As New MelretixSqlHelper(database)
            Using database_ As IPSFNetDal = MELRETIXNetDal.CreateInstance()
                Try

                    sql.AddStatement()
                    sql.AddTable("[M_NOMINAL]", "[N]")
                    ' The limit equals the number of keys in the batch.
                    sql.SetLimit(numberOfExpectedMatches)
                    sql.NoTableLocks = True
                    sql.AddStatementPredicate(filter)
                    'Main columns
                    sql.AddField("[ID],[NOMINAL],[COMPANYCODE],[TITLE],[ACCESS],[INPUTALLOWED]," & _
                                "[LEDGER],[TYPE],[SHOWUSERVALUE],[CURRENCY],[DETAILSTATUS]," & _
                                "[LEDGER_ID],[USERFIELD_SET_ID]")
                    'Add access control (for all users or if this user can post)
                    If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) Then
                        ' Role columns are selected only when nominal security is on; the reader
                        ' indexes 13 to 16 below depend on the same test.
                        sql.AddField("[ROLE_VIEW],[ROLE_MODIFY],[ROLE_ADD_LEDGER],[ROLE_POST]")
                    End If

                    Using sqlReader As IDalDataReader = database_.GetReader(sql)
                        'Placed in file structure for cache
                        While sqlReader.HasRows AndAlso sqlReader.Read
                            Dim id As Integer = CUtils.VarAsInt(sqlReader.GetValue(0))
                            ' Matched by id, so a reload refreshes the existing node rather than
                            ' adding a second one.
                            Dim nomElement As XmlElement = FindNominalInCache(id, database)
                            If nomElement Is Nothing Then
                                nomElement = _cache.CreateElement(NodeNominal)
                                FindDatabaseInCache(database).AppendChild(nomElement)

                            End If
                            'Set/update all the column values
                            nomElement.SetAttribute(AttributeId, id.ToString(CultureInfo.InvariantCulture))
                            ' Codes, company and flag columns go through MakeUpper before storage;
                            ' titles, access, ids and role values are kept as read.
                            nomElement.SetAttribute(AttributeCode, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(1))))
                            nomElement.SetAttribute(AttributeCompany, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(2))))
                            nomElement.SetAttribute(AttributeTitle, CUtils.VarAsStr(sqlReader.GetValue(3)))
                            nomElement.SetAttribute(AttributeAccess, CUtils.VarAsStr(sqlReader.GetValue(4)))
                            nomElement.SetAttribute(AttributeInputAllowed, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(5))))
                            nomElement.SetAttribute(AttributeLedger, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(6))))
                            nomElement.SetAttribute(AttributeType, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(7))))
                            nomElement.SetAttribute(AttributeShowUserValue, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(8))))
                            nomElement.SetAttribute(AttributeCurrency, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(9))))
                            nomElement.SetAttribute(AttributeDetailStatus, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(10))))
                            nomElement.SetAttribute(AttributeLedgerId, CUtils.VarAsStr(sqlReader.GetValue(11)))
                            nomElement.SetAttribute(AttributeUserfieldSetId, CUtils.VarAsStr(sqlReader.GetValue(12)))
                            If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) Then
                                nomElement.SetAttribute(AttributeRoleView, CUtils.VarAsStr(sqlReader.GetValue(13)))
                                nomElement.SetAttribute(AttributeRoleModify, CUtils.VarAsStr(sqlReader.GetValue(14)))
                                nomElement.SetAttribute(AttributeRoleAddLedger, CUtils.VarAsStr(sqlReader.GetValue(15)))
                                nomElement.SetAttribute(AttributeRolePost, CUtils.VarAsStr(sqlReader.GetValue(16)))
                            Else
                                nomElement.SetAttribute(AttributeRoleView, String.Empty)
                                nomElement.SetAttribute(AttributeRoleModify, String.Empty)
                                nomElement.SetAttribute(AttributeRoleAddLedger, String.Empty)
                                nomElement.SetAttribute(AttributeRolePost, String.Empty)
                            End If
                            'Set/update user cache data
                            SetCacheItemExpiry(nomElement, NomAcctCacheDurationSecs)
                            nomElement.SetAttribute(AttributeValid, Boolean.TrueString)
                        End While
                        sqlReader.Close()
                    End Using
                Catch ex As Exception
                    CUtils.TraceException(ex)
                    ' Rethrown after tracing, unlike the period and location lookups, which
                    ' swallow errors.
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    '''Get the id for a userfield set associated with the mode
    ''' </summary>
    ''' <param name="database">String giving the name of the database</param>
    ''' <returns>An integer corresponding to the global userfield set id used by the given 
    ''' mode in the given database. Returns Integer.MinValue if either the database name given 
    ''' is not a company database name, the application mode is not supported, 
    ''' or the global userfield set does not exist for the mode in the given database.</returns>
    ''' <remarks> 
    ''' The GlobalUserfieldSetId is used by the UserfieldSet  business objects to look up all 
    ''' the userfields attached to a given document template. The userfields on a given document 
    ''' template are determined by the userfield sets the documents template's analytical modules 
    ''' (nominal analysis, job analysis, jobsheet analysis, and location) are assigned to. For 
    ''' certain modes only e.g. MODE_PURCH.MODE_ACC, all analytical modules are forced to use a 
    ''' global userfield set, thereby also making the userfields on these modules global. The 
    ''' Global user fields set is used to store these global userfields.
    ''' </remarks>         
    Protected Function GetGlobalUserfieldSetId(ByVal database As String) As Integer
        ' Defaults to accounts mode.
        Return GetGlobalUserfieldSetId(database, MELRETIXNetSystem.AppModes.APPMODE_ACC)
    End Function

    Protected Function GetGlobalUserfieldSetId(ByVal database As String, ByVal mode As MELRETIXNetSystem.AppModes) As Integer

        ' Only accounts and purchasing modes have a global set; every other mode returns
        ' Int32.MinValue without a query.
        Select Case mode
            Case MELRETIXNetSystem.AppModes.APPMODE_ACC, MELRETIXNetSystem.AppModes.APPMODE_PURCH
                'Only accounts and purchasing modes force globals
            Case Else
                Return Int32.MinValue
        End Select

        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If
        ' The result is cached as an attribute on the database node itself, which has no expiry,
        ' so it lasts until ResetCache runs on this thread.
        Dim dbCache As XmlElement = MELRETIXBusinessObjectBase.FindDatabaseInCache(database)
        Dim cacheAttrib As String = String.Empty
        Dim globalSetName As String = String.Empty
        ' Accounts uses attribute 'd1' and set PSFGLOBAL; purchasing uses 'x1' and PSFGLOBAL_DP.
        Select Case mode
            Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                cacheAttrib = AttributeUserfieldSetId
                globalSetName = "PSFGLOBAL"
            Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
                cacheAttrib = AttributeUserfieldSetIdPurchasing
                globalSetName = "PSFGLOBAL_DP"
        End Select

        ' An absent attribute is read as -1, the not-yet-looked-up mark; any other value,
        ' including Int32.MinValue for a set known to be missing, is returned as cached.
        Dim setId As Integer = CUtils.StrAsInt(dbCache.GetAttribute(cacheAttrib), -1)
        If setId = -1 Then
            'Not already cached, try to determine from database
            Try

                Using sql As New MelretixSqlHelper(database)
                    sql.AddStatement()
                    sql.AddTable("[M_USERFIELD_SETS]")
                    sql.SetLimit(1)
                    sql.NoTableLocks = True
                    sql.AddStatementPredicate("[SET_NAME]=" & sql.AddParameter(globalSetName))
                    sql.AddField("[ID]")
                    ' Int32.MinValue is the default when no set exists; e.g. with no PSFGLOBAL row
                    ' the attribute holds '-2147483648' and later calls return Int32.MinValue
                    ' without querying.
                    setId = QueryDataItemInteger(sql, Int32.MinValue)
                    'Set the attribute whether or not found, so the sub-query is not executed again
                    dbCache.SetAttribute(cacheAttrib, setId.ToString(CultureInfo.InvariantCulture))
                End Using

            Catch ex As Exception
                CUtils.TraceException(ex)
                ' A failed query is rethrown before the attribute is written, so the next call
                ' tries the database again.
                Throw
            End Try
        End If

        Return setId

    End Function


    ''' <summary>
    ''' Standard GetCached pattern: look in the cache, preload this one code on a miss, look again,
    ''' and turn an invalid placeholder into Nothing. A blank code returns Nothing without touching
    ''' the cache.
    ''' </summary>
    Protected Function GetCachedNominal(ByVal nominalCode As String, ByVal companyCode As String, ByVal database As String) As XmlElement
        If String.IsNullOrWhiteSpace(nominalCode) Then
            Return Nothing
        End If
        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If
        If String.IsNullOrWhiteSpace(companyCode) Then
            companyCode = ContextUtilities.Session.ActiveCompany
        End If

        'Get from the cache if known
        Dim node As XmlElement = MELRETIXBusinessObjectBase.FindNominalInCache(nominalCode, companyCode, database)
        'Not in cache, so we need to preload this nominal
        If node Is Nothing Then
            ' After PreloadNominalCache the second look finds either the loaded row or the
            ' placeholder it added.
            PreloadNominalCache(New String() {nominalCode}, companyCode, database)
            node = MELRETIXBusinessObjectBase.FindNominalInCache(nominalCode, companyCode, database)
        End If
        If node IsNot Nothing Then
            ' Placeholders hold Valid 'False', so misses come back as Nothing while still saving a
            ' query for their lifetime.
            If Not CUtils.StrAsBoolean(node.GetAttribute(AttributeValid)) Then
                node = Nothing
            End If
        End If

        Return node
    End Function

    ''' <summary>
    ''' Private shortcut for the active database.
    ''' </summary>
    Private Function GetCachedNominal(ByVal nominalCode As String, ByVal companyCode As String) As XmlElement
        Return Me.GetCachedNominal(nominalCode, companyCode, String.Empty)
    End Function

    Protected Function GetCachedNominal(ByVal nominalCode As String) As XmlElement
        Return Me.GetCachedNominal(nominalCode, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' By-id version of the same pattern; the placeholder added for an unknown id is found by that
    ''' id on the second look.
    ''' </summary>
    Protected Function GetCachedNominal(ByVal nominalId As Integer, ByVal database As String) As XmlElement

        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim node As XmlElement = MELRETIXBusinessObjectBase.FindNominalInCache(nominalId, database)

        If node Is Nothing Then
            PreloadNominalCache(New Integer() {nominalId}, database)
            node = MELRETIXBusinessObjectBase.FindNominalInCache(nominalId, database)
        End If
        If node IsNot Nothing Then
            If Not CUtils.StrAsBoolean(node.GetAttribute(AttributeValid)) Then
                node = Nothing
            End If
        End If

        Return node

    End Function

    Protected Function GetCachedNominal(ByVal nominalId As Integer) As XmlElement
        Return Me.GetCachedNominal(nominalId, String.Empty)
    End Function

    ''' <summary>
    ''' Returns only unexpired nodes, removing an expired one from its database node so the caller
    ''' reloads it. Blank company and database default to the session's active ones, as the loaders
    ''' do.
    ''' </summary>
    Private Shared Function FindNominalInCache(ByVal nominalCode As String, ByVal companyCode As String, ByVal database As String) As XmlElement

        If String.IsNullOrWhiteSpace(nominalCode) Then
            Return Nothing
        End If
        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If
        If String.IsNullOrWhiteSpace(companyCode) Then
            companyCode = ContextUtilities.Session.ActiveCompany
        End If

        Dim databaseNode As XmlElement = MELRETIXBusinessObjectBase.FindDatabaseInCache(database)
        ' Matches on company and code together, so the same nominal code in two companies gives
        ' two separate nodes.
        Dim node As XmlElement = DirectCast(databaseNode.SelectSingleNode( _
                    String.Format(CultureInfo.InvariantCulture, _
                            "{0}[@{1}={2} and @{3}={4}]", _
                            NodeNominal, _
                            AttributeCompany, CUtils.XmlMatchValue(companyCode), _
                            AttributeCode, CUtils.XmlMatchValue(nominalCode))), XmlElement)
        If node Is Nothing Then
            Return Nothing
        Else
            ' Expired nodes are deleted here rather than refreshed; the Get methods then reload
            ' them through the Preload path.
            If IsCacheItemExpired(node) Then
                'Out of date - remove from cache
                databaseNode.RemoveChild(node)
                node = Nothing
            End If
            Return node
        End If

    End Function

    ''' <summary>
    ''' By-id lookup; company is not part of the match.
    ''' </summary>
    Private Shared Function FindNominalInCache(ByVal nominalId As Integer, ByVal database As String) As XmlElement

        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim databaseNode As XmlElement = MELRETIXBusinessObjectBase.FindDatabaseInCache(database)

        Dim node As XmlElement = DirectCast(databaseNode.SelectSingleNode( _
                                    String.Format(CultureInfo.InvariantCulture, _
                                                    "{2}[@{0}={1}]", _
                                                    AttributeId, _
                                                    CUtils.XmlMatchValue(nominalId.ToString(CultureInfo.InvariantCulture)), _
                                                    NodeNominal)), XmlElement)
        If node Is Nothing Then
            Return Nothing
        Else
            If IsCacheItemExpired(node) Then
                'Out of date - remove from cache
                databaseNode.RemoveChild(node)
                node = Nothing
            End If
            Return node
        End If

    End Function

    ''' <summary>
    ''' Reads a document status from MP_DOCSTATUS on a miss and caches it for
    ''' DocStatusCacheDurationSecs; an unknown status gets no placeholder, so it is queried again on
    ''' every call. Exceptions are traced and rethrown.
    ''' </summary>
    Protected Shared Function GetCachedDocStatus(ByVal documentStatus As String, Optional ByVal database As String = Nothing) As XmlElement
        If String.IsNullOrWhiteSpace(documentStatus) Then
            Return Nothing
        End If
        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        'Get from the cache if known
        Dim statusNode As XmlElement = MELRETIXBusinessObjectBase.FindDocumentStatusInCache(documentStatus, database)
        If statusNode Is Nothing Then
            Try

                Using database_ As IPSFNetDal = MELRETIXNetDal.CreateInstance()
                    Using helper As New MelretixSqlHelper(database)
                        'Build SQL
                        helper.AddStatement()
                        helper.NoTableLocks = True
                        helper.AddTable("[MP_DOCSTATUS]")
                        ' The status is bound as a parameter; only the first row is read.
                        helper.AddStatementPredicate("[POPSTATUS]=" & helper.AddParameter(documentStatus))
                        helper.AddField("[TITLE],[SETDETAILS],[SETDOCUMENT],[SETLINKED],[COMMITAMOUNT],[ADVANCE]")
                        'Read and populate cache
                        Using sqlReader As IDalDataReader = database_.GetReader(helper)
                            ' _cache exists at this point because FindDocumentStatusInCache went
                            ' through FindDatabaseInCache.
                            If sqlReader.HasRows AndAlso sqlReader.Read Then
                                statusNode = _cache.CreateElement(NodeDocumentStatus)
                                MELRETIXBusinessObjectBase.FindDatabaseInCache(database).AppendChild(statusNode)
                                'Set all the column values
                                statusNode.SetAttribute(AttributeCode, CUtils.MakeUpper(documentStatus))
                                statusNode.SetAttribute(AttributeTitle, CUtils.VarAsStr(sqlReader.GetValue(0)))
                                statusNode.SetAttribute(AttributeSetDetails, CUtils.VarAsStr(sqlReader.GetValue(1)))
                                statusNode.SetAttribute(AttributeSetDocument, CUtils.VarAsStr(sqlReader.GetValue(2)))
                                statusNode.SetAttribute(AttributeSetLinked, CUtils.VarAsStr(sqlReader.GetValue(3)))
                                statusNode.SetAttribute(AttributeCommitAmount, CUtils.VarAsStr(sqlReader.GetValue(4)))
                                statusNode.SetAttribute(AttributeAdvance, CUtils.VarAsStr(sqlReader.GetValue(5)))
                                'Set/update user cache data
                                MELRETIXBusinessObjectBase.SetCacheItemExpiry(statusNode, DocStatusCacheDurationSecs)
                                statusNode.SetAttribute(AttributeValid, Boolean.TrueString)
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                CUtils.TraceException(ex)
                Throw
            End Try
            ' Re-read through the Find method so the node returned is the one now stored in the
            ' cache.
            statusNode = MELRETIXBusinessObjectBase.FindDocumentStatusInCache(documentStatus, database)
        End If
        If statusNode IsNot Nothing Then
            If Not CUtils.StrAsBoolean(statusNode.GetAttribute(AttributeValid)) Then
                statusNode = Nothing
            End If
        End If

        Return statusNode

    End Function

    Private Shared Function FindDocumentStatusInCache(ByVal documentStatus As String, Optional ByVal database As String = Nothing) As XmlElement

        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim databaseNode As XmlElement = MELRETIXBusinessObjectBase.FindDatabaseInCache(database)

        ' The requested status goes through MakeUpper as the stored code does, so both sides of
        ' the match are normalised the same way.
        Dim node As XmlElement = DirectCast(databaseNode.SelectSingleNode( _
                    String.Format(CultureInfo.InvariantCulture, _
                            "{0}[@{1}={2}]", _
                            NodeDocumentStatus, _
                            AttributeCode, CUtils.XmlMatchValue(CUtils.MakeUpper(documentStatus)))), XmlElement)
        If node Is Nothing Then
            Return Nothing
        Else
            If IsCacheItemExpired(node) Then
                'Out of date - remove from cache
                databaseNode.RemoveChild(node)
                node = Nothing
            End If
            Return node
        End If

    End Function

    ''' <summary>
    ''' Checks the cache for details of a specified currency code, or reads
    ''' then database and populates the cache (then returns details from the
    ''' cache).
    ''' </summary>
    ''' <param name="currencyCode">The currency code to retrieve data for.</param>
    ''' <returns>The cache node corresponding to the currency, or Nothing if
    ''' the currency is not found in the database.</returns>
    Private Shared Function GetCachedCurrency(ByVal currencyCode As String, ByVal database As String) As XmlElement
        ' Same read-through pattern as GetCachedDocStatus for M_CURRENCY, with no placeholder for
        ' a missing code; ConvertCurrency later appends CR rate children to the node returned.
        If String.IsNullOrWhiteSpace(currencyCode) Then
            Return Nothing
        End If
        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        'Get from the cache if known
        Dim currencyNode As XmlElement = MELRETIXBusinessObjectBase.FindCurrencyInCache(currencyCode, database)
        If currencyNode Is Nothing Then
            'Not in cache, so read from the database
            Try

                Using database_ As IPSFNetDal = MELRETIXNetDal.CreateInstance()
                    Using helper As New MelretixSqlHelper(database)
                        'Build SQL
                        helper.AddStatement()
                        helper.AddTable("[M_CURRENCY]")
                        helper.SetLimit(1)
                        helper.NoTableLocks = True
                        helper.AddStatementPredicate("[CURRENCY]=" & helper.AddParameter(currencyCode))
                        helper.AddField("[TITLE],[ACCESS],[SYMBOL],[RATEDECIMALS],[DISPLAYDECIMALS]")
                        'Read and populate cache
                        Using sqlReader As IDalDataReader = database_.GetReader(helper)
                            If sqlReader.HasRows AndAlso sqlReader.Read Then
                                currencyNode = _cache.CreateElement(NodeCurrency)
                                MELRETIXBusinessObjectBase.FindDatabaseInCache(database).AppendChild(currencyNode)
                                'Set all the column values
                                currencyNode.SetAttribute(AttributeCode, CUtils.MakeUpper(currencyCode))
                                currencyNode.SetAttribute(AttributeTitle, CUtils.VarAsStr(sqlReader.GetValue(0)))
                                currencyNode.SetAttribute(AttributeAccess, CUtils.VarAsStr(sqlReader.GetValue(1)))
                                currencyNode.SetAttribute(AttributeSymbol, CUtils.VarAsStr(sqlReader.GetValue(2)))
                                currencyNode.SetAttribute(AttributeRateDecimals, CUtils.VarAsStr(sqlReader.GetValue(3)))
                                currencyNode.SetAttribute(AttributeDisplayDecimals, CUtils.VarAsStr(sqlReader.GetValue(4)))
                                'Set/update user cache data
                                MELRETIXBusinessObjectBase.SetCacheItemExpiry(currencyNode, CurrencyCacheDurationSecs)
                                currencyNode.SetAttribute(AttributeValid, True.ToString)
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                CUtils.TraceException(ex)
                Throw
            End Try
            currencyNode = MELRETIXBusinessObjectBase.FindCurrencyInCache(currencyCode, database)
        End If
        If currencyNode IsNot Nothing Then
            If Not CUtils.StrAsBoolean(currencyNode.GetAttribute(AttributeValid)) Then
                currencyNode = Nothing
            End If
        End If

        Return currencyNode
    End Function

    Private Shared Function GetCachedCurrency(ByVal currencyCode As String) As XmlElement
        Return GetCachedCurrency(currencyCode, String.Empty)
    End Function

    ''' <summary>
    ''' Currency codes pass through MakeUpper on both the stored and the requested side before
    ''' matching.
    ''' </summary>
    Private Shared Function FindCurrencyInCache(ByVal currencyCode As String, Optional ByVal database As String = Nothing) As XmlElement
        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim databaseNode As XmlElement = MELRETIXBusinessObjectBase.FindDatabaseInCache(database)
        Dim node As XmlElement = DirectCast(databaseNode.SelectSingleNode( _
                    String.Format(CultureInfo.InvariantCulture, _
                            "{0}[@{1}={2}]", _
                            NodeCurrency, _
                            AttributeCode, CUtils.XmlMatchValue(CUtils.MakeUpper(currencyCode)))), XmlElement)
        If node Is Nothing Then
            Return Nothing
        Else
            If IsCacheItemExpired(node) Then
                'Out of date - remove from cache
                databaseNode.RemoveChild(node)
                node = Nothing
            End If
            Return node
        End If
    End Function

    ''' <summary>
    ''' Every per-database lookup starts here; the first request for a database code adds its D node
    ''' under the root, and reading Cache creates the thread's document if needed. D nodes carry no
    ''' expiry.
    ''' </summary>
    Private Shared Function FindDatabaseInCache(ByVal database As String) As XmlElement

        Dim node As XmlElement = DirectCast(MELRETIXBusinessObjectBase.Cache.SelectSingleNode( _
                    String.Format(CultureInfo.InvariantCulture, _
                            "{0}[@{1}={2}]", _
                            NodeDatabase, AttributeCode, _
                            CUtils.XmlMatchValue(database))), XmlElement)
        If node Is Nothing Then
            node = _cache.CreateElement(NodeDatabase)
            node.SetAttribute(AttributeCode, database)
            MELRETIXBusinessObjectBase.Cache.AppendChild(node)
        End If
        Return node
    End Function

    ''' <summary>
    ''' Gets a global setting as a string. The global setting is always
    ''' retrieved as a string, and is converted by the calling property if necessary.
    ''' </summary>
    ''' <param name="settingClass">The class of the requested global setting.</param>
    ''' <param name="setting">The subclass of the requested global setting.</param>
    ''' <returns>The string value of the global setting.</returns>
    Protected Function GetCachedGlobalSetting(ByVal settingClass As String, ByVal setting As String) As String

        ' Global settings sit directly under the root, keyed by class and name only, and are
        ' refetched through MELRETIXNetSystem.Settings once older than 120 seconds.
        Dim node As XmlElement = DirectCast(Cache.SelectSingleNode( _
                    String.Format(CultureInfo.InvariantCulture, _
                            "{0}[@{1}={2} and @{3}={4}]", _
                            NodeGlobalSetting, AttributeClass, CUtils.XmlMatchValue(settingClass), AttributeName, CUtils.XmlMatchValue(setting))), XmlElement)
        ' An expired node is removed before a fresh one is created, so at most one node per class
        ' and name exists.
        If node Is Nothing OrElse IsCacheItemExpired(node) Then
            If node IsNot Nothing Then
                Cache.RemoveChild(node)
            End If
            node = Cache.OwnerDocument.CreateElement(NodeGlobalSetting)
            node.SetAttribute(AttributeClass, settingClass)
            node.SetAttribute(AttributeName, setting)
            ' The server comes from the session; the remaining arguments are passed as given to
            ' MELRETIXNetSystem.Settings.
            node.SetAttribute(AttributeValue, MELRETIXNetSystem.Settings(ContextUtilities.Session.ServerName, String.Empty, settingClass, setting, String.Empty, ""))
            Cache.AppendChild(node)
            ' Expiry is set after the node is appended; the value returned is the attribute just
            ' written.
            SetCacheItemExpiry(node, 2 * 60)
        End If

        Return node.GetAttribute(AttributeValue)
    End Function

    Protected Shared Function GetCachedParameter(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams, ByVal database As String) As XmlElement
        ' Returns Nothing without creating the cache when this thread has none, so a parameter
        ' read never allocates the document.
        If _cache Is Nothing Then Return Nothing

        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If
        ' Parameter nodes sit under the root keyed by server, database and key, so the same key in
        ' two databases is cached separately.
        Dim node As XmlElement = DirectCast(Cache.SelectSingleNode(ParamCacheMatchString(parameterKey, ContextUtilities.Session.ServerName, database)), XmlElement)
        ' Expired nodes are reported as missing but not removed; SetCachedParameter later finds
        ' and overwrites the same node.
        If node Is Nothing OrElse IsCacheItemExpired(node) Then
            Return Nothing
        End If

        Return node

    End Function

    Private Shared Function ParamCacheMatchString(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams, ByVal server As String, ByVal database As String) As String
        ' The key is rendered with the d format, the enum's underlying integer, and quoted inline
        ' as an XPath string literal; e.g. a key whose value is 12 gives @r="12", matching the 12
        ' that SetCachedParameter stores.
        Return String.Format(CultureInfo.InvariantCulture, _
                            "{0}[@{1}={2} and @{3}={4} and @{5}={6}]", _
                            NodeNumParam, _
                            AttributeServer, CUtils.XmlMatchValue(server), _
                            AttributeDatabase, CUtils.XmlMatchValue(database), _
                            AttributeKey, String.Format(CultureInfo.InvariantCulture, """{0:d}""", parameterKey))
    End Function

    ''' <summary>
    ''' Creates or updates the node for this server, database and key, resetting its expiry to
    ''' ParamCacheDurationMin * 60 = 120 seconds on each write.
    ''' </summary>
    Protected Shared Sub SetCachedParameter(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams, ByVal parameterValue As Integer, ByVal database As String)
        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If
        Dim node As XmlElement = DirectCast(Cache.SelectSingleNode(ParamCacheMatchString(parameterKey, ContextUtilities.Session.ServerName, database)), XmlElement)

        If node Is Nothing Then
            node = _cache.CreateElement(NodeNumParam)
            node.SetAttribute(AttributeServer, ContextUtilities.Session.ServerName)
            node.SetAttribute(AttributeDatabase, database)
            ' The key is stored unquoted; the quotes in ParamCacheMatchString belong to the XPath
            ' literal.
            node.SetAttribute(AttributeKey, String.Format(CultureInfo.InvariantCulture, "{0:d}", parameterKey))
            Cache.AppendChild(node)
        End If
        node.SetAttribute(AttributeValue, parameterValue.ToString(CultureInfo.InvariantCulture))
        SetCacheItemExpiry(node, ParamCacheDurationMin * 60)

    End Sub

    ''' <summary>
    ''' Forces the next GetCachedParameter to miss by pushing the expiry 999 seconds into the past;
    ''' the node stays until SetCachedParameter rewrites it. Nothing happens when the thread has no
    ''' cache or no live node.
    ''' </summary>
    Protected Shared Sub ExpireCachedParameter(ByVal parameterKey As PSFBO_Params_Base.MELRETIXNumericParams, ByVal database As String)
        If _cache Is Nothing Then Exit Sub

        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If
        Dim node As XmlElement = MELRETIXBusinessObjectBase.GetCachedParameter(parameterKey, database)
        If node IsNot Nothing Then
            SetCacheItemExpiry(node, -999)
        End If
    End Sub

    ''' <summary>
    ''' Ledger codes are matched per database without a company, unlike nominals.
    ''' </summary>
    Protected Function GetCachedLedger(ByVal ledgerCode As String, ByVal database As String) As XmlElement

        If String.IsNullOrWhiteSpace(database) Then
            ' Checks the session first, so a missing session raises
            ' MelretixNullSessionStateException instead of failing on the property access.
            EnsureHaveSession()
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim node As XmlElement = MELRETIXBusinessObjectBase.FindLedgerInCache(ledgerCode, database)
        If node Is Nothing Then
            PreloadLedgerCache(New String() {ledgerCode}, database)
            node = MELRETIXBusinessObjectBase.FindLedgerInCache(ledgerCode, database)
        End If
        If node IsNot Nothing Then
            If Not CUtils.StrAsBoolean(node.GetAttribute(AttributeValid)) Then
                node = Nothing
            End If
        End If

        Return node

    End Function

    Protected Function GetCachedLedger(ByVal ledgerCode As String) As XmlElement
        Return Me.GetCachedLedger(ledgerCode, String.Empty)
    End Function

    ''' <summary>
    ''' By-id twin of GetCachedLedger, used by LedgerCodeFromId.
    ''' </summary>
    Private Function GetCachedLedger(ByVal ledgerId As Integer, ByVal database As String) As XmlElement

        If String.IsNullOrWhiteSpace(database) Then
            EnsureHaveSession()
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim node As XmlElement = MELRETIXBusinessObjectBase.FindLedgerInCache(ledgerId, database)
        If node Is Nothing Then
            PreloadLedgerCache(New Integer() {ledgerId}, database)
            node = MELRETIXBusinessObjectBase.FindLedgerInCache(ledgerId, database)
        End If
        If node IsNot Nothing Then
            If Not CUtils.StrAsBoolean(node.GetAttribute(AttributeValid)) Then
                node = Nothing
            End If
        End If

        Return node

    End Function

    Protected Function GetCachedLedger(ByVal ledgerId As Integer) As XmlElement
        Return Me.GetCachedLedger(ledgerId, String.Empty)
    End Function


    ''' <summary>
    ''' A blank code returns Nothing before any cache access.
    ''' </summary>
    Private Shared Function FindLedgerInCache(ByVal ledgerCode As String, ByVal database As String) As XmlElement

        If String.IsNullOrWhiteSpace(ledgerCode) Then
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim databaseNode As XmlElement = MELRETIXBusinessObjectBase.FindDatabaseInCache(database)
        Dim node As XmlElement = DirectCast(databaseNode.SelectSingleNode( _
                String.Format(CultureInfo.InvariantCulture, _
                        "{0}[@{1}={2}]", _
                        NodeLedger, AttributeCode, CUtils.XmlMatchValue(ledgerCode))), XmlElement)
        If node Is Nothing Then
            Return Nothing
        Else
            If IsCacheItemExpired(node) Then
                'Out of date - remove from cache
                databaseNode.RemoveChild(node)
                node = Nothing
            End If
            Return node
        End If
    End Function

    Private Shared Function FindLedgerInCache(ByVal ledgerId As Integer, ByVal database As String) As XmlElement

        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim databaseNode As XmlElement = MELRETIXBusinessObjectBase.FindDatabaseInCache(database)

        Dim node As XmlElement = DirectCast(databaseNode.SelectSingleNode( _
                    String.Format(CultureInfo.InvariantCulture, _
                            "{2}[@{0}={1}]", _
                            AttributeId, CUtils.XmlMatchValue(ledgerId.ToString(CultureInfo.InvariantCulture)), NodeLedger)), XmlElement)
        If node Is Nothing Then
            Return Nothing
        Else
            If IsCacheItemExpired(node) Then
                'Out of date - remove from cache
                databaseNode.RemoveChild(node)
                node = Nothing
            End If
            Return node
        End If
    End Function

    ''' <summary>
    ''' Batches ledger codes into [L].[LEDGER] IN (…) filters of up to PrecacheBatchSize, then adds
    ''' an invalid placeholder with id Int32.MinValue for each code still missing.
    ''' </summary>
    Private Sub PreloadLedgerCache(ByVal ledgerCodes() As String, ByVal database As String)

        'Form the condition to find all required ledgerCodes
        If ledgerCodes Is Nothing OrElse ledgerCodes.Length < 1 Then
            Exit Sub
        End If
        If String.IsNullOrWhiteSpace(database) Then
            EnsureHaveSession()
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim filterBuilder As New System.Text.StringBuilder(1024)
        For pass As Integer = 0 To ledgerCodes.Length - 1 Step PrecacheBatchSize
            filterBuilder.Append("[L].[LEDGER] IN (")
            Dim count As Integer = 0
            For subIndex As Integer = 0 To PrecacheBatchSize - 1
                If pass + subIndex >= ledgerCodes.Length Then Exit For
                If subIndex > 0 Then
                    filterBuilder.Append(","c)
                End If
                filterBuilder.Append(CUtils.QuoteForSQL(ledgerCodes(pass + subIndex)))
                count += 1
            Next
            filterBuilder.Append(")"c)
            If count > 0 Then
                LoadledgerDataIntoCache(filterBuilder.ToString, database, count)
            End If
            filterBuilder.Length = 0
        Next

        'Go through the input list, adding a default invalid node for any ledger not
        'Added above
        For Each ledgerCode As String In ledgerCodes
            Dim ledgerElement As XmlElement = FindLedgerInCache(ledgerCode, database)
            If ledgerElement Is Nothing Then
                ledgerElement = _cache.CreateElement(NodeLedger)
                ledgerElement.SetAttribute(AttributeCode, ledgerCode)
                ledgerElement.SetAttribute(AttributeId, Int32.MinValue.ToString(CultureInfo.InvariantCulture))
                SetCacheItemExpiry(ledgerElement, NomAcctCacheDurationSecs)
                ledgerElement.SetAttribute(AttributeValid, False.ToString())
                FindDatabaseInCache(database).AppendChild(ledgerElement)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Id-based ledger preload, called by PreloadCache with the ledger ids of a document's
    ''' nominals; unknown ids get '??' placeholders keyed by the requested id.
    ''' </summary>
    Private Sub PreloadLedgerCache(ByVal ledgerIds() As Integer, ByVal database As String)
        If ledgerIds Is Nothing OrElse ledgerIds.Length < 1 Then
            Exit Sub
        End If
        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        'Form the condition to find all the ledgers
        Dim filterBuilder As New System.Text.StringBuilder(1024)
        For pass As Integer = 0 To ledgerIds.Length - 1 Step PrecacheBatchSize
            filterBuilder.Append("[L].[ID] IN (")
            Dim count As Integer = 0
            For subIndex As Integer = 0 To PrecacheBatchSize - 1
                If pass + subIndex >= ledgerIds.Length Then Exit For
                If subIndex > 0 Then
                    filterBuilder.Append(","c)
                End If
                filterBuilder.Append(ledgerIds(pass + subIndex))
                count += 1
            Next
            filterBuilder.Append(")"c)
            If count > 0 Then
                LoadledgerDataIntoCache(filterBuilder.ToString, database, count)
            End If
            filterBuilder.Length = 0
        Next

        'Go though the input list, adding a default invalid node for any ledgers not
        'added above
        For Each ledgerId As Integer In ledgerIds
            Dim ledgerElement As XmlElement = FindLedgerInCache(ledgerId, database)
            If ledgerElement Is Nothing Then
                ledgerElement = _cache.CreateElement(NodeLedger)
                ledgerElement.SetAttribute(AttributeCode, "??")
                ledgerElement.SetAttribute(AttributeId, ledgerId.ToString(CultureInfo.InvariantCulture))
                SetCacheItemExpiry(ledgerElement, NomAcctCacheDurationSecs)
                ledgerElement.SetAttribute(AttributeValid, False.ToString())
                FindDatabaseInCache(database).AppendChild(ledgerElement)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Fills or refreshes L nodes from M_LEDGER for one batch filter; rows are matched to existing
    ''' nodes by id. Role columns 9 to 13 are read only when ledger security is enabled and are
    ''' otherwise stored empty.
    ''' </summary>
    Private Shared Sub LoadledgerDataIntoCache(ByVal filter As String, ByVal database As String, ByVal expectedNumberOfMatches As Integer)
        Trace.WriteLine("Caching ledger data...", TraceCategory)

        Using sql As New MelretixSqlHelper(database)
            Using database_ As IPSFNetDal = MELRETIXNetDal.CreateInstance()
                Try

                    sql.AddStatement()
                    sql.AddTable("[M_LEDGER]", "[L]")
                    sql.SetLimit(expectedNumberOfMatches)
                    sql.NoTableLocks = True
                    sql.AddStatementPredicate(filter)
                    sql.AddField("[ID],[LEDGER],[ACCESS],[INPUTALLOWED],[TYPE]," & _
                            "[TITLE],[VALIDATION],[FLAGS],[BANK_DETAILS_REQUIRED]")
                    If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Ledgers) Then
                        sql.AddField("[ROLE_POST],[ROLE_VIEW],[ROLE_MODIFY]," & _
                                "[ROLE_VIEW_ACCOUNT],[ROLE_MODIFY_ACCOUNT]")
                    End If
                    Using sqlReader As IDalDataReader = database_.GetReader(sql)
                        While sqlReader.HasRows AndAlso sqlReader.Read
                            'Get or create the ledger node
                            Dim id As Integer = CUtils.VarAsInt(sqlReader.GetValue(0))
                            Dim ledgerElement As XmlElement = FindLedgerInCache(id, database)
                            If ledgerElement Is Nothing Then
                                ledgerElement = _cache.CreateElement(NodeLedger)
                                FindDatabaseInCache(database).AppendChild(ledgerElement)
                            End If
                            'Set all the column values
                            ledgerElement.SetAttribute(AttributeId, id.ToString(CultureInfo.InvariantCulture))
                            ledgerElement.SetAttribute(AttributeCode, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(1))))
                            ledgerElement.SetAttribute(AttributeAccess, CUtils.VarAsStr(sqlReader.GetValue(2)))
                            ledgerElement.SetAttribute(AttributeInputAllowed, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(3))))
                            ledgerElement.SetAttribute(AttributeType, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(4))))
                            ledgerElement.SetAttribute(AttributeTitle, CUtils.VarAsStr(sqlReader.GetValue(5)))
                            ledgerElement.SetAttribute(AttributeValidation, CUtils.VarAsStr(sqlReader.GetValue(6)))
                            ledgerElement.SetAttribute(AttributeFlags, CUtils.VarAsStr(sqlReader.GetValue(7)))
                            ledgerElement.SetAttribute(AttributeBankDetailsRequired, CUtils.VarAsStr(sqlReader.GetValue(8)))

                            If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Ledgers) Then
                                'Set all the access rights, based on this user and this date
                                ledgerElement.SetAttribute(AttributeRolePost, CUtils.VarAsStr(sqlReader.GetValue(9)))
                                ledgerElement.SetAttribute(AttributeRoleView, CUtils.VarAsStr(sqlReader.GetValue(10)))
                                ledgerElement.SetAttribute(AttributeRoleModify, CUtils.VarAsStr(sqlReader.GetValue(11)))
                                ledgerElement.SetAttribute(AttributeRoleViewAccount, CUtils.VarAsStr(sqlReader.GetValue(12)))
                                ledgerElement.SetAttribute(AttributeRoleModifyAccount, CUtils.VarAsStr(sqlReader.GetValue(13)))
                            Else
                                ledgerElement.SetAttribute(AttributeRolePost, String.Empty)
                                ledgerElement.SetAttribute(AttributeRoleView, String.Empty)
                                ledgerElement.SetAttribute(AttributeRoleModify, String.Empty)
                                ledgerElement.SetAttribute(AttributeRoleViewAccount, String.Empty)
                                ledgerElement.SetAttribute(AttributeRoleModifyAccount, String.Empty)
                            End If
                            ' Valid is set to True on every loaded row, which also turns an
                            ' expired-free placeholder with the same id back into a real entry.
                            ledgerElement.SetAttribute(AttributeValid, True.ToString())
                            SetCacheItemExpiry(ledgerElement, NomAcctCacheDurationSecs)
                        End While
                        sqlReader.Close()
                    End Using


                Catch ex As Exception
                    CUtils.TraceException(ex)
                    Throw
                End Try
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Accounts are keyed by ledger code plus account code within a database; a miss preloads just
    ''' this one code for the ledger.
    ''' </summary>
    Protected Function GetCachedAccount(ByVal ledgerCode As String, ByVal accountCode As String, ByVal database As String) As XmlElement
        If String.IsNullOrWhiteSpace(database) Then
            EnsureHaveSession()
            database = ContextUtilities.Session.ActiveDatabase
        End If

        'Get from the cache if known
        Dim node As XmlElement = MELRETIXBusinessObjectBase.FindAccountInCache(ledgerCode, accountCode, database)
        If node Is Nothing Then
            PreloadAccountCache(New String() {accountCode}, ledgerCode, database)
            node = MELRETIXBusinessObjectBase.FindAccountInCache(ledgerCode, accountCode, database)
        End If
        If node IsNot Nothing Then
            If Not CUtils.StrAsBoolean(node.GetAttribute(AttributeValid)) Then
                node = Nothing
            End If
        End If

        Return node
    End Function

    Protected Function GetCachedAccount(ByVal ledgerCode As String, ByVal accountCode As String) As XmlElement
        Return Me.GetCachedAccount(ledgerCode, accountCode, String.Empty)
    End Function

    Protected Function GetCachedAccount(ByVal accountId As Integer, ByVal database As String) As XmlElement

        If String.IsNullOrWhiteSpace(database) Then
            EnsureHaveSession()
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim node As XmlElement = MELRETIXBusinessObjectBase.FindAccountInCache(accountId, database)

        If node Is Nothing Then
            PreloadAccountCache(New Integer() {accountId}, database)
            node = MELRETIXBusinessObjectBase.FindAccountInCache(accountId, database)
        End If

        If node IsNot Nothing Then
            If Not CUtils.StrAsBoolean(node.GetAttribute(AttributeValid)) Then
                node = Nothing
            End If
        End If

        Return node

    End Function

    Protected Function GetCachedAccount(ByVal accountId As Integer) As XmlElement
        Return Me.GetCachedAccount(accountId, String.Empty)
    End Function

    Private Shared Function FindAccountInCache(ByVal ledgerCode As String, ByVal accountCode As String, ByVal database As String) As XmlElement

        ' Both ledger and account code are required; a blank either way returns Nothing.
        If String.IsNullOrWhiteSpace(ledgerCode) OrElse String.IsNullOrWhiteSpace(accountCode) Then
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim databaseNode As XmlElement = MELRETIXBusinessObjectBase.FindDatabaseInCache(database)
        ' The same account code in two ledgers yields two nodes, matched on both attributes.
        Dim xpath As String = _
                            String.Format(CultureInfo.InvariantCulture, _
                                    "{0}[@{1}={2} and @{3}={4}]", _
                                    NodeAccount, _
                                    AttributeCode, CUtils.XmlMatchValue(accountCode), _
                                    AttributeLedger, CUtils.XmlMatchValue(ledgerCode))
        Dim node As XmlElement = DirectCast(databaseNode.SelectSingleNode(xpath), XmlElement)
        If node Is Nothing Then
            Return Nothing
        Else
            If IsCacheItemExpired(node) Then
                'Out of date - remove from cache
                databaseNode.RemoveChild(node)
                node = Nothing
            End If
            Return node
        End If
    End Function

    Private Shared Function FindAccountInCache(ByVal accountId As Integer, ByVal database As String) As XmlElement

        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim databaseNode As XmlElement = MELRETIXBusinessObjectBase.FindDatabaseInCache(database)
        Dim node As XmlElement = DirectCast(databaseNode.SelectSingleNode( _
                String.Format(CultureInfo.InvariantCulture, _
                        "{2}[@{0}={1}]", _
                        AttributeId, CUtils.XmlMatchValue(accountId.ToString(CultureInfo.InvariantCulture)), NodeAccount)), XmlElement)

        If node Is Nothing Then
            Return Nothing
        Else
            If IsCacheItemExpired(node) Then
                'Out of date - remove from cache
                databaseNode.RemoveChild(node)
                node = Nothing
            End If
            Return node
        End If
    End Function

    ''' <summary>
    ''' Each batch filter fixes the ledger and lists up to PrecacheBatchSize account codes; codes
    ''' with no row get placeholders carrying the requested ledger and code so FindAccountInCache
    ''' matches them.
    ''' </summary>
    Private Shared Sub PreloadAccountCache(ByVal accountCodes() As String, ByVal ledgerCode As String, ByVal database As String)
        'Form the condition to find all required accountCodes
        If accountCodes Is Nothing OrElse accountCodes.Length < 1 Then
            Exit Sub
        End If
        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim filterBuilder As New Text.StringBuilder(1024)
        For pass As Integer = 0 To accountCodes.Length - 1 Step PrecacheBatchSize
            filterBuilder.Append("[A].[LEDGER]=")
            filterBuilder.Append(CUtils.QuoteForSQL(ledgerCode))
            filterBuilder.Append(" AND [A].[ACCOUNT] IN (")
            Dim count As Integer = 0
            For subIndex As Integer = 0 To PrecacheBatchSize - 1
                If pass + subIndex >= accountCodes.Length Then Exit For
                If subIndex > 0 Then
                    filterBuilder.Append(","c)
                End If
                filterBuilder.Append(CUtils.QuoteForSQL(accountCodes(pass + subIndex)))
                count += 1
            Next
            filterBuilder.Append(")"c)
            If count > 0 Then
                LoadAccountDataIntoCache(filterBuilder.ToString, database, count)
            End If
            filterBuilder.Length = 0
        Next

        'Go though the input list, adding a default invalid node for any accounts not
        'added above.
        For Each accountCode As String In accountCodes
            Dim accountElement As XmlElement = _
                        FindAccountInCache(ledgerCode, accountCode, database)
            If accountElement Is Nothing Then
                'Add a default invalid account node into the cache
                accountElement = _cache.CreateElement(NodeAccount)
                accountElement.SetAttribute(AttributeCode, accountCode)
                accountElement.SetAttribute(AttributeLedger, ledgerCode)
                accountElement.SetAttribute(AttributeId, Int32.MinValue.ToString(CultureInfo.InvariantCulture))
                SetCacheItemExpiry(accountElement, NomAcctCacheDurationSecs)
                accountElement.SetAttribute(AttributeValid, False.ToString())
                FindDatabaseInCache(database).AppendChild(accountElement)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Id counterpart, giving placeholders '??' for ledger and code and the requested id.
    ''' </summary>
    Private Shared Sub PreloadAccountCache(ByVal accountIds() As Integer, ByVal database As String)
        If accountIds Is Nothing OrElse accountIds.Length < 1 Then
            Exit Sub
        End If
        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        'Form the condition to find all the accounts
        Dim filterBuilder As New Text.StringBuilder(1024)
        For pass As Integer = 0 To accountIds.Length - 1 Step PrecacheBatchSize
            filterBuilder.Append("[A].[ID] IN (")
            Dim count As Integer = 0
            For subIndex As Integer = 0 To PrecacheBatchSize - 1
                If pass + subIndex >= accountIds.Length Then Exit For
                If subIndex > 0 Then filterBuilder.Append(","c)
                filterBuilder.Append(accountIds(pass + subIndex))
                count += 1
            Next
            filterBuilder.Append(")"c)
            If count > 0 Then
                LoadAccountDataIntoCache(filterBuilder.ToString, database, count)
            End If
            filterBuilder.Length = 0
        Next

        'Go through the input list, adding a default invalid node for any accounts not
        'added above.
        For Each accountId As Integer In accountIds
            Dim accountElement As XmlElement = FindAccountInCache(accountId, database)
            If accountElement Is Nothing Then
                'Add a default invalid account node into the cache
                accountElement = _cache.CreateElement(NodeAccount)
                accountElement.SetAttribute(AttributeCode, "??")
                accountElement.SetAttribute(AttributeLedger, "??")
                accountElement.SetAttribute(AttributeId, accountId.ToString(CultureInfo.InvariantCulture))
                SetCacheItemExpiry(accountElement, NomAcctCacheDurationSecs)
                accountElement.SetAttribute(AttributeValid, False.ToString())
                FindDatabaseInCache(database).AppendChild(accountElement)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Two queries share the filter: the first fills A nodes with account details, the second
    ''' attaches each account's name terms as AT children. Exceptions are traced and rethrown.
    ''' </summary>
    Private Shared Sub LoadAccountDataIntoCache(ByVal filter As String, ByVal database As String, ByVal expectedNumberOfMatches As Integer)
        Trace.WriteLine("Caching account data...", TraceCategory)

        Using sql As New MelretixSqlHelper(database)
            Using database_ As IPSFNetDal = MELRETIXNetDal.CreateInstance()
                Try
                    'Core details
                    sql.AddStatement()
                    sql.NoTableLocks = True
                    sql.AddTable("[M_ACCOUNT]", "[A]")
                    sql.SetLimit(expectedNumberOfMatches)
                    sql.AddStatementPredicate(filter)
                    sql.AddField("[ID],[LEDGER],[ACCOUNT],[ACCESS],[INPUTALLOWED],[TITLE],[DETAILSTATUS],[CURRENCY]")
                    'Access control if needed
                    If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Accounts) Then
                        ' Role columns 8 to 10 exist only when account security is on; the reader
                        ' test below repeats the same check.
                        sql.AddField("[ROLE_POST],[ROLE_VIEW],[ROLE_MODIFY]")
                    End If

                    'Get main account details
                    Using sqlReader As IDalDataReader = database_.GetReader(sql)
                        While sqlReader.HasRows AndAlso sqlReader.Read
                            'Get/create the cache node
                            Dim id As Integer = CUtils.VarAsInt(sqlReader.GetValue(0))
                            ' Matched by id so reloads refresh in place.
                            Dim accountElement As XmlElement = FindAccountInCache(id, database)
                            If accountElement Is Nothing Then
                                accountElement = _cache.CreateElement(NodeAccount)
                                FindDatabaseInCache(database).AppendChild(accountElement)
                            End If
                            'Set account namevalues
                            accountElement.SetAttribute(AttributeId, id.ToString(CultureInfo.InvariantCulture))
                            accountElement.SetAttribute(AttributeLedger, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(1))))
                            accountElement.SetAttribute(AttributeCode, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(2))))
                            accountElement.SetAttribute(AttributeAccess, CUtils.VarAsStr(sqlReader.GetValue(3)))
                            accountElement.SetAttribute(AttributeInputAllowed, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(4))))
                            accountElement.SetAttribute(AttributeTitle, CUtils.VarAsStr(sqlReader.GetValue(5)))
                            accountElement.SetAttribute(AttributeDetailStatus, CUtils.VarAsStr(sqlReader.GetValue(6)))
                            accountElement.SetAttribute(AttributeCurrency, CUtils.VarAsStr(sqlReader.GetValue(7)))
                            'Add on security
                            If ContextUtilities.Session.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Accounts) Then
                                accountElement.SetAttribute(AttributeRolePost, CUtils.VarAsStr(sqlReader.GetValue(8)))
                                accountElement.SetAttribute(AttributeRoleView, CUtils.VarAsStr(sqlReader.GetValue(9)))
                                accountElement.SetAttribute(AttributeRoleModify, CUtils.VarAsStr(sqlReader.GetValue(10)))
                            Else
                                accountElement.SetAttribute(AttributeRolePost, String.Empty)
                                accountElement.SetAttribute(AttributeRoleView, String.Empty)
                                accountElement.SetAttribute(AttributeRoleModify, String.Empty)
                            End If
                            'Add on housekeeping
                            accountElement.SetAttribute(AttributeValid, True.ToString())
                            SetCacheItemExpiry(accountElement, NomAcctCacheDurationSecs)
                        End While
                    End Using

                    'Second part - name terms
                    sql.Reset()
                    ' The helper is reset and rebuilt for the terms query; the filter refers to
                    ' [A], which is why the account table is aliased A again.
                    sql.AddStatement()
                    sql.NoTableLocks = True
                    sql.AddTable("M_ACCOUNT", "A")
                    sql.AddStatementPredicate(filter)

                    'Join to nametems
                    sql.AddJoin(MelretixSqlHelper.JoinType.Inner, "D_NAMETERMS", "NT")
                    ' Inner join: accounts without terms rows add nothing, and an account with
                    ' several terms rows gets several AT children, one per terms id.
                    sql.AddJoinPredicate("[NT].[LEDGER]=[A].[LEDGER] AND " & _
                                "[NT].[ACCOUNT]=[A].[ACCOUNT]")
                    sql.AddField("[A].[ID],[NT].[TERMS],[NT].[TERMMONTHS],[NT].[TERMDAYS],[NT].[TERMRATE]," & _
                                "[NT].[TERMTYPE],[NT].[PROFILE],[NT].[TITLE],[NT].[GRACEPERIOD]," & _
                                "[NT].[WRITEOFFTYPE],[NT].[WRITEOFFVALUE],[NT].[COMPANYCODE],[NT].[ID]")

                    Using sqlReader As IDalDataReader = database_.GetReader(sql)
                        'Add the terms data into the cache
                        While sqlReader.HasRows AndAlso sqlReader.Read
                            'Get the node correspoding to the account
                            Dim accountId As Integer = CUtils.VarAsInt(sqlReader.GetValue(0))
                            Dim termId As Integer = CUtils.VarAsInt(sqlReader.GetValue(12))
                            Dim accountElement As XmlElement = FindAccountInCache(accountId, database)
                            ' Terms are attached only to accounts present in the cache; a row
                            ' whose account node is missing is skipped.
                            If accountElement IsNot Nothing Then
                                ' Existing AT nodes are matched by terms id and updated, so
                                ' reloading does not duplicate terms.
                                Dim termElement As XmlElement = DirectCast(accountElement.SelectSingleNode( _
                                                    String.Format(CultureInfo.InvariantCulture, _
                                                            "{0}[@{1}={2}]", _
                                                            NodeTerm, _
                                                            AttributeId, termId)), XmlElement)
                                If termElement Is Nothing Then
                                    termElement = _cache.CreateElement(NodeTerm)
                                    termElement.SetAttribute(AttributeId, termId.ToString(CultureInfo.InvariantCulture))
                                    accountElement.AppendChild(termElement)
                                End If

                                'Add the term data as attributes
                                termElement.SetAttribute(AttributeTerms, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(1), "0")))
                                ' Null months and days are stored as '0', as are null terms above,
                                ' while the remaining columns take whatever VarAsStr gives.
                                termElement.SetAttribute(AttributeTermMonths, CUtils.VarAsStr(sqlReader.GetValue(2), "0"))
                                termElement.SetAttribute(AttributeTermDays, CUtils.VarAsStr(sqlReader.GetValue(3), "0"))
                                termElement.SetAttribute(AttributeTermRate, CUtils.VarAsStr(sqlReader.GetValue(4)))
                                termElement.SetAttribute(AttributeTermType, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(5))))
                                termElement.SetAttribute(AttributeProfile, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(6))))
                                termElement.SetAttribute(AttributeTitle, CUtils.VarAsStr(sqlReader.GetValue(7)))
                                termElement.SetAttribute(AttributeGracePeriod, CUtils.VarAsStr(sqlReader.GetValue(8)))
                                termElement.SetAttribute(AttributeWriteoffType, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(9))))
                                termElement.SetAttribute(AttributeWriteoffValue, CUtils.VarAsStr(sqlReader.GetValue(10)))
                                termElement.SetAttribute(AttributeCompany, CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(11))))
                            End If
                        End While
                        sqlReader.Close()
                    End Using
                Catch ex As Exception
                    CUtils.TraceException(ex)
                    Throw
                End Try
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Gets the userfield set corresponding to the given set id and database.
    ''' </summary>
    Private Shared Function GetCachedUserfieldSet(ByVal setId As Integer, ByVal database As String) As XmlElement
        ' Int32.MinValue, as returned by GetGlobalUserfieldSetId for a missing global set,
        ' short-circuits to Nothing without a query.
        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        If setId = Int32.MinValue Then
            Return Nothing
        End If

        'Get from the cache if known
        Dim setNode As XmlElement = FindUserfieldSetInCache(setId, database)
        ' On a miss the set row and its entries are read with one DAL instance; a set id with no
        ' row is not cached, so it is queried on each call.
        If setNode Is Nothing Then
            'Not in cache, so read from the database
            Try

                Using database_ As IPSFNetDal = MELRETIXNetDal.CreateInstance()

                    'Get main userfieldSet data
                    Using helper As New MelretixSqlHelper(database)
                        helper.AddStatement()
                        helper.NoTableLocks = True
                        helper.AddTable("[M_USERFIELD_SETS]")
                        helper.SetLimit(1)
                        helper.AddStatementPredicate("[ID]=" & helper.AddParameter(setId))
                        helper.AddField("[SET_NAME],[DESCRIPTION]")
                        'Read and populate cache
                        Using sqlReaderMain As IDalDataReader = database_.GetReader(helper)

                            ' The US node is appended before its entries are read, so entries
                            ' attach to a node already in the cache.
                            If sqlReaderMain.HasRows AndAlso sqlReaderMain.Read Then
                                setNode = _cache.CreateElement(NodeUserfieldSet)
                                MELRETIXBusinessObjectBase.FindDatabaseInCache(database).AppendChild(setNode)
                                'Set all the column values
                                setNode.SetAttribute(AttributeId, setId.ToString(CultureInfo.InvariantCulture))
                                setNode.SetAttribute(AttributeName, CUtils.MakeUpper(CUtils.VarAsStr(sqlReaderMain.GetValue(0))))
                                setNode.SetAttribute(AttributeDescription, CUtils.MakeUpper(CUtils.VarAsStr(sqlReaderMain.GetValue(1))))
                                'Set/update user cache data
                                MELRETIXBusinessObjectBase.SetCacheItemExpiry(setNode, UfSetCacheDurationSecs)
                                setNode.SetAttribute(AttributeValid, True.ToString)
                            End If
                        End Using

                        'Get secondary userfieldSet data
                        ' E resolvs to userfield sets data, U resolves to userfields table data
                        If setNode IsNot Nothing Then

                            ' Entries are read only when the set row exists; each USE child joins
                            ' D_USERFIELD_SETS to its M_USERFIELDS definition.
                            helper.Reset()
                            helper.AddStatement()
                            helper.NoTableLocks = True
                            helper.AddTable("[D_USERFIELD_SETS]", "[E]")
                            helper.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_USERFIELDS]", "[U]")
                            helper.AddJoinPredicate("[U].[ID]=[E].[USERFIELD_ID]")
                            helper.AddStatementPredicate("[E].[SET_ID]=" & helper.AddParameter(setId))
                            helper.AddField("[E].[ID],[E].[USERFIELD_ID],[E].[MANDATORY],[E].[VISIBILITY]," & _
                                            "[U].[TITLE],[U].[DESCRIPTION],[U].[DATA_TYPE],[U].[KEYLIST]," & _
                                            "[U].[LEDGER_ID]")

                            Using sqlReaderSecondary As IDalDataReader = database_.GetReader(helper)

                                'Add the analysis data into the cache
                                While sqlReaderSecondary.HasRows AndAlso sqlReaderSecondary.Read
                                    'Make the analysis node
                                    Dim analysisElement As XmlElement = _cache.CreateElement(NodeUserfieldSetEntry)
                                    ' Entries are appended without a duplicate check; the set node
                                    ' is new here because this branch runs only after a cache
                                    ' miss.
                                    setNode.AppendChild(analysisElement)
                                    'Set all the column values
                                    analysisElement.SetAttribute(AttributeId, CUtils.VarAsStr(sqlReaderSecondary.GetValue(0)))
                                    analysisElement.SetAttribute(AttributeUserfieldId, CUtils.VarAsStr(sqlReaderSecondary.GetValue(1)))
                                    ' Mandatory is stored as Boolean text from VarAsBool so
                                    ' readers can turn it back with StrAsBoolean.
                                    analysisElement.SetAttribute(AttributeMandatory, CUtils.VarAsBool(sqlReaderSecondary.GetValue(2)).ToString)
                                    analysisElement.SetAttribute(AttributeVisibility, CUtils.VarAsStr(sqlReaderSecondary.GetValue(3)))
                                    analysisElement.SetAttribute(AttributeTitle, CUtils.VarAsStr(sqlReaderSecondary.GetValue(4)))
                                    analysisElement.SetAttribute(AttributeDescription, CUtils.VarAsStr(sqlReaderSecondary.GetValue(5)))
                                    analysisElement.SetAttribute(AttributeType, CUtils.VarAsStr(sqlReaderSecondary.GetValue(6)))
                                    analysisElement.SetAttribute(AttributeKeyList, CUtils.MakeUpper(CUtils.VarAsStr(sqlReaderSecondary.GetValue(7))))
                                    analysisElement.SetAttribute(AttributeLedgerId, CUtils.VarAsStr(sqlReaderSecondary.GetValue(8)))
                                End While
                            End Using
                        End If
                    End Using

                End Using
            Catch ex As Exception
                CUtils.TraceException(ex)
                Throw
            End Try
            'request the set info from the cache in case it came from the database,
            'then exit. If not found, setNode will remain as returned from the db above.
            setNode = FindUserfieldSetInCache(setId, database)
        End If
        If setNode IsNot Nothing Then
            If Not CUtils.StrAsBoolean(setNode.GetAttribute(AttributeValid)) Then
                setNode = Nothing
            End If
        End If

        Return setNode
    End Function

    Protected Shared Function GetCachedUserfieldSet(ByVal setId As Integer) As XmlElement
        Return GetCachedUserfieldSet(setId, String.Empty)
    End Function

    Private Shared Function FindUserfieldSetInCache(ByVal setId As Integer, Optional ByVal database As String = Nothing) As XmlElement
        If String.IsNullOrWhiteSpace(database) Then
            database = ContextUtilities.Session.ActiveDatabase
        End If

        Dim databaseNode As XmlElement = MELRETIXBusinessObjectBase.FindDatabaseInCache(database)
        Dim node As XmlElement = DirectCast(databaseNode.SelectSingleNode( _
                    String.Format(CultureInfo.InvariantCulture, _
                            "{0}[@{1}={2}]", _
                            NodeUserfieldSet, AttributeId, CUtils.XmlMatchValue(setId.ToString(CultureInfo.InvariantCulture)))), XmlElement)
        If node Is Nothing Then
            Return Nothing
        Else
            If IsCacheItemExpired(node) Then
                'Out of date - remove from cache
                databaseNode.RemoveChild(node)
                node = Nothing
            End If
            Return node
        End If

    End Function

    ''' <summary>
    ''' Role names go through MakeUpper once here, so the cache key, the SQL filter and any
    ''' placeholder all use the same form.
    ''' </summary>
    Protected Function GetCachedRole(ByVal roleName As String) As Xml.XmlElement
        roleName = CUtils.MakeUpper(roleName)

        'Get from the cache if known
        Dim node As XmlElement = FindRoleInCache(roleName)
        If node Is Nothing Then
            PreloadRoleCache(New String() {roleName})
            node = FindRoleInCache(roleName)
        End If
        If node IsNot Nothing Then
            If Not CUtils.StrAsBoolean(node.GetAttribute(AttributeValid)) Then
                node = Nothing
            End If
        End If

        Return node
    End Function

    'Checks cache expiry before returning any item from the cache
    Private Shared Function FindRoleInCache(ByVal roleName As String) As XmlElement
        ' Roles live at the root, keyed by server and name rather than by database; their rows
        ' come from the PSFSYSTEM database.
        If String.IsNullOrWhiteSpace(roleName) Then
            Return Nothing
        End If

        Dim node As XmlElement = DirectCast(MELRETIXBusinessObjectBase.Cache.SelectSingleNode( _
                    RoleCacheMatchString(roleName, ContextUtilities.Session.ServerName)), XmlElement)
        If node Is Nothing Then
            Return Nothing
        Else
            If IsCacheItemExpired(node) Then
                ' An expired role node is removed from the root, where it lives.
                MELRETIXBusinessObjectBase.Cache.RemoveChild(node)
                Return Nothing
            Else
                Return node
            End If
        End If
    End Function

    Private Shared Function RoleCacheMatchString(ByVal roleName As String, ByVal server As String) As String
        Return String.Format(CultureInfo.InvariantCulture, _
                            "{0}[@{1}={2} and @{3}={4}]", _
                            NodeRole, _
                            AttributeServer, CUtils.XmlMatchValue(server), _
                            AttributeCode, CUtils.XmlMatchValue(roleName))
    End Function

    ''' <summary>
    ''' Batches role names into [R].[ROLE_NAME] IN (…) filters and adds an invalid placeholder per
    ''' name still missing, tagged with the session's server so the server-aware match finds it.
    ''' </summary>
    Private Sub PreloadRoleCache(ByVal roleNames() As String)
        If roleNames Is Nothing OrElse roleNames.Length < 1 Then
            Exit Sub
        End If

        'Form the condition to find all required roleNames
        Dim filterBuilder As New Text.StringBuilder(1024)
        For pass As Integer = 0 To roleNames.Length - 1 Step PrecacheBatchSize
            filterBuilder.Append("[R].[ROLE_NAME] IN (")
            Dim count As Integer = 0
            For subIndex As Integer = 0 To PrecacheBatchSize - 1
                If pass + subIndex >= roleNames.Length Then Exit For
                If subIndex > 0 Then filterBuilder.Append(","c)
                filterBuilder.Append(CUtils.QuoteForSQL(roleNames(pass + subIndex)))
                count += 1
            Next
            filterBuilder.Append(")"c)
            If count > 0 Then
                LoadRoleDataIntoCache(filterBuilder.ToString, count)
            End If
            filterBuilder.Length = 0
        Next

        'Go through the input list, adding a default invalid node for any roleNames not
        'added above
        For Each roleName As String In roleNames
            Dim roleElement As XmlElement = FindRoleInCache(roleName)
            If roleElement Is Nothing Then
                roleElement = _cache.CreateElement(NodeRole)
                roleElement.SetAttribute(AttributeServer, ContextUtilities.Session.ServerName)
                roleElement.SetAttribute(AttributeCode, roleName)
                roleElement.SetAttribute(AttributeId, Int32.MinValue.ToString(CultureInfo.InvariantCulture))
                SetCacheItemExpiry(roleElement, ParamCacheDurationMin)
                roleElement.SetAttribute(AttributeValid, False.ToString())
                MELRETIXBusinessObjectBase.Cache.AppendChild(roleElement)
            End If
        Next

    End Sub

    Private Shared Sub LoadRoleDataIntoCache(ByVal filter As String, ByVal expectedNumberOfMatches As Integer)
        Trace.WriteLine("Caching role data...", TraceCategory)

        ' Always queries the PSFSYSTEM database, whatever the session's active database.
        Using sql As New MelretixSqlHelper("PSFSYSTEM")
            Using database_ As IPSFNetDal = MELRETIXNetDal.CreateInstance()
                Try

                    sql.AddStatement()
                    sql.AddTable("[M_SECURITY_ROLES]", "[R]")
                    sql.SetLimit(expectedNumberOfMatches)
                    sql.NoTableLocks = True
                    sql.AddStatementPredicate(filter)
                    'Main columns
                    sql.AddField("[ID],[ROLE_NAME],[DESCRIPTION]")

                    Using sqlReader As IDalDataReader = database_.GetReader(sql)
                        'Placed in file structure for cache
                        While sqlReader.HasRows AndAlso sqlReader.Read
                            Dim id As Integer = CUtils.VarAsInt(sqlReader.GetValue(0))
                            Dim name As String = CUtils.MakeUpper(CUtils.VarAsStr(sqlReader.GetValue(1)))
                            ' Existing nodes are matched by the stored name after MakeUpper, and
                            ' the server attribute is rewritten on every row.
                            Dim nomElement As XmlElement = FindRoleInCache(name)
                            If nomElement Is Nothing Then
                                nomElement = _cache.CreateElement(NodeRole)
                                MELRETIXBusinessObjectBase.Cache.AppendChild(nomElement)

                            End If
                            'Set/update all the column values
                            nomElement.SetAttribute(AttributeServer, ContextUtilities.Session.ServerName)
                            nomElement.SetAttribute(AttributeId, id.ToString(CultureInfo.InvariantCulture))
                            nomElement.SetAttribute(AttributeCode, name)
                            nomElement.SetAttribute(AttributeDescription, CUtils.VarAsStr(sqlReader.GetValue(2)))
                            'Set/update user cache data
                            nomElement.SetAttribute(AttributeValid, True.ToString())
                            SetCacheItemExpiry(nomElement, ParamCacheDurationMin)
                        End While
                        sqlReader.Close()
                    End Using
                Catch ex As Exception
                    CUtils.TraceException(ex)
                    Throw
                End Try
            End Using
        End Using
    End Sub

#End Region

#Region "Event queue handling"

    ''' <summary>
    ''' Opens a queue scope: the first scope on a thread creates the queue, a leftover queue with no
    ''' open scope is cleared of stale events before reuse, and nested scopes only raise the depth
    ''' count.
    ''' </summary>
    Protected Shared Sub BeginEventQueue()
        If _eventQueue Is Nothing Then
            _eventQueue = New Queue(Of QueuedMelretixEvent)
            _eventQueueUsage = 1
        ElseIf _eventQueueUsage < 1 Then
            _eventQueue.Clear()
            _eventQueueUsage = 1
        Else
            _eventQueueUsage += 1
        End If
    End Sub

    ''' <summary>
    ''' Closes a scope. Only the outermost close flushes, and only when it commits; e.g. Begin,
    ''' Begin, QueueEvent, End(True) leaves depth 1 and keeps the event, and the final End(True)
    ''' reaches 0 and raises it. An unmatched close is traced and ignored.
    ''' </summary>
    Protected Shared Sub EndEventQueue(ByVal commit As Boolean)
        If _eventQueue Is Nothing OrElse _eventQueueUsage < 1 Then
            Trace.WriteLine("EndEventQueue() called when queue not used!", TraceCategory)
        Else
            ' A rollback at any depth clears every queued event immediately, including those
            ' queued by outer scopes.
            If Not commit Then
                'Queue is empty if we flush
                _eventQueue.Clear()
            End If
            _eventQueueUsage -= 1
            If _eventQueueUsage < 1 Then
                'Ready for re-use
                _eventQueueUsage = 0
                ' Events cleared by an inner rollback stay gone, so an outer commit then flushes
                ' only events queued after that rollback.
                If commit Then
                    FlushEventQueue()
                End If
            End If
        End If
    End Sub

    Protected Shared Sub QueueEvent(ByVal objectType As PSFBO_Misc_Base.MELRETIXEventObjectType, _
                ByVal eventType As PSFBO_Misc_Base.MELRETIXEventType, _
                ByVal rowId As Integer, ByVal parameter As String)
        ' With the event engine disabled, events are discarded silently before any queue check.
        If ContextUtilities.Session.IsEventEngineEnabled Then
            ' Outside any open scope the event is traced and dropped rather than raised at once.
            If _eventQueue Is Nothing OrElse _eventQueueUsage < 1 Then
                Trace.WriteLine("Unable to queue event as queue is not in use!", TraceCategory)
            Else
                _eventQueue.Enqueue(New QueuedMelretixEvent(objectType, eventType, rowId, parameter))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Raises the queued events in order through one PSFBO_Misc instance; the first failure is
    ''' traced and ends the loop, and the Finally empties the queue either way, so events after a
    ''' failure are not raised.
    ''' </summary>
    Private Shared Sub FlushEventQueue()
        Trace.WriteLine("Flushing event queue", TraceCategory)
        If _eventQueue.Count < 1 Then
            Trace.WriteLine("No events queue.", TraceCategory)
        Else

            Using bo As IPSFBO_Misc = New PSFBO_Misc()
                Try
                    For Each queuedEvent As QueuedMelretixEvent In _eventQueue
                        bo.RaiseMELRETIXEvent(queuedEvent.ObjectType, queuedEvent.EventType, _
                                queuedEvent.RowId, queuedEvent.Parameter)
                    Next
                Catch ex As Exception
                    CUtils.TraceException(ex)
                Finally
                    _eventQueue.Clear()
                End Try
            End Using

        End If
    End Sub


#End Region

#Region "IDisposable Support"

    'Overload dispose(disposing as boolean) to release disposable members
    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Only the managed path does work: Cleanup runs when disposing is True, the only value
        ' passed from Dispose().
        If disposing Then
            Cleanup()
        End If
    End Sub

    'Implement IDisposable
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' SuppressFinalize follows Cleanup so the runtime skips any finalizer once cleanup has
        ' run.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
