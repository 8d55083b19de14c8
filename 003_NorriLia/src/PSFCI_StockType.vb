''' <summary>
''' Represents one stock type record from the stock type table, plus its optional comment and the
''' list of stock items that belong to it. Each field is described by an entry in
''' MyFieldDefinitions, which is addressed by the FieldIndices enum. LoadData reads a single row
''' using the key that SetKeyFromData builds. The comment item and the stock item list are created
''' only when first asked for through AssocItem and AssocList, and are cached in m_Comment and
''' m_Items. The event handlers drop those cached objects when the comment id changes or the data is
''' cleared, so the next request rebuilds them from current values.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class PSFCI_StockType
    Inherits MELRETIXDataItemBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Cached comment item, filled on the first comment request through AssocItem. It is released
    ''' when the comment id changes or the data is cleared, and it counts towards IsModified.
    ''' </summary>
    Private m_Comment As IPSFNetDataItem
    ''' <summary>
    ''' Cached stock item list built by __GetItems. It stays Nothing until first requested, or after
    ''' a failed build so that the next request tries again.
    ''' </summary>
    Private m_Items As IPSFNetDataList

    '*** Field Enumerations ***
    '**************************
    ''' <summary>
    ''' Enumerations to identify which field we are accessing for a Stock Type Item
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> Public Enum FieldIndices
        ''' <summary>
        ''' The enum order must match the entry order in MyFieldDefinitions, because each member's
        ''' value is used directly as an array index.
        ''' </summary>
        ciId
        ciStockType
        ciAllocatedQty
        ciAltStockCode
        ciCostPrice
        ciDescription
        ciDiminishing
        ciInStockQty
        ciMaxStock
        ciMinStock
        ciName
        ciNode
        ciOrderMin
        ciParent
        ciPOrderedQty
        ciPrintStatus
        ciReorder
        ciSecondCode
        ciShelfLife
        ciSOrderedQty
        ciStdCostPrice1
        ciStdCostPrice2
        ciTaxType
        ciTitle
        ciUnit
        ciUnitDP
        ciVatCode
        ciCommId
        ciUseDates
        ciUseBatch
        ''' <summary>
        ''' FieldCount comes last and is not a real field, so its value (30) equals the number of
        ''' fields before it.
        ''' </summary>
        FieldCount
    End Enum

    '*** Fields ***
    '**************
    Friend Const MyType As DataTypes = DataTypes.PSFDT_STOCKTYPE

    ''' <summary>
    ''' Holds one definition for every FieldIndices member before FieldCount, in the same order. The
    ''' array bound is FieldCount - 1, so adding a field means adding both an enum member and an
    ''' entry at the matching position.
    ''' </summary>
    Friend Shared MyFieldDefinitions As DataItemFieldDefinition() = New DataItemFieldDefinition(FieldIndices.FieldCount - 1) {
            New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, Nothing, "", "", 0, True, 0, True, True),
            New DataItemFieldDefinition("STOCKTYPE", ItemDataTypes.dtString, Nothing, "", "", 0, True, 25, True, False),
            New DataItemFieldDefinition("ALLOCATEDQTY", ItemDataTypes.dtDecimal, Nothing, "", "", 1, False, 0, False, False),
            New DataItemFieldDefinition("ALTSTOCKCODE", ItemDataTypes.dtString, Nothing, "", "", 2, False, 12, False, False),
            New DataItemFieldDefinition("COSTPRICE", ItemDataTypes.dtDecimal, Nothing, "", "", 1, False, 0, False, False),
            New DataItemFieldDefinition("DESCRIPTION", ItemDataTypes.dtString, Nothing, "", "", 2, False, 254, False, False),
            New DataItemFieldDefinition("DIMINISHING", ItemDataTypes.dtString, Nothing, "", "", 2, False, 1, False, False),
            New DataItemFieldDefinition("INSTOCKQTY", ItemDataTypes.dtDecimal, Nothing, "", "", 2, False, 0, False, False),
            New DataItemFieldDefinition("MAXSTOCK", ItemDataTypes.dtDecimal, Nothing, "", "", 2, False, 0, False, False),
            New DataItemFieldDefinition("MINSTOCK", ItemDataTypes.dtDecimal, Nothing, "", "", 2, False, 0, False, False),
            New DataItemFieldDefinition("NAME", ItemDataTypes.dtString, Nothing, "", "", 1, False, 18, False, False),
            New DataItemFieldDefinition("NODE", ItemDataTypes.dtString, Nothing, "", "", 1, False, 40, False, False),
            New DataItemFieldDefinition("ORDERMIN", ItemDataTypes.dtDecimal, Nothing, "", "", 2, False, 0, False, False),
            New DataItemFieldDefinition("PARENT", ItemDataTypes.dtString, Nothing, "", "", 1, False, 12, False, False),
            New DataItemFieldDefinition("PORDEREDQTY", ItemDataTypes.dtDecimal, Nothing, "", "", 2, False, 0, False, False),
            New DataItemFieldDefinition("PRINTSTATUS", ItemDataTypes.dtString, Nothing, "", "", 2, False, -1, False, False),
            New DataItemFieldDefinition("REORDER", ItemDataTypes.dtDecimal, Nothing, "", "", 2, False, 0, False, False),
            New DataItemFieldDefinition("SECONDCODE", ItemDataTypes.dtString, Nothing, "", "", 2, False, 12, False, False),
            New DataItemFieldDefinition("SHELFLIFE", ItemDataTypes.dtDecimal, Nothing, "", "", 2, False, 0, False, False),
            New DataItemFieldDefinition("SORDEREDQTY", ItemDataTypes.dtDecimal, Nothing, "", "", 2, False, 0, False, False),
            New DataItemFieldDefinition("STDCOSTPRICE1", ItemDataTypes.dtDecimal, Nothing, "", "", 2, False, 0, False, False),
            New DataItemFieldDefinition("STDCOSTPRICE2", ItemDataTypes.dtDecimal, Nothing, "", "", 2, False, 0, False, False),
            New DataItemFieldDefinition("TAXTYPE", ItemDataTypes.dtString, Nothing, "", "", 1, False, -12, False, False),
            New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, Nothing, "", "", 1, False, 40, True, False),
            New DataItemFieldDefinition("UNIT", ItemDataTypes.dtString, Nothing, "", "", 1, False, 20, False, False),
            New DataItemFieldDefinition("UNITDP", ItemDataTypes.dtInteger, Nothing, "", "", 1, False, 0, False, False),
            New DataItemFieldDefinition("VATCODE", ItemDataTypes.dtString, Nothing, "", "", 1, False, 3, False, False),
            New DataItemFieldDefinition("COMMID", ItemDataTypes.dtInteger, Nothing, "", "", 2, True, 0, True, True),
            New DataItemFieldDefinition("USEDATES", ItemDataTypes.dtBoolean, Nothing, "", "", 2, False, 0, False, False),
            New DataItemFieldDefinition("USEBATCH", ItemDataTypes.dtBoolean, Nothing, "", "", 2, False, 0, False, False)
            }

    '*** Properties ***
    '******************
    Private Shared ReadOnly Property FieldDefinitions As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    Public Shared ReadOnly Property FieldCount As Integer
        Get
            ' Converts the sentinel enum member to Integer, giving 30 for the current enum.
            Return FieldIndices.FieldCount
        End Get
    End Property

    '*** Methods ***
    '***************

    ''' <summary>
    ''' Work out the index to the field name given.
    ''' </summary>
    ''' <param name="fieldIndex"></param>
    ''' <returns>The field name</returns>
    Public Shared Function GetFieldName(fieldIndex As Integer) As String
        ' An out-of-range index returns the marker text "??" instead of throwing. For example,
        ' index 30 equals FieldCount and so gets "??".
        If CInt(fieldIndex) < 0 OrElse CInt(fieldIndex) >= FieldCount Then
            Return "??"
        End If
        Return MyFieldDefinitions(fieldIndex).Field
    End Function

    ''' <summary>
    ''' Work out the index to the field name given.
    ''' </summary>
    ''' <param name="fieldName"></param>
    ''' <returns>The field index or -1 if there is no field with that name</returns>
    Public Shared Function GetFieldIndex(fieldName As String) As Integer
        For I = 0 To FieldCount - 1
            ' Matching is ordinal and ignores case, so "stocktype" and "StockType" both return 1.
            ' On a duplicate name the first match wins.
            If String.Compare(MyFieldDefinitions(I).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return I
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Is this a read only field.
    ''' </summary>
    ''' <param name="fieldIndex"></param>
    ''' <returns>True if the file is read only</returns>
    Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
        ' Out-of-range indices are reported as read-only, so a caller cannot write to a field that
        ' does not exist.
        If CInt(fieldIndex) < 0 OrElse CInt(fieldIndex) >= FieldCount Then
            Return True
        End If
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function

    ''' <summary>
    ''' Get the field data type.
    ''' </summary>
    ''' <param name="fieldIndex"></param>
    ''' <returns>The data type</returns>
    Public Shared Function GetFieldType(fieldIndex As Integer) As ItemDataTypes
        ' Out-of-range indices fall back to the string type rather than raising an error.
        If CInt(fieldIndex) < 0 OrElse CInt(fieldIndex) >= FieldCount Then
            Return ItemDataTypes.dtString
        End If
        Return MyFieldDefinitions(fieldIndex).Type
    End Function

    Public Shared ReadOnly Property ItemDataType As DataTypes
        Get
            Return MyType
        End Get
    End Property

    Protected Overrides Sub LoadData(index As Integer)
        ' A new or unavailable item has no stored row, so no database read is made.
        If TheCurrentState = DataStates.PSFDS_NEW OrElse TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then
            '*** Nothing to load ***
            '***********************
            Exit Sub
        End If

        ' Without a key there is no row to look up, so the item is treated as new rather than as
        ' an error.
        If Not KeyHasBeenSet Then
            ' Nothing to load on
            TheCurrentState = DataStates.PSFDS_NEW
            Exit Sub
        End If

        Try
            ' The field's Query value is passed to the base OnLoadData to choose what is loaded. A
            ' value of zero or less means the field has no query of its own.
            Dim Query As Integer = MyFieldDefinitions(index).Query
            ' Such a field still triggers one default load (query 1), unless the state has already
            ' been tested. That avoids rereading a record that is already known.
            If Query <= 0 Then
                ' No fields to query on - check to see if we need to load the record
                If TheStateHasBeenTested Then
                    Exit Sub
                End If
                ' Load by default
                Query = 1
            End If

            ' Builds a single-row select on the stock type table, limited by the current key, and
            ' lets the base class run it and fill the values.
            Using SqlStmt As New MelretixSqlHelper(MyBase.TheDatabase)
                ' Set the key
                SqlStmt.AddStatement()
                SqlStmt.NoTableLocks = True
                SqlStmt.AddTable(MyBase.TableName(TableNames.TBL_STKTYPE))
                SqlStmt.SetLimit(1)
                SqlStmt.AddStatementPredicate(MyBase.TheKey)
                MyBase.OnLoadData(Query, SqlStmt)
            End Using

        Catch Ex As Exception
            ' Any failure is traced and leaves the item in the error state, so callers can see the
            ' load did not complete.
            CUtils.TraceException(Ex)
            TheCurrentState = DataStates.PSFDS_ERROR
        End Try
    End Sub


    Protected Overrides Sub SetKeyFromData()
        ' The numeric ID is preferred as the key. For example, an ID of 7 gives "[ID]=7". Only
        ' when no ID is set is the quoted stock type code used, and with neither value the key is
        ' cleared.
        If FieldHasValue(FieldIndices.ciId) Then
            MyBase.TheKey = "[ID]=" & MyBase.FieldValueAsString(FieldIndices.ciId)
        ElseIf FieldHasValue(FieldIndices.ciStockType) Then
            MyBase.TheKey = "[STOCKTYPE]=" & CUtils.QuoteForSQL(MyBase.FieldValueAsString(FieldIndices.ciStockType))
        Else
            MyBase.TheKey = String.Empty
        End If
    End Sub

    Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
        MyBase.OnCopyData(sourceDataItem:=sourceDataItem)
        ' After the base copy, the comment id is reset to 0 so the copy does not point at the
        ' source record's comment.
        ValueArray(FieldIndices.ciCommId) = 0
    End Sub

    Private Sub PSFCI_StockType_OnMarkDeleted(Sender As Object, e As EventArgs) Handles Me.MarkedAsDeleted
        ' Deletion reaches the comment only if it has already been loaded. An unloaded comment is
        ' not fetched just to mark it deleted.
        If m_Comment IsNot Nothing Then
            m_Comment.MarkDeleted()
        End If
    End Sub

    Private Sub PSFCI_StockType_OnClearData(Sender As Object, e As EventArgs) Handles Me.DataCleared
        ' Stops watching the cached comment for changes before releasing it, then frees both
        ' cached children so they are rebuilt on demand.
        MyBase.MonitorChildPropertyChanged(m_Comment, False)
        FreeObject(m_Comment)
        FreeObject(m_Items)
    End Sub

    Protected Overrides ReadOnly Property IsModified As Boolean
        Get
            ' The record also counts as modified when only its loaded comment has changed, so
            ' saving logic takes in comment edits.
            If MyBase.IsModified Then
                Return True
            End If
            If m_Comment IsNot Nothing AndAlso m_Comment.Modified Then
                Return True
            End If
            Return False
        End Get
    End Property


    '*** Data Item read-only properties ***
    '**************************************

    '*** Other Data Items (if any) ***
    '*********************************
    Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem
        Select Case typeOfData
            Case DataTypes.PSFDT_COMMENT
                ' The comment is found through the ciCommId field and cached in m_Comment. Other
                ' associated types are left to the base class.
                Return MyBase.GetCommentDataItem(m_Comment, FieldIndices.ciCommId, True)
            Case Else
                Return MyBase.AssocItem(typeOfData:=typeOfData)
        End Select
    End Function

    Protected Overrides Function AssocList(typeOfData As DataTypes) As IPSFNetDataList
        Select Case typeOfData
            Case DataTypes.PSFDT_STOCKITEM
                ' Stock item lists for this type come from the cached list built by __GetItems.
                Return __GetItems()
            Case Else
                Return MyBase.AssocList(typeOfData:=typeOfData)
        End Select
    End Function

    Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles Me.ValueSet
        Select Case e.FieldIndex
            ' A new comment id makes the cached comment stale. It is unhooked and freed so the
            ' next AssocItem call fetches the comment for the new id.
            Case FieldIndices.ciCommId
                MonitorChildPropertyChanged(m_Comment, False)
                FreeObject(m_Comment)
        End Select
    End Sub

    Private Function __GetItems() As IPSFNetDataList
        If m_Items IsNot Nothing Then Return m_Items
        Try
            ' Precaching is turned on so the stock items are read with all their fields in one
            ' query.
            m_Items = MyBase.NewDataList(DataTypes.PSFDT_STOCKITEM)
            m_Items.PreCache = True
            If Not MyBase.IsDataExisting Then
                ' A record not yet in the database can have no stock items, so an always-false
                ' predicate yields an empty list without a real filter.
                m_Items.Key = "1=0"
            Else
                ' Field 1 is ciStockType. It is loaded first because the list key is built from
                ' it.
                If Not MyBase.FieldHasValue(1) Then
                    LoadData(1)
                End If
                m_Items.Key = "[STOCKTYPE]=" & CUtils.QuoteForSQL(MyBase.FieldValueAsString(FieldIndices.ciStockType))
            End If
        Catch ex As Exception
            CUtils.TraceException(ex)
            ' On failure the cache is cleared and Nothing is returned, so the next call tries to
            ' build the list again.
            m_Items = Nothing
        End Try
        Return m_Items
    End Function

End Class
