' Runs SQL Server work through SqlClient: plain text queries, MelretixSqlHelper queries with
' parameters, stored procedures, data readers and DataSets. Each execute method resolves a
' connection through GetConnection, which picks either the ambient connection held by
' ContextUtilities or a local connection owned by the instance. It then builds a SqlCommand with
' CommandTimeout and, for transactional calls, GetTransaction, and finally calls
' DisposeConnection. DisposeConnection keeps the local connection and transaction only while
' MaintainLocalConnection is set. NetDALTrans wraps one MELRETIXNetDal and keeps its connection
' and forced transaction alive until Commit, Abort or Dispose finishes them through
' CommitLocalTrans.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Data
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

''' <summary>
''' The DAL takes part in an ambient transaction when one exists (TransactionOption.Supported). It
''' can also hold its own SqlConnection and SqlTransaction, which GetConnection and GetTransaction
''' create lazily and DisposeConnection tears down after each call.
''' </summary>
<ComVisible(False), Transaction(TransactionOption.Supported), MELRETIXContext()>
Public Class MELRETIXNetDal
    Inherits ContextBoundObject
    Implements IPSFNetDal

    ''' <summary>
    ''' When this is non-blank, GetConnection skips the ambient connection and opens a local one
    ''' from this string. GetDataset fills it from the session, after which the instance keeps using
    ''' local connections for every later call.
    ''' </summary>
    Private _connectionOverride As String = String.Empty
    ''' <summary>
    ''' Created on first need by GetConnection and released by DisposeConnection. While it is
    ''' Nothing, GetTransaction hands back the ambient transaction instead of a local one.
    ''' </summary>
    Private _localConnection As IMelretixDbConnection
    ''' <summary>
    ''' Begun only by GetTransaction, on the local connection, while
    ''' ContextUtilities.ForceTransaction is set. It is finished by CommitLocalTrans, or disposed
    ''' with the connection.
    ''' </summary>
    Private _localTrans As SqlTransaction
    ''' <summary>
    ''' While True, DisposeConnection returns at once, so one connection and transaction survive
    ''' across several execute calls. Only Dispose(disposing) resets it.
    ''' </summary>
    Private _maintainLocalConnection As Boolean
    ''' <summary>
    ''' Used as the command timeout only when there is no session, because the session's
    ''' QueryTimeout takes precedence in CommandTimeout.
    ''' </summary>
    Private _localTimeout As Integer = 20 ' seconds

    Private Const TraceCategory As String = "PSFDAL"

#Region " CreateInstance Pattern "

    ''' <summary>
    ''' Shared across all instances and threads. Setting it changes FixQuery for every DAL in the
    ''' process.
    ''' </summary>
    Private Shared _SuppressNVarCharUsage As Boolean = False
    Public Shared Property SuppressNVarCharUsage As Boolean ' If True, the DAL will skip the N-prefixing on string literals
        Get
            Return _SuppressNVarCharUsage
        End Get
        Set(value As Boolean)
            _SuppressNVarCharUsage = value
        End Set
    End Property

    Private Shared _Factory As IPSFNetDALProvider = Nothing
    Public Shared Property Factory As IPSFNetDALProvider
        Get
            Return _Factory
        End Get
        Set(value As IPSFNetDALProvider)
            _Factory = value
        End Set
    End Property


    ''' <summary>
    ''' A configured Factory may return Nothing, and the two-argument If then falls back to a plain
    ''' MELRETIXNetDal. A factory can therefore decline case by case.
    ''' </summary>
    Public Shared Function CreateInstance() As IPSFNetDal
        If Factory Is Nothing Then
            Return New MELRETIXNetDal
        Else
            Return If(Factory.CreateNewInstance(), New MELRETIXNetDal)
        End If
    End Function

    ''' <summary>
    ''' The session is stored in ContextUtilities rather than in the instance, so it affects every
    ''' DAL running in the same context.
    ''' </summary>
    Public Shared Function CreateInstance(session As IPSFSession) As IPSFNetDal
        Dim result As IPSFNetDal = CreateInstance()
        result.SetSession(session)
        Return result
    End Function
    ''' <summary>
    ''' A connection string given here makes every call on this instance use a local connection, and
    ''' the ambient one is never used.
    ''' </summary>
    Public Shared Function CreateInstance(connectionString As String) As IPSFNetDal
        Dim result As IPSFNetDal = CreateInstance()
        result.SetConnection(connectionString)
        Return result
    End Function
#End Region

    ''' <summary>
    ''' Set the desired session object (used to access the database) based on the ISesstion interface
    ''' </summary>
    ''' <param name="session">The session object</param>
    Public Sub SetSession(session As IPSFSession) Implements IPSFNetDal.SetSession

        ContextUtilities.Session = session

    End Sub

    Public Sub SetConnection(connectionString As String) Implements IPSFNetDal.SetConnection

        _connectionOverride = connectionString

    End Sub

    ''' <summary>
    ''' Non-positive values are replaced by 20: setting 0 or -5 both store 20. The value only takes
    ''' effect when ContextUtilities has no session.
    ''' </summary>
    Public Property QueryTimeout As Integer Implements IPSFNetDal.QueryTimeout
        Get
            Return _localTimeout
        End Get
        Set(value As Integer)
            If (value <= 0) Then
                value = 20
            End If
            _localTimeout = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the ambient connection when no override is set and either the call is transactional
    ''' or no ambient transaction exists. In every other case it opens one local connection, reused
    ''' for later calls. For example, a nonTransactional call made while an ambient transaction is
    ''' open gets a fresh connection to the same data source, so its work runs outside that
    ''' transaction.
    ''' </summary>
    Private Function GetConnection(nonTransactional As Boolean) As IMelretixDbConnection

        If String.IsNullOrWhiteSpace(_connectionOverride) _
            AndAlso (Not nonTransactional OrElse Not ContextUtilities.HaveDbTransaction) Then
            Return ContextUtilities.Connection
        End If

        If _localConnection Is Nothing Then
            If Not String.IsNullOrWhiteSpace(_connectionOverride) Then
                _localConnection = MelretixDbConnection.CreateInstance(_connectionOverride)
            Else
                _localConnection = MelretixDbConnection.CreateInstance(
                            MELRETIXNetSystem.__ConnectionString(ContextUtilities.Connection.DataSource))
            End If
            _localConnection.Open()
            ' A new local connection gets the session and user ids injected right after opening,
            ' so it carries the same context as the ambient one.
            If ContextUtilities.HaveSession Then
                MELRETIXNetSystem.InjectContextInfo(_localConnection, ContextUtilities.Session.SessionId,
                                               ContextUtilities.Session.UserId)
            End If
        End If
        Return _localConnection
    End Function

    ''' <summary>
    ''' Without a local connection the ambient transaction is returned, possibly Nothing. With one,
    ''' a ReadCommitted transaction is begun only under ForceTransaction, or reused once begun. It
    ''' is registered through StartManualTrans on every call. Otherwise Nothing is returned and the
    ''' command runs without a transaction.
    ''' </summary>
    Private Function GetTransaction() As SqlTransaction

        If _localConnection Is Nothing Then
            Return ContextUtilities.DbTransaction
        End If
        If ContextUtilities.ForceTransaction OrElse _localTrans IsNot Nothing Then
            If _localTrans Is Nothing Then
                _localTrans = _localConnection.BeginTransaction(IsolationLevel.ReadCommitted)
            End If
            ContextUtilities.StartManualTrans(_localTrans)
            Return _localTrans
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The session's timeout wins over QueryTimeout whenever a session exists.
    ''' </summary>
    Private ReadOnly Property CommandTimeout As Integer
        Get
            If ContextUtilities.HaveSession Then
                Return ContextUtilities.Session.QueryTimeout
            Else
                Return _localTimeout
            End If
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose

        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' Clearing the flag first is what lets DisposeConnection actually release a connection that
    ''' was being maintained; without it a maintained DAL would keep its connection forever.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        _maintainLocalConnection = False
        DisposeConnection()
    End Sub

    Private Sub DisposeConnection()
        If _maintainLocalConnection Then
            Return
        End If

        ' The transaction is disposed before its connection; for SqlClient, disposing an
        ' uncommitted transaction rolls its work back.
        If Not _localTrans Is Nothing Then
            Try
                _localTrans.Dispose()
                _localTrans = Nothing
            Catch ex As Exception
                CUtils.TraceException(ex) ' Just exception and disappear; probably disposed already
            End Try
        End If

        If Not _localConnection Is Nothing Then
            Try
                _localConnection.Dispose()
                _localConnection = Nothing
            Catch ex As Exception
                CUtils.TraceException(ex) ' Just exception and disappear; probably disposed already
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Blank input, or input over 300 characters, gives an empty string. Input not starting with
    ''' '@' is returned unchanged. Only '@'-prefixed text is rearranged and translated below.
    ''' </summary>
    Public Shared Function DecodeConnectionString(encodedConnectionString As String) As String

        ' Something way too short or too long; don't even bother; return empty
        If String.IsNullOrWhiteSpace(encodedConnectionString) OrElse encodedConnectionString.Length > 300 Then
            Return String.Empty
        End If

        ' If it doesn't start with @, then it is not encoded, so just return as is
        If encodedConnectionString(0) <> "@"c Then
            Return encodedConnectionString
        End If

        ' base64 offset charcode is length of string less length of encoded offset segment
        Dim b64len As Integer = Asc(encodedConnectionString(1)) - 65 ' "A"

        Dim length As Integer = encodedConnectionString.Length
        ' The last b64len characters are moved in front of the middle part, and the '@' and the
        ' count character are dropped. With length 10 and b64len 3, Substring(7) takes characters
        ' 7–9 and Substring(2, 5) takes characters 2–6, giving 8 characters. A count larger than
        ' length minus 2 makes Substring throw ArgumentOutOfRangeException.
        Dim strBase64 As String = encodedConnectionString.Substring(length - b64len) & encodedConnectionString.Substring(2, length - (b64len + 2))

        length = strBase64.Length
        Dim s(length - 1) As Char
        ' Each character found in the first table is replaced by the character at the same index
        ' in the second table; characters not found are copied as they are. Output is written back
        ' to front, so input index 0 lands at s(length - 1) and the result comes out reversed.
        For a As Integer = 0 To strBase64.Length - 1
            Dim char1 As Integer = "c8dUOPQ4gGho7wx;SViys6t3kCI1JlmBXTDpqrKLR WEZabFH59j0=efnMNuvzAY2".IndexOf(strBase64(a))
            If char1 >= 0 Then
                s(length - 1 - a) = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz1234567890 ;="(char1)
            Else
                s(length - 1 - a) = strBase64(a)
            End If
        Next
        Return New String(s)

    End Function

    ''' <summary>
    ''' Execute a query (actually designed to handle INSERT/UPDATE/DELETE but may do more) 
    ''' </summary>
    ''' <param name="queryString"></param>
    ''' <returns>Amount of rows affected otherwise as in a SqlDataAdapter.Update()</returns>
    ''' <remarks>
    ''' Please note that Identity is retrieved by concatenating the query with a Select SCOPE_IDENTITY() 
    ''' </remarks>
    Public Function ExecQuery(queryString As String, nonTransactional As Boolean) As Integer Implements IPSFNetDal.ExecQuery
        ' Blank text becomes empty after FixQuery, and anything under 5 characters returns -1
        ' without touching the database. Every failure, including opening the connection, is
        ' traced and rethrown wrapped in MelretixDataAccessLayerException.
        Try
            queryString = FixQuery(queryString)
            If queryString.Length < 5 Then ' prevent erroneous call
                Return -1
            End If

            Dim ret As Integer

            Try
                Using oSqlCommand As New SqlCommand(queryString, GetConnection(nonTransactional).InternalConnection)
                    oSqlCommand.CommandType = CommandType.Text
                    oSqlCommand.CommandTimeout = CommandTimeout
                    If Not nonTransactional Then
                        oSqlCommand.Transaction = GetTransaction()
                    End If

                    ' Text containing IDENTITY() or @@IDENTITY after position 0 runs as a scalar
                    ' so the new identity value is returned instead of a row count.
                    ' Integer.MinValue is passed to CUtils.VarAsInt as the fallback value.
                    Dim fNeedExecScalar As Boolean = (queryString.IndexOf("IDENTITY()", StringComparison.OrdinalIgnoreCase) > 0) _
                                                     OrElse (queryString.IndexOf("@@IDENTITY", StringComparison.OrdinalIgnoreCase) > 0)

                    Trace.WriteLine(queryString, MELRETIXNetDal.TraceCategory)
                    If fNeedExecScalar Then
                        ret = CUtils.VarAsInt(oSqlCommand.ExecuteScalar(), Integer.MinValue)
                    Else
                        ret = oSqlCommand.ExecuteNonQuery()
                    End If
                End Using

            Finally
                ' Runs whether or not the command failed, so a local connection that isn't being
                ' maintained is closed after every call.
                DisposeConnection()
            End Try

            Return ret
        Catch ex As Exception
            CUtils.TraceException(ex)
            Throw New MelretixDataAccessLayerException("Failed to execute query (see inner exception)", ex)
        End Try

    End Function

    Public Function ExecQuery(queryString As String) As Integer Implements IPSFNetDal.ExecQuery
        Return ExecQuery(queryString, False)
    End Function

    ''' <summary>
    ''' Reused per instance by the MelretixSqlHelper overloads and cleared through Length = 0 before
    ''' each render. Calls on one instance therefore share it, and its content is only valid until
    ''' the next render.
    ''' </summary>
    Private ReadOnly _queryBuffer As New StringBuilder(1024)

    Public Function ExecQuery(sql As MelretixSqlHelper, nonTransactional As Boolean) As Integer Implements IPSFNetDal.ExecQuery

        Try
            If sql Is Nothing Then ' Zero -- because nothing's never been affected whenever it's been tried so far
                Return 0
            End If
            If Not sql.HasParameters Then ' Trivial case -- just an unprepared straight up query
                Return ExecQuery(sql.ToString(), nonTransactional)
            End If
            ' The helper renders its text with NoParameters forced True, and the caller's setting
            ' is then restored. Both the short-query exit and the normal path restore it. Unlike
            ' the string overload, this rendered text doesn't pass through FixQuery.
            Dim saveSuppressParms As Boolean = sql.NoParameters
            sql.NoParameters = True
            _queryBuffer.Length = 0
            sql.ToStringBuilder(_queryBuffer)
            If _queryBuffer.Length < 5 Then ' prevent erroneous call
                sql.NoParameters = saveSuppressParms
                Return -1
            End If
            sql.NoParameters = saveSuppressParms

            Dim ret As Integer

            Try
                Using oSqlCommand As New SqlCommand(_queryBuffer.ToString(), GetConnection(nonTransactional).InternalConnection)
                    oSqlCommand.CommandType = CommandType.Text
                    oSqlCommand.CommandTimeout = CommandTimeout
                    ' Parameters are copied onto the command by the helper before the transaction
                    ' is attached.
                    sql.GetParameters(oSqlCommand)
                    If Not nonTransactional Then
                        oSqlCommand.Transaction = GetTransaction()
                    End If

                    Trace.WriteLine(_queryBuffer.ToString(), MELRETIXNetDal.TraceCategory)
                    ' Whether to return an identity comes from the helper's own flag rather than
                    ' from scanning the text.
                    If sql.IsIdentitySelected Then
                        ret = CUtils.VarAsInt(oSqlCommand.ExecuteScalar(), Integer.MinValue)
                    Else
                        ret = oSqlCommand.ExecuteNonQuery()
                    End If
                End Using

            Finally
                DisposeConnection()
            End Try

            Return ret

        Catch ex As Exception
            CUtils.TraceException(ex)
            Throw New MelretixDataAccessLayerException("Failed to execute query (see inner exception)", ex)
        End Try

    End Function

    Public Function ExecQuery(sql As MelretixSqlHelper) As Integer Implements IPSFNetDal.ExecQuery
        Return ExecQuery(sql, False)
    End Function

    ''' <summary>
    ''' Unlike ExecQuery there is no minimum length check. Blank text becomes an empty command, and
    ''' the failure surfaces as MelretixDataAccessLayerException. ExecuteScalar gives Nothing when
    ''' no row comes back and DBNull for a NULL first column.
    ''' </summary>
    Public Function ExecScalarQuery(queryString As String, nonTransactional As Boolean) As Object Implements IPSFNetDal.ExecScalarQuery

        Try
            queryString = FixQuery(queryString)
            Dim result As Object

            Try
                Using oSqlCommand As New SqlCommand(queryString, GetConnection(nonTransactional).InternalConnection)
                    oSqlCommand.CommandType = CommandType.Text
                    oSqlCommand.CommandTimeout = CommandTimeout
                    If Not nonTransactional Then
                        oSqlCommand.Transaction = GetTransaction()
                    End If

                    Trace.WriteLine(queryString, MELRETIXNetDal.TraceCategory)
                    result = oSqlCommand.ExecuteScalar()
                    Trace.WriteLineIf(Not result Is Nothing, String.Format(CultureInfo.InvariantCulture, "Result: {0}", CUtils.VarAsStr(result)), MELRETIXNetDal.TraceCategory)
                    Trace.WriteLineIf(result Is Nothing, "(null result)", MELRETIXNetDal.TraceCategory)
                End Using

            Finally
                DisposeConnection()
            End Try

            Return result
        Catch ex As Exception
            CUtils.TraceException(ex)
            Throw New MelretixDataAccessLayerException("Failed to execute scalar query (see inner exception)", ex)
        End Try

    End Function

    Public Function ExecScalarQuery(queryString As String) As Object Implements IPSFNetDal.ExecScalarQuery
        Return ExecScalarQuery(queryString, False)
    End Function

    ''' <summary>
    ''' A Nothing helper returns Nothing. A helper without parameters goes through the string
    ''' overload, and therefore through FixQuery.
    ''' </summary>
    Public Function ExecScalarQuery(sql As MelretixSqlHelper, nonTransactional As Boolean) As Object Implements IPSFNetDal.ExecScalarQuery

        Try
            If sql Is Nothing Then
                Return Nothing
            End If
            If Not sql.HasParameters Then ' Trivial case -- just an unprepared straight up query
                Return ExecScalarQuery(sql.ToString(), nonTransactional)
            End If

            Dim saveSuppressParms As Boolean = sql.NoParameters
            sql.NoParameters = True
            _queryBuffer.Length = 0
            sql.ToStringBuilder(_queryBuffer)
            sql.NoParameters = saveSuppressParms

            Dim result As Object
            Try
                Using oSqlCommand As New SqlCommand(_queryBuffer.ToString(), GetConnection(nonTransactional).InternalConnection)
                    oSqlCommand.CommandType = CommandType.Text
                    oSqlCommand.CommandTimeout = CommandTimeout
                    sql.GetParameters(oSqlCommand)
                    If Not nonTransactional Then
                        oSqlCommand.Transaction = GetTransaction()
                    End If

                    Trace.WriteLine(_queryBuffer.ToString(), MELRETIXNetDal.TraceCategory)
                    result = oSqlCommand.ExecuteScalar()
                    Trace.WriteLineIf(Not result Is Nothing, String.Format(CultureInfo.InvariantCulture, "Result: {0}", result), MELRETIXNetDal.TraceCategory)
                    Trace.WriteLineIf(result Is Nothing, "(null result)", MELRETIXNetDal.TraceCategory)
                End Using

            Finally
                DisposeConnection()
            End Try

            Return result
        Catch ex As Exception
            CUtils.TraceException(ex)
            Throw New MelretixDataAccessLayerException("Failed to execute scalar query (see inner exception)", ex)
        End Try

    End Function

    Public Function ExecScalarQuery(sql As MelretixSqlHelper) As Object Implements IPSFNetDal.ExecScalarQuery
        Return ExecScalarQuery(sql, False)
    End Function

    ''' <summary>
    ''' useTransaction is the inverse of nonTransactional, so it is negated for GetConnection. The
    ''' name passes through FixQuery and must be at least 3 characters, otherwise -1 is returned.
    ''' The result is the procedure's return value, not a row count.
    ''' </summary>
    Public Function ExecSP(procedureName As String, useTransaction As Boolean, parameters As SqlParameter()) As Integer Implements IPSFNetDal.ExecSP

        Try
            procedureName = FixQuery(procedureName)
            If procedureName.Length < 3 Then ' prevent erroneous call
                Return -1
            End If
            Dim result As Integer

            Try
                Using oSqlCommand As New SqlCommand(procedureName, GetConnection(Not useTransaction).InternalConnection)
                    oSqlCommand.CommandType = CommandType.StoredProcedure
                    oSqlCommand.CommandTimeout = CommandTimeout

                    If useTransaction Then
                        oSqlCommand.Transaction = GetTransaction()
                    End If
                    If Not parameters Is Nothing Then
                        For Each param As SqlParameter In parameters
                            oSqlCommand.Parameters.Add(param)
                        Next
                    End If
                    ' The return-value parameter is added after the caller's parameters and read
                    ' back once ExecuteNonQuery completes.
                    Dim returnParameter As New SqlParameter("RETURN_VALUE", SqlDbType.Int) With {.Direction = ParameterDirection.ReturnValue}
                    oSqlCommand.Parameters.Add(returnParameter)

                    Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "Procedure {0}", procedureName), MELRETIXNetDal.TraceCategory)
                    oSqlCommand.ExecuteNonQuery()
                    result = CUtils.VarAsInt(oSqlCommand.Parameters("RETURN_VALUE").Value)
                    Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "Value {0} returned", result), MELRETIXNetDal.TraceCategory)
                    ' Clearing detaches the caller's SqlParameter objects, because a SqlParameter
                    ' can belong to only one command. The caller can then reuse them in another
                    ' call.
                    oSqlCommand.Parameters.Clear()
                End Using

            Finally
                DisposeConnection()
            End Try

            Return result
        Catch ex As Exception
            CUtils.TraceException(ex)
            Throw New MelretixDataAccessLayerException(String.Concat("Failed to execute stored procedure ", procedureName, " (see inner exception)"), ex)
        End Try

    End Function

    ''' <summary>
    ''' Runs without parameters; useTransaction is passed through as given.
    ''' </summary>
    Public Function ExecSP(procedureName As String, useTransaction As Boolean) As Integer Implements IPSFNetDal.ExecSP
        Return ExecSP(procedureName, useTransaction, Nothing)
    End Function

    ''' <summary>
    ''' Runs the procedure with no transaction and no parameters.
    ''' </summary>
    Public Function ExecSP(procedureName As String) As Integer Implements IPSFNetDal.ExecSP
        Return ExecSP(procedureName, False, Nothing)
    End Function

    ''' <summary>
    ''' Opens its own connection instead of using GetConnection, so the reader never joins a
    ''' transaction. The connection string comes from the override first, then from the session;
    ''' when neither exists, MelretixInvalidOperationException is thrown and wrapped.
    ''' </summary>
    <Obsolete("Use GetReader() method instead.")>
    Public Function GetDatareader(queryString As String) As SqlDataReader Implements IPSFNetDal.GetDatareader

        queryString = FixQuery(queryString)
        Dim localConnection As IMelretixDbConnection = Nothing

        Dim result As SqlDataReader = Nothing

        Try
            Dim connectionString As String = _connectionOverride

            If String.IsNullOrWhiteSpace(connectionString) AndAlso Not ContextUtilities.Session Is Nothing Then
                connectionString = ContextUtilities.Session.DbConnectionString
            End If
            If String.IsNullOrWhiteSpace(connectionString) AndAlso Not localConnection Is Nothing Then
                connectionString = localConnection.ConnectionString
            End If
            If String.IsNullOrWhiteSpace(connectionString) Then
                Throw New MelretixInvalidOperationException("No connection available")
            End If

            localConnection = MelretixDbConnection.CreateInstance(connectionString)
            localConnection.Open()

            Using oSqlCommand As New SqlCommand(queryString, localConnection.InternalConnection)
                oSqlCommand.CommandType = CommandType.Text
                oSqlCommand.CommandTimeout = CommandTimeout

                Trace.WriteLine(queryString, MELRETIXNetDal.TraceCategory)

                ' Passing CloseConnection hands ownership of the connection to the reader: the
                ' caller must close the reader to release it.
                result = oSqlCommand.ExecuteReader(CommandBehavior.CloseConnection)  ' connection will be disposed of when the reader gets closed
                Trace.WriteLineIf(Not result.HasRows, "(No data returned)", MELRETIXNetDal.TraceCategory)

            End Using

        Catch ex As Exception
            CUtils.TraceException(ex)
            Throw New MelretixDataAccessLayerException("Failed to query SqlDataReader (see inner exception)", ex)
        Finally
            ' The connection is disposed here only if no reader was produced or the reader is
            ' already closed; otherwise the open reader owns it.
            If Not localConnection Is Nothing AndAlso (result Is Nothing OrElse result.IsClosed) Then
                localConnection.Dispose()
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Resolves the connection in the same way as the string overload, but exceptions here
    ''' propagate unwrapped. The rendered helper text doesn't pass through FixQuery.
    ''' </summary>
    <Obsolete("Use GetReader() method instead.")>
    Public Function GetDatareader(sql As MelretixSqlHelper) As SqlDataReader Implements IPSFNetDal.GetDatareader

        If sql Is Nothing Then
            Return Nothing
        ElseIf Not sql.HasParameters Then ' Trivial case -- just an unprepared straight up query
            Return GetDatareader(sql.ToString())
        End If

        Dim localConnection As IMelretixDbConnection = Nothing

        Dim result As SqlDataReader = Nothing

        Try
            Dim saveSuppressParms As Boolean = sql.NoParameters
            sql.NoParameters = True
            _queryBuffer.Length = 0
            sql.ToStringBuilder(_queryBuffer)
            sql.NoParameters = saveSuppressParms

            Dim connectionString As String = _connectionOverride

            If String.IsNullOrWhiteSpace(connectionString) AndAlso Not ContextUtilities.Session Is Nothing Then
                connectionString = ContextUtilities.Session.DbConnectionString
            End If
            If String.IsNullOrWhiteSpace(connectionString) AndAlso Not localConnection Is Nothing Then
                connectionString = localConnection.ConnectionString
            End If
            If String.IsNullOrWhiteSpace(connectionString) Then
                Throw New MelretixInvalidOperationException("No connection available")
            End If

            localConnection = MelretixDbConnection.CreateInstance(connectionString)
            localConnection.Open()

            Using oSqlCommand As New SqlCommand(_queryBuffer.ToString(), localConnection.InternalConnection)
                oSqlCommand.CommandType = CommandType.Text
                oSqlCommand.CommandTimeout = CommandTimeout
                sql.GetParameters(oSqlCommand)

                Trace.WriteLine(_queryBuffer.ToString(), MELRETIXNetDal.TraceCategory)

                result = oSqlCommand.ExecuteReader(CommandBehavior.CloseConnection)  ' connection will be disposed of when the reader gets closed
                Trace.WriteLineIf(Not result.HasRows, "(No data returned)", MELRETIXNetDal.TraceCategory)

            End Using

        Finally
            If Not localConnection Is Nothing AndAlso (result Is Nothing OrElse result.IsClosed) Then
                localConnection.Dispose()
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Wraps the reader in DalDataReader, keeping the same obligation to close it. A Nothing reader
    ''' gives Nothing.
    ''' </summary>
    Public Function GetReader(queryString As String) As IDalDataReader Implements IPSFNetDal.GetReader

        Dim result As SqlDataReader = GetDatareader(queryString)

        If result Is Nothing Then
            Return Nothing
        Else
            Return New DalDataReader(result)
        End If
    End Function


    ''' <summary>
    ''' Same as the string overload, but a Nothing helper also yields Nothing.
    ''' </summary>
    Public Function GetReader(sql As MelretixSqlHelper) As IDalDataReader Implements IPSFNetDal.GetReader

        Dim result As SqlDataReader = GetDatareader(sql)

        If result Is Nothing Then
            Return Nothing
        Else
            Return New DalDataReader(result)
        End If
    End Function

    ''' <summary>
    ''' With no override and a session present, the session connection string is copied into the
    ''' override. From then on this instance always uses a local connection, for this call and for
    ''' later ones too.
    ''' </summary>
    Public Function GetDataset(queryString As String, tableName As String) As DataSet Implements IPSFNetDal.GetDataset

        Try
            queryString = FixQuery(queryString)
            If String.IsNullOrWhiteSpace(_connectionOverride) AndAlso ContextUtilities.HaveSession Then
                SetConnection(ContextUtilities.Session.DbConnectionString)
            End If

            Trace.WriteLine(queryString, MELRETIXNetDal.TraceCategory)

            Dim ds As New DataSet With {.Locale = CultureInfo.InvariantCulture}

            Try

                ' GetConnection(True) makes the fill non-transactional. The connection is already
                ' open, so Fill leaves it open and DisposeConnection closes it afterwards.
                Using oSqlDataAdaptor As New SqlDataAdapter(queryString, GetConnection(True).InternalConnection)
                    oSqlDataAdaptor.SelectCommand.CommandTimeout = CommandTimeout
                    oSqlDataAdaptor.Fill(ds, tableName)
                End Using

            Finally
                DisposeConnection()
            End Try

            Return ds
        Catch ex As Exception
            CUtils.TraceException(ex)
            Throw New MelretixDataAccessLayerException("Failed to query DataSet (see inner exception)", ex)
        End Try

    End Function

    ''' <summary>
    ''' A Nothing helper returns Nothing, and a helper without parameters goes through the string
    ''' overload. Otherwise the text is rendered and used as in the parameterised ExecQuery, without
    ''' FixQuery.
    ''' </summary>
    Public Function GetDataset(sql As MelretixSqlHelper, tableName As String) As DataSet Implements IPSFNetDal.GetDataset

        If sql Is Nothing Then
            Return Nothing
        ElseIf Not sql.HasParameters Then ' Trivial case -- just an unprepared straight up query
            Return GetDataset(sql.ToString(), tableName)
        End If

        Try
            Dim saveSuppressParms As Boolean = sql.NoParameters
            sql.NoParameters = True
            _queryBuffer.Length = 0
            sql.ToStringBuilder(_queryBuffer)
            sql.NoParameters = saveSuppressParms

            If String.IsNullOrWhiteSpace(_connectionOverride) AndAlso ContextUtilities.HaveSession Then
                SetConnection(ContextUtilities.Session.DbConnectionString)
            End If

            Dim ds As New DataSet With {.Locale = CultureInfo.InvariantCulture}

            Try

                Using oSqlDataAdaptor As New SqlDataAdapter(_queryBuffer.ToString(), GetConnection(True).InternalConnection)
                    sql.GetParameters(oSqlDataAdaptor.SelectCommand)

                    Trace.WriteLine(_queryBuffer, MELRETIXNetDal.TraceCategory)
                    oSqlDataAdaptor.SelectCommand.CommandTimeout = CommandTimeout
                    oSqlDataAdaptor.Fill(ds, tableName)
                End Using

            Finally
                DisposeConnection()
            End Try

            Return ds
        Catch ex As Exception
            CUtils.TraceException(ex)
            Throw New MelretixDataAccessLayerException("Failed to query DataSet (see inner exception)", ex)
        End Try

    End Function

    ''' <summary>
    ''' Text between matches is copied unchanged. Each single-quoted literal gets an N unless the
    ''' character right before it is already N, and a space is added when the preceding character is
    ''' a letter or digit. For example, a='x' becomes a=N'x', and LIKE'x' becomes LIKE N'x'. Blank
    ''' input returns an empty string, and SuppressNVarCharUsage returns the text unchanged.
    ''' </summary>
    Private Shared Function FixQuery(query As String) As String

        ' Prefix string literals with "N" to declare it as "unicode"; required to enable passing
        ' UTF-8 characters into the database properly.  Ignore existing "N"s for idempotency, though
        ' they are very likely a mistake...

        ' This will ignore prefix code when it's in a string, e.g. 'this string contains the characters '+'''+'SELECT^M N 1'...

        If String.IsNullOrWhiteSpace(query) Then
            Return String.Empty
        End If

        If SuppressNVarCharUsage Then
            Return query
        End If

        Dim rtn As New StringBuilder
        ' The pattern matches a whole single-quoted literal, where a doubled '' stays inside it,
        ' or a bracketed name, where ]] stays inside it. So 'O''Brien' is one literal, and a quote
        ' inside [it's] is never treated as the start of a literal.
        Dim re As New Regex("'[^']*(?:''[^']*)*'|\[[^\[]*(?:]][^\[]*)*]")  'Find all the data literals (either enclosed in [] or '' in queries. That is the only thing we should be touching
        Dim m As Match = re.Match(query)
        Dim p As Integer = 0

        Do While m.Success
            If p < m.Index Then
                rtn.Append(query.Substring(p, m.Index - p)) 'Append everything through the previous match to our return string
            End If
            p = m.Index + m.Length
            If m.Length <> 0 Then
                ' Bracketed names are appended exactly as matched.
                If m.Value(0) = "'"c Then                       'For [] blocks, there's nothing to do
                    If m.Index = 0 OrElse query(m.Index - 1) <> "N"c Then  'Put in an N
                        If m.Index > 0 AndAlso Char.IsLetterOrDigit(query(m.Index - 1)) Then 'If N immediately follows something it can't be separating the N from the string
                            rtn.Append(" "c)
                        End If
                        rtn.Append("N"c)
                    End If
                End If
                rtn.Append(m.Value) 'Put in the part that the regular expression matched
            End If
            m = m.NextMatch() 'get the next match
        Loop
        If p < query.Length Then
            rtn.Append(query.Substring(p, query.Length - p))
        End If

        Return rtn.ToString()

    End Function

    ''' <summary>
    ''' The setter only honours True; assigning False leaves the flag as it is.
    ''' </summary>
    Public Property MaintainLocalConnection As Boolean Implements IPSFNetDal.MaintainLocalConnection
        Get
            Return _maintainLocalConnection
        End Get
        Set(value As Boolean)
            If value Then
                _maintainLocalConnection = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Registers the local transaction with StartManualTrans, then signals SetComplete or SetAbort
    ''' before committing or rolling back, and then disposes and clears it. Without a local
    ''' transaction nothing is committed or rolled back.
    ''' </summary>
    Public Sub CommitLocalTrans(commit As Boolean) Implements IPSFNetDal.CommitLocalTrans

        If Not _localTrans Is Nothing Then
            ContextUtilities.StartManualTrans(_localTrans)
            If commit Then
                ContextUtilities.SetComplete()
                _localTrans.Commit()
            Else
                ContextUtilities.SetAbort()
                _localTrans.Rollback()
            End If
            _localTrans.Dispose()
            _localTrans = Nothing
        End If
        MaintainLocalConnection = False
    End Sub

    ''' <summary>
    ''' The adapter type name is built by replacing DataReader with DataAdapter in the reader's full
    ''' type name, and the type is looked up in the reader's own assembly. For SqlDataReader this
    ''' gives SqlDataAdapter. Its non-public Fill is then called with start record 0 and a limit of
    ''' 999999 records, and the reader is closed afterwards. A Nothing reader does nothing. A reader
    ''' type with no matching adapter type makes Activator.CreateInstance throw.
    ''' </summary>
    Public Shared Sub FillDatasetFromReader(datasetToFill As DataSet, tableName As String, reader As IDataReader)

        ' Neat little trick to fill a datareader from a dataset, even though at a semantical level, we actually want
        ' to do it the other way around.  This runs the Fill() method in the sqlDataAdapter class against the datareader just
        ' as if it were a regular database query, filling up a data set from a record set.  The two run through the same API,
        ' no data gets serialized as XML in the background.  So, we get a DataSet (configured exactly like otherwise), from a reader
        ' with the attendant robustness that we need.

        If reader IsNot Nothing Then
            Dim readerType As Type = reader.GetType()
            Dim adapterName As String = readerType.FullName.Replace("DataReader", "DataAdapter")
            Dim adapterType As Type = readerType.Assembly.GetType(adapterName)

            Dim adapterInstance As Object = Activator.CreateInstance(adapterType)
            Dim args() As Object = New Object() {datasetToFill, tableName, reader, 0, 999999}
            adapterType.InvokeMember("Fill", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or
                                     Reflection.BindingFlags.InvokeMethod, Nothing, adapterInstance, args, CultureInfo.InvariantCulture)
            reader.Close()
        End If

    End Sub

End Class


''' <summary>
''' RequiresNew gives this wrapper its own transaction context. The wrapped DAL is kept on one
''' connection, with a forced transaction, until Commit, Abort or Dispose.
''' </summary>
<ComVisible(False), Transaction(TransactionOption.RequiresNew), MELRETIXContext()>
Public Class NetDALTrans
    Inherits ContextBoundObject
    Implements INetDALTrans

    ''' <summary>
    ''' Created lazily by the DAL property and cleared by DropDal once the transaction is finished.
    ''' </summary>
    Private _dal As MELRETIXNetDal

    ''' <summary>
    ''' DAL wrapped with this transaction object
    ''' </summary>
    Public ReadOnly Property DAL As MELRETIXNetDal
        Get
            ' Every access reapplies these settings. Commit is inhibited, ForceTransaction is set
            ' when no ambient transaction exists so that GetTransaction begins a local one, and
            ' the DAL is told to keep its connection between calls.
            ContextUtilities.InhibitCommit(True) ' Can't have people committing or aborting the trans
            If Not ContextUtilities.HaveDbTransaction Then
                ContextUtilities.ForceTransaction = True
            End If
            If _dal Is Nothing Then
                _dal = New MELRETIXNetDal
            End If
            _dal.MaintainLocalConnection = True
            Return _dal
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose

        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' Disposing a wrapper whose DAL was never committed or aborted rolls the work back through
    ''' Abort.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _dal Is Nothing Then
            Abort()
        End If
    End Sub

    ''' <summary>
    ''' The inhibit and force flags are cleared before committing. If the context is already
    ''' aborting, the commit is skipped but the DAL is still dropped; its Dispose then releases the
    ''' transaction and connection.
    ''' </summary>
    Public Sub Commit()

        ContextUtilities.InhibitCommit(False)
        ContextUtilities.ForceTransaction = False
        If Not _dal Is Nothing Then
            If Not ContextUtilities.IsAborting Then
                _dal.CommitLocalTrans(True)
            End If
            DropDal()
        End If

    End Sub

    ''' <summary>
    ''' SetAbort is signalled before the local rollback. The DAL is dropped only if one was created,
    ''' and the flags are cleared either way.
    ''' </summary>
    Public Sub Abort()

        ContextUtilities.InhibitCommit(False)
        ContextUtilities.ForceTransaction = False
        ContextUtilities.SetAbort()
        If Not _dal Is Nothing Then
            _dal.CommitLocalTrans(False)
            DropDal()
        End If

    End Sub

    ''' <summary>
    ''' Disposing the DAL clears its maintain flag and so closes its connection and any remaining
    ''' transaction.
    ''' </summary>
    Private Sub DropDal()

        If Not _dal Is Nothing Then
            _dal.Dispose()
            _dal = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The interface's DAL goes through the same getter, so it has the same side effects on every
    ''' access.
    ''' </summary>
    Private ReadOnly Property InterfaceDal As IPSFNetDal Implements INetDALTrans.DAL
        Get
            Return DAL
        End Get
    End Property

End Class
