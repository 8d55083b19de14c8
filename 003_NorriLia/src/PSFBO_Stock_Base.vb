' Provides the read side for stock: builders for stock item and stock type data objects, list
' factories, and single-value lookups. The lookups run parameterised SQL against the stock tables
' chosen by the session's application mode. They share one pattern: return an empty, False or zero
' result when the session has no application mode or a required code is blank; otherwise build a
' one-row query with MelretixSqlHelper and read a single value. Public methods are AutoComplete,
' and the ones that reach their Try vote to commit in a Finally through CompleteTransaction.
' ValidateData is defined here as well, and the update paths of PSFBO_Stock call it.
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports PSFDataAccess.SqlBuilders

''' <summary>
''' Marked Transaction NotSupported, so these reads are not enlisted in a COM+ transaction. Each
''' Finally still calls CompleteTransaction(True).
''' </summary>
<ComVisible(False)>
<Transaction(TransactionOption.NotSupported)>
<MELRETIXContext>
Public Class PSFBO_Stock_Base
    Inherits MELRETIXBusinessObjectBase
    Implements IPSFBO_Stock_Base

    ''' <summary>
    ''' Message numbers for the texts in MelretixErrors.resx.
    ''' </summary>
    Protected Enum ErrorCodes
        ''' <summary>
        ''' Both stock classes pass these numbers to Errors.LogError. DITEMINVALIDSTATEERROR_PSFDAEM
        ''' is logged with the item's DataType and State, and PSFDS_ITEM_UNSUPPORTED with its
        ''' DataType.
        ''' </summary>
        DATAITEMNULLERROR_PSFDAEM = 3300
        DITEMINVALIDSTATEERROR_PSFDAEM = 3301
        NULLOBJECTERROR_PSFDAEM = 3302
        PSFDS_ITEM_UNSUPPORTED = 3303
    End Enum

#Region "Cleanup"

    Protected Overrides Sub Cleanup()
    End Sub

#End Region

#Region "Basic Data Object"
    ''' <summary>
    ''' Builds a stock item data object: field 1 gets the type code and field 0 the item code. The
    ''' state is set to PSFDS_OK, so a later update of this object goes down the update branch, not
    ''' the add branch.
    ''' </summary>
    <AutoComplete()> _
    Public Function StockItem(ByVal stockTypeCode As String, ByVal stockItemCode As String) As IPSFNetDataItem Implements IPSFBO_Stock_Base.StockItem
        Try
            Dim i As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_StockItem), False)

            i.InitValue(1, stockTypeCode)
            i.InitValue(0, stockItemCode)

            i.State = DataStates.PSFDS_OK

            Return i
        Finally
            ' The commit vote is in the Finally, so it is cast even if creating or initialising
            ' the item throws.
            CompleteTransaction(True)
        End Try
    End Function

    ''' <summary>
    ''' When keyed by code, the type code goes into field 1. The record-id overload below puts the
    ''' numeric id into field 0 instead.
    ''' </summary>
    <AutoComplete()> _
    Public Function StockType(ByVal stockTypeCode As String) As IPSFNetDataItem Implements IPSFBO_Stock_Base.StockType
        Try
            Dim i As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_StockType), False)

            i.InitValue(1, stockTypeCode)

            i.State = DataStates.PSFDS_OK

            Return i
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    ''' <summary>
    ''' Builds a stock type from its numeric record id, also in state PSFDS_OK so that it is treated
    ''' as existing.
    ''' </summary>
    <AutoComplete()> _
    Public Function StockType(ByVal stockTypeRecordId As Int32) As IPSFNetDataItem Implements IPSFBO_Stock_Base.StockType
        Try
            Dim i As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_StockType), False)

            i.InitValue(0, stockTypeRecordId)

            i.State = DataStates.PSFDS_OK

            Return i
        Finally
            CompleteTransaction(True)
        End Try
    End Function
#End Region

#Region "Basic Data List Object"

    ''' <summary>
    ''' The full overload. The two shorter overloads below default the order to String.Empty and the
    ''' security filter to ShowAll.
    ''' </summary>
    <AutoComplete()> _
    Public Function StockItemList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Stock_Base.StockItemList
        Try
            Return CreateNewDataList(GetType(PSFCL_StockItems), filter, order, False, securityFilter)
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    <AutoComplete()> _
    Public Function StockItemList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Stock_Base.StockItemList
        Return StockItemList(filter, order, SecurityAccessFilter.ShowAll)
    End Function

    <AutoComplete()> _
    Public Function StockItemList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Stock_Base.StockItemList
        Return StockItemList(filter, String.Empty, SecurityAccessFilter.ShowAll)
    End Function

    ''' <summary>
    ''' The full overload for stock types, with the same defaults in the shorter overloads as for
    ''' stock items.
    ''' </summary>
    <AutoComplete()> _
    Public Function StockTypeList(ByVal filter As String, ByVal order As String, ByVal securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Stock_Base.StockTypeList
        Try
            Return CreateNewDataList(GetType(PSFCL_StockTypes), filter, order, False, securityFilter)
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    <AutoComplete()> _
    Public Function StockTypeList(ByVal filter As String, ByVal order As String) As IPSFNetDataList Implements IPSFBO_Stock_Base.StockTypeList
        Return StockTypeList(filter, order, SecurityAccessFilter.ShowAll)
    End Function

    <AutoComplete()> _
    Public Function StockTypeList(ByVal filter As String) As IPSFNetDataList Implements IPSFBO_Stock_Base.StockTypeList
        Return StockTypeList(filter, String.Empty, SecurityAccessFilter.ShowAll)
    End Function

#End Region

#Region "Basic Data Access"

    ''' <summary>Used to get first item from a type</summary>
    ''' <param name="stockTypeCode"></param>
    ''' <param name="ledgerCode"></param>
    ''' <param name="accountCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <AutoComplete()> _
    Public Function ItemFromType(ByVal stockTypeCode As String, ByVal ledgerCode As String, ByVal accountCode As String) As String Implements IPSFBO_Stock_Base.ItemFromType
        ' With no application mode the method returns String.Empty before any query, and without a
        ' commit vote.
        If ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_NONE Then
            Return String.Empty
        End If

        Try
            Using sql As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sql.NoTableLocks = True
                sql.AddStatement()
                ' SetLimit(1) together with the ordering on STOCKITEM returns the lowest item code
                ' of the type. For example, items B and A of type X give A.
                sql.SetLimit(1)
                ' The table name is resolved from the session's application mode and the
                ' TBL_STKITEM key.
                sql.AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_STKITEM))
                sql.AddField("[STOCKITEM]")
                sql.AddStatementPredicate("[STOCKTYPE]=" & sql.AddParameter(stockTypeCode))
                ' The ledger and account filter is added only when accountCode is non-blank.
                ' ledgerCode is then used as given, even if blank, and is ignored otherwise.
                If Not String.IsNullOrWhiteSpace(accountCode) Then
                    sql.AddStatementPredicate(String.Format("[LEDGER]={0} AND [ACCOUNT]={1}",
                                                            sql.AddParameter(ledgerCode), sql.AddParameter(accountCode)))
                End If
                sql.AddOrder("[STOCKITEM]")
                Return QueryDataItemString(sql)
            End Using
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    <AutoComplete()> _
    Public Function TypeExists(ByVal stockTypeCode As String) As Boolean Implements IPSFBO_Stock_Base.TypeExists

        ' Blank codes and a missing application mode give False with no query.
        If String.IsNullOrWhiteSpace(stockTypeCode) OrElse ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_NONE Then
            Return False
        End If

        Try
            Using sql As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sql.NoTableLocks = True
                sql.AddStatement()
                sql.SetLimit(1)
                ' The query selects the constant 1 from at most one matching row, so a match reads
                ' back as 1.
                sql.AddField("1")
                sql.AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_STKTYPE))
                sql.AddStatementPredicate("[STOCKTYPE]=" & sql.AddParameter(stockTypeCode))
                Return QueryDataItemInteger(sql) = 1
            End Using
        Finally
            CompleteTransaction(True)
        End Try

    End Function

    <AutoComplete()> _
    Public Function ItemExists(ByVal stockTypeCode As String, ByVal stockItemCode As String) As Boolean Implements IPSFBO_Stock_Base.ItemExists

        ' Both codes are required. A blank item code gives False here, not a type-only check.
        If String.IsNullOrWhiteSpace(stockTypeCode) OrElse String.IsNullOrWhiteSpace(stockItemCode) OrElse _
            ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_NONE Then
            Return False
        End If

        Try
            Using sql As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sql.NoTableLocks = True
                sql.AddStatement()
                sql.SetLimit(1)
                sql.AddField("1")
                sql.AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_STKITEM))
                ' Type and item code are matched together, so the same item code under another
                ' type does not count.
                sql.AddStatementPredicate(String.Format("[STOCKTYPE]={0} AND [STOCKITEM]={1}", _
                                                        sql.AddParameter(stockTypeCode), sql.AddParameter(stockItemCode)))
                Return QueryDataItemInteger(sql) = 1
            End Using
        Finally
            CompleteTransaction(True)
        End Try

    End Function

#End Region

#Region "Unit Methods"

    <AutoComplete()> _
    Public Function Unit(ByVal stockTypeCode As String, ByVal stockItemCode As String) As String Implements IPSFBO_Stock_Base.Unit

        ' Only the type code is required. Whether the item code is blank decides which table UNIT
        ' is read from.
        If String.IsNullOrWhiteSpace(stockTypeCode) OrElse _
            ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_NONE Then
            Return String.Empty
        End If

        Try
            Using sql As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sql.NoTableLocks = True
                sql.AddStatement()
                sql.SetLimit(1)
                sql.AddField("[UNIT]")
                ' With an item code, UNIT comes from the item table row for that item. Without
                ' one, it comes from the stock type table. The type predicate below is added in
                ' both branches.
                If Not String.IsNullOrWhiteSpace(stockItemCode) Then
                    sql.AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_STKITEM))
                    sql.AddStatementPredicate("[STOCKITEM]=" & sql.AddParameter(stockItemCode))
                Else
                    sql.AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_STKTYPE))
                End If
                sql.AddStatementPredicate("[STOCKTYPE]=" & sql.AddParameter(stockTypeCode))
                Return QueryDataItemString(sql)
            End Using
        Finally
            CompleteTransaction(True)
        End Try
    End Function

    <AutoComplete()> _
    Public Function Unit(ByVal stockTypeCode As String) As String Implements IPSFBO_Stock_Base.Unit
        ' With an empty item code, the two-argument overload reads UNIT from the stock type table.
        Return Unit(stockTypeCode, String.Empty)
    End Function

#End Region

    <AutoComplete()> _
    Public Function ItemsPerBatch(ByVal stockTypeCode As String, ByVal stockItemCode As String) As Decimal Implements IPSFBO_Stock_Base.ItemsPerBatch

        ' Only the purchase application mode is served. Any other mode, or a blank type or item
        ' code, returns 0 without a query.
        If String.IsNullOrWhiteSpace(stockTypeCode) OrElse _
           String.IsNullOrWhiteSpace(stockItemCode) OrElse _
           Not ContextUtilities.Session.AppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then  ' only purchases for now
            Return 0
        End If

        Try
            Using sql As MelretixSqlHelper = New MelretixSqlHelper(ContextUtilities.Session.ActiveDatabase)
                sql.NoTableLocks = True
                sql.AddStatement()
                sql.SetLimit(1)
                sql.AddField("[ITEMSPERBATCH]")
                sql.AddTable(MELRETIXNetSystem.TableName(ContextUtilities.Session.AppMode, MELRETIXNetSystem.TableNames.TBL_STKITEM))
                ' ITEMSPERBATCH is read as a Decimal from the one item row matching both codes.
                sql.AddStatementPredicate(String.Format("[STOCKTYPE]={0} AND [STOCKITEM]={1}", _
                                                        sql.AddParameter(stockTypeCode), sql.AddParameter(stockItemCode)))
                Return QueryDataItemDecimal(sql)
            End Using
        Finally
            CompleteTransaction(True)
        End Try

    End Function

    <AutoComplete()> _
    Public Function ItemsPerBatch(ByVal stockTypeCode As String) As Decimal Implements IPSFBO_Stock_Base.ItemsPerBatch
        Return ItemsPerBatch(stockTypeCode, String.Empty)
    End Function

    ''' <summary>
    ''' A null list fails with NULLOBJECTERROR_PSFDAEM and an empty list passes. Otherwise every
    ''' item is validated even after a failure, so each bad item logs its own error, and
    ''' SetUpdateResult folds each item's result into allOK.
    ''' </summary>
    <AutoComplete()> _
    Public Overrides Function ValidateData(ByVal dataList As IPSFNetDataList) As StatusUpdateResult

        Errors.BeginUse()

        Try

            If dataList Is Nothing Then
                Errors.LogError(ErrorCodes.NULLOBJECTERROR_PSFDAEM)
                Return StatusUpdateResult.FatalError
            ElseIf dataList.Count = 0 Then
                Return StatusUpdateResult.OK
            End If

            Dim allOK As StatusUpdateResult = StatusUpdateResult.OK

            For i As Integer = 0 To dataList.Count - 1
                SetUpdateResult(allOK, ValidateData(dataList.Item(i)))
            Next
            Return allOK

        Finally
            Errors.EndUse()
            CompleteTransaction(True)
        End Try

    End Function

    ''' <summary>
    ''' Rejects null items and the ERROR, UNAVAILABLE and NOTSET states, then applies
    ''' CheckObjectUpdateableState. An item already flagged Validated passes.
    ''' </summary>
    <AutoComplete()> _
    Public Overrides Function ValidateData(ByVal dataItem As IPSFNetDataItem) As StatusUpdateResult

        Errors.BeginUse()

        Try
            Dim dataType As DataTypes

            If dataItem Is Nothing Then
                Errors.LogError(ErrorCodes.DATAITEMNULLERROR_PSFDAEM)
                Return StatusUpdateResult.FatalError
            ElseIf dataItem.State = DataStates.PSFDS_ERROR OrElse _
              dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse _
              dataItem.State = DataStates.PSFDS_NOTSET Then
                Errors.LogError(ErrorCodes.DITEMINVALIDSTATEERROR_PSFDAEM, dataItem.DataType, dataItem.State)
                Return StatusUpdateResult.FatalError
            End If

            CheckObjectUpdateableState(dataItem)

            If dataItem.Validated Then Return StatusUpdateResult.OK

            dataType = dataItem.DataType

            ' Any item not already flagged Validated is logged as PSFDS_ITEM_UNSUPPORTED, has
            ' Validated cleared and fails, so PSFBO_Stock does not go on to write it.
            Errors.LogError(ErrorCodes.PSFDS_ITEM_UNSUPPORTED, dataItem.DataType)

            dataItem.Validated = False

            Return StatusUpdateResult.FatalError

        Finally
            Errors.EndUse()
        End Try

    End Function

End Class
