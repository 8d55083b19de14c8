' Represents one nominal split row for a stock item, read one record at a time from the
' DD_STOCKNOMSPLIT table. Its key uses the integer ID when present. Otherwise the key combines
' stock type, stock item, the current company and an item-type letter chosen from the application
' mode. Nominal and account objects are created on request through AssocItem, cached, and freed
' when DataCleared fires or when a field their lookup uses changes. Setting RATE instead pulls the
' stored value back into its allowed range.
Option Explicit On
Imports System.Runtime.InteropServices
Imports MELRETIXLicenceClient.LicenceKeyData

<ComVisibleAttribute(False)> Public Class PSFCI_StockNomSplit
    Inherits MELRETIXDataItemBase

    'sub objects
    Private m_Nominal As IPSFNetDataItem
    Private m_Account As IPSFNetDataItem

    'Field structure information required by list collections
    Friend Const MyType As DataTypes = DataTypes.PSFDT_STOCKNOMSPLIT
    ''' <summary>
    ''' Entries follow FieldIndices order, 11 fields in all. The shared lookups index this array by
    ''' enum value, and LoadData reads each entry's Query number.
    ''' </summary>
    Friend Shared MyFieldDefinitions As DataItemFieldDefinition() = {
        New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, Nothing, "", "", 0, True, 0, True, True),
        New DataItemFieldDefinition("STOCKTYPE", ItemDataTypes.dtString, Nothing, "", "", 0, True, 25, True, False),
        New DataItemFieldDefinition("STOCKITEM", ItemDataTypes.dtString, Nothing, "", "", 0, True, 25, True, False),
        New DataItemFieldDefinition("NOMINAL", ItemDataTypes.dtString, Nothing, "", "", 1, True, -12, True, False),
        New DataItemFieldDefinition("NOMINAL_ID", ItemDataTypes.dtInteger, Nothing, "", "", 1, True, 0, True, False),
        New DataItemFieldDefinition("NOMINAL_DB_ID", ItemDataTypes.dtInteger, Nothing, "", "", 1, True, 0, True, False),
        New DataItemFieldDefinition("LEDGER", ItemDataTypes.dtString, Nothing, "", "", 1, True, 12, False, False),
        New DataItemFieldDefinition("ACCOUNT", ItemDataTypes.dtString, Nothing, "", "", 1, True, 12, False, False),
        New DataItemFieldDefinition("ACCOUNT_ID", ItemDataTypes.dtInteger, Nothing, "", "", 1, True, 0, False, False),
        New DataItemFieldDefinition("RATE", ItemDataTypes.dtDecimal, Nothing, "", "", 1, False, 0, False, False),
        New DataItemFieldDefinition("UPCOUNT", ItemDataTypes.dtInteger, Nothing, "", "", 1, True, 0, True, True)}

    ''' <summary>
    ''' Follows the same flow as the stock item load: new or unavailable items are skipped, a
    ''' missing key marks the item new, no database marks it unavailable, and exceptions set the
    ''' error state. Only the table differs, and here it is named literally.
    ''' </summary>
    Protected Overrides Sub LoadData(ByVal index As Integer)

        If TheCurrentState <> DataStates.PSFDS_NEW AndAlso TheCurrentState <> DataStates.PSFDS_UNAVAILABLE Then

            'Check we have a valid key
            If Not KeyHasBeenSet Then
                TheCurrentState = DataStates.PSFDS_NEW
                Exit Sub
            End If

            'Can't do anything if we are not attached to the database
            'This can happen in single user mode where some data
            'items are created before the database is available
            If TheAppMode = 0 Then
                TheCurrentState = DataStates.PSFDS_UNAVAILABLE
                Exit Sub
            End If

            'Retrieve the record
            Try
                Dim thequery As Integer = MyFieldDefinitions(index).Query
                If thequery <= 0 Then
                    If TheStateHasBeenTested Then Exit Sub
                    thequery = 1
                End If
                'Establish db connection
                Using sh As New MelretixSqlHelper(TheDatabase)
                    sh.AddStatement()
                    sh.NoTableLocks = True
                    sh.AddTable("[DD_STOCKNOMSPLIT]")
                    sh.SetLimit(1)
                    sh.AddStatementPredicate(TheKey)
                    OnLoadData(thequery, sh)
                End Using
            Catch ex As Exception
                CUtils.TraceException(ex)
                TheCurrentState = DataStates.PSFDS_ERROR
            End Try
        End If
    End Sub

    Protected Overrides Sub SetKeyFromData()
        ' The ID alone identifies a saved row, and since it is numeric it goes in unquoted.
        ' Without an ID, a row is found by stock type and stock item within the current company
        ' and item type. Purchase mode gives "P" and every other mode gives "S". If neither ID nor
        ' stock item is present, the key is empty.
        If FieldHasValue(FieldIndices.ciId) Then
            TheKey = "[ID]=" & FieldValueAsString(FieldIndices.ciId)
        ElseIf FieldHasValue(FieldIndices.ciStockItem) Then
            TheKey = String.Format("[STOCKTYPE]={0} AND [STOCKITEM]={1} AND [COMPANYCODE]={2} AND [ITEMTYPE]={3}",
                CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciStockType)),
                CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciStockItem)),
                CUtils.QuoteForSQL(TheCompany),
                CUtils.QuoteForSQL(CStr(IIf(TheAppMode = MELRETIXNetSystem.AppModes.APPMODE_PURCH, "P", "S"))))
        Else
            TheKey = String.Empty
        End If
    End Sub

    Private Sub PSFCI_StockNomSplit_OnClearData(Sender As Object, e As System.EventArgs) Handles MyBase.DataCleared
        FreeObject(m_Nominal)
        FreeObject(m_Account)
    End Sub

    Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem
        'Child object access
        Select Case typeOfData
            Case DataTypes.PSFDT_NOMINAL
                ' The nominal object is looked up from the NOMINAL and NOMINAL_ID fields.
                Return GetNominalDataItem(m_Nominal, FieldIndices.ciNominal, FieldIndices.ciNominalId, False)
            Case DataTypes.PSFDT_ACCOUNT
                ' The account lookup also receives the nominal and id fields, which is why the
                ' ValueSet handler frees m_Account when any nominal field changes.
                Return GetAccountDataItem(m_Account, FieldIndices.ciAccount, FieldIndices.ciLedger, FieldIndices.ciNominal,
                                          FieldIndices.ciAccountId, FieldIndices.ciNominalId)
            Case Else
                Return MyBase.AssocItem(typeOfData)
        End Select
    End Function


    ''' <summary>
    ''' Changing an account field invalidates only the account object. Changing a nominal field
    ''' invalidates both objects, because the account is built from nominal fields too. Other fields
    ''' need nothing dropped.
    ''' </summary>
    Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles MyBase.ValueSet
        'Field index has already been validated
        Dim fi As FieldIndices = e.FieldIndex
        'If nominal or ledger or account is being set
        'clear the appropriate object item because its key
        'will be invalid
        Select Case fi
            Case FieldIndices.ciAccount, FieldIndices.ciLedger, FieldIndices.ciAccountId
                FreeObject(m_Account)
            Case FieldIndices.ciNominal, FieldIndices.ciNominalId, FieldIndices.ciNominalDbId
                FreeObject(m_Account)
                FreeObject(m_Nominal)
            Case FieldIndices.ciRate
                'Make sure the value is within bounds
                ValueArray(e.FieldIndex) = CUtils.AdjustDecimalRange(CUtils.VarAsDecimal(ValueArray(e.FieldIndex)), 0D, 100D)
            Case Else
                Exit Sub
        End Select
    End Sub

    'Public interface
    <ComVisibleAttribute(False)> Public Enum FieldIndices
        ''' <summary>
        ''' Must stay in the same order as MyFieldDefinitions. FieldCount (11) is the bound used by
        ''' the shared lookups, not a field.
        ''' </summary>
        ciId
        ciStockType
        ciStockItem
        ciNominal
        ciNominalId
        ciNominalDbId
        ciLedger
        ciAccount
        ciAccountId
        ciRate
        ciUpcount
        FieldCount
    End Enum

    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property
    Private Shared ReadOnly Property FieldDefinitions As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property
    Public Shared Function GetFieldName(fieldIndex As Integer) As String
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return "??"
        Return MyFieldDefinitions(fieldIndex).Field
    End Function
    Public Shared Function GetFieldIndex(fieldName As String) As Integer
        For i As Integer = 0 To FieldCount - 1
            If String.Compare(MyFieldDefinitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then Return i
        Next
        Return -1
    End Function
    Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
        Return If(fieldIndex < 0 OrElse fieldIndex >= FieldCount, True, MyFieldDefinitions(fieldIndex).Readonly)
    End Function
    Public Shared Function GetFieldType(fieldIndex As Integer) As ItemDataTypes
        Return If(fieldIndex < 0 OrElse fieldIndex >= FieldCount, ItemDataTypes.dtString, MyFieldDefinitions(fieldIndex).Type)
    End Function

    Public Shared ReadOnly Property ItemDataType As DataTypes
        Get
            Return DataTypes.PSFDT_STOCKNOMSPLIT
        End Get
    End Property
End Class
