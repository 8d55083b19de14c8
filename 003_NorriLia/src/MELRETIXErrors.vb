Imports System.Globalization

''' <summary>
''' The errors and warnings a business object reports during a call, each with its message
''' number and text (texts come from the NorriLia.MelretixErrors resource).
''' </summary>
''' <remarks>
''' Public calls open a scope with BeginUse and close it with EndUse; the outermost BeginUse
''' clears what an earlier call reported, so after a call the list holds that call's messages.
''' </remarks>
<Runtime.InteropServices.ComVisible(False)>
Public Class MELRETIXErrors

    ''' <summary>
    ''' Number of errors after which long validations stop (ListLimitExceeded).
    ''' </summary>
    Private Const MaxErrors As Integer = 100

    Public Const PSS_INVALIDDATASTATE As Integer = 3500
    Public Const PSS_INVALIDDATATYPE As Integer = 3501
    Public Const PSS_NODATAITEM As Integer = 3502
    Public Const PSS_NODATALIST As Integer = 3503
    Public Const PSS_UNCAUGHT As Integer = 3504
    Public Const PSFERR_APPMODE_NONE As Integer = 3600
    Public Const PSFERR_FUNC_FAILED As Integer = 3601

    Private ReadOnly _numbers As New List(Of Integer)
    Private ReadOnly _texts As New List(Of String)
    Private ReadOnly _isWarning As New List(Of Boolean)
    Private _useCount As Integer

    ''' <summary>
    ''' The text of message number <paramref name="code"/> with its arguments filled in. A number
    ''' with no text gives the number and the arguments.
    ''' </summary>
    Public Shared Function FormatMessage(ByVal code As Integer, ByVal ParamArray args() As Object) As String
        Dim format = MelretixResources.GetErrorFormat(code)
        If String.IsNullOrEmpty(format) Then
            Return String.Format(CultureInfo.InvariantCulture, "Error {0}: {1}", code, String.Join(", ", If(args, New Object() {})))
        End If
        If args Is Nothing OrElse args.Length = 0 Then Return format
        Try
            Return String.Format(CultureInfo.CurrentCulture, format, args)
        Catch ex As FormatException
            Return format
        End Try
    End Function

    Public Sub BeginUse()
        If _useCount = 0 Then Clear()
        _useCount += 1
    End Sub

    Public Sub EndUse()
        If _useCount > 0 Then _useCount -= 1
    End Sub

    Public Sub Clear()
        _numbers.Clear()
        _texts.Clear()
        _isWarning.Clear()
    End Sub

    Public Sub LogError(ByVal code As Integer, ByVal ParamArray args() As Object)
        Add(code, FormatMessage(code, args), False)
    End Sub

    Public Sub LogWarning(ByVal code As Integer, ByVal ParamArray args() As Object)
        Add(code, FormatMessage(code, args), True)
    End Sub

    Public Sub LogException(ByVal ex As Exception)
        Add(0, ex.Message, False)
    End Sub

    Public Sub LogException(ByVal ex As Exception, ByVal code As Integer)
        Add(code, String.Concat(FormatMessage(code), " ", ex.Message).Trim(), False)
    End Sub

    ''' <summary>
    ''' Appends the messages of another list, e.g. of a business object called on the way.
    ''' </summary>
    Public Sub CopyFrom(ByVal source As MELRETIXErrors)
        If source Is Nothing OrElse source Is Me Then Return
        For i = 0 To source.TotalCount - 1
            Add(source._numbers(i), source._texts(i), source._isWarning(i))
        Next
    End Sub

    Private Sub Add(ByVal code As Integer, ByVal text As String, ByVal isWarning As Boolean)
        Trace.WriteLine(text, If(isWarning, "PSFWARNING", "PSFERROR"))
        _numbers.Add(code)
        _texts.Add(text)
        _isWarning.Add(isWarning)
    End Sub

    ''' <summary>
    ''' Errors (not warnings) reported.
    ''' </summary>
    Public ReadOnly Property ErrorCount As Integer
        Get
            Return _isWarning.FindAll(Function(w) Not w).Count
        End Get
    End Property

    ''' <summary>
    ''' Errors and warnings reported.
    ''' </summary>
    Public ReadOnly Property TotalCount As Integer
        Get
            Return _texts.Count
        End Get
    End Property

    Public ReadOnly Property ListLimitExceeded As Boolean
        Get
            Return ErrorCount >= MaxErrors
        End Get
    End Property

    ''' <summary>
    ''' The text of the message at <paramref name="index"/> (0 to TotalCount - 1).
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As String
        Get
            Return _texts(index)
        End Get
    End Property

    ''' <summary>
    ''' The message number of the message at <paramref name="index"/>; 0 for an exception
    ''' logged without one.
    ''' </summary>
    Public ReadOnly Property Number(ByVal index As Integer) As Integer
        Get
            Return _numbers(index)
        End Get
    End Property

End Class
