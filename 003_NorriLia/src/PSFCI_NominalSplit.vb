''' <summary>
''' Represents one DD_NOMINALSPLIT row as a data item built on MELRETIXDataItemBase. Field metadata
''' lives in MyFieldDefinitions, addressed by FieldIndices, and the shared Class Fields members
''' answer name, type and read-only queries from that array. SetKeyFromData builds the SQL
''' predicate, either from ID or from document type, number, reference, nominal and account.
''' LoadData uses that key to fetch a single row through the base OnLoadData. Nominal, account and
''' commitment items are built lazily in AssocItem and cached in private fields, and the ValueSet,
''' DataCleared and MarkedAsDeleted handlers keep those caches in step by freeing them, or by
''' deleting the commitment along with the split.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCI_NominalSplit
    Inherits MELRETIXDataItemBase
    '#	PSFDT_NOMSPLIT	5014	PSFDF_VerifyOwner	_
    '	PSFDT_NOMSPLIT CHAR(4),	PSFDT_NOMSPLIT(ID,DETAILID,DOCTYPE,DOCNUM,REFNO,ACCOUNT,LEDGER,NOMINAL,RATE,TYPE,UPCOUNT,VALUE,NOMINALID,ACCOUNTID,DBID,AUTHUSER)	"DD_NOMINALSPLIT (NOMINAL_SPLIT_ID INT)"	VS_NominalSplit

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Enum FieldIndices As Integer
        ''' <summary>
        ''' Each value is the position of its field in MyFieldDefinitions, whose entries follow the
        ''' same order, so members and definitions must be reordered together; FieldCount must stay
        ''' one past the last index because every range check in the Class Fields region compares
        ''' against it.
        ''' </summary>
        ciId = 0
        ciDetailId = 1
        ciDocType = 2
        ciDocNum = 3
        ciRefNo = 4
        ciAccount = 5
        ciLedger = 6
        ciNominal = 7
        ciRate = 8
        ciType = 9
        ciUpCount = 10
        ciValue = 11
        ciNominalId = 12
        ciAccountId = 13
        ciDbId = 14
        ciAuthUser = 15
        ' Last
        FieldCount = 16
    End Enum

    ' Useful constant block
    Friend Const MyType As DataTypes = DataTypes.PSFDT_NOMSPLIT
    ' {ID, DetailID,DocType,DocNum,RefNo,Account,Ledger,Nominal,Rate,Type, _
    ' UpCount,Value,NominalID,AccountID,DBID,AuthUser}
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = { _
New DataItemFieldDefinition("ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, Nothing, "", "", 0, True, 0, True, True), _
 New DataItemFieldDefinition("DETAILID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, Nothing, "DETAIL_ID", "DETAIL_ID", 0, True, 0, True, True), _
 New DataItemFieldDefinition("DOCTYPE", MELRETIXDataItemBase.ItemDataTypes.dtString, Nothing, "", "", 0, True, 4, True, True), _
 New DataItemFieldDefinition("DOCNUM", MELRETIXDataItemBase.ItemDataTypes.dtInteger, Nothing, "", "", 0, True, 0, True, True), _
 New DataItemFieldDefinition("REFNO", MELRETIXDataItemBase.ItemDataTypes.dtInteger, Nothing, "", "", 0, True, 0, True, True), _
 New DataItemFieldDefinition("ACCOUNT", MELRETIXDataItemBase.ItemDataTypes.dtString, Nothing, "", "", 1, False, -12, False, False), _
 New DataItemFieldDefinition("LEDGER", MELRETIXDataItemBase.ItemDataTypes.dtString, Nothing, "", "", 1, False, -12, False, False), _
 New DataItemFieldDefinition("NOMINAL", MELRETIXDataItemBase.ItemDataTypes.dtString, Nothing, "", "", 1, False, -12, False, False), _
 New DataItemFieldDefinition("RATE", MELRETIXDataItemBase.ItemDataTypes.dtDecimal, Nothing, "", "", 1, False, 0, False, False), _
 New DataItemFieldDefinition("TYPE", MELRETIXDataItemBase.ItemDataTypes.dtString, Nothing, "", "", 1, False, -1, True, False), _
 New DataItemFieldDefinition("UPCOUNT", MELRETIXDataItemBase.ItemDataTypes.dtInteger, Nothing, "", "", 1, True, 0, False, True), _
 New DataItemFieldDefinition("VALUE", MELRETIXDataItemBase.ItemDataTypes.dtDecimal, Nothing, "", "", 1, False, 0, False, False), _
 New DataItemFieldDefinition("NOMINALID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, Nothing, "NOMINAL_ID", "NOMINAL_ID", 1, False, 0, False, False), _
 New DataItemFieldDefinition("ACCOUNTID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, Nothing, "ACCOUNT_ID", "ACCOUNT_ID", 1, False, 0, False, False), _
 New DataItemFieldDefinition("DBID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, Nothing, "NOMINAL_DB_ID", "NOMINAL_DB_ID", 1, False, 0, False, False), _
 New DataItemFieldDefinition("AUTHUSER", MELRETIXDataItemBase.ItemDataTypes.dtString, Nothing, "", "", 1, False, 24, False, False)}


    ''' <summary>
    ''' Loads the field at index from the database unless the item is new or unavailable; an item
    ''' with no key is switched to the new state rather than queried.
    ''' </summary>
    Protected Overrides Sub LoadData(ByVal index As Integer)
        If TheCurrentState <> DataStates.PSFDS_NEW AndAlso TheCurrentState <> DataStates.PSFDS_UNAVAILABLE Then
            If Not KeyHasBeenSet Then
                TheCurrentState = DataStates.PSFDS_NEW
            Else
                Try
                    ' Once the state has been tested, a field whose definition gives a query of
                    ' zero or less is not fetched. Before that, query 1 is run in its place, so an
                    ' untested item is always read at least once.
                    Dim thisQuery As Integer = MyFieldDefinitions(index).Query
                    If thisQuery <= 0 Then
                        If TheStateHasBeenTested Then
                            Return
                        Else
                            thisQuery = 1
                        End If
                    End If
                    ' The statement asks for at most one row of this company matching TheKey,
                    ' without table locks, and is handed to the base OnLoadData together with the
                    ' chosen query.
                    Using thisSQL = New MelretixSqlHelper(TheDatabase)
                        thisSQL.AddStatement()
                        thisSQL.NoTableLocks = True
                        thisSQL.AddTable("[DD_NOMINALSPLIT]")
                        thisSQL.SetLimit(1)
                        thisSQL.AddCompanyPredicate(TheCompany)
                        thisSQL.AddStatementPredicate(TheKey)
                        OnLoadData(thisQuery, thisSQL)
                    End Using
                Catch ex As Exception
                    ' Any failure, including one inside OnLoadData, is traced and leaves the item
                    ' in the error state instead of propagating.
                    TraceException(ex)
                    TheCurrentState = DataStates.PSFDS_ERROR
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds TheKey as an SQL predicate from the current values. ID wins when present; otherwise
    ''' document type and number, with reference number, nominal and account, pick out the row.
    ''' </summary>
    Protected Overrides Sub SetKeyFromData()
        If FieldHasValue(FieldIndices.ciId) Then
            TheKey = "[ID]=" & FieldValueAsInteger(FieldIndices.ciId)
        ElseIf FieldHasValue(FieldIndices.ciDocNum) AndAlso FieldHasValue(FieldIndices.ciDocType) Then
            ' Example: DOCTYPE INV, DOCNUM 12, REFNO 3, NOMINAL 4000 and no account give the
            ' quoted INV and 4000 in [DOCTYPE]=... AND [DOCNUM]=12 AND [REFNO]=3 AND [NOMINAL]=...
            ' AND [ACCOUNT] IS NULL; REFNO is read even when unset.
            TheKey = String.Format("[DOCTYPE]={0} AND [DOCNUM]={1} AND [REFNO]={2}",
                               QuoteForSQL(FieldValueAsString(FieldIndices.ciDocType)),
                               FieldValueAsInteger(FieldIndices.ciDocNum),
                               FieldValueAsInteger(FieldIndices.ciRefNo))
            If FieldHasValue(FieldIndices.ciNominal) Then
                TheKey &= " AND [NOMINAL]=" & QuoteForSQL(FieldValueAsString(FieldIndices.ciNominal))
            Else
                ' IS NULL is needed because an equality test against NULL never matches in SQL, so
                ' a split without a nominal or account would otherwise never be found.
                TheKey &= " AND [NOMINAL] IS NULL"
            End If
            If FieldHasValue(FieldIndices.ciAccount) Then
                TheKey &= " AND [ACCOUNT]=" & QuoteForSQL(FieldValueAsString(FieldIndices.ciAccount))
            Else
                TheKey &= " AND [ACCOUNT] IS NULL"
            End If
        Else
            ' Without ID, or without both document type and number, the key is cleared.
            TheKey = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' After the base copy, the source's commitment is copied into a fresh commitment item, so the
    ''' two splits do not share one object. If the source has no commitment, or it is not in the OK
    ''' state, nothing further is copied.
    ''' </summary>
    Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
        If Not sourceDataItem Is Nothing Then
            MyBase.OnCopyData(sourceDataItem)
            ' if source nomsplit also has a commitment then copy that too
            Dim otherCommitment = sourceDataItem.AssocItem(DataTypes.PSFDT_COMMITMENT)
            If otherCommitment IsNot Nothing AndAlso otherCommitment.State = DataStates.PSFDS_OK Then
                m_Commitment = NewDataItem(GetType(PSFCI_Commitment))
                m_Commitment.CopyData(otherCommitment)
            End If
        End If
    End Sub

    Private Sub PSFCI_NominalSplit_OnMarkDeleted(ByVal Sender As Object,
                                                 ByVal e As EventArgs) Handles Me.MarkedAsDeleted
        ' __GetCommitment is called first because it fills m_Commitment on demand; the State check
        ' then reads that cached item, so deleting the split also marks its commitment deleted.
        If __GetCommitment() IsNot Nothing AndAlso m_Commitment.State = DataStates.PSFDS_OK Then
            m_Commitment.MarkDeleted()
        End If
    End Sub

    Private Sub PSFCI_NominalSplit_OnClearData(ByVal Sender As Object,
                                               ByVal e As EventArgs) Handles Me.DataCleared
        ' Cached related items are dropped so the next AssocItem call rebuilds them from the new
        ' data.
        FreeObject(m_Commitment)
        FreeObject(m_Nominal)
        FreeObject(m_Account)
    End Sub

    ''' <summary>
    ''' Answers requests for related items, building and caching them in the private fields; types
    ''' not handled here, PSFDT_NOMINDEX included, fall through to the base class.
    ''' </summary>
    Protected Overrides Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem
        Select Case typeOfData
            Case DataTypes.PSFDT_NOMINAL
                Return Me.GetNominalDataItem(m_Nominal, FieldIndices.ciNominal, FieldIndices.ciNominalId, False)
            Case DataTypes.PSFDT_ACCOUNT
                Return Me.GetAccountDataItem(m_Account, FieldIndices.ciAccount,
                                             FieldIndices.ciLedger, FieldIndices.ciNominal, FieldIndices.ciAccountId, FieldIndices.ciNominalId)
            Case DataTypes.PSFDT_LEDGER
                If m_Nominal Is Nothing Then
                    ' The call is made to fill m_Nominal, and its return value is ignored. The
                    ' ledger is then taken from the nominal item, not from this split's LEDGER
                    ' field.
                    Me.GetNominalDataItem(m_Nominal, FieldIndices.ciNominal, FieldIndices.ciNominalId, False)
                End If
                Return m_Nominal.AssocItem(DataTypes.PSFDT_LEDGER)
            Case DataTypes.PSFDT_NOMINDEX
                ' Ignore
            Case DataTypes.PSFDT_DOCDETAIL
                ' Is the owner of right type and populated?
                If Me.Owner IsNot Nothing AndAlso Me.Owner.DataType = DataTypes.PSFDT_DOCDETAIL Then
                    ' The owner is returned only when it is a document detail; any other owner
                    ' yields Nothing.
                    Return Me.Owner
                Else
                    Return Nothing
                End If
            Case DataTypes.PSFDT_COMMITMENT
                Return Me.__GetCommitment()
        End Select
        Return MyBase.AssocItem(typeOfData)
    End Function

    ''' <summary>
    ''' Keeps the caches consistent with field changes. Each cache is freed when a field it was
    ''' built from changes, and AssocItem or __GetCommitment rebuilds it later.
    ''' </summary>
    Private Sub _OnValueSet(ByVal sender As Object, ByVal e As ValueSetEventArgs) Handles Me.ValueSet
        Select Case e.FieldIndex
            Case FieldIndices.ciType
                ' Only one char
                Me.ValueArray(e.FieldIndex) = VarIsOneOf(Me.ValueArray(e.FieldIndex), "PA", "P")
            Case FieldIndices.ciNominal, FieldIndices.ciNominalId
                ' need to revise
                FreeObject(m_Nominal)
                FreeObject(m_Account)
                FreeObject(m_Commitment)
            Case FieldIndices.ciAccount, FieldIndices.ciLedger, FieldIndices.ciAccountId
                ' Account fields feed the account lookup and the commitment's account but not the
                ' nominal item, so m_Nominal is kept.
                FreeObject(m_Account)
                FreeObject(m_Commitment)
        End Select
    End Sub

    ''' <summary>
    ''' Returns the cached commitment or builds one from the split's document type, number,
    ''' reference and nominal, adding account and nominal ID only when they are set. A split without
    ''' a nominal gets Nothing.
    ''' </summary>
    Private Function __GetCommitment() As IPSFNetDataItem
        If m_Commitment IsNot Nothing Then
            Return m_Commitment
        ElseIf Not FieldHasValue(FieldIndices.ciNominal) Then
            Return Nothing
        Else
            Try
                m_Commitment = NewDataItem(GetType(PSFCI_Commitment))
                m_Commitment.InitValue(PSFCI_Commitment.FieldIndices.ciDocType,
                                 FieldValueAsString(FieldIndices.ciDocType))
                m_Commitment.InitValue(PSFCI_Commitment.FieldIndices.ciDocNum,
                                 FieldValueAsInteger(FieldIndices.ciDocNum))
                m_Commitment.InitValue(PSFCI_Commitment.FieldIndices.ciRefNo,
                                 FieldValueAsInteger(FieldIndices.ciRefNo))
                m_Commitment.InitValue(PSFCI_Commitment.FieldIndices.ciNominal, _
                                 FieldValueAsString(FieldIndices.ciNominal))
                If FieldHasValue(FieldIndices.ciAccount) Then
                    m_Commitment.InitValue(PSFCI_Commitment.FieldIndices.ciAccount, _
                     FieldValueAsString(FieldIndices.ciAccount))
                End If
                If FieldHasValue(FieldIndices.ciNominalId) Then
                    m_Commitment.InitValue(PSFCI_Commitment.FieldIndices.ciNominalId, _
                     FieldValueAsInteger(FieldIndices.ciNominalId))
                End If

                ' Setting OK here is what OnCopyData and the delete handler test before they use
                ' the commitment.
                m_Commitment.State = DataStates.PSFDS_OK
            Catch ex As Exception
                TraceException(ex)
                ' On failure the cache stays empty, so a later call tries again.
                m_Commitment = Nothing
            End Try
            Return m_Commitment
        End If
    End Function

    ' Commitment to which we are linked
    Private m_Commitment As IPSFNetDataItem
    ''' <summary>
    ''' Caches for the nominal and account items, filled through AssocItem and freed by the ValueSet
    ''' and DataCleared handlers.
    ''' </summary>
    Private m_Nominal As IPSFNetDataItem
    Private m_Account As IPSFNetDataItem

#Region "Class Fields"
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

    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        ' Out-of-range indexes return ?? rather than throwing.
        Return If(fieldIndex < 0 OrElse fieldIndex >= FieldCount, "??", MyFieldDefinitions(fieldIndex).Field)
    End Function

    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        For thisIndex As Integer = 0 To FieldCount - 1
            ' Matching is ordinal and ignores case, so nominal finds index 7; an unknown name
            ' gives -1.
            If String.Compare(MyFieldDefinitions(thisIndex).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then Return thisIndex
        Next
        Return -1
    End Function

    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' Out-of-range indexes count as read-only, so an unknown field is never reported as
        ' writable.
        Return If(fieldIndex < 0 OrElse fieldIndex >= FieldCount, True,
                  MyFieldDefinitions(fieldIndex).Readonly)
    End Function

    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        ' Unknown indexes report dtString.
        Return If(fieldIndex < 0 OrElse fieldIndex >= FieldCount, ItemDataTypes.dtString,
                  MyFieldDefinitions(fieldIndex).Type)
    End Function
    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return MyType
        End Get
    End Property
#End Region

End Class
