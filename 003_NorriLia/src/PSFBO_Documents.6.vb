' Writes the changes on an existing account business document's detail lines back to the live or
' hold tables, in accounts mode only. Each detail line in the OK state that is modified, or every
' such line when the period changed, gets one parameterised UPDATE. That UPDATE sets only the
' changed columns, plus period, date, status and allocation adjustments, and the line's change
' event is queued. The line's userfield value rows are then inserted, updated or deleted. All
' statements collect in one SQL helper and run in a single ExecQuery call at the end. Failures
' inside the main block are logged rather than thrown, and the Boolean result reports whether none
' occurred.
#Region "Imports"

Imports System.Runtime.InteropServices.Marshal
Imports PSF.AllErrors
Imports PSF.CommonCollectionErrors
Imports PSF.DataTypes
Imports PSF.TypeOfEvent
Imports PSF.Utils
Imports PSF.UnRegistration.Public
Imports PSF.Constants
Imports PSF.BOResults
Imports PSF.PostErrors
Imports PSF.IGridResources
Imports PSFNet.PSF_Helper_Classes
Imports PSF.DataAccess.Providers.SqlServer.Sage.PSFParameters
Imports PsfSqlClient.PsfSqlClient
Imports System.Data.SqlClient

#End Region

Partial Public Class PSFBO_Documents
  Inherits PSFBO_Documents_Base
  Implements IPSFBO_Authorisation, IPSFBO_Documents

#Region "Private Methods"

  ''' <summary>Updates PSF system when an existing account business document is being change.</summary>
  ''' <param name="documentDataItem">This is the data item on which all the current index field(s) are set.
  ''' </param>
  ''' <returns>Boolean indicating success of update.</returns>
  ''' <remarks></remarks>
  Private Function UpdatePSFDetails_Acc(ByVal documentDataItem As IPSFNetDataItem, ByVal periodHasChanged As Boolean) As Boolean

    'This is the business document detail list
    Dim bDetailList As IPSFNetDataList
    'Iterator variable
    Dim iDetailDataIterator As Integer
    'Data item within business document detail datalist
    Dim bDetailDataItem As IPSFNetDataItem
    'Records document posting result
    Dim ok As Boolean = True
    'Is this a posting from a hold file
    Dim blnFromHold As Boolean

    'Complain as necessary if we are not in the correct state.
    If Not documentDataItem.HasSession Then Throw New MelretixNullSessionStateException(TypeName(documentDataItem))
    ' Detail changes are only written in accounts mode; any other mode throws before anything is
    ' sent.
    If Session.AppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
      Throw New MelretixInvalidModeException(MELRETIXErrors.FormatMessage(1009, Session.AppMode))
    End If

    ' Both the HOLD and TEMPLATE destinations count as hold postings; the flag selects the hold
    ' detail and userfield tables, the hold event type, and marks the detail list FromHold.
    blnFromHold = (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.HOLD) OrElse _
        (Options.PostingDestination = MELRETIXOpts_Documents.optPostingDestination.TEMPLATE)

    ' BeginUse is paired with EndUse in the Finally block, so the error scope is closed even when
    ' an exception is caught below.
    Errors.BeginUse()
    Try
      Dim newStatus As String
      Dim bYear As String, bPeriod As String
      ' Year and period come from header fields 7 and 6; they are written to a line only when
      ' periodHasChanged is set.
      bYear = CUtils.DataValueAsStr(documentDataItem, 7)
      bPeriod = CUtils.DataValueAsStr(documentDataItem, 6)
      'Check if register has been printed
      Dim postingToRegister As Boolean = False
      ' The period check decides whether this year and period are a register period, which drives
      ' the forced detail status further down; the Using block disposes the periods object
      ' straight after.
      Using bPeriodObj As IPSFBO_Periods_Base = New PSFBO_Periods_Base
        If bPeriodObj.CheckPeriod(bYear, bPeriod, True) = PSFBO_Periods_Base.PeriodTypes.Register Then
          postingToRegister = True
        End If
      End Using
      'Has the document date changed
      Dim dateHasChanged As Boolean = documentDataItem.ValueHasChanged(5)
      ' Header field 5 is the document date, written to DOCDATE only when it changed; detail field
      ' 5, used later, is the nominal instead.
      Dim bdate As Date = CUtils.DataValueAsDate(documentDataItem, 5)

      'Get at the business document detail data list
      bDetailList = documentDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
      'Allow for document from hold print or reset
      If blnFromHold Then bDetailList.FromHold = True

      'Loop round the data items in the business document detail data list
      'and update as necessary
      Dim XRefChanged As Boolean = False
      ' One helper accumulates every statement for every line, and nothing built here is executed
      ' until ExecQuery at the end, so an exception while building leaves all queued statements
      ' unsent.
      Using mySqlCommand As New MelretixSqlHelper(Session.ActiveDatabase)
        'Useful to have a nominals object to hand
        Using bNominals As IPSFBO_Nominals_Base = New PSFBO_Nominals_Base
          mySqlCommand.NoAutoValueParameters = True
          For iDetailDataIterator = 1 To bDetailList.Count
            If Not ok Then Exit For
            ' The loop counter is 1-based while Item is 0-based, hence the minus one.
            bDetailDataItem = bDetailList.Item(iDetailDataIterator - 1)
            ' Only lines already stored and in the OK state are handled; lines in any other state
            ' are skipped entirely.
            Select Case bDetailDataItem.State
              Case DataStates.PSFDS_OK
                If Not Options.PostingFromHold Then
                  ' The comment data is saved before the field 49 change test further down, so a
                  ' new value in field 49 is seen there and written to COMMID.
                  MELRETIXBusinessObjectBase.SaveCommentData(bDetailDataItem, 49)
                End If
                ' The original value of field 0 is used as the row key, so the WHERE clause, the
                ' queued event and new userfield rows all refer to the stored row ID.
                Dim lDetailID As Integer = CUtils.DataOriginalValueAsInt(bDetailDataItem, 0)
                ' A period change forces an update of every OK line, even unmodified ones, so each
                ' line's YEARCODE and PERIOD follow the header.
                If periodHasChanged OrElse bDetailDataItem.Modified Then
                  'Start an update statement
                  mySqlCommand.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                  mySqlCommand.AddTable(PSFBO_Documents_Base.DetailTable(blnFromHold))
                  mySqlCommand.AddStatementPredicate("[ID]=" & mySqlCommand.AddParameter(lDetailID))
                  ' The input date and time are SQL expressions evaluated on the server rather
                  ' than parameters; style 106 gives text such as "05 Mar 2021".
                  If Not Options.PreserveInputDate Then
                    mySqlCommand.AddValue("[INPUTDATE]", "convert(nvarchar(11),getdate(),106)")
                    mySqlCommand.AddValue("[INPUTTIME]", "getdate()")
                  End If
                  If periodHasChanged Then
                    mySqlCommand.AddValue("[YEARCODE]", mySqlCommand.AddParameterN(bYear))
                    mySqlCommand.AddValue("[PERIOD]", mySqlCommand.AddParameterN(bPeriod))
                  End If
                  If dateHasChanged Then
                    mySqlCommand.AddValue("[DOCDATE]", mySqlCommand.AddParameter(bdate))
                  End If
                  'Add those fields required for update
                  If bDetailDataItem.ValueHasChanged(49) Then mySqlCommand.AddValue("[COMMID]", mySqlCommand.AddParameter(CUtils.DataValueAsInt(bDetailDataItem, 49)))
                  If bDetailDataItem.ValueHasChanged(9) Then mySqlCommand.AddValue("[DESCRIPTION]", mySqlCommand.AddParameter(CUtils.DataValueAsStr(bDetailDataItem, 9)))
                  If bDetailDataItem.ValueHasChanged(10) Then mySqlCommand.AddValue("[DUEDATE]", mySqlCommand.AddParameter(CUtils.DataValueAsDate(bDetailDataItem, 10, False)))
                  If bDetailDataItem.ValueHasChanged(17) Then mySqlCommand.AddValue("[TAXTYPE]", mySqlCommand.AddParameterN(CUtils.DataValueAsStr(bDetailDataItem, 17)))
                  If bDetailDataItem.ValueHasChanged(40) Then mySqlCommand.AddValue("[USERFIELD1]", mySqlCommand.AddParameterN(CUtils.DataValueAsStr(bDetailDataItem, 40)))
                  If bDetailDataItem.ValueHasChanged(41) Then mySqlCommand.AddValue("[USERFIELD2]", mySqlCommand.AddParameterN(CUtils.DataValueAsStr(bDetailDataItem, 41)))
                  If bDetailDataItem.ValueHasChanged(42) Then mySqlCommand.AddValue("[USERFIELD3]", mySqlCommand.AddParameterN(CUtils.DataValueAsStr(bDetailDataItem, 42)))
                  If bDetailDataItem.ValueHasChanged(48) Then mySqlCommand.AddValue("[AUTHUSER]", mySqlCommand.AddParameterN(CUtils.DataValueAsStr(bDetailDataItem, 48)))
                  ' When the nominal changes, the LEDGER column is derived from it through the
                  ' nominals object, so the two columns are always written together.
                  If bDetailDataItem.ValueHasChanged(5) Then
                    Dim newNominal As String = CUtils.DataValueAsStr(bDetailDataItem, 5)
                    'Add the details
                    mySqlCommand.AddValue("[NOMINAL]", mySqlCommand.AddParameter(newNominal))
                    'Set the ledger code in the DB row
                    mySqlCommand.AddValue("[LEDGER]", mySqlCommand.AddParameterN(bNominals.Ledger(newNominal)))
                  End If
                  If bDetailDataItem.ValueHasChanged(7) Then mySqlCommand.AddValue("[ACCOUNT]", mySqlCommand.AddParameterN(CUtils.DataValueAsStr(bDetailDataItem, 7)))

                  ' Status rule: a register period forces "R", and a non-register period turns "R"
                  ' back into "O", while other statuses are kept. For example, "R" in an ordinary
                  ' period becomes "O", and SetValue makes the check below see the change and
                  ' write it.
                  newStatus = CUtils.DataValueAsStr(bDetailDataItem, 14)
                  If postingToRegister AndAlso newStatus <> "R" Then
                    newStatus = "R"
                    bDetailDataItem.SetValue(14, newStatus)
                  ElseIf Not postingToRegister AndAlso newStatus = "R" Then
                    newStatus = "O"
                    bDetailDataItem.SetValue(14, newStatus)
                  End If
                  If bDetailDataItem.ValueHasChanged(14) Then mySqlCommand.AddValue("[DETAILSTATUS]", mySqlCommand.AddParameter(newStatus))
                  If bDetailDataItem.ValueHasChanged(31) Then mySqlCommand.AddValue("[DISCOUNT]", mySqlCommand.AddParameter(CUtils.DataValueAsDecimal(bDetailDataItem, 31)))
                  ' Cross-reference ledger and account are written only when a cross-reference
                  ' mode is active; otherwise changes to fields 47 and 46 are ignored.
                  If Options.XRefMode <> MELRETIXOpts_Documents.optXRefMode.None Then
                    If bDetailDataItem.ValueHasChanged(47) Then
                      mySqlCommand.AddValue("[XLEDGER]", mySqlCommand.AddParameter(CUtils.DataValueAsStr(bDetailDataItem, 47)))
                    End If
                    If bDetailDataItem.ValueHasChanged(46) Then
                      mySqlCommand.AddValue("[XACCOUNT]", mySqlCommand.AddParameter(CUtils.DataValueAsStr(bDetailDataItem, 46)))
                    End If
                  End If
                  If bDetailDataItem.ValueHasChanged(38) Then mySqlCommand.AddValue("[PAYLIST]", mySqlCommand.AddParameter(CUtils.DataValueAsStr(bDetailDataItem, 38)))

                  ' With direct allocation, statuses other than "O" and "N" write only the changed
                  ' allocation fields. "O" and "N" lines always get allocation 0, a minimum
                  ' HIGHDATE and empty year and period. Because newStatus is taken after the
                  ' register rule, a line moved from "R" to "O" is cleared.
                  If Options.DirectAllocation Then
                    If newStatus <> "O" AndAlso newStatus <> "N" Then
                      Dim newAllocation As Integer = CUtils.DataValueAsInt(bDetailDataItem, 29)
                      If bDetailDataItem.ValueHasChanged(29) Then mySqlCommand.AddValue("[ALLOCATION]", mySqlCommand.AddParameter(newAllocation))
                      If bDetailDataItem.ValueHasChanged(33) Then mySqlCommand.AddValue("[HIGHDATE]", mySqlCommand.AddParameter(CUtils.DataValueAsDate(bDetailDataItem, 33, False)))
                      If bDetailDataItem.ValueHasChanged(35) Then mySqlCommand.AddValue("[HIGHYEAR]", mySqlCommand.AddParameterN(CUtils.DataValueAsStr(bDetailDataItem, 35)))
                      If bDetailDataItem.ValueHasChanged(34) Then mySqlCommand.AddValue("[HIGHPERIOD]", mySqlCommand.AddParameterN(CUtils.DataValueAsStr(bDetailDataItem, 34)))
                    Else
                      Trace.WriteLine("Allocation being cleared on line " & iDetailDataIterator, TraceCategory)
                      mySqlCommand.AddValue("[ALLOCATION]", mySqlCommand.AddParameter(0))
                      mySqlCommand.AddValue("[HIGHDATE]", mySqlCommand.AddParameter(Date.MinValue))
                      mySqlCommand.AddValue("[HIGHYEAR]", mySqlCommand.AddParameterN(String.Empty))
                      mySqlCommand.AddValue("[HIGHPERIOD]", mySqlCommand.AddParameterN(String.Empty))
                    End If
                  End If
                  If bDetailDataItem.ValueHasChanged(23) Then mySqlCommand.AddValue("[VALUE]", mySqlCommand.AddParameter(CUtils.DataValueAsDecimal(bDetailDataItem, 23)))
                  If bDetailDataItem.ValueHasChanged(24) Then mySqlCommand.AddValue("[NOMCURRENCY]", mySqlCommand.AddParameter(CUtils.DataValueAsDecimal(bDetailDataItem, 24)))
                  If bDetailDataItem.ValueHasChanged(21) Then mySqlCommand.AddValue("[ACCCURRENCY]", mySqlCommand.AddParameter(CUtils.DataValueAsDecimal(bDetailDataItem, 21)))
                  If bDetailDataItem.ValueHasChanged(22) Then mySqlCommand.AddValue("[DOCCURRENCY]", mySqlCommand.AddParameter(CUtils.DataValueAsDecimal(bDetailDataItem, 22)))
                  If bDetailDataItem.ValueHasChanged(25) Then mySqlCommand.AddValue("[USERVALUE]", mySqlCommand.AddParameter(CUtils.DataValueAsDecimal(bDetailDataItem, 25)))
                  ' The event type follows the hold flag, so hold postings raise hold-detail
                  ' change events keyed by the same detail ID.
                  If Not blnFromHold Then
                    QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingDetail, PSFBO_Misc_Base.MELRETIXEventType.Change, lDetailID, String.Empty)
                  Else
                    QueueEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.AccountingHoldDetail, PSFBO_Misc_Base.MELRETIXEventType.Change, lDetailID, String.Empty)
                  End If
                  ' XRefChanged records that at least one statement was queued, and it alone
                  ' decides whether ExecQuery runs.
                  XRefChanged = True
                End If

                ' Userfield values are processed for every OK line, whether or not the line's own
                ' UPDATE was built above. New rows are inserted against the detail ID, modified
                ' rows get only their value updated, and rows marked for deletion are deleted by
                ' original ID.
                For Each duvDataItem As IPSFNetDataItem In bDetailDataItem.AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE)
                  Select Case duvDataItem.State
                    Case DataStates.PSFDS_NEW
                      'Need to add a new userfield valuerow
                      mySqlCommand.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                      mySqlCommand.AddTable(PSFBO_Documents_Base.DetailUserfieldValueTable(blnFromHold))
                      mySqlCommand.AddValue("[DETAIL_ID]", mySqlCommand.AddParameter(lDetailID))
                      mySqlCommand.AddValue("[USERFIELD_ID]", mySqlCommand.AddParameter(CUtils.DataValueAsInt(duvDataItem, 2)))
                      mySqlCommand.AddValue("[USERFIELD_VALUE]", mySqlCommand.AddParameter(CUtils.DataValueAsStr(duvDataItem, 3)))
                      ' Field 1 of the userfield item is set to the detail ID just used for the
                      ' DETAIL_ID column, keeping the in-memory item consistent with the inserted
                      ' row.
                      duvDataItem.ISV(1, lDetailID)
                      XRefChanged = True
                    Case DataStates.PSFDS_OK
                      If duvDataItem.Modified Then
                        'The value has changed
                        mySqlCommand.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                        mySqlCommand.AddTable(PSFBO_Documents_Base.DetailUserfieldValueTable(blnFromHold))
                        mySqlCommand.AddStatementPredicate("[ID]=" & mySqlCommand.AddParameter(CUtils.DataOriginalValueAsInt(duvDataItem, 0)))
                        mySqlCommand.AddValue("[USERFIELD_VALUE]", mySqlCommand.AddParameter(CUtils.DataValueAsStr(duvDataItem, 3)))
                        'no changes to ISV0 or ISV1
                        XRefChanged = True
                      End If
                    Case DataStates.PSFDS_FORDELETION
                      mySqlCommand.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                      mySqlCommand.AddTable(PSFBO_Documents_Base.DetailUserfieldValueTable(blnFromHold))
                      mySqlCommand.AddStatementPredicate("[ID]=" & mySqlCommand.AddParameter(CUtils.DataOriginalValueAsInt(duvDataItem, 0)))
                      'no changes to ISV0 or ISV1 (while deleting would be nice, we don't want to miss another row needing insert)
                      XRefChanged = True
                  End Select
                Next duvDataItem
            End Select
          Next iDetailDataIterator
          ' All queued line updates and userfield changes for the document go to the database in
          ' this single call.
          If XRefChanged Then ExecQuery(mySqlCommand)
        End Using
      End Using

    Catch ex As MelretixDataAccessLayerException
      ' Data-access failures are traced and logged, and the result becomes False instead of the
      ' exception propagating.
      CUtils.TraceException(ex)
      ok = False
      Errors.LogException(ex)
      ' For data-access exceptions the deadlock marker is searched in the inner exception's
      ' message, case-insensitively, and a match is recorded in _deadLockError.
      If ex.InnerException.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then
        _deadLockError = True
      End If
    Catch ex As Exception
      CUtils.TraceException(ex)
      ok = False
      ' Other exceptions are logged with message 1037, and here the deadlock marker is searched in
      ' the exception's own message.
      Call Errors.LogException(ex, 1037)
      If ex.Message.IndexOf(DeadlockIndicator, StringComparison.OrdinalIgnoreCase) >= 0 Then
        _deadLockError = True
      End If
    Finally
      ' EndUse runs on success and after either catch, keeping it balanced with BeginUse.
      Errors.EndUse()
    End Try

    ' Returns True unless one of the catch blocks ran; the session and mode checks throw instead
    ' of returning False.
    Return ok
  End Function

#End Region

End Class
