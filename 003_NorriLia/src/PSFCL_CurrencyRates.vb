''' <summary>
''' Loads dated exchange rates from [D_CURRENCY], ordered by start date unless ListOrderSql is set.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCL_CurrencyRates
    Inherits MELRETIXDataListBase

    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_CurrencyRate)
        End Get
    End Property

    Protected Overrides Sub LoadData()
        Dim dl As MELRETIXDataListBase.DataListItem

        If Not (Me.ListHasBeenLoaded) Then

            Try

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

                    mySqlHelper.AddTable("[D_CURRENCY]")
                    ' These become reader columns 0 to 2, equal to ciId, ciCurrency and
                    ' ciStartDate, which the loop uses as positions.
                    mySqlHelper.AddField("[ID],[CURRENCY],[STARTDATE]")

                    If Me.KeyHasBeenSet Then
                        ' A key predicate from data list settings
                        mySqlHelper.AddStatementPredicate(Me.TheKey)
                    End If

                    ' Set the order
                    If Not String.IsNullOrWhiteSpace(Me.ListOrderSql) Then
                        mySqlHelper.AddOrder(Me.ListOrderSql)
                    Else
                        mySqlHelper.AddOrder("[STARTDATE]")
                    End If

                    ' Filter based on access level to the currency master records used by this data.
                    If (TheSession.GroupAccessLevel < 9) Then
                        If Not (Me.SecurityFilter = SecurityAccessFilter.ShowAll) Then
                            Dim sh As Integer

                            ' Only rates whose currency is in the set of currency masters
                            ' passing the access predicate
                            sh = mySqlHelper.AddExistsSubSelect("[M_CURRENCY]", String.Empty)
                            ' This ties the sub-select to the outer row by currency code, so each
                            ' rate is checked against its own currency master.
                            mySqlHelper.AddPredicate(sh, String.Empty, "[M_CURRENCY].[CURRENCY]=[D_CURRENCY].[CURRENCY]")
                            mySqlHelper.AddAccessPredicate(sh, TheSession.GroupAccessLevel)
                        End If
                    End If


                    If Me.PreCache Then
                        ' RATE and RATEDECIMALS become reader columns 3 and 4, matching ciRate and
                        ' ciRateDecimals. They must stay after the three fields above.
                        mySqlHelper.AddField("[RATE],[RATEDECIMALS]")
                    End If

                    Using myDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                        Using dr As IDalDataReader = myDal.GetReader(mySqlHelper)

                            Me.MarkListAsLoaded()
                            Do While dr.HasRows AndAlso dr.Read
                                dl = Me.AddNewItemToList()
                                Dim myDataItem As IPSFNetDataItem
                                ' need to fill the columns in the row(set) 
                                ' from the query
                                dl(PSFCI_CurrencyRate.FieldIndices.ciId) = dr.GetValue(PSFCI_CurrencyRate.FieldIndices.ciId)
                                dl(PSFCI_CurrencyRate.FieldIndices.ciCurrency) = dr.GetValue(PSFCI_CurrencyRate.FieldIndices.ciCurrency)
                                dl(PSFCI_CurrencyRate.FieldIndices.ciStartDate) = dr.GetValue(PSFCI_CurrencyRate.FieldIndices.ciStartDate)

                                ' Get the last item in list, so we can set the other column data
                                ' where required.

                                If Me.PreCache Then
                                    myDataItem = Me.LastItemInList()
                                    myDataItem.InitValue(PSFCI_CurrencyRate.FieldIndices.ciRate, dr.GetValue(PSFCI_CurrencyRate.FieldIndices.ciRate))
                                    myDataItem.InitValue(PSFCI_CurrencyRate.FieldIndices.ciRateDecimals, dr.GetValue(PSFCI_CurrencyRate.FieldIndices.ciRateDecimals))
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

            ' The list is marked as loaded even after a failed query, so it is not retried.
            Me.MarkListAsLoaded()

        End If

    End Sub


    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        Dim mydi As IPSFNetDataItem

        mydi = New PSFCI_CurrencyRate()
        ' The key fields come from list row columns 0 to 2.
        InitialiseItemKeyField(mydi, PSFCI_CurrencyRate.FieldIndices.ciId, index, 0)
        InitialiseItemKeyField(mydi, PSFCI_CurrencyRate.FieldIndices.ciCurrency, index, 1)
        InitialiseItemKeyField(mydi, PSFCI_CurrencyRate.FieldIndices.ciStartDate, index, 2)

        Return mydi

    End Function

    ''' <summary>
    ''' New rates default to 1 with 2 decimals. A rate of 1 passes the non-negative check in the
    ''' item.
    ''' </summary>
    Private Shared Sub PSFCL_CurrencyRates_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles MyBase.SetItemDefaults
        Dim myDI As IPSFNetDataItem

        myDI = e.DataItem
        myDI.InitValue(PSFCI_CurrencyRate.FieldIndices.ciRate, 1)
        myDI.InitValue(PSFCI_CurrencyRate.FieldIndices.ciRateDecimals, 2)
    End Sub
End Class
