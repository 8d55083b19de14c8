#Const TRACE = True

Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class PSFBO_Documents
    Inherits PSFBO_Documents_Base

    Implements IPSFBO_Authorisation, IPSFBO_Documents


#Region " Status Cascading "

    ''' <summary>
    ''' When a Document has it's status changed then the various statuses session at HEADER and DETAIL levels 
    ''' Document statuses propagate from the Document to the DETAIL level
    ''' Detail statuses propagate up to the Document (depending which is the last row with a status)
    ''' Commitment statuses propagate up to the INVOICE   
    ''' </summary>
    ''' <param name="sourceDocumentDataItem">Changed (or unchanged) the documents status (MP_DOCUMENT.POPSTATUS or SOPSTATUS) is being propagated to the DETAIL data level and cascades from there up to the header</param>
    ''' <remarks></remarks>
    Private Function CascadeStatuses(ByVal sourceDocumentDataItem As IPSFNetDataItem) As Boolean
        ' This code checks for changed statuses and propagates the change to related documents

        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_HR Then
            ' HR mode reports success with no writes and no events.
            Return True
            ' No cascading of statuses for HR.
        End If

        If Not (sourceDocumentDataItem.HasSession) Then
            Throw New MelretixNullSessionStateException(TypeName(sourceDocumentDataItem))
        End If

        ' The method returns before any queue is opened, so nothing is written or queued for these
        ' documents.
        If (CUtils.DataValueAsStr(sourceDocumentDataItem, PSFCI_Document.FieldIndices.ciDocType) = InterDatabaseCommitmentDocumentType) Then
            ' Commitment / inter-db documents do not cascade (POs/SOs/DOCs)
            Return True
        End If

        ' This stays False until the script has run, so any exception hands False to the
        ' queue-closing calls.
        Dim returnValue As Boolean = False

        ' Only an "INV" document sets the invoice flag. That flag is what lets an advance status
        ' be reapplied further down.
        Dim isFromInvoice As Boolean = (CUtils.DataValueAsStr(sourceDocumentDataItem, PSFCI_Document.FieldIndices.ciDocType) = "INV")

        ' Add the changed Document
        Dim documentList As IPSFNetDataList = CreateNewDataList(GetType(PSFCL_Documents), "1=0", String.Empty, False, SecurityAccessFilter.ShowAll)

        Try
            ' The queues are opened inside Try so the Finally always closes them. They are passed
            ' True only when the whole write succeeded.
            BeginEventQueue()
            BeginDocumentEventQueue()

            Dim positiveCommitmentType As String = String.Empty
            Select Case ContextUtilities.Session.AppMode
                Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                    positiveCommitmentType = String.Empty
                Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                    positiveCommitmentType = ValueOfStringParameter(PSFBO_Params_Base.MELRETIXStringParams.PK_INT_COMMITMENT_DOCTYPE)
                Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
                    positiveCommitmentType = ValueOfStringParameter(PSFBO_Params_Base.MELRETIXStringParams.PK_PURCH_COMMITMENT_DOCTYPE)
            End Select
            If String.IsNullOrWhiteSpace(positiveCommitmentType) Then
                ' A blank parameter, and ACC mode, which sets none, is replaced by a marker. A
                ' detail line with a blank DOCTYPE then does not compare equal to it and is not
                ' treated as a commitment line.
                positiveCommitmentType = "@@@@"
            End If
            ' The list was created with the filter 1=0, so it starts empty and the source document
            ' is item 0. CascadeStatusFromDoc treats index 0 as the source. Link lookups address
            ' other documents in this same list by position.
            documentList.Append(sourceDocumentDataItem)

            ' Cascade the statuses without updating the DB.
            CascadeStatusFromDoc(0, documentList, isFromInvoice)

            Trace.WriteLine("Dumping updated statuses back to database", TraceCategory)

            ' Now we intelligently update the DB. 
            ' If the doc only has one detail and the statuses match, then just update the one with a single update.

            ' A multiupdate is needed if a links has changed values for instance, or if there are multiple
            ' detail levels in a document.

            Using sqlScript As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                Dim docItem As IPSFNetDataItem = Nothing
                Dim detailItems As IPSFNetDataList = Nothing
                Dim detailItem As IPSFNetDataItem = Nothing
                Dim updatesMade As Boolean = False
                ' documentList.Count is read after the cascade, so every document the cascade
                ' reached through links is written back, not just the source.
                For docCount As Integer = 0 To documentList.Count - 1
                    ' Each document is being handled one at a time

                    ' Used for efficiency
                    docItem = documentList.Item(docCount)
                    detailItems = docItem.AssocList(DataTypes.PSFDT_DOCDETAIL)

                    Dim docPeriod As String = CUtils.DataValueAsStr(docItem, PSFCI_Document.FieldIndices.ciDocPeriod)
                    Dim docYear As String = CUtils.DataValueAsStr(docItem, PSFCI_Document.FieldIndices.ciDocYear)
                    Dim docDate As Date = CUtils.DataValueAsDate(docItem, PSFCI_Document.FieldIndices.ciDocDate)
                    Dim commitmentCurrency As String = GetCommitmentCurrency(docItem)

                    Dim docHeaderStatusChanged As Boolean = (docItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciOpStatus))

                    If String.IsNullOrWhiteSpace(docPeriod) OrElse String.IsNullOrWhiteSpace(docYear) Then
                        ' Used to get the transaction period/year to commit to G/L
                        TheLatestPeriod(docDate, docPeriod, docYear, False)
                    End If

                    Dim detailStatusesChanged As Boolean = False
                    For detailCount As Integer = 0 To detailItems.Count - 1
                        detailItem = detailItems.Item(detailCount)
                        ' If the detail status that cascades has changed, then update
                        ' (Should not happen if CanChangeStatus() is working

                        ' This session ensures the detail status is updated to reflect the header status...

                        If detailItem.IsNewValue(PSFCI_DocumentDetail.FieldIndices.ciOpStatus) = False AndAlso _
                          (docHeaderStatusChanged OrElse detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciOpStatus)) Then

                            ' The changed document status is cascaded to the detail
                            sqlScript.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                            sqlScript.AddTable(PSFBO_Documents_Base.DetailTable)
                            sqlScript.AddStatementPredicate("[ID]=" & sqlScript.AddParameter(CUtils.DataValueAsInt(detailItem, PSFCI_DocumentDetail.FieldIndices.ciId)))

                            If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then
                                ' The status inequality in the WHERE clause means no row that
                                ' already holds the status is touched, so its UPCOUNT and USERID
                                ' stay as they are. PURCH writes the POPSTATUS column and every
                                ' other mode writes SOPSTATUS, while the value always comes from
                                ' the item's POPSTATUS field.
                                sqlScript.AddStatementPredicate("[POPSTATUS]<>" & sqlScript.AddParameter(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciOpStatus)))
                                sqlScript.AddValue("[POPSTATUS]", sqlScript.AddParameter(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciOpStatus)))
                            Else
                                sqlScript.AddStatementPredicate("[SOPSTATUS]<>" & sqlScript.AddParameter(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciOpStatus)))
                                sqlScript.AddValue("[SOPSTATUS]", sqlScript.AddParameter(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciOpStatus)))
                            End If

                            ' UPCOUNT is raised from the stored row value inside the statement,
                            ' not from the in-memory item.
                            sqlScript.AddValue("[UPCOUNT]", "[UPCOUNT]+1")
                            ' With PreserveInputDate set, the stored USERID is kept.
                            If Not Options.PreserveInputDate Then
                                sqlScript.AddValue("[USERID]", sqlScript.AddParameter(ContextUtilities.Session.LoggedUserId))
                            End If

                            updatesMade = True

                            QueueDocumentEvent(docItem, detailItem, "Status", PSFCI_DocumentDetail.FieldIndices.ciOpStatus)

                            Select Case ContextUtilities.Session.AppMode
                                Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                                    ' Only the first changed line of a document queues the
                                    ' document-level change event. detailStatusesChanged also
                                    ' stops the header branch below from queueing it a second
                                    ' time.
                                    If detailStatusesChanged = False Then
                                        QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingDocument, PSFBO_Misc_Base.MELRETIXEventType.Change, CUtils.DataValueAsInt(docItem, PSFCI_Document.FieldIndices.ciId), String.Empty)
                                    End If
                                    QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingDetail, PSFBO_Misc_Base.MELRETIXEventType.Change, CUtils.DataValueAsInt(detailItem, PSFCI_DocumentDetail.FieldIndices.ciId), String.Empty)

                                Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                                    If detailStatusesChanged = False Then
                                        QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.SalesDocument, PSFBO_Misc_Base.MELRETIXEventType.Change, CUtils.DataValueAsInt(docItem, PSFCI_Document.FieldIndices.ciId), String.Empty)
                                    End If
                                    QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.SalesDetail, PSFBO_Misc_Base.MELRETIXEventType.Change, CUtils.DataValueAsInt(detailItem, PSFCI_DocumentDetail.FieldIndices.ciId), String.Empty)

                                Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
                                    If detailStatusesChanged = False Then
                                        QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.PurchasingDocument, PSFBO_Misc_Base.MELRETIXEventType.Change, CUtils.DataValueAsInt(docItem, PSFCI_Document.FieldIndices.ciId), String.Empty)
                                    End If
                                    QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.PurchasingDetail, PSFBO_Misc_Base.MELRETIXEventType.Change, CUtils.DataValueAsInt(detailItem, PSFCI_DocumentDetail.FieldIndices.ciId), String.Empty)
                            End Select

                            detailStatusesChanged = True
                        End If

                        ' We are committing the source doc (INV/TRAN/PVR etc) - need to check if the previous commitable status remains valid for the target doc (Unless a commitment type doc).

                        Dim sourceDocCommits As Boolean = False
                        ' A line of the configured commitment type commits only if its status
                        ' allows it. An inter-database commitment line always commits.
                        If positiveCommitmentType = CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciDocType) Then
                            sourceDocCommits = CanCommit(CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciOpStatus))   ' doc status if required.

                        ElseIf InterDatabaseCommitmentDocumentType = CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciDocType) Then
                            sourceDocCommits = True
                        End If

                        Dim sourceCommitPreviously As Boolean = False
                        Dim statusHasBeenAssigned As Boolean = False
                        If (detailItem.IsNewValue(PSFCI_DocumentDetail.FieldIndices.ciOpStatus)) Then
                            ' If the status has been assigned, then don't try and interpret the original.
                            statusHasBeenAssigned = True
                        ElseIf positiveCommitmentType = CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciDocType) Then
                            ' The original stored status shows whether the line committed before
                            ' this change.
                            sourceCommitPreviously = CanCommit(CUtils.VarAsStr(detailItem.OriginalValue(PSFCI_DocumentDetail.FieldIndices.ciOpStatus)))  ' doc status if required.

                        ElseIf InterDatabaseCommitmentDocumentType = CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciDocType) Then
                            sourceCommitPreviously = True
                        End If

                        ' Fix ticket 4428  If source item previously commited and now does not or if documet no longer commits, then delete all commitments.
                        '                  If source item not previously commited   and now does    or if documet now commits, then delete current commitments and re-commit everything.

                        If statusHasBeenAssigned Then
                            ' A newly assigned status leaves the commitments as they are.
                        ElseIf (sourceCommitPreviously <> sourceDocCommits) OrElse sourceDocCommits Then

                            ' Instead of updating existing records we are just going to delete them all and create new ones.
                            Dim nomSplits As IPSFNetDataList = detailItem.AssocList(DataTypes.PSFDT_NOMSPLIT)
                            For nomSplitCount = 0 To nomSplits.Count - 1
                                Dim nomSplitItem As IPSFNetDataItem = nomSplits.Item(nomSplitCount)
                                ' A split without a DATABASEID counts as the active database.
                                ' Splits held for another positive database id are neither deleted
                                ' nor recreated here.
                                Dim commitDbId As Integer = CUtils.DataValueAsInt(nomSplitItem, PSFCI_NominalSplit.FieldIndices.ciDbId, ContextUtilities.Session.ActiveDatabaseId)
                                If commitDbId < 0 OrElse commitDbId = ContextUtilities.Session.ActiveDatabaseId Then
                                    ' Existing commitments are always deleted first, so recreating
                                    ' them cannot leave a duplicate. When the line no longer
                                    ' commits, only the delete is added.
                                    AddSqlToDeleteNomSplitCommitment(sqlScript, nomSplitItem)
                                    updatesMade = True

                                    If sourceDocCommits Then
                                        ' Commit the link in the other database
                                        AddCommitmentSQL(sqlScript, detailItem, nomSplitItem, docDate, commitmentCurrency)
                                        updatesMade = True
                                    End If
                                End If
                            Next

                        End If

                    Next

                    ' We should not pass detail statuses back up to the header - the cascade session has done this.

                    If (docItem.IsNewValue(PSFCI_Document.FieldIndices.ciOpStatus) = False AndAlso docItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciOpStatus)) Then
                        updatesMade = True

                        sqlScript.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                        sqlScript.AddTable(PSFBO_Documents_Base.DocumentTable)
                        sqlScript.AddStatementPredicate("[ID]=" & sqlScript.AddParameter(CUtils.DataValueAsInt(docItem, PSFCI_Document.FieldIndices.ciId)))
                        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then
                            sqlScript.AddStatementPredicate("[POPSTATUS]<>" & sqlScript.AddParameter(CUtils.DataValueAsStr(docItem, PSFCI_Document.FieldIndices.ciOpStatus)))
                            sqlScript.AddValue("[POPSTATUS]", sqlScript.AddParameter(CUtils.DataValueAsStr(docItem, PSFCI_Document.FieldIndices.ciOpStatus)))
                        Else
                            sqlScript.AddStatementPredicate("[SOPSTATUS]<>" & sqlScript.AddParameter(CUtils.DataValueAsStr(docItem, PSFCI_Document.FieldIndices.ciOpStatus)))
                            sqlScript.AddValue("[SOPSTATUS]", sqlScript.AddParameter(CUtils.DataValueAsStr(docItem, PSFCI_Document.FieldIndices.ciOpStatus)))
                        End If

                        If Not Options.PreserveInputDate Then
                            sqlScript.AddValue("[USERID]", sqlScript.AddParameter(ContextUtilities.Session.LoggedUserId))
                        End If
                        sqlScript.AddValue("[UPCOUNT]", "[UPCOUNT]+1")

                        ' Statuses have changed...
                        QueueDocumentEvent(docItem, Nothing, "Status", PSFCI_Document.FieldIndices.ciOpStatus)

                        Select Case ContextUtilities.Session.AppMode
                            Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                                ' The document-level event is skipped when the detail loop has
                                ' already queued it for this document.
                                If detailStatusesChanged = False Then
                                    QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingDocument, PSFBO_Misc_Base.MELRETIXEventType.Change, CUtils.DataValueAsInt(docItem, PSFCI_Document.FieldIndices.ciId), String.Empty)
                                End If
                            Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                                If detailStatusesChanged = False Then
                                    QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.SalesDocument, PSFBO_Misc_Base.MELRETIXEventType.Change, CUtils.DataValueAsInt(docItem, PSFCI_Document.FieldIndices.ciId), String.Empty)
                                End If
                            Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
                                If detailStatusesChanged = False Then
                                    QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.PurchasingDocument, PSFBO_Misc_Base.MELRETIXEventType.Change, CUtils.DataValueAsInt(docItem, PSFCI_Document.FieldIndices.ciId), String.Empty)
                                End If
                        End Select
                    End If

                Next

                ' FreeObject these objects
                FreeObject(detailItem, False)
                FreeObject(detailItems, False)

                FreeObject(documentList, False)
                FreeObject(docItem, False)

                ' All statements are collected in one script and run once, after every document
                ' has been worked out. Nothing is written while the cascade is still in progress,
                ' and nothing runs when no statement was added.
                If updatesMade Then
                    Trace.WriteLine("Statuses have been propagated", TraceCategory)
                    ExecQuery(sqlScript)
                End If
            End Using

            ' This is reached only after the script ran without an exception.
            sourceDocumentDataItem.State = DataStates.PSFDS_OK
            returnValue = True

        Finally
            EndDocumentEventQueue(returnValue)
            EndEventQueue(returnValue)
        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' This session cascades a users document status from the document level to the detail level, this is because the detail is the only part of the document that can drive things
    ''' like inventory.
    ''' The detail is then obligated to get the previous detail with status and take it's status.
    ''' </summary>
    ''' <param name="docIndex">Number of the document to be updated</param>
    ''' <param name="docs">List of Documents to be searched</param>
    ''' <param name="triggeredByInvoice">Is the status change triggered by an Invoice or not (could be transfer between databases)</param>
    ''' <remarks></remarks>
    Private Sub CascadeStatusFromDoc(ByVal docIndex As Integer, ByVal docs As IPSFNetDataList, ByVal triggeredByInvoice As Boolean)
        Dim hasChanged As Boolean = False

        Dim docItem As IPSFNetDataItem = docs.Item(docIndex)
        Dim headerChanged As Boolean = docItem.ValueHasChanged(PSFCI_Document.FieldIndices.ciOpStatus)

        If CUtils.DataValueAsStr(docItem, PSFCI_Document.FieldIndices.ciDocType) <> InterDatabaseCommitmentDocumentType Then
            ' Commitment / inter-db documents do not cascade (POs/SOs/DOCs)

            Dim previousDetailStatus As String = CUtils.DataValueAsStr(docItem, PSFCI_Document.FieldIndices.ciOpStatus)

            If DoesStatusSetDetails(CUtils.DataValueAsStr(docItem, PSFCI_Document.FieldIndices.ciOpStatus)) Then
                ' Only cascade the changes if the main Document status cascades to the Document Detail level.

                Dim documentDetail As IPSFNetDataList = docItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
                For detailCount As Integer = 0 To documentDetail.Count - 1
                    Dim detailItem As IPSFNetDataItem = documentDetail.Item(detailCount)
                    ' For the source document at index 0 every line is visited. For documents
                    ' reached through links, only lines whose status differs from the header are
                    ' visited. The header status is written onto a line only when the header
                    ' itself changed.
                    If (docIndex = 0) OrElse (CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciOpStatus) <> previousDetailStatus) Then
                        If headerChanged AndAlso CUtils.DataValueAsStr(detailItem, PSFCI_DocumentDetail.FieldIndices.ciOpStatus) <> previousDetailStatus Then
                            detailItem.SetValue(PSFCI_DocumentDetail.FieldIndices.ciOpStatus, previousDetailStatus)
                            hasChanged = True
                        End If

                        If CascadeLinkStatusFromDetail(detailItem, docs, 1, triggeredByInvoice) Then
                            hasChanged = True
                        End If
                    End If
                Next

            Else
                ' Need to cascade from the detail upwards

                Dim documentDetail As IPSFNetDataList = docItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
                For detailCount As Integer = 0 To documentDetail.Count - 1
                    Dim detailItem As IPSFNetDataItem = documentDetail.Item(detailCount)
                    ' When the header status does not set the details, only lines whose own status
                    ' changed spread to their links.
                    If detailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciOpStatus) Then
                        ' Only cascade the link status changes of the detail if the LINE status has changed.
                        If CascadeLinkStatusFromDetail(detailItem, docs, 1, triggeredByInvoice) Then
                            hasChanged = True
                        End If
                    End If
                Next
            End If
        End If

        ' The pass from lines up to the header runs only when pushing down changed nothing.
        ' CascadeStatusFromDetails calls back into this method only when it changes the header, so
        ' the two alternate until a pass makes no change.
        If hasChanged = False Then
            ' Check if we should cascade due to Detail changes.
            CascadeStatusFromDetails(docIndex, docs, triggeredByInvoice)
        End If
    End Sub


    ''' <summary>
    ''' Return TRUE if the status has been changed as a result of the input changes 
    ''' 
    ''' This will only alter a Document links in one direction and will call the PSFBO_Documents.CascadeStatueFromDoc() or the detail when required.
    ''' </summary>
    ''' <param name="detailLineItem">The detail line to be examined for changes</param>
    ''' <param name="documentList">The list of document item and note document detail items i.e. the sparse list that is the same structure as the Documents, Detail etc.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CascadeLinkStatusFromDetail(ByVal detailLineItem As IPSFNetDataItem, ByVal documentList As IPSFNetDataList, ByVal depth As Integer, ByVal triggeredByInvoice As Boolean) As Boolean
        ' NB: If no changes no need to call this function.

        If depth > 5 Then
            ' We should never reach depth 5. Ever.
            ' 5 is currently a safety check. If the recursion gets beyond five, a pathological recursion has occurred.
            Trace.WriteLine("*** Workflow is recursing! (forward and backward detail links?)", TraceCategory)
            ' Depth starts at 1 and rises by one per linked line, so at most five nested levels
            ' are followed. Beyond that, error 1415 is logged and this level reports no change.
            Errors.LogError(1415)
            Return False
        End If

        If detailLineItem Is Nothing Then
            Trace.WriteLine("__CascadeLinkStatusFromDetail has no detail data!", TraceCategory)
            Return False
        End If

        If detailLineItem.State = DataStates.PSFDS_NEW AndAlso detailLineItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciOpStatus) = False Then
            ' A new item with the default status in visually "unchanged"
            Return False
        End If

        ' The linked attribute of the line's status picks the direction: "F" means forward links,
        ' "B" backward links and "A" both. A blank value or "N", or a status not found, stops here.
        Dim linkStatus As String = GetCachedDocStatus(CUtils.DataValueAsStr(detailLineItem, PSFCI_DocumentDetail.FieldIndices.ciOpStatus), Nothing)?.GetAttribute(AttributeSetLinked)
        If String.IsNullOrWhiteSpace(linkStatus) OrElse linkStatus = "N" Then
            ' The current detail line status does not affect the linked document.
            ' A changed in the detail status does not affect any Documents connected to this detail.
            Return False
        End If

        Dim returnValue As Boolean = False
        Dim parentStatus As String = CUtils.DataValueAsStr(detailLineItem, PSFCI_DocumentDetail.FieldIndices.ciOpStatus)

        If linkStatus = "F" OrElse linkStatus = "A" Then
            ' If the current document status, MP_DOCUMENT.POPSTATUS is one that causes a forward propagation, then look for changes to Forward links.

            Dim linkedForward As IPSFNetDataList = detailLineItem.AssocList(DataTypes.PSFDT_DOCDETAIL)

            ' Loop through all the linked forward records (i.e. the forward flowing links)
            For linkCount As Integer = 0 To linkedForward.Count - 1
                Dim linkedForwardDetailIndex As Integer = -1
                Dim linkedDetailItem As IPSFNetDataItem = PSFBO_Documents_Base.LocateDetailInDocumentList(linkedForward.Item(linkCount), documentList, linkedForwardDetailIndex)       ' This also locates detail + doc hdr

                ' A linked line just added to the list by LocateDetailInDocumentList is left
                ' unchanged and does not carry the cascade further.
                If linkedDetailItem.State = DataStates.PSFDS_NEW Then
                    ' If the item is added to the list by this function supress the event
                Else
                    ' Forward lines take the parent status with no value test. The cascade goes on
                    ' from them with triggeredByInvoice set to False.
                    linkedDetailItem.SetValue(PSFCI_DocumentDetail.FieldIndices.ciOpStatus, parentStatus)
                    returnValue = True

                    ' A link has changed so changes the owner document (L or H) status for the owner document linked details.
                    CascadeStatusFromDetails(linkedForwardDetailIndex, documentList, False)

                    ' If status of a linked document detail has changed then there may be a further detail linked ahead of this...
                    CascadeLinkStatusFromDetail(linkedDetailItem, documentList, depth + 1, False)
                End If
            Next
        End If

        If linkStatus = "B" OrElse linkStatus = "A" Then
            ' If the docuemnt status sets these statuses then we need to loop through all the BACKWARD (MP_DOCLINK.FWDDOCDTLID) links. 
            ' There should only be one BACKWARD Purchase Order Detail - but there can be many Receipt and Invoice Detail lines.

            Dim linkedBack As IPSFNetDataList = detailLineItem.AssocList(DataTypes.PSFDT_DOCDETAIL2)
            Dim linkedBackCount As Integer = linkedBack.Count
            Dim value As Decimal, isForXDB As Boolean
            Dim remainingValueOfThisLine As Decimal = PSFBO_Documents_Base.DiminishingSettingForLine(detailLineItem, isForXDB)
            For linkCount As Integer = 0 To linkedBackCount - 1

                Dim linkedBackDetailPositionInList As Integer
                ' The position returned indexes the linked line's document in the list, which the
                ' header pass below uses.
                Dim linkedBackDetailItem As IPSFNetDataItem = PSFBO_Documents_Base.LocateDetailInDocumentList(linkedBack.Item(linkCount), documentList, linkedBackDetailPositionInList)

                ' If the detail line status advances, then 
                ' This item is advancing, and these items need to be closed off...

                value = PSFBO_Documents_Base.LinkedForwardValueOfLine(isForXDB, linkedBackDetailItem, detailLineItem, documentList, parentStatus)
                Dim amountToAllocate As Decimal = PSFBO_Documents_Base.ValueOfDistributionLine(isForXDB, linkedBackDetailItem)      ' i.e. from the first time the detail line was split...

                ' A backward line takes this line's status only when the value already carried
                ' forward from it plus what is left of this line covers its full amount. Example:
                ' amountToAllocate 100, value 60 and remaining 50 give 110, so the line takes the
                ' status; with remaining 30 the sum is 90 and the line keeps its own.
                If value + remainingValueOfThisLine >= amountToAllocate Then

                    linkedBackDetailItem.SetValue(PSFCI_DocumentDetail.FieldIndices.ciOpStatus, parentStatus)

                    ' A link has changed so changes the owner document (L or H) status for the linked details.
                    CascadeStatusFromDetails(linkedBackDetailPositionInList, documentList, triggeredByInvoice)
                    CascadeLinkStatusFromDetail(linkedBackDetailItem, documentList, depth + 1, triggeredByInvoice)

                    returnValue = True
                ElseIf linkedBackDetailItem.ValueHasChanged(PSFCI_DocumentDetail.FieldIndices.ciOpStatus) Then
                    ' We are lowering or moving the status of the previous document.

                    ' Change the current detail of the linked document to a status previous to our own if applicable.

                    ' Get the current status, the document type and the sob as I'll need them to find the next doctype, then find the lowest status for that doc.
                    Dim currentStatus As String = CUtils.DataValueAsStr(linkedBackDetailItem, PSFCI_DocumentDetail.FieldIndices.ciOpStatus)
                    Dim currentDocType As String = CUtils.DataValueAsStr(linkedBackDetailItem, PSFCI_DocumentDetail.FieldIndices.ciDocType)
                    Dim currentSob As String = CUtils.DataValueAsStr(linkedBackDetailItem, PSFCI_DocumentDetail.FieldIndices.ciUserId)

                    Dim nextDocType As String = GetNextDocType(currentDocType)

                    ' Without a type, a SOB or a next document type there is no advance status to
                    ' look for, and the backward line keeps its changed status.
                    If String.IsNullOrWhiteSpace(currentDocType) OrElse String.IsNullOrWhiteSpace(currentSob) OrElse String.IsNullOrWhiteSpace(nextDocType) Then
                        ' If we don't have a type or sob, or if the doctype does not have a next document, then do nothing.
                    Else
                        ' The SOB value is passed as the userId argument.
                        Dim advanceStatus As String = GetAdvanceStatus(nextDocType, currentDocType, currentSob)

                        If Not String.IsNullOrWhiteSpace(advanceStatus) Then
                            ' If we have an Advancing status (i.e. our next Doc has an ADVANCE status, and our current doctype has a user
                            ' with access to that ADVANCE Status and the doctype), then set the current doctype status to that STATUS.
                            If currentStatus <> advanceStatus OrElse triggeredByInvoice Then
                                linkedBackDetailItem.SetValue(PSFCI_DocumentDetail.FieldIndices.ciOpStatus, advanceStatus)

                                ' A link has changed so changes the owner document (L or H) status for the linked details.
                                CascadeStatusFromDetails(linkedBackDetailPositionInList, documentList, triggeredByInvoice)
                                CascadeLinkStatusFromDetail(linkedBackDetailItem, documentList, depth + 1, triggeredByInvoice)

                                returnValue = True
                            End If
                        End If
                    End If
                End If

                ' Reduce the value of the current line by the shortfall it covered
                If value < amountToAllocate Then
                    remainingValueOfThisLine -= amountToAllocate - value
                End If
                ' A negative remainder would lower the sum tested for the next backward lines, so
                ' it is held at 0. Those lines must then be covered by their own forward value
                ' alone.
                If remainingValueOfThisLine < 0 Then
                    remainingValueOfThisLine = 0
                End If
            Next
        End If

        Return returnValue

    End Function


    ''' <summary>
    ''' This function cascades a user selected document detail status to its parent, that is to the document master (header) level
    ''' </summary>
    ''' <param name="docIndex">Number of document to be cascaded</param>
    ''' <param name="docs">List of blank Documents</param>
    ''' <param name="triggeredByInvoice">Status change is trigger by a change in an Invoice status</param>
    ''' <remarks></remarks>
    Private Sub CascadeStatusFromDetails(ByVal docIndex As Integer, ByVal docs As IPSFNetDataList, ByVal triggeredByInvoice As Boolean)
        Dim hasChanged As Boolean = False

        Dim docItem As IPSFNetDataItem = docs.Item(docIndex)
        If CUtils.DataValueAsStr(docItem, PSFCI_Document.FieldIndices.ciDocType) <> InterDatabaseCommitmentDocumentType Then
            ' Commitment / inter-db documents do not cascade (POs/SOs/DOCs)

            Dim previousDocStatus As String = CUtils.DataValueAsStr(docItem, PSFCI_Document.FieldIndices.ciOpStatus)
            Dim startingDocStatus As String = previousDocStatus

            Dim detailItems As IPSFNetDataList = docItem.AssocList(DataTypes.PSFDT_DOCDETAIL)

            For detailCount As Integer = 0 To detailItems.Count - 1
                ' Get the status session for the detail.
                Dim detailStatus As String = CUtils.DataValueAsStr(detailItems.Item(detailCount), PSFCI_DocumentDetail.FieldIndices.ciOpStatus)
                If detailStatus <> previousDocStatus Then
                    ' Will only stop at "A" or "N" status lines.
                    Dim detailStatusSet As XmlElement = GetCachedDocStatus(detailStatus, Nothing)

                    Dim detailStatusDocument As String
                    If detailStatusSet Is Nothing Then
                        detailStatusDocument = "N"
                    Else
                        detailStatusDocument = detailStatusSet.GetAttribute(AttributeSetDocument)
                    End If

                    ' A line status with no document setting ("N", or not found in the cache) is
                    ' copied to the header at once. Later lines are compared against the new
                    ' header status, so the last differing line of this kind wins.
                    If detailStatusDocument = "N" Then
                        ' If the detail line is not recorded for status then just take it's status.
                        docItem.SetValue(PSFCI_Document.FieldIndices.ciOpStatus, detailStatus)
                        previousDocStatus = detailStatus  ' Reset because it is now changed...
                        hasChanged = True

                    ElseIf detailStatusDocument = "A" Then
                        ' If "A", then it cascades up. ONLY  cascades up the detail lines if all detail lines are the same status.
                        ' If this is not all the statuses for the detail then do nothing.

                        Dim allMatch As Boolean = True
                        ' An "A" line status reaches the header only when every line holds it, and
                        ' then no further lines are examined. Lines with any other attribute value
                        ' leave the header as it is.
                        For inner = 0 To detailItems.Count - 1
                            If CUtils.DataValueAsStr(detailItems.Item(inner), PSFCI_DocumentDetail.FieldIndices.ciOpStatus) <> detailStatus Then
                                allMatch = False
                                Exit For
                            End If
                        Next

                        If allMatch Then
                            ' All detail items have this status.
                            docItem.SetValue(PSFCI_Document.FieldIndices.ciOpStatus, detailStatus)
                            hasChanged = True
                            Exit For
                        End If

                    End If
                End If
            Next

            ' The new header status is pushed back down through CascadeStatusFromDoc, which can
            ' start further link cascades. Lines that only set the header back to the status it
            ' had (two lines of different "N" statuses) end the cascade.
            If hasChanged AndAlso CUtils.DataValueAsStr(docItem, PSFCI_Document.FieldIndices.ciOpStatus) <> startingDocStatus Then
                ' Carry out the next proportion of the cascade (deep recursion requirement here)
                ' Will cascade header to detail as well.
                CascadeStatusFromDoc(docIndex, docs, triggeredByInvoice)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Given the current document type determine the next doctype.
    ''' 
    ''' With the introduction of GRNI/GRVI the next doc type is no longer independent of the SOB. should deal with this...
    ''' </summary>
    ''' <param name="currentDocType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetNextDocType(ByVal currentDocType As String) As String
        ' HR has no next document type, so no advance status is ever looked for.
        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_HR Then
            Return String.Empty
        End If

        ' Return documents lead to the same next type as their order: PRTN to GRN, SRTN to SHIP,
        ' IRTN to ISSU. An unknown type returns empty, which means there is no next document.
        Select Case currentDocType
            Case "REQ" : Return "PORD"
            Case "PORD" : Return "GRN"
            Case "GRN" : Return "INV"
            Case "PRTN" : Return "GRN"


            Case "QUOT" : Return "SORD"
            Case "SORD" : Return "SHIP"
            Case "SHIP" : Return "SINV"
            Case "SRTN" : Return "SHIP"

            Case "IREQ" : Return "ISSU"
            Case "ISSU" : Return "ICHG"
            Case "IRTN" : Return "ISSU"

            Case Else
                Return String.Empty
        End Select
    End Function

    Private Shared Function GetAdvanceStatus(ByVal nextDocType As String, ByVal currentDocType As String, ByVal userId As String) As String
        If String.IsNullOrWhiteSpace(nextDocType) OrElse String.IsNullOrWhiteSpace(currentDocType) Then
            Return String.Empty
        End If

        Dim userGroup As String
        ' A different user's group is looked up on the server. A blank id or the session's own id
        ' uses the session group without a lookup.
        If Not String.IsNullOrWhiteSpace(userId) AndAlso userId <> ContextUtilities.Session.UserId Then
            userGroup = MELRETIXNetSystem.GetUsersGroup(ContextUtilities.Session.ServerName, userId)
        Else
            userGroup = ContextUtilities.Session.UserGroup
        End If

        If Not String.IsNullOrWhiteSpace(userGroup) Then
            ' Currently looks at all statuses so in theory the first match could be for a Bulk adjustment
            ' it should look at those status which advance purchasing of the current docuemtn type.

            ' Get the status codes for that doc type
            Using sqlScript As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sqlScript.AddStatement()
                sqlScript.NoTableLocks = True
                sqlScript.AddTable("[MP_DOCSTATUS]", "[DS]")
                sqlScript.AddField("[DS].[POPSTATUS]")
                ' DS.[Advance] = say, "GRN"
                sqlScript.AddStatementPredicate("[DS].[ADVANCE]=" & sqlScript.AddParameter(nextDocType))
                sqlScript.AddJoin(MelretixSqlHelper.JoinType.Inner, "[DP_DOCUSERSTATUS]", "[DUS]")
                sqlScript.AddJoinPredicate(String.Format("[DS].[POPSTATUS]=[DUS].[POPSTATUS] AND [DUS].[SQSUSERGROUP]={0} AND [DUS].[DOCTYPE]={1}", _
                                                         sqlScript.AddParameter(userGroup), _
                                                         sqlScript.AddParameter(currentDocType)))

                Return QueryDataItemString(sqlScript)
            End Using
        End If

        Return String.Empty
    End Function


    ''' <summary>
    ''' Returns the currency for commitment purposes:
    '''    Returns the Ledger Account Currency against the Location 2 record associated with the document. Else Nothing (note: not a blank string)
    '''    If commitments are not being processed for possibly multiple currencies then Nothing is also returned.
    '''    if the module does not handle commitments.
    ''' </summary>
    ''' <param name="documentDataItem"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetCommitmentCurrency(ByVal documentDataItem As IPSFNetDataItem) As String
        If documentDataItem Is Nothing Then Throw New MelretixInvalidArgumentException("documentDataItem is null")

        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_HR OrElse _
                Not ContextUtilities.Session.CurrencyCommitment Then Return Nothing

        Dim location2 As IPSFNetDataItem = documentDataItem.AssocItem(DataTypes.PSFDT_LOCATION2)
        ' A location or account that is not in the OK state gives Nothing, the same as a missing
        ' one.
        If location2 Is Nothing OrElse location2.State <> DataStates.PSFDS_OK Then Return Nothing
        Dim account As IPSFNetDataItem = location2.AssocItem(DataTypes.PSFDT_ACCOUNT)
        If account Is Nothing OrElse account.State <> DataStates.PSFDS_OK Then Return Nothing
        ' The result is also Nothing when the account holds no currency value.
        Return CUtils.DataValueAsStr(account, PSFCI_Account.FieldIndices.ciCurrency, Nothing)
    End Function


#End Region



End Class
