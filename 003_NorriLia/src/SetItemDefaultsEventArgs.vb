''' -----------------------------------------------------------------------------
''' Project	 : NorriLia
''' Class	 : SetItemDefaultsEventArgs
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This event is provided so that applications can set the defaults for
''' new items. It is raised duirng the BeforeFirtDisplay event of each
''' item addition logic.
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class SetItemDefaultsEventArgs
    Inherits EventArgs

#Region "Public ReadOnly Properties"

    ''' <summary>
    ''' The item that should get the defaults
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

        ' Stored as given with no check, so a Nothing item reaches handlers as Nothing.
        _dataItem = dataItem

    End Sub


#End Region

#Region "Private State Variables"

    ''' <summary>
    ''' ReadOnly and set only in New, so handlers may change the item's values but cannot swap in a
    ''' different item.
    ''' </summary>
    Private ReadOnly _dataItem As IPSFNetDataItem

#End Region

End Class
