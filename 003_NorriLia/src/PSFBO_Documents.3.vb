' Saves purchasing and intercompany documents, recurring-document definitions, document types and
' document-type ranges, each through a private function that returns a StatusUpdateResult. Every
' function brackets its work with Errors.BeginUse and a Finally that calls Errors.EndUse. The two
' document functions also open an event queue and close it with a flag that says whether to keep
' what was queued. Those two functions allocate a document number and detail IDs, write header and
' detail rows, then cascade statuses, and they skip every write when Options.TestMode is set. The
' recurring and document-type functions build SQL with MelretixSqlHelper, queue one or more
' statements on a single helper and run them with one ExecQuery; their updates write only the
' fields the data item reports as changed, read from fixed field positions (0 for the key, 25 for
' the comment ID).
#Region "Imports"
Imports PSFNetInterfaces
Imports PSFNetInterfaces.DataTypes
Imports PSFNetInterfaces.DataUtils
Imports NorriLia.MELRETIXBusinessObjectBase
Imports MELRETIXNetSystem
#End Region

Partial Public Class PSFBO_Documents
    Inherits PSFBO_Documents_Base
    Implements IPSFBO_Authorisation, IPSFBO_Documents


#Region "Add_PSFDoc"
    ''' <summary>
    ''' Add a purchasing or intercompany document. Note that the data in the document data item is assumed
    ''' to be correct since that has already been checked by the input form. Only the net value and details 
    ''' need to be included.
    ''' </summary>
    ''' <param name="documentDataItem"></param>
    Private Function Add_PSFDoc_Purchasing(ByVal documentDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' This check sits before the Try, so a missing session throws before the event queue or
        ' the error scope is opened, and the Finally never runs.
        If Not documentDataItem.HasSession Then
            Throw New MelretixNullSessionStateException(TypeName(documentDataItem))
        End If


        ' The result is set to OK up front, and every failure path below sets FatalError before it
        ' exits. The Finally passes "result = OK" to EndEventQueue, so queued events are kept only
        ' when the whole add succeeded.
        Add_PSFDoc_Purchasing = StatusUpdateResult.OK

        Try
            BeginEventQueue()
            Errors.BeginUse()

            Dim pstrDocument As String

            ' Field 2 holds the document type code, which chooses the numbering and later the
            ' intercompany flag for the detail lines.
            pstrDocument = CUtils.DataValueAsStr(documentDataItem, 2)

            Dim lintNewDocNum As Integer
            ' Field 1 is the requested document number, with -1 as the fallback argument, so an
            ' item with no number starts out negative.
            lintNewDocNum = CUtils.DataValueAsInt(documentDataItem, 1, -1)

            Dim lDNerr As DNERR
            ' The third argument is true only outside test mode. What is tested afterwards is
            ' whatever lintNewDocNum holds once this call returns.
            lDNerr = GetDocNum(pstrDocument, lintNewDocNum, Not Options.TestMode, Options.UseAlternateDocNum)

            ' A negative number is treated as a failure even when GetDocNum reports DNERR_OK.
            If Not lDNerr = DNERR.DNERR_OK OrElse lintNewDocNum < 0 Then
                Add_PSFDoc_Purchasing = StatusUpdateResult.FatalError

                ' 1465 is logged for every failure. The Select adds a more specific message for
                ' the three known codes, and any other code gets only this general message.
                Errors.LogError(1465, pstrDocument)
                ' Log errors which are expected, so we know there is an error but don't know what it is. These errors were
                ' logged in the 'GetDocNum' routine, above.
                Select Case lDNerr
                    Case DNERR.DNERR_OUTOFRANGE
                        Errors.LogError(1466, pstrDocument, lintNewDocNum)
                    Case DNERR.DNERR_OUTOFSEQ
                        Errors.LogError(1467, pstrDocument, lintNewDocNum)
                    Case DNERR.DNERR_INUSE
                        Errors.LogError(1468, pstrDocument, lintNewDocNum)
                End Select

                ' Nothing has been written yet at this point, so leaving needs no cleanup beyond
                ' the Finally, which ends the queue with False.
                Exit Function
            End If

            Dim lNextPDetailId As Integer

            ' Outside test mode, references are reserved for the full count of detail lines, since
            ' every line on a new document is new. The returned value becomes the first detail ID
            ' handed to InsertMELRETIXDetails. In test mode the value is read from the
            ' PK_NEXTPDETAILID parameter, and nothing is reserved.
            If Not Options.TestMode Then
                lNextPDetailId = GetUniqueReference(CInt(documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL).Count))
            Else
                lNextPDetailId = ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTPDETAILID)
            End If

            ' A negative ID from either source means none could be obtained. The add stops here,
            ' before the header is written.
            If lNextPDetailId < 0 Then
                Errors.LogError(1469, pstrDocument, lintNewDocNum)

                Add_PSFDoc_Purchasing = StatusUpdateResult.FatalError
                Exit Function
            End If

            ' Insert document header record.
            If Not Options.TestMode Then
                ' The header row is written before the details. If it fails, no detail is
                ' attempted and the queue is ended with False.
                If Not InsertMELRETIXDoc(documentDataItem, lintNewDocNum, False) Then
                    Add_PSFDoc_Purchasing = StatusUpdateResult.FatalError
                    Exit Function
                End If
            End If

            Dim theInterCompanyDocument As TriState

            ' The precedence is purchase commitment type (UseDefault), then inter-database
            ' commitment type (True), then anything else (False). If the document type equals the
            ' purchase commitment parameter, UseDefault is passed for every detail line; because
            ' that test runs first, it wins even if both values matched.
            If pstrDocument = ValueOfStringParameter(PSFBO_Params_Base.MELRETIXStringParams.PK_PURCH_COMMITMENT_DOCTYPE) Then
                theInterCompanyDocument = TriState.UseDefault
            ElseIf pstrDocument = InterDatabaseCommitmentDocumentType Then
                theInterCompanyDocument = TriState.True
            Else
                theInterCompanyDocument = TriState.False
            End If

            ' In test mode none of the writes below run, yet the data item is still given the
            ' allocated document number at the end of the Try.
            If Not Options.TestMode Then
                ' Detail rows are keyed to the newly allocated document number and numbered from
                ' lNextPDetailId onward.
                If Not InsertMELRETIXDetails(documentDataItem, lNextPDetailId, lintNewDocNum, False, theInterCompanyDocument, Nothing, Integer.MinValue) Then
                    Add_PSFDoc_Purchasing = StatusUpdateResult.FatalError
                    Exit Function
                End If
            End If


            ' Cascade the statuses.
            If Not Options.TestMode Then
                ' Statuses are cascaded only after the header and the details exist, and a failure
                ' here also ends the queue with False.
                If Not CascadeStatuses(documentDataItem) Then
                    Add_PSFDoc_Purchasing = StatusUpdateResult.FatalError
                    Exit Function
                End If
            End If

            ' Update the document number in the data item
            documentDataItem.ISV(1, lintNewDocNum)

        Finally

            ' EndEventQueue gets True only while the result is still OK, so any FatalError set
            ' above discards the queued events.
            EndEventQueue(Add_PSFDoc_Purchasing = StatusUpdateResult.OK)
            ' Paired with the BeginUse at the top of the Try, so the error scope closes on every
            ' exit path.
            Errors.EndUse()

        End Try

    End Function
#End Region

#Region "Update_PSFDoc"
    ''' <summary>
    ''' Update an existing purchasing or intercompany item. It is assumed that the document has changed already.
    ''' This test is done in the GUI. This routine will add, update or delete items. This is only called after
    ''' the header has a status update which allows updates.
    ''' </summary>
    ''' <param name="documentItem"></param>
    Private Function Update_PSFDoc_SalesPurch(ByVal documentItem As IPSFNetDataItem) As StatusUpdateResult

        ' No null-session check comes first here, unlike the add.
        Try
            BeginEventQueue()
            Errors.BeginUse()

            ' If the stored document changed since this item was loaded, the local edits are
            ' thrown away with ResetAll, and nothing is written.
            If HasDocumentChangedInDatabase(documentItem) Then
                Errors.LogError(1489)
                documentItem.ResetAll()
                Return StatusUpdateResult.FatalError
            End If

            ' The original (as-loaded) type and number are used, so an edit to either on the item
            ' does not redirect the update. TheDocumentType is a class field: slot 0 keeps this
            ' type after the call, and slot 1 is cleared.
            TheDocumentType(0) = CUtils.DataOriginalValueAsStr(documentItem, 2)
            TheDocumentType(1) = String.Empty
            Dim lintOrigDocNum As Integer = CUtils.DataOriginalValueAsInt(documentItem, 1)

            ' Count the number of items in each state. 
            Dim lAssocList As IPSFNetDataList = documentItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
            ' Each detail line is counted by state. PSFDS_OK lines count as updates whether or not
            ' their values changed, and lines in any other state are counted nowhere. For example,
            ' 2 new, 1 marked for deletion and 3 in OK state give 2, 1 and 3.
            Dim lNumInsert As Integer = 0
            Dim lNumUpdated As Integer = 0
            Dim lNumDeleted As Integer = 0

            For Each lItem As IPSFNetDataItem In lAssocList
                Select Case lItem.State
                    Case DataStates.PSFDS_NEW
                        lNumInsert = lNumInsert + 1
                    Case DataStates.PSFDS_FORDELETION
                        lNumDeleted = lNumDeleted + 1
                    Case DataStates.PSFDS_OK
                        lNumUpdated = lNumUpdated + 1
                End Select
            Next

            ' MinValue stays only when there is nothing to insert, and then it is never used,
            ' because the insert step also requires lNumInsert > 0.
            Dim lNextPDetailID As Integer = Integer.MinValue

            ' Get the first detail ID if there are items to insert. If the Test Mode option is 
            ' set (used by converts or undocumented backdoor command in DMenu only) get 
            ' the next integer from the table. This could cause a primary key violation if two PC
            ' runs are going at the same time.

            If lNumInsert > 0 Then
                If Not Options.TestMode Then
                    ' Exactly lNumInsert references are reserved, one for each new line. Lines
                    ' that already exist keep their IDs.
                    lNextPDetailID = GetUniqueReference(lNumInsert)
                Else
                    ' In test mode the counter depends on the app mode: DIST reads the
                    ' PK_NEXTSDETAILID parameter, and any other mode reads PK_NEXTPDETAILID.
                    If ContextUtilities.Session.AppMode = AppModes.APPMODE_DIST Then
                        lNextPDetailID = ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTSDETAILID)
                    Else
                        lNextPDetailID = ValueOfNumericParameter(PSFBO_Params_Base.MELRETIXNumericParams.PK_NEXTPDETAILID)
                    End If
                End If

                ' A negative ID aborts before the header or any detail line is touched.
                If lNextPDetailID < 0 Then

                    Errors.LogError(1469)
                    Return StatusUpdateResult.FatalError

                End If

            End If

            ' Update the PSFDoc table with the new amounts, etc.
            If Not Options.TestMode Then
                ' The header is updated first, and a failure returns before any detail line is
                ' changed.
                If Not UpdatePsDocumentData(documentItem) Then
                    Return StatusUpdateResult.FatalError
                End If
            End If

            ' Now update the detail lines.

            ' Look out for purchasing commitments.
            Dim theInterCompanyDocument As TriState

            Dim iCommitmentDocumentType As String

            ' The commitment type to compare against depends on the app mode: DIST uses the
            ' intercompany commitment parameter, and other modes use the purchase commitment
            ' parameter. The TriState then follows the same precedence as in the add.
            If ContextUtilities.Session.AppMode = AppModes.APPMODE_DIST Then
                iCommitmentDocumentType = ValueOfStringParameter(PSFBO_Params_Base.MELRETIXStringParams.PK_INT_COMMITMENT_DOCTYPE)
            Else
                iCommitmentDocumentType = ValueOfStringParameter(PSFBO_Params_Base.MELRETIXStringParams.PK_PURCH_COMMITMENT_DOCTYPE)
            End If

            If TheDocumentType(0) = iCommitmentDocumentType Then
                theInterCompanyDocument = TriState.UseDefault
            ElseIf TheDocumentType(0) = InterDatabaseCommitmentDocumentType Then
                theInterCompanyDocument = TriState.True
            Else
                theInterCompanyDocument = TriState.False
            End If

            If Not Options.TestMode Then
                ' Details are handled in the order delete, update, insert. Each step runs only
                ' when its count is above zero, and the first failure skips the rest. With the
                ' counts 2, 1 and 3 from the example above, all three run. New lines are inserted
                ' under the original document number, because an update keeps the number.
                If lNumDeleted > 0 AndAlso Not DeleteMELRETIXDetails_SalesPurch(documentItem) Then
                    Return StatusUpdateResult.FatalError
                End If
                If lNumUpdated > 0 AndAlso Not UpdateMELRETIXDetails_SalesPurch(documentItem, theInterCompanyDocument, TheDocumentType(0), lintOrigDocNum) Then
                    Return StatusUpdateResult.FatalError
                End If
                If lNumInsert > 0 AndAlso Not InsertMELRETIXDetails(documentItem, lNextPDetailID, lintOrigDocNum, False, theInterCompanyDocument, Nothing, Integer.MinValue) Then
                    Return StatusUpdateResult.FatalError
                End If
            End If

            If Not Options.TestMode Then
                ' Statuses are cascaded after all detail changes, so they see the final set of
                ' lines.
                If Not CascadeStatuses(documentItem) Then
                    Return StatusUpdateResult.FatalError
                End If
            End If

            ' The item is marked as saved only when every step succeeded, because each failure
            ' returns before this point.
            documentItem.ResetAll()

        Finally

            ' Here EndEventQueue is passed True on every path, including the FatalError returns
            ' above.
            EndEventQueue(True)
            Errors.EndUse()

        End Try

        ' Reached only when no Return ran inside the Try, so it is the single place this function
        ' reports OK.
        Update_PSFDoc_SalesPurch = StatusUpdateResult.OK

    End Function

#End Region

#Region "Add_RecurringDoc"
    ''' <summary>
    ''' Inserts one recurring-document definition keyed by the name in field 0, and rejects a name
    ''' that already exists. No event queue is opened here.
    ''' </summary>
    Private Function Add_RecurringDoc(ByVal documentItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            Dim lcSName As String

            ' Field 0 is the name, used both for the duplicate check and as the new row's key.
            lcSName = CUtils.DataValueAsStr(documentItem, 0)

            ' Any result other than DoesNotExist rejects the name, and nothing is inserted.
            If (CheckRecurringInvoice(lcSName) <> IsInUse.DoesNotExist) Then

                ' On a duplicate, 1411 is logged with the name. The early exit returns FatalError,
                ' and the Finally still closes the error scope.
                Errors.LogError(1411, lcSName)
                Add_RecurringDoc = StatusUpdateResult.FatalError
                Exit Function

            End If

            Using lSQL As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                lSQL.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                lSQL.AddTable("[M_DOCRECUR]")

                lSQL.AddValue("[NAME]", lSQL.AddParameter(lcSName))
                ' Each column comes from a fixed field position, 1 to 12, with its own fallback.
                ' For example, an item with no interval type gets "M", no source type gets "QUOT",
                ' and no target type gets "SINV". Fields 10 and 12 have no fallback given.
                lSQL.AddValue("[DOCNUM]", lSQL.AddParameter(CUtils.DataValueAsInt(documentItem, 1, 1)))
                lSQL.AddValue("[ENDDATE]", lSQL.AddParameter(CUtils.DataValueAsDate(documentItem, 2, False)))
                lSQL.AddValue("[INTERVAL]", lSQL.AddParameter(CUtils.DataValueAsInt(documentItem, 3, 1)))
                lSQL.AddValue("[INTERVALTYPE]", lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 4, "M")))
                lSQL.AddValue("[MONTHEND]", lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 5, "N")))
                lSQL.AddValue("[NUMOCCUR]", lSQL.AddParameter(CUtils.DataValueAsInt(documentItem, 6, 0)))
                lSQL.AddValue("[PERIODTYPE]", lSQL.AddParameter(CUtils.DataValueAsInt(documentItem, 7, 0)))
                lSQL.AddValue("[SOURCETYPE]", lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 8, "QUOT")))
                lSQL.AddValue("[STARTDATE]", lSQL.AddParameter(CUtils.DataValueAsDate(documentItem, 9, True)))
                lSQL.AddValue("[TARGETSTATUS]", lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 10)))
                lSQL.AddValue("[TARGETTYPE]", lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 11, "SINV")))
                lSQL.AddValue("[TITLE]", lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 12)))

                ' The single queued insert runs here, and the function returns OK after it.
                ExecQuery(lSQL)

            End Using

        Finally

            Errors.EndUse()

        End Try

        Return StatusUpdateResult.OK

    End Function
#End Region

#Region "CheckRecurringInvoice"
    ' Recurring Invoices
    Private Shared Function CheckRecurringInvoice(ByVal name As String) As IsInUse
        ' Selects the constant 1 from at most one row with the given name, without table locks.
        ' Being Shared, it uses no instance state and can serve any caller.
        Using lSQL As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            lSQL.AddStatement()

            lSQL.NoTableLocks = True

            lSQL.AddTable("[M_DOCRECUR]", "[RI]")
            lSQL.AddStatementPredicate("[RI].[NAME]=" & lSQL.AddParameter(name))
            lSQL.AddField("1")
            lSQL.SetLimit(1)

            ' Only a result of exactly 1, meaning a row was found, reports PossiblyInUse; any
            ' other result falls through to DoesNotExist.
            If QueryDataItemInteger(lSQL) = 1 Then
                Return IsInUse.PossiblyInUse
            End If

        End Using

        Return IsInUse.DoesNotExist

    End Function
#End Region

#Region "Update_RecurringDoc"
    ''' <summary>
    ''' Writes the changed fields of an existing recurring definition and does nothing when the item
    ''' reports no change. Like the add, it opens no event queue.
    ''' </summary>
    Private Function Update_RecurringDoc(ByVal documentItem As IPSFNetDataItem) As StatusUpdateResult

        Try

            Errors.BeginUse()

            If documentItem.DataChanged Then
                Using lSQL As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                    lSQL.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    lSQL.AddTable("[M_DOCRECUR]")
                    ' The row is located by the current value of field 0, the name.
                    lSQL.AddStatementPredicate("[NAME]=" & lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 0)))

                    ' Each column is added only when its field changed, using the same fallbacks
                    ' as the insert. For example, if only field 3 changed, the statement sets
                    ' [INTERVAL] alone.
                    If documentItem.ValueHasChanged(1) Then
                        lSQL.AddValue("[DOCNUM]", lSQL.AddParameter(CUtils.DataValueAsInt(documentItem, 1, 1)))
                    End If
                    If documentItem.ValueHasChanged(2) Then
                        lSQL.AddValue("[ENDDATE]", lSQL.AddParameter(CUtils.DataValueAsDate(documentItem, 2, False)))
                    End If
                    If documentItem.ValueHasChanged(3) Then
                        lSQL.AddValue("[INTERVAL]", lSQL.AddParameter(CUtils.DataValueAsInt(documentItem, 3, 1)))
                    End If
                    If documentItem.ValueHasChanged(4) Then
                        lSQL.AddValue("[INTERVALTYPE]", lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 4, "M")))
                    End If
                    If documentItem.ValueHasChanged(5) Then
                        lSQL.AddValue("[MONTHEND]", lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 5, "N")))
                    End If
                    If documentItem.ValueHasChanged(6) Then
                        lSQL.AddValue("[NUMOCCUR]", lSQL.AddParameter(CUtils.DataValueAsInt(documentItem, 6, 0)))
                    End If
                    If documentItem.ValueHasChanged(7) Then
                        lSQL.AddValue("[PERIODTYPE]", lSQL.AddParameter(CUtils.DataValueAsInt(documentItem, 7, 0)))
                    End If
                    If documentItem.ValueHasChanged(8) Then
                        lSQL.AddValue("[SOURCETYPE]", lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 8, "QUOT")))
                    End If
                    If documentItem.ValueHasChanged(9) Then
                        lSQL.AddValue("[STARTDATE]", lSQL.AddParameter(CUtils.DataValueAsDate(documentItem, 9, True)))
                    End If
                    If documentItem.ValueHasChanged(10) Then
                        lSQL.AddValue("[TARGETSTATUS]", lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 10)))
                    End If
                    If documentItem.ValueHasChanged(11) Then
                        lSQL.AddValue("[TARGETTYPE]", lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 11, "SINV")))
                    End If
                    If documentItem.ValueHasChanged(12) Then
                        lSQL.AddValue("[TITLE]", lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 12)))
                    End If

                    ' One update statement with all the changed columns runs here.
                    ExecQuery(lSQL)

                End Using
            End If

        Finally

            Errors.EndUse()

        End Try

        Return StatusUpdateResult.OK

    End Function
#End Region

#Region "Delete_RecurringDoc"

    ''' <summary>
    ''' Deletes the recurring definition whose name is in field 0. No existence check is made, so an
    ''' unknown name matches no row, and the function still returns OK.
    ''' </summary>
    Private Function Delete_RecurringDoc(ByVal documentItem As IPSFNetDataItem) As StatusUpdateResult

        Try

            Errors.BeginUse()

            Using lSQL As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                lSQL.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                lSQL.AddTable("[M_DOCRECUR]")
                lSQL.AddStatementPredicate("[NAME]=" & lSQL.AddParameter(CUtils.DataValueAsStr(documentItem, 0)))

                ExecQuery(lSQL)

            End Using

        Finally

            Errors.EndUse()

        End Try

        Return StatusUpdateResult.OK

    End Function
#End Region

#Region "Add_DocType"
    ''' <summary>
    ''' Adds a document type after checking that its code, in field 0, is not already present. The
    ''' columns written depend on the app mode.
    ''' </summary>
    Private Function Add_DocType(ByVal documentTypeItem As IPSFNetDataItem) As StatusUpdateResult

        Try

            Errors.BeginUse()

            ' Check if there's a duplicate before inserting.

            Dim lcSDocType As String = CUtils.DataValueAsStr(documentTypeItem, 0)


            ' Any result other than DoesNotExist rejects the new type, and nothing is written.
            If (CheckDocType(lcSDocType) <> IsInUse.DoesNotExist) Then

                ' Outta here, can't have the same as an existing document
                Errors.LogError(1412, lcSDocType)
                ' On a duplicate, 1412 is logged and FatalError is returned before any comment or
                ' row is written.
                Add_DocType = StatusUpdateResult.FatalError
                Exit Function

            End If

            ' Save comment data.
            SaveCommentData(documentTypeItem, 25)

            ' Comment data is saved before this insert, so [COMMID] below takes whatever value
            ' that call leaves in field 25.
            Using lSQL As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                lSQL.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                lSQL.AddTable(DocTypeTable)
                lSQL.AddValue("[DOCTYPE]", lSQL.AddParameter(lcSDocType))
                lSQL.AddValue("[TITLE]", lSQL.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 12)))
                lSQL.AddValue("[COMMID]", lSQL.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 25, 0)))
                ' A new type starts with a document count of 0.
                lSQL.AddValue("[DOCCOUNT]", lSQL.AddParameter(0))

                ' ACC mode writes its own columns and every other mode writes only the UF
                ' columns, so the set not written is left to the table's defaults.
                Select Case ContextUtilities.Session.AppMode
                    ' ACC mode writes the numbering, access and form columns with their fallbacks,
                    ' for example range type "A", access 3 and register 1.
                    Case AppModes.APPMODE_ACC
                        lSQL.AddValue("[RANGETYPE]", lSQL.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 7, "A")))
                        lSQL.AddValue("[DETAILSTATUS]", lSQL.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 4, "N")))
                        lSQL.AddValue("[CURRENCY]", lSQL.AddParameterN(CUtils.DataValueAsStr(documentTypeItem, 3)), True)
                        lSQL.AddValue("[ACCESS]", lSQL.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 1, 3)))
                        lSQL.AddValue("[REVERSAL]", lSQL.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 9, "N")))
                        lSQL.AddValue("[REVERSALN]", lSQL.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 10, 0)))
                        lSQL.AddValue("[SHOWTURNOVER]", lSQL.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 11, "N")))
                        lSQL.AddValue("[CALCDISCOUNTS]", lSQL.AddParameterYN(CUtils.DataValueAsBoolean(documentTypeItem, 2, False)))
                        lSQL.AddValue("[INPUTFORM]", lSQL.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 15)))
                        lSQL.AddValue("[REGISTERFORM]", lSQL.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 13)))
                        lSQL.AddValue("[REGISTER]", lSQL.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 8, 1)))
                        lSQL.AddValue("[INPUTALLOWED]", lSQL.AddParameterYN(CUtils.DataValueAsBoolean(documentTypeItem, 6, False)))
                        lSQL.AddValue("[AUTOPRINTUDI]", lSQL.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 14, 0)))
                        lSQL.AddValue("[OUTPUTFORM]", lSQL.AddParameterN(CUtils.DataValueAsStr(documentTypeItem, 16)), True)
                        lSQL.AddValue("[CHECK_MINIMUM_BALANCE]", lSQL.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 23)))
                        lSQL.AddValue("[CHECK_MAXIMUM_BALANCE]", lSQL.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 24)))
                    ' Every other mode writes only the three user-field maps and names.
                    Case Else
                        lSQL.AddValue("[UFMAP1]", lSQL.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 17, 0)))
                        lSQL.AddValue("[UFMAP2]", lSQL.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 18, 0)))
                        lSQL.AddValue("[UFMAP3]", lSQL.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 19, 0)))
                        lSQL.AddValue("[UFNAME1]", lSQL.AddParameterN(CUtils.DataValueAsStr(documentTypeItem, 20)), True)
                        lSQL.AddValue("[UFNAME2]", lSQL.AddParameterN(CUtils.DataValueAsStr(documentTypeItem, 21)), True)
                        lSQL.AddValue("[UFNAME3]", lSQL.AddParameterN(CUtils.DataValueAsStr(documentTypeItem, 22)), True)
                End Select

                ' Runs the single insert.
                ExecQuery(lSQL)

            End Using

        Finally

            Errors.EndUse()

        End Try

        Return StatusUpdateResult.OK

    End Function
#End Region

#Region "Update_DocType"
    ''' <summary>
    ''' Updates a document type's changed columns and keeps its range rows in line with it, all in
    ''' one batch.
    ''' </summary>
    Private Function Update_DocType(ByVal documentTypeItem As IPSFNetDataItem) As StatusUpdateResult

        Try

            Errors.BeginUse()

            Dim lcSDocType As String = CUtils.DataValueAsStr(documentTypeItem, 0)
            ' The range type is read with the fallback "A" before the change checks, and is used
            ' only to spot a switch to "N".
            Dim lcSRangeType As String = CUtils.DataValueAsStr(documentTypeItem, 7, "A")

            ' When the item reports no change, even the comment save is skipped.
            If documentTypeItem.DataChanged Then

                ' Save comment data.
                SaveCommentData(documentTypeItem, 25)

                Using lSql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                    lSql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    lSql.AddTable(DocTypeTable)
                    ' The document-type update is the first statement on the helper. Later range
                    ' statements are appended to the same batch.
                    lSql.AddStatementPredicate("[DOCTYPE]=" & lSql.AddParameter(lcSDocType))

                    If documentTypeItem.ValueHasChanged(12) Then
                        lSql.AddValue("[TITLE]", lSql.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 12)))
                    End If

                    If documentTypeItem.ValueHasChanged(25) Then
                        lSql.AddValue("[COMMID]", lSql.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 25, 0)))
                    End If

                    Select Case ContextUtilities.Session.AppMode
                        Case AppModes.APPMODE_ACC
                            If documentTypeItem.ValueHasChanged(1) Then
                                lSql.AddValue("[ACCESS]", lSql.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 1, 3)))
                            End If

                            If documentTypeItem.ValueHasChanged(14) Then
                                lSql.AddValue("[AUTOPRINTUDI]", lSql.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 14, 0)))
                            End If

                            If documentTypeItem.ValueHasChanged(2) Then
                                lSql.AddValue("[CALCDISCOUNTS]", lSql.AddParameterYN(CUtils.DataValueAsBoolean(documentTypeItem, 2, False)))
                            End If

                            If documentTypeItem.ValueHasChanged(3) Then
                                lSql.AddValue("[CURRENCY]", lSql.AddParameterN(CUtils.DataValueAsStr(documentTypeItem, 3)))
                            End If

                            If documentTypeItem.ValueHasChanged(4) Then
                                lSql.AddValue("[DETAILSTATUS]", lSql.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 4, "N")))
                            End If

                            If documentTypeItem.ValueHasChanged(6) Then
                                lSql.AddValue("[INPUTALLOWED]", lSql.AddParameterYN(CUtils.DataValueAsBoolean(documentTypeItem, 6, False)))
                            End If

                            If documentTypeItem.ValueHasChanged(15) Then
                                lSql.AddValue("[INPUTFORM]", lSql.AddParameterN(CUtils.DataValueAsStr(documentTypeItem, 15)))
                            End If

                            If documentTypeItem.ValueHasChanged(16) Then
                                lSql.AddValue("[OUTPUTFORM]", lSql.AddParameterN(CUtils.DataValueAsStr(documentTypeItem, 16)))
                            End If

                            If documentTypeItem.ValueHasChanged(7) Then
                                ' Unlike lcSRangeType above, this value is read with no fallback.
                                lSql.AddValue("[RANGETYPE]", lSql.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 7)))
                            End If

                            If documentTypeItem.ValueHasChanged(8) Then
                                lSql.AddValue("[REGISTER]", lSql.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 8, 1)))
                            End If

                            If documentTypeItem.ValueHasChanged(13) Then
                                lSql.AddValue("[REGISTERFORM]", lSql.AddParameterN(CUtils.DataValueAsStr(documentTypeItem, 13)))
                            End If

                            If documentTypeItem.ValueHasChanged(9) Then
                                lSql.AddValue("[REVERSAL]", lSql.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 9, "N")))
                            End If

                            If documentTypeItem.ValueHasChanged(10) Then
                                lSql.AddValue("[REVERSALN]", lSql.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 10, 0)))
                            End If

                            If documentTypeItem.ValueHasChanged(11) Then
                                lSql.AddValue("[SHOWTURNOVER]", lSql.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 11, "N")))
                            End If

                        Case Else
                            If documentTypeItem.ValueHasChanged(17) Then
                                lSql.AddValue("[UFMAP1]", lSql.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 17, 0)))
                            End If

                            If documentTypeItem.ValueHasChanged(18) Then
                                lSql.AddValue("[UFMAP2]", lSql.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 18, 0)))
                            End If

                            If documentTypeItem.ValueHasChanged(19) Then
                                lSql.AddValue("[UFMAP3]", lSql.AddParameter(CUtils.DataValueAsInt(documentTypeItem, 19, 0)))
                            End If

                            If documentTypeItem.ValueHasChanged(20) Then
                                lSql.AddValue("[UFNAME1]", lSql.AddParameterN(CUtils.DataValueAsStr(documentTypeItem, 20)))
                            End If

                            If documentTypeItem.ValueHasChanged(21) Then
                                lSql.AddValue("[UFNAME2]", lSql.AddParameterN(CUtils.DataValueAsStr(documentTypeItem, 21)))
                            End If

                            If documentTypeItem.ValueHasChanged(22) Then
                                lSql.AddValue("[UFNAME3]", lSql.AddParameterN(CUtils.DataValueAsStr(documentTypeItem, 22)))
                            End If
                    End Select

                    ' If the range type changed from 'Until another is found' then
                    ' delete the document type range too! ("N")
                    If documentTypeItem.ValueHasChanged(7) AndAlso lcSRangeType = "N" Then
                        ' When the range type has changed to "N", the range comments are queued
                        ' before the range rows are deleted. The subquery finds those comments
                        ' through [COMMID] in RangeTable and would match nothing once the ranges
                        ' were gone. The in-memory range list is then cleared to match the rows
                        ' being deleted.
                        ZapCommentSql(lSql, String.Format("[COMMID] IN (SELECT [COMMID] FROM [{0}]..{1} WITH (NOLOCK) WHERE [DOCTYPE]={2})", ContextUtilities.Session.ActiveDatabase, RangeTable, lSql.AddParameter(lcSDocType)))
                        lSql.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                        lSql.AddTable(RangeTable)
                        lSql.AddStatementPredicate("[DOCTYPE]=" & lSql.AddParameter(lcSDocType))
                        documentTypeItem.AssocList(DataTypes.PSFDT_DOCTYPERANGE).ClearAll()
                    End If

                    ' In ACC mode, a change to the detail status or the range type is copied to
                    ' every range row of this type. For example, changing the detail status
                    ' updates the header and all its ranges in the same batch. If the range type
                    ' just became "N", this update follows the delete and meets no rows.
                    If ContextUtilities.Session.AppMode = AppModes.APPMODE_ACC Then

                        If documentTypeItem.ValueHasChanged(4) OrElse documentTypeItem.ValueHasChanged(7) Then

                            lSql.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                            lSql.AddTable(RangeTable)
                            lSql.AddValue("[DETAILSTATUS]", lSql.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 4, "N")))
                            lSql.AddValue("[RANGETYPE]", lSql.AddParameter(CUtils.DataValueAsStr(documentTypeItem, 7)))
                            lSql.AddStatementPredicate("[DOCTYPE]=" & lSql.AddParameter(lcSDocType))

                        End If

                    End If

                    ' One ExecQuery runs the whole batch: the header update plus any range deletes
                    ' or updates queued above.
                    ExecQuery(lSql)

                End Using
            End If

        Finally

            Errors.EndUse()

        End Try

        Return StatusUpdateResult.OK

    End Function
#End Region

#Region "Delete_DocType"
    ''' <summary>
    ''' Removes a document type, its own comment, its range rows and their comments, all in one
    ''' batch.
    ''' </summary>
    Private Function Delete_DocType(ByVal documentTypeItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            Dim lcSDocType As String = CUtils.DataValueAsStr(documentTypeItem, 0)

            Using lSql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                ' The type's own comment is found by the ID in field 25.
                ZapCommentSql(lSql, CUtils.DataValueAsInt(documentTypeItem, 25))
                lSql.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                lSql.AddTable(DocTypeTable)
                lSql.AddStatementPredicate("[DOCTYPE]=" & lSql.AddParameter(lcSDocType))

                ' The range comments are queued before the range rows, because their subquery
                ' reads [COMMID] from RangeTable. This works only while those rows still exist.
                ZapCommentSql(lSql, String.Format("[COMMID] IN (SELECT [COMMID] FROM [{0}]..{1} WITH (NOLOCK) WHERE [DOCTYPE]={2})", ContextUtilities.Session.ActiveDatabase, RangeTable, lSql.AddParameter(lcSDocType)))
                lSql.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                lSql.AddTable(RangeTable)
                lSql.AddStatementPredicate("[DOCTYPE]=" & lSql.AddParameter(lcSDocType))
                documentTypeItem.AssocList(DataTypes.PSFDT_DOCTYPERANGE).ClearAll() ' All the doc type range records for this document type have been deleted.

                ' Runs all four queued steps. The local range list was already emptied when the
                ' statements were queued.
                ExecQuery(lSql)

            End Using

        Finally
            Errors.EndUse()
        End Try

        Return StatusUpdateResult.OK

    End Function
#End Region

#Region "UpdateData_DocTypeRange"
    ''' <summary>
    ''' Saves one document-type range by routing it, according to its data state, to the add, update
    ''' or delete for ranges.
    ''' </summary>
    Private Function UpdateData_DocTypeRange(ByVal documentTypeItem As IPSFNetDataItem, ByVal rangeItem As IPSFNetDataItem) As StatusUpdateResult

        ' An unmodified range returns OK without opening the error scope.
        If Not rangeItem.Modified Then
            Return StatusUpdateResult.OK
        End If

        Dim lUpdateResult As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If rangeItem.Modified Then

                ' A new item goes to the add along with its parent type, an OK item to the update,
                ' and an item marked for deletion to the delete. Any other state runs nothing and
                ' leaves the result OK.
                Select Case rangeItem.State

                    Case DataStates.PSFDS_NEW
                        SetUpdateResult(lUpdateResult, Add_DocTypeRange(documentTypeItem, rangeItem))

                    Case DataStates.PSFDS_OK
                        SetUpdateResult(lUpdateResult, Update_DocTypeRange(rangeItem))

                    Case DataStates.PSFDS_FORDELETION
                        SetUpdateResult(lUpdateResult, Delete_DocTypeRange(rangeItem))

                End Select

                ' On success the item is set to PSFDS_OK and reset, so it is not saved again; this
                ' also applies to an item that was just deleted. On failure it keeps its state, so
                ' a retry repeats the same action.
                If lUpdateResult = StatusUpdateResult.OK Then
                    rangeItem.State = DataStates.PSFDS_OK
                    rangeItem.ResetAll()
                End If

            End If

        Finally
            Errors.EndUse()
        End Try

        Return lUpdateResult

    End Function
#End Region

End Class
