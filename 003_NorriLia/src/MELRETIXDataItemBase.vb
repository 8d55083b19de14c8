Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports System.Xml

''' <summary>
''' Base of every data item (PSFCI_*): one record of a table, read on demand and changed in
''' memory until a business object saves it.
''' </summary>
''' <remarks>
''' Each derived class describes its fields in a Shared MyFieldDefinitions table (read here by
''' reflection, like MELRETIXDataListBase does) and reads them in LoadData, one query group at a
''' time: group 0 holds the key fields, which come from the key; reading group 1 also tests
''' whether the record exists. A field is read when its value is first asked for.
''' </remarks>
<Runtime.InteropServices.ComVisible(False)>
Public MustInherit Class MELRETIXDataItemBase
    Implements IPSFNetDataItem, IPSFSerialiseXml, INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' The field types that Coerce converts values to and ItemDataTypeToClr maps to CLR types;
    ''' dtString is 0, so it is also the default value.
    ''' </summary>
    Public Enum ItemDataTypes
        dtString = 0
        dtInteger
        dtDecimal
        dtDate
        dtBoolean
    End Enum

    ''' <summary>
    ''' The trace category used for ignored writes to read-only fields and for requests for
    ''' associations the item lacks.
    ''' </summary>
    Protected Const TraceCategory As String = "PSFDI"
    ''' <summary>
    ''' The names of the XML root element: XmlData writes either one, but Deserialise accepts only
    ''' ntDataItem, so a template cannot be read back.
    ''' </summary>
    Private Const ntDataItem As String = "PSFDATAITEM"
    Private Const ntTemplate As String = "PSFDATATEMPLATE"

#Region "Declarations"

    ''' <summary>
    ''' Read by reflection from the derived class; a field's index in this table is also its index
    ''' in _values, _originals and _loaded.
    ''' </summary>
    Private ReadOnly _definitions As DataItemFieldDefinition()
    Private ReadOnly _dataType As DataTypes
    ''' <summary>
    ''' Parallel arrays of the same length as _definitions, holding the current value, the value as
    ''' read and whether the field has been read.
    ''' </summary>
    Private ReadOnly _values As Object()
    Private ReadOnly _originals As Object()
    Private ReadOnly _loaded As Boolean()

    ''' <summary>
    ''' Stays PSFDS_NOTSET until a load tests the record; the State getter calls LoadData(0) while
    ''' it is unset.
    ''' </summary>
    Private _state As DataStates = DataStates.PSFDS_NOTSET
    ''' <summary>
    ''' Set by loading, by setting the state to NEW, by ResetAll on an OK item and by Deserialise;
    ''' ForceStateRetest clears it.
    ''' </summary>
    Private _stateTested As Boolean
    ''' <summary>
    ''' The WHERE predicate of the record; an empty or blank key makes TheKey rebuild it through
    ''' SetKeyFromData.
    ''' </summary>
    Private _key As String = String.Empty
    Private _session As IPSFSession
    Private _database As String = String.Empty
    Private _company As String = String.Empty
    ''' <summary>
    ''' Integer.MinValue until a session is set or Deserialise reads a company id.
    ''' </summary>
    Private _companyId As Integer = Integer.MinValue
    ''' <summary>
    ''' APPMODE_ACC is both the default and the mode used when the session reports APPMODE_UNK.
    ''' </summary>
    Private _appMode As MELRETIXNetSystem.AppModes = MELRETIXNetSystem.AppModes.APPMODE_ACC
    Private _owner As IPSFNetDataItem
    Private _validated As Boolean
    Private _fromHold As Boolean
    ''' <summary>
    ''' True only while Deserialise runs, so that nothing touches the database and State does not
    ''' try to load.
    ''' </summary>
    Private _loadingSuspended As Boolean
    ''' <summary>
    ''' Guards the ShouldHideData check in OnLoadData: if ShouldHideData reads a field, the reload
    ''' it causes does not run the check a second time.
    ''' </summary>
    Private _hiding As Boolean
    ''' <summary>
    ''' Set by SetKey("NHD") and never cleared here; once set, OnLoadData never hides the data.
    ''' </summary>
    Private _showHiddenData As Boolean
    Private _isDisposed As Boolean

#End Region

    ''' <summary>
    ''' Called with 0 by the State getter and with a field index by EnsureLoaded; it is expected to
    ''' read that field's query group through OnLoadData.
    ''' </summary>
    Protected MustOverride Sub LoadData(ByVal index As Integer)
    ''' <summary>
    ''' Called whenever the key is blank (TheKey, Resynch, ForceKeySetFromData) to build the key
    ''' from the key fields' values.
    ''' </summary>
    Protected MustOverride Sub SetKeyFromData()

    Public Event ValueSet As EventHandler(Of ValueSetEventArgs)
    Public Event DataCleared As EventHandler
    Public Event MarkedAsDeleted As EventHandler
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The Shared members are looked up by name through SharedMember, which throws when a class
    ''' declares neither; FieldDefinitions has to be non-public and ItemDataType public.
    ''' </summary>
    Protected Sub New()
        _definitions = DirectCast(SharedMember("FieldDefinitions", BindingFlags.NonPublic), DataItemFieldDefinition())
        _dataType = CType(SharedMember("ItemDataType", BindingFlags.Public), DataTypes)
        _values = New Object(_definitions.Length - 1) {}
        _originals = New Object(_definitions.Length - 1) {}
        _loaded = New Boolean(_definitions.Length - 1) {}
    End Sub

    ''' <summary>
    ''' A Shared property of the most derived class that declares it.
    ''' </summary>
    Private Function SharedMember(ByVal name As String, ByVal visibility As BindingFlags) As Object
        ' Walks up from the most derived type with DeclaredOnly and returns the first match, so a
        ' derived class's property hides the one of its base.
        Dim type As Type = Me.GetType()
        Do While type IsNot Nothing
            Dim member = type.GetProperty(name, visibility Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
            If member IsNot Nothing Then Return member.GetValue(Nothing, Nothing)
            type = type.BaseType
        Loop
        Throw New MelretixInvalidOperationException(String.Format(CultureInfo.InvariantCulture, "{0} has no {1}", Me.GetType().Name, name))
    End Function

#Region "Metadata"

    ''' <summary>
    ''' The Else branch covers dtString and any value outside the enum.
    ''' </summary>
    Public Shared Function ItemDataTypeToClr(ByVal itemType As ItemDataTypes) As Type
        Select Case itemType
            Case ItemDataTypes.dtInteger : Return GetType(Integer)
            Case ItemDataTypes.dtDecimal : Return GetType(Decimal)
            Case ItemDataTypes.dtDate : Return GetType(Date)
            Case ItemDataTypes.dtBoolean : Return GetType(Boolean)
            Case Else : Return GetType(String)
        End Select
    End Function

    ''' <summary>
    ''' A linear, case-insensitive search that returns the first match or -1; "Amount" and "AMOUNT"
    ''' find the same field.
    ''' </summary>
    Private Function FieldIndexOf(ByVal fieldName As String) As Integer
        For i = 0 To _definitions.Length - 1
            If String.Compare(_definitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Unlike FieldIndexOf, an unknown name throws, with the name as the message.
    ''' </summary>
    Private Function CheckedIndex(ByVal fieldName As String) As Integer
        Dim index = FieldIndexOf(fieldName)
        If index < 0 Then Throw New MelretixInvalidArgumentException(fieldName)
        Return index
    End Function

    Private Sub CheckIndex(ByVal fieldIndex As Integer)
        If fieldIndex < 0 OrElse fieldIndex >= _definitions.Length Then Throw New MelretixInvalidArgumentException(NameOf(fieldIndex))
    End Sub

    Public ReadOnly Property DataType() As DataTypes Implements IPSFNetDataItem.DataType
        Get
            Return _dataType
        End Get
    End Property

    Private ReadOnly Property IPSFNetDataItem_FieldCount() As Integer Implements IPSFNetDataItem.FieldCount
        Get
            Return _definitions.Length
        End Get
    End Property

    Public Function FieldName(ByVal fieldIndex As Integer) As String Implements IPSFNetDataItem.FieldName
        ' Returns "??" instead of throwing, because the name is used in trace messages and
        ' property-change events.
        If fieldIndex < 0 OrElse fieldIndex >= _definitions.Length Then Return "??"
        Return _definitions(fieldIndex).Field
    End Function

    Public ReadOnly Property Version() As String Implements IPSFNetDataItem.Version
        Get
            Return String.Format("{0} in {1} running on {2}", Me.GetType.Name, CUtils.AssemblyVersion, Environment.MachineName)
        End Get
    End Property

    ''' <summary>
    ''' The SELECT column of a field in the current application mode; empty when the field has
    ''' no column in that mode.
    ''' </summary>
    Protected Overridable Function GetDatabaseFieldSql(ByVal fieldIndex As Integer) As String
        ' OnLoadData leaves out a field whose column is empty, but it still marks it as loaded, so
        ' such a field keeps whatever value it was given.
        Return _definitions(fieldIndex).DatabaseField(TheAppMode)
    End Function

#End Region

#Region "Session and context"

    Public WriteOnly Property Session() As IPSFSession Implements IPSFNetDataItem.Session
        Set(ByVal value As IPSFSession)
            ' The session can be set only once: later values and Nothing are ignored, and
            ' database, company and mode are copied from it at that moment.
            If _session IsNot Nothing OrElse value Is Nothing Then Return
            _session = value
            _appMode = value.AppMode
            ' A session in unknown mode is treated as the accounts mode.
            If _appMode = MELRETIXNetSystem.AppModes.APPMODE_UNK Then _appMode = MELRETIXNetSystem.AppModes.APPMODE_ACC
            _database = value.ActiveDatabase
            _company = value.ActiveCompany
            _companyId = value.ActiveCompanyId
        End Set
    End Property

    Public ReadOnly Property HasSession As Boolean Implements IPSFNetDataItem.HasSession
        Get
            Return _session IsNot Nothing
        End Get
    End Property

    Protected ReadOnly Property TheSession As IPSFSession
        Get
            Return _session
        End Get
    End Property

    Protected ReadOnly Property TheDatabase As String
        Get
            Return _database
        End Get
    End Property

    Protected ReadOnly Property TheCompany As String
        Get
            Return _company
        End Get
    End Property

    Protected ReadOnly Property TheCompanyId As Integer
        Get
            Return _companyId
        End Get
    End Property

    Protected ReadOnly Property TheAppMode As MELRETIXNetSystem.AppModes
        Get
            Return _appMode
        End Get
    End Property

    Protected ReadOnly Property TableName(ByVal table As MELRETIXNetSystem.TableNames) As String
        Get
            Return MELRETIXNetSystem.TableName(_appMode, table)
        End Get
    End Property

    Public Property FromHold As Boolean Implements IPSFNetDataItem.FromHold
        Get
            Return _fromHold
        End Get
        Set(ByVal value As Boolean)
            _fromHold = value
        End Set
    End Property

    Public ReadOnly Property Owner() As IPSFNetDataItem Implements IPSFNetDataItem.Owner
        Get
            Return _owner
        End Get
    End Property

    ''' <summary>
    ''' Only the reference is stored; Dispose drops it.
    ''' </summary>
    Public Sub SetOwner(ByVal newOwner As IPSFNetDataItem)
        _owner = newOwner
    End Sub

    Public Property Validated() As Boolean Implements IPSFNetDataItem.Validated
        Get
            Return _validated
        End Get
        Set(ByVal value As Boolean)
            _validated = value
        End Set
    End Property

#End Region

#Region "State and key"

    ''' <summary>
    ''' The state; one not yet known is found by testing whether the record exists.
    ''' </summary>
    Public Property State() As DataStates Implements IPSFNetDataItem.State
        Get
            ' Every read of State on a disposed item throws.
            EnsureNotDisposed()
            ' The first read runs LoadData(0), which through OnLoadData sets the state to OK or
            ' NEW; while loading is suspended PSFDS_NOTSET is returned as it is.
            If _state = DataStates.PSFDS_NOTSET AndAlso Not _loadingSuspended Then LoadData(0)
            Return _state
        End Get
        Set(ByVal value As DataStates)
            _state = value
            ' A NEW item marks every field as loaded, so its values are never read from the
            ' database; the values it already holds are kept.
            If value = DataStates.PSFDS_NEW Then
                _stateTested = True
                For i = 0 To _loaded.Length - 1
                    _loaded(i) = True
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the raw state without loading and without the side effects of the State
    ''' setter.
    ''' </summary>
    Protected Property TheCurrentState As DataStates
        Get
            Return _state
        End Get
        Set(ByVal value As DataStates)
            _state = value
        End Set
    End Property

    Protected ReadOnly Property TheStateHasBeenTested As Boolean
        Get
            Return _stateTested
        End Get
    End Property

    ''' <summary>
    ''' Reading State here can trigger a load; OK, FORDELETION and UNAVAILABLE count as existing,
    ''' while NEW, ERROR and the other states do not.
    ''' </summary>
    Protected ReadOnly Property IsDataExisting As Boolean
        Get
            Dim current = State
            Return current = DataStates.PSFDS_OK OrElse current = DataStates.PSFDS_FORDELETION OrElse current = DataStates.PSFDS_UNAVAILABLE
        End Get
    End Property

    Protected ReadOnly Property LoadingSuspended As Boolean
        Get
            Return _loadingSuspended
        End Get
    End Property

    ''' <summary>
    ''' The WHERE predicate that finds the record; built from the key fields when not set.
    ''' </summary>
    Protected Property TheKey As String
        Get
            ' A blank key is rebuilt from the key fields on every read until SetKeyFromData
            ' produces a non-blank one.
            If String.IsNullOrWhiteSpace(_key) Then SetKeyFromData()
            Return _key
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as an empty string, which makes the getter rebuild the key on its
            ' next read.
            _key = If(value, String.Empty)
        End Set
    End Property

    Protected ReadOnly Property KeyHasBeenSet As Boolean
        Get
            ' Reading TheKey can call SetKeyFromData, so this test may build the key as a side
            ' effect.
            Return Not String.IsNullOrWhiteSpace(TheKey)
        End Get
    End Property

    ''' <summary>
    ''' Sets the WHERE predicate that finds the record. The key "NHD" (no hide data) instead makes
    ''' the item show its data whatever ShouldHideData says.
    ''' </summary>
    Public Sub SetKey(ByVal key As String) Implements IPSFNetDataItem.SetKey
        ' "NHD" is a flag rather than a key: data and key are left alone, and only the next loads
        ' are affected.
        If key = "NHD" Then
            _showHiddenData = True
            Return
        End If
        ' Clearing first drops the old values and resets the state to NOTSET, so the next read
        ' loads the record of the new key.
        ClearData()
        _key = If(key, String.Empty)
    End Sub

    Public Sub ForceKeySetFromData()
        _key = String.Empty
        ' SetKeyFromData runs against an empty key, so the predicate is always rebuilt from the
        ' current values.
        SetKeyFromData()
    End Sub

    ''' <summary>
    ''' After this the next read of State calls LoadData(0) again.
    ''' </summary>
    Protected Sub ForceStateRetest()
        _stateTested = False
        _state = DataStates.PSFDS_NOTSET
    End Sub

    Public Sub MarkDeleted() Implements IPSFNetDataItem.MarkDeleted
        EnsureNotDisposed()
        ' The state is set directly, without loading first; OnPropertyChanged with an empty name
        ' tells listeners that every property may have changed.
        _state = DataStates.PSFDS_FORDELETION
        RaiseEvent MarkedAsDeleted(Me, EventArgs.Empty)
        OnPropertyChanged(String.Empty)
    End Sub

    Protected Sub MustHaveViewAccess()
        ' Throws a security exception built from message 1033 when the session may not see the
        ' record.
        If ShouldHideData Then Throw New MelretixSecurityException(MELRETIXErrors.FormatMessage(1033))
    End Sub

    ''' <summary>
    ''' True when the session may not see this record: its data is then withheld.
    ''' </summary>
    Protected Overridable ReadOnly Property ShouldHideData As Boolean
        Get
            ' OnLoadData calls this after every load that finds a record; derived classes override
            ' it to withhold data.
            Return False
        End Get
    End Property

#End Region

#Region "Values"

    ''' <summary>
    ''' Raw access to the value arrays: no index check, no loading, no coercion and no events.
    ''' </summary>
    Protected Property ValueArray(ByVal fieldIndex As Integer) As Object
        Get
            Return _values(fieldIndex)
        End Get
        Set(ByVal value As Object)
            _values(fieldIndex) = value
        End Set
    End Property

    Protected Property OriginalValueArray(ByVal fieldIndex As Integer) As Object
        Get
            Return _originals(fieldIndex)
        End Get
        Set(ByVal value As Object)
            _originals(fieldIndex) = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing, DBNull and whitespace-only strings all count as blank, while 0 and False do not.
    ''' </summary>
    Private Shared Function IsBlank(ByVal value As Object) As Boolean
        Return value Is Nothing OrElse TypeOf value Is DBNull OrElse (TypeOf value Is String AndAlso String.IsNullOrWhiteSpace(DirectCast(value, String)))
    End Function

    Private Shared Function SameValue(ByVal first As Object, ByVal second As Object) As Boolean
        ' Two blanks are always equal, whatever their kind (Nothing and "" match); a blank never
        ' equals a value.
        If IsBlank(first) OrElse IsBlank(second) Then Return IsBlank(first) AndAlso IsBlank(second)
        ' Equals on boxed values is type-sensitive, so an Integer 1 does not equal a Decimal 1;
        ' Coerce keeps the stored types consistent.
        Return first.Equals(second)
    End Function

    ''' <summary>
    ''' The value in the field's type: strings limited to the field's size (a negative size also
    ''' makes the code upper case), no value as Nothing.
    ''' </summary>
    Private Function Coerce(ByVal fieldIndex As Integer, ByVal value As Object) As Object
        ' Nothing and DBNull become Nothing for every type, and a blank string given to a
        ' non-string field becomes Nothing rather than 0 or a default date.
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
        Dim definition = _definitions(fieldIndex)
        If definition.Type <> ItemDataTypes.dtString AndAlso TypeOf value Is String AndAlso String.IsNullOrWhiteSpace(DirectCast(value, String)) Then Return Nothing
        Select Case definition.Type
            Case ItemDataTypes.dtInteger : Return CUtils.VarAsInt(value)
            Case ItemDataTypes.dtDecimal : Return CUtils.VarAsDecimal(value)
            Case ItemDataTypes.dtDate : Return CUtils.VarAsDate(value)
            Case ItemDataTypes.dtBoolean : Return CUtils.VarAsBool(value)
        End Select
        Dim text = CUtils.VarAsStr(value)
        ' The absolute size limits the length and 0 means no limit; with MaxStrSize -3, "abcd"
        ' becomes "ABC", and with 3 it becomes "abc".
        Dim size = Math.Abs(definition.MaxStrSize)
        If size > 0 AndAlso text.Length > size Then text = text.Substring(0, size)
        If definition.MaxStrSize < 0 Then text = text.ToUpper(CultureInfo.InvariantCulture)
        Return text
    End Function

    ''' <summary>
    ''' Looks at the value held in memory without loading it.
    ''' </summary>
    Protected Function FieldHasValue(ByVal fieldIndex As Integer) As Boolean
        Return Not IsBlank(_values(fieldIndex))
    End Function

    ''' <summary>
    ''' Like FieldHasValue, these helpers read the raw value and never load it.
    ''' </summary>
    Protected Function FieldValueAsString(ByVal fieldIndex As Integer) As String
        Return CUtils.VarAsStr(_values(fieldIndex))
    End Function

    Protected Function FieldValueAsInteger(ByVal fieldIndex As Integer) As Integer
        Return CUtils.VarAsInt(_values(fieldIndex))
    End Function

    ''' <summary>
    ''' Reads the field from the database when it has not been read yet (an item without a
    ''' session reads nothing yet).
    ''' </summary>
    Private Sub EnsureLoaded(ByVal fieldIndex As Integer)
        EnsureNotDisposed()
        ' An item without a session does not mark the field as loaded, so the field is read once a
        ' session is set.
        If _loaded(fieldIndex) OrElse _loadingSuspended OrElse _session Is Nothing Then Return
        ' A NEW item has no record to read, yet the field is marked as loaded.
        If _state <> DataStates.PSFDS_NEW Then LoadData(fieldIndex)
        _loaded(fieldIndex) = True
    End Sub

    Public ReadOnly Property Value(ByVal fieldIndex As Integer) As Object Implements IPSFNetDataItem.Value
        Get
            ' An out-of-range index throws here, unlike in FieldName and InitValue.
            CheckIndex(fieldIndex)
            EnsureLoaded(fieldIndex)
            Return _values(fieldIndex)
        End Get
    End Property

    Public ReadOnly Property Value(ByVal [field] As String) As Object Implements IPSFNetDataItem.Value
        Get
            ' Pseudo-fields of the item's context (CUtils.DataItemDatabase/Company/Mode).
            Select Case [field]
                Case "?DB" : Return _database
                Case "?COMP" : Return _company
                Case "?MODE" : Return _appMode
                Case "?HOLD" : Return _fromHold
            End Select
            Return Value(CheckedIndex([field]))
        End Get
    End Property

    Public ReadOnly Property OriginalValue(ByVal fieldIndex As Integer) As Object Implements IPSFNetDataItem.OriginalValue
        Get
            CheckIndex(fieldIndex)
            EnsureLoaded(fieldIndex)
            ' Loads the field first, so the original value is the one from the database.
            Return _originals(fieldIndex)
        End Get
    End Property

    Public ReadOnly Property OriginalValue(ByVal [field] As String) As Object Implements IPSFNetDataItem.OriginalValue
        Get
            Return OriginalValue(CheckedIndex([field]))
        End Get
    End Property

    ''' <summary>
    ''' Sets a value as read from the database: it is both the value and the original one. An
    ''' index that names no field is ignored.
    ''' </summary>
    Public Sub InitValue(ByVal fieldIndex As Integer, ByVal value As Object) Implements IPSFNetDataItem.InitValue
        ' An index outside the table is ignored silently rather than thrown on.
        If fieldIndex < 0 OrElse fieldIndex >= _definitions.Length Then Return
        Dim typed = Coerce(fieldIndex, value)
        _values(fieldIndex) = typed
        ' Value and original are the same, so ValueHasChanged stays False; no event is raised and
        ' Validated is left as it is.
        _originals(fieldIndex) = typed
        _loaded(fieldIndex) = True
        ' A key field (query group 0 or below) invalidates the key, so it is rebuilt from the new
        ' values.
        If _definitions(fieldIndex).Query <= 0 Then _key = String.Empty
    End Sub

    Public Sub InitValue(ByVal fieldName As String, ByVal value As Object) Implements IPSFNetDataItem.InitValue
        InitValue(CheckedIndex(fieldName), value)
    End Sub

    ''' <summary>
    ''' Sets a value as a user does. Read-only fields can only be set on a new item.
    ''' </summary>
    Public Sub SetValue(ByVal fieldIndex As Integer, ByVal value As Object) Implements IPSFNetDataItem.SetValue
        CheckIndex(fieldIndex)
        ' Uses the raw state, not the State getter, so this test never triggers a load; a rejected
        ' write is only traced and does not throw.
        If _definitions(fieldIndex).Readonly AndAlso _state <> DataStates.PSFDS_NEW Then
            Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0}.{1} is read-only", Me.GetType().Name, FieldName(fieldIndex)), TraceCategory)
            Return
        End If
        ISV(fieldIndex, value)
    End Sub

    Public Sub SetValue(ByVal [field] As String, ByVal value As Object) Implements IPSFNetDataItem.SetValue
        SetValue(CheckedIndex([field]), value)
    End Sub

    ''' <summary>
    ''' Sets a value whether or not the field is read-only (used by the business objects).
    ''' </summary>
    Public Sub ISV(ByVal fieldIndex As Integer, ByVal value As Object) Implements IPSFNetDataItem.ISV
        CheckIndex(fieldIndex)
        ' Loading before comparing makes the original hold the database value, so the change is
        ' recorded against what was read.
        EnsureLoaded(fieldIndex)
        Dim typed = Coerce(fieldIndex, value)
        ' Blanks of the same kind count as equal, but "" and Nothing do not: setting "" on a field
        ' holding Nothing still stores it and raises the events.
        If SameValue(_values(fieldIndex), typed) AndAlso (typed Is Nothing) = (_values(fieldIndex) Is Nothing) Then Return
        _values(fieldIndex) = typed
        ' Changing a key field of a new item invalidates its key; for a saved item the old key
        ' keeps finding the record.
        If _definitions(fieldIndex).Query <= 0 AndAlso _state = DataStates.PSFDS_NEW Then _key = String.Empty
        ' Any real change clears Validated, so the item has to be validated again.
        _validated = False
        RaiseEvent ValueSet(Me, New ValueSetEventArgs(fieldIndex))
        OnPropertyChanged(FieldName(fieldIndex))
    End Sub

    Public Sub ISV(ByVal fieldName As String, ByVal value As Object) Implements IPSFNetDataItem.ISV
        ISV(CheckedIndex(fieldName), value)
    End Sub

    Public Function ValueHasChanged(ByVal fieldIndex As Integer) As Boolean Implements IPSFNetDataItem.ValueHasChanged
        CheckIndex(fieldIndex)
        ' Does not load; with SameValue, a field that went from Nothing to "" does not count as
        ' changed.
        Return Not SameValue(_values(fieldIndex), _originals(fieldIndex))
    End Function

    Public Function ValueHasChanged(ByVal fieldName As String) As Boolean Implements IPSFNetDataItem.ValueHasChanged
        Return ValueHasChanged(CheckedIndex(fieldName))
    End Function

    ''' <summary>
    ''' True when a field that had no value has been given one.
    ''' </summary>
    Public Function IsNewValue(ByVal index As Integer) As Boolean Implements IPSFNetDataItem.IsNewValue
        CheckIndex(index)
        ' Does not load; a field read as blank and later given any value counts as new.
        Return IsBlank(_originals(index)) AndAlso Not IsBlank(_values(index))
    End Function

    Public Function IsNewValue(ByVal index As String) As Boolean Implements IPSFNetDataItem.IsNewValue
        Return IsNewValue(CheckedIndex(index))
    End Function

    ''' <summary>
    ''' Gives the field back its original value.
    ''' </summary>
    Public Sub ResetValue(ByVal index As Integer) Implements IPSFNetDataItem.ResetValue
        CheckIndex(index)
        ' Only OnPropertyChanged is raised: there is no ValueSet event, and Validated is not
        ' restored.
        If ValueHasChanged(index) Then
            _values(index) = _originals(index)
            OnPropertyChanged(FieldName(index))
        End If
    End Sub

    Public Sub ResetValue(ByVal index As String) Implements IPSFNetDataItem.ResetValue
        ResetValue(CheckedIndex(index))
    End Sub

    ''' <summary>
    ''' Takes the current values as the original ones (after they have been saved).
    ''' </summary>
    Public Sub ResetAll() Implements IPSFNetDataItem.ResetAll
        ' A shallow copy of the references; for an OK item it also marks the state as tested,
        ' while other states are left as they are.
        Array.Copy(_values, _originals, _values.Length)
        If _state = DataStates.PSFDS_OK Then _stateTested = True
    End Sub

    Public ReadOnly Property DataChanged() As Boolean Implements IPSFNetDataItem.DataChanged
        Get
            ' Compares values and originals already in memory without loading anything; the first
            ' change found ends the loop.
            For i = 0 To _values.Length - 1
                If ValueHasChanged(i) Then Return True
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property Modified() As Boolean Implements IPSFNetDataItem.Modified
        Get
            ' A disposed item reports False rather than throwing.
            Return Not _isDisposed AndAlso IsModified
        End Get
    End Property

    ''' <summary>
    ''' True for a new item, one marked for deletion, or one whose values changed; derived
    ''' classes add the items and lists they own.
    ''' </summary>
    Protected Overridable ReadOnly Property IsModified As Boolean
        Get
            ' Reads the raw state, so this test never triggers a load.
            Return _state = DataStates.PSFDS_NEW OrElse _state = DataStates.PSFDS_FORDELETION OrElse DataChanged
        End Get
    End Property

#End Region

#Region "Loading"

    ''' <summary>
    ''' Reads the fields of one query group with the query a derived class has prepared (table and
    ''' key): every group also brings the key fields that have no value. Finding no record makes
    ''' the item new.
    ''' </summary>
    Protected Sub OnLoadData(ByVal stage As Integer, ByVal sql As MelretixSqlHelper)
        ' Field indices in the order their columns are added to the query, so reader column n
        ' belongs to fields(n).
        Dim fields As New List(Of Integer)
        For i = 0 To _definitions.Length - 1
            Dim query = _definitions(i).Query
            ' Stage 0 selects the key fields; a later stage selects its own group plus every key
            ' field that is still blank, e.g. stage 2 selects group 2 and an empty key field.
            If query = stage OrElse (stage >= 1 AndAlso query <= 0 AndAlso Not FieldHasValue(i)) Then
                Dim column = GetDatabaseFieldSql(i)
                ' A field with no column in the current mode is left out of the SELECT list.
                If Not String.IsNullOrWhiteSpace(column) Then
                    sql.AddField(column)
                    fields.Add(i)
                End If
            End If
        Next
        ' A constant column keeps the SELECT valid when it has no field column, so the query still
        ' tests whether the record exists.
        If fields.Count = 0 Then sql.AddField("1")

        Dim found As Boolean
        ' Each load uses a DAL of its own that is disposed at once; disposing the reader also
        ' closes its connection.
        Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(_session)
            Using reader As IDalDataReader = dal.GetReader(sql)
                ' A reader of Nothing is treated like an empty result, so the record counts as not
                ' found.
                found = reader IsNot Nothing AndAlso reader.Read()
                If found Then
                    For column = 0 To fields.Count - 1
                        Dim i = fields(column)
                        Dim typed = Coerce(i, reader.GetValue(column))
                        ' A value the user has changed is kept, while its original is always
                        ' refreshed, so the change now compares against the latest database value.
                        If Not ValueHasChanged(i) Then _values(i) = typed
                        _originals(i) = typed
                    Next
                End If
            End Using
        End Using

        ' Every field of the group is marked as loaded, including fields without a column and
        ' fields of a record that was not found, so none of them triggers another query.
        For i = 0 To _definitions.Length - 1
            If _definitions(i).Query = stage Then _loaded(i) = True
        Next
        For Each i In fields
            _loaded(i) = True
        Next
        _stateTested = True
        ' A record that is not found turns the item into a new one, even one that was OK before.
        If Not found Then
            _state = DataStates.PSFDS_NEW
        ElseIf _state = DataStates.PSFDS_NOTSET OrElse _state = DataStates.PSFDS_NEW Then
            _state = DataStates.PSFDS_OK
        End If
        ' The flags keep a field read inside ShouldHideData from starting a second check, and let
        ' "NHD" skip the check altogether.
        If found AndAlso Not _hiding AndAlso Not _showHiddenData Then
            _hiding = True
            Try
                If ShouldHideData Then HideData()
            Finally
                _hiding = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Withholds the data of a record the session may not see: fields not marked NoHide are
    ''' cleared and the item becomes unavailable.
    ''' </summary>
    Private Sub HideData()
        For i = 0 To _definitions.Length - 1
            ' Fields marked NoHide keep their values; the others are cleared and marked as loaded
            ' so that they are not read again.
            If Not _definitions(i).NoHide Then
                _values(i) = Nothing
                _originals(i) = Nothing
                _loaded(i) = True
            End If
        Next
        _state = DataStates.PSFDS_UNAVAILABLE
    End Sub

    Public Sub LoadAll() Implements IPSFNetDataItem.LoadAll
        For i = 0 To _definitions.Length - 1
            ' Loads field by field, but each load marks its whole group, so there is one query per
            ' group, not one per field.
            EnsureLoaded(i)
        Next
    End Sub

    ''' <summary>
    ''' Forgets what was read so that it is read again on demand; the key is kept.
    ''' </summary>
    Public Sub Resynch() Implements IPSFNetDataItem.Resynch
        EnsureNotDisposed()
        ' A NEW item has nothing to read again, so it keeps its values.
        If _state = DataStates.PSFDS_NEW Then Return
        ' The key is built before the values are cleared, because building it needs the field
        ' values.
        If String.IsNullOrWhiteSpace(_key) Then SetKeyFromData()
        Dim key = _key
        For i = 0 To _definitions.Length - 1
            ' Only the fields of groups above 0 are cleared, so the key fields keep their values.
            If _definitions(i).Query > 0 Then
                _values(i) = Nothing
                _originals(i) = Nothing
                _loaded(i) = False
            End If
        Next
        RaiseEvent DataCleared(Me, EventArgs.Empty)
        ' The key taken before clearing is put back after the DataCleared handlers have run.
        _key = key
        ForceStateRetest()
        ' The state returns to NOTSET, so the next State read tests the record again.
        OnPropertyChanged(String.Empty)
    End Sub

    Private Sub ClearData()
        For i = 0 To _definitions.Length - 1
            ' Unlike Resynch, the key fields and the key itself are cleared as well.
            _values(i) = Nothing
            _originals(i) = Nothing
            _loaded(i) = False
        Next
        _key = String.Empty
        ForceStateRetest()
        RaiseEvent DataCleared(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Copies the values of another item of the same kind into this one.
    ''' </summary>
    Public Sub CopyData(ByVal dataItem As IPSFNetDataItem) Implements IPSFNetDataItem.CopyData
        OnCopyData(dataItem)
    End Sub

    ''' <summary>
    ''' Copies every field but those kept out of templates (the record's own ids).
    ''' </summary>
    Protected Overridable Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
        If sourceDataItem Is Nothing Then Return
        For i = 0 To _definitions.Length - 1
            ' Copies by index, so both items need the same field layout; ISV writes read-only
            ' fields too and raises the change events, and the source's Value may load its own
            ' fields.
            If Not _definitions(i).ExcludeFromTemplates Then ISV(i, sourceDataItem.Value(i))
        Next
    End Sub

#End Region

#Region "Associated items and lists"

    Protected Overridable Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem
        ' The default is to trace and return Nothing; derived classes override it for the items
        ' they do have.
        Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0} has no associated {1}", Me.GetType().Name, typeOfData), TraceCategory)
        Return Nothing
    End Function

    Protected Overridable Function AssocList(ByVal typeOfData As DataTypes) As IPSFNetDataList
        Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0} has no associated list of {1}", Me.GetType().Name, typeOfData), TraceCategory)
        Return Nothing
    End Function

    Private Function IPSFNetDataItem_AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem Implements IPSFNetDataItem.AssocItem
        Return AssocItem(typeOfData)
    End Function

    Private Function IPSFNetDataItem_AssocList(ByVal typeOfData As DataTypes) As IPSFNetDataList Implements IPSFNetDataItem.AssocList
        Return AssocList(typeOfData)
    End Function

    ''' <summary>
    ''' A new item of the type, with this item's session and this item as its owner.
    ''' </summary>
    Protected Function NewDataItem(ByVal itemType As Type) As IPSFNetDataItem
        ' The type has to derive from MELRETIXDataItemBase or the cast throws; the new item takes
        ' this item's session and hold flag.
        Dim item = DirectCast(Activator.CreateInstance(itemType), MELRETIXDataItemBase)
        item.Session = _session
        item.FromHold = _fromHold
        item.SetOwner(Me)
        Return item
    End Function

    ''' <summary>
    ''' A new list of the type, with this item's session and this item as its owner.
    ''' </summary>
    Protected Function NewDataList(ByVal listType As Type) As IPSFNetDataList
        Dim list = DirectCast(Activator.CreateInstance(listType), MELRETIXDataListBase)
        ' With no session here, the setter leaves the new list without one.
        list.Session = _session
        list.SetOwner(Me)
        If _fromHold Then DirectCast(list, IPSFNetDataList).FromHold = True
        Return list
    End Function

    ''' <summary>
    ''' The list class whose items are of the data type.
    ''' </summary>
    Protected Function NewDataList(ByVal typeOfData As DataTypes) As IPSFNetDataList
        ' Scans the assembly on every call and takes the first concrete list class whose
        ' TheItemType reports this data type; if none does, it throws
        ' MelretixNotSupportedException.
        For Each candidate In GetType(MELRETIXDataListBase).Assembly.GetTypes()
            If candidate.IsSubclassOf(GetType(MELRETIXDataListBase)) AndAlso Not candidate.IsAbstract Then
                Dim itemType = TryCast(candidate.GetProperty("TheItemType", BindingFlags.NonPublic Or BindingFlags.Static)?.GetValue(Nothing, Nothing), Type)
                If itemType IsNot Nothing AndAlso CType(itemType.GetProperty("ItemDataType", BindingFlags.Public Or BindingFlags.Static Or BindingFlags.FlattenHierarchy).GetValue(Nothing, Nothing), DataTypes) = typeOfData Then
                    Return NewDataList(candidate)
                End If
            End If
        Next
        Throw New MelretixNotSupportedException(typeOfData.ToString())
    End Function

    Public Shared Sub FreeObject(ByRef dataItem As IPSFNetDataItem)
        If dataItem Is Nothing Then Return
        ' The variable is passed ByRef, so the caller's reference is set to Nothing after the item
        ' is disposed.
        dataItem.Dispose()
        dataItem = Nothing
    End Sub

    Public Shared Sub FreeObject(ByRef dataList As IPSFNetDataList)
        If dataList Is Nothing Then Return
        dataList.Dispose()
        dataList = Nothing
    End Sub

    ''' <summary>
    ''' Passes on the changes of an owned item or list as a change of this item.
    ''' </summary>
    Protected Sub MonitorChildPropertyChanged(ByVal child As Object, ByVal hook As Boolean)
        Dim notifier = TryCast(child, INotifyPropertyChanged)
        If notifier Is Nothing Then Return
        ' Removing the handler first means that hooking the same child twice subscribes only once;
        ' with hook set to False, the child is only unhooked.
        RemoveHandler notifier.PropertyChanged, AddressOf OnChildPropertyChanged
        If hook Then AddHandler notifier.PropertyChanged, AddressOf OnChildPropertyChanged
    End Sub

    Private Sub OnChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' A change in a child is reported as a change of all of this item's properties.
        OnPropertyChanged(String.Empty)
    End Sub

    Private Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' The associated item found through key fields of this item (Integer.MinValue: none),
    ''' kept in <paramref name="cache"/>. With no key value: a new item when
    ''' <paramref name="createIfNone"/>, else Nothing.
    ''' </summary>
    Private Function LookupItem(ByRef cache As IPSFNetDataItem, ByVal itemType As Type, ByVal createIfNone As Boolean, ByVal ParamArray keys() As Object) As IPSFNetDataItem
        ' A cached item is returned as it is, even if this item's key fields have changed since it
        ' was created.
        If cache IsNot Nothing Then Return cache
        Dim values As New List(Of KeyValuePair(Of Integer, Object))
        ' The keys come in pairs (target field index, own field index); for example,
        ' GetNominalDataItem passes ciNominal with nominalField and ciId with nominalIdField.
        For k = 0 To keys.Length - 1 Step 2
            Dim ownField = CInt(keys(k + 1))
            ' An own field of Integer.MinValue or out of range means the caller has no such field,
            ' so the pair is skipped.
            If ownField = Integer.MinValue OrElse ownField < 0 OrElse ownField >= _values.Length Then Continue For
            ' Reading through Value can load this item's field from the database.
            Dim ownValue = Value(ownField)
            If Not IsBlank(ownValue) Then values.Add(New KeyValuePair(Of Integer, Object)(CInt(keys(k)), ownValue))
        Next
        If values.Count = 0 AndAlso Not createIfNone Then Return Nothing
        cache = NewDataItem(itemType)
        If values.Count = 0 Then
            ' With no key value the new item is set to NEW, so it never queries the database.
            cache.State = DataStates.PSFDS_NEW
        Else
            For Each pair In values
                ' InitValue sets each value as an original and clears the target's key, so the
                ' target builds its key from these values.
                cache.InitValue(pair.Key, pair.Value)
            Next
        End If
        MonitorChildPropertyChanged(cache, True)
        Return cache
    End Function

    Protected Function GetCommentDataItem(ByRef cache As IPSFNetDataItem, ByVal commIdField As Integer, ByVal createIfNone As Boolean) As IPSFNetDataItem
        ' A comment id that is blank or 0 and below (VarAsInt defaults to 0) means there is no
        ' comment yet: a new one is created when allowed, otherwise the result is Nothing.
        If cache Is Nothing AndAlso commIdField <> Integer.MinValue AndAlso CUtils.VarAsInt(Value(commIdField), 0) <= 0 Then
            If Not createIfNone Then Return Nothing
            cache = NewDataItem(GetType(PSFCI_Comment))
            cache.State = DataStates.PSFDS_NEW
            MonitorChildPropertyChanged(cache, True)
        End If
        Return LookupItem(cache, GetType(PSFCI_Comment), createIfNone, PSFCI_Comment.FieldIndices.ciCommId, commIdField)
    End Function

    Protected Function GetCurrencyDataItem(ByRef cache As IPSFNetDataItem, ByVal currencyField As Integer) As IPSFNetDataItem
        Return LookupItem(cache, GetType(PSFCI_Currency), False, PSFCI_Currency.FieldIndices.ciCurrency, currencyField)
    End Function

    Protected Function GetNominalDataItem(ByRef cache As IPSFNetDataItem, ByVal nominalField As Integer, ByVal nominalIdField As Integer, ByVal createIfNone As Boolean) As IPSFNetDataItem
        Return LookupItem(cache, GetType(PSFCI_Nominal), createIfNone, PSFCI_Nominal.FieldIndices.ciNominal, nominalField, PSFCI_Nominal.FieldIndices.ciId, nominalIdField)
    End Function

    Protected Function GetLedgerDataItem(ByRef cache As IPSFNetDataItem, ByVal ledgerField As Integer, ByVal nominalField As Integer, ByVal ledgerIdField As Integer, ByVal createIfNone As Boolean) As IPSFNetDataItem
        Return LookupItem(cache, GetType(PSFCI_Ledger), createIfNone, PSFCI_Ledger.FieldIndices.ciLedger, ledgerField, PSFCI_Ledger.FieldIndices.ciNominal, nominalField, PSFCI_Ledger.FieldIndices.ciId, ledgerIdField)
    End Function

    ''' <summary>
    ''' The account, by id or by ledger and code; an account of a nominal (no ledger) is kept in
    ''' the ledger "?NOM:nominal".
    ''' </summary>
    Protected Function GetAccountDataItem(ByRef cache As IPSFNetDataItem, ByVal accountField As Integer, ByVal ledgerField As Integer, ByVal nominalField As Integer, ByVal accountIdField As Integer, ByVal nominalIdField As Integer) As IPSFNetDataItem
        If cache IsNot Nothing Then Return cache
        ' The account id takes priority; the ledger and account codes are used only when there is
        ' no id.
        If accountIdField <> Integer.MinValue AndAlso Not IsBlank(Value(accountIdField)) Then
            Return LookupItem(cache, GetType(PSFCI_Account), False, PSFCI_Account.FieldIndices.ciId, accountIdField)
        End If
        LookupItem(cache, GetType(PSFCI_Account), False, PSFCI_Account.FieldIndices.ciAccount, accountField, PSFCI_Account.FieldIndices.ciLedger, ledgerField)
        ' Without a ledger field, an account found through a nominal is given the ledger "?NOM:"
        ' plus the nominal, e.g. nominal "SL" gives "?NOM:SL".
        If cache IsNot Nothing AndAlso ledgerField = Integer.MinValue AndAlso nominalField <> Integer.MinValue Then
            cache.InitValue(PSFCI_Account.FieldIndices.ciLedger, "?NOM:" & CUtils.VarAsStr(Value(nominalField)))
        End If
        Return cache
    End Function

    Protected Function GetContactDataItem(ByRef cache As IPSFNetDataItem, ByVal mode As MELRETIXNetSystem.AppModes, ByVal locationField As Integer, ByVal contactField As Integer) As IPSFNetDataItem
        Return LookupItem(cache, GetType(PSFCI_Contact), False, PSFCI_Contact.FieldIndices.ciLocation, locationField, PSFCI_Contact.FieldIndices.ciContactCode, contactField)
    End Function

    Protected Function GetLocationDataItem(ByRef cache As IPSFNetDataItem, ByVal mode As MELRETIXNetSystem.AppModes, ByVal locationField As Integer) As IPSFNetDataItem
        Return LookupItem(cache, GetType(PSFCI_Location), False, PSFCI_Location.FieldIndices.ciLocation, locationField)
    End Function

    Protected Function GetDocumentDataItem(ByRef cache As IPSFNetDataItem, ByVal docTypeField As Integer, ByVal docNumField As Integer, ByVal docIdField As Integer) As IPSFNetDataItem
        Return LookupItem(cache, GetType(PSFCI_Document), False, PSFCI_Document.FieldIndices.ciDocType, docTypeField, PSFCI_Document.FieldIndices.ciDocNum, docNumField, PSFCI_Document.FieldIndices.ciId, docIdField)
    End Function

    Protected Function GetDocumentStatusDataItem(ByRef cache As IPSFNetDataItem, ByVal statusField As Integer) As IPSFNetDataItem
        Return LookupItem(cache, GetType(PSFCI_DocumentStatus), False, PSFCI_DocumentStatus.FieldIndices.ciStatus, statusField)
    End Function

    Protected Function GetDocumentTypeDataItem(ByRef cache As IPSFNetDataItem, ByVal docTypeField As Integer) As IPSFNetDataItem
        Return LookupItem(cache, GetType(PSFCI_DocumentType), False, PSFCI_DocumentType.FieldIndices.ciDocType, docTypeField)
    End Function

    Protected Function GetKeylistDataItem(ByRef cache As IPSFNetDataItem, ByVal keylistField As Integer, ByVal createIfNone As Boolean) As IPSFNetDataItem
        Return LookupItem(cache, GetType(PSFCI_Keylist), createIfNone, PSFCI_Keylist.FieldIndices.ciKeyList, keylistField)
    End Function

    Protected Function GetPeriodDataItem(ByRef cache As IPSFNetDataItem, ByVal yearField As Integer, ByVal periodField As Integer) As IPSFNetDataItem
        Return LookupItem(cache, GetType(PSFCI_Period), False, PSFCI_Period.FieldIndices.ciYearCode, yearField, PSFCI_Period.FieldIndices.ciPeriod, periodField)
    End Function

    Protected Function GetUserfieldDefinitionDataItem(ByRef cache As IPSFNetDataItem, ByVal idField As Integer) As IPSFNetDataItem
        Return LookupItem(cache, GetType(PSFCI_UserFieldDefinition), False, PSFCI_UserFieldDefinition.FieldIndices.ciId, idField)
    End Function

    Protected Function GetUserfieldSetDataItem(ByRef cache As IPSFNetDataItem, ByVal idField As Integer) As IPSFNetDataItem
        Return LookupItem(cache, GetType(PSFCI_UserfieldSet), False, PSFCI_UserfieldSet.FieldIndices.ciId, idField)
    End Function

#End Region

#Region "XML"

    Private Shared Function XmlText(ByVal value As Object) As String
        If value Is Nothing Then Return Nothing
        ' Dates are written in round-trip ("o") format and other values in the invariant culture;
        ' Nothing stays Nothing, so no attribute is written.
        If TypeOf value Is Date Then Return DirectCast(value, Date).ToString("o", CultureInfo.InvariantCulture)
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    Private Function XmlValue(ByVal fieldIndex As Integer, ByVal text As String) As Object
        If text Is Nothing Then Return Nothing
        ' Dates are parsed with RoundtripKind so their Kind survives; a malformed date or decimal
        ' throws here.
        If _definitions(fieldIndex).Type = ItemDataTypes.dtDate Then Return Date.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        If _definitions(fieldIndex).Type = ItemDataTypes.dtDecimal Then Return Decimal.Parse(text, CultureInfo.InvariantCulture)
        ' Other types go through Coerce, so strings are truncated and upper-cased just as when
        ' they are set.
        Return Coerce(fieldIndex, text)
    End Function

    ''' <summary>
    ''' The item as XML: its kind, state, key and context, each field's value and original value,
    ''' then what derived classes add (GetChildXmlData). A template (a PSFDATATEMPLATE element)
    ''' describes the fields only and leaves out the record's ids.
    ''' </summary>
    Public Function XmlData(Optional ByVal forTemplate As Boolean = False) As XmlDocument Implements IPSFSerialiseXml.XmlData
        ' Every field is loaded first, which can run one query per unread group.
        LoadAll()
        Dim doc As New XmlDocument
        doc.LoadXml(String.Format("<{0} />", If(forTemplate, ntTemplate, ntDataItem)))
        With doc.DocumentElement
            .SetAttribute("psftype", _dataType.ToString())
            ' A template is always written with the state NEW.
            .SetAttribute("state", If(forTemplate, DataStates.PSFDS_NEW, _state).ToString())
            .SetAttribute("fromhold", _fromHold.ToString(CultureInfo.InvariantCulture))
            Dim sessionXml = DirectCast(.AppendChild(doc.CreateElement("SESSION")), XmlElement)
            sessionXml.SetAttribute("database", _database)
            sessionXml.SetAttribute("company", _company)
            sessionXml.SetAttribute("companyid", _companyId.ToString(CultureInfo.InvariantCulture))
            sessionXml.SetAttribute("appmode", _appMode.ToString())
            ' The key is written as CDATA and left out of templates.
            If Not forTemplate Then .AppendChild(doc.CreateElement("KEY")).AppendChild(doc.CreateCDataSection(_key))
            For i = 0 To _definitions.Length - 1
                If forTemplate AndAlso _definitions(i).ExcludeFromTemplates Then Continue For
                Dim fieldXml = DirectCast(.AppendChild(doc.CreateElement("FIELD")), XmlElement)
                fieldXml.SetAttribute("name", _definitions(i).Field)
                ' A field holding Nothing gets no attribute, and Deserialise reads a missing
                ' attribute back as Nothing.
                If _values(i) IsNot Nothing Then fieldXml.SetAttribute("value", XmlText(_values(i)))
                ' Templates leave out the original values as well as the fields excluded from
                ' templates.
                If Not forTemplate AndAlso _originals(i) IsNot Nothing Then fieldXml.SetAttribute("original", XmlText(_originals(i)))
            Next
            GetChildXmlData(doc.DocumentElement, forTemplate)
        End With
        Return doc
    End Function

    ''' <summary>
    ''' Adds the XML of owned items and lists.
    ''' </summary>
    Protected Overridable Sub GetChildXmlData(ByVal xmlParent As XmlElement, ByVal forTemplate As Boolean)
    End Sub

    Public Sub Deserialise(ByVal xmlDoc As XmlDocument) Implements IPSFSerialiseXml.Deserialise
        If xmlDoc Is Nothing Then Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1060, "XmlDoc"))
        Deserialise(xmlDoc.DocumentElement)
    End Sub

    ''' <summary>
    ''' Takes values, state, key and context back from XmlData.
    ''' </summary>
    Public Sub Deserialise(ByVal xmlDocElement As XmlElement) Implements IPSFSerialiseXml.Deserialise
        If xmlDocElement Is Nothing Then Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1060, "XmlDocElement"))
        ' Only a PSFDATAITEM element is accepted, so a template throws here.
        If xmlDocElement.Name <> ntDataItem Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1058, ntDataItem, xmlDocElement.Name), "xmlDocElement")
        End If
        ' A missing or unknown psftype makes Enum.Parse throw, before anything has been changed.
        Dim itemType = CType([Enum].Parse(GetType(DataTypes), xmlDocElement.GetAttribute("psftype")), DataTypes)
        If itemType <> _dataType Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1059, _dataType, itemType), "xmlDocElement")
        End If
        ' While loading is suspended, handlers of DataCleared and reads of State cannot start a
        ' database load.
        _loadingSuspended = True
        Try
            ClearData()
            _fromHold = CUtils.StrAsBoolean(xmlDocElement.GetAttribute("fromhold"))
            Dim sessionXml = DirectCast(xmlDocElement.SelectSingleNode("SESSION"), XmlElement)
            If sessionXml IsNot Nothing Then
                _database = sessionXml.GetAttribute("database")
                _company = sessionXml.GetAttribute("company")
                _companyId = CUtils.StrAsInt(sessionXml.GetAttribute("companyid"))
                _appMode = CType([Enum].Parse(GetType(MELRETIXNetSystem.AppModes), sessionXml.GetAttribute("appmode")), MELRETIXNetSystem.AppModes)
            End If
            ' Elements naming no field of this class are skipped; fields missing from the XML stay
            ' cleared and unloaded, so they are read on demand once there is a session.
            For Each fieldXml As XmlElement In xmlDocElement.SelectNodes("FIELD")
                Dim i = FieldIndexOf(fieldXml.GetAttribute("name"))
                If i < 0 Then Continue For
                _values(i) = XmlValue(i, If(fieldXml.HasAttribute("value"), fieldXml.GetAttribute("value"), Nothing))
                _originals(i) = XmlValue(i, If(fieldXml.HasAttribute("original"), fieldXml.GetAttribute("original"), Nothing))
                _loaded(i) = True
            Next
            Dim keyXml = DirectCast(xmlDocElement.SelectSingleNode("KEY"), XmlElement)
            ' A missing KEY leaves the key empty, so it is rebuilt from the restored key fields
            ' when it is next used.
            _key = If(keyXml Is Nothing, String.Empty, CUtils.GetCDataFromXmlElement(keyXml))
            ' The state attribute is required: a missing one makes Enum.Parse throw, and the
            ' Finally still ends the suspension.
            _state = CType([Enum].Parse(GetType(DataStates), xmlDocElement.GetAttribute("state")), DataStates)
            _stateTested = True
        Finally
            _loadingSuspended = False
        End Try
        OnPropertyChanged(String.Empty)
    End Sub

    ''' <summary>
    ''' The item as one element whose attributes are the fields (all, or those listed).
    ''' </summary>
    Public Function SimpleXmlData(ByVal fieldList As String()) As XmlDocument Implements IPSFSerialiseXml.SimpleXmlData
        Dim doc As New XmlDocument
        doc.LoadXml("<I />")
        For i = 0 To _definitions.Length - 1
            Dim name = _definitions(i).Field
            ' A fieldList of Nothing takes every field; names are matched case-insensitively.
            If fieldList IsNot Nothing AndAlso Array.FindIndex(fieldList, Function(f) String.Compare(f, name, StringComparison.OrdinalIgnoreCase) = 0) < 0 Then Continue For
            ' Value loads each field, and fields holding Nothing get no attribute.
            Dim text = XmlText(Value(i))
            If text IsNot Nothing Then doc.DocumentElement.SetAttribute(name, text)
        Next
        Return doc
    End Function

#End Region

#Region "IDisposable"

    Private Sub EnsureNotDisposed()
        If _isDisposed Then Throw New MelretixDisposedObjectException(TypeName(Me))
    End Sub

    Private Function IPSFNetDataItem_Equals(ByVal value As Object) As Boolean Implements IPSFNetDataItem.Equals
        ' Equality here is reference identity, not a comparison of field values.
        Return ReferenceEquals(Me, value)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Runs only once; DataCleared is raised, session and owner are dropped, and after that
        ' State, Value, ISV and MarkDeleted throw while Modified returns False.
        If _isDisposed Then Return
        RaiseEvent DataCleared(Me, EventArgs.Empty)
        _session = Nothing
        _owner = Nothing
        _isDisposed = True
    End Sub

#End Region

End Class
