Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

#Region "Class PSFBO_Indices_Base"
''' <summary>
'''     Business object to handle general index/index value maintenance.
''' </summary>
<ComVisible(False)> _
<Transaction(TransactionOption.NotSupported)> _
<MELRETIXContext> _
   Public Class PSFBO_Indices_Base
       Inherits MELRETIXBusinessObjectBase
	Implements IPSFBO_Indices_Base

	Protected Const ValidIndexTypes As String = "NCLZSPAYTX"

#Region "Constructor and destructor and cleanup"
	''' <summary>
	''' This class holds no fields, so there is nothing to release.
	''' </summary>
	Protected Overrides Sub Cleanup()
	End Sub
#End Region
#Region "Shared utility sql helper function"
	''' <summary>
	'''     (INTERNAL) Helper function to check whether a given index name is used in any account structures
	''' </summary>
	Protected Shared Function CheckIndex(indexName As String) As IsInUse
		Using sqlExec As New MelretixSqlHelper(Session.ActiveDatabase)
			sqlExec.AddStatement()
			' Turn off locks on the metadata tables for this database session
			sqlExec.NoTableLocks = True
			sqlExec.AddTable("[M_KEYS]", "[K]")
			sqlExec.AddStatementPredicate("[K].[KEYNAME]=" & sqlExec.AddParameter(indexName))
			' Doubling ']' keeps the database name valid inside the [ ] of the three-part
			' names below. A null database becomes an empty string.
			Dim dbName As String = If(Session.ActiveDatabase, String.Empty).Replace("]", "]]")
			' Each ISNULL(SELECT TOP 1 1) term adds 1 if its table has a row, so USED is 0, 1
			' or 2. Only the D_NOMKEYS lookup is limited to the active company.
			sqlExec.AddField(String.Format("ISNULL((SELECT TOP 1 1 FROM [{0}]..[D_NOMKEYS] WITH (NOLOCK) WHERE [K].[KEYNAME]=[KEYNAME] AND [COMPANYCODE]={1}),0) + ISNULL((SELECT TOP 1 1 FROM [{2}]..[D_ACCTKEYS] WITH (NOLOCK) WHERE [K].[KEYNAME]=[KEYNAME]),0) USED", dbName, sqlExec.AddParameter(Session.ActiveCompany), dbName))
			' The -1 default marks "no M_KEYS row", which is reported as DoesNotExist.
			Dim nameUsed As Integer = QueryDataItemInteger(sqlExec, -1)
			If nameUsed > 0 Then
				Return IsInUse.DefinitelyInUse
			ElseIf nameUsed = 0 Then
				' The index exists but neither table references it.
				Return IsInUse.PossiblyInUse
			Else
				Return IsInUse.DoesNotExist
			End If
		End Using
	End Function
	''' <summary>
	'''     (INTERNAL) Helper function to check whether a given value is used in an account structure
	''' </summary>
	Protected Shared Function CheckIndexValue(indexName As String, indexValue As String) As IsInUse
		Using sqlExec As New MelretixSqlHelper(Session.ActiveDatabase)
			sqlExec.AddStatement()
			' Turn off locks on the metadata tables for this database session
			sqlExec.NoTableLocks = True
			sqlExec.AddTable("[M_KEYS]", "[K]")
			sqlExec.AddStatementPredicate(String.Format("[K].[KEYNAME]={0}", sqlExec.AddParameter(indexName)))
			Dim dbName As String = If(Session.ActiveDatabase, String.Empty).Replace("]", "]]")
			sqlExec.AddField(String.Format("ISNULL((SELECT TOP 1 1 FROM [{0}]..[D_NOMKEYS] WITH (NOLOCK) WHERE [KEYNAME]=[K].[KEYNAME] AND [KEYVALUE]=[V].[KEYVALUE] AND [COMPANYCODE]={1}),0) + ISNULL((SELECT TOP 1 1 FROM [{2}]..[D_ACCTKEYS] WITH (NOLOCK) WHERE [KEYNAME]=[K].[KEYNAME] AND [KEYVALUE]=[V].[KEYVALUE]),0) USED", dbName, sqlExec.AddParameter(Session.ActiveCompany), dbName))
			sqlExec.AddJoin(MelretixSqlHelper.JoinType.Inner, "[D_KEYVALUES]", "[V]")
			' Because of the inner join, a row exists only when the index and this value are
			' both defined. Otherwise the -1 default reports DoesNotExist.
			sqlExec.AddJoinPredicate("[K].[KEYNAME]=[V].[KEYNAME] AND [V].[KEYVALUE]=" & sqlExec.AddParameter(indexValue))
			Dim nameUsed As Integer = QueryDataItemInteger(sqlExec, -1)
			If nameUsed > 0 Then
				Return IsInUse.DefinitelyInUse
			ElseIf nameUsed = 0 Then
				Return IsInUse.PossiblyInUse
			Else
				Return IsInUse.DoesNotExist
			End If
		End Using
	End Function
#End Region
#Region "Data item validation utility functions"
	''' <summary>
	'''     (INTERNAL): Validate a single PSFDT_INDEX data item.
	'''     This function will also call the scope validation function for any
	'''     associated PSFDT_INDEXVALUE items that are passed as associated items in the list.
	''' </summary>
	Protected Function ValidateData_Index(indexDataItem As IPSFNetDataItem) As StatusUpdateResult
		Dim res As StatusUpdateResult = StatusUpdateResult.OK
		Try
			Errors.BeginUse()
			' Items marked for deletion are not validated and count as OK.
			If (indexDataItem Is Nothing) OrElse indexDataItem.State = DataStates.PSFDS_FORDELETION Then
				Return res
			End If
			' Do NOT validate the index name unless the data state is PSFDS_NEW
			Dim name As String = DataValueAsStr(indexDataItem, 1)
			' Only new items have their name checked. Names of existing items are not
			' re-validated here.
			If indexDataItem.State = DataStates.PSFDS_NEW AndAlso Not MELRETIXNetSystem.IsCodeValidPattern(name, 12) Then
				Errors.LogError(1066, name, "index name")
				SetUpdateResult(res, StatusUpdateResult.FatalError)
			End If
			' The index type code must be valid
			Dim indexType As String = DataValueAsStr(indexDataItem, 3)
			' Type codes are single characters matched case-insensitively against
			' ValidIndexTypes.
			If indexType Is Nothing OrElse indexType.Length <> 1 OrElse ValidIndexTypes.IndexOf(indexType, StringComparison.OrdinalIgnoreCase) < 0 Then
				Errors.LogError(2601, name, indexType)
				SetUpdateResult(res, StatusUpdateResult.RecoverableError)
			End If
			' Set defaults for report list, month selection & opening balance flag
			' These should work unless the defaults have not been set yet in the DB
			Dim duff As String = DataValueAsStr(indexDataItem, 6)
			' Any flag not in "OC" (case-insensitive) is reset to the default "O" rather than
			' reported as an error. Fields 7 and 8 follow the same rule.
			If duff Is Nothing OrElse duff.Length <> 1 OrElse Not "OC".IndexOf(duff, StringComparison.OrdinalIgnoreCase) >= 0 Then
				indexDataItem.SetValue(6, "O")
			End If
			duff = DataValueAsStr(indexDataItem, 7)
			If duff Is Nothing OrElse duff.Length <> 1 OrElse Not "MS".IndexOf(duff, StringComparison.OrdinalIgnoreCase) >= 0 Then
				indexDataItem.SetValue(7, "M")
			End If
			duff = DataValueAsStr(indexDataItem, 8)
			If duff Is Nothing OrElse duff.Length <> 1 OrElse Not "OC".IndexOf(duff, StringComparison.OrdinalIgnoreCase) >= 0 Then
				indexDataItem.SetValue(8, "O")
			End If
			' For closed set indexes the data item 'LIST' field must have a valid value
			If indexType = "C" Then
				' The associated list must be a valid ledger code
				Dim associatedList As String = DataValueAsStr(indexDataItem, 4)
				If Not String.IsNullOrWhiteSpace(associatedList) Then
					Using ledgerBO As IPSFBO_Ledgers_Base = New PSFBO_Ledgers_Base()
						' Only a definite DoesNotExist rejects the ledger. Both the ledger
						' error and the index error are logged.
						If ledgerBO.CheckLedger(associatedList) = MELRETIXBusinessObjectBase.IsInUse.DoesNotExist Then
							Errors.LogError(1209, associatedList)
							Errors.LogError(2602, name)
							SetUpdateResult(res, StatusUpdateResult.FatalError)
						End If
					End Using
				Else
					Errors.LogError(2602, name)
					SetUpdateResult(res, StatusUpdateResult.FatalError)
				End If
			Else
				' Only closed-set indexes keep an associated list. For all other types it is
				' cleared.
				indexDataItem.ISV(4, String.Empty)
			End If
			' If any values are set as associated items then they must
			' be subjected to the same validation rules. This may result
			' in a different validation result
			If Not String.IsNullOrWhiteSpace(name) Then
				' Each associated value item is stamped with this index's name before
				' validation, so its key always matches the parent. A blank name skips value
				' validation entirely.
				Dim valueList As IPSFNetDataList = indexDataItem.AssocList(DataTypes.PSFDT_INDEXVALUE)
				For Each c As IPSFNetDataItem In valueList
					c.SetValue(1, name)
				Next
				' The values' result is merged in, so a bad value can make the whole index
				' fail.
				SetUpdateResult(res, ValidateData(valueList))
			End If
		Catch oledbExc As MelretixDataAccessLayerException
			TraceException(oledbExc)
			Errors.LogException(oledbExc)
			' Exceptions are logged and turned into FatalError instead of propagating. The
			' Finally still balances BeginUse.
			Return StatusUpdateResult.FatalError
		Catch exc As Exception
			TraceException(exc)
			Errors.LogException(exc, 1037)
			Return StatusUpdateResult.FatalError
		Finally
			Errors.EndUse()
		End Try
		Return res
	End Function
	''' <summary>
	'''     (INTERNAL) validate a single PSFDT_INDEXVALUE data item
	''' </summary>
	Protected Function ValidateData_IndexValue(indexValueDataItem As IPSFNetDataItem) As StatusUpdateResult
		Dim res As StatusUpdateResult = StatusUpdateResult.OK
		Try
			Errors.BeginUse()
			If (indexValueDataItem Is Nothing) OrElse indexValueDataItem.State = DataStates.PSFDS_FORDELETION Then
				Return res
			End If
			Dim key As String = DataValueAsStr(indexValueDataItem, 1)
			Dim val As String = DataValueAsStr(indexValueDataItem, 2)
			' Correct names may be set as associated items - just need to check that the TITLE is not empty
			If String.IsNullOrWhiteSpace(key) OrElse String.IsNullOrWhiteSpace(val) Then
				Errors.LogError(2603, key, val)
				SetUpdateResult(res, StatusUpdateResult.FatalError)
			End If
		Catch oledbExc As MelretixDataAccessLayerException
			TraceException(oledbExc)
			Errors.LogException(oledbExc)
			Return StatusUpdateResult.FatalError
		Catch exc As Exception
			TraceException(exc)
			Errors.LogException(exc, 1037)
			Return StatusUpdateResult.FatalError
		Finally
			Errors.EndUse()
		End Try
		Return res
	End Function
#End Region
#Region "IPSFBO_Indices_Base - index retrieval functions"
	''' <summary>
	'''     Returns an index. 
	'''
	''' <para>NOTE that a blank datalist is returned if the index cannot be found.</para>
	''' </summary>
	<AutoComplete(True)> _
	Public Function Index(indexName As String) As IPSFNetDataItem Implements IPSFBO_Indices_Base.Index
		Try
			' No lookup happens here. The item carries only the name and is marked PSFDS_OK.
			Dim keyItem As IPSFNetDataItem = CreateNewDataItem(GetType(PSFCI_Index), False)
			keyItem.InitValue(1, indexName)
			keyItem.State = DataStates.PSFDS_OK
			Return keyItem
		Finally
			CompleteTransaction(True)
		End Try
	End Function
	''' <summary>
	'''     The IndexList methods return datalists containing PSFDT_INDEX data items for the 
	'''     current account structure.
	''' </summary>
	<AutoComplete(True)> _
	Public Function IndexList(filter As String, order As String, securityFilter As SecurityAccessFilter) As IPSFNetDataList Implements IPSFBO_Indices_Base.IndexList
		Try
			Return CreateNewDataList(GetType(PSFCL_Indices), filter, order, False, securityFilter)
		Catch exc As Exception
			TraceException(exc)
			Throw
		Finally
			CompleteTransaction(True)
		End Try
	End Function
	''' <summary>
	'''     See <SEE href="PSFBO_Base.IndexList.1">IndexList method 1</SEE> for details of the
	'''     filter string parameter
	''' </summary>
	<AutoComplete(True)> _
	Public Function IndexList(filter As String, order As String) As IPSFNetDataList Implements IPSFBO_Indices_Base.IndexList
		' Without a security filter, all indices are shown.
		Return IndexList(filter, order, SecurityAccessFilter.ShowAll)
	End Function
	''' <summary>
	'''     See <SEE href="PSFBO_Base.IndexList.2">IndexList method 2</SEE> for details of
	'''     the filter string parameter
	''' </summary>
	<AutoComplete(True)> _
	Public Function IndexList(filter As String) As IPSFNetDataList Implements IPSFBO_Indices_Base.IndexList
		' An empty order string is passed through to the main overload.
		Return IndexList(filter, String.Empty, SecurityAccessFilter.ShowAll)
	End Function
	''' <summary>
	'''     Function to check whether an index is a 'closed set' index (i.e. only values from the associated
	'''     list are valid)
	''' </summary>
	Public Function IsClosedSet(indexName As String) As Boolean Implements IPSFBO_Indices_Base.IsClosedSet
		If String.IsNullOrWhiteSpace(indexName) Then Return False
		Try
			Using sqlExec As New MelretixSqlHelper(Session.ActiveDatabase)
				sqlExec.NoTableLocks = True
				sqlExec.AddStatement()
				sqlExec.AddTable("[M_KEYS]")
				sqlExec.AddStatementPredicate("[KEYNAME]=" & sqlExec.AddParameter(indexName))
				' M_KEYS.KEYVALUE holds the index type code, and 'C' means closed set.
				sqlExec.AddField("CASE [KEYVALUE] WHEN 'C' THEN 1 ELSE 0 END")
				Dim closedSet As Integer = QueryDataItemInteger(sqlExec)
				If closedSet = 1 Then
					Return True
				End If
			End Using
		Finally
			CompleteTransaction(True)
		End Try
		Return False
	End Function
	''' <summary>
	'''     Read access to the Title for a specific index/value pair
	''' </summary>
	Public Function ValueTitle(indexName As String, valueName As String) As String _
		Implements IPSFBO_Indices_Base.ValueTitle
		If String.IsNullOrWhiteSpace(indexName) OrElse String.IsNullOrWhiteSpace(valueName) Then Return String.Empty
		Try
			Using sqlExec As New MelretixSqlHelper(Session.ActiveDatabase)
				sqlExec.NoTableLocks = True
				sqlExec.AddStatement()
				sqlExec.AddField("[V].[TITLE]")
				sqlExec.AddTable("[M_KEYS]", "[K]")
				' Only closed-set indexes are matched, so open-set indexes never yield a title
				' from this query.
				sqlExec.AddStatementPredicate(String.Format("[K].[KEYNAME]={0} AND [K].[KEYVALUE]={1}", sqlExec.AddParameter(indexName), sqlExec.AddParameter("C")))
				sqlExec.AddJoin(MelretixSqlHelper.JoinType.Inner, "[D_KEYVALUES]", "[V]")
				sqlExec.AddJoinPredicate("[K].[KEYNAME]=[V].[KEYNAME] AND [V].[KEYVALUE]=" & sqlExec.AddParameter(valueName))
				Return QueryDataItemString(sqlExec)
			End Using
		Finally
			CompleteTransaction(True)
		End Try
	End Function
#End Region
#Region "IPSFBO_Indices_Base.ValidateIndexValue function"
	Public Enum IndexValueValid As Integer
		''' <summary>
		''' The index name does not exist among the meta data
		''' </summary>
		IndexDoesNotExist = 0
		''' <summary>
		''' The given value is a valid value for the given index
		''' </summary>
		IsValid = 1
		''' <summary>
		''' The given value is not a valid value for the given index
		''' </summary>
		IsInvalid = 2
	End Enum
	''' <summary>
	'''     Functionality to validate whether an index value can be written against the given index name
	''' </summary>
	<AutoComplete(True)> _
	Public Function ValidateIndexValue(indexName As String, indexValue As String) As IndexValueValid _
		Implements IPSFBO_Indices_Base.ValidateIndexValue
		If String.IsNullOrWhiteSpace(indexName) Then Return IndexValueValid.IndexDoesNotExist
		' The index value must not be empty and must fit the index value column
		If String.IsNullOrWhiteSpace(indexValue) OrElse indexValue.Length > 12 Then Return IndexValueValid.IsInvalid
		Try
			Using sqlExec As New MelretixSqlHelper(Session.ActiveDatabase)
				sqlExec.NoTableLocks = True
				' First check whether the index name exists
				sqlExec.AddStatement()
				sqlExec.AddTable("[M_KEYS]", "[K]")
				sqlExec.SetLimit(1)
				sqlExec.AddStatementPredicate("[K].[KEYNAME]=" & sqlExec.AddParameter(indexName))
				' The outer query yields a row only when the index name exists in M_KEYS. The
				' inner part looks in D_KEYVALUES and passes if the index is not closed set
				' ('C') or if the exact name/value pair is listed. ISNULL turns "no matching
				' value" into 0.
				Dim indexNameExists As Integer = sqlExec.AddSelectedField("ISNULL(", ",0)")
				sqlExec.SetLimit(indexNameExists, 1, False)
				sqlExec.AddField(indexNameExists, "1")
				sqlExec.AddTable(indexNameExists, "[D_KEYVALUES]", "[V]")
				' If this is not a closed set index all values are valid
				sqlExec.AddPredicate(indexNameExists, String.Empty, String.Format("[K].[KEYVALUE]<>{0}", sqlExec.AddParameter("C")))
				Dim openSet As Integer = sqlExec.AddPredicate(indexNameExists, "OR", "[V].[KEYNAME]=" & sqlExec.AddParameter(indexName))
				sqlExec.AddPredicate(openSet, "AND", "[V].[KEYVALUE]=" & sqlExec.AddParameter(indexValue))
				' The -1 default comes back when M_KEYS has no matching row. So the result is
				' 1 for valid, 0 for invalid and -1 for an unknown index.
				Dim indexValid As Integer = QueryDataItemInteger(sqlExec, -1)
				Select Case indexValid
					Case 0
						' We have determined that the given value is not a correct value for the given index
						Return IndexValueValid.IsInvalid
					Case 1
						' Yes the value is fine
						Return IndexValueValid.IsValid
					Case Else
						' The index name could not be found
						Return IndexValueValid.IndexDoesNotExist
				End Select
			End Using
		Finally
			CompleteTransaction(True)
		End Try
	End Function
#End Region
#Region "Data validation function"
	''' <summary>
	'''     (<SEE href="MELRETIXBusinessObjectBase.ValidateData.1">IPSFBusinessObject.ValidateData</SEE>)
	''' </summary>
	<AutoComplete(True)> _
	Public Overrides Function ValidateData(dataList As IPSFNetDataList) As StatusUpdateResult
		Errors.BeginUse()
		Try
			' A missing list is a fatal error, while an empty list is OK.
			If dataList Is Nothing Then
				Errors.LogError(1041)
				Return StatusUpdateResult.FatalError
			ElseIf dataList.Count = 0 Then
				Return StatusUpdateResult.OK
			Else
				' The overall status is the worst of the individual statuses:
				' OK < RecoverableError < FatalError
				Dim res As StatusUpdateResult = StatusUpdateResult.OK
				For idx As Integer = 0 To dataList.Count - 1
					' Each item goes through the single-item overload, so items already
					' validated are skipped.
					SetUpdateResult(res, ValidateData(dataList.Item(idx)))
				Next
				Return res
			End If
		Finally
			Errors.EndUse()
			' The transaction is completed only in the list overload. The item overload does
			' not call CompleteTransaction.
			CompleteTransaction(True)
		End Try
	End Function
	''' <summary>
	'''     (<SEE href="MELRETIXBusinessObjectBase.ValidateData.2">IPSFBusinessObject.ValidateData</SEE>)
	''' </summary>
	<AutoComplete(True)> _
	Public Overrides Function ValidateData(dataItem As IPSFNetDataItem) As StatusUpdateResult
		Errors.BeginUse()
		Try
			' Item in NULL, NOTSET, ERROR or Unavailable state 
			' cannot be validated and will be treated as FatalError.
			If dataItem Is Nothing Then
				Errors.LogError(1043)
				Return StatusUpdateResult.FatalError
			ElseIf dataItem.State = DataStates.PSFDS_ERROR OrElse dataItem.State = DataStates.PSFDS_UNAVAILABLE OrElse dataItem.State = DataStates.PSFDS_NOTSET Then
				Errors.LogError(1063, dataItem.DataType, dataItem.State)
				Return StatusUpdateResult.FatalError
			End If
			CheckObjectUpdateableState(dataItem)
			' If item is already validated, then we do nothng.
			If dataItem.Validated Then Return StatusUpdateResult.OK
			' Unknown data types fall through with FatalError after error 1044 is logged.
			Dim res As StatusUpdateResult = StatusUpdateResult.FatalError
			Select Case dataItem.DataType
				Case DataTypes.PSFDT_INDEX
					res = ValidateData_Index(dataItem)
				Case DataTypes.PSFDT_INDEXVALUE
					res = ValidateData_IndexValue(dataItem)
				Case Else
					Errors.LogError(1044, dataItem.DataType)
			End Select
			' Only a clean OK sets Validated, so items with RecoverableError are checked again
			' on the next call.
			dataItem.Validated = res = StatusUpdateResult.OK
			Return res
		Finally
			Errors.EndUse()
		End Try
	End Function
#End Region
End Class
#End Region
