' Saves budget and budget profile items to the M_BUDGET and M_BUDPROFILE tables inside a COM+
' transaction. A caller passes a single item or a list to UpdateData. The list path checks access,
' validates the whole list, then sends each item through the single-item path and stops at the
' first failure. The single-item path rejects unusable items, validates, and dispatches by data
' type to a per-type router that picks add, update or delete from the item's state. Each
' InternalUpdateData ends by passing a success flag to CompleteTransaction.
#Region "Imports"
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices
#End Region

''' <summary>
''' With TransactionOption.Required, a call joins the caller's transaction or starts a new one, so
''' the rows written for several items commit or abort together.
''' </summary>
<ComVisible(False), Transaction(TransactionOption.Required), MELRETIXContext()> Public Class PSFBO_Budgets
	Inherits NorriLia.PSFBO_Budgets_Base
	Implements IPSFBO_Budgets

	''' <summary>
	''' Message numbers for the texts in MelretixErrors.resx.
	''' </summary>
	Private Const DCERRCODE_ARGUMENT_IS_NOTHING As Integer = 3800
	Private Const ERRCODE_ITEMHASERRORONLOAD As Integer = 3801
	Private Const ERRCODE_NOTSUPPORTEDDATATYPE As Integer = 3802


	Public Sub New()
		MyBase.New()
	End Sub


	''' <summary>
	''' Picks the SQL action from the item's state: new items are inserted, loaded items updated,
	''' and items marked for deletion go to Delete_Budget, which refuses. A state outside these
	''' three leaves result at OK. The item is set to PSFDS_OK and reset only when result is zero,
	''' so after a failed insert it stays NEW.
	''' </summary>
	Private Function UpdateData_Budget(ByVal budgetDataItem As NorriLia.IPSFNetDataItem) _
	As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult
		Dim result As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult

		result = StatusUpdateResult.OK

		Try
			Errors.BeginUse()

			'
			'	if there is nothing to update than simply exit here
			'
			If Not budgetDataItem.Modified Then Return result


			'
			'	start the update here
			'
			Select Case budgetDataItem.State
				Case DataStates.PSFDS_NEW
					SetUpdateResult(result, Me.Add_Budget(budgetDataItem))

				Case DataStates.PSFDS_OK
					SetUpdateResult(result, Me.Update_Budget(budgetDataItem))

				Case DataStates.PSFDS_FORDELETION
					SetUpdateResult(result, Me.Delete_Budget(budgetDataItem))
			End Select


			'
			'	everything seems to be ok -> reset everything
			'
			If result = 0 Then
				'
				'	set new datastate
				'
				budgetDataItem.State = DataStates.PSFDS_OK

				'
				'  reset everything
				'
				budgetDataItem.ResetAll()
			End If
		Finally
			Errors.EndUse()
		End Try

		Return result
	End Function

	''' <summary>
	''' Same state dispatch as UpdateData_Budget, routed to the profile add, update and delete
	''' methods.
	''' </summary>
	Private Function UpdateData_BudgetProfile(ByVal profileDataItem As NorriLia.IPSFNetDataItem) _
	As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult
		Dim result As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult

		result = StatusUpdateResult.OK

		Try
			Errors.BeginUse()

			'
			'	if there is nothing to update than simply exit here
			'
			If Not profileDataItem.Modified Then Return result


			'
			'	start the update here
			'
			Select Case profileDataItem.State
				Case DataStates.PSFDS_NEW
					SetUpdateResult(result, Me.Add_BudgetProfile(profileDataItem))

				Case DataStates.PSFDS_OK
					SetUpdateResult(result, Me.Update_BudgetProfile(profileDataItem))

				Case DataStates.PSFDS_FORDELETION
					SetUpdateResult(result, Me.Delete_BudgetProfile(profileDataItem))
			End Select


			'
			'	everything seems to be ok -> reset everything
			'
			If result = 0 Then
				'
				'	set new datastate
				'
				profileDataItem.State = DataStates.PSFDS_OK

				'
				'  reset everything
				'
				profileDataItem.ResetAll()
			End If
		Finally
			Errors.EndUse()
		End Try

		Return result
	End Function

	''' <summary>
	''' Inserts one M_BUDGET row from the item's positional values: 0 code, 1 title, 2 access
	''' (default 0), 3 transactional flag (default True). CheckBudgetCode must return 0 for the
	''' code. Otherwise message 1612 is logged with the code and FatalError is returned before any
	''' SQL runs.
	''' </summary>
	Private Function Add_Budget(ByVal budgetDataItem As NorriLia.IPSFNetDataItem) _
	As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult
		Dim result As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult
		Dim retcode As Integer
		Dim budgetCode As String

		result = StatusUpdateResult.OK

		Try
			Errors.BeginUse()


			'
			'  check the budget number
			'
			budgetCode = CUtils.DataValueAsStr(budgetDataItem, 0)
			If (CheckBudgetCode(budgetCode) <> 0) Then
				'
				'	number already taken or not usable -> return error
				'
				Errors.LogError(1612, budgetCode)
				SetUpdateResult(result, StatusUpdateResult.FatalError)
				Return result
			End If


			'
			'  insert statement
			'
			Using query As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

				query.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
				query.AddTable("[M_BUDGET]")
				query.AddValue("[BUDGETCODE]", query.AddParameter(budgetCode))
				query.AddValue("[TITLE]", query.AddParameterN(CUtils.DataValueAsStr(budgetDataItem, 1)), True)
				query.AddValue("[ACCESS]", query.AddParameter(CUtils.DataValueAsInt(budgetDataItem, 2, 0)))
				query.AddValue("[TRANSACTIONAL]", query.AddParameter10(CUtils.DataValueAsBoolean(budgetDataItem, 3, True)))
				' The return value of ExecQuery is stored as the new ID. For example, an insert
				' that returns 17 puts 17 into value 4, the ID that Update_Budget later matches in
				' its WHERE clause.
				query.SelectIdentity()


				retcode = ExecQuery(query)


				'
				'  set the new id
				'
				budgetDataItem.ISV(4, retcode)
			End Using
		Finally
			Errors.EndUse()
		End Try

		Return result
	End Function

	''' <summary>
	''' Runs only when DataChanged is set and writes title, access and transactional flag. The
	''' budget code is not in the SET list, so it cannot change here. The row is found by the
	''' original value of ID (index 4), and the method returns OK without inspecting ExecQuery.
	''' </summary>
	Private Function Update_Budget(ByVal budgetDataItem As NorriLia.IPSFNetDataItem) _
	As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult

		Try
			Errors.BeginUse()

			If budgetDataItem.DataChanged Then

				Using query As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

					query.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
					query.AddTable("[M_BUDGET]")
					query.AddStatementPredicate("[ID]=" & query.AddParameter(CUtils.DataOriginalValueAsInt(budgetDataItem, 4)))
					query.AddValue("[TITLE]", query.AddParameter(CUtils.DataValueAsStr(budgetDataItem, 1)))
					query.AddValue("[ACCESS]", query.AddParameter(CUtils.DataValueAsInt(budgetDataItem, 2, 0)))
					query.AddValue("[TRANSACTIONAL]", query.AddParameter10(CUtils.DataValueAsBoolean(budgetDataItem, 3, True)))


					ExecQuery(query)
				End Using
			End If
		Finally
			Errors.EndUse()
		End Try

		Return StatusUpdateResult.OK
	End Function

	''' <summary>
	''' Deleting budgets is refused: every call logs message 1039 and returns FatalError, so no
	''' M_BUDGET row is removed here.
	''' </summary>
	Private Function Delete_Budget(ByVal budgetDataItem As NorriLia.IPSFNetDataItem) _
	As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult
		Dim result As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult

		result = StatusUpdateResult.OK

		Try
			Errors.BeginUse()

			Errors.LogError(1039)
			SetUpdateResult(result, StatusUpdateResult.FatalError)
		Finally
			Errors.EndUse()
		End Try

		Return result
	End Function

	''' <summary>
	''' Inserts one M_BUDPROFILE row: value 0 is the profile key, 1 the title, 2 the entry mode.
	''' CheckProfile must return 0 for the key; otherwise message 1633 is logged with it and no row
	''' is written. No identity is read back.
	''' </summary>
	Private Function Add_BudgetProfile(ByVal profileDataItem As NorriLia.IPSFNetDataItem) _
	As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult
		Dim result As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult
		Dim profile As String

		result = StatusUpdateResult.OK

		Try
			Errors.BeginUse()


			'
			'  check the profile
			'
			profile = CUtils.DataValueAsStr(profileDataItem, 0)
			If (CheckProfile(profile) <> 0) Then
				'
				'	number already taken or not usable -> return error
				'
				Errors.LogError(1633, profile)
				SetUpdateResult(result, StatusUpdateResult.FatalError)
				Return result
			End If


			'
			'  insert statement
			'
			Using query As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

				query.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
				query.AddTable("[M_BUDPROFILE]")
				query.AddValue("[PROFILE]", query.AddParameter(profile))
				query.AddValue("[TITLE]", query.AddParameterN(CUtils.DataValueAsStr(profileDataItem, 1)), True)
				query.AddValue("[ENTRYMODE]", query.AddParameterN(CUtils.DataValueAsStr(profileDataItem, 2)))

				ExecQuery(query)
			End Using
		Finally
			Errors.EndUse()
		End Try

		Return result
	End Function

	''' <summary>
	''' Matches the row on the current value 0, not its original value, so if the key were edited
	''' the update would target the row carrying the new key. Only title and entry mode are written,
	''' and the method returns OK whether or not anything was written.
	''' </summary>
	Private Function Update_BudgetProfile(ByVal profileDataItem As NorriLia.IPSFNetDataItem) _
	As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult
		Dim profile As String

		Try
			Errors.BeginUse()

			profile = CUtils.DataValueAsStr(profileDataItem, 0)

			If profileDataItem.DataChanged Then

				Using query As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

					query.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
					query.AddTable("[M_BUDPROFILE]")
					query.AddStatementPredicate("[PROFILE]=" & query.AddParameter(profile))
					query.AddValue("[TITLE]", query.AddParameter(CUtils.DataValueAsStr(profileDataItem, 1)))
					query.AddValue("[ENTRYMODE]", query.AddParameter(CUtils.DataValueAsStr(profileDataItem, 2)))

					ExecQuery(query)
				End Using
			End If
		Finally
			Errors.EndUse()
		End Try

		Return StatusUpdateResult.OK
	End Function

	''' <summary>
	''' Profiles cannot be deleted either: message 1039 is logged and FatalError returned for every
	''' item.
	''' </summary>
	Private Function Delete_BudgetProfile(ByVal profileDataItem As NorriLia.IPSFNetDataItem) _
	As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult
		Dim result As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult

		result = StatusUpdateResult.OK

		Try
			Errors.BeginUse()

			Errors.LogError(1039)
			SetUpdateResult(result, StatusUpdateResult.FatalError)
		Finally
			Errors.EndUse()
		End Try

		Return result
	End Function

	<AutoComplete()> Public Overloads Function UpdateData( _
	 ByVal dataList As NorriLia.IPSFNetDataList) _
	 As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult Implements NorriLia.IPSFBO_Budgets.UpdateData
		Return InternalUpdateData(dataList)
	End Function
	''' <summary>
	''' Saves a list as one unit. transactionComplete starts True and any failure clears it; the
	''' Finally block hands it to CompleteTransaction, so one bad item rejects the whole list. An
	''' empty list returns OK and completes the transaction. A missing list or denied access returns
	''' FatalError without completing it.
	''' </summary>
	<AutoComplete()> Protected Overrides Function InternalUpdateData( _
	 ByVal dataList As NorriLia.IPSFNetDataList) _
	 As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult
		Dim i As Integer
		Dim result As StatusUpdateResult

		Errors.BeginUse()

		Dim transactionComplete As Boolean = True
		Try
			'
			'	check update access
			'
			If Not Me.CheckUpdateAccess("PSFBO_Budgets.UpdateData(List)") Then
				'
				'	an error occured
				'
				transactionComplete = False
				Return StatusUpdateResult.FatalError
			End If


			'
			' just by calling the UpdateData with one item at a time here most of the errorhandling has been 
			' done before
			'
			If dataList Is Nothing Then
				'
				'	no item to update -> simply exit here
				'
				transactionComplete = False
				Errors.LogError(DCERRCODE_ARGUMENT_IS_NOTHING, "dataitem")
				Return StatusUpdateResult.FatalError
			End If

			If dataList.Count = 0 Then
				Return StatusUpdateResult.OK
			End If


			'
			'	validate all items within the datalist
			'
			result = MyBase.ValidateData(dataList)
			' A nonzero validation result counts as failure, so no item is written.
			If result Then transactionComplete = False

			If transactionComplete Then
				result = StatusUpdateResult.OK
				'
				'	update all items within the list
				'
				For i = 0 To dataList.Count - 1
					' Each item goes through the public single-item UpdateData, which repeats the
					' state and access checks. The loop returns the first nonzero result; with
					' three items where the second fails, the third is never attempted.
					result = UpdateData(dataList.Item(i))
					If result Then
						transactionComplete = False
						Exit For
					End If
				Next
			End If

			Return result
		Finally
			Errors.EndUse()
			CompleteTransaction(transactionComplete)
		End Try
	End Function


	''' <summary>
	''' Description of UpdateData
	''' </summary>
	<AutoComplete()> Public Overloads Function UpdateData( _
	 ByVal dataItem As NorriLia.IPSFNetDataItem) _
	 As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult Implements NorriLia.IPSFBO_Budgets.UpdateData
		Return InternalUpdateData(dataItem)
	End Function

	' private implementation
	<AutoComplete()> Protected Overrides Function InternalUpdateData( _
	 ByVal dataItem As NorriLia.IPSFNetDataItem) _
	 As NorriLia.MELRETIXBusinessObjectBase.StatusUpdateResult
		Dim Result As StatusUpdateResult

		Dim TransactionComplete As Boolean = True
		' Starts as FatalError. Any return before ValidateData, other than for an unmodified
		' item, leaves it at that value, so the finally block then does not complete the transaction.
		Result = StatusUpdateResult.FatalError
		Try
			Errors.BeginUse()

			If dataItem Is Nothing Then
				'
				'	no item to update -> simply exit here
				'
				Errors.LogError(DCERRCODE_ARGUMENT_IS_NOTHING, "dataset")
				Return StatusUpdateResult.FatalError
			End If

			' A missing session throws instead of returning a status. Result is still FatalError,
			' so the Finally block does not complete the transaction.
			If Not dataItem.HasSession Then Throw New MelretixNullSessionStateException(TypeName(dataItem))

			If dataItem.State = DataStates.PSFDS_ERROR _
				 OrElse dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse dataItem.State = DataStates.PSFDS_NOTSET Then
				Errors.LogError(ERRCODE_ITEMHASERRORONLOAD, dataItem.DataType, dataItem.State)
				Return StatusUpdateResult.FatalError
			End If


			CheckObjectUpdateableState(dataItem)
			If Not dataItem.Modified Then Result = StatusUpdateResult.OK : Return Result


			'
			'	check update access
			'
			If Not Me.CheckUpdateAccess("PSFBO_Budgets.UpdateData(Item)") Then
				'
				'	an error occured
				'
				Return StatusUpdateResult.FatalError
			End If


			'
			' validate all changed and new items
			'
			Result = ValidateData(dataItem)
			If Result Then TransactionComplete = False


			If TransactionComplete Then
				'
				'	reset result
				'
				Result = StatusUpdateResult.OK

				'
				'	update the different types
				'
				Select Case dataItem.DataType
					Case DataTypes.PSFDT_BUDGET
						Result = Me.UpdateData_Budget(dataItem)

					Case DataTypes.PSFDT_BUDGETPROFILE
						Result = Me.UpdateData_BudgetProfile(dataItem)

					' Any data type other than budget or budget profile logs
					' ERRCODE_NOTSUPPORTEDDATATYPE and returns FatalError, leaving the transaction
					' incomplete.
					Case Else
						Errors.LogError(ERRCODE_NOTSUPPORTEDDATATYPE, dataItem.DataType)
						Return StatusUpdateResult.FatalError
				End Select
			End If


               Return Result
           Finally
               ' Both conditions are needed, because Result can become nonzero in the
               ' type-specific save after validation already passed.
               CompleteTransaction(TransactionComplete AndAlso Result = StatusUpdateResult.OK)

               Errors.EndUse()
           End Try
       End Function

   End Class
