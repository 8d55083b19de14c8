/*
 * Runs sign-in and the user, database and company list calls of PsfDatabaseAccess against the
 * server that LibraryFixture provides. Through IClassFixture, all tests of the class share one
 * fixture instance. The tests expect the fixture's single database and company in the lists. They
 * check that sign-in fails on a wrong password or an empty company and succeeds with all fixture
 * values. They also check that an expired password is refused and that an empty server name throws
 * from both list helpers.
 */
using System.Linq;
using NorriLia.Tests;
using Xunit;

namespace Shared.Tests
{
  /// <summary>
  /// Sign-in and the login lists through PsfDatabaseAccess against the SQL Server stand-in.
  /// </summary>
  public class PsfDatabaseAccessTests : IClassFixture<LibraryFixture>
  {
    private readonly LibraryFixture _fixture;

    public PsfDatabaseAccessTests(LibraryFixture fixture)
    {
      _fixture = fixture;
    }

    [Fact]
    public void ListsUsersDatabasesAndCompaniesForTheLoginScreen()
    {
      // Contains rather than a count keeps this true when another test of the class has already
      // added a user, such as EXPIRED, to the shared fixture.
      Assert.Contains(PsfDatabaseAccess.RefreshUserList(_fixture.Server), u => u.Title == LibraryFixture.User);
      Assert.Contains(Utilities.UserNameList(_fixture.Server), u => u.Title == LibraryFixture.User);
      // Single fails the test unless exactly one database is listed for the fixture user, and
      // likewise one company below.
      var database = PsfDatabaseAccess.RefreshDatabaseList(_fixture.Server, LibraryFixture.User).Single();
      Assert.Equal(LibraryFixture.Database, database.Name);
      var company = PsfDatabaseAccess.RefreshCompanyList(_fixture.Server, LibraryFixture.User, LibraryFixture.Database).Single();
      Assert.Equal(LibraryFixture.Company, company.Code);
      Assert.Equal("Main company", company.Title);
    }

    [Fact]
    public void SignsInWithTheRightPasswordOnly()
    {
      using (var access = new PsfDatabaseAccess())
      {
        Assert.False(access.InitialiseSession(false, _fixture.Server, LibraryFixture.Database, LibraryFixture.User, LibraryFixture.Company, "wrong"));
        // A refused sign-in must leave the session uninitialised, so later calls on it cannot act
        // as a signed-in user.
        Assert.False(access.Session.IsInitialised);
        // The password is right here, so this refusal comes from the empty company code alone.
        Assert.False(access.InitialiseSession(false, _fixture.Server, LibraryFixture.Database, LibraryFixture.User, "", LibraryFixture.Password));
        Assert.True(access.InitialiseSession(false, _fixture.Server, LibraryFixture.Database, LibraryFixture.User, LibraryFixture.Company, LibraryFixture.Password));
        Assert.Equal(LibraryFixture.Company, access.Session.ActiveCompany);
      }
    }

    [Fact]
    public void AnExpiredPasswordIsRefused()
    {
      // The user is added to the shared fixture and stays there for the other tests of this class.
      _fixture.AddUser("EXPIRED", LibraryFixture.Group, "Old1");
      // PWDEXPIRES is set to one day before now through @P1, so the password is already expired at
      // sign-in.
      _fixture.Execute("PSFSYSTEM", "UPDATE [M_USER] SET [PWDEXPIRES]=@P1 WHERE [USERID]='EXPIRED'", System.DateTime.Now.AddDays(-1));
      using (var access = new PsfDatabaseAccess())
      {
        Assert.False(access.InitialiseSession(false, _fixture.Server, LibraryFixture.Database, "EXPIRED", LibraryFixture.Company, "Old1"));
        Assert.False(access.Session.IsInitialised);
      }
    }

    [Fact]
    public void EmptyServerIsRefusedByTheLists()
    {
      // Assert.Throws matches the exact type, so RefreshUserList must throw ArgumentNullException
      // and UserNameList plain ArgumentException, not a subclass.
      Assert.Throws<System.ArgumentNullException>(() => PsfDatabaseAccess.RefreshUserList(""));
      Assert.Throws<System.ArgumentException>(() => Utilities.UserNameList(""));
    }
  }
}
