' Validates and retrieves documents and their related records for the documents business object.
' ValidateData dispatches each item by its data type and, for documents, by the session's
' application mode, and records a Validated flag so an item that has passed is not checked again.
' The private helpers check nominal split lines, clamp document number ranges and normalise detail
' status letters; each brackets its work with Errors.BeginUse and EndUse. The item and list
' accessors create data objects or lists and call CompleteTransaction(True) in a Finally block, so
' the transaction is completed even when the call throws. SeqControl and CanCreate read document
' type and user group settings through MelretixSqlHelper queries.
Imports System.EnterpriseServices
Imports System.Globalization
Imports NorriLia.SharedConstants

Partial Public Class PSFBO_Documents_Base
  Inherits MELRETIXBusinessObjectBase
  Implements IPSFBO_Documents_Base

#Region "Status Functions"

  ''' <summary>
  ''' Returns True straight away when not posting to the books, or when there are no live split
  ''' lines and no main nominal. Otherwise it makes sure at least one split exists, then checks in
  ''' order: one basis for every line, no zero split, valid nominal and account with posting rights
  ''' (only when the detail line is modified), unique splits, and a total that matches. The first
  ''' failure logs an error against lineNum and returns False. On success the first split's nominal
  ''' and account are copied back to the detail line.
  ''' </summary>
  Private Function ValidateNomSplits(
    ByVal lineNum As Integer,
      ByVal detailLine As IPSFNetDataItem) As Boolean

    '  Only validate nominal split data when posting to the books
    If Options.PostingDestination <> MELRETIXOpts_Documents.optPostingDestination.BOOKS Then
      ValidateNomSplits = True
      Exit Function
    End If

    ' The split list is freed in the Finally block, so every early exit below also releases it.
    Dim nomSplits As IPSFNetDataList = detailLine.AssocList(DataTypes.PSFDT_NOMSPLIT)

    Dim splitLine As IPSFNetDataItem = Nothing

    Try
      Errors.BeginUse()

      Dim mainAccountCode As String = DataValueAsStr(detailLine, 5)
      Dim firstSplitLine As IPSFNetDataItem = Nothing

      '  Set up data
      For Each candidateLine As IPSFNetDataItem In nomSplits
        ' Lines marked for deletion are ignored throughout. The first live line becomes the
        ' template for the basis check and is the line copied back to the detail at the end.
        If candidateLine.State <> DataStates.PSFDS_FORDELETION Then
          firstSplitLine = candidateLine
          Exit For
        End If
      Next

      Using docHelper As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base

        '  If there are no split lines, create a default line
        If firstSplitLine Is Nothing Then
          ' With no splits and no nominal on the line there is nothing to split, so the line
          ' passes.
          If String.IsNullOrWhiteSpace(mainAccountCode) Then
            ValidateNomSplits = True
            Exit Function
          End If
          ' Creates a default single split taking the whole line: 100 percent, basis "P", amount
          ' 0. The detail's field 5 goes into split field 7 and detail field 7 into split field 5;
          ' the copy-back at the end reverses this mapping.
          firstSplitLine = nomSplits.AddNew
          firstSplitLine.SetValue(7, mainAccountCode)
          firstSplitLine.SetValue(6, docHelper.Ledger(mainAccountCode))
          firstSplitLine.SetValue(5, detailLine.Value(7))
          firstSplitLine.SetValue(9, "P")
          firstSplitLine.SetValue(11, 0)
          firstSplitLine.SetValue(8, 100D)
        End If

        ' Taken after any AddNew, so the default line is counted. The count includes lines marked
        ' for deletion, which each loop skips by checking State.
        Dim newSplitCount As Integer = nomSplits.Count
        ' A blank basis defaults to "P" and is written back, so later reads see an explicit value.
        Dim splitBasis As String = DataValueAsStr(firstSplitLine, 9, "P")
        firstSplitLine.SetValue(9, splitBasis)

        '  Check all lines are split by same basis
        For n As Integer = 0 To newSplitCount - 1
          ' A blank basis on another line also reads as "P", so a blank line matches a "P" first
          ' line but not an amount-based one.
          If nomSplits.Item(n).State <> DataStates.PSFDS_FORDELETION AndAlso DataValueAsStr(nomSplits.Item(n), 9, "P") <> splitBasis Then
            Errors.LogError(1458, lineNum)
            ValidateNomSplits = False
            Exit Function
          End If
        Next n

        ' Any basis other than "P" is treated as amount-based, reading field 11 rather than field
        ' 8.
        Dim byPercent As Boolean = (splitBasis = "P")
        Dim splitTotal As Decimal = 0

        '  Validate each split line
        For n As Integer = 0 To newSplitCount - 1
          splitLine = nomSplits.Item(n)
          If splitLine.State <> DataStates.PSFDS_FORDELETION Then

            Dim splitValue As Decimal
            ' Only the field for the chosen basis keeps its value and the other is zeroed. For
            ' example, a 40 percent split is stored as field 8 = 40 and field 11 = 0.
            If byPercent Then
              splitValue = DataValueAsDecimal(splitLine, 8)
              splitLine.SetValue(11, 0D)
              splitLine.SetValue(8, splitValue)
            Else
              splitValue = DataValueAsDecimal(splitLine, 11)
              splitLine.SetValue(11, splitValue)
              splitLine.SetValue(8, 0D)
            End If
            splitTotal += splitValue

            '  Check for zero split
            If splitValue = 0 Then
              Errors.LogError(1459, lineNum)
              ValidateNomSplits = False
              Exit Function
            End If

            ' Nominal and account lookups run only for modified detail lines. Unmodified lines go
            ' straight to the uniqueness and total checks, using the ids already stored.
            If detailLine.Modified Then

              '  Get the database ID
              Dim splitLineDbId As Integer = DataValueAsInt(splitLine, 14, ContextUtilities.Session.ActiveDatabaseId)
              ' A negative database id means the session's active database, and the normalised id
              ' is written back into field 14.
              If splitLineDbId < 0 Then
                splitLineDbId = ContextUtilities.Session.ActiveDatabaseId
              End If
              splitLine.SetValue(14, splitLineDbId)

              '  Check the nominal can be posted to
              Dim nominalCode As String = DataValueAsStr(splitLine, 7)
              Dim splitNomId As Integer = DataValueAsInt(splitLine, 12, Integer.MinValue)
              Dim splitNomAccess As NominalAccessStatus
              ' Without a stored nominal id, the id comes from the code and access is checked by
              ' code. With an id, access is checked by id in the split's own database, and a blank
              ' code is filled in from that id.
              If splitNomId = Integer.MinValue Then
                splitNomId = docHelper.IdOfNominal(nominalCode)
                splitNomAccess = docHelper.CheckNominalAccess(SecurityCheckType.Post, nominalCode)
              Else
                If String.IsNullOrWhiteSpace(nominalCode) Then
                  nominalCode = docHelper.NominalCode(splitNomId, splitLineDbId)
                End If
                splitNomAccess = docHelper.CheckNominalAccess(SecurityCheckType.Post, String.Empty, splitNomId, splitLineDbId)
              End If
              ' The company of the nominal is passed to the posting permission check further down.
              Dim nomCompany As String = docHelper.CompanyFromNomId(ContextUtilities.Session.Database(splitLineDbId), splitNomId)

              ' Only an InvalidNominal status fails here; any other access status passes this
              ' point.
              If splitNomAccess = NominalAccessStatus.InvalidNominal Then
                Errors.LogError(1460, lineNum, n + 1, nominalCode)
                ValidateNomSplits = False
                Exit Function
              End If

              ' Writing back the resolved code and id lets the uniqueness check below compare ids
              ' rather than codes.
              splitLine.SetValue(7, nominalCode)
              splitLine.SetValue(12, splitNomId)

              '  Validate the nominal account 
              Dim ledger As String = docHelper.Ledger(splitNomId, splitLineDbId)

              Dim accountCode As String = DataValueAsStr(splitLine, 5)
              Dim accountId As Integer = DataValueAsInt(splitLine, 13, Integer.MinValue)

              '  If we got one
              If Not String.IsNullOrWhiteSpace(accountCode) OrElse accountId <> Integer.MinValue Then

                '  Validate the code and convert to id
                Using accountHelper As IPSFBO_Accounts = New PSFBO_Accounts
                  ' The account code is looked up within the ledger of the split's nominal and the
                  ' split's database.
                  If accountId = Integer.MinValue Then accountId = accountHelper.AccountId(ledger, accountCode, splitLineDbId)
                  If accountHelper.CheckAccount(accountId, splitLineDbId) = IsInUse.DoesNotExist Then
                    Errors.LogError(1461, lineNum, n + 1, accountCode)
                    ValidateNomSplits = False
                    Exit Function
                  End If
                End Using

                splitLine.SetValue(13, accountId)
                splitLine.SetValue(5, accountCode)
                splitLine.SetValue(6, ledger)
              End If

              '  Check the user can post to the nominal/account
              If UserCanPostToNominalAccount(nominalCode, accountCode, nomCompany, splitLineDbId) = False Then
                If Not String.IsNullOrWhiteSpace(accountCode) Then
                  Errors.LogError(1484, lineNum, n + 1, nominalCode, accountCode)
                Else
                  Errors.LogError(1485, lineNum, n + 1, nominalCode)
                End If
                ValidateNomSplits = False
                Exit Function
              End If

            End If
          End If

        Next

        FreeObject(splitLine, False)

        '  Check all splits are unique
        For n As Integer = 0 To newSplitCount - 2
          Dim splitLine1 As IPSFNetDataItem = nomSplits.Item(n)
          If splitLine1.State <> DataStates.PSFDS_FORDELETION Then
            Dim splitDB1 As Integer = DataValueAsInt(splitLine1, 14)
            If splitDB1 < 0 Then
              splitDB1 = ContextUtilities.Session.ActiveDatabaseId
            End If
            Dim splitNom1 As Integer = DataValueAsInt(splitLine1, 12)
            Dim splitAcc1 As Integer = DataValueAsInt(splitLine1, 13)

            For i As Integer = n + 1 To newSplitCount - 1
              Dim splitLine2 As IPSFNetDataItem = nomSplits.Item(i)
              If splitLine2.State <> DataStates.PSFDS_FORDELETION Then
                Dim splitDB2 As Integer = DataValueAsInt(splitLine2, 14)
                If splitDB2 < 0 Then
                  splitDB2 = ContextUtilities.Session.ActiveDatabaseId
                End If
                If splitDB2 = splitDB1 AndAlso DataValueAsInt(splitLine2, 12) = splitNom1 AndAlso DataValueAsInt(splitLine2, 13) = splitAcc1 Then
                  Errors.LogError(1462, lineNum)
                  ValidateNomSplits = False
                  Exit Function
                End If
              End If
            Next
          End If
        Next

        '  Check total split amount matches
        Dim totalAmount As Decimal
        ' Percent splits must total exactly 100. Amount splits must equal detail field 18 in the
        ' APPMODE_DIST mode and field 19 otherwise. The comparison is exact on Decimal, so 33.33 +
        ' 33.33 + 33.34 passes but 3 × 33.33 = 99.99 fails.
        If byPercent Then
          totalAmount = 100D
        ElseIf ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_DIST Then
          totalAmount = DataValueAsDecimal(detailLine, 18)
        Else
          totalAmount = DataValueAsDecimal(detailLine, 19)
        End If
        If splitTotal <> totalAmount Then
          Errors.LogError(1463, lineNum)
          ValidateNomSplits = False
          Exit Function
        End If

      End Using

      '  Copy the first split's nominal and account to the line
      detailLine.SetValue(5, firstSplitLine.Value(7))
      ' Detail field 5 receives split field 7 and detail field 7 receives split field 5, matching
      ' the mapping used when the default split was built.
      detailLine.SetValue(7, firstSplitLine.Value(5))

    Finally
      ' Runs on every early Exit Function as well, so EndUse always pairs with the BeginUse above.
      FreeObject(nomSplits, False)
      FreeObject(splitLine, False)
      Errors.EndUse()
    End Try
    ' Reached only when no check exited early.
    ValidateNomSplits = True

  End Function

  ''' <summary>
  ''' A null list counts as OK. For each row, an access group outside 0 to the session's
  ''' GroupAccessLevel logs error 1464 with the 1-based row number and marks the result recoverable.
  ''' The loop carries on so every row is still clamped, and it stops early once
  ''' Errors.ListLimitExceeded is set.
  ''' </summary>
  Private Function ValidateData_DocTypeRangeList(ByVal rangeList As IPSFNetDataList) As StatusUpdateResult
    ValidateData_DocTypeRangeList = StatusUpdateResult.OK
    Try
      Errors.BeginUse()
      If rangeList Is Nothing Then Exit Try
      For n As Integer = 0 To rangeList.Count - 1
        If Errors.ListLimitExceeded Then Exit For

        Dim rangeLine As IPSFNetDataItem = rangeList.Item(n)
        Dim accessGroup As Integer = DataValueAsInt(rangeLine, 1)
        If accessGroup < 0 OrElse accessGroup > ContextUtilities.Session.GroupAccessLevel Then
          Errors.LogError(1464, (n + 1), accessGroup)
          SetUpdateResult(ValidateData_DocTypeRangeList, StatusUpdateResult.RecoverableError)
        End If
        Dim rangeMin As Integer = DataValueAsInt(rangeLine, 2)
        Dim rangeMax As Integer = DataValueAsInt(rangeLine, 4)
        Dim rangeNext As Integer = DataValueAsInt(rangeLine, 3)

        ' Clamps in order: min, then max, then next. For example, min -5, max 3, next 10 becomes
        ' min 0, max 3, next 4. Min 10, max 5, next 0 becomes max 10 and next 10.
        If rangeMin < 0 Then rangeMin = 0
        If rangeMax < rangeMin Then rangeMax = rangeMin
        If rangeNext < rangeMin Then rangeNext = rangeMin
        If rangeNext > rangeMax Then rangeNext = rangeMax + 1

        rangeLine.SetValue(2, rangeMin)
        rangeLine.SetValue(3, rangeNext)
        rangeLine.SetValue(4, rangeMax)
      Next
    Catch ex As MelretixDataAccessLayerException
      TraceException(ex)
      Errors.LogException(ex)
      ValidateData_DocTypeRangeList = StatusUpdateResult.FatalError
    Catch ex As Exception
      TraceException(ex)
      Errors.LogException(ex, 1037)
      ValidateData_DocTypeRangeList = StatusUpdateResult.FatalError
    Finally
      Errors.EndUse()
    End Try
  End Function

  ''' <summary>
  ''' Outside the APPMODE_ACC mode it returns True and leaves the status untouched. Otherwise the
  ''' ByRef status is upper-cased and replaced from the nominal and account when it is blank, longer
  ''' than one character, or "H". It must then be one of N, O, R, H, D or P, and when posting to the
  ''' register an O or H becomes R.
  ''' </summary>
  Private Function ValidateDetailStatus(ByRef detailStatus As String, ByVal nominalCode As String, ByVal accountCode As String) As Boolean
    If ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
      ValidateDetailStatus = True
      Exit Function
    End If

    If detailStatus IsNot Nothing Then detailStatus = detailStatus.ToUpperInvariant()

    '  If the supplied status is not one character, or is an "H"
    '  status, get the actual status from the nominal account
    If String.IsNullOrWhiteSpace(detailStatus) OrElse detailStatus.Length > 1 OrElse detailStatus = "H" Then
      Using nomHelper As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base
        detailStatus = nomHelper.DetailStatus(nominalCode, accountCode)
      End Using
    End If

    '  Check a valid status
    If "NORHDP".IndexOf(detailStatus, StringComparison.OrdinalIgnoreCase) < 0 Then
      ValidateDetailStatus = False
      Exit Function
    End If

    '  Convert "O" and "H" status to "R" (registered) if posting to register
    If Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.REGISTER Then
      If detailStatus = "O" OrElse detailStatus = "H" Then detailStatus = "R"
    End If

    ValidateDetailStatus = True
  End Function

#End Region '  Status Functions

#Region "Child objects"

  ''' <summary>
  ''' GetPsDocument does the retrieval and the Finally completes the transaction even if it throws.
  ''' The overloads without fromHold pass False.
  ''' </summary>
  <AutoComplete()>
  Public Function Document(ByVal documentType As String, ByVal documentNumber As Integer, ByVal fromHold As Boolean) As IPSFNetDataItem Implements IPSFBO_Documents_Base.Document
    Try
      Return Me.GetPsDocument(documentType, documentNumber, fromHold)
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  <AutoComplete()>
  Public Function Document(ByVal documentType As String, ByVal documentNumber As Integer) As IPSFNetDataItem Implements IPSFBO_Documents_Base.Document
    Return Document(documentType, documentNumber, False)
  End Function

  <AutoComplete()>
  Public Function Document(ByVal documentId As Integer, ByVal fromHold As Boolean) As IPSFNetDataItem Implements IPSFBO_Documents_Base.Document
    Try
      Return Me.GetPsDocument(documentId, fromHold)
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  <AutoComplete()>
  Public Function Document(ByVal documentId As Integer) As IPSFNetDataItem Implements IPSFBO_Documents_Base.Document
    Return Document(documentId, False)
  End Function

  ''' <summary>
  ''' The same pattern is used by DocType, RecurringDocument and DocumentStatus: create an item of
  ''' the given class, initialise field 0 with the supplied key, set the state to OK, and complete
  ''' the transaction in Finally.
  ''' </summary>
  <AutoComplete()>
  Public Function InterimDocument(ByVal interimDocumentId As Integer) As IPSFNetDataItem Implements IPSFBO_Documents_Base.InterimDocument
    Try
      Dim objDataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_InterimDocument), False)
      objDataItem.InitValue(0, interimDocumentId)
      objDataItem.State = DataStates.PSFDS_OK
      Return objDataItem
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  <AutoComplete()>
  Public Function DocType(ByVal documentType As String) As IPSFNetDataItem Implements IPSFBO_Documents_Base.DocType
    Try
      Dim objDataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_DocumentType), False)
      objDataItem.InitValue(0, documentType)
      objDataItem.State = DataStates.PSFDS_OK
      Return objDataItem
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  ''' <summary>
  ''' The list getters trace any exception and rethrow it. The shorter overloads pass an empty
  ''' filter or order and SecurityAccessFilter.ShowAll.
  ''' </summary>
  <AutoComplete()>
  Public Function DocTypeList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Documents_Base.DocTypeList
    Try
      Return CreateNewDataList(GetType(PSFCL_DocumentTypes), filter, order, False, securityFilter)
    Catch ex As Exception
      TraceException(ex)
      Throw
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  <AutoComplete()>
  Public Function DocTypeList() As IPSFNetDataList Implements IPSFBO_Documents_Base.DocTypeList
    Return DocTypeList(String.Empty, String.Empty, SecurityAccessFilter.ShowAll)
  End Function

  <AutoComplete()>
  Public Function DocTypeList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Documents_Base.DocTypeList
    Return DocTypeList(filter, order, SecurityAccessFilter.ShowAll)
  End Function

  <AutoComplete()>
  Public Function DocTypeList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Documents_Base.DocTypeList
    Return DocTypeList(filter, String.Empty, SecurityAccessFilter.ShowAll)
  End Function

  <AutoComplete()>
  Public Function InterimDocumentList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Documents_Base.InterimDocumentList
    Try
      Return CreateNewDataList(GetType(PSFCL_InterimDocuments), filter, order, False, securityFilter)
    Catch ex As Exception
      TraceException(ex)
      Throw
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  <AutoComplete()>
  Public Function InterimDocumentList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Documents_Base.InterimDocumentList
    Return InterimDocumentList(filter, order, SecurityAccessFilter.ShowAll)
  End Function

  <AutoComplete()>
  Public Function InterimDocumentList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Documents_Base.InterimDocumentList
    Return InterimDocumentList(filter, String.Empty, SecurityAccessFilter.ShowAll)
  End Function

  <AutoComplete()>
  Public Function InterimDocumentList() As IPSFNetDataList Implements IPSFBO_Documents_Base.InterimDocumentList
    Return InterimDocumentList(String.Empty, String.Empty, SecurityAccessFilter.ShowAll)
  End Function

  <AutoComplete()>
  Public Function RecurringDocument(ByVal nameOfDocument As String) As IPSFNetDataItem Implements IPSFBO_Documents_Base.RecurringDocument
    Try
      Dim objDataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_RecurringDocument), False)
      objDataItem.InitValue(0, nameOfDocument)
      objDataItem.State = DataStates.PSFDS_OK
      Return objDataItem
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  <AutoComplete()>
  Public Function RecurringDocumentList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Documents_Base.RecurringDocumentList
    Try
      Return CreateNewDataList(GetType(PSFCL_RecurringDocuments), filter, order, False, securityFilter)
    Catch ex As Exception
      TraceException(ex)
      Throw
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  <AutoComplete()>
  Public Function RecurringDocumentList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Documents_Base.RecurringDocumentList
    Return RecurringDocumentList(filter, order, SecurityAccessFilter.ShowAll)
  End Function

  <AutoComplete()>
  Public Function RecurringDocumentList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Documents_Base.RecurringDocumentList
    Return RecurringDocumentList(filter, String.Empty, SecurityAccessFilter.ShowAll)
  End Function


  <AutoComplete()>
  Public Function DocumentStatus(ByVal documentStatusCode As String) As IPSFNetDataItem Implements IPSFBO_Documents_Base.DocumentStatus
    Try
      Dim objDataItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_DocumentStatus), False)
      objDataItem.InitValue(0, documentStatusCode)
      objDataItem.State = DataStates.PSFDS_OK
      Return objDataItem
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  <AutoComplete()>
  Public Function DocumentStatusList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Documents_Base.DocumentStatusList
    Try
      Return CreateNewDataList(GetType(PSFCL_DocumentStatuses), filter, order, False, securityFilter)
    Catch ex As Exception
      TraceException(ex)
      Throw
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  <AutoComplete()>
  Public Function DocumentStatusList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Documents_Base.DocumentStatusList
    Return DocumentStatusList(filter, order, SecurityAccessFilter.ShowAll)
  End Function

  <AutoComplete()>
  Public Function DocumentStatusList() As IPSFNetDataList Implements IPSFBO_Documents_Base.DocumentStatusList
    Return DocumentStatusList(String.Empty, String.Empty, SecurityAccessFilter.ShowAll)
  End Function

  <AutoComplete()>
  Public Function DetailList(ByVal detailLineIds As String,
            ByVal order As String,
            ByVal fromHold As Boolean,
            ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Documents_Base.DetailList
    Try
      Dim mainFilter As String = String.Empty
      ' Each comma-separated entry is trimmed and parsed as an invariant-culture Long. The filter
      ' is rebuilt from the parsed numbers, so it contains only digits and commas; for example
      ' "12, 7" becomes "[ID] IN (12,7)". An empty or non-numeric entry such as in "1,,2" throws
      ' ArgumentException, which the Catch traces and rethrows. A blank id list applies no filter.
      If Not String.IsNullOrWhiteSpace(detailLineIds) Then
        '  Only accept a list of numeric ids
        Dim idValues As New List(Of String)
        For Each idText As String In detailLineIds.Split(","c)
          Dim idValue As Long
          If Not Long.TryParse(idText.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, idValue) Then
            Throw New ArgumentException("The detail line id list is not valid.", "detailLineIds")
          End If
          idValues.Add(idValue.ToString(CultureInfo.InvariantCulture))
        Next
        mainFilter = String.Format("[ID] IN ({0})", String.Join(",", idValues))
      End If
      Return CreateNewDataList(GetType(PSFCL_DocumentDetails), mainFilter, order, fromHold, securityFilter)
    Catch ex As Exception
      TraceException(ex)
      Throw
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  <AutoComplete()>
  Public Function DetailList(ByVal detailLineIds As String) As IPSFNetDataList Implements IPSFBO_Documents_Base.DetailList
    Return DetailList(detailLineIds, String.Empty, False, SecurityAccessFilter.ShowAll)

  End Function

  ''' <summary>
  ''' In the APPMODE_ACC mode it reads RANGETYPE for the document type (one row at most) and maps A,
  ''' C and R, so any other value or no row gives None. The APPMODE_DIST and APPMODE_PURCH modes
  ''' always give Automatic, and any other mode fails with message 1036. Failures are only recorded
  ''' inside the Try and thrown after it, once the SQL helper has been disposed.
  ''' </summary>
  Public Function SeqControl(ByVal documentType As String) As SeqControlTypes Implements IPSFBO_Documents_Base.SeqControl

    Dim OK As Boolean = True
    Dim sRetVal As SeqControlTypes = SeqControlTypes.None
    Dim errMess As String = String.Empty

    Try
      Select Case ContextUtilities.Session.AppMode
        Case MELRETIXNetSystem.AppModes.APPMODE_ACC
          Using sqh As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
            sqh.NoTableLocks = True

            Dim range As String

            '  Query the range type
            sqh.AddStatement()
            sqh.SetLimit(1)
            sqh.AddTable(DocTypeTable)
            sqh.AddField("[RANGETYPE]")
            sqh.AddStatementPredicate("[DOCTYPE]=" & sqh.AddParameter(documentType))
            range = QueryDataItemString(sqh)

            '  Select the return range. 
            Select Case range
              Case "A"
                sRetVal = SeqControlTypes.Automatic
              Case "C"
                sRetVal = SeqControlTypes.Controlled
              Case "R"
                sRetVal = SeqControlTypes.Ranged
              Case Else
                sRetVal = SeqControlTypes.None
            End Select
          End Using

        Case MELRETIXNetSystem.AppModes.APPMODE_DIST, MELRETIXNetSystem.AppModes.APPMODE_PURCH
          sRetVal = SeqControlTypes.Automatic

        Case Else
          errMess = MELRETIXErrors.FormatMessage(1036)
          OK = False
      End Select

    Catch ex As Exception
      TraceException(ex)
      errMess = ex.Message
      OK = False
      '  OK=False ensures we issue an error after we've released our resources
    End Try

    ' Only the message text is passed on; the original exception object is not attached.
    ' CompleteTransaction is reached only on success.
    If OK = False Then Throw New MelretixExceptionBase(errMess)
    CompleteTransaction(True)
    Return sRetVal
  End Function

  <AutoComplete()>
  Public Function DocumentList(ByVal filter As String, ByVal order As String, ByVal fromHold As Boolean, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Documents_Base.DocumentList
    Try
      Return CreateNewDataList(GetType(PSFCL_Documents), filter, order, fromHold, securityFilter)
    Catch ex As Exception
      TraceException(ex)
      Throw
    Finally
      CompleteTransaction(True)
    End Try
  End Function

  <AutoComplete()>
  Public Function DocumentList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Documents_Base.DocumentList
    Return DocumentList(filter, String.Empty, False, SecurityAccessFilter.ShowAll)
  End Function

  <AutoComplete()>
  Public Function DocumentList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Documents_Base.DocumentList
    Return DocumentList(filter, order, False, SecurityAccessFilter.ShowAll)
  End Function


  ''' <summary>
  ''' A null list logs 1041 and is fatal, and an empty list is OK. Every item is validated even
  ''' after one fails, with each result merged through SetUpdateResult.
  ''' </summary>
  <AutoComplete()>
  Public Overrides Function ValidateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult
    Errors.BeginUse()
    Try
      If dataList Is Nothing Then
        Errors.LogError(1041)
        Return StatusUpdateResult.FatalError
      End If
      '  No data is not an error
      If dataList.Count = 0 Then Return StatusUpdateResult.OK
      ValidateData = StatusUpdateResult.OK
      For n As Integer = 0 To dataList.Count - 1
        SetUpdateResult(ValidateData, ValidateData(dataList.Item(n)))
      Next
    Finally
      Errors.EndUse()
    End Try
  End Function


  ''' <summary>
  ''' The result starts as FatalError, so any early exit reports fatal. The order is: reset the
  ''' cache, reject a missing item or one in an error, unavailable or unset state, check the item
  ''' can still be updated, skip items already validated, then dispatch by data type.
  ''' </summary>
  <AutoComplete()>
  Public Overrides Function ValidateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult

    ValidateData = StatusUpdateResult.FatalError
    Errors.BeginUse()

    Try
      '  Clear the cache
      ResetCache()

      '  Is the object valid?
      If dataItem Is Nothing Then
        Errors.LogError(1043)
        Exit Function
      End If

      '  Do we have data?
      If dataItem.State = DataStates.PSFDS_ERROR OrElse dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse dataItem.State = DataStates.PSFDS_NOTSET Then
        Errors.LogError(1063, dataItem.DataType, dataItem.State)
        Exit Function
      End If

      '  Check the data is not posted
      CheckObjectUpdateableState(dataItem)

      '  If we've done this before, then nothing more to do
      If dataItem.Validated = True Then
        Return StatusUpdateResult.OK
      End If

      '  What to do...
      Select Case dataItem.DataType
        Case DataTypes.PSFDT_DOCUMENT
          ' The cache is preloaded only for documents, after the ResetCache at the start. A
          ' document in an application mode other than these three keeps the FatalError result and
          ' no error is logged.
          PreloadCache(dataItem)
          Select Case ContextUtilities.Session.AppMode
            Case MELRETIXNetSystem.AppModes.APPMODE_ACC
              ValidateData = ValidateData_MELRETIXDoc_Accounting(dataItem)
            Case MELRETIXNetSystem.AppModes.APPMODE_DIST
              ValidateData = ValidateData_MELRETIXDoc_Sales(dataItem)
            Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
              ValidateData = ValidateData_MELRETIXDoc_Purchasing(dataItem)
          End Select

        Case DataTypes.PSFDT_DOCRECUR
          ValidateData = ValidateData_RecurringDoc(dataItem)

        Case DataTypes.PSFDT_DOCTYPE
          ValidateData = ValidateData_DocType(dataItem)

        Case DataTypes.PSFDT_INTERIMDOC
          ValidateData = ValidateData_InterimDoc(dataItem)

        Case Else
          Errors.LogError(1044, dataItem.DataType)
      End Select
      ' Only a fully OK result sets Validated, so an item that failed is validated again on the
      ' next call.
      dataItem.Validated = (ValidateData = StatusUpdateResult.OK)
    Finally
      Errors.EndUse()
      CompleteTransaction(True)
    End Try
  End Function
#End Region '  Child Objects

  ''' <summary>
  ''' Created on first read and kept in _options for later reads; CompleteTransaction is called on
  ''' every read.
  ''' </summary>
  Public ReadOnly Property Options() As MELRETIXOpts_Documents Implements IPSFBO_Documents_Base.Options
    Get
      If _options Is Nothing Then _options = New MELRETIXOpts_Documents
      CompleteTransaction(True)
      Return _options
    End Get
  End Property


  ''' <summary>
  ''' In the APPMODE_ACC mode it reads INPUTALLOWED for the document type and returns no status.
  ''' Otherwise it reads ALLOWCREATE and INITIALSTATUS for the user group, inner joined to a row for
  ''' the same group, type and status with ALLOCATE "Y" and VIEWDOC "A", so no matching row means no
  ''' creation. Exceptions are traced and swallowed, which leaves the answer False.
  ''' </summary>
  <AutoComplete()>
  Public Function CanCreate(ByVal documentType As String, ByRef initialStatus As String) As Boolean Implements IPSFBO_Documents_Base.CanCreate
    Dim status As String = String.Empty
    Dim canDoIt As Boolean = False

    Try
      Using sql As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
        sql.NoTableLocks = True
        sql.AddStatement()
        sql.AddStatementPredicate("[MU].[DOCTYPE]=" & sql.AddParameter(documentType))
        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then
          sql.AddTable(DocTypeTable, "[MU]")
          sql.AddField("[MU].[INPUTALLOWED] [F1]" _
              & ",NULL [F2]")
          ' A group access level of 9 or above sees document types at every ACCESS level.
          If ContextUtilities.Session.GroupAccessLevel < 9 Then
            sql.AddStatementPredicate("[MU].[ACCESS]<=" & sql.AddParameter(ContextUtilities.Session.GroupAccessLevel))
          End If
        Else
          sql.AddTable("[MP_DOCUSER]", "[MU]")

          sql.AddField("[MU].[ALLOWCREATE] [F1]" _
            & ",[MU].[INITIALSTATUS] [F2]")

          sql.AddJoin(MelretixSqlHelper.JoinType.Inner, "[DP_DOCUSERSTATUS]", "[DU]")
          sql.AddJoinPredicate(String.Format("[DU].[SQSUSERGROUP]={0} AND [DU].[DOCTYPE]={1} AND [DU].[POPSTATUS]=[MU].[INITIALSTATUS] AND [DU].[ALLOCATE]={2} AND [DU].[VIEWDOC]={3}", sql.AddParameter(ContextUtilities.Session.UserGroup), sql.AddParameter(documentType), sql.AddParameter("Y"), sql.AddParameter("A")))

          sql.AddStatementPredicate("[MU].[SQSUSERGROUP]=" & sql.AddParameter(ContextUtilities.Session.UserGroup))
        End If
        Using ds As DataSet = QueryDataSet(sql, "TBL")
          canDoIt = DsFieldBoolean(ds, "F1")
          status = DsFieldString(ds, "F2")
        End Using

      End Using
    Catch ex As Exception
      TraceException(ex)
    Finally
      CompleteTransaction(True)
    End Try

    '  Ensure we have a status for transactional purchase/sales documents
    If String.IsNullOrWhiteSpace(status) AndAlso ContextUtilities.Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then canDoIt = False

    ' initialStatus is written only when creation is allowed; otherwise the caller's value is left
    ' unchanged.
    If canDoIt Then initialStatus = status
    Return canDoIt
  End Function

End Class
