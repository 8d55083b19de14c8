Imports System.Reflection
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Contexts
Imports System.Runtime.Remoting.Messaging

''' <summary>
''' Places a business object (or DAL) in a MELRETIX context. An object created inside such a
''' context joins it, unless its class asks for a new transaction; any other object gets a new
''' context whose transaction follows the class's <see cref="TransactionAttribute"/>.
''' </summary>
<AttributeUsage(AttributeTargets.Class), Runtime.InteropServices.ComVisible(False)>
Public NotInheritable Class MELRETIXContextAttribute
    Inherits ContextAttribute

    Friend Const PropertyName As String = "MELRETIXContext"

    Public Sub New()
        MyBase.New(PropertyName)
    End Sub

    Public Overrides Function IsContextOK(ctx As Context, ctorMsg As IConstructionCallMessage) As Boolean
        Return ctx.GetProperty(PropertyName) IsNot Nothing AndAlso OptionOf(ctorMsg.ActivationType) <> TransactionOption.RequiresNew
    End Function

    Public Overrides Sub GetPropertiesForNewContext(ctorMsg As IConstructionCallMessage)
        ctorMsg.ContextProperties.Add(New MELRETIXContextProperty(OptionOf(ctorMsg.ActivationType)))
    End Sub

    Private Shared Function OptionOf(type As Type) As TransactionOption
        Dim transaction = DirectCast(Attribute.GetCustomAttribute(type, GetType(TransactionAttribute), True), TransactionAttribute)
        Return If(transaction Is Nothing, TransactionOption.Supported, transaction.Value)
    End Function

End Class

''' <summary>
''' Marks a member whose calls take no part in the context's transaction votes.
''' </summary>
<AttributeUsage(AttributeTargets.Method Or AttributeTargets.Property), Runtime.InteropServices.ComVisible(False)>
Public NotInheritable Class NoMELRETIXContextAttribute
    Inherits Attribute
End Class

''' <summary>
''' The transaction a class's context needs.
''' </summary>
<AttributeUsage(AttributeTargets.Class), Runtime.InteropServices.ComVisible(False)>
Public NotInheritable Class TransactionAttribute
    Inherits Attribute

    Private ReadOnly _value As TransactionOption

    Public Sub New(value As TransactionOption)
        _value = value
    End Sub

    Public ReadOnly Property Value As TransactionOption
        Get
            Return _value
        End Get
    End Property
End Class

''' <summary>
''' A method that votes to commit when it returns and to abort when it throws.
''' </summary>
<AttributeUsage(AttributeTargets.Method), Runtime.InteropServices.ComVisible(False)>
Public NotInheritable Class AutoCompleteAttribute
    Inherits Attribute

    Private ReadOnly _value As Boolean

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(value As Boolean)
        _value = value
    End Sub

    Public ReadOnly Property Value As Boolean
        Get
            Return _value
        End Get
    End Property
End Class

''' <summary>
''' The context property: holds the context's state and intercepts the calls into its objects.
''' </summary>
Friend NotInheritable Class MELRETIXContextProperty
    Implements IContextProperty, IContributeObjectSink

    Friend ReadOnly State As MELRETIXContextState

    Friend Sub New(transactionOption As TransactionOption)
        State = New MELRETIXContextState(transactionOption)
    End Sub

    Public ReadOnly Property Name As String Implements IContextProperty.Name
        Get
            Return MELRETIXContextAttribute.PropertyName
        End Get
    End Property

    Public Function IsNewContextOK(newCtx As Context) As Boolean Implements IContextProperty.IsNewContextOK
        Return True
    End Function

    Public Sub Freeze(newContext As Context) Implements IContextProperty.Freeze
    End Sub

    Public Function GetObjectSink(obj As MarshalByRefObject, nextSink As IMessageSink) As IMessageSink Implements IContributeObjectSink.GetObjectSink
        Return New CallSink(State, nextSink)
    End Function

    ''' <summary>
    ''' Counts the calls in progress; when the outermost one returns, applies its AutoComplete
    ''' vote and ends the context's work (ContextUtilities.EndOfCall).
    ''' </summary>
    Private NotInheritable Class CallSink
        Implements IMessageSink

        Private ReadOnly _state As MELRETIXContextState
        Private ReadOnly _next As IMessageSink

        Public Sub New(state As MELRETIXContextState, nextSink As IMessageSink)
            _state = state
            _next = nextSink
        End Sub

        Public ReadOnly Property NextSink As IMessageSink Implements IMessageSink.NextSink
            Get
                Return _next
            End Get
        End Property

        Public Function SyncProcessMessage(msg As IMessage) As IMessage Implements IMessageSink.SyncProcessMessage
            Dim method = TryCast(msg, IMethodCallMessage)
            If method Is Nothing OrElse TypeOf msg Is IConstructionCallMessage OrElse
               method.MethodBase.IsDefined(GetType(NoMELRETIXContextAttribute), True) Then
                Return _next.SyncProcessMessage(msg)
            End If

            _state.Depth += 1
            Dim result As IMessage = Nothing
            Try
                result = _next.SyncProcessMessage(msg)
            Finally
                _state.Depth -= 1
            End Try
            Dim returned = TryCast(result, IMethodReturnMessage)
            Dim failed = returned IsNot Nothing AndAlso returned.Exception IsNot Nothing
            Dim autoComplete = DirectCast(Attribute.GetCustomAttribute(method.MethodBase, GetType(AutoCompleteAttribute), True), AutoCompleteAttribute)
            If autoComplete IsNot Nothing AndAlso autoComplete.Value Then
                If failed Then _state.Doomed = True
                _state.Done = True
            End If
            If _state.Depth = 0 Then
                Try
                    ContextUtilities.EndOfCall(_state, method.MethodName = "Dispose")
                Catch ex As Exception
                    If Not failed Then Return New ReturnMessage(ex, method)
                End Try
            End If
            Return result
        End Function

        Public Function AsyncProcessMessage(msg As IMessage, replySink As IMessageSink) As IMessageCtrl Implements IMessageSink.AsyncProcessMessage
            Return _next.AsyncProcessMessage(msg, replySink)
        End Function
    End Class

End Class
