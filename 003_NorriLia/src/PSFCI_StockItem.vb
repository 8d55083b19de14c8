' Represents one stock item record from the stock item table, identified by stock type and stock
' item code. LoadData builds a single-row query filtered by TheKey, which SetKeyFromData derives
' from those two fields, and passes it to OnLoadData with the query number taken from the
' requested field's definition. Related objects (account, stock type, comment and the list of
' nominal splits) are created on first request through AssocItem and AssocList and cached in
' private fields. The ValueSet handler drops a cached object whenever a field it was built from
' changes, so the next request rebuilds it from current values. Clearing data frees all of them,
' and marking the item deleted passes the deletion on to the comment and splits that already
' exist.
Option Explicit On
Imports System.Runtime.InteropServices
Imports MELRETIXLicenceClient.LicenceKeyData

<ComVisibleAttribute(False)> Public Class PSFCI_StockItem
    Inherits MELRETIXDataItemBase

    'Sub objects
    Private m_Account As IPSFNetDataItem
    ''' <summary>
    ''' These fields, with m_Account above, stay Nothing until first requested and are reset by the
    ''' ValueSet and DataCleared handlers, so other code should reach them through AssocItem or
    ''' AssocList rather than reading the fields directly.
    ''' </summary>
    Private m_StockType As IPSFNetDataItem
    Private m_Comment As IPSFNetDataItem
    Private m_NomSplits As IPSFNetDataList

    'Field structure information required by list collections
    Friend Const MyType As DataTypes = DataTypes.PSFDT_STOCKITEM
    ''' <summary>
    ''' One entry per FieldIndices value, in the same order. GetFieldName, IsFieldReadOnly,
    ''' GetFieldType and LoadData all index this array by enum value, so adding, removing or
    ''' reordering an entry needs the same change in FieldIndices.
    ''' </summary>
    Friend Shared MyFieldDefinitions As DataItemFieldDefinition() = {
        New DataItemFieldDefinition("STOCKITEM", ItemDataTypes.dtString, Nothing, "", "", 0, True, 25, True, False),
        New DataItemFieldDefinition("STOCKTYPE", ItemDataTypes.dtString, Nothing, "", "", 0, True, 25, True, False),
        New DataItemFieldDefinition("ACCOUNT", ItemDataTypes.dtString, Nothing, Nothing, "", 1, False, -12, False, False),
        New DataItemFieldDefinition("COMMCODE", ItemDataTypes.dtString, Nothing, "", Nothing, 2, False, 30, False, False),
        New DataItemFieldDefinition("ITEMSPERBATCH", ItemDataTypes.dtDecimal, Nothing, Nothing, "", 1, False, 0, False, False),
        New DataItemFieldDefinition("LEADTIME", ItemDataTypes.dtDecimal, Nothing, Nothing, "", 1, False, 0, False, False),
        New DataItemFieldDefinition("LEDGER", ItemDataTypes.dtString, Nothing, Nothing, "", 1, False, -12, False, False),
        New DataItemFieldDefinition("NETMASS", ItemDataTypes.dtDecimal, Nothing, "", Nothing, 1, False, 0, False, False),
        New DataItemFieldDefinition("NOTES", ItemDataTypes.dtString, Nothing, Nothing, "", 2, False, 60, False, False),
        New DataItemFieldDefinition("ORDERECO", ItemDataTypes.dtDecimal, Nothing, Nothing, "", 1, False, 0, False, False),
        New DataItemFieldDefinition("ORDERMIN", ItemDataTypes.dtDecimal, Nothing, Nothing, "", 1, False, 0, False, False),
        New DataItemFieldDefinition("PREFSUPPLIER", ItemDataTypes.dtInteger, Nothing, Nothing, "", 2, False, 0, False, False),
        New DataItemFieldDefinition("PRICE", ItemDataTypes.dtDecimal, Nothing, "", "", 1, False, 0, False, False),
        New DataItemFieldDefinition("PROCESSTIME", ItemDataTypes.dtDecimal, Nothing, "", Nothing, 1, False, 0, False, False),
        New DataItemFieldDefinition("PRODUCTREF", ItemDataTypes.dtString, Nothing, "", "", 1, False, 40, False, False),
        New DataItemFieldDefinition("PRODUCTTITLE", ItemDataTypes.dtString, Nothing, Nothing, "", 1, False, 40, False, False),
        New DataItemFieldDefinition("QUANTITY", ItemDataTypes.dtDecimal, Nothing, "", "", 1, False, 0, False, False),
        New DataItemFieldDefinition("SUPPUNITS", ItemDataTypes.dtDecimal, Nothing, "", Nothing, 1, False, 0, False, False),
        New DataItemFieldDefinition("TAXTYPE", ItemDataTypes.dtString, Nothing, "", "", 1, False, -12, False, False),
        New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, Nothing, "", "", 1, False, 40, True, False),
        New DataItemFieldDefinition("UNIT", ItemDataTypes.dtString, Nothing, "", "", 1, False, 20, False, False),
        New DataItemFieldDefinition("UNITDP", ItemDataTypes.dtInteger, Nothing, "", "", 1, False, 0, False, False),
        New DataItemFieldDefinition("VOLUME", ItemDataTypes.dtDecimal, Nothing, "", Nothing, 1, False, 0, False, False),
        New DataItemFieldDefinition("COMMID", ItemDataTypes.dtInteger, Nothing, "", "", 2, True, 0, False, True)}

    ''' <summary>
    ''' Skips loading for new or unavailable items. With no key the item is treated as new, and with
    ''' no database it is treated as unavailable; neither case touches the database. Any exception
    ''' is traced and leaves the item in the error state instead of propagating.
    ''' </summary>
    Protected Overrides Sub LoadData(ByVal index As Integer)
        If TheCurrentState <> DataStates.PSFDS_NEW AndAlso TheCurrentState <> DataStates.PSFDS_UNAVAILABLE Then

            'Check we have a valid key
            If Not KeyHasBeenSet Then
                TheCurrentState = DataStates.PSFDS_NEW
                Exit Sub
            End If

            'Can't do anything if we are not attached to the database
            'This can happen in single user mode where some data
            'items are created before the database is available
            If TheAppMode = 0 Then
                TheCurrentState = DataStates.PSFDS_UNAVAILABLE
                Exit Sub
            End If

            'Retrieve the record
            Try
                Dim thequery As Integer = MyFieldDefinitions(index).Query
                ' A field whose definition gives no positive query number needs no load of its
                ' own. Once the state has been tested there is nothing to fetch; before that,
                ' query 1 runs so the record's existence is settled.
                If thequery <= 0 Then
                    If TheStateHasBeenTested Then Exit Sub
                    thequery = 1
                End If
                'Establish db connection
                Using sh As New MelretixSqlHelper(TheDatabase)
                    ' The statement is limited to one row and filtered by TheKey, and OnLoadData
                    ' then runs it for the chosen query.
                    sh.AddStatement()
                    sh.NoTableLocks = True
                    sh.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_STKITEM))
                    sh.SetLimit(1)
                    sh.AddStatementPredicate(TheKey)
                    OnLoadData(thequery, sh)
                End Using
            Catch ex As Exception
                CUtils.TraceException(ex)
                TheCurrentState = DataStates.PSFDS_ERROR
            End Try
        End If
    End Sub

    Protected Overrides Sub SetKeyFromData()
        ' A key is built only when a stock type is present. Both values go through
        ' CUtils.QuoteForSQL because the key is inserted into SQL as a predicate; otherwise the
        ' key is cleared.
        If FieldHasValue(FieldIndices.ciStockType) Then
            TheKey = String.Format("[STOCKTYPE]={0} AND [STOCKITEM]={1}",
                    CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciStockType)),
                    CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciStockItem)))
        Else
            TheKey = String.Empty
        End If
    End Sub

    Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
        MyBase.OnCopyData(sourceDataItem) 'first do the base copy
        ' Zeroes the comment id on the copy so that it does not point at the source item's
        ' comment, which AssocItem would otherwise open through this field.
        ValueArray(FieldIndices.ciCommId) = 0
    End Sub

    ''' <summary>
    ''' Deletion reaches only children that were already created; a comment or split list that was
    ''' never requested is not loaded here just to be deleted.
    ''' </summary>
    Private Sub PSFCI_StockItem_OnMarkDeleted(Sender As Object, e As System.EventArgs) Handles MyBase.MarkedAsDeleted
        'Mark the comment object as deleted
        If m_Comment IsNot Nothing Then
            m_Comment.MarkDeleted()
        End If

        'Mark the nominal split objects as deleted
        If m_NomSplits IsNot Nothing Then
            m_NomSplits.MarkAllDeleted()
        End If
    End Sub

    Private Sub PSFCI_StockItem_OnClearData(Sender As Object, e As System.EventArgs) Handles MyBase.DataCleared

        'Remove sub object references
        MonitorChildPropertyChanged(m_Comment, False)

        ' Monitoring of the comment is stopped above while m_Comment still refers to it. Each
        ' object is then released so that the next AssocItem or AssocList call rebuilds it from
        ' current field values.
        FreeObject(m_Account)
        FreeObject(m_StockType)
        FreeObject(m_Comment)
        FreeObject(m_NomSplits)
    End Sub

    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get
            ' The comment counts toward this item's modified state because it can be edited
            ' through the item; a comment that was never created is skipped.
            If MyBase.IsModified Then Return True
            'Check modified state of sub-objects that can be updated using this object
            If m_Comment IsNot Nothing Then If m_Comment.Modified Then Return True
            Return False
        End Get
    End Property

    Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem
        'Child object access
        'Create the required object type
        Select Case typeOfData
            Case DataTypes.PSFDT_ACCOUNT
                'While account is the stock account we also want the ledger and account references
                Return GetAccountDataItem(m_Account, FieldIndices.ciAccount, FieldIndices.ciLedger, Integer.MinValue, Integer.MinValue, Integer.MinValue)
            Case DataTypes.PSFDT_STOCKTYPE
                Return __GetStockType()
            Case DataTypes.PSFDT_COMMENT
                Return GetCommentDataItem(m_Comment, FieldIndices.ciCommId, True)
            Case Else
                Return MyBase.AssocItem(typeOfData)
        End Select
    End Function

    Protected Overrides Function AssocList(typeOfData As DataTypes) As IPSFNetDataList
        Select Case typeOfData
            Case DataTypes.PSFDT_STOCKNOMSPLIT
                Return __GetNomSplits()
            Case Else
                Return MyBase.AssocList(typeOfData)
        End Select
    End Function

    ''' <summary>
    ''' Drops each cached object whose lookup depends on the field just set. A change to stock item
    ''' or stock type also drops the split list, because its key embeds both. A change to the
    ''' comment id stops monitoring the old comment before freeing it.
    ''' </summary>
    Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles MyBase.ValueSet
        'Field index has already been validated
        Dim fi As FieldIndices = e.FieldIndex
        'clear the account item if ledger or account is being set
        'because its key will be invalid
        Select Case fi
            Case FieldIndices.ciAccount, FieldIndices.ciLedger
                FreeObject(m_Account)
            Case FieldIndices.ciCommId
                MonitorChildPropertyChanged(m_Comment, False)
                FreeObject(m_Comment)
            Case FieldIndices.ciStockItem
                'the list keys are now invalid
                FreeObject(m_NomSplits)
            Case FieldIndices.ciStockType
                FreeObject(m_StockType)
                'the list keys are now invalid
                FreeObject(m_NomSplits)
            Case FieldIndices.ciCommCode, FieldIndices.ciItemsPerBatch, FieldIndices.ciLeadTime

            Case Else
                Exit Sub
        End Select
    End Sub

    'Provide the code to create the object
    Private Function __GetStockType() As IPSFNetDataItem
        ' If nothing is cached, builds the stock type object from the STOCKTYPE value and marks it
        ' OK without a database read. A blank stock type or an exception leaves m_StockType as
        ' Nothing, so the method returns Nothing and the next call tries again.
        If m_StockType IsNot Nothing Then Return m_StockType
        Try
            Dim ccs As String = FieldValueAsString(FieldIndices.ciStockType)
            If Not String.IsNullOrWhiteSpace(ccs) Then
                m_StockType = NewDataItem(GetType(PSFCI_StockType))
                m_StockType.InitValue(1, ccs)
                m_StockType.State = DataStates.PSFDS_OK
                Return m_StockType
            End If
        Catch ex As Exception
            CUtils.TraceException(ex)
            m_StockType = Nothing
        End Try
        Return m_StockType
    End Function

    Private Function __GetNomSplits() As IPSFNetDataList
        ' Builds the split list once, with pre-caching on. For an item not yet in the database,
        ' the key 1=0 matches no rows and gives an empty list. Otherwise the key is the same stock
        ' type and stock item predicate as SetKeyFromData, and the stock item field is loaded
        ' first if it is empty. On failure the error is traced and the list is left as Nothing.
        If m_NomSplits IsNot Nothing Then Return m_NomSplits
        Try
            m_NomSplits = NewDataList(GetType(PSFCL_StockNomSplits))
            m_NomSplits.PreCache = True
            If Not IsDataExisting Then
                m_NomSplits.Key = "1=0"
            Else
                If Not FieldHasValue(FieldIndices.ciStockItem) Then LoadData(FieldIndices.ciStockItem)
                m_NomSplits.Key = String.Format("[STOCKTYPE]={0} AND [STOCKITEM]={1}", CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciStockType)), CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciStockItem)))
            End If
        Catch ex As Exception
            CUtils.TraceException(ex)
            m_NomSplits = Nothing
        End Try
        Return m_NomSplits
    End Function

    'Public interface
    <ComVisibleAttribute(False)> Public Enum FieldIndices
        ''' <summary>
        ''' Must match MyFieldDefinitions entry for entry. FieldCount is not a field; it equals the
        ''' number of fields (24) and serves as the exclusive upper bound in the shared lookups.
        ''' </summary>
        ciStockItem
        ciStockType
        ciAccount
        ciCommCode
        ciItemsPerBatch
        ciLeadTime
        ciLedger
        ciNetMass
        ciNotes
        ciOrderEco
        ciOrderMin
        ciPrefSupplier
        ciPrice
        ciProcessTime
        ciProductRef
        ciProductTitle
        ciQuantity
        ciSuppUnits
        ciTaxType
        ciTitle
        ciUnit
        ciUnitDP
        ciVolume
        ciCommId
        FieldCount
    End Enum

    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property
    Private Shared ReadOnly Property FieldDefinitions As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property
    Public Shared Function GetFieldName(fieldIndex As Integer) As String
        ' An out-of-range index gives placeholders rather than an exception: "??" for the name
        ' here, True for read-only and dtString for the type below.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return "??"
        Return MyFieldDefinitions(fieldIndex).Field
    End Function
    Public Shared Function GetFieldIndex(fieldName As String) As Integer
        For i As Integer = 0 To FieldCount - 1
            ' Matching is ordinal and case-insensitive, so "title" returns 19 (ciTitle); the
            ' method returns -1 when no field matches.
            If String.Compare(MyFieldDefinitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then Return i
        Next
        Return -1
    End Function
    Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
        Return If(fieldIndex < 0 OrElse fieldIndex >= FieldCount, True, MyFieldDefinitions(fieldIndex).Readonly)
    End Function
    Public Shared Function GetFieldType(fieldIndex As Integer) As ItemDataTypes
        Return If(fieldIndex < 0 OrElse fieldIndex >= FieldCount, ItemDataTypes.dtString, MyFieldDefinitions(fieldIndex).Type)
    End Function

    Public Shared ReadOnly Property ItemDataType As DataTypes
        Get
            Return DataTypes.PSFDT_STOCKITEM
        End Get
    End Property
End Class
