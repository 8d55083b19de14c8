' Represents one document header row, read from either the live or the hold documents table, with
' each column exposed at a FieldIndices position described by MyFieldDefinitions. LoadData reads
' field values lazily, filtered by the key that SetKeyFromData builds from the ID, or from the
' type, number and company. AssocItem creates related records (period, currency, account, comment
' and others) on first request and caches them in private fields. The ValueSet handler frees the
' cached record that depends on a changed field, and the DataCleared handler frees them all. The
' detail lines and commitments are child lists keyed from this document's ID or type and number,
' and they are also built only on first request.
Option Strict On
Option Explicit On

'********************************************************************
'Description:   Document header object
'Path:          $/V6/Components/MELRETIXNetDataObjects
'$NoKeywords: $
'********************************************************************
Imports System.ComponentModel
Imports MELRETIXNetSystem

<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCI_Document
    Inherits MELRETIXDataItemBase

#Region " Public Enums "

    ''' <summary>
    ''' Each member's value is both its field's position in MyFieldDefinitions and its slot in the
    ''' base value array, so members and table entries must stay in the same order. FieldCount comes
    ''' last, so its value (33) is the number of real fields.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Enum FieldIndices
        ciId
        ciDocNum
        ciDocType
        ciAccount
        ciAmount
        ciDocDate
        ciDocPeriod
        ciDocYear
        ciInputDate
        ciInputTime
        ciNominal
        ciOpStatus
        ciReqDate
        ciUpCount
        ciLocation2
        ciAddress
        ciContact
        ciCurrency
        ciExtraCost
        ciLocation
        ciPerson
        ciSAmount
        ciSourceRef
        ciUserId
        ciUF1
        ciUF2
        ciUF3
        ciCommId
        ciNotes
        ciAuthUser
        ciAuthStatus
        ciPrevDate              ' ***** PREVIOUS USER-FIELD BASED *****
        ciPrevTime              ' ***** ON LATEST PREVIOUS RECORD *****
        FieldCount
    End Enum

#End Region

#Region " Private member variables "

    ''' <summary>
    ''' The cached related items below start as Nothing and are built by AssocItem on first use. The
    ''' ValueSet handler frees the item that depends on a changed field, and the DataCleared handler
    ''' frees them all.
    ''' </summary>
    Private _period As IPSFNetDataItem          'Period def
    Private _currency As IPSFNetDataItem        'Currency def
    Private _type As IPSFNetDataItem            'Document type def
    Private _account As IPSFNetDataItem         'Account def
    Private _location As IPSFNetDataItem        'Location def
    Private _location2 As IPSFNetDataItem       'Supply Location def
    Private _contact As IPSFNetDataItem         'Contact def
    Private _nominal As IPSFNetDataItem         'Nominal def
    Private _status As IPSFNetDataItem          'Status def
    Private _comment As IPSFNetDataItem         'Comment
    ''' <summary>
    ''' Built once by __GetDetails and reused until data is cleared; its Modified flag counts toward
    ''' IsModified.
    ''' </summary>
    Private _details As IPSFNetDataList         'Document details
    ''' <summary>
    ''' Built once by __GetCommitments, keyed by document type and number rather than by ID.
    ''' </summary>
    Private _commitments As IPSFNetDataList 'List of open commitments against this document
#End Region

#Region "Private Constants"

    Friend Const MyType As DataTypes = DataTypes.PSFDT_DOCUMENT

    ''' <summary>
    ''' Indexed by FieldIndices, so entry N describes field N. GetFieldName, GetFieldIndex,
    ''' IsFieldReadOnly, GetFieldType and LoadData all read their Field, Readonly, Type and Query
    ''' values from here.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = { _
     New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "D.ID", "D.ID", "D.ID", _
                                 0, True, 0, True, True), _
     New DataItemFieldDefinition("DOCNUM", ItemDataTypes.dtInteger, "", "", "", _
                                 1, True, 0, True, False), _
     New DataItemFieldDefinition("DOCTYPE", ItemDataTypes.dtString, "D.DOCTYPE", "D.DOCTYPE", "D.DOCTYPE", _
                                 1, True, -4, True, False), _
     New DataItemFieldDefinition("ACCOUNT", ItemDataTypes.dtString, Nothing, "D.ACCOUNT", Nothing, _
                                 1, False, -12, False, False), _
     New DataItemFieldDefinition("AMOUNT", ItemDataTypes.dtDecimal, Nothing, Nothing, "AMOUNT", _
                                 1, False, 0, False, False), _
     New DataItemFieldDefinition("DOCDATE", ItemDataTypes.dtDate, "", "", "", _
                                 1, False, 0, True, False), _
     New DataItemFieldDefinition("DOCPERIOD", ItemDataTypes.dtString, "D.PERIOD", "D.PERIOD", "D.PERIOD", _
                                 1, False, -4, True, False), _
     New DataItemFieldDefinition("DOCYEAR", ItemDataTypes.dtString, "D.YEARCODE", "D.YEARCODE", "D.YEARCODE", _
                                 1, False, -10, True, False), _
     New DataItemFieldDefinition("INPUTDATE", ItemDataTypes.dtDate, "D.INPUTDATE", "D.INPUTDATE", "D.INPUTDATE", _
                                 1, True, 0, True, True), _
     New DataItemFieldDefinition("INPUTTIME", ItemDataTypes.dtDate, "D.INPUTTIME", "D.INPUTTIME", "D.INPUTTIME", _
                                 1, True, 0, True, True), _
     New DataItemFieldDefinition("NOMINAL", ItemDataTypes.dtString, Nothing, "D.NOMINAL", "D.NOMINAL", _
                                 1, False, -12, False, False), _
     New DataItemFieldDefinition("OPSTATUS", ItemDataTypes.dtString, Nothing, "D.SOPSTATUS", "D.POPSTATUS", _
                                 1, False, -10, False, False), _
     New DataItemFieldDefinition("REQDATE", ItemDataTypes.dtDate, Nothing, "REQUIREDDATE", "REQUIREDDATE", _
                                 1, False, 0, False, False), _
     New DataItemFieldDefinition("UPCOUNT", ItemDataTypes.dtInteger, Nothing, "", "", _
                                 1, True, 0, True, True), _
     New DataItemFieldDefinition("LOCATION2", ItemDataTypes.dtString, Nothing, Nothing, "D.ACCOUNT", _
                                 1, False, -14, False, False), _
     New DataItemFieldDefinition("ADDRESS", ItemDataTypes.dtString, Nothing, Nothing, "ADDRESS", _
                                 2, False, 254, False, False), _
     New DataItemFieldDefinition("CONTACT", ItemDataTypes.dtString, Nothing, "D.CONTACTCODE", "D.CONTACTCODE", _
                                 2, False, -12, False, False), _
     New DataItemFieldDefinition("CURRENCY", ItemDataTypes.dtString, "D.CURRENCY", Nothing, Nothing, _
                                 2, False, 12, False, False), _
     New DataItemFieldDefinition("EXTRACOST", ItemDataTypes.dtDecimal, Nothing, "DELIVERYCOST", "SOURCINGCOST", _
                                 2, False, 0, False, False), _
     New DataItemFieldDefinition("LOCATION", ItemDataTypes.dtString, Nothing, "LOCATION", "LOCATION", _
                                 2, False, -14, False, False), _
     New DataItemFieldDefinition("PERSON", ItemDataTypes.dtString, Nothing, "", "", _
                                 2, False, 30, False, False), _
     New DataItemFieldDefinition("SAMOUNT", ItemDataTypes.dtDecimal, Nothing, "SETTLEMENTAMOUNT", "SETTLEMENTAMOUNT", _
                                 2, False, 0, False, False), _
     New DataItemFieldDefinition("SOURCEREF", ItemDataTypes.dtString, Nothing, "", "", _
                                 2, False, 256, False, False), _
     New DataItemFieldDefinition("USERID", ItemDataTypes.dtString, "D.USERID", "D.USERID", "D.USERID", _
                                 2, True, 24, False, True), _
     New DataItemFieldDefinition("UF1", ItemDataTypes.dtString, "D.USERFIELD1", "D.USERFIELD1", "D.USERFIELD1", _
                                 3, False, 30, False, False), _
     New DataItemFieldDefinition("UF2", ItemDataTypes.dtString, "D.USERFIELD2", "D.USERFIELD2", "D.USERFIELD2", _
                                 3, False, 30, False, False), _
     New DataItemFieldDefinition("UF3", ItemDataTypes.dtString, "D.USERFIELD3", "D.USERFIELD3", "D.USERFIELD3", _
                                 3, False, 30, False, False), _
     New DataItemFieldDefinition("COMMID", ItemDataTypes.dtInteger, "D.COMMID", "D.COMMID", "D.COMMID", _
                                 3, True, 0, False, True), _
     New DataItemFieldDefinition("NOTES", ItemDataTypes.dtString, Nothing, "", Nothing, _
                                 3, False, 60, False, False), _
     New DataItemFieldDefinition("AUTHUSER", ItemDataTypes.dtString, "D.AUTHUSER", "D.AUTHUSER", "D.AUTHUSER", _
                                 4, False, 24, True, False), _
     New DataItemFieldDefinition("AUTHSTATUS", ItemDataTypes.dtString, "D.AUTHSTATUS", "D.AUTHSTATUS", "D.AUTHSTATUS", _
                                 4, False, -12, True, False), _
     New DataItemFieldDefinition("PREVDATE", ItemDataTypes.dtDate, "D.PREVIOUSDATE", Nothing, Nothing, _
                                 1, True, 0, True, True), _
     New DataItemFieldDefinition("PREVTIME", ItemDataTypes.dtDate, "D.PREVIOUSTIME", Nothing, Nothing, _
                                 1, True, 0, True, True)}

#End Region

    Public Sub New()
        Call MyBase.New()
    End Sub

#Region "Private methods"

    ''' <summary>
    ''' Loads the query group that holds the requested field for this one document. It is a no-op
    ''' while loading is suspended, for a new or unavailable item, or when the field has no query
    ''' group and the row's existence has already been tested.
    ''' </summary>
    Protected Overrides Sub LoadData(ByVal index As Integer)
        Dim queryIdx As Integer

        If LoadingSuspended Then Exit Sub
        If (TheCurrentState = DataStates.PSFDS_NEW) OrElse (TheCurrentState = DataStates.PSFDS_UNAVAILABLE) Then Exit Sub
        ' Without a key the statement would have no predicate, so the item is treated as new
        ' instead of querying.
        If Me.KeyHasBeenSet = False Then
            ' We can not load any data until we know the key
            TheCurrentState = DataStates.PSFDS_NEW
            Exit Sub
        End If
        Try
            ' A Query of zero or less means the field has no query group of its own. On the first
            ' request, group 1 is still run so the row's existence gets tested. Later requests
            ' return without querying.
            queryIdx = MyFieldDefinitions(index).Query
            If queryIdx <= 0 Then
                If Me.TheStateHasBeenTested = False Then
                    ' We need at least one db query to test if the data exists
                    queryIdx = 1
                Else
                    ' Unable to load data
                    Exit Sub
                End If
            End If
            ' Builds a one-row select against the hold or live table, aliased [D] so the key text
            ' from SetKeyFromData applies unchanged. The statement and query number are then
            ' handed to OnLoadData.
            Using sql As New MelretixSqlHelper(TheDatabase)
                sql.AddStatement()
                sql.NoTableLocks = True
                If FromHold Then
                    sql.AddTable(TableName(TableNames.TBL_DOCS_HOLD), "[D]")
                Else
                    sql.AddTable(TableName(TableNames.TBL_DOCS), "[D]")
                End If
                sql.SetLimit(1)
                sql.AddStatementPredicate(TheKey)
                OnLoadData(queryIdx, sql)
            End Using

        Catch ex As Exception
            ' A failure is traced and leaves the item in the error state, which the early exits
            ' above do not treat as new or unavailable.
            Call CUtils.TraceException(ex)
            TheCurrentState = DataStates.PSFDS_ERROR
        End Try
    End Sub

    ''' <summary>
    ''' Prefers the ID. Without an ID, it falls back to type, number and company; with neither, the
    ''' key is empty. For example, an ID of 42 gives [D].[ID]=42, while type INV and number 1001
    ''' give a three-part predicate with quoted type and company.
    ''' </summary>
    Protected Overrides Sub SetKeyFromData()
        If Me.FieldHasValue(FieldIndices.ciId) Then
            TheKey = "[D].[ID]=" & Me.FieldValueAsString(FieldIndices.ciId)
        ElseIf Me.FieldHasValue(FieldIndices.ciDocType) Then
            TheKey = String.Format( _
             "[D].[DOCTYPE]={0} AND [D].[DOCNUM]={1} AND [D].[COMPANYCODE]={2}", _
             CUtils.QuoteForSQL(Me.FieldValueAsString(FieldIndices.ciDocType)), _
             Me.FieldValueAsInteger(FieldIndices.ciDocNum), _
             CUtils.QuoteForSQL(TheCompany))
        Else
            TheKey = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Copies the base field values, then clears the comment link so the copy does not point at the
    ''' source's comment record. It then copies each source detail line into a new entry of this
    ''' document's own detail list. A source with no detail lines stops after the header copy.
    ''' </summary>
    Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
        If sourceDataItem Is Nothing Then Exit Sub
        MyBase.OnCopyData(sourceDataItem)
        ValueArray(FieldIndices.ciCommId) = Nothing
        Dim detailList As IPSFNetDataList = sourceDataItem.AssocList(DataTypes.PSFDT_DOCDETAIL)
        Dim listCount As Integer = detailList.Count
        If listCount <= 0 Then Exit Sub
        Dim thisDetail As IPSFNetDataItem
        Dim myDetailList As IPSFNetDataList = __GetDetails()
        For cnt As Integer = 0 To listCount - 1
            thisDetail = detailList.Item(cnt)
            myDetailList.AddNew().CopyData(thisDetail)
        Next
    End Sub

    ''' <summary>
    ''' Deleting the header cascades the delete to every detail line. The comment is marked only if
    ''' it has already been loaded.
    ''' </summary>
    Private Sub PSFCI_Document_OnMarkDeleted(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MarkedAsDeleted
        Me.__GetDetails().MarkAllDeleted()
        If _comment IsNot Nothing Then
            _comment.MarkDeleted()
        End If
    End Sub

    ''' <summary>
    ''' Stops watching the children for property changes before freeing them, so freed objects no
    ''' longer feed this item's change notifications.
    ''' </summary>
    Private Sub PSFCI_Document_OnClearData(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyClass.DataCleared
        Me.MonitorChildPropertyChanged(_details, False)
        Me.MonitorChildPropertyChanged(_comment, False)
        MELRETIXDataItemBase.FreeObject(_period)
        MELRETIXDataItemBase.FreeObject(_currency)
        MELRETIXDataItemBase.FreeObject(_type)
        MELRETIXDataItemBase.FreeObject(_account)
        MELRETIXDataItemBase.FreeObject(_location)
        MELRETIXDataItemBase.FreeObject(_location2)
        MELRETIXDataItemBase.FreeObject(_contact)
        MELRETIXDataItemBase.FreeObject(_nominal)
        MELRETIXDataItemBase.FreeObject(_status)
        MELRETIXDataItemBase.FreeObject(_comment)
        MELRETIXDataItemBase.FreeObject(_details)
        MELRETIXDataItemBase.FreeObject(_commitments)
    End Sub

#End Region

#Region " Protected Properties and Methods "

    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get
            ' Edits to detail lines or the comment make the header count as modified, even when no
            ' header field has changed.
            Return MyBase.IsModified OrElse _
             ((_details IsNot Nothing) AndAlso _details.Modified) OrElse _
             ((_comment IsNot Nothing) AndAlso _comment.Modified)
        End Get
    End Property

    ''' <summary>
    ''' Each case passes the cached field and the source field indices to a base helper, which
    ''' returns the cached item or builds one from those fields. The contact lookup reads the
    ''' location as well as the contact, which is why a location change also frees _contact.
    ''' </summary>
    Protected Overrides Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem

        Select Case typeOfData

            Case DataTypes.PSFDT_PERIOD
                Return GetPeriodDataItem(_period, FieldIndices.ciDocYear, FieldIndices.ciDocPeriod)

            Case DataTypes.PSFDT_CURRENCY
                Return GetCurrencyDataItem(_currency, FieldIndices.ciCurrency)

            Case DataTypes.PSFDT_DOCTYPE
                Return GetDocumentTypeDataItem(_type, FieldIndices.ciDocType)

            Case DataTypes.PSFDT_ACCOUNT
                Return GetAccountDataItem(_account, _
                 FieldIndices.ciAccount, _
                 Integer.MinValue, _
                 FieldIndices.ciNominal, _
                 Integer.MinValue, _
                 Integer.MinValue)

            Case DataTypes.PSFDT_LOCATION
                Return GetLocationDataItem(_location, _
                 AppModes.APPMODE_DIST, _
                 FieldIndices.ciLocation)

            Case DataTypes.PSFDT_CONTACT
                Return GetContactDataItem(_contact, _
                 AppModes.APPMODE_DIST, _
                 FieldIndices.ciLocation, _
                 FieldIndices.ciContact)

            ' The supply location uses the purchase mode lookup, while the ordinary location and
            ' the contact use the distribution mode.
            Case DataTypes.PSFDT_LOCATION2
                Return GetLocationDataItem(_location2, _
                 AppModes.APPMODE_PURCH, _
                 FieldIndices.ciLocation2)

            Case DataTypes.PSFDT_NOMINAL
                Return GetNominalDataItem(_nominal, FieldIndices.ciNominal, Integer.MinValue, False)

            Case DataTypes.PSFDT_DOCSTATUS
                Return GetDocumentStatusDataItem(_status, FieldIndices.ciOpStatus)

            Case DataTypes.PSFDT_COMMENT
                Return Me.GetCommentDataItem(_comment, FieldIndices.ciCommId, True)

        End Select
        Return MyBase.AssocItem(typeOfData)
    End Function

    ''' <summary>
    ''' Detail and commitment lists are built lazily here. The document type range list is taken
    ''' from the associated document type record rather than stored on this item.
    ''' </summary>
    Protected Overrides Function AssocList(ByVal typeOfData As DataTypes) As IPSFNetDataList

        Select Case typeOfData

            Case DataTypes.PSFDT_DOCDETAIL
                Return __GetDetails()

            Case DataTypes.PSFDT_COMMITMENT
                Return __GetCommitments()

            Case DataTypes.PSFDT_DOCTYPERANGE
                Return GetDocumentTypeDataItem(_type, FieldIndices.ciDocType).AssocList(DataTypes.PSFDT_DOCTYPERANGE)

        End Select

        Return MyBase.AssocList(typeOfData)
    End Function

    ''' <summary>
    ''' Frees the cached related item built from the field that just changed, so the next AssocItem
    ''' call rebuilds it from the new value. A period or year change frees the period item, and a
    ''' location change frees both the location and the contact.
    ''' </summary>
    Private Sub _OnValueSet(ByVal sender As Object, ByVal e As ValueSetEventArgs) Handles Me.ValueSet
        Select Case DirectCast(e.FieldIndex, FieldIndices)

            Case FieldIndices.ciDocPeriod, FieldIndices.ciDocYear
                MELRETIXDataItemBase.FreeObject(_period)

            Case FieldIndices.ciCurrency
                MELRETIXDataItemBase.FreeObject(_currency)

            Case FieldIndices.ciDocType
                MELRETIXDataItemBase.FreeObject(_type)

            Case FieldIndices.ciNominal
                MELRETIXDataItemBase.FreeObject(_nominal)

            Case FieldIndices.ciAccount
                MELRETIXDataItemBase.FreeObject(_account)

            Case FieldIndices.ciLocation
                MELRETIXDataItemBase.FreeObject(_location)
                MELRETIXDataItemBase.FreeObject(_contact)

            Case FieldIndices.ciContact
                MELRETIXDataItemBase.FreeObject(_contact)

            Case FieldIndices.ciOpStatus
                MELRETIXDataItemBase.FreeObject(_status)

            Case FieldIndices.ciLocation2
                MELRETIXDataItemBase.FreeObject(_location2)

            Case FieldIndices.ciCommId
                ' The comment is unhooked from change monitoring before it is freed, matching the
                ' order used in the clear handler.
                Call MonitorChildPropertyChanged(_comment, False)
                MELRETIXDataItemBase.FreeObject(_comment)

        End Select

    End Sub

    Protected Overrides Function GetDatabaseFieldSql(ByVal fieldIndex As Integer) As String
        ' When reading from the hold table, the authorisation status is returned as a NULL column
        ' aliased AUTHSTATUS instead of the usual field expression.
        If Me.FromHold AndAlso (fieldIndex = FieldIndices.ciAuthStatus) Then Return "NULL 'AUTHSTATUS'"
        Return MyBase.GetDatabaseFieldSql(fieldIndex)
    End Function

    ''' <summary>
    ''' Only the accounts mode with a group access level below 9 can hide a document; any other
    ''' mode, or no session, returns False. It reads the ACCESS value for this document type from
    ''' M_DOCTYPE and hides the document when that value exceeds the group level. For example, level
    ''' 5 with ACCESS 7 hides, while ACCESS 5 shows. A query failure hides the document.
    ''' </summary>
    Protected Overrides ReadOnly Property ShouldHideData() As Boolean
        Get
            If TheSession Is Nothing Then Return False
            Select Case TheAppMode
                Case AppModes.APPMODE_ACC
                    If TheSession.GroupAccessLevel >= 9 Then Return False

                Case Else
                    Return False
            End Select
            Try
                Using sql As New MelretixSqlHelper(TheDatabase)
                    sql.AddStatement()
                    sql.NoTableLocks = True
                    sql.AddTable("[M_DOCTYPE]")
                    sql.AddField("[ACCESS]")
                    sql.SetLimit(1)
                    sql.AddStatementPredicate("[DOCTYPE]=" & sql.AddParameter(Me.FieldValueAsString(FieldIndices.ciDocType)))
                    Using melretixDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(Me.TheSession)
                        If CUtils.VarAsInt(melretixDal.ExecScalarQuery(sql, True)) > TheSession.GroupAccessLevel Then Return True
                    End Using
                End Using

            Catch ex As Exception
                Call CUtils.TraceException(ex)
                Return True
            End Try

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Adds the comment XML before the detail lines. Both are fetched through AssocItem and
    ''' AssocList, so they are loaded if not yet cached.
    ''' </summary>
    Protected Overrides Sub GetChildXmlData(ByVal xmlParent As System.Xml.XmlElement, ByVal forTemplate As Boolean)
        CUtils.AddInXml(xmlParent, DirectCast(Me.AssocItem(DataTypes.PSFDT_COMMENT), IPSFSerialiseXml).XmlData(forTemplate))
        CUtils.AddInXml(xmlParent, DirectCast(Me.AssocList(DataTypes.PSFDT_DOCDETAIL), IPSFSerialiseXml).XmlData(forTemplate))
    End Sub

#End Region

#Region " Private Properties and Methods "

    ''' <summary>
    ''' Builds the detail list once, marked for hold when the header is. A document that does not
    ''' exist yet gets the key 1=0, which matches no rows, giving an empty list that new lines can
    ''' be added to. On failure the list is left as Nothing.
    ''' </summary>
    Private Function __GetDetails() As IPSFNetDataList

        If _details IsNot Nothing Then Return _details
        Try
            _details = NewDataList( _
             GetType(PSFCL_DocumentDetails))
            If FromHold Then _details.FromHold = True
            _details.PreCache = True
            If Me.IsDataExisting = False Then
                ' Cannot load the list unless we have a valid key
                _details.Key = "1=0"
            Else
                ' The ID may not be loaded yet when the item was keyed by type and number, so it
                ' is fetched before building the DOC_ID key.
                If (Me.FieldHasValue(FieldIndices.ciId) = False) Then
                    Call Me.LoadData(FieldIndices.ciId)
                End If
                _details.Key = "[DOC_ID]=" & Me.FieldValueAsString(FieldIndices.ciId)
            End If

        Catch ex As Exception
            Call CUtils.TraceException(ex)
            _details = Nothing

        Finally
            ' Runs in the Finally block, so change monitoring is requested whether or not building
            ' the list succeeded.
            Call Me.MonitorChildPropertyChanged(_details, True)

        End Try

        Return _details
    End Function

    ''' <summary>
    ''' Builds the commitment list once, keyed by quoted type and number. It uses 1=0 (no rows) when
    ''' the document does not exist, and leaves the list as Nothing if building it fails.
    ''' </summary>
    Private Function __GetCommitments() As IPSFNetDataList

        If _commitments IsNot Nothing Then Return _commitments
        Try
            _commitments = Me.NewDataList( _
             GetType(PSFCL_Commitments))
            _commitments.PreCache = True
            If Me.IsDataExisting = False Then
                _commitments.Key = "1=0"
            Else
                ' Loads the document type when missing, for example on an item keyed only by ID,
                ' before the type and number are formatted into the key.
                If Me.FieldHasValue(FieldIndices.ciDocType) = False Then
                    Me.LoadData(FieldIndices.ciDocType)
                End If
                _commitments.Key = String.Format( _
                 "[DOCTYPE]={0} AND [DOCNUM]={1}", _
                 CUtils.QuoteForSQL(Me.FieldValueAsString(FieldIndices.ciDocType)), _
                 Me.FieldValueAsInteger(FieldIndices.ciDocNum))
            End If

        Catch ex As Exception
            Call CUtils.TraceException(ex)
            _commitments = Nothing

        End Try
        Return _commitments
    End Function

#End Region

#Region " Shared methods and properties "

    ''' <summary>
    ''' Returns 33, the number of real fields, which is also the length of MyFieldDefinitions.
    ''' </summary>
    Public Shared Shadows ReadOnly Property FieldCount() As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property

    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    Public Shared Shadows Function GetFieldName(ByVal fieldIndex As Integer) As String
        ' An index outside 0 to 32 returns the placeholder ?? instead of throwing.
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then Return "??"
        Return MyFieldDefinitions(fieldIndex).Field
    End Function

    ''' <summary>
    ''' Case-insensitive linear search over the definition names; returns -1 when no name matches.
    ''' </summary>
    Public Shared Shadows Function GetFieldIndex(ByVal fieldName As String) As Integer
        For idx As Integer = 0 To FieldCount - 1
            If System.String.Compare(MyFieldDefinitions(idx).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then Return idx
        Next
        Return -1
    End Function

    Public Shared Shadows Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' An out-of-range index is reported as read-only.
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then Return True
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function

    Public Shared Shadows Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        ' An out-of-range index is reported as a string field.
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then Return ItemDataTypes.dtString
        Return MyFieldDefinitions(fieldIndex).Type
    End Function

    Public Shared Shadows ReadOnly Property ItemDataType() As DataTypes
        Get
            Return DataTypes.PSFDT_DOCUMENT
        End Get
    End Property

#End Region

End Class
