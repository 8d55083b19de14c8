' Represents one currency record from [M_CURRENCY] as a data item that owns two children. The
' first is a comment item reached through the COMMID field, and the second is a list of currency
' rates, created on first use and filtered by the currency code. SetKeyFromData picks the ID or,
' failing that, the CURRENCY code as the key that LoadData uses. Event handlers keep the children
' in step with the parent: deletion cascades to the rates and to any loaded comment, clearing
' frees both, and setting COMMID drops the cached comment. IsModified and GetChildXmlData report
' on and serialise the children along with the item's own fields, and a currency that does not yet
' exist starts with one default rate.
Option Strict On
Option Explicit On

Imports System.Xml
Imports System.Runtime.InteropServices
Imports NorriLia.MELRETIXDataItemBase

<ComVisible(False)>
Public Class PSFCI_Currency

	Inherits MELRETIXDataItemBase

	<ComVisible(False)>
	Enum FieldIndices
		''' <summary>
		''' Enum values index MyFieldDefinitions, so the two must share one order; FieldCount is 8.
		''' </summary>
		ciId = 0
		ciCurrency
		ciTitle
		ciAccess
		ciSymbol
		ciDisplayDecimals
		ciRateDecimals
		ciCommId
		FieldCount
	End Enum

	Friend Const MyType As DataTypes = DataTypes.PSFDT_CURRENCY
    ''' <summary>
    ''' Definitions are in enum order; the Query value read by LoadData decides which column group a
    ''' field belongs to.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = New DataItemFieldDefinition() _
        {New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "", "", "", 0, True, 0, False, True) _
            , New DataItemFieldDefinition("CURRENCY", ItemDataTypes.dtString, "", "", "", 0, True, 12, True, False) _
            , New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, "", "", "", 1, False, 40, True, False) _
            , New DataItemFieldDefinition("ACCESS", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, True, False) _
            , New DataItemFieldDefinition("SYMBOL", ItemDataTypes.dtString, "", "", "", 1, False, 4, False, False) _
            , New DataItemFieldDefinition("DISPLAYDECIMALS", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, False, False) _
            , New DataItemFieldDefinition("RATEDECIMALS", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, False, False) _
            , New DataItemFieldDefinition("COMMID", ItemDataTypes.dtInteger, "", "", "", 2, True, 0, True, True)}

#Region "Class Level Data"
		''' <summary>
		''' Cached comment item for COMMID. AssocItem fills it, and it is released on clear or
		''' whenever COMMID is set.
		''' </summary>
		Private _comment As IPSFNetDataItem

        ''' <summary>
        ''' Rates list, created on first use by __GetRates and monitored for property changes while
        ''' it exists.
        ''' </summary>
        Private _rates As IPSFNetDataList

#End Region

    Protected Overrides Sub LoadData(index As Integer)

            ' New and unavailable items have no row to load.
            If (TheCurrentState = DataStates.PSFDS_NEW) OrElse (TheCurrentState = DataStates.PSFDS_UNAVAILABLE) Then
                Return
            End If

            ' Without a key, the item is treated as new rather than queried.
            If (Not KeyHasBeenSet()) Then

                '-- We need the key
                TheCurrentState = DataStates.PSFDS_NEW
                Return
            End If

            Try
                Dim queryBit As Integer = MyFieldDefinitions(index).Query
                ' A zero or negative query group means there is nothing to fetch once the state
                ' has been tested; before that, group 1 is used so the read also checks whether
                ' the currency exists.
                If (queryBit <= 0) Then
                    If (TheStateHasBeenTested) Then
                        Return
                    Else
                        queryBit = 1
                    End If
                End If

                ' Reads at most one [M_CURRENCY] row without table locks, filtered only by TheKey.
                Using sql As MelretixSqlHelper = New MelretixSqlHelper(TheDatabase)

                    sql.AddStatement()
                    sql.NoTableLocks = True
                    sql.AddTable("[M_CURRENCY]")
                    sql.SetLimit(1)
                    sql.AddStatementPredicate(TheKey)

                    OnLoadData(queryBit, sql)
                End Using

            Catch ex As Exception

                ' Failures are traced and set the error state.
                CUtils.TraceException(ex)
                TheCurrentState = DataStates.PSFDS_ERROR

            End Try

        End Sub

	Protected Overrides Sub SetKeyFromData()

		' The numeric ID wins when present: ID 5 gives [ID]=5, while a currency with only a code
		' gives [CURRENCY] equal to the quoted code.
		If FieldHasValue(FieldIndices.ciId) Then '0
			TheKey = "[ID]=" & FieldValueAsString(FieldIndices.ciId)
		ElseIf FieldHasValue(FieldIndices.ciCurrency) Then '1
            TheKey = "[CURRENCY]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciCurrency))
		Else
			' With neither value set, the key is empty and LoadData marks the item as new.
			TheKey = String.Empty
		End If

	End Sub

    Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
        ' After the base copy, COMMID is reset to 0 so the copy does not point at the source's
        ' comment item.
        MyBase.OnCopyData(sourceDataItem)
        ValueArray(FieldIndices.ciCommId) = 0
    End Sub

#Region "New Event Handlers"
    '-----------------------------
    '--    Mark the associated object as deleted
    '--    Call: When this object is marked for deletion
    '--    Returns:
    '-----------------------------
    Private Sub PSFCI_Currency_OnMarkDeleted(Sender As Object, e As EventArgs) Handles Me.MarkedAsDeleted

        ' Calling __GetRates here loads or creates the rates list if needed, so that every rate is
        ' marked deleted along with the currency.
        __GetRates().MarkAllDeleted()

        '-----------------------------
        '--    Mark the associated comment object as deleted
        '--    Call: When this object is marked for deletion
        '--    Returns:
        '-----------------------------
        If (_comment IsNot Nothing) Then
            ' Only a comment that is already loaded is marked; an unloaded comment is not fetched
            ' just to be deleted.
            _comment.MarkDeleted()
        End If

    End Sub

    '-----------------------------
    '--    Clear out associated object references
    '--    Call: When this object 
    '--    Returns:
    '-----------------------------
    Private Sub PSFCI_Currency_OnClearData(sender As Object, e As EventArgs) Handles Me.DataCleared

        ' Change monitoring is switched off before the references are freed, so the released
        ' children no longer raise changes into this item.
        MonitorChildPropertyChanged(_comment, False)
        MonitorChildPropertyChanged(_rates, False)

        FreeObject(_comment)
	    FreeObject(_rates)

    End Sub


    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get
            ' The item counts as modified if its own fields changed, if the loaded comment is
            ' modified, or if the loaded rates list reports a data change; children that were
            ' never loaded are not consulted.
            If MyBase.IsModified Then
                Return True
            End If

            '-- Owned Data objects
            If (Not _comment Is Nothing) AndAlso
                    (_comment.Modified) Then
                Return True
            End If

            If (_rates IsNot Nothing) AndAlso
                    _rates.DataChanged Then
                Return True
            End If

            '-- Fall through to the default behaviour
            Return False
        End Get


    End Property

#End Region

#Region "Overridden Class Methods and Properties"
        '-----------------------------
        '--    Return a reference to a data item to which we are associated
        '--    Call: Whenever we require access to our associated objects
        '--    Returns: A reference to a IPSFNetDataItem object
        '-----------------------------

        Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem

            ' Comment requests go through GetCommentDataItem with the cached _comment, the COMMID
            ' field index and True; other types go to the base class.
            Select Case typeOfData
                Case DataTypes.PSFDT_COMMENT
                    Return GetCommentDataItem(_comment, FieldIndices.ciCommId, True)
                Case Else
                    Return MyBase.AssocItem(typeOfData)
            End Select

        End Function

        Protected Overrides Function AssocList(ByVal typeOfData As DataTypes) As IPSFNetDataList

            Select Case typeOfData
                ' Rate requests create the list on first use through __GetRates.
                Case DataTypes.PSFDT_CURRENCYRATE
                    Return __GetRates()
                Case Else
                    Return MyBase.AssocList(typeOfData)
            End Select
        End Function
#End Region

        Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles Me.ValueSet
            Select Case CType(e.FieldIndex, FieldIndices)

                Case FieldIndices.ciAccess
                    ' ACCESS is passed through AdjustValueRange with bounds 0 and 9, and the
                    ' result is written back into ValueArray.
                    ValueArray(e.FieldIndex) = CUtils.AdjustValueRange(CUtils.VarAsInt(ValueArray(e.FieldIndex)), 0, 9)

                Case FieldIndices.ciDisplayDecimals, FieldIndices.ciRateDecimals
                    ' Both decimal counts are passed through AdjustValueRange with bounds 0 and 6.
                    ValueArray(e.FieldIndex) = CUtils.AdjustValueRange(CUtils.VarAsInt(ValueArray(e.FieldIndex)), 0, 6)

                Case FieldIndices.ciCommId
                    ' A new COMMID makes the cached comment stale, so monitoring stops and the
                    ' comment is freed; the next AssocItem call fetches the comment for the new
                    ' id.
                    MonitorChildPropertyChanged(_comment, False)
                    FreeObject(_comment)

                ' SYMBOL changes get no extra handling.
                Case FieldIndices.ciSymbol

			End Select

		End Sub

        ''' <summary>
        ''' Going through AssocItem and AssocList means the comment and the rates are created or
        ''' loaded if needed before their XML is added, with the comment first and the rates second.
        ''' </summary>
        Protected Overrides Sub GetChildXmlData(xmlParent As XmlElement, forTemplate As Boolean)

            '-- Write the comment element
            CUtils.AddInXml(xmlParent, CType(AssocItem(DataTypes.PSFDT_COMMENT), IPSFSerialiseXml).XmlData(forTemplate))

            '-- Write the rates list element
            CUtils.AddInXml(xmlParent, CType(AssocList(DataTypes.PSFDT_CURRENCYRATE), IPSFSerialiseXml).XmlData(forTemplate))

        End Sub

        Private Function __GetRates() As IPSFNetDataList

            ' The list is built once; later calls return the cached list until the clear handler
            ' frees it.
            If (_rates Is Nothing) Then
                Try

                    _rates = NewDataList(GetType(PSFCL_CurrencyRates))
                    _rates.PreCache = True

                    ' A currency not yet stored gets the key 1=0, which matches no rows, so its
                    ' list starts empty and then receives a default rate.
                    If (Not IsDataExisting) Then

                        _rates.Key = "1=0"

                        AddDefaultRate()
                    Else

                        ' The currency code is loaded first if it is missing, because the rates
                        ' are filtered by that code.
                        If (Not FieldHasValue(FieldIndices.ciCurrency)) Then
                            LoadData(FieldIndices.ciCurrency)
                        End If

                        _rates.Key = "[CURRENCY]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciCurrency))

                    End If

                Catch ex As Exception
                    ' On failure, the partial list is traced and freed; the Finally block still
                    ' turns on monitoring for whatever _rates then holds.
                    CUtils.TraceException(ex)
                    FreeObject(_rates)
                Finally
                    MonitorChildPropertyChanged(_rates, True)
                End Try
            End If

            Return _rates

        End Function

        Private Sub AddDefaultRate()

 	        ' A default rate is added only when the list exists and has no rows, so repeated calls
 	        ' do not duplicate it.
 	        If Not _rates Is Nothing AndAlso _rates.Count <= 0 Then

                ' The default rate starts on 1 January 1900 with a rate of 1. It takes its rate
                ' decimals from this currency, with 4 given to VarAsInt as the alternative value.
                Dim newRate As IPSFNetDataItem = _rates.AddNew

                newRate.ISV(PSFCI_CurrencyRate.FieldIndices.ciStartDate, #1/1/1900#)
                newRate.ISV(PSFCI_CurrencyRate.FieldIndices.ciRate, 1)
                newRate.ISV(PSFCI_CurrencyRate.FieldIndices.ciRateDecimals, CUtils.VarAsInt(Value(FieldIndices.ciRateDecimals), 4))

		End If

	End Sub

    '
    '	Field Information from table
    '
    '-- Return the number of fields defined
    Public Shared ReadOnly Property FieldCount() As Integer
            Get
                Return FieldIndices.FieldCount
            End Get
        End Property

		'-- Get field definitions
        Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
            Get
                Return MyFieldDefinitions
            End Get
        End Property

		'-- Get the name of a field
        Public Shared Function GetFieldName(fieldIndex As Integer) As String
            ' Out-of-range indexes return "??".
            If (fieldIndex < 0) OrElse (fieldIndex >= PSFCI_Currency.FieldCount) Then
                Return "??"
            End If

            Return MyFieldDefinitions(fieldIndex).Field

        End Function

        Public Shared Function GetFieldIndex(fieldName As String) As Integer

            ' Case-insensitive ordinal lookup; returns -1 when the name is not found.
            For fieldIdx As Integer = 0 To PSFCI_Currency.FieldCount - 1
                If (String.Compare(MyFieldDefinitions(fieldIdx).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0) Then
                    Return fieldIdx
                End If
            Next

            Return -1

        End Function

        Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean

            ' Unknown indexes are treated as read-only.
            If (fieldIndex < 0) OrElse (fieldIndex >= PSFCI_Currency.FieldCount) Then
                Return True
            End If

            Return MyFieldDefinitions(fieldIndex).Readonly

        End Function

        Public Shared Function GetFieldType(fieldIndex As Integer) As ItemDataTypes

            ' Unknown indexes are treated as strings.
            If (fieldIndex < 0) OrElse (fieldIndex >= PSFCI_Currency.FieldCount) Then
                Return ItemDataTypes.dtString
            End If

            Return MyFieldDefinitions(fieldIndex).Type

        End Function

        '
        '	Overridables from base
        '
        Public Shared ReadOnly Property ItemDataType() As DataTypes
            Get
                Return MyType

            End Get
        End Property

    End Class
