''' <summary>
''' Holds one document change event as an immutable value: document type, document number, reference
''' number, the kind of change and up to three text values. Every field is set once in the
''' constructor and only read back through read-only properties, so an instance cannot change after
''' creation. Each text value is cut to at most 60 characters: a 75-character value keeps its first
''' 60, a 60-character value is kept whole, and Nothing or an empty string passes through unchanged.
''' Omitted text arguments stay Nothing.
''' </summary>
Friend Class QueuedDocumentEvent
    Private ReadOnly _documentType As String
    Private ReadOnly _documentNumber As Integer
    Private ReadOnly _referenceNumber As Integer
    Private ReadOnly _eventType As QueuedDocumentEventChangeType

    ' documents are modeled relationally but have numerious company configurable values.
    ' rather than persist the data data values with the event, it must be captured at the time 
    ' the change occurs.  There are 3 data values that can be saved with the change event
    Private ReadOnly _data1 As String
    Private ReadOnly _data2 As String
    Private ReadOnly _data3 As String

    Public Sub New(ByVal documentType As String, ByVal documentNumber As Integer, ByVal referenceNumber As Integer, ByVal eventType As QueuedDocumentEventChangeType,
                   Optional ByVal data1 As String = Nothing,
                   Optional ByVal data2 As String = Nothing,
                   Optional ByVal data3 As String = Nothing)

        _documentType = documentType
        _documentNumber = documentNumber
        _referenceNumber = referenceNumber
        _eventType = eventType
        If String.IsNullOrEmpty(data1) OrElse data1.Length <= 60 Then
            _data1 = data1
        Else
            _data1 = data1.Substring(0, 60)
        End If
        If String.IsNullOrEmpty(data2) OrElse data2.Length <= 60 Then
            _data2 = data2
        Else
            _data2 = data2.Substring(0, 60)
        End If
        If String.IsNullOrEmpty(data3) OrElse data3.Length <= 60 Then
            _data3 = data3
        Else
            _data3 = data3.Substring(0, 60)
        End If
    End Sub

    Public ReadOnly Property DocumentType() As String
        Get
            Return _documentType
        End Get
    End Property

    Public ReadOnly Property DocumentNumber() As Integer
        Get
            Return _documentNumber
        End Get
    End Property

    Public ReadOnly Property ReferenceNumber() As Integer
        Get
            Return _referenceNumber
        End Get
    End Property

    Public ReadOnly Property EventType() As QueuedDocumentEventChangeType
        Get
            Return _eventType
        End Get
    End Property

    Public ReadOnly Property Data1() As String
        Get
            Return _data1
        End Get
    End Property

    Public ReadOnly Property Data2() As String
        Get
            Return _data2
        End Get
    End Property

    Public ReadOnly Property Data3() As String
        Get
            Return _data3
        End Get
    End Property
End Class
