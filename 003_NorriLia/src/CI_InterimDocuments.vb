' Maps rows of the M_INTERIMDOC table to data items (PSFCI_InterimDocument) and to lists of them
' (PSFCL_InterimDocuments). An item loads its fields lazily: LoadData builds a one-row query from
' the key that SetKeyFromData derives from the ID. The related document, comment, nominal and
' account items are fetched on demand by AssocItem and cached in private fields, and the detail
' lines are cached by __GetDetails, keyed on this row's ID. When a reference field is set, the
' ValueSet handler drops the matching cached item, and clearing the data releases them all. The
' list reads ID, TYPE and DOCNUM for each row, plus the other columns when PreCache is set, and
' CreateListItem seeds each item from those key columns.
Option Strict On
Option Explicit On

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCI_InterimDocument
    Inherits MELRETIXDataItemBase

    Friend Const MyType As DataTypes = DataTypes.PSFDT_INTERIMDOC
    ''' <summary>
    ''' The order of entries must match FieldIndices, because GetFieldName, IsFieldReadOnly,
    ''' GetFieldType and LoadData index this array with enum values. For example, ciCommId (10)
    ''' reads the COMMID entry, and the 13 entries match FieldCount = 13.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
      {New DataItemFieldDefinition("ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, , , , 0, True, , True, True), _
       New DataItemFieldDefinition("TYPE", MELRETIXDataItemBase.ItemDataTypes.dtString, , , , 0, True, -4, True, False), _
       New DataItemFieldDefinition("DOCNUM", MELRETIXDataItemBase.ItemDataTypes.dtInteger, , , , 0, True, , True, False), _
       New DataItemFieldDefinition("DOCDATE", MELRETIXDataItemBase.ItemDataTypes.dtDate, , , , 1, False, , False, False), _
       New DataItemFieldDefinition("USERID", MELRETIXDataItemBase.ItemDataTypes.dtString, , , , 1, False, 24, False, False), _
       New DataItemFieldDefinition("AUTHUSER", MELRETIXDataItemBase.ItemDataTypes.dtString, , , , 1, False, 24, False, False), _
       New DataItemFieldDefinition("AUTHSTATUS", MELRETIXDataItemBase.ItemDataTypes.dtString, , , , 1, False, 12, False, False), _
       New DataItemFieldDefinition("INFO1", MELRETIXDataItemBase.ItemDataTypes.dtString, , , , 1, False, 30, False, False), _
       New DataItemFieldDefinition("ACCDOC_ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, , , , 1, False, , False, False), _
       New DataItemFieldDefinition("CLOSED", MELRETIXDataItemBase.ItemDataTypes.dtBoolean, , , , 1, False, , False, False), _
       New DataItemFieldDefinition("COMMID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, , , , 2, True, , True, True), _
       New DataItemFieldDefinition("NOMINAL_ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, , , , 1, False, , False, False), _
       New DataItemFieldDefinition("ACCOUNT_ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, , , , 1, False, , False, False)}
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum FieldIndices
        ciId
        ciType
        ciDocNum
        ciDocDate
        ciUserId
        ciAuthUser
        ciAuthStatus
        ciInfo1
        ciAccDocId
        ciClosed
        ciCommId
        ciNominalId
        ciAccountId
        FieldCount
    End Enum

    ''' <summary>
    ''' Items in the new or unavailable state are never loaded. An item with no key is switched to
    ''' the new state instead of querying. Otherwise one row is fetched and handed to OnLoadData,
    ''' and any exception is traced and turns the state into error instead of propagating.
    ''' </summary>
    Protected Overrides Sub LoadData(ByVal index As Integer)
        If TheCurrentState <> DataStates.PSFDS_NEW AndAlso _
           TheCurrentState <> DataStates.PSFDS_UNAVAILABLE Then
            If Not KeyHasBeenSet Then
                TheCurrentState = DataStates.PSFDS_NEW
            Else
                Try
                    Dim fieldPos As Integer = MyFieldDefinitions(index).Query
                    ' A field whose definition has a non-positive query value needs no load once
                    ' the state has been tested. Before that, the value 1 (ciType) is used so that
                    ' a query against the table still runs.
                    If fieldPos <= 0 Then
                        If TheStateHasBeenTested Then Exit Sub
                        fieldPos = FieldIndices.ciType
                    End If
                    Using sqlHelper As New MelretixSqlHelper(TheDatabase)
                        ' Always load from the documents table
                        sqlHelper.AddStatement()
                        sqlHelper.NoTableLocks = True
                        sqlHelper.AddTable("[M_INTERIMDOC]")
                        ' At most one row is fetched, and it is filtered by TheKey, e.g. "[ID]=42"
                        ' from SetKeyFromData.
                        sqlHelper.SetLimit(1)
                        sqlHelper.AddStatementPredicate(TheKey)
                        OnLoadData(fieldPos, sqlHelper)
                    End Using
                Catch ex As Exception
                    CUtils.TraceException(ex)
                    TheCurrentState = DataStates.PSFDS_ERROR
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the row predicate from the ID, e.g. ID 42 gives "[ID]=42". Without an ID the key is
    ''' emptied.
    ''' </summary>
    Protected Overrides Sub SetKeyFromData()
        If FieldHasValue(FieldIndices.ciId) Then
            TheKey = "[ID]=" & FieldValueAsString(FieldIndices.ciId)
        Else
            TheKey = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' After the base copy, the comment reference is reset to 0 so the copy does not point at the
    ''' source's comment. Each of the source's detail lines is then copied into a new line in this
    ''' item's own details list. A Nothing source copies nothing.
    ''' </summary>
    Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
        If sourceDataItem IsNot Nothing Then
            MyBase.OnCopyData(sourceDataItem)
            ' Clear the comment reference
            ValueArray(FieldIndices.ciCommId) = CInt(0)
            ' Also copy all the lines
            Dim srcDetails As IPSFNetDataList = sourceDataItem.AssocList(DataTypes.PSFDT_INTERIMDET)
            If srcDetails.Count > 0 Then
                For i As Integer = 0 To (srcDetails.Count - 1)
                    __GetDetails().AddNew.CopyData(srcDetails.Item(i))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Caches for related items and the detail list. Each stays Nothing until first requested, and
    ''' is released by the ValueSet handler when its ID field changes and by the DataCleared
    ''' handler.
    ''' </summary>
    Private m_AccDoc As IPSFNetDataItem
    Private m_Comment As IPSFNetDataItem
    Private m_Nominal As IPSFNetDataItem
    Private m_Account As IPSFNetDataItem
    Private m_Details As IPSFNetDataList
    ''' <summary>
    ''' Deleting the document marks every detail line deleted, creating the details list if needed.
    ''' The comment is marked only if it has already been loaded into m_Comment.
    ''' </summary>
    Private Sub PSFCI_InterimDocument_OnMarkDeleted(ByVal Sender As Object, ByVal e As EventArgs) Handles Me.MarkedAsDeleted
        '' Mark all lines, comment for deletion
        __GetDetails().MarkAllDeleted()
        If m_Comment IsNot Nothing Then m_Comment.MarkDeleted()
    End Sub

    ''' <summary>
    ''' Change monitoring on the details and comment is switched off before they are released,
    ''' mirroring the monitoring switched on when they are created.
    ''' </summary>
    Private Sub PSFCI_InterimDocument_OnClearData(ByVal Sender As Object, ByVal e As EventArgs) Handles Me.DataCleared
        ' Clear All details, comments and references
        MonitorChildPropertyChanged(m_Details, False)
        MonitorChildPropertyChanged(m_Comment, False)
        FreeObject(m_Details)
        FreeObject(m_AccDoc)
        FreeObject(m_Comment)
        FreeObject(m_Nominal)
        FreeObject(m_Account)
    End Sub

    ''' <summary>
    ''' Besides the item's own fields, the item counts as modified if the detail list or the comment
    ''' has changes. Only children already loaded are checked, so this never fetches them.
    ''' </summary>
    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get
            If MyBase.IsModified Then Return True
            If (m_Details IsNot Nothing) AndAlso m_Details.Modified Then Return True
            If m_Comment IsNot Nothing AndAlso m_Comment.Modified Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Each related item comes from a base helper that receives the cache field and the index of
    ''' the field holding the related ID. The account lookup also receives the nominal field, which
    ''' is why a nominal change drops the cached account.
    ''' </summary>
    Protected Overrides Function AssocItem(ByVal typeOfData As NorriLia.DataTypes) As NorriLia.IPSFNetDataItem
        Select Case typeOfData
            Case DataTypes.PSFDT_DOCUMENT
                Return GetDocumentDataItem(m_AccDoc, Integer.MinValue, Integer.MinValue, FieldIndices.ciAccDocId)
            Case DataTypes.PSFDT_COMMENT
                Return GetCommentDataItem(m_Comment, FieldIndices.ciCommId, True)
            Case DataTypes.PSFDT_NOMINAL
                Return GetNominalDataItem(m_Nominal, Integer.MinValue, FieldIndices.ciNominalId, False)
            Case DataTypes.PSFDT_ACCOUNT
                Return GetAccountDataItem(m_Account, Integer.MinValue, Integer.MinValue, Integer.MinValue, FieldIndices.ciAccountId, FieldIndices.ciNominalId)
            Case Else
                Return MyBase.AssocItem(typeOfData)
        End Select
    End Function
    Protected Overrides Function AssocList(ByVal typeOfData As NorriLia.DataTypes) As NorriLia.IPSFNetDataList
        Select Case typeOfData
            Case DataTypes.PSFDT_INTERIMDET
                Return __GetDetails()
            Case Else
                Return MyBase.AssocList(typeOfData)
        End Select
    End Function

    ''' <summary>
    ''' Dropping the cache when a reference ID changes makes the next AssocItem call fetch the item
    ''' for the new ID. Changing NOMINAL_ID also drops the account, because the account lookup reads
    ''' that field. Setting CLOSED clears nothing.
    ''' </summary>
    Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles Me.ValueSet
        Select Case CType(e.FieldIndex, FieldIndices)
            Case FieldIndices.ciAccDocId
                FreeObject(m_AccDoc)
            Case FieldIndices.ciCommId
                MonitorChildPropertyChanged(m_Comment, False)
                FreeObject(m_Comment)
            Case FieldIndices.ciNominalId
                FreeObject(m_Nominal)
                FreeObject(m_Account)
            Case FieldIndices.ciAccountId
                FreeObject(m_Account)
            Case FieldIndices.ciClosed
        End Select
    End Sub

    ''' <summary>
    ''' The comment's XML is added first, then the detail lines, so asking for XML loads both
    ''' children if they are not cached.
    ''' </summary>
    Protected Overrides Sub GetChildXmlData(ByVal xmlParent As System.Xml.XmlElement, ByVal forTemplate As Boolean)
        ' Give comment and lines
        CUtils.AddInXml(xmlParent, CType(AssocItem(DataTypes.PSFDT_COMMENT), IPSFSerialiseXml).XmlData(forTemplate))
        CUtils.AddInXml(xmlParent, CType(AssocList(DataTypes.PSFDT_INTERIMDET), Global.NorriLia.IPSFSerialiseXml).XmlData(forTemplate))
    End Sub

    ''' <summary>
    ''' The list is created once and cached, with PreCache set so its lines load with all their
    ''' columns. A row not yet in the database gets the key "1=0", which matches no rows. For an
    ''' existing row the ID is loaded if missing, and ID 42 gives "[DOC_ID]=42". On any exception
    ''' the cache is reset to Nothing, and Nothing is returned.
    ''' </summary>
    Private Function __GetDetails() As IPSFNetDataList
        ' We will cache this
        If m_Details IsNot Nothing Then
            Return m_Details
        End If
        Try
            m_Details = NewDataList(GetType(PSFCL_InterimDetails))
            m_Details.PreCache = True
            If Not IsDataExisting Then
                m_Details.Key = "1=0"
            Else
                ' We need to get the data lines for this item
                If Not FieldHasValue(FieldIndices.ciId) Then LoadData(FieldIndices.ciId)
                m_Details.Key = "[DOC_ID]=" & FieldValueAsString(FieldIndices.ciId)
            End If
        Catch ex As Exception
            CUtils.TraceException(ex)
            m_Details = Nothing
        Finally
            ' This runs even after a failure, when m_Details is Nothing.
            MonitorChildPropertyChanged(m_Details, True)
        End Try
        Return m_Details
    End Function


#Region "Static definition"
    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return CInt(FieldIndices.FieldCount)
        End Get
    End Property
    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property
    ''' <summary>
    ''' Returns "??" for an index outside 0 to FieldCount - 1.
    ''' </summary>
    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        Dim s As String = "??"
        If (fieldIndex >= 0) AndAlso (fieldIndex < FieldCount) Then
            s = MyFieldDefinitions(fieldIndex).Field
        End If
        Return s
    End Function
    ''' <summary>
    ''' Matches the column name ignoring case, e.g. "docnum" returns 2, and returns -1 when no field
    ''' matches.
    ''' </summary>
    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        For pos As Integer = 0 To (FieldCount - 1)
            If String.Compare(MyFieldDefinitions(pos).Field, _
                    fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return pos
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Indexes out of range are reported as read-only.
    ''' </summary>
    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then Return True
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function
    ''' <summary>
    ''' Indexes out of range are reported as dtString.
    ''' </summary>
    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then Return ItemDataTypes.dtString
        Return MyFieldDefinitions(fieldIndex).Type
    End Function
    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return MyType
        End Get
    End Property
#End Region

End Class
''' <summary>
''' A list of interim documents from M_INTERIMDOC. Each row becomes a list entry holding its key
''' columns, and items are built from those entries by CreateListItem.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCL_InterimDocuments
    Inherits MELRETIXDataListBase

    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_InterimDocument)
        End Get
    End Property

    ''' <summary>
    ''' The list is emptied and loaded at most once while ListHasBeenLoaded stays false. MaxSize
    ''' limits the row count only when positive, and a custom ListOrderSql replaces the default
    ''' ordering by TYPE and DOCNUM.
    ''' </summary>
    Protected Overrides Sub LoadData()
        If Not ListHasBeenLoaded Then
            Try
                SetListSizeToZero()
                Using sqlHelper As New MelretixSqlHelper(TheDatabase)
                    sqlHelper.AddStatement()
                    sqlHelper.NoTableLocks = True
                    If MaxSize > 0 Then
                        sqlHelper.SetLimit(MaxSize)
                    End If
                    sqlHelper.AddTable("[M_INTERIMDOC]")
                    sqlHelper.AddField("[ID],[TYPE],[DOCNUM]")
                    If KeyHasBeenSet Then sqlHelper.AddStatementPredicate(TheKey)
                    If Not String.IsNullOrWhiteSpace(Me.ListOrderSql) Then
                        sqlHelper.AddOrder(ListOrderSql)
                    Else
                        sqlHelper.AddOrder("[TYPE],[DOCNUM]")
                    End If
                    ' The reader indexes 3 to 11 below rely on these nine columns following ID,
                    ' TYPE and DOCNUM in this order.
                    If PreCache Then
                        ' Load all the data for each item
                        sqlHelper.AddField("[DOCDATE],[USERID],[AUTHUSER],[AUTHSTATUS],[INFO1],[ACCDOC_ID],[CLOSED],[NOMINAL_ID],[ACCOUNT_ID]")
                    End If
                    Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                        Using dr As IDalDataReader = dal.GetReader(sqlHelper)
                            ' The list is marked loaded before rows are read, and again after the
                            ' Try, so it also counts as loaded when an exception occurred before
                            ' the reader opened.
                            MarkListAsLoaded()
                            While dr.HasRows AndAlso dr.Read
                                Dim newLine As DataListItem = AddNewItemToList()
                                ' Columns 0 to 2 become the entry's key data, which CreateListItem
                                ' later copies into the item's ID, TYPE and DOCNUM fields.
                                newLine.KeyData(CInt(PSFCI_InterimDocument.FieldIndices.ciId)) = dr.GetValue(0)
                                newLine.KeyData(CInt(PSFCI_InterimDocument.FieldIndices.ciType)) = dr.GetValue(1)
                                newLine.KeyData(CInt(PSFCI_InterimDocument.FieldIndices.ciDocNum)) = dr.GetValue(2)
                                If PreCache Then
                                    ' With PreCache, the remaining columns are stored on the entry
                                    ' just added, so items built from it need no further query for
                                    ' these fields.
                                    With LastItemInList()
                                        .InitValue(CInt(PSFCI_InterimDocument.FieldIndices.ciDocDate), dr.GetValue(3))
                                        .InitValue(CInt(PSFCI_InterimDocument.FieldIndices.ciUserId), dr.GetValue(4))
                                        .InitValue(CInt(PSFCI_InterimDocument.FieldIndices.ciAuthUser), dr.GetValue(5))
                                        .InitValue(CInt(PSFCI_InterimDocument.FieldIndices.ciAuthStatus), dr.GetValue(6))
                                        .InitValue(CInt(PSFCI_InterimDocument.FieldIndices.ciInfo1), dr.GetValue(7))
                                        .InitValue(CInt(PSFCI_InterimDocument.FieldIndices.ciAccDocId), dr.GetValue(8))
                                        .InitValue(CInt(PSFCI_InterimDocument.FieldIndices.ciClosed), dr.GetValue(9))
                                        .InitValue(CInt(PSFCI_InterimDocument.FieldIndices.ciNominalId), dr.GetValue(10))
                                        .InitValue(CInt(PSFCI_InterimDocument.FieldIndices.ciAccountId), dr.GetValue(11))
                                    End With
                                End If
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                CUtils.TraceException(ex)
            End Try
            MarkListAsLoaded()
        End If
    End Sub

    ''' <summary>
    ''' Builds an item for entry index, seeding ID, TYPE and DOCNUM from key columns 0, 1 and 2 as
    ''' stored by LoadData.
    ''' </summary>
    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        Dim itm As IPSFNetDataItem = New PSFCI_InterimDocument()
        InitialiseItemKeyField(itm, PSFCI_InterimDocument.FieldIndices.ciId, index, 0)
        InitialiseItemKeyField(itm, PSFCI_InterimDocument.FieldIndices.ciType, index, 1)
        InitialiseItemKeyField(itm, PSFCI_InterimDocument.FieldIndices.ciDocNum, index, 2)
        Return itm
    End Function

End Class
