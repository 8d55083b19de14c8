''' <summary>
''' Loads the bank accounts of the session's company from M_BANKACCT, optionally narrowed by a key
''' and by nominal security roles. LoadData puts four columns of each row into list slots, which
''' CreateListItem later turns into PSFCI_BankAccount items. With PreCache on, three more columns go
''' straight into each item, which avoids a second query. New items get fixed defaults through the
''' SetItemDefaults handler.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_BankAccounts
	Inherits MELRETIXDataListBase

	Public Sub New()
		MyBase.New()
		AddHandler SetItemDefaults, AddressOf PSFCL_BankAccounts_OnSetItemDefaults
	End Sub

	Private Shared ReadOnly Property TheItemType() As Type
		Get
			Return GetType(PSFCI_BankAccount)
		End Get
	End Property

	Protected Overrides Sub LoadData()
		If ListHasBeenLoaded = False Then
			Try
				' The list is emptied first. It is marked loaded both before reading and after the
				' try block, so a failed read leaves it loaded with whatever rows arrived, instead
				' of retrying the query.
				SetListSizeToZero()
				Using sql = New MelretixSqlHelper(TheDatabase)
					sql.AddStatement()
					sql.NoTableLocks = True
					If MaxSize > 0 Then
						sql.SetLimit(MaxSize)
					End If

					sql.AddTable("[M_BANKACCT]")

					sql.AddField("[M_BANKACCT].[ID],[M_BANKACCT].[BANKACCT],[M_BANKACCT].[TITLE],[M_BANKACCT].[SORTCODE]")

					sql.AddCompanyPredicate(TheCompany, "[M_BANKACCT]")

					If KeyHasBeenSet = True Then
						sql.AddStatementPredicate(TheKey)
					End If

					' An order set by the caller wins; otherwise rows are sorted by account code.
					If String.IsNullOrWhiteSpace(ListOrderSql) = False Then
						sql.AddOrder(ListOrderSql)
					Else
						sql.AddOrder("[M_BANKACCT].[BANKACCT]")
					End If
					'
					'   Apply any security filters.
					'
					AddSecurityFilterToQuery(sql)

					' These fields are added last, so they arrive as reader columns 4 to 6, after
					' the four base columns.
					If PreCache = True Then

                        sql.AddField("[M_BANKACCT].[NOMINAL],[M_BANKACCT].[ACCOUNT],[M_BANKACCT].[BANKTYPE]")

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
                                    ' Reader column 4 (NOMINAL) goes to item field 3, column 5
                                    ' (ACCOUNT) to field 4, and column 6 (BANKTYPE) to field 8.
                                    Dim itemIndex = 3
                                    item.InitValue(itemIndex, DataRdr.GetValue(4))
                                    itemIndex += 1
                                    item.InitValue(itemIndex, DataRdr.GetValue(5))
                                    itemIndex = 8
                                    item.InitValue(itemIndex, DataRdr.GetValue(6))
                                End If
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

	Private Sub AddSecurityFilterToQuery(sql As MelretixSqlHelper)
		' The filter applies only when the list asks for it and nominal security is on. The inner
		' join then drops accounts whose nominal has no matching M_NOMINAL row for the same
		' company.
		Dim securityDue = (SecurityFilter <> 0) AndAlso TheSession.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals)

		If securityDue = True Then
			sql.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_NOMINAL]", "[NX]")

			sql.AddJoinPredicate("[M_BANKACCT].[NOMINAL]=[NX].[NOMINAL] AND [M_BANKACCT].[COMPANYCODE]=[NX].[COMPANYCODE]")

			' Super users see every account unless its nominal's ROLE_VIEW equals NO_ACCESS. Users
			' with roles see nominals that have no ROLE_VIEW or one of their user group's roles.
			' Users without roles see only nominals with no ROLE_VIEW.
			If TheSession.IsSuperUser = True Then
				sql.AddJoinPredicate($"([NX].[ROLE_VIEW] IS NULL OR [NX].[ROLE_VIEW]<>{sql.AddParameter("NO_ACCESS")})")

			Else
				If TheSession.UserHasAnySecurityRoles = True Then
					sql.AddJoinPredicate($"([NX].[ROLE_VIEW] IS NULL OR [NX].[ROLE_VIEW] IN (SELECT [ROLE_NAME] FROM [{TheSession.Database()}]..[M_USERGROUP_ROLES] WITH (NOLOCK) WHERE [USERGROUP]={sql.AddParameter(TheSession.UserGroup)}))")

				Else
					sql.AddJoinPredicate("[NX].[ROLE_VIEW] IS NULL")

				End If
			End If
		End If
	End Sub

	Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
		Dim item As IPSFNetDataItem = New PSFCI_BankAccount()
		' List slots 0 to 3 seed item fields 0, 1, 2 and 5, so the SORTCODE slot lands in field 5.
		InitialiseItemKeyField(item, 0, index, 0)
		InitialiseItemKeyField(item, 1, index, 1)
		InitialiseItemKeyField(item, 2, index, 2)
		InitialiseItemKeyField(item, 5, index, 3)
		Return item
	End Function

	''' <summary>
	''' The handler is shared, so the same defaults apply to new items from every instance of this
	''' list.
	''' </summary>
	Private Shared Sub PSFCL_BankAccounts_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs)
		Dim item As IPSFNetDataItem = e.DataItem
		item.InitValue(9, 3)
		item.InitValue(8, "1")
		item.InitValue(10, "Y")
	End Sub
End Class
