''' <summary>
''' Points the program's local data folder at a new empty folder and runs the start-up
''' initialisation there, as the program does before sign-in.
''' </summary>
Friend Module TestDatabase
    Friend Const Password As String = "CorrectHorse12!"

    Friend Sub Fresh()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "belvorix-tests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", folder)
        Database.Initialize()
    End Sub

    ''' <summary>A fresh database with its first administrator signed in.</summary>
    Friend Function Administrator() As UserSession
        Fresh()
        StoreAuth.CreateInitialAdmin("admin", "Ada Admin", Password)
        Return StoreAuth.Login("admin", Password)
    End Function

    Friend Function AddEmployee(admin As UserSession, dsn As String, first As String, last As String, Optional division As String = "Patrol", Optional email As String = "") As Long
        StoreTime.SaveEmployee(admin, 0, dsn, first, last, "Deputy", division, New Date(2026, 1, 5), email, Nothing, True, "")
        Using scope = Database.OpenScope()
            Return CLng(Database.Scalar(scope.Connection, "SELECT Id FROM Employees WHERE DSN=@d AND Active=1", "@d", dsn))
        End Using
    End Function

    ''' <summary>Creates a login for the employee, changes its temporary password and signs it in.</summary>
    Friend Function SignIn(admin As UserSession, username As String, role As String, Optional employeeId As Long? = Nothing) As UserSession
        StoreAuth.AddAccount(admin, username, "Temporary1234!", role, employeeId)
        StoreAuth.ChangePassword(StoreAuth.Login(username, "Temporary1234!"), Password)
        Return StoreAuth.Login(username, Password)
    End Function
End Module
