''' <summary>
''' One row of the location table. It lazily creates its nominal, account, VAT nominal and contacts
''' list, and frees them when their source fields change or the data is cleared.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCI_Location

    Inherits MELRETIXDataItemBase

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Enum FieldIndices

        ciId

        ''' <summary>an arbitrary unique descriptor</summary>
        ciLocation

        ''' <summary>the default deliver from account</summary>
        ciAccount

        ''' <summary> the default point of contact for this location</summary>
        ciContact

        ''' <summary>the postal address for the location as a CRLF delimited text block</summary>
        ciDeliveryAddress

        ''' <summary>any delivery instructions</summary>
        ciDeliveryDetails

        ''' <summary>full name as shown on other screens</summary>
        ciName

        ciNode

        ciNominal

        ''' <summary>where this sits in the hierarchy</summary>
        ciParent

        ''' <summary>the customer route</summary>
        ciRoute

        ''' <summary>the default tax code used for this location</summary>
        ciTaxType

        ''' <summary>title of contact from contact screen</summary>
        ciTitle

        ''' <summary>the vat nominal</summary>
        ciVatNominalId

        ''' <summary>the location type, and the tax billing and delivery names that default to it;
        ''' no column holds these three, so they live in the item only</summary>
        ciLocationType

        ciTaxBillingName

        ciTaxDeliveryName

        FieldCount

    End Enum

    Friend Const MyType As DataTypes = DataTypes.PSFDT_LOCATION

    ''' <summary>
    ''' Entries are indexed by FieldIndices, so this array must stay in the same order as the enum.
    ''' GetFieldName, IsFieldReadOnly and GetFieldType index it directly.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
                  {New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "", "", "", _
                                               affects.Nothing, True, 0, False, True), _
                   New DataItemFieldDefinition("LOCATION", ItemDataTypes.dtString, Nothing, "", "", _
                                               affects.Nothing, True, 14 * -1, True, False), _
                   New DataItemFieldDefinition("ACCOUNT", ItemDataTypes.dtString, Nothing, "", "", _
                                               affects.AccountNumber, False, 12 * -1, True, False), _
                   New DataItemFieldDefinition("CONTACT", ItemDataTypes.dtString, Nothing, "", "", _
                                               affects.AccountNumber, False, Int(40), False, False), _
                   New DataItemFieldDefinition("DELIVERYADDRESS", ItemDataTypes.dtString, Nothing, "", "", _
                                               affects.View, False, 254, False, False), _
                   New DataItemFieldDefinition("DELIVERYDETAILS", ItemDataTypes.dtString, Nothing, "", "", _
                                               affects.View, False, 254, False, False), _
                   New DataItemFieldDefinition("NAME", ItemDataTypes.dtString, Nothing, "", "", _
                                               affects.AccountNumber, False, 18, False, False), _
                   New DataItemFieldDefinition("NODE", ItemDataTypes.dtString, Nothing, "", "", _
                                               affects.AccountNumber, False, 12, False, False), _
                   New DataItemFieldDefinition("NOMINAL", ItemDataTypes.dtString, Nothing, "", "", _
                                               affects.AccountNumber, False, 12 * -1, False, False), _
                   New DataItemFieldDefinition("PARENT", ItemDataTypes.dtString, Nothing, "", "", _
                                               affects.AccountNumber, False, 12, False, False), _
                   New DataItemFieldDefinition("ROUTE", ItemDataTypes.dtString, Nothing, "", "", _
                                               affects.AccountNumber, False, 12, False, False), _
                   New DataItemFieldDefinition("TAXTYPE", ItemDataTypes.dtString, Nothing, "", "", _
                                               affects.BatchLineOrSalesAcct, False, (12 * -1), False, False), _
                   New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, Nothing, "", "", _
                                               affects.AccountNumber, False, 40, True, False), _
                   New DataItemFieldDefinition("VAT_NOMINAL_ID", ItemDataTypes.dtInteger, Nothing, "", "", _
                                               affects.AccountNumber, False, 0, False, False), _
                   New DataItemFieldDefinition("LOCATIONTYPE", ItemDataTypes.dtString, Nothing, Nothing, Nothing, _
                                               affects.AccountNumber, False, 0, False, False), _
                   New DataItemFieldDefinition("TAXBILLINGNAME", ItemDataTypes.dtString, Nothing, Nothing, Nothing, _
                                               affects.AccountNumber, False, 0, False, False), _
                   New DataItemFieldDefinition("TAXDELIVERYNAME", ItemDataTypes.dtString, Nothing, Nothing, Nothing, _
                                               affects.AccountNumber, False, 0, False, False)}

    Private _nominal As IPSFNetDataItem
    Private _account As IPSFNetDataItem
    Private _vatNominal As IPSFNetDataItem
    Private _contacts As IPSFNetDataList

    Protected Overrides Sub LoadData(ByVal index As Integer)

        ' New or unavailable items are never read from the database.
        If (Me.TheCurrentState <> DataStates.PSFDS_NEW) AndAlso (Me.TheCurrentState <> DataStates.PSFDS_UNAVAILABLE) Then

            If Not Me.KeyHasBeenSet Then

                ' cannot load without key values set
                Me.TheCurrentState = DataStates.PSFDS_NEW

            Else

                Try

                    ' get the query order for the field being set
                    Dim qOrder As Integer = MyFieldDefinitions(index).Query

                    ' A query order of zero or less means the field belongs to the basic query. It
                    ' is re-read only if the state has not been tested yet; otherwise the field
                    ' stays unloaded.
                    If (qOrder <= 0) Then

                        ' hmm do we have a problem here ? This field should be in the table and should
                        ' be loaded in the basic query, therefore don't bother retrying
                        If (Me.TheStateHasBeenTested) Then

                            ' nope just quit
                            Exit Sub

                        Else

                            ' force a reload
                            qOrder = 1

                        End If

                    End If

                    ' Create our helper object and tell it not to put locks on the database
                    Using helper As New MelretixSqlHelper(Me.TheDatabase)

                        ' Add the SELECT command, and no need for incremental locking
                        helper.AddStatement()
                        helper.NoTableLocks = True

                        ' add table, fields, keys
                        helper.AddTable(MyBase.TableName(MELRETIXNetSystem.TableNames.TBL_LOCN))

                        ' only read one row
                        helper.SetLimit(1)

                        ' add key predicate
                        helper.AddStatementPredicate(Me.TheKey)

                        ' load the data
                        Me.OnLoadData(qOrder, helper)

                    End Using

                Catch ex As Exception

                    CUtils.TraceException(ex)
                    ' A failed load leaves the item in the error state rather than retrying on the
                    ' next field access.
                    Me.TheCurrentState = DataStates.PSFDS_ERROR

                End Try

            End If

        End If

    End Sub

    Protected Overrides Sub SetKeyFromData()

        ' ID is preferred. A LOCATION key is paired with the active company, so the same location
        ' name in another company is not matched. With neither field set, the key is empty.
        If Me.FieldHasValue(CInt(FieldIndices.ciId)) Then

            ' set key from item key
            Me.TheKey = "[ID]=" & Me.FieldValueAsString(CInt(FieldIndices.ciId))

        ElseIf Me.FieldHasValue(CInt(FieldIndices.ciLocation)) Then

            ' set the key from name
            Me.TheKey = "[LOCATION]=" & CUtils.QuoteForSQL(Me.FieldValueAsString(CInt(FieldIndices.ciLocation))) &
                        " AND [COMPANYCODE]=" & CUtils.QuoteForSQL(Me.TheSession.ActiveCompany)

        Else

            ' set invalid key
            Me.TheKey = String.Empty

        End If

    End Sub

    ''' <summary>
    ''' Deleting a location marks all its contacts deleted. This creates and loads the contacts list
    ''' if it was not already held.
    ''' </summary>
    Private Sub PSFCI_Location_OnMarkDeleted(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MarkedAsDeleted

        ' mark the deleted flag in the related data items

        Me.__GetContacts.MarkAllDeleted()

    End Sub

    ''' <summary>
    ''' Monitoring is switched off before the list is freed, so no events from the released contacts
    ''' list reach this item.
    ''' </summary>
    Private Sub PSFCI_Location_OnClearData(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DataCleared

        ' no longer interested in events from child data containers
        Me.MonitorChildPropertyChanged(_contacts, False)

        ' clear any related data items/lists
        FreeObject(_nominal)
        FreeObject(_account)
        FreeObject(_vatNominal)
        FreeObject(_contacts)

    End Sub

    ''' <summary>
    ''' The contacts only count as modified if the list has already been created.
    ''' </summary>
    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get

            If MyBase.IsModified Then

                ' has the top level item been modified
                Return True

            ElseIf (_contacts IsNot Nothing AndAlso _contacts.Modified) Then

                ' contact list has been modified
                Return True

            End If

            Return False

        End Get
    End Property

    Protected Overrides Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem

        ' See if we have a request for an associated dataitem ?
        Select Case typeOfData

            Case DataTypes.PSFDT_NOMINAL

                ' The nominal is found from the NOMINAL code field. Integer.MinValue fills the
                ' slots this item has no field for.
                Return MyBase.GetNominalDataItem(_nominal, FieldIndices.ciNominal, Integer.MinValue, False)

            Case DataTypes.PSFDT_ACCOUNT

                Return MyBase.GetAccountDataItem(_account, FieldIndices.ciAccount, Integer.MinValue, FieldIndices.ciNominal, Integer.MinValue, Integer.MinValue)

            Case DataTypes.PSFDT_NOMINAL2

                ' NOMINAL2 is the VAT nominal, found by VAT_NOMINAL_ID rather than by a code
                ' field.
                Return MyBase.GetNominalDataItem(_vatNominal, Integer.MinValue, FieldIndices.ciVatNominalId, False)

            Case Else

                ' get base object to deal with it
                Return MyBase.AssocItem(typeOfData)

        End Select

    End Function

    Protected Overrides Function AssocList(ByVal typeOfData As DataTypes) As IPSFNetDataList

        ' See if we have a request for an associated datalist ?
        Select Case typeOfData

            Case DataTypes.PSFDT_CONTACT

                Return Me.__GetContacts

            Case Else

                ' get base object to deal with it
                Return MyBase.AssocList(typeOfData)

        End Select

    End Function

    ''' <summary>
    ''' Changing NOMINAL, ACCOUNT or VAT_NOMINAL_ID frees the cached related item, so the next
    ''' request builds it again from the new value.
    ''' </summary>
    Private Sub _OnValueSet(ByVal sender As Object, ByVal e As ValueSetEventArgs) Handles Me.ValueSet

        ' just in case we change the value of the field and we already have a related data object
        ' then mark them all as 'gone STALE', when requested they will be reloaded
        Select Case CType(e.FieldIndex, PSFCI_Location.FieldIndices)

            Case PSFCI_Location.FieldIndices.ciNominal

                FreeObject(_nominal)

            Case PSFCI_Location.FieldIndices.ciAccount

                FreeObject(_account)

            Case PSFCI_Location.FieldIndices.ciVatNominalId

                FreeObject(_vatNominal)

        End Select

    End Sub

    ''' <summary>
    ''' This goes through AssocList so the contacts list is created on demand before its XML is
    ''' taken.
    ''' </summary>
    Protected Overrides Sub GetChildXmlData(ByVal xmlParent As System.Xml.XmlElement, ByVal forTemplate As Boolean)

        ' Get xml for any child datalist contents
        CUtils.AddInXml(xmlParent, CType(Me.AssocList(DataTypes.PSFDT_CONTACT), IPSFSerialiseXml).XmlData(forTemplate))

    End Sub

    ''' <summary>
    ''' Builds the contacts list on first request. Later calls return the same list until the data
    ''' is cleared.
    ''' </summary>
    Private Function __GetContacts() As IPSFNetDataList

        If (_contacts Is Nothing) Then

            Try

                _contacts = MyBase.NewDataList(GetType(PSFCL_Contacts))
                _contacts.PreCache = True

                If Not MyBase.IsDataExisting Then

                    ' "1=0" matches no rows, so an unsaved location gets an empty contacts list
                    ' rather than reading from the database.
                    _contacts.Key = "1=0"

                Else

                    ' An item keyed by ID may not have LOCATION loaded yet. The contacts key needs
                    ' the name.
                    If (Not Me.FieldHasValue(FieldIndices.ciLocation)) Then
                        Me.LoadData(FieldIndices.ciLocation)
                    End If

                    ' Contacts are linked by location name, not by ID.
                    _contacts.Key = "[LOCATION]=" & CUtils.QuoteForSQL(Me.FieldValueAsString(FieldIndices.ciLocation))

                End If

            Catch ex As Exception

                CUtils.TraceException(ex)
                ' On failure the list is freed, and this method returns Nothing.
                FreeObject(_contacts)

            Finally

                ' Finally also runs after a failure, when _contacts has already been freed.
                Me.MonitorChildPropertyChanged(_contacts, True)

            End Try

        End If

        Return _contacts

    End Function

    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property

    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return PSFCI_Location.MyFieldDefinitions
        End Get
    End Property

    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        ' An out-of-range index gives "??" instead of throwing.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return "??"
        Return MyFieldDefinitions(fieldIndex).Field
    End Function

    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        ' The match ignores case. -1 means no field has that name.
        For FieldIndex As Integer = 0 To FieldCount - 1
            If String.Compare(MyFieldDefinitions(FieldIndex).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return FieldIndex
            End If
        Next
        Return -1
    End Function

    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' An out-of-range index is reported as read-only.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return True
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function

    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return ItemDataTypes.dtString
        Return MyFieldDefinitions(fieldIndex).Type
    End Function

    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return DataTypes.PSFDT_LOCATION
        End Get
    End Property

End Class

''' <summary>
''' Query group of a field in the PSFCI_Location and PSFCI_NominalAnalysis definitions: 0 for the
''' key fields, which every query reads, and one number per group of fields read together.
''' </summary>
Friend Enum affects
    [Nothing] = 0
    AccountNumber = 1
    View = 2
    BatchLineOrSalesAcct = 3
End Enum
