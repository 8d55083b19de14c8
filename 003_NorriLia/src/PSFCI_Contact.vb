' Represents one contact row, identified by LOCATION and CONTACTCODE, as a data item on
' MELRETIXDataItemBase. SetKeyFromData writes a WHERE fragment into TheKey, and LoadData uses it
' to fetch one row from the table that TableName resolves for TBL_CONT. The item also supplies its
' associated location item through AssocItem and caches it in m_Location. That cache is dropped
' whenever the data is cleared or either key field is set, so the next request resolves the
' location again. The shared functions at the end look up field names, indexes, types and
' read-only flags from MyFieldDefinitions.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class PSFCI_Contact

	Inherits MELRETIXDataItemBase

	<ComVisible(False)>
	Enum FieldIndices
		''' <summary>
		''' Enum values index MyFieldDefinitions, so both must stay in the same order; FieldCount
		''' comes out as 10.
		''' </summary>
		ciLocation = 0
		ciContactCode
		ciDepartment
		ciEmail
		ciFaxNo
		ciForenames
		ciOffice
		ciPersonTitle
		ciSurname
		ciTelephone
		FieldCount
	End Enum

	Friend Const MyType As DataTypes = DataTypes.PSFDT_CONTACT
	''' <summary>
	''' Each definition matches the enum entry at the same position; LoadData reads its Query value
	''' to choose which group of columns to fetch.
	''' </summary>
	Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = New DataItemFieldDefinition() _
		{New DataItemFieldDefinition("LOCATION", ItemDataTypes.dtString, Nothing, "", "", 0, True, -14, True, True) _
			, New DataItemFieldDefinition("CONTACTCODE", ItemDataTypes.dtString, Nothing, "", "", 0, True, -12, True, False) _
			, New DataItemFieldDefinition("DEPARTMENT", ItemDataTypes.dtString, Nothing, "", "", 1, False, 40, False, False) _
			, New DataItemFieldDefinition("EMAIL", ItemDataTypes.dtString, Nothing, "", "", 2, False, 60, False, False) _
			, New DataItemFieldDefinition("FAXNO", ItemDataTypes.dtString, Nothing, "", "", 2, False, 32, False, False) _
			, New DataItemFieldDefinition("FORENAMES", ItemDataTypes.dtString, Nothing, "", "", 1, False, 40, False, False) _
			, New DataItemFieldDefinition("OFFICE", ItemDataTypes.dtString, Nothing, "", "", 2, False, 30, False, False) _
			, New DataItemFieldDefinition("PERSONTITLE", ItemDataTypes.dtString, Nothing, "", "", 1, False, 6, False, False) _
			, New DataItemFieldDefinition("SURNAME", ItemDataTypes.dtString, Nothing, "", "", 1, False, 30, False, False) _
			, New DataItemFieldDefinition("TELEPHONE", ItemDataTypes.dtString, Nothing, "", "", 2, False, 32, False, False)}

#Region "Class Level Data"
        ''' <summary>
        ''' Cached associated location item. AssocItem fills it, and the clear and value-set
        ''' handlers below release it.
        ''' </summary>
        Private m_Location As IPSFNetDataItem

#End Region

    Protected Overrides Sub LoadData(index As Integer)

            ' Items that are new or unavailable have no row to read.
            If (TheCurrentState = DataStates.PSFDS_NEW) OrElse (TheCurrentState = DataStates.PSFDS_UNAVAILABLE) Then
                Return
            End If

            ' No contact row can be selected without a key, so the item becomes new instead.
            If (Not KeyHasBeenSet()) Then

                '-- We need the key
                TheCurrentState = DataStates.PSFDS_NEW
                Return
            End If

            Try
                Dim queryBit As Integer = MyFieldDefinitions(index).Query
                ' Fields with no query group are skipped once the state is known; otherwise group
                ' 1 is loaded so that the read also tests whether the contact exists.
                If (queryBit <= 0) Then
                    If (TheStateHasBeenTested) Then
                        Return
                    Else
                        queryBit = 1
                    End If
                End If

                ' Single-row, lock-free query filtered only by TheKey; unlike the commitment item,
                ' no company predicate is added here.
                Using sql As MelretixSqlHelper = New MelretixSqlHelper(TheDatabase)

                    sql.AddStatement()
                    sql.NoTableLocks = True
                    sql.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_CONT))
                    sql.SetLimit(1)
                    sql.AddStatementPredicate(TheKey)

                    OnLoadData(queryBit, sql)
                End Using

            Catch ex As Exception

                ' Errors are traced and put the item into the error state.
                CUtils.TraceException(ex)
                TheCurrentState = DataStates.PSFDS_ERROR

            End Try

        End Sub

	Protected Overrides Sub SetKeyFromData()

            ' Both key parts are quoted with QuoteForSQL. The key is built whenever LOCATION has a
            ' value, even if CONTACTCODE is still empty.
            If FieldHasValue(FieldIndices.ciLocation) Then '0

                TheKey = String.Format("[LOCATION]={0} AND [CONTACTCODE]={1}",
                        CObj(CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciLocation))),
                        CObj(CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciContactCode))))

            Else
                ' An empty key makes LoadData treat the item as new.
                TheKey = String.Empty
            End If

        End Sub

#Region "New Event Handlers"
        '-----------------------------
        '--    Clear out associated object references
        '--    Call: When this object 
        '--    Returns:
        '-----------------------------
        Private Sub PSFCI_Contact_OnClearData(Sender As Object, e As EventArgs) Handles Me.DataCleared
            ' Drops the cached location so that cleared data cannot hand back the location of the
            ' previous contact.
            FreeObject(m_Location)
        End Sub

#End Region

#Region "Override Methods and Properties"
        '-----------------------------
        '--    Return a reference to a data item to which we are associated
        '--    Call: Whenever we require access to our associated objects
        '--    Returns: A reference to a IPSFNetDataItem object
        '-----------------------------

        '-----------------------------
        Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem

            ' Location requests go through GetLocationDataItem with the cached m_Location, the
            ' current app mode and 0; every other type is left to the base class.
            Select Case typeOfData
                Case DataTypes.PSFDT_LOCATION
                    Return GetLocationDataItem(m_Location, TheAppMode, 0)
                Case Else
                    Return MyBase.AssocItem(typeOfData)
            End Select
        End Function

        Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles Me.ValueSet

            ' Changing either key field makes the cached location stale, so the next AssocItem
            ' call resolves it afresh.
            Select Case CType(e.FieldIndex, PSFCI_Contact.FieldIndices)
                Case PSFCI_Contact.FieldIndices.ciLocation, PSFCI_Contact.FieldIndices.ciContactCode
                    FreeObject(m_Location)
            End Select
        End Sub

#End Region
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
		' Out-of-range indexes yield "??".
		If (fieldIndex < 0) OrElse (fieldIndex >= PSFCI_Contact.FieldCount) Then
			Return "??"
		End If

		Return MyFieldDefinitions(fieldIndex).Field

	End Function

	Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer

		' Case-insensitive ordinal search; returns -1 when no definition matches.
		For fieldIdx As Integer = 0 To PSFCI_Contact.FieldCount - 1
			If (String.Compare(MyFieldDefinitions(fieldIdx).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0) Then
				Return fieldIdx
			End If
		Next

		Return -1

	End Function

	Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean

		' Unknown indexes count as read-only.
		If (fieldIndex < 0) OrElse (fieldIndex >= PSFCI_Contact.FieldCount) Then
			Return True
		End If

		Return MyFieldDefinitions(fieldIndex).Readonly

	End Function

	Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes

		' Unknown indexes are typed as strings.
		If (fieldIndex < 0) OrElse (fieldIndex >= PSFCI_Contact.FieldCount) Then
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
