' Defines a family of serializable exceptions rooted at MelretixExceptionBase, each offering the
' usual message, inner-exception and serialization constructors. Several constructors build their
' text from numbered entries through MELRETIXErrors.FormatMessage, inserting a type or argument
' name where one is passed. The base Message override substitutes a numbered default when the
' stored message is blank. Each class repeats the Serializable attribute and the protected (info,
' context) constructor, so deserialization can rebuild the exact subtype.
Imports System.Runtime.Serialization

''' <summary>
''' SerializableAttribute is not inherited, which is why every subclass below declares it again
''' alongside its own serialization constructor.
''' </summary>
<Serializable()>
Public Class MelretixExceptionBase
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            ' Only an empty or whitespace-only message is replaced by entry 1064; any other text,
            ' including one restored by deserialization, is returned unchanged.
            If String.IsNullOrWhiteSpace(MyBase.Message) Then
                Return MELRETIXErrors.FormatMessage(1064)
            Else
                Return MyBase.Message
            End If
        End Get
    End Property

End Class

<Serializable()>
Public Class MelretixNullSessionStateException
    Inherits MelretixExceptionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(typeOfObject As String)
        ' The caller passes just the type name, which FormatMessage inserts into entry 1007.
        MyBase.New(MELRETIXErrors.FormatMessage(1007, typeOfObject))
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class MelretixInvalidArgumentException
    Inherits MelretixExceptionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(argumentName As String)
        ' Only the argument name is supplied; the full text comes from entry 1065.
        MyBase.New(MELRETIXErrors.FormatMessage(1065, argumentName))
    End Sub

    Public Sub New(message As String, argumentName As String)
        ' The formatted argument text comes first and the caller's message follows on a new line,
        ' e.g. argumentName "id" with message "must be positive" gives the 1065 text for "id",
        ' then CR LF, then "must be positive". Note the parameter order: message comes first here,
        ' and the second parameter's type (String or Exception) selects between this overload and
        ' the next.
        MyBase.New(String.Join(vbCrLf, MELRETIXErrors.FormatMessage(1065, argumentName), message))
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class MelretixSecurityException
    Inherits MelretixExceptionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class MelretixDisposedObjectException
    Inherits MelretixExceptionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(objectTypeName As String)
        ' Entry 1017 is formatted with the disposed object's type name.
        MyBase.New(MELRETIXErrors.FormatMessage(1017, objectTypeName))
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class MelretixInvalidOperationException
    Inherits MelretixExceptionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

''' <summary>
''' Derives from MelretixInvalidOperationException, so handlers catching that type also catch mode
''' errors.
''' </summary>
<Serializable()>
Public Class MelretixInvalidModeException
    Inherits MelretixInvalidOperationException

    ''' <summary>
    ''' Because of the inheritance, a handler that catches MelretixInvalidOperationException and
    ''' rethrows or wraps by type will also see these instances.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class MelretixNotSupportedException
    Inherits MelretixExceptionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class MelretixUninitialisedSessionException
    Inherits MelretixExceptionBase

    Public Sub New()
        ' Unlike its siblings, the parameterless constructor fills in entry 1032 instead of
        ' leaving the message empty.
        MyBase.New(MELRETIXErrors.FormatMessage(1032))
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class MelretixOperationFailedException
    Inherits MelretixExceptionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class MelretixDataAccessLayerException
    Inherits MelretixExceptionBase

    ''' <summary>
    ''' Usually thrown with an inner exception through the (message, innerException) overload, which
    ''' keeps the underlying cause in InnerException.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
