' Represents one nominal account row of the [M_NOMINAL] table as a data item whose 34 fields are
' described by MyFieldDefinitions and addressed through the FieldIndices enum. Field values are
' loaded lazily by LoadData, which reads the row through the key that SetKeyFromData builds from
' the ID or from the NOMINAL code and company. The linked ledger, currency, comment and
' userfield-set items and the list of nominal index rows are created on demand and cached in
' private fields. They are dropped again when the fields they depend on change or the data is
' cleared. Edits are normalised in the ValueSet handler, and deleting the nominal cascades to its
' index rows and comment.
Imports MELRETIXNetDal

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCI_Nominal
    Inherits MELRETIXDataItemBase
    Friend Const MyType As DataTypes = DataTypes.PSFDT_NOMINAL
    ''' <summary>
    ''' Position in this array must match the FieldIndices enum, because every lookup indexes it by
    ''' enum value; both hold 34 entries, from ID at 0 to USERFIELD_SET_ID at 33. LoadData reads
    ''' each entry's Query value to decide which query loads that field.
    ''' </summary>
    Friend Shared MyFieldDefinitions As DataItemFieldDefinition() = New DataItemFieldDefinition() { _
            New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True), _
            New DataItemFieldDefinition("NOMINAL", ItemDataTypes.dtString, "", "", "", 0, True, -12, True, False), _
            New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, "", "", "", 1, False, 40, True, False), _
            New DataItemFieldDefinition("LEDGER", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False), _
            New DataItemFieldDefinition("LEDGER_ID", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, True, False), _
            New DataItemFieldDefinition("ACCESS", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, True, False), _
            New DataItemFieldDefinition("INPUTALLOWED", ItemDataTypes.dtString, "", "", "", 1, False, -1, True, False), _
            New DataItemFieldDefinition("TYPE", ItemDataTypes.dtString, "", "", "", 1, False, -1, True, False), _
            New DataItemFieldDefinition("ALLOCATION", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, False, False), _
            New DataItemFieldDefinition("DETAILSTATUS", ItemDataTypes.dtString, "", "", "", 1, False, -1, False, False), _
            New DataItemFieldDefinition("EXTERNALALLOC", ItemDataTypes.dtString, "", "", "", 1, False, -1, False, False), _
            New DataItemFieldDefinition("SHOWUSERVALUE", ItemDataTypes.dtString, "", "", "", 1, False, -1, False, False), _
            New DataItemFieldDefinition("CURRENCY", ItemDataTypes.dtString, "", "", "", 1, False, 12, True, False), _
            New DataItemFieldDefinition("USEBALANCECHECK", ItemDataTypes.dtBoolean, "USE_BALANCE_CHECK", "USE_BALANCE_CHECK", "USE_BALANCE_CHECK", 2, False, 0, False, False), _
            New DataItemFieldDefinition("MINBALANCE", ItemDataTypes.dtDecimal, "MINIMUM_BALANCE", "MINIMUM_BALANCE", "MINIMUM_BALANCE", 2, False, 0, False, False), _
            New DataItemFieldDefinition("MAXBALANCE", ItemDataTypes.dtDecimal, "MAXIMUM_BALANCE", "MAXIMUM_BALANCE", "MAXIMUM_BALANCE", 2, False, 0, False, False), _
            New DataItemFieldDefinition("COMPANY", ItemDataTypes.dtString, "COMPANYCODE", "COMPANYCODE", "COMPANYCODE", 2, True, -12, True, False), _
            New DataItemFieldDefinition("NOMAN1", ItemDataTypes.dtString, "", "", "", 3, False, 8, False, False), _
            New DataItemFieldDefinition("NOMAN2", ItemDataTypes.dtString, "", "", "", 3, False, 8, False, False), _
            New DataItemFieldDefinition("NOMAN3", ItemDataTypes.dtString, "", "", "", 3, False, 8, False, False), _
            New DataItemFieldDefinition("NOMAN4", ItemDataTypes.dtString, "", "", "", 3, False, 8, False, False), _
            New DataItemFieldDefinition("NOMAN5", ItemDataTypes.dtString, "", "", "", 3, False, 8, False, False), _
            New DataItemFieldDefinition("NOMAN6", ItemDataTypes.dtString, "", "", "", 3, False, 8, False, False), _
            New DataItemFieldDefinition("NOMAN7", ItemDataTypes.dtString, "", "", "", 3, False, 8, False, False), _
            New DataItemFieldDefinition("NOMAN8", ItemDataTypes.dtString, "", "", "", 3, False, 20, False, False), _
            New DataItemFieldDefinition("NOMAN9", ItemDataTypes.dtString, "", "", "", 3, False, 20, False, False), _
            New DataItemFieldDefinition("NOMAN10", ItemDataTypes.dtString, "", "", "", 3, False, 20, False, False), _
            New DataItemFieldDefinition("PROFILE", ItemDataTypes.dtString, "", "", "", 3, False, 12, False, False), _
            New DataItemFieldDefinition("COMMID", ItemDataTypes.dtInteger, "", "", "", 3, True, 0, True, True), _
            New DataItemFieldDefinition("ROLE_VIEW", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False), _
            New DataItemFieldDefinition("ROLE_MODIFY", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False), _
            New DataItemFieldDefinition("ROLE_ADD_LEDGER", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False), _
            New DataItemFieldDefinition("ROLE_POST", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False), _
            New DataItemFieldDefinition("USERFIELD_SET_ID", ItemDataTypes.dtInteger, "", "", "", 2, False, 0, True, False) _
        }
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum FieldIndices
        ciId
        ciNominal
        ciTitle
        ciLedger
        ciLedgerId
        ciAccess
        ciInputAllowed
        ciType
        ciAllocation
        ciDetailStatus
        ciExternalAlloc
        ciShowUserValue
        ciCurrency
        ciUseBalanceCheck
        ciMinBalance
        ciMaxBalance
        ciCompany
        ciNomAn1
        ciNomAn2
        ciNomAn3
        ciNomAn4
        ciNomAn5
        ciNomAn6
        ciNomAn7
        ciNomAn8
        ciNomAn9
        ciNomAn10
        ciProfile
        ciCommId
        ciRoleView
        ciRoleModify
        ciRoleAddLedger
        ciRolePost
        ciUserfieldSetId
        FieldCount
    End Enum
    ''' <summary>
    ''' Cached associated objects, built on first request by AssocItem or __GetIndices and released
    ''' through FreeObject when their source fields change or the data is cleared.
    ''' </summary>
    Private _ledger As IPSFNetDataItem
    Private _comment As IPSFNetDataItem
    Private _currency As IPSFNetDataItem
    Private _userfieldSet As IPSFNetDataItem
    Private _indices As IPSFNetDataList
    Public Sub New()
    End Sub
    Protected Overrides Sub LoadData(ByVal index As Integer)
        ' A new or unavailable item has no stored row to read, so nothing is queried; an item
        ' without a key is treated as new.
        If TheCurrentState = DataStates.PSFDS_NEW OrElse TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then Return
        If Not KeyHasBeenSet Then
            TheCurrentState = DataStates.PSFDS_NEW
            Return
        End If

        Try
            Dim iQuery As Integer = MyFieldDefinitions(index).Query
            ' A field whose definition has no positive Query has no query of its own; the first
            ' such request still runs query 1 so the state gets tested, and later requests return
            ' at once.
            If iQuery <= 0 Then
                If TheStateHasBeenTested Then Return
                iQuery = 1
            End If
            Using SqlHelper As New MelretixSqlHelper(TheDatabase)
                SqlHelper.AddStatement()
                SqlHelper.NoTableLocks = True
                SqlHelper.AddTable("[M_NOMINAL]")
                ' At most one row is read, matched by the key from SetKeyFromData.
                SqlHelper.SetLimit(1)
                SqlHelper.AddStatementPredicate(TheKey)

                OnLoadData(iQuery, SqlHelper)
            End Using

        Catch e As Exception
            ' Any failure leaves the item in the error state instead of propagating to the caller.
            CUtils.TraceException(e)
            TheCurrentState = DataStates.PSFDS_ERROR
        End Try
    End Sub
    Protected Overrides Sub SetKeyFromData()
        ' The ID wins when present, so ID 42 gives the key [M_NOMINAL].[ID]=42; otherwise the
        ' quoted NOMINAL code is matched together with the session's company code, and with
        ' neither the key is empty.
        If FieldHasValue(PSFCI_Nominal.FieldIndices.ciId) Then
            TheKey = "[M_NOMINAL].[ID]=" & FieldValueAsString(FieldIndices.ciId)
        ElseIf FieldHasValue(FieldIndices.ciNominal) Then
            TheKey = String.Format("[M_NOMINAL].[NOMINAL]={0} AND [M_NOMINAL].[COMPANYCODE]={1}", _
                CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciNominal)), _
                CUtils.QuoteForSQL(TheCompany))
        Else
            TheKey = String.Empty
        End If
    End Sub
    Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
        MyBase.OnCopyData(sourceDataItem)
        ' The copy must not point at the source's comment record through the same CommId, so the
        ' link is cleared after the base copy.
        ValueArray(FieldIndices.ciCommId) = Nothing
    End Sub
    Private Sub PSFCI_Nominal_OnMarkDeleted(sender As Object, e As System.EventArgs) Handles Me.MarkedAsDeleted
        ' Deleting a nominal cascades: the index list is loaded if needed so every index row can
        ' be marked deleted, while the comment is marked only if it was already loaded.
        Dim Indices As IPSFNetDataList = __GetIndices()
        If Indices IsNot Nothing Then Indices.MarkAllDeleted()
        If _comment IsNot Nothing Then _comment.MarkDeleted()
    End Sub
    Private Sub PSFCI_Nominal_OnClearData(sender As Object, e As System.EventArgs) Handles Me.DataCleared
        ' Children stop being watched before they are freed, so no change notice from a released
        ' child reaches this item; the next request rebuilds each one from the new data.
        MonitorChildPropertyChanged(_indices, False)
        MonitorChildPropertyChanged(_ledger, False)
        MonitorChildPropertyChanged(_comment, False)
        FreeObject(_ledger)
        FreeObject(_comment)
        FreeObject(_currency)
        FreeObject(_indices)
        FreeObject(_userfieldSet)
    End Sub
    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get
            ' Pending changes in the index list, ledger or comment also count as changes to the
            ' nominal; the currency and userfield-set items are not checked.
            If MyBase.IsModified Then Return True
            If (_indices IsNot Nothing AndAlso _indices.Modified) Then Return True
            If (_ledger IsNot Nothing AndAlso _ledger.Modified) Then Return True
            If (_comment IsNot Nothing AndAlso _comment.Modified) Then Return True
            Return False
        End Get
    End Property

    Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem
        ' View access is checked before any associated object is handed out.
        MustHaveViewAccess()
        Select Case typeOfData
            Case DataTypes.PSFDT_LEDGER
                ' The ledger item is found from the LEDGER code and LEDGER_ID fields and stays
                ' cached in _ledger until one of them is set again.
                Return GetLedgerDataItem(_ledger, FieldIndices.ciLedger, Integer.MinValue, FieldIndices.ciLedgerId, True)
            Case DataTypes.PSFDT_CURRENCY
                Return GetCurrencyDataItem(_currency, FieldIndices.ciCurrency)
            Case DataTypes.PSFDT_COMMENT
                Return GetCommentDataItem(_comment, FieldIndices.ciCommId, True)
            Case DataTypes.PSFDT_USERFIELD_SET
                Return GetUserfieldSetDataItem(_userfieldSet, FieldIndices.ciUserfieldSetId)
            Case Else
                Return MyBase.AssocItem(typeOfData)
        End Select
    End Function

    Protected Overrides Function AssocList(typeOfData As DataTypes) As IPSFNetDataList
        MustHaveViewAccess()
        Select Case (typeOfData)
            Case DataTypes.PSFDT_NOMINDEX
                Return __GetIndices()
            Case Else
                Return MyBase.AssocList(typeOfData)
        End Select
    End Function
    Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles Me.ValueSet
        ' Fields that feed a cached child free that child so the next AssocItem call rebuilds it
        ' from the new value; other fields are normalised in place right after they are set.
        Select Case e.FieldIndex
            Case PSFCI_Nominal.FieldIndices.ciLedger, PSFCI_Nominal.FieldIndices.ciLedgerId
                MonitorChildPropertyChanged(_ledger, False)
                FreeObject(_ledger)
            Case PSFCI_Nominal.FieldIndices.ciAccess
                ' ACCESS is converted to an integer and passed through AdjustValueRange with the
                ' bounds 0 and 9.
                ValueArray(PSFCI_Nominal.FieldIndices.ciAccess) = CUtils.AdjustValueRange(CUtils.VarAsInt(ValueArray(PSFCI_Nominal.FieldIndices.ciAccess)), 0, 9)
            Case PSFCI_Nominal.FieldIndices.ciInputAllowed
                ' INPUTALLOWED is stored as a flag string: any value VarAsBool reads as true
                ' becomes Y, everything else becomes N.
                If CUtils.VarAsBool(ValueArray(e.FieldIndex)) Then
                    ValueArray(e.FieldIndex) = "Y"
                Else
                    ValueArray(e.FieldIndex) = "N"
                End If
            Case PSFCI_Nominal.FieldIndices.ciShowUserValue
                ' These code fields are rewritten through VarIsOneOf with the codes listed for
                ' each.
                ValueArray(e.FieldIndex) = CUtils.VarIsOneOf(ValueArray(e.FieldIndex), "NOC", "N")
            Case PSFCI_Nominal.FieldIndices.ciType
                ValueArray(e.FieldIndex) = CUtils.VarIsOneOf(ValueArray(e.FieldIndex), "TB", "T")
            Case PSFCI_Nominal.FieldIndices.ciUserfieldSetId
                FreeObject(_userfieldSet)
            Case PSFCI_Nominal.FieldIndices.ciCurrency
                FreeObject(_currency)
            Case PSFCI_Nominal.FieldIndices.ciDetailStatus
                ValueArray(e.FieldIndex) = CUtils.VarIsOneOf(ValueArray(e.FieldIndex), "NOH", "N")
            Case PSFCI_Nominal.FieldIndices.ciCommId
                MonitorChildPropertyChanged(_comment, False)
                FreeObject(_comment)
            Case PSFCI_Nominal.FieldIndices.ciRoleView, PSFCI_Nominal.FieldIndices.ciRoleModify, PSFCI_Nominal.FieldIndices.ciRoleAddLedger, PSFCI_Nominal.FieldIndices.ciRolePost
                ' Role codes pass through FixMelretixCode whenever they are set.
                ValueArray(e.FieldIndex) = CUtils.FixMelretixCode(CUtils.VarAsStr(ValueArray(e.FieldIndex)))
            Case PSFCI_Nominal.FieldIndices.ciAllocation, PSFCI_Nominal.FieldIndices.ciExternalAlloc
        End Select
    End Sub
    Protected Overrides ReadOnly Property ShouldHideData() As Boolean
        Get
            ' Without a session nothing is hidden; with nominal security enabled the row is hidden
            ' unless the user holds the ROLE_VIEW role, taken from the field's OriginalValue
            ' rather than its current value.
            If TheSession Is Nothing Then Return False
            If TheSession.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) Then
                Return Not TheSession.UserHasSecurityRole(CUtils.VarAsStr(OriginalValue(FieldIndices.ciRoleView)))
            Else
                Return False
            End If
        End Get
    End Property
    Protected Overrides Sub GetChildXmlData(xmlParent As System.Xml.XmlElement, forTemplate As Boolean)
        ' The comment item and then the index list are appended as child elements; both go through
        ' AssocItem and AssocList, so they require view access and may load those children.
        CUtils.AddInXml(xmlParent, CType(AssocItem(DataTypes.PSFDT_COMMENT), IPSFSerialiseXml).XmlData(forTemplate))
        CUtils.AddInXml(xmlParent, CType(AssocList(DataTypes.PSFDT_NOMINDEX), IPSFSerialiseXml).XmlData(forTemplate))
    End Sub
    Private Function __GetIndices() As IPSFNetDataList
        ' The list is created once and reused; PreCache makes its load also fetch each key's
        ' title.
        If _indices Is Nothing Then
            Try
                _indices = NewDataList(GetType(PSFCL_NominalIndices))
                _indices.PreCache = True
                If Not IsDataExisting Then
                    ' An unsaved nominal has no index rows, so the key 1=0 matches nothing instead
                    ' of querying by an empty code.
                    _indices.Key = "1=0"
                Else
                    ' The NOMINAL code is needed for the key, so it is loaded first if missing;
                    ' the list's own load adds the company filter, which is why only the code goes
                    ' into this key.
                    If Not FieldHasValue(FieldIndices.ciNominal) Then LoadData(0)
                    _indices.Key = "[NOMINAL]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciNominal))
                End If

            Catch e As Exception
                ' On failure the list stays Nothing, which the delete handler allows for, and the
                ' next call tries to build it again.
                CUtils.TraceException(e)
                _indices = Nothing
            Finally
                MonitorChildPropertyChanged(_indices, True)
            End Try
        End If
        Return _indices
    End Function

    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            ' Equals 34, the number of entries in MyFieldDefinitions.
            Return FieldIndices.FieldCount
        End Get
    End Property
    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property
    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        ' Out-of-range indices give ?? rather than throwing.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return "??"
        Else
            Return MyFieldDefinitions(fieldIndex).Field
        End If
    End Function
    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        ' Names are matched ignoring case, so ledger_id returns 4; an unknown name returns -1.
        For iIndex As Integer = 0 To FieldCount - 1
            If String.Compare(MyFieldDefinitions(iIndex).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return iIndex
            End If
        Next
        Return -1
    End Function
    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' Indices outside the table count as read-only, so callers never try to write them.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return True
        Else
            Return MyFieldDefinitions(fieldIndex).Readonly
        End If
    End Function
    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        ' Out-of-range indices fall back to dtString.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return ItemDataTypes.dtString
        Else
            Return MyFieldDefinitions(fieldIndex).Type
        End If
    End Function
    ''' <summary>
    ''' Shadows the base member so the type reports PSFDT_NOMINAL without needing an instance.
    ''' </summary>
    Public Shared Shadows ReadOnly Property ItemDataType() As DataTypes
        Get
            Return MyType
        End Get
    End Property
End Class
