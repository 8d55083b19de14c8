''' <summary>
''' Lists user field values for document analysis from the hold table or the live table, ordered by
''' ID unless ListOrderSql is set.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCL_DAUserfieldValue
    Inherits MELRETIXDataListBase

    Public Sub New()
        MyBase.New()
    End Sub

    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_DAUserfieldValue)
        End Get
    End Property

    Protected Overrides Sub LoadData()
        Dim dl As MELRETIXDataListBase.DataListItem

        If Not (Me.ListHasBeenLoaded) Then

            ' Check we are in a mode that uses document analysis.  If not, we must treat the list as empty
            If TheAppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC AndAlso TheAppMode <> MELRETIXNetSystem.AppModes.APPMODE_PURCH Then
                ' The list is marked as loaded while empty, so no query ever runs outside accounting or
                ' PURCH mode.
                Me.SetListSizeToZero()
                Me.MarkListAsLoaded()
                Return
            End If

            Try

                SetListSizeToZero()

                Using mySqlHelper As New MelretixSqlHelper(TheDatabase)

                    mySqlHelper.AddStatement()
                    ' Note, it is important that we do not lock tables since the 
                    ' data list retrieved might be subject to calculation / posting
                    mySqlHelper.NoTableLocks = True

                    ' Get userlimit if there is one set and use it in the query for the number of records to return.
                    If (Me.MaxSize > 0) Then
                        mySqlHelper.SetLimit(Me.MaxSize)
                    End If

                    If Me.FromHold Then
                        mySqlHelper.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_DA_VALUES_HOLD))
                    Else
                        mySqlHelper.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_DA_VALUES))
                    End If


                    ' The reader reads these as columns 0 to 3 by position, matching FieldIndices
                    ' ciId to ciValue.
                    mySqlHelper.AddField("[ID],[DETAIL_ID],[USERFIELD_ID],[USERFIELD_VALUE]")

                    If Me.KeyHasBeenSet Then
                        ' A key predicate from data list settings
                        mySqlHelper.AddStatementPredicate(Me.TheKey)
                    End If

                    If Not String.IsNullOrWhiteSpace(Me.ListOrderSql) Then
                        mySqlHelper.AddOrder(Me.ListOrderSql)
                    Else
                        mySqlHelper.AddOrder("[ID]")
                    End If

                    Using myDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                        Using dr As IDalDataReader = myDal.GetReader(mySqlHelper)

                            Me.MarkListAsLoaded()
                            Do While dr.HasRows AndAlso dr.Read
                                dl = Me.AddNewItemToList()
                                ' All four columns are always read, because this list has no
                                ' PreCache option.
                                dl(0) = dr.GetValue(0)
                                dl(1) = dr.GetValue(1)
                                dl(2) = dr.GetValue(2)
                                dl(3) = dr.GetValue(3)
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

        mydi = New PSFCI_DAUserfieldValue()
        InitialiseItemKeyField(mydi, PSFCI_DAUserfieldValue.FieldIndices.ciId, index, 0)
        InitialiseItemKeyField(mydi, PSFCI_DAUserfieldValue.FieldIndices.ciDetailId, index, 1)
        InitialiseItemKeyField(mydi, PSFCI_DAUserfieldValue.FieldIndices.ciUserfieldId, index, 2)
        ' VALUE is also initialised from the list row, column 3, together with the three ID
        ' fields.
        InitialiseItemKeyField(mydi, PSFCI_DAUserfieldValue.FieldIndices.ciValue, index, 3)

        Return mydi
    End Function
End Class
