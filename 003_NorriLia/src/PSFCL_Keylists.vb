' Loads lists of PSFCI_Keylist rows from M_KEYLIST. Rows are sorted by TITLE unless ListOrderSql
' is given. Each row's three columns are kept in a list entry, and CreateListItem copies them into
' a new PSFCI_Keylist.
Imports MELRETIXNetDal

<System.Runtime.InteropServices.ComVisible(False)> Public Class PSFCL_Keylists
    Inherits MELRETIXDataListBase
    'This is a DataItemList for PSFDT_KEYLIST DataItemClass
#Region "Private and protected Declarations"

    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_Keylist)
        End Get
    End Property

    ''' <summary>
    ''' Returns early once the list is loaded. Otherwise it clears the list and caps the row count
    ''' only when MaxSize is positive. No precached fields are read.
    ''' </summary>
    Protected Overrides Sub LoadData()
        If ListHasBeenLoaded Then Exit Sub
        Try
            SetListSizeToZero()
            Using LoadDataCommand As New MelretixSqlHelper(TheDatabase)
                LoadDataCommand.AddStatement()
                LoadDataCommand.NoTableLocks = True
                If MaxSize > 0 Then LoadDataCommand.SetLimit(MaxSize)
                LoadDataCommand.AddTable("[M_KEYLIST]")
                ' The column order is KEYLIST, HIERARCHICAL, TITLE, which differs from the item's
                ' field order. Slot 1 is HIERARCHICAL and slot 2 is TITLE.
                LoadDataCommand.AddField("[KEYLIST],[HIERARCHICAL],[TITLE]")
                If KeyHasBeenSet Then LoadDataCommand.AddStatementPredicate(TheKey)
                If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
                    LoadDataCommand.AddOrder(ListOrderSql)
                Else
                    LoadDataCommand.AddOrder("[TITLE]")
                End If
                Using TheConnection As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                    Using TheList As IDalDataReader = TheConnection.GetReader(LoadDataCommand)
                        MarkListAsLoaded()
                        While (TheList.HasRows) AndAlso (TheList.Read)
                            'Create a new DataListItem
                            Dim listItem As DataListItem = AddNewItemToList()
                            listItem(0) = TheList.GetValue(0)
                            listItem(1) = TheList.GetValue(1)
                            listItem(2) = TheList.GetValue(2)

                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Errors are traced, and the list still ends up marked as loaded.
            CUtils.TraceException(ex)
        End Try
        MarkListAsLoaded()
    End Sub

    ''' <summary>
    ''' The slots map by column order, not by index number: slot 1 goes to ciHierarchical (field 2)
    ''' and slot 2 goes to ciTitle (field 1).
    ''' </summary>
    Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
        'The function creates a new Keylist Data Item
        Dim returnValue As IPSFNetDataItem = New PSFCI_Keylist()
        InitialiseItemKeyField(returnValue, PSFCI_Keylist.FieldIndices.ciKeyList, index, 0)
        InitialiseItemKeyField(returnValue, PSFCI_Keylist.FieldIndices.ciHierarchical, index, 1)
        InitialiseItemKeyField(returnValue, PSFCI_Keylist.FieldIndices.ciTitle, index, 2)
        Return returnValue
    End Function

#End Region

End Class
