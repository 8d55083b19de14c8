' Persists interim documents with their detail lines, document-type numbering ranges, and newly
' posted documents by building parameterised statements on a MelretixSqlHelper and running them
' through ExecQuery. Each method pairs Errors.BeginUse with Errors.EndUse in a Finally block, so
' the pairing holds even when a statement throws. Inserts request the new identity and write it
' back into the data item, so the caller and any child lines can refer to the stored row. Updates
' write mostly changed columns. Deletes hand comment removal to ZapCommentSql before adding the
' statements that remove the rows referring to those comments. Posting a document wraps its insert
' in event queues and reports failure as a False result instead of an exception.
Option Explicit On

Imports System.Data.DataRowState
Imports System.EnterpriseServices
Imports NorriLia.MELRETIXBusinessObjectBase

Partial Public Class PSFBO_Documents
	Inherits PSFBO_Documents_Base
	Implements IPSFBO_Authorisation, IPSFBO_Documents

	''' <summary>
	''' Inserts the interim header first, because its identity is needed as DOC_ID on every detail
	''' line, then batches all line inserts into a second execution; returns FatalError only when no
	''' free document number can be found.
	''' </summary>
	Private Function Add_InterimDocument(ByVal documentItem As IPSFNetDataItem) As StatusUpdateResult
		Try
			Errors.BeginUse()

			' Integer.MinValue is the sentinel for "no number supplied", which triggers allocation
			' from the per-type sequence below.
			Dim docNum As Integer = DataValueAsInt(documentItem, 2, Integer.MinValue)
			Dim docType As String = DataValueAsStr(documentItem, 1)

			If docNum = Integer.MinValue Then
				' The sequence key is built per document type, so each type numbers independently,
				' e.g. type "INV" draws from InterimDocumentSequence & "INV".
				Dim rangeId As String = InterimDocumentSequence & docType
				docNum = ContextUtilities.Session.GetSequenceNum(rangeId)

				' 1/04/2014 - TFS19622 - too many interim documents being attempting to be created unless limited
				Dim infiniteLoopGuard As Integer = 0
				' Sequence numbers can already be taken by existing headers, so each candidate is
				' checked and the next one drawn until a free one appears. For example, if the
				' sequence yields 7, 7 exists and 8 does not, then docNum ends as 8.
				Dim ExistingInterimDocId As Integer = GetInterimDocId(docType, docNum)
				' The guard caps the search at 5000 extra draws (5001 candidates in all), so a
				' sequence that keeps hitting used numbers cannot loop forever.
				While infiniteLoopGuard < 5000 AndAlso ExistingInterimDocId <> Integer.MinValue
					infiniteLoopGuard = infiniteLoopGuard + 1
					docNum = ContextUtilities.Session.GetSequenceNum(rangeId)
					ExistingInterimDocId = GetInterimDocId(docType, docNum)
				End While
				' Still pointing at an existing header means the guard ran out; the error is
				' logged against the type and nothing is inserted.
				If ExistingInterimDocId <> Integer.MinValue Then
					Errors.LogError(1465, docType)
					Return StatusUpdateResult.FatalError
				End If
			End If

			' Comment data is saved before the insert, so the COMMID read from slot 10 below
			' reflects it.
			SaveCommentData(CType(documentItem, IPSFNetDataItem), 10)

			Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
				With sql
					.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)

					.AddTable("[M_INTERIMDOC]")
					.AddValue("[TYPE]", .AddParameter(docType))
					.AddValue("[DOCNUM]", .AddParameter(docNum))
					.AddValue("[DOCDATE]", .AddParameter(DataValueAsDate(documentItem, 3)))
					.AddValue("[USERID]", .AddParameter(ContextUtilities.Session.LoggedUserId))
					' AUTHUSER goes through AddParameterN, unlike most other columns here.
					.AddValue("[AUTHUSER]", .AddParameterN(DataValueAsStr(documentItem, 5)), True)
					.AddValue("[INFO1]", .AddParameter(DataValueAsStr(documentItem, 7)))
					.AddValue("[ACCDOC_ID]", .AddParameterN(DataValueAsInt(documentItem, 8, Integer.MinValue)))

					' 03/02/2012 - TFS9425
					If DataValueAsBoolean(documentItem, 9) = True Then .AddValue("[CLOSED]", .AddParameter(1))

					.AddValue("[COMMID]", .AddParameter(DataValueAsInt(documentItem, 10, 0)))
					' An account is only stored alongside a nominal; an account in slot 12 without
					' a nominal in slot 11 is ignored.
					If DataValueAsInt(documentItem, 11, Integer.MinValue) <> Integer.MinValue Then
						.AddValue("[NOMINAL_ID]", .AddParameter(DataValueAsInt(documentItem, 11)))
						If DataValueAsInt(documentItem, 12, Integer.MinValue) <> Integer.MinValue Then .AddValue("[ACCOUNT_ID]", .AddParameter(DataValueAsInt(documentItem, 12)))
					End If

					.SelectIdentity()

					' Because SelectIdentity was requested, ExecQuery returns the new header ID,
					' which is written back to slot 0 with the final number in slot 2.
					Dim dociID As Integer = ExecQuery(sql)

					documentItem.ISV(0, dociID)
					documentItem.ISV(2, docNum)
					' Reset clears the already executed header insert, so the batch that follows
					' holds only line inserts.
					.Reset()

					Dim lines As IPSFNetDataList = documentItem.AssocList(DataTypes.PSFDT_INTERIMDET)
					Dim line As IPSFNetDataItem

					' Lines marked for deletion are skipped, since they were never stored; every
					' other line is inserted regardless of its own state.
					For i As Integer = 0 To lines.Count - 1
						line = lines.Item(i)

						If line.State <> DataStates.PSFDS_FORDELETION Then
							' Each line is stamped with the new header ID before its comment is
							' saved and its row built.
							line.ISV(1, dociID)
							SaveCommentData(CType(line, IPSFNetDataItem), 12)

							.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)

							.AddTable("[D_INTERIMDET]")
							.AddValue("[DOC_ID]", .AddParameter(dociID))
							.AddValue("[DETAILDATE]", .AddParameter(DataValueAsDate(line, 2))) ', sage50
							' As with the header, ACCOUNT_ID is only stored when NOMINAL_ID (slot
							' 13) is present.
							If DataValueAsInt(line, 13, Integer.MinValue) <> Integer.MinValue Then
								.AddValue("[NOMINAL_ID]", .AddParameter(DataValueAsInt(line, 13))) ', sage50
								If DataValueAsInt(line, 3, Integer.MinValue) <> Integer.MinValue Then .AddValue("[ACCOUNT_ID]", .AddParameter(DataValueAsInt(line, 3))) ', sage50
							End If
							.AddValue("[INFO1]", .AddParameter(DataValueAsStr(line, 4)))
							.AddValue("[INFO2]", .AddParameter(DataValueAsStr(line, 5)))
							.AddValue("[INFO3]", .AddParameter(DataValueAsStr(line, 6)))
							.AddValue("[INFO4]", .AddParameter(DataValueAsStr(line, 7)))
							.AddValue("[QUANTITY]", .AddParameter(DataValueAsDecimal(line, 8)))
							.AddValue("[ITEMVALUE]", .AddParameter(DataValueAsDecimal(line, 9)))
							.AddValue("[VATRATE]", .AddParameter(DataValueAsDecimal(line, 10)))
							.AddValue("[LINETYPE]", .AddParameter(DataValueAsInt(line, 11)))
							.AddValue("[COMMID]", .AddParameter(DataValueAsInt(line, 12, 0)))
							.AddValue("[TAXTYPE]", .AddParameterN(DataValueAsStr(line, 14)), True)
						End If
					Next

					' One execution sends every queued line insert together.
					ExecQuery(sql)

				End With
			End Using
		Finally
			Errors.EndUse()
		End Try

		Return StatusUpdateResult.OK
	End Function

	''' <summary>
	''' Returns the ID of the header with this type and number, or Integer.MinValue when none
	''' exists; the caller uses that sentinel to detect a free number. SetLimit(1) fetches at most
	''' one row, and NoTableLocks is set on the helper.
	''' </summary>
	Private Shared Function GetInterimDocId(ByVal documentType As String, ByVal documentNumber As Integer) As Integer
		Dim interimDocId As Integer
		Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
			With sql
				.AddStatement()
				.SetLimit(1)
				.NoTableLocks = True
				.AddTable("[M_INTERIMDOC]")

				.AddField("[ID]")

				.AddStatementPredicate(String.Format("[TYPE]={0} AND [DOCNUM]={1}", .AddParameter(documentType), .AddParameter(documentNumber)))

				interimDocId = QueryDataItemInteger(sql, Integer.MinValue)
			End With
		End Using

		Return interimDocId
	End Function

	''' <summary>
	''' Updates the header by ID and, in the same batch, inserts, deletes or updates each detail
	''' line according to its state, then runs everything in one ExecQuery.
	''' </summary>
	Private Function Update_InterimDocument(ByVal documentItem As IPSFNetDataItem) As StatusUpdateResult
		Try

			Errors.BeginUse()
			SaveCommentData(CType(documentItem, IPSFNetDataItem), 10)

			Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
				With sql
					.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)

					.AddTable("[M_INTERIMDOC]")
					' Each header column is added only when its slot changed, so unchanged values
					' are not rewritten.
					If documentItem.ValueHasChanged(3) Then .AddValue("[DOCDATE]", .AddParameter(DataValueAsDate(documentItem, 3)))
					If documentItem.ValueHasChanged(5) Then .AddValue("[AUTHUSER]", .AddParameterN(DataValueAsStr(documentItem, 5)))
					' An empty authorisation status falls back to AuthorisationStatusCreated.
					If documentItem.ValueHasChanged(6) Then .AddValue("[AUTHSTATUS]", .AddParameter(DataValueAsStr(documentItem, 6, AuthorisationStatusCreated)))
					If documentItem.ValueHasChanged(7) Then .AddValue("[INFO1]", .AddParameter(DataValueAsStr(documentItem, 7)))
					If documentItem.ValueHasChanged(8) Then .AddValue("[ACCDOC_ID]", .AddParameterN(DataValueAsInt(documentItem, 8, Integer.MinValue)))

					' 03/02/2012 - TFS9425
					If documentItem.ValueHasChanged(9) Then .AddValue("[CLOSED]", .AddParameterYN(DataValueAsBoolean(documentItem, 9), "1", "0"))
					If documentItem.ValueHasChanged(10) Then .AddValue("[COMMID]", .AddParameter(DataValueAsInt(documentItem, 10, 0)))
					' Nominal and account are written as a pair whenever either changed; a missing
					' one is passed as Integer.MinValue through AddParameterN.
					If documentItem.ValueHasChanged(11) OrElse documentItem.ValueHasChanged(12) Then
						.AddValue("[NOMINAL_ID]", .AddParameterN(DataValueAsInt(documentItem, 11, Integer.MinValue)))
						.AddValue("[ACCOUNT_ID]", .AddParameterN(DataValueAsInt(documentItem, 12, Integer.MinValue)))
					End If

					' The header predicate is attached before any line statement is added, so it
					' belongs to the header update.
					.AddStatementPredicate("[ID]=" & .AddParameter(DataValueAsInt(documentItem, 0)))

					Dim lines As IPSFNetDataList = documentItem.AssocList(DataTypes.PSFDT_INTERIMDET)
					Dim line As IPSFNetDataItem

					For i As Integer = 0 To lines.Count - 1
						line = lines.Item(i)

						Select Case line.State

							' New lines take DOC_ID from the header's slot 0, since the header
							' already exists.
							Case DataStates.PSFDS_NEW
								SaveCommentData(CType(line, IPSFNetDataItem), 12)

								.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)

								.AddTable("[D_INTERIMDET]")
								.AddValue("[DOC_ID]", .AddParameter(DataValueAsInt(documentItem, 0)))
								.AddValue("[DETAILDATE]", .AddParameter(DataValueAsDate(line, 2))) ', sage50
								If DataValueAsInt(line, 13, Integer.MinValue) <> Integer.MinValue Then
									.AddValue("[NOMINAL_ID]", .AddParameter(DataValueAsInt(line, 13))) ', sage50
									If DataValueAsInt(line, 3, Integer.MinValue) <> Integer.MinValue Then .AddValue("[ACCOUNT_ID]", .AddParameter(DataValueAsInt(line, 3))) ', sage50
								End If
								.AddValue("[INFO1]", .AddParameter(DataValueAsStr(line, 4)))
								.AddValue("[INFO2]", .AddParameter(DataValueAsStr(line, 5)))
								.AddValue("[INFO3]", .AddParameter(DataValueAsStr(line, 6)))
								.AddValue("[INFO4]", .AddParameter(DataValueAsStr(line, 7)))
								.AddValue("[QUANTITY]", .AddParameter(DataValueAsDecimal(line, 8)))
								.AddValue("[ITEMVALUE]", .AddParameter(DataValueAsDecimal(line, 9)))
								.AddValue("[VATRATE]", .AddParameter(DataValueAsDecimal(line, 10)))
								.AddValue("[LINETYPE]", .AddParameter(DataValueAsInt(line, 11)))
								.AddValue("[COMMID]", .AddParameter(DataValueAsInt(line, 12, 0)))
								.AddValue("[TAXTYPE]", .AddParameterN(DataValueAsStr(line, 14)), True)

							' A deleted line's comment is handed to ZapCommentSql on this helper
							' before the delete statement for the line is added.
							Case DataStates.PSFDS_FORDELETION
								ZapCommentSql(sql, DataValueAsInt(line, 12))
								.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
								.AddTable("[D_INTERIMDET]")
								.AddStatementPredicate("ID=" & .AddParameter(DataValueAsInt(line, 0)))

							' Any other state is treated as an existing line to update by its ID.
							' Note that ITEMVALUE, VATRATE and LINETYPE are written every time,
							' while the remaining columns are written only when changed.
							Case Else
								SaveCommentData(CType(line, IPSFNetDataItem), 12)

								.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)

								.AddTable("[D_INTERIMDET]")
								.AddStatementPredicate("[ID]=" & .AddParameter(DataValueAsInt(line, 0)))

								If line.ValueHasChanged(2) Then .AddValue("[DETAILDATE]", .AddParameter(DataValueAsDate(line, 2))) ', sage50
								If line.ValueHasChanged(13) OrElse line.ValueHasChanged(3) Then ', sage50
									.AddValue("[NOMINAL_ID]", .AddParameterN(DataValueAsInt(line, 13, Integer.MinValue))) ', sage50
									.AddValue("[ACCOUNT_ID]", .AddParameterN(DataValueAsInt(line, 3, Integer.MinValue))) ', sage50
								End If
								If line.ValueHasChanged(4) Then .AddValue("[INFO1]", .AddParameter(DataValueAsStr(line, 4)))
								If line.ValueHasChanged(5) Then .AddValue("[INFO2]", .AddParameter(DataValueAsStr(line, 5)))
								If line.ValueHasChanged(6) Then .AddValue("[INFO3]", .AddParameter(DataValueAsStr(line, 6)))
								If line.ValueHasChanged(7) Then .AddValue("[INFO4]", .AddParameter(DataValueAsStr(line, 7)))
								If line.ValueHasChanged(8) Then .AddValue("[QUANTITY]", .AddParameter(DataValueAsDecimal(line, 8)))
								.AddValue("[ITEMVALUE]", .AddParameter(DataValueAsDecimal(line, 9)))
								.AddValue("[VATRATE]", .AddParameter(DataValueAsDecimal(line, 10))) ', sage50
								.AddValue("[LINETYPE]", .AddParameter(DataValueAsInt(line, 11)))
								If line.ValueHasChanged(12) Then .AddValue("[COMMID]", .AddParameter(DataValueAsInt(line, 12, 0))) ', sage50
								If line.ValueHasChanged(14) Then .AddValue("[TAXTYPE]", .AddParameterN(DataValueAsStr(line, 14)))

						End Select

					Next

					' Header update and all line statements execute together in one call.
					ExecQuery(sql)

				End With
			End Using
		Finally
			Errors.EndUse()
		End Try

		Return StatusUpdateResult.OK
	End Function

	''' <summary>
	''' Removes an interim document in dependency order: line comments, lines, header comment,
	''' header. All steps are batched into one execution.
	''' </summary>
	Private Function Delete_InterimDocument(ByVal documentItem As IPSFNetDataItem) As StatusUpdateResult
		Try

			Errors.BeginUse()
			Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
				With sql
					' The line comments are selected by a subquery over D_INTERIMDET, so this must
					' be queued before the line delete that removes the rows the subquery reads.
					ZapCommentSql(sql, String.Format("[COMMID] IN (SELECT [COMMID] FROM [{0}]..[D_INTERIMDET] WITH (NOLOCK) WHERE [DOC_ID]={1})", ContextUtilities.Session.ActiveDatabase, .AddParameter(DataValueAsInt(documentItem, 0))))

					' Remove lines. By separating the Update/Delete/Insert lines from the document lines,
					' we now only need a deleteline query and avoid an insert query (Used when the deleteline times
					' out but by the time it is finished, the insert has already run and the Document still has these
					' lines present.
					.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
					.AddTable("[D_INTERIMDET]")
					.AddStatementPredicate("[DOC_ID]=" & .AddParameter(DataValueAsInt(documentItem, 0)))

					' Remove header
					ZapCommentSql(sql, DataValueAsInt(documentItem, 10))

					.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)

					.AddTable("[M_INTERIMDOC]")
					.AddStatementPredicate("[ID]=" & .AddParameter(DataValueAsInt(documentItem, 0)))

					ExecQuery(sql)

				End With
			End Using

		Finally
			Errors.EndUse()
		End Try

		Return StatusUpdateResult.OK
	End Function

	''' <summary>
	''' Inserts a numbering range. Type-level columns come from documentTypeItem and range columns
	''' come from rangeItem, with defaults for empty slots. An empty range item yields ACCESS 3,
	''' FIRSTNUMBER 1, NEXTNUMBER 1 and LASTNUMBER 9999999.
	''' </summary>
	Private Function Add_DocTypeRange(ByVal documentTypeItem As IPSFNetDataItem, ByVal rangeItem As IPSFNetDataItem) As StatusUpdateResult
		Try
			Errors.BeginUse()

			' Comment data is saved first, so the COMMID in slot 5 is current when the row is
			' built.
			SaveCommentData(CType(rangeItem, IPSFNetDataItem), 5)
			' Insert
			Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
				With sql
					.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)

					.AddTable(RangeTable)

					.AddValue("[DOCTYPE]", .AddParameter(DataValueAsStr(documentTypeItem, 0)))
					.AddValue("[RANGETYPE]", .AddParameter(DataValueAsStr(documentTypeItem, 7)))
					.AddValue("[DETAILSTATUS]", .AddParameter(DataValueAsStr(documentTypeItem, 4)))

					.AddValue("[ACCESS]", .AddParameter(DataValueAsInt(rangeItem, 1, 3)))
					.AddValue("[COMMID]", .AddParameter(DataValueAsInt(rangeItem, 5, 0)))
					.AddValue("[FIRSTNUMBER]", .AddParameter(DataValueAsInt(rangeItem, 2, 1)))
					.AddValue("[NEXTNUMBER]", .AddParameter(DataValueAsInt(rangeItem, 3, 1)))
					.AddValue("[LASTNUMBER]", .AddParameter(DataValueAsInt(rangeItem, 4, 9999999)))

					.SelectIdentity()

					Dim id As Integer = ExecQuery(sql)

					' The identity returned by ExecQuery becomes the range item's ID, which later
					' updates and deletes use in their predicates.
					rangeItem.SetValue(0, id)
				End With
			End Using

		Finally
			Errors.EndUse()
		End Try

		Return StatusUpdateResult.OK
	End Function

	''' <summary>
	''' Does nothing unless the range item reports changes. Most columns are written only when
	''' changed, but NEXTNUMBER is always written.
	''' </summary>
	Private Function Update_DocTypeRange(ByVal rangeItem As IPSFNetDataItem) As StatusUpdateResult
		Try
			Errors.BeginUse()

			If rangeItem.DataChanged Then
				SaveCommentData(CType(rangeItem, IPSFNetDataItem), 5)

				Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
					With sql
						.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)

						.AddTable(RangeTable)

						' A missing ID becomes -1 in the predicate.
						.AddStatementPredicate("[ID]=" & .AddParameter(DataValueAsInt(rangeItem, 0, -1)))

						If rangeItem.ValueHasChanged(1) Then .AddValue("[ACCESS]", .AddParameter(DataValueAsInt(rangeItem, 1, 3)))
						If rangeItem.ValueHasChanged(5) Then .AddValue("[COMMID]", .AddParameter(DataValueAsInt(rangeItem, 5, 0)))
						If rangeItem.ValueHasChanged(2) Then .AddValue("[FIRSTNUMBER]", .AddParameter(DataValueAsInt(rangeItem, 2)))
						.AddValue("[NEXTNUMBER]", .AddParameter(DataValueAsInt(rangeItem, 3)))
						If rangeItem.ValueHasChanged(4) Then .AddValue("[LASTNUMBER]", .AddParameter(DataValueAsInt(rangeItem, 4)))

						ExecQuery(sql)

					End With
				End Using
			End If

		Finally
			Errors.EndUse()
		End Try

		Return StatusUpdateResult.OK
	End Function

	''' <summary>
	''' Hands the range's comment (slot 5) to ZapCommentSql, then deletes the range row by ID in the
	''' same execution.
	''' </summary>
	Private Function Delete_DocTypeRange(ByVal range As IPSFNetDataItem) As StatusUpdateResult
		Try
			Errors.BeginUse()

			Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
				ZapCommentSql(sql, DataValueAsInt(range, 5))

				sql.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
				sql.AddTable(RangeTable)
				sql.AddStatementPredicate("[ID]=" & sql.AddParameter(DataValueAsInt(range, 0, -1)))

				ExecQuery(sql)
			End Using

		Finally
			Errors.EndUse()
		End Try

		Return StatusUpdateResult.OK
	End Function

	''' <summary>
	''' Inserts a document header into the live or hold table, writes its new ID and number back
	''' into the item, and queues insert events. Errors are traced, logged and returned as False
	''' instead of being thrown.
	''' </summary>
	Private Function InsertMELRETIXDoc(ByVal documentDataItem As IPSFNetDataItem, ByVal docNum As Integer, ByVal reversePost As Boolean) As Boolean
		' A data item without a session is rejected before anything is written.
		If Not documentDataItem.HasSession Then Throw New MelretixNullSessionStateException(TypeName(documentDataItem))

		' Only accounting mode can post to hold. HOLD and TEMPLATE destinations select the hold
		' table, and every other mode forces the live table.
		Dim holdDoc As Boolean = (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD OrElse Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE)
		If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then holdDoc = False

		' When posting from hold, the comment is not saved again.
		If Not Options.PostingFromHold Then SaveCommentData(CType(documentDataItem, IPSFNetDataItem), 27)

		Dim docType As String
		Dim docDate As Date
		Dim yearCode As String
		Dim docPeriod As String

		' A reversing post takes its type, date, year and period from Options instead of from the
		' item.
		If Not reversePost Then
			docType = DataValueAsStr(documentDataItem, 2)
			docDate = DataValueAsDate(documentDataItem, 5, False)
			yearCode = DataValueAsStr(documentDataItem, 7)
			docPeriod = DataValueAsStr(documentDataItem, 6)
		Else
			docType = Options.ReversingDocType
			docDate = Options.ReversingDocDate
			yearCode = Options.ReversingDocYear
			docPeriod = Options.ReversingDocPeriod
		End If

		Dim ok As Boolean = True
		Try
			' 18/02/2014 - Sage50
			' Return the error to the use or next layer up
			' to deal with.
			BeginEventQueue()
			' Both queues are opened before any write, and each is closed in the Finally block
			' with the outcome flag, so a failed insert closes them the same way as a successful
			' one.
			BeginDocumentEventQueue()

			Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
				' Note that this is very dependant on the order of the zz_fields records (which specify default values)
				' being the same as the order of the parameters when the record was created.

				sql.NoAutoValueParameters = True

				sql.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
				sql.AddTable(DocumentTable(holdDoc))

				sql.AddValue("[COMMID]", sql.AddParameter(DataValueAsStr(documentDataItem, 27, "0")))
				sql.AddValue("[COMPANYCODE]", sql.AddParameter(ContextUtilities.Session.ActiveCompany))
				sql.AddValue("[DOCDATE]", sql.AddParameter(docDate))
				sql.AddValue("[DOCNUM]", sql.AddParameter(docNum))
				sql.AddValue("[DOCTYPE]", sql.AddParameter(docType))
				' Input date and time are taken from the database server clock as SQL expressions,
				' not parameters; style 106 formats the date as day, abbreviated month and year.
				sql.AddValue("[INPUTDATE]", "convert(nvarchar(11),getdate(),106)")
				sql.AddValue("[INPUTTIME]", "getdate()")
				sql.AddValue("[USERID]", sql.AddParameter(ContextUtilities.Session.LoggedUserId))
				sql.AddValue("[YEARCODE]", sql.AddParameterN(yearCode), True)
				sql.AddValue("[PERIOD]", sql.AddParameterN(docPeriod), True)
				sql.AddValue("[AUTHUSER]", sql.AddParameterN(DataValueAsStr(documentDataItem, 29)), True)

				' Hold documents get no AUTHSTATUS value; live ones default to
				' AuthorisationStatusCreated when slot 30 is empty.
				If Not holdDoc Then
					sql.AddValue("[AUTHSTATUS]", sql.AddParameter(DataValueAsStr(documentDataItem, 30, AuthorisationStatusCreated)))
				End If

				If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then
					sql.AddValue("[CURRENCY]", sql.AddParameterN(DataValueAsStr(documentDataItem, 17)), True)
				End If

				' Slot 18 means delivery cost in distribution mode but sourcing cost in purchasing
				' mode, and the account comes from slot 3 or slot 14 respectively.
				If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST Then
					sql.AddValue("[ACCOUNT]", sql.AddParameterN(DataValueAsStr(documentDataItem, 3)), True)
					sql.AddValue("[DELIVERYCOST]", sql.AddParameter(DataValueAsDecimal(documentDataItem, 18, 0@)))
					sql.AddValue("[NOTES]", sql.AddParameter(DataValueAsStr(documentDataItem, 28)))

					sql.AddValue("[SOPSTATUS]", sql.AddParameter(DataValueAsStr(documentDataItem, 11)))
				End If

				If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then
					sql.AddValue("[ACCOUNT]", sql.AddParameterN(DataValueAsStr(documentDataItem, 14)), True)
					sql.AddValue("[ADDRESS]", sql.AddParameter(DataValueAsStr(documentDataItem, 15)))
					sql.AddValue("[AMOUNT]", sql.AddParameter(DataValueAsDecimal(documentDataItem, 4, 0@)))

					sql.AddValue("[POPSTATUS]", sql.AddParameter(DataValueAsStr(documentDataItem, 11)))
					sql.AddValue("[SOURCINGCOST]", sql.AddParameter(DataValueAsDecimal(documentDataItem, 18, 0@)))
				End If

				' Contact, location, nominal and sourcing columns apply only to distribution and
				' purchasing documents; SETTLEMENTAMOUNT and UPCOUNT are fixed at -1 and 1.
				If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST OrElse ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then
					sql.AddValue("[CONTACTCODE]", sql.AddParameterN(DataValueAsStr(documentDataItem, 16)))
					sql.AddValue("[LOCATION]", sql.AddParameterN(DataValueAsStr(documentDataItem, 19)))

					sql.AddValue("[NOMINAL]", sql.AddParameterN(DataValueAsStr(documentDataItem, 10)))
					sql.AddValue("[PERSON]", sql.AddParameter(DataValueAsStr(documentDataItem, 20)))
					sql.AddValue("[REQUIREDDATE]", sql.AddParameter(DataValueAsDate(documentDataItem, 12, False)))
					sql.AddValue("[SETTLEMENTAMOUNT]", sql.AddParameter(-1))
					sql.AddValue("[SOURCEREF]", sql.AddParameter(DataValueAsStr(documentDataItem, 22)))
					sql.AddValue("[UPCOUNT]", sql.AddParameter(1))
				End If

				sql.AddValue("[USERFIELD1]", sql.AddParameterN(DataValueAsStr(documentDataItem, 24)))
				sql.AddValue("[USERFIELD2]", sql.AddParameterN(DataValueAsStr(documentDataItem, 25)))
				sql.AddValue("[USERFIELD3]", sql.AddParameterN(DataValueAsStr(documentDataItem, 26)))

				sql.SelectIdentity()

				Dim documentId As Integer = ExecQuery(sql)

				' Writing back the ID and number lets callers, and the document event below, see
				' the stored row.
				documentDataItem.ISV(0, documentId)
				documentDataItem.ISV(1, docNum)

				' Accounting documents get no document event here; only the general event below.
				If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then QueueDocumentEvent(CType(documentDataItem, IPSFNetDataItem), Nothing, Nothing, -1)

				' The event object type follows the app mode, and in accounting mode also whether
				' the document went to hold.
				If documentId >= 0 Then
					Select Case ContextUtilities.Session.AppMode

						Case MELRETIXNetSystem.AppModes.APPMODE_ACC
							If Not holdDoc Then
								QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingDocument, PSFBO_Misc_Base.MELRETIXEventType.Insert, documentId, String.Empty)
							Else
								QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingHoldDocument, PSFBO_Misc_Base.MELRETIXEventType.Insert, documentId, String.Empty)
							End If

						Case MELRETIXNetSystem.AppModes.APPMODE_DIST
							QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.SalesDocument, PSFBO_Misc_Base.MELRETIXEventType.Insert, documentId, String.Empty)

						Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
							QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.PurchasingDocument, PSFBO_Misc_Base.MELRETIXEventType.Insert, documentId, String.Empty)
					End Select
				End If
			End Using
		Catch ex As Exception
			Call CUtils.TraceException(ex)
			ok = False
		Finally
			Call EndDocumentEventQueue(ok)
			Call EndEventQueue(ok)
		End Try
		' 18/02/2014 - Sage50
		If Not ok Then Errors.LogError(1414)
		Return ok
	End Function
End Class
