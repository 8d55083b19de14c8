Imports System.Data.SqlClient

''' <summary>
''' Queries and transactions through MELRETIXNetDal against the SQL Server stand-in.
''' </summary>
<Collection("Library")>
Public Class DataAccessTests

    Private ReadOnly _fixture As LibraryFixture
    ''' <summary>
    ''' Shared so that the table is created once per run, since xUnit builds a new instance of the
    ''' class for every test.
    ''' </summary>
    Private Shared _tableCreated As Boolean

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
        If Not _tableCreated Then _fixture.Execute(LibraryFixture.Database, "CREATE TABLE [DAL_TEST] ([ID] int IDENTITY(1,1) NOT NULL, [NAME] nvarchar(20) NOT NULL, [AMOUNT] decimal(28,6) NULL)")
        _tableCreated = True
    End Sub

    ''' <summary>
    ''' Builds an insert of the given name and amount 2.5 as parameters without running it, so each
    ''' test chooses the data access object that runs it and may add SelectIdentity first.
    ''' </summary>
    Private Function Insert(name As String) As MelretixSqlHelper
        Dim sql As New MelretixSqlHelper(LibraryFixture.Database)
        sql.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
        sql.AddTable("[DAL_TEST]")
        sql.AddValue("[NAME]", sql.AddParameter(name))
        sql.AddValue("[AMOUNT]", sql.AddParameter(2.5D))
        Return sql
    End Function

    Private Function CountOf(name As String) As Integer
        ' Counts through the fixture's own connection, apart from the data access object under
        ' test.
        Return CInt(_fixture.Scalar(LibraryFixture.Database, "SELECT COUNT(*) FROM [DAL_TEST] WHERE [NAME]=@P1", name))
    End Function

    <Fact>
    Public Sub QueriesRunOnAConnectionString()
        Using dal = MELRETIXNetDal.CreateInstance(_fixture.ConnectionString(LibraryFixture.Database))
            Dim sqlInsert = Insert("alpha")
            ' With SelectIdentity, ExecQuery returns the new ID; without it, as in the next test,
            ' it returns the affected row count of 1.
            sqlInsert.SelectIdentity()
            Dim id = dal.ExecQuery(sqlInsert)
            Assert.True(id > 0)

            Using sql As New MelretixSqlHelper(LibraryFixture.Database)
                sql.AddStatement()
                sql.SetLimit(1)
                sql.AddTable("[DAL_TEST]")
                sql.AddField("[NAME]", "[AMOUNT]")
                sql.AddStatementPredicate("[ID]=" & sql.AddParameter(id))
                ' ExecScalarQuery gives the first field, NAME; in the reader AMOUNT is at index 1.
                Assert.Equal("alpha", dal.ExecScalarQuery(sql))
                Using reader = dal.GetReader(sql)
                    Assert.True(reader.Read())
                    Assert.Equal(2.5D, CDec(reader.GetValue(1)))
                End Using
                ' GetDataset fills a table named T from the same statement and parameters.
                Dim table = dal.GetDataset(sql, "T").Tables("T")
                Assert.Equal("alpha", table.Rows(0)("NAME"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub QueriesRunOnTheSessionContext()
        Using dal = MELRETIXNetDal.CreateInstance(_fixture.Session)
            Assert.Equal(1, dal.ExecQuery(Insert("beta")))
            ' A plain SQL string on the session context names the table together with its
            ' database, as db..[DAL_TEST].
            Assert.Equal(1, CUtils.VarAsInt(dal.ExecScalarQuery("SELECT COUNT(*) FROM " & LibraryFixture.Database & "..[DAL_TEST] WHERE [NAME]='beta'")))

            ' A quoted literal value is stored without its quotes.
            Using literal As New MelretixSqlHelper(LibraryFixture.Database)
                literal.AddStatement(MelretixSqlHelper.TypeOfStatement.InsertStatement)
                literal.AddTable("[DAL_TEST]")
                ' The value is passed as SQL text rather than through AddParameter.
                literal.AddValue("[NAME]", "N'zeta'")
                Assert.Equal(1, dal.ExecQuery(literal))
            End Using
            Assert.Equal(1, CountOf("zeta"))
        End Using
    End Sub

    <Fact>
    Public Sub NetDalTransCommitsOrRollsBackTheStatementsTogether()
        ' Statements on a NetDALTrans's DAL share one transaction: Commit keeps both gamma rows,
        ' Abort leaves no delta row, and the same holds on a session context for epsilon.
        Using transaction As New NetDALTrans()
            transaction.DAL.SetConnection(_fixture.ConnectionString(LibraryFixture.Database))
            transaction.DAL.ExecQuery(Insert("gamma"))
            transaction.DAL.ExecQuery(Insert("gamma"))
            transaction.Commit()
        End Using
        Assert.Equal(2, CountOf("gamma"))

        Using transaction As New NetDALTrans()
            transaction.DAL.SetConnection(_fixture.ConnectionString(LibraryFixture.Database))
            transaction.DAL.ExecQuery(Insert("delta"))
            transaction.Abort()
        End Using
        Assert.Equal(0, CountOf("delta"))

        Using transaction As New NetDALTrans()
            transaction.DAL.SetSession(_fixture.Session)
            transaction.DAL.ExecQuery(Insert("epsilon"))
            transaction.Abort()
        End Using
        Assert.Equal(0, CountOf("epsilon"))
    End Sub

    <Fact>
    Public Sub AFailingStatementRaisesTheDataAccessException()
        Using dal = MELRETIXNetDal.CreateInstance(_fixture.ConnectionString(LibraryFixture.Database))
            ' The SQL error arrives wrapped, and the inner SqlException names the missing table.
            Dim failure = Assert.Throws(Of MelretixDataAccessLayerException)(Function() dal.ExecQuery("UPDATE [NO_SUCH_TABLE] SET [X]=1"))
            Assert.IsType(Of SqlException)(failure.InnerException)
            Assert.Contains("NO_SUCH_TABLE", failure.InnerException.Message)
        End Using
    End Sub

End Class
