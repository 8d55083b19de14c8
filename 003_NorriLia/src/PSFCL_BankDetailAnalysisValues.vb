''' <summary>
''' Loads the analysis values stored in D_BANK_USERFIELDS, narrowed by the list key, such as
''' [BANK_DETAIL_ID]=42. Each row's four columns go into list slots, which CreateListItem maps
''' one-to-one onto PSFCI_BankDetailAnalysisValue fields.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_BankDetailAnalysisValues
	Inherits MELRETIXDataListBase

	Public Sub New()
		MyBase.New()
	End Sub

	Private Shared ReadOnly Property TheItemType() As Type
		Get
			Return GetType(PSFCI_BankDetailAnalysisValue)
		End Get
	End Property

	Protected Overrides Sub LoadData()
		If ListHasBeenLoaded = False Then
			' When the application mode is not 0, the list is left empty and marked loaded without
			' touching the database.
			If TheAppMode <> 0 Then
				SetListSizeToZero()
				MarkListAsLoaded()
				Exit Sub
			End If

			Try
				SetListSizeToZero()
				Using sql = New MelretixSqlHelper(TheDatabase)
					sql.AddStatement()
					sql.NoTableLocks = True
					If MaxSize > 0 Then
						sql.SetLimit(MaxSize)
					End If

					sql.AddTable("[D_BANK_USERFIELDS]")

					sql.AddField("[ID],[BANK_DETAIL_ID],[USERFIELD_ID],[FIELD_VALUE]")

					If KeyHasBeenSet = True Then
						sql.AddStatementPredicate(TheKey)
					End If

					If String.IsNullOrWhiteSpace(ListOrderSql) = False Then
						sql.AddOrder(ListOrderSql)
					Else
						' Without an order from the caller, rows come back sorted by ID.
						sql.AddOrder("[ID]")
					End If

					Using dal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
						Using DataRdr = dal.GetReader(sql)
							' The list is marked loaded again after the try block, so a failure
							' keeps any rows read so far and the query is not retried.
							MarkListAsLoaded()

							While ((DataRdr.HasRows = True) AndAlso (DataRdr.Read() = True))

								Dim dataItem = AddNewItemToList()
								dataItem(0) = DataRdr.GetValue(0)
								dataItem(1) = DataRdr.GetValue(1)
								dataItem(2) = DataRdr.GetValue(2)
								dataItem(3) = DataRdr.GetValue(3)

							End While
						End Using
					End Using

				End Using

			Catch ex As Exception
				CUtils.TraceException(ex)
			End Try

			MarkListAsLoaded()
		End If
	End Sub

	Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
		Dim item As IPSFNetDataItem = New PSFCI_BankDetailAnalysisValue()
		InitialiseItemKeyField(item, PSFCI_BankDetailAnalysisValue.FieldIndices.ciId, index, 0)
		InitialiseItemKeyField(item, PSFCI_BankDetailAnalysisValue.FieldIndices.ciBankDetailId, index, 1)
		InitialiseItemKeyField(item, PSFCI_BankDetailAnalysisValue.FieldIndices.ciUserfieldId, index, 2)
		InitialiseItemKeyField(item, PSFCI_BankDetailAnalysisValue.FieldIndices.ciValue, index, 3)
		Return item
	End Function
End Class
