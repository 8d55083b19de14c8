' Defines the data item and list classes for two database tables: document types, read from the
' table that TableName resolves for TBL_DTYP, and index values, read from D_KEYVALUES. Each item
' class describes its fields with a shared definition array whose order follows its FieldIndices
' enum. Its LoadData builds a one-row query filtered by the key predicate that SetKeyFromData
' derives, then passes that query to OnLoadData. Each list class builds a multi-row query, adds
' one item per row with the row's values as key data, and turns that key data into item fields in
' CreateListItem. A document type also creates its currency, comment, ranges and documents on
' first use and frees them when its data is cleared or the field they depend on changes.
Imports System.Runtime.InteropServices

#Region "Data Interfaces"

#Region ".... Document Ranges"


#End Region

#Region ".... Indices"


#End Region

#End Region

#Region ".... Document Type"
''' <summary>
''' A single document type record; its field layout is fixed by FieldIndices and MyFieldDefinitions,
''' and associated records are reached through AssocItem and AssocList.
''' </summary>
<ComVisible(False)>
Public Class PSFCI_DocumentType
    Inherits MELRETIXDataItemBase

    ''' <summary>
    ''' Each member's value is a position in MyFieldDefinitions, so adding or moving a field needs
    ''' the same change in both places.
    ''' </summary>
    <ComVisible(False)>
    Public Enum FieldIndices As Integer
        ciDocType = 0
        ciAccess
        ciCalcDiscounts
        ciCurrency
        ciDetailStatus
        ciDocCount
        ciInputAllowed
        ciRangeType
        ciRegister
        ciReversal
        ciReversalN
        ciShowTurnover
        ciTitle
        ciRegisterForm
        ciAutoPrintUDI
        ciInputForm
        ciOutputForm
        ciUfMap1
        ciUfMap2
        ciUfMap3
        ciUfName1
        ciUfName2
        ciUfName3
        ciChkMinBal
        ciChkMaxBal
        ciCommId
        ''' <summary>
        ''' Sentinel equal to the number of real fields (26); the shared helpers below use it as
        ''' their upper bound.
        ''' </summary>
        FieldCount
    End Enum

    Friend Const MyType As DataTypes = DataTypes.PSFDT_DOCTYPE
    ''' <summary>
    ''' Entries line up one-to-one with FieldIndices. LoadData reads each entry's Query value to
    ''' pick a query group, and the shared helpers read Field, Readonly and Type.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = {
        New DataItemFieldDefinition("DOCTYPE", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 0, True, -4, True, False),
        New DataItemFieldDefinition("ACCESS", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", Nothing, Nothing, 1, False, 0, True, False),
        New DataItemFieldDefinition("CALCDISCOUNTS", MELRETIXDataItemBase.ItemDataTypes.dtString, "", Nothing, Nothing, 1, False, -1, False, False),
        New DataItemFieldDefinition("CURRENCY", MELRETIXDataItemBase.ItemDataTypes.dtString, "", Nothing, Nothing, 1, False, 12, True, False),
        New DataItemFieldDefinition("DETAILSTATUS", MELRETIXDataItemBase.ItemDataTypes.dtString, "", Nothing, Nothing, 1, False, -1, False, False),
        New DataItemFieldDefinition("DOCCOUNT", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 1, True, 0, False, True),
        New DataItemFieldDefinition("INPUTALLOWED", MELRETIXDataItemBase.ItemDataTypes.dtString, "", Nothing, Nothing, 1, False, -1, True, False),
        New DataItemFieldDefinition("RANGETYPE", MELRETIXDataItemBase.ItemDataTypes.dtString, "", Nothing, Nothing, 1, False, -1, False, False),
        New DataItemFieldDefinition("REGISTER", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", Nothing, Nothing, 1, False, 0, False, False),
        New DataItemFieldDefinition("REVERSAL", MELRETIXDataItemBase.ItemDataTypes.dtString, "", Nothing, Nothing, 1, False, -1, False, False),
        New DataItemFieldDefinition("REVERSALN", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", Nothing, Nothing, 1, False, 0, False, False),
        New DataItemFieldDefinition("SHOWTURNOVER", MELRETIXDataItemBase.ItemDataTypes.dtString, "", Nothing, Nothing, 1, False, -1, False, False),
        New DataItemFieldDefinition("TITLE", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, 40, True, False),
        New DataItemFieldDefinition("REGISTERFORM", MELRETIXDataItemBase.ItemDataTypes.dtString, "", Nothing, Nothing, 2, False, 32, False, False),
        New DataItemFieldDefinition("AUTOPRINTUDI", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", Nothing, Nothing, 2, False, 0, False, False),
        New DataItemFieldDefinition("INPUTFORM", MELRETIXDataItemBase.ItemDataTypes.dtString, "", Nothing, Nothing, 2, False, 32, False, False),
        New DataItemFieldDefinition("OUTPUTFORM", MELRETIXDataItemBase.ItemDataTypes.dtString, "", Nothing, Nothing, 2, False, 33, False, False),
        New DataItemFieldDefinition("UFMAP1", MELRETIXDataItemBase.ItemDataTypes.dtInteger, Nothing, "", "", 2, False, 0, False, False),
        New DataItemFieldDefinition("UFMAP2", MELRETIXDataItemBase.ItemDataTypes.dtInteger, Nothing, "", "", 2, False, 0, False, False),
        New DataItemFieldDefinition("UFMAP3", MELRETIXDataItemBase.ItemDataTypes.dtInteger, Nothing, "", "", 2, False, 0, False, False),
        New DataItemFieldDefinition("UFNAME1", MELRETIXDataItemBase.ItemDataTypes.dtString, Nothing, "", "", 2, False, 20, False, False),
        New DataItemFieldDefinition("UFNAME2", MELRETIXDataItemBase.ItemDataTypes.dtString, Nothing, "", "", 2, False, 20, False, False),
        New DataItemFieldDefinition("UFNAME3", MELRETIXDataItemBase.ItemDataTypes.dtString, Nothing, "", "", 2, False, 20, False, False),
        New DataItemFieldDefinition("CHECKMINBAL", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "CHECK_MINIMUM_BALANCE", Nothing, Nothing, 2, False, 0, False, False),
        New DataItemFieldDefinition("CHECKMAXBAL", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "CHECK_MAXIMUM_BALANCE", Nothing, Nothing, 2, False, 0, False, False),
        New DataItemFieldDefinition("COMMID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 3, True, 0, True, True)
    }
    ''' <summary>
    ''' The four child objects are created on first request, through AssocItem, AssocList and the
    ''' __Get helpers, and freed in the DataCleared handler; only m_Comment and m_Ranges are
    ''' monitored for property changes.
    ''' </summary>
    Private m_Currency As IPSFNetDataItem       ' The Currency Data Item
    Private m_Comment As IPSFNetDataItem        ' The Comment Data Item
    Private m_Docs As IPSFNetDataList           ' The Documents
    Private m_Ranges As IPSFNetDataList         ' The document control ranges
    '**************************************************
    ' PSFCI_DocumentType.New
    '
    ' Description : Custom Instance Initialisation
    '**************************************************
    Public Sub New()
    End Sub
    '**************************************************
    ' LoadData
    '
    ' Returns     :
    ' Arguments   :
    ' Description : Custom data loader
    '**************************************************
    Protected Overrides Sub LoadData(index As Integer)
        ' A new or unavailable item has no stored row to read, so nothing is queried.
        If TheCurrentState = DataStates.PSFDS_NEW OrElse TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then
            Exit Sub
        End If
        ' With no key there is no predicate to filter the table by, so the item is treated as new
        ' instead.
        If KeyHasBeenSet = False Then
            TheCurrentState = DataStates.PSFDS_NEW
            Exit Sub
        End If
        Try
            ' The requested field's query group decides which columns OnLoadData fetches.
            Dim nQueryList As Integer = MyFieldDefinitions(index).Query
            ' A group of zero or less has no query of its own; if the state has already been
            ' tested the call ends, otherwise group 1 is loaded in its place.
            If nQueryList <= 0 Then
                If TheStateHasBeenTested Then
                    Exit Sub
                End If
                nQueryList = 1
            End If
            ' The statement reads at most one row from the document type table, filtered by
            ' TheKey, without table locks; the Using block disposes the helper after OnLoadData
            ' runs.
            Using h As New MelretixSqlHelper(TheDatabase)
                h.AddStatement()
                h.NoTableLocks = True
                h.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_DTYP))
                h.SetLimit(1)
                Call h.AddStatementPredicate(TheKey)
                OnLoadData(nQueryList, h)
            End Using
        Catch ex As Exception
            ' A failed load is traced and leaves the item in the error state instead of raising
            ' the exception to the caller.
            Call CUtils.TraceException(ex)
            TheCurrentState = DataStates.PSFDS_ERROR
        End Try
    End Sub
    '**************************************************
    ' SetKeyFromData
    '
    ' Description : Overriden KeyFromData
    '**************************************************
    Protected Overrides Sub SetKeyFromData()
        ' The key is a SQL predicate on DOCTYPE with the value passed through QuoteForSQL; with no
        ' doc type the key is emptied, so LoadData treats the item as new.
        If FieldHasValue(FieldIndices.ciDocType) Then
            TheKey = "[DOCTYPE]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciDocType))
        Else
            TheKey = String.Empty
        End If
    End Sub
    '**************************************************
    ' OnCopyData
    '
    ' Arguments   : ByRef [in]    The data item to copy
    ' Description : Copy Data
    '**************************************************
    Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
        ' The base class copies the field values first; the comment id is then set to 0 so the
        ' copy does not carry the source item's comment id.
        Call MyBase.OnCopyData(sourceDataItem)          ' Do calling function

        ValueArray(FieldIndices.ciCommId) = 0           ' Force a change.
    End Sub
    '**************************************************
    ' PSFCI_DocumentType_OnMarkDeleted
    '
    ' Arguments   : Sender    The object triggering the
    '                         event
    '               e         The event arguments
    ' Description : After Mark for deletion
    '**************************************************
    Private Sub PSFCI_DocumentType_OnMarkDeleted(Sender As Object, e As EventArgs) Handles MyBase.MarkedAsDeleted
        ' Marking a document type deleted also marks every one of its ranges deleted, creating the
        ' ranges list first if needed; the comment is marked only if it was already loaded.
        Call __GetRanges().MarkAllDeleted()
        If m_Comment IsNot Nothing Then
            Call m_Comment.MarkDeleted()
        End If
    End Sub
    '**************************************************
    ' PSFCI_DocumentType_OnClearData
    '
    ' Arguments   : Sender    The object triggering the
    '                         event
    '               e         The event arguments
    ' Description : After clear data
    '**************************************************
    Private Sub PSFCI_DocumentType_OnClearData(Sender As Object, e As EventArgs) Handles MyBase.DataCleared
        ' Monitoring of the comment and ranges is switched off before they are freed, so the
        ' released objects stop feeding change notices into this item.
        MonitorChildPropertyChanged(m_Comment, False)
        MonitorChildPropertyChanged(m_Ranges, False)

        Call FreeObject(m_Currency)
        Call FreeObject(m_Docs)
        Call FreeObject(m_Ranges)
        Call FreeObject(m_Comment)
    End Sub
    '**************************************************
    ' Get: IsModified
    '
    ' Returns     : True or False
    ' Description : See if this data item has been modified
    '**************************************************
    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get
            ' The item counts as modified if its own fields changed, or if an already loaded
            ' comment or ranges list changed; children not yet loaded count as unmodified, and
            ' documents and currency are not checked.
            Dim blRet As Boolean

            If MyBase.IsModified Then
                blRet = True
            Else
                If m_Comment IsNot Nothing AndAlso m_Comment.Modified Then
                    blRet = True
                ElseIf m_Ranges IsNot Nothing AndAlso m_Ranges.Modified Then
                    blRet = True
                Else
                    blRet = False
                End If
            End If
            Return blRet
        End Get
    End Property
    '**************************************************
    ' AssocItem
    '
    ' Returns     : The Associated Item
    ' Arguments   : The Requested Item Type
    ' Description : Return an associated data item
    '**************************************************
    Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem
        ' The currency is looked up from the CURRENCY field and the comment from COMMID; each is
        ' cached in its member field, so later calls reuse the same object until it is freed.
        Select Case typeOfData
            Case DataTypes.PSFDT_CURRENCY
                Return GetCurrencyDataItem(m_Currency, FieldIndices.ciCurrency)
            Case DataTypes.PSFDT_COMMENT
                Return GetCommentDataItem(m_Comment, FieldIndices.ciCommId, True)
            Case Else
                Return MyBase.AssocItem(typeOfData)
        End Select
    End Function

    '**************************************************
    ' AssocList
    '
    ' Returns     : An Associated list
    ' Arguments   : typeOfData    The type of data item
    '                             required
    ' Description : Return an associated list
    '**************************************************
    Protected Overrides Function AssocList(typeOfData As DataTypes) As IPSFNetDataList
        ' Both lists are created on first request and then returned from their member fields.
        Select Case typeOfData
            Case DataTypes.PSFDT_DOCUMENT
                Return __GetDocs()
            Case DataTypes.PSFDT_DOCTYPERANGE
                Return __GetRanges()
            Case Else
                Return MyBase.AssocList(typeOfData)
        End Select
    End Function
    '**************************************************
    ' _OnValueSet
    '
    ' Arguments   : Sender    The object triggering the
    '                         event
    '               e         The event arguments
    ' Description : After value set
    '**************************************************
    Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles MyBase.ValueSet
        ' Runs after any field is set and adjusts stored values or drops cached children that
        ' depend on the changed field.
        Select Case CType(e.FieldIndex, FieldIndices)
            Case FieldIndices.ciCurrency
                ' A new currency code makes the cached currency item stale, so it is freed; the
                ' next AssocItem call looks it up again.
                Call FreeObject(m_Currency)

            Case FieldIndices.ciAccess
                ' ACCESS is converted to an integer and passed through AdjustValueRange with
                ' bounds 0 and 9 before it is stored back.
                ValueArray(FieldIndices.ciAccess) = CUtils.AdjustValueRange(CUtils.VarAsInt(ValueArray(FieldIndices.ciAccess)), 0, 9)

            Case FieldIndices.ciInputAllowed
                ' Whatever value was written, INPUTALLOWED is stored back as "Y" if VarAsBool
                ' reads it as true, otherwise as "N"; for example, True is stored as "Y".
                If CUtils.VarAsBool(ValueArray(FieldIndices.ciInputAllowed)) Then
                    ValueArray(FieldIndices.ciInputAllowed) = "Y"
                Else
                    ValueArray(FieldIndices.ciInputAllowed) = "N"
                End If

            Case FieldIndices.ciChkMinBal,
                 FieldIndices.ciChkMaxBal
                ' Both balance-check flags go through the same integer conversion and
                ' AdjustValueRange with bounds 0 and 2, using the index from the event arguments.
                ValueArray(e.FieldIndex) = CUtils.AdjustValueRange(CUtils.VarAsInt(ValueArray(e.FieldIndex)), 0, 2)

            Case FieldIndices.ciCommId
                ' A changed comment id points at a different comment, so the cached one is
                ' unmonitored and freed; AssocItem then loads the right one.
                MonitorChildPropertyChanged(m_Comment, False)
                Call FreeObject(m_Comment)

        End Select
    End Sub
    '**************************************************
    ' GetChildXmlData
    '
    ' Arguments   : The xml parent and template
    '               option
    ' Description : Get any associated data.
    '**************************************************
    Protected Overrides Sub GetChildXmlData(xmlParent As System.Xml.XmlElement, forTemplate As Boolean)
        ' The item's XML carries its comment as child data; AssocItem creates the comment item if
        ' none is cached.
        Dim oCmt As IPSFSerialiseXml

        oCmt = CType(AssocItem(DataTypes.PSFDT_COMMENT), IPSFSerialiseXml)
        Call CUtils.AddInXml(xmlParent, oCmt.XmlData(forTemplate))
    End Sub
    '**************************************************
    ' __GetRanges
    '
    ' Returns     : Associated Ranges
    ' Description : Lazy instaniation of Ranges
    '**************************************************
    Private Function __GetRanges() As IPSFNetDataList
        ' The ranges list is created once and preloaded (PreCache), keyed to this item's DOCTYPE.
        If m_Ranges Is Nothing Then
            Try
                m_Ranges = NewDataList(GetType(PSFCL_DocumentTypeRanges))
                m_Ranges.PreCache = True
                ' An item with no stored row gets the predicate 1=0, which matches no rows, so its
                ' list starts empty.
                If Not IsDataExisting Then
                    m_Ranges.Key = "1=0"
                Else
                    ' DOCTYPE may not be loaded yet; it is fetched first so the key predicate can
                    ' be built from it.
                    If Not FieldHasValue(FieldIndices.ciDocType) Then
                        Call LoadData(FieldIndices.ciDocType)
                    End If
                    m_Ranges.Key = "[DOCTYPE]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciDocType))
                End If
            Catch ex As Exception
                Call CUtils.TraceException(ex)
                ' On failure the half-built list is freed, so this call returns Nothing and the
                ' next call tries again.
                Call FreeObject(m_Ranges)
            Finally
                ' Runs on success and on failure, so a newly built list is monitored, and its
                ' changes then reach IsModified.
                Call MonitorChildPropertyChanged(m_Ranges, True)
            End Try
        End If
        Return m_Ranges
    End Function

    '**************************************************
    ' __GetDocs
    '
    ' Returns     : Associated Documents
    ' Description : Lazy instaniation of Documents
    '**************************************************
    Private Function __GetDocs() As IPSFNetDataList
        ' The documents list is not preloaded and is capped at 1000 items, since one type may own
        ' many documents; it is not monitored, so document changes do not mark the type as
        ' modified.
        If m_Docs Is Nothing Then
            Try
                m_Docs = NewDataList(GetType(PSFCL_Documents))
                m_Docs.PreCache = False
                m_Docs.MaxSize = 1000

                If Not IsDataExisting Then
                    ' As with the ranges, 1=0 keeps the list empty for an item with no stored row.
                    m_Docs.Key = "1=0"
                Else
                    If Not FieldHasValue(FieldIndices.ciDocType) Then
                        Call LoadData(FieldIndices.ciDocType)
                    End If
                    m_Docs.Key = "[DOCTYPE]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciDocType))
                End If
            Catch ex As Exception
                ' On failure the list is traced and freed, so the caller receives Nothing and a
                ' later call retries.
                Call CUtils.TraceException(ex)
                Call FreeObject(m_Docs)
            End Try
        End If

        Return m_Docs
    End Function

    ''' <summary>
    ''' The shared helpers below answer field questions without an instance, using FieldCount and
    ''' MyFieldDefinitions.
    ''' </summary>
    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property
    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property
    Public Shared Function GetFieldName(fieldIndex As Integer) As String
        ' An index outside 0 to FieldCount-1 returns "??" instead of throwing.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return "??"
        End If
        Return MyFieldDefinitions(fieldIndex).Field
    End Function
    ''' <summary>
    ''' A case-insensitive linear search; for example "title" returns 12 (ciTitle), and a name that
    ''' does not match returns -1.
    ''' </summary>
    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        Dim nIndex As Integer

        For nIndex = 0 To FieldCount - 1
            If String.Compare(MyFieldDefinitions(nIndex).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return nIndex
            End If
        Next
        Return -1
    End Function
    Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
        ' An unknown index is reported as read-only, so callers will not try to write to it.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return True
        End If
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function
    Public Shared Function GetFieldType(fieldIndex As Integer) As MELRETIXDataItemBase.ItemDataTypes
        ' An unknown index is reported as a string field.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return MELRETIXDataItemBase.ItemDataTypes.dtString
        End If
        Return MyFieldDefinitions(fieldIndex).Type
    End Function
    Public Shared ReadOnly Property ItemDataType As DataTypes
        Get
            Return DataTypes.PSFDT_DOCTYPE
        End Get
    End Property
End Class
#End Region

#Region ".... Document Types Collection"
''' <summary>Document Type List.</summary>
<ComVisible(False)>
Public Class PSFCL_DocumentTypes
    Inherits MELRETIXDataListBase

    ''' <summary>
    ''' Loads document type rows into PSFCI_DocumentType items, optionally preloading a fixed set of
    ''' their columns.
    ''' </summary>
    Public Sub New()
    End Sub
    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_DocumentType)
        End Get
    End Property

    ''' <summary>
    ''' Runs only while the list is not yet loaded; the list is emptied before the query is built.
    ''' </summary>
    Protected Overrides Sub LoadData()
        If Not ListHasBeenLoaded Then
            Try
                ' Initialise.
                SetListSizeToZero()

                Using h As New MelretixSqlHelper(TheDatabase)
                    h.AddStatement()
                    h.NoTableLocks = True

                    ' A MaxSize of zero or less means the row count is not limited.
                    If MaxSize > 0 Then
                        h.SetLimit(MaxSize)
                    End If
                    h.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_DTYP))
                    ' DOCTYPE is always the first selected column, so it is read as rs.GetValue(0)
                    ' below.
                    h.AddField("[DOCTYPE]")

                    ' The purchase and distribution modes each restrict the list to a fixed set of
                    ' type codes, passed as query parameters; any other mode adds no restriction.
                    Select Case TheAppMode
                        Case MELRETIXNetSystem.AppModes.APPMODE_PURCH
                            h.AddStatementPredicate(String.Format("[DOCTYPE] IN ({0},{1},{2},{3},{4},{5},{6})", _
                                                                  h.AddParameter("GRN"),
                                                                  h.AddParameter("IDC"),
                                                                  h.AddParameter("INV"),
                                                                  h.AddParameter("PORD"),
                                                                  h.AddParameter("REQ"),
                                                                  h.AddParameter("PRTN"),
                                                                  h.AddParameter("PCRD")
                                                                  ))

                        Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                            h.AddStatementPredicate(String.Format("[DOCTYPE] IN ({0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10})", _
                                                                  h.AddParameter("ICHG"),
                                                                  h.AddParameter("IREQ"),
                                                                  h.AddParameter("ISSU"),
                                                                  h.AddParameter("QUOT"),
                                                                  h.AddParameter("SINV"),
                                                                  h.AddParameter("SORD"),
                                                                  h.AddParameter("SCRD"),
                                                                  h.AddParameter("SHIP"),
                                                                  h.AddParameter("SRTN"),
                                                                  h.AddParameter("ICRD"),
                                                                  h.AddParameter("IRTN")
                                                                  ))

                    End Select

                    ' A key set on the list is added as a further predicate alongside any mode
                    ' filter.
                    If KeyHasBeenSet Then
                        Call h.AddStatementPredicate(TheKey)
                    End If

                    ' A custom order from ListOrderSql takes priority; otherwise rows are ordered
                    ' by DOCTYPE.
                    If String.IsNullOrWhiteSpace(ListOrderSql) = False Then
                        Call h.AddOrder(ListOrderSql)
                    Else
                        Call h.AddOrder("[DOCTYPE]")
                    End If

                    ' The preload column order must match the GetValue positions below: TITLE 1,
                    ' DOCCOUNT 2, then, only when the app mode is 0, ACCESS 3 through SHOWTURNOVER
                    ' 12.
                    If PreCache Then
                        h.AddField("[TITLE],[DOCCOUNT]")

                        If CInt(TheAppMode) = 0 Then
                            h.AddField("[ACCESS],[CALCDISCOUNTS],[CURRENCY],[DETAILSTATUS],[INPUTALLOWED],[RANGETYPE],[REGISTER],[REVERSAL],[REVERSALN],[SHOWTURNOVER]")
                        End If
                    End If

                    ' A data-access object is made from the session's connection string; the Using
                    ' blocks close the reader and the connection when the loop ends.
                    Using TheDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                        Using rs As IDalDataReader = TheDal.GetReader(h)

                            ' The list is marked loaded before the rows are read; the second call
                            ' after the Try block means a failed query still leaves it marked
                            ' loaded, so it is not retried.
                            MarkListAsLoaded()
                            ' HasRows is rechecked on each pass, and the loop ends when Read
                            ' returns False.
                            Do While rs.HasRows
                                If Not rs.Read Then
                                    Exit Do
                                End If

                                ' Each row adds an item whose first key slot holds the row's
                                ' DOCTYPE; CreateListItem later turns that slot into the item's
                                ' key field.
                                AddNewItemToList().KeyData(0) = rs.GetValue(0)
                                If PreCache Then
                                    ' InitValue fills in the preloaded fields, so later reads of
                                    ' those fields need not query the table again.
                                    With LastItemInList()
                                        .InitValue(PSFCI_DocumentType.FieldIndices.ciTitle, rs.GetValue(1))
                                        .InitValue(PSFCI_DocumentType.FieldIndices.ciDocCount, rs.GetValue(2))

                                        ' Must use the same app-mode test as the column list
                                        ' above, or GetValue(3) onward would read columns that
                                        ' were never selected.
                                        If CInt(TheAppMode) = 0 Then

                                            .InitValue(PSFCI_DocumentType.FieldIndices.ciAccess, rs.GetValue(3))
                                            .InitValue(PSFCI_DocumentType.FieldIndices.ciCalcDiscounts, rs.GetValue(4))
                                            .InitValue(PSFCI_DocumentType.FieldIndices.ciCurrency, rs.GetValue(5))
                                            .InitValue(PSFCI_DocumentType.FieldIndices.ciDetailStatus, rs.GetValue(6))
                                            .InitValue(PSFCI_DocumentType.FieldIndices.ciInputAllowed, rs.GetValue(7))
                                            .InitValue(PSFCI_DocumentType.FieldIndices.ciRangeType, rs.GetValue(8))
                                            .InitValue(PSFCI_DocumentType.FieldIndices.ciRegister, rs.GetValue(9))
                                            .InitValue(PSFCI_DocumentType.FieldIndices.ciReversal, rs.GetValue(10))
                                            .InitValue(PSFCI_DocumentType.FieldIndices.ciReversalN, rs.GetValue(11))
                                            .InitValue(PSFCI_DocumentType.FieldIndices.ciShowTurnover, rs.GetValue(12))
                                        End If

                                    End With
                                End If
                            Loop
                        End Using
                    End Using
                End Using

            Catch ex As Exception
                ' Query and read failures are traced and swallowed, leaving whatever rows were
                ' read before the failure.
                Call CUtils.TraceException(ex)
            End Try

            Call MarkListAsLoaded()
        End If
    End Sub
    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        Dim oItem As IPSFNetDataItem

        ' A new item takes its DOCTYPE from key slot 0 of the list entry at the given index.
        oItem = New PSFCI_DocumentType()
        Call InitialiseItemKeyField(oItem, PSFCI_DocumentType.FieldIndices.ciDocType, index, 0)

        Return oItem
    End Function
    ''' <summary>
    ''' Items created through this list start with ACCESS 3, INPUTALLOWED "Y" and RANGETYPE "A";
    ''' these values are set through InitValue.
    ''' </summary>
    Private Shared Sub PSFCL_DocumentTypes_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles MyBase.SetItemDefaults
        Dim oItem As IPSFNetDataItem

        oItem = e.DataItem
        oItem.InitValue(PSFCI_DocumentType.FieldIndices.ciAccess, 3)
        oItem.InitValue(PSFCI_DocumentType.FieldIndices.ciInputAllowed, "Y")
        oItem.InitValue(PSFCI_DocumentType.FieldIndices.ciRangeType, "A")

    End Sub
End Class

#End Region

#Region ".... Document Indices"


''' <summary>Index MnDocumentIndexList::index value.</summary>
<ComVisible(False)>
Public Class PSFCI_IndexValue
    Inherits MELRETIXDataItemBase

    ''' <summary>
    ''' Positions into the MyFieldDefinitions array below; FieldCount (4) is the number of fields.
    ''' </summary>
    <ComVisible(False)>
    Public Enum FieldIndices As Integer
        ciId = 0
        ciKeyName
        ciKeyValue
        ciTitle
        FieldCount
    End Enum

    Friend Const MyType As DataTypes = DataTypes.PSFDT_INDEXVALUE
    ''' <summary>
    ''' Fields of a row in D_KEYVALUES, in the same order as FieldIndices.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = {
        New DataItemFieldDefinition("ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 0, True, 0, False, True),
        New DataItemFieldDefinition("KEYNAME", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 0, True, -12, True, True),
        New DataItemFieldDefinition("KEYVALUE", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 0, True, 18, True, False),
        New DataItemFieldDefinition("TITLE", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, 40, True, False)
    }
    '**************************************************
    ' PSFCI_IndexValue.New
    '
    ' Description : Custom Instance Initialisation
    '**************************************************
    Public Sub New()
    End Sub
    '**************************************************
    ' LoadData
    '
    ' Returns     :
    ' Arguments   :
    ' Description : Custom data loader
    '**************************************************
    Protected Overrides Sub LoadData(index As Integer)
        ' Uses the same loading rules as the document type item: no fetch when new or unavailable,
        ' a new state when there is no key, and group 1 in place of a group of zero or less.
        If TheCurrentState = DataStates.PSFDS_NEW OrElse TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then
            Exit Sub
        End If
        If KeyHasBeenSet = False Then
            TheCurrentState = DataStates.PSFDS_NEW
            Exit Sub
        End If
        Try
            Dim nQueryList As Integer = MyFieldDefinitions(index).Query
            If nQueryList <= 0 Then
                If TheStateHasBeenTested Then
                    Exit Sub
                End If
                nQueryList = 1
            End If
            Using h As New MelretixSqlHelper(TheDatabase)
                h.AddStatement()
                h.NoTableLocks = True
                ' The single-row query reads D_KEYVALUES, filtered by TheKey, without table locks.
                h.AddTable("[D_KEYVALUES]")
                h.SetLimit(1)
                Call h.AddStatementPredicate(TheKey)
                OnLoadData(nQueryList, h)
            End Using
        Catch ex As Exception
            ' A failed load is traced and sets the error state.
            Call CUtils.TraceException(ex)
            TheCurrentState = DataStates.PSFDS_ERROR
        End Try
    End Sub
    '**************************************************
    ' SetKeyFromData
    '
    ' Description : Overriden KeyFromData
    '**************************************************
    Protected Overrides Sub SetKeyFromData()
        ' ID is preferred and used unquoted; for example, ID 42 gives [ID]=42. Without an ID the
        ' KEYNAME and KEYVALUE pair is used, both quoted with QuoteForSQL; with neither the key is
        ' empty.
        If FieldHasValue(FieldIndices.ciId) Then
            TheKey = "[ID]=" & FieldValueAsString(FieldIndices.ciId)
        ElseIf FieldHasValue(FieldIndices.ciKeyName) Then
            TheKey = String.Format("[KEYNAME]={0} AND [KEYVALUE]={1}",
                                   CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciKeyName)),
                                   CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciKeyValue)))
        Else
            TheKey = String.Empty
        End If
    End Sub
    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property
    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property
    Public Shared Function GetFieldName(fieldIndex As Integer) As String
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return "??"
        End If
        Return MyFieldDefinitions(fieldIndex).Field
    End Function
    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        Dim nIndex As Integer

        For nIndex = 0 To FieldCount - 1
            If String.Compare(MyFieldDefinitions(nIndex).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return nIndex
            End If
        Next
        Return -1
    End Function
    Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return True
        End If
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function
    Public Shared Function GetFieldType(fieldIndex As Integer) As MELRETIXDataItemBase.ItemDataTypes
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return MELRETIXDataItemBase.ItemDataTypes.dtString
        End If
        Return MyFieldDefinitions(fieldIndex).Type
    End Function
    Public Shared ReadOnly Property ItemDataType As DataTypes
        Get
            Return DataTypes.PSFDT_INDEXVALUE
        End Get
    End Property
End Class

#End Region

#Region ".... Index Values Collection"


''' <summary>Document Index Template list.</summary>
<ComVisible(False)>
Public Class PSFCL_IndexValues
    Inherits MELRETIXDataListBase

    ''' <summary>
    ''' Loads every D_KEYVALUES row, or only those matching the list's key, with all four columns
    ''' each time.
    ''' </summary>
    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_IndexValue)
        End Get
    End Property

    Protected Overrides Sub LoadData()
        If Not ListHasBeenLoaded Then
            Try
                ' Initialise.
                SetListSizeToZero()

                Using h As New MelretixSqlHelper(TheDatabase)
                    h.AddStatement()
                    h.NoTableLocks = True

                    ' Rows are limited only when MaxSize is positive.
                    If MaxSize > 0 Then
                        h.SetLimit(MaxSize)
                    End If

                    h.AddTable("[D_KEYVALUES]")

                    ' The column order must match the KeyData slots 0 to 3 filled in below.
                    h.AddField("[ID],[KEYNAME],[KEYVALUE],[TITLE]")

                    If KeyHasBeenSet Then
                        Call h.AddStatementPredicate(TheKey)
                    End If

                    If String.IsNullOrWhiteSpace(ListOrderSql) = False Then
                        Call h.AddOrder(ListOrderSql)
                    Else
                        ' With no custom order, rows are sorted by key name and then by key value.
                        Call h.AddOrder("[KEYNAME],[KEYVALUE]")
                    End If

                    Using TheDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                        Using rs As IDalDataReader = TheDal.GetReader(h)

                            ' As in the document type list, the list is marked loaded before and
                            ' after reading, so a failed query is not repeated.
                            MarkListAsLoaded()
                            Do While rs.HasRows
                                If Not rs.Read Then
                                    Exit Do
                                End If

                                ' All four columns go into key data, and CreateListItem copies
                                ' them into the item's fields.
                                With AddNewItemToList()
                                    ' Add List Key Field.
                                    .KeyData(0) = rs.GetValue(0)
                                    .KeyData(1) = rs.GetValue(1)
                                    .KeyData(2) = rs.GetValue(2)
                                    .KeyData(3) = rs.GetValue(3)

                                End With
                            Loop
                        End Using
                    End Using
                End Using

            Catch ex As Exception
                Call CUtils.TraceException(ex)
            End Try

            Call MarkListAsLoaded()
        End If
    End Sub
    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        Dim oItem As IPSFNetDataItem

        oItem = New PSFCI_IndexValue()
        ' Key slot numbers equal field positions here, so each of ID, KEYNAME, KEYVALUE and TITLE
        ' is copied from the slot with the same number.
        Call InitialiseItemKeyField(oItem, PSFCI_IndexValue.FieldIndices.ciId, index, PSFCI_IndexValue.FieldIndices.ciId)
        Call InitialiseItemKeyField(oItem, PSFCI_IndexValue.FieldIndices.ciKeyName, index, PSFCI_IndexValue.FieldIndices.ciKeyName)
        Call InitialiseItemKeyField(oItem, PSFCI_IndexValue.FieldIndices.ciKeyValue, index, PSFCI_IndexValue.FieldIndices.ciKeyValue)
        Call InitialiseItemKeyField(oItem, PSFCI_IndexValue.FieldIndices.ciTitle, index, PSFCI_IndexValue.FieldIndices.ciTitle)

        Return oItem
    End Function
End Class

#End Region
