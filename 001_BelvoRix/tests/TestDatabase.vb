''' <summary>
''' Points the program's local data folder at a new empty folder and runs the start-up
''' initialisation there, as the program does before sign-in.
''' </summary>
Friend Module TestDatabase
    Friend Sub Fresh()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "belvorix-tests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", folder)
        Database.Initialize()
    End Sub

    ''' <summary>A fresh database with its first administrator signed in.</summary>
    Friend Function Administrator() As UserSession
        Fresh()
        StoreAuth.CreateInitialAdmin("admin", "Ada Admin", "CorrectHorse12!")
        Return StoreAuth.Login("admin", "CorrectHorse12!")
    End Function
End Module
