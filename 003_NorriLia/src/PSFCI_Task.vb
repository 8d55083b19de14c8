''' <summary>
''' A single task record, always read from the MELRETIX_TASKS table in the PSFSYSTEM database
''' rather than from the item's own database.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class PSFCI_Task
    Inherits MELRETIXDataItemBase

    Public Sub New()
        MyBase.New()
    End Sub


    '*** Field Enumerations ***
    '**************************
    ''' <summary>
    ''' Enumerations to identify which field we are accessing for a Task Item
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> Public Enum FieldIndices
        ''' <summary>
        ''' The order here must match MyFieldDefinitions, because each enum value indexes that
        ''' array. FieldCount must stay last.
        ''' </summary>
        ciId
        ciUserId
        ciTaskDate
        ciText
        ciHyperlink
        FieldCount
    End Enum

    '*** Fields ***
    '**************
    Friend Const MyType As DataTypes = DataTypes.PSFDT_TASK

    ''' <summary>
    ''' ID is in query group 0. Every other field is in group 1, so reading any of them loads
    ''' the whole row.
    ''' </summary>
    Friend Shared MyFieldDefinitions As DataItemFieldDefinition() = New DataItemFieldDefinition(FieldIndices.FieldCount - 1) {
            New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "", "", "", 0, True, 0, True, True),
            New DataItemFieldDefinition("USERID", ItemDataTypes.dtString, "", "", "", 1, True, 24, True, False),
            New DataItemFieldDefinition("TASKDATE", ItemDataTypes.dtDate, "", "", "", 1, True, 0, False, False),
            New DataItemFieldDefinition("TEXT", ItemDataTypes.dtString, "", "", "", 1, False, 50, False, False),
            New DataItemFieldDefinition("HYPERLINK", ItemDataTypes.dtString, "", "", "", 1, False, 128, False, False)
            }


    '*** Properties ***
    '******************
    Private Shared ReadOnly Property FieldDefinitions As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    Public Shared ReadOnly Property FieldCount As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property

    '*** Methods ***
    '***************
    ''' <summary>
    ''' Work out the index to the field name given.
    ''' </summary>
    ''' <param name="fieldIndex"></param>
    ''' <returns>The field name</returns>
    Public Shared Function GetFieldName(fieldIndex As Integer) As String
        ' An out-of-range index returns "??" instead of throwing.
        If CInt(fieldIndex) < 0 OrElse CInt(fieldIndex) >= FieldCount Then
            Return "??"
        End If
        Return MyFieldDefinitions(fieldIndex).Field
    End Function

    ''' <summary>
    ''' Work out the index to the field name given.
    ''' </summary>
    ''' <param name="fieldName"></param>
    ''' <returns>The field index or -1 if there is no field with that name</returns>
    Public Shared Function GetFieldIndex(fieldName As String) As Integer
        For I = 0 To FieldCount - 1
            ' The match is ordinal and case-insensitive. An unknown name returns -1.
            If String.Compare(MyFieldDefinitions(I).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return I
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Is this a read only field.
    ''' </summary>
    ''' <param name="fieldIndex"></param>
    ''' <returns>True if the file is read only</returns>
    Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
        ' An out-of-range index is reported as read-only.
        If CInt(fieldIndex) < 0 OrElse CInt(fieldIndex) >= FieldCount Then
            Return True
        End If
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function

    ''' <summary>
    ''' Get the field data type.
    ''' </summary>
    ''' <param name="fieldIndex"></param>
    ''' <returns>The data type</returns>
    Public Shared Function GetFieldType(fieldIndex As Integer) As ItemDataTypes
        ' An out-of-range index is reported as a string field.
        If CInt(fieldIndex) < 0 OrElse CInt(fieldIndex) >= FieldCount Then
            Return ItemDataTypes.dtString
        End If
        Return MyFieldDefinitions(fieldIndex).Type
    End Function

    Public Shared ReadOnly Property ItemDataType As DataTypes
        Get
            Return MyType
        End Get
    End Property

    Protected Overrides Sub LoadData(index As Integer)
        ' New or unavailable items have no row to read.
        If TheCurrentState = DataStates.PSFDS_NEW OrElse TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then
            '*** Nothing to load ***
            '***********************
            Exit Sub
        End If

        ' Without an ID the task is treated as new rather than queried.
        If Not KeyHasBeenSet Then
            ' Nothing to load on
            TheCurrentState = DataStates.PSFDS_NEW
            Exit Sub
        End If

        Try
            Dim Query As Integer = MyFieldDefinitions(index).Query
            ' ID is in group 0, so it triggers a group 1 load only if the state has not yet
            ' been tested.
            If Query <= 0 Then
                ' No fields to query on - check to see if we need to load the record
                If TheStateHasBeenTested Then
                    Exit Sub
                End If
                ' Load by default
                Query = 1
            End If

            ' The database name is fixed here, unlike stock types, which use the item's own
            ' database.
            Using SqlStmt As New MelretixSqlHelper("PSFSYSTEM")
                ' Set the key
                SqlStmt.AddStatement()
                SqlStmt.NoTableLocks = True
                SqlStmt.AddTable("[MELRETIX_TASKS]")
                SqlStmt.SetLimit(1)
                SqlStmt.AddStatementPredicate(TheKey)
                OnLoadData(Query, SqlStmt)
            End Using

        Catch Ex As Exception
            CUtils.TraceException(Ex)
            ' A failed load leaves the task in the error state rather than throwing.
            TheCurrentState = DataStates.PSFDS_ERROR
        End Try
    End Sub


    Protected Overrides Sub SetKeyFromData()
        ' Only ID can key a task. Without one the key is empty and LoadData marks the item as
        ' new.
        If FieldHasValue(FieldIndices.ciId) Then
            TheKey = "[ID]=" & FieldValueAsString(FieldIndices.ciId)
        Else
            TheKey = String.Empty
        End If
    End Sub

End Class
