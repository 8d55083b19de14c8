Imports System.Data.SqlClient

''' <summary>
''' A forward-only reader of a query's rows, as MELRETIXNetDal.GetReader returns it. Disposing
''' it closes the reader and its connection.
''' </summary>
<Runtime.InteropServices.ComVisible(False)>
Public Interface IDalDataReader
    Inherits IDisposable
    ''' <summary>
    ''' Moves to the next row and returns False once no row is left; it has to be called once before
    ''' the first row's values can be read.
    ''' </summary>
    Function Read() As Boolean
    ReadOnly Property HasRows As Boolean
    ''' <summary>
    ''' The ordinal is the column's position in the query's SELECT list, counting from 0.
    ''' </summary>
    Function GetValue(ByVal ordinal As Integer) As Object
    Function GetInt32(ByVal ordinal As Integer) As Integer
    Function GetString(ByVal ordinal As Integer) As String
    Sub Close()
End Interface

''' <summary>
''' IDalDataReader over a SqlDataReader opened with CommandBehavior.CloseConnection.
''' </summary>
<Runtime.InteropServices.ComVisible(False)>
Public NotInheritable Class DalDataReader
    Implements IDalDataReader

    ''' <summary>
    ''' The wrapped reader; it was opened with CommandBehavior.CloseConnection, so closing or
    ''' disposing it also closes its connection.
    ''' </summary>
    Private ReadOnly _reader As SqlDataReader

    Public Sub New(ByVal reader As SqlDataReader)
        _reader = reader
    End Sub

    Public Function Read() As Boolean Implements IDalDataReader.Read
        Return _reader.Read()
    End Function

    Public ReadOnly Property HasRows As Boolean Implements IDalDataReader.HasRows
        Get
            Return _reader.HasRows
        End Get
    End Property

    ''' <summary>
    ''' A NULL column comes back as DBNull.Value rather than Nothing.
    ''' </summary>
    Public Function GetValue(ByVal ordinal As Integer) As Object Implements IDalDataReader.GetValue
        Return _reader.GetValue(ordinal)
    End Function

    ''' <summary>
    ''' Unlike GetValue, the typed getters of SqlDataReader throw on a NULL column, so test the
    ''' value first when a column can be NULL.
    ''' </summary>
    Public Function GetInt32(ByVal ordinal As Integer) As Integer Implements IDalDataReader.GetInt32
        Return _reader.GetInt32(ordinal)
    End Function

    Public Function GetString(ByVal ordinal As Integer) As String Implements IDalDataReader.GetString
        Return _reader.GetString(ordinal)
    End Function

    Public Sub Close() Implements IDalDataReader.Close
        _reader.Close()
    End Sub

    ''' <summary>
    ''' Disposing the reader also closes the connection, so the caller has to dispose the reader
    ''' when it is done with it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _reader.Dispose()
    End Sub

End Class
