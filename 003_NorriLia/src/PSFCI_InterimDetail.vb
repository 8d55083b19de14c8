' Represents one row of D_INTERIMDET as a data item keyed only by its ID. Related nominal, account
' and comment items are fetched on demand through AssocItem and cached in private fields. LoadData
' reads the single keyed row using the query named in the requested field's definition. Setting
' ACCOUNT_ID, NOMINAL_ID or COMMID drops the matching cached items so they are resolved again, and
' clearing the data drops all three. Marking the item deleted also marks a loaded comment deleted.
' Only the comment counts toward IsModified and is written as child XML, and copying resets COMMID
' to 0.
Imports System.Xml
Imports MELRETIXNetDal
Imports System.Numerics


<System.Runtime.InteropServices.ComVisible(False)> Public Class PSFCI_InterimDetail
  Inherits MELRETIXDataItemBase


  ''' <summary>
  ''' Cached related items; each stays Nothing until AssocItem first asks for it.
  ''' </summary>
  Private m_Account As IPSFNetDataItem
  Private m_Nominal As IPSFNetDataItem
  Private m_Comment As IPSFNetDataItem


  Friend Const MyType As DataTypes = DataTypes.PSFDT_INTERIMDET


  ''' <summary>
  ''' The order must match FieldIndices, because the enum values are used to index this array.
  ''' </summary>
  Friend Shared MyFieldDefinitions As DataItemFieldDefinition() = {
    New DataItemFieldDefinition("ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True),
    New DataItemFieldDefinition("DOC_ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True),
    New DataItemFieldDefinition("DETAILDATE", MELRETIXDataItemBase.ItemDataTypes.dtDate, "", "", "", 1, False, 0, False, False),
    New DataItemFieldDefinition("ACCOUNT_ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 1, False, 0, False, False),
    New DataItemFieldDefinition("INFO1", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, 40, False, False),
    New DataItemFieldDefinition("INFO2", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, 40, False, False),
    New DataItemFieldDefinition("INFO3", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, 40, False, False),
    New DataItemFieldDefinition("INFO4", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, 40, False, False),
    New DataItemFieldDefinition("QUANTITY", MELRETIXDataItemBase.ItemDataTypes.dtDecimal, "", "", "", 1, False, 0, False, False),
    New DataItemFieldDefinition("ITEMVALUE", MELRETIXDataItemBase.ItemDataTypes.dtDecimal, "", "", "", 1, False, 0, False, False),
    New DataItemFieldDefinition("VATRATE", MELRETIXDataItemBase.ItemDataTypes.dtDecimal, "", "", "", 1, False, 0, False, False),
    New DataItemFieldDefinition("LINETYPE", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 1, False, 0, False, False),
    New DataItemFieldDefinition("COMMID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 2, True, 0, True, True),
    New DataItemFieldDefinition("NOMINAL_ID", MELRETIXDataItemBase.ItemDataTypes.dtInteger, "", "", "", 1, False, 0, False, False),
    New DataItemFieldDefinition("TAXTYPE", MELRETIXDataItemBase.ItemDataTypes.dtString, "", "", "", 1, False, -12, False, False)
  }


  Public Sub New()
    MyBase.New()
  End Sub


  ''' <summary>
  ''' FieldCount is the last member, so its value, 15, is the number of fields.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> Public Enum FieldIndices
    ciId
    ciDocId
    ciDetailDate
    ciAccountId
    ciInfo1
    ciInfo2
    ciInfo3
    ciInfo4
    ciQuantity
    ciItemValue
    ciVatRate
    ciLineType
    ciCommId
    ciNominalId
    ciTaxType
    FieldCount
  End Enum


  ''' <summary>
  ''' Reads the requested field from the one D_INTERIMDET row that TheKey selects; new, unavailable
  ''' or keyless items are never read.
  ''' </summary>
  Protected Overrides Sub LoadData(index As Integer)


    '// Do we need to load the data ?
    If (TheCurrentState = DataStates.PSFDS_NEW) OrElse (TheCurrentState = DataStates.PSFDS_UNAVAILABLE) Then
      '// No
      Exit Sub
    End If


    '// If we don't have the key set then there is no point in trying to load the data
    If Not KeyHasBeenSet Then
      ' With no key the item cannot be read, so it becomes new.
      TheCurrentState = DataStates.PSFDS_NEW
      Exit Sub
    End If


    Try


      Dim queryId As Integer

      ' A query of 0 or below falls back to query 1 only while TheStateHasBeenTested is false;
      ' after that such fields are not read again.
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


      Using hlp = New MelretixSqlHelper(TheDatabase)
        hlp.AddStatement()
        hlp.NoTableLocks = True
        hlp.AddTable("[D_INTERIMDET]")
        hlp.SetLimit(1)
        hlp.AddStatementPredicate(TheKey)
        ' OnLoadData runs inside the Using, so the helper is disposed only after the read.
        OnLoadData(queryId, hlp)
      End Using


    Catch ex As Exception
      ' Errors are traced and leave the item in the error state; the exception does not reach the
      ' caller.
      CUtils.TraceException(ex)
      TheCurrentState = DataStates.PSFDS_ERROR
    End Try


  End Sub


  ''' <summary>
  ''' Only the ID identifies a row here, so an ID of 15 gives [ID]=15; without an ID the key is
  ''' empty and LoadData marks the item new.
  ''' </summary>
  Protected Overrides Sub SetKeyFromData()


    If FieldHasValue(FieldIndices.ciId) Then
      TheKey = "[ID]=" & FieldValueAsString(FieldIndices.ciId)
    Else
      TheKey = String.Empty
    End If


  End Sub


  ''' <summary>
  ''' After the base copy, COMMID is set to 0 so the copy does not carry the source's comment ID.
  ''' </summary>
  Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
    MyBase.OnCopyData(sourceDataItem)
    ValueArray(FieldIndices.ciCommId) = 0     ' // Must reassign this
  End Sub


  ''' <summary>
  ''' Only a comment that has already been fetched is marked deleted; one that was never loaded is
  ''' left untouched.
  ''' </summary>
  Private Sub PSFCI_InterimDetail_OnMarkDeleted(Sender As Object, e As EventArgs) Handles Me.MarkedAsDeleted


    If Not (m_Comment Is Nothing) Then
      '// On marking deleted, we need to flag that the Record is no longer available
      m_Comment.MarkDeleted()
    End If


  End Sub


  Private Sub PSFCI_InterimDetail_OnClearData(Sender As Object, e As EventArgs) Handles Me.DataCleared


    ' Only the comment is monitored for changes, so only its monitoring is stopped before all
    ' three cached items are freed.
    MonitorChildPropertyChanged(m_Comment, False)

    FreeObject(m_Nominal)
    FreeObject(m_Account)
    FreeObject(m_Comment)

  End Sub


  ''' <summary>
  ''' Changes to the account or nominal items are ignored; only this item and a loaded comment
  ''' count.
  ''' </summary>
  Protected Overrides ReadOnly Property IsModified As Boolean
    Get
      If MyBase.IsModified Then
        '// This bit has changed
        Return True
      ElseIf Not (m_Comment Is Nothing) AndAlso m_Comment.Modified Then
        '// The associated Comment data item has changed
        Return True
      Else
        '// No changes
        Return False
      End If
    End Get
  End Property


  Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem


    Select Case typeOfData


      Case DataTypes.PSFDT_NOMINAL
        ' Resolves the nominal from the NOMINAL_ID field, with Integer.MinValue in the other
        ' field-index slot.
        Return GetNominalDataItem(m_Nominal, Integer.MinValue, FieldIndices.ciNominalId, False)


      Case DataTypes.PSFDT_ACCOUNT
        ' Only the ACCOUNT_ID field index is passed; every other slot gets Integer.MinValue.
        Return GetAccountDataItem(m_Account, Integer.MinValue, Integer.MinValue, Integer.MinValue, FieldIndices.ciAccountId, Integer.MinValue)


      Case DataTypes.PSFDT_COMMENT
        ' Resolves the comment through the COMMID field, reusing m_Comment if it is already set.
        Return GetCommentDataItem(m_Comment, FieldIndices.ciCommId, True)


      Case Else
        Return MyBase.AssocItem(typeOfData)

    End Select

  End Function


  ''' <summary>
  ''' Keeps the cached related items in step with their ID fields, so the next AssocItem call reads
  ''' the new value.
  ''' </summary>
  Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles Me.ValueSet
    Dim fieldIndexChanged As FieldIndices = CType(e.FieldIndex, FieldIndices)
    Select Case fieldIndexChanged
      Case FieldIndices.ciAccountId

        FreeObject(m_Account)

      Case FieldIndices.ciCommId

        MonitorChildPropertyChanged(m_Comment, False)

        FreeObject(m_Comment)

      Case FieldIndices.ciNominalId

        '// Force these to be reassigned when next required
        FreeObject(m_Nominal)
        ' Setting NOMINAL_ID also drops the cached account, not only the nominal.
        FreeObject(m_Account)


    End Select
  End Sub


  ''' <summary>
  ''' AssocItem may create the comment item here if it has not been fetched yet.
  ''' </summary>
  Protected Overrides Sub GetChildXmlData(xmlParent As XmlElement, forTemplate As Boolean)


    '// Only need to load the associated comments (child item)

    CUtils.AddInXml(xmlParent, CType(AssocItem(DataTypes.PSFDT_COMMENT), IPSFSerialiseXml).XmlData(forTemplate))


  End Sub


#Region "Static methods"


  ''' <summary>
  ''' Returns 15, so valid field indices run from 0 to 14.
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
  ''' Out-of-range indices return ?? instead of raising an index error; for example,
  ''' GetFieldName(15) gives ??.
  ''' </summary>
  Public Shared Function GetFieldName(fieldIndex As Integer) As String
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      Return "??"
    Else
      Return MyFieldDefinitions(fieldIndex).Field
    End If
  End Function


  ''' <summary>
  ''' Case-insensitive, so doc_id returns 1; an unmatched name gives -1.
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
  ''' Out-of-range indices are treated as read-only.
  ''' </summary>
  Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      Return True
    End If
    Return MyFieldDefinitions(fieldIndex).Readonly
  End Function


  ''' <summary>
  ''' Unknown indices report dtString.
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
