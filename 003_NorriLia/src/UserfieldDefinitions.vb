' Models one user field definition, stored as a row of M_USERFIELDS, and a list type that reads
' many such rows. A shared constructor fills one static field-definition table, indexed by
' FieldIndices, which LoadData, the static helpers and the base class all read. A single item is
' found by a SQL condition built in SetKeyFromData and is loaded one row at a time through
' OnLoadData. The ValueSet handler keeps TYPE, KEYLIST and LEDGER_ID consistent with each other.
' The list reads ID, TITLE and DATA_TYPE, adds KEYLIST and DESCRIPTION only when PreCache is on,
' and CreateListItem turns a list row into an item.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Data.SqlClient

''' -----------------------------------------------------------------------------
''' Project: NorriLia
''' Class:   PSFCI_UserFieldDefinition
''' 
''' 		Defines a User Field that can be added to rows in ledgers and purchase
''' 	ledger transactions
''' -----------------------------------------------------------------------------
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCI_UserFieldDefinition
Inherits MELRETIXDataItemBase

  ''' <summary>
  ''' Cached keylist item for the KEYLIST field, filled on demand by AssocItem. It is released
  ''' whenever the data is cleared or KEYLIST changes, so a keylist built from an old value is not
  ''' handed out again.
  ''' </summary>
  Private m_Keylist As IPSFNetDataItem


#Region " Definition of data fields "

  '-----------------------------------------------------------------------------
  ' Definition of data fields
  '-----------------------------------------------------------------------------
  <System.Runtime.InteropServices.ComVisible(False)>
  Public Enum FieldIndices
    ''' <summary>
    ''' The enum order is also the slot order used by ValueArray, by the static table and by the
    ''' list columns. The list writes ID, TITLE and DATA_TYPE into slots 0 to 2, and KEYLIST and
    ''' DESCRIPTION into slots 3 and 4.
    ''' </summary>
    ciId
    ciTitle
    ciType
    ciKeyList
    ciDescription
    ciLedgerId
    ''' <summary>
    ''' FieldCount is a sentinel, not a field: its value of 6 sizes the static table and bounds
    ''' every index check below.
    ''' </summary>
    FieldCount
  End Enum

  Friend Const MyType As DataTypes = DataTypes.PSFDT_USERFIELDDEF
  ''' <summary>
  ''' Declared with FieldCount - 1 because a VB array bound is the highest index, which gives six
  ''' entries, 0 to 5.
  ''' </summary>
  Friend Shared MyFieldDefinitions(FieldIndices.FieldCount - 1) As DataItemFieldDefinition

  ''' <summary>
  ''' Runs once, before the type is first used. Every slot must be filled here, because LoadData and
  ''' the helpers index MyFieldDefinitions directly.
  ''' </summary>
  Shared Sub New()

    '---------------------------------------------------------------------------
    ' Set up definitions of data fields.
    ' Note: the first field MUST be an integer key from M_USERFIELDS.
    '---------------------------------------------------------------------------

    MyFieldDefinitions(FieldIndices.ciId) =
                 New DataItemFieldDefinition("ID",
                                              ItemDataTypes.dtInteger,              '' Data type
                                              "", "", "",                           '' Lookup stuff
                                              FieldIndices.ciId,                    '' Load with row
                                              True,                                 '' Read only
                                              0,                                    '' Length
                                              True, True)                           '' Never hidden, not in templates


    MyFieldDefinitions(FieldIndices.ciTitle) =
                New DataItemFieldDefinition("TITLE",
                                            ItemDataTypes.dtString,     '' Data type
                                            "", "", "",                 '' Lookup stuff
                                            1,                          '' Load with row
                                            False,                      '' Read only
                                            40,                         '' Length
                                            True, False)                '' Never hidden, in templates

    ' TYPE is marked read only, yet the ValueSet handler rewrites it through ValueArray. All three
    ' lookup strings name DATA_TYPE, the column the list query reads into this slot.
    MyFieldDefinitions(FieldIndices.ciType) =
                  New DataItemFieldDefinition("TYPE",
                                ItemDataTypes.dtInteger,                 '' Data type
                                "DATA_TYPE", "DATA_TYPE", "DATA_TYPE",  '' Lookup stuff
                                1,                                       '' Load with row
                                True,                                    '' Read only
                                0,                                       '' Not a string
                                False, False)

    ' A non-blank KEYLIST forces TYPE to the key type in _OnValueSet.
    MyFieldDefinitions(FieldIndices.ciKeyList) =
                New DataItemFieldDefinition("KEYLIST",
                                            ItemDataTypes.dtString,     '' Data type
                                            "", "", "",                 '' Lookup stuff
                                            1,                          '' Load with row
                                            False,                      '' Read only
                                            12,                         '' Length
                                            False, False)

    MyFieldDefinitions(FieldIndices.ciDescription) =
                New DataItemFieldDefinition("DESCRIPTION",
                                            ItemDataTypes.dtString,     '' Data type
                                            "", "", "",                 '' Lookup stuff
                                            1,                          '' Load with row
                                            False,                      '' Read only
                                            64,                         '' Length
                                            False, False)

    ' LEDGER_ID is not in the list query, so list items do not receive it from the list row.
    MyFieldDefinitions(FieldIndices.ciLedgerId) =
                New DataItemFieldDefinition("LEDGER_ID",
                                            ItemDataTypes.dtInteger,     '' Data type
                                            "", "", "",                 '' Lookup stuff
                                            1,                          '' Load with row
                                            False,                      '' Read only
                                            0,                          '' Length
                                            False, False)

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

    ' New or unavailable items have no row to read, so the load is skipped and the state is left
    ' as it is.
    If TheCurrentState = DataStates.PSFDS_NEW OrElse
       TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then
      Exit Sub
    End If

    ' With no key there is nothing to select by, so the item is treated as new rather than as an
    ' error.
    If Not KeyHasBeenSet Then
      TheCurrentState = DataStates.PSFDS_NEW
      Exit Sub
    End If

    Try
      ' Add the appropriate query if it was not specified.
      Dim queryNum As Integer = MyFieldDefinitions(index).Query
      ' A field with no query of its own (0 or less) triggers a load only once. For example,
      ' reading ID on an untested item runs query 1, but on an item whose state has been tested it
      ' does nothing.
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
        sql.AddTable("[M_USERFIELDS]")
        sql.SetLimit(1)
        ' TheKey is the WHERE condition from SetKeyFromData, such as [ID]=42. SetLimit(1) keeps a
        ' repeated TITLE from returning more than one row.
        sql.AddStatementPredicate(TheKey)

        ' Load the data
        OnLoadData(queryNum, sql)
      End Using

    Catch ex As Exception
      CUtils.TraceException(ex)
      ' Any failure while building or running the query is traced and leaves the item in the error
      ' state instead of propagating.
      TheCurrentState = DataStates.PSFDS_ERROR
    End Try

  End Sub

  '------------------------------------------------------------------
  ' Define the key from existing data
  '------------------------------------------------------------------
  Protected Overrides Sub SetKeyFromData()

    If FieldHasValue(FieldIndices.ciId) Then
      ' ID takes precedence over TITLE. With ID 42 the key is [ID]=42, left unquoted because ID is
      ' an integer.
      TheKey = "[ID]=" + FieldValueAsString(FieldIndices.ciId)

    ElseIf FieldHasValue(FieldIndices.ciTitle) Then
      ' A TITLE is quoted for SQL before it is joined into the key. Only this branch calls
      ' ForceStateRetest.
      TheKey = "[TITLE]=" + CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciTitle))
      ForceStateRetest()

    Else
      TheKey = String.Empty
    End If

  End Sub

#End Region

#Region " Private properties and methods "

  '------------------------------------------------------------------
  ' Events
  '------------------------------------------------------------------
  Private Sub PSFCI_UserFieldDefinition_OnClearData(Sender As Object, e As EventArgs) Handles Me.DataCleared
    ' Releases the cached keylist together with the field values, so a later AssocItem call
    ' resolves it again.
    FreeObject(m_Keylist)
  End Sub

#End Region

#Region " Associated items "

  '------------------------------------------------------------------
  ' Connect to other data items
  '------------------------------------------------------------------

  Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem

    ' Only the keylist association is handled here, using the KEYLIST field and the m_Keylist
    ' cache. Every other data type falls through to the base class.
    Select Case typeOfData

      Case DataTypes.PSFDT_KEYLIST
        Return GetKeylistDataItem(m_Keylist, FieldIndices.ciKeyList, False)

      Case Else
        Return MyBase.AssocItem(typeOfData)

    End Select

  End Function

  '------------------------------------------------------------------
  ' Monitor value changes
  '------------------------------------------------------------------
  Private Sub _OnValueSet(sender As Object,
                           e As ValueSetEventArgs) _
                          Handles Me.ValueSet

    ' Writes here go straight into ValueArray to keep three fields in step. A key list implies the
    ' key type, a non-key type clears the key list, and a ledger id survives only with type 7 or
    ' 8.
    Select Case CType(e.FieldIndex, FieldIndices)

      Case FieldIndices.ciKeyList
        ' Free the keylist object
        FreeObject(m_Keylist)

        ' Set the user field type
        If FieldHasValue(FieldIndices.ciKeyList) _
 AndAlso (Not String.IsNullOrWhiteSpace(FieldValueAsString(FieldIndices.ciKeyList))) Then
          ' Whitespace-only KEYLIST counts as blank, so it does not make the field a key field.
          ValueArray(FieldIndices.ciType) = UFTypes.PSFUFT_KEY
        ElseIf UFTypes.PSFUFT_KEY = FieldValueAsInteger(FieldIndices.ciType) Then
          ' Clearing KEYLIST on a key field reverts it to the text type. Any other type is left
          ' unchanged.
          ValueArray(FieldIndices.ciType) = UFTypes.PSFUFT_TEXT
        End If

      Case FieldIndices.ciType
        Dim v As Integer = FieldValueAsInteger(FieldIndices.ciType)
        ' A TYPE value not defined in UFTypes is replaced by 1 and written back, and the checks
        ' below then run against 1.
        If Not [Enum].IsDefined(GetType(UFTypes), v) Then
          v = 1
          ValueArray(e.FieldIndex) = v
        End If
        If UFTypes.PSFUFT_KEY <> v Then
          ValueArray(FieldIndices.ciKeyList) = String.Empty
        End If
        ' Any type other than 7 or 8 resets the ledger id to Integer.MinValue.
        If v <> 7 AndAlso v <> 8 Then
          ValueArray(FieldIndices.ciLedgerId) = Integer.MinValue
        End If

      Case FieldIndices.ciLedgerId
        Dim v As Integer = FieldValueAsInteger(FieldIndices.ciType)
        ' Checks the current TYPE again when LEDGER_ID itself is set. Setting LEDGER_ID to 5 while
        ' TYPE is 2 stores Integer.MinValue instead, while with TYPE 7 the 5 is kept.
        If v <> 7 AndAlso v <> 8 Then
          ValueArray(FieldIndices.ciLedgerId) = Integer.MinValue
        End If

    End Select

  End Sub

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
      ' Case-insensitive ordinal match on the column name: GetFieldIndex("title") returns 1, and
      ' an unknown name returns -1.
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
''' Class:   PSFCL_UserFieldDefinitions
''' 
''' 	A collection of User Field Definitions
''' -----------------------------------------------------------------------------
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_UserFieldDefinitions
  Inherits MELRETIXDataListBase

  Private Shared ReadOnly Property TheItemType As Type
    Get
      Return GetType(PSFCI_UserFieldDefinition)
    End Get
  End Property

  ''' <summary>
  ''' Reads the whole list in one query unless it is already loaded. A query failure is traced, and
  ''' the list is still marked as loaded afterwards.
  ''' </summary>
  Protected Overrides Sub LoadData()

    ' Specific code to populate the list
    If Not ListHasBeenLoaded Then
      Try
        SetListSizeToZero()

        Using sql As New MelretixSqlHelper(TheDatabase)

          sql.AddStatement()
          sql.NoTableLocks = True

          ' A MaxSize of 0 or less means no row limit.
          If 0 < MaxSize Then
            sql.SetLimit(MaxSize)
          End If

          sql.AddTable("[M_USERFIELDS]")

          ' The order of these columns must match the slot numbers in the read loop below. KEYLIST
          ' and DESCRIPTION are appended after them only when PreCache is set.
          sql.AddField("[ID],[TITLE],[DATA_TYPE]")

          ' Without a key, every M_USERFIELDS row is read.
          If KeyHasBeenSet Then
            sql.AddStatementPredicate(TheKey)
          End If

          If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
            sql.AddOrder(ListOrderSql)
          Else
            sql.AddOrder("[TITLE]")
          End If

          If PreCache Then
            sql.AddField("[KEYLIST],[DESCRIPTION]")
          End If

          Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
            Using dr As IDalDataReader = dal.GetReader(sql)
              ' Marked as loaded once the reader is open, and marked again after the Try, so even
              ' a failed read leaves the list marked as loaded.
              MarkListAsLoaded()

              ' Each row fills slots 0 to 2 from ID, TITLE and DATA_TYPE.
              While dr.HasRows AndAlso dr.Read()
                Dim listItem As DataListItem = AddNewItemToList()
                listItem(0) = dr.GetValue(0)
                listItem(1) = dr.GetValue(1)
                listItem(2) = dr.GetValue(2)

                If PreCache Then
                  With LastItemInList()
                    ' With PreCache, reader columns 3 and 4 (KEYLIST and DESCRIPTION) are set
                    ' through InitValue on the newest item, matching ciKeyList and ciDescription.
                    .InitValue(3, dr.GetValue(3))
                    .InitValue(4, dr.GetValue(4))
                  End With
                End If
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
    ' Builds an item for list row index and seeds its ID, TITLE and TYPE from list slots 0 to 2.
    Dim di As IPSFNetDataItem = New PSFCI_UserFieldDefinition()

    InitialiseItemKeyField(di, 0, index, 0)
    InitialiseItemKeyField(di, 1, index, 1)
    InitialiseItemKeyField(di, 2, index, 2)

    Return di

  End Function

#Region " Set default values when inserting a list item "

  'SetItemDefaults Event
  Private Shared Sub PSFCL_UserFieldDefinitions_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
    ' New list items start with the text type in field 2, which is ciType.
    e.DataItem.InitValue(2, UFTypes.PSFUFT_TEXT)
  End Sub

#End Region

End Class
