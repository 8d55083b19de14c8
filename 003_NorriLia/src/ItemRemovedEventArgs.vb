''' -----------------------------------------------------------------------------
''' Project	 : NorriLia
''' Class	 : ItemRemovedEventArgs
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This event is raised when an item is removed from the ItemList.
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class ItemRemovedEventArgs
    Inherits EventArgs

#Region "Public ReadOnly Properties"

    ''' <summary>
    ''' This is the object being deleted.
    ''' </summary>
    Public ReadOnly Property DataItem() As IPSFNetDataItem
        Get
            Return _dataItem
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
    Public Sub New(ByVal dataItem As IPSFNetDataItem)

        ' Stored as given with no check, so a Nothing item is passed to handlers unchanged.
        _dataItem = dataItem

    End Sub

#End Region

#Region "Private State Variables"

    ''' <summary>
    ''' Only the item is carried, not its former position, so handlers cannot tell where in the list
    ''' it was.
    ''' </summary>
    Private ReadOnly _dataItem As IPSFNetDataItem

#End Region

End Class
