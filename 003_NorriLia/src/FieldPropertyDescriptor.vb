' Exposes one field of a data item as a property to PropertyDescriptor consumers such as a
' property grid, with the field picked by its index. The get, set and reset calls each cast the
' component to IPSFNetDataItem and forward to that item's indexed member, passing the index stored
' here. Serialization is wanted for every field of a new item, but only for changed fields of any
' other item.
Option Strict On
Option Explicit On

Imports System.ComponentModel

''' -----------------------------------------------------------------------------
''' Project	 : NorriLia
''' Class	 : FieldPropertyDescriptor
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This class is used to describe properties of a data item to a propery 
''' grid.
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class FieldPropertyDescriptor
    Inherits PropertyDescriptor

#Region "Public Methods"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This New method creates a instance of this class describing one field
    ''' of a data item.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal fieldIndex As Integer, ByVal fieldName As String, ByVal itemType As Type, ByVal fieldType As Type)

        ' Nothing is passed as the attribute array, so the descriptor carries no attributes and
        ' fieldName becomes its Name.
        MyBase.New(fieldName, Nothing)

        _itemType = itemType
        _fieldType = fieldType
        _fieldIndex = fieldIndex

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Readonly index of the fiel being described by this descriptor.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property FieldIndex() As Integer
        Get
            Return _fieldIndex
        End Get
    End Property

#End Region

#Region "Public Overridable Methods"

    ''' <summary>
    ''' Returning True for any component means reset is always offered, and ResetValue forwards it
    ''' to the item.
    ''' </summary>
    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property ComponentType() As System.Type
        Get
            Return _itemType
        End Get
    End Property

    Public Overrides Function GetValue(ByVal component As Object) As Object
        ' If the component does not implement IPSFNetDataItem, the CType throws
        ' InvalidCastException, as it does in ResetValue and SetValue.
        Return (CType(component, IPSFNetDataItem).Value(_fieldIndex))
    End Function

    Public Overrides ReadOnly Property IsReadOnly() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType() As System.Type
        Get
            Return _fieldType
        End Get
    End Property

    Public Overrides Sub ResetValue(ByVal component As Object)

        CType(component, IPSFNetDataItem).ResetValue(_fieldIndex)

    End Sub

    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)

        CType(component, IPSFNetDataItem).SetValue(_fieldIndex, value)

    End Sub

    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean

        Dim d As IPSFNetDataItem = CType(component, IPSFNetDataItem)

        ' For example, an item in the PSFDS_NEW state serializes every field, while any other item
        ' serializes only the fields it reports as changed.
        If d.State = DataStates.PSFDS_NEW Then
            Return True
        Else
            Return d.ValueHasChanged(_fieldIndex)
        End If

    End Function

#End Region

#Region "Private State Variables"

    ''' <summary>
    ''' The only constructor always assigns this field, so the Integer.MinValue initializer is never
    ''' seen.
    ''' </summary>
    Private ReadOnly _fieldIndex As Integer = Integer.MinValue
    Private ReadOnly _itemType As Type
    Private ReadOnly _fieldType As Type

#End Region

End Class
