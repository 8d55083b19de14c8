' Represents one document detail line as a data item over the details table or its hold table,
' with a 54-entry field table that FieldIndices indexes. LoadData reads one row at a time by the
' ID key that SetKeyFromData builds. It picks a query group from the field being asked for, and
' group 100 adds joins that find the line's source line. Related records such as nominal, ledger,
' accounts, periods, document and comment are looked up on demand through AssocItem and cached in
' member fields; the ValueSet handler frees those caches when a field they depend on changes.
' Child lists of nominal splits, commitments, linked lines and user field values are built lazily
' with SQL keys, and the application mode decides which of them exist. Copying, deleting, clearing
' and XML output follow the same mode gates.
Option Explicit On
Imports System.Runtime.InteropServices

<ComVisible(False)> _
Public Class PSFCI_DocumentDetail
    Inherits MELRETIXDataItemBase

#Region "Members"

    ''' <summary>
    ''' Cached nominal item, built from ciNominal by GetNominalDataItem in AssocItem; Nothing until
    ''' first asked for, and freed whenever ciNominal changes or the data is cleared.
    ''' </summary>
    Private m_Nominal As IPSFNetDataItem
    ''' <summary>
    ''' Cached ledger item, built from ciLedger together with ciNominal, so it is freed when either
    ''' field changes.
    ''' </summary>
    Private m_Ledger As IPSFNetDataItem
    ''' <summary>
    ''' Cached account item, built from ciAccount, ciLedger and ciNominal; a change to any of the
    ''' three frees it.
    ''' </summary>
    Private m_Account As IPSFNetDataItem
    ''' <summary>
    ''' Cached second account item, built from ciXAccount and ciXLedger for the PSFDT_ACCOUNT2
    ''' lookup.
    ''' </summary>
    Private m_XAccount As IPSFNetDataItem
    ''' <summary>
    ''' Cached period item built from ciYearCode and ciPeriod.
    ''' </summary>
    Private m_Period As IPSFNetDataItem                 '24/11/2008
    ''' <summary>
    ''' Cached high period item built from ciHighYear and ciHighPeriod, served for PSFDT_PERIOD2.
    ''' </summary>
    Private m_HPeriod As IPSFNetDataItem                ' 24/11/2008
    ''' <summary>
    ''' Cached comment item keyed by ciCommId; it takes part in IsModified, in deletion and in child
    ''' property monitoring.
    ''' </summary>
    Private m_Comment As IPSFNetDataItem                ' 8/4/2010
    ''' <summary>
    ''' Lazily built nominal split list from __GetSplits; it stays Nothing in memory until a caller
    ''' asks for splits.
    ''' </summary>
    Private m_NomSplits As IPSFNetDataList
    ''' <summary>
    ''' Lazily built commitment list from __GetCommitments; unlike the other children it is not
    ''' checked by IsModified.
    ''' </summary>
    Private m_Commitments As IPSFNetDataList
    ''' <summary>
    ''' Lazily built user field value list from __GetUserFieldValues, monitored for child property
    ''' changes once created.
    ''' </summary>
    Private m_UserfieldValues As IPSFNetDataList '22/02/10 - TFS9697


#End Region

''' <summary>
''' The ordinal of each member is the position of its definition in MyFieldDefinitions, so ciId is
''' 0, ciRefNo is 4 and ciPeriod is 53; a new field has to be added in both places at the same
''' position, before FieldCount.
''' </summary>
<ComVisible(False)> _
Public Enum FieldIndices As Integer
    'warning - these *must* be ordinally correct - they index an array
    ciId
    ciDocId
    ciDocType
    ciDocNum
    ciRefNo
    ciNominal
    ciLedger
    ciAccount
    ciAmount
    ciDescription
    ciDueDate
    ciItemsPerBatch
    ciPricePerBatch
    ciQuantity
    ciStatus
    ciStockItem
    ciStockType
    ciTax
    ciTotalAmount
    ciTotalCost
    ciUnit
    ciValue_Acc
    ciValue_Doc
    ciValue_Home
    ciValue_Nom
    ciValue_User
    ciOpStatus
    ciActionedQty
    ciAllocatedQty
    ciAllocation
    ciBudgetCode
    ciDiscountAmount
    ciDiscountRate
    ciHighDate
    ciHighPeriod
    ciHighYear
    ciInputDate
    ciInputTime
    ciPayList
    ciShowPrices
    ciUF1
    ciUF2
    ciUF3
    ciUpCount
    ciUserId
    ciVatRate
    ciXAccount
    ciXLedger
    ciAuthUser
    ciCommId
    ciSrcDetailId
    ciTransactionType
    ciYearCode
    ciPeriod
    ''' <summary>
    ''' Its ordinal is one past ciPeriod, which makes it 54, the number of definitions in
    ''' MyFieldDefinitions.
    ''' </summary>
    FieldCount        'not really a field but gives us a count for free
End Enum

#Region "Type definitons - constants and statics"

    ''' <summary>
    ''' Data type tag for this item; ItemDataType returns the same value.
    ''' </summary>
    Friend Const MyType As DataTypes = DataTypes.PSFDT_DOCDETAIL

    ''' <summary>
    ''' One definition per field, in FieldIndices order, so FieldIndices.ciX can index this array
    ''' directly. The sixth argument is the value LoadData reads as Query: 1, 2 or 3 for ordinary
    ''' groups, 0 for ID, and 100 for SRCDETAIL_ID. SRCDETAIL_ID's column expressions name the XDT
    ''' alias, which exists only when LoadData adds the query 100 joins.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = { _
            New DataItemFieldDefinition("ID", _
                                        ItemDataTypes.dtInteger, "DT.ID", "DT.ID", "DT.ID", 0, True, 0, True, True), _
            New DataItemFieldDefinition("DOC_ID", _
                                        ItemDataTypes.dtInteger, "", "", "", 1, True, 0, True, True), _
            New DataItemFieldDefinition("DOCTYPE", _
                                        ItemDataTypes.dtString, "DT.DOCTYPE", "DT.DOCTYPE", "DT.DOCTYPE", 1, True, -4, True, True), _
            New DataItemFieldDefinition("DOCNUM", _
                                        ItemDataTypes.dtInteger, "DT.DOCNUM", "DT.DOCNUM", "DT.DOCNUM", 1, True, 0, True, True), _
            New DataItemFieldDefinition("REFNO", _
                                        ItemDataTypes.dtInteger, "DT.REFNO", "DT.REFNO", "DT.REFNO", 1, True, 0, True, True), _
            New DataItemFieldDefinition("NOMINAL", _
                            ItemDataTypes.dtString, "", "", "PNOMINAL", 1, False, -12, False, False), _
            New DataItemFieldDefinition("LEDGER", _
                                        ItemDataTypes.dtString, "", Nothing, Nothing, 1, True, -12, False, True), _
            New DataItemFieldDefinition("ACCOUNT", _
                                        ItemDataTypes.dtString, "", "", "PACCOUNT", 1, False, -12, False, False), _
            New DataItemFieldDefinition("AMOUNT", _
                                        ItemDataTypes.dtDecimal, Nothing, "", Nothing, 1, False, 0, False, False), _
            New DataItemFieldDefinition("DESCRIPTION", _
                                        ItemDataTypes.dtString, "", "", "", 1, False, 30, False, False), _
            New DataItemFieldDefinition("DUEDATE", _
                            ItemDataTypes.dtDate, "", "", "", 1, False, 0, False, False), _
            New DataItemFieldDefinition("ITEMSPERBATCH", _
                                        ItemDataTypes.dtDecimal, Nothing, Nothing, "", 1, True, 0, False, False), _
            New DataItemFieldDefinition("PRICEPERBATCH", _
                                        ItemDataTypes.dtDecimal, Nothing, Nothing, "", 1, False, 0, False, False), _
            New DataItemFieldDefinition("QUANTITY", _
                                        ItemDataTypes.dtDecimal, Nothing, "", "", 1, False, 0, False, False), _
            New DataItemFieldDefinition("STATUS", _
                        ItemDataTypes.dtString, "DETAILSTATUS", Nothing, Nothing, 1, False, 1, False, False), _
            New DataItemFieldDefinition("STOCKITEM", _
                        ItemDataTypes.dtString, Nothing, "", "", 1, False, 25, False, False), _
            New DataItemFieldDefinition("STOCKTYPE", _
                        ItemDataTypes.dtString, Nothing, "", "", 1, False, 25, False, False), _
            New DataItemFieldDefinition("TAX", _
                        ItemDataTypes.dtString, "TAXTYPE", "TAXTYPE", "TAXTYPE", 1, False, -12, False, False), _
            New DataItemFieldDefinition("TOTALAMOUNT", _
                                        ItemDataTypes.dtDecimal, Nothing, "", Nothing, 1, True, 0, False, False), _
            New DataItemFieldDefinition("TOTALCOST", ItemDataTypes.dtDecimal, Nothing, Nothing, "", 1, False, 0, False, False), _
            New DataItemFieldDefinition("UNIT", ItemDataTypes.dtString, Nothing, "", "", 1, False, 20, False, False), _
            New DataItemFieldDefinition("VALUE_ACC", _
                                        ItemDataTypes.dtDecimal, "ACCCURRENCY", Nothing, Nothing, 1, False, 0, False, False), _
            New DataItemFieldDefinition("VALUE_DOC", _
                                        ItemDataTypes.dtDecimal, "DOCCURRENCY", Nothing, Nothing, 1, False, 0, False, False), _
            New DataItemFieldDefinition("VALUE_HOME", _
                                        ItemDataTypes.dtDecimal, "VALUE", Nothing, Nothing, 1, False, 0, False, False), _
            New DataItemFieldDefinition("VALUE_NOM", _
                                        ItemDataTypes.dtDecimal, "NOMCURRENCY", Nothing, Nothing, 1, False, 0, False, False), _
            New DataItemFieldDefinition("VALUE_USER", _
                                        ItemDataTypes.dtDecimal, "USERVALUE", Nothing, Nothing, 1, False, 0, False, False), _
            New DataItemFieldDefinition("OPSTATUS", ItemDataTypes.dtString, Nothing, "SOPSTATUS", "POPSTATUS", 1, False, -10, False, False), _
            New DataItemFieldDefinition("ACTIONEDQTY", _
                                        ItemDataTypes.dtDecimal, Nothing, "", "", 2, True, 0, False, True), _
            New DataItemFieldDefinition("ALLOCATEDQTY", _
                                        ItemDataTypes.dtDecimal, Nothing, "", Nothing, 2, True, 0, False, True), _
            New DataItemFieldDefinition("ALLOCATION", ItemDataTypes.dtInteger, "", Nothing, Nothing, 2, False, 0, False, True), _
            New DataItemFieldDefinition("BUDGETCODE", _
                            ItemDataTypes.dtString, Nothing, "", "", 2, False, -12, False, False), _
            New DataItemFieldDefinition("DISCOUNTAMOUNT", _
                        ItemDataTypes.dtDecimal, "DISCOUNT", "", "", 2, False, 0, False, False), _
            New DataItemFieldDefinition("DISCOUNTRATE", _
                        ItemDataTypes.dtDecimal, Nothing, "", "", 2, False, 0, False, False), _
            New DataItemFieldDefinition("HIGHDATE", _
                                        ItemDataTypes.dtDate, "", Nothing, Nothing, 2, False, 0, False, False), _
            New DataItemFieldDefinition("HIGHPERIOD", ItemDataTypes.dtString, "", Nothing, Nothing, 2, False, 4, False, False), _
            New DataItemFieldDefinition("HIGHYEAR", ItemDataTypes.dtString, "", Nothing, Nothing, 2, False, 10, False, False), _
            New DataItemFieldDefinition("INPUTDATE", _
                                        ItemDataTypes.dtDate, "", "", "", 2, True, 0, False, True), _
            New DataItemFieldDefinition("INPUTTIME", _
                                        ItemDataTypes.dtDate, "", "", "", 2, True, 0, False, True), _
            New DataItemFieldDefinition("PAYLIST", _
                                        ItemDataTypes.dtString, "", Nothing, Nothing, 2, False, -12, False, True), _
            New DataItemFieldDefinition("SHOWPRICES", _
                        ItemDataTypes.dtString, Nothing, Nothing, "", 2, False, 1, False, False), _
            New DataItemFieldDefinition("UF1", _
                            ItemDataTypes.dtString, "USERFIELD1", "USERFIELD1", "USERFIELD1", 2, False, 30, False, False), _
            New DataItemFieldDefinition("UF2", _
                            ItemDataTypes.dtString, "USERFIELD2", "USERFIELD2", "USERFIELD2", 2, False, 30, False, False), _
            New DataItemFieldDefinition("UF3", _
                            ItemDataTypes.dtString, "USERFIELD3", "USERFIELD3", "USERFIELD3", 2, False, 30, False, False), _
            New DataItemFieldDefinition("UPCOUNT", _
                                        ItemDataTypes.dtInteger, Nothing, "", "", 2, True, 0, False, True), _
            New DataItemFieldDefinition("USERID", _
                                        ItemDataTypes.dtString, Nothing, "", "", 2, True, 24, False, True), _
            New DataItemFieldDefinition("VATRATE", _
                                        ItemDataTypes.dtDecimal, Nothing, "", "", 2, False, 0, False, False), _
            New DataItemFieldDefinition("XACCOUNT", _
                                        ItemDataTypes.dtString, "", Nothing, Nothing, 2, False, -12, False, False), _
            New DataItemFieldDefinition("XLEDGER", _
                                        ItemDataTypes.dtString, "", Nothing, Nothing, 2, False, -12, False, False), _
            New DataItemFieldDefinition("AUTHUSER", _
                                        ItemDataTypes.dtString, "DT.AUTHUSER", "DT.AUTHUSER", "DT.AUTHUSER", 3, False, 24, False, False), _
            New DataItemFieldDefinition("COMMID", _
                                        ItemDataTypes.dtInteger, "", "", "", 3, True, 0, True, True), _
            New DataItemFieldDefinition("SRCDETAIL_ID", _
                            ItemDataTypes.dtInteger, Nothing, "XDT.ID", "XDT.ID", 100, True, 0, False, False), _
            New DataItemFieldDefinition("TRANSACTIONTYPE", _
                                        ItemDataTypes.dtInteger, "", Nothing, Nothing, 1, True, 0, True, False), _
            New DataItemFieldDefinition("YEARCODE", ItemDataTypes.dtString, Nothing, "[DT].[YEARCODE]", "[DT].[YEARCODE]", 1, False, 10, False, False), _
            New DataItemFieldDefinition("PERIOD", ItemDataTypes.dtString, Nothing, "[DT].[PERIOD]", "[DT].[PERIOD]", 1, False, 4, False, False)}
    ''' <summary>
    ''' Shared count used as the exclusive upper bound in every index check below.
    ''' </summary>
    Public Shared ReadOnly Property FieldCount As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property
    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property
    ''' <summary>
    ''' Maps an index to the field's name, returning "??" for anything outside 0 to FieldCount - 1,
    ''' so a bad index still yields a printable value.
    ''' </summary>
    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        If ((fieldIndex >= 0) AndAlso (fieldIndex < FieldCount)) Then
            Return MyFieldDefinitions(fieldIndex).Field
        End If
        Return "??"
    End Function
    ''' <summary>
    ''' Linear, case-insensitive search over the definitions; for example "refno" matches "REFNO"
    ''' and returns 4. An unknown name returns -1, which the index-based helpers here treat as out
    ''' of range.
    ''' </summary>
    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        For i As Integer = 0 To (FieldCount - 1)
            If (String.Compare(MyFieldDefinitions(i).Field, fieldName, System.StringComparison.OrdinalIgnoreCase) = 0) Then
                Return i
            End If
        Next

        Return -1
    End Function
    ''' <summary>
    ''' An out-of-range index reports read-only, so callers refuse to write to a field that does not
    ''' exist.
    ''' </summary>
    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        If ((fieldIndex >= 0) AndAlso (fieldIndex < FieldCount)) Then
            Return MyFieldDefinitions(fieldIndex).[ReadOnly]
        End If
            Return True
    End Function
    ''' <summary>
    ''' An out-of-range index falls back to dtString rather than raising.
    ''' </summary>
    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        If ((fieldIndex >= 0) AndAlso (fieldIndex < FieldCount)) Then
            Return MyFieldDefinitions(fieldIndex).Type
        End If
        Return ItemDataTypes.dtString
    End Function
    ''' <summary>
    ''' Shared copy of MyType, for callers with no instance.
    ''' </summary>
    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return DataTypes.PSFDT_DOCDETAIL
        End Get
    End Property
#End Region

    '11/11/11 TTS4490
    Private ReadOnly Property TypesThatLinkToAccounting As String
        Get
            ' Builds the comma-separated list of eight quoted document type codes used inside SQL
            ' NOT IN clauses. Query 100 in LoadData and the backward keys in __GetLinkedDetails
            ' use it so that lines of these types are never taken as a source line.
            Return String.Format("{0},{1},{2},{3},{4},{5},{6},{7}", CUtils.QuoteForSQL("PCRD"), CUtils.QuoteForSQL("SCRD"), _
                          CUtils.QuoteForSQL("ICRD"), CUtils.QuoteForSQL("PRTN"), CUtils.QuoteForSQL("SRTN"), _
                                 CUtils.QuoteForSQL("IRTN"), CUtils.QuoteForSQL("INV"), CUtils.QuoteForSQL("ICHG"))
        End Get
    End Property


    ''' <summary>
    ''' Loads one row for the field at index by running the query group that field's definition
    ''' names; derived classes build the select list in OnLoadData. Nothing is read for new or
    ''' unavailable items, and an item with no key is marked new instead of queried.
    ''' </summary>
    Protected Overrides Sub LoadData(ByVal index As Integer)
        ' doing a one record load here and *not* calling the base-class
        If ((Me.TheCurrentState <> DataStates.PSFDS_NEW) AndAlso (Me.TheCurrentState <> DataStates.PSFDS_UNAVAILABLE)) Then
            ' Without a key there is no row to read, so the item is treated as a new line.
            If (Not Me.KeyHasBeenSet) Then
                Me.TheCurrentState = DataStates.PSFDS_NEW
            Else
                ' Group number taken from the definition of the requested field.
                Dim Query As Integer

                Try
                    ' An index outside MyFieldDefinitions throws here, and the Catch below turns
                    ' that into the error state.
                    Query = MyFieldDefinitions(index).Query
                    ' A group of 0 or less names no query. Once the state has been tested there is
                    ' nothing to fetch; before that, group 1 is read instead so the row's
                    ' existence gets checked.
                    If Query <= 0 Then
                        If Me.TheStateHasBeenTested Then Exit Sub
                        ' Group 1 holds DOCTYPE, DOCNUM and REFNO, the fields the child list keys
                        ' need.
                        Query = 1
                    End If

                    ' The helper is disposed at the end of the Using block, after OnLoadData has
                    ' run the statement.
                    Using sqlHelper As New MelretixSqlHelper(TheDatabase)
                        '1. create a statement
                        sqlHelper.AddStatement()
                        ' Reads are made without table locks.
                        sqlHelper.NoTableLocks = True
                        '2. add the (one) main table
                        If Me.FromHold Then
                            ' Lines flagged FromHold are read from the hold details table under
                            ' the same DT alias, so the column expressions in the definitions work
                            ' for both tables.
                            sqlHelper.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_DTLS_HOLD), "[DT]")
                        Else
                            sqlHelper.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_DTLS), "[DT]")
                        End If

                        '3. set a record restriction
                        sqlHelper.SetLimit(1)
                        ' TheKey comes from SetKeyFromData, for example "[DT].[ID]=42"; with
                        ' SetLimit(1) at most one row is read.
                        sqlHelper.AddStatementPredicate(Me.TheKey)
                        '4. add the join information - if any
                        If Me.TheAppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
                            ' Outside accounting mode, query 100 finds the source line. It goes
                            ' through the detail-reference table from this line's REFNO back to
                            ' the REFNOFROM line. Outer joins let the line still load when it has
                            ' no source. Accounting-linked document types are left out as sources.
                            If Query = 100 Then
                                ' DefaultDatabase is set before the joins are added, and only for
                                ' query 100.
                                sqlHelper.DefaultDatabase = TheDatabase
                                sqlHelper.AddJoin(MelretixSqlHelper.JoinType.Outer, TableName(MELRETIXNetSystem.TableNames.TBL_DTLREF), "[XDR]")
                                sqlHelper.AddJoinPredicate("[XDR].[REFNOTO]=[DT].[REFNO]")
                                sqlHelper.AddJoin(MelretixSqlHelper.JoinType.Outer, TableName(MELRETIXNetSystem.TableNames.TBL_DTLS), "[XDT]")
                                sqlHelper.AddJoinPredicate(String.Format("[XDT].[REFNO]=[XDR].[REFNOFROM] AND [XDT].[DOCTYPE] NOT IN ({0})", _
                                                                         TypesThatLinkToAccounting))
                            End If
                        End If
                        '5. add the select list, using the required query
                        OnLoadData(Query, sqlHelper)
                    End Using
                Catch ex As Exception
                    ' Failures are traced, not rethrown, so callers see only the changed state.
                    CUtils.TraceException(ex)
                    ' The error state is what callers see when the load failed.
                    Me.TheCurrentState = DataStates.PSFDS_ERROR
                End Try
            End If
        End If
    End Sub

    ' The SetKeyFromData() function is used to set the TheKey property 
    Protected Overrides Sub SetKeyFromData()
        ' With ID 42 the key is "[DT].[ID]=42", which LoadData adds as the statement predicate.
        ' With no ID the key is empty.
        If Me.FieldHasValue(FieldIndices.ciId) Then
            TheKey = "[DT].[ID]=" & Me.FieldValueAsString(FieldIndices.ciId)
        Else
            TheKey = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Copies the base fields, then adds the source's split and user field value children as new
    ''' items in this line's own lists. A Nothing source leaves this item unchanged.
    ''' </summary>
    Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
        Dim srcNoms As IPSFNetDataList
        Dim newNom As IPSFNetDataItem
        Dim nominalCount As Integer
        Dim i As Integer
        Dim dstNoms As IPSFNetDataList

        If (Not (sourceDataItem Is Nothing)) Then
            MyBase.OnCopyData(sourceDataItem)
            ' The copy drops the source's comment ID; the comment lookup in AssocItem reads
            ' ciCommId, so otherwise both lines would point at one comment record.
            Me.ValueArray(FieldIndices.ciCommId) = Nothing

            ' Splits are copied only outside accounting mode, and user fields only in accounting or
            ' purchasing. These are the same mode gates that __GetSplits and __GetUserFieldValues
            ' use when loading. Each child is added as a new item in this line's own list.
            If Me.TheAppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
                ' The source's list is fetched through its own AssocList, so it may be loaded from
                ' the database by this call.
                srcNoms = sourceDataItem.AssocList(DataTypes.PSFDT_NOMSPLIT)
                nominalCount = srcNoms.Count
                If (nominalCount > 0) Then
                    dstNoms = Me.__GetSplits
                    For i = 0 To (nominalCount - 1)
                        newNom = srcNoms.Item(i)
                        ' AddNew makes a fresh item in this line's list, and CopyData fills it
                        ' from the source split. Copying the children does not move them.
                        dstNoms.AddNew.CopyData(newNom)
                    Next
                End If
            End If
            '22/02/10 - TFS9697
            If Me.TheAppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC OrElse Me.TheAppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then
                Dim srcUF As IPSFNetDataList = sourceDataItem.AssocList(DataTypes.PSFDT_DA_USERFIELD_VALUE)
                Dim ufCount As Integer = srcUF.Count
                If ufCount > 0 Then
                    Dim dstUF As IPSFNetDataList = Me.__GetUserFieldValues
                    Dim newUF As IPSFNetDataItem
                    For i = 0 To ufCount - 1
                        newUF = srcUF.Item(i)
                        dstUF.AddNew.CopyData(newUF)
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when the base marks this line deleted, and cascades the mark to the children that the
    ''' current mode keeps.
    ''' </summary>
    Private Sub PSFCI_DocumentDetail_OnMarkDeleted(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MyBase.MarkedAsDeleted
        If Me.TheAppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then Me.__GetSplits.MarkAllDeleted()
        '08/01/10 UF
        If Me.TheAppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC OrElse Me.TheAppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH Then Me.__GetUserFieldValues.MarkAllDeleted()

        '08/04/10 mark comment deleted
        If (Not (Me.m_Comment Is Nothing)) Then
            ' Only a comment already loaded is marked; one never fetched is not looked up here.
            Me.m_Comment.MarkDeleted()
        End If

    End Sub

    ''' <summary>
    ''' Runs when the base clears data. Monitoring is switched off for each monitored child before
    ''' the cached items are freed.
    ''' </summary>
    Private Sub PSFCI_DocumentDetail_OnClearData(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MyBase.DataCleared
        ' Turns off the monitoring that __GetUserFieldValues switches on, before the child objects
        ' are freed below.
        Me.MonitorChildPropertyChanged(Me.m_NomSplits, False)
        Me.MonitorChildPropertyChanged(Me.m_Comment, False)
        Me.MonitorChildPropertyChanged(Me.m_UserfieldValues, False)

        ' Every cached lookup and child list is freed, so after a clear the next request rebuilds
        ' it from the new field values.
        MELRETIXDataItemBase.FreeObject(Me.m_Nominal)
        MELRETIXDataItemBase.FreeObject(Me.m_Ledger)
        MELRETIXDataItemBase.FreeObject(Me.m_Account)
        MELRETIXDataItemBase.FreeObject(Me.m_XAccount)
        MELRETIXDataItemBase.FreeObject(Me.m_HPeriod)
        MELRETIXDataItemBase.FreeObject(Me.m_Period)
        MELRETIXDataItemBase.FreeObject(Me.m_Comment)
        MELRETIXDataItemBase.FreeObject(Me.m_NomSplits)
        MELRETIXDataItemBase.FreeObject(Me.m_Commitments)
        MELRETIXDataItemBase.FreeObject(Me.m_UserfieldValues)
    End Sub

    ''' <summary>
    ''' A line counts as modified if its own fields changed or any loaded split list, comment or
    ''' user field list did. Children never loaded cannot be modified, and commitments are not
    ''' checked.
    ''' </summary>
    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get
            If MyBase.IsModified Then
                Return True
            ElseIf ((Not (Me.m_NomSplits Is Nothing)) AndAlso Me.m_NomSplits.Modified) Then
                Return True
            ElseIf ((Not (Me.m_Comment Is Nothing)) AndAlso Me.m_Comment.Modified) Then
                Return True
            ElseIf ((Not (Me.m_UserfieldValues Is Nothing)) AndAlso Me.m_UserfieldValues.Modified) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Resolves a related single item by type. Most cases pass the caching member and the field
    ''' indices the lookup reads, and Integer.MinValue fills the index slots a lookup does not use
    ''' here. Types not handled here go to the base class.
    ''' </summary>
    Protected Overrides Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem
        Select Case typeOfData
            Case DataTypes.PSFDT_NOMINAL
                ' The nominal lookup reads ciNominal only, so _OnValueSet frees it only for
                ' nominal changes.
                Return Me.GetNominalDataItem(Me.m_Nominal, _
                                             PSFCI_DocumentDetail.FieldIndices.ciNominal, _
                                             Integer.MinValue, True)
            Case DataTypes.PSFDT_LEDGER
                ' The ledger lookup reads ciLedger and ciNominal.
                Return Me.GetLedgerDataItem(Me.m_Ledger, _
                        PSFCI_DocumentDetail.FieldIndices.ciLedger, _
                        PSFCI_DocumentDetail.FieldIndices.ciNominal, Integer.MinValue, False)
            Case DataTypes.PSFDT_ACCOUNT
                ' The account lookup reads ciAccount, ciLedger and ciNominal, which is why a
                ' change to any of them frees m_Account.
                Return Me.GetAccountDataItem(Me.m_Account, _
                        PSFCI_DocumentDetail.FieldIndices.ciAccount, _
                        PSFCI_DocumentDetail.FieldIndices.ciLedger, _
                        PSFCI_DocumentDetail.FieldIndices.ciNominal, _
                        Integer.MinValue, Integer.MinValue)
            Case DataTypes.PSFDT_ACCOUNT2
                ' The second account uses only ciXAccount and ciXLedger.
                Return Me.GetAccountDataItem(Me.m_XAccount, _
                        PSFCI_DocumentDetail.FieldIndices.ciXAccount, _
                        PSFCI_DocumentDetail.FieldIndices.ciXLedger, _
                        Integer.MinValue, Integer.MinValue, Integer.MinValue)
                '24/11/08 new periods of business items: for doc and detail.
            Case DataTypes.PSFDT_PERIOD
                ' Period from ciYearCode and ciPeriod, cached in m_Period.
                Return GetPeriodDataItem(Me.m_Period, _
                    PSFCI_DocumentDetail.FieldIndices.ciYearCode, _
                    PSFCI_DocumentDetail.FieldIndices.ciPeriod)
            Case DataTypes.PSFDT_PERIOD2
                Return GetPeriodDataItem(Me.m_HPeriod, _
                    PSFCI_DocumentDetail.FieldIndices.ciHighYear, _
                    PSFCI_DocumentDetail.FieldIndices.ciHighPeriod)
            Case DataTypes.PSFDT_DOCUMENT
                ' When this line belongs to a document, that owning document is returned as is.
                If ((Not (Me.Owner Is Nothing)) AndAlso (Me.Owner.DataType = DataTypes.PSFDT_DOCUMENT)) Then
                    Return Me.Owner
                Else
                    Dim myDoc As IPSFNetDataItem = Nothing
                    ' Without a document owner the document is looked up by DOCTYPE and DOCNUM.
                    ' Its result is held in a local, not a member, so each call builds it again.
                    myDoc = Me.GetDocumentDataItem(myDoc, _
                                                    PSFCI_DocumentDetail.FieldIndices.ciDocType, _
                                                    PSFCI_DocumentDetail.FieldIndices.ciDocNum, Integer.MinValue)
                    ' The document follows the line into the hold tables so both are read from the
                    ' same set.
                    If Me.FromHold Then myDoc.FromHold = True
                    ' A line with no owner adopts the document it just built; an owner of another
                    ' type is kept.
                    If Me.Owner Is Nothing Then SetOwner(myDoc)
                    Return myDoc
                End If
            Case DataTypes.PSFDT_DOCSTATUS
                ' The status item is built into a local each time from ciOpStatus and is never
                ' cached.
                Dim i As IPSFNetDataItem = Nothing
                Return Me.GetDocumentStatusDataItem(i, PSFCI_DocumentDetail.FieldIndices.ciOpStatus)
            Case DataTypes.PSFDT_COMMENT
                Return Me.GetCommentDataItem(Me.m_Comment, PSFCI_DocumentDetail.FieldIndices.ciCommId, True)
            Case Else
                Return MyBase.AssocItem(typeOfData)
        End Select
    End Function

    ''' <summary>
    ''' Maps a child list type to its builder. PSFDT_DOCDETAIL gives the lines this one feeds,
    ''' PSFDT_DOCDETAIL2 the lines it came from, and other types go to the base class.
    ''' </summary>
    Protected Overrides Function AssocList(ByVal typeOfData As DataTypes) As IPSFNetDataList
        Select Case typeOfData
            Case DataTypes.PSFDT_NOMSPLIT
                Return Me.__GetSplits
            Case DataTypes.PSFDT_COMMITMENT
                Return Me.__GetCommitments
            Case DataTypes.PSFDT_DOCDETAIL
                ' Linked line lists are rebuilt on every call; they are not cached in a member.
                Return Me.__GetLinkedDetails(True)
            Case DataTypes.PSFDT_DOCDETAIL2
                Return Me.__GetLinkedDetails(False)
            Case DataTypes.PSFDT_DA_USERFIELD_VALUE
                Return Me.__GetUserFieldValues
            Case Else
                Return MyBase.AssocList(typeOfData)
        End Select
    End Function

    ''' <summary>
    ''' Runs after any field is set, and frees the cached items whose lookup fields changed so the
    ''' next AssocItem call rebuilds them from current values.
    ''' </summary>
    Private Sub _OnValueSet(ByVal sender As Object, ByVal e As ValueSetEventArgs) Handles MyBase.ValueSet
        Select Case CType(e.FieldIndex, PSFCI_DocumentDetail.FieldIndices)
            Case PSFCI_DocumentDetail.FieldIndices.ciNominal
                ' Ledger and account lookups also read ciNominal, so all three are freed.
                ' SynchToSplit then copies the new code into the first split.
                MELRETIXDataItemBase.FreeObject(Me.m_Nominal)
                MELRETIXDataItemBase.FreeObject(Me.m_Ledger)
                MELRETIXDataItemBase.FreeObject(Me.m_Account)
                Me.SynchToSplit()
            ' The account lookup reads the ledger too, so the account is freed along with it;
            ' nothing here updates the split.
            Case PSFCI_DocumentDetail.FieldIndices.ciLedger
                MELRETIXDataItemBase.FreeObject(Me.m_Ledger)
                MELRETIXDataItemBase.FreeObject(Me.m_Account)
            ' Only the account cache depends on nothing beyond itself here, and the split is kept
            ' in line with the new account.
            Case PSFCI_DocumentDetail.FieldIndices.ciAccount
                MELRETIXDataItemBase.FreeObject(Me.m_Account)
                Me.SynchToSplit()
            ' Either field of the second account invalidates m_XAccount.
            Case PSFCI_DocumentDetail.FieldIndices.ciXAccount, PSFCI_DocumentDetail.FieldIndices.ciXLedger
                MELRETIXDataItemBase.FreeObject(Me.m_XAccount)
                '24/11/08 new periods of business items
            Case PSFCI_DocumentDetail.FieldIndices.ciHighYear, _
                 PSFCI_DocumentDetail.FieldIndices.ciHighPeriod
                MELRETIXDataItemBase.FreeObject(Me.m_HPeriod)
            Case PSFCI_DocumentDetail.FieldIndices.ciYearCode, _
                 PSFCI_DocumentDetail.FieldIndices.ciPeriod
                MELRETIXDataItemBase.FreeObject(Me.m_Period)
            ' Monitoring is removed before freeing so no handler stays on the old comment item.
            Case PSFCI_DocumentDetail.FieldIndices.ciCommId
                '08/04/10 comment
                Me.MonitorChildPropertyChanged(Me.m_Comment, False)
                MELRETIXDataItemBase.FreeObject(Me.m_Comment)
            Case PSFCI_DocumentDetail.FieldIndices.ciTransactionType
                ' Accounting mode keeps any defined DocumentTransactionType and replaces undefined
                ' values with Actual. Every other mode always forces Actual, whatever was set.
                If Me.TheAppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC Then
                    ' For example, a value that names no DocumentTransactionType member is
                    ' replaced with Actual, while a defined member is kept as set.
                    If Not System.Enum.IsDefined(GetType(DocumentTransactionType), Me.FieldValueAsInteger(FieldIndices.ciTransactionType)) Then
                        Me.ValueArray(PSFCI_DocumentDetail.FieldIndices.ciTransactionType) = DocumentTransactionType.Actual
                    End If
                Else
                    ' Outside accounting mode, whatever value was written is replaced with Actual.
                    Me.ValueArray(PSFCI_DocumentDetail.FieldIndices.ciTransactionType) = DocumentTransactionType.Actual
                End If
                '12/07/10 source detail id (100)
            Case PSFCI_DocumentDetail.FieldIndices.ciSrcDetailId, _
                 PSFCI_DocumentDetail.FieldIndices.ciAuthUser
                'NOP
            Case Else
                'do nothing
        End Select
    End Sub

    ''' <summary>
    ''' Outside accounting mode, copies the line's nominal and account into its first split and
    ''' resets two further split fields, so that split stays in step with the line. The numeric
    ''' arguments are field indices of the split item type.
    ''' </summary>
    Private Sub SynchToSplit()
        Dim nomSplit As IPSFNetDataItem

        ' if we are not in finance - then lets pretend we are in finance and update the split
        If (Me.TheAppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC) AndAlso (Me.State = DataStates.PSFDS_OK) Then
            ' Reaching the list here can build and load it through __GetSplits; with no splits
            ' there is nothing to update.
            If Me.__GetSplits.Count <> 0 Then
                nomSplit = Me.__GetSplits.Item(0)
                ' Split field 7 takes the nominal and field 5 the account; field 14 is set to -1,
                ' and fields 12 and 13 are reset.
                nomSplit.SetValue(7, Me.ValueArray(FieldIndices.ciNominal))
                nomSplit.SetValue(5, Me.ValueArray(FieldIndices.ciAccount))
                nomSplit.SetValue(14, -1)
                nomSplit.ResetValue(12)
                nomSplit.ResetValue(13)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the children into the XML: the comment always, the splits only where the mode keeps
    ''' them.
    ''' </summary>
    Protected Overrides Sub GetChildXmlData(ByVal xmlParent As System.Xml.XmlElement, ByVal forTemplate As Boolean)
        ' The comment comes through AssocItem, so writing XML can create or load it.
        CUtils.AddInXml(xmlParent, CType(Me.AssocItem(DataTypes.PSFDT_COMMENT), IPSFSerialiseXml).XmlData(forTemplate))

        '25/02/10 TFS9698
        If Me.TheAppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC Then
            ' Splits are written only outside accounting mode, where they exist. The comment is
            ' always written.
            CUtils.AddInXml(xmlParent, CType(Me.AssocList(DataTypes.PSFDT_NOMSPLIT), IPSFSerialiseXml).XmlData(forTemplate))
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached split list, or builds one and sets its SQL key; the rows are read by the
    ''' list itself. On failure the exception is traced and Nothing is returned, so a later call
    ''' tries again.
    ''' </summary>
    Private Function __GetSplits() As IPSFNetDataList
        If (Not (Me.m_NomSplits Is Nothing)) Then
            Return Me.m_NomSplits
        Else
            Try
                ' The list is stored before its key is set.
                Me.m_NomSplits = Me.NewDataList(GetType(PSFCL_NominalSplits))
                ' PreCache is switched on for this list.
                Me.m_NomSplits.PreCache = True
                ' "1=0" gives an empty list. Splits are not read for new lines or in accounting mode.
                If (Me.TheCurrentState = DataStates.PSFDS_NEW) OrElse (Me.TheAppMode = MELRETIXNetSystem.AppModes.APPMODE_ACC) Then
                    Me.m_NomSplits.Key = "1=0"
                Else
                    ' LoadData(ciRefNo) runs query 1, which holds DOCTYPE, DOCNUM and REFNO.
                    If Not Me.FieldHasValue(FieldIndices.ciRefNo) Then LoadData(FieldIndices.ciRefNo)
                    ' Splits match the line on document type, document number and line reference,
                    ' for example "[DOCTYPE]=<quoted type> AND [DOCNUM]=12 AND [REFNO]=3", with
                    ' the type passed through QuoteForSQL.
                    Me.m_NomSplits.Key = String.Format("[DOCTYPE]={0} AND [DOCNUM]={1} AND [REFNO]={2}", _
                                                        CUtils.QuoteForSQL(Me.FieldValueAsString(FieldIndices.ciDocType)), _
                                                        Me.FieldValueAsInteger(FieldIndices.ciDocNum), _
                                                        Me.FieldValueAsInteger(FieldIndices.ciRefNo))
                End If

            Catch ex As Exception
                CUtils.TraceException(ex)
                ' Clearing the member makes the next call build the list again rather than reuse a
                ' half-built one.
                Me.m_NomSplits = Nothing

            End Try
            Return Me.m_NomSplits
        End If
    End Function

    ''' <summary>
    ''' Builds and caches the commitment list on first use. The gate is IsDataExisting rather than
    ''' the new state, and no mode check is made. A failure is traced and yields Nothing.
    ''' </summary>
    Private Function __GetCommitments() As IPSFNetDataList
        If (Not (Me.m_Commitments Is Nothing)) Then
            Return Me.m_Commitments
        Else
            Try
                Me.m_Commitments = Me.NewDataList(GetType(PSFCL_Commitments))
                Me.m_Commitments.PreCache = True
                ' A line with no stored data gets the always-false key, so the list is empty
                ' without a lookup.
                If (Not Me.IsDataExisting) Then
                    Me.m_Commitments.Key = "1=0"
                Else
                    ' Commitments use the same three-part document, number and line key as the
                    ' splits.
                    If Not Me.FieldHasValue(FieldIndices.ciRefNo) Then LoadData(FieldIndices.ciRefNo)
                    Me.m_Commitments.Key = String.Format("[DOCTYPE]={0} AND [DOCNUM]={1} AND [REFNO]={2}", _
                                                         CUtils.QuoteForSQL(Me.FieldValueAsString(FieldIndices.ciDocType)), _
                                                         Me.FieldValueAsInteger(FieldIndices.ciDocNum), _
                                                         Me.FieldValueAsInteger(FieldIndices.ciRefNo))
                End If

            Catch ex As Exception
                CUtils.TraceException(ex)
                Me.m_Commitments = Nothing

            End Try
            Return Me.m_Commitments
        End If
    End Function

    ''' <summary>
    ''' Builds a fresh list of lines linked to this one through the detail-reference table. Forward
    ''' gives the lines whose REFNOFROM is this line's REFNO; backward gives the lines it came from.
    ''' A failure is traced and returns Nothing.
    ''' </summary>
    Private Function __GetLinkedDetails(ByVal Forward As Boolean) As IPSFNetDataList
        Dim myDetails As IPSFNetDataList
        Dim Key As String
        Try
            ' The list is not cached, so each call queries again.
            myDetails = Me.NewDataList(GetType(PSFCL_DocumentDetails))
            If Me.FromHold Then myDetails.FromHold = True
            ' The default key matches no rows, so any case that sets nothing yields an empty list.
            Key = "1=0"
            ' A new line has no REFNO in the reference table yet, so only a backward lookup by its
            ' stored source ID is possible; a forward request stays empty.
            If Me.TheCurrentState = DataStates.PSFDS_NEW Then
                '10/11/11 TTS4490
                'loading a reversal doc's details
                If Forward = False Then
                    ' Requesting ciSrcDetailId runs query 100, whose joins fill the source line
                    ' ID.
                    If Not Me.FieldHasValue(FieldIndices.ciSrcDetailId) Then
                        Me.LoadData(FieldIndices.ciSrcDetailId)
                    End If

                    ' Still no source after the load means the list stays empty.
                    If Me.FieldHasValue(FieldIndices.ciSrcDetailId) Then
                        Key = String.Format("[DT].[ID]={0} AND [DT].[DOCTYPE] NOT IN ({1})", Me.FieldValueAsInteger(FieldIndices.ciSrcDetailId), _
                                            Me.TypesThatLinkToAccounting)
                    End If
                End If

            Else
                ' REFNO is placed into the SQL as read, without quoting.
                Dim refNo As String = Me.FieldValueAsString(FieldIndices.ciRefNo)

                If Forward Then
                    Dim docType As String = Me.FieldValueAsString(FieldIndices.ciDocType)

                    ' Forward links are skipped for credit and return types, by suffix, and for
                    ' INV and ICHG. The suffix test matches any code ending in CRD or RTN, not
                    ' only the three of each in TypesThatLinkToAccounting.
                    If Not (docType.EndsWith("CRD", System.StringComparison.OrdinalIgnoreCase) OrElse _
                        docType.EndsWith("RTN", System.StringComparison.OrdinalIgnoreCase) OrElse docType = "INV" OrElse _
                        docType = "ICHG") Then

                        ' Selects lines whose REFNO appears as REFNOTO in reference rows from this
                        ' line. With REFNO 57, rows with REFNOFROM=57 give the target REFNOs.
                        Key = String.Format("[DT].[REFNO] IN (SELECT [REFNOTO] FROM [{0}]..{1} WITH (NOLOCK) WHERE [REFNOFROM]={2})", _
                                            TheDatabase, TableName(MELRETIXNetSystem.TableNames.TBL_DTLREF), refNo)

                    End If

                ElseIf Me.TheCurrentState = DataStates.PSFDS_NEW Then

                    If Me.FieldHasValue(FieldIndices.ciSrcDetailId) Then
                        Key = String.Format("[DT].[ID]={0} AND [DT].[DOCTYPE] NOT IN ({1})", Me.FieldValueAsInteger(FieldIndices.ciSrcDetailId), _
                                            Me.TypesThatLinkToAccounting)
                    Else
                        Key = "1=0"
                    End If

                Else
                    ' Backward for a stored line: the REFNOFROM values of reference rows pointing
                    ' at this REFNO, leaving out accounting-linked document types.
                    Key = String.Format("[DT].[REFNO] IN (SELECT [REFNOFROM] FROM [{0}]..{1} WITH (NOLOCK) WHERE [REFNOTO]={2}) AND [DT].[DOCTYPE] NOT IN ({3})", _
                                        TheDatabase, TableName(MELRETIXNetSystem.TableNames.TBL_DTLREF), refNo, Me.TypesThatLinkToAccounting)
                End If
            End If
            ' The key is assigned before PreCache is set.
            myDetails.Key = Key
            myDetails.PreCache = True
        Catch ex As Exception
            CUtils.TraceException(ex)
            myDetails = Nothing
        End Try
        Return myDetails
    End Function

    '22/02/10 - TFS9697
    Private Function __GetUserFieldValues() As IPSFNetDataList

        ' Returns the cached user field value list, or builds one keyed on this line's ID.
        If (Not (Me.m_UserfieldValues Is Nothing)) Then
            Return Me.m_UserfieldValues
        Else
            Try
                ' The list follows the line into the hold tables when FromHold is set.
                Me.m_UserfieldValues = Me.NewDataList(GetType(PSFCL_DAUserfieldValue))
                If Me.FromHold Then Me.m_UserfieldValues.FromHold = True

                Me.m_UserfieldValues.PreCache = True
                ' User field values are kept only in accounting and purchasing modes. For example, ID
                ' 42 gives the key "[DETAIL_ID]=42".
                If (Not Me.IsDataExisting) OrElse ((Me.TheAppMode <> MELRETIXNetSystem.AppModes.APPMODE_ACC) AndAlso (Me.TheAppMode <> MELRETIXNetSystem.AppModes.APPMODE_PURCH)) Then
                    Me.m_UserfieldValues.Key = "1=0"
                Else
                    ' If the ID is not yet held, it is loaded first so the key is built from a
                    ' real value.
                    If Not Me.FieldHasValue(FieldIndices.ciId) Then LoadData(FieldIndices.ciId)
                    Me.m_UserfieldValues.Key = String.Concat("[DETAIL_ID]=", Me.FieldValueAsString(FieldIndices.ciId))
                End If

            Catch ex As Exception
                CUtils.TraceException(ex)
                Me.m_UserfieldValues = Nothing
            Finally
                ' Monitoring is registered for whatever the member holds after the Try, including
                ' after a failure; the clear handler turns it off again.
                MonitorChildPropertyChanged(Me.m_UserfieldValues, True)
            End Try
            Return Me.m_UserfieldValues
        End If


    End Function

End Class
