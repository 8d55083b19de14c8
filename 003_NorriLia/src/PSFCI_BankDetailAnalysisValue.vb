''' <summary>
''' Represents a single Bank Detail Analysis Value associated with a Bank Detail Record
''' </summary>
''' <remarks>
''' Any analysis values defined for a bank detail record via the Nominal Precode are captured in this object.
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCI_BankDetailAnalysisValue
	Inherits MELRETIXDataItemBase
	''' <summary>
	''' Cached user field definition for USERFIELD_ID, fetched by AssocItem and dropped when that
	''' field is set or data is cleared.
	''' </summary>
	Private _userFieldDefinition As IPSFNetDataItem
	Friend Const MyType = DataTypes.PSFDT_BANK_ANALYSIS_VALUE
	''' <summary>
	''' Entries follow FieldIndices order. VALUE is the only entry with FIELD_VALUE names, which is
	''' the column the list query reads into index 3.
	''' </summary>
	Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = New DataItemFieldDefinition() _
  {
	  New DataItemFieldDefinition("ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True),
	  New DataItemFieldDefinition("BANK_DETAIL_ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True),
	  New DataItemFieldDefinition("USERFIELD_ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True),
	  New DataItemFieldDefinition("VALUE", MELRETIXDataItemBase.ItemDataTypes.dtString, "FIELD_VALUE", "FIELD_VALUE", "FIELD_VALUE", 0, False, 256, False, False)
  }
	<System.Runtime.InteropServices.ComVisible(False)>
	Public Enum FieldIndices
		ciId = 0
		ciBankDetailId = 1
		ciUserfieldId = 2
		ciValue = 3
		FieldCount = 4
	End Enum

	Public Sub New()
		MyBase.New()
	End Sub

	Protected Overrides Sub LoadData(index As Integer)
		If ((TheCurrentState = DataStates.PSFDS_NEW) OrElse (TheCurrentState = DataStates.PSFDS_UNAVAILABLE)) = False Then

			' When the application mode is not 0, the item is marked unavailable and no query is
			' run; the list class returns no rows in that mode either.
			If TheAppMode <> 0 Then
				TheCurrentState = DataStates.PSFDS_UNAVAILABLE
				Exit Sub
			End If

			' Without a key there is no row to read, so the item counts as new.
			If KeyHasBeenSet = False Then
				TheCurrentState = DataStates.PSFDS_NEW
			Else
				Try
					Dim queryId = MyFieldDefinitions(index).Query

					' A field whose Query is zero or less is skipped once the state has been
					' tested; otherwise query 1 is used.
					If queryId <= 0 Then

						If TheStateHasBeenTested Then
							Exit Sub
						End If

						queryId = 1
					End If

					' Reads one row from D_BANK_USERFIELDS using the key built in SetKeyFromData;
					' any error is traced and sets the error state.
					Using sql = New MelretixSqlHelper(TheDatabase)
						sql.AddStatement()
						sql.NoTableLocks = True
						sql.AddTable("[D_BANK_USERFIELDS]")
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
			' For example, ID 7 gives [ID]=7; without an ID the key is empty.
			TheKey = "[ID]=" + FieldValueAsString(FieldIndices.ciId)
		Else
			TheKey = String.Empty
		End If
	End Sub

	Private Sub PSFCI_BankDetailAnalysisValue_OnClearData(Sender As Object, e As EventArgs) Handles MyBase.DataCleared
		FreeObject(_userFieldDefinition)
	End Sub

	Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem
		Select Case typeOfData
			Case DataTypes.PSFDT_USERFIELDDEF
				Return GetUserfieldDefinitionDataItem(_userFieldDefinition, FieldIndices.ciUserfieldId)
			Case Else
				Return MyBase.AssocItem(typeOfData)
		End Select
	End Function

	Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles MyBase.ValueSet

		Select Case CType(e.FieldIndex, FieldIndices)
			Case FieldIndices.ciUserfieldId
				' Changing USERFIELD_ID invalidates the cached definition, so the next AssocItem
				' lookup uses the new id.
				FreeObject(_userFieldDefinition)
		End Select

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
		' In these shared helpers, an out-of-range index gives "??", counts as read-only and has
		' the string type; name lookups ignore case and return -1 when nothing matches.
		If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
			Return "??"
		Else
			Return MyFieldDefinitions(fieldIndex).Field
		End If
	End Function

	Public Shared Function GetFieldIndex(fieldName As String) As Integer
		For f = 0 To FieldCount - 1
			If String.Compare(MyFieldDefinitions(f).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
				Return f
			End If
		Next

		Return -1
	End Function

	Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
		If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
			Return True
		Else
			Return MyFieldDefinitions(fieldIndex).Readonly
		End If
	End Function

	Public Shared Function GetFieldType(fieldIndex As Integer) As ItemDataTypes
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
