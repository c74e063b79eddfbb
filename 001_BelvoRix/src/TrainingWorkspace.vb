Imports System.IO

''' <summary>
''' Keeps the training copy's folder under per-user local application data, plus the lock file that
''' marks a training session as running.
''' </summary>
Module TrainingWorkspace
    Private ReadOnly root As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TALRENO", "WorkforceTraining")
    ''' <summary>
    ''' Holds training.lock open with FileShare.None. While it is held, any other attempt to open
    ''' the lock, including RemoveDemoData's, fails.
    ''' </summary>
    Private gate As FileStream
    Friend ReadOnly Property Active As Boolean
        Get
            ' Re-read from the command line on each call; it is true only when the training flag
            ' was passed.
            Return Environment.GetCommandLineArgs().Any(Function(x) String.Equals(x, "--workforce-training", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Friend ReadOnly Property DatabasePath As String
        Get
            Return Path.Combine(root, "training.sqlite")
        End Get
    End Property
    Friend Sub Acquire()
        ' The folder is created first because FileStream does not create missing directories.
        Directory.CreateDirectory(root)
        gate = New FileStream(Path.Combine(root, "training.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
    End Sub
    Friend Sub Release()
        ' Clears the field after disposing, so calling Release twice is harmless.
        If gate IsNot Nothing Then gate.Dispose() : gate = Nothing
    End Sub
    ''' <summary>
    ''' The admin check runs first, then the call is refused inside a training process. Taking the
    ''' lock exclusively means deletion fails with an IOException while a training instance holds
    ''' it, rather than removing files in use.
    ''' </summary>
    Friend Sub RemoveDemoData(s As UserSession)
        Using scope = Database.OpenScope() : InventoryPolicy.DemandAdmin(scope.Connection, s) : End Using
        If Active Then Throw New InvalidOperationException("Close the training window and remove demo data from live settings.")
        Directory.CreateDirectory(root)
        Using gate As New FileStream(Path.Combine(root, "training.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            ' The suffixes cover SQLite's WAL, shared-memory and rollback journal side files, so
            ' no stale companion survives next to a later database.
            For Each suffix In {"", "-wal", "-shm", "-journal"}
                If File.Exists(DatabasePath & suffix) Then File.Delete(DatabasePath & suffix)
            Next
            Dim relay = Path.Combine(root, "mail-relay.json")
            If File.Exists(relay) Then File.Delete(relay)
        End Using
    End Sub
    ''' <summary>
    ''' Runs only in training mode. It inserts three employees and six assets in one transaction, at
    ''' most once.
    ''' </summary>
    Friend Sub Seed(s As UserSession)
        If Not Active Then Throw New InvalidOperationException("Demo data is isolated from production.")
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection
            InventoryPolicy.DemandAdmin(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' A missing setting converts to "", so only a stored "1" blocks the run. The flag
                ' is written in the same transaction, so a rolled-back seed can be retried.
                If Convert.ToString(Database.Scalar(c, "SELECT Value FROM AppSettings WHERE Key='TrainingSampleV1'")) = "1" Then Throw New InvalidOperationException("Sample data was already added.")
                For i = 1 To 3
                    ' Badge numbers are DEMO1 to DEMO3. The first employee is a Sergeant and the
                    ' other two are Deputies.
                    Database.Execute(c, "INSERT INTO Employees(DSN,FirstName,LastName,Title,Division,HireDate,CreatedUtc,UpdatedUtc) VALUES(@d,'Training',@n,@r,'Patrol',@h,@t,@t)", "@d", "DEMO" & i.ToString(), "@n", "Employee " & i.ToString(), "@r", If(i = 1, "Sergeant", "Deputy"), "@h", Database.Iso(Date.Today), "@t", Database.NowUtc())
                Next
                For i = 1 To 6
                    ' Items 1 to 3 are radios and 4 to 6 are laptops, each with cost 900 and value
                    ' 650.
                    Database.Execute(c, "INSERT INTO AgencyAssets(AssetTag,ItemName,Category,Division,SerialNumber,Condition,Status,PurchaseCost,CurrentValue,CreatedUtc,UpdatedUtc) VALUES(@a,@n,@c,'Patrol',@s,'Good','Available',@p,@v,@t,@t)", "@a", "DEMO-ASSET-" & i.ToString(), "@n", If(i <= 3, "Portable Radio", "Laptop Computer"), "@c", If(i <= 3, "Radios", "IT equipment"), "@s", "DEMO-SERIAL-" & i.ToString(), "@p", 900, "@v", 650, "@t", Database.NowUtc())
                Next
                Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES('TrainingSampleV1','1')")
                Database.Audit(c, s.Id, "Training samples", "Settings", "Training", "Created fictitious inventory and employee samples", "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
End Module
