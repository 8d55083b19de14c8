' Looks up localized text and error-message formats from two embedded resource tables through one
' lazily created shared instance. The public GetString overloads default to the current culture
' and no arguments, while GetErrorFormat reads by integer code; each first touches TheInstance so
' the managers exist before use.
Imports System.Globalization
Imports System.Resources
Imports System.Threading

Public Class MelretixResources

    Private Shared _theInstance As MelretixResources

    Private ReadOnly _stringResource As ResourceManager
    Private ReadOnly _errorResource As ResourceManager

    Private Shared ReadOnly MessagesLock As New Object

    Private Sub New()
        _stringResource = New ResourceManager("NorriLia.MelretixStrings", [GetType]().Module.Assembly)
        _errorResource = New ResourceManager("NorriLia.MelretixErrors", [GetType]().Module.Assembly)
    End Sub

    Private Shared ReadOnly Property TheInstance() As MelretixResources
        Get
            ' The fast path skips the lock once built; the lock plus second check ensure only one
            ' instance is created.
            If (Not (_theInstance Is Nothing)) Then Return _theInstance
            SyncLock MessagesLock
                If (_theInstance Is Nothing) Then
                    Dim r = New MelretixResources
                    ' Keeps the constructor's writes from becoming visible after the reference is
                    ' published to lock-free readers.
                    Thread.MemoryBarrier()
                    _theInstance = r
                End If
            End SyncLock
            Return _theInstance
        End Get
    End Property


    Public Shared Function GetString(ByVal culture As CultureInfo, ByVal name As String, ByVal args() As Object) As String
        If String.IsNullOrWhiteSpace(name) Then
            Return String.Empty
        End If
        If TheInstance Is Nothing Then Throw New MelretixInvalidOperationException("No string are resources loaded")
        ' "#Title" and "Title" therefore resolve the same key.
        If name.StartsWith("#", StringComparison.Ordinal) Then
            name = name.Substring(1)
        End If
        Dim value = _theInstance._stringResource.GetString(name, culture)
        ' A missing or blank resource returns the key itself, minus any "#", and args are not
        ' applied.
        If String.IsNullOrWhiteSpace(value) Then
            Return name
        End If

        ' Formatting runs only with arguments, so braces in a resource survive plain lookups.
        If args IsNot Nothing AndAlso args.Length > 0 Then
            value = String.Format(CType(culture, IFormatProvider), value, args)
        End If

        Return value

    End Function

    Public Shared Function GetString(ByVal name As String) As String
        Return GetString(CultureInfo.CurrentCulture, name, Nothing)
    End Function


    Public Shared Function GetString(ByVal name As String, ByVal args() As Object) As String
        Return GetString(CultureInfo.CurrentCulture, name, args)
    End Function


    Public Shared Function GetErrorFormat(ByVal errorCode As Integer) As String
        If TheInstance Is Nothing Then Throw New MelretixInvalidOperationException("No string are resources loaded")
        ' Code 42 reads key "42" regardless of culture; a missing key yields an empty string.
        Return If(_theInstance._errorResource.GetString(errorCode.ToString(CultureInfo.InvariantCulture)), String.Empty)
    End Function

End Class
