' Models user field sets, stored in M_USERFIELD_SETS, and their entries, stored in
' D_USERFIELD_SETS. Each has an item class and a list class built the same way: a static field
' table, a key from SetKeyFromData, a one-row LoadData through OnLoadData, and a list LoadData
' that copies reader columns into list slots for CreateListItem. A set item owns a lazily built
' list of its entries filtered by SET_ID. Marking a set deleted marks its entries deleted, changed
' entries make the set count as modified, and the entries are written into the set's XML. Each
' entry links a set to a user field definition through USERFIELD_ID and caches that definition
' item.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Data.SqlClient
Imports System.Xml

''' -----------------------------------------------------------------------------
''' Project: NorriLia
''' Class:   PSFCI_UserfieldSet
''' 
''' 		Defines a set of User Fields for use when configuring a ledger row
''' -----------------------------------------------------------------------------
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCI_UserfieldSet
Inherits MELRETIXDataItemBase

  ''' <summary>
  ''' The set's entries list, created on first request by __GetEntries and released when the data is
  ''' cleared. While it exists it is watched through MonitorChildPropertyChanged.
  ''' </summary>
  Private m_Entries As IPSFNetDataList


#Region " Definition of data fields "

  '-----------------------------------------------------------------------------
  ' Definition of data fields
  '-----------------------------------------------------------------------------
  <System.Runtime.InteropServices.ComVisible(False)>
  Public Enum FieldIndices
    ''' <summary>
    ''' Slot order here matches the list columns: ID, SET_NAME and DESCRIPTION go into slots 0 to 2.
    ''' </summary>
    ciId
    ciSetName
    ciDescription
    FieldCount
  End Enum

  Friend Const MyType As DataTypes = DataTypes.PSFDT_USERFIELD_SET
  ''' <summary>
  ''' Holds three entries, 0 to 2, because the VB array bound FieldCount - 1 is the highest index.
  ''' </summary>
  Friend Shared MyFieldDefinitions(FieldIndices.FieldCount - 1) As DataItemFieldDefinition

  ''' <summary>
  ''' Runs once per type. Every slot must be set, because LoadData and the helpers index the table
  ''' directly.
  ''' </summary>
  Shared Sub New()

    '---------------------------------------------------------------------------
    ' Set up definitions of data fields.
    ' Note: the first field MUST be an integer key from M_USERFIELD_SETS.
    '---------------------------------------------------------------------------

    MyFieldDefinitions(FieldIndices.ciId) =
                 New DataItemFieldDefinition("ID",
                                              ItemDataTypes.dtInteger,              '' Data type
                                              "", "", "",                           '' Lookup stuff
                                              0,                                    '' Load with row
                                              True,                                 '' Read only
                                              0,                                    '' Length
                                              True, True)                           '' Never hidden, not in templates


    ' SET_NAME is read only and is loaded by query FieldIndices.ciSetName, which is 1. DESCRIPTION
    ' is loaded by the same query.
    MyFieldDefinitions(FieldIndices.ciSetName) =
                New DataItemFieldDefinition("SET_NAME",
                                            ItemDataTypes.dtString,     '' Data type
                                            "", "", "",                 '' Lookup stuff
                                            FieldIndices.ciSetName,     '' Load with row
                                            True,                       '' Read only
                                            -12,                        '' Length
                                            True, True)                 '' Never hidden, not in templates

    ' DESCRIPTION is the only field of a set that the table leaves writable.
    MyFieldDefinitions(FieldIndices.ciDescription) =
                New DataItemFieldDefinition("DESCRIPTION",
                                            ItemDataTypes.dtString,     '' Data type
                                            "", "", "",                 '' Lookup stuff
                                            1,                          '' Load with row
                                            False,                      '' Read only
                                            40,                         '' Length
                                            True, False)                '' Never hidden, in templates

  End Sub

#End Region

#Region " Constructor "

  '-----------------------------------------------------------------------------
  ' Constructor
  '-----------------------------------------------------------------------------
  Public Sub New()

    MyBase.New()

  End Sub

#End Region

#Region " Load data "

  '------------------------------------------------------------------
  ' Load data (mostly by calling OnLoadData
  '------------------------------------------------------------------
  Protected Overrides Sub LoadData(index As Integer)

    ' New or unavailable sets have no row to read, so loading is skipped.
    If TheCurrentState = DataStates.PSFDS_NEW OrElse
       TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then
      Exit Sub
    End If

    ' A set without a key is treated as new rather than as an error.
    If Not KeyHasBeenSet Then
      TheCurrentState = DataStates.PSFDS_NEW
      Exit Sub
    End If

    Try
      ' Add the appropriate query if it was not specified.
      Dim queryNum As Integer = MyFieldDefinitions(index).Query
      ' A field whose query is 0 or less causes a load only before the state has been tested, and
      ' then uses query 1.
      If 0 >= queryNum Then
        If TheStateHasBeenTested Then
          Exit Try
        Else
          queryNum = 1
        End If
      End If

      ' Build and execute the query

      Using sql As New MelretixSqlHelper(TheDatabase)
        sql.AddStatement()
        sql.NoTableLocks = True
        sql.AddTable("[M_USERFIELD_SETS]")
        sql.SetLimit(1)
        ' TheKey is either [ID]=n or [SET_NAME] compared with a quoted name. The limit of 1 yields
        ' at most one row even if names repeat.
        sql.AddStatementPredicate(TheKey)

        ' Load the data
        OnLoadData(queryNum, sql)
      End Using

    Catch ex As Exception
      CUtils.TraceException(ex)
      ' Failures are traced and leave the set in the error state.
      TheCurrentState = DataStates.PSFDS_ERROR
    End Try

  End Sub

  '------------------------------------------------------------------
  ' Define the key from existing data
  '------------------------------------------------------------------
  Protected Overrides Sub SetKeyFromData()

    If FieldHasValue(FieldIndices.ciId) Then
      ' ID takes precedence, so a set with ID 12 gets the key [ID]=12.
      TheKey = "[ID]=" + FieldValueAsString(FieldIndices.ciId)

    ElseIf FieldHasValue(FieldIndices.ciSetName) Then
      ' Without an ID, the set is located by its name, quoted for SQL. With neither value, the key
      ' is emptied.
      TheKey = "[SET_NAME]=" + CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciSetName))

    Else
      TheKey = String.Empty
    End If

  End Sub

#End Region

#Region " Private properties and methods "

  '------------------------------------------------------------------
  ' Events
  '------------------------------------------------------------------
  Private Sub PSFCI_UserfieldSet_OnMarkDeleted(Sender As Object, e As EventArgs) Handles Me.MarkedAsDeleted
    ' Deletion cascades to the entries. __GetEntries builds the entries list first if it does not
    ' exist yet, and then every entry is marked deleted.
    Me.__GetEntries.MarkAllDeleted()
  End Sub

  Private Sub PSFCI_UserfieldSet_OnClearData(Sender As Object, e As EventArgs) Handles Me.DataCleared
    ' Monitoring is switched off before the list is released, so the freed list no longer reports
    ' changes to this set.
    MonitorChildPropertyChanged(m_Entries, False)
    FreeObject(m_Entries)
  End Sub

#End Region

#Region " State access "

  ''' <summary>
  ''' A set counts as modified when its own fields or its entries list changed. An entries list that
  ''' was never created counts as unmodified.
  ''' </summary>
  Protected Overrides ReadOnly Property IsModified As Boolean
    Get
      If MyBase.IsModified Then
        Return True
      ElseIf Not m_Entries Is Nothing AndAlso m_Entries.Modified Then
        Return True
      End If
      Return False
    End Get
  End Property

#End Region

#Region " Associated items "

  '------------------------------------------------------------------
  ' Connect to other data items
  '------------------------------------------------------------------
  Protected Overrides Function AssocList(typeOfData As DataTypes) As IPSFNetDataList

    Select Case typeOfData

      ' Entry requests are served from the same cached list that deletion and XML output use.
      ' GetChildXmlData writes that list's XML under the set's own element.
      Case DataTypes.PSFDT_USERFIELD_SET_ENTRY
        Return __GetEntries()

      Case Else
        Return MyBase.AssocList(typeOfData)

    End Select

  End Function

  '-------------------------------------------------------------------------------------
  ' Output XML for fields owned by this data item that are not stored as scalar values
  '-------------------------------------------------------------------------------------
  Protected Overrides Sub GetChildXmlData(xmlParent As XmlElement, forTemplate As Boolean)

    ' List of userfield definitions associated with this item
    CUtils.AddInXml(xmlParent, CType(AssocList(DataTypes.PSFDT_USERFIELD_SET_ENTRY), IPSFSerialiseXml).XmlData(forTemplate))

  End Sub

  ''' <summary>
  ''' Builds the entries list on the first call and returns the cached list afterwards. If building
  ''' fails, the exception is traced and Nothing is returned.
  ''' </summary>
  Private Function __GetEntries() As IPSFNetDataList

    If m_Entries Is Nothing Then

      Try
        m_Entries = NewDataList(GetType(PSFCL_UserfieldSetEntry))

        ' PreCache is turned on for the entries list before its key is set.
        m_Entries.PreCache = True
        If Not IsDataExisting Then
          ' A set not yet in the database can have no entries, so the condition 1=0 matches no
          ' rows.
          m_Entries.Key = "1=0"
        Else
          If Not FieldHasValue(FieldIndices.ciId) Then
            ' An existing set may not have its ID loaded yet, so it is loaded first to give the
            ' filter a value. For example, ID 12 gives [SET_ID]=12.
            LoadData(FieldIndices.ciId)
          End If
          m_Entries.Key = "[SET_ID]=" + FieldValueAsString(FieldIndices.ciId)
        End If

      Catch ex As Exception
        CUtils.TraceException(ex)
        ' On failure, the half-built list is released so that the next call starts again.
        FreeObject(m_Entries)

      Finally
        ' Finally runs on both paths, so the list is registered for change monitoring, or Nothing
        ' is passed after a failure.
        MonitorChildPropertyChanged(m_Entries, True)
      End Try

    End If

    Return m_Entries

  End Function

#End Region

#Region " Field definition access "

  '------------------------------------------------------------------
  ' Field definition access
  '------------------------------------------------------------------
  Public Shared ReadOnly Property FieldCount As Integer
    Get
      Return CInt(FieldIndices.FieldCount)
    End Get
  End Property

  Private Shared ReadOnly Property FieldDefinitions As DataItemFieldDefinition()
    Get
      Return MyFieldDefinitions
    End Get
  End Property

  Public Shared Function GetFieldName(fieldIndex As Integer) As String
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      ' An index out of range yields "??" instead of throwing.
      Return "??"
    Else
      Return MyFieldDefinitions(fieldIndex).Field
    End If
  End Function

  Public Shared Function GetFieldIndex(fieldName As String) As Integer

    For i As Integer = 0 To FieldCount - 1
      ' Case-insensitive ordinal match: GetFieldIndex("set_name") returns 1, and an unknown name
      ' returns -1.
      If String.Compare(MyFieldDefinitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
        Return i
      End If
    Next

    Return -1

  End Function

  Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      ' An index out of range counts as read only.
      Return True
    Else
      Return MyFieldDefinitions(fieldIndex).Readonly
    End If
  End Function

  Public Shared Function GetFieldType(fieldIndex As Integer) As ItemDataTypes
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      ' An index out of range reports the string type.
      Return ItemDataTypes.dtString
    Else
      Return MyFieldDefinitions(fieldIndex).Type
    End If
  End Function

  Public Shared ReadOnly Property ItemDataType As DataTypes
    Get
      Return MyType
    End Get
  End Property

#End Region

End Class

''' -----------------------------------------------------------------------------
''' Project: NorriLia
''' Class:   PSFCL_UserfieldSet
''' 
''' 	A collection of User Field Sets
''' -----------------------------------------------------------------------------
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_UserfieldSet
  Inherits MELRETIXDataListBase

  Private Shared ReadOnly Property TheItemType As Type
    Get
      Return GetType(PSFCI_UserfieldSet)
    End Get
  End Property

  ''' <summary>
  ''' Reads all matching sets in one query, at most MaxSize rows when MaxSize is positive, ordered
  ''' by ListOrderSql or else by SET_NAME. A failed query is traced, and the list is still marked as
  ''' loaded.
  ''' </summary>
  Protected Overrides Sub LoadData()

    ' Specific code to populate the list
    If Not ListHasBeenLoaded Then
      Try
        SetListSizeToZero()

        Using sql As New MelretixSqlHelper(TheDatabase)

          sql.AddStatement()
          sql.NoTableLocks = True

          If 0 < MaxSize Then
            sql.SetLimit(MaxSize)
          End If

          sql.AddTable("[M_USERFIELD_SETS]")

          ' Column order must match the slot numbers in the read loop and the item's FieldIndices.
          sql.AddField("[ID],[SET_NAME],[DESCRIPTION]")

          If KeyHasBeenSet Then
            ' Without a key, every set is listed.
            sql.AddStatementPredicate(TheKey)
          End If

          If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
            sql.AddOrder(ListOrderSql)
          Else
            sql.AddOrder("[SET_NAME]")
          End If

          Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
            Using dr As IDalDataReader = dal.GetReader(sql)
              ' Marked as loaded once the reader is open, and again after the Try, so even a
              ' failed read leaves the list marked as loaded.
              MarkListAsLoaded()

              ' Each row fills slots 0 to 2, which CreateListItem later copies into a
              ' PSFCI_UserfieldSet.
              While dr.HasRows AndAlso dr.Read()
                Dim listItem As DataListItem = AddNewItemToList()
                listItem(0) = dr.GetValue(0)
                listItem(1) = dr.GetValue(1)
                listItem(2) = dr.GetValue(2)
              End While

            End Using ' IDalDataReader
          End Using ' IPSFNetDal

        End Using

      Catch ex As Exception

        CUtils.TraceException(ex)

      End Try

      ' Indicate the list has been loaded
      MarkListAsLoaded()

    End If

  End Sub

  Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
    ' Seeds the new item's ID, SET_NAME and DESCRIPTION from list row index.
    Dim newItem As IPSFNetDataItem = New PSFCI_UserfieldSet()

    InitialiseItemKeyField(newItem, 0, index, 0)
    InitialiseItemKeyField(newItem, 1, index, 1)
    InitialiseItemKeyField(newItem, 2, index, 2)

    Return newItem
  End Function

  ''' <summary>
  ''' Counts the matching sets with COUNT(*) under the same key as LoadData, ignoring MaxSize. Any
  ''' failure is traced and reported as 0.
  ''' </summary>
  Protected Overrides Function PreCountRows() As Integer

    'Get the number of records in the table

    Try

      Using sql As New MelretixSqlHelper(TheDatabase)

        sql.AddStatement()
        sql.NoTableLocks = True
        sql.AddTable("[M_USERFIELD_SETS]")
        sql.AddField("COUNT(*)")
        If KeyHasBeenSet Then
          sql.AddStatementPredicate(TheKey)
        End If

        ' Returning inside the Using block still disposes the helper before the count leaves the
        ' method.
        Return QueryDataItemInteger(sql, 0)

      End Using

    Catch ex As Exception

      CUtils.TraceException(ex)

    End Try

    Return 0
  End Function

#Region " Set default values when inserting a list item "

  'SetItemDefaults Event
  Private Shared Sub PSFCL_UserfieldSet_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
    ' New sets get the name NEWSET in field 1, which is SET_NAME.
    e.DataItem.InitValue(1, "NEWSET")
  End Sub

#End Region

End Class


''' -----------------------------------------------------------------------------
''' Project: NorriLia
''' Class:   PSFCI_UserfieldSetEntry
''' 
''' 		Defines an entry used to create a set of User Fields
''' -----------------------------------------------------------------------------
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCI_UserfieldSetEntry
Inherits MELRETIXDataItemBase

  ''' <summary>
  ''' Cached definition item for USERFIELD_ID. It is dropped on a data clear and whenever
  ''' USERFIELD_ID changes, so it is not reused for a different field.
  ''' </summary>
  Private m_UserFieldDefinition As IPSFNetDataItem


#Region " Definition of data fields "

  '-----------------------------------------------------------------------------
  ' Definition of data fields
  '-----------------------------------------------------------------------------
  <System.Runtime.InteropServices.ComVisible(False)>
  Public Enum FieldIndices
    ''' <summary>
    ''' Slot order matches the list columns ID, SET_ID, USERFIELD_ID, MANDATORY and VISIBILITY, in
    ''' slots 0 to 4.
    ''' </summary>
    ciId
    ciSetId
    ciUserFieldId
    ciMandatory
    ciVisibility
    FieldCount
  End Enum

  ''' <summary>
  ''' The values are implicit: Visible is 0, Hidden is 1 and Locked is 2. The VISIBILITY range check
  ''' uses the first and the last of these.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)>
  Public Enum UserfieldVisibility
    Visible
    Hidden
    Locked
  End Enum
  Friend Const MyType As DataTypes = DataTypes.PSFDT_USERFIELD_SET_ENTRY
  Friend Shared MyFieldDefinitions(FieldIndices.FieldCount - 1) As DataItemFieldDefinition

  ''' <summary>
  ''' Fills all five table slots once per type. The table is indexed directly by LoadData and the
  ''' helpers.
  ''' </summary>
  Shared Sub New()

    '---------------------------------------------------------------------------
    ' Set up definitions of data fields.
    ' Note: the first field MUST be an integer key from D_USERFIELD_SETS.
    '---------------------------------------------------------------------------

    MyFieldDefinitions(FieldIndices.ciId) =
                 New DataItemFieldDefinition("ID",
                                              ItemDataTypes.dtInteger,              '' Data type
                                              "", "", "",                           '' Lookup stuff
                                              0,                                    '' Load with row
                                              True,                                 '' Read only
                                              0,                                    '' Length
                                              True, True)                           '' Never hidden, not in templates

    ' ID, SET_ID and USERFIELD_ID are all read only with query 0. MANDATORY and VISIBILITY are
    ' writable and use query 1.
    MyFieldDefinitions(FieldIndices.ciSetId) =
                New DataItemFieldDefinition("SET_ID",
                                            ItemDataTypes.dtInteger,     '' Data type
                                            "", "", "",                 '' Lookup stuff
                                            0,                          '' Load with row
                                            True,                       '' Read only
                                            0,                        '' Length
                                            True, True)                 '' Never hidden, not in templates


    MyFieldDefinitions(FieldIndices.ciUserFieldId) =
                New DataItemFieldDefinition("USERFIELD_ID",
                                            ItemDataTypes.dtInteger,     '' Data type
                                            "", "", "",                 '' Lookup stuff
                                            0,                          '' Load with row
                                            True,                       '' Read only
                                            0,                        '' Length
                                            True, False)                 '' Never hidden, in templates
    ' New list items start with MANDATORY set to False.
    MyFieldDefinitions(FieldIndices.ciMandatory) =
                New DataItemFieldDefinition("MANDATORY",
                                            ItemDataTypes.dtBoolean,     '' Data type
                                            "", "", "",                 '' Lookup stuff
                                            1,                          '' Load with row
                                            False,                       '' Read only
                                            0,                        '' Length
                                            False, False)                 '' May be hidden, in templates
    ' New list items start with VISIBILITY set to Visible.
    MyFieldDefinitions(FieldIndices.ciVisibility) =
                New DataItemFieldDefinition("VISIBILITY",
                                            ItemDataTypes.dtInteger,     '' Data type
                                            "", "", "",                 '' Lookup stuff
                                            1,                          '' Load with row
                                            False,                       '' Read only
                                            0,                        '' Length
                                            False, False)                 '' May be hidden, in templates

  End Sub

#End Region

#Region " Constructor "

  '-----------------------------------------------------------------------------
  ' Constructor
  '-----------------------------------------------------------------------------
  Public Sub New()

    MyBase.New()

  End Sub

#End Region

#Region " Load data "

  '------------------------------------------------------------------
  ' Load data (mostly by calling OnLoadData
  '------------------------------------------------------------------
  Protected Overrides Sub LoadData(index As Integer)

    ' Uses the same one-row load as the set item, but against D_USERFIELD_SETS.
    If TheCurrentState = DataStates.PSFDS_NEW OrElse
       TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then
      Exit Sub
    End If

    ' An entry without a key is treated as new.
    If Not KeyHasBeenSet Then
      TheCurrentState = DataStates.PSFDS_NEW
      Exit Sub
    End If

    Try
      ' Add the appropriate query if it was not specified.
      Dim queryNum As Integer = MyFieldDefinitions(index).Query
      ' A field whose query is 0 or less causes a load only before the state has been tested, and
      ' then uses query 1.
      If 0 >= queryNum Then
        If TheStateHasBeenTested Then
          Exit Try
        Else
          queryNum = 1
        End If
      End If

      ' Build and execute the query

      Using sql As New MelretixSqlHelper(TheDatabase)
        sql.AddStatement()
        sql.NoTableLocks = True
        sql.AddTable("[D_USERFIELD_SETS]")
        sql.SetLimit(1)
        ' SetKeyFromData builds only [ID]=n keys for entries.
        sql.AddStatementPredicate(TheKey)

        ' Load the data
        OnLoadData(queryNum, sql)
      End Using

    Catch ex As Exception
      CUtils.TraceException(ex)
      ' Failures are traced and leave the entry in the error state.
      TheCurrentState = DataStates.PSFDS_ERROR
    End Try

  End Sub

  '------------------------------------------------------------------
  ' Define the key from existing data
  '------------------------------------------------------------------
  Protected Overrides Sub SetKeyFromData()

    ' Entries are located only by ID. An entry without one gets an empty key.
    If FieldHasValue(FieldIndices.ciId) Then
      TheKey = "[ID]=" + FieldValueAsString(FieldIndices.ciId)

    Else
      TheKey = String.Empty
    End If

  End Sub

#End Region

#Region " Private properties and methods "

  '------------------------------------------------------------------
  ' Events
  '------------------------------------------------------------------
  Private Sub PSFCI_UserfieldSetEntry_OnClearData(Sender As Object, e As EventArgs) Handles Me.DataCleared
    ' Releases the cached definition together with the field values.
    FreeObject(m_UserFieldDefinition)
  End Sub

#End Region

#Region " Associated items "

  '------------------------------------------------------------------
  ' Connect to other data items
  '------------------------------------------------------------------

  Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem

    ' Only the user field definition association is resolved here, from USERFIELD_ID and the
    ' m_UserFieldDefinition cache. Other types go to the base class.
    Select Case typeOfData

      Case DataTypes.PSFDT_USERFIELDDEF
        Return GetUserfieldDefinitionDataItem(m_UserFieldDefinition, FieldIndices.ciUserFieldId)

      Case Else
        Return MyBase.AssocItem(typeOfData)

    End Select

  End Function

  Private Sub _OnValueSet(sender As Object,
                           e As ValueSetEventArgs) _
                          Handles Me.ValueSet

    Select Case CType(e.FieldIndex, FieldIndices)
      Case FieldIndices.ciUserFieldId
        ' A new USERFIELD_ID invalidates the cached definition item.
        FreeObject(m_UserFieldDefinition)
      Case FieldIndices.ciVisibility
        ' VISIBILITY is converted to an integer and passed through CUtils.AdjustValueRange with
        ' the bounds Visible (0) and Locked (2). The result is written straight back into
        ' ValueArray.
        ValueArray(e.FieldIndex) = CUtils.AdjustValueRange(CUtils.VarAsInt(ValueArray(e.FieldIndex)), UserfieldVisibility.Visible, UserfieldVisibility.Locked)
    End Select

  End Sub


#End Region
#Region " Field definition access "

  '------------------------------------------------------------------
  ' Field definition access
  '------------------------------------------------------------------
  Public Shared ReadOnly Property FieldCount As Integer
    Get
      ' Five fields, ciId through ciVisibility.
      Return CInt(FieldIndices.FieldCount)
    End Get
  End Property

  Private Shared ReadOnly Property FieldDefinitions As DataItemFieldDefinition()
    Get
      Return MyFieldDefinitions
    End Get
  End Property

  Public Shared Function GetFieldName(fieldIndex As Integer) As String
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      ' An index out of range yields "??" instead of throwing.
      Return "??"
    Else
      Return MyFieldDefinitions(fieldIndex).Field
    End If
  End Function

  Public Shared Function GetFieldIndex(fieldName As String) As Integer

    For i As Integer = 0 To FieldCount - 1
      ' Case-insensitive ordinal match: GetFieldIndex("visibility") returns 4, and an unknown name
      ' returns -1.
      If String.Compare(MyFieldDefinitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
        Return i
      End If
    Next

    Return -1

  End Function

  Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      ' An index out of range counts as read only.
      Return True
    Else
      Return MyFieldDefinitions(fieldIndex).Readonly
    End If
  End Function

  Public Shared Function GetFieldType(fieldIndex As Integer) As ItemDataTypes
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      ' An index out of range reports the string type.
      Return ItemDataTypes.dtString
    Else
      Return MyFieldDefinitions(fieldIndex).Type
    End If
  End Function

  Public Shared ReadOnly Property ItemDataType As DataTypes
    Get
      Return MyType
    End Get
  End Property

#End Region

End Class

''' -----------------------------------------------------------------------------
''' Project: NorriLia
''' Class:   PSFCL_UserfieldSetEntry
''' 
''' 	A collection of User Field Set Entries
''' -----------------------------------------------------------------------------
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_UserfieldSetEntry
  Inherits MELRETIXDataListBase

  Private Shared ReadOnly Property TheItemType As Type
    Get
      Return GetType(PSFCI_UserfieldSetEntry)
    End Get
  End Property

  ''' <summary>
  ''' Reads every matching entry, with all five columns whether or not PreCache is set, ordered by
  ''' ListOrderSql or else by ID. A set's entries list reaches this with the key [SET_ID]=n from
  ''' __GetEntries.
  ''' </summary>
  Protected Overrides Sub LoadData()

    ' Specific code to populate the list
    If Not ListHasBeenLoaded Then
      Try
        SetListSizeToZero()

        Using sql As New MelretixSqlHelper(TheDatabase)

          sql.AddStatement()
          sql.NoTableLocks = True

          If 0 < MaxSize Then
            sql.SetLimit(MaxSize)
          End If

          sql.AddTable("[D_USERFIELD_SETS]")

          ' Column order must match slots 0 to 4 and the entry's FieldIndices.
          sql.AddField("[ID],[SET_ID],[USERFIELD_ID],[MANDATORY],[VISIBILITY]")

          If KeyHasBeenSet Then
            sql.AddStatementPredicate(TheKey)
          End If

          If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
            sql.AddOrder(ListOrderSql)
          Else
            sql.AddOrder("[ID]")
          End If

          Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
            Using dr As IDalDataReader = dal.GetReader(sql)
              ' Marked as loaded once the reader is open, and again after the Try, so even a
              ' failed read leaves the list marked as loaded.
              MarkListAsLoaded()

              ' Each row copies all five columns into the list slots.
              While dr.HasRows AndAlso dr.Read()
                Dim listItem As DataListItem = AddNewItemToList()
                listItem(0) = dr.GetValue(0)
                listItem(1) = dr.GetValue(1)
                listItem(2) = dr.GetValue(2)
                listItem(3) = dr.GetValue(3)
                listItem(4) = dr.GetValue(4)

              End While

            End Using ' IDalDataReader
          End Using ' IPSFNetDal

        End Using

      Catch ex As Exception

        CUtils.TraceException(ex)

      End Try

      ' Indicate the list has been loaded
      MarkListAsLoaded()

    End If

  End Sub

  Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
    ' Seeds all five fields of the new entry from list row index.
    Dim newItem As IPSFNetDataItem = New PSFCI_UserfieldSetEntry()

    InitialiseItemKeyField(newItem, 0, index, 0)
    InitialiseItemKeyField(newItem, 1, index, 1)
    InitialiseItemKeyField(newItem, 2, index, 2)
    InitialiseItemKeyField(newItem, 3, index, 3)
    InitialiseItemKeyField(newItem, 4, index, 4)

    Return newItem
  End Function

#Region " Set default values when inserting a list item "

  'SetItemDefaults Event
  Private Shared Sub PSFCL_UserfieldSetEntry_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
    ' New entries start not mandatory (field 3) and Visible (field 4).
    With e.DataItem
      .InitValue(3, False)
      .InitValue(4, PSFCI_UserfieldSetEntry.UserfieldVisibility.Visible)
    End With
  End Sub

#End Region

End Class
