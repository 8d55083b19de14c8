''' -----------------------------------------------------------------------------
''' Project	 : NorriLia
''' Class	 : ItemAddedEventArgs
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This event is raised when an item is added to the ItemList.
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class ItemAddedEventArgs
    Inherits EventArgs

#Region "Public ReadOnly Properties"

    ''' <summary>
    ''' Return the index of the added item.
    ''' </summary>
    Public ReadOnly Property Index() As Integer
        Get
            Return _index
        End Get
    End Property


#End Region

#Region "Public Methods"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This New method creates a instance of this class for returning to the event
    ''' raiser. This instance is required.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal index As Integer)

        ' The index is kept as passed, with no bounds check against the list.
        _index = index

    End Sub


#End Region

#Region "Private State Variables"

    ''' <summary>
    ''' Only the position is carried, not the item itself, so handlers must look the item up by this
    ''' index.
    ''' </summary>
    Private ReadOnly _index As Integer

#End Region

End Class
