' Lists budgets from M_BUDGET, filtered by the session's group access level unless all rows are
' requested. ID and code are read as key data, and when PreCache is set the title, access and
' transactional flag are read too. CreateListItem maps the two stored key values onto
' PSFCI_Budget's ID and code fields.
Imports NorriLiaPrivate

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCL_Budgets
    Inherits MELRETIXDataListBase

#Region "Declarations"


    Private Shared ReadOnly Property TheItemType() As System.Type
        Get
            Return GetType(PSFCI_Budget)
        End Get
    End Property

#End Region

#Region "Object initialisation"
    Public Sub New()
        MyBase.New()
    End Sub


#End Region


#Region "Data Handling Functions"
    Protected Overrides Sub LoadData()

        If ListHasBeenLoaded Then Exit Sub

        Try

            SetListSizeToZero()

            Using SqlBuilder As New MelretixSqlHelper(TheDatabase)
                SqlBuilder.AddStatement()

                SqlBuilder.NoTableLocks = True
                If MaxSize > 0 Then SqlBuilder.SetLimit(MaxSize)

                SqlBuilder.AddTable("[M_BUDGET]")
                ' ID and code take cursor positions 0 and 1, which are the key-data slots read
                ' back in CreateListItem.
                SqlBuilder.AddField("[ID],[BUDGETCODE]")

                ' Unless the filter is ShowAll, rows are restricted by the session's group access
                ' level.
                If SecurityFilter <> SecurityAccessFilter.ShowAll Then SqlBuilder.AddAccessPredicate(TheSession.GroupAccessLevel, "[M_BUDGET]")
                If KeyHasBeenSet Then SqlBuilder.AddStatementPredicate(TheKey)

                If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
                    SqlBuilder.AddOrder(ListOrderSql)
                Else
                    SqlBuilder.AddOrder("[BUDGETCODE]")
                End If


                If PreCache Then
                    ' These are added after ID and code, so they land at the positions 2, 3 and 4
                    ' read below.
                    SqlBuilder.AddField("[TITLE],[ACCESS],[TRANSACTIONAL]")
                End If

                Using TheMELRETIXDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                    Using TheCursor = TheMELRETIXDal.GetReader(SqlBuilder)

                        ' The list is marked loaded before reading and again after the Try, so a
                        ' failed query keeps the rows read so far and is not rerun.
                        MarkListAsLoaded()

                        Do While TheCursor.HasRows AndAlso TheCursor.Read()
                            With AddNewItemToList()
                                .KeyData(0) = TheCursor.GetValue(0)
                                .KeyData(1) = TheCursor.GetValue(1)

                                If PreCache Then
                                    With LastItemInList()
                                        .InitValue(PSFCI_Budget.FieldIndices.ciTitle, TheCursor.GetValue(2))
                                        .InitValue(PSFCI_Budget.FieldIndices.ciAccess, TheCursor.GetValue(3))
                                        .InitValue(PSFCI_Budget.FieldIndices.ciTransactional, TheCursor.GetValue(4))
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

        MarkListAsLoaded()

    End Sub

    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        Dim newItem As IPSFNetDataItem

        newItem = New PSFCI_Budget
        ' Key slot 0 holds the ID and slot 1 the code, so the slots differ from the field indices
        ' (ciId is 4, ciCode is 0).
        InitialiseItemKeyField(newItem, PSFCI_Budget.FieldIndices.ciId, index, 0)
        InitialiseItemKeyField(newItem, PSFCI_Budget.FieldIndices.ciCode, index, 1)

        Return newItem

    End Function

#End Region

End Class
