' Represents one row of the M_ACCOUNT table and loads its fields lazily, one field group at a
' time. LoadData reads the group of the requested field from MyFieldDefinitions and builds a
' one-row query for it, outer-joining the name/bank, subcontract or tax tables for groups 2, 3 and
' 4. The row is located by the predicate that SetKeyFromData writes into TheKey. Related items and
' child lists are cached in private fields on first request, dropped by the ValueSet handler when
' a field they depend on changes, and all released when the data is cleared. ShouldHideData
' applies the session's account and ledger view roles.
Imports System.Xml

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCI_Account 
    Inherits MELRETIXDataItemBase

#Region "Base Class Overrides"
    Protected Overrides Sub LoadData(ByVal index As Integer)
        ' New or unavailable items have no stored row, so nothing is read. Later calls return here
        ' too once the key check below has set the state to new.
        If (TheCurrentState = DataStates.PSFDS_NEW OrElse TheCurrentState = DataStates.PSFDS_UNAVAILABLE) Then
            Return
        End If

        ' We don't want to hit the DB repeatedly looking for something that we have already determined isn't there.
        ' We may need to suck in extra details so most fields have a field group that we'll use to identify what to do.
        If Not KeyHasBeenSet Then
            ' Without a key the row cannot be located, so the item is treated as new. Every later
            ' call then stops at the first check instead of querying again.
            TheCurrentState = DataStates.PSFDS_NEW
            Return
        End If

        Try
            ' The group comes from the definition of the requested field. For example, ciPreName
            ' is defined with 2, so reading it adds the M_NAMEACCOUNT and D_NAMEBANKINFO joins
            ' below.
            Dim fieldGroup As Integer = MyFieldDefinitions(index).Query
            Select Case fieldGroup
                Case Is <= 0 ' Handles reading everything once.
                    ' Group 0 belongs to ciId, ciLedger and ciAccount. Once the state has been
                    ' tested their values are already known, so there is nothing to read.
                    If TheStateHasBeenTested Then Return
                    ' Group 1 needs only M_ACCOUNT itself, so the Select below adds no join for
                    ' it.
                    fieldGroup = 1
            End Select

            Using sql As New MelretixSqlHelper(TheDatabase)
                sql.AddStatement()
                sql.NoTableLocks = True
                sql.AddTable("[M_ACCOUNT]")
                ' The key names a single account, whether by ID or by ledger and account, so one
                ' row is enough.
                sql.SetLimit(1)
                ' TheKey is a ready-made SQL predicate from SetKeyFromData and is added as it
                ' stands.
                sql.AddStatementPredicate(TheKey)
                Select Case fieldGroup
                    Case 2
                        ' Outer joins on the ledger and account pair still return the account row
                        ' when it has no name or bank details.
                        sql.AddJoin(MelretixSqlHelper.JoinType.Outer, "[M_NAMEACCOUNT]", "[M_NAMEACCOUNT]")
                        sql.AddJoinPredicate("[M_ACCOUNT].[LEDGER]=[M_NAMEACCOUNT].[LEDGER] AND [M_ACCOUNT].[ACCOUNT]=[M_NAMEACCOUNT].[ACCOUNT]")
                        sql.AddJoin(MelretixSqlHelper.JoinType.Outer, "D_NAMEBANKINFO", "D_NAMEBANKINFO")
                        sql.AddJoinPredicate("[M_ACCOUNT].[LEDGER]=[D_NAMEBANKINFO].[LEDGER] AND [M_ACCOUNT].[ACCOUNT]=[D_NAMEBANKINFO].[ACCOUNT]")
                    Case 3
                        sql.AddJoin(MelretixSqlHelper.JoinType.Outer, "[M_SUBCONTRACT]", "[M_SUBCONTRACT]")
                        sql.AddJoinPredicate("[M_ACCOUNT].[LEDGER]=[M_SUBCONTRACT].[LEDGER] AND [M_ACCOUNT].[ACCOUNT]=[M_SUBCONTRACT].[ACCOUNT]")
                    Case 4
                        sql.AddJoin(MelretixSqlHelper.JoinType.Outer, "[M_TAXACCOUNT]", "[M_TAXACCOUNT]")
                        sql.AddJoinPredicate("[M_ACCOUNT].[LEDGER]=[M_TAXACCOUNT].[LEDGER] AND [M_ACCOUNT].[ACCOUNT]=[M_TAXACCOUNT].[ACCOUNT]")
                End Select
                ' OnLoadData receives both the group number and the prepared query.
                OnLoadData(fieldGroup, sql)
            End Using
        Catch ex As Exception
            CUtils.TraceException(ex)
            ' A failed read is traced and recorded in the item's state instead of being thrown to
            ' the caller.
            TheCurrentState = DataStates.PSFDS_ERROR
        End Try
    End Sub

    Protected Overrides Sub SetKeyFromData()
        If FieldHasValue(FieldIndices.ciId) Then
            ' ID takes precedence over ledger and account. It is an integer field, so it is
            ' appended without quoting.
            TheKey = "[M_ACCOUNT].[ID]=" & FieldValueAsString(FieldIndices.ciId)
        ElseIf FieldHasValue(FieldIndices.ciLedger) Then
            ' Only the ledger is tested for a value; the account value is used as it stands. Both
            ' pass through QuoteForSQL before being placed in the predicate.
            TheKey = String.Format("[M_ACCOUNT].[LEDGER]={0} AND [M_ACCOUNT].[ACCOUNT]={1}", CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciLedger)), CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciAccount)))
        Else
            ' With neither an ID nor a ledger, the key is left empty.
            TheKey = String.Empty
        End If
    End Sub

    Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
        MyBase.OnCopyData(sourceDataItem)
        ' After the base copy, the comment ID is cleared by writing straight into ValueArray, so
        ' the copy carries no link to the source's comment.
        ValueArray(FieldIndices.ciCommId) = Nothing
    End Sub

    Private Sub PSFCI_Account_OnMarkDeleted(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MarkedAsDeleted
        ' Mark all terms as deleted
        Dim terms As IPSFNetDataList = GetTerms()
        If terms IsNot Nothing Then terms.MarkAllDeleted()

        ' We also need to delete the comment.
        If _comment IsNot Nothing Then
            ' The comment is marked only if it has already been created; an unloaded comment is
            ' not fetched here.
            _comment.MarkDeleted()
        End If

    End Sub

    Private Sub PSFCI_Account_OnClearData(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.DataCleared
        ' Monitoring is switched off before the objects are freed. These four are the children
        ' whose changes feed IsModified.
        MonitorChildPropertyChanged(_comment, False)
        MonitorChildPropertyChanged(_userFields, False)
        MonitorChildPropertyChanged(_indices, False)
        MonitorChildPropertyChanged(_terms, False)
        ' Every cached related object is released, so the next request rebuilds it from the new
        ' data.
        FreeObject(_ledger)
        FreeObject(_terms)
        FreeObject(_turnovers)
        FreeObject(_factorAccount)
        FreeObject(_currency)
        FreeObject(_userFields)
        FreeObject(_indices)
        FreeObject(_comment)
    End Sub

    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get
            ' Besides the item's own fields, the editable children count: comment, user fields,
            ' indices and terms. A child that was never loaded is Nothing and counts as
            ' unmodified.
            If MyBase.IsModified Then Return True
            If _comment IsNot Nothing AndAlso _comment.Modified Then Return True
            If _userFields IsNot Nothing AndAlso _userFields.Modified Then Return True
            If _indices IsNot Nothing AndAlso _indices.Modified Then Return True
            If _terms IsNot Nothing AndAlso _terms.Modified Then Return True
            Return False
        End Get
    End Property

    Protected Overrides Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem
        MustHaveViewAccess()

        Select Case typeOfData
            Case DataTypes.PSFDT_LEDGER
                ' Each related item is built by a helper that is given its cache field and the
                ' field indices holding the link, such as ciFactorLedger and ciFactorAccount for
                ' the factor account.
                Return GetLedgerDataItem(_ledger, FieldIndices.ciLedger, Integer.MinValue, FieldIndices.ciLedgerId, False)
            Case DataTypes.PSFDT_ACCOUNT
                Return GetAccountDataItem(_factorAccount, FieldIndices.ciFactorAccount, FieldIndices.ciFactorLedger, Integer.MinValue, Integer.MinValue, Integer.MinValue)
            Case DataTypes.PSFDT_CURRENCY
                Return GetCurrencyDataItem(_currency, FieldIndices.ciCurrency)
            Case DataTypes.PSFDT_COMMENT
                ' The comment is found through ciCommId, the field that OnCopyData clears and the
                ' ValueSet handler watches.
                Return GetCommentDataItem(_comment, FieldIndices.ciCommId, True)

            Case Else
                Return MyBase.AssocItem(typeOfData)
        End Select
    End Function

    Protected Overrides Function AssocList(ByVal typeOfData As DataTypes) As IPSFNetDataList
        MustHaveViewAccess()

        ' Each list comes from a Get function that builds it on first use and then returns the
        ' cached instance.
        Select Case typeOfData
            Case DataTypes.PSFDT_ACCTTERMS
                Return GetTerms()
            Case DataTypes.PSFDT_ACCOUNTTURNOVER
                Return GetTurnovers()
            Case DataTypes.PSFDT_ACCTUF
                Return GetUFs()
            Case DataTypes.PSFDT_ACCTINDEX
                Return GetIndices()

            Case Else
                Return MyBase.AssocList(typeOfData)
        End Select
    End Function

    Private Sub OnValueSet(ByVal sender As Object, ByVal e As ValueSetEventArgs) Handles MyBase.ValueSet
        ' This runs after a field is set. Each case either normalises the stored value or drops a
        ' cached object that was built from the old value, so the next request rebuilds it.
        Select Case CType(e.FieldIndex, FieldIndices)
            Case FieldIndices.ciLedger, FieldIndices.ciLedgerId
                ' Either ledger field can identify the ledger, so changing either one invalidates
                ' the cached ledger item.
                FreeObject(_ledger)
            Case FieldIndices.ciAccess
                ' The access level is converted to an integer and passed through AdjustValueRange
                ' with the bounds 0 and 9.
                ValueArray(e.FieldIndex) = CUtils.AdjustValueRange(CUtils.VarAsInt(ValueArray(e.FieldIndex)), 0, 9)

            Case FieldIndices.ciInputAllowed
                ' Any value that converts to True is stored as "Y", and anything else as "N".
                If CUtils.VarAsBool(ValueArray(e.FieldIndex)) Then
                    ValueArray(e.FieldIndex) = "Y"
                Else
                    ValueArray(e.FieldIndex) = "N"
                End If

            Case FieldIndices.ciFactorLedger, FieldIndices.ciFactorAccount
                FreeObject(_factorAccount)
            Case FieldIndices.ciCurrency
                FreeObject(_currency)
            Case FieldIndices.ciType
                ' VarIsOneOf is given the permitted single-letter codes and a fallback. Here the
                ' fallback is "S".
                ValueArray(e.FieldIndex) = CUtils.VarIsOneOf(ValueArray(e.FieldIndex), "SPAYTXC", "S")
            Case FieldIndices.ciDetailStatus
                ValueArray(e.FieldIndex) = CUtils.VarIsOneOf(ValueArray(e.FieldIndex), "NOH", "N")
            Case FieldIndices.ciCommId
                ' The old comment is unmonitored and freed, so AssocItem loads the comment for the
                ' new ID.
                MonitorChildPropertyChanged(_comment, False)
                FreeObject(_comment)

            Case FieldIndices.ciRoleView, FieldIndices.ciRoleModify, FieldIndices.ciRolePost
                ValueArray(e.FieldIndex) = CUtils.FixMelretixCode(CUtils.VarAsStr(ValueArray(e.FieldIndex)))

            Case FieldIndices.ciBankMediaType
                ' The bank media and account types are restricted the same way, with "B" and "0"
                ' as their fallbacks.
                ValueArray(e.FieldIndex) = CUtils.VarIsOneOf(ValueArray(e.FieldIndex), "BQDM", "B")
            Case FieldIndices.ciBankAccountType
                ValueArray(e.FieldIndex) = CUtils.VarIsOneOf(ValueArray(e.FieldIndex), "01", "0")

            Case FieldIndices.ciPlInsEvidence
                If CUtils.VarAsBool(ValueArray(e.FieldIndex)) Then
                    ValueArray(e.FieldIndex) = "Y"
                Else
                    ValueArray(e.FieldIndex) = "N"
                End If
            Case FieldIndices.ciElInsEvidence
                If CUtils.VarAsBool(ValueArray(e.FieldIndex)) Then
                    ValueArray(e.FieldIndex) = "Y"
                Else
                    ValueArray(e.FieldIndex) = "N"
                End If

            Case FieldIndices.ciRetMethod
                ' Unlike the other coded fields, the retention method falls back to an empty
                ' string.
                ValueArray(e.FieldIndex) = CUtils.VarIsOneOf(ValueArray(e.FieldIndex), "AMNP", String.Empty)
        End Select
    End Sub

    Protected Overrides ReadOnly Property ShouldHideData() As Boolean
        Get
            ' Without a session there are no roles to check, so the data is shown.
            If TheSession Is Nothing Then Return False

            ' We need to consider both the account and ledger roles that can view this account.
            If TheSession.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Accounts) AndAlso
                Not TheSession.UserHasSecurityRole(CUtils.VarAsStr(OriginalValue(FieldIndices.ciRoleView))) Then
                Return True
            End If

            ' Hiding is also decided by the ledger's ROLE_VIEW_ACCOUNT role, which is read
            ' separately from M_LEDGER.
            If TheSession.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Ledgers) Then
                ' See if we can see the ledger.
                Try
                    If Not FieldHasValue(FieldIndices.ciLedger) Then
                        ' The ledger code is needed for the lookup. LoadData(0) reads the base
                        ' group, which includes it.
                        LoadData(0)
                    End If

                    Using sql As New MelretixSqlHelper(TheDatabase)
                        sql.AddStatement()
                        sql.NoTableLocks = True
                        sql.AddTable("[M_LEDGER]")
                        sql.SetLimit(1)
                        sql.AddField("[ROLE_VIEW_ACCOUNT]")
                        ' The ledger value goes in through AddParameter, not by concatenating it
                        ' into the SQL.
                        sql.AddStatementPredicate("[LEDGER]=" & sql.AddParameter(FieldValueAsString(FieldIndices.ciLedger)))
                        Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession)
                            Dim role As String = CUtils.VarAsStr(dal.ExecScalarQuery(sql))
                            ' The item is hidden when the user lacks the ledger's role, and this
                            ' result replaces the final False.
                            Return Not TheSession.UserHasSecurityRole(role)
                        End Using
                    End Using
                Catch ex As Exception
                    CUtils.TraceException(ex)
                    TheCurrentState = DataStates.PSFDS_ERROR
                    ' If the ledger role cannot be read, the data is hidden and the item is put in
                    ' the error state.
                    Return True
                End Try
            End If

            Return False
        End Get
    End Property

    Protected Overrides Sub GetChildXmlData(ByVal xmlParent As System.Xml.XmlElement, ByVal forTemplate As Boolean)
        ' The children are written in a fixed order: comment, indices, terms, then user fields;
        ' turnovers are not written. Going through AssocItem and AssocList creates any child not
        ' yet loaded. Each must implement IPSFSerialiseXml for the cast to succeed.
        CUtils.AddInXml(xmlParent, CType(AssocItem(DataTypes.PSFDT_COMMENT), IPSFSerialiseXml).XmlData(forTemplate))
        CUtils.AddInXml(xmlParent, CType(AssocList(DataTypes.PSFDT_ACCTINDEX), IPSFSerialiseXml).XmlData(forTemplate))
        CUtils.AddInXml(xmlParent, CType(AssocList(DataTypes.PSFDT_ACCTTERMS), IPSFSerialiseXml).XmlData(forTemplate))
        CUtils.AddInXml(xmlParent, CType(AssocList(DataTypes.PSFDT_ACCTUF), IPSFSerialiseXml).XmlData(forTemplate))
    End Sub


#End Region

#Region "Implementation"

    ''' <summary>
    ''' Caches for related objects. Nothing means not built yet. The DataCleared handler frees all
    ''' eight, and the ValueSet handler frees the ledger, factor account, currency and comment when
    ''' their source fields change.
    ''' </summary>
    Private _ledger As IPSFNetDataItem
    Private _terms As IPSFNetDataList
    Private _turnovers As IPSFNetDataList
    Private _factorAccount As IPSFNetDataItem
    Private _currency As IPSFNetDataItem
    Private _userFields As IPSFNetDataList
    Private _indices As IPSFNetDataList
    Private _comment As IPSFNetDataItem

    Private Function GetTerms() As IPSFNetDataList
        ' Later calls return the same list, so its Key is fixed by the item's data at the time of
        ' the first call.
        If _terms IsNot Nothing Then Return _terms

        Try
            _terms = NewDataList(GetType(PSFCL_AccountTerms))
            _terms.PreCache = True
            If Not IsDataExisting Then
                ' "1=0" matches no row, so an account that does not exist yet gets an empty terms
                ' list.
                _terms.Key = "1=0"
            Else
                ' The ledger and account values are needed for the key. LoadData(0) fills them
                ' when only the ID is known.
                If Not FieldHasValue(FieldIndices.ciLedger) Then LoadData(0)
                _terms.Key = String.Format("[LEDGER]={0} AND [ACCOUNT]={1}", CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciLedger)), CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciAccount)))
            End If
        Catch ex As Exception
            CUtils.TraceException(ex)
            ' A failure leaves the cache empty, and the method returns Nothing. The next call
            ' tries again.
            _terms = Nothing
        Finally
            ' Finally runs on both paths, so monitoring is requested even when the list is Nothing
            ' after a failure.
            MonitorChildPropertyChanged(_terms, True)
        End Try

        Return _terms
    End Function

    Private Function GetTurnovers() As IPSFNetDataList
        ' Built the same way as the terms. Turnovers are never monitored and are not counted by
        ' IsModified.
        If _turnovers IsNot Nothing Then Return _turnovers
        Try
            _turnovers = NewDataList(GetType(PSFCL_AccountTurnovers))
            _turnovers.PreCache = True
            If Not IsDataExisting Then
                _turnovers.Key = "1=0"
            Else
                If Not FieldHasValue(FieldIndices.ciLedger) Then LoadData(0)
                _turnovers.Key = String.Format("[LEDGER]={0} AND [ACCOUNT]={1}", CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciLedger)), CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciAccount)))
            End If
        Catch ex As Exception
            CUtils.TraceException(ex)
            _turnovers = Nothing
        End Try

        Return _turnovers
    End Function


    Private Function GetUFs() As IPSFNetDataList
        If _userFields IsNot Nothing Then Return _userFields
        Try
            _userFields = NewDataList(GetType(PSFCL_AccountUFValues))
            _userFields.PreCache = True
            ' SetFx(0, True) is the default for an existing account; the ledger branches below set
            ' it to False.
            _userFields.SetFx(0, True)
            ' An existing account is keyed by its ID. A new one has no user-field rows yet, so the
            ' ledger's field definitions are used if a ledger can be found.
            If TheCurrentState = DataStates.PSFDS_NEW Then
                If FieldHasValue(FieldIndices.ciId) Then
                    '  Grab in all the existing values.
                    _userFields.Key = "[A].[ID]=" & FieldValueAsString(FieldIndices.ciId)
                ElseIf FieldHasValue(FieldIndices.ciLedgerId) Then
                    ' Account has not been created yet so we look up the fields for the ledger.  Hide the key/value fields.
                    _userFields.SetFx(0, False)
                    _userFields.Key = "[LF].[LEDGER_ID]=" & FieldValueAsString(FieldIndices.ciLedgerId)
                ElseIf FieldHasValue(FieldIndices.ciLedger) Then
                    ' The ledger item is built from the ledger code, and an integer is read from
                    ' it with CUtils.DataValueAsInt to form the LEDGER_ID key.
                    Dim ledgerId As Integer = CUtils.DataValueAsInt(GetLedgerDataItem(_ledger, FieldIndices.ciLedger, Integer.MinValue, Integer.MinValue, False), 18)
                    _userFields.SetFx(0, False)
                    _userFields.Key = "[LF].[LEDGER_ID]=" & ledgerId.ToString(Globalization.CultureInfo.InvariantCulture)
                Else
                    ' Can't create an account unless we are told a ledger.
                    _userFields.Key = "1=0"
                End If
            Else
                ' A non-new item is keyed by ID whether or not ciId has been loaded yet.
                _userFields.Key = "[A].[ID]=" & FieldValueAsString(FieldIndices.ciId)
            End If
        Catch ex As Exception
            CUtils.TraceException(ex)
            _userFields = Nothing
        Finally
            MonitorChildPropertyChanged(_userFields, True)
        End Try

        Return _userFields
    End Function

    Private Function GetIndices() As IPSFNetDataList
        If _indices IsNot Nothing Then Return _indices
        Try
            _indices = NewDataList(GetType(PSFCL_AccountIndices))
            _indices.PreCache = True
            If Not IsDataExisting Then
                _indices.Key = "1=0"
            Else
                If Not FieldHasValue(FieldIndices.ciLedger) Then LoadData(0)
                ' Same ledger and account key as the terms, but qualified with [D_ACCTKEYS].
                _indices.Key = String.Format("[D_ACCTKEYS].[LEDGER]={0} AND [D_ACCTKEYS].[ACCOUNT]={1}", CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciLedger)), CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciAccount)))
            End If
        Catch ex As Exception
            CUtils.TraceException(ex)
            _indices = Nothing
        Finally
            MonitorChildPropertyChanged(_indices, True)
        End Try

        Return _indices
    End Function

#End Region

#Region "Metadata and Fields"
    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            ' The last enum member equals the number of fields, because members count up from ciId
            ' = 0.
            Return FieldIndices.FieldCount
        End Get
    End Property

    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        ' An out-of-range index returns "??" instead of throwing.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return "??"
        Return MyFieldDefinitions(fieldIndex).Field
    End Function

    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        For index As Integer = 0 To FieldCount - 1
            ' The comparison ignores case, so "ledger" finds LEDGER. The first match wins.
            If String.Compare(MyFieldDefinitions(index).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return index
            End If
        Next
        ' A name that is not found returns -1.
        Return -1
    End Function

    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' Indices outside the array are reported as read only, so callers will not try to write
        ' them.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return True
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function

    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As MELRETIXDataItemBase.ItemDataTypes
        ' Out-of-range indices are reported as strings.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return MELRETIXDataItemBase.ItemDataTypes.dtString
        Return MyFieldDefinitions(fieldIndex).Type
    End Function

    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return MyType
        End Get
    End Property

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum FieldIndices
        ciId = 0
        ciLedger
        ciAccount
        ciLedgerId
        ciTitle
        ciType
        ciAllocation
        ciDetailStatus
        ciExternalAlloc
        ciCurrency
        ciAccess
        ciInputAllowed
        ciCommId
        ciPreName
        ciAddressName
        ciAddress1
        ciAddress2
        ciAddress3
        ciPostTown
        ciCounty
        ciPostCode1
        ciPostCode2
        ciCountry
        ciTelephone
        ciFaxNo
        ciTaxNumber
        ciContact
        ciSalutation
        ciRSComment
        ciFactorLedger
        ciFactorAccount
        ciCreditLimit
        ciTaxCtryCode
        ciAddressFormat
        ciTurnoverLimit
        ciEmailAddress
        ciStartDate
        ciEndDate
        ciTaxStatus
        ciAutomatic
        ciRoleView
        ciRoleModify
        ciRolePost
        ciBankName
        ciBankSortCode
        ciBankMediaType
        ciBankAccountType
        ciBankAccountNumber
        ciBankTitle
        ciBankRef
        ciCertType
        ciCertNum
        ciCertStartDate
        ciCertExpDate
        ciPlInsCompName
        ciPlInsPolicyNum
        ciPlInsAmount
        ciPlInsExpDate
        ciPlInsEvidence
        ciElInsCompName
        ciElInsPolicyNum
        ciElInsAmount
        ciElInsExpDate
        ciElInsEvidence
        ciRetMethod
        ciRetRate
        ciRetLimit
        ciCertUser
        ciCertNiNumber
        ciCertCmpyReg
        ciCertTradingName
        ciCertActingFor
        FieldCount
    End Enum

    ''' <summary>
    ''' The data type that ItemDataType reports and that AssocItem also uses to fetch the factor
    ''' account.
    ''' </summary>
    Friend Const MyType As NorriLia.DataTypes = NorriLia.DataTypes.PSFDT_ACCOUNT
    ''' <summary>
    ''' One definition per FieldIndices member, in the same order. The sixth argument, from 0 to 4,
    ''' matches the groups LoadData switches on: 0 for the key fields, 1 for plain M_ACCOUNT
    ''' columns, 2 for the name and bank joins, 3 for the subcontract join and 4 for the tax join.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = New DataItemFieldDefinition() _
    {New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "[M_ACCOUNT].[ID]", _
                                 "[M_ACCOUNT].[ID]", "[M_ACCOUNT].[ID]", _
                                 0, True, 0, True, True), _
     New DataItemFieldDefinition("LEDGER", ItemDataTypes.dtString, "[M_ACCOUNT].[LEDGER]", _
                                 "[M_ACCOUNT].[LEDGER]", "[M_ACCOUNT].[LEDGER]", _
                                 0, True, -12, True, False), _
     New DataItemFieldDefinition("ACCOUNT", ItemDataTypes.dtString, "[M_ACCOUNT].[ACCOUNT]", _
                                 "[M_ACCOUNT].[ACCOUNT]", "[M_ACCOUNT].[ACCOUNT]", _
                                 0, True, -12, True, False), _
     New DataItemFieldDefinition("LEDGER_ID", ItemDataTypes.dtInteger, "", "", "", 1, True, 0, True, False), _
     New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, "[M_ACCOUNT].[TITLE]", _
                                 "[M_ACCOUNT].[TITLE]", "[M_ACCOUNT].[TITLE]", _
                                 1, False, 40, True, False), _
     New DataItemFieldDefinition("TYPE", ItemDataTypes.dtString, "", _
                                 "", "", _
                                 1, True, -1, True, False), _
     New DataItemFieldDefinition("ALLOCATION", ItemDataTypes.dtInteger, "", "", "", 1, True, 0, False, False), _
     New DataItemFieldDefinition("DETAILSTATUS", ItemDataTypes.dtString, "", "", "", 1, False, -1, True, False), _
     New DataItemFieldDefinition("EXTERNALALLOC", ItemDataTypes.dtString, "", "", "", 1, False, -1, False, False), _
     New DataItemFieldDefinition("CURRENCY", ItemDataTypes.dtString, "", "", "", 1, False, 12, True, False), _
     New DataItemFieldDefinition("ACCESS", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, True, False), _
     New DataItemFieldDefinition("INPUTALLOWED", ItemDataTypes.dtString, "", "", "", 1, False, -1, True, False), _
     New DataItemFieldDefinition("COMMID", ItemDataTypes.dtInteger, "", "", "", 1, True, 0, True, True), _
     New DataItemFieldDefinition("PRENAME", ItemDataTypes.dtString, "", "", "", 2, False, 40, False, False), _
     New DataItemFieldDefinition("ADDRESSNAME", ItemDataTypes.dtString, "", "", "", 2, False, 45, False, False), _
     New DataItemFieldDefinition("ADDRESS1", ItemDataTypes.dtString, "", "", "", 2, False, 40, False, False), _
     New DataItemFieldDefinition("ADDRESS2", ItemDataTypes.dtString, "", "", "", 2, False, 40, False, False), _
     New DataItemFieldDefinition("ADDRESS3", ItemDataTypes.dtString, "", "", "", 2, False, 40, False, False), _
     New DataItemFieldDefinition("POSTTOWN", ItemDataTypes.dtString, "", "", "", 2, False, 40, False, False), _
     New DataItemFieldDefinition("COUNTY", ItemDataTypes.dtString, "", "", "", 2, False, 40, False, False), _
     New DataItemFieldDefinition("POSTCODE1", ItemDataTypes.dtString, "", "", "", 2, False, -6, False, False), _
     New DataItemFieldDefinition("POSTCODE2", ItemDataTypes.dtString, "", "", "", 2, False, -4, False, False), _
     New DataItemFieldDefinition("COUNTRY", ItemDataTypes.dtString, "", "", "", 2, False, 40, False, False), _
     New DataItemFieldDefinition("TELEPHONE", ItemDataTypes.dtString, "", "", "", 2, False, 32, False, False), _
     New DataItemFieldDefinition("FAXNO", ItemDataTypes.dtString, "", "", "", 2, False, 32, False, False), _
     New DataItemFieldDefinition("TAXNUMBER", ItemDataTypes.dtString, "", "", "", 2, False, 20, False, False), _
     New DataItemFieldDefinition("CONTACT", ItemDataTypes.dtString, "", "", "", 2, False, 40, False, False), _
     New DataItemFieldDefinition("SALUTATION", ItemDataTypes.dtString, "", "", "", 2, False, 30, False, False), _
     New DataItemFieldDefinition("RSCOMMENT", ItemDataTypes.dtString, "", "", "", 2, False, 40, False, False), _
     New DataItemFieldDefinition("FACTORLEDGER", ItemDataTypes.dtString, "", "", "", 2, False, -12, False, False), _
     New DataItemFieldDefinition("FACTORACCOUNT", ItemDataTypes.dtString, "", "", "", 2, False, -12, False, False), _
     New DataItemFieldDefinition("CREDITLIMIT", ItemDataTypes.dtDecimal, "", "", "", 2, False, 0, False, False), _
     New DataItemFieldDefinition("TAXCTRYCODE", ItemDataTypes.dtString, "", "", "", 2, False, -2, False, False), _
     New DataItemFieldDefinition("ADDRESSFORMAT", ItemDataTypes.dtString, "", "", "", 2, False, -4, False, False), _
     New DataItemFieldDefinition("TURNOVERLIMIT", ItemDataTypes.dtDecimal, "", "", "", 2, False, 0, False, False), _
     New DataItemFieldDefinition("EMAILADDRESS", ItemDataTypes.dtString, "[EMAIL_ADDRESS]", "[EMAIL_ADDRESS]", "[EMAIL_ADDRESS]", 2, False, 256, False, False), _
     New DataItemFieldDefinition("STARTDATE", ItemDataTypes.dtDate, "", "", "", 4, False, 0, True, False), _
     New DataItemFieldDefinition("ENDDATE", ItemDataTypes.dtDate, "", "", "", 4, False, 0, True, False), _
     New DataItemFieldDefinition("TAXSTATUS", ItemDataTypes.dtString, "", "", "", 4, False, -1, False, False), _
     New DataItemFieldDefinition("AUTOMATIC", ItemDataTypes.dtString, "", "", "", 4, False, -1, False, False), _
     New DataItemFieldDefinition("ROLE_VIEW", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False), _
     New DataItemFieldDefinition("ROLE_MODIFY", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False), _
     New DataItemFieldDefinition("ROLE_POST", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False), _
     New DataItemFieldDefinition("BANKNAME", ItemDataTypes.dtString, "", "", "", 2, False, -12, False, False), _
     New DataItemFieldDefinition("BANKSORTCODE", ItemDataTypes.dtString, "[SORTCODE]", "[SORTCODE]", "[SORTCODE]", 2, False, -12, False, False), _
     New DataItemFieldDefinition("BANKMEDIATYPE", ItemDataTypes.dtString, "[BANKTYPE]", "[BANKTYPE]", "[BANKTYPE]", 2, False, -1, False, False), _
     New DataItemFieldDefinition("BANKACCOUNTTYPE", ItemDataTypes.dtString, "[ACCOUNTTYPE]", "[ACCOUNTTYPE]", "[ACCOUNTTYPE]", 2, False, -1, False, False), _
     New DataItemFieldDefinition("BANKACCOUNTNUMBER", ItemDataTypes.dtString, "[ACCOUNTNUMBER]", "[ACCOUNTNUMBER]", "[ACCOUNTNUMBER]", 2, False, -12, False, False), _
     New DataItemFieldDefinition("BANKTITLE", ItemDataTypes.dtString, "[D_NAMEBANKINFO].[TITLE]", "[D_NAMEBANKINFO].[TITLE]", "[D_NAMEBANKINFO].[TITLE]", 2, False, 150, False, False), _
     New DataItemFieldDefinition("BANKREF", ItemDataTypes.dtString, "[USERREF]", "[USERREF]", "[USERREF]", 2, False, 18, False, False), _
     New DataItemFieldDefinition("CERTTYPE", ItemDataTypes.dtString, "", "", "", 3, False, -7, False, False), _
     New DataItemFieldDefinition("CERTNUM", ItemDataTypes.dtString, "", "", "", 3, False, -13, False, False), _
     New DataItemFieldDefinition("CERTSTARTDATE", ItemDataTypes.dtDate, "", "", "", 3, False, 0, False, False), _
     New DataItemFieldDefinition("CERTEXPDATE", ItemDataTypes.dtDate, "", "", "", 3, False, 0, False, False), _
     New DataItemFieldDefinition("PLINSCOMPNAME", ItemDataTypes.dtString, "", "", "", 3, False, 40, False, False), _
     New DataItemFieldDefinition("PLINSPOLICYNUM", ItemDataTypes.dtString, "", "", "", 3, False, 20, False, False), _
     New DataItemFieldDefinition("PLINSAMOUNT", ItemDataTypes.dtDecimal, "", "", "", 3, False, 0, False, False), _
     New DataItemFieldDefinition("PLINSEXPDATE", ItemDataTypes.dtDate, "", "", "", 3, False, 0, False, False), _
     New DataItemFieldDefinition("PLINSEVIDENCE", ItemDataTypes.dtString, "", "", "", 3, False, -1, False, False), _
     New DataItemFieldDefinition("ELINSCOMPNAME", ItemDataTypes.dtString, "", "", "", 3, False, 40, False, False), _
     New DataItemFieldDefinition("ELINSPOLICYNUM", ItemDataTypes.dtString, "", "", "", 3, False, 20, False, False), _
     New DataItemFieldDefinition("ELINSAMOUNT", ItemDataTypes.dtDecimal, "", "", "", 3, False, 0, False, False), _
     New DataItemFieldDefinition("ELINSEXPDATE", ItemDataTypes.dtDate, "", "", "", 3, False, 0, False, False), _
     New DataItemFieldDefinition("ELINSEVIDENCE", ItemDataTypes.dtString, "", "", "", 3, False, -1, False, False), _
     New DataItemFieldDefinition("RETMETHOD", ItemDataTypes.dtString, "", "", "", 3, False, -1, False, False), _
     New DataItemFieldDefinition("RETRATE", ItemDataTypes.dtDecimal, "", "", "", 3, False, 0, False, False), _
     New DataItemFieldDefinition("RETLIMIT", ItemDataTypes.dtDecimal, "", "", "", 3, False, 0, False, False), _
     New DataItemFieldDefinition("CERTUSER", ItemDataTypes.dtString, "", "", "", 3, False, 26, False, False), _
     New DataItemFieldDefinition("CERTNINUMBER", ItemDataTypes.dtString, "", "", "", 3, False, 9, False, False), _
     New DataItemFieldDefinition("CERTCMPYREG", ItemDataTypes.dtDecimal, "", "", "", 3, False, 0, False, False), _
     New DataItemFieldDefinition("CERTTRADINGNAME", ItemDataTypes.dtString, "", "", "", 3, False, 26, False, False), _
     New DataItemFieldDefinition("CERTACTINGFOR", ItemDataTypes.dtString, "", "", "", 3, False, 26, False, False) _
     }
#End Region
End Class
