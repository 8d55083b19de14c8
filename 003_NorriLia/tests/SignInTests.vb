<Collection("Library")>
Public Class SignInTests

    Private ReadOnly _fixture As LibraryFixture

    Public Sub New(fixture As LibraryFixture)
        _fixture = fixture
    End Sub

    <Fact>
    Public Sub SignInGivesTheSessionItsUserAndCompany()
        Dim session = _fixture.Session
        Assert.True(session.IsInitialised)
        Assert.Equal(LibraryFixture.User, session.UserId)
        Assert.Equal(LibraryFixture.Group, session.UserGroup)
        Assert.Equal(LibraryFixture.Company, session.ActiveCompany)
        Assert.Equal(LibraryFixture.Database, session.ActiveDatabase)
    End Sub

End Class
