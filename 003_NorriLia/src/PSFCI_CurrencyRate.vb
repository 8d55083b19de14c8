''' <summary>
''' Represents one row of the [D_CURRENCY] table as a data item with five fields, each described by
''' an entry in the shared MyFieldDefinitions table and addressed by FieldIndices. SetKeyFromData
''' builds TheKey as an "[ID]=n" predicate from the ID field. LoadData uses that key to run a
''' single-row query through the base OnLoadData. The ValueSet handler corrects rate and
''' rate-decimals values after they are stored. The shared helpers read names, indices, types and
''' read-only flags from the same table and return fallbacks for out-of-range indices.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCI_CurrencyRate
    Inherits MELRETIXDataItemBase

    Friend Const MyType As DataTypes = DataTypes.PSFDT_CURRENCYRATE

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum FieldIndices
        ciId = 0
        ciCurrency
        ciStartDate
        ciRate
        ciRateDecimals
        FieldCount
    End Enum

    ''' <summary>
    ''' Entries are in FieldIndices order. Adding a field means adding both an enum member before
    ''' FieldCount and an entry at the same position here.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
        { _
            New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "", "", "", 0, True, 0, False, True), _
            New DataItemFieldDefinition("CURRENCY", ItemDataTypes.dtString, "", "", "", 0, True, 12, True, True), _
            New DataItemFieldDefinition("STARTDATE", ItemDataTypes.dtDate, "", "", "", 0, True, 0, True, False), _
            New DataItemFieldDefinition("RATE", ItemDataTypes.dtDecimal, "", "", "", 1, False, 0, False, False), _
            New DataItemFieldDefinition("RATEDECIMALS", ItemDataTypes.dtInteger, "", "", "", 1, False, 0, False, False) _
        }

    Protected Overrides Sub LoadData(ByVal index As Integer)
        Dim qryNumber As Integer

        ' Items in the NEW or UNAVAILABLE state are never loaded from the database.
        If Me.TheCurrentState <> DataStates.PSFDS_NEW AndAlso Me.TheCurrentState <> DataStates.PSFDS_UNAVAILABLE Then
            If Me.KeyHasBeenSet Then

                Try

                    ' If the requested field's definition has no query (0 or less), loading stops
                    ' once the state has been tested. Otherwise query 1 runs so that the first
                    ' load still happens.
                    qryNumber = MyFieldDefinitions(index).Query
                    If (qryNumber <= 0) Then
                        If (Me.TheStateHasBeenTested) Then
                            Return
                        Else
                            qryNumber = 1
                        End If
                    End If

                    ' For this, we can always use a query as the index
                    ' because by definition it is the unique key of the
                    ' row, so cannot match any other row, so no need to
                    ' check anything else is valid.

                    Using mySqlHelper As New MelretixSqlHelper(TheDatabase)

                        mySqlHelper.AddStatement()
                        mySqlHelper.NoTableLocks = True

                        mySqlHelper.AddTable("[D_CURRENCY]")
                        ' Together with the key predicate, the limit returns at most the one row
                        ' for this ID.
                        mySqlHelper.SetLimit(1)

                        mySqlHelper.AddStatementPredicate(Me.TheKey)

                        ' Run the query
                        MyBase.OnLoadData(qryNumber, mySqlHelper)

                    End Using

                Catch myException As Exception

                    ' Failures are traced and not rethrown; callers see them only as the ERROR
                    ' state.
                    CUtils.TraceException(myException)
                    Me.TheCurrentState = DataStates.PSFDS_ERROR

                End Try

            Else
                ' Without a key there is no row to read, so the item is treated as a new, unsaved
                ' record.
                Me.TheCurrentState = DataStates.PSFDS_NEW
            End If
        End If

    End Sub

    Protected Overrides Sub SetKeyFromData()
        If Me.FieldHasValue(CInt(PSFCI_CurrencyRate.FieldIndices.ciId)) Then
            ' For example, an ID of 42 gives "[ID]=42". An ID with no value leaves the key empty.
            Me.TheKey = "[ID]=" & MyBase.FieldValueAsString(CInt(PSFCI_CurrencyRate.FieldIndices.ciId))
        Else
            Me.TheKey = String.Empty
        End If
    End Sub


    ''' <summary>
    ''' Runs after a value is stored and rewrites ValueArray directly, so the corrected value
    ''' replaces what the caller set.
    ''' </summary>
    Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles MyBase.ValueSet
        Select Case e.FieldIndex
            Case FieldIndices.ciRate
                ' protect rates from going below ZERO 
                ' (Potentially, they could be set to a negative number,
                ' if typed into the data item by a programmer with no
                ' validity checking. This is sometimes a problem with
                ' javascript too, where the value displayed can easily
                ' be changed to anything
                If CUtils.VarAsDecimal(Me.ValueArray(e.FieldIndex), Decimal.MinValue) < 0 Then
                    Me.ValueArray(e.FieldIndex) = 1
                End If
            Case FieldIndices.ciRateDecimals
                ' Currency rate must have decimals >= 0 and AtMost 6
                Me.ValueArray(e.FieldIndex) = CUtils.AdjustValueRange(CUtils.VarAsInt(Me.ValueArray(e.FieldIndex)), 0, 6)
        End Select
    End Sub

    Public Shared ReadOnly Property FieldCount As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property

    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String

        Dim OutStr As String
        ' Out-of-range indices return "??" instead of throwing.
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
            OutStr = "??"
        Else
            OutStr = MyFieldDefinitions(fieldIndex).Field
        End If

        Return OutStr
    End Function

    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        Dim Idx As Integer
        ' Matching is ordinal and case-insensitive, so "startdate" returns 2. A name with no match
        ' returns -1.
        For Idx = 0 To FieldCount - 1
            If String.Compare(MyFieldDefinitions(Idx).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return Idx
            End If
        Next Idx

        Return -1
    End Function

    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' Unknown indices count as read-only, so callers checking this never write to them.
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
            Return True
        Else
            Return MyFieldDefinitions(fieldIndex).Readonly
        End If
    End Function


    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        ' Unknown indices are reported as strings.
        If (fieldIndex < 0) OrElse (fieldIndex >= FieldCount) Then
            Return ItemDataTypes.dtString
        Else
            Return MyFieldDefinitions(fieldIndex).Type
        End If
    End Function

    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return MyType
        End Get
    End Property

End Class
