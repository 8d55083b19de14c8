Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

<ComVisible(False)> Partial Public Class PSFCI_DocumentStatus
    Inherits MELRETIXDataItemBase

    'Class Specific Declarations
    Friend Const MyType As DataTypes = DataTypes.PSFDT_DOCSTATUS
    ''' <summary>
    ''' Entries must stay in FieldIndices order. Every accessor indexes this array by the enum
    ''' value, and FieldIndices.FieldCount must equal its length.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
        {New DataItemFieldDefinition("STATUS", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtString, _
                                     Nothing, _
                                     "POPSTATUS", _
                                     "POPSTATUS", _
                                     0, True, -10, True, False), _
         New DataItemFieldDefinition("TITLE", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtString, _
                                     Nothing, _
                                     String.Empty, _
                                     String.Empty, _
                                     1, False, 40, True, False), _
         New DataItemFieldDefinition("SETDETAILS", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtString, _
                                     Nothing, _
                                     String.Empty, _
                                     String.Empty, _
                                     1, False, -1, False, False), _
         New DataItemFieldDefinition("SETDOCUMENT", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtString, _
                                     Nothing, _
                                     String.Empty, _
                                     String.Empty, _
                                     1, False, -1, False, False), _
         New DataItemFieldDefinition("SETLINKED", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtString, _
                                     Nothing, _
                                     String.Empty, _
                                     String.Empty, _
                                     1, False, -1, False, False), _
         New DataItemFieldDefinition("AUTOPRINT", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtString, _
                                     Nothing, _
                                     String.Empty, _
                                     String.Empty, _
                                     1, False, -1, False, False), _
         New DataItemFieldDefinition("COMMITAMOUNT", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtString, _
                                     Nothing, _
                                     String.Empty, _
                                     String.Empty, _
                                     1, False, -1, False, False), _
         New DataItemFieldDefinition("FIXED", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtString, _
                                     Nothing, _
                                     String.Empty, _
                                     String.Empty, _
                                     1, False, -1, False, False), _
         New DataItemFieldDefinition("ADVANCE", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtString, _
                                     Nothing, _
                                     String.Empty, _
                                     String.Empty, _
                                     1, False, -4, False, False), _
         New DataItemFieldDefinition("STOCKLINK", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtString, _
                                     Nothing, _
                                     String.Empty, _
                                     String.Empty, _
                                     1, False, -4, False, False), _
         New DataItemFieldDefinition("DISPUTE", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtString, _
                                     Nothing, _
                                     String.Empty, _
                                     String.Empty, _
                                     1, False, 6, False, False), _
         New DataItemFieldDefinition("ACCRUE", _
                                     MELRETIXDataItemBase.ItemDataTypes.dtBoolean, _
                                     Nothing, _
                                     "ACCRUE_VALUE", _
                                     "ACCRUE_VALUE", _
                                     1, False, 0, False, False)}

#Region "Class and Field Constants"
    ''' <summary>
    ''' Inserting or removing a field shifts every later index. The list loader fills fields by
    ''' these names from fixed reader columns 0 to 10, so its column order must follow.
    ''' </summary>
    <ComVisible(False)> Public Enum FieldIndices As Integer
        ''' <summary>
        ''' Each index must match its entry's position in MyFieldDefinitions, so ciStatus at 0 reads
        ''' the "STATUS" definition. That entry is one of only two whose fourth and fifth arguments
        ''' are not String.Empty; the other is ACCRUE.
        ''' </summary>
        ciStatus = 0
        ciTitle = 1
        ''' <summary>
        ''' The entries for SETDETAILS through COMMITAMOUNT, indices 2 to 6, have identical
        ''' arguments apart from their names. If two of them were swapped in the array, nothing but
        ''' GetFieldName and GetFieldIndex would show it.
        ''' </summary>
        ciSetDetails = 2
        ciSetDocument = 3
        ciSetLinked = 4
        ciAutoPrint = 5
        ciCommitAmount = 6
        ciFixed = 7
        ''' <summary>
        ''' ciAdvance and ciStockLink are the only two definitions that pass -4 for their eighth
        ''' argument.
        ''' </summary>
        ciAdvance = 8
        ciStockLink = 9
        ''' <summary>
        ''' ciDispute at 10 is the last index within the reader columns 0 to 10 that the list loader
        ''' fills.
        ''' </summary>
        ciDispute = 10
        ''' <summary>
        ''' ciAccrue is the only dtBoolean definition. GetFieldType(11) returns dtBoolean, while
        ''' every other valid index returns dtString.
        ''' </summary>
        ciAccrue = 11
        ''' <summary>
        ''' FieldCount is a sentinel, not a field. It bounds all the range checks below.
        ''' </summary>
        FieldCount = 12
    End Enum
#End Region

#Region "Class Accessor Functions/Properties"
    ''' <summary>
    ''' Returns 12, the number of defined fields.
    ''' </summary>
    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            ' Under Option Strict the enum value widens implicitly to Integer. Every bound check
            ' and loop below reads this property, so adding a field means raising the sentinel
            ' along with the array.
            Return FieldIndices.FieldCount
        End Get
    End Property

    ''' <summary>
    ''' Arrays are reference types, so this hands out the shared MyFieldDefinitions array itself
    ''' rather than a copy. Any element change made through it is seen by all the shared functions.
    ''' </summary>
    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return MyFieldDefinitions
        End Get
    End Property

    ''' <summary>
    ''' Out-of-range indices give "??" rather than throwing. For example, GetFieldName(12)
    ''' returns "??".
    ''' </summary>
    Public Shared Function GetFieldName(fieldIndex As Integer) As String
        ' Both bounds are tested, so -1 and 12 each return "??". Without this check, either one
        ' would raise IndexOutOfRangeException on the array access.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
            Return "??"
        End If
        ' The result is the definition's first constructor argument. For example, GetFieldName(3)
        ' gives "SETDOCUMENT" and GetFieldName(11) gives "ACCRUE".
        Return MyFieldDefinitions(fieldIndex).Field
    End Function

    ''' <summary>
    ''' The match is case-insensitive, so "dispute" and "DISPUTE" both give 10. An unknown name
    ''' gives -1.
    ''' </summary>
    Public Shared Function GetFieldIndex(fieldName As String) As Integer
        ' This is a linear scan over the 12 definitions in index order, and it returns the first
        ' match. If two definitions shared a name, the later one could never be found by name.
        For fieldIndex As Integer = 0 To FieldCount - 1
            ' OrdinalIgnoreCase compares character codes without culture rules. A Nothing
            ' fieldName sorts before any non-null string, so Compare is nonzero for every entry
            ' and the loop falls through.
            If String.Compare(MyFieldDefinitions(fieldIndex).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then Return fieldIndex
        Next
        ' Passing this -1 straight on is harmless here: GetFieldName(-1) gives "??",
        ' IsFieldReadOnly(-1) gives True, and GetFieldType(-1) gives dtString.
        Return -1
    End Function

    ''' <summary>
    ''' This uses the same bounds as GetFieldName, so any index that GetFieldName reports as "??"
    ''' also reports as read-only.
    ''' </summary>
    Public Shared Function IsFieldReadOnly(fieldIndex As Integer) As Boolean
        ' Out-of-range indices are reported as read-only.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return True
        ' For a valid index this returns the Readonly flag of that index's definition unchanged.
        ' For example, IsFieldReadOnly(0) reads the flag of the "STATUS" entry.
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function

    ''' <summary>
    ''' Callers that map GetFieldIndex output straight into this function get dtString for an
    ''' unknown name, because the -1 falls into the guarded range.
    ''' </summary>
    Public Shared Function GetFieldType(fieldIndex As Integer) As ItemDataTypes
        ' Out-of-range indices fall back to dtString.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return ItemDataTypes.dtString
        ' For a valid index this returns the definition's Type. Only index 11 gives dtBoolean.
        Return MyFieldDefinitions(fieldIndex).Type
    End Function

    ''' <summary>
    ''' Must agree with MyType. Both name PSFDT_DOCSTATUS.
    ''' </summary>
    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            ' The value is written as a literal rather than read from MyType, so editing one of
            ' the two leaves the other unchanged.
            Return DataTypes.PSFDT_DOCSTATUS
        End Get
    End Property
#End Region

#Region "Instance Accessor Functions/Properties"
#End Region

End Class 'PSFCI_DocumentStatus
