' Posts, updates and deletes documents in two families: accounting documents (with optional
' reversing entries and hold or template destinations) and sales or purchase documents. Each add,
' update and delete routine opens the event queue and Errors.BeginUse inside a Try and closes both
' in its Finally, so queued events and logged errors are settled on every exit path. The routines
' read and also overwrite the shared Options object, and the accounting add uses the shared
' TheDocumentType pair, where index 0 is the forward document and index 1 the reversing one.
' Document numbers are reserved before rows are inserted and, for accounting adds, released again
' if the posting fails. Deletes build all their SQL into one MelretixSqlHelper batch, ordered so
' that sub-selects on detail rows run before those rows are removed, and then execute it once.
Imports FENTARIX.PSFLicenceClient
Imports NorriLia.CUtils
#If PSF_LICENCE = "OK" Then
Imports NorriLia.LicenceUtils
#End If

Partial Public Class PSFBO_Documents
    Inherits PSFBO_Documents_Base
    Implements IPSFBO_Authorisation
    Implements IPSFBO_Documents


#Region "Purely Internal Procs"


#Region "Specific Accounting Stuff"

    ''' <summary>
    ''' Adds an accounting document and, when reversing is on, a second reversing document built
    ''' from the same item, using slot 0 of each two-element array for the forward document and slot
    ''' 1 for the reverse. It returns OK only when every step succeeds; each failure logs an error,
    ''' sets isOK to False and leaves the Try with FatalError, which drives the number release in
    ''' the Finally.
    ''' </summary>
    Private Function Add_PSFDoc_Accounting(ByVal doc As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim isOK As Boolean = True
        Dim docnum(1) As Integer
        ' Template postings also count as hold here; the flag is only used when releasing the
        ' forward number after a failure.
        Dim isHold As Boolean = (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD) OrElse (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE)
        Dim isTemplate As Boolean = (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE)
        Dim revOK As Boolean
        Dim insertOK(1) As Boolean

        'nom id's are only used with postings that do allocations (instead of the split stuff)

        docnum(0) = Integer.MinValue
        docnum(1) = Integer.MinValue
        TheDocumentType(0) = String.Empty
        TheDocumentType(1) = String.Empty

        revOK = False
        insertOK(0) = False 'forward doc
        insertOK(1) = False ' reverse doc

        Try                     ' ensure events triggered
            BeginEventQueue()
            Errors.BeginUse()

            ' Any mode other than OFF reverses, so REVERSE_AND_ALLOC also produces the second
            ' document.
            Dim reverse As Boolean = (Options.ReversePosting <> MELRETIXOpts_Documents.optReversePosting.OFF)

            TheDocumentType(0) = DataValueAsStr(doc, PSFCI_Document.FieldIndices.ciDocType)
            TheDocumentType(1) = String.Empty
            docnum(0) = DataValueAsInt(doc, PSFCI_Document.FieldIndices.ciDocNum)
            docnum(1) = Integer.MinValue

            If reverse Then
                ' Unset reversing options are filled from the document's own date, number, year,
                ' period and type. #12:00:00 AM# is the default Date value, so it stands for "not
                ' set". The values are written into Options itself, so they remain there after
                ' this call.
                If Options.ReversingDocDate = #12:00:00 AM# Then Options.ReversingDocDate = DataValueAsDate(doc, PSFCI_Document.FieldIndices.ciDocDate)
                ' A negative reversing number defaults to the forward number, which the check
                ' further down then moves on by one.
                If Options.ReversingDocNum < 0 Then Options.ReversingDocNum = docnum(0)
                If String.IsNullOrWhiteSpace(Options.ReversingDocYear) Then Options.ReversingDocYear = DataValueAsStr(doc, PSFCI_Document.FieldIndices.ciDocYear)
                If String.IsNullOrWhiteSpace(Options.ReversingDocPeriod) Then Options.ReversingDocPeriod = DataValueAsStr(doc, PSFCI_Document.FieldIndices.ciDocPeriod)
                If String.IsNullOrWhiteSpace(Options.ReversingDocType) Then Options.ReversingDocType = DataValueAsStr(doc, PSFCI_Document.FieldIndices.ciDocType)
            End If

            ' work out user-specified document numbers (in theory these will also be stored on the document

            If Not isTemplate Then
                If reverse Then
                    docnum(1) = Options.ReversingDocNum
                    TheDocumentType(1) = Options.ReversingDocType
                    ' A non-negative reverse number that is not above the forward number is pushed
                    ' past it. For example, forward 100 with reverse 100 or 40 gives 101, while a
                    ' reverse of 250 is kept as it is.
                    If (docnum(1) <= docnum(0)) AndAlso (docnum(1) >= 0) Then
                        If docnum(0) >= 0 Then
                            docnum(1) = docnum(0) + 1
                        Else
                            docnum(1) = Integer.MinValue
                        End If
                    End If
                    ' With no reversing type given, the reverse document takes the forward
                    ' document's type.
                    If String.IsNullOrWhiteSpace(TheDocumentType(1)) Then TheDocumentType(1) = TheDocumentType(0)
                End If
            Else
                ' Templates carry no real number, so both the local copy and the document are set
                ' to 0.
                docnum(0) = 0
                doc.ISV(PSFCI_Document.FieldIndices.ciDocNum, 0)
            End If

            ' Check the DocNum for the main document

            Dim docNumRes As PSFBO_Documents.DNERR = PSFBO_Documents.DNERR.DNERR_OK

            ' reserve forward doc no. (only if not posting a reverse entry)
            ' if posting a reverse doc get the next available no. for future use (GetDocNum will increment the internal counter as necessary)

            Dim docAlreadyExists As Boolean

            ' Numbers are looked up only for fresh postings. A document posted from hold already
            ' carries its number and only needs checking.
            If Not Options.PostingFromHold Then
                If Not isTemplate Then
                    ' The reserve flag is True only for a live, non-reversing posting. When
                    ' reversing, the forward number is only looked up here and is reserved
                    ' together with the reverse number by ReserveDocumentNumber further down.
                    docNumRes = GetDocNum(TheDocumentType(0), docnum(0), (Not Options.TestMode) And (Not reverse), Options.UseAlternateDocNum)
                    ' revOK records that a number reservation now exists, which the Finally must
                    ' undo if a later step fails.
                    If (Not reverse) AndAlso docNumRes = PSFBO_Documents.DNERR.DNERR_OK AndAlso (Not Options.TestMode) Then revOK = True
                End If

                ' For the reverse lookup, TheFwdDocNum exposes the forward number to GetDocNum and
                ' is reset to MinValue straight afterwards. The lookup never reserves, and a
                ' result equal to the forward number is moved on by one: forward 100 returned as
                ' 100 becomes 101.
                If reverse AndAlso docNumRes = PSFBO_Documents.DNERR.DNERR_OK Then
                    TheFwdDocNum = docnum(0)
                    docNumRes = GetDocNum(TheDocumentType(1), docnum(1), False, Options.UseAlternateDocNum)
                    If docNumRes = PSFBO_Documents.DNERR.DNERR_OK AndAlso docnum(1) = docnum(0) Then docnum(1) += 1
                    TheFwdDocNum = Integer.MinValue
                End If
            Else
                ' Error 1468 is the same code used for an in-use number, so a held document whose
                ' number is already live is reported as a number clash.
                docAlreadyExists = DocExists(TheDocumentType(0), docnum(0), False, False)
                If docAlreadyExists Then
                    Errors.LogError(1468, TheDocumentType(0), docnum(0))
                    isOK = False
                    Add_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                    Exit Try
                End If
            End If

            If Not isTemplate Then

                ' The forward number must have been looked up successfully and be non-negative. A
                ' template skips this block and instead checks for an existing template at number
                ' 0.
                If docNumRes = PSFBO_Documents.DNERR.DNERR_OK AndAlso docnum(0) >= 0 Then
                    If Not reverse OrElse (docnum(1) >= 0) Then
                        ' Short-circuiting means ReserveDocumentNumber runs only for a live
                        ' reversing posting. Non-reversing postings were reserved in GetDocNum,
                        ' and test mode reserves nothing.
                        If Not reverse OrElse Options.TestMode OrElse _
                       ReserveDocumentNumber(TheDocumentType(0), docnum(0), TheDocumentType(1), docnum(1)) Then
                            If reverse AndAlso Not Options.TestMode Then revOK = True

                        Else
                            ' The reservation covers both numbers together, so a failure is logged
                            ' against both document types.
                            Errors.LogError(1465, TheDocumentType(0))
                            Errors.LogError(1465, TheDocumentType(1))
                            isOK = False
                            Add_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                            Exit Try
                        End If
                    Else
                        ' Reached when reversing but the reverse number is still negative, for
                        ' example MinValue left by the setup above.
                        Errors.LogError(1465, TheDocumentType(0))
                        Select Case docNumRes
                            Case PSFBO_Documents.DNERR.DNERR_OUTOFRANGE
                                Errors.LogError(1466, TheDocumentType(0), docnum(0))
                            Case PSFBO_Documents.DNERR.DNERR_OUTOFSEQ
                                Errors.LogError(1467, TheDocumentType(0), docnum(0))
                            Case PSFBO_Documents.DNERR.DNERR_INUSE
                                Errors.LogError(1468, TheDocumentType(0), docnum(0))
                        End Select
                        isOK = False
                        Add_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                        Exit Try
                    End If
                Else
                    ' Either GetDocNum returned an error or the forward number is negative. The
                    ' general 1465 is followed by a more specific code when the DNERR value is
                    ' range, sequence or in-use.
                    Errors.LogError(1465, TheDocumentType(0))
                    Select Case docNumRes
                        Case PSFBO_Documents.DNERR.DNERR_OUTOFRANGE
                            Errors.LogError(1466, TheDocumentType(0), docnum(0))
                        Case PSFBO_Documents.DNERR.DNERR_OUTOFSEQ
                            Errors.LogError(1467, TheDocumentType(0), docnum(0))
                        Case PSFBO_Documents.DNERR.DNERR_INUSE
                            Errors.LogError(1468, TheDocumentType(0), docnum(0))
                    End Select
                    isOK = False
                    Add_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                    Exit Try
                End If
            Else
                ' For a template, any existing document of this type at number 0 counts as a clash
                ' and is reported as 1470.
                docAlreadyExists = DocExists(TheDocumentType(0), 0, False, True)
                If docAlreadyExists Then
                    Errors.LogError(1470, TheDocumentType(0))
                    isOK = False
                    Add_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                    Exit Try
                End If
            End If

            ' get some ids for the detail items

            Dim details As IPSFNetDataList = doc.AssocList(DataTypes.PSFDT_DOCDETAIL)
            Dim nomID As Integer = Integer.MinValue
            ' Detail references are requested only for fresh postings. From hold, nomID stays
            ' MinValue and is passed to the detail inserts as it is.
            If Not Options.PostingFromHold Then
                Dim numnominals As Integer
                If Not Options.TestMode Then
                    numnominals = details.Count
                    ' Each detail gets both a forward and a reversing entry. For example, 3
                    ' details with reversing on ask for 6 references.
                    If reverse Then numnominals *= 2
                    nomID = GetUniqueReference(numnominals)
                Else
                    ' Test mode reads the next-id parameter instead of calling GetUniqueReference,
                    ' so the check below still applies.
                    nomID = ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTINTERNALID)
                End If
                If nomID < 0 Then
                    Errors.LogError(1469) '4.1 old 1401
                    isOK = False
                    Add_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                    Exit Try
                End If
            End If

            Dim DOC_ID(1) As Integer

            ' Insert new document
            ' (Must do this before creating DD_NOMINALS, since DOC_ID needs to be in the cache first)

            If Not Options.TestMode Then
                ' After each insert, the new row id is read back from ciId into DOC_ID, so the
                ' detail inserts can be tied to the right header.
                If Not InsertMELRETIXDoc(doc, docnum(0), False) Then
                    isOK = False
                    Add_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                    Exit Try
                Else
                    DOC_ID(0) = DataValueAsInt(doc, PSFCI_Document.FieldIndices.ciId)
                    insertOK(0) = True

                    If reverse Then
                        ' The reverse insert overwrites ciId and may change ciDocNum on the same
                        ' item. The forward values are saved first and put back afterwards, so the
                        ' item again describes the forward document.
                        Dim tempDocNum As Integer = DataValueAsInt(doc, PSFCI_Document.FieldIndices.ciDocNum)
                        ' The option now holds the final reverse number, including any bump
                        ' applied above.
                        Options.ReversingDocNum = docnum(1)
                        If Not InsertMELRETIXDoc(doc, docnum(1), True) Then
                            isOK = False
                            Add_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                            Exit Try
                        Else
                            DOC_ID(1) = DataValueAsInt(doc, PSFCI_Document.FieldIndices.ciId)
                            insertOK(1) = True
                            doc.ISV(PSFCI_Document.FieldIndices.ciId, DOC_ID(0))
                            doc.ISV(PSFCI_Document.FieldIndices.ciDocNum, tempDocNum)
                        End If
                    End If
                End If

            End If

            ' create new detail entries

            If Not Options.TestMode Then

                Dim alloXml As Xml.XmlDocument = Nothing

                ' The allocation XML starts as an empty PSFA root. The same instance goes to both
                ' detail inserts, so anything the forward call writes into it is visible to the
                ' reversing call.
                If Options.ReversePosting = MELRETIXOpts_Documents.optReversePosting.REVERSE_AND_ALLOC Then
                    alloXml = New Xml.XmlDocument
                    alloXml.LoadXml("<PSFA />")
                End If

                ' Both detail inserts use the same nomID. The forward call uses the forward number
                ' and DOC_ID(0), and the reversing call uses docnum(1), True and DOC_ID(1).
                If Not InsertMELRETIXDetails(doc, nomID, docnum(0), False, TriState.False, alloXml, DOC_ID(0)) Then
                    isOK = False
                    Add_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                    Exit Try
                End If


                If reverse Then
                    If Not InsertMELRETIXDetails(doc, nomID, docnum(1), True, TriState.False, alloXml, DOC_ID(1)) Then
                        isOK = False
                        Add_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                        Exit Try
                    Else
                        Debug.WriteLine("Insert RevDocDetails", "nominals")
                    End If

                End If

            End If

            ' The final forward number, including any value GetDocNum assigned, is written back to
            ' the document so the caller sees it.
            doc.ISV(PSFCI_Document.FieldIndices.ciDocNum, docnum(0))


            Add_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.OK

        Finally
            ' isOK is False on each logged failure path, so the event queue is told whether the
            ' posting went through.
            MELRETIXBusinessObjectBase.EndEventQueue(isOK)
            Errors.EndUse()

            ' Reservations are released only when one was made: reverse first, then forward, with
            ' the forward release told whether the target was hold. Exceptions from the release
            ' are swallowed so they cannot replace the original outcome.
            If Not isOK Then
                If revOK Then
                    Try
                        If Not String.IsNullOrWhiteSpace(TheDocumentType(1)) Then UnreserveDocumentNumber(TheDocumentType(1), docnum(1), False)
                        If Not String.IsNullOrWhiteSpace(TheDocumentType(0)) Then UnreserveDocumentNumber(TheDocumentType(0), docnum(0), isHold)
                    Catch ex As Exception

                    End Try
                End If
            End If

        End Try

    End Function

    ''' <summary>
    ''' Applies edits to an existing accounting document: it checks for concurrent changes, updates
    ''' the header, then deletes, updates and inserts detail lines according to each line's state.
    ''' Test mode skips every database write but still runs FixXAccount and the reset.
    ''' </summary>
    Private Function Update_PSFDoc_Accounting(ByVal doc As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult

        Try
            MELRETIXBusinessObjectBase.BeginEventQueue()
            Errors.BeginUse()

            ' If the stored document differs from what this item was loaded from, nothing is
            ' written; error 1489 is logged and the item's changes are reset.
            If HasDocumentChangedInDatabase(doc) Then
                Errors.LogError(1489)
                doc.ResetAll()
                Update_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                Exit Try
            End If

            ' Updates never create a reversing document or post from hold, even for a document
            ' that was itself posted as a reverse. These settings are written into the shared
            ' Options object.
            Options.ReversePosting = MELRETIXOpts_Documents.optReversePosting.OFF ' even if it is an Update of a reverse doc (e.g. Composite)
            Options.PostingFromHold = False

            ' Original values are used, so an edit to the type or number fields cannot redirect
            ' new detail lines to a different document number.
            Dim docType As String = DataOriginalValueAsStr(doc, PSFCI_Document.FieldIndices.ciDocType)
            Dim docNum As Integer = DataOriginalValueAsInt(doc, PSFCI_Document.FieldIndices.ciDocNum)

            TheDocumentType(0) = docType
            TheDocumentType(1) = String.Empty

            ' LOOP Through details, if state is
            ' _ NEW - grab nomid and save 
            ' _ FOR DELETION - delete
            ' _ OK - get ID and update (mainly this will be allocation stuff)

            Dim details As IPSFNetDataList = doc.AssocList(DataTypes.PSFDT_DOCDETAIL)
            Dim numNew As Integer = 0
            Dim numMod As Integer = 0
            Dim numDel As Integer = 0

            ' Lines are sorted by state into the three counts. A line in any other state is
            ' counted nowhere and is left out of the gates below.
            For Each det As IPSFNetDataItem In details
                Select Case det.State
                    Case DataStates.PSFDS_NEW
                        numNew += 1
                    Case DataStates.PSFDS_FORDELETION
                        numDel += 1
                    Case DataStates.PSFDS_OK
                        numMod += 1
                End Select
            Next

            ' A change to the period or year means existing lines need their cross-reference data
            ' updated as well.
            Dim updateDocDetailXRef As Boolean = doc.ValueHasChanged(PSFCI_Document.FieldIndices.ciDocPeriod) OrElse doc.ValueHasChanged(PSFCI_Document.FieldIndices.ciDocYear)

            Dim nomID As Integer = Integer.MinValue

            ' References are requested only for the new lines, so 2 new lines ask for 2.
            If numNew > 0 Then
                If Not Options.TestMode Then
                    nomID = GetUniqueReference(numNew)
                Else
                    nomID = ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTINTERNALID)
                End If
                If nomID < 0 Then
                    Errors.LogError(1469) '4.1 old 1401
                    Update_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                    Exit Try
                End If
            End If

            ' The header row is written before any detail change; if that fails, no detail is
            ' touched.
            If Not Options.TestMode AndAlso Not UpdatePsDocumentData(doc) Then
                Update_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                Exit Try
            End If

            If Not Options.TestMode Then
                With doc
                    ' Details are processed in the order delete, modify, insert, and each step
                    ' runs only when its count is above zero.
                    If numDel > 0 AndAlso Not DeleteMELRETIXDetails_Acc(doc) Then
                        Update_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                        Exit Try
                    End If
                    If numMod > 0 AndAlso (Not UpdatePSFDetails_Acc(doc, updateDocDetailXRef)) Then
                        Update_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                        Exit Try
                    End If
                    ' New lines get no allocation XML and no header id, unlike in the add path,
                    ' and they take the document's original number.
                    If numNew > 0 AndAlso Not InsertMELRETIXDetails(doc, nomID, docNum, False, TriState.False, Nothing, Integer.MinValue) Then
                        Update_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                        Exit Try
                    End If
                End With
            End If

            FixXAccount(doc)
            doc.ResetAll()

            Update_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.OK

        Finally
            ' Unlike the add path, the flag passed here is True whatever the outcome.
            MELRETIXBusinessObjectBase.EndEventQueue(True)
            Errors.EndUse()

        End Try

    End Function

    ''' <summary>
    ''' Deletes an accounting document, live or hold, together with its detail lines, the lines'
    ''' user-field values and, unless kept, its comments. It clears allocations on other documents
    ''' that point at this one and queues delete events for the header and each line.
    ''' </summary>
    Private Function Delete_PSFDoc_Accounting(ByVal doc As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Try
            Errors.BeginUse()
            MELRETIXBusinessObjectBase.BeginEventQueue()
            If HasDocumentChangedInDatabase(doc) Then
                Errors.LogError(1489)
                doc.ResetAll()
                Delete_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                Exit Try
            End If

            Dim isHold As Boolean = (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD) OrElse (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE)
            ' Comments survive only when deleting from hold or template with NoDeleteHoldComments
            ' set. Live deletes always remove them.
            Dim keepComments As Boolean = isHold AndAlso Options.NoDeleteHoldComments

            Dim company As String = DataItemCompany(doc)
            ' Original values are used so the delete targets the stored row and events report its
            ' stored type and number.
            Dim id As Integer = DataOriginalValueAsInt(doc, PSFCI_Document.FieldIndices.ciId)
            Dim docType As String = DataOriginalValueAsStr(doc, PSFCI_Document.FieldIndices.ciDocType)
            Dim docNum As Integer = DataOriginalValueAsInt(doc, PSFCI_Document.FieldIndices.ciDocNum)

            ' Every statement is added to this one helper and sent by a single ExecQuery.
            ' DefaultDatabase is set again before each statement is added.
            Using s As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                If Not keepComments Then
                    s.DefaultDatabase = ContextUtilities.Session.ActiveDatabase
                    ' The comment sub-select reads the detail table, so it is queued before the
                    ' detail rows are deleted.
                    ZapCommentSql(s, String.Format("[COMMID] IN (SELECT [COMMID] FROM [{0}]..{1} WITH (NOLOCK) WHERE [DOC_ID]={2})",
                                                    ContextUtilities.Session.ActiveDatabase, DetailTable(isHold), s.AddParameter(id)))
                End If

                s.DefaultDatabase = ContextUtilities.Session.ActiveDatabase
                s.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                ' User-field values are matched through a sub-select of detail ids for this
                ' document, so this statement too must come before the detail delete.
                s.AddTable(DetailUserfieldValueTable(isHold))
                Dim detIDCol As Integer = s.AddFieldInSubSelect("[DETAIL_ID]", "[D].[ID]", DetailTable(isHold), "[D]")
                s.AddPredicate(detIDCol, String.Empty, String.Concat("[DOC_ID]=", s.AddParameter(id)))

                s.DefaultDatabase = ContextUtilities.Session.ActiveDatabase
                s.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                s.AddTable(DetailTable(isHold))
                s.AddStatementPredicate(String.Concat("[DOC_ID]=", s.AddParameter(id)))

                Dim details As IPSFNetDataList = doc.AssocList(DataTypes.PSFDT_DOCDETAIL)

                'update any refs to this detail's allocation - can only be (-ve or +ve
                ' but NOT both) a ref to this det's allocation (it's not allowed to allocate the an inv/cred to more than one entry (or the inv to two vat nominals
                ' - unlike the old version)
                ' also, can only receive (and give only ever gives) payments to inv/cred and vice-versa on the full/seperate account

                If Not isHold Then
                    ' Only live documents clear allocations. For each line with a positive
                    ' original allocation, matching rows on other documents are reset to 0. For
                    ' example, a line with allocation 57 on nominal N and account A zeroes
                    ' allocation 57 on every other document's N/A row in the same company.
                    For Each detItem As IPSFNetDataItem In details
                        Dim alloc As Integer = DataOriginalValueAsInt(detItem, PSFCI_DocumentDetail.FieldIndices.ciAllocation)
                        If alloc > 0 Then
                            Dim nom As String = DataOriginalValueAsStr(detItem, PSFCI_DocumentDetail.FieldIndices.ciNominal)
                            Dim acc As String = DataOriginalValueAsStr(detItem, PSFCI_DocumentDetail.FieldIndices.ciAccount)
                            s.DefaultDatabase = ContextUtilities.Session.ActiveDatabase
                            s.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                            s.AddTable(DetailTable(isHold))
                            s.AddValue("[ALLOCATION]", s.AddParameter(0))
                            s.AddStatementPredicate(String.Format("[DOC_ID]<>{0} AND [ALLOCATION]={1} AND [NOMINAL]={2}", s.AddParameter(id), s.AddParameter(alloc), s.AddParameter(nom)))
                            If Not String.IsNullOrWhiteSpace(acc) Then
                                s.AddStatementPredicate(String.Concat("[ACCOUNT]=", s.AddParameter(acc)))
                            Else
                                ' A blank account matches only rows whose account is NULL, never
                                ' rows holding an empty string.
                                s.AddStatementPredicate("[ACCOUNT] IS NULL")
                            End If
                            s.AddCompanyPredicate(company)
                        End If
                    Next
                End If

                If Not keepComments Then
                    s.DefaultDatabase = ContextUtilities.Session.ActiveDatabase
                    ' The header's own comment is removed after the detail comments, just before
                    ' the header row itself.
                    ZapCommentSql(s, DataOriginalValueAsInt(doc, PSFCI_Document.FieldIndices.ciCommId))
                End If

                s.DefaultDatabase = ContextUtilities.Session.ActiveDatabase
                s.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                s.AddTable(DocumentTable(isHold))
                s.AddStatementPredicate(String.Concat("[ID]=", s.AddParameter(id)))

                ' The batch is executed here and the helper is reset; events are queued only after
                ' this call returns.
                ExecQuery(s)
                s.Reset()

                ' Events are keyed as "company|type|number", and each line's key adds nominal,
                ' account and tax. Hold documents use the hold event object types.
                Dim docEventString As String = String.Format("{0}|{1}|{2}", company, docType, docNum)

                If Not isHold Then
                    MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingDocument, PSFBO_Misc_Base.MELRETIXEventType.Delete, id, docEventString)
                Else
                    MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingHoldDocument, PSFBO_Misc_Base.MELRETIXEventType.Delete, id, docEventString)
                End If

                Dim detEventString As String

                For Each detItem As IPSFNetDataItem In details
                    detEventString = String.Format("{0}|{1}|{2}|{3}", docEventString, DataOriginalValueAsStr(detItem, PSFCI_DocumentDetail.FieldIndices.ciNominal), DataOriginalValueAsStr(detItem, PSFCI_DocumentDetail.FieldIndices.ciAccount), DataOriginalValueAsStr(detItem, PSFCI_DocumentDetail.FieldIndices.ciTax))
                    If Not isHold Then
                        MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingDetail, PSFBO_Misc_Base.MELRETIXEventType.Delete, DataOriginalValueAsInt(detItem, PSFCI_DocumentDetail.FieldIndices.ciId), detEventString)
                    Else
                        MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingHoldDetail, PSFBO_Misc_Base.MELRETIXEventType.Delete, DataOriginalValueAsInt(detItem, PSFCI_DocumentDetail.FieldIndices.ciId), detEventString)
                    End If
                Next

            End Using

            Delete_PSFDoc_Accounting = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
        Finally
            MELRETIXBusinessObjectBase.EndEventQueue(True)
            Errors.EndUse()
        End Try

    End Function

#End Region

#Region "Specific Orders Stuff"


#End Region

#Region "Specific Sales & Purchase Stuff"

    ''' <summary>
    ''' Adds a sales or purchase document: it reserves a number, gets detail references, inserts the
    ''' header and lines, then cascades line statuses to the header. status carries the result so
    ''' the Finally can report success to the event queue.
    ''' </summary>
    Private Function Add_PSFDoc_Sales(ByVal doc As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult
        Dim status As MELRETIXBusinessObjectBase.StatusUpdateResult = MELRETIXBusinessObjectBase.StatusUpdateResult.OK

        Try
            MELRETIXBusinessObjectBase.BeginEventQueue()
            Errors.BeginUse()

            Dim docType As String = DataValueAsStr(doc, PSFCI_Document.FieldIndices.ciDocType)
            ' A missing number is read as -1, and the check below then rejects any number still
            ' negative after GetDocNum.
            Dim docNum As Integer = DataValueAsInt(doc, PSFCI_Document.FieldIndices.ciDocNum, -1)

            ' Outside test mode, the number is reserved at the same time as it is looked up.
            Dim docNumRes As PSFBO_Documents.DNERR = GetDocNum(docType, docNum, Not Options.TestMode, Options.UseAlternateDocNum)
            If docNumRes <> PSFBO_Documents.DNERR.DNERR_OK OrElse docNum < 0 Then
                status = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                Errors.LogError(1465, docType)
                Select Case docNumRes
                    Case PSFBO_Documents.DNERR.DNERR_OUTOFRANGE
                        Errors.LogError(1466, docType, docNum)
                    Case PSFBO_Documents.DNERR.DNERR_OUTOFSEQ
                        Errors.LogError(1467, docType, docNum)
                    Case PSFBO_Documents.DNERR.DNERR_INUSE
                        Errors.LogError(1468, docType, docNum)
                End Select
                Add_PSFDoc_Sales = status
                Exit Try
            End If

            'if new document, insert a new doc_id
            Dim nomID As Integer
            If Not Options.TestMode Then
                ' One reference is requested per detail line.
                nomID = GetUniqueReference(doc.AssocList(DataTypes.PSFDT_DOCDETAIL).Count)
            Else
                ' Test mode reads the sales-detail id parameter, not the internal id used by the
                ' accounting path.
                nomID = ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTSDETAILID)
            End If

            If nomID < 0 Then
                Errors.LogError(1469, docType, docNum)
                status = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                Exit Try
            End If

            If Not Options.TestMode Then
                If Not InsertMELRETIXDoc(doc, docNum, False) Then
                    status = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                    Exit Try
                End If
            End If

            Dim split As TriState

            ' The commitment type from the parameters selects UseDefault and the inter-database
            ' commitment type selects True; every other type uses False. If both types are equal,
            ' the first test wins.
            If docType = ValueOfStringParameter(PSFBO_Params_Base.MELRETIXStringParams.PK_INT_COMMITMENT_DOCTYPE) Then
                split = TriState.UseDefault
            ElseIf docType = InterDatabaseCommitmentDocumentType Then
                split = TriState.True
            Else
                split = TriState.False
            End If

            If Not Options.TestMode Then
                If Not InsertMELRETIXDetails(doc, nomID, docNum, False, split, Nothing, Integer.MinValue) Then
                    status = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                    Exit Try
                End If
            End If

            ' Grid changes Now Cascade to change header

            If Not Options.TestMode AndAlso Not CascadeStatuses(doc) Then
                status = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                Exit Try
            End If

            ' The number obtained from GetDocNum is written back to the document only on success.
            doc.ISV(PSFCI_Document.FieldIndices.ciDocNum, docNum)

        Finally
            ' Queued events are closed with True only when every step returned OK.
            MELRETIXBusinessObjectBase.EndEventQueue(status = MELRETIXBusinessObjectBase.StatusUpdateResult.OK)
            Errors.EndUse()
        End Try

        ' status is returned after the Finally, so paths that leave early without setting the
        ' function name still return the FatalError held in status.
        Add_PSFDoc_Sales = status

    End Function

    ''' <summary>
    ''' Deletes a sales or purchase document after a concurrency check and an operational-status
    ''' check. It removes commitments, nominal splits, line references, comments, user-field values,
    ''' lines and the header in one batch, and queues document and general events for the header and
    ''' each line.
    ''' </summary>
    Private Function Delete_PSFDoc_SalesPurch(ByVal doc As IPSFNetDataItem) As MELRETIXBusinessObjectBase.StatusUpdateResult

        Try
            Errors.BeginUse()
            MELRETIXBusinessObjectBase.BeginEventQueue()
            ' A document event queue is opened as well, and the Finally closes it before the
            ' general event queue.
            BeginDocumentEventQueue()

            If HasDocumentChangedInDatabase(doc) Then
                Errors.LogError(1489)
                doc.ResetAll()
                Delete_PSFDoc_SalesPurch = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                Exit Try
            End If

            ' Current rather than original field values identify the document here.
            Dim docType As String = DataValueAsStr(doc, PSFCI_Document.FieldIndices.ciDocType)
            Dim docNum As Integer = DataValueAsInt(doc, PSFCI_Document.FieldIndices.ciDocNum)

            ' Documents that have progressed past status 1 are refused with error 1410 before any
            ' statement is built.
            If Not SalesPurchDocDeletionAllowed(doc) Then
                Errors.LogError(1410, docType, docNum)
                Delete_PSFDoc_SalesPurch = MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
                Exit Try
            End If

            Dim details As IPSFNetDataList = doc.AssocList(DataTypes.PSFDT_DOCDETAIL)
            Dim id As Integer = DataValueAsInt(doc, PSFCI_Document.FieldIndices.ciId)

            ' The event key is "company|type|number". The company comes from the item, while the
            ' SQL below filters on the session's active company.
            Dim ourCo As String = String.Format("{0}|{1}|{2}", DataItemCompany(doc), docType, docNum)

            ' Distribution mode reports the header as a sales document; every other mode reports
            ' it as purchasing.
            If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST Then
                MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.SalesDocument, PSFBO_Misc_Base.MELRETIXEventType.Delete, DataValueAsInt(doc, PSFCI_Document.FieldIndices.ciId), ourCo)
            Else
                MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.PurchasingDocument, PSFBO_Misc_Base.MELRETIXEventType.Delete, DataValueAsInt(doc, PSFCI_Document.FieldIndices.ciId), ourCo)
            End If

            Using s As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                ' Commitments and nominal splits are matched by type and number within the active
                ' company, not by header id.
                s.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                s.AddTable("[M_COMMITMENTS]")
                s.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
                s.AddStatementPredicate(String.Format("[DOCTYPE]={0} AND [DOCNUM]={1}", s.AddParameter(docType), s.AddParameter(docNum)))
                s.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                s.AddTable("[DD_NOMINALSPLIT]")
                s.AddCompanyPredicate(ContextUtilities.Session.ActiveCompany)
                s.AddStatementPredicate(String.Format("[DOCTYPE]={0} AND [DOCNUM]={1}", s.AddParameter(docType), s.AddParameter(docNum)))

                ' delete the associated lines from the DD_REF table for each detail (for the forward doc)
                ' can be more than one ref (many to one) but they will all have the same refnofrom

                For d As Integer = 0 To details.Count - 1
                    Dim docDet As IPSFNetDataItem = details.Item(d)
                    ' Both directions of each line's reference links are removed. For example, a
                    ' line with RefNo 10 and a linked item with RefNo 7 loses every row from 10
                    ' and the row from 7 to 10.
                    s.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                    s.AddTable(PSFBO_Documents_Base.DetailRefTable)
                    s.AddStatementPredicate(String.Concat("[REFNOFROM]=", s.AddParameter(DataValueAsInt(docDet, PSFCI_DocumentDetail.FieldIndices.ciRefNo))))
                    Dim docRefs As IPSFNetDataList = docDet.AssocList(DataTypes.PSFDT_DOCDETAIL2)
                    For r As Integer = 0 To docRefs.Count - 1
                        s.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                        s.AddTable(PSFBO_Documents_Base.DetailRefTable)
                        s.AddStatementPredicate(String.Format("[REFNOFROM]={0} AND [REFNOTO]={1}", s.AddParameter(DataValueAsInt(docRefs.Item(r), PSFCI_DocumentDetail.FieldIndices.ciRefNo)), s.AddParameter(DataValueAsInt(docDet, PSFCI_DocumentDetail.FieldIndices.ciRefNo))))
                    Next
                    ' A document event and a general delete event are queued for each line as its
                    ' statements are added; the line event key also carries the line's original
                    ' account.
                    QueueDocumentEvent(doc, docDet, Nothing, -1)
                    If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST Then
                        MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.SalesDetail, PSFBO_Misc_Base.MELRETIXEventType.Delete, DataValueAsInt(docDet, PSFCI_DocumentDetail.FieldIndices.ciId), String.Format("{0}|{1}", ourCo, DataOriginalValueAsStr(docDet, PSFCI_DocumentDetail.FieldIndices.ciAccount)))
                    Else
                        MELRETIXBusinessObjectBase.QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.PurchasingDetail, PSFBO_Misc_Base.MELRETIXEventType.Delete, DataValueAsInt(docDet, PSFCI_DocumentDetail.FieldIndices.ciId), String.Format("{0}|{1}", ourCo, DataOriginalValueAsStr(docDet, PSFCI_DocumentDetail.FieldIndices.ciAccount)))
                    End If
                Next

                ' The line comments are found through a sub-select on the detail table, so this
                ' statement is queued before the line delete.
                ZapCommentSql(s, String.Format("[COMMID] IN (SELECT [COMMID] FROM [{0}]..{1} WITH (NOLOCK) WHERE [DOC_ID]={2})",
                                                ContextUtilities.Session.ActiveDatabase, PSFBO_Documents_Base.DetailTable, s.AddParameter(id)))

                ' Only purchasing mode removes line user-field values, again through a sub-select
                ' queued before the lines go.
                If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then
                    s.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                    s.AddTable(PSFBO_Documents_Base.DetailUserfieldValueTable(False))
                    Dim detIDCol As Integer = s.AddFieldInSubSelect("[DETAIL_ID]", "[D].[ID]", PSFBO_Documents_Base.DetailTable(False), "[D]")
                    s.AddPredicate(detIDCol, String.Empty, String.Concat("[DOC_ID]=", s.AddParameter(id)))
                End If

                s.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                s.AddTable(PSFBO_Documents_Base.DetailTable)
                s.AddStatementPredicate(String.Concat("[DOC_ID]=", s.AddParameter(id)))

                ' The header comment, then the header row, come last in the batch.
                ZapCommentSql(s, DataValueAsInt(doc, PSFCI_Document.FieldIndices.ciCommId))

                s.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                s.AddTable(PSFBO_Documents_Base.DocumentTable)
                s.AddStatementPredicate(String.Concat("[ID]=", s.AddParameter(id)))

                ' The header's document event is queued after all line events and before the batch
                ' runs.
                QueueDocumentEvent(doc, Nothing, Nothing, -1)

                ExecQuery(s)
            End Using

            Delete_PSFDoc_SalesPurch = MELRETIXBusinessObjectBase.StatusUpdateResult.OK
        Finally
            EndDocumentEventQueue(True)
            MELRETIXBusinessObjectBase.EndEventQueue(True)
            Errors.EndUse()
        End Try

    End Function

    ''' <summary>
    ''' A document may be deleted only while its header and every line have an operational status of
    ''' 1 or less. With no lines, the header alone decides.
    ''' </summary>
    Private Shared Function SalesPurchDocDeletionAllowed(ByVal doc As IPSFNetDataItem) As Boolean

        If DataValueAsInt(doc, PSFCI_Document.FieldIndices.ciOpStatus) > 1 Then
            Return False
        End If

        Dim details As IPSFNetDataList = doc.AssocList(DataTypes.PSFDT_DOCDETAIL)

        ' Any single line above status 1 blocks the whole deletion.
        For d As Integer = 0 To details.Count - 1
            Dim docDet As IPSFNetDataItem = details.Item(d)
            If DataValueAsInt(docDet, PSFCI_DocumentDetail.FieldIndices.ciOpStatus) > 1 Then
                Return False
            End If
        Next

        Return True

    End Function


#End Region

#Region "Specific Delivery Note Stuff"

#End Region

#End Region

End Class
