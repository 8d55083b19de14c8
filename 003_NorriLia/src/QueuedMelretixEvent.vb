''' <summary>
''' Holds one event's object type, event type, row id and string parameter as an immutable record:
''' the constructor stores all four values once, and the read-only properties only return them.
''' </summary>
Friend Class QueuedMelretixEvent

    ''' <summary>
    ''' Arguments are stored as given without any checks, so a Nothing parameter or any row id value
    ''' is kept unchanged.
    ''' </summary>
    Public Sub New(ByVal objectType As PSFBO_Misc_Base.MELRETIXEventObjectType, ByVal eventType As PSFBO_Misc_Base.MELRETIXEventType, ByVal rowId As Integer, ByVal parameter As String)
        _objectType = objectType
        _eventType = eventType
        _rowId = rowId
        _parameter = parameter
    End Sub

#Region "Class properties"

    ''' <summary>
    ''' The backing fields are ReadOnly, so they can be assigned only in the constructor.
    ''' </summary>
    Private ReadOnly _objectType As PSFBO_Misc_Base.MELRETIXEventObjectType
    Public ReadOnly Property ObjectType() As PSFBO_Misc_Base.MELRETIXEventObjectType
        Get
            Return _objectType
        End Get
    End Property

    Private ReadOnly _eventType As PSFBO_Misc_Base.MELRETIXEventType
    Public ReadOnly Property EventType() As PSFBO_Misc_Base.MELRETIXEventType
        Get
            Return _eventType
        End Get
    End Property

    Private ReadOnly _rowId As Integer
    Public ReadOnly Property RowId() As Integer
        Get
            Return _rowId
        End Get
    End Property

    Private ReadOnly _parameter As String
    Public ReadOnly Property Parameter() As String
        Get
            Return _parameter
        End Get
    End Property

#End Region

End Class
