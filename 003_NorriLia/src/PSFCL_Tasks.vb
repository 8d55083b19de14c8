''' <summary>
''' List of tasks read from MELRETIX_TASKS in the PSFSYSTEM database. Only ID is a list column.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class PSFCL_Tasks
    Inherits MELRETIXDataListBase

    Public Sub New()
        MyBase.New()
    End Sub

    Private Shared ReadOnly Property TheItemType As Type
        Get
            Return GetType(PSFCI_Task)
        End Get
    End Property

    '*** Overrides ***
    '******************
    ''' <summary>
    ''' Load the list data.
    ''' </summary>
    Protected Overrides Sub LoadData()
        If ListHasBeenLoaded Then
            Exit Sub
        End If

        Try
            SetListSizeToZero()

            ' Set up the sql statement
            Using SqlStmt As New MelretixSqlHelper("PSFSYSTEM")
                SqlStmt.AddStatement()
                SqlStmt.NoTableLocks = True

                ' Set the max number of rows to be returned
                If MaxSize > 0 Then SqlStmt.SetLimit(MaxSize)

                ' Table name
                SqlStmt.AddTable("[MELRETIX_TASKS]")

                ' Fields
                SqlStmt.AddField("[ID]")
                If KeyHasBeenSet Then SqlStmt.AddStatementPredicate(TheKey)

                ' Set the order
                If Not String.IsNullOrWhiteSpace(value:=ListOrderSql) Then
                    SqlStmt.AddOrder(ListOrderSql)
                Else
                    ' The default order is by ID, passing True to AddOrder.
                    SqlStmt.AddOrder("[ID]", True)
                End If

                ' If we are precaching then retrieve all of the fields
                If PreCache Then
                    ' The precache fields come back as reader columns 1 to 4. Each has the
                    ' same index as its PSFCI_Task field, so the InitValue calls below use
                    ' matching numbers.
                    SqlStmt.AddField("[USERID],[TASKDATE],[TEXT],[HYPERLINK]")
                End If

                ' Retrieve the data
                Using TheNetDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                    Using MyReader As IDalDataReader = TheNetDal.GetReader(SqlStmt)

                        MarkListAsLoaded()

                        '*** [WARNING] Code sensitive to field order ***
                        '***                      ====               ***
                        While MyReader.HasRows AndAlso MyReader.Read()
                            ' Only the ID is stored as list column 0. CreateListItem copies it
                            ' into the item's key.
                            AddNewItemToList()(0) = MyReader.GetValue(0)   ' ID
                            If PreCache Then
                                Dim Item As IPSFNetDataItem = LastItemInList()
                                Item.InitValue(1, MyReader.GetValue(1))
                                Item.InitValue(2, MyReader.GetValue(2))
                                Item.InitValue(3, MyReader.GetValue(3))
                                Item.InitValue(4, MyReader.GetValue(4))
                            End If
                        End While
                    End Using
                End Using
            End Using

        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try
        ' The list is marked as loaded even if the query threw, so it keeps the rows read
        ' before the exception.
        MarkListAsLoaded()
    End Sub

    Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
        Dim newItem As IPSFNetDataItem = New PSFCI_Task()
        InitialiseItemKeyField(newItem, PSFCI_Task.FieldIndices.ciId, index, 0)
        Return newItem
    End Function

End Class
