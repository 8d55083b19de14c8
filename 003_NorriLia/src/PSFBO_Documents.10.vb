Imports PSFLicenceClient
Imports System.EnterpriseServices
Imports System.Data
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Since the Document object is split over multiple files to help
''' keep things a bit more manageable - and to disguise some of the
''' complexity - this file will be used to hold the methods and
''' properties common to the Documents object.
''' </summary>

Partial Public Class PSFBO_Documents
    Inherits PSFBO_Documents_Base

#Region "PSFBO_Documents Object Interface"

    <AutoComplete(True)> _
    Public Function GetDocNum(ByVal documentType As String, _
           ByRef documentNumber As Integer, _
           ByVal reserveTheNumber As Boolean, _
           ByVal useAlternativeIfNecessary As Boolean) _
           As DNERR Implements IPSFBO_Documents.GetDocNum

        Const maxAttempts = 1000
        Dim attempt As Integer

        Dim bCanProceed As Boolean = True

        If reserveTheNumber Then NeedsUpdateAccess()
        GetDocNum = DNERR.DNERR_UNKNOWN

        ' Holds and templates are passed to DocExists as not needing the fragment check.
        Dim bNoFragmentCheck As Boolean = ((Me.Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD) OrElse (Me.Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE))

        ' Only a failed reservation sleeps for a short random time and tries again, up to
        ' maxAttempts passes. Every other outcome ends the loop.
        While attempt < maxAttempts
            attempt += 1
            bCanProceed = True
            ' Reset on every pass, so the result reflects the latest attempt only.
            GetDocNum = DNERR.DNERR_UNKNOWN

            Try

                'Determine the Sequence type.
                Dim sequenceType As SeqControlTypes = MyBase.SeqControl(documentType)

                'Get the next available number if allowed and necessary
                Dim selectedDocumentNumber As Integer
                If bCanProceed AndAlso sequenceType = SeqControlTypes.Automatic Then
                    ' In accounting mode an automatic number comes from the range search, with -1
                    ' as the starting number. Other modes take the next available number.
                    If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then
                        selectedDocumentNumber = GetNextNumberInRange(documentType, -1)
                    Else
                        selectedDocumentNumber = GetNextNumberAvailable(documentType)
                    End If
                Else
                    ' Non-automatic sequences start from the number the caller supplied.
                    selectedDocumentNumber = documentNumber
                End If

                'If the sequence control is CONTROLLED then we have to check that the number is in the correct
                'range AND that the number is the next free number for the document type.
                '
                If bCanProceed Then
                    If sequenceType = SeqControlTypes.Controlled OrElse _
                       sequenceType = SeqControlTypes.Ranged Then

                        Dim nextInRange As Integer = GetNextNumberInRange(documentType, selectedDocumentNumber)

                        ' A negative result means the number lies outside every range for this
                        ' document type.
                        If nextInRange < 0 Then
                            GetDocNum = DNERR.DNERR_OUTOFRANGE
                            bCanProceed = False
                        End If

                        ' documentNumber is overwritten with the next number in range before
                        ' useAlternativeIfNecessary is tested. So a caller that gets
                        ' DNERR_OUTOFSEQ also gets the number it should have used.
                        If bCanProceed AndAlso sequenceType = SeqControlTypes.Controlled AndAlso nextInRange <> selectedDocumentNumber Then
                            'The sequence control is controlled AND the number is in range, but 
                            'the specified number is NOT the next sequential number for the document type
                            'AND the user HAS chosen to accept a different number.
                            documentNumber = nextInRange
                            If useAlternativeIfNecessary = False Then
                                GetDocNum = DNERR.DNERR_OUTOFSEQ
                                bCanProceed = False
                            End If
                        End If

                    End If
                End If

                'Now if a number that isn't the next available OR isn't in range    
                'has been given, then we have to check that the document number is not
                'already in use. if bFragmentPreventionMode (i.e. holds, templates) is enabled then
                'we also check to ensure that the specifed number is the same as the next
                'available in the range, if it was not already accepted (see above)...
                '
                If bCanProceed Then
                    If Me.DocExists(documentType, selectedDocumentNumber, True, bNoFragmentCheck) Then

                        'The document number is in use... So we have to exit or return another number
                        If useAlternativeIfNecessary OrElse sequenceType = PSFBO_Documents_Base.SeqControlTypes.Automatic Then

                            Select Case sequenceType
                                Case PSFBO_Documents_Base.SeqControlTypes.Automatic

                                    ' The search resumes from the number found in use, not from
                                    ' the start.
                                    selectedDocumentNumber = GetNextNumberAvailable(documentType, selectedDocumentNumber)
                                    If selectedDocumentNumber < 0 Then bCanProceed = False

                                Case PSFBO_Documents_Base.SeqControlTypes.Controlled
                                    'For controlled sequences we just return the next available one
                                    'starting where the original search was abandoned...
                                    selectedDocumentNumber = FirstFreeNumberInRange(documentType, selectedDocumentNumber)

                                    If selectedDocumentNumber < 0 Then bCanProceed = False

                                Case PSFBO_Documents_Base.SeqControlTypes.Ranged
                                    'For ranged sequences (which are never fragment checked) we
                                    'start from where the search was suspended
                                    selectedDocumentNumber = FirstFreeNumberInRange(documentType, selectedDocumentNumber)

                                    If selectedDocumentNumber < 0 Then bCanProceed = False


                                Case Else
                                    ' Any other sequence type searches from the beginning.
                                    selectedDocumentNumber = GetNextNumberAvailable(documentType)

                                    If selectedDocumentNumber < 0 Then bCanProceed = False

                            End Select

                            ' A negative result from any of the searches above is reported as
                            ' DNERR_INUSE.
                            If bCanProceed = False Then GetDocNum = DNERR.DNERR_INUSE

                        Else
                            ' The number is in use and no alternative may be chosen. GetDocNum is
                            ' left at DNERR_UNKNOWN from the start of this pass.
                            bCanProceed = False
                            Exit While
                        End If

                    End If
                End If

                If bCanProceed Then
                    If reserveTheNumber Then
                        ' Only Controlled and Automatic numbers are reserved. A Ranged or any
                        ' other number is returned without being reserved.
                        If (sequenceType = SeqControlTypes.Controlled OrElse _
                           sequenceType = SeqControlTypes.Automatic) Then
                            ' Reservation can fail when another session has just taken the number.
                            ' The loop then goes round again and fetches a fresh number.
                            If Me.ReserveDocumentNumber(documentType, selectedDocumentNumber) = False Then
                                GetDocNum = DNERR.DNERR_RESFAIL
                                bCanProceed = False
                            End If
                        End If
                    End If
                End If

                If bCanProceed = True Then
                    'We have a valid number
                    documentNumber = selectedDocumentNumber
                    GetDocNum = DNERR.DNERR_OK
                    Exit While
                End If

            Catch ex As Exception
                ' An exception counts as a failed reservation. The loop carries on to the next
                ' pass.
                TraceException(ex)
                bCanProceed = False
                GetDocNum = DNERR.DNERR_RESFAIL

            End Try

            If GetDocNum <> DNERR.DNERR_RESFAIL Then Exit While

            'The next free document number may have just been taken by another database session.
            'We insert a small random delay to avoid competing sessions 'tripping' each other up...

            Randomize()
            ' Insert a random delay between 10 and 20 milliseconds
            System.Threading.Thread.Sleep(Int(10 * Rnd() + 1) + 10)

        End While


        ' A pure lookup always votes to commit. With reservation, the vote follows the result of
        ' the last pass.
        If reserveTheNumber Then
            Call CompleteTransaction(bCanProceed)
        Else
            Call CompleteTransaction(True)
        End If
    End Function

    <AutoComplete(True)> _
    Public Function UpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult Implements IPSFBO_Documents.UpdateData
        UpdateData = Me.InternalUpdateData(dataList)
    End Function

    <AutoComplete(True)> _
    Protected Overrides Function InternalUpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult

        Dim bCanProceed As Boolean = True
        Dim inner As StatusUpdateResult
        Dim i As Integer

        Call Errors.BeginUse()

        Try

            ' Returning inside Try still runs the Finally block, which completes the transaction
            ' with False.
            If CheckUpdateAccess("PSFBO_Documents.UpdateData(List)") = False Then
                bCanProceed = False
                Return StatusUpdateResult.FatalError
            End If

            'Quick check on the data
            If dataList Is Nothing Then
                Errors.LogError(MELRETIXErrors.PSS_NODATALIST)
                bCanProceed = False
                Return StatusUpdateResult.FatalError
            ElseIf dataList.Count = 0 Then
                ' An empty list is OK, and the transaction is completed with True.
                Return StatusUpdateResult.OK  'End of the game if the list is empty
            End If

            ' The whole list is validated before any item is saved.
            inner = MyBase.ValidateData(dataList)
            If inner <> StatusUpdateResult.OK Then bCanProceed = False

            If bCanProceed Then
                inner = StatusUpdateResult.OK

                ' Saving stops at the first item that does not return OK. The transaction is then
                ' completed with False.
                For i = 0 To dataList.Count - 1
                    ' Each item goes through the public UpdateData, so it runs its own deadlock
                    ' retry and completes its own transaction.
                    inner = Me.UpdateData(DirectCast(dataList.Item(i), IPSFNetDataItem))
                    If inner <> StatusUpdateResult.OK Then
                        bCanProceed = False
                        Exit For
                    End If
                Next
            End If
            Return inner
        Finally
            Call Errors.EndUse()
            Call CompleteTransaction(bCanProceed)
        End Try

    End Function


    <AutoComplete(True)> _
    Public Function UpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult Implements IPSFBO_Documents.UpdateData
        UpdateData = Me.InternalUpdateData(dataItem)
    End Function

    <AutoComplete(True)> _
    Protected Overrides Function InternalUpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult

        Dim attempt As Integer
        Const maxAttempts As Integer = 2


        _deadLockError = False

        If dataItem Is Nothing Then Return StatusUpdateResult.FatalError

        Dim bCanProceed As Boolean = True

        InternalUpdateData = StatusUpdateResult.FatalError
        Dim updateTest As StatusUpdateResult

        Try

            Call Errors.BeginUse()

            If dataItem Is Nothing Then
                Errors.LogError(MELRETIXErrors.PSS_NODATAITEM)
                bCanProceed = False
                Return StatusUpdateResult.FatalError
            Else
                ' The thrown exception still passes through the Finally block, which completes the
                ' transaction with False.
                If dataItem.HasSession = False Then
                    bCanProceed = False
                    Throw New MelretixNullSessionStateException(TypeName(dataItem))
                End If

                If dataItem.State = DataStates.PSFDS_ERROR OrElse _
                   dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse _
                   dataItem.State = DataStates.PSFDS_NOTSET Then

                    Errors.LogError(MELRETIXErrors.PSS_INVALIDDATASTATE, dataItem.DataType, dataItem.State)
                    bCanProceed = False
                    Return StatusUpdateResult.FatalError
                Else
                    Call CheckObjectUpdateableState(dataItem)
                    ' An unmodified item returns OK without validation or saving.
                    If dataItem.Modified = False Then 'id data hasn't been modified, it doesn't need saving!
                        bCanProceed = True
                        Return StatusUpdateResult.OK
                    End If
                End If
            End If

        Finally
            Call Errors.EndUse()
            ' Only the failed pre-checks end the transaction here. An unmodified item returns OK
            ' without completing it, and the save loop completes it on every pass.
            If bCanProceed = False Then Call CompleteTransaction(False)
        End Try

        ' At most two passes. The second runs only if the first ended in a deadlock.
        While attempt < maxAttempts
            attempt += 1

            _deadLockError = False
            bCanProceed = True
            updateTest = StatusUpdateResult.FatalError
            Call Errors.BeginUse()

            Try

                'Some of the code used with Document objects triggers
                'messages that should be queued and processed AFTER an
                'update operation has completed so...
                BeginEventQueue()

                'Document-specific event queue (particularly where documents are to be emailed
                'or posted. That way all operations can be rolled back if EVEN ONE fails. Not
                'looking at that to avoid inadvertent execution at the moment.
                BeginDocumentEventQueue()


                'Code that will check all is OK and save stuff to the database
                If CheckUpdateAccess("PSFBO_Documents.UpdateData(Item)") = False Then
                    ' Returning here still runs the Finally block. updateTest is still FatalError
                    ' at this point, so the queues and the transaction are ended with False.
                    Return StatusUpdateResult.FatalError
                End If

                updateTest = MyBase.ValidateData(dataItem)
                If updateTest <> StatusUpdateResult.OK Then bCanProceed = False

                If bCanProceed Then
                    updateTest = StatusUpdateResult.OK
                    Select Case dataItem.DataType

                        Case DataTypes.PSFDT_DOCUMENT
                            Select Case ContextUtilities.Session.AppMode
                                Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                                    updateTest = UpdateData_MELRETIXDoc_Accounting(dataItem)
                                    Return updateTest

                                Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                                    updateTest = UpdateData_MELRETIXDoc_Sales(dataItem)
                                    Return updateTest

                                Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
                                    updateTest = UpdateData_MELRETIXDoc_Purchasing(dataItem)
                                    Return updateTest

                                Case Else
                                    ' make the compiler happy, else fall through to return
                            End Select

                        Case DataTypes.PSFDT_DOCRECUR
                            updateTest = UpdateData_RecurringDoc(dataItem)
                            Return updateTest

                        Case DataTypes.PSFDT_DOCTYPE
                            updateTest = UpdateData_DocType(dataItem)
                            Return updateTest

                        Case DataTypes.PSFDT_INTERIMDOC
                            updateTest = UpdateData_InterimDoc(dataItem)
                            Return updateTest

                        Case Else
                            Errors.LogError(MELRETIXErrors.PSS_INVALIDDATATYPE, dataItem.DataType)
                            updateTest = StatusUpdateResult.FatalError
                            Return updateTest

                    End Select
                End If


            Catch sqlEx As MelretixDataAccessLayerException
                TraceException(sqlEx)
                Errors.LogException(sqlEx)
                updateTest = StatusUpdateResult.FatalError
                ' A deadlock is recognised only by finding DeadlockIndicator in the inner
                ' exception's message, ignoring case.
                If sqlEx.InnerException.Message.IndexOf(Me.DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    _deadLockError = True
                End If

            Catch ex As Exception
                TraceException(ex)
                Errors.LogException(ex, MELRETIXErrors.PSS_UNCAUGHT)
                updateTest = StatusUpdateResult.FatalError
                ' For other exceptions the exception's own message is searched for the same text.
                If ex.Message.IndexOf(Me.DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    _deadLockError = True
                End If


            Finally
                ' Both queues, and the transaction below, get the same success flag: the result of
                ' the save, which each branch above puts in updateTest before it returns. Queued
                ' messages are therefore kept or dropped together with the update.
                Call EndDocumentEventQueue((bCanProceed AndAlso updateTest = StatusUpdateResult.OK))
                Call EndEventQueue((bCanProceed AndAlso updateTest = StatusUpdateResult.OK))
                Call Errors.EndUse()
                Call CompleteTransaction((bCanProceed AndAlso updateTest = StatusUpdateResult.OK))
            End Try

            ' Only a deadlock earns the second pass. By then the failed pass has already ended its
            ' queues and completed its transaction with False.
            If _deadLockError Then
                Trace.WriteLine("Attempting to recover from Deadlock during posting", TraceCategory)
            Else
                Exit While
            End If

        End While
        ' If both passes deadlock, this is FatalError from the last pass.
        Return updateTest
    End Function

    <AutoComplete(True)> _
    Public Sub SimplePurchDocEvent(ByVal documentType As String, _
                                   ByVal documentNumber As Integer, _
                                   ByVal [event] As String, _
                                   ByVal action As String, _
                                   ByVal oldValue As String, _
                                   ByVal newValue As String) Implements IPSFBO_Documents.SimplePurchDocEvent
        'inserts a record into the MP_DOCEVENT table on the PSS database.
        'This enables document events to be used WITHOUT the requirement  
        'for a network folder(s) to be used, or for installation a separate MP  
        'service (in newer PSS releases). Primary purpose is to document PO and BO  
        'creation from PSF, however it should be possible to use it to document any   
        'transactions at database level (link a trigger to the membership event).   

        'DOCTYPE, DOCNUM and EVENT are compulsory, the others are optional but  
        'generally desirable!. 

        'events should be recorded WITH actions (see table for possible values)  
        'events should contain an action , although this is not strictly enforced.  
        'Events should be previously validated, but not within this routine, partly  
        'for performance reasons, partly because this routine may be used for   
        'non_membership (i.e. read_only) events which are specific to PSF. PSF membership  
        'events should be validated first!   

        Dim bCanProceed As Boolean = True

        'Do some tests of the data...
        '
        NeedsUpdateAccess()

        Try
            'Check that the mandatory fields are valid!
            If documentType Is Nothing OrElse documentType.Length < 3 Then
                bCanProceed = False
                ' The Catch block rethrows, and the Finally block then completes the transaction
                ' with False.
                Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1400, documentType), "documentType")
            End If

            If bCanProceed AndAlso documentNumber < 1 Then
                bCanProceed = False
                Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1401, documentNumber), "documentNumber")
            End If

            If bCanProceed Then

                If [event] Is Nothing OrElse [event].Length < 2 Then
                    bCanProceed = False
                    Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1008, [event]), "event")
                End If

            End If

            Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                sql.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                sql.AddTable("[MP_DOCEVENT]")
                ' Events are stored in upper case.
                sql.AddValue("[EVENT]", sql.AddParameter(CUtils.MakeUpper([event])))
                sql.AddValue("[DOCTYPE]", sql.AddParameter(documentType))
                sql.AddValue("[DOCNUM]", sql.AddParameter(documentNumber))
                ' REFNO is always stored as 0.
                sql.AddValue("[REFNO]", sql.AddParameter(0))
                ' The event time comes from the database server clock, not from the client.
                sql.AddValue("[EVENTDATE]", "getdate()")
                sql.AddValue("[USERID]", sql.AddParameter(ContextUtilities.Session.LoggedUserId))

                ' A null, empty or whitespace-only optional value is stored as NULL rather than as
                ' text.
                If String.IsNullOrWhiteSpace(action) = False Then
                    sql.AddValue("[DATA1]", sql.AddParameter(action))
                Else
                    sql.AddValue("[DATA1]", "NULL")
                End If

                If String.IsNullOrWhiteSpace(oldValue) = False Then
                    sql.AddValue("[DATA2]", sql.AddParameter(oldValue))
                Else
                    sql.AddValue("[DATA2]", "NULL")
                End If

                If String.IsNullOrWhiteSpace(newValue) = False Then
                    sql.AddValue("[DATA3]", sql.AddParameter(newValue))
                Else
                    sql.AddValue("[DATA3]", "NULL")
                End If

                Using DAL As IPSFNetDal = MELRETIXNetDal.CreateInstance
                    DAL.ExecQuery(sql)
                End Using
            End Using


        Catch ex As Exception
            TraceException(ex)
            bCanProceed = False
            Throw
        Finally
            Call CompleteTransaction(bCanProceed)
        End Try
    End Sub

    ''' <summary>
    ''' Allocates or reallocates documents described by the <c>detailIds</c> parameter.
    ''' </summary>
    ''' <param name="detailIds">A comma-separated string of detail record identifiers.</param>
    ''' <remarks>
    ''' <para>This is a stub that calls <see cref="Allocate2"/> with the same parameters
    ''' and empty strings for the other parameters. This variant of the original
    ''' <c>Allocate</c> method will work if the objects were created via the new
    ''' <c>PSSYSVB.POSTING</c> object. If they were created by any other means (i.e. on
    ''' the system by <c>Visual Basic</c>) then the result will be unpredictable.</para>
    ''' </remarks>
    <AutoComplete(True)> _
    Public Function Allocate0(ByVal detailIds As String) As Boolean Implements IPSFBO_Documents.Allocate0

        ' A blank list returns True without opening the event queue or completing a transaction.
        If String.IsNullOrWhiteSpace(detailIds) Then
            Return True
        End If

        Dim bCanProceed As Boolean = True

        Try
            BeginEventQueue()
            ' The result of Allocate2 decides both the event queue and the transaction outcome.
            bCanProceed = Allocate2(detailIds, String.Empty, String.Empty)
            Return bCanProceed

        Catch ex As Exception
            bCanProceed = False
            TraceException(ex)
            Throw

        Finally
            ' The event queue is ended before the transaction is completed, using the same flag.
            EndEventQueue(bCanProceed)
            CompleteTransaction(bCanProceed)

        End Try
    End Function

    ''' <summary>
    ''' Allocates a set of documents defined by the <c>documentSelectionCriteria</c> parameter
    ''' to the indicated nominal/account code.
    ''' </summary>
    ''' <param name="documentSelectionCriteria">Defines the group of documents to be allocated.
    ''' This is a comma-separated string with each element comprising pairs of document types and
    ''' numbers.</param>
    ''' <param name="nominalCode">The target nominal.
    ''' </param>
    ''' <param name="accountCode">The target account (if needed)</param>
    ''' <remarks>
    ''' <para>Only available in Accounting mode. The method is only intended to be used for simple
    ''' allocation within the indicated nominal/account. Complex allocations require more flexible 
    ''' code.</para>
    ''' </remarks>
    <AutoComplete(True)> _
    Public Function Allocate1(ByVal documentSelectionCriteria As String, _
                              ByVal nominalCode As String, _
                              ByVal accountCode As String) As Boolean Implements IPSFBO_Documents.Allocate1

        ' Variables for the procedure
        '
        Dim bCanProceed As Boolean = True


        'Get the data for all the documents

        Try
            'Some of the code used with Document objects triggers
            'messages that should be queued and processed AFTER an
            'update operation has completed so...
            BeginEventQueue()


            'Carry out all sanity checks...
            If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
                ' The mode check runs before any argument is examined.
                bCanProceed = False
                Throw New MelretixInvalidModeException(MELRETIXErrors.FormatMessage(1006, "Accounting"))
            End If

            If String.IsNullOrWhiteSpace(documentSelectionCriteria) Then
                bCanProceed = False
                Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1805), "documentSelectionCriteria")
            End If

            If String.IsNullOrWhiteSpace(nominalCode) Then
                bCanProceed = False
                Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1805), "nominalCode")
            End If

            Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)


                ' Validate nominal
                sql.AddStatement()
                sql.NoTableLocks = True
                sql.AddTable("[M_NOMINAL]")
                ' ISNULL maps a nominal with no ledger to '*'. An empty result therefore means the
                ' nominal is missing or not open, while '*' means it exists without a ledger.
                sql.AddField("ISNULL([LEDGER],'*')")
                sql.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
                ' Only open ('O') nominals in the active company are accepted.
                sql.AddStatementPredicate(String.Format("[NOMINAL]={0} AND [DETAILSTATUS]={1}", sql.AddParameter(nominalCode), sql.AddParameter("O")))
                Dim ledger As String = QueryDataItemString(sql)

                If String.IsNullOrWhiteSpace(ledger) Then
                    bCanProceed = False
                    Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1200, nominalCode), "nominalCode")

                ElseIf ledger = "*" Then
                    ' Without a ledger you probably shouldn't specify an account
                    ledger = String.Empty
                    If String.IsNullOrWhiteSpace(accountCode) = False Then
                        bCanProceed = False
                        Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1202, nominalCode), "accountCode")
                    End If
                End If

                ' A nominal that has a ledger needs an account code. One without a ledger must not
                ' be given one.
                If String.IsNullOrWhiteSpace(ledger) = False AndAlso String.IsNullOrWhiteSpace(accountCode) Then
                    bCanProceed = False
                    Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1203, nominalCode), "accountCode")
                End If
                

                ' Validate account, if ledger and account
                '
                If String.IsNullOrWhiteSpace(ledger) = False Then
                    sql.Reset()
                    sql.AddStatement()
                    sql.NoTableLocks = True
                    sql.AddTable("[M_ACCOUNT]", "[A]")
                    sql.AddField("1")
                    sql.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_LEDGER]", "[L]")
                    ' The account's ledger must exist with the same detail status as the account.
                    sql.AddJoinPredicate("[L].[LEDGER]=[A].[LEDGER] AND [L].[DETAILSTATUS]=[A].[DETAILSTATUS]")
                    sql.AddStatementPredicate(String.Format("[A].[LEDGER]={0} AND [A].[ACCOUNT]={1} AND [A].[DETAILSTATUS]={2}", sql.AddParameter(ledger), sql.AddParameter(accountCode), sql.AddParameter("O")))

                    Dim accountOk As Integer = MELRETIXBusinessObjectBase.QueryDataItemInteger(sql)

                    ' Anything other than 1 means the account is missing, not open, or has no
                    ' matching ledger.
                    If accountOk <> 1 Then
                        bCanProceed = False
                        Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1204, accountCode, ledger))
                    End If
                End If

                ' Start to check the documents
                '
                sql.Reset()
                sql.AddStatement()
                sql.NoTableLocks = True
                sql.AddTable("[D_DETAILS]", "[D]")
                sql.AddField("[D].[ID],[D].[VALUE],[D].[DOCTYPE],[D].[DOCNUM],[D].[REFNO],[D].[DETAILSTATUS] 'DS'")
                ' Each comma-separated item must split on single spaces into exactly two parts,
                ' type then number. For example "INV 12,CRN 7" gives (INV,12) and (CRN,7). Items
                ' with extra spaces or no number are dropped without an error, and the number goes
                ' through CUtils.StrAsInt.
                Dim documentsPredicate As Integer = sql.AddStatementPredicate("AND", "PH")
                For Each docbits As String() In (From sCrit As String In documentSelectionCriteria.Split(CChar(",")) Select sCrit.Split(CChar(" "))).Where(Function(dc1) dc1.GetLength(0) = 2)
                    sql.AddPredicate(documentsPredicate, "OR", String.Format("([DOCTYPE]={0} AND [DOCNUM]={1})", sql.AddParameter(docbits(0)), sql.AddParameter(CUtils.StrAsInt(docbits(1)))))
                Next
                ' Only details with TRANSACTIONTYPE 0 are selected.
                sql.AddStatementPredicate("[TRANSACTIONTYPE]=" & sql.AddParameter(0))
                sql.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany, "[D]")

                ' Set nominal and account code
                '
                sql.AddStatementPredicate("[D].[NOMINAL]=" & sql.AddParameter(nominalCode))
                If String.IsNullOrWhiteSpace(accountCode) = False Then
                    sql.AddStatementPredicate("[D].[ACCOUNT]=" & sql.AddParameter(accountCode))
                Else
                    ' With no account code, only details whose account is NULL match.
                    sql.AddStatementPredicate("[D].[ACCOUNT] IS NULL")
                End If

                ' Receive detail Ids
                '
                Using result As DataSet = MELRETIXBusinessObjectBase.QueryDataSet(sql)
                    ' At least two matching details are needed to make an allocation.
                    If result.Tables(0).Rows.Count < 2 Then
                        bCanProceed = False
                        Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1800))
                    End If

                    Dim total As Decimal = 0
                    Dim ids As StringBuilder = New StringBuilder(256)
                    For idx As Integer = 0 To result.Tables(0).Rows.Count - 1
                        ' Every selected detail must still be open. The first one that is not is
                        ' reported by its REFNO, DOCTYPE and DOCNUM.
                        If CUtils.DsFieldString(result, "DS", idx) <> "O" Then
                            bCanProceed = False
                            Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1806, CUtils.DsFieldInteger(result, "REFNO", idx), CUtils.DsFieldString(result, "DOCTYPE", idx), CUtils.DsFieldInteger(result, "DOCNUM", idx)))
                        Else
                            total += CUtils.DsFieldDecimal(result, "VALUE", idx)
                            If ids.Length > 0 Then ids.Append(CChar(","))
                            ids.Append(CUtils.DsFieldString(result, "ID", idx))
                        End If
                    Next

                    ' The selected details must net to zero before they are allocated. For example
                    ' 100.00 and -100.00 pass, but 100.00 and -99.99 are rejected.
                    If total <> 0 Then
                        bCanProceed = False
                        Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1804))
                    End If

                    ' ids holds the detail IDs in row order, for example "101,102".
                    bCanProceed = Me.Allocate2(ids.ToString(), String.Empty, String.Empty)

                End Using

            End Using

        Catch ex As Exception
            bCanProceed = False
            TraceException(ex)
            Throw

        Finally
            EndEventQueue(bCanProceed)
            CompleteTransaction(bCanProceed)

        End Try

        ' Reached only when no exception was thrown. The value is the result of Allocate2.
        Return bCanProceed

    End Function

#End Region


End Class
