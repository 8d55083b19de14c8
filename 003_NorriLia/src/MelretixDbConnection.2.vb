' Declares a disposable SQL Server connection contract exposing its underlying SqlConnection, and
' a provider that creates such connections from a connection string.
#Region " IMPORTS "
Imports System.Data.SqlClient

#End Region   ' IMPORTS

#Region "IPSF DB CONNECTION"

''' <summary>
''' Interface for the DB provider connections
''' </summary>
Public Interface IMelretixDbConnection
    Inherits IDisposable


    Function BeginTransaction(iso As IsolationLevel) As SqlTransaction
    Sub Close()
    Property ConnectionString As String
    ReadOnly Property ServerVersion As String
    ReadOnly Property DataSource As String
    Sub Open()

    ''' <summary>
    ''' Exposes the wrapped SqlConnection so SqlClient commands and transactions can be bound
    ''' directly to it.
    ''' </summary>
    ReadOnly Property InternalConnection As SqlConnection

End Interface

Public Interface IMelretixDbConnectionProvider

    Function CreateNewInstance(connectionString As String) As IMelretixDbConnection

End Interface


#End Region  ' IPSF DB Connection
