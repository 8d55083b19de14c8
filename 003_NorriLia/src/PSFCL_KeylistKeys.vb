' Loads lists of PSFCI_KeylistKey rows from D_KEYLISTKEY. LoadData stores the four key columns of
' each row in a list entry and, when PreCache is set, also passes the descriptive columns into the
' matching item. CreateListItem later builds the item from those stored key columns. The
' SetItemDefaults handler zeroes the value and number of new items.
Imports MELRETIXNetDal

<System.Runtime.InteropServices.ComVisible(False)> Public Class PSFCL_KeylistKeys
    Inherits MELRETIXDataListBase
    'This is a DataItemList for PSFDT_KEYLISTKEY DataItemClass
#Region "Private and protected Declarations"

    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_KeylistKey)
        End Get
    End Property

    ''' <summary>
    ''' Returns at once if the list is already loaded. Otherwise it clears the list and reads rows
    ''' with the same FOLDER and company filter as PSFCI_KeylistKey. The row count is capped only
    ''' when MaxSize is positive, and rows are sorted by KEYLIST and KEYLISTKEY unless ListOrderSql
    ''' is given.
    ''' </summary>
    Protected Overrides Sub LoadData()
        If ListHasBeenLoaded Then Exit Sub
        Try
            SetListSizeToZero()
            Using LoadDataCommand As New MelretixSqlHelper(TheDatabase)
                LoadDataCommand.AddStatement()
                LoadDataCommand.NoTableLocks = True
                If MaxSize > 0 Then LoadDataCommand.SetLimit(MaxSize)
                LoadDataCommand.AddTable("[D_KEYLISTKEY]")
                LoadDataCommand.AddField("[KEYLIST],[KEYLISTKEY],[COMPANY_ID],[ID]")
                LoadDataCommand.AddStatementPredicate(String.Format("[FOLDER]={0} AND ([COMPANY_ID] IS NULL OR [COMPANY_ID]={1})", LoadDataCommand.AddParameter(0), LoadDataCommand.AddParameter(TheCompanyId)))
                If KeyHasBeenSet Then LoadDataCommand.AddStatementPredicate(TheKey)
                If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
                    LoadDataCommand.AddOrder(ListOrderSql)
                Else
                    LoadDataCommand.AddOrder("[KEYLIST],[KEYLISTKEY]")
                End If
                ' These columns are added after the key columns, so they arrive in reader
                ' positions 4 to 7.
                If PreCache Then LoadDataCommand.AddField("[TITLE],[KEYLISTNUMBER],[KEYLISTVALUE],[KEYLISTTEXT]")
                Using TheConnection As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                    Using TheList As IDalDataReader = TheConnection.GetReader(LoadDataCommand)
                        ' The list is marked loaded before any row is read.
                        MarkListAsLoaded()
                        While (TheList.HasRows) AndAlso (TheList.Read)
                            'Create a new DataListItem
                            Dim listItem As DataListItem = AddNewItemToList()
                            ' Slots 0 to 3 hold KEYLIST, KEYLISTKEY, COMPANY_ID and ID, in the
                            ' same order that CreateListItem reads them back.
                            listItem(0) = TheList.GetValue(0)
                            listItem(1) = TheList.GetValue(1)
                            listItem(2) = TheList.GetValue(2)
                            listItem(3) = TheList.GetValue(3)
                            If PreCache Then
                                'Manually add an entry for each field
                                Dim itemAtEnd As IPSFNetDataItem = LastItemInList()
                                itemAtEnd.InitValue(2, TheList.GetValue(4))
                                itemAtEnd.InitValue(3, TheList.GetValue(5))
                                itemAtEnd.InitValue(4, TheList.GetValue(6))
                                itemAtEnd.InitValue(5, TheList.GetValue(7))
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' A failure is traced and the rows read so far are kept.
            CUtils.TraceException(ex)
        End Try
        ' The list is marked loaded even after a failed query.
        MarkListAsLoaded()
    End Sub

    ''' <summary>
    ''' Slot 0 becomes ciKeyList, slot 1 ciKeyListKey, slot 2 ciCompanyId and slot 3 ciId, matching
    ''' the column order in LoadData.
    ''' </summary>
    Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
        'The function creates a new Keylistkey Data Item
        Dim returnValue As IPSFNetDataItem = New PSFCI_KeylistKey()
        InitialiseItemKeyField(returnValue, PSFCI_KeylistKey.FieldIndices.ciKeyList, index, 0)
        InitialiseItemKeyField(returnValue, PSFCI_KeylistKey.FieldIndices.ciKeyListKey, index, 1)
        InitialiseItemKeyField(returnValue, PSFCI_KeylistKey.FieldIndices.ciCompanyId, index, 2)
        InitialiseItemKeyField(returnValue, PSFCI_KeylistKey.FieldIndices.ciId, index, 3)
        Return returnValue
    End Function

    ''' <summary>
    ''' New key items start with KEYLISTVALUE and KEYLISTNUMBER set to 0 rather than empty.
    ''' </summary>
    Private Shared Sub PSFCL_KeylistKeys_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
        'Set defaults for the current keylistkey
        Dim keylist As IPSFNetDataItem = e.DataItem
        keylist.InitValue(PSFCI_KeylistKey.FieldIndices.ciKeylistValue, 0)
        keylist.InitValue(PSFCI_KeylistKey.FieldIndices.ciKeylistNumber, 0)
    End Sub

#End Region

End Class
