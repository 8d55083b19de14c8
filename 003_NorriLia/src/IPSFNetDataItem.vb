Imports System.ComponentModel

''' <summary>
''' Common contract for single records; inherits IDisposable, so each item must be disposed.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False), Description("Common interface to all PSF data items.")> _
Public Interface IPSFNetDataItem
    Inherits IDisposable
    ''' <summary>
    ''' Copies the given item's data into this one.
    ''' </summary>
    Sub CopyData(ByVal dataItem As IPSFNetDataItem)
    ReadOnly Property DataType() As DataTypes
    ''' <summary>
    ''' State can be set, not only read.
    ''' </summary>
    Property State() As DataStates
    ''' <param name="fieldName">Case-insensitive name of the field to be initialised.</param>
    ''' <param name="value">Value to initialise field to.</param>
    Sub InitValue(ByVal fieldName As String, ByVal value As Object)
    ''' <param name="fieldIndex">1-based honest to goodness index of data field.</param>
    ''' <param name="value">Value to initialise field to.</param>
    Sub InitValue(ByVal fieldIndex As Integer, ByVal value As Object)
    ''' <param name="fieldName">Case-insensitive name of the field to be initialised.</param>
    ''' <param name="value">Value to initialise field to.</param>
    Sub ISV(ByVal fieldName As String, ByVal value As Object)
    ''' <param name="fieldIndex">1-based honest to goodness index of data field.</param>
    ''' <param name="value">Value to initialise field to.</param>
    Sub ISV(ByVal fieldIndex As Integer, ByVal value As Object)
    ''' <summary>
    ''' LoadAll loads the rest of the data.
    ''' </summary>
    Sub LoadAll()
    ''' <summary>
    ''' Marks the item deleted; the state changes, not the stored record.
    ''' </summary>
    Sub MarkDeleted()
    ''' <param name="fieldIndex">1-based honest to goodness index of field name.</param>
    ReadOnly Property OriginalValue(ByVal fieldIndex As Integer) As Object
    ''' <param name="field">Case-insensitive name of the field whose value is to be returned.</param>
    ReadOnly Property OriginalValue(ByVal [field] As String) As Object
    ''' <summary>Set the key value to be used when saving the latest values to the data model.</summary>
    ''' <param name="key">Unique key value to be used in subsequent save operations.</param>
    Sub SetKey(ByVal key As String)
    ''' <summary>Set the value of the given data field.</summary>
    ''' <param name="fieldIndex">1-based honest to goodness index of data field.</param>
    ''' <param name="value">Value to assign to the given data field.</param>
    Sub SetValue(ByVal fieldIndex As Integer, ByVal value As Object)
    ''' <summary>Set the value of the given field.</summary>
    ''' <param name="field">Case-insensitive name of the field whose value is to be set.</param>
    ''' <param name="value">Value to assign to the given data field.</param>
    Sub SetValue(ByVal [field] As String, ByVal value As Object)
    ''' <param name="field">Case-insensitive name of the field whose value is to be returned.</param>
    ReadOnly Property Value(ByVal [field] As String) As Object
    ''' <summary>Return the value from the data structure for the given field index.</summary>
    ''' <param name="fieldIndex">1-based honest to goodness index of data field.</param>
    ReadOnly Property Value(ByVal fieldIndex As Integer) As Object
    ''' <summary>
    ''' The String overload takes a field name, matching the String overloads of Value and SetValue.
    ''' </summary>
    Function ValueHasChanged(ByVal fieldIndex As String) As Boolean
    Function ValueHasChanged(ByVal fieldIndex As Integer) As Boolean
    ReadOnly Property Version() As String
    Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem
    Function AssocList(ByVal typeOfData As DataTypes) As IPSFNetDataList
    ''' <summary>
    ''' Field indexes are 1-based, so for FieldCount 5 the valid indexes are 1 to 5, not 0 to 4.
    ''' </summary>
    ReadOnly Property FieldCount() As Integer
    Function FieldName(ByVal fieldIndex As Integer) As String
    ''' <summary>
    ''' DataChanged and Modified are separate properties.
    ''' </summary>
    ReadOnly Property DataChanged() As Boolean
    ReadOnly Property Modified() As Boolean
    ''' <param name="index">Case-insensitive index value of the given field whose validity as a part of a unique key value is to be tested.</param>
    Overloads Function IsNewValue(ByVal index As String) As Boolean
    ''' <param name="index">1-based honest to goodness index of data field whose validity as apart of a unique key value is to be tested.</param>
    Overloads Function IsNewValue(ByVal index As Integer) As Boolean
    ''' <param name="index">1-based honest to goodness index of data field whose value will be reset back to its original value.</param>
    Sub ResetValue(ByVal index As Integer)
    ''' <param name="index">Case-insensitive value name whose value will be reset back to its original value.</param>
    Sub ResetValue(ByVal index As String)
    ''' <summary>
    ''' ResetAll is the all-fields form of ResetValue.
    ''' </summary>
    Sub ResetAll()
    Sub Resynch()
    ''' <summary>
    ''' Session is write-only; use HasSession to test whether one has been set.
    ''' </summary>
    WriteOnly Property Session() As IPSFSession
    ReadOnly Property HasSession As Boolean
    Property Validated() As Boolean
    ''' <summary>
    ''' Owner is read-only and typed as a data item.
    ''' </summary>
    ReadOnly Property Owner() As IPSFNetDataItem
    Property FromHold() As Boolean

    ''' <summary>
    ''' Overloads Equals with an Object parameter.
    ''' </summary>
    Overloads Function Equals(value As Object) As Boolean

End Interface
