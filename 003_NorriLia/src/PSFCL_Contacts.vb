' Loads a list of contacts, holding LOCATION and CONTACTCODE for each row and, when PreCache is
' on, the name and department columns as well. LoadData stores the two key columns in list slots 0
' and 1, and CreateListItem copies them into a new PSFCI_Contact. The SetItemDefaults handler
' gives new contacts placeholder names.
Option Strict On
Option Explicit On

<System.Runtime.InteropServices.ComVisible(false)> _
Public Class PSFCL_Contacts
	Inherits MELRETIXDataListBase

	Private Shared ReadOnly Property TheItemType() As Type
		Get
			Return GetType(PSFCI_Contact)
		End Get
	End Property

	Protected Overrides Sub LoadData()

        ' Once the list is loaded, later calls do nothing.
        If ListHasBeenLoaded Then
			Return
		End If

        Try

            ' Emptying the list first keeps a reload from mixing with the old rows.
            SetListSizeToZero()

            Using sql As MelretixSqlHelper = New MelretixSqlHelper(TheDatabase)

                sql.AddStatement()
                sql.NoTableLocks = True

                If (MaxSize > 0) Then
                    sql.SetLimit(MaxSize)
                End If

                ' The table name comes from TableName for TBL_CONT, and no company predicate is
                ' applied.
                sql.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_CONT))

                sql.AddField("[LOCATION],[CONTACTCODE]")

                ' Without a key, every contact is listed, up to MaxSize when that is above zero.
                If KeyHasBeenSet Then
                    sql.AddStatementPredicate(TheKey)
                End If

                If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
                    sql.AddOrder(ListOrderSql)
                Else
                    sql.AddOrder("[LOCATION],[CONTACTCODE]")
                End If

                If PreCache Then
                    ' These follow the two key columns, so they arrive at reader positions 2 to 5
                    ' in this order.
                    sql.AddField("[DEPARTMENT],[FORENAMES],[PERSONTITLE],[SURNAME]")
                End If

                Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)

                    Using rdr As IDalDataReader = dal.GetReader(sql)

                    ' The list is marked loaded before reading and again after the Try, so a
                    ' failed query is not retried.
                    MarkListAsLoaded()

                    Do While (rdr.HasRows AndAlso (rdr.Read()))

                        Dim listItem As DataListItem = AddNewItemToList()
                        listItem(0) = rdr.GetValue(0)
                        listItem(1) = rdr.GetValue(1)

                        '-- precache preload the data to avoid a SQL call
                        If (PreCache) Then
                            ' The values are seeded as initial values on the newest item, so they
                            ' need no further query.
                            With LastItemInList()
                                    .InitValue(PSFCI_Contact.FieldIndices.ciDepartment, rdr.GetValue(2))
                                    .InitValue(PSFCI_Contact.FieldIndices.ciForenames, rdr.GetValue(3))
                                    .InitValue(PSFCI_Contact.FieldIndices.ciPersonTitle, rdr.GetValue(4))
                                    .InitValue(PSFCI_Contact.FieldIndices.ciSurname, rdr.GetValue(5))
                            End With
                        End If

                    Loop

                    End Using 'rdr
                End Using 'dal
            End Using 'sql
        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try


		MarkListAsLoaded()

	End Sub

	'-- Create a single item to be added to the list
	Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
        Dim newItem As IPSFNetDataItem = New PSFCI_Contact()
        ' Slots 0 and 1 match the column order of the SELECT in LoadData.
        InitialiseItemKeyField(newItem, PSFCI_Contact.FieldIndices.ciLocation, index, 0)
        InitialiseItemKeyField(newItem, PSFCI_Contact.FieldIndices.ciContactCode, index, 1)
		Return newItem

    End Function


	Private Shared Sub PSFCL_Contacts_OnSetItemDefaults(ByVal Sender As Object, ByVal e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
            With e.DataItem
                ' New contacts start with a fixed placeholder forename and surname.
                .InitValue(PSFCI_Contact.FieldIndices.ciForenames, "Fred")
                .InitValue(PSFCI_Contact.FieldIndices.ciSurname, "Bloggs")
            End With
        End Sub

End Class 'PSFCL_Contacts
