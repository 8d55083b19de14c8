''' <summary>
''' List of locations for the list's company, read from the location table.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_Locations

    Inherits MELRETIXDataListBase

    Public Sub New()
        MyBase.New
    End Sub

    Private Shared ReadOnly Property TheItemType As Type
        Get
            Return GetType(PSFCI_Location)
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
                    helper.AddTable(MyBase.TableName(MELRETIXNetSystem.TableNames.TBL_LOCN))

                    ' Add the fields to be loaded for every location list item
                    ' These comprise the key fields and the title
                    helper.AddField("[ID]" _
                                    & ",[LOCATION]" _
                                    & ",[TITLE]")

                    ' Add the where() clause
                    helper.AddCompanyPredicate(Me.TheCompany)
                    ' The caller's key only narrows rows within the company predicate added above.
                    If Me.KeyHasBeenSet Then

                        helper.AddStatementPredicate(Me.TheKey)

                    End If

                    ' Now add the user defined sort order if it has been specified
                    If (Not String.IsNullOrWhiteSpace(Me.ListOrderSql)) Then

                        helper.AddOrder(Me.ListOrderSql)

                    Else

                        helper.AddOrder("[LOCATION]")

                    End If

                    ' These seven columns follow ID, LOCATION and TITLE, so they arrive at reader
                    ' positions 3 to 9 in exactly this order. The InitValue calls below depend on
                    ' that order. ROUTE, TAXTYPE and the delivery fields are not read here.
                    If Me.PreCache Then

                        ' Add all other fields from table
                        helper.AddField("[ACCOUNT],[CONTACT]" _
                                        & ",[NAME],[NODE],[NOMINAL]" _
                                        & ",[VAT_NOMINAL_ID],[PARENT]")

                    End If

                    Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(Me.TheSession.DbConnectionString)

                        Using dataReader As IDalDataReader = dal.GetReader(helper)

                            Me.MarkListAsLoaded()

                            Do While (dataReader.HasRows AndAlso dataReader.Read())

                                ' Create the next item in the list (list is empty)
                                With Me.AddNewItemToList()

                                    ' Add all of the key data into the item
                                    .KeyData(0) = dataReader.GetValue(0)

                                    .KeyData(1) = dataReader.GetValue(1)

                                    ' Reader column 2 is TITLE, kept in list column 2 so it can be
                                    ' shown without loading the item.
                                    .KeyData(2) = dataReader.GetValue(2)
                                    If (Me.PreCache) Then

                                        ' get an object that changes wont propagate from
                                        With Me.LastItemInList()

                                            .InitValue(PSFCI_Location.FieldIndices.ciAccount, dataReader.GetValue(3))

                                            .InitValue(PSFCI_Location.FieldIndices.ciContact, dataReader.GetValue(4))

                                            .InitValue(PSFCI_Location.FieldIndices.ciName, dataReader.GetValue(5))

                                            .InitValue(PSFCI_Location.FieldIndices.ciNode, dataReader.GetValue(6))

                                            .InitValue(PSFCI_Location.FieldIndices.ciNominal, dataReader.GetValue(7))

                                            .InitValue(PSFCI_Location.FieldIndices.ciVatNominalId, dataReader.GetValue(8))

                                            .InitValue(PSFCI_Location.FieldIndices.ciParent, dataReader.GetValue(9))

                                        End With

                                    End If

                                End With

                            Loop

                        End Using

                    End Using

                End Using

            Catch ex As Exception

                CUtils.TraceException(ex)

            End Try

            ' IMPORTANT : ensure that the list is marked as loaded, otherwise it will be
            '             reloaded every time you request the first item
            Me.MarkListAsLoaded()

        End If

    End Sub

    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem

        Dim myItem As IPSFNetDataItem = New PSFCI_Location

        ' Set the key fields with the correct values
        MyBase.InitialiseItemKeyField(myItem, 0, index, 0)
        ' List columns 0, 1 and 2 (ID, LOCATION, TITLE) feed item fields 0, 1 and 12. 12 is
        ' FieldIndices.ciTitle, so this must follow any reordering of that enum.
        MyBase.InitialiseItemKeyField(myItem, 1, index, 1)

        ' get title on display
        MyBase.InitialiseItemKeyField(myItem, 12, index, 2)

        Return myItem

    End Function

    ''' <summary>
    ''' The count uses the same company and key predicates as LoadData, but it ignores MaxSize.
    ''' </summary>
    Protected Overrides Function PreCountRows() As Integer

        Try

            ' Create our helper object and tell it not to put locks on the database
            Using helper As New MelretixSqlHelper(Me.TheDatabase)

                ' Add the SELECT command, and tell the helper that no locks are needed
                helper.AddStatement()
                helper.NoTableLocks = True

                ' Specify the destination table
                helper.AddTable(MyBase.TableName(MELRETIXNetSystem.TableNames.TBL_LOCN))

                ' add the count aggregate field
                helper.AddField("COUNT(*)")

                ' Add the where() predicates
                helper.AddCompanyPredicate(Me.TheCompany)

                If Me.KeyHasBeenSet Then

                    helper.AddStatementPredicate(Me.TheKey)

                End If

                Return MyBase.QueryDataItemInteger(helper, 0)

            End Using

        Catch ex As Exception

            CUtils.TraceException(ex)
            ' A failed count reports zero rows.
            Return 0

        End Try

    End Function

    ''' <summary>
    ''' Every new location starts with LOCATION set to "NewLocation", so two unsaved new items share
    ''' that name until it is changed.
    ''' </summary>
    Private Shared Sub PSFCL_Locations_OnSetItemDefaults(ByVal sender As Object, ByVal e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults

        ' set defaults for an item taken from the location list
        With e.DataItem

            ' default the location
            .InitValue(PSFCI_Location.FieldIndices.ciLocation, "NewLocation")

        End With

    End Sub

End Class
