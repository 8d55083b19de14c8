' Loads a list of commitment rows from [M_COMMITMENTS] for the current company. For each row it
' keeps the key columns and, when PreCache is on, also seeds the item's value fields. LoadData
' fills list slots in a fixed column order, and CreateListItem later reads those slots back into
' the key fields of a new PSFCI_Commitment, so both methods must agree on positions 0 to 5. New
' items receive a zero commitment value from the SetItemDefaults handler.
Option Strict On
Option Explicit On

<System.Runtime.InteropServices.ComVisible(false)> _
Public Class PSFCL_Commitments
	Inherits MELRETIXDataListBase

	Private Shared ReadOnly Property TheItemType() As Type
		Get
			Return GetType(PSFCI_Commitment)
		End Get
	End Property

        Protected Overrides Sub LoadData()

            ' Once the list is loaded, later calls do nothing.
            If ListHasBeenLoaded Then
                Return
            End If

            Try

                ' The list is emptied before the query so that a reload does not append to the old
                ' rows.
                SetListSizeToZero()

                Using sql As MelretixSqlHelper = New MelretixSqlHelper(TheDatabase)

                    sql.AddStatement()
                    sql.NoTableLocks = True

                    ' A MaxSize of zero or less means there is no row limit.
                    If (MaxSize > 0) Then
                        sql.SetLimit(MaxSize)
                    End If

                    sql.AddTable("[M_COMMITMENTS]")

                    ' These six columns land in reader positions 0 to 5 and in list slots 0 to 5,
                    ' in this order.
                    sql.AddField("[DOCTYPE],[DOCNUM],[REFNO],[NOMINAL],[ACCOUNT],[NOMINAL_ID]")

                    sql.AddCompanyPredicate(TheCompany)

                    ' Without a key, the list holds every commitment of the company, up to
                    ' MaxSize.
                    If KeyHasBeenSet Then
                        sql.AddStatementPredicate(TheKey)
                    End If

                    If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
                        sql.AddOrder(ListOrderSql)
                    Else
                        ' The default order follows the key columns.
                        sql.AddOrder("[DOCTYPE],[DOCNUM],[REFNO],[NOMINAL],[ACCOUNT]")
                    End If

                    If PreCache Then
                        ' These are added after the key columns, so they come back at reader
                        ' positions 6 to 9.
                        sql.AddField("[COMMITVAL],[LEDGER],[PERIOD],[YEARCODE]")
                    End If

                    Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)

                        Using rdr As IDalDataReader = dal.GetReader(sql)

                            ' The list is marked loaded before reading and again after the Try, so
                            ' a failed query still counts as loaded and is not retried.
                            MarkListAsLoaded()

                            Do While rdr.HasRows AndAlso rdr.Read()

                                Dim listItem As DataListItem = AddNewItemToList()
                                listItem(0) = rdr.GetValue(0)
                                listItem(1) = rdr.GetValue(1)
                                listItem(2) = rdr.GetValue(2)
                                listItem(3) = rdr.GetValue(3)
                                listItem(4) = rdr.GetValue(4)
                                listItem(5) = rdr.GetValue(5)

                                '-- precache preload the data to avoid a SQL call
                                If (PreCache) Then
                                    ' The values are set on the newest item as initial values, so
                                    ' reading them later needs no query.
                                    With LastItemInList()
                                        .InitValue(PSFCI_Commitment.FieldIndices.ciCommitVal, rdr.GetValue(6))
                                        .InitValue(PSFCI_Commitment.FieldIndices.ciLedger, rdr.GetValue(7))
                                        .InitValue(PSFCI_Commitment.FieldIndices.ciPeriod, rdr.GetValue(8))
                                        .InitValue(PSFCI_Commitment.FieldIndices.ciYearCode, rdr.GetValue(9))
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

        Dim newItem As IPSFNetDataItem = New PSFCI_Commitment()

        ' Slot positions here mirror the SELECT order in LoadData; NOMINAL_ID is slot 5 even
        ' though its enum index is 9.
        InitialiseItemKeyField(newItem, PSFCI_Commitment.FieldIndices.ciDocType, index, 0)
        InitialiseItemKeyField(newItem, PSFCI_Commitment.FieldIndices.ciDocNum, index, 1)
        InitialiseItemKeyField(newItem, PSFCI_Commitment.FieldIndices.ciRefNo, index, 2)
        InitialiseItemKeyField(newItem, PSFCI_Commitment.FieldIndices.ciNominal, index, 3)
        InitialiseItemKeyField(newItem, PSFCI_Commitment.FieldIndices.ciAccount, index, 4)
        InitialiseItemKeyField(newItem, PSFCI_Commitment.FieldIndices.ciNominalId, index, 5)

        Return newItem
    End Function

    Private Shared Sub PSFCL_Commitments_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
        With e.DataItem
            .InitValue(PSFCI_Commitment.FieldIndices.ciCommitVal, 0)
        End With
    End Sub

End Class
