''' <summary>
''' The session after sign-in, and the system functions it rests on.
''' </summary>
<Collection("Library")>
Public Class SignInTests

    ''' <summary>
    ''' Injected once per test collection through the Library collection attribute, so every test
    ''' here shares one server, database and signed-in session; rows a test adds stay for later
    ''' tests, which is why each test signs in with a user name of its own.
    ''' </summary>
    Private ReadOnly _fixture As LibraryFixture

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
    End Sub

    ''' <summary>
    ''' Opens a new access object with the fixture's server, database and company but a
    ''' caller-chosen user, and asserts that initialisation succeeded, so a failed sign-in stops the
    ''' test here rather than at a later call; the caller must dispose the result.
    ''' </summary>
    Private Function SignIn(userId As String, userPassword As String) As [Shared].PsfDatabaseAccess
        Dim access As New [Shared].PsfDatabaseAccess()
        Assert.True(access.InitialiseSession(False, _fixture.Server, LibraryFixture.Database, userId, LibraryFixture.Company, userPassword))
        Return access
    End Function

    <Fact>
    Public Sub TheSessionKnowsItsUserCompanyAccessAndDatabase()
        ' Reads the fixture's long-lived session rather than a new one, so these values reflect
        ' what the fixture set up, including a null connection string on that session.
        Dim session = _fixture.Session
        Assert.True(session.IsInitialised)
        Assert.Equal(LibraryFixture.User, session.UserId)
        Assert.Equal(LibraryFixture.Group, session.UserGroup)
        Assert.Equal(LibraryFixture.User & " (test)", session.UserTitle)
        Assert.Equal(LibraryFixture.Company, session.ActiveCompany)
        Assert.Equal("Main company", session.CompanyTitle)
        Assert.Equal(MELRETIXNetSystem.PSFALLOWED_ACCESS.PSFAA_FULL, session.AllowedAccess)
        Assert.Equal(9, session.GroupAccessLevel)
        Assert.Equal(700, session.DatabaseVersion)
        Assert.Equal("GBP", session.HomeCurrency)
        Assert.Null(session.DbConnectionString)
    End Sub

    <Fact>
    Public Sub TheSupportAccountSignsInAsAnAdministrator()
        ' The account is stored under NOGROUP, yet the test expects the signed-in session to
        ' report PSFADMIN with full access, so for this user name the reported group does not come
        ' from the stored group.
        _fixture.AddUser("SUPADMIN", "NOGROUP", "Support1")
        Using access = SignIn("SUPADMIN", "Support1")
            Assert.Equal("PSFADMIN", access.Session.UserGroup)
            Assert.Equal(MELRETIXNetSystem.PSFALLOWED_ACCESS.PSFAA_FULL, access.Session.AllowedAccess)
        End Using
    End Sub

    <Fact>
    Public Sub PasswordsAreValidWrongOrExpired()
        _fixture.AddUser("PWUSER", LibraryFixture.Group, "Pass1")
        ' The check returns 1 for a match, 0 for a wrong password or unknown user, and -1 once the
        ' expiry has passed; the lower-case "pass1" giving 0 shows the comparison is
        ' case-sensitive.
        Assert.Equal(1, MELRETIXNetSystem.ValidateUserPassword(_fixture.Server, "PWUSER", "Pass1"))
        Assert.Equal(0, MELRETIXNetSystem.ValidateUserPassword(_fixture.Server, "PWUSER", "pass1"))
        Assert.Equal(0, MELRETIXNetSystem.ValidateUserPassword(_fixture.Server, "NOBODY", "Pass1"))
        ' Putting the expiry one minute in the past makes the password already expired when it is
        ' next validated.
        _fixture.Execute("PSFSYSTEM", "UPDATE [M_USER] SET [PWDEXPIRES]=@P1 WHERE [USERID]='PWUSER'", Date.Now.AddMinutes(-1))
        Assert.Equal(-1, MELRETIXNetSystem.ValidateUserPassword(_fixture.Server, "PWUSER", "Pass1"))
    End Sub

    <Fact>
    Public Sub AUserChangesTheirPassword()
        _fixture.AddUser("CHANGER", LibraryFixture.Group, "First1")
        Using access = SignIn("CHANGER", "First1")
            ' A wrong current password must throw, and the next call then succeeds with "First1",
            ' which shows the failed attempt left the old password in place.
            Assert.Throws(Of MelretixSecurityException)(Sub() access.Session.ChangeUserPassword("wrong", "Second2"))
            access.Session.ChangeUserPassword("First1", "Second2")
        End Using
        ' The check runs after the session is disposed and goes straight to the server, so the
        ' change must already be stored.
        Assert.Equal(0, MELRETIXNetSystem.ValidateUserPassword(_fixture.Server, "CHANGER", "First1"))
        Assert.Equal(1, MELRETIXNetSystem.ValidateUserPassword(_fixture.Server, "CHANGER", "Second2"))
    End Sub

    <Fact>
    Public Sub SettingsAndUserSettingsAreKept()
        Dim session = _fixture.Session
        MELRETIXNetSystem.SetSettings(_fixture.Server, LibraryFixture.Database, "TESTS", "COLOUR", String.Empty, "green")
        ' The second write replaces the first value for the same section and key instead of adding
        ' a second entry.
        MELRETIXNetSystem.SetSettings(_fixture.Server, LibraryFixture.Database, "TESTS", "COLOUR", String.Empty, "blue")
        Assert.Equal("blue", MELRETIXNetSystem.Settings(_fixture.Server, LibraryFixture.Database, "TESTS", "COLOUR", String.Empty, String.Empty))
        session.SetUserSetting("LAYOUT", "wide")
        Assert.Equal("wide", session.UserSetting("LAYOUT"))
        ' With the second argument True the key just set reads back empty, so that flag changes
        ' which stored value is read.
        Assert.Equal(String.Empty, session.UserSetting("LAYOUT", True))
    End Sub

    <Fact>
    Public Sub SequencesCountUpAndGiveBackTheLastNumber()
        Dim session = _fixture.Session
        ' If first is 5, the next call gives 6; undoing 5 fails because it is not the last number
        ' issued, undoing 6 succeeds, and the following call hands out 6 again.
        Dim first = session.GetSequenceNum("TESTSEQ")
        Assert.Equal(first + 1, session.GetSequenceNum("TESTSEQ"))
        Assert.False(session.UndoSequenceNum("TESTSEQ", first))
        Assert.True(session.UndoSequenceNum("TESTSEQ", first + 1))
        Assert.Equal(first + 1, session.GetSequenceNum("TESTSEQ"))
    End Sub

    <Fact>
    Public Sub ABlankSequenceNameGivesZeroAndStoresNothing()
        ' A blank name yields 0 and no sequence row is created, which the count over empty names
        ' confirms.
        Assert.Equal(0, _fixture.Session.GetSequenceNum(String.Empty))
        Assert.Equal(0, CInt(_fixture.Scalar("PSFSYSTEM", "SELECT COUNT(*) FROM [M_SEQUENCE] WHERE [NAME]=''")))
    End Sub

    <Fact>
    Public Sub ChangingTheConnectionStoresTheDefaultCompanyUnderTheNewDatabase()
        ' Builds a second database with a company WEST, registers it at version 700 like the main
        ' one, and grants the fixture's group access to it, so that switching to it can succeed.
        _fixture.CreateDatabase("LEDGER2", "Company")
        _fixture.Execute("LEDGER2", "INSERT INTO [M_COMPANY] ([COMPANYCODE],[TITLE]) VALUES ('WEST','West')")
        _fixture.Execute("PSFSYSTEM", "INSERT INTO [M_DATABASE] ([NAME],[TITLE],[VERSION]) VALUES ('LEDGER2','Second ledger',700)")
        _fixture.Execute("PSFSYSTEM", "INSERT INTO [M_ACCESS] ([USERGROUP],[DATABASE],[APPLICATION],[COMPANYCODE],[ACCESS],[ACCESSLEVEL]) VALUES (@P1,'LEDGER2','Accounting','WEST',6,9)", LibraryFixture.Group)
        _fixture.AddUser("MOVER", LibraryFixture.Group, "Move1")
        Using access = SignIn("MOVER", "Move1")
            ' Captured before the switch so the last assertion can show that the main database's
            ' stored default was not overwritten.
            Dim before = MELRETIXNetSystem.GetUsersDefaultCompany(_fixture.Server, LibraryFixture.Database, String.Empty, "MOVER", String.Empty)
            access.Session.ChangeConnection("LEDGER2", "WEST")
            Assert.Equal("WEST", MELRETIXNetSystem.GetUsersDefaultCompany(_fixture.Server, "LEDGER2", String.Empty, "MOVER", String.Empty))
            Assert.Equal(before, MELRETIXNetSystem.GetUsersDefaultCompany(_fixture.Server, LibraryFixture.Database, String.Empty, "MOVER", String.Empty))
        End Using
    End Sub

    <Fact>
    Public Sub TheSystemCheckRemovesADatabaseThatDoesNotAnswer()
        ' GONE is registered but no database of that name is created, so the check with True
        ' removes that row and keeps the fixture's real database.
        _fixture.Execute("PSFSYSTEM", "INSERT INTO [M_DATABASE] ([NAME],[TITLE],[VERSION]) VALUES ('GONE','Removed',700)")
        _fixture.Session.SystemCheck(True)
        Assert.Equal(0, CInt(_fixture.Scalar("PSFSYSTEM", "SELECT COUNT(*) FROM [M_DATABASE] WHERE [NAME]='GONE'")))
        Assert.Equal(1, CInt(_fixture.Scalar("PSFSYSTEM", "SELECT COUNT(*) FROM [M_DATABASE] WHERE [NAME]=@P1", LibraryFixture.Database)))
    End Sub

    <Fact>
    Public Sub EndingASessionWritesItsAuditRows()
        ' Logon auditing is switched on system-wide for this test and switched back off at the
        ' end, because the fixture is shared.
        MELRETIXNetSystem.SetSettings(_fixture.Server, String.Empty, "SYSTEM_DEFAULT", "AUDIT_LOGONS", String.Empty, "Y")
        _fixture.AddUser("AUDITED", LibraryFixture.Group, "Audit1")
        ' Not in a Using block, so EndSession runs explicitly before Dispose.
        Dim access = SignIn("AUDITED", "Audit1")
        access.Session.EndSession()
        access.Dispose()
        ' AUDITED is created only in this test, so exactly one start row and one end row are
        ' expected.
        Dim actions = CInt(_fixture.Scalar("PSFAUDIT", "SELECT COUNT(*) FROM [MELRETIX_AUDITUSER] WHERE [USERID]='AUDITED' AND [ACTION] IN (@P1,@P2)",
                                           CInt(PSFSESSION_EVENT.PSFSE_START), CInt(PSFSESSION_EVENT.PSFSE_END)))
        Assert.Equal(2, actions)
        MELRETIXNetSystem.SetSettings(_fixture.Server, String.Empty, "SYSTEM_DEFAULT", "AUDIT_LOGONS", String.Empty, "N")
    End Sub

End Class
