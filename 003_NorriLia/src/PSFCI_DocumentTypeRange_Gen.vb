' Holds the static schema for the document-type range item: six field definitions whose array
' order gives each field's index, plus shared helpers. The helpers look up a field's name, index,
' read-only flag and type by position. FieldIndices must list the same fields in the same order,
' and FieldCount must equal the array length, because every helper checks bounds against
' FieldCount and then indexes the array directly. LoadData in the item reads each definition's
' Query value to decide which load query a field uses.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

<ComVisible(False)> Partial Public Class PSFCI_DocumentTypeRange
    Inherits MELRETIXDataItemBase

    'Class Specific Declarations
    Friend Const MyType As DataTypes = DataTypes.PSFDT_DOCTYPERANGE
    ''' <summary>
    ''' Array position is the field index: ID is 0 and COMMID is 5. Inserting or reordering an entry
    ''' means updating FieldIndices to match.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
        {New DataItemFieldDefinition("ID", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtInteger, _
                                     "", _
                                     Nothing, _
                                     Nothing, _
                                     0, True, 0, True, True), _
         New DataItemFieldDefinition("ACCESS", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtInteger, _
                                     "", _
                                     Nothing, _
                                     Nothing, _
                                     1, False, 0, True, False), _
         New DataItemFieldDefinition("FIRSTNUMBER", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtInteger, _
                                     "", _
                                     Nothing, _
                                     Nothing, _
                                     1, False, 0, False, False), _
         New DataItemFieldDefinition("NEXTNUMBER", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtInteger, _
                                     "", _
                                     Nothing, _
                                     Nothing, _
                                     1, True, 0, False, False), _
         New DataItemFieldDefinition("LASTNUMBER", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtInteger, _
                                     "", _
                                     Nothing, _
                                     Nothing, _
                                     1, False, 0, False, False), _
         New DataItemFieldDefinition("COMMID", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtInteger, _
                                     "", _
                                     Nothing, _
                                     Nothing, _
                                     2, True, 0, True, True)}

#Region "Class and Field Constants"
    <ComVisible(False)> Public Enum FieldIndices As Integer
        ciId = 0
        ciAccess = 1
        ciFirstNumber = 2
        ciNextNumber = 3
        ciLastNumber = 4
        ciCommId = 5
        ''' <summary>
        ''' FieldCount is a count sentinel, not a field, and equals the number of definitions above.
        ''' </summary>
        FieldCount = 6
    End Enum
#End Region

#Region "Class Accessor Functions/Properties"
    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property

    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    Public Shared Function GetFieldName(fieldIndex As Integer) As String
        ' An out-of-range index returns "??" instead of throwing, e.g. index 6 or -1.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return "??"
        End If
        Return MyFieldDefinitions(fieldIndex).Field
    End Function

    Public Shared Function GetFieldIndex(fieldName As String) As Integer
        For fieldIndex As Integer = 0 To FieldCount - 1
            ' The name match is ordinal and case-insensitive, so "nextnumber" returns 3. An
            ' unknown name returns -1.
            If String.Compare(MyFieldDefinitions(fieldIndex).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then Return fieldIndex
        Next
        Return -1
    End Function

    Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
        ' Out-of-range indices are reported as read-only.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return True
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function

    Public Shared Function GetFieldType(fieldIndex As Integer) As ItemDataTypes
        ' Out-of-range indices fall back to dtString.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return ItemDataTypes.dtString
        Return MyFieldDefinitions(fieldIndex).Type
    End Function

    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            ' Returns the same value as MyType.
            Return DataTypes.PSFDT_DOCTYPERANGE
        End Get
    End Property
#End Region

#Region "Instance Accessor Functions/Properties"
#End Region

End Class 'PSFCI_DocumentTypeRange
