' Wraps a SqlConnection behind IMelretixDbConnection. Callers obtain instances through
' CreateInstance, which asks the shared Factory first and falls back to a plain wrapper. Every
' other member forwards directly to the inner connection. Dispose releases that connection and
' sets the field to Nothing, so the forwarding members must not be used after disposal.
Imports System.Data.SqlClient

''' <summary>
''' Simple wrapper for a sql connection, which can be injected with a connection provider;
''' The implementation (and signature) is based on System.Data.Common.DbConnection
''' </summary>
Public Class MelretixDbConnection
    Implements IMelretixDbConnection

    Private _connection As SqlConnection

#Region " Connection provider "

    ''' <summary>
    ''' Shared across the whole process: assigning a provider changes what every later
    ''' CreateInstance call returns, for all callers.
    ''' </summary>
    Public Shared Property Factory() As IMelretixDbConnectionProvider = Nothing 'custom provider to instantiate connection objects

#End Region

#Region "Construction & disposition"

    ''' <summary>
    ''' Protected so outside code must go through CreateInstance, while derived classes can still
    ''' construct the wrapper.
    ''' </summary>
    Protected Sub New(connectionString as String)
        _connection = New SqlConnection(connectionString)
    End Sub

    Public Shared Function CreateInstance(connectionString As String) As IMelretixDbConnection
        If Factory Is Nothing Then
            Return New MelretixDbConnection(connectionString)
        Else
            Dim created = Factory.CreateNewInstance(connectionString)
            ' A provider that returns Nothing gets the default wrapper instead, so CreateInstance
            ' never returns Nothing.
            If created Is Nothing Then
                Return New MelretixDbConnection(connectionString)
            Else
                Return created
            End If
        End If
    End Function

    Protected Overridable Sub Dispose(disposing as Boolean)
        ' The guard makes a second Dispose call a no-op; the disposing flag is not consulted.
        If _connection Is Nothing then Return
        _connection.Dispose()
        _connection = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Exposes the raw connection so commands can be attached to it; the wrapper still owns it and
    ''' disposes it in Dispose.
    ''' </summary>
    Public ReadOnly Property InternalConnection() As SqlConnection Implements IMelretixDbConnection.InternalConnection
        Get
            Return _connection
        End Get
    End Property

    Public Sub Open() Implements IMelretixDbConnection.Open
        _connection.Open()
    End Sub

    Public Property ConnectionString() As String Implements IMelretixDbConnection.ConnectionString
        Get
            Return _connection.ConnectionString
        End Get
        Set(value As String)
            _connection.ConnectionString = value
        End Set
    End Property

    Public Function BeginTransaction(iso As System.Data.IsolationLevel) As SqlTransaction Implements IMelretixDbConnection.BeginTransaction
        Return _connection.BeginTransaction(iso)
    End Function

    Public ReadOnly Property ServerVersion() As String Implements IMelretixDbConnection.ServerVersion
        Get
            Return _connection.ServerVersion
        End Get
    End Property

    Public Sub Close() Implements IMelretixDbConnection.Close
        _connection.Close()
    End Sub

    Public ReadOnly Property DataSource() As String Implements IMelretixDbConnection.DataSource
        Get
            Return _connection.DataSource
        End Get
    End Property

End Class
