' Saves tasks, userfield definitions, comments, userfield sets and their entries, and writes event
' and scheduled-task rows, all as MelretixSqlHelper statements run through ExecQuery or
' QueryDataItemInteger. A caller passes a data list or a single item to UpdateData.
' InternalUpdateData checks access, state and validation, then dispatches by data type to an
' UpdateData_ handler. That handler picks Add_, Update_ or Delete_ from the item's state and
' resets the item when the result is OK. The persistence methods bracket their work with
' Errors.BeginUse and Errors.EndUse in Try/Finally, and the two InternalUpdateData overloads tell
' CompleteTransaction whether to commit. Tasks are written to the PSFSYSTEM database, and every
' other table goes to the session's active database.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.EnterpriseServices

''' <summary>
''' Transaction(Required) makes COM+ run each call inside a transaction, joining the caller's one if
''' it exists. The AutoComplete methods vote to commit when they return normally and to abort when
''' they throw, alongside the explicit CompleteTransaction calls. ComVisible(False) keeps the class
''' hidden from COM.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
<Transaction(TransactionOption.Required)> _
<NorriLia.MELRETIXContext()> _
Public Class PSFBO_Misc
    Inherits PSFBO_Misc_Base
    Implements IPSFBO_Misc


#Region " Update data methods "

    ''' <summary>
    ''' Update data object (Task)
    ''' </summary>
    ''' <param name="taskDataItem">Task Data Item</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.Deleted
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.None
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.Updated
    ''' </para>
    ''' </returns>
    Private Function UpdateData_Task(ByVal taskDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Starts as OK. An unmodified item therefore returns OK without touching the database, and
        ' so does a state the Select does not handle.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' An unmodified item returns at once. The Finally still runs EndUse, so BeginUse and
            ' EndUse stay paired on this early exit.
            If Not taskDataItem.Modified Then
                Return retVal
            End If

            ' ---------------------------------------------------------------------------------------
            ' process data item
            ' ---------------------------------------------------------------------------------------
            Select Case taskDataItem.State
                ' The item state picks the operation: NEW inserts, OK updates in place and
                ' FORDELETION deletes. Each result is folded into retVal through SetUpdateResult
                ' rather than assigned directly.
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(retVal, Add_Task(taskDataItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(retVal, Update_Task(taskDataItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(retVal, Delete_Task(taskDataItem))
            End Select

            ' ---------------------------------------------------------------------------------------
            ' reset item state
            ' ---------------------------------------------------------------------------------------
            If retVal = StatusUpdateResult.OK Then
                ' The item is marked PSFDS_OK and its change tracking cleared by ResetAll only
                ' when retVal is still OK after the dispatch. A failing save leaves the item's
                ' state and modifications as they were.
                taskDataItem.State = DataStates.PSFDS_OK
                taskDataItem.ResetAll()
            End If

        Finally
            Errors.EndUse()

        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Update data object (Userfield Definition)
    ''' </summary>
    ''' <param name="userfieldDefinitionDataItem">Userfield Definition Data Item</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.Deleted
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.None
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.Updated
    ''' </para></returns>
    Private Function UpdateData_UserfieldDef(ByVal userfieldDefinitionDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Starts as OK, so an unmodified definition, or one in a state the Select does not list,
        ' returns OK with no SQL run.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If Not userfieldDefinitionDataItem.Modified Then
                Return retVal
            End If

            ' ---------------------------------------------------------------------------------------
            ' process data item
            ' ---------------------------------------------------------------------------------------
            Select Case userfieldDefinitionDataItem.State
                ' NEW, OK and FORDELETION map to Add_UserfieldDef, Update_UserfieldDef and
                ' Delete_UserfieldDef. The add and delete paths can return FatalError from their
                ' title checks.
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(retVal, Add_UserfieldDef(userfieldDefinitionDataItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(retVal, Update_UserfieldDef(userfieldDefinitionDataItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(retVal, Delete_UserfieldDef(userfieldDefinitionDataItem))
            End Select

            ' ---------------------------------------------------------------------------------------
            ' reset item state
            ' ---------------------------------------------------------------------------------------
            If retVal = StatusUpdateResult.OK Then
                ' A FatalError from the title checks skips this reset, so a rejected definition
                ' keeps its state and changes.
                userfieldDefinitionDataItem.State = DataStates.PSFDS_OK
                userfieldDefinitionDataItem.ResetAll()
            End If

        Finally

            Errors.EndUse()

        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Update data object (Comment)
    ''' </summary>
    ''' <param name="commentDataItem">Comment Data Item</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.Deleted
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.None
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.Updated
    ''' </para></returns>
    Private Function UpdateData_Comment(ByVal commentDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Starts as OK; the same state dispatch as the other handlers follows. For comments, an OK
        ' result can also mean nothing was stored, because Add_Comment accepts blank text.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If Not commentDataItem.Modified Then
                Return retVal
            End If

            ' ---------------------------------------------------------------------------------------
            ' process data item
            ' ---------------------------------------------------------------------------------------
            Select Case commentDataItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(retVal, Add_Comment(commentDataItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(retVal, Update_Comment(commentDataItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(retVal, Delete_Comment(commentDataItem))
            End Select

            ' ---------------------------------------------------------------------------------------
            ' reset item state
            ' ---------------------------------------------------------------------------------------
            If retVal = StatusUpdateResult.OK Then
                ' Runs when Add_Comment, Update_Comment or Delete_Comment left retVal OK,
                ' including the blank-text case where no row was written.
                commentDataItem.State = DataStates.PSFDS_OK

                ' save new key if new item
                Dim tmpVal As Integer = CUtils.DataValueAsInt(commentDataItem, 0)
                ' The value at position 0 is read before ResetAll and written back right after it.
                ' That field therefore keeps its value through the reset while the rest of the
                ' change tracking is cleared.
                commentDataItem.ResetAll()
                commentDataItem.ISV(0, tmpVal)
            End If

        Finally

            Errors.EndUse()

        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Update Data object (Userfield Set)
    ''' </summary>
    ''' <param name="userfieldSetDataItem">Userfield Set Data Item</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.Deleted
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.None
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.Updated
    ''' </para></returns>
    Private Function UpdateData_UserfieldSet(ByVal userfieldSetDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Starts as OK; set handling can change it through the set row or through any of its
        ' entries.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If Not userfieldSetDataItem.Modified Then
                Return retVal
            End If

            ' ---------------------------------------------------------------------------------------
            ' process data item
            ' ---------------------------------------------------------------------------------------
            Select Case userfieldSetDataItem.State
                ' NEW, OK and FORDELETION map to the set methods. Each of these also processes the
                ' set's entries in AssocList, so one call can write several tables.
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(retVal, Add_UserfieldSet(userfieldSetDataItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(retVal, Update_UserfieldSet(userfieldSetDataItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(retVal, Delete_UserfieldSet(userfieldSetDataItem))
            End Select

            ' ---------------------------------------------------------------------------------------
            ' reset item state
            ' ---------------------------------------------------------------------------------------
            If retVal = StatusUpdateResult.OK Then

                userfieldSetDataItem.State = DataStates.PSFDS_OK
                ' Unlike the other handlers, this one does not call ResetAll on set items. Once
                ' the state is PSFDS_OK, the item is passed to ClearItemFromCache instead.
                ClearItemFromCache(userfieldSetDataItem)
            End If

        Finally
            Errors.EndUse()

        End Try

        Return retVal

    End Function

#End Region

#Region " Tasks "

    ''' <summary>
    ''' Add new row to database (Task)
    ''' </summary>
    ''' <param name="taskDataItem">Task to add</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    Private Function Add_Task(ByVal taskDataItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            '---------------------------------------------------
            '   Insert into MELRETIX_TASKS
            '---------------------------------------------------
            Using sqlHelper As New MelretixSqlHelper("PSFSYSTEM")

                ' Tasks go to the PSFSYSTEM database named in the helper's constructor. Every
                ' other table in this class uses the session's active database.
                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)

                sqlHelper.AddTable("[MELRETIX_TASKS]")

                ' Columns come from fixed positions in the item: 1 user ID, 2 task date, 3 text
                ' and 4 hyperlink. Position 0, the row ID, is not supplied, and nothing is read
                ' back, so the item's ID is not filled in by this insert.
                sqlHelper.AddValue("[USERID]", sqlHelper.AddParameter(CUtils.DataValueAsStr(taskDataItem, 1)))
                sqlHelper.AddValue("[TASKDATE]", sqlHelper.AddParameter(CUtils.DataValueAsDate(taskDataItem, 2)))
                sqlHelper.AddValue("[TEXT]", sqlHelper.AddParameter(CUtils.DataValueAsStr(taskDataItem, 3)))
                sqlHelper.AddValue("[HYPERLINK]", sqlHelper.AddParameter(CUtils.DataValueAsStr(taskDataItem, 4)))

                ' execute query
                ExecQuery(sqlHelper)

            End Using

        Finally
            Errors.EndUse()

        End Try

        ' OK is returned whatever ExecQuery returned. An exception from ExecQuery propagates after
        ' the Finally has run EndUse.
        Return StatusUpdateResult.OK

    End Function

    ''' <summary>
    ''' Update a database entry (Task)
    ''' </summary>
    ''' <param name="taskDataItem">Task to update</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    Private Function Update_Task(ByVal taskDataItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            '---------------------------------------------------
            '   Update MELRETIX_TASKS
            '---------------------------------------------------
            If taskDataItem.DataChanged Then

                ' Nothing is sent unless DataChanged is set. All three editable columns are
                ' written whichever one changed, and USERID is never in the SET list, so a task
                ' keeps the user it was inserted with.
                Using sqlHelper As New MelretixSqlHelper("PSFSYSTEM")

                    sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)

                    sqlHelper.AddTable("[MELRETIX_TASKS]")

                    ' The row is matched by the current value at position 0. Update_Comment and
                    ' the set methods match by the original value instead.
                    sqlHelper.AddStatementPredicate("[ID]=" & sqlHelper.AddParameter(CUtils.DataValueAsInt(taskDataItem, 0)))

                    sqlHelper.AddValue("[TASKDATE]", sqlHelper.AddParameter(CUtils.DataValueAsDate(taskDataItem, 2)))
                    sqlHelper.AddValue("[TEXT]", sqlHelper.AddParameter(CUtils.DataValueAsStr(taskDataItem, 3)))
                    sqlHelper.AddValue("[HYPERLINK]", sqlHelper.AddParameter(CUtils.DataValueAsStr(taskDataItem, 4)))

                    ' execute query
                    ExecQuery(sqlHelper)

                End Using

            End If

        Finally
            Errors.EndUse()

        End Try

        ' Returns OK both when a statement ran and when the item had no data changes.
        Return StatusUpdateResult.OK

    End Function

    ''' <summary>
    ''' Delete database entry (Task)
    ''' </summary>
    ''' <param name="taskDataItem">Task to delete</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    Private Function Delete_Task(ByVal taskDataItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            '---------------------------------------------------
            '   Delete from MELRETIX_TASKS
            '---------------------------------------------------
            Using sqlHelper As New MelretixSqlHelper("PSFSYSTEM")

                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)

                sqlHelper.AddTable("[MELRETIX_TASKS]")

                ' Deletes by the current ID at position 0, with no check of how many rows were
                ' removed.
                sqlHelper.AddStatementPredicate("[ID]=" & sqlHelper.AddParameter(CUtils.DataValueAsInt(taskDataItem, 0)))

                ' execute query
                ExecQuery(sqlHelper)

            End Using

        Finally
            Errors.EndUse()

        End Try

        Return StatusUpdateResult.OK

    End Function

#End Region

#Region " User defined fields "


    ''' <summary>
    ''' Add new row to database (Userfield Definition)
    ''' </summary>
    ''' <param name="userfieldDefinitionDataItem">Userfield Definition to add</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    Private Function Add_UserfieldDef(ByVal userfieldDefinitionDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' FatalError is the only non-OK value this method produces, set when the title check
        ' fails.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            '--------------------------------------------------------
            '   Validate userfield title
            '--------------------------------------------------------
            Dim userfieldTitle As String = CUtils.DataValueAsStr(userfieldDefinitionDataItem, PSFCI_UserFieldDefinition.FieldIndices.ciTitle)

            ' Any result other than DoesNotExist blocks the insert: the title is already taken.
            ' Error 1050 carries the title. Deleting uses a looser test; see Delete_UserfieldDef.
            If MELRETIXBusinessObjectBase.CheckUserfieldDef(userfieldTitle, Integer.MinValue, False) <> MELRETIXBusinessObjectBase.IsInUse.DoesNotExist Then

                ' error
                Errors.LogError(1050, New Object() {userfieldTitle})
                ' Returns before any SQL is built, so a clashing title leaves M_USERFIELDS
                ' untouched.
                SetUpdateResult(retVal, StatusUpdateResult.FatalError)
                Return retVal
            End If


            '---------------------------------------------------
            '   Insert into M_USERFIELDS
            '---------------------------------------------------
            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)

                sqlHelper.AddTable("[M_USERFIELDS]")

                ' The title inserted is the same string that was just checked, so the tested value
                ' and the stored value cannot differ.
                sqlHelper.AddValue("[TITLE]", sqlHelper.AddParameter(userfieldTitle))
                ' The data type is stored as a plain integer. KEYLIST and DESCRIPTION go through
                ' AddParameterN with True as the extra AddValue argument.
                sqlHelper.AddValue("[DATA_TYPE]", sqlHelper.AddParameter(CUtils.DataValueAsInt(userfieldDefinitionDataItem, PSFCI_UserFieldDefinition.FieldIndices.ciType)))
                sqlHelper.AddValue("[KEYLIST]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(userfieldDefinitionDataItem, PSFCI_UserFieldDefinition.FieldIndices.ciKeyList)), True)
                sqlHelper.AddValue("[DESCRIPTION]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(userfieldDefinitionDataItem, PSFCI_UserFieldDefinition.FieldIndices.ciDescription)), True)
                ' Integer.MinValue is the fallback given to DataValueAsInt for the ledger ID, and
                ' AddParameterN receives it unchanged. Update_UserfieldDef uses the same fallback,
                ' so insert and update hand an absent ledger ID to the helper in the same form.
                sqlHelper.AddValue("[LEDGER_ID]", sqlHelper.AddParameterN(CUtils.DataValueAsInt(userfieldDefinitionDataItem, PSFCI_UserFieldDefinition.FieldIndices.ciLedgerId, Integer.MinValue)))

                ' execute query
                ExecQuery(sqlHelper)

            End Using

        Finally
            Errors.EndUse()

        End Try

        ' Reached only when the insert path ran, so the value here is still OK.
        Return retVal

    End Function

    ''' <summary>
    ''' Update a database entry (Userfield Definition) 
    ''' </summary>
    ''' <param name="userfieldDefinitionDataItem">Userfield Definition to update</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    Private Function Update_UserfieldDef(ByVal userfieldDefinitionDataItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            '---------------------------------------------------
            '   Update M_USERFIELDS
            '---------------------------------------------------
            If userfieldDefinitionDataItem.DataChanged Then

                Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                    sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)

                    sqlHelper.AddTable("[M_USERFIELDS]")

                    ' The WHERE uses the current ID. Each column joins the SET list only when
                    ' ValueHasChanged reports it, so untouched columns keep their stored values.
                    ' Example: editing only the description produces an UPDATE that sets
                    ' DESCRIPTION alone.
                    sqlHelper.AddStatementPredicate("[ID]=" & sqlHelper.AddParameter(CUtils.DataValueAsInt(userfieldDefinitionDataItem, PSFCI_UserFieldDefinition.FieldIndices.ciId)))

                    ' A changed title is written directly; the CheckUserfieldDef test used by
                    ' Add_UserfieldDef is not applied on this path.
                    If userfieldDefinitionDataItem.ValueHasChanged(PSFCI_UserFieldDefinition.FieldIndices.ciTitle) Then _
                        sqlHelper.AddValue("[TITLE]", sqlHelper.AddParameter(CUtils.DataValueAsStr(userfieldDefinitionDataItem, PSFCI_UserFieldDefinition.FieldIndices.ciTitle)))

                    If userfieldDefinitionDataItem.ValueHasChanged(PSFCI_UserFieldDefinition.FieldIndices.ciType) Then _
                        sqlHelper.AddValue("[DATA_TYPE]", sqlHelper.AddParameter(CUtils.DataValueAsInt(userfieldDefinitionDataItem, PSFCI_UserFieldDefinition.FieldIndices.ciType)))

                    If userfieldDefinitionDataItem.ValueHasChanged(PSFCI_UserFieldDefinition.FieldIndices.ciKeyList) Then _
                        sqlHelper.AddValue("[KEYLIST]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(userfieldDefinitionDataItem, PSFCI_UserFieldDefinition.FieldIndices.ciKeyList)))

                    If userfieldDefinitionDataItem.ValueHasChanged(PSFCI_UserFieldDefinition.FieldIndices.ciDescription) Then _
                        sqlHelper.AddValue("[DESCRIPTION]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(userfieldDefinitionDataItem, PSFCI_UserFieldDefinition.FieldIndices.ciDescription)))

                    ' Same Integer.MinValue fallback as in Add_UserfieldDef, so both paths pass
                    ' the ledger ID in one form.
                    If userfieldDefinitionDataItem.ValueHasChanged(PSFCI_UserFieldDefinition.FieldIndices.ciLedgerId) Then _
                        sqlHelper.AddValue("[LEDGER_ID]", sqlHelper.AddParameterN(CUtils.DataValueAsInt(userfieldDefinitionDataItem, PSFCI_UserFieldDefinition.FieldIndices.ciLedgerId, Integer.MinValue)))

                    ' execute query
                    ExecQuery(sqlHelper)

                End Using

            End If

        Finally
            Errors.EndUse()

        End Try

        Return StatusUpdateResult.OK

    End Function

    ''' <summary>
    '''Delete database entry (Userfield Definition) 
    ''' </summary>
    ''' <param name="userfieldDefinitionDataItem">Userfield Definition to delete</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    Private Function Delete_UserfieldDef(ByVal userfieldDefinitionDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Stays OK unless the in-use test fails.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK

        Dim udTitle As String

        Try
            Errors.BeginUse()

            '--------------------------------------------------------
            '   Validate userfield title
            '--------------------------------------------------------
            udTitle = CUtils.DataValueAsStr(userfieldDefinitionDataItem, PSFCI_UserFieldDefinition.FieldIndices.ciTitle)

            ' Only DefinitelyInUse stops the delete, logging error 1051 with the title. Any
            ' other IsInUse result lets the row be removed. Adding refuses any title that
            ' exists.
            If MELRETIXBusinessObjectBase.CheckUserfieldDef(udTitle, Integer.MinValue, True) = MELRETIXBusinessObjectBase.IsInUse.DefinitelyInUse Then

                ' error
                Errors.LogError(1051, New Object() {udTitle})
                ' Returns before the delete is built, so a definition still in use keeps its row.
                SetUpdateResult(retVal, StatusUpdateResult.FatalError)
                Return retVal
            End If

            '---------------------------------------------------
            '   Delete from M_USERFIELDS
            '---------------------------------------------------
            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)

                sqlHelper.AddTable("[M_USERFIELDS]")

                ' The delete matches by ID, while the usage check above looked the definition up
                ' by its title.
                sqlHelper.AddStatementPredicate("[ID]=" & sqlHelper.AddParameter(CUtils.DataValueAsInt(userfieldDefinitionDataItem, PSFCI_UserFieldDefinition.FieldIndices.ciId)))

                ' execute query
                ExecQuery(sqlHelper)

            End Using

        Finally
            Errors.EndUse()

        End Try

        Return retVal

    End Function

#End Region

#Region " Comments "

    ''' <summary>
    ''' Add new row to database (Comment) 
    ''' </summary>
    ''' <param name="commentDataItem">Comment to add</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    Private Function Add_Comment(ByVal commentDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Stays OK for blank text too. In that case the method returns without storing anything.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            '--------------------------------------------------------
            '   Get comment text
            '--------------------------------------------------------
            Dim commentText As String = CUtils.DataValueAsStr(commentDataItem, PSFCI_Comment.FieldIndices.ciCommText)

            ' if no text, do not store comment
            If String.IsNullOrWhiteSpace(commentText) Then

                ' we have to set ID to zero here, because the value of the comment ID is checked in UpdateData() 
                ' (if it is zero or not); this is generic MELRETIX code and cannot be easily changed without side effects
                commentDataItem.ISV(PSFCI_Comment.FieldIndices.ciCommId, 0)

                ' Returns OK with no row written. UpdateData_Comment still treats this as success
                ' and resets the item.
                Return retVal
            End If

            ' The counter increment and the read of the new value are both queued in this helper
            ' before one QueryDataItemInteger call. Reset then clears them so the insert can be
            ' built in the same helper.
            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                ' set new comment identifier
                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                sqlHelper.AddTable("[M_PARAMNUMS]")
                ' PARAMVALUE is incremented in SQL rather than read and written back, so the new
                ' number is produced by the database itself. Example: a stored 41 becomes 42, the
                ' read returns 42, and the comment is inserted with COMMID 42.
                sqlHelper.AddValue("[PARAMVALUE]", "[PARAMVALUE]+1")
                sqlHelper.AddStatementPredicate("[PARAMKEY]=" & sqlHelper.AddParameter(CInt(PSFBO_Params_Base.MELRETIXNumericParams.PK_LASTCOMMENT)))

                ' get new comment identifier
                sqlHelper.AddStatement()
                sqlHelper.AddTable("[M_PARAMNUMS]")
                sqlHelper.AddField("[PARAMVALUE]")
                sqlHelper.AddStatementPredicate("[PARAMKEY]=" & sqlHelper.AddParameter(CInt(PSFBO_Params_Base.MELRETIXNumericParams.PK_LASTCOMMENT)))

                Dim commentId As Integer = QueryDataItemInteger(sqlHelper)

                ' Zero or less means no usable identifier came back. Error 1052 is logged and the
                ' method stops before inserting, leaving the item's ID unchanged.
                If commentId <= 0 Then
                    ' can't generate new comment identifier
                    Errors.LogError(1052, New Object() {})
                    SetUpdateResult(retVal, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
                    Return retVal
                End If

                ' insert new comment row
                sqlHelper.Reset()
                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                sqlHelper.AddTable("[M_COMMENTS]")
                sqlHelper.AddValue("[COMMID]", sqlHelper.AddParameter(commentId))
                sqlHelper.AddValue("[COMMTEXT]", sqlHelper.AddParameter(commentText))

                ' execute SQL
                ExecQuery(sqlHelper)

                ' save comment identifier
                commentDataItem.ISV(PSFCI_Comment.FieldIndices.ciCommId, commentId)

            End Using

        Finally
            Errors.EndUse()

        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Update database entry (Comment)
    ''' </summary>
    ''' <param name="commentDataItem">Comment to update</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    Private Function Update_Comment(ByVal commentDataItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            '---------------------------------------------------
            '   Update M_COMMENTS
            '---------------------------------------------------
            If commentDataItem.DataChanged Then

                ' Since the COMMID is not an identity field due to historical 
                ' reasons it is probably best to delete the row and insert a new
                ' one as this code does.
                Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                    ' delete comment
                    sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                    ' The delete is always queued; the insert follows only for non-blank text.
                    ' Blank text therefore removes the stored comment and zeroes the item's ID,
                    ' which Delete_Comment's greater-than-zero test later treats as nothing to
                    ' delete.
                    sqlHelper.AddTable("[M_COMMENTS]")
                    ' Both the delete and the reinsert use the original COMMID, so the comment
                    ' keeps its number even if the item's ID field was edited; only the text
                    ' changes.
                    sqlHelper.AddStatementPredicate("[COMMID]=" & sqlHelper.AddParameter(CUtils.DataOriginalValueAsInt(commentDataItem, PSFCI_Comment.FieldIndices.ciCommId)))

                    ' insert new comment
                    If Not String.IsNullOrWhiteSpace(CUtils.DataValueAsStr(commentDataItem, PSFCI_Comment.FieldIndices.ciCommText)) Then

                        sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)

                        sqlHelper.AddTable("[M_COMMENTS]")

                        sqlHelper.AddValue("[COMMID]", sqlHelper.AddParameter(CUtils.DataOriginalValueAsInt(commentDataItem, PSFCI_Comment.FieldIndices.ciCommId)))
                        ' The delete and this insert share one helper and run in the single
                        ' ExecQuery call below. Example: original ID 42 with new text gives a
                        ' DELETE for COMMID 42, then an INSERT of 42 with the new text.
                        sqlHelper.AddValue("[COMMTEXT]", sqlHelper.AddParameterN(CUtils.DataValueAsStr(commentDataItem, PSFCI_Comment.FieldIndices.ciCommText)), True)


                    Else

                        ' we have to set ID to zero here, because the value of the comment ID is checked in UpdateData() 
                        ' (if it is zero or not); this is generic MELRETIX code and cannot be easily changed without side effects
                        commentDataItem.ISV(PSFCI_Comment.FieldIndices.ciCommId, 0)

                    End If

                    ' execute SQL
                    ExecQuery(sqlHelper)

                End Using

            End If

        Finally
            Errors.EndUse()

        End Try

        ' Returns OK whether the text was replaced, removed or left alone because DataChanged was
        ' not set.
        Return StatusUpdateResult.OK

    End Function

    ''' <summary>
    ''' Delete database entry (Comment)
    ''' </summary>
    ''' <param name="commentDataItem">Comment to delete</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    Private Function Delete_Comment(ByVal commentDataItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            '---------------------------------------------------
            '   Delete from M_COMMENTS
            '---------------------------------------------------
            If CUtils.DataValueAsInt(commentDataItem, PSFCI_Comment.FieldIndices.ciCommId) > 0 Then

                ' The guard reads the current ID, but the delete matches the original ID. A
                ' comment whose ID was zeroed by Add_Comment or Update_Comment is skipped
                ' entirely.
                Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                    sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)

                    sqlHelper.AddTable("[M_COMMENTS]")

                    sqlHelper.AddStatementPredicate("[COMMID]=" & sqlHelper.AddParameter(CUtils.DataOriginalValueAsInt(commentDataItem, PSFCI_Comment.FieldIndices.ciCommId)))

                    ' execute query
                    ExecQuery(sqlHelper)

                End Using
            End If

        Finally
            Errors.EndUse()

        End Try

        Return StatusUpdateResult.OK

    End Function

#End Region

#Region " Userfield Sets "

    ''' <summary>
    ''' Add new row to database including userfield set entries (Userfield Set)
    ''' </summary>
    ''' <param name="userfieldSetDataItem">Userfield set to add</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    Private Function Add_UserfieldSet(ByVal userfieldSetDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Inserts a set and its new entries. The name is normalised with FixMelretixCode
        ' first, so the duplicate check, the insert and the name written back to the item all
        ' use the same form.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' normalise the set name code
            Dim userfieldSet As String = CUtils.FixMelretixCode(CUtils.DataValueAsStr(userfieldSetDataItem, PSFCI_UserfieldSet.FieldIndices.ciSetName))

            Dim newUserfieldSetId As Integer

            ' insert table
            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                ' check if this set name already exists
                sqlHelper.AddStatement()
                ' The existence probe selects the constant 1, limited to one row and with
                ' NoTableLocks set. QueryDataItemInteger returns 1 when a set with the normalised
                ' name exists; any other result lets the insert go ahead.
                sqlHelper.NoTableLocks = True
                sqlHelper.AddTable("[M_USERFIELD_SETS]")
                sqlHelper.AddField("1")
                sqlHelper.SetLimit(1)
                sqlHelper.AddStatementPredicate("[SET_NAME]=" & sqlHelper.AddParameter(userfieldSet))
                Dim exists As Integer = QueryDataItemInteger(sqlHelper)

                If exists = 1 Then
                    ' Error 1072 carries the normalised name, which is the form that was actually
                    ' compared.
                    Errors.LogError(1072, New Object() {userfieldSet})
                    SetUpdateResult(retVal, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
                    Return retVal

                End If

                ' insert record
                sqlHelper.Reset()
                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                sqlHelper.AddTable("[M_USERFIELD_SETS]")
                sqlHelper.AddValue("[SET_NAME]", sqlHelper.AddParameter(userfieldSet))
                sqlHelper.AddValue("[DESCRIPTION]", sqlHelper.AddParameter(CUtils.DataValueAsStr(userfieldSetDataItem, PSFCI_UserfieldSet.FieldIndices.ciDescription)))
                ' SelectIdentity makes the insert return the new row's identity. ExecQuery passes
                ' it back, and it becomes the SET_ID for every entry added below.
                sqlHelper.SelectIdentity()

                ' execute insert command and save ID
                newUserfieldSetId = ExecQuery(sqlHelper)

            End Using

            ' insert all userfield set entries
            For Each userfieldSetEntryItem As IPSFNetDataItem In userfieldSetDataItem.AssocList(DataTypes.PSFDT_USERFIELD_SET_ENTRY)

                ' Only entries in state NEW are inserted here; entries in other states are
                ' ignored. Each entry's result is folded into retVal and the loop does not stop on
                ' a failure, so later entries are still attempted.
                If userfieldSetEntryItem.State = DataStates.PSFDS_NEW Then
                    SetUpdateResult(retVal, Add_UserfieldSetEntry(newUserfieldSetId, userfieldSet, userfieldSetEntryItem))
                End If

            Next

            ' save set name and ID
            userfieldSetDataItem.ISV(PSFCI_UserfieldSet.FieldIndices.ciSetName, userfieldSet)
            ' The normalised name and the new ID are written back even when an entry failed, so
            ' the item carries the set row that was inserted.
            userfieldSetDataItem.ISV(PSFCI_UserfieldSet.FieldIndices.ciId, newUserfieldSetId)

        Finally
            Errors.EndUse()

        End Try

        ' OK, or FatalError if any entry insert reported it.
        Return retVal

    End Function

    ''' <summary>
    ''' Update row in database including userfield set entries (Userfield Set)
    ''' </summary>
    ''' <param name="userfieldSetDataItem">Userfield set to update</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    Private Function Update_UserfieldSet(ByVal userfieldSetDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Stays OK unless an entry insert or update folds a failure into it.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK

        Dim userfieldSetId As Integer

        Try
            Errors.BeginUse()

            ' get data
            userfieldSetId = CUtils.DataOriginalValueAsInt(userfieldSetDataItem, PSFCI_UserfieldSet.FieldIndices.ciId)

            '---------------------------------------------------
            '   Update M_USERFIELD_SETS
            '---------------------------------------------------
            If userfieldSetDataItem.DataChanged Then

                ' update table
                Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                    ' update table
                    sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    sqlHelper.AddTable("[M_USERFIELD_SETS]")

                    ' WHERE
                    sqlHelper.AddStatementPredicate("[ID]=" & sqlHelper.AddParameter(userfieldSetId))

                    ' SET
                    sqlHelper.AddValue("[SET_NAME]", sqlHelper.AddParameter(CUtils.DataValueAsStr(userfieldSetDataItem, PSFCI_UserfieldSet.FieldIndices.ciSetName)))
                    sqlHelper.AddValue("[DESCRIPTION]", sqlHelper.AddParameter(CUtils.DataValueAsStr(userfieldSetDataItem, PSFCI_UserfieldSet.FieldIndices.ciDescription)))

                    ' execute query
                    ExecQuery(sqlHelper)

                End Using

            End If

            ' delete previous items
            Dim deletedUserfieldList As New StringBuilder(256)

            ' find items to be deleted
            For Each userfieldSetEntryItem As IPSFNetDataItem In userfieldSetDataItem.AssocList(DataTypes.PSFDT_USERFIELD_SET_ENTRY)

                ' Entries marked for deletion add their original IDs to a comma-separated list;
                ' entries 12 and 15, for example, give "12,15". The list holds only integers, so
                ' it is placed straight into the IN clause rather than passed as parameters.
                If userfieldSetEntryItem.State = DataStates.PSFDS_FORDELETION Then
                    If deletedUserfieldList.Length > 0 Then deletedUserfieldList.Append(","c)
                    deletedUserfieldList.Append(CUtils.DataOriginalValueAsInt(userfieldSetEntryItem, PSFCI_UserfieldSetEntry.FieldIndices.ciId))
                End If

            Next

            ' if we have found items to delete, issue the delete statement
            If deletedUserfieldList.Length > 0 Then
                ' One DELETE removes every collected entry. It runs before the insert loop, so an
                ' entry removed and re-added for the same userfield in one save passes the SET_ID
                ' and USERFIELD_ID probe in Add_UserfieldSetEntry instead of failing with 1073.
                Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                    ' delete
                    sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                    sqlHelper.AddTable("[D_USERFIELD_SETS]")
                    sqlHelper.AddStatementPredicate(String.Format("[ID] IN({0})", deletedUserfieldList))

                    ' execute query
                    ExecQuery(sqlHelper)

                End Using
            End If

            ' insert, update userfield set entries
            Dim userfieldSet As String = CUtils.DataValueAsStr(userfieldSetDataItem, PSFCI_UserfieldSet.FieldIndices.ciSetName)

            For Each userfieldSetEntryItem As IPSFNetDataItem In userfieldSetDataItem.AssocList(DataTypes.PSFDT_USERFIELD_SET_ENTRY)

                ' NEW entries are inserted under the set's original ID and its current name, and
                ' OK entries are updated column by column. Entries marked for deletion were
                ' handled above and match no case here.
                Select Case userfieldSetEntryItem.State

                    Case DataStates.PSFDS_NEW
                        SetUpdateResult(retVal, Add_UserfieldSetEntry(userfieldSetId, userfieldSet, userfieldSetEntryItem))

                    Case DataStates.PSFDS_OK
                        SetUpdateResult(retVal, Update_UserfieldSetEntry(userfieldSetEntryItem))

                End Select

            Next

        Finally
            Errors.EndUse()

        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Delete database entries (Userfield Set and all userfield set entries) 
    ''' </summary>
    ''' <param name="userfieldSetDataItem">Userfield Set to delete</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    Private Function Delete_UserfieldSet(ByVal userfieldSetDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Stays OK unless the built-in or in-use checks block the delete.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' get data
            Dim userfieldSetId As Integer = CUtils.DataOriginalValueAsInt(userfieldSetDataItem, PSFCI_UserfieldSet.FieldIndices.ciId)

            ' The original ID and name are used, so edits made to the item before deletion do not
            ' redirect the delete or slip past the built-in check.
            Dim userfieldSet As String = CUtils.DataOriginalValueAsStr(userfieldSetDataItem, PSFCI_UserfieldSet.FieldIndices.ciSetName)

            ' prevent delete of built-in sets
            If (String.Compare(GlobalUserfieldSetName, userfieldSet, StringComparison.OrdinalIgnoreCase) = 0) OrElse _
                (String.Compare(GlobalUserfieldSetNamePurchasing, userfieldSet, StringComparison.OrdinalIgnoreCase) = 0) Then

                ' Matching ignores case, so a set whose name differs from a built-in one only in
                ' letter case is refused as well.
                Errors.LogError(1079, New Object() {})
                SetUpdateResult(retVal, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
                Return retVal
            End If

            ' prevent delete if in use
            If IsUserfieldSetInUse(userfieldSetId, True) <> MELRETIXBusinessObjectBase.IsInUse.NotInUse Then

                ' Any result other than NotInUse blocks the delete with error 1071, not only a
                ' definite use.
                Errors.LogError(1071, New Object() {userfieldSet})
                SetUpdateResult(retVal, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
                Return retVal
            End If

            ' delete userfield set entries
            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                ' delete userfield set entries
                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                ' Entries are deleted before the set row, both in one ExecQuery run, so no
                ' D_USERFIELD_SETS row is left pointing at a removed set ID.
                sqlHelper.AddTable("[D_USERFIELD_SETS]")
                sqlHelper.AddStatementPredicate("[SET_ID]=" & sqlHelper.AddParameter(userfieldSetId))

                ' delete userfield set
                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlHelper.AddTable("[M_USERFIELD_SETS]")
                sqlHelper.AddStatementPredicate("[ID]=" & sqlHelper.AddParameter(userfieldSetId))

                ' execute query
                ExecQuery(sqlHelper)

            End Using

        Finally
            Errors.EndUse()

        End Try

        Return retVal

    End Function

#End Region

#Region " Userfield Set Entries "

    ''' <summary>
    ''' Add new row to database (Userfield Set Entry)
    ''' </summary>
    ''' <param name="setId">Set ID</param>
    ''' <param name="setName">Set Name</param>
    ''' <param name="userfieldSetEntryDataItem">UserfieldSet Data Item to add</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    ''' <remarks>Not to be used as standalone method</remarks>
    Private Function Add_UserfieldSetEntry(ByVal setId As Integer, ByVal setName As String, ByVal userfieldSetEntryDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Becomes FatalError only when the userfield is already in the set.
        Dim retVal As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            Dim userfieldId As Integer = CUtils.DataValueAsInt(userfieldSetEntryDataItem, PSFCI_UserfieldSetEntry.FieldIndices.ciUserFieldId)

            Dim newUserfieldSetEntryId As Integer

            ' insert table
            Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                ' check if this userfield ID already exists in this set
                sqlHelper.AddStatement()
                ' Same probe pattern as for set names, keyed by set ID and userfield ID together.
                ' A userfield may appear in many sets but only once per set.
                sqlHelper.NoTableLocks = True
                sqlHelper.AddTable("[D_USERFIELD_SETS]")
                sqlHelper.AddField("1")
                sqlHelper.SetLimit(1)
                sqlHelper.AddStatementPredicate(String.Format("[SET_ID]={0} AND [USERFIELD_ID]={1}", sqlHelper.AddParameter(setId), sqlHelper.AddParameter(userfieldId)))
                Dim exists As Integer = QueryDataItemInteger(sqlHelper)

                If exists = 1 Then
                    ' Error 1073 receives the userfield ID and the set name. setName is used only
                    ' for this message.
                    Errors.LogError(1073, New Object() {userfieldId, setName})
                    SetUpdateResult(retVal, MELRETIXBusinessObjectBase.StatusUpdateResult.FatalError)
                    Return retVal

                End If

                ' insert record
                sqlHelper.Reset()
                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                sqlHelper.AddTable("[D_USERFIELD_SETS]")
                sqlHelper.AddValue("[SET_ID]", sqlHelper.AddParameter(setId))
                sqlHelper.AddValue("[USERFIELD_ID]", sqlHelper.AddParameter(userfieldId))
                sqlHelper.AddValue("[MANDATORY]", sqlHelper.AddParameter10(CUtils.DataValueAsBoolean(userfieldSetEntryDataItem, PSFCI_UserfieldSetEntry.FieldIndices.ciMandatory)))
                sqlHelper.AddValue("[VISIBILITY]", sqlHelper.AddParameter(CUtils.DataValueAsInt(userfieldSetEntryDataItem, PSFCI_UserfieldSetEntry.FieldIndices.ciVisibility)))
                ' The identity returned by ExecQuery becomes the entry's ID. The set ID is written
                ' back too, so an entry created before its set had an ID ends up with the ID
                ' Add_UserfieldSet just obtained.
                sqlHelper.SelectIdentity()

                ' execute insert command and save ID
                newUserfieldSetEntryId = ExecQuery(sqlHelper)

                ' set new row ID 
                userfieldSetEntryDataItem.ISV(PSFCI_UserfieldSetEntry.FieldIndices.ciId, newUserfieldSetEntryId)

                ' fix SetID just in case
                userfieldSetEntryDataItem.ISV(PSFCI_UserfieldSetEntry.FieldIndices.ciSetId, setId)

            End Using
        Finally
            Errors.EndUse()

        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Update row in database (Userfield Set Entry)
    ''' </summary>
    ''' <param name="userfieldSetEntryDataItem">Userfield Set Entry to update</param>
    ''' <returns>
    ''' <para>
    '''     MELRETIXBusinessObjectBase.StatusUpdateResult.OK
    ''' </para></returns>
    Private Function Update_UserfieldSetEntry(ByVal userfieldSetEntryDataItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            '---------------------------------------------------
            '   Update D_USERFIELD_SETS
            '---------------------------------------------------
            If userfieldSetEntryDataItem.DataChanged Then

                Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                    sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)

                    sqlHelper.AddTable("[D_USERFIELD_SETS]")

                    ' Matched by the original ID, and only changed columns are written. SET_ID is
                    ' never in the SET list, so an entry cannot move to another set through this
                    ' method.
                    sqlHelper.AddStatementPredicate("[ID]=" & sqlHelper.AddParameter(CUtils.DataOriginalValueAsInt(userfieldSetEntryDataItem, PSFCI_UserfieldSetEntry.FieldIndices.ciId)))

                    If userfieldSetEntryDataItem.ValueHasChanged(PSFCI_UserfieldSetEntry.FieldIndices.ciUserFieldId) Then _
                        sqlHelper.AddValue("[USERFIELD_ID]", sqlHelper.AddParameter(CUtils.DataValueAsInt(userfieldSetEntryDataItem, PSFCI_UserfieldSetEntry.FieldIndices.ciUserFieldId)))
                    If userfieldSetEntryDataItem.ValueHasChanged(PSFCI_UserfieldSetEntry.FieldIndices.ciMandatory) Then _
                        sqlHelper.AddValue("[MANDATORY]", sqlHelper.AddParameter10(CUtils.DataValueAsBoolean(userfieldSetEntryDataItem, PSFCI_UserfieldSetEntry.FieldIndices.ciMandatory)))
                    If userfieldSetEntryDataItem.ValueHasChanged(PSFCI_UserfieldSetEntry.FieldIndices.ciVisibility) Then _
                        sqlHelper.AddValue("[VISIBILITY]", sqlHelper.AddParameter(CUtils.DataValueAsInt(userfieldSetEntryDataItem, PSFCI_UserfieldSetEntry.FieldIndices.ciVisibility)))

                    ' execute query
                    ExecQuery(sqlHelper)

                End Using


            End If

        Finally
            Errors.EndUse()

        End Try

        ' Returns OK whether or not a statement was sent.
        Return StatusUpdateResult.OK

    End Function

#End Region

#Region " Event processing "

    ''' <summary>
    ''' Raise event
    ''' </summary>
    ''' <param name="objectType">Object type</param>
    ''' <param name="eventType">Event type</param>
    ''' <param name="rowId">Row ID if applies</param>
    ''' <param name="parameter">Event parameter</param>
    <AutoComplete()> _
    Public Sub RaiseMELRETIXEvent(ByVal objectType As PSFBO_Misc_Base.MELRETIXEventObjectType, _
            ByVal eventType As PSFBO_Misc_Base.MELRETIXEventType, ByVal rowId As Integer, ByVal parameter As String) _
            Implements IPSFBO_Misc.RaiseMELRETIXEvent

        ' When the session's event engine is off, the call writes nothing. Callers such as
        ' SetScheduledTask can therefore raise events without checking the setting themselves.
        If Not ContextUtilities.Session.IsEventEngineEnabled Then
            Exit Sub
        End If

        ' add new event to the D_EVENT table
        If String.IsNullOrWhiteSpace(parameter) Then parameter = String.Empty
        ' Nothing or whitespace becomes an empty string first, because Length on Nothing would
        ' throw. Longer values are cut to their first 256 characters; a 300-character parameter,
        ' for example, is stored as its first 256.
        If parameter.Length > 256 Then parameter = parameter.Substring(0, 256)

        Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

            sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)

            ' RowLocks is set for this insert. The user and company are taken from the session,
            ' not from the caller.
            sqlHelper.RowLocks = True

            sqlHelper.AddTable("[D_EVENT]")

            sqlHelper.AddValue("[OBJECT_TYPE]", sqlHelper.AddParameter(CInt(objectType)))
            sqlHelper.AddValue("[EVENT_TYPE]", sqlHelper.AddParameter(CInt(eventType)))
            sqlHelper.AddValue("[ROW_ID]", sqlHelper.AddParameter(rowId))
            sqlHelper.AddValue("[PARAMETER]", sqlHelper.AddParameter(parameter))
            sqlHelper.AddValue("[USER_ID]", sqlHelper.AddParameter(ContextUtilities.Session.LoggedUserIdentifier))
            sqlHelper.AddValue("[COMPANYCODE]", sqlHelper.AddParameter(ContextUtilities.Session.ActiveCompany))

            ' No Errors.BeginUse/EndUse bracket and no result are used here; an exception from
            ' ExecQuery goes straight to the caller.
            ExecQuery(sqlHelper)

        End Using

    End Sub

    ''' <summary>
    ''' Overload that records the event with an empty parameter string.
    ''' </summary>
    <AutoComplete()> _
    Public Sub RaiseMELRETIXEvent(ByVal objectType As PSFBO_Misc_Base.MELRETIXEventObjectType, _
        ByVal eventType As PSFBO_Misc_Base.MELRETIXEventType, ByVal rowId As Integer) _
        Implements IPSFBO_Misc.RaiseMELRETIXEvent

        RaiseMELRETIXEvent(objectType, eventType, rowId, String.Empty)

    End Sub

    ''' <summary>
    ''' Overload for events not tied to a row, recorded with row ID 0 and an empty parameter.
    ''' </summary>
    <AutoComplete()> _
    Public Sub RaiseMELRETIXEvent(ByVal objectType As PSFBO_Misc_Base.MELRETIXEventObjectType, _
        ByVal eventType As PSFBO_Misc_Base.MELRETIXEventType) _
        Implements IPSFBO_Misc.RaiseMELRETIXEvent

        RaiseMELRETIXEvent(objectType, eventType, 0, String.Empty)

    End Sub


#End Region

#Region " Scheduled tasks "


    ''' <summary>
    ''' Set a scheduled task
    ''' </summary>
    ''' <param name="taskId">Task ID</param>
    ''' <param name="ruleId">Rule ID</param>
    ''' <param name="runAt">Run at date</param>
    ''' <param name="repeat">Repeats</param>
    ''' <param name="repeatUnits">Repeat units</param>
    ''' <returns>Task ID</returns>
    <AutoComplete()> _
    Public Function SetScheduledTask(ByVal taskId As Integer, ByVal ruleId As Integer, ByVal runAt As Date, ByVal repeat As Integer, _
            ByVal repeatUnits As PSFBO_Misc_Base.ScheduledTaskRepeat) As Integer Implements IPSFBO_Misc.SetScheduledTask

        ' Holds the event type raised after the write: Insert, Change or Delete. It is set in the
        ' same branches that choose the statement.
        Dim pkg As PSFBO_Misc_Base.MELRETIXEventType

        Using sqlHelper As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

            ' A task ID of zero or less means a new task. Example: taskId 0 inserts a row and
            ' returns its new identity; taskId 7 with repeat 3 updates row 7; taskId 7 with repeat
            ' -1 deletes row 7. In the last two cases 7 is returned.
            If taskId <= 0 Then
                ' insert new
                pkg = PSFBO_Misc_Base.MELRETIXEventType.Insert

                sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                sqlHelper.RowLocks = True
                sqlHelper.AddTable("[M_SCHEDULED_TASK]")
                sqlHelper.AddValue("[RULE_ID]", sqlHelper.AddParameter(ruleId))
                sqlHelper.AddValue("[RUN_AT]", sqlHelper.AddParameter(runAt, True))
                sqlHelper.AddValue("[REPEAT]", sqlHelper.AddParameter(repeat))
                sqlHelper.AddValue("[REPEAT_UNIT]", sqlHelper.AddParameter(CInt(repeatUnits)))
                ' COMPANYCODE is set only on insert; the update branch leaves the stored company
                ' as it was.
                sqlHelper.AddValue("[COMPANYCODE]", sqlHelper.AddParameter(ContextUtilities.Session.ActiveCompany))

                sqlHelper.SelectIdentity()

                ' The identity replaces taskId, so both the raised event and the return value
                ' carry the new ID.
                taskId = QueryDataItemInteger(sqlHelper)

            Else
                ' update
                If repeat >= 0 Then
                    ' A non-negative repeat count means an update, and a negative one means the
                    ' task is deleted.
                    pkg = PSFBO_Misc_Base.MELRETIXEventType.Change

                    sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)

                    sqlHelper.RowLocks = True

                    sqlHelper.AddTable("[M_SCHEDULED_TASK]")

                    sqlHelper.AddValue("[RULE_ID]", sqlHelper.AddParameter(ruleId))
                    sqlHelper.AddValue("[RUN_AT]", sqlHelper.AddParameter(runAt, True))
                    sqlHelper.AddValue("[REPEAT]", sqlHelper.AddParameter(repeat))
                    sqlHelper.AddValue("[REPEAT_UNIT]", sqlHelper.AddParameter(CInt(repeatUnits)))

                Else
                    pkg = PSFBO_Misc_Base.MELRETIXEventType.Delete

                    sqlHelper.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                    sqlHelper.AddTable("[M_SCHEDULED_TASK]")

                End If

                ' This WHERE clause serves both the update and the delete, because it is added
                ' after either statement has been started.
                sqlHelper.AddStatementPredicate("[ID]=" & sqlHelper.AddParameter(taskId))

                ExecQuery(sqlHelper)

            End If

        End Using

        ' The event is raised after the helper is disposed, without checking how many rows the
        ' statement touched. It still goes through the event engine check in
        ' RaiseMELRETIXEvent.
        RaiseMELRETIXEvent(PSFBO_Misc_Base.MELRETIXEventObjectType.ScheduledTask, pkg, taskId)

        ' For updates and deletes this is the ID passed in, whether or not a row matched.
        Return taskId

    End Function

#End Region


#Region " UpdateData() "

    ''' <summary>
    ''' Update data objects in the database
    ''' </summary>
    ''' <param name="dataList">Data list</param>
    ''' <returns>
    ''' <para>
    '''     StatusUpdateResult.FatalError
    '''     StatusUpdateResult.OK </para></returns> 
    <AutoComplete()> _
    Public Function UpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult Implements IPSFBO_Misc.UpdateData

        ' Delegates to the overridable list implementation, so a derived class can change the list
        ' handling behind the same interface method.
        Return InternalUpdateData(dataList)

    End Function

    ''' <summary>
    ''' Update data objects in the database
    ''' </summary>
    ''' <param name="dataList">Data list</param>
    ''' <returns>
    ''' <para>
    '''     StatusUpdateResult.FatalError
    '''     StatusUpdateResult.OK </para></returns> 
    Protected Overrides Function InternalUpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult

        Dim result As StatusUpdateResult

        ' Read in the Finally to tell CompleteTransaction whether to commit. The access, null-list
        ' and validation failures clear it.
        Dim executeTransaction As Boolean = True

        ' BeginUse sits outside the Try, so the Finally's EndUse only runs once BeginUse has
        ' completed.
        Errors.BeginUse()

        Try

            ' check update access
            If Not CheckUpdateAccess("PSFBO_Misc.UpdateData(List)") Then

                executeTransaction = False

                Return StatusUpdateResult.FatalError
            End If

            ' check data list class
            If dataList Is Nothing Then

                Errors.LogError(1041)

                executeTransaction = False

                Return StatusUpdateResult.FatalError
            End If

            ' if no data, quit
            If dataList.Count = 0 Then

                ' An empty list returns OK with executeTransaction still True.
                Return StatusUpdateResult.OK
            End If

            ' we cannot update comments right now
            If dataList.DataType = DataTypes.PSFDT_COMMENT Then

                ' A list of comments is refused as a whole with error 1047. Single comment items
                ' go through the item overload instead.
                Errors.LogError(1047)

                Return StatusUpdateResult.FatalError
            End If

            ' validate data to be updated
            result = ValidateData(dataList)

            ' The whole list is validated before any item is written, so one invalid item keeps
            ' every item in the list from being saved.
            If (result <> StatusUpdateResult.OK) Then

                executeTransaction = False
            End If

            If executeTransaction Then

                ' update items
                For i As Integer = 0 To dataList.Count - 1

                    ' Each item goes through the public item UpdateData, so it gets its own
                    ' access, state and validation checks and its own CompleteTransaction call.
                    ' The first non-OK result ends the loop and is returned, and later items are
                    ' not processed.
                    result = UpdateData(dataList.Item(i))

                    If Not result = StatusUpdateResult.OK Then

                        ' don't continue after an error occured
                        executeTransaction = False

                        Exit For

                    End If

                Next

            End If

            Return result

        Finally

            Errors.EndUse()

            ' Runs after EndUse on every exit path, including exceptions, using whatever value
            ' executeTransaction holds at that moment.
            CompleteTransaction(executeTransaction)

        End Try

    End Function

#End Region

#Region " UpdateData(ByVal dataItem As IPSFNetDataItem) "

    ''' <summary>
    ''' Update data object in the database
    ''' </summary>
    ''' <param name="dataItem">Data item</param>
    ''' <returns>
    ''' <para>
    ''' StatusUpdateResult.Deleted
    ''' StatusUpdateResult.FatalError 
    ''' StatusUpdateResult.NoChanges
    ''' StatusUpdateResult.OK
    ''' StatusUpdateResult.Updated
    ''' </para></returns> 
    <AutoComplete()> _
    Public Function UpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult Implements IPSFBO_Misc.UpdateData

        ' Delegates to the overridable item implementation.
        Return InternalUpdateData(dataItem)

    End Function

    ''' <summary>
    ''' Update data object in the database
    ''' </summary>
    ''' <param name="dataItem">Data item</param>
    ''' <returns>
    ''' <para>
    ''' StatusUpdateResult.Deleted
    ''' StatusUpdateResult.FatalError 
    ''' StatusUpdateResult.NoChanges
    ''' StatusUpdateResult.OK
    ''' StatusUpdateResult.Updated
    ''' </para></returns> 
    <AutoComplete()> _
    Protected Overrides Function InternalUpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult

        ' Starts as FatalError because several early Returns do not assign it, so the Finally then
        ' passes False to CompleteTransaction. The unmodified-item path sets result to OK before
        ' returning, and that case still commits.
        Dim result As StatusUpdateResult = StatusUpdateResult.FatalError

        Dim executeTransaction As Boolean = True

        Try
            Errors.BeginUse()

            ' check session state
            If dataItem Is Nothing Then

                ' A missing item returns FatalError with error 1043. Because result is still
                ' FatalError, the Finally does not commit.
                Errors.LogError(1043)

                Return StatusUpdateResult.FatalError
            End If

            If Not dataItem.HasSession Then

                executeTransaction = False

                ' An item without a session throws MelretixNullSessionStateException instead of
                ' logging an error. executeTransaction is cleared first so the Finally passes
                ' False.
                Throw New MelretixNullSessionStateException(TypeName(dataItem))
            End If

            ' if data item in invalid state (very unlikely)
            If dataItem.State = DataStates.PSFDS_ERROR OrElse dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse dataItem.State = DataStates.PSFDS_NOTSET Then

                ' Error 1063 records both the data type and the offending state.
                Errors.LogError(1063, New Object() {dataItem.DataType, dataItem.State})

                Return StatusUpdateResult.FatalError
            End If

            ' make sure the object is updateable (has valid data in its primary key)
            MELRETIXBusinessObjectBase.CheckObjectUpdateableState(dataItem)

            ' if item not modified means already up-to-date
            If Not dataItem.Modified Then

                result = StatusUpdateResult.OK
                ' Assigning result before the Return matters: the Finally reads result, not the
                ' returned value.
                Return result
            End If

            ' check update access
            If Not CheckUpdateAccess("PSFBO_Misc.UpdateData(Item)") Then

                ' result is still FatalError here, so the Finally passes False to
                ' CompleteTransaction.
                Return StatusUpdateResult.FatalError
            End If

            ' pre-update check
            result = ValidateData(dataItem)

            If (result <> StatusUpdateResult.OK) Then

                executeTransaction = False

            End If

            If executeTransaction Then

                ' Reset to OK after validation passed; the Select below replaces it with the
                ' handler's outcome.
                result = StatusUpdateResult.OK

                ' call update method for selected data type
                Select Case dataItem.DataType

                    ' Each supported data type has its own UpdateData_ handler. Any other type
                    ' falls to Case Else, which logs 1044 with the type and fails.
                    Case DataTypes.PSFDT_TASK
                        result = UpdateData_Task(dataItem)

                    Case DataTypes.PSFDT_USERFIELDDEF
                        result = UpdateData_UserfieldDef(dataItem)

                    Case DataTypes.PSFDT_COMMENT
                        result = UpdateData_Comment(dataItem)

                    Case DataTypes.PSFDT_USERFIELD_SET
                        result = UpdateData_UserfieldSet(dataItem)

                    Case Else

                        ' no update method
                        Errors.LogError(1044, New Object() {dataItem.DataType})

                        result = StatusUpdateResult.FatalError
                End Select
            End If

        Finally

            Errors.EndUse()

            ' Commits only when no check cleared executeTransaction and the final result is OK. A
            ' handler returning FatalError therefore leads to CompleteTransaction(False).
            CompleteTransaction(executeTransaction AndAlso (result = StatusUpdateResult.OK))

        End Try

        Return result

    End Function

#End Region

End Class
