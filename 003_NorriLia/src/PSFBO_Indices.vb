' Saves index definitions and their values to the database inside a required COM+ transaction. A
' list or a single item comes in through UpdateData and passes access, state and validation checks
' in InternalUpdateData. It is then sent by data type to UpdateData_Index or
' UpdateData_IndexValue, which choose add, update or delete from the item's State. New indexes are
' inserted into M_KEYS and then pass their key name down to their associated values, which go into
' D_KEYVALUES; an existing value can only have its title changed or be deleted by its original ID.
' Each method brackets its work with Errors.BeginUse and EndUse, and each UpdateData entry point
' ends by calling CompleteTransaction with its success flag.
#Region "Imports"

Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

#End Region

''' <summary>
''' TransactionOption.Required makes every call run inside a COM+ transaction, joining the caller's
''' if one exists, so the inserts, updates and deletes below commit or roll back together.
''' </summary>
<ComVisible(False)> _
<Transaction(TransactionOption.Required)> _
<MELRETIXContext()> _
Public Class PSFBO_Indices
    Inherits PSFBO_Indices_Base
    Implements IPSFBO_Indices

#Region "Construction"
    Public Sub New()

        MyBase.New()

    End Sub

    Protected Overrides Sub Cleanup()

    End Sub

#End Region

#Region "Update methods"

    ''' <summary>
    ''' Routes an index item to add, update or delete by its State; any other state leaves the
    ''' result OK without touching the database, and unmodified items are skipped entirely.
    ''' </summary>
    Private Function UpdateData_Index(ByVal indexDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim t As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If Not indexDataItem.Modified Then
                Return t
            End If

            Select Case indexDataItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(t, Add_Index(indexDataItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(t, Update_Index(indexDataItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(t, Delete_Index(indexDataItem))
            End Select


            ' Only a fully OK result marks the item PSFDS_OK and resets its change tracking, so a
            ' failed item keeps its pending state and modified flags.
            If t = StatusUpdateResult.OK Then
                indexDataItem.State = DataStates.PSFDS_OK
                indexDataItem.ResetAll()
            End If
        Finally
            Errors.EndUse()
        End Try

        Return t
    End Function

    ''' <summary>
    ''' Same dispatch as UpdateData_Index for a single index value; indexName is passed on only to
    ''' Add_IndexValue, where a non-blank name replaces the value's own key name.
    ''' </summary>
    Private Function UpdateData_IndexValue(ByVal indexValueDataItem As IPSFNetDataItem, _
                                           ByVal indexName As String) As StatusUpdateResult
        Dim t As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If Not indexValueDataItem.Modified Then Return t

            Select Case indexValueDataItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(t, Add_IndexValue(indexValueDataItem, indexName))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(t, Update_IndexValue(indexValueDataItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(t, Delete_IndexValue(indexValueDataItem))
            End Select

            If t = StatusUpdateResult.OK Then
                indexValueDataItem.State = DataStates.PSFDS_OK
                indexValueDataItem.ResetAll()
            End If
        Finally
            Errors.EndUse()
        End Try

        Return t

    End Function

    ''' <summary>
    ''' Inserts the index header before its values, so the new key exists before any value is
    ''' written under it.
    ''' </summary>
    Private Function Add_Index(ByVal indexDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim updateResult As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Slot 1 holds the key name; if CheckIndex rejects it, error 2613 is logged and the
            ' method returns before any SQL runs, so none of the associated values are written
            ' either.
            Dim indexKey As String = CUtils.DataValueAsStr(indexDataItem, 1)
            If CheckIndex(indexKey) <> StatusUpdateResult.OK Then
                Errors.LogError(2613, indexKey)
                SetUpdateResult(updateResult, StatusUpdateResult.FatalError)
                Return updateResult
            End If

            Using Ins As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                Ins.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                Ins.AddTable("[M_KEYS]")
                Ins.AddValue("[KEYNAME]", Ins.AddParameter(indexKey))
                Ins.AddValue("[TITLE]", Ins.AddParameterN(CUtils.DataValueAsStr(indexDataItem, 2)), True)
                Ins.AddValue("[KEYLEDGER]", Ins.AddParameter(CUtils.DataValueAsStr(indexDataItem, 3)))
                Ins.AddValue("[LEDGER]", Ins.AddParameterN(CUtils.DataValueAsStr(indexDataItem, 4)), True)
                Ins.AddValue("[KEYFIELD]", Ins.AddParameterN(CUtils.DataValueAsStr(indexDataItem, 5)), True)
                Ins.AddValue("[KEYVALUE]", Ins.AddParameter(CUtils.DataValueAsStr(indexDataItem, 6)))
                Ins.AddValue("[KEYENTRIES]", Ins.AddParameter(CUtils.DataValueAsStr(indexDataItem, 7)))
                Ins.AddValue("[KEYSTATE]", Ins.AddParameter(CUtils.DataValueAsStr(indexDataItem, 8)))

                ' SelectIdentity makes ExecQuery return the new row's identity, which is written
                ' back into slot 0 so the item now carries its database ID.
                Ins.SelectIdentity()
                Dim id As Integer = ExecQuery(Ins)

                indexDataItem.ISV(0, id)
            End Using

            ' Each associated value is given the parent's key name, which overwrites the value's
            ' own slot 1 when it is added; results are merged into updateResult, and the loop
            ' carries on even after one value fails.
            For Each indexVal As IPSFNetDataItem In indexDataItem.AssocList(DataTypes.PSFDT_INDEXVALUE)
                SetUpdateResult(updateResult, UpdateData_IndexValue(indexVal, indexKey))
            Next

        Finally
            Errors.EndUse()

        End Try

        Return updateResult
    End Function

    ''' <summary>
    ''' Changes to an existing index header are refused: if its own data changed, error 1039 is
    ''' logged and the result becomes FatalError, yet the associated values are still processed.
    ''' </summary>
    Private Function Update_Index(ByVal indexDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim updateResult As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If indexDataItem.DataChanged Then
                Errors.LogError(1039)
                SetUpdateResult(updateResult, StatusUpdateResult.FatalError)
            End If

            For Each indexVal As IPSFNetDataItem In indexDataItem.AssocList(DataTypes.PSFDT_INDEXVALUE)
                ' An empty name tells Add_IndexValue to keep whatever key name the value already
                ' holds in slot 1.
                SetUpdateResult(updateResult, UpdateData_IndexValue(indexVal, String.Empty))
            Next

        Finally
            Errors.EndUse()

        End Try

        Return updateResult
    End Function

    ''' <summary>
    ''' Deleting an index is not carried out: the method only logs 1039 and reports FatalError, so
    ''' no SQL is issued against M_KEYS or its values.
    ''' </summary>
    Private Function Delete_Index(ByVal indexDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim updateResult As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            Errors.LogError(1039)
            SetUpdateResult(updateResult, StatusUpdateResult.FatalError)

        Finally
            Errors.EndUse()
        End Try

        Return updateResult
    End Function

    ''' <summary>
    ''' Inserts one value row into D_KEYVALUES and stores the new identity in slot 0.
    ''' </summary>
    Private Function Add_IndexValue(ByVal indexValueDataItem As IPSFNetDataItem, _
                                    ByVal indexName As String) As StatusUpdateResult
        Dim t As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' A non-blank parent name overrides slot 1; for example, when Add_Index for key REGION
            ' passes REGION here, the value is stored under REGION whatever slot 1 held before. A
            ' blank or whitespace name leaves slot 1 as it is.
            If Not String.IsNullOrWhiteSpace(indexName) Then
                indexValueDataItem.ISV(1, indexName)
            End If

            ' Reading slot 1 back after the optional overwrite gives one source for the name used
            ' in the check, the error message and the insert.
            indexName = CUtils.DataValueAsStr(indexValueDataItem, 1)

            Dim indexValue As String = CUtils.DataValueAsStr(indexValueDataItem, 2)

            ' A name and value pair rejected by CheckIndexValue logs 2614 with both parts and
            ' returns before the insert.
            If CheckIndexValue(indexName, indexValue) <> StatusUpdateResult.OK Then
                Errors.LogError(2614, indexName, indexValue)
                SetUpdateResult(t, StatusUpdateResult.FatalError)
                Return t
            End If

            Using Ins As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                Ins.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                Ins.AddTable("[D_KEYVALUES]")
                Ins.AddValue("[KEYNAME]", Ins.AddParameter(indexName))
                Ins.AddValue("[KEYVALUE]", Ins.AddParameter(indexValue))
                Ins.AddValue("[TITLE]", Ins.AddParameterN(CUtils.DataValueAsStr(indexValueDataItem, 3)), True)

                Ins.SelectIdentity()
                Dim id As Integer = ExecQuery(Ins)

                indexValueDataItem.ISV(0, id)
            End Using

        Finally
            Errors.EndUse()
        End Try

        Return t
    End Function

    ''' <summary>
    ''' Only TITLE can change on an existing value; KEYNAME and KEYVALUE are not part of the UPDATE.
    ''' When DataChanged is false no statement runs, and the result is OK in either case.
    ''' </summary>
    Private Function Update_IndexValue(ByVal indexValueDataItem As IPSFNetDataItem) As StatusUpdateResult
        Try
            Errors.BeginUse()

            If indexValueDataItem.DataChanged Then
                Using Upd As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    Upd.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    Upd.AddTable("[D_KEYVALUES]")
                    ' The row is found by the original value of slot 0, so the stored row is
                    ' targeted even if the item's current ID has been altered.
                    Upd.AddStatementPredicate("[ID]=" & Upd.AddParameter( _
                                              CUtils.DataOriginalValueAsInt(indexValueDataItem, 0)))
                    Upd.AddValue("[TITLE]", Upd.AddParameterN(CUtils.DataValueAsStr(indexValueDataItem, 3)))

                    ExecQuery(Upd)
                End Using
            End If

        Finally
            Errors.EndUse()
        End Try

        Return StatusUpdateResult.OK
    End Function

    ''' <summary>
    ''' Removes the value row matched by the original ID in slot 0 and reports OK once ExecQuery
    ''' returns.
    ''' </summary>
    Private Function Delete_IndexValue(ByVal indexValueDataItem As IPSFNetDataItem) As StatusUpdateResult
        Try
            Errors.BeginUse()

            Using upd As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                upd.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                upd.AddTable("[D_KEYVALUES]")
                upd.AddStatementPredicate("[ID]=" & upd.AddParameter(CUtils.DataOriginalValueAsInt(indexValueDataItem, 0)))

                ExecQuery(upd)
            End Using

        Finally
            Errors.EndUse()
        End Try

        Return StatusUpdateResult.OK
    End Function
#End Region

#Region "Data update method"

    ''' <summary>
    ''' AutoComplete lets COM+ vote to commit when the method returns normally and to abort when it
    ''' throws.
    ''' </summary>
    <AutoComplete()> _
        Overloads Function UpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult _
            Implements IPSFBO_Indices.UpdateData
        Return InternalUpdateData(dataList)
    End Function

    ''' <summary>
    ''' Handles a whole list as one unit: access and null checks, then ValidateData over the list,
    ''' then each item through the public single-item UpdateData, stopping at the first non-OK
    ''' result.
    ''' </summary>
    Protected Overrides _
        Function InternalUpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult
        Dim updateResult As StatusUpdateResult
        Dim continueProcessing As Boolean = True

        Errors.BeginUse()

        Try
            '---- Check access
            If Not CheckUpdateAccess("PSFBO_Indices.UpdateData(List)") Then
                continueProcessing = False
                Return StatusUpdateResult.FatalError
            End If

            If dataList Is Nothing Then
                Errors.LogError(1041)
                continueProcessing = False
                Return StatusUpdateResult.FatalError
            End If

            '---- No data to update so just return
            If dataList.Count = 0 Then
                ' An empty list returns OK with continueProcessing still True, so the transaction
                ' is completed as successful.
                Return StatusUpdateResult.OK
            End If

            '---- Validate the data in the data list before updating it
            updateResult = ValidateData(dataList)

            If updateResult <> StatusUpdateResult.OK Then continueProcessing = False

            '---- Call UpdateData for each item in the list
            If continueProcessing Then
                updateResult = StatusUpdateResult.OK

                For i As Integer = 0 To dataList.Count - 1
                    ' Each item goes through InternalUpdateData(item), which repeats the access
                    ' and validation checks for that item and calls CompleteTransaction with its
                    ' own result before the list-level call in Finally.
                    updateResult = UpdateData(dataList.Item(i))

                    If updateResult <> StatusUpdateResult.OK Then
                        continueProcessing = False
                        Exit For
                    End If
                Next i
            End If

            Return updateResult
        Finally
            Errors.EndUse()

            ' Runs on every exit path with the flag that the checks and the item loop left; it is
            ' False after a failed access check, a null list, failed validation or a failed item.
            CompleteTransaction(continueProcessing)
        End Try
    End Function

    <AutoComplete()>
        Overloads Function UpdateData(ByVal dataItem As IPSFNetDataItem) As _
            StatusUpdateResult Implements IPSFBO_Indices.UpdateData
        Return InternalUpdateData(dataItem)
    End Function

    ''' <summary>
    ''' Checks a single item in order: null, session, usable state, updateable state, modified flag,
    ''' access and validation, and only then dispatches on DataType.
    ''' </summary>
    <AutoComplete()>
    Protected Overrides Function InternalUpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult
        ' Starts as FatalError, so every return before the dispatch below, except the
        ' unmodified OK return, leaves the Finally block completing the transaction as
        ' unsuccessful.
        Dim updateResult As StatusUpdateResult = StatusUpdateResult.FatalError
        Dim continueProcessing As Boolean = True

        Try
            Errors.BeginUse()

            If dataItem Is Nothing Then
                Errors.LogError(1043)
                Return StatusUpdateResult.FatalError
            End If

            '---- We must have a session
            If Not dataItem.HasSession Then
                ' A missing session is thrown rather than logged, so it passes through Finally
                ' with updateResult still FatalError.
                Throw New MelretixNullSessionStateException(TypeName(dataItem))
            End If

            '---- Is this data item OK?
            If (dataItem.State = DataStates.PSFDS_ERROR) OrElse _
                 (dataItem.State = DataStates.PSFDS_UNAVAILABLE) OrElse _
                 (dataItem.State = DataStates.PSFDS_NOTSET) Then
                Errors.LogError(1063, dataItem.DataType, dataItem.State)
                Return StatusUpdateResult.FatalError
            End If

            ' CheckObjectUpdateableState runs before the modified check, so even an unmodified
            ' item must pass it.
            CheckObjectUpdateableState(dataItem)

            '---- Nothing to update if this has not been modified
            If Not dataItem.Modified Then
                ' An unmodified item returns OK before access is checked, and the Finally
                ' completes the transaction as successful.
                updateResult = StatusUpdateResult.OK
                Return updateResult
            End If

            '---- Should this object be updated
            If Not CheckUpdateAccess("PSFBO_Indices.UpdateData(Item)") Then
                Return StatusUpdateResult.FatalError
            End If

            '---- Validate the data in the data item
            updateResult = ValidateData(dataItem)

            If updateResult <> StatusUpdateResult.OK Then continueProcessing = False

            If continueProcessing Then
                updateResult = StatusUpdateResult.OK

                Select Case dataItem.DataType
                    Case DataTypes.PSFDT_INDEX
                        updateResult = UpdateData_Index(dataItem)
                    Case DataTypes.PSFDT_INDEXVALUE
                        ' A value updated on its own gets an empty index name, so a new value
                        ' keeps the key name already in its slot 1.
                        updateResult = UpdateData_IndexValue(dataItem, String.Empty)
                    Case Else
                        Errors.LogError(1044, dataItem.DataType)
                        updateResult = StatusUpdateResult.FatalError
                End Select
            End If

        Finally
            ' Success needs both the validation flag and an OK result from the dispatch; an
            ' unknown DataType sets FatalError here through error 1044.
            CompleteTransaction(continueProcessing AndAlso updateResult = StatusUpdateResult.OK)

            Errors.EndUse()
        End Try

        Return updateResult
    End Function
#End Region

End Class
