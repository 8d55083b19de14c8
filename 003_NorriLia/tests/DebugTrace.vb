Public Class DebugTraceSetup
    Shared Sub New()
    End Sub
End Class
Public Module DebugTrace
    Private _done As Boolean
    Public Sub Enable()
        If _done Then Return
        _done = True
        Trace.Listeners.Add(New TextWriterTraceListener("/tmp/trace.log"))
        Trace.AutoFlush = True
    End Sub
End Module
