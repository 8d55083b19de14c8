' Models one bank statement line stored in D_BANKDETS, with a comment and a list of analysis
' values as children that are loaded only when first asked for. Field metadata sits in a shared
' array whose order matches FieldIndices, and the shared helpers look fields up by that index or
' by name. LoadData reads one row through the key that SetKeyFromData builds from ID, and
' GetAnalysisValues keys its child list by the same ID. Cached children are watched for changes
' and count towards IsModified. They are released when data is cleared, and the comment is also
' released when COMMID changes.
Imports System.Xml

''' <summary>
''' Represents a single BankDetail Line (Bank Statement, Sheet)
''' </summary>
''' <remarks>
''' This is a record of the bank transactions associated with a particular bank statement.  When the bank statement is
''' reconciled against the cashbook postings for the record then the reconciliation information is also held in the bank line.
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCI_BankDetail
	Inherits MELRETIXDataItemBase
	''' <summary>
	''' Cached comment, fetched by the first AssocItem request and dropped when COMMID is set or
	''' data is cleared.
	''' </summary>
	Private _comment As IPSFNetDataItem
	''' <summary>
	''' Cached analysis value list, built once by GetAnalysisValues and reused after that.
	''' </summary>
	Private _analysisValues As IPSFNetDataList
	Friend Const MyType = DataTypes.PSFDT_BANKDETAIL
	''' <summary>
	''' One entry per field, in FieldIndices order. LoadData reads each entry's Query value to
	''' choose the query that loads that field, and the shared helpers below read Field, Type and
	''' Readonly from these entries.
	''' </summary>
	Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = New DataItemFieldDefinition() _
  {
	  New DataItemFieldDefinition("ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 0, True, 0, False, True),
	  New DataItemFieldDefinition("BANKACCT", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 0, True, -12, True, True),
	  New DataItemFieldDefinition("SHEETNUM", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True),
	  New DataItemFieldDefinition("LINENUM", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 0, True, 0, False, True),
	  New DataItemFieldDefinition("TRANSDATE", MELRETIXDataItemBase.ItemDataTypes.dtDate, "", "", "", 1, False, 0, False, False),
	  New DataItemFieldDefinition("DESCRIPTION", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, 30, False, False),
	  New DataItemFieldDefinition("VALUE", MELRETIXDataItemBase.ItemDataTypes.dtDecimal, "", "", "", 1, False, 0, False, False),
	  New DataItemFieldDefinition("BALANCE", MELRETIXDataItemBase.ItemDataTypes.dtDecimal, "", "", "", 1, True, 0, False, True),
	  New DataItemFieldDefinition("ALLOCATION", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 1, True, 0, False, True),
	  New DataItemFieldDefinition("TRANSTYPE", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, -4, False, False),
	  New DataItemFieldDefinition("HIGHDATE", MELRETIXDataItemBase.ItemDataTypes.dtDate, "", "", "", 1, True, 0, False, True),
	  New DataItemFieldDefinition("COMMID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 2, True, 0, True, True)
  }
	<System.Runtime.InteropServices.ComVisible(False)>
	Public Enum FieldIndices
		ciId = 0
		ciBankAcct = 1
		ciSheetNum = 2
		ciLineNum = 3
		ciTransDate = 4
		ciDescription = 5
		ciValue = 6
		ciBalance = 7
		ciAllocation = 8
		ciTransType = 9
		ciHighDate = 10
		ciCommId = 11
		''' <summary>
		''' This is not a field; it equals the number of fields and is what the FieldCount property
		''' returns.
		''' </summary>
		FieldCount = 12
	End Enum

	Public Sub New()
		MyBase.New()
	End Sub

	Protected Overrides Sub LoadData(index As Integer)
		' An item that is still new, or marked unavailable, has no row to read, so nothing is
		' queried for it.
		If ((TheCurrentState = DataStates.PSFDS_NEW) OrElse (TheCurrentState = DataStates.PSFDS_UNAVAILABLE)) = False Then
			' Without a key no row can be found, so the item is treated as new.
			If KeyHasBeenSet = False Then
				TheCurrentState = DataStates.PSFDS_NEW
			Else
				Try
					Dim queryId = MyFieldDefinitions(index).Query

					' A field whose Query is zero or less has no query of its own. It is skipped
					' once the state has been tested; otherwise query 1 is used.
					If queryId <= 0 Then

						If TheStateHasBeenTested Then
							Exit Sub
						End If

						queryId = 1
					End If

					' Reads a single row from D_BANKDETS without table locks, restricted by the
					' key (for example [ID]=42); OnLoadData then fills the fields for the chosen
					' query.
					Using sql = New MelretixSqlHelper(TheDatabase)
						sql.AddStatement()
						sql.NoTableLocks = True
						sql.AddTable("[D_BANKDETS]")
						sql.SetLimit(1)
						sql.AddStatementPredicate(TheKey)

						OnLoadData(queryId, sql)
					End Using
				Catch ex As Exception
					CUtils.TraceException(ex)
					TheCurrentState = DataStates.PSFDS_ERROR
				End Try
			End If
		End If
	End Sub

	Protected Overrides Sub SetKeyFromData()
		If FieldHasValue(FieldIndices.ciId) Then
			' For example, an ID of 42 gives the key [ID]=42; an item without an ID gets an empty
			' key.
			TheKey = "[ID]=" + FieldValueAsString(FieldIndices.ciId)
		Else
			TheKey = String.Empty
		End If
	End Sub

	Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
		MyBase.OnCopyData(sourceDataItem)

		' The copy keeps all of the source's values except COMMID, which is zeroed so that the
		' copy does not carry the source's comment id.
		ValueArray(FieldIndices.ciCommId) = 0
	End Sub

	Private Sub PSFCI_BankDetail_OnMarkDeleted(sender As Object, e As EventArgs) Handles MyBase.MarkedAsDeleted
		' Deleting the line also marks its comment as deleted, but only if the comment has already
		' been loaded.
		If _comment IsNot Nothing Then
			_comment.MarkDeleted()
		End If
	End Sub

	Private Sub PSFCI_BankDetail_OnClearData(sender As Object, e As EventArgs) Handles MyBase.DataCleared
		' Both children are unwatched and released, so they are rebuilt from the current data on
		' the next request.
		MonitorChildPropertyChanged(_analysisValues, False)
		MonitorChildPropertyChanged(_comment, False)

		FreeObject(_analysisValues)
		FreeObject(_comment)
	End Sub

	Protected Overrides ReadOnly Property IsModified() As Boolean
		Get
			' Children that were never loaded count as unmodified.
			If MyBase.IsModified Then
				Return True
			End If

			If _comment IsNot Nothing AndAlso _comment.Modified Then
				Return True
			End If

			If _analysisValues IsNot Nothing AndAlso _analysisValues.Modified Then
				Return True
			End If

			Return False
		End Get
	End Property
	Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem
		Select Case typeOfData
			Case DataTypes.PSFDT_COMMENT
				Return GetCommentDataItem(_comment, FieldIndices.ciCommId, True)
			Case Else
				Return MyBase.AssocItem(typeOfData)
		End Select
	End Function

	Protected Overrides Function AssocList(typeOfData As DataTypes) As IPSFNetDataList
		Select Case typeOfData
			Case DataTypes.PSFDT_BANK_ANALYSIS_VALUE
				Return GetAnalysisValues()
			Case Else
				Return MyBase.AssocList(typeOfData)
		End Select
	End Function

	''' <summary>
	''' Builds the child list once and reuses it. For a line with no stored data, the key 1=0
	''' matches no rows, giving an empty list. Otherwise ID is loaded if it is missing and the list
	''' is keyed by it; for example, ID 42 gives [BANK_DETAIL_ID]=42. On error nothing is cached and
	''' Nothing is returned, so a later call tries again.
	''' </summary>
	Private Function GetAnalysisValues() As IPSFNetDataList
		If _analysisValues IsNot Nothing Then
			Return _analysisValues
		End If

		Try
			_analysisValues = NewDataList(GetType(PSFCL_BankDetailAnalysisValues))
			_analysisValues.PreCache = True

			If IsDataExisting = False Then
				_analysisValues.Key = "1=0"
			Else
				If FieldHasValue(FieldIndices.ciId) = False Then
					LoadData(FieldIndices.ciId)
				End If
				_analysisValues.Key = "[BANK_DETAIL_ID]=" & FieldValueAsString(FieldIndices.ciId)
			End If
		Catch ex As Exception
			CUtils.TraceException(ex)
			_analysisValues = Nothing
		Finally
			' This runs on success and on failure alike, so the monitor call can receive Nothing.
			MonitorChildPropertyChanged(_analysisValues, True)
		End Try

		Return _analysisValues
	End Function

	Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles MyBase.ValueSet

		Select Case CType(e.FieldIndex, FieldIndices)
			' A new COMMID invalidates the cached comment, so the next AssocItem call fetches the
			' comment for the new id.
			Case FieldIndices.ciCommId
				MonitorChildPropertyChanged(_comment, False)
				FreeObject(_comment)
		End Select

	End Sub

	Protected Overrides Sub GetChildXmlData(xmlParent As XmlElement, forTemplate As Boolean)
		' Going through AssocItem loads the comment if it isn't cached yet, before its XML is
		' added under xmlParent.
		Dim comment = DirectCast(AssocItem(DataTypes.PSFDT_COMMENT), IPSFSerialiseXml)

		CUtils.AddInXml(xmlParent, comment.XmlData(forTemplate))
	End Sub

	Public Shared ReadOnly Property FieldCount() As Integer
		Get
			Return FieldIndices.FieldCount
		End Get
	End Property

	Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
		Get
			Return MyFieldDefinitions
		End Get
	End Property

	Public Shared Function GetFieldName(fieldIndex As Integer) As String
		' Out-of-range indexes return "??" instead of throwing.
		If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
			Return "??"
		Else
			Return MyFieldDefinitions(fieldIndex).Field
		End If
	End Function

	Public Shared Function GetFieldIndex(fieldName As String) As Integer
		' Matches field names without regard to case, so "linenum" returns 3; a name with no match
		' returns -1.
		For f = 0 To FieldCount - 1
			If String.Compare(MyFieldDefinitions(f).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
				Return f
			End If
		Next

		Return -1
	End Function

	Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
		' Unknown indexes count as read-only.
		If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
			Return True
		Else
			Return MyFieldDefinitions(fieldIndex).Readonly
		End If
	End Function

	Public Shared Function GetFieldType(fieldIndex As Integer) As ItemDataTypes
		' Unknown indexes default to the string type.
		If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
			Return ItemDataTypes.dtString
		Else
			Return MyFieldDefinitions(fieldIndex).Type
		End If
	End Function

	Public Shared ReadOnly Property ItemDataType() As DataTypes
		Get
			Return MyType
		End Get
	End Property

End Class
