''' <summary>
''' List of ledger user-field definitions read from [M_LEDGERUSERFIELDS]. Rows are narrowed only by
''' the key, when one is set.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_LedgerUFDefns

    Inherits MELRETIXDataListBase

    Public Sub New()
        MyBase.New
    End Sub

    Private Shared ReadOnly Property TheItemType As Type
        Get
            Return GetType(PSFCI_LedgerUFDefn)
        End Get
    End Property

    Protected Overrides Sub LoadData()

        ' Only load the data if we have not already done it
        If Not Me.ListHasBeenLoaded Then

            Try

                ' Reset our list to be empty
                Me.SetListSizeToZero()

                ' Create our helper object and tell it not to put locks on the database
                Using helper As New MelretixSqlHelper(Me.TheDatabase)

                    ' Add the SELECT command, and tell the helper that no locks are needed
                    helper.AddStatement()
                    helper.NoTableLocks = True

                    ' Add a row limit on the query if one has been specified
                    If (Me.MaxSize > 0) Then

                        helper.SetLimit(Me.MaxSize)

                    End If

                    ' Specify the destination table
                    helper.AddTable("[M_LEDGERUSERFIELDS]")

                    ' Add the fields to be loaded for every ledger user field defn list item
                    ' These comprise all of the key fields
                    helper.AddField("[LEDGER_ID],[USERFIELD_ID]")

                    ' Add the where() clause
                    If Me.KeyHasBeenSet Then

                        helper.AddStatementPredicate(Me.TheKey)

                    End If

                    ' Now add the user defined sort order if it has been specified
                    If (Not String.IsNullOrWhiteSpace(Me.ListOrderSql)) Then

                        helper.AddOrder(Me.ListOrderSql)

                    Else

                        ' With no caller order, each ledger's fields come back grouped and in
                        ' screen position order.
                        helper.AddOrder("[LEDGER_ID],[USERFIELD_POSITION]")

                    End If

                    ' These columns are added after the two key columns, so the reads below expect
                    ' MANDATORY's neighbour USERFIELD_POSITION at reader position 2 and MANDATORY
                    ' at position 3.
                    If Me.PreCache Then

                        ' Add all other fields from table
                        helper.AddField("[USERFIELD_POSITION],[MANDATORY]")

                    End If

                    Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(Me.TheSession.DbConnectionString)

                        Using dataReader As IDalDataReader = dal.GetReader(helper)

                            Me.MarkListAsLoaded()

                            ' An empty result leaves the list with zero items. It is still marked
                            ' as loaded below.
                            Do While (dataReader.HasRows AndAlso dataReader.Read())

                                ' Create the next item in the list (list is empty)
                                With Me.AddNewItemToList()

                                    ' Add all of the key data into the item
                                    .KeyData(0) = dataReader.GetValue(0)

                                    .KeyData(1) = dataReader.GetValue(1)

                                    If (Me.PreCache) Then

                                        With Me.LastItemInList()

                                            .InitValue(2, dataReader.GetValue(2))

                                            .InitValue(3, dataReader.GetValue(3))

                                        End With

                                    End If

                                End With

                            Loop

                        End Using

                    End Using

                End Using

            Catch ex As Exception

                ' A failure is only traced. Any items read before the error stay in the list, and
                ' the list is still marked as loaded, so it is not retried.
                CUtils.TraceException(ex)

            End Try

            ' IMPORTANT : ensure that the list is marked as loaded, otherwise it will be
            '             reloaded every time you request the first item
            Me.MarkListAsLoaded()

        End If

    End Sub

    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem

        Dim myItem As IPSFNetDataItem = New PSFCI_LedgerUFDefn

        ' Set the key fields with the correct values
        MyBase.InitialiseItemKeyField(myItem, 0, index, 0)
        ' Item key fields 0 and 1 (LEDGER_ID, USERFIELD_ID) come from list columns 0 and 1,
        ' matching the SELECT order.
        MyBase.InitialiseItemKeyField(myItem, 1, index, 1)

        Return myItem

    End Function

    ''' <summary>
    ''' New definitions start as not mandatory. The position is left unset.
    ''' </summary>
    Private Shared Sub PSFCL_LedgerUFDefns_OnSetItemDefaults(ByVal sender As Object, ByVal e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults

        ' set defaults for an item taken from the ledger user field list
        With e.DataItem

            ' default the mandatory flag to off
            .InitValue(PSFCI_LedgerUFDefn.FieldIndices.ciMandatory, False)

        End With

    End Sub

End Class
