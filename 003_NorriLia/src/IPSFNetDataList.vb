Imports System.ComponentModel

''' <summary>
''' Common contract for lists of data items; inherits IDisposable, so each list must be disposed.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False), Description("Common interface to all PSF data lists.")> _
Public Interface IPSFNetDataList
    Inherits IDisposable
    ''' <summary>
    ''' ClearAll differs from MarkAllDeleted, which marks the items rather than emptying the list.
    ''' </summary>
    Sub ClearAll()
    Sub Compact()
    ''' <summary>
    ''' Only the fields named in fieldList are copied into the DataTable.
    ''' </summary>
    Function CopyToDataTable(fieldList() As String) As DataTable
    ''' <param name="fieldName">Case insensitive name of field whose value is searched for.</param>
    ''' <param name="fieldValue">Value to search for in data.</param>
    Function FindItem(ByVal fieldName As String, ByVal fieldValue As Object) As IPSFNetDataItem
    ''' <param name="fieldIndex">1-based honest to goodness index of data field whose value is searched for.</param>
    ''' <param name="fieldValue">Value to search for in data.</param>
    Function FindItem(ByVal fieldIndex As Integer, ByVal fieldValue As Object) As IPSFNetDataItem
    ''' <param name="fieldName">Case insensitive name of field whose value is searched for.</param>
    ''' <param name="fieldValue">Value to search for in data.</param>
    Function FindItemIndex(ByVal fieldName As String, ByVal fieldValue As Object) As Integer
    ''' <param name="fieldIndex">1-based honest to goodness index of data field whose value is searched for.</param>
    ''' <param name="fieldValue">Value to search for in data.</param>
    Function FindItemIndex(ByVal fieldIndex As Integer, ByVal fieldValue As Object) As Integer
    ''' <param name="flagIndex">Index of the Fx flag whose value is to be returned.</param>
    Function Fx(ByVal flagIndex As Integer) As Boolean
    ''' <param name="flagIndex">1-based honest to goodness index of Fx flag whose value is to be set.</param>
    ''' <param name="value">Boolean value to assign to the given Fx flag.</param>
    Sub SetFx(ByVal flagIndex As Integer, ByVal value As Boolean)
    ''' <param name="index">List index of the given data item.</param>
    Function Item(ByVal index As Integer) As IPSFNetDataItem
    ''' <summary>Returns the Key value corresponding to the the given List index and Key Index of the current data list. </summary>
    Function ItemKeyValue(ByVal listIndex As Integer, ByVal keyIndex As Integer) As Object
    ''' <param name="index">List index of the given data item.</param>
    Function ItemModified(ByVal index As Integer) As Boolean
    ''' <param name="index">List index of the given data item.</param>
    Function ItemState(ByVal index As Integer) As DataStates
    ''' <summary>
    ''' Takes a list-level field index.
    ''' </summary>
    Function FieldName(ByVal index As Integer) As String
    Sub LoadAll()
    Sub MarkAllDeleted()
    ''' <summary>
    ''' NewItemCount is read-only.
    ''' </summary>
    ReadOnly Property NewItemCount() As Integer
    ''' <summary>
    ''' Observable is returned as a non-generic IEnumerable.
    ''' </summary>
    ReadOnly Property Observable() As System.Collections.IEnumerable
    ''' <param name="index">List index of the given data item.</param>
    Sub RemoveItem(ByVal index As Integer)
    ''' <summary>
    ''' Requery is separate from Reset and Resynch.
    ''' </summary>
    Sub Requery()
    Sub Reset()
    Sub Resynch()
    ''' <summary>
    ''' Unlike IPSFNetDataItem, there is no HasSession, so the session cannot be checked from here.
    ''' </summary>
    WriteOnly Property Session() As IPSFSession
    ''' <param name="index">List index of the given data item.</param>
    Function AddNewAt(ByVal index As Integer) As IPSFNetDataItem
    ''' <summary>
    ''' AddNew is the end-of-list form of AddNewAt.
    ''' </summary>
    Function AddNew() As IPSFNetDataItem
    ''' <summary>
    ''' Append takes a single item, or a whole list in the overload below.
    ''' </summary>
    Sub Append(ByVal dataItem As IPSFNetDataItem)
    ''' <param name="index">List index of the given data item.</param>
    Sub Insert(ByVal dataItem As IPSFNetDataItem, ByVal index As Integer)
    ''' <summary>
    ''' GetEnumerator is declared here without inheriting IEnumerable.
    ''' </summary>
    Function GetEnumerator() As System.Collections.IEnumerator
    Sub Append(ByVal dataList As IPSFNetDataList)
    ''' <summary>
    ''' Owner is read-only, as on IPSFNetDataItem.
    ''' </summary>
    ReadOnly Property Owner() As IPSFNetDataItem
    ReadOnly Property Count() As Integer
    WriteOnly Property Key() As String
    WriteOnly Property Order() As String
    Property PreCache() As Boolean
    ReadOnly Property Modified() As Boolean
    ReadOnly Property DataChanged() As Boolean
    Property FromHold() As Boolean
    ReadOnly Property DataType() As DataTypes
    Property SecurityFilter() As SecurityAccessFilter
    Property MaxSize() As Integer

End Interface
