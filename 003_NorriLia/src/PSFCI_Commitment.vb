' Represents one commitment row from the [M_COMMITMENTS] table as a data item built on
' MELRETIXDataItemBase. The field enum and MyFieldDefinitions describe the columns in the same
' order, and the shared lookup functions read that table by index or by name. SetKeyFromData turns
' the key fields into a SQL WHERE fragment held in TheKey. LoadData later uses that fragment,
' limited to the current company, to fetch a single row through the base class's OnLoadData.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class PSFCI_Commitment

	Inherits MELRETIXDataItemBase

	<ComVisible(False)>
	Enum FieldIndices
		''' <summary>
		''' Enum values double as indexes into MyFieldDefinitions, so the array must follow this
		''' order; FieldCount comes after the ten fields, so its value is 10, and it is not a field
		''' itself.
		''' </summary>
		ciDocType = 0
		ciDocNum
		ciRefNo
		ciNominal
		ciAccount
		ciCommitVal
		ciLedger
		ciPeriod
		ciYearCode
		ciNominalId
		FieldCount
	End Enum

	Friend Const MyType As DataTypes = DataTypes.PSFDT_COMMITMENT
	''' <summary>
	''' One definition per enum value, in enum order. Its Field name is what GetFieldName and
	''' GetFieldIndex use, and its Query value is what LoadData reads to choose the load group for a
	''' field.
	''' </summary>
	Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = New DataItemFieldDefinition() _
		{New DataItemFieldDefinition("DOCTYPE", ItemDataTypes.dtString, Nothing, "", "", 0, True, -4, True, False) _
			, New DataItemFieldDefinition("DOCNUM", ItemDataTypes.dtInteger, Nothing, "", "", 0, True, 0, True, False) _
			, New DataItemFieldDefinition("REFNO", ItemDataTypes.dtInteger, Nothing, "", "", 0, True, 0, True, False) _
			, New DataItemFieldDefinition("NOMINAL", ItemDataTypes.dtString, Nothing, "", "", 0, True, -12, False, False) _
			, New DataItemFieldDefinition("ACCOUNT", ItemDataTypes.dtString, Nothing, "", "", 0, True, -12, False, False) _
			, New DataItemFieldDefinition("COMMITVAL", ItemDataTypes.dtDecimal, Nothing, "", "", 1, True, 0, False, False) _
			, New DataItemFieldDefinition("LEDGER", ItemDataTypes.dtString, Nothing, "", "", 1, True, -12, False, False) _
			, New DataItemFieldDefinition("PERIOD", ItemDataTypes.dtString, Nothing, "", "", 1, True, -4, False, False) _
			, New DataItemFieldDefinition("YEARCODE", ItemDataTypes.dtString, Nothing, "", "", 1, True, -10, False, False) _
			, New DataItemFieldDefinition("NOMINALID", ItemDataTypes.dtInteger, Nothing, "NOMINAL_ID", "NOMINAL_ID", 0, True, 0, False, False)}

        Protected Overrides Sub LoadData(index As Integer)

            ' New or unavailable items have no stored row to fetch, so loading is skipped.
            If (TheCurrentState = DataStates.PSFDS_NEW) OrElse (TheCurrentState = DataStates.PSFDS_UNAVAILABLE) Then
                Return
            End If

            ' No row can be selected without a key, so the item is treated as new instead of being
            ' queried.
            If (Not KeyHasBeenSet()) Then

                '-- We need the key
                TheCurrentState = DataStates.PSFDS_NEW
                Return
            End If

            Try
                Dim queryBit As Integer = MyFieldDefinitions(index).Query
                ' A Query value of zero or less means the field needs no fetch once the state has
                ' been tested; before that, group 1 is loaded so that the read also establishes
                ' whether the row exists.
                If (queryBit <= 0) Then
                    If (TheStateHasBeenTested) Then
                        Return
                    Else
                        queryBit = 1
                    End If
                End If

                ' The query reads at most one row without table locks, filtered first by company
                ' and then by the key built in SetKeyFromData; OnLoadData runs it for the chosen
                ' group.
                Using sql As MelretixSqlHelper = New MelretixSqlHelper(TheDatabase)

                    sql.AddStatement()
                    sql.NoTableLocks = True
                    sql.AddTable("[M_COMMITMENTS]")
                    sql.SetLimit(1)
                    sql.AddCompanyPredicate(TheCompany)
                    sql.AddStatementPredicate(TheKey)

                    OnLoadData(queryBit, sql)
                End Using

            Catch ex As Exception

                ' Any failure is traced and leaves the item in the error state instead of
                ' propagating to the caller.
                CUtils.TraceException(ex)
                TheCurrentState = DataStates.PSFDS_ERROR

            End Try

        End Sub

	Protected Overrides Sub SetKeyFromData()

            ' A key is built only when REFNO has a value; otherwise TheKey is emptied,
            ' KeyHasBeenSet fails, and LoadData marks the item as new.
            If FieldHasValue(FieldIndices.ciRefNo) Then

                ' Example: doc number 12, ref number 3, nominal id 7 and no account give the
                ' quoted doc type clause followed by AND [DOCNUM]=12 AND [REFNO]=3 AND
                ' [NOMINAL_ID]=7. Text values go through QuoteForSQL, while the integers are
                ' inserted as plain numbers.
                TheKey = CStr(String.Format("[DOCTYPE]={0} AND [DOCNUM]={1} AND [REFNO]={2}",
                    CObj(CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciDocType))),
                    CObj(FieldValueAsInteger(FieldIndices.ciDocNum)),
                    CObj(FieldValueAsInteger(FieldIndices.ciRefNo))))

                If FieldHasValue(FieldIndices.ciAccount) Then
                    TheKey = TheKey & " AND [ACCOUNT]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciAccount))
                End If

                ' The nominal id takes priority when it is present; only without it does the key
                ' fall back to the quoted NOMINAL code.
                If FieldHasValue(FieldIndices.ciNominalId) Then
                    TheKey = TheKey & " AND [NOMINAL_ID]=" & FieldValueAsString(FieldIndices.ciNominalId)
                Else
                    TheKey = TheKey & " AND [NOMINAL]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciNominal))
                End If
            Else
                TheKey = String.Empty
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
		Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
			' Out-of-range indexes return the placeholder "??" rather than throwing.
			If (fieldIndex < 0) OrElse (fieldIndex >= PSFCI_Commitment.FieldCount) Then
				Return "??"
			End If

			Return MyFieldDefinitions(fieldIndex).Field

		End Function

		Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer

			' Linear, case-insensitive ordinal match on the field name; -1 means there is no such
			' field.
			For fieldIdx As Integer = 0 To PSFCI_Commitment.FieldCount - 1
				If (String.Compare(MyFieldDefinitions(fieldIdx).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0) Then
					Return fieldIdx
				End If
			Next

			Return -1

		End Function

		Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean

			' Unknown indexes are reported as read-only, so callers do not try to write to them.
			If (fieldIndex < 0) OrElse (fieldIndex >= PSFCI_Commitment.FieldCount) Then
				Return True
			End If

			Return MyFieldDefinitions(fieldIndex).Readonly

		End Function

		Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes

			' Unknown indexes fall back to the string type.
			If (fieldIndex < 0) OrElse (fieldIndex >= PSFCI_Commitment.FieldCount) Then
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
