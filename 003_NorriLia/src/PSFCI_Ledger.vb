' Represents one row of the M_LEDGER table as an editable data item (PSFCI_Ledger) and a list of
' such rows (PSFCL_Ledgers). The item builds its key from ID or the ledger code and loads fields
' through a one-row query. It normalises values as they are set and lazily attaches a nominal
' item, a comment, user-field definitions and ledger-level payment term profiles; changes in the
' loaded children count toward its own modified state. The list runs one query for ID and LEDGER,
' can pre-cache six more columns, and narrows the rows by the caller's security filter. It then
' creates items keyed from each row's first two columns.
Imports System.Collections.Generic
Imports NorriLia.MELRETIXDataItemBase
Imports System.Xml

''' <summary>MELRETIX Ledger Master Data Item</summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCI_Ledger
   Inherits MELRETIXDataItemBase

   <System.Runtime.InteropServices.ComVisible(False)>
   Public Enum FieldIndices
      ciLedger
      ciTitle
      ciType
      ciNominal
      ciAccess
      ciDetailStatus
      ciInputAllowed
      ciAccountRange
      ciFromAccount
      ciToAccount
      ciVatDefCtryCode
      ciAddressFormat
      ciChangeRef
      ciExternalAlloc
      ciWriteoffLimit
      ciWriteoffDocType
      ciCurrDiffDocType
      ciAdvancedSearch
      ciId
      ciFlags
      ciCommId
      ciValidation
      ciAccDefaultTab
      ciBankDetailsRequired
      ciPaymentTermsRequired
      ' --------- DB Role Security
      ciRoleView
      ciRoleModify
      ciRoleViewAccount
      ciRoleModifyAccount
      ciRolePost
      FieldCount
   End Enum

     ''' <summary>
     ''' Passed to GetNominalDataItem by AssocItem, and freed whenever the NOMINAL value changes or
     ''' the data is cleared.
     ''' </summary>
     Private _nominal As IPSFNetDataItem
     ''' <summary>
     ''' Built on first request by GetUserFieldDefns, then monitored for property changes and
     ''' counted by IsModified while it is loaded.
     ''' </summary>
     Private _userFieldDefinnitions As IPSFNetDataList
     ''' <summary>
     ''' Built on first request by GetPaymentTermProfiles, then monitored for property changes and
     ''' counted by IsModified while it is loaded.
     ''' </summary>
     Private _paymentTermProfiles As IPSFNetDataList

     ''' <summary>
     ''' Passed to GetCommentDataItem by AssocItem. It is freed when COMMID changes, marked deleted
     ''' along with the ledger, and included in IsModified.
     ''' </summary>
     Private _comment As IPSFNetDataItem
   Friend Const MyType As DataTypes = DataTypes.PSFDT_LEDGER
     ''' <summary>
     ''' One definition per FieldIndices entry, in enum order. GetFieldName, IsFieldReadOnly,
     ''' GetFieldType and LoadData read the Field, Readonly, Type and Query members of these entries
     ''' by enum position.
     ''' </summary>
     Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
   {New DataItemFieldDefinition("LEDGER", ItemDataTypes.dtString, "", "", "", 0, True, -12, True, False), _
New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, "", "", "", 1, False, 40, True, False), _
New DataItemFieldDefinition("TYPE", ItemDataTypes.dtString, "", "", "", 1, True, -1, True, False), _
New DataItemFieldDefinition("NOMINAL", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False), _
New DataItemFieldDefinition("ACCESS", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, True, False), _
New DataItemFieldDefinition("DETAILSTATUS", ItemDataTypes.dtString, "", "", "", 1, False, -1, True, False), _
New DataItemFieldDefinition("INPUTALLOWED", ItemDataTypes.dtString, "", "", "", 1, False, -1, True, False), _
New DataItemFieldDefinition("ACCOUNTRANGE", ItemDataTypes.dtString, "", "", "", 2, False, -1, False, False), _
New DataItemFieldDefinition("FROMACCOUNT", ItemDataTypes.dtString, "", "", "", 2, False, -12, False, False), _
New DataItemFieldDefinition("TOACCOUNT", ItemDataTypes.dtString, "", "", "", 2, False, -12, False, False), _
New DataItemFieldDefinition("VATDEFCTRYCODE", ItemDataTypes.dtString, "", "", "", 2, False, 2, False, False), _
New DataItemFieldDefinition("ADDRESSFORMAT", ItemDataTypes.dtString, "", "", "", 2, False, 4, False, False), _
New DataItemFieldDefinition("CHANGEREF", ItemDataTypes.dtInteger, "", "", "", 2, False, 0, False, True), _
New DataItemFieldDefinition("EXTERNALALLOC", ItemDataTypes.dtString, "", "", "", 2, False, -1, False, False), _
New DataItemFieldDefinition("WRITEOFFLIMIT", ItemDataTypes.dtDecimal, "", "", "", 2, False, 0, False, False), _
New DataItemFieldDefinition("WRITEOFFDOCTYPE", ItemDataTypes.dtString, "", "", "", 2, False, -4, False, False), _
New DataItemFieldDefinition("CURRDIFFDOCTYPE", ItemDataTypes.dtString, "", "", "", 2, False, -4, False, False), _
New DataItemFieldDefinition("ADVANCEDSEARCH", ItemDataTypes.dtString, "", "", "", 2, False, -1, False, False), _
New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True), _
New DataItemFieldDefinition("FLAGS", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, False, False), _
New DataItemFieldDefinition("COMMID", ItemDataTypes.dtInteger, "", "", "", 2, True, 0, False, True), _
New DataItemFieldDefinition("VALIDATION", ItemDataTypes.dtString, "", "", "", 2, False, 256, False, False), _
New DataItemFieldDefinition("ACC_DEFAULT_TAB", ItemDataTypes.dtString, "", "", "", 2, False, 20, False, False), _
New DataItemFieldDefinition("BANK_DETAILS_REQUIRED", ItemDataTypes.dtBoolean, "", "", "", 2, False, 0, False, False), _
New DataItemFieldDefinition("PAYMENT_TERMS_REQUIRED", ItemDataTypes.dtBoolean, "", "", "", 2, False, 0, False, False), _
New DataItemFieldDefinition("ROLE_VIEW", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False), _
New DataItemFieldDefinition("ROLE_MODIFY", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False), _
New DataItemFieldDefinition("ROLE_VIEW_ACCOUNT", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False), _
New DataItemFieldDefinition("ROLE_MODIFY_ACCOUNT", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False), _
New DataItemFieldDefinition("ROLE_POST", ItemDataTypes.dtString, "", "", "", 1, False, -12, True, False)}

   ''' <summary>
   ''' Returns 30, the number of real fields, taken from the sentinel last enum member.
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

     ''' <summary>
     ''' Out-of-range indices, including negatives and FieldCount itself, return the placeholder
     ''' "??" instead of throwing.
     ''' </summary>
     Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String

         If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
             Return "??"
         Else
             Return MyFieldDefinitions(fieldIndex).Field
         End If

     End Function

     ''' <summary>
     ''' Linear search over the definitions' Field names using an ordinal, case-insensitive
     ''' comparison. It returns the index of the first match, or -1 when no name matches.
     ''' </summary>
     Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer

         For i As Integer = 0 To FieldCount - 1
             If String.Compare(MyFieldDefinitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                 Return i
             End If
         Next

         Return -1

     End Function

     ''' <summary>
     ''' Any out-of-range index reports True (read-only) instead of throwing.
     ''' </summary>
     Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean

         If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
             Return True
         Else
             Return MyFieldDefinitions(fieldIndex).Readonly
         End If

     End Function

     ''' <summary>
     ''' Unknown indices fall back to dtString rather than throwing.
     ''' </summary>
     Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes

         If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
             Return ItemDataTypes.dtString
         Else
             Return MyFieldDefinitions(fieldIndex).Type
         End If

     End Function

   Public Shared ReadOnly Property ItemDataType() As DataTypes
      Get
         Return MyType
      End Get
   End Property

   Public Sub New()

      MyBase.New()

   End Sub

   ' Persistent Methods
     Protected Overrides Sub LoadData(ByVal index As Integer)

         ' Items in the NEW or UNAVAILABLE state are never queried. For the rest, a missing key
         ' turns the item into NEW instead of running a query.
         If Not (TheCurrentState = DataStates.PSFDS_NEW OrElse TheCurrentState = DataStates.PSFDS_UNAVAILABLE) Then

             If Not KeyHasBeenSet Then
                 TheCurrentState = DataStates.PSFDS_NEW
             Else
                 Try

                     ' The requested field's Query value is what OnLoadData receives. A value of 0
                     ' or less ends the load when the state has already been tested; otherwise it
                     ' is replaced by 1 so that the query still runs.
                     Dim index2 As Integer = MyFieldDefinitions(index).Query
                     If index2 <= 0 Then
                         If TheStateHasBeenTested Then
                             Exit Sub
                         Else
                             index2 = 1
                         End If
                     End If

                     ' Builds a single-row read of M_LEDGER without table locks, restricted by the
                     ' key from SetKeyFromData, and leaves column selection and reading to
                     ' OnLoadData. The Using block disposes the helper even when loading throws.
                     Using Sql As New MelretixSqlHelper(TheDatabase)
                         Sql.AddStatement()
                         Sql.NoTableLocks = True

                         Sql.AddTable("[M_LEDGER]")
                         Sql.SetLimit(1)
                         Sql.AddStatementPredicate(TheKey)

                         OnLoadData(index2, Sql)
                     End Using

                 Catch ex As Exception
                     ' Any failure is traced and leaves the item in the ERROR state rather than
                     ' propagating to the caller.
                     CUtils.TraceException(ex)
                     TheCurrentState = DataStates.PSFDS_ERROR
                 End Try
             End If

         End If
     End Sub


     Protected Overrides Sub SetKeyFromData()

         ' ID is preferred as the key, so an ID of 5 gives [M_LEDGER].[ID]=5 whatever the ledger
         ' code is. The code is used only when ID is empty, and it goes through QuoteForSQL
         ' because it is a string. With neither value the key is cleared.
         If FieldHasValue(FieldIndices.ciId) Then
             TheKey = "[M_LEDGER].[ID]=" & FieldValueAsString(FieldIndices.ciId)
         ElseIf FieldHasValue(FieldIndices.ciLedger) Then
             TheKey = "[M_LEDGER].[LEDGER]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciLedger))
         Else
             TheKey = String.Empty
         End If

     End Sub

     Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)

         MyBase.OnCopyData(sourceDataItem)
         ' After the base copy, the comment id is reset to 0 so the copy does not refer to the
         ' source ledger's comment record.
         ValueArray(FieldIndices.ciCommId) = 0

     End Sub


     Private Sub PSFCI_Ledger_OnMarkDeleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MarkedAsDeleted
         ' Deleting the ledger also marks its comment deleted, but only when the comment has
         ' already been loaded into _comment.
         If _comment IsNot Nothing Then
             _comment.MarkDeleted()
         End If

     End Sub

     Private Sub PSFCI_Ledger_OnClearData(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DataCleared

         ' Monitoring is switched off for each monitored child before it is freed. _nominal is
         ' only freed, because this class never registers it with MonitorChildPropertyChanged.
         MonitorChildPropertyChanged(_userFieldDefinnitions, False)
         MonitorChildPropertyChanged(_comment, False)
         MonitorChildPropertyChanged(_paymentTermProfiles, False)
         FreeObject(_nominal)
         FreeObject(_userFieldDefinnitions)
         FreeObject(_comment)
         FreeObject(_paymentTermProfiles)

     End Sub

     Protected Overrides ReadOnly Property IsModified() As Boolean
         Get
             ' The ledger counts as modified when its own fields, or any loaded child (user-field
             ' definitions, payment terms or comment), are modified. Children that were never
             ' loaded count as unmodified.
             If MyBase.IsModified Then
                 Return True
             ElseIf _userFieldDefinnitions IsNot Nothing AndAlso _userFieldDefinnitions.Modified Then
                 Return True
             ElseIf _paymentTermProfiles IsNot Nothing AndAlso _paymentTermProfiles.Modified Then
                 Return True
             ElseIf (_comment IsNot Nothing AndAlso _comment.Modified) Then
                 Return True
             Else
                 Return False
             End If
         End Get
     End Property

     Protected Overrides Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem
     ' MustHaveViewAccess runs before any associated item is returned, for every data type,
     ' including those handed to the base class.
     MustHaveViewAccess()

         Select Case typeOfData
         ' The nominal is looked up from the NOMINAL field and the comment from COMMID, each with
         ' its own cache field.
         Case DataTypes.PSFDT_NOMINAL
         	Return GetNominalDataItem(_nominal, FieldIndices.ciNominal, Integer.MinValue, False)
         Case DataTypes.PSFDT_COMMENT
         	Return GetCommentDataItem(_comment, FieldIndices.ciCommId, True)
         Case Else
             Return MyBase.AssocItem(typeOfData)
         End Select

     End Function

     Protected Overrides Function AssocList(ByVal typeOfData As DataTypes) As IPSFNetDataList
     ' View access is also required before any associated list is returned.
     MustHaveViewAccess()

         ' Both lists are created on first request and reused until the data is cleared; other
         ' list types go to the base class.
         Select Case typeOfData
         Case DataTypes.PSFDT_ACCTTERMS
         Return GetPaymentTermProfiles()
         Case DataTypes.PSFDT_LEDGERUFDEFN
         Return GetUserFieldDefns()
         Case Else
             Return MyBase.AssocList(typeOfData)
         End Select

     End Function


   Private Sub OnValueSet(ByVal sender As Object, ByVal e As ValueSetEventArgs) Handles MyBase.ValueSet

         ' Runs after a value has been stored and rewrites ValueArray in place, so the normalised
         ' form is what the item keeps.
         Select Case e.FieldIndex

             Case FieldIndices.ciAccess
                 ' ACCESS is converted to an integer and passed through AdjustValueRange with the
                 ' bounds 0 and 9.
                 ValueArray(e.FieldIndex) = CUtils.AdjustValueRange(CUtils.VarAsInt(ValueArray(e.FieldIndex)), 0, 9)

             Case FieldIndices.ciInputAllowed
                 ' Any value that VarAsBool reads as true becomes "Y" and everything else becomes
                 ' "N". This is the letter that the list's PostOnly filter compares INPUTALLOWED
                 ' against.
                 If CUtils.VarAsBool(ValueArray(e.FieldIndex)) Then ValueArray(e.FieldIndex) = "Y" Else _
                  ValueArray(e.FieldIndex) = "N"

             Case FieldIndices.ciNominal
                 ' A new nominal code invalidates the cached nominal item, so the next AssocItem
                 ' call looks up the new one.
                 FreeObject(_nominal)

             Case FieldIndices.ciType
                 ' TYPE is replaced by whatever VarIsOneOf returns for the letters SPAYTXC and the
                 ' single letter S.
                 ValueArray(e.FieldIndex) = CUtils.VarIsOneOf( _
                  ValueArray(e.FieldIndex), "SPAYTXC", "S")

             Case FieldIndices.ciDetailStatus

                 ' DETAILSTATUS goes through the same VarIsOneOf call, with the letters NOH and N.
                 ValueArray(e.FieldIndex) = CUtils.VarIsOneOf( _
                  ValueArray(e.FieldIndex), "NOH", "N")

             Case FieldIndices.ciCommId
                 ' A new comment id detaches and frees the loaded comment, so AssocItem fetches
                 ' the comment for the new id.
                 MonitorChildPropertyChanged(_comment, False)
                 FreeObject(_comment)

             Case FieldIndices.ciRoleView, FieldIndices.ciRoleModify, FieldIndices.ciRoleViewAccount, _
               FieldIndices.ciRoleModifyAccount, FieldIndices.ciRolePost

                 ' Role codes are passed through FixMelretixCode before they are stored.
                 ValueArray(e.FieldIndex) = CUtils.FixMelretixCode(CUtils.VarAsStr(ValueArray(e.FieldIndex)))

         End Select

     End Sub

   Protected Overrides ReadOnly Property ShouldHideData() As Boolean
      Get

         ' With no session, or with ledger security off, nothing is hidden. With security on, the
         ' item is hidden when the user does not hold the ROLE_VIEW role.
         If TheSession Is Nothing Then Return False
         ' Test for View role
         If TheSession.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Ledgers) Then
             ' The role is read through OriginalValue rather than the current field value.
             Return Not TheSession.UserHasSecurityRole(CUtils.VarAsStr(OriginalValue(FieldIndices.ciRoleView)))
         End If
         Return False

      End Get
   End Property


     Protected Overrides Sub GetChildXmlData(ByVal xmlParent As System.Xml.XmlElement, ByVal forTemplate As Boolean)
         ' Add ledger comment
         Dim cmt As IPSFSerialiseXml = CType(AssocItem(DataTypes.PSFDT_COMMENT), IPSFSerialiseXml)

         ' Both children are obtained through AssocItem and AssocList, so serialising needs view
         ' access. The comment's XML is added before the user-field definitions' XML.
         CUtils.AddInXml(xmlParent, cmt.XmlData(forTemplate))

         Dim child As IPSFSerialiseXml
         child = CType(AssocList(DataTypes.PSFDT_LEDGERUFDEFN), IPSFSerialiseXml)
         CUtils.AddInXml(xmlParent, child.XmlData(forTemplate))
     End Sub

     Private Function GetUserFieldDefns() As IPSFNetDataList

         ' Created once and cached. After a failure the field is freed, so the next call tries
         ' again.
         If _userFieldDefinnitions Is Nothing Then
             Try
                 _userFieldDefinnitions = NewDataList(GetType(PSFCL_LedgerUFDefns))

                 _userFieldDefinnitions.PreCache = True

                 ' For a ledger that does not yet exist in the database, the key 1=0 matches no
                 ' rows and the list is empty.
                 If Not IsDataExisting Then
                     _userFieldDefinnitions.Key = "1=0" ' Return nothing
                 Else
                     ' The ID may not be loaded yet, for example when the item was keyed by ledger
                     ' code, so LoadData with field index 1 runs first. An ID of 42 then gives the
                     ' key [LEDGER_ID]=42.
                     If Not FieldHasValue(FieldIndices.ciId) Then LoadData(1)

                     If FieldHasValue(FieldIndices.ciId) Then

                         _userFieldDefinnitions.Key = "[LEDGER_ID]=" & FieldValueAsString(FieldIndices.ciId)

                     Else
                         ' If the ID is still empty after loading, the list is given the key 1=0
                         ' and returns nothing.
                         _userFieldDefinnitions.Key = "1=0" ' Return nothing
                     End If

                 End If

             Catch ex As Exception
                 CUtils.TraceException(ex)

                 FreeObject(_userFieldDefinnitions)

             Finally
                 ' Monitoring is registered in Finally, so it runs after success and after failure
                 ' alike; after a failure the field is Nothing.
                 MonitorChildPropertyChanged(_userFieldDefinnitions, True)
             End Try

         End If

         Return _userFieldDefinnitions

     End Function

   Private Function GetPaymentTermProfiles() As IPSFNetDataList
      ' Same lazy pattern as GetUserFieldDefns, but keyed by the ledger code instead of the ID.
      If _paymentTermProfiles Is Nothing Then
         Try
               _paymentTermProfiles = NewDataList(GetType(PSFCL_AccountTerms))


               _paymentTermProfiles.PreCache = True

            If Not IsDataExisting Then
               _paymentTermProfiles.Key = "1=0" ' Return nothing
            Else
               If Not FieldHasValue(FieldIndices.ciLedger) Then LoadData(1)

               ' Only profiles with a NULL ACCOUNT are selected, meaning those that belong to the
               ' ledger and not to any account in it.
               If FieldHasValue(FieldIndices.ciLedger) Then
                  _paymentTermProfiles.Key = _
                  String.Format("[LEDGER]={0} AND [ACCOUNT] IS NULL", CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciLedger)))
               Else
                  _paymentTermProfiles.Key = "1=0" ' Return nothing
               End If

            End If
         Catch ex As Exception
            CUtils.TraceException(ex)
            FreeObject(_paymentTermProfiles)
         Finally
            MonitorChildPropertyChanged(_paymentTermProfiles, True)
         End Try

      End If

      Return _paymentTermProfiles

   End Function


 End Class


''' <summary>MELRETIX Ledger Master List</summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_Ledgers
   Inherits MELRETIXDataListBase

   Public Sub New()
      MyBase.New()
         ' Items receive the defaults in PSFCL_Ledgers_OnSetItemDefaults whenever the base class
         ' raises SetItemDefaults.
         AddHandler SetItemDefaults, AddressOf PSFCL_Ledgers_OnSetItemDefaults
   End Sub

   Private Shared ReadOnly Property TheItemType() As Type
      Get
         Return GetType(PSFCI_Ledger)
      End Get
   End Property

     Protected Overrides Sub LoadData()

         ' Loads only once. Existing entries are cleared before the query, so rows are never
         ' appended to an old list.
         If Not ListHasBeenLoaded Then

             Try
                 SetListSizeToZero()

                 Using Sql As New MelretixSqlHelper(TheDatabase)
                     Sql.AddStatement()
                     Sql.NoTableLocks = True

                     ' A MaxSize of 0 or less means there is no row limit.
                     If MaxSize > 0 Then Sql.SetLimit(MaxSize)

                     Sql.AddTable("[M_LEDGER]", "[M_LEDGER]")

                     ' ID and LEDGER are added first so that they are reader columns 0 and 1,
                     ' which the read loop and CreateListItem use by position.
                     Sql.AddField("[ID],[LEDGER]")
                     If KeyHasBeenSet Then
                         ' Add the key predicate
                         Sql.AddStatementPredicate(TheKey)
                     End If
                     ' An order supplied by the caller replaces the default ordering by ledger
                     ' code.
                     If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
                         Sql.AddOrder(ListOrderSql)
                     Else
                         Sql.AddOrder("[LEDGER]")
                     End If

                     AddSecurityFilterToQuery(Sql)

                     ' The pre-cached columns arrive as reader columns 2 to 7 and are copied into
                     ' the matching fields below. This field list and the InitValue calls must
                     ' therefore stay in the same order.
                     If PreCache Then
                         Sql.AddField("[TITLE],[TYPE],[NOMINAL],[ACCESS],[DETAILSTATUS],[INPUTALLOWED]")

                     End If

                     ' Create a data connection to load the data
                     Using thisMelretixDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                         Using ThisReader As IDalDataReader = thisMelretixDal.GetReader(Sql)
                             ' The list is marked loaded before any rows are read and again after
                             ' the Try. A failed query therefore still leaves it marked loaded,
                             ' holding whatever rows were read.
                             MarkListAsLoaded()
                             ' HasRows is checked with each Read, so an empty result adds no
                             ' items.
                             While ThisReader.HasRows AndAlso ThisReader.Read()

                                 Dim item As DataListItem = AddNewItemToList()

                                 ' Only ID and LEDGER are stored in the list item; CreateListItem
                                 ' later builds the full item from these two values.
                                 item(0) = ThisReader.GetValue(0)
                                 item(1) = ThisReader.GetValue(1)

                                 If PreCache Then
                                     With LastItemInList()
                                         .InitValue(PSFCI_Ledger.FieldIndices.ciTitle, ThisReader.GetValue(2))
                                         .InitValue(PSFCI_Ledger.FieldIndices.ciType, ThisReader.GetValue(3))
                                         .InitValue(PSFCI_Ledger.FieldIndices.ciNominal, ThisReader.GetValue(4))
                                         .InitValue(PSFCI_Ledger.FieldIndices.ciAccess, ThisReader.GetValue(5))
                                         .InitValue(PSFCI_Ledger.FieldIndices.ciDetailStatus, ThisReader.GetValue(6))
                                         .InitValue(PSFCI_Ledger.FieldIndices.ciInputAllowed, ThisReader.GetValue(7))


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


   Private Sub AddSecurityFilterToQuery(ByVal sql As MelretixSqlHelper)
         ' The flag is True when ledger security is off, so each filter below leaves out its role
         ' predicates in that case.
         Dim securityEnabled As Boolean = _
              Not TheSession.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Ledgers)

         Select Case SecurityFilter

             Case SecurityAccessFilter.ViewOnly
                 If securityEnabled Then Exit Sub
                 ' Super users see every ledger except those whose ROLE_VIEW equals the NO_ACCESS
                 ' parameter. Other users get a predicate built from a role-list template plus a
                 ' form that allows only a NULL ROLE_VIEW.
                 If TheSession.IsSuperUser Then
                     sql.AddStatementPredicate("([M_LEDGER].[ROLE_VIEW] IS NULL OR [M_LEDGER].[ROLE_VIEW]<>" _
                                      & sql.AddParameter("NO_ACCESS") & ")")
                 Else
                     sql.AddStatementRolePredicate(TheSession, "([M_LEDGER].[ROLE_VIEW] IS NULL OR [M_LEDGER].[ROLE_VIEW] IN ({0}))", _
                           "[M_LEDGER].[ROLE_VIEW] IS NULL")
                 End If


             Case SecurityAccessFilter.ViewAndModifyOnly
                 If securityEnabled Then Exit Sub
                 ' Same as ViewOnly, but ROLE_MODIFY must pass the same test as ROLE_VIEW.
                 If TheSession.IsSuperUser Then
                     sql.AddStatementPredicate("([M_LEDGER].[ROLE_VIEW] IS NULL OR [M_LEDGER].[ROLE_VIEW]<>" _
                                           & sql.AddParameter("NO_ACCESS") & ")")
                     sql.AddStatementPredicate("([M_LEDGER].[ROLE_MODIFY] IS NULL OR [M_LEDGER].[ROLE_MODIFY]<>" _
                                           & sql.AddParameter("NO_ACCESS") & ")")
                 Else
                     sql.AddStatementRolePredicate(TheSession, "([M_LEDGER].[ROLE_VIEW] IS NULL OR [M_LEDGER].[ROLE_VIEW] IN ({0})) AND ([M_LEDGER].[ROLE_MODIFY] IS NULL OR [M_LEDGER].[ROLE_MODIFY] IN ({0}))", _
                                     "[M_LEDGER].[ROLE_VIEW] IS NULL AND [M_LEDGER].[ROLE_MODIFY] IS NULL")
                 End If


             Case SecurityAccessFilter.PostOnly
                 ' Bodge for ledger which uses element of security
                 ' Filter by inputallowed set to Y and item access level
                 sql.AddAccessPredicate(TheSession.GroupAccessLevel, "[M_LEDGER]")
                 sql.AddStatementPredicate(String.Format("[M_LEDGER].[INPUTALLOWED]={0}", sql.AddParameter("Y")))

                 ' The access-level and INPUTALLOWED='Y' predicates apply even when ledger
                 ' security is off; only the ROLE_POST test below depends on the security setting.
                 If securityEnabled Then Exit Sub

                 If TheSession.IsSuperUser Then
                     sql.AddStatementPredicate("([M_LEDGER].[ROLE_POST] IS NULL OR [M_LEDGER].[ROLE_POST]<>" _
                       & sql.AddParameter("NO_ACCESS") & ")")
                 Else
                     sql.AddStatementRolePredicate(TheSession, "([M_LEDGER].[ROLE_POST] IS NULL OR [M_LEDGER].[ROLE_POST] IN ({0}))", _
                                           "[M_LEDGER].[ROLE_POST] IS NULL")
                 End If


             ' ShowAll adds no predicate.
             Case SecurityAccessFilter.ShowAll

             Case Else

                 ' Any other filter value throws. LoadData's Catch traces the exception, so the
                 ' list stays empty.
                 Throw New ArgumentOutOfRangeException("SecurityFilter")

         End Select
     End Sub

     Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
         Dim newDataItem As IPSFNetDataItem

         ' The ID and LEDGER fields come from columns 0 and 1 of the row at index, so
         ' SetKeyFromData can key the item by ID.
         newDataItem = New PSFCI_Ledger()

         InitialiseItemKeyField(newDataItem, PSFCI_Ledger.FieldIndices.ciId, index, 0)
         InitialiseItemKeyField(newDataItem, PSFCI_Ledger.FieldIndices.ciLedger, index, 1)

         Return newDataItem

     End Function


   Private Shared Sub PSFCL_Ledgers_OnSetItemDefaults(ByVal sender As Object, ByVal e As SetItemDefaultsEventArgs)
      With e.DataItem

         ' Defaults for a new ledger: access level 3, input allowed, detail status N, a write-off
         ' limit of 0 and address format GB, among others.
         .InitValue(PSFCI_Ledger.FieldIndices.ciAccess, 3)
         .InitValue(PSFCI_Ledger.FieldIndices.ciInputAllowed, "Y")
         .InitValue(PSFCI_Ledger.FieldIndices.ciAccountRange, "O")
         .InitValue(PSFCI_Ledger.FieldIndices.ciVatDefCtryCode, "No")
         .InitValue(PSFCI_Ledger.FieldIndices.ciDetailStatus, "N")
         .InitValue(PSFCI_Ledger.FieldIndices.ciExternalAlloc, "N")
         .InitValue(PSFCI_Ledger.FieldIndices.ciWriteoffLimit, 0)
         .InitValue(PSFCI_Ledger.FieldIndices.ciAdvancedSearch, "N")

         .InitValue(PSFCI_Ledger.FieldIndices.ciAddressFormat, "GB")

      End With

   End Sub

 End Class
