''' <summary>
''' Points the program's local data folder at a new empty folder and runs the start-up
''' initialisation there, as the program does before sign-in.
''' </summary>
Friend Module TestDatabase
    Friend Const Password As String = "CorrectHorse12!"

    Friend Sub Fresh()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", NewFolder())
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

    ''' <summary>
    ''' Starts shared records on a folder that stands in for P:\Timesheet Records (answering the
    ''' start prompt Yes) and signs in the first administrator; LeaveSharedRecords undoes it.
    ''' </summary>
    Friend Function SharedRecordsAdministrator() As UserSession
        Dim work = NewFolder()
        IO.Directory.CreateDirectory(IO.Path.Combine(work, NetworkSync.ShareFolder))
        Environment.CurrentDirectory = work
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", NewFolder())
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", NewFolder())
        Using watch As New DialogWatch With {.Answer = DialogResult.Yes}
            NetworkSync.Configure()
        End Using
        Database.Initialize()
        StoreAuth.CreateInitialAdmin("admin", "Ada Admin", Password)
        Return StoreAuth.Login("admin", Password)
    End Function

    Friend Sub LeaveSharedRecords()
        PersonnelFiles.LockVault()
        NetworkSync.Cleanup()
        Dim field = Function(name As String) GetType(NetworkSync).GetField(name, Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        field("localPath").SetValue(Nothing, "")
        IO.File.Delete(CStr(field("marker").GetValue(Nothing)))
        Environment.CurrentDirectory = AppContext.BaseDirectory
    End Sub

    Friend Function NewFolder() As String
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "belvorix-tests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module
