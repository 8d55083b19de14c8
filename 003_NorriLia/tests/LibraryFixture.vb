Imports System.Data.SqlClient
Imports System.IO
Imports SqlServerStandIn

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in in-process, creates PSFSYSTEM, PSFAUDIT and one company
''' database from 003_NorriLia/sql, adds a user with access to one company, and signs in as the
''' program does ([Shared].PsfDatabaseAccess).
''' </summary>
Public Class LibraryFixture
    Implements IDisposable

    Public Const Database As String = "ACCOUNTS"
    Public Const Company As String = "MAIN"
    Public Const User As String = "ANNA"
    Public Const Password As String = "Secret1"
    Public Const Group As String = "CLERKS"

    Public ReadOnly Server As String
    Private ReadOnly _standIn As StandInServer
    Private ReadOnly _folder As String
    Private ReadOnly _access As [Shared].PsfDatabaseAccess

    Public Sub New()
        _folder = Path.Combine(Path.GetTempPath(), "norrilia-" & Guid.NewGuid().ToString("N"))
        _standIn = New StandInServer(_folder)
        Server = "127.0.0.1," & _standIn.Start(0)
        For Each name In {"PSFSYSTEM", "PSFAUDIT", Database}
            CreateDatabase(name, If(name = Database, "Company", name))
        Next
        Execute("PSFSYSTEM", "INSERT INTO [M_DATABASE] ([NAME],[TITLE],[VERSION]) VALUES (@P1,'Test accounts',700)", Database)
        AddUser(User, Group, Password)
        Execute("PSFSYSTEM", "INSERT INTO [M_ACCESS] ([USERGROUP],[DATABASE],[APPLICATION],[COMPANYCODE],[ACCESS],[ACCESSLEVEL]) VALUES (@P1,@P2,'Accounting',@P3,6,9)", Group, Database, Company)
        Execute(Database, "INSERT INTO [M_COMPANY] ([COMPANYCODE],[TITLE]) VALUES (@P1,'Main company')", Company)
        _access = New [Shared].PsfDatabaseAccess()
        If Not _access.InitialiseSession(False, Server, Database, User, Company, Password) Then Throw New InvalidOperationException("sign-in failed")
    End Sub

    ''' <summary>
    ''' The signed-in session.
    ''' </summary>
    Public ReadOnly Property Session As IPSFSession
        Get
            Return _access.Session
        End Get
    End Property

    ''' <summary>
    ''' Creates a database on the stand-in from a script of 003_NorriLia/sql (Company, PSFSYSTEM, ...).
    ''' </summary>
    Public Sub CreateDatabase(name As String, script As String)
        Execute("PSFSYSTEM", "CREATE DATABASE " & name)
        Execute(name, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql", script & ".sql")))
    End Sub

    Public Sub AddUser(userId As String, userGroup As String, userPassword As String)
        Execute("PSFSYSTEM", "INSERT INTO [M_USER] ([USERID],[TITLE],[USERGROUP],[PASSWORD]) VALUES (@P1,@P2,@P3,@P4)",
                userId, userId & " (test)", userGroup, CUtils.CreateSHA256Hash(userPassword))
    End Sub

    ''' <summary>
    ''' Runs a batch on a database of the stand-in, with @P1, @P2 ... as parameters.
    ''' </summary>
    Public Function Execute(databaseName As String, sql As String, ParamArray values() As Object) As Integer
        Return Run(databaseName, sql, values, Function(command) command.ExecuteNonQuery())
    End Function

    ''' <summary>
    ''' The first value the query gives.
    ''' </summary>
    Public Function Scalar(databaseName As String, sql As String, ParamArray values() As Object) As Object
        Return Run(databaseName, sql, values, Function(command) command.ExecuteScalar())
    End Function

    Private Function Run(Of T)(databaseName As String, sql As String, values() As Object, action As Func(Of SqlCommand, T)) As T
        Using connection As New SqlConnection(ConnectionString(databaseName))
            connection.Open()
            Using command As New SqlCommand(sql, connection)
                For i = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@P" & (i + 1), If(values(i), DBNull.Value))
                Next
                Return action(command)
            End Using
        End Using
    End Function

    Public Function ConnectionString(databaseName As String) As String
        Return New SqlConnectionStringBuilder(MELRETIXNetSystem.___ConnectionString(Server)) With {.InitialCatalog = databaseName}.ConnectionString
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _access.Dispose()
        _standIn.Dispose()
        SqlConnection.ClearAllPools()
        Try
            Directory.Delete(_folder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class

''' <summary>
''' What the tests ask of what a business object reported.
''' </summary>
Public Module Reported

    ''' <summary>
    ''' The message numbers of the errors and warnings of the last call.
    ''' </summary>
    Public Function ErrorNumbers(businessObject As IPSFBO_Base) As List(Of Integer)
        Return Enumerable.Range(0, businessObject.Errors.TotalCount).Select(Function(i) businessObject.Errors.Number(i)).ToList()
    End Function

    ''' <summary>
    ''' One field of every item of a list, as text.
    ''' </summary>
    Public Function Values(list As IPSFNetDataList, field As Integer) As List(Of String)
        Dim result As New List(Of String)
        For Each item As IPSFNetDataItem In list
            result.Add(CStr(item.Value(field)))
        Next
        Return result
    End Function

End Module

<CollectionDefinition("Library")>
Public Class LibraryCollection
    Implements ICollectionFixture(Of LibraryFixture)
End Class
