' Models a bank account row from M_BANKACCT and the objects that hang off it: its nominal, its
' account, a comment and the list of bank sheets. The item is keyed either by ID or by bank
' account code within the active company, and LoadData reads one row using that key. Children are
' created on first request through AssocItem and AssocList and cached in private fields. They are
' freed when the fields they depend on change or when the data is cleared, and the comment and
' sheet list also count toward IsModified. OnValueSet normalises written values, and
' ShouldHideData checks the nominal's view role when nominal security is enabled.
Imports System.Xml

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCI_BankAccount
    Inherits MELRETIXDataItemBase

#Region "Global constants"

    Friend Const MyType As DataTypes = DataTypes.PSFDT_BANKACCOUNT
    ''' <summary>
    ''' Cached children are built on first request by AssocItem or GetSheets. OnValueSet and the
    ''' DataCleared handler release them so they are rebuilt from current field values.
    ''' </summary>
    Private _nominal As IPSFNetDataItem
    Private _account As IPSFNetDataItem
    Private _comment As IPSFNetDataItem
    Private _sheets As IPSFNetDataList

#End Region

#Region "Class building"

    ''' <summary>
    ''' Entries must stay in FieldIndices order, because FieldCount and the lookup functions index
    ''' this array directly.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
        {
            New DataItemFieldDefinition( _
                "ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, _
                "", "", "", _
                0, True, 0, False, True _
            ), _
            New DataItemFieldDefinition( _
                "BANKACCT", MELRETIXDataItemBase.ItemDataTypes.dtString, _
                "", "", "", _
                0, True, -12, True, False _
            ), _
            New DataItemFieldDefinition( _
                "TITLE", MELRETIXDataItemBase.ItemDataTypes.dtString, _
                "", "", "", _
                1, False, 40, True, False _
            ), _
            New DataItemFieldDefinition( _
                "NOMINAL", MELRETIXDataItemBase.ItemDataTypes.dtString, _
                "", "", "", _
                1, False, -12, False, False _
            ), _
            New DataItemFieldDefinition( _
                "ACCOUNT", MELRETIXDataItemBase.ItemDataTypes.dtString, _
                "", "", "", _
                1, False, -12, False, False _
            ), _
            New DataItemFieldDefinition( _
                "SORTCODE", MELRETIXDataItemBase.ItemDataTypes.dtString, _
                "", "", "", _
                1, False, -12, False, False _
            ), _
            New DataItemFieldDefinition( _
                "BALANCE", MELRETIXDataItemBase.ItemDataTypes.dtDecimal, _
                "", "", "", _
                1, False, 0, False, False _
            ), _
            New DataItemFieldDefinition( _
                "LASTSHEET", MELRETIXDataItemBase.ItemDataTypes.dtInteger, _
                "", "", "", _
                1, False, 0, False, False _
            ), _
            New DataItemFieldDefinition( _
                "BANKTYPE", MELRETIXDataItemBase.ItemDataTypes.dtString, _
                "", "", "", _
                1, False, -1, True, False _
            ), _
            New DataItemFieldDefinition( _
                "ACCESS", MELRETIXDataItemBase.ItemDataTypes.dtInteger, _
                "", "", "", _
                1, False, 0, True, False _
            ), _
            New DataItemFieldDefinition( _
                "INPUTALLOWED", MELRETIXDataItemBase.ItemDataTypes.dtString, _
                "", "", "", _
                1, False, -1, True, False _
            ), _
            New DataItemFieldDefinition( _
                "COMMID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, _
                "", "", "", _
                1, True, 0, True, True _
            )
        }

    '---------------------------------------------------------------------------------------------------
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum FieldIndices
        ''' <summary>
        ''' Each value is the position of its field in MyFieldDefinitions; for example, ciCommId is
        ''' 11.
        ''' </summary>
        ciId = 0
        ciBankAcct
        ciTitle
        ciNominal
        ciAccount
        ciSortCode
        ciBalance
        ciLastSheet
        ciBankType
        ciAccess
        ciInputAllowed
        ciCommId
        FieldCount
    End Enum

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "MELRETIX Class Framework Support - standard service routines"

    ''' <summary>
    ''' MELRETIX Class FW support: Query the database to load the required data into the object
    ''' </summary>
    ''' <param name="index">The field index for which a query is required</param>
    ''' <remarks></remarks>
    Protected Overrides Sub LoadData(ByVal index As Integer)
        ' Loading only happens for an item that is neither new nor unavailable, and an item
        ' without a key becomes new.
        If TheCurrentState <> DataStates.PSFDS_NEW AndAlso TheCurrentState <> DataStates.PSFDS_UNAVAILABLE Then
            If Not KeyHasBeenSet Then
                TheCurrentState = DataStates.PSFDS_NEW
            Else
                Try
                    Dim queryToUse As Integer = MyFieldDefinitions(index).Query
                    ' Fields with query 0 or less trigger query 1 only until the state has been
                    ' tested; after that, they cause no further query.
                    If queryToUse <= 0 Then
                        If TheStateHasBeenTested Then Exit Sub
                        queryToUse = 1
                    End If

                    Using sqlh As New MelretixSqlHelper(TheDatabase)
                        sqlh.AddStatement()
                        sqlh.NoTableLocks = True
                        sqlh.AddTable("[M_BANKACCT]")
                        sqlh.SetLimit(1)
                        ' TheKey is built by SetKeyFromData and is already a complete SQL
                        ' condition.
                        sqlh.AddStatementPredicate(TheKey)

                        OnLoadData(queryToUse, sqlh)

                    End Using

                Catch ex As Exception
                    ' Errors are traced and put the item in the error state; they are not
                    ' rethrown.
                    CUtils.TraceException(ex)
                    TheCurrentState = DataStates.PSFDS_ERROR
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' MELRETIX Class FW support: Make any modifications needed to the key
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub SetKeyFromData()
        ' The ID takes priority. For example, ID 7 gives the key "[ID]=7". A bank account code
        ' alone must be paired with the active company, because the code is only looked up within
        ' one company.
        If FieldHasValue(FieldIndices.ciId) Then
            TheKey = "[ID]=" & FieldValueAsString(FieldIndices.ciId)
        ElseIf FieldHasValue(FieldIndices.ciBankAcct) Then
            TheKey = "[BANKACCT]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciBankAcct)) & " AND [COMPANYCODE]=" & CUtils.QuoteForSQL(TheSession.ActiveCompany)
        Else
            ' With neither ID nor code set, the key is empty.
            TheKey = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' The comment ID is never copied.
    ''' </summary>
    ''' <param name="sourceDataItem"></param>
    Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
        MyBase.OnCopyData(sourceDataItem)
        ' The copy starts with comment ID 0, so it does not point at the source item's comment.
        ValueArray(FieldIndices.ciCommId) = 0
    End Sub

    ''' <summary>
    ''' When a bank account is deleted, delete its comment.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub PSFCI_BankAccount_OnMarkDeleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MarkedAsDeleted
        ' Only a comment already loaded into _comment is marked deleted; nothing is loaded just to
        ' delete it.
        If _comment IsNot Nothing Then _comment.MarkDeleted()
    End Sub

    ''' <summary>
    ''' When data is cleared, remove all the children.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub PSFCI_BankAccount_OnClearData(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DataCleared
        ' Monitoring is switched off for the comment and sheets, the two monitored children,
        ' before all four cached children are freed. The next request then rebuilds them from the
        ' newly loaded data.
        MonitorChildPropertyChanged(_comment, False)
        MonitorChildPropertyChanged(_sheets, False)
        FreeObject(_nominal)
        FreeObject(_account)
        FreeObject(_comment)
        FreeObject(_sheets)
    End Sub

    ''' <summary>
    ''' Determine if this data item needs saving.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get
            ' The item needs saving if its own fields changed, or if a loaded sheet list or
            ' comment changed. Children that were never loaded count as unchanged.
            If MyBase.IsModified Then Return True
            If _sheets IsNot Nothing AndAlso _sheets.Modified Then Return True
            If _comment IsNot Nothing AndAlso _comment.Modified Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Return the requested sub-item.
    ''' </summary>
    ''' <param name="typeOfData">The PSFDT_xyz constant of the sub-item.</param>
    ''' <returns>The initialised sub-item.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem
        ' View access is required before any child item is handed out.
        MustHaveViewAccess()
        Select Case typeOfData
            Case DataTypes.PSFDT_NOMINAL
                Return GetNominalDataItem(_nominal, FieldIndices.ciNominal, Integer.MinValue, False)
            Case DataTypes.PSFDT_ACCOUNT
                ' The account lookup uses the NOMINAL field as well as ACCOUNT, which is why a
                ' change to NOMINAL also frees _account.
                Return GetAccountDataItem(_account, FieldIndices.ciAccount, Integer.MinValue, FieldIndices.ciNominal, Integer.MinValue, Integer.MinValue)
            Case DataTypes.PSFDT_COMMENT
                Return GetCommentDataItem(_comment, FieldIndices.ciCommId, True)
            Case Else
                Return MyBase.AssocItem(typeOfData)
        End Select
    End Function

    ''' <summary>
    ''' Return the requested sub-list.
    ''' </summary>
    ''' <param name="typeOfData">The PSFDT_xyz constant of the sub-list.</param>
    ''' <returns>The initialised sub-list.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function AssocList(ByVal typeOfData As DataTypes) As IPSFNetDataList
        MustHaveViewAccess()
        Select Case typeOfData
            Case DataTypes.PSFDT_BANKSHEET
                ' Sheets come from the cached list built by GetSheets.
                Return GetSheets()
            Case Else
                Return MyBase.AssocList(typeOfData)
        End Select
    End Function

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Enforce business rules about the value that have been set
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub OnValueSet(ByVal sender As Object, ByVal e As ValueSetEventArgs) Handles Me.ValueSet

        ' Deal with related fields
        Select Case e.FieldIndex
            ' The stored BANKTYPE becomes the result of testing the written value against the two
            ' listed values.
            Case FieldIndices.ciBankType
                ValueArray(e.FieldIndex) = CUtils.VarIsOneOf(ValueArray(e.FieldIndex), "13204", "1")

            Case FieldIndices.ciInputAllowed
                ' Any value that converts to True is stored as "Y", and everything else as "N".
                ' For example, True becomes "Y" and 0 becomes "N".
                If CUtils.VarAsBool(ValueArray(e.FieldIndex)) Then
                    ValueArray(e.FieldIndex) = "Y"
                Else
                    ValueArray(e.FieldIndex) = "N"
                End If

            Case FieldIndices.ciAccess
                ' ACCESS is converted to an integer and passed to AdjustValueRange with the bounds
                ' 0 and 9.
                ValueArray(e.FieldIndex) = CUtils.AdjustValueRange(CUtils.VarAsInt(ValueArray(e.FieldIndex)), 0, 9)

            Case FieldIndices.ciNominal
                ' The cached nominal and account both depend on NOMINAL, so both are dropped and
                ' re-resolved on the next request.
                FreeObject(_nominal)
                FreeObject(_account)

            Case FieldIndices.ciAccount
                FreeObject(_account)

            ' These fields need no follow-up work when set.
            Case FieldIndices.ciSortCode

            Case FieldIndices.ciBalance
            Case FieldIndices.ciLastSheet

            Case FieldIndices.ciCommId
                ' A new comment ID makes the cached comment stale, so it is unmonitored and
                ' dropped; the next AssocItem call loads the comment for the new ID.
                MonitorChildPropertyChanged(_comment, False)
                FreeObject(_comment)

        End Select
    End Sub

#End Region

#Region "Security"

    ''' <summary>
    ''' Provides the calling code with the ability to determine if the data in this data item is cover by some security role.
    ''' </summary>
    ''' <returns><c>True</c> if the item should be hidden away, <c>False</c> otherwise.</returns>
    Protected Overrides ReadOnly Property ShouldHideData() As Boolean
        Get
            ' Data is never hidden when there is no session or when nominal security is off.
            If TheSession Is Nothing Then Return False
            If Not TheSession.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals) Then Return False
            Try
                ' The nominal code must be loaded before its security role can be looked up.
                If Not FieldHasValue(FieldIndices.ciNominal) Then LoadData(FieldIndices.ciNominal)
                Using sqlh As New MelretixSqlHelper(TheDatabase)
                    sqlh.AddStatement()
                    sqlh.NoTableLocks = True
                    sqlh.AddTable("[M_NOMINAL]")
                    sqlh.SetLimit(1)
                    sqlh.AddField("[ROLE_VIEW]")
                    ' The view role is read from the nominal with this code in the active company.
                    sqlh.AddStatementPredicate("[NOMINAL]=" & sqlh.AddParameter(FieldValueAsString(FieldIndices.ciNominal)))
                    sqlh.AddCompanyPredicate(TheSession.ActiveCompany)
                    Using dl As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession)
                        Dim r As String = CUtils.VarAsStr(dl.ExecScalarQuery(sqlh))
                        ' The item is hidden when the user lacks the nominal's view role.
                        Return Not TheSession.UserHasSecurityRole(r)
                    End Using
                End Using
            Catch ex As Exception
                ' On failure, the item enters the error state and its data is not hidden.
                CUtils.TraceException(ex)
                TheCurrentState = DataStates.PSFDS_ERROR
            End Try
            Return False
        End Get
    End Property

#End Region

#Region "Xml"

    Protected Overrides Sub GetChildXmlData(ByVal xmlParent As XmlElement, ByVal forTemplate As Boolean)
        ' The comment is written first, then the sheets. Going through AssocItem and AssocList
        ' means serialising also requires view access and loads both children.
        CUtils.AddInXml(xmlParent, DirectCast(AssocItem(DataTypes.PSFDT_COMMENT), IPSFSerialiseXml).XmlData(forTemplate))
        CUtils.AddInXml(xmlParent, DirectCast(AssocList(DataTypes.PSFDT_BANKSHEET), IPSFSerialiseXml).XmlData(forTemplate))
    End Sub

#End Region

#Region "Child properties"

    Private Function GetSheets() As IPSFNetDataList
        ' The list is built only once, and later calls return the cached instance.
        If _sheets IsNot Nothing Then Return _sheets
        Try
            _sheets = NewDataList(GetType(PSFCL_BankSheets))
            _sheets.PreCache = True
            If Not IsDataExisting Then
                ' An item not yet stored gets the key "1=0", which matches no rows and so yields
                ' an empty sheet list.
                _sheets.Key = "1=0"
            Else
                ' Sheets are filtered by bank account code, so the code is loaded first if only
                ' the ID is known.
                If Not FieldHasValue(FieldIndices.ciBankAcct) Then
                    LoadData(FieldIndices.ciBankAcct)
                End If
                _sheets.Key = "[BANKACCT]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciBankAcct))
            End If
        Catch ex As Exception
            CUtils.TraceException(ex)
            ' After a failure, the cache stays empty, so the next call tries again.
            _sheets = Nothing
        Finally
            ' This runs on both paths, so monitoring is enabled whenever a list was built.
            MonitorChildPropertyChanged(_sheets, True)
        End Try
        Return _sheets
    End Function

#End Region

#Region "Field information"

    ''' <summary>
    ''' Must match FieldIndices.FieldCount and the length of MyFieldDefinitions.
    ''' </summary>
    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return 12
        End Get
    End Property

    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        ' Out-of-range indexes give "??".
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return "??"
        Else
            Return MyFieldDefinitions(fieldIndex).Field
        End If
    End Function

    ''' <summary>
    ''' Names are matched case-insensitively. For example, "sortcode" returns 5; an unknown name
    ''' returns -1.
    ''' </summary>
    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        For i As Integer = 0 To FieldCount - 1
            If String.Compare(MyFieldDefinitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' Indexes outside the table are treated as read-only.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return True
        Else
            Return MyFieldDefinitions(fieldIndex).Readonly
        End If
    End Function

    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As MELRETIXDataItemBase.ItemDataTypes
        ' Unknown indexes are reported as string-typed.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return MELRETIXDataItemBase.ItemDataTypes.dtString
        Else
            Return MyFieldDefinitions(fieldIndex).Type
        End If
    End Function

    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return MyType
        End Get
    End Property

#End Region

End Class
