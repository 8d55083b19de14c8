' Applies inserts, updates and deletes of stock items and stock types inside a required COM+
' transaction. A list update checks access, validates the whole list, then feeds each item through
' the public single-item UpdateData and stops at the first failure. The single-item path rejects
' unusable states, validates again, and dispatches by data type to UpdateData_StockItem or
' UpdateData_StockType. Those choose add, update or delete from the item's state and, on success,
' return it to PSFDS_OK and call ResetAll. Each method brackets its work with Errors.BeginUse and
' EndUse, and the entry points end by voting on the transaction through CompleteTransaction.
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports PSFDataAccess.SqlBuilders

''' <summary>
''' Unlike its base class, which is marked NotSupported, this component is marked Transaction
''' Required, so the update methods below run inside a COM+ transaction that CompleteTransaction
''' commits or aborts.
''' </summary>
<ComVisible(False)>
<Transaction(TransactionOption.Required)>
<MELRETIXContext>
Public Class PSFBO_Stock
    Inherits PSFBO_Stock_Base
    Implements IPSFBO_Stock
   
#Region "Update Methods"

#Region "Item and List Update"

    'Update call in current context, on item, top level member
    Private Function UpdateData_StockItem(ByVal stockItem As IPSFNetDataItem) As StatusUpdateResult

        Dim allOK As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' An unmodified item returns OK without any write, and its state is left as it is; the
            ' Finally still calls EndUse.
            If Not stockItem.Modified Then Return allOK

            ' Perform update (state has been checked for validity)

            Select Case stockItem.State

                ' Only these three states lead to a write. The single-item entry point has already
                ' rejected PSFDS_ERROR, PSFDS_UNAVAILABLE and PSFDS_NOTSET, and any other state
                ' falls through with allOK still OK.
                Case DataStates.PSFDS_NEW
                    SetUpdateResult(allOK, Add_StockItem(stockItem))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(allOK, Update_StockItem(stockItem))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(allOK, Delete_StockItem(stockItem))

            End Select

            ' On success the item, including one that was marked for deletion, is set back to
            ' PSFDS_OK and ResetAll is called. On failure both steps are skipped, so the item
            ' keeps its pending state.
            If allOK = StatusUpdateResult.OK Then
                stockItem.State = DataStates.PSFDS_OK
                stockItem.ResetAll()
            End If


        Finally
            Errors.EndUse()
        End Try

        Return allOK

    End Function

    'Update call in current context, on item, top level member
    Private Function UpdateData_StockType(ByVal stockType As IPSFNetDataItem) As StatusUpdateResult

        Dim allOK As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Mirrors UpdateData_StockItem: an unmodified type returns OK untouched, and the state
            ' switch below chooses add, update or delete.
            If Not stockType.Modified Then Return allOK

            ' Perform update (state has been checked for validity)

            Select Case stockType.State

                Case DataStates.PSFDS_NEW
                    SetUpdateResult(allOK, Add_StockType(stockType))
                Case DataStates.PSFDS_OK
                    SetUpdateResult(allOK, Update_StockType(stockType))
                Case DataStates.PSFDS_FORDELETION
                    SetUpdateResult(allOK, Delete_StockType(stockType))

            End Select

            If allOK = StatusUpdateResult.OK Then
                stockType.State = DataStates.PSFDS_OK
                stockType.ResetAll()
            End If


        Finally
            Errors.EndUse()
        End Try

        Return allOK

    End Function

#End Region

#Region "database-specific functions"


    Private Function Add_StockItem(ByVal stockItem As IPSFNetDataItem) As StatusUpdateResult

        Dim allOK As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            Errors.LogError(1039)
            SetUpdateResult(allOK, StatusUpdateResult.FatalError)

        Finally
            Errors.EndUse()
        End Try

        Return allOK

    End Function

    Private Function Update_StockItem(ByVal stockItem As IPSFNetDataItem) As StatusUpdateResult

        Dim allOK As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' Only a change to the data itself counts as a write here. An item that is Modified
            ' but not DataChanged returns OK.
            If stockItem.DataChanged Then
                Errors.LogError(1039)
                SetUpdateResult(allOK, StatusUpdateResult.FatalError)
            End If

        Finally
            Errors.EndUse()
        End Try

        Return allOK

    End Function

    Private Function Delete_StockItem(ByVal stockItem As IPSFNetDataItem) As StatusUpdateResult

        Dim allOK As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            Errors.LogError(1039)
            SetUpdateResult(allOK, StatusUpdateResult.FatalError)

        Finally
            Errors.EndUse()
        End Try

        Return allOK

    End Function

    Private Function Add_StockType(ByVal stockType As IPSFNetDataItem) As StatusUpdateResult

        Dim allOK As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            Errors.LogError(1039)
            SetUpdateResult(allOK, StatusUpdateResult.FatalError)

        Finally
            Errors.EndUse()
        End Try

        Return allOK

    End Function

    Private Function Update_StockType(ByVal stockType As IPSFNetDataItem) As StatusUpdateResult

        Dim allOK As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            ' As with stock items, a type that is Modified but not DataChanged returns OK.
            If stockType.DataChanged Then
                Errors.LogError(1039)
                SetUpdateResult(allOK, StatusUpdateResult.FatalError)
            End If

        Finally
            Errors.EndUse()
        End Try

        Return allOK

    End Function

    Private Function Delete_StockType(ByVal stockItem As IPSFNetDataItem) As StatusUpdateResult

        Dim allOK As StatusUpdateResult = StatusUpdateResult.OK

        Try
            Errors.BeginUse()

            Errors.LogError(1039)
            SetUpdateResult(allOK, StatusUpdateResult.FatalError)

        Finally
            Errors.EndUse()
        End Try

        Return allOK

    End Function
#End Region

    ''' <summary>
    ''' AutoComplete has COM+ complete the transaction on a normal return and abort it if an
    ''' exception escapes.
    ''' </summary>
    <AutoComplete()> _
    Public Function UpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult Implements IPSFBO_Stock.UpdateData
        Return InternalUpdateData(dataList)
    End Function

    ''' <summary>
    ''' commitOK records whether the transaction should commit. It is cleared on any failure and
    ''' passed to CompleteTransaction in the Finally, after Errors.EndUse.
    ''' </summary>
    Protected Overrides Function InternalUpdateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult

        Dim commitOK As Boolean = True
        Dim allOK As StatusUpdateResult
        ' BeginUse sits outside the Try, so the EndUse in the Finally pairs only with a BeginUse
        ' that has already run.
        Errors.BeginUse()

        Try
            ' Access is checked before the null and empty tests, so a caller without update rights
            ' fails even for a missing or empty list.
            If Not CheckUpdateAccess("PSFBO_Stock.UpdateData(List)") Then
                commitOK = False
                Return StatusUpdateResult.FatalError
            End If

            ' An empty list returns OK with commitOK still True, so the transaction gets a commit
            ' vote with nothing written.
            If dataList Is Nothing Then
                Errors.LogError(ErrorCodes.NULLOBJECTERROR_PSFDAEM)
                commitOK = False
                Return StatusUpdateResult.FatalError
            ElseIf dataList.Count = 0 Then
                ' nothing to do, actually this is not even an error
                Return StatusUpdateResult.OK
            End If

            ' The whole list is validated before anything is written. Base ValidateData walks
            ' every item, so each failing item is logged, not just the first.
            allOK = ValidateData(dataList)

            If allOK <> StatusUpdateResult.OK Then
                commitOK = False
            End If

            If commitOK Then
                allOK = StatusUpdateResult.OK

                ' Each item goes through the public single-item overload, which validates it again
                ' and casts its own vote. The first non-OK result clears commitOK and ends the
                ' loop, so the final vote for the list is False.
                For i As Integer = 0 To dataList.Count - 1
                    allOK = UpdateData(dataList.Item(i))

                    If allOK <> StatusUpdateResult.OK Then
                        commitOK = False
                        Exit For
                    End If
                Next
            End If

            Return allOK

        Finally
            Errors.EndUse()
            ' Runs on every exit from the Try, including the early Returns, so the list path
            ' always casts a vote.
            CompleteTransaction(commitOK)
        End Try


    End Function

    <AutoComplete()> _
    Public Function UpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult Implements IPSFBO_Stock.UpdateData
        Return InternalUpdateData(dataItem)
    End Function

    ''' <summary>
    ''' allOK starts as FatalError, so the final vote commits only when a path sets it to OK: either
    ''' the unmodified shortcut or a successful dispatch. A null item, for example, returns with
    ''' allOK still FatalError and votes False.
    ''' </summary>
    <AutoComplete()> _
    Protected Overrides Function InternalUpdateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult

        Dim allOK As StatusUpdateResult = StatusUpdateResult.FatalError
        Dim commitOK As Boolean = True

        Try
            Errors.BeginUse()

            If dataItem Is Nothing Then
                Errors.LogError(ErrorCodes.DATAITEMNULLERROR_PSFDAEM)
                Return StatusUpdateResult.FatalError
            ElseIf Not dataItem.HasSession Then
                ' A missing session throws instead of returning. commitOK is cleared first, so the
                ' Finally still votes False.
                commitOK = False
                Throw New MelretixNullSessionStateException(TypeName(dataItem))
            ElseIf dataItem.State = DataStates.PSFDS_ERROR OrElse _
                dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse _
                dataItem.State = DataStates.PSFDS_NOTSET Then
                Errors.LogError(ErrorCodes.DITEMINVALIDSTATEERROR_PSFDAEM, dataItem.DataType, dataItem.State)
                Return StatusUpdateResult.FatalError
            End If

            ' This check runs before the Modified test, so unchanged items must pass it too.
            CheckObjectUpdateableState(dataItem)

            If Not dataItem.Modified Then
                allOK = StatusUpdateResult.OK
                Return allOK
            End If

            ' Access is checked only once the item is known to be modified, so unchanged items
            ' return OK even for callers without update rights.
            If Not CheckUpdateAccess("PSFBO_Stock.UpdateData(Item)") Then
                Return StatusUpdateResult.FatalError
            End If

            ' Validation runs here as well as in the list path, because this overload is also
            ' called directly through UpdateData.
            allOK = ValidateData(dataItem)

            If allOK <> StatusUpdateResult.OK Then
                commitOK = False
            End If

            If commitOK Then
                allOK = StatusUpdateResult.OK

                ' Perform Update

                Select Case dataItem.DataType
                    ' Dispatches by DataType. Any type other than stock item or stock type is
                    ' logged as PSFDS_ITEM_UNSUPPORTED with its type and fails.
                    Case DataTypes.PSFDT_STOCKITEM
                        allOK = UpdateData_StockItem(dataItem)
                    Case DataTypes.PSFDT_STOCKTYPE
                        allOK = UpdateData_StockType(dataItem)
                    Case Else
                        Errors.LogError(ErrorCodes.PSFDS_ITEM_UNSUPPORTED, dataItem.DataType)
                        allOK = StatusUpdateResult.FatalError
                End Select

            End If

        Finally
            Errors.EndUse()
            ' A commit vote needs both no earlier failure and an OK result from the dispatch.
            CompleteTransaction(commitOK AndAlso allOK = StatusUpdateResult.OK)
        End Try

        Return allOK

    End Function

#End Region

End Class
