Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

''' <summary>
''' This module provides the implementation of the services that define and handle
''' the PERIOD data and its updates.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> <TransactionAttribute(TransactionOption.Required), MELRETIXContextAttribute()> _
Public Class PSFBO_Periods
    Inherits NorriLia.PSFBO_Periods_Base
    Implements IPSFBO_Periods

#Region "Private methods"

#Region "Updating of Data Objects"

    ''' <summary>Updates the data stored in a PERIOD data item</summary>
    ''' <param name="periodDataItem">Data item to update</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Private Function UpdateData_Period(ByVal periodDataItem As IPSFNetDataItem) As StatusUpdateResult

        ' The function name holds the result, so each early return reports the accumulated status.
        UpdateData_Period = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Unmodified items return OK with their state left untouched.
            If Not periodDataItem.Modified Then
                Return UpdateData_Period
            End If

            ' Any other state does nothing and counts as OK.
            Select Case periodDataItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(UpdateData_Period, Add_Period(periodDataItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(UpdateData_Period, Update_Period(periodDataItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(UpdateData_Period, Delete_Period(periodDataItem))
            End Select

            ' A deleted item is also set back to OK here.
            If UpdateData_Period = StatusUpdateResult.OK Then
                ' All done correctly... 
                ' Bring this item back into sync
                periodDataItem.State = DataStates.PSFDS_OK
                periodDataItem.ResetAll()
            End If

        Finally
            Errors.EndUse()
        End Try
    End Function

    ''' <summary>Adds a unique entry into the PERIOD definitions.</summary>
    ''' <param name="periodDataItem">the theoretically unique data item to add</param>
    ''' <returns>Status result of the update operation</returns>
    ''' <remarks>
    ''' </remarks>
    Private Function Add_Period(ByVal periodDataItem As IPSFNetDataItem) As StatusUpdateResult

        Add_Period = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Adds must be unique.
            Dim yearCode As String = CUtils.DataValueAsStr(periodDataItem, 1)
            Dim periodCode As String = CUtils.DataValueAsStr(periodDataItem, 2)

            ' The duplicate check ignores access level and covers the active company when periods
            ' are per company. With a blank period code it checks the year row.
            If CheckPeriod(yearCode, periodCode, False) <> PeriodTypes.DoesNotExist Then
                Errors.LogError(2405, yearCode, periodCode)
                SetUpdateResult(Add_Period, StatusUpdateResult.FatalError)
                Return Add_Period
            End If

            ' A period without an end date has an inferred end.
            Dim isInferredPeriod As Boolean = CUtils.DataValueAsDate(periodDataItem, 4, False) = Date.MinValue

            ' In the database, registry periods have no end dates (that is, they are inferred)
            If PeriodCodeIsRegister(yearCode, periodCode) Then
                isInferredPeriod = True
            End If

            Using sqlH As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sqlH.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                sqlH.AddTable("[M_PERIOD]")
                sqlH.AddValue("[YEARCODE]", sqlH.AddParameter(yearCode))
                sqlH.AddValue("[PERIOD]", sqlH.AddParameterN(periodCode))
                sqlH.AddValue("[TITLE]", sqlH.AddParameterN(CUtils.DataValueAsStr(periodDataItem, 3)), True)
                If Not isInferredPeriod Then
                    sqlH.AddValue("[PERIODEND]", sqlH.AddParameter(CUtils.DataValueAsDate(periodDataItem, 4)))
                Else
                    sqlH.AddValue("[PERIODEND]", "NULL")
                End If
                sqlH.AddValue("[ACCESS]", sqlH.AddParameter(CUtils.DataValueAsInt(periodDataItem, 5)))
                sqlH.AddValue("[MNEMONIC]", sqlH.AddParameterN(CUtils.DataValueAsStr(periodDataItem, 6)), True)
                ' The company column is written only when periods are kept per company, matching
                ' the company filters in the base class.
                If ContextUtilities.Session.PeriodsByCompany() Then sqlH.AddValue("[COMPANYCODE]", sqlH.AddParameter(ContextUtilities.Session.ActiveCompany))
                sqlH.SelectIdentity()

                ' The new identity is stored in value 0, which later updates and deletes use to
                ' find the row.
                Dim periodId As Integer = ExecQuery(sqlH)
                periodDataItem.ISV(0, periodId)

                Return Add_Period

            End Using

        Finally
            Errors.EndUse()
        End Try
    End Function

    ''' <summary>Updates a unique entry in the PERIOD definitions.</summary>
    ''' <param name="periodDataItem">the theoretically unique data item to update</param>
    ''' <returns>Status result of the update operation</returns>
    ''' <remarks>
    '''  The year and period codes (the unique key) are not changed.
    ''' </remarks>
    Private Function Update_Period(ByVal periodDataItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            If periodDataItem.DataChanged Then
                Dim yearCode As String
                Dim periodCode As String

                ' Original codes are used, so the register decision follows the stored key, not
                ' any edited codes.
                periodCode = CUtils.DataOriginalValueAsStr(periodDataItem, 2)
                yearCode = CUtils.DataOriginalValueAsStr(periodDataItem, 1)

                ' The end date, unlike the key, comes from the current value.
                Dim isInferredPeriod As Boolean = CUtils.DataValueAsDate(periodDataItem, 4, False) = Date.MinValue

                ' In the database, registry periods have no end dates (that is, they are inferred)
                If PeriodCodeIsRegister(yearCode, periodCode) Then
                    isInferredPeriod = True
                End If

                Using sqlH As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    sqlH.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    sqlH.AddTable("[M_PERIOD]")
                    sqlH.AddValue("[TITLE]", sqlH.AddParameterN(CUtils.DataValueAsStr(periodDataItem, 3)))
                    If Not isInferredPeriod Then
                        sqlH.AddValue("[PERIODEND]", sqlH.AddParameter(CUtils.DataValueAsDate(periodDataItem, 4)))
                    Else
                        sqlH.AddValue("[PERIODEND]", "NULL")
                    End If
                    sqlH.AddValue("[ACCESS]", sqlH.AddParameter(CUtils.DataValueAsInt(periodDataItem, 5)))
                    sqlH.AddValue("[MNEMONIC]", sqlH.AddParameterN(CUtils.DataValueAsStr(periodDataItem, 6)))

                    ' The row is found by its original ID.
                    sqlH.AddStatementPredicate("[ID]=" & sqlH.AddParameter(CUtils.DataOriginalValueAsInt(periodDataItem, 0)))

                    ExecQuery(sqlH)
                End Using
            End If

        Finally
            Errors.EndUse()
        End Try

        ' OK is returned whether or not anything was written. Without changed data no statement
        ' runs.
        Return StatusUpdateResult.OK

    End Function

    ''' <summary>Deletes the unique entry in the PERIOD definitions, unless the period is in use.</summary>
    ''' <param name="periodDataItem">the theoretically unique data item to delete</param>
    ''' <returns>Status result of the delete operation</returns>
    Private Function Delete_Period(ByVal periodDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim yearCode As String
        Dim periodCode As String

        Delete_Period = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            yearCode = CUtils.DataOriginalValueAsStr(periodDataItem, 1)
            periodCode = CUtils.DataOriginalValueAsStr(periodDataItem, 2)
            ' With a blank period code this tests the year row, which cannot be deleted while any
            ' of its periods exist.
            If PeriodIsActive(yearCode, periodCode) Then
                Errors.LogError(2406, yearCode, periodCode)
                SetUpdateResult(Delete_Period, StatusUpdateResult.FatalError)
                Return Delete_Period
            End If

            Using sqlH As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sqlH.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                sqlH.AddTable("[M_PERIOD]")
                ' The row is deleted by its original ID.
                sqlH.AddStatementPredicate("[ID]=" & sqlH.AddParameter(CUtils.DataOriginalValueAsInt(periodDataItem, 0)))

                ExecQuery(sqlH)
            End Using

        Finally
            Errors.EndUse()
        End Try
    End Function

#End Region

#End Region

#Region "Update Methods"

    ''' <summary>Updates the indicated list of defined data objects. Unless otherwise noted, individual
    ''' data items may be updated more than once so multiple item updates should be idempotent.
    ''' That is, two (or more) updates of an individual data item should return the same result
    ''' and not change the content of the data item.</summary>
    ''' <param name="dataList">The list of data items to update</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    <AutoComplete()> _
    Public Function UpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult Implements IPSFBO_Periods.UpdateData

        Return InternalUpdateData(dataList)

    End Function

    Protected Overrides Function InternalUpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult
        Dim commitWaiting As Boolean = True

        Errors.BeginUse()

        Try

            ' Access is checked before the list is examined, so a null list from a caller without
            ' access logs no 1041.
            If Not CheckUpdateAccess("PSFBO_Periods.UpdateData(List)") Then
                commitWaiting = False
                Return StatusUpdateResult.FatalError
            End If

            If (dataList Is Nothing) Then
                ' No data is very wrong.
                Errors.LogError(1041)
                ' The Finally block passes commitWaiting to CompleteTransaction, so every early
                ' failure must clear it.
                commitWaiting = False
                Return StatusUpdateResult.FatalError

            ElseIf (dataList.Count = 0) Then
                ' No data nothing more to do. Validation OK
                Return StatusUpdateResult.OK

            Else
                ' In this object and BO method all of the items are crucial...
                Dim status As StatusUpdateResult

                ' The whole list is validated before any write, so one invalid item blocks every
                ' write.
                status = MyBase.ValidateData(dataList)

                If status <> StatusUpdateResult.OK Then
                    commitWaiting = False
                End If

                If (commitWaiting) Then
                    status = StatusUpdateResult.OK

                    ' For each of the data items
                    ' Update the record.
                    ' If the result is not OK then stop processing.
                    For rowIndex As Integer = 0 To dataList.Count - 1

                        ' Each item goes through the single-item path, which checks access again
                        ' and calls CompleteTransaction for that item. Items validated above are
                        ' not validated again.
                        status = UpdateData(dataList.Item(rowIndex))

                        If status <> StatusUpdateResult.OK Then
                            commitWaiting = False
                            ' Items before the failing one have already been written. Clearing
                            ' commitWaiting is what stops them from being committed here.
                            Exit For
                        End If
                    Next
                End If

                Return status
            End If

        Finally
            Errors.EndUse()
            ' This runs after EndUse on every path. An empty list keeps commitWaiting True.
            CompleteTransaction(commitWaiting)
        End Try
    End Function

    ''' <summary>
    ''' Updates the state of the indicated data object.
    ''' </summary>
    ''' <param name="dataItem">The data item to change.</param>
    ''' <returns>
    ''' <list type="table">
    ''' <listheader><term>Value</term><description>Meaning</description></listheader>
    ''' <item><term>OK</term><description>No errors detected</description></item>
    ''' <item><term>FatalError</term><description>A severe error was encountered in the processing of the request.</description></item>
    ''' </list>
    ''' </returns>
    <AutoComplete()> _
    Public Function UpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult Implements IPSFBO_Periods.UpdateData
        Return InternalUpdateData(dataItem)
    End Function

    Protected Overrides Function InternalUpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim commitWaiting As Boolean = True

        Try
            Errors.BeginUse()

            If (dataItem Is Nothing) Then
                ' No data is very wrong.
                commitWaiting = False
                Errors.LogError(1043)
                Return StatusUpdateResult.FatalError

            ElseIf (Not dataItem.HasSession) Then
                ' All data items must have it
                commitWaiting = False
                ' The Finally block still completes the transaction without commit before the
                ' exception leaves.
                Throw New MelretixNullSessionStateException(TypeName(dataItem))

            ElseIf ((dataItem.State = DataStates.PSFDS_ERROR) OrElse _
                    (dataItem.State = DataStates.PSFDS_UNAVAILABLE) OrElse _
                    (dataItem.State = DataStates.PSFDS_NOTSET)) Then
                ' There is NO VALID DATA
                commitWaiting = False
                Errors.LogError(1063, dataItem.DataType, dataItem.State)
                Return StatusUpdateResult.FatalError

            Else
                ' A "normal" request.
                CheckObjectUpdateableState(dataItem)

                ' No changed data is not an error condition. Return success and do nothing.
                If Not dataItem.Modified Then
                    ' An unmodified item succeeds without an access check and leaves commitWaiting
                    ' True.
                    Return StatusUpdateResult.OK
                End If

                If Not CheckUpdateAccess("PSFBO_Periods.UpdateData(Item)") Then
                    commitWaiting = False
                    Return StatusUpdateResult.FatalError
                End If

                Dim actionResult As StatusUpdateResult

                ' In this object and BO method all of the items are crucial at every step...
                actionResult = ValidateData(dataItem)

                If actionResult <> StatusUpdateResult.OK Then
                    commitWaiting = False
                End If

                If (commitWaiting) Then
                    ' Data item updates are object type specific.
                    Select Case dataItem.DataType
                        Case DataTypes.PSFDT_PERIOD

                            actionResult = UpdateData_Period(dataItem)

                            If actionResult <> StatusUpdateResult.OK Then
                                commitWaiting = False
                            End If

                        Case Else
                            ' Unknown SINGLE item update object.
                            commitWaiting = False
                            Errors.LogError(1044, dataItem.DataType)
                            Return StatusUpdateResult.FatalError

                    End Select
                End If

                ' This holds either the validation failure or the result of the write.
                Return actionResult

            End If   ' That is, is there data to work with and does it have a valid state
        Finally
            Errors.EndUse()
            CompleteTransaction(commitWaiting)
        End Try
    End Function

#End Region

End Class
