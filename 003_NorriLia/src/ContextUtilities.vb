Imports System.Data.SqlClient
Imports System.Runtime.Remoting.Contexts
Imports System.Threading

''' <summary>
''' The state of the current MELRETIX context: the session, the database connection and
''' transaction shared by every business object and DAL living in it, and the votes that decide
''' whether the transaction commits when the outermost call into the context returns.
''' </summary>
''' <remarks>
''' Objects marked with <see cref="MELRETIXContextAttribute"/> live in a context of their own,
''' which objects created inside it join. Code running outside any such context gets a state of
''' its own thread.
''' </remarks>
<Runtime.InteropServices.ComVisible(False)>
Public Module ContextUtilities

    <ThreadStatic()> Private _outsideState As MELRETIXContextState

    Friend ReadOnly Property State As MELRETIXContextState
        Get
            Dim contextProperty = TryCast(Thread.CurrentContext.GetProperty(MELRETIXContextAttribute.PropertyName), MELRETIXContextProperty)
            If contextProperty IsNot Nothing Then Return contextProperty.State
            If _outsideState Is Nothing Then _outsideState = New MELRETIXContextState(TransactionOption.Supported)
            Return _outsideState
        End Get
    End Property

    Public Property Session As IPSFSession
        Get
            Return State.Session
        End Get
        Set(value As IPSFSession)
            State.Session = value
        End Set
    End Property

    Public ReadOnly Property HaveSession As Boolean
        Get
            Return State.Session IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The connection of the context, opened from the session on first use.
    ''' </summary>
    Public ReadOnly Property Connection As IMelretixDbConnection
        Get
            Dim current = State
            If current.Connection Is Nothing Then
                If current.Session Is Nothing Then Throw New MelretixNullSessionStateException("ContextUtilities")
                Dim newConnection = MelretixDbConnection.CreateInstance(current.Session.DbConnectionString)
                newConnection.Open()
                MELRETIXNetSystem.InjectContextInfo(newConnection, current.Session.SessionId, current.Session.UserId)
                current.Connection = newConnection
            End If
            Return current.Connection
        End Get
    End Property

    ''' <summary>
    ''' The transaction of the context. A transactional context, or one forced to use a
    ''' transaction, begins it on the context connection on first use; otherwise Nothing.
    ''' </summary>
    Public ReadOnly Property DbTransaction As SqlTransaction
        Get
            Dim current = State
            If current.Transaction Is Nothing AndAlso (current.Transactional OrElse current.ForceTransaction) Then
                current.Transaction = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
            End If
            Return current.Transaction
        End Get
    End Property

    Public ReadOnly Property HaveDbTransaction As Boolean
        Get
            Return State.Transaction IsNot Nothing
        End Get
    End Property

    Public Property ForceTransaction As Boolean
        Get
            Return State.ForceTransaction
        End Get
        Set(value As Boolean)
            State.ForceTransaction = value
        End Set
    End Property

    ''' <summary>
    ''' True once an object of the context has voted to abort the current transaction.
    ''' </summary>
    Public ReadOnly Property IsAborting As Boolean
        Get
            Return State.Doomed
        End Get
    End Property

    Public Sub SetManualConnection(connection As IMelretixDbConnection)
        State.Connection = connection
        State.ManualConnection = True
    End Sub

    Public Sub StartManualTrans(transaction As SqlTransaction)
        State.Transaction = transaction
    End Sub

    ''' <summary>
    ''' While inhibited, the context neither commits nor aborts its transaction nor closes its
    ''' connection: their owner does.
    ''' </summary>
    Public Sub InhibitCommit(inhibit As Boolean)
        State.CommitInhibited = inhibit
    End Sub

    Public Sub InhibitNextClose()
        State.CloseInhibited = True
    End Sub

    ''' <summary>
    ''' Votes to commit: the transaction commits when the outermost call returns, unless an
    ''' object of the context voted to abort it.
    ''' </summary>
    Public Sub SetComplete()
        State.Done = True
    End Sub

    Public Sub SetAbort()
        State.Done = True
        State.Doomed = True
    End Sub

    ''' <summary>
    ''' Ends the work of the outermost call: a voted transaction commits or rolls back, and the
    ''' connection closes unless a transaction is still pending or the owner keeps it.
    ''' </summary>
    Friend Sub EndOfCall(current As MELRETIXContextState, disposing As Boolean)
        If current.CommitInhibited Then Return
        Dim transaction = current.Transaction
        If transaction IsNot Nothing AndAlso Not current.Done AndAlso Not disposing Then Return
        current.Transaction = Nothing
        current.Done = False
        Try
            If transaction IsNot Nothing AndAlso transaction.Connection IsNot Nothing Then
                If current.Doomed Then transaction.Rollback() Else transaction.Commit()
            End If
        Finally
            current.Doomed = False
            If current.CloseInhibited Then
                current.CloseInhibited = False
            ElseIf current.Connection IsNot Nothing Then
                If Not current.ManualConnection Then current.Connection.Dispose()
                current.Connection = Nothing
                current.ManualConnection = False
            End If
        End Try
    End Sub

End Module

''' <summary>
''' What <see cref="ContextUtilities"/> holds for one context.
''' </summary>
Friend NotInheritable Class MELRETIXContextState
    Friend ReadOnly Transactional As Boolean
    Friend Session As IPSFSession
    Friend Connection As IMelretixDbConnection
    Friend ManualConnection As Boolean
    Friend Transaction As SqlTransaction
    Friend ForceTransaction As Boolean
    Friend Done As Boolean
    Friend Doomed As Boolean
    Friend CommitInhibited As Boolean
    Friend CloseInhibited As Boolean
    Friend Depth As Integer

    Friend Sub New(transactionOption As TransactionOption)
        Transactional = (transactionOption = TransactionOption.Required OrElse transactionOption = TransactionOption.RequiresNew)
    End Sub
End Class
