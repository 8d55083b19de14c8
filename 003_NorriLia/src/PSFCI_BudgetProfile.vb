Imports NorriLiaPrivate

''' <summary>
''' Budget Model Definition
''' </summary>

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCI_BudgetProfile
    Inherits MELRETIXDataItemBase

#Region "Declarations"


    ''' <summary>
    ''' The data type that this item implements
    ''' </summary>

    Friend Const MyType As NorriLia.DataTypes = NorriLia.DataTypes.PSFDT_BUDGETPROFILE

    ''' <summary>
    ''' Constants that define the fields in this item
    ''' </summary>

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum FieldIndices
        ''' <summary>
        ''' The order of these values must match MyFieldDefinitions. FieldCount stays last and
        ''' is not a field.
        ''' </summary>
        ciProfile
        ciTitle
        ciEntryMode
        FieldCount
    End Enum

    ''' <summary>
    ''' Collection of field definitions. 
    ''' </summary>

    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
     {New DataItemFieldDefinition("PROFILE", ItemDataTypes.dtString, "", "", "", 0, True, -12, True, False), _
      New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, "", "", "", 1, False, 40, True, False), _
      New DataItemFieldDefinition("ENTRYMODE", ItemDataTypes.dtString, "", "", "", 1, False, -1, False, False)}


#End Region

#Region "Object initialisation"
    Public Sub New()
        MyBase.New()
    End Sub


#End Region

#Region "Data Handling Functions"

    ''' <summary>
    ''' custom data load
    ''' </summary>
    ''' <param name="index">The index to use</param>
    Protected Overrides Sub LoadData(ByVal index As Integer)
        ' A new or unavailable item has no stored row to read.
        If TheCurrentState = NorriLia.DataStates.PSFDS_NEW OrElse TheCurrentState = NorriLia.DataStates.PSFDS_UNAVAILABLE Then
            Exit Sub
        End If
        ' With no profile key the item is treated as new.
        If Not KeyHasBeenSet Then
            TheCurrentState = NorriLia.DataStates.PSFDS_NEW
            Exit Sub
        End If

        Try
            ' The key field has query group zero. It triggers a group 1 read only while
            ' existence is still untested.
            Dim nQueryType As Integer = MyFieldDefinitions(index).Query
            If nQueryType <= 0 Then
                If TheStateHasBeenTested Then Exit Sub
                nQueryType = 1
            End If

            Using SqlBuilder As New MelretixSqlHelper(TheDatabase)
                SqlBuilder.AddStatement()

                SqlBuilder.NoTableLocks = True
                SqlBuilder.AddTable("[M_BUDPROFILE]")
                ' The profile is the key, so at most one row is expected.
                SqlBuilder.SetLimit(1)

                SqlBuilder.AddStatementPredicate(TheKey)

                OnLoadData(nQueryType, SqlBuilder)

            End Using

        Catch ex As Exception
            ' Errors are traced, not rethrown, and leave the item in the error state.
            CUtils.TraceException(ex)
            TheCurrentState = NorriLia.DataStates.PSFDS_ERROR
        End Try

    End Sub

    Protected Overrides Sub SetKeyFromData()
        If FieldHasValue(FieldIndices.ciProfile) Then

            ' For example, profile STD gives [PROFILE]= followed by the quoted STD.
            TheKey = "[PROFILE]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciProfile))

        Else
            ' An empty key makes the next LoadData mark the item as new.
            TheKey = String.Empty
        End If
    End Sub

#End Region

#Region "Scanned property handlers"

    ''' <summary>
    ''' Object's count of fields
    ''' </summary>
    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            ' Four enum names minus the FieldCount marker gives 3 fields.
            Return [Enum].GetNames(GetType(FieldIndices)).Length - 1
        End Get
    End Property

    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    ''' <summary>
    ''' Return a field's name by index
    ''' </summary>
    ''' <param name="fieldIndex">index</param>
    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        ' An out-of-range index returns "??" instead of throwing.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return "??"
        Return MyFieldDefinitions(fieldIndex).Field
    End Function

    ''' <summary>
    ''' Return a field's index by name
    ''' </summary>
    ''' <param name="fieldName">name to request index of</param>
    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        For index As Integer = 0 To FieldCount - 1
            ' Names match without regard to case. An unknown name gives -1.
            If String.Compare(MyFieldDefinitions(index).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return index
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Is the field identified by its index readonly?
    ''' </summary>
    ''' <param name="fieldIndex">The index</param>
    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' An out-of-range index counts as read-only.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return True
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function

    ''' <summary>
    ''' Return a data item defined datatype
    ''' </summary>
    ''' <param name="fieldIndex">The index of the field you are interested in</param>
    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        ' An out-of-range index is reported as a string field.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return ItemDataTypes.dtString
        Return MyFieldDefinitions(fieldIndex).Type
    End Function

    ''' <summary>
    ''' Scanned property from DataItemBase class
    ''' </summary>
    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return DataTypes.PSFDT_BUDGETPROFILE
        End Get
    End Property


#End Region

End Class
