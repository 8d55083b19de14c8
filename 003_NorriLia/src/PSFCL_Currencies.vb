''' <summary>
''' Loads currency master rows from [M_CURRENCY]. ID and CURRENCY are always read; the other columns
''' are read only when PreCache is set.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCL_Currencies
    Inherits MELRETIXDataListBase

    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_Currency)
        End Get
    End Property

    Protected Overrides Sub LoadData()
        Dim dl As MELRETIXDataListBase.DataListItem

        ' The query runs only once per load. Once the list is marked as loaded, later calls return
        ' without going to the database again.
        If Not (Me.ListHasBeenLoaded) Then

            Try

                ' Rows from an earlier load are discarded before the new query runs.
                SetListSizeToZero()

                Using mySqlHelper As New MelretixSqlHelper(TheDatabase)

                    mySqlHelper.AddStatement()
                    ' Note, it is important that we do not lock tables since the 
                    ' data list retrieved might be subject to calculation / posting
                    mySqlHelper.NoTableLocks = True

                    ' Get userlimit if there is one set and use it in the query for the number of records to return.
                    If Me.MaxSize > 0 Then
                        mySqlHelper.SetLimit(Me.MaxSize)
                    End If

                    mySqlHelper.AddTable("[M_CURRENCY]")
                    mySqlHelper.AddField("[ID],[CURRENCY]")

                    ' Add statement / table level access restrictions
                    If Me.SecurityFilter = SecurityAccessFilter.PostOnly Then
                        ' Group access is restricted only for the PostOnly filter. With any other
                        ' filter, all currencies are returned whatever the group level.
                        mySqlHelper.AddAccessPredicate(TheSession.GroupAccessLevel, "[M_CURRENCY]")
                    End If


                    If Me.KeyHasBeenSet Then
                        ' A key predicate from data list settings
                        mySqlHelper.AddStatementPredicate(Me.TheKey)
                    End If

                    ' Set the order
                    If Not String.IsNullOrWhiteSpace(Me.ListOrderSql) Then
                        mySqlHelper.AddOrder(Me.ListOrderSql)
                    Else
                        mySqlHelper.AddOrder("[CURRENCY]")
                    End If


                    If Me.PreCache Then
                        ' The reader reads these as columns 2 to 6 by position, after ID and
                        ' CURRENCY. The order here must stay in step with the InitValue indices
                        ' below.
                        mySqlHelper.AddField("[TITLE],[ACCESS],[SYMBOL],[DISPLAYDECIMALS],[RATEDECIMALS]")
                    End If



                    Using myDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                        Using dr As IDalDataReader = myDal.GetReader(mySqlHelper)

                            Me.MarkListAsLoaded()
                            Do While dr.HasRows AndAlso dr.Read
                                dl = Me.AddNewItemToList()
                                Dim myDataItem As IPSFNetDataItem
                                ' need to fill the columns in the row(set) 
                                ' from the query

                                dl(0) = dr.GetValue(0)
                                dl(1) = dr.GetValue(1)

                                ' Get the last item in list, so we can set the other column data
                                ' where required.

                                If Me.PreCache Then
                                    myDataItem = Me.LastItemInList()
                                    myDataItem.InitValue(2, dr.GetValue(2))
                                    myDataItem.InitValue(3, dr.GetValue(3))
                                    myDataItem.InitValue(4, dr.GetValue(4))
                                    myDataItem.InitValue(5, dr.GetValue(5))
                                    myDataItem.InitValue(6, dr.GetValue(6))
                                End If

                            Loop
                        End Using
                    End Using

                End Using

            Catch myException As Exception

                ' Errors are traced and not rethrown, so the caller gets an empty or partly filled
                ' list.
                CUtils.TraceException(myException)

            End Try

            ' The list is marked as loaded even after a failed query, so it is not retried until
            ' it is reset.
            Me.MarkListAsLoaded()

        End If

    End Sub

    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        Dim mydi As IPSFNetDataItem

        mydi = New PSFCI_Currency()
        ' The key fields ID and name come from columns 0 and 1 of the stored list row.
        InitialiseItemKeyField(mydi, PSFCI_Currency.FieldIndices.ciID, index, 0)
        InitialiseItemKeyField(mydi, PSFCI_Currency.FieldIndices.ciCurrency, index, 1)

        Return mydi

    End Function


    ''' <summary>
    ''' These are the defaults for new currencies: access 3, and 2 display and 2 rate decimals.
    ''' </summary>
    Private Shared Sub PSFCL_Currencies_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles MyBase.SetItemDefaults
        Dim myDI As IPSFNetDataItem

        myDI = e.DataItem
        myDI.InitValue(PSFCI_Currency.FieldIndices.ciAccess, 3)
        myDI.InitValue(PSFCI_Currency.FieldIndices.ciDisplayDecimals, 2)
        myDI.InitValue(PSFCI_Currency.FieldIndices.ciRateDecimals, 2)
    End Sub
End Class
