''' <summary>
''' Loads bank statement lines from D_BANKDETS, narrowed by the list key and ordered by line number
''' unless the caller sets an order. Each row's ID, account, sheet and line number go into list
''' slots that CreateListItem turns into PSFCI_BankDetail items. With PreCache on, seven more data
''' columns are written straight into each item, so the item need not query again.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_BankDetails
	Inherits MELRETIXDataListBase

	Public Sub New()
		MyBase.New()
	End Sub

	Private Shared ReadOnly Property TheItemType() As Type
		Get
			Return GetType(PSFCI_BankDetail)
		End Get
	End Property

	Protected Overrides Sub LoadData()
		If ListHasBeenLoaded = False Then
			Try
				SetListSizeToZero()
				Using sql = New MelretixSqlHelper(TheDatabase)
					sql.AddStatement()
					sql.NoTableLocks = True
					If MaxSize > 0 Then
						sql.SetLimit(MaxSize)
					End If

					sql.AddTable("[D_BANKDETS]")

					sql.AddField("[ID],[BANKACCT],[SHEETNUM],[LINENUM]")

					If KeyHasBeenSet = True Then
						sql.AddStatementPredicate(TheKey)
					End If

					If String.IsNullOrWhiteSpace(ListOrderSql) = False Then
						sql.AddOrder(ListOrderSql)
					Else
						sql.AddOrder("[LINENUM]")
					End If

					' These fields are added after the key columns, so they arrive as reader
					' columns 4 to 10.
					If PreCache = True Then
						sql.AddField("[TRANSDATE],[DESCRIPTION],[VALUE],[BALANCE],[ALLOCATION],[TRANSTYPE],[HIGHDATE]")
					End If

					Using dal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
						Using DataRdr = dal.GetReader(sql)
							MarkListAsLoaded()

							While ((DataRdr.HasRows = True) AndAlso (DataRdr.Read() = True))

								Dim dataItem = AddNewItemToList()
								dataItem(0) = DataRdr.GetValue(0)
								dataItem(1) = DataRdr.GetValue(1)
								dataItem(2) = DataRdr.GetValue(2)
								dataItem(3) = DataRdr.GetValue(3)

								If PreCache = True Then
									'
									'   If we are precaching then we'll read the next colleciton of fields straight into
									'   a new DataItem and add them to that, instead of the list, therefore avoiding a second
									'   round trip to the database to obtain the data.
									'
									Dim item As IPSFNetDataItem = LastItemInList()
									' Reader columns 4 to 10 land in item fields 4 to 10
									' (TRANSDATE through HIGHDATE), matching
									' PSFCI_BankDetail.FieldIndices; COMMID is not read here.
									Dim itemIndex = 4
									item.InitValue(itemIndex, DataRdr.GetValue(4))
									itemIndex += 1
									item.InitValue(itemIndex, DataRdr.GetValue(5))
									itemIndex += 1
									item.InitValue(itemIndex, DataRdr.GetValue(6))
									itemIndex += 1
									item.InitValue(itemIndex, DataRdr.GetValue(7))
									itemIndex += 1
									item.InitValue(itemIndex, DataRdr.GetValue(8))
									itemIndex += 1
									item.InitValue(itemIndex, DataRdr.GetValue(9))
									itemIndex += 1
									item.InitValue(itemIndex, DataRdr.GetValue(10))
								End If
							End While
						End Using
					End Using

				End Using

			Catch ex As Exception
				CUtils.TraceException(ex)
			End Try

			' This is also reached after a traced failure, so the list stays loaded with the rows
			' read before the error.
			MarkListAsLoaded()
		End If
	End Sub

	Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
		Dim item As IPSFNetDataItem = New PSFCI_BankDetail()
		' Slots 0 to 3 hold ID, BANKACCT, SHEETNUM and LINENUM, matching the item's first four
		' fields.
		InitialiseItemKeyField(item, PSFCI_BankDetail.FieldIndices.ciId, index, 0)
		InitialiseItemKeyField(item, PSFCI_BankDetail.FieldIndices.ciBankAcct, index, 1)
		InitialiseItemKeyField(item, PSFCI_BankDetail.FieldIndices.ciSheetNum, index, 2)
		InitialiseItemKeyField(item, PSFCI_BankDetail.FieldIndices.ciLineNum, index, 3)
		Return item
	End Function
End Class
