' Saves currency master records and their dated exchange-rate rows to the database inside a COM+
' transaction. The public UpdateData entry points take a list or a single item, check access, item
' state and validation, then dispatch by data type and item state to the add, update or delete
' helpers. Those helpers build parameterised statements with MelretixSqlHelper and run them
' through ExecQuery. Saving a currency cascades into its associated rate items and passes the
' currency code down to them. Every method brackets its work with Errors.BeginUse and a matching
' EndUse in a Finally.
Imports System.EnterpriseServices
Imports NorriLia.MELRETIXBusinessObjectBase
Imports System.Runtime.InteropServices
Imports NorriLia.ErrorHandling

''' <summary>
''' Transaction(Required) makes each call join the caller's COM+ transaction or start a new one.
''' ComVisible(False) keeps the class out of COM type exposure.
''' </summary>
<ComVisible(False)> _
<Transaction(TransactionOption.Required)>
<MELRETIXContext()>
Public Class PSFBO_Currencies
    Inherits PSFBO_Currencies_Base
    Implements IPSFBO_Currencies

#Region "Private Methods"

    ''' <summary>
    ''' Saves one currency item according to its State: NEW inserts, OK updates and FORDELETION
    ''' deletes, and each branch also handles the currency's rates. Any other state does no database
    ''' work but leaves the result OK, so the item is still marked OK below.
    ''' </summary>
    Private Function UpdateData_Currency(currencyDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim myFunctionResult As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Unmodified items return OK at once. The Finally still runs, so BeginUse and EndUse
            ' stay paired.
            If Not currencyDataItem.Modified Then
                Return myFunctionResult
            End If

            Select Case currencyDataItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(myFunctionResult, Add_Currency(currencyDataItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(myFunctionResult, Update_Currency(currencyDataItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(myFunctionResult, Delete_Currency(currencyDataItem))
            End Select

            ' The item is reset to OK, and its tracked changes and cache entry are cleared, only
            ' after a fully successful save. On failure the item keeps its state and pending
            ' changes.
            If (myFunctionResult = StatusUpdateResult.OK) Then
                currencyDataItem.State = DataStates.PSFDS_OK
                currencyDataItem.ResetAll()
                ClearItemFromCache(currencyDataItem)
            End If

        Finally
            Errors.EndUse()
        End Try

        Return myFunctionResult
    End Function

    ''' <summary>
    ''' Uses the same state dispatch for a single rate item. currencyCode only matters for NEW
    ''' items, where Add_CurrencyRate writes it into the rate before inserting. Unlike the currency
    ''' path, a successful rate save clears no cache entry.
    ''' </summary>
    Private Function UpdateData_CurrencyRate(currencyRateDataItem As IPSFNetDataItem, currencyCode As String) As StatusUpdateResult
        Dim myFunctionResult As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            If Not currencyRateDataItem.Modified Then
                Return myFunctionResult
            End If

            Select Case currencyRateDataItem.State
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(myFunctionResult, Add_CurrencyRate(currencyRateDataItem, currencyCode))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(myFunctionResult, Update_CurrencyRate(currencyRateDataItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(myFunctionResult, Delete_CurrencyRate(currencyRateDataItem))
            End Select

            If (myFunctionResult = StatusUpdateResult.OK) Then
                currencyRateDataItem.State = DataStates.PSFDS_OK
                currencyRateDataItem.ResetAll()
            End If

        Finally
            Errors.EndUse()
        End Try

        Return myFunctionResult
    End Function

    ''' <summary>
    ''' Used when a rate is saved on its own. The empty code makes Add_CurrencyRate keep the code
    ''' already held at index 1 of the rate item.
    ''' </summary>
    Private Function UpdateData_CurrencyRate(currencyRateDataItem As IPSFNetDataItem) As StatusUpdateResult
        Return UpdateData_CurrencyRate(currencyRateDataItem, String.Empty)
    End Function

    ''' <summary>
    ''' Inserts a D_CURRENCY rate row holding the currency code and start date. It then stores the
    ''' generated identity at index 0, which later updates and deletes read back as the row ID.
    ''' </summary>
    Private Function Add_CurrencyRate(currencyRateDataItem As IPSFNetDataItem, currencyCode As String) As StatusUpdateResult

        Try
            Errors.BeginUse()

            ' For example, saving a new currency EUR with two new rates passes EUR here, so both
            ' rate rows are written with EUR even if their own index 1 was blank. With an empty
            ' code, the rate's own index 1 is used.
            If Not String.IsNullOrWhiteSpace(currencyCode) Then
                currencyRateDataItem.ISV(1, currencyCode)
            Else
                ' if currency doesn't exist this is the case where we are adding a currency in the 
                ' header and rates in the rate collection at the same time.
            End If
            ' The code is read back after the optional write, so both cases take it from the same
            ' place.
            currencyCode = CUtils.DataValueAsStr(currencyRateDataItem, 1)

            Dim effectiveDate As Date = CUtils.DataValueAsDate(currencyRateDataItem, 2)

            Using stmtInsertCurrency As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                Dim newID As Integer

                stmtInsertCurrency.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                stmtInsertCurrency.AddTable("[D_CURRENCY]")
                stmtInsertCurrency.AddValue("[CURRENCY]", stmtInsertCurrency.AddParameter(currencyCode))
                stmtInsertCurrency.AddValue("[STARTDATE]", stmtInsertCurrency.AddParameter(effectiveDate))
                ' Rate-item layout: 1 is the code, 2 the start date, 3 the rate and 4 the rate
                ' decimals. The reads of 3 and 4 pass 1 and 4 as their extra arguments.
                stmtInsertCurrency.AddValue("[RATE]", stmtInsertCurrency.AddParameter(CUtils.DataValueAsDecimal(currencyRateDataItem, 3, 1D)))
                stmtInsertCurrency.AddValue("[RATEDECIMALS]", stmtInsertCurrency.AddParameter(CUtils.DataValueAsInt(currencyRateDataItem, 4, 4)))
                ' The identity is requested so that ExecQuery's return value can be taken as the
                ' new row ID.
                stmtInsertCurrency.SelectIdentity()

                newID = ExecQuery(stmtInsertCurrency)

                currencyRateDataItem.ISV(0, newID)
            End Using

        Finally
            Errors.EndUse()
        End Try

        Return StatusUpdateResult.OK
    End Function

    ''' <summary>
    ''' Writes only the rate and its decimals, and only the ones that changed; the code and start
    ''' date are never updated here. The row is matched on the original ID at index 0.
    ''' </summary>
    Private Function Update_CurrencyRate(currencyRateDataItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            If currencyRateDataItem.DataChanged Then
                Using stmtUpdateCurrencyRate As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    stmtUpdateCurrencyRate.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    stmtUpdateCurrencyRate.AddTable("[D_CURRENCY]")
                    stmtUpdateCurrencyRate.AddStatementPredicate("[ID]=" & stmtUpdateCurrencyRate.AddParameter(CUtils.DataOriginalValueAsInt(currencyRateDataItem, 0)))
                    If currencyRateDataItem.ValueHasChanged(3) Then
                        stmtUpdateCurrencyRate.AddValue("[RATE]", stmtUpdateCurrencyRate.AddParameter(CUtils.DataValueAsDecimal(currencyRateDataItem, 3, 1D)))
                    End If
                    If currencyRateDataItem.ValueHasChanged(4) Then
                        stmtUpdateCurrencyRate.AddValue("[RATEDECIMALS]", stmtUpdateCurrencyRate.AddParameter(CUtils.DataValueAsInt(currencyRateDataItem, 4, 4)))
                    End If
                    ExecQuery(stmtUpdateCurrencyRate)
                End Using
            End If

        Finally
            Errors.EndUse()
        End Try

        Return StatusUpdateResult.OK
    End Function

    ''' <summary>
    ''' Removes one rate row by its original ID. No in-use check is made for individual rates.
    ''' </summary>
    Private Function Delete_CurrencyRate(currencyRateDataItem As IPSFNetDataItem) As StatusUpdateResult

        Try
            Errors.BeginUse()

            Using stmtUpdateCurrencyRate As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                stmtUpdateCurrencyRate.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                stmtUpdateCurrencyRate.AddTable("[D_CURRENCY]")
                stmtUpdateCurrencyRate.AddStatementPredicate("[ID]=" & stmtUpdateCurrencyRate.AddParameter(CUtils.DataOriginalValueAsInt(currencyRateDataItem, 0)))
                ExecQuery(stmtUpdateCurrencyRate)
            End Using

        Finally
            Errors.EndUse()
        End Try

        Return StatusUpdateResult.OK
    End Function

    ''' <summary>
    ''' Inserts the M_CURRENCY master row, then saves every associated rate item through
    ''' UpdateData_CurrencyRate with this currency's code. Each rate's status is merged into the
    ''' returned result.
    ''' </summary>
    Private Function Add_Currency(currencyDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim myFunctionResult As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            Dim currencyCode As String = CUtils.DataValueAsStr(currencyDataItem, 1)

            '
            ' Save the supplementary comment data if an comment object has been specified
            ' 
            SaveCommentData(currencyDataItem, 7)

            ' SaveCommentData runs before this insert reads index 7 for COMMID, so whatever it
            ' leaves at index 7 is what gets stored.
            Using stmtInsertCurrency As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                Dim newID As Integer

                stmtInsertCurrency.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                stmtInsertCurrency.AddTable("[M_CURRENCY]")
                stmtInsertCurrency.AddValue("[CURRENCY]", stmtInsertCurrency.AddParameter(currencyCode))
                ' Currency-item layout: 1 code, 2 title, 3 access, 4 symbol, 5 display decimals, 6
                ' rate decimals, 7 comment ID. The title read on insert is given the code itself
                ' as its extra argument.
                stmtInsertCurrency.AddValue("[TITLE]", stmtInsertCurrency.AddParameterN(CUtils.DataValueAsStr(currencyDataItem, 2, currencyCode)))
                stmtInsertCurrency.AddValue("[ACCESS]", stmtInsertCurrency.AddParameter(CUtils.DataValueAsInt(currencyDataItem, 3, 3)))
                stmtInsertCurrency.AddValue("[SYMBOL]", stmtInsertCurrency.AddParameter(CUtils.DataValueAsStr(currencyDataItem, 4)))
                stmtInsertCurrency.AddValue("[DISPLAYDECIMALS]", stmtInsertCurrency.AddParameter(CUtils.DataValueAsInt(currencyDataItem, 5, 2)))
                stmtInsertCurrency.AddValue("[RATEDECIMALS]", stmtInsertCurrency.AddParameter(CUtils.DataValueAsInt(currencyDataItem, 6, 4)))
                stmtInsertCurrency.AddValue("[COMMID]", stmtInsertCurrency.AddParameter(CUtils.DataValueAsInt(currencyDataItem, 7, 0)))

                stmtInsertCurrency.SelectIdentity()

                newID = ExecQuery(stmtInsertCurrency)

                currencyDataItem.ISV(0, newID)
            End Using

            ' Rates run only after the master insert has executed. A failing rate does not stop
            ' the loop; its status is merged through SetUpdateResult.
            For Each CTRAT As IPSFNetDataItem In currencyDataItem.AssocList(DataTypes.PSFDT_CURRENCYRATE)
                SetUpdateResult(myFunctionResult, UpdateData_CurrencyRate(CTRAT, currencyCode))
            Next

        Finally
            Errors.EndUse()
        End Try

        Return myFunctionResult
    End Function

    ''' <summary>
    ''' Updates the master row with only its changed columns, then cascades to every associated rate
    ''' item. Rate changes are therefore saved even when none of the currency's own fields changed.
    ''' </summary>
    Private Function Update_Currency(currencyDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim myFunctionResult As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Comment data is saved before DataChanged is checked, so it runs even when no master
            ' column changed.
            SaveCommentData(currencyDataItem, 7)

            '***** Only update the predicate if the data has changed.
            If currencyDataItem.DataChanged Then
                Using stmtUpdateCurrency As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                    stmtUpdateCurrency.AddStatement(MelretixSqlHelper.TypeOfStatement.UpdateStatement)
                    stmtUpdateCurrency.AddTable("[M_CURRENCY]")

                    '
                    ' This field is ALWAYS updated, otherwise you can't un-map a comment.
                    ' 
                    stmtUpdateCurrency.AddValue("[COMMID]", stmtUpdateCurrency.AddParameter(CUtils.DataValueAsInt(currencyDataItem, 7, 0)))
                    If currencyDataItem.ValueHasChanged(2) Then
                        stmtUpdateCurrency.AddValue("[TITLE]", stmtUpdateCurrency.AddParameterN(CUtils.DataValueAsStr(currencyDataItem, 2)))
                    End If
                    If currencyDataItem.ValueHasChanged(3) Then
                        stmtUpdateCurrency.AddValue("[ACCESS]", stmtUpdateCurrency.AddParameter(CUtils.DataValueAsInt(currencyDataItem, 3, 3)))
                    End If
                    If currencyDataItem.ValueHasChanged(4) Then
                        stmtUpdateCurrency.AddValue("[SYMBOL]", stmtUpdateCurrency.AddParameter(CUtils.DataValueAsStr(currencyDataItem, 4)))
                    End If
                    If currencyDataItem.ValueHasChanged(5) Then
                        stmtUpdateCurrency.AddValue("[DISPLAYDECIMALS]", stmtUpdateCurrency.AddParameter(CUtils.DataValueAsInt(currencyDataItem, 5, 2)))
                    End If
                    If currencyDataItem.ValueHasChanged(6) Then
                        stmtUpdateCurrency.AddValue("[RATEDECIMALS]", stmtUpdateCurrency.AddParameter(CUtils.DataValueAsInt(currencyDataItem, 6, 4)))
                    End If
                    ' The code at index 1 is never part of this update, and the row is matched on
                    ' the original ID.
                    stmtUpdateCurrency.AddStatementPredicate("[ID]=" & stmtUpdateCurrency.AddParameter(CUtils.DataOriginalValueAsInt(currencyDataItem, 0)))

                    ExecQuery(stmtUpdateCurrency)
                End Using
            End If

            ' The current code, not the original one, is passed down, so rates added in this save
            ' take the code as it now stands.
            Dim currencyCode As String = CUtils.DataValueAsStr(currencyDataItem, 1)

            For Each CTRAT As IPSFNetDataItem In currencyDataItem.AssocList(DataTypes.PSFDT_CURRENCYRATE)
                SetUpdateResult(myFunctionResult, UpdateData_CurrencyRate(CTRAT, currencyCode))
            Next

        Finally
            Errors.EndUse()
        End Try

        Return myFunctionResult
    End Function

    ''' <summary>
    ''' Refuses to delete a currency that CheckCurrency reports as DefinitelyInUse. Otherwise it
    ''' removes the currency's rates, its comment and its master row in one batched execution.
    ''' </summary>
    Private Function Delete_Currency(currencyDataItem As IPSFNetDataItem) As StatusUpdateResult
        Dim myFunctionResult As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' The original code is used, so the rates stored under the saved code are targeted
            ' even if the code was edited before deletion.
            Dim currencyCode As String = CUtils.DataOriginalValueAsStr(currencyDataItem, 1)

            ' Only DefinitelyInUse blocks deletion, and any other IsInUse result proceeds. The
            ' early return comes before any SQL is built.
            If CheckCurrency(currencyCode) = IsInUse.DefinitelyInUse Then
                Errors.LogError(2209, currencyCode)
                SetUpdateResult(myFunctionResult, StatusUpdateResult.FatalError)
                Return myFunctionResult
            End If
            ' All three deletes go into one helper and run in a single ExecQuery, in this order:
            ' rates by code, the comment via ZapCommentSql with the original comment ID, then the
            ' master row by original ID. As a result, no rate rows for the code remain once the
            ' master row is gone.
            Using stmtDeleteCurrency As New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)

                stmtDeleteCurrency.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                stmtDeleteCurrency.AddTable("[D_CURRENCY]")
                stmtDeleteCurrency.AddStatementPredicate("[CURRENCY]=" & stmtDeleteCurrency.AddParameter(currencyCode))

                ZapCommentSql(stmtDeleteCurrency, CUtils.DataOriginalValueAsInt(currencyDataItem, 7))


                stmtDeleteCurrency.AddStatement(MelretixSqlHelper.TypeOfStatement.DeleteStatement)
                stmtDeleteCurrency.AddTable("[M_CURRENCY]")
                stmtDeleteCurrency.AddStatementPredicate("[ID]=" & stmtDeleteCurrency.AddParameter(CUtils.DataOriginalValueAsInt(currencyDataItem, 0)))

                ExecQuery(stmtDeleteCurrency)
            End Using

        Finally
            Errors.EndUse()
        End Try

        Return myFunctionResult
    End Function


#End Region


#Region "IPSFBO_Currencies"

    ''' <summary>
    ''' AutoComplete lets COM+ vote to commit when the method returns normally and to abort when it
    ''' throws.
    ''' </summary>
    <AutoComplete()> _
    Public Function UpdateData(dataList As IPSFNetDataList) As StatusUpdateResult Implements IPSFBO_Currencies.UpdateData

        Return InternalUpdateData(dataList)

    End Function

    ''' <summary>
    ''' Validates the whole list before saving any item, then saves items in order and stops at the
    ''' first non-OK result, so later items stay unsaved. Each item goes through the public
    ''' single-item UpdateData, which runs its own checks and its own CompleteTransaction call.
    ''' </summary>
    Protected Overrides Function InternalUpdateData(dataList As IPSFNetDataList) As StatusUpdateResult

        Dim carryOn As Boolean = True

        Errors.BeginUse()
        Try
            ' FatalError is preset so that the Exit Function paths below, for missing access or a
            ' null list, report failure.
            InternalUpdateData = StatusUpdateResult.FatalError

            If Not CheckUpdateAccess("PSFBO_Currencies.UpdateData(List)") Then
                carryOn = False
                Exit Function
            End If

            If dataList Is Nothing Then
                Errors.LogError(1041)
                carryOn = False
                Exit Function
            End If

            ' An empty list returns OK with carryOn still True, and ValidateData is never called.
            If dataList.Count = 0 Then
                InternalUpdateData = StatusUpdateResult.OK
                Exit Function
            End If

            ' Any validation failure sets carryOn to False and skips every save.
            InternalUpdateData = ValidateData(dataList)
            If InternalUpdateData <> StatusUpdateResult.OK Then carryOn = False

            If InternalUpdateData = StatusUpdateResult.OK Then

                For ptr As Integer = 0 To dataList.Count - 1
                    InternalUpdateData = UpdateData(dataList.Item(ptr))
                    If InternalUpdateData <> StatusUpdateResult.OK Then Exit For
                Next
            End If

        Finally
            ' Runs on every exit path, including the early exits and exceptions.
            CompleteTransaction(carryOn)
            Errors.EndUse()
        End Try
    End Function

    <AutoComplete()>
    Public Function UpdateData(dataItem As IPSFNetDataItem) As StatusUpdateResult Implements IPSFBO_Currencies.UpdateData

        Return InternalUpdateData(dataItem)

    End Function
    ''' <remarks>Overriding an AutoComplete Function requires it to be re-marked as compliant</remarks>
    <AutoComplete()> _
      Protected Overrides Function InternalUpdateData(dataItem As IPSFNetDataItem) As StatusUpdateResult

        ' The result starts as FatalError, so the null-item, bad-state and no-access exits all
        ' report failure.
        InternalUpdateData = StatusUpdateResult.FatalError
        Dim carryOn As Boolean = True

        Try
            Errors.BeginUse()

            ' A null item logs 1043. CompleteTransaction then gets False because the result is
            ' still FatalError.
            If dataItem Is Nothing Then
                Errors.LogError(1043)
                Exit Function
            End If
            ' An item without a session throws. The Finally still runs with the FatalError result.
            If Not dataItem.HasSession Then
                Throw New MelretixNullSessionStateException(TypeName(dataItem))
            Else

                ' Items in the ERROR, UNAVAILABLE or NOTSET state are rejected with error 1063,
                ' logged with their type and state, before any access or validation check.
                If (dataItem.State = DataStates.PSFDS_ERROR) OrElse (dataItem.State = DataStates.PSFDS_UNAVAILABLE) OrElse dataItem.State = DataStates.PSFDS_NOTSET Then
                    Errors.LogError(1063, dataItem.DataType, dataItem.State)
                    Exit Function
                End If

                CheckObjectUpdateableState(dataItem)
            End If
            
            ' Unmodified items return OK before CheckUpdateAccess is ever called.
            If Not dataItem.Modified Then
                Return StatusUpdateResult.OK
            End If

            If Not CheckUpdateAccess("PSFBO_Currencies.UpdateData(Item)") Then
                Exit Function
            End If

            InternalUpdateData = ValidateData(dataItem)
            If InternalUpdateData <> StatusUpdateResult.OK Then carryOn = False
            If carryOn Then

                InternalUpdateData = StatusUpdateResult.OK

                ' Currency items also save their rates. A rate item sent alone uses the overload
                ' with an empty code, so its own index 1 supplies the code.
                Select Case dataItem.DataType
                    Case DataTypes.PSFDT_CURRENCY
                        InternalUpdateData = UpdateData_Currency(dataItem)

                    Case DataTypes.PSFDT_CURRENCYRATE
                        InternalUpdateData = UpdateData_CurrencyRate(dataItem)


                    ' Any other data type logs 1044 with the type and fails.
                    Case Else
                        Errors.LogError(1044, dataItem.DataType)
                        InternalUpdateData = StatusUpdateResult.FatalError
                End Select
            End If
        Finally
            ' CompleteTransaction gets True only when validation passed and the final result is
            ' OK. The null, bad-state and no-access exits, as well as exceptions, leave FatalError
            ' and pass False.
            CompleteTransaction((carryOn AndAlso (InternalUpdateData = StatusUpdateResult.OK)))
            Errors.EndUse()
        End Try

    End Function


#End Region

End Class
