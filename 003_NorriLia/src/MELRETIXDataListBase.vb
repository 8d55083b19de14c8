Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports MELRETIXLicenceClient

<Runtime.InteropServices.ComVisible(False)> _
Partial Public MustInherit Class MELRETIXDataListBase
    Implements IEnumerable, ICollection, IList, ITypedList, IBindingList, ICancelAddNew, IPSFNetDataList, IDisposable, IPSFSerialiseXml, INotifyPropertyChanged

    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Protected Const TraceCategory As String = "PSFDI"

#Region "   Table and variable declarations"

    'Session information
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _session As IPSFSession

    'Unique identifier for datalist (cast to DataTypes)
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _listSize As Integer

    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _listLoaded As Boolean

    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _key As String = String.Empty
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _order As String = String.Empty

    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _appMode As MELRETIXNetSystem.AppModes = MELRETIXNetSystem.AppModes.APPMODE_ACC
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _database As String = String.Empty
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _company As String = String.Empty
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _companyId As Integer = Integer.MinValue
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _maxSize As Integer = Integer.MinValue

    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private ReadOnly _flags As Boolean() = New Boolean(2) {}

    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _isDisposed As Boolean

    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private ReadOnly _list As New List(Of DataListItem)

    Private _inhibitAppend As Boolean

#End Region

    Protected MustOverride Sub LoadData()
    Protected MustOverride Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        LocalCleanup()
        _isDisposed = True
    End Sub

    Private Sub LocalCleanup()
        ClearAll()
        If _bindings IsNot Nothing Then
            _bindings.Clear()
            _bindings = Nothing
        End If
        _session = Nothing
    End Sub

#Region "    Core Properties and methods"

    Protected Friend Event SetItemDefaults As EventHandler(Of SetItemDefaultsEventArgs)
    Protected Event ItemRemoved As EventHandler(Of ItemRemovedEventArgs)
    Protected Event ItemAdded As EventHandler(Of ItemAddedEventArgs)

    Protected ReadOnly Property TheSession() As IPSFSession
        Get
            Return _session
        End Get
    End Property

    ''' <summary>
    ''' Change the melretix list size to zero
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub SetListSizeToZero()
        _listSize = 0
    End Sub

    ''' <summary>
    ''' In melretix terms the pre-count is the last id in the list.
    ''' We pre-count the list to get a list boundary, without actually loading the list.
    ''' We then instantiate the last item so that it is available in memory.
    ''' </summary>
    ''' <returns></returns>
    Protected Function LastItemInList() As IPSFNetDataItem
        If _listSize < 1 Then Return Nothing
        Return Item(_listSize - 1)
    End Function

    Protected ReadOnly Property ListHasBeenLoaded() As Boolean
        Get
            Return _listLoaded
        End Get
    End Property

    ''' <summary>
    ''' Mark the list as loaded
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub MarkListAsLoaded()
        _listLoaded = True
    End Sub

    ''' <summary>
    ''' Return the list order for this list (usually a trimmed list of setup fields).
    ''' </summary>
    ''' <value>The list order.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property ListOrderSql() As String
        Get
            Return _order
        End Get
    End Property

    ''' <summary>
    ''' True when the caller gave the list an order (ListOrderSql), so no default order applies.
    ''' </summary>
    Protected Function ApplyDefaultOrder(ByVal sql As MelretixSqlHelper) As Boolean
        Return Not String.IsNullOrWhiteSpace(_order)
    End Function

    ''' <summary>
    ''' True while the list is being filled from XML (Deserialise) rather than from the database.
    ''' </summary>
    Protected ReadOnly Property LoadingSuspended() As Boolean
        Get
            Return _deserialising
        End Get
    End Property
    Private _deserialising As Boolean

    Private Sub EnsureNotDisposed()
        If _isDisposed Then
            Trace.WriteLine("!!")
            Trace.WriteLine("***********************************")
            Trace.WriteLine("**** MELRETIX data item is disposed ****")
            Trace.WriteLine("***********************************")
            Trace.WriteLine(Environment.StackTrace)

            Throw New MelretixDisposedObjectException(TypeName(Me))
        End If
    End Sub

    ''' <summary>
    ''' Ensure that the list has loaded data
    ''' </summary>
    ''' <returns></returns>
    Private Sub InternalLoadData()

        EnsureNotDisposed()

        If Not ListHasBeenLoaded Then

            'BUG7913
            'If this is the special case of an empty datalist, consider the list as loaded
            If _key = EMPTY_DATALIST Then

                SetListSizeToZero()
                MarkListAsLoaded()

            Else

                LoadData()

            End If

        End If

    End Sub
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _theFieldDefinitions As DataItemFieldDefinition()
    Private ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            If _theFieldDefinitions Is Nothing Then
                _theFieldDefinitions = DirectCast(TheItemType.GetProperty("FieldDefinitions", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing, Nothing), DataItemFieldDefinition())
            End If
            Return _theFieldDefinitions
        End Get
    End Property

    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _theItemType As Type

    Private ReadOnly Property TheItemType() As Type
        Get
            If _theItemType Is Nothing Then
                _theItemType = DirectCast(Me.GetType.GetProperty("TheItemType", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing, Nothing), Type)
            End If
            Return _theItemType
        End Get
    End Property
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _theDataType As DataTypes?
    Private ReadOnly Property TheDataType() As DataTypes
        Get
            If Not _theDataType.HasValue Then
                _theDataType = CType(TheItemType.GetProperty("ItemDataType", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).GetValue(Nothing, Nothing), DataTypes)
            End If
            Return _theDataType.Value
        End Get
    End Property

    Protected ReadOnly Property TheAppMode() As MELRETIXNetSystem.AppModes
        Get
            Trace.WriteLineIf(_appMode = MELRETIXNetSystem.AppModes.APPMODE_UNK, String.Format("** ERROR ** AppMode of list is unknown : {0}", DataType), TraceCategory)
            Return _appMode
        End Get
    End Property

    ''' <summary>
    ''' Returns true if a key has been set (i.e. there are loaded values)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property KeyHasBeenSet() As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(_key)
        End Get
    End Property


    ''' <summary>
    ''' Returns the unique key for the loaded list
    ''' </summary>
    ''' <value>The unique key value.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property TheKey() As String
        Get
            Return _key
        End Get
    End Property

    ''' <summary>
    ''' Adds a new DataList detail element to the _list list
    ''' </summary>
    ''' <param name="positionToInsertAt">The position to insert at. -1 for appending</param>
    ''' <remarks></remarks>
    Protected Function AddNewItemToList(ByVal positionToInsertAt As Integer, ByVal silent As Boolean) As DataListItem
        _listSize += 1
        Dim item As New DataListItem
        If positionToInsertAt >= 0 Then
            _list.Insert(positionToInsertAt, item)
            If Not silent Then RaiseEvent ItemAdded(Me, New ItemAddedEventArgs(positionToInsertAt))
        Else
            _list.Add(item)
            If Not silent Then RaiseEvent ItemAdded(Me, New ItemAddedEventArgs(Integer.MinValue))
        End If
        Return item
    End Function
    Protected Function AddNewItemToList(ByVal silent As Boolean) As DataListItem
        Return AddNewItemToList(Integer.MinValue, silent)
    End Function
    Protected Function AddNewItemToList() As DataListItem
        Return AddNewItemToList(Integer.MinValue, False)
    End Function

    Private ReadOnly Property TypeOfField(ByVal fieldName As String) As MELRETIXDataItemBase.ItemDataTypes
        Get
            For i As Integer = 0 To FieldCount - 1
                If String.Compare(FieldDefinitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                    Return FieldDefinitions(i).Type
                End If
            Next
            Return MELRETIXDataItemBase.ItemDataTypes.dtString
        End Get
    End Property


    ''' <summary>
    ''' This function executes a string sql query and returns a first column/first row value
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function QueryDataItemString(ByVal sql As MelretixSqlHelper) As String
        Using Dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession)
            Return CUtils.VarAsStr(Dal.ExecScalarQuery(sql, False))
        End Using
    End Function

    ''' <summary>
    ''' This function executes a string sql query and returns a first column/first row value
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function QueryDataItemInteger(ByVal sql As MelretixSqlHelper, ByVal defaultValue As Integer) As Integer
        Using Dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession)
            Return CUtils.VarAsInt(Dal.ExecScalarQuery(sql, False), defaultValue)
        End Using
    End Function

    ''' <summary>
    ''' Initialise the nominated item field only if it has not already been initialised (and has data)
    ''' Don't do this if the key field has not been set or has no value
    ''' </summary>
    Protected Sub InitialiseItemKeyField(ByRef dataItem As IPSFNetDataItem, ByVal fieldIndex As Integer, ByVal listIndex As Integer, ByVal keyIndex As Integer)
        If dataItem Is Nothing Then Exit Sub
        With _list(listIndex)
            If .KeyData(keyIndex) Is Nothing Then Exit Sub
            If TypeOf (.KeyData(keyIndex)) Is String AndAlso String.IsNullOrWhiteSpace(CUtils.VarAsStr(.KeyData(keyIndex))) Then Exit Sub
            dataItem.InitValue(fieldIndex, .KeyData(keyIndex))

        End With
    End Sub


    Private Sub ClearData()

        _listLoaded = False
        ClearAll()

    End Sub


    Protected Overridable Function PreCountRows() As Integer
        EnsureNotDisposed()
        InternalLoadData()
        Return _listSize
    End Function

    Protected ReadOnly Property TableName(ByVal tableOrdinal As MELRETIXNetSystem.TableNames) As String
        Get
            Return MELRETIXNetSystem.TableName(_appMode, tableOrdinal)
        End Get
    End Property

    ''' <summary>
    ''' Routine to safely release a data object reference
    ''' </summary>
    ''' <param name="dataItem">the data item reference - assign actual parameter</param>
    ''' <remarks></remarks>
    Protected Shared Sub FreeObject(ByRef dataItem As IPSFNetDataItem)
        If dataItem Is Nothing Then Exit Sub
        dataItem.Dispose()
        dataItem = Nothing
    End Sub
    Protected Shared Sub FreeObject(ByRef dataList As IPSFNetDataList)
        If dataList Is Nothing Then Exit Sub
        dataList.Dispose()
        dataList = Nothing
    End Sub


    ''' <summary>
    ''' A list can hold the tableA or B etc equivalents for the Fx database
    ''' </summary>
    ''' <remarks></remarks>

    Protected ReadOnly Property TheDatabase() As String
        Get
            Return _database
        End Get
    End Property
    Protected ReadOnly Property TheCompany() As String
        Get
            Return _company
        End Get
    End Property

    Protected ReadOnly Property TheCompanyId() As Integer
        Get
            Return _companyId
        End Get
    End Property


#End Region

    Protected Function GetEnumerator() As IEnumerator Implements IPSFNetDataList.GetEnumerator, IEnumerable.GetEnumerator
        Return New DCollEnum(Me)
    End Function

    Protected ReadOnly Property Enumerator() As IEnumerable
        Get
            Return Me
        End Get
    End Property


#Region "   IPSFNetDataList"

#Region "    Core Properties and methods"


    Public ReadOnly Property Owner() As IPSFNetDataItem Implements IPSFNetDataList.Owner
        Get
            Return _owner
        End Get
    End Property
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _owner As IPSFNetDataItem

    Public Sub SetOwner(ByVal newOwner As IPSFNetDataItem)
        _owner = newOwner
    End Sub


    ''' <summary>
    ''' Returns the object and version identity
    ''' DO NOT include the object BuildNumber as this messes with the Setup version check and consequence triggers data replication across all users.
    ''' Include it only if a version byte change MUST.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property Version() As String
        Get
            Return String.Format("{0} in {1} running on {2}", Me.GetType.Name, CUtils.AssemblyVersion, Environment.MachineName)
        End Get
    End Property


    Protected Property AutoDisposeItems() As Boolean
        Get
            Return _autoDisposeItems
        End Get
        Set(ByVal Value As Boolean)
            _autoDisposeItems = Value
        End Set
    End Property
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _autoDisposeItems As Boolean

    Public WriteOnly Property Session() As IPSFSession Implements IPSFNetDataList.Session
        Set(ByVal Value As IPSFSession)
            If _session Is Nothing Then
                _session = Value
                If _session IsNot Nothing Then
                    _appMode = _session.AppMode
                    _database = _session.ActiveDatabase
                    _company = _session.ActiveCompany
                    _companyId = _session.ActiveCompanyId
                    If _appMode = MELRETIXNetSystem.AppModes.APPMODE_UNK Then
                        _appMode = MELRETIXNetSystem.AppModes.APPMODE_ACC
                    End If
                End If
            End If
        End Set
    End Property


    Protected Property PreCache() As Boolean Implements IPSFNetDataList.PreCache
    ''' <summary>
    ''' Sets the key value in the descendant _list type
    ''' I.E a date, account number or account group
    ''' </summary>
    ''' <value>The loaded key from the property caller.</value>
    ''' <remarks></remarks>
    Protected WriteOnly Property Key() As String Implements IPSFNetDataList.Key
        Set(ByVal Value As String)
            EnsureNotDisposed()
            If Value = "HOLD" Then
                FromHold = True
                Exit Property
            End If
            _key = InjectionFilter(Value)
        End Set
    End Property
    Public Const EMPTY_DATALIST As String = "1=0"
    Private Function InjectionFilter(ByVal text As String) As String
        If Not String.IsNullOrWhiteSpace(text) Then

            For Each s As String In {"; DROP ", ";DROP ", " OR 1=1", " OR 1 = 1", " OR ''=''", " UNION SELECT"}
                If text.IndexOf(s, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return String.Empty
                End If
            Next

            If text.EndsWith("--") OrElse text.EndsWith("--'") Then
                Return String.Empty
            End If

        End If

        Return text

    End Function
    Protected WriteOnly Property Order() As String Implements IPSFNetDataList.Order

        Set(ByVal Value As String)
            _order = InjectionFilter(Value)
        End Set

    End Property
    ''' <summary>
    ''' The DataChanged property is used to inform the list owner that modified data values need to be reconciled.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property DataChanged() As Boolean Implements IPSFNetDataList.DataChanged
        Get
            For Count As Integer = 0 To _list.Count - 1
                Select Case ItemState(Count)
                    Case DataStates.PSFDS_NEW, DataStates.PSFDS_FORDELETION
                        Return True
                    Case Else
                        If ItemModified(Count) Then
                            Return True
                        End If
                End Select
            Next
            Return False
        End Get
    End Property

    Protected ReadOnly Property DataType() As DataTypes Implements IPSFNetDataList.DataType
        Get
            Return TheDataType    'THe DataType property pertains to type of _list of items - not _list itself
        End Get
    End Property

    Protected Function AddNew() As IPSFNetDataItem Implements IPSFNetDataList.AddNew
        EnsureNotDisposed()
        InternalLoadData()

        Try
            _inhibitAppend = True
            Dim listItem As DataListItem = AddNewItemToList(True)
            Dim newListItem As IPSFNetDataItem = InstantiateNewListItem(listItem, _list.Count - 1)
            newListItem.State = DataStates.PSFDS_NEW
            RaiseEvent SetItemDefaults(Me, New SetItemDefaultsEventArgs(newListItem))
            'We are bypassing the Append method, so we need to call RaiseEv and SetFx explicitly 
            RaiseEvent ItemAdded(Me, New ItemAddedEventArgs(Integer.MinValue))
            'Notify clients of the increase in list count
            If _observable Is Nothing Then RaiseBindingEvent(ListChangedType.ItemAdded, BoundCount - 1)
            'Data changed - mark modified status to true (index -1 means that the count has definitely changed)
            SetFx(-1, True)
            Return newListItem
        Finally
            _inhibitAppend = False
        End Try
    End Function

    Private Function InstantiateNewListItem(ByVal listItem As DataListItem, ByVal index As Integer) As IPSFNetDataItem
        listItem.ListItem = CreateListItem(index)
        If FromHold Then
            listItem.ListItem.FromHold = True
        End If
        'Always use the original appmode when instantiating an item (also see Item(n))
        If TheSession IsNot Nothing Then
            If TheSession.AppMode = TheAppMode Then
                listItem.ListItem.Session = TheSession
            Else
                Dim holdMode As MELRETIXNetSystem.AppModes = TheSession.AppMode
                TheSession.AppMode = TheAppMode
                listItem.ListItem.Session = TheSession
                TheSession.AppMode = holdMode
            End If
        End If
        listItem.ListItem.State = DataStates.PSFDS_NEW
        DirectCast(listItem.ListItem, MELRETIXDataItemBase).SetOwner(Owner)
        If _itemEventsHandled Then
            AddItemEventHandlers(listItem.ListItem)
        End If
        Return listItem.ListItem
    End Function

    Protected Sub ClearAll() Implements IPSFNetDataList.ClearAll

        If _listSize < 1 Then Exit Sub

        SetListSizeToZero()
        For i As Integer = _list.Count - 1 To 0 Step -1
            If _autoDisposeItems Then _list(i).LocalCleanup(True)
            _list.RemoveAt(i)
        Next
        'Notify clients that all items are removed
        RaiseBindingEvent(ListChangedType.Reset, 0)
        'Rebind Observable
        If _observable IsNot Nothing Then DirectCast(Observable, IObservableDataList).Rebind()
    End Sub

    ''' <summary>
    ''' Release unused list items and their object resources
    ''' If the object item is not required elsewhere, then the object is unused and can be disposed of.
    ''' This function checks each list item's object reference and if it is no longer required, disposes of the item and the object reference.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub Compact() Implements IPSFNetDataList.Compact
        If Not ListHasBeenLoaded Then Exit Sub   'If no list has been loaded yet - no point in compaction
        For i As Integer = 0 To _list.Count - 1
            If _list(i).ListItem Is Nothing OrElse _list(i).ListItem.Modified Then Continue For
            If _autoDisposeItems Then _list(i).LocalCleanup(True)

            'The property can be written to a local object of the same type
            Dim dataItem As IPSFNetDataItem

            'Assign the element object property to the temporary variable
            dataItem = _list(i).ListItem

            'Call the disposal method on the temp object, passing the reference as a ref parameter
            MELRETIXDataListBase.FreeObject(dataItem)

            'Set the element object property from the temp variable
            _list(i).ListItem = dataItem

        Next
        'Rebind Observable
        If _observable IsNot Nothing Then DirectCast(Observable, IObservableDataList).Rebind()
    End Sub


    ''' <summary>
    ''' Returns the size of the list
    ''' </summary>
    ''' <value>The number of items in the _list list</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property Count() As Integer Implements IPSFNetDataList.Count
        Get
            EnsureNotDisposed()
            InternalLoadData()
            Return _listSize
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of new items in the list
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property NewItemCount() As Integer Implements IPSFNetDataList.NewItemCount
        Get
            EnsureNotDisposed()

            Dim counter As Integer = 0
            For i As Integer = 0 To Count - 1
                If ItemState(i) = DataStates.PSFDS_NEW Then counter += 1
            Next
            Return counter

        End Get
    End Property


    Protected Function FindItem(ByVal fieldIndex As Integer, ByVal fieldValue As Object) As IPSFNetDataItem Implements IPSFNetDataList.FindItem

        ' load the entire list
        ' searches list for ItemID which is unique -- returns index  -- or -1
        Dim i As Integer = FindItemIndex(fieldIndex, fieldValue)
        If i < 0 Then
            Return Nothing
        Else
            Return Item(i)
        End If
    End Function
    Protected Function FindItem(ByVal fieldName As String, ByVal fieldValue As Object) As IPSFNetDataItem Implements IPSFNetDataList.FindItem

        ' load the entire list
        ' searches list for ItemID which is unique -- returns index  -- or -1
        Dim i As Integer = FindItemIndex(fieldName, fieldValue)
        If i < 0 Then
            Return Nothing
        Else
            Return Item(i)
        End If
    End Function

    ''' <summary>
    ''' finds item in _list using itemID, returns index for use with "Item" member
    ''' </summary>
    ''' <param name="fieldIndex"></param>
    ''' <param name="fieldValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function FindItemIndex(ByVal fieldIndex As Integer, ByVal fieldValue As Object) As Integer Implements IPSFNetDataList.FindItemIndex
        ' loads the entire _list before any search
        ' key is always "field(0)" - for Find method
        ' returns zero based index to _list for use with "Item" member
        InternalLoadData()
        Dim value As String = CUtils.VarAsStr(fieldValue)

        For i As Integer = 0 To _list.Count - 1

            Dim item As IPSFNetDataItem = Me.Item(i)   ' load indexed _list item from local _list cache - instantiating if necessary
            If item.State = DataStates.PSFDS_FORDELETION Then Continue For

            If String.Compare(value, CUtils.VarAsStr(item.Value(fieldIndex)), StringComparison.OrdinalIgnoreCase) = 0 Then Return i
        Next
        Return -1
    End Function
    Protected Function FindItemIndex(ByVal fieldName As String, ByVal fieldValue As Object) As Integer Implements IPSFNetDataList.FindItemIndex
        ' loads the entire _list before any search
        ' key is always "field(0)" - for Find method
        ' returns zero based index to _list for use with "Item" member
        InternalLoadData()
        Dim value As String = CUtils.VarAsStr(fieldValue)

        For i As Integer = 0 To _list.Count - 1
            Dim item As IPSFNetDataItem = Me.Item(i)   ' load indexed _list item from local _list cache - instantiating if necessary
            If String.Compare(value, CUtils.VarAsStr(item.Value(fieldName)), StringComparison.OrdinalIgnoreCase) = 0 Then Return i
        Next
        Return -1
    End Function


    Protected Function Item(ByVal index As Integer) As IPSFNetDataItem Implements IPSFNetDataList.Item
        EnsureNotDisposed()

        InternalLoadData()
        If index < 0 OrElse index >= _list.Count Then Return Nothing

        With _list(index)

            If .ListItem Is Nothing Then

                ' .ListItem is the object reference to the target data object
                ' if the object does not exist - then create it
                .ListItem = CreateListItem(index)

                If FromHold Then .ListItem.FromHold = True

                'Always use the original appmode when instantiating an item
                If TheSession.AppMode = TheAppMode Then
                    .ListItem.Session = TheSession
                Else
                    Dim holdMode As MELRETIXNetSystem.AppModes = TheSession.AppMode
                    TheSession.AppMode = TheAppMode
                    .ListItem.Session = TheSession
                    TheSession.AppMode = holdMode
                End If

                .ListItem.InitValue(-999, Me)                'We use the initval only to make the junked guy realse his reference to us
                DirectCast(.ListItem, MELRETIXDataItemBase).SetOwner(Owner)

                ' Set object modified state = false (after _list load)
                ' State calculation strategy = on demand
                .ListItem.State = DataStates.PSFDS_OK

                If .Deleted Then .ListItem.MarkDeleted()

            End If

            Return .ListItem

        End With

    End Function


    ''' <summary>
    ''' Checks if a list item is modified
    ''' </summary>
    ''' <param name="index">thelist index</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function ItemModified(ByVal index As Integer) As Boolean Implements IPSFNetDataList.ItemModified
        InternalLoadData()

        If index < 0 OrElse index >= _list.Count Then Return False

        With _list(index)

            If .ListItem Is Nothing Then
                Return .Deleted  'for deletes not yet postered only
            End If

            Return .ListItem.Modified

        End With
    End Function


    ''' <summary>
    ''' returns the status for a given item in the _list
    ''' </summary>
    ''' <param name="index">the location in the _list list</param>
    ''' <returns>PSFDS_ERROR for index out of range  otherwise explicit state value</returns>
    ''' <remarks></remarks>
    Protected Function ItemState(ByVal index As Integer) As DataStates Implements IPSFNetDataList.ItemState
        InternalLoadData()

        If index < 0 OrElse index >= _list.Count Then Return DataStates.PSFDS_ERROR

        With _list(index)

            If .ListItem Is Nothing Then
                If .Deleted Then Return DataStates.PSFDS_FORDELETION
                Return DataStates.PSFDS_OK
            End If

            Return .ListItem.State

        End With
    End Function

    Protected ReadOnly Property FieldCount() As Integer
        Get
            If _fieldCount < 1 Then
                _fieldCount = FieldDefinitions.Length
            End If
            Return _fieldCount
        End Get
    End Property
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _fieldCount As Integer = Integer.MinValue


    Protected Function FieldName(ByVal index As Integer) As String Implements IPSFNetDataList.FieldName
        'Assume this is standard base field
        If index < 0 OrElse index >= FieldCount Then Return "??" Else Return FieldDefinitions(index).Field

    End Function


    ''' <summary>
    ''' flags the indicated item as not accessible
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub MarkAllDeleted() Implements IPSFNetDataList.MarkAllDeleted
        InternalLoadData()
        For Count As Integer = 0 To _list.Count - 1
            With _list(Count)
                .Deleted = True
                If .ListItem Is Nothing Then Continue For
                .ListItem.MarkDeleted()
            End With
        Next
    End Sub


    ''' <summary>
    ''' Getter/setter for _maxSize.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property MaxSize() As Integer Implements IPSFNetDataList.MaxSize
        Get
            Return _maxSize
        End Get
        Set(ByVal Value As Integer)
            _maxSize = Value
            If _maxSize < 1 Then
                _maxSize = Integer.MinValue
            End If
        End Set
    End Property

    Protected ReadOnly Property Modified() As Boolean Implements IPSFNetDataList.Modified
        Get
            'This property reflects changes in the data list and is set through changes in data items
            Return DataChanged
        End Get
    End Property

    ''' <summary>
    ''' Mark list item as not accessible (but still in place)
    ''' </summary>
    ''' <param name="index"></param>
    ''' <remarks></remarks>
    Protected Sub RemoveItem(ByVal index As Integer) Implements IPSFNetDataList.RemoveItem
        InternalLoadData()
        Dim item As IPSFNetDataItem
        If index >= 0 AndAlso index < _list.Count Then

            item = Me.Item(index)

            _list.RemoveAt(index)
            _listSize = _list.Count
            'Indirect notification through observers
            RaiseEvent ItemRemoved(Me, New ItemRemovedEventArgs(item))

        End If
    End Sub

    Protected Sub Requery() Implements IPSFNetDataList.Requery
        ClearData()
    End Sub

    ''' <summary>
    ''' resets all to pristine DB state
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub Reset() Implements IPSFNetDataList.Reset
        If Not ListHasBeenLoaded Then Exit Sub   'If no list has been loaded yet - no point in resetting

        For i As Integer = 0 To _list.Count - 1
            With _list(i)
                If .ListItem IsNot Nothing Then
                    .ListItem.ResetAll()
                End If
                .Deleted = False
            End With
        Next
        If _observable IsNot Nothing Then DirectCast(Observable, IObservableDataList).Rebind()
    End Sub


    Protected Sub Resynch() Implements IPSFNetDataList.Resynch
        EnsureNotDisposed()

        If Not ListHasBeenLoaded Then Exit Sub   'If no list has been loaded yet - no point in re-synching

        For i As Integer = 0 To _list.Count - 1
            With _list(i)
                If .ListItem IsNot Nothing Then
                    .ListItem.Resynch()
                End If
            End With
        Next

        If _observable IsNot Nothing Then DirectCast(Observable, IObservableDataList).Rebind()
    End Sub

    Protected Function AddNewAt(ByVal index As Integer) As IPSFNetDataItem Implements IPSFNetDataList.AddNewAt
        InternalLoadData()

        'We're sorting out issues of slight of hand.
        If index < 0 Then index = 0
        If index >= _list.Count Then index = _list.Count

        Dim listItem As DataListItem = AddNewItemToList(index, True)

        'If the _list is sorted then this needs to be lateish

        Dim newListItem As IPSFNetDataItem = InstantiateNewListItem(listItem, index)
        RaiseEvent SetItemDefaults(Me, New SetItemDefaultsEventArgs(newListItem))
        'We are bypassing the insert method, so we need to call RaiseEv explicitly - however, we do not call setfx explicitly because that will have been done indirectly by the insert method - because index value is not -1
        RaiseEvent ItemAdded(Me, New ItemAddedEventArgs(index))
        'Data changed
        SetFx(-1, True)
        Return newListItem

    End Function

    Protected Sub Append(ByVal dataItem As IPSFNetDataItem) Implements IPSFNetDataList.Append
        Append(dataItem, False)
    End Sub

    ''' <summary>
    ''' This function is used by the DataList object to add pre-formed DataItem objects
    ''' It is used instead of a public function because objects are used as parameters
    ''' </summary>
    ''' <param name="dataItem">a preformed DataAccountMaster object</param>
    ''' <remarks></remarks>
    Protected Sub Append(ByVal dataItem As IPSFNetDataItem, ByVal silent As Boolean)
        If _inhibitAppend Then Exit Sub
        EnsureNotDisposed()

        'If we explicitly re-add an already formed object, then we do not want to mess with its memory
        _autoDisposeItems = False

        If dataItem Is Nothing Then Exit Sub

        'enforce type checking
        If dataItem.DataType <> DataType Then
            Throw New MelretixNotSupportedException(MELRETIXErrors.FormatMessage(1020, DataType))
        End If

        'load data
        InternalLoadData()
        Dim listItem As DataListItem = AddNewItemToList(silent)
        listItem.ListItem = dataItem
        listItem.ListItem.Session = _session

        'Notify clients of the increase in list count
        If Not silent Then RaiseBindingEvent(ListChangedType.ItemAdded, BoundCount - 1)
        'Data changed - mark modified status to true (index -1 means that the count has definitely changed)
        SetFx(-1, True)

    End Sub

    Protected Sub Append(ByVal dataList As IPSFNetDataList) Implements IPSFNetDataList.Append
        EnsureNotDisposed()

        'If we explicitly re-add an already formed collection, then we do not want to mess with its memory
        _autoDisposeItems = False

        If dataList Is Nothing Then Exit Sub

        'enforce type checking
        If dataList.DataType <> DataType Then
            Throw New MelretixNotSupportedException(MELRETIXErrors.FormatMessage(1020, DataType))
        End If

        'load data
        InternalLoadData()

        For Counter As Integer = 0 To dataList.Count - 1
            Dim listItem As DataListItem = AddNewItemToList()
            listItem.ListItem = dataList.Item(Counter)
            listItem.ListItem.Session = _session
            'Notify clients of the increase in list count
            RaiseBindingEvent(ListChangedType.ItemAdded, BoundCount - 1)
        Next

        'Data changed - mark modified status to true (index -1 means that the count has definitely changed)
        SetFx(-1, True)
    End Sub


    Protected Sub Insert(ByVal dataItem As IPSFNetDataItem, ByVal index As Integer) Implements IPSFNetDataList.Insert
        Insert(dataItem, index, False)
    End Sub
    Protected Sub Insert(ByVal dataItem As IPSFNetDataItem, ByVal index As Integer, ByVal silent As Boolean)
        EnsureNotDisposed()

        'If we explicitly re-add an already formed object, then we do not want to mess with its memory
        _autoDisposeItems = False

        If dataItem Is Nothing Then Exit Sub

        'enforce type checking
        If dataItem.DataType <> DataType Then
            Throw New MelretixNotSupportedException(MELRETIXErrors.FormatMessage(1020, DataType))
        End If
        'load data
        InternalLoadData()
        Dim listItem As DataListItem = AddNewItemToList(index, silent)
        listItem.ListItem = dataItem
        listItem.ListItem.Session = _session
        'Notify clients of the increase in list count
        If Not silent AndAlso _observable IsNot Nothing Then RaiseBindingEvent(ListChangedType.ItemAdded, DirectCast(Observable, IObservableDataList).IndexOf(dataItem))
        'Data changed - mark modified status to true (index -1 means that the count has definitely changed)
        SetFx(-1, True)
    End Sub

    ''' <summary>
    ''' Checks the stateFlags of each _fx value
    ''' </summary>
    ''' <param name="flagIndex">the index of the fx value (0, 1 or 2)</param>
    ''' <returns>the state of the fx value requested</returns>
    ''' <remarks></remarks>
    Protected Function Fx(ByVal flagIndex As Integer) As Boolean Implements IPSFNetDataList.Fx
        If flagIndex < 0 OrElse flagIndex >= _flags.Length Then Return False

        Return _flags(flagIndex)
    End Function


    ''' <summary>
    ''' Sets the stateFlags of each _fx value
    ''' </summary>
    ''' <param name="flagIndex">the index of the fx value (0, 1 or 2)</param>
    ''' <param name="value">the state of the fx value you wish to set</param>
    ''' <remarks></remarks>
    Protected Sub SetFx(ByVal flagIndex As Integer, ByVal value As Boolean) Implements IPSFNetDataList.SetFx
        If flagIndex = -1 Then
            ' User gone into edit mode, we can assume that the count of data has been asynchronously affected
            ' Ensures that we can use the OCX's boundcolumn to give a visual indicator that something has changed in this _list
            '       They can then use this knowledge to redraw themselves by using the DataChanged event, etc.
            RaiseEvent INotifyPropertyChanged_PropertyChanged(Me, New PropertyChangedEventArgs("DataChanged"))
            RaiseEvent INotifyPropertyChanged_PropertyChanged(Me, New PropertyChangedEventArgs("Modified"))     'This calls the set in the parent list that perpetuates the appropriate datatag
        Else
            If flagIndex >= 0 AndAlso flagIndex < _flags.Length Then
                _flags(flagIndex) = value
            End If

        End If
    End Sub


    Protected Function ItemKeyValue(ByVal listIndex As Integer, ByVal keyIndex As Integer) As Object Implements IPSFNetDataList.ItemKeyValue
        If listIndex < 0 Or listIndex >= _list.Count Then Return Nothing
        Return _list(listIndex)(keyIndex)
    End Function

    ''' <summary>
    ''' Returns the size of the list
    ''' </summary>
    ''' <value>The number of items in the _list list</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property PreCount() As Integer
        Get
            If ListHasBeenLoaded Then Return _listSize

            _listSize = PreCountRows()
            Return _listSize
        End Get
    End Property


    Protected Sub LoadAll() Implements IPSFNetDataList.LoadAll
        'Ready populate the list now
        InternalLoadData()
    End Sub

    Protected Property FromHold() As Boolean Implements IPSFNetDataList.FromHold
        Get
            If _appMode <> 0 Then Return False

            Return _fromHold
        End Get
        Set(ByVal Value As Boolean)
            If Value Then _fromHold = True
        End Set
    End Property
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _fromHold As Boolean

    Protected Property SecurityFilter As SecurityAccessFilter Implements IPSFNetDataList.SecurityFilter
        Get
            If TheSession.InAdminMode Then
                Return SecurityAccessFilter.ShowAll
            Else
                Return _securityFilter
            End If
        End Get
        Set(ByVal value As SecurityAccessFilter)

            ' SecurityAccessFilter can only be set once
            If _securityFilter = 0 Then _securityFilter = value

        End Set
    End Property
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _securityFilter As SecurityAccessFilter = SecurityAccessFilter.ShowAll


    ''' <summary>
    ''' Creates a datatable object from the datalist._list column
    ''' If a set of fields are passed in then just those fields as defined in the fieldlist
    ''' </summary>
    ''' <param name="fieldList">A list of fieldnames that constitute the required datatable structure.  If nothing is passed in then a datatable is not returned.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function CopyToDataTable(ByVal fieldList As [String]()) As DataTable Implements IPSFNetDataList.CopyToDataTable
        EnsureNotDisposed()
        PreCache = True
        ' Load the list (if not alreadyloaded)
        InternalLoadData()
        Dim melretixName As [String] = DataType.ToString()

        ' Create a new datatable with the datalist name (will alter after inspection quite possibly)
        Dim melretixTable As DataTable = New DataTable(melretixName)
        melretixTable.Locale = System.Globalization.CultureInfo.InvariantCulture
        If fieldList Is Nothing Then Return melretixTable

        Dim a As [String] = Nothing
        For Each a In fieldList
            melretixTable.Columns.Add(CUtils.MakeUpper(a), MELRETIXDataItemBase.ItemDataTypeToClr(TypeOfField(a)))
        Next
        ' inspect name : if begins with A- or C- Then direct import...otherwise extract substring ...
        ' top1 whats in field 0 to determine primary key value
        If melretixTable.Columns.Count > 0 Then
            melretixTable.PrimaryKey = New DataColumn() {melretixTable.Columns(0)}
        End If

        ' we add columns from a specially assigned field list which will have been initialised being a subset of the setup file for each respective datalist dbase
        Dim dataRow As DataRow
        Dim loop2 As Integer
        For loop1 As Integer = 0 To _list.Count - 1
            ' load indexed _list item from local _list cache - instantiating if necessary
            Dim item As IPSFNetDataItem = Me.Item(loop1)

            ' ... for each new row added
            dataRow = melretixTable.NewRow()
            For loop2 = 0 To melretixTable.Columns.Count - 1
                ' for every field in the _list
                dataRow(loop2) = item.Value(fieldList(loop2))

            Next
            melretixTable.Rows.Add(dataRow)

        Next

        Return melretixTable
    End Function

#Region "     INTERNAL TYPE SPECIALISED BLOCKS"

    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private Const ntDataList As String = "PSFDATALIST"

    ''' <summary>
    ''' Convert the datalist to xml format
    ''' </summary>
    ''' <returns>xmldatadocument for this datalist</returns>
    ''' <remarks></remarks>
    Protected Function XmlData(Optional ByVal forTemplate As Boolean = False) As Xml.XmlDocument Implements IPSFSerialiseXml.XmlData
        Try
            Dim doc As New Xml.XmlDocument
            doc.LoadXml(String.Format("<{0} />", ntDataList))

            'Ensure that all items are loaded
            PreCache = True
            LoadAll()

            With doc.DocumentElement
                .SetAttribute("psftype", DataType.ToString)
                .SetAttribute("fromhold", _fromHold.ToString(System.Globalization.CultureInfo.InvariantCulture))
                .SetAttribute("listsize", Count.ToString(System.Globalization.CultureInfo.InvariantCulture))
                If MaxSize <> Integer.MinValue Then
                    .SetAttribute("maxsize", MaxSize.ToString(System.Globalization.CultureInfo.InvariantCulture))
                End If
                .SetAttribute("securityfilter", _securityFilter.ToString)

                Dim sessionxml As Xml.XmlElement = DirectCast(.AppendChild(doc.CreateElement("SESSION")), Xml.XmlElement)
                sessionxml.SetAttribute("database", TheDatabase)
                sessionxml.SetAttribute("company", TheCompany)
                sessionxml.SetAttribute("companyid", _companyId.ToString(System.Globalization.CultureInfo.InvariantCulture))
                sessionxml.SetAttribute("appmode", _appMode.ToString)

                DirectCast(.AppendChild(doc.CreateElement("KEY")), Xml.XmlElement).AppendChild(doc.CreateCDataSection(_key))
                DirectCast(.AppendChild(doc.CreateElement("ORDER")), Xml.XmlElement).AppendChild(doc.CreateCDataSection(ListOrderSql))

                'Add an item in order to pick up the item fields for the datatable type
                If _list.Count > 0 Then
                    CUtils.AddInXml(doc.DocumentElement, DirectCast(Item(0), IPSFSerialiseXml).XmlData(True))
                Else
                    CUtils.AddInXml(doc.DocumentElement, DirectCast(AddNew(), IPSFSerialiseXml).XmlData(True))
                    RemoveItem(0)
                End If
                If forTemplate Then
                    Return doc
                End If

                'Iterate through each item from the array stored in the dataList and convert to XML
                Dim xmlNode As Xml.XmlElement
                For counter As Integer = 0 To _list.Count - 1
                    'Add the item in XML form
                    xmlNode = CUtils.AddInXml(doc.DocumentElement, DirectCast(Item(counter), IPSFSerialiseXml).XmlData(False))
                    'Add in any list index keys (these are not copied in the XmlData() function for a MELRETIXDataItemBase object)
                    With _list(counter)
                        For i As Integer = 0 To 6
                            Dim keyvalue As String = CUtils.VarAsStr(.KeyData(i))
                            If keyvalue.Length > 0 Then xmlNode.SetAttribute(String.Format("lkey{0}", i), keyvalue)
                        Next
                    End With
                Next
            End With

            Return doc

        Catch ex As Exception
            CUtils.TraceException(ex)
        End Try

        Return Nothing

    End Function


    Protected Sub Deserialise(ByVal xmlDoc As Xml.XmlDocument) Implements IPSFSerialiseXml.Deserialise
        If xmlDoc Is Nothing Then Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1060, "XmlDoc"))
        Deserialise(xmlDoc.DocumentElement)
    End Sub

    ''' <summary>
    ''' Helper - de-serializes the xml data into psfdatalist format
    '''    of 4 blocks: overall list (orderstring, key, fromhold, precount, listsize)
    '''                 database block
    '''                 individual _list item states (date, dirty (changed, new, deleted, ...)
    ''' </summary>
    ''' <param name="xmlDocElement">The xml data</param>
    ''' <remarks></remarks>
    Protected Sub Deserialise(ByVal xmlDocElement As Xml.XmlElement) Implements IPSFSerialiseXml.Deserialise
        If xmlDocElement Is Nothing Then Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1060, "XmlDocElement"))
        Try
            If xmlDocElement.Name <> ntDataList Then
                Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1058, ntDataList, xmlDocElement.Name), "xmlDocElement")
            End If

            'Ensure this data is for this datalist type
            Dim lt As DataTypes = CType([Enum].Parse(GetType(DataTypes), xmlDocElement.GetAttribute("psftype")), DataTypes)
            If lt <> DataType Then
                Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1059, DataType, lt), "xmlDocElement")
            End If
            ClearData()

            _fromHold = CUtils.StrAsBoolean(xmlDocElement.GetAttribute("fromhold"))

            Dim xmlNode As Xml.XmlElement = DirectCast(xmlDocElement.SelectSingleNode("SESSION"), Xml.XmlElement)
            _appMode = CType([Enum].Parse(GetType(MELRETIXNetSystem.AppModes), xmlNode.GetAttribute("appmode")), MELRETIXNetSystem.AppModes)
            _database = xmlNode.GetAttribute("database")
            _company = xmlNode.GetAttribute("company")
            _companyId = CUtils.StrAsInt(xmlNode.GetAttribute("companyid"))

            _key = CUtils.GetCDataFromXmlElement(DirectCast(xmlDocElement.SelectSingleNode("KEY"), Xml.XmlElement))
            _order = CUtils.GetCDataFromXmlElement(DirectCast(xmlDocElement.SelectSingleNode("ORDER"), Xml.XmlElement))

            MarkListAsLoaded()
            _deserialising = True

            'Get the child item nodes and add data to the collection object for each item
            For Each xmlNode In xmlDocElement.SelectNodes("PSFDATAITEM")
                Dim listItem As DataListItem = AddNewItemToList()
                Dim dataItem As IPSFSerialiseXml = DirectCast(Item(_list.Count - 1), IPSFSerialiseXml)
                dataItem.Deserialise(xmlNode)
                listItem.Deleted = (DirectCast(dataItem, IPSFNetDataItem).State = DataStates.PSFDS_FORDELETION)

                'Add in any list index keys (these are not copied in the DeSerialise() function for a MELRETIXDataItemBase object)
                With listItem
                    For i As Integer = 0 To 6
                        Dim keyvalue As String = xmlNode.GetAttribute(String.Format("lkey{0}", i))
                        If keyvalue.Length > 0 Then .KeyData(i) = keyvalue
                    Next
                End With
            Next

        Catch ex As Exception
            CUtils.TraceException(ex)
            'To ensure that this object does not get into a functioning state based on partial default data, throw this error back to the consumer
            Throw
        Finally
            _deserialising = False
        End Try

    End Sub

    ''' <summary>
    ''' Convert the datalist to Xml format but ensure that if a fieldlist is sent in (i.e. not nothing), then limit the fields to the fieldlist.
    ''' </summary>
    ''' <returns>xmldatadocument for this datalist</returns>
    ''' <remarks></remarks>
    Protected Function SimpleXmlData(ByVal fieldList As String()) As Xml.XmlDocument Implements IPSFSerialiseXml.SimpleXmlData
        If fieldList IsNot Nothing AndAlso fieldList.Length = 0 Then fieldList = Nothing
        Try
            Dim doc As New Xml.XmlDocument
            doc.LoadXml("<L />")

            'Ensure that all items are loaded
            PreCache = True

            With doc.DocumentElement
                .SetAttribute("psftype", DataType.ToString)
                .SetAttribute("listsize", Count.ToString(System.Globalization.CultureInfo.InvariantCulture))

                'Iterate through each item from the array stored in the dataList and convert to XML
                For counter As Integer = 0 To _list.Count - 1
                    'Wrap the item in a XML object that repesents the "list detail"
                    'For "simple" list items, we do not add in the list key items as the item itself is already fully "keyed"
                    Dim listData As Xml.XmlDocument = DirectCast(Item(counter), IPSFSerialiseXml).SimpleXmlData(fieldList)
                    listData.DocumentElement.SetAttribute("r", counter.ToString(System.Globalization.CultureInfo.InvariantCulture))

                    'Add this to the datalist xml tree
                    CUtils.AddInXml(doc.DocumentElement, listData)
                Next
            End With
            Return doc

        Catch ex As Exception
            CUtils.TraceException(ex)

        End Try
        Return Nothing
    End Function

#Region "Bindings"

    ''' <summary>
    ''' Mark the item as deleted
    ''' </summary>
    ''' <remarks>
    ''' This handler is for the item and should be registered / unregistered with each binding item object instantiation and disposal.
    ''' </remarks>

    Private Sub OnMarkDeleted(ByVal sender As Object, ByVal e As EventArgs)
        If _bindings IsNot Nothing Then
            Dim i As Integer = IList_IndexOf(sender)
            If i >= 0 Then
                If DirectCast(sender, IPSFNetDataItem).State = DataStates.PSFDS_NEW Then
                    ICancelAddNew_CancelNew(i)
                Else
                    RaiseBindingEvent(ListChangedType.ItemDeleted, i)
                End If
            End If
        End If
    End Sub

    Private Sub OnPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If _bindings IsNot Nothing Then
            Dim i As Integer = IList_IndexOf(sender)
            If i >= 0 Then RaiseBindingEvent(ListChangedType.ItemChanged, i)
        End If
    End Sub

    Private Sub RaiseBindingEvent(ByVal eventType As ListChangedType, ByVal itemIndex As Integer)
        If _bindings IsNot Nothing OrElse _observable IsNot Nothing Then
            RaiseEvent IBindingList_ListChanged(Me, New ListChangedEventArgs(eventType, itemIndex))
        End If
    End Sub

    Private ReadOnly Property BoundCount() As Integer
        Get
            If _observable Is Nothing Then Return 0
            Return DirectCast(Observable, IObservableDataList).Count
        End Get
    End Property

#Region "IList interface implementation for comboboxes"

    ''' <summary>
    ''' Add an item in the psfdata list form to the bound datalist.
    ''' Bypass the bound event (done in AddNew), because we may not yet have populated the object with any data.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns>the index position of the newly added element</returns>
    ''' <remarks></remarks>
    Protected Function IList_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        Append(DirectCast(value, IPSFNetDataItem))
        Return BoundCount - 1
    End Function
    ''' <summary>
    ''' Entirely clear the bound psfdata _collection object
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub IList_Clear() Implements System.Collections.IList.Clear
        ClearAll()
    End Sub

    Protected Function IList_Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
        Return DirectCast(Observable, IObservableDataList).Contains(value)
    End Function

    Protected Function IList_IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
        Return DirectCast(Observable, IObservableDataList).IndexOf(value)
    End Function
    Protected Sub IList_Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        DirectCast(Observable, IObservableDataList).Insert(index, value)
    End Sub
    Private ReadOnly Property IList_isFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property IList_IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return False
        End Get
    End Property

    Private Property IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return DirectCast(Observable, IObservableDataList).Item(index)
        End Get
        Set(ByVal value As Object)
            ' This kind of update is not encouraged (should be handled as an item update), but is required to accommodate
            ' binding, so accommodating it rather minimally here (for now).
            Dim i As IPSFNetDataItem = DirectCast(Observable, IObservableDataList).Item(index)
            If i IsNot Nothing AndAlso Not i.Equals(value) Then i.CopyData(DirectCast(value, IPSFNetDataItem))
        End Set
    End Property

    Protected Sub IList_Remove(ByVal value As Object) Implements System.Collections.IList.Remove
        Dim i As Integer = IList_IndexOf(value)
        If i >= 0 Then DirectCast(Observable, IObservableDataList).RemoveItem(i)
    End Sub

    Protected Sub IList_RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
        If index >= 0 Then DirectCast(Observable, IObservableDataList).RemoveItem(index)
    End Sub


#End Region

#Region "ICollection interface implementation for combobox"

    Protected Sub ICollection_CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        DirectCast(Observable, IObservableDataList).CopyTo(array, index)
    End Sub
    Private ReadOnly Property IsCount() As Integer Implements System.Collections.ICollection.Count
        Get
            Return DirectCast(Observable, IObservableDataList).Count
        End Get
    End Property
    Private ReadOnly Property IList_IsSynchronised() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return True
        End Get
    End Property

    Private ReadOnly Property IList_SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property

#End Region

#Region "IBindingList interface implementation"

    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _bindings As PropertyDescriptorCollection
    ''' <summary>
    ''' Declare the properties available for binding to associated data item
    ''' </summary>
    ''' <param name="listAccessors"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function ITypedList_GetItemProperties(ByVal listAccessors() As PropertyDescriptor) As PropertyDescriptorCollection Implements ITypedList.GetItemProperties
        ' Order is important. Binding mechanism refers to property by index.
        If _bindings Is Nothing Then
            Dim pd(FieldCount - 1) As PropertyDescriptor
            Dim itemType As Type = TheItemType
            For i As Integer = 0 To FieldCount - 1
                pd(i) = New FieldPropertyDescriptor(i, FieldName(i), itemType, MELRETIXDataItemBase.ItemDataTypeToClr(FieldDefinitions(i).Type))
            Next
            _bindings = New PropertyDescriptorCollection(pd)
            'Add event handlers if not already added (this occurs when 1st item is instantiated)
            If Not _itemEventsHandled Then
                For counter As Integer = 0 To Count - 1
                    If ItemState(counter) <> DataStates.PSFDS_FORDELETION Then
                        AddItemEventHandlers(Item(counter))
                    End If
                Next
                _itemEventsHandled = True
            End If
        End If
        Return _bindings
    End Function

    Protected Function ITypedList_GetListName(ByVal listAccessors() As PropertyDescriptor) As String Implements ITypedList.GetListName
        ' see discussion regarding the use of this function 
        ' http://msdn.microsoft.com/library/default.asp?url=/library/en-us/cpgenref/html/T_System_ComponentModel_ITypedList.asp
        Return DataType.ToString()
    End Function

    Private Sub AddItemEventHandlers(ByRef oItem As IPSFNetDataItem)
        AddHandler DirectCast(oItem, MELRETIXDataItemBase).MarkedAsDeleted, AddressOf OnMarkDeleted
        AddHandler DirectCast(oItem, ComponentModel.INotifyPropertyChanged).PropertyChanged, AddressOf OnPropertyChanged
    End Sub

#Region "VB.NET does not have an equivalent 'explicit interface implementation' model?? (aagggh!!)"

    Protected Sub IBindingList_AddIndex(ByVal [property] As PropertyDescriptor) Implements IBindingList.AddIndex
    End Sub
    Protected Function IBindingList_AddNew() As Object Implements IBindingList.AddNew
        Return AddNew()
    End Function
    Private ReadOnly Property IBindingList_AllowEdit() As Boolean Implements IBindingList.AllowEdit
        Get
            Return True
        End Get
    End Property

    Private ReadOnly Property IBindingList_AllowNew() As Boolean Implements IBindingList.AllowNew
        Get
            Return True
        End Get
    End Property

    Private ReadOnly Property IBindingList_AllowRemove() As Boolean Implements IBindingList.AllowRemove
        Get
            Return True
        End Get
    End Property

    Protected Sub IBindingList_ApplySort(ByVal [property] As PropertyDescriptor, ByVal direction As ListSortDirection) Implements IBindingList.ApplySort
        Throw New MelretixNotSupportedException("MELRETIX Data List objects do not support sorting")
    End Sub
    Protected Function IBindingList_Find(ByVal [property] As PropertyDescriptor, ByVal itemKey As Object) As Integer Implements IBindingList.Find
        Return DirectCast(Observable, IObservableDataList).Find(DirectCast([property], FieldPropertyDescriptor).FieldIndex, itemKey)
    End Function
    Private ReadOnly Property IBindingList_IsSorted() As Boolean Implements IBindingList.IsSorted
        Get
            Return False
        End Get
    End Property

    Private Event IBindingList_ListChanged As ListChangedEventHandler Implements IBindingList.ListChanged

    Protected Sub IBindingList_RemoveIndex(ByVal [property] As PropertyDescriptor) Implements IBindingList.RemoveIndex
    End Sub

    Protected Sub IBindingList_RemoveSort() Implements IBindingList.RemoveSort
        Throw New MelretixNotSupportedException("MELRETIX Data List objects do not support sorting")
    End Sub
    Private ReadOnly Property IBindingList_SortDirection() As ListSortDirection Implements IBindingList.SortDirection
        Get
            Throw New MelretixNotSupportedException("MELRETIX Data List objects do not support sorting")
        End Get
    End Property
    Private ReadOnly Property IBindingList_SortProperty() As PropertyDescriptor Implements IBindingList.SortProperty
        Get
            Throw New MelretixNotSupportedException("MELRETIX Data List objects do not support sorting")
        End Get
    End Property

    Private ReadOnly Property IBindingList_SupportsChangeNotification() As Boolean Implements IBindingList.SupportsChangeNotification
        Get
            Return True
        End Get
    End Property

    Private ReadOnly Property IBindingList_SupportsSearching() As Boolean Implements IBindingList.SupportsSearching
        Get
            Return True
        End Get
    End Property
    Private ReadOnly Property IBindingList_SupportsSorting() As Boolean Implements IBindingList.SupportsSorting
        Get
            Return False
        End Get
    End Property

    '=========================================

    Protected Sub ICancelAddNew_CancelNew(ByVal itemIndex As Integer) Implements ICancelAddNew.CancelNew
        ' used when an user initiates a AddNew via a binding list and then cancels it.
        ' Effectively remove the uncommitted addition to the  _collection.
        IList_RemoveAt(itemIndex)
    End Sub
    Protected Sub ICancelAddNew_EndNew(ByVal itemIndex As Integer) Implements ICancelAddNew.EndNew
        ' used when an user binding a AddNew to list is committed - nothing to do 
    End Sub

#End Region

#End Region 'IBindingList interface implementation
#End Region 'Bindings

    <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
    Private _itemEventsHandled As Boolean 'Used to ensure item events are only attached once


    Protected Function CreateObservable(ByVal itemType As Type) As IEnumerable
        Try
            _inhibitAppend = True
            Dim concreteType As Type = GetType(ObservableDataList(Of )).MakeGenericType(itemType)
            CreateObservable = DirectCast(concreteType.GetConstructor(New Type() {GetType(MELRETIXDataListBase)}).Invoke(New Object() {Me}), IEnumerable)
        Finally
            _inhibitAppend = False
        End Try
    End Function

    ''' <summary>
    ''' Type is very close to IList but has some artifacts from binding (Run in parallel and monitoring as we go)
    ''' for benefit of redundancy and testing
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>IList</remarks>
    Public ReadOnly Property Observable() As IEnumerable Implements IPSFNetDataList.Observable
        Get
            ' This list is constructed initially from an empty list, and loaded on request. It is kept in sync with updates to this source list
            ' and provide notifications for: IListChanged, IPropertyChanged and CollectionChanged and can be used to bind to controls, data grids, etc.
            If _observable Is Nothing Then _observable = CreateObservable(TheItemType)
            Return _observable
        End Get
    End Property
    Private _observable As IEnumerable

    Private Event INotifyPropertyChanged_PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "  Observable Data List"
    ''' <summary>
    ''' This interface mirrors the copy functions in the parent list that can be called from binding functions.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Interface IObservableDataList
        Function Contains(ByVal value As Object) As Boolean
        Function IndexOf(ByVal value As Object) As Integer
        Function Item(ByVal index As Integer) As IPSFNetDataItem
        Sub RemoveItem(ByVal index As Integer)
        Sub CopyTo(ByVal array As Array, ByVal index As Integer)
        ReadOnly Property Count() As Integer
        Function Find(ByVal fieldIndex As Integer, ByVal key As Object) As Integer
        Sub Insert(ByVal index As Integer, ByVal value As Object)
        Sub Rebind()
    End Interface

    ''' <summary>
    ''' This datatype mirrors the collection items in the parent _list, and synchronises with the parent _list when changes
    ''' are made by notifications made by the parent list.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <remarks></remarks>
    Protected Class ObservableDataList(Of T)
        Inherits ObservableCollection(Of T)
        Implements IObservableDataList


        Private ReadOnly _parent As MELRETIXDataListBase
        Private _ignoreParentEvents As Boolean

        Public Sub New(ByVal parent As MELRETIXDataListBase)
            If parent Is Nothing Then Throw New MelretixInvalidArgumentException("parent")
            _parent = parent
            HookParentEvents()
            Reload()
        End Sub

        Private Sub HookParentEvents()
            _ignoreParentEvents = False
            AddHandler _parent.ItemRemoved, AddressOf OnParentItemRemoved
            AddHandler _parent.ItemAdded, AddressOf OnParentItemAdded
        End Sub
        ''' <summary>
        ''' Maintain binding to item events (primarily from the children back to the parent)
        ''' </summary>
        ''' <param name="dataItem"></param>
        ''' <param name="hook"></param>
        ''' <remarks></remarks>
        Private Sub HookItemEvents(ByVal dataItem As MELRETIXDataItemBase, ByVal hook As Boolean)

            If hook Then
                AddHandler dataItem.MarkedAsDeleted, AddressOf ItemMarkedDeleted
            Else
                RemoveHandler dataItem.MarkedAsDeleted, AddressOf ItemMarkedDeleted
            End If

        End Sub


        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal dataItem As T)
            If index >= Count Then
                MyBase.InsertItem(index, dataItem)
                _parent.Append(DirectCast(dataItem, IPSFNetDataItem), True)
            Else
                MyBase.InsertItem(index, dataItem)
                Dim idx As Integer = 0
                'index > 0 implies this is an insert to the end of the sorted vars list - so we do not need to check for the existing index
                If index > 0 Then idx = FindListIndex(DirectCast(MyBase.Item(index + 1), IPSFNetDataItem))
                _parent.Insert(DirectCast(dataItem, IPSFNetDataItem), idx, True)
            End If
            HookItemEvents(DirectCast(DirectCast(dataItem, IPSFNetDataItem), MELRETIXDataItemBase), True)

        End Sub
        Protected Overloads Sub Add(ByVal dataItem As T)
            MyBase.Add(dataItem)
            'The insert may have been silent above, so we need to notify other observers through the datalist object that the item has been added
            Dim item As IPSFNetDataItem = DirectCast(dataItem, IPSFNetDataItem)
            _parent.Append(item)
            HookItemEvents(DirectCast(item, MELRETIXDataItemBase), True)
        End Sub
        ''' <summary>
        ''' Load all data from parent items
        ''' </summary>
        ''' <remarks>
        ''' When parent updates an item, reload is called which causes the data from the parent to be
        ''' re-copied, essentially to refresh the associtaed parent item to this binding item
        ''' </remarks>
        Friend Sub Reload()
            MyBase.ClearItems()
            Try
                _ignoreParentEvents = True
                _parent._inhibitAppend = True

                _parent.PreCache = True
                _parent.LoadAll()
                For idx As Integer = 0 To _parent.Count - 1
                    If _parent.ItemState(idx) <> DataStates.PSFDS_FORDELETION Then AddDataItem(_parent.Item(idx))
                Next
            Finally
                _ignoreParentEvents = False
                _parent._inhibitAppend = False
            End Try
            OnPropertyChanged(New PropertyChangedEventArgs(String.Empty))
        End Sub

        ''' <summary>
        ''' Add a specific dataitem to the parent and items list
        ''' </summary>
        ''' <param name="dataIitem"></param>
        ''' <remarks></remarks>
        Friend Sub AddDataItem(ByVal dataIitem As IPSFNetDataItem)
            InsertItem(Count, DirectCast(dataIitem, T))
            HookItemEvents(DirectCast(dataIitem, MELRETIXDataItemBase), True)
        End Sub

        Private Sub ItemMarkedDeleted(ByVal sender As Object, ByVal e As EventArgs)
            If Not _ignoreParentEvents Then
                Dim dataItem As IPSFNetDataItem = DirectCast(sender, IPSFNetDataItem)
                Dim idx As Integer = MyBase.IndexOf(DirectCast(dataItem, T))
                If idx >= 0 Then
                    RemoveDataItem(dataItem)
                    _parent.RaiseBindingEvent(ListChangedType.ItemDeleted, idx)
                End If
            End If
        End Sub
        Friend Sub RemoveDataItem(ByVal dataItem As IPSFNetDataItem)
            HookItemEvents(DirectCast(dataItem, MELRETIXDataItemBase), False)
            MyBase.Remove(DirectCast(dataItem, T))
        End Sub
        ''' <summary>
        ''' Disconnect the data item from the parent list and dispose of the data item
        ''' </summary>
        ''' <param name="index"></param>
        ''' <remarks></remarks>

        Protected Overrides Sub RemoveItem(ByVal index As Integer)

            Dim dataItem As IPSFNetDataItem = DirectCast(MyBase.Item(index), IPSFNetDataItem)
            MyBase.RemoveItem(index)
            'First check to see if the parent list collection has this item or not (if the parent collection is binding straight to items, then it may have already removed them (removes from this binding collection))
            Dim itemIndex As Integer = FindListIndex(dataItem)
            If itemIndex < 0 Then Return
            'Check if the parent item is already marked as deleted - if it is then it, and the list detection, will have been handled at the parent level, so do not re-handle here.
            Select Case dataItem.State
                Case DataStates.PSFDS_OK
                    'ACTUALLY WE SHOULD BE RESPONDING TO PARENT REMOVE EVENTS FOR HANDLING LIST CHANGES - MarkDeleted is specifically an item state change, not a change to the state of the list.
                    dataItem.MarkDeleted()
                    Exit Sub
                'If new, then handle the list and disposal
                Case DataStates.PSFDS_NEW
                Case Else
                    Exit Sub
            End Select

            If _parent._autoDisposeItems Then _parent._list(itemIndex).LocalCleanup(True)
            _parent._list.RemoveAt(itemIndex)
            _parent._listSize -= 1

            dataItem.Dispose()

        End Sub

        Private Function FindListIndex(ByVal dataItem As IPSFNetDataItem) As Integer
            _parent.InternalLoadData()
            For idx As Integer = 0 To _parent._list.Count - 1
                If dataItem Is _parent.Item(idx) Then Return idx
            Next
            Return -1
        End Function

        Private Sub OnParentItemRemoved(ByVal sender As Object, ByVal e As ItemRemovedEventArgs)
            If _ignoreParentEvents Then Exit Sub
            Dim idx As Integer = MyBase.IndexOf(DirectCast(e.DataItem, T))
            MyBase.Remove(DirectCast(e.DataItem, T))
            _parent.RaiseBindingEvent(ListChangedType.ItemDeleted, idx)
        End Sub
        Private Sub OnParentItemAdded(ByVal sender As Object, ByVal e As ItemAddedEventArgs)
            If _ignoreParentEvents Then Exit Sub
            Dim dataItem As IPSFNetDataItem
            If e.Index < 0 Then
                dataItem = _parent.Item(_parent.Count - 1)
            Else
                dataItem = _parent.Item(e.Index)
            End If
            If Not MyBase.Contains(DirectCast(dataItem, T)) Then
                MyBase.InsertItem(Count, DirectCast(dataItem, T)) ' Notifies
                HookItemEvents(DirectCast(dataItem, MELRETIXDataItemBase), True)
                _parent.RaiseBindingEvent(ListChangedType.ItemAdded, Count - 1)
            End If
        End Sub


#Region "Explicit IObservableDataList implementation"

        Private Function IObservableDataList_Contains(ByVal value As Object) As Boolean Implements IObservableDataList.Contains
            Return MyBase.Contains(CType(value, T))
        End Function

        Private Sub IObservableDataList_CopyTo(ByVal array As Array, ByVal index As Integer) Implements IObservableDataList.CopyTo
            DirectCast(Me, ICollection).CopyTo(array, index)
        End Sub

        Private Function IObservableDataList_IndexOf(ByVal value As Object) As Integer Implements IObservableDataList.IndexOf
            Return MyBase.IndexOf(CType(value, T))
        End Function

        Private Function IObservableDataList_Item(ByVal index As Integer) As IPSFNetDataItem Implements IObservableDataList.Item
            Return DirectCast(MyBase.Item(index), IPSFNetDataItem)
        End Function

        Private Sub IObservableDataList_RemoveItem(ByVal index As Integer) Implements IObservableDataList.RemoveItem
            MyBase.RemoveAt(index)
        End Sub

        Private ReadOnly Property IObservableDataList_Count() As Integer Implements IObservableDataList.Count
            Get
                Return MyBase.Count
            End Get
        End Property
        Private Function IObservableDataList_Find(ByVal fieldIndex As Integer, ByVal key As Object) As Integer Implements IObservableDataList.Find
            If fieldIndex < 0 OrElse key Is Nothing Then Return -1
            Dim dataItem As IPSFNetDataItem = _parent.FindItem(fieldIndex, key)

            If dataItem Is Nothing Then Return -1

            Return IObservableDataList_IndexOf(dataItem)
        End Function
        Private Sub IObservableDataList_Rebind() Implements IObservableDataList.Rebind

            ' BEWARE: If the notifications are sent prior to the remaining parent properties are refreshed (i.e. Key property)
            ' then the list may become double loaded - handle this in the list content purge as it may also be called manually
            Reload()
            OnCollectionChanged(New System.Collections.Specialized.NotifyCollectionChangedEventArgs(System.Collections.Specialized.NotifyCollectionChangedAction.Reset))
            OnPropertyChanged(New PropertyChangedEventArgs(String.Empty))

        End Sub
        Private Sub IObservableDataList_Insert(ByVal index As Integer, ByVal value As Object) Implements IObservableDataList.Insert
            MyBase.InsertItem(index, CType(value, T))
        End Sub

#End Region

    End Class

#End Region

#End Region

#End Region

#End Region

#Region "IDisposable"


    ''' <summary>
    ''' Class _list items are class (inc. object) types, and need to .. be disposed of to releae resources
    ''' </summary>
    ''' <remarks></remarks>
    Protected Class DataListItem
        Implements IDisposable

        ''' <summary>
        ''' _keyData.. 
        ''' </summary>
        ''' <remarks>
        ''' Searchable keys in the list are held here (internal access only - external access uses 0 based index)
        ''' </remarks>
        <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
        Private ReadOnly _keyData(6) As Object

        Default Public Property KeyData(ByVal keyIndex As Integer) As Object
            Get
                Return _keyData(keyIndex)
            End Get
            Set(ByVal Value As Object)
                _keyData(keyIndex) = Value
            End Set
        End Property

        Public Property ListItem() As IPSFNetDataItem
            Get
                Return _listItem
            End Get
            Set(ByVal Value As IPSFNetDataItem)
                _listItem = Value
            End Set
        End Property
        ''' <summary>
        ''' The listItem value is used in cases where objects are to be deleted, but where the sense of the sql need also to get assigned to the object
        ''' and so that _Count can be decremented when _listState.Item(n).ListItem is deleted
        ''' </summary>
        ''' <remarks></remarks>
        <DebuggerBrowsable(DebuggerBrowsableState.Never)> _
        Private _listItem As IPSFNetDataItem

        ''' <summary>
        ''' This property is in order to register the deletion flag state when an associated data item has not yet been instantiated.  Once the object has been instantiated it takes care of it's own state
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Deleted() As Boolean
            Get
                Return _Deleted
            End Get
            Set(ByVal Value As Boolean)
                _Deleted = Value
            End Set
        End Property
        Private _Deleted As Boolean

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            LocalCleanup(False)
        End Sub
        ''' <summary>
        ''' For a generic object, if we are cleaning up we may want to ensure that dates associated with list items (if not already disposed) are also disposed
        ''' </summary>
        ''' <param name="disposeItem"></param>
        ''' <remarks></remarks>
        Public Sub LocalCleanup(ByVal disposeItem As Boolean)
            If disposeItem AndAlso _listItem IsNot Nothing Then
                _listItem.Dispose()
            End If
            _listItem = Nothing
        End Sub

    End Class


#End Region

End Class
