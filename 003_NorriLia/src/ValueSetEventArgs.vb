''' <summary>
''' Event data carrying only the index of the field whose value was set, fixed at construction.
''' </summary>
Public NotInheritable Class ValueSetEventArgs
    Inherits EventArgs
    Private ReadOnly m_FieldIndex As Integer
    Sub New(fieldIndex As Integer)
        m_FieldIndex = fieldIndex
    End Sub
    ReadOnly Property FieldIndex As Integer
        Get
            Return m_FieldIndex
        End Get
    End Property
End Class
