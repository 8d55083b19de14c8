Option Explicit On
Option Strict On

Imports System.Security.Permissions
Imports NorriLia.MELRETIXNetSession

''' <summary>
''' .Net implementation of an PSFCI_AccountTurnover class to access values of account turnovers.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCI_AccountTurnover
  Inherits MELRETIXDataItemBase


#Region "Constants"

  ''' <summary>
  ''' This item data type
  ''' </summary>
  ''' <remarks></remarks>
  Friend Const MyType As DataTypes = DataTypes.PSFDT_ACCOUNTTURNOVER

  '========================================================================
  ' ### Start of preprocessor defined fields
  '========================================================================
  ' ### All field definitions should be defined in this region
  ''' <summary>
  ''' Field definitions
  ''' </summary>
  ''' <remarks></remarks>
  Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = { _
      New DataItemFieldDefinition("LEDGER", ItemDataTypes.dtString, "", "", "", 0, True, -12, True, False), _
      New DataItemFieldDefinition("ACCOUNT", ItemDataTypes.dtString, "", "", "", 0, True, -12, True, False), _
      New DataItemFieldDefinition("YEARCODE", ItemDataTypes.dtString, "", "", "", 0, True, -10, True, False), _
    New DataItemFieldDefinition("TURNOVER", ItemDataTypes.dtDecimal, "", "", "", 1, True, 0, False, False), _
    New DataItemFieldDefinition("ACCCURRENCY", ItemDataTypes.dtDecimal, "", "", "", 1, True, 0, False, False), _
    New DataItemFieldDefinition("USERVALUE", ItemDataTypes.dtDecimal, "", "", "", 1, True, 0, False, False)}

  ''' <summary>
  ''' Field names constants for this object
  ''' </summary>
  ''' <remarks></remarks>
  <System.Runtime.InteropServices.ComVisible(False)>
  Public Enum FieldIndices
    ''' <summary>
    ''' The order must match MyFieldDefinitions, because each value indexes that array.
    ''' </summary>
    ciLedger
    ciAccount
    ciYearCode
    ciTurnover
    ciAccCurrency
    ciUserValue
    ''' <summary>
    ''' FieldCount must stay last so that its value equals the number of fields, here 6.
    ''' </summary>
    FieldCount
  End Enum

#End Region


#Region "Constructor and global variables"

  ''' <summary>
  ''' Default constructor
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Account turnover has relationship like period
  ''' </summary>
  ''' <remarks></remarks>
  Private m_Period As IPSFNetDataItem
#End Region


  ''' <summary>
  ''' Loads the data for the field given.
  ''' </summary>
  ''' <param name="index">The field to be loaded.</param>
  ''' <remarks></remarks>
  Protected Overrides Sub LoadData(ByVal index As Integer)

    ' read single fields from database (or from table buffer). We should only be repeatedly trying to
    ' load the data if the current state is not set. If we have already attempted to load
    ' the data but been returned no data by the server then the state should be set to one of
    ' not available etc
    If TheCurrentState = DataStates.PSFDS_NEW OrElse TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then Exit Sub
    ' With no key the item is treated as new, and later calls return at the state check above.
    If Not KeyHasBeenSet Then
      TheCurrentState = DataStates.PSFDS_NEW
      Return
    End If

    Try
      ' Ledger, account and year code have query 0, and the turnover values have query 1.
      Dim indexQuery As Integer = MyFieldDefinitions(index).Query

      ' reading data from different query tables is not allowed.
      ' so if query is not 0 use current table
      If indexQuery <= 0 Then
        ' field is already read or attempt was made
        ' this is to get only one data item from the D_NAMETURNOVER table if therefore be
        ' more efficient on queries
        If TheStateHasBeenTested Then Exit Sub
        ' A first read of a key field loads the record once. After that, key fields are not
        ' queried again.
        indexQuery = 1   ' use D_NAMETURNOVER table
      End If

      Using sql As New MelretixSqlHelper(TheDatabase)
        sql.AddStatement()
        sql.NoTableLocks = True
        sql.AddTable("[D_NAMETURNOVER]")
        ' If several rows match the key, only the first is used.
        sql.SetLimit(1)
        ' No company predicate is added here, so the key alone selects the turnover row.
        sql.AddStatementPredicate(TheKey)
        OnLoadData(indexQuery, sql)
      End Using

    Catch ex As Exception
      TraceException(ex)    ' all error logging stuff should be isolated to this class
      ' ERROR does not stop loading at the top, so a later read of a turnover value queries
      ' again.
      TheCurrentState = DataStates.PSFDS_ERROR
    End Try

  End Sub

  ''' <summary>
  '''  Makes a key string based on populated data - Ledger, Account, Year Code
  ''' </summary>
  ''' <remarks>The keys are built in turn depending whether a value has been set for a given field. The first key built is returned.</remarks>
  Protected Overrides Sub SetKeyFromData()
    ' The key stays empty unless a ledger is set. The account is not tested, so a blank account
    ' still goes into the key.
    TheKey = String.Empty   ' assume we fail to make a key
    If FieldHasValue(FieldIndices.ciLedger) Then
      ' compound key - Ledger, Account, Code
      If Not String.IsNullOrWhiteSpace(FieldValueAsString(FieldIndices.ciYearCode)) Then
        ' A blank or whitespace year code gives a key with YEARCODE IS NULL in place of the year
        ' code.
        TheKey = String.Format("[LEDGER]={0} AND [ACCOUNT]={1} AND [YEARCODE]={2}", _
                               QuoteForSQL(FieldValueAsString(FieldIndices.ciLedger)), _
                               QuoteForSQL(FieldValueAsString(FieldIndices.ciAccount)), _
                               QuoteForSQL(FieldValueAsString(FieldIndices.ciYearCode)))
      Else
        ' Year Code can be blank, so again test
        TheKey = String.Format("[LEDGER]={0} AND [ACCOUNT]={1} AND [YEARCODE] IS NULL", _
                               QuoteForSQL(FieldValueAsString(FieldIndices.ciLedger)), _
                               QuoteForSQL(FieldValueAsString(FieldIndices.ciAccount)))
      End If
    End If
  End Sub

#Region "Clear data"
  ''' <summary>
  ''' Clear Data event handler
  ''' </summary>
  ''' <param name="Sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Private Sub PSFCI_AccountTurnover_OnClearData(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles Me.DataCleared
    ' free all related items
    FreeObject(m_Period)
  End Sub
#End Region

#Region "Associated Data Items"
  ''' <summary>
  ''' Creates an associated data item
  ''' </summary>
  ''' <param name="typeOfData">IPSFNetDataItem type of associate to provide</param>
  ''' <returns>IPSFNetDataItem or null</returns>
  ''' <remarks></remarks>
  Protected Overrides Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem
    ' refresh or create any associated data
    Select Case typeOfData
      Case DataTypes.PSFDT_PERIOD
        ' The period item is built from the year code and kept in m_Period until the year code
        ' is set again or the data is cleared.
        Return GetPeriodDataItem(m_Period, FieldIndices.ciYearCode, Integer.MinValue)

      Case Else
        ' this may create records managed else where
        Return MyBase.AssocItem(typeOfData)
    End Select
  End Function

#Region "value set events"

  ''' <summary>
  '''  Frees related items when a value they depend on has been set
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Private Sub _OnValueSet(ByVal sender As Object, ByVal e As ValueSetEventArgs) Handles MyBase.ValueSet
    ' Only a change of year code frees the cached period. Ledger or account changes keep it.
    Select Case CType(e.FieldIndex, FieldIndices)
      Case FieldIndices.ciYearCode
        ' Clear Year Object.
        FreeObject(m_Period)
    End Select
  End Sub


#End Region

#End Region


#Region "Additional StaticData Methods"
  ''' <summary>
  ''' Number of available fields
  ''' </summary>
  ''' <value>The usable number of fields for this data item</value>
  ''' <remarks>Used to create field names etc</remarks>
  Public Shared ReadOnly Property FieldCount As Integer
    Get
      ' Derived from the enum, so a new field needs both a definition and an enum value before
      ' FieldCount.
      Return CInt(FieldIndices.FieldCount)
    End Get
  End Property

  ''' <summary>
  ''' The field definitions defining this item
  ''' </summary>
  ''' <value>as above</value>
  ''' <remarks>Availible internally</remarks>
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
