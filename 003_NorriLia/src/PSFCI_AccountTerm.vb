Option Explicit On
Option Strict On

Imports System.Security.Permissions
Imports NorriLia.MELRETIXNetSession

''' <summary>
''' .Net implementation of a PSFCI_AccountTerm class to access values of Account Terms.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCI_AccountTerm
  Inherits MELRETIXDataItemBase


#Region "Constants"

  ''' <summary>
  ''' This item data type
  ''' </summary>
  ''' <remarks></remarks>
  Friend Const MyType As DataTypes = DataTypes.PSFDT_ACCTTERMS

  '========================================================================
  ' ### Start of preprocessor defined fields
  '========================================================================
  ' ### All field definitions should be defined in this region
  ''' <summary>
  ''' Field definitions list
  ''' </summary>
  ''' <remarks></remarks>
  Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = { _
      New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "", "", "", 0, True, 0, False, False), _
      New DataItemFieldDefinition("LEDGER", ItemDataTypes.dtString, "", "", "", 0, True, -12, True, False), _
      New DataItemFieldDefinition("ACCOUNT", ItemDataTypes.dtString, "", "", "", 0, True, -12, True, False), _
      New DataItemFieldDefinition("PROFILE", ItemDataTypes.dtString, "", "", "", 0, True, 12, True, False), _
      New DataItemFieldDefinition("TERMS", ItemDataTypes.dtString, "", "", "", 0, False, 1, False, False), _
      New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, "", "", "", 1, False, 40, True, False), _
      New DataItemFieldDefinition("TERMTYPE", ItemDataTypes.dtString, "", "", "", 1, False, 1, False, False), _
      New DataItemFieldDefinition("TERMMONTHS", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, False, False), _
      New DataItemFieldDefinition("TERMDAYS", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, False, False), _
      New DataItemFieldDefinition("TERMRATE", ItemDataTypes.dtDecimal, "", "", "", 1, False, 0, False, False), _
      New DataItemFieldDefinition("GRACEPERIOD", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, False, False), _
      New DataItemFieldDefinition("WRITEOFFTYPE", ItemDataTypes.dtString, "", "", "", 1, False, -1, False, False), _
      New DataItemFieldDefinition("WRITEOFFVALUE", ItemDataTypes.dtDecimal, "", "", "", 1, False, 0, False, False), _
      New DataItemFieldDefinition("DISCOUNT_NOMINAL", ItemDataTypes.dtString, "", "", "", 1, False, -12, False, False)}


  ' ### Now create field names and types etc - these definitions are based on the above
  ''' <summary>
  ''' Account field indices to avoid exposing field definition array above
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)>
  Public Enum FieldIndices
    ''' <summary>
    ''' The order must match MyFieldDefinitions, because each value is used as an index into that
    ''' array.
    ''' </summary>
    ciId
    ciLedger
    ciAccount
    ciProfile
    ciTerms
    ciTitle
    ciTermType
    ciTermMonths
    ciTermDays
    ciTermRate
    ciGracePeriod
    ciWriteoffType
    ciWriteoffValue
    ciDiscountNominal
    ''' <summary>
    ''' FieldCount must stay last so that its value equals the number of fields, here 14.
    ''' </summary>
    FieldCount
  End Enum

#End Region


#Region "Constructor"

  ''' <summary>
  ''' Default constructor
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub New()
  End Sub

#End Region


#Region "Methods"

  ''' <summary>
  ''' Load the data for the given field
  ''' </summary>
  ''' <param name="index">index of the data to get</param>
  ''' <remarks></remarks>
  Protected Overrides Sub LoadData(ByVal index As Integer)

    ' read single fields from database (or from table buffer). We should only be repeatedly trying to
    ' load the data if the current state is not set. If we have already attempted to load
    ' the data but been returned no data by the server then the state should be set to one of
    ' not available etc
    If TheCurrentState = DataStates.PSFDS_NEW OrElse TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then Exit Sub
    ' With no key there is nothing to look up. The item is treated as new, and later calls
    ' return at the state check above.
    If Not KeyHasBeenSet Then
      TheCurrentState = DataStates.PSFDS_NEW
      Return
    End If

    Try
      ' Key fields have query 0 and data fields have query 1.
      Dim indexQuery As Integer = MyFieldDefinitions(index).Query

      ' reading data from different query tables is not allowed.
      ' so if query is not 0 use current
      If indexQuery <= 0 Then
        ' field is already read or attempt was made
        ' this is to get only one data item from the D_NAMETERMS table if therefore be
        ' more efficient on queries
        If TheStateHasBeenTested Then Exit Sub
        ' The first read of a key field loads the whole record once. After that, key fields are
        ' not queried again.
        indexQuery = 1   ' use table
      End If

      Using sql As New MelretixSqlHelper(TheDatabase)
        sql.AddStatement()
        sql.NoTableLocks = True
        sql.AddTable("[D_NAMETERMS]")
        ' The key should identify one record. If several match, only the first is used.
        sql.SetLimit(1)
        ' Terms are filtered by company as well as by key.
        sql.AddCompanyPredicate(TheCompany)
        sql.AddStatementPredicate(TheKey)
        OnLoadData(indexQuery, sql)
      End Using

    Catch ex As Exception
      TraceException(ex)
      ' ERROR is not one of the states that stop loading at the top, so a later read of a data
      ' field queries again.
      TheCurrentState = DataStates.PSFDS_ERROR
    End Try

  End Sub

  ''' <summary>
  '''  Makes a key string based on populated data
  ''' </summary>
  ''' <remarks>The keys are built in turn depending whether a value has been set for a given field. The first key built 
  ''' is returned.</remarks>
  Protected Overrides Sub SetKeyFromData()

    ' An ID overrides the compound keys.
    If FieldHasValue(FieldIndices.ciId) Then
      ' List is by ID only
      TheKey = String.Format("[ID]={0}", FieldValueAsInteger(FieldIndices.ciId))
      Return
    End If

    If FieldHasValue(FieldIndices.ciLedger) Then
      ' compound key - ledger, Account, Terms
      Dim acct As String = FieldValueAsString(FieldIndices.ciAccount)
      ' An account that is blank or whitespace counts as absent.
      If Not String.IsNullOrWhiteSpace(acct) then
        ' All three parts pass through QuoteForSQL before being placed in the key text.
        TheKey = String.Format("[LEDGER]={0} AND [ACCOUNT]={1} AND [TERMS]={2}",
                               QuoteForSQL(FieldValueAsString(FieldIndices.ciLedger)),
                               QuoteForSQL(acct),
                               QuoteForSQL(FieldValueAsString(FieldIndices.ciTerms)))
      Else
        ' compound key - Ledger, Profile (Account = null), Terms
        TheKey = String.Format("[LEDGER]={0} AND [ACCOUNT] IS NULL AND [PROFILE]={1}",
                               QuoteForSQL(FieldValueAsString(FieldIndices.Ciledger)),
                               QuoteForSQL(FieldValueAsString(FieldIndices.Ciprofile)))
      End If
      Return
    End If
    ' nothing set so no key can be found using the data
    TheKey = String.Empty
  End Sub

#End Region


#Region "Additional StaticData Methods"
  ''' <summary>
  ''' Number of available fields
  ''' </summary>
  ''' <value>The usable number of fields for this data item</value>
  ''' <remarks>Used to create field names etc</remarks>
  Public Shared ReadOnly Property FieldCount As Integer
    Get
      ' Derived from the enum, so adding a field means adding both a definition and an enum
      ' value before FieldCount.
      Return CInt(FieldIndices.FieldCount)
    End Get
  End Property

  ''' <summary>
  ''' The field definitions defining this item
  ''' </summary>
  ''' <value>as above</value>
  ''' <remarks>Available internally</remarks>
  Private Shared ReadOnly Property FieldDefinitions As DataItemFieldDefinition()
    Get
      Return MyFieldDefinitions
    End Get
  End Property

  ''' <summary>
  ''' Return field name information
  ''' </summary>
  ''' <param name="fieldIndex"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
    ' An out-of-range index returns "??" instead of throwing.
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      Return "??"
    Else
      Return MyFieldDefinitions(fieldIndex).Field
    End If
  End Function

  ''' <summary>
  ''' Return field index information
  ''' </summary>
  ''' <param name="fieldName">as above</param>
  ''' <returns>integer</returns>
  ''' <remarks>returns -1 if field name not found</remarks>
  Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
    For fldIndex As Integer = 0 To FieldCount - 1
      ' Names match ignoring case, and the first match wins.
      If String.Compare(MyFieldDefinitions(fldIndex).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then Return fldIndex
    Next
    Return -1
  End Function

  ''' <summary>
  ''' return information about this field - read only or not
  ''' </summary>
  ''' <param name="fieldIndex">the field index to test</param>
  ''' <returns>true if the field cannot be written</returns>
  ''' <remarks></remarks>
  Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
    ' An out-of-range index is reported as read-only so callers never write to it.
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      Return True
    Else
      Return MyFieldDefinitions(fieldIndex).Readonly
    End If
  End Function

  ''' <summary>
  ''' return information about this fields Type
  ''' </summary>
  ''' <param name="fieldIndex">the field index to test</param>
  ''' <returns>ItemDataTypes</returns>
  ''' <remarks></remarks>
  Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
    If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
      ' An out-of-range index is reported as a string field.
      Return ItemDataTypes.dtString
    Else
      Return MyFieldDefinitions(fieldIndex).Type
    End If
  End Function

  ''' <summary>
  ''' private data type of this item
  ''' </summary>
  ''' <value>See NorriLia.DataTypes</value>
  ''' <remarks></remarks>
  ''' <seeAlso cref="NorriLia.DataTypes"></seeAlso>
  Public Shared ReadOnly Property ItemDataType As DataTypes
    Get
      Return MyType
    End Get
  End Property

#End Region

End Class
