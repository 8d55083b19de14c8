' Moves documents into a new year and period, reposts accounting hold documents to the books,
' promotes documents to actuals, and picks a fallback write-off account, all through
' MelretixSqlHelper statements. Each public entry point begins the CBO event queue and queues
' change events for the document and its details. In Finally, each one passes the same success
' flag to EndEventQueue and CompleteTransaction. The last region keeps a separate document event
' queue with a nesting count. That queue is written to MP_DOCEVENT when the outermost use commits,
' and it does nothing in accounting mode.
Imports System.Text
Imports CBO = NorriLia.MELRETIXBusinessObjectBase
Imports EventObjectTypes = NorriLia.PSFBO_Misc_Base.MELRETIXEventObjectType
Imports EventTypes = NorriLia.PSFBO_Misc_Base.MELRETIXEventType

Partial Public Class PSFBO_Documents
    Inherits PSFBO_Documents_Base

    ''' <summary>
    '''  pick an account to use for a write-off allocation that
    '''  has not specified an account.
    ''' </summary>
    Private Shared Function PickAllocationWriteoffAccount(
                            ByVal writeoffLedger As String,
                            ByVal originalDetails As StringBuilder) As String

        Const methodName As String = "PickAllocationWriteoffAccount"

        ' Two queries are tried in turn: first an account already used in the write-off ledger on
        ' the documents behind the original details, then any usable account in that ledger. The
        ' second query's value is returned even if it is blank. Any exception is traced and
        ' swallowed, so callers get an empty string instead of an error and must treat empty as no
        ' account found.
        Trace.WriteLine(String.Format("Account not specified for W/O " _
                        & "ledger {0} - picking a default", writeoffLedger) _
                        , TraceCategory)
        Try
            ' The helper is disposed on every exit, including the Return from inside the Using
            ' block.
            Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                ' -- FIRST LET'S TRY TO FIND A USED ACCOUNT

                sql.AddStatement() ' SELECT
                sql.NoTableLocks = True ' add WITH (NOLOCK) on all tables
                sql.AddTable("[D_DETAILS]", "[D]")
                ' Only one row is wanted, and the ABS([VALUE]) ordering decides which candidate
                ' detail row supplies the account.
                sql.SetLimit(1)
                sql.AddField("[D].[ACCOUNT]")
                sql.AddOrder("ABS([VALUE])", True)
                sql.AddStatementPredicate("[D].[LEDGER]=" _
                                & sql.AddParameter(writeoffLedger))
                ' Restricts rows to documents that own at least one of the original details: the
                ' sub-select matches [D].[DOC_ID] to the DOC_ID of D_DETAILS rows whose ID is in
                ' the list.
                Dim subPredicateId As Integer = sql.AddFieldInSubSelect( _
                            "[D].[DOC_ID]", "[D2].[DOC_ID]", _
                            "[D_DETAILS]", "[D2]")
                ' originalDetails is appended verbatim after IN, so the caller must pass a
                ' complete parenthesised SQL list such as (12,15,40).
                sql.AddPredicate(subPredicateId, String.Empty, _
                                "[D2].[ID] IN " & originalDetails.ToString())

                ' The EXISTS sub-select keeps only accounts whose M_ACCOUNT row has input allowed
                ' Y, detail status N or O, and allocation 0; all four values go in as parameters.
                subPredicateId = sql.AddExistsSubSelect("[M_ACCOUNT]", "[A]")
                sql.AddPredicate(subPredicateId, String.Empty, String.Format( _
                                "[A].[LEDGER]=[D].[LEDGER] AND " _
                                & "[A].[ACCOUNT]=[D].[ACCOUNT] AND " _
                                & "[A].[INPUTALLOWED]={0} AND " _
                                & "[A].[DETAILSTATUS] IN ({1},{2}) AND " _
                                & "[A].[ALLOCATION]={3}", _
                                sql.AddParameter("Y"), sql.AddParameter("N"), _
                                 sql.AddParameter("O"), sql.AddParameter(0)))
                ' Admin sessions skip both the group access filter and the account role filter;
                ' other sessions only see accounts their group access level permits.
                If Not ContextUtilities.Session.InAdminMode Then

                    sql.AddAccessPredicate(subPredicateId, _
                            ContextUtilities.Session.GroupAccessLevel, "[A]")

                    If ContextUtilities.Session.IsSecurityEnabled( _
                                        MELRETIXNetSession.SecurityEntity.Accounts) Then

                        ' securityId keeps the id of the ROLE_POST predicate so the role check can
                        ' be ORed onto it: an account with no posting role is open to everyone,
                        ' otherwise the user's group must hold that role.
                        Dim securityId As Integer = _
                            sql.AddPredicate(subPredicateId, "AND", _
                                                "[A].[ROLE_POST] IS NULL")

                        If ContextUtilities.Session.UserHasAnySecurityRoles Then

                            ' The role table is read from the session's Database() by a three-part
                            ' name; only the user group is a parameter, and the database name is
                            ' formatted into the SQL text.
                            sql.AddPredicate(securityId, "OR", String.Format( _
                                "[A].[ROLE_POST] IN " _
                                & "(SELECT [ROLE_NAME] FROM " _
                                & "[{0}]..[M_USERGROUP_ROLES] " _
                                & "WITH (NOLOCK) WHERE [USERGROUP]={1})", _
                                ContextUtilities.Session.Database(), _
                                sql.AddParameter(ContextUtilities.Session.UserGroup)))

                        End If
                    End If
                End If
                ' QueryDataItemString returns the single selected value as text; a blank or
                ' whitespace result means no previously used account qualified.
                Dim combinedSql As String = MELRETIXBusinessObjectBase.QueryDataItemString(sql)
                If String.IsNullOrWhiteSpace(combinedSql) Then
                    Trace.WriteLine("Unable to pick account - looking for a " _
                                    & "default...", TraceCategory)
                    ' Reset clears the first statement and its parameters so the fallback query
                    ' starts fresh on the same helper.
                    sql.Reset()
                    sql.AddStatement() ' SELECT
                    sql.NoTableLocks = True ' add WITH (NOLOCK) on all tables
                    sql.AddTable("[M_ACCOUNT]", "[A]")
                    sql.SetLimit(1)
                    sql.AddField("[A].[ACCOUNT]")
                    ' Same usability rules as the EXISTS check above, but applied directly to
                    ' M_ACCOUNT, so no earlier detail in the ledger is needed.
                    sql.AddStatementPredicate(String.Format("[A].[INPUTALLOWED]" _
                            & "={0} AND [A].[DETAILSTATUS] IN ({1},{2}) " _
                            & "AND [A].[ALLOCATION]={3}", _
                            sql.AddParameter("Y"), sql.AddParameter("N"), _
                            sql.AddParameter("O"), sql.AddParameter(0)))
                    sql.AddStatementPredicate("[A].[LEDGER]=" _
                                    & sql.AddParameter(writeoffLedger))
                    If Not ContextUtilities.Session.InAdminMode Then

                        ' There is no sub-select id here, so the access and role predicates attach
                        ' to the main statement instead.
                        sql.AddAccessPredicate( _
                                ContextUtilities.Session.GroupAccessLevel, "[A]")

                        If ContextUtilities.Session.IsSecurityEnabled( _
                                            MELRETIXNetSession.SecurityEntity.Accounts) Then

                            Dim securityId As Integer = _
                                sql.AddStatementPredicate("[A].[ROLE_POST] IS NULL")

                            If ContextUtilities.Session.UserHasAnySecurityRoles Then

                                sql.AddPredicate(securityId, "OR", String.Format( _
                                    "[A].[ROLE_POST] IN " _
                                    & "(SELECT [ROLE_NAME] FROM " _
                                    & "[{0}]..[M_USERGROUP_ROLES] " _
                                    & "WITH (NOLOCK) WHERE [USERGROUP]={1})", _
                                    ContextUtilities.Session.Database(), _
                                    sql.AddParameter(ContextUtilities.Session.UserGroup)))

                            End If
                        End If
                    End If
                    ' In T-SQL the pattern [[] matches a literal bracket, so titles ending in [*]
                    ' sort first (0) and are preferred, and ties fall back to the lowest account
                    ' code. Example: titles Sundry [*] and Bank give the Sundry account even if
                    ' Bank has the lower code.
                    sql.AddOrder("CASE WHEN [A].[TITLE] LIKE '%[[]*]' " _
                                                    & "THEN 0 ELSE 1 END")
                    sql.AddOrder("[A].[ACCOUNT]")

                    combinedSql = MELRETIXBusinessObjectBase.QueryDataItemString(sql)
                End If
                ' The trace reports the chosen value even when the fallback also came back blank.
                Trace.WriteLine(String.Format("The account [{0}] has been " _
                                               & "chosen", combinedSql), TraceCategory)
                Return combinedSql
            End Using
        Catch ex As Exception
            TraceException(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Moves a document and its details into a year and period, and sets details whose status is R
    ''' or O to the status matching the period type. Outside accounting mode it also re-dates
    ''' commitments. When both codes are blank, today's period is used.
    ''' </summary>
    <AutoComplete()> _
    Public Sub MoveDocIntoPeriod(ByVal documentType As String, _
                                 ByVal documentNumber As Integer, _
                                 ByVal yearCode As String, _
                                 ByVal periodCode As String) _
                       Implements IPSFBO_Documents.MoveDocIntoPeriod

        Const methodName As String = "MoveDocIntoPeriod"

        Dim transactionOk As Boolean = True
        Dim docItem As IPSFNetDataItem = Nothing

        ' NeedsUpdateAccess runs before the Try, so if it throws, no event queue has begun and the
        ' Finally with EndEventQueue and CompleteTransaction does not run.
        NeedsUpdateAccess()
        Try
            CBO.BeginEventQueue() ' delay starting the timer until here
            Dim newDetailStatus As String

            ' Today's period with status O is used only when both codes are blank; if just one is
            ' blank, the pair still goes through CheckPeriod below.
            If String.IsNullOrWhiteSpace(yearCode) _
                        AndAlso String.IsNullOrWhiteSpace(periodCode) Then
                ' A False return raises error 2400, which the Catch turns into a failed
                ' transaction before rethrowing.
                If Not CBO.GetTodaysPeriod(yearCode, periodCode, True) Then
                    Throw New MelretixInvalidOperationException( _
                            MELRETIXErrors.FormatMessage(2400))
                End If
                newDetailStatus = "O"

            Else

                Using periodsObject As IPSFBO_Periods_Base = _
                                                   New PSFBO_Periods_Base()

                    ' The period type decides the detail status written later: a register period
                    ' gives R, any other existing period gives O, and a missing period raises
                    ' error 2401 with both codes.
                    Select Case periodsObject.CheckPeriod(yearCode, periodCode, True)
                        Case PSFBO_Periods_Base.PeriodTypes.DoesNotExist
                            Throw New MelretixInvalidOperationException( _
                                MELRETIXErrors.FormatMessage(2401, yearCode, periodCode))

                        Case PSFBO_Periods_Base.PeriodTypes.Register
                            newDetailStatus = "R"

                        Case Else
                            newDetailStatus = "O"

                    End Select
                End Using
            End If
            ' The loaded item supplies the value of field 0 used as the document event key, and
            ' the detail list used for the detail events.
            docItem = GetPsDocument(documentType, _
                                                        documentNumber, False)
            Dim detailList As IPSFNetDataList = _
                                            docItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
            ' Event object types follow the session's app mode: accounting, distribution (sales),
            ' or purchasing for any other mode.
            Dim eventObjectType As EventObjectTypes
            Select Case ContextUtilities.Session.AppMode
                Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                    eventObjectType = EventObjectTypes.AccountingDocument
                Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                    eventObjectType = EventObjectTypes.SalesDocument
                Case Else
                    eventObjectType = EventObjectTypes.PurchasingDocument
            End Select
            ' Events are queued before any SQL runs; what happens to them is decided by
            ' EndEventQueue(transactionOk) in Finally.
            MELRETIXBusinessObjectBase.QueueEvent(eventObjectType, EventTypes.Change, _
                                             DataValueAsInt(docItem, 0), _
                                             String.Empty)
            Select Case ContextUtilities.Session.AppMode
                Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                    eventObjectType = EventObjectTypes.AccountingDetail
                Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                    eventObjectType = EventObjectTypes.SalesDetail
                Case Else
                    eventObjectType = EventObjectTypes.PurchasingDetail
            End Select
            ' One Change event is queued per detail, keyed by that detail's field 0; an empty
            ' detail list queues none.
            For i As Integer = 0 To detailList.Count - 1
                Dim detailItem As IPSFNetDataItem = detailList.Item(i)
                MELRETIXBusinessObjectBase.QueueEvent(eventObjectType, EventTypes.Change, _
                                                 DataValueAsInt(detailItem, 0), _
                                                 String.Empty)
            Next
            ' All UPDATE statements are added to one helper and sent by the single ExecQuery at
            ' the end, so none of them runs until every statement is built.
            Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                ' update documents in the new period
                '
                sql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                sql.AddTable(DocumentTable)
                sql.AddValue("[YEARCODE]", sql.AddParameter(yearCode))
                sql.AddValue("[PERIOD]", sql.AddParameter(periodCode))
                sql.AddStatementPredicate( _
                        String.Format("[DOCTYPE]={0} AND [DOCNUM]={1}", _
                                      sql.AddParameter(documentType), _
                                      sql.AddParameter(documentNumber)))
                ' Each update is also limited to the session's active company, on top of document
                ' type and number.
                sql.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)

                ' update details in the new period:
                '
                sql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                sql.AddTable(DetailTable)
                sql.AddValue("[YEARCODE]", sql.AddParameter(yearCode))
                sql.AddValue("[PERIOD]", sql.AddParameter(periodCode))
                sql.AddStatementPredicate( _
                        String.Format("[DOCTYPE]={0} AND [DOCNUM]={1}", _
                                      sql.AddParameter(documentType), _
                                      sql.AddParameter(documentNumber)))
                sql.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)

                ' update the detail status:
                '
                sql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                ' This third statement sets the new status, but the extra predicate below
                ' restricts it to details now in R or O; details in any other status keep theirs.
                sql.AddTable(DetailTable)
                sql.AddValue("[DETAILSTATUS]", sql.AddParameter(newDetailStatus))
                sql.AddStatementPredicate( _
                        String.Format("[DOCTYPE]={0} AND [DOCNUM]={1}", _
                                      sql.AddParameter(documentType), _
                                      sql.AddParameter(documentNumber)))
                sql.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
                sql.AddStatementPredicate( _
                        String.Format("[DETAILSTATUS] IN ({0},{1})", _
                                      sql.AddParameter("R"), _
                                      sql.AddParameter("O")))

                ' update date on any commitments:
                '
                If Not (ContextUtilities.Session.AppMode = _
                                MELRETIXNetSystem.AppModes.APPMODE_ACC) Then

                    ' Commitments are re-dated only outside accounting mode; in accounting mode
                    ' this statement is never added to the batch.
                    sql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    sql.AddTable("[M_COMMITMENTS]")
                    sql.AddValue("[YEARCODE]", sql.AddParameter(yearCode))
                    sql.AddValue("[PERIOD]", sql.AddParameter(periodCode))
                    sql.AddStatementPredicate( _
                            String.Format("[DOCTYPE]={0} AND [DOCNUM]={1}", _
                                      sql.AddParameter(documentType), _
                                      sql.AddParameter(documentNumber)))
                    sql.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
                End If
                CBO.ExecQuery(sql)
            End Using

        Catch ex As Exception
            ' Flags the failure for Finally and rethrows, so the caller sees the original
            ' exception.
            transactionOk = False
            TraceException(ex)
            Throw
        Finally
            If docItem IsNot Nothing Then
                docItem.Dispose()
            End If
            ' Both calls receive the same flag, and they run after the document item is disposed,
            ' with the event queue ended before the transaction completes.
            CBO.EndEventQueue(transactionOk)
            CBO.CompleteTransaction(transactionOk)
        End Try
    End Sub

    ''' <summary>
    ''' Convenience overload: blank year and period codes make the main overload use today's period
    ''' with detail status O.
    ''' </summary>
    <AutoComplete()> _
    Public Sub MoveDocIntoPeriod(ByVal documentType As String, _
                                 ByVal documentNumber As Integer) _
                       Implements IPSFBO_Documents.MoveDocIntoPeriod

        MoveDocIntoPeriod(documentType, documentNumber, _
                          String.Empty, String.Empty)
    End Sub

    ''' <summary>
    ''' Reposts an accounting hold document as a new document on the books, then deletes the hold
    ''' copy. Each step runs only while transactionOK stays True, so the first failure skips the
    ''' rest and Result carries the last status. Options is changed twice and is restored from
    ''' savedOptions in Finally.
    ''' </summary>
    <AutoComplete()> _
    Public Function MoveDocumentOutOfHold(ByVal documentId As Integer) _
                As StatusUpdateResult _
            Implements IPSFBO_Documents.MoveDocumentOutOfHold

        Const MethodName As String = "MoveDocumentOutOfHold"

        ' Starts as FatalError, so an early failure such as a hold document that does not load is
        ' reported as fatal without any step setting it.
        Dim Result As StatusUpdateResult = StatusUpdateResult.FatalError
        ' BeginUse sits before the Try and is paired with EndUse in Finally.
        Errors.BeginUse()
        Dim transactionOK As Boolean = True
        Dim holdDocument As IPSFNetDataItem = Nothing
        Dim actualDocument As IPSFNetDataItem = Nothing
        Dim savedOptions As MELRETIXOpts_Documents = Nothing

        Try
            CBO.BeginEventQueue() ' delay starting the queue until here

            NeedsUpdateAccess()

            ' Allowed only in accounting mode; any other mode throws error 1036, which the Catch
            ' marks as a failed transaction before rethrowing.
            If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
                Throw New MelretixInvalidOperationException( _
                        MELRETIXErrors.FormatMessage(1036))
            End If

            ' copy the options
            savedOptions = New MELRETIXOpts_Documents
            ' savedOptions keeps the caller's settings so they can be reapplied before the hold
            ' copy is deleted and again in Finally.
            savedOptions.CopyFrom(Options)

            If transactionOK Then
                holdDocument = GetPsDocument(documentId, True)
                ' The hold document must load in state OK; otherwise error 1475 is logged with the
                ' id and no later step runs.
                If holdDocument.State <> DataStates.PSFDS_OK Then
                    ' LOG ERROR
                    Errors.LogError(1475, documentId)
                    transactionOK = False
                End If
            End If

            ' Field 1 must be positive; a zero or negative value logs error 1476 with fields 2 and
            ' 1 and stops the move.
            If transactionOK _
                        AndAlso DataValueAsInt(holdDocument, 1) <= 0 Then

                Errors.LogError(1476, DataValueAsStr(holdDocument, 2),
                                DataValueAsInt(holdDocument, 1))
                transactionOK = False
            End If

            If transactionOK Then
                ' The copy target starts as an empty PSFCI_Document in NEW state on the current
                ' session.
                actualDocument = New PSFCI_Document
                actualDocument.Session = ContextUtilities.Session
                actualDocument.State = DataStates.PSFDS_NEW
            End If

            If transactionOK Then

                ' copy all of the data from the hold document to the new
                ' active document:
                '
                For i As Integer = 0 To holdDocument.FieldCount - 1
                    ' Fields are copied by position through ISV, so the hold and new documents
                    ' rely on the same field layout.
                    actualDocument.ISV(i, holdDocument.Value(i))
                Next

                Dim actualDetailList As IPSFNetDataList = _
                                actualDocument.AssocList(DataTypes.PSFDT_DOCDETAIL)

                For Each srcDetailItem As IPSFNetDataItem In _
                        holdDocument.AssocList(DataTypes.PSFDT_DOCDETAIL)

                    ' Each hold detail gets a matching new detail, copied field by field, followed
                    ' by a copy of its user field values.
                    Dim actualDetailItem As IPSFNetDataItem = _
                                            actualDetailList.AddNew
                    For nIndex As Integer = 0 To srcDetailItem.FieldCount - 1
                        actualDetailItem.ISV(nIndex, srcDetailItem.Value(nIndex))
                    Next

                    ' now copy any user data
                    Dim actualDetailUDList As IPSFNetDataList = _
                            actualDetailItem.AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE)
                    For Each srcDetailUDItem As IPSFNetDataItem In _
                            srcDetailItem.AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE)
                        Dim actualDetailUDItem As IPSFNetDataItem = _
                                    actualDetailUDList.AddNew
                        For nIndex As Integer = 0 To srcDetailUDItem.FieldCount - 1
                            actualDetailUDItem.ISV(nIndex, _
                                srcDetailUDItem.Value(nIndex))
                        Next
                    Next
                Next
            End If
            ' Tweak options for the creation and validation of new document
            ' that's not on hold:
            '
            If transactionOK Then
                ' These settings make validation and Add post to the books from hold, with all
                ' date and closed-period checks allowed, no currency recomputation, currency
                ' source SET_CURRENCY, and test mode off.
                Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.BOOKS
                Options.PostingFromHold = True
                Options.UseAlternateDocNum = False
                Options.AllowAfterPeriodEnd = True
                Options.AllowAfterToday = True
                Options.AllowBeforeOldDays = True
                Options.AllowBeforePeriodStart = True
                Options.AllowPostToClosedPeriod = True
                Options.ComputeCurrencies = False
                Options.DocCurrencySource = MELRETIXOpts_Documents.optDocCurrencySource.SET_CURRENCY
                Options.RelaxValidation = False
                Options.ReversePosting = MELRETIXOpts_Documents.optReversePosting.OFF
                Options.TestMode = False
                Options.NoDeleteHoldComments = False

                ' Create the document...
                '
                Result = ValidateData_MELRETIXDoc_Accounting(actualDocument)
                If Result <> StatusUpdateResult.OK Then
                    transactionOK = False
                End If
            End If

            If transactionOK Then
                ' SetUpdateResult merges the Add outcome into Result; anything but OK stops before
                ' the hold copy is deleted.
                SetUpdateResult(Result, Add_PSFDoc_Accounting(actualDocument))
                If Result <> StatusUpdateResult.OK Then
                    transactionOK = False
                End If
            End If

            If transactionOK Then

                ' Now delete the hold document:
                '
                Errors.Clear()
                holdDocument.MarkDeleted()
                ' Options go back to the caller's values and are then switched to hold posting
                ' with relaxed validation and hold comments kept, so the hold copy is validated
                ' and deleted as a hold document.
                Options.CopyFrom(savedOptions)
                Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD
                Options.PostingFromHold = False
                Options.NoDeleteHoldComments = True
                Options.RelaxValidation = True
                Options.ReversePosting = MELRETIXOpts_Documents.optReversePosting.OFF
                Options.TestMode = False

                ' The deletion is validated first and carried out only if that validation gave OK.
                SetUpdateResult(Result, ValidateData_MELRETIXDoc_Accounting(holdDocument))
                If Result <> StatusUpdateResult.OK Then
                    transactionOK = False
                End If

                If transactionOK Then
                    SetUpdateResult(Result, Delete_PSFDoc_Accounting(holdDocument))
                    If Result <> StatusUpdateResult.OK Then
                        transactionOK = False
                    End If
                End If

            End If

        Catch Ex As Exception
            transactionOK = False
            TraceException(Ex)
            Throw
        Finally
            ' Restoring here, on every path including exceptions, means the caller's option
            ' settings survive this method.
            If savedOptions IsNot Nothing Then
                Options.CopyFrom(savedOptions)
            End If
            If holdDocument IsNot Nothing Then
                holdDocument.Dispose()
            End If
            If actualDocument IsNot Nothing Then
                actualDocument.Dispose()
            End If
            ' EndEventQueue gets True only when both the flag and Result are OK, while
            ' CompleteTransaction looks at the flag alone.
            CBO.EndEventQueue(transactionOK AndAlso Result = StatusUpdateResult.OK)

            Errors.EndUse()

            CBO.CompleteTransaction(transactionOK)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Promotes an accounting document whose first detail has 99 in field 51 to actuals. The
    ''' in-memory details are switched and validated, then D_DETAILS is updated for the whole
    ''' document id and change events are queued.
    ''' </summary>
    <AutoComplete()> _
    Public Function PromoteDocumentToActuals(ByVal documentId As Integer) _
                As MELRETIXBusinessObjectBase.StatusUpdateResult _
            Implements NorriLia.IPSFBO_Documents.PromoteDocumentToActuals

        Const methodName As String = "PromoteDocumentToActuals"
        ' Starts as OK; each failure sets FatalError or merges a validation result, and this value
        ' alone drives both queue and transaction completion.
        Dim updateResult As StatusUpdateResult = StatusUpdateResult.OK
        Dim documentItem As IPSFNetDataItem = Nothing

        Try
            Errors.BeginUse()
            CBO.BeginEventQueue()

            NeedsUpdateAccess()

            If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
                updateResult = StatusUpdateResult.FatalError
                ' LOG ERROR
                Errors.LogError(1036)
                ' A GoTo out of the Try still runs the Finally before reaching methodExit, so
                ' disposal, queue end and transaction completion happen on these early exits too.
                GoTo methodExit
            End If

            documentItem = GetPsDocument(documentId, False)

            ' Error 1438 with the id is logged when the document does not load in state OK.
            If documentItem.State <> DataStates.PSFDS_OK Then
                updateResult = StatusUpdateResult.FatalError
                ' LOG ERROR
                Errors.LogError(1438, documentId)
                GoTo methodExit
            End If

            ' convert all detail to actuals:
            '
            If CType(documentItem.AssocList(DataTypes.PSFDT_DOCDETAIL).Item(0).Value(51), Integer) <> 99 Then
                ' Only the first detail's field 51 is checked against 99; any other value fails
                ' with error 1501, reporting fields 2 and 1 of the document.
                updateResult = StatusUpdateResult.FatalError
                ' LOG ERROR
                Errors.LogError(1501, documentItem.Value(2), _
                                documentItem.Value(1))
                GoTo methodExit
            End If

            For Each detailItem As IPSFNetDataItem In _
                    documentItem.AssocList(DataTypes.PSFDT_DOCDETAIL)

                ' Each detail's field 51 is set to Actual in memory so the validation below sees
                ' the promoted values.
                detailItem.ISV(51, DocumentTransactionType.Actual)
            Next

            ' SetUpdateResult merges the validation outcome into updateResult, which was still OK;
            ' any other result exits without touching the database.
            SetUpdateResult(updateResult, ValidateData_MELRETIXDoc_Accounting(documentItem))

            If updateResult <> StatusUpdateResult.OK Then

                GoTo methodExit
            End If

            ' Need to convert all commitments to actuals:
            '
            Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                ' The UPDATE runs through its own dal instance rather than CBO.ExecQuery, and it
                ' covers every D_DETAILS row with this DOC_ID, not only the details that were
                ' loaded.
                Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance()

                    sql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    sql.AddTable("[D_DETAILS]")
                    sql.AddStatementPredicate("[DOC_ID]=" _
                            & sql.AddParameter(documentId))
                    sql.AddValue("[TRANSACTIONTYPE]", sql.AddParameter(DocumentTransactionType.Actual))
                    dal.ExecQuery(sql)
                End Using
            End Using

            ' Events are queued only after the update has run: the document event uses the passed
            ' id, and each detail event uses that detail's original field 0 value.
            QueueEvent(EventObjectTypes.AccountingDocument, EventTypes.Change, _
                                             documentId, String.Empty)
            For Each detailItem As IPSFNetDataItem In _
                    documentItem.AssocList(DataTypes.PSFDT_DOCDETAIL)

                MELRETIXBusinessObjectBase.QueueEvent(EventObjectTypes.AccountingDetail, _
                        EventTypes.Change, DataOriginalValueAsInt(detailItem, 0), _
                        String.Empty)
            Next

        Catch Ex As Exception
            ' Setting FatalError before rethrowing makes Finally end the queue and complete the
            ' transaction as failed.
            updateResult = StatusUpdateResult.FatalError
            TraceException(Ex)
            Throw
        Finally
            If documentItem IsNot Nothing Then
                documentItem.Dispose()
            End If

            CBO.EndEventQueue(updateResult = StatusUpdateResult.OK)
            Errors.EndUse()

            CBO.CompleteTransaction(updateResult = StatusUpdateResult.OK)
        End Try
' Reached both by falling out of the Try and by the GoTo exits, and the Finally has already run by
' then.
methodExit:
        Return updateResult
    End Function

#Region " DESTINATION NUMBER "

#Region " DO NOT UPDATE THE FOLLOWING DEFINITIONS "

    ''' -------------------------------------------------------------------------------------
    ''' <summary>
    ''' ENUM representing the ERROR codes, do NOT update !!!
    ''' </summary>
    ''' -------------------------------------------------------------------------------------
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum DNERR
        ''' <summary>
        ''' Values follow declaration order, so OK is 0, OUTOFRANGE 1, OUTOFSEQ 2, INUSE 3 and
        ''' RESFAIL 4, while UNKNOWN is fixed at 999.
        ''' </summary>
        DNERR_OK
        DNERR_OUTOFRANGE
        DNERR_OUTOFSEQ
        DNERR_INUSE
        DNERR_RESFAIL
        DNERR_UNKNOWN = 999
    End Enum

#End Region

#End Region ' DESTINATION NUMBER


#Region " Event Queuing "


    ''' <summary>
    ''' Holds document events waiting to be written to MP_DOCEVENT; it is created on first use and
    ''' cleared on rollback and after each flush.
    ''' </summary>
    Private _documentEventQueue As Queue(Of QueuedDocumentEvent)

    ''' <summary>
    ''' Starts or nests a use of the document queue: the first use creates or clears it and sets the
    ''' count to 1, and later uses only increment the count. Accounting mode skips the whole
    ''' mechanism.
    ''' </summary>
    Private Sub BeginDocumentEventQueue()

        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then
            Exit Sub
        End If

        If _documentEventQueue Is Nothing Then
            _documentEventQueue = New Queue(Of QueuedDocumentEvent)
            _documentEventQueueUsage = 1

        ElseIf _documentEventQueueUsage < 1 Then
            ' A count below 1 means no use is open, so events left over from an earlier run are
            ' discarded.
            _documentEventQueue.Clear()
            _documentEventQueueUsage = 1

        Else
            _documentEventQueueUsage += 1 ' increment usage count
        End If
    End Sub

    ''' <summary>
    ''' Ends one use. A rollback clears every queued event at once, including those from outer uses,
    ''' while a commit flushes only when the count reaches 0. Example: Begin, Begin (count 2),
    ''' End(True) leaves 1 and writes nothing; the next End(True) reaches 0 and flushes.
    ''' </summary>
    Private Sub EndDocumentEventQueue(ByVal commit As Boolean)

        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then
            Exit Sub
        End If

        ' An End with no open use is traced and ignored rather than driving the count below zero.
        If _documentEventQueue Is Nothing OrElse _
                        _documentEventQueueUsage < 1 Then

            Trace.WriteLine("EndDocumentEventQueue() called when queue " _
                            & "not used!")
            Return
        End If
        If Not commit Then
            _documentEventQueue.Clear()
        End If
        _documentEventQueueUsage -= 1
        If _documentEventQueueUsage < 1 Then
            ' Clamps the count at 0 so the next Begin starts a fresh use.
            _documentEventQueueUsage = 0
            If commit Then
                FlushDocumentEventQueue()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one event from the state of the document, or of the detail when detailItem is given.
    ''' NEW gives Add, FORDELETION gives Delete, and OK gives Change carrying fieldName with the
    ''' original and current values at fieldIndex. Items in any other state queue nothing.
    ''' </summary>
    Private Sub QueueDocumentEvent(ByVal documentItem As IPSFNetDataItem, _
                                   Optional ByVal detailItem As IPSFNetDataItem = Nothing, _
                                   Optional ByVal fieldName As String = Nothing, _
                                   Optional ByVal fieldIndex As Integer = -1)

        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then
            Exit Sub
        End If

        Dim queuedEvent As QueuedDocumentEvent = Nothing
            Dim documentType As String = DataValueAsStr(documentItem, 2)
            Dim documentNumber As Integer = DataValueAsInt(documentItem, 1)

            ' Document-level events use detail id 0 and carry the document's fields 11, 19 and 22
            ' for Add and Delete.
            If detailItem Is Nothing Then
                Select Case documentItem.State
                    Case DataStates.PSFDS_NEW
                        queuedEvent = New QueuedDocumentEvent( _
                                    documentType, documentNumber, 0, _
                                    QueuedDocumentEventChangeType.Add, _
                                    DataValueAsStr(documentItem, 11), _
                                    DataValueAsStr(documentItem, 19), _
                                    DataValueAsStr(documentItem, 22))
                    Case DataStates.PSFDS_FORDELETION
                        queuedEvent = New QueuedDocumentEvent(documentType, _
                                    documentNumber, 0, _
                                    QueuedDocumentEventChangeType.Delete, _
                                    DataValueAsStr(documentItem, 11), _
                                    DataValueAsStr(documentItem, 19), _
                                    DataValueAsStr(documentItem, 22))
                    Case DataStates.PSFDS_OK
                        queuedEvent = New QueuedDocumentEvent(documentType, _
                                        documentNumber, 0, _
                                        QueuedDocumentEventChangeType.Change, _
                                        fieldName, _
                                        DataOriginalValueAsStr(documentItem, _
                                        fieldIndex), DataValueAsStr(documentItem, _
                                        fieldIndex))
                End Select
            Else
                ' Detail events use the detail's field 4 as its id and carry detail fields 26 and
                ' 15 plus document field 19 for Add and Delete.
                Dim detailId As Integer = DataValueAsInt(detailItem, 4)

                Select Case detailItem.State
                    Case DataStates.PSFDS_NEW
                        queuedEvent = New QueuedDocumentEvent( _
                                    documentType, documentNumber, detailId, _
                                    QueuedDocumentEventChangeType.Add, _
                                    DataValueAsStr(detailItem, 26), _
                                    DataValueAsStr(documentItem, 19), _
                                    DataValueAsStr(detailItem, 15))

                    Case DataStates.PSFDS_FORDELETION
                        queuedEvent = New QueuedDocumentEvent(documentType, _
                                    documentNumber, detailId, _
                                    QueuedDocumentEventChangeType.Delete, _
                                    DataValueAsStr(detailItem, 26), _
                                    DataValueAsStr(documentItem, 19), _
                                    DataValueAsStr(detailItem, 15))
                    ' For Change, fieldIndex is handed unchanged to the original and current value
                    ' readers, including the default -1.
                    Case DataStates.PSFDS_OK
                        queuedEvent = New QueuedDocumentEvent(documentType, _
                                        documentNumber, detailId, _
                                        QueuedDocumentEventChangeType.Change, _
                                        fieldName, _
                                        DataOriginalValueAsStr(detailItem, _
                                        fieldIndex), DataValueAsStr(detailItem, _
                                        fieldIndex))
                End Select
            End If
        If queuedEvent IsNot Nothing Then
            ' The queue is created here if no Begin has created it yet.
            If _documentEventQueue Is Nothing Then
                _documentEventQueue = New Queue(Of QueuedDocumentEvent)
            End If
            _documentEventQueue.Enqueue(queuedEvent)
        End If
    End Sub

    ''' <summary>
    ''' Writes each queued event as its own INSERT into MP_DOCEVENT, stamped with the session user
    ''' and the server time; an empty queue is traced and skipped.
    ''' </summary>
    Private Sub FlushDocumentEventQueue()

        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then
            Exit Sub
        End If

        Const methodName As String = "FlushDocumentEventQueue"

        Trace.WriteLine("Flushing document event queue")
        If _documentEventQueue.Count < 1 Then
            Trace.WriteLine("No document events queued.")
            Return
        End If
        Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

            Try
                For Each qEvent As QueuedDocumentEvent In _documentEventQueue

                    ' Reset runs before each event so one helper is reused, with every event
                    ' getting its own statement and parameters.
                    sql.Reset()
                    sql.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                    sql.AddTable("[MP_DOCEVENT]")
                    ' The change type is stored as the text ADD, CHANGE, DELETE or PRINT; any
                    ' other type leaves EVENT unset.
                    Select Case qEvent.EventType
                        Case QueuedDocumentEventChangeType.Add
                            sql.AddValue("EVENT", sql.AddParameter("ADD"))
                        Case QueuedDocumentEventChangeType.Change
                            sql.AddValue("EVENT", sql.AddParameter("CHANGE"))
                        Case QueuedDocumentEventChangeType.Delete
                            sql.AddValue("EVENT", sql.AddParameter("DELETE"))
                        Case QueuedDocumentEventChangeType.Print
                            sql.AddValue("EVENT", sql.AddParameter("PRINT"))
                    End Select
                    ' getdate() is passed as raw SQL rather than as a parameter, so the database
                    ' server's clock sets the event date.
                    sql.AddValue("EVENTDATE", "getdate()")
                    sql.AddValue("REFNO", sql.AddParameter(qEvent.ReferenceNumber))
                    sql.AddValue("DOCNUM", sql.AddParameter(qEvent.DocumentNumber))
                    sql.AddValue("DOCTYPE", sql.AddParameter(qEvent.DocumentType))
                    sql.AddValue("USERID", sql.AddParameter(ContextUtilities.Session.LoggedUserId))
                    sql.AddValue("DATA1", sql.AddParameterN(qEvent.Data1), True)
                    sql.AddValue("DATA2", sql.AddParameterN(qEvent.Data2), True)
                    sql.AddValue("DATA3", sql.AddParameterN(qEvent.Data3), True)
                    ' Each insert executes immediately, one round trip per event.
                    CBO.ExecQuery(sql)
                Next
            Finally
                ' Clearing in Finally empties the queue even when an insert throws, so events
                ' after the failed one are dropped while the exception still reaches the caller.
                _documentEventQueue.Clear()
            End Try
        End Using
    End Sub

#End Region

End Class
