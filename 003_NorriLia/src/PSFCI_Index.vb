' Represents one row of the M_KEYS table as a data item and loads its fields on demand. It also
' exposes a related ledger item and a list of index values. LoadData builds a one-row query
' filtered by TheKey, which SetKeyFromData builds from the ID field or, failing that, the KEYNAME
' field. The ledger and the value list are cached in private fields and fetched on first request
' through AssocItem and AssocList. They are dropped when the data is cleared or the LEDGER field
' is set, and IsModified takes them into account. Shared members return field metadata by position
' in MyFieldDefinitions, whose order must match FieldIndices.
Imports System.Xml
Imports MELRETIXNetDal
Imports System.Numerics


<System.Runtime.InteropServices.ComVisible(False)> Public Class PSFCI_Index
  Inherits MELRETIXDataItemBase


  ''' <summary>
  ''' Cached related ledger item; it stays Nothing until AssocItem asks for it and is freed again
  ''' when LEDGER is set or the data is cleared.
  ''' </summary>
  Private _ledger As IPSFNetDataItem
  ''' <summary>
  ''' Cached list of index values, created by __GetValues and keyed on this item's KEYNAME.
  ''' </summary>
  Private _indexValues As IPSFNetDataList


  Friend Const MyType As DataTypes = DataTypes.PSFDT_INDEX


  ''' <summary>
  ''' One definition per FieldIndices member, in the same order, so an enum value can be used
  ''' directly as an index into this array.
  ''' </summary>
  Friend Shared MyFieldDefinitions As DataItemFieldDefinition() = {
    New DataItemFieldDefinition("ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 0, True, 0, False, True),
    New DataItemFieldDefinition("KEYNAME", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 0, True, -12, True, False),
    New DataItemFieldDefinition("TITLE", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, 40, True, False),
    New DataItemFieldDefinition("KEYLEDGER", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, -1, False, False),
    New DataItemFieldDefinition("LEDGER", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, -12, False, False),
    New DataItemFieldDefinition("KEYFIELD", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, 18, False, False),
    New DataItemFieldDefinition("KEYVALUE", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, 1, False, False),
    New DataItemFieldDefinition("KEYENTRIES", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, 1, False, False),
    New DataItemFieldDefinition("KEYSTATE", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, 1, False, False)
  }


  Public Sub New()
    MyBase.New()
  End Sub


  ''' <summary>
  ''' FieldCount is the last member, so its value, 9, is the number of fields and valid indices run
  ''' from 0 to 8.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> Public Enum FieldIndices
    ciId
    ciKeyName
    ciTitle
    ciKeyLedger
    ciLedger
    ciKeyField
    ciKeyValue
    ciKeyEntries
    ciKeyState
    FieldCount
  End Enum


  ''' <summary>
  ''' Reads the requested field from the single M_KEYS row selected by TheKey; new, unavailable or
  ''' keyless items are never read.
  ''' </summary>
  Protected Overrides Sub LoadData(index As Integer)


    '// Do we need to load the data ?
    If (TheCurrentState = DataStates.PSFDS_NEW) OrElse (TheCurrentState = DataStates.PSFDS_UNAVAILABLE) Then
      '// No
      Exit Sub
    End If


    '// If we don't have the key set then there is no point in trying to load the data
    If Not KeyHasBeenSet Then
      ' Without a key there is no row to read, so the item is treated as new and later calls stop
      ' at the first check.
      TheCurrentState = DataStates.PSFDS_NEW
      Exit Sub
    End If


    Try


      Dim queryId As Integer

      ' A query of 0 or below falls back to query 1 only while TheStateHasBeenTested is false; for
      ' example, LoadData(ciKeyName) reads with query 1 the first time and then returns without a
      ' read.
      queryId = MyFieldDefinitions(index).Query

      If queryId <= 0 Then
        '// This is not retrievable from the file
        If TheStateHasBeenTested Then
          '// We have already tried this once
          Exit Sub
        End If
        '// First time - default to using query 1
        queryId = 1
      End If


      ' OnLoadData runs inside the Using, so the helper is disposed only after the read;
      ' SetLimit(1) together with the TheKey predicate restricts the read to the keyed row.
      Using hlp = New MelretixSqlHelper(TheDatabase)
        hlp.AddStatement()
        hlp.NoTableLocks = True
        hlp.AddTable("[M_KEYS]")
        hlp.SetLimit(1)
        hlp.AddStatementPredicate(TheKey)
        OnLoadData(queryId, hlp)
      End Using


    Catch ex As Exception
      ' Failures are traced and put the item in the error state instead of reaching the caller.
      CUtils.TraceException(ex)
      TheCurrentState = DataStates.PSFDS_ERROR
    End Try


  End Sub


  ''' <summary>
  ''' Builds the predicate LoadData uses. ID takes priority over KEYNAME, so an ID of 42 gives
  ''' [ID]=42. KEYNAME is text and goes through QuoteForSQL. With neither field set the key is
  ''' empty.
  ''' </summary>
  Protected Overrides Sub SetKeyFromData()


    If FieldHasValue(FieldIndices.ciId) Then
      TheKey = "[ID]=" & FieldValueAsString(FieldIndices.ciId)
    ElseIf FieldHasValue(FieldIndices.ciKeyName) Then
      TheKey = "[KEYNAME]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciKeyName))
    Else
      TheKey = String.Empty
    End If


  End Sub


  Private Sub PSFCI_Index_OnClearData(sender As Object, e As System.EventArgs) Handles Me.DataCleared


    ' Monitoring is stopped before the cached children are freed, so no changes are observed from
    ' objects that are being dropped.
    MonitorChildPropertyChanged(_ledger, False)

    MonitorChildPropertyChanged(_indexValues, False)


    FreeObject(_ledger)

    FreeObject(_indexValues)

  End Sub


  ''' <summary>
  ''' Reports a change if this item, an already loaded ledger or an already loaded value list has
  ''' one; children that were never fetched count as unchanged.
  ''' </summary>
  Protected Overrides ReadOnly Property IsModified As Boolean
    Get
      If MyBase.IsModified Then
        '// This bit has changed
        Return True
      ElseIf Not (_ledger Is Nothing) AndAlso _ledger.Modified Then
        Return True
      ElseIf Not (_indexValues Is Nothing) AndAlso _indexValues.Modified Then
        Return True
      Else
        '// No changes
        Return False
      End If
    End Get
  End Property


  Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem


    Select Case typeOfData


      ' The cached field is passed along with the LEDGER field index, so the ledger is resolved
      ' from that field's value; every other slot gets Integer.MinValue.
      Case DataTypes.PSFDT_LEDGER
        '// First figure out which field on the index record has to be used for this relationship
        Return GetLedgerDataItem(_ledger, FieldIndices.ciLedger, Integer.MinValue, Integer.MinValue, True)


      Case Else
        Return MyBase.AssocItem(typeOfData)

    End Select

  End Function


  Protected Overrides Function AssocList(typeOfData As DataTypes) As IPSFNetDataList

    Select Case typeOfData

      ' The values list is built once and afterwards returned from the cache.
      Case DataTypes.PSFDT_INDEXVALUE
        Return __GetValues()

      Case Else
        Return MyBase.AssocList(typeOfData)

    End Select

  End Function


  ''' <summary>
  ''' Setting LEDGER stops monitoring and frees the cached ledger, so the next AssocItem call
  ''' resolves it from the new value.
  ''' </summary>
  Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles Me.ValueSet
    Dim fieldIndexChanged As FieldIndices = CType(e.FieldIndex, FieldIndices)
    Select Case fieldIndexChanged
      Case FieldIndices.ciLedger

        MonitorChildPropertyChanged(_ledger, False)

        FreeObject(_ledger)
    End Select
  End Sub


  ''' <summary>
  ''' Because this goes through AssocList, serialising creates and keys the values list if it has
  ''' not been loaded yet.
  ''' </summary>
  Protected Overrides Sub GetChildXmlData(xmlParent As XmlElement, forTemplate As Boolean)

    '// Only need to load the list of index values (child items)

    CUtils.AddInXml(xmlParent, CType(AssocList(DataTypes.PSFDT_INDEXVALUE), IPSFSerialiseXml).XmlData(forTemplate))

  End Sub


  ''' <summary>
  ''' Creates the values list on the first call and filters it on this index's KEYNAME.
  ''' </summary>
  Private Function __GetValues() As IPSFNetDataList
    '// This is for the list of values associated with this index

    '// Do we have the right set of values already ?
    If Not (_indexValues Is Nothing) Then
      '// Yes - nothing to be done
      Return _indexValues
    End If


    Try


      _indexValues = NewDataList(GetType(PSFCL_IndexValues))
      _indexValues.PreCache = True


      ' An item with no stored row gets the predicate 1=0, which matches no rows, so its list is
      ' empty and KEYNAME is not needed.
      If Not IsDataExisting Then
        '// Don't want any
        _indexValues.Key = "1=0"
      Else
        ' KEYNAME may not have been read yet if the item was loaded by ID, so it is loaded before
        ' it goes into the predicate.
        If Not FieldHasValue(FieldIndices.ciKeyName) Then
          LoadData(FieldIndices.ciKeyName)
        End If
        _indexValues.Key = "[KEYNAME]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciKeyName))
      End If


    Catch ex As Exception
      CUtils.TraceException(ex)
      '// To be sure
      _indexValues = Nothing
    Finally
      ' Runs on success and on failure; after an exception the field is Nothing.
      MonitorChildPropertyChanged(_indexValues, True)
    End Try


    Return _indexValues


  End Function


#Region "Static methods"


  ''' <summary>
  ''' Returns 9, the number of FieldIndices members before FieldCount.
  ''' </summary>
  Public Shared ReadOnly Property FieldCount As Integer
    Get
      Return FieldIndices.FieldCount
    End Get
  End Property


  Private Shared ReadOnly Property FieldDefinitions As DataItemFieldDefinition()
    Get
      Return MyFieldDefinitions
    End Get
  End Property


  ''' <summary>
  ''' Out-of-range indices return ?? instead of raising an error; for example, GetFieldName(9) gives
  ''' ??.
  ''' </summary>
  Public Shared Function GetFieldName(fieldIndex As Integer) As String
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      Return "??"
    Else
      Return MyFieldDefinitions(fieldIndex).Field
    End If
  End Function


  ''' <summary>
  ''' Case-insensitive linear search, so keyname returns 1; an unknown name returns -1.
  ''' </summary>
  Public Shared Function GetFieldIndex(fieldName As String) As Integer
    For I As Integer = 0 To FieldCount - 1
      If String.Compare(MyFieldDefinitions(I).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
        Return I
      End If
    Next
    '// If we get here, then the field does not exist
    Return -1
  End Function


  ''' <summary>
  ''' Indices outside 0 to 8 are reported as read-only.
  ''' </summary>
  Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      Return True
    End If
    Return MyFieldDefinitions(fieldIndex).Readonly
  End Function


  ''' <summary>
  ''' Indices outside the table default to dtString.
  ''' </summary>
  Public Shared Function GetFieldType(fieldIndex As Integer) As MELRETIXDataItemBase.ItemDataTypes
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      Return MELRETIXDataItemBase.ItemDataTypes.dtString
    End If
    Return MyFieldDefinitions(fieldIndex).Type
  End Function


  Public Shared ReadOnly Property ItemDataType As DataTypes
    Get
      Return MyType
    End Get
  End Property


#End Region  '// Static methods


End Class
