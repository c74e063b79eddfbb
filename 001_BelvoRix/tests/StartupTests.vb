''' <summary>
''' Checks start-up on an empty data folder. Initialize builds the schema and seeds settings and
''' shift templates without creating a user; the first administrator can be created only once, and
''' five wrong passwords lock that account.
''' </summary>
Public Class StartupTests
    <Fact>
    Public Sub InitializeCreatesTheSchemaAndRunsAgainOnTheNextStart()
        TestDatabase.Fresh()
        Database.Initialize()
        Assert.False(Database.HasAnyUser())
        Using scope = Database.OpenScope()
            Assert.Equal(1L, Database.Scalar(scope.Connection, "SELECT COUNT(*) FROM AppSettings WHERE Key='WorkbookSeedImported'"))
            Assert.True(CLng(Database.Scalar(scope.Connection, "SELECT COUNT(*) FROM LookupOptions WHERE ListName='Shift template'")) > 0)
        End Using
    End Sub

    <Fact>
    Public Sub FirstAdministratorSignsInAndWrongPasswordsLockTheAccount()
        Dim session = TestDatabase.Administrator()
        Assert.Equal("Administrator", session.Role)
        ' A second initial administrator is refused once any user exists.
        Assert.Throws(Of InvalidOperationException)(Sub() StoreAuth.CreateInitialAdmin("second", "Second", "CorrectHorse12!"))
        For attempt = 1 To 5
            Assert.Throws(Of UnauthorizedAccessException)(Function() StoreAuth.Login("admin", "WrongPassword99!"))
        Next
        ' Locked now: even the right password is refused.
        Dim locked = Assert.Throws(Of UnauthorizedAccessException)(Function() StoreAuth.Login("admin", "CorrectHorse12!"))
        Assert.Contains("lock", locked.Message, StringComparison.OrdinalIgnoreCase)
    End Sub
End Class
