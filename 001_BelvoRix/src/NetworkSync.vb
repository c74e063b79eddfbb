''' <summary>
''' Process-wide coordinator for network mode. Configure runs once at startup and decides whether
''' network mode is on. Each DatabaseScope then brackets its work with Enter and Leave. Enter locks
''' the share and downloads the shared file, and Leave verifies and publishes it. Cleanup runs last
''' and releases the workstation lock.
''' </summary>
Friend NotInheritable Class NetworkSync
    Friend Const ShareFolder As String = "P:\Timesheet Records", SnapshotName As String = "Workforce.shared.sqlite"
    Shared ReadOnly root As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TALRENO", "Timekeeping"),
                    marker As String = IO.Path.Combine(root, "NetworkMode.txt"), recoveryRoot As String = IO.Path.Combine(root, "NetworkCache"),
                    remote As String = IO.Path.Combine(ShareFolder, SnapshotName), lockPath As String = IO.Path.Combine(ShareFolder, "Workforce.sync.lock")
    ''' <summary>
    ''' depth counts nested Enter calls. baseHash is the shared file's hash when the lock was taken,
    ''' with empty meaning no shared file. originalHash is the local copy's hash at that point.
    ''' poisoned blocks all further network work for the process.
    ''' </summary>
    Shared localPath As String = "", gate As IO.FileStream, workstationGate As IO.FileStream, pendingNote As String = "", depth As Integer,
        baseHash As String = "", originalHash As String = "", allowInitial As Boolean, poisoned As Boolean, aborted As Boolean, publishedHash As String = "",
        backupDay As Date = Date.MinValue, nextBackupAttempt As Date = Date.MinValue
    Friend Shared Property DailyBackupStatus As String = "Not checked this session."
    Shared ReadOnly guard As New Object
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Becomes true only through MarkRecovery and never resets during the process.
    ''' </summary>
    Friend Shared ReadOnly Property RecoveryRequired As Boolean
        Get
            Return poisoned
        End Get
    End Property
    ''' <summary>
    ''' Stays false when the user chose standalone records, so Enter, Leave and RemoteRevision do
    ''' nothing.
    ''' </summary>
    Friend Shared ReadOnly Property Enabled As Boolean
        Get
            Return localPath <> ""
        End Get
    End Property
    ''' <summary>
    ''' Empty in standalone mode. Otherwise it is the session's private copy that SQLite connections
    ''' open.
    ''' </summary>
    Friend Shared ReadOnly Property WorkingFile As String
        Get
            Return localPath
        End Get
    End Property
    Friend Shared ReadOnly Property LocalPublishedRevision As String
        Get
            Return publishedHash
        End Get
    End Property
    Friend Shared ReadOnly Property SharedFile As String
        Get
            Return remote
        End Get
    End Property

    ''' <summary>
    ''' Holds an exclusive lock file in local app data until Cleanup, so a second copy on this
    ''' workstation fails here. It refuses to start while any recovery or pending note remains.
    ''' </summary>
    Friend Shared Sub Configure()
        IO.Directory.CreateDirectory(root)
        workstationGate = New IO.FileStream(IO.Path.Combine(root, "Workforce.workstation.lock"), IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
        ' A Pending.txt in any workspace folder means an earlier session stopped between Enter and
        ' a completed Leave.
        If IO.Directory.Exists(recoveryRoot) AndAlso (IO.Directory.GetFiles(recoveryRoot, "Recovery-*.txt").Length > 0 OrElse IO.Directory.GetFiles(recoveryRoot, "Pending.txt", IO.SearchOption.AllDirectories).Length > 0) Then
            Throw New IO.IOException("An earlier network save requires IT recovery. Review the recovery notes in " & recoveryRoot & " before starting; do not overwrite the shared database.")
        End If
        ' The marker means this workstation already committed to network mode on an earlier run.
        Dim wasEnabled = IO.File.Exists(marker), networkAvailable = False
        Try
            Dim drive As New IO.DriveInfo("P:\")
            networkAvailable = drive.DriveType = IO.DriveType.Network AndAlso drive.IsReady
        Catch ex As IO.IOException
            networkAvailable = False
        Catch ex As ArgumentException
            ' No drive letters (Mono): a folder of the share's name in the working directory
            ' stands in for the mapped drive.
            networkAvailable = IO.Directory.Exists(ShareFolder)
        End Try
        If Not networkAvailable Then
            ' A committed workstation never falls back to local records.
            If wasEnabled Then Throw New IO.IOException("P: network drive is unavailable. Reconnect it and restart. Local fallback is disabled for this shared workstation.")
            If MessageBox.Show("P: is not an accessible network drive. Open standalone records on this computer only? They will NOT synchronize. Choose No to exit and reconnect P:.",
                               "Network unavailable", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Throw New OperationCanceledException()
            ' localPath stays empty, so Enabled is false for the rest of the process.
            Return
        End If
        IO.Directory.CreateDirectory(ShareFolder)
        If Not wasEnabled Then
            Dim prompt = If(IO.File.Exists(remote), "Join the existing shared Workforce records at P:\Timesheet Records? Any prior local database stays untouched and will NOT be merged. IT must reconcile separate local records first.",
                            "Create the shared Workforce records at P:\Timesheet Records using this computer's existing local database (or initialize an empty installation if none exists)? Start on the authoritative computer first. Ensure all old installations are closed and this folder has restricted Windows permissions.")
            If MessageBox.Show(prompt, "Connect shared Workforce records", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Throw New OperationCanceledException()
        End If
        ' Creating the shared file is allowed only when joining for the first time and no shared
        ' file exists yet.
        allowInitial = Not wasEnabled AndAlso Not IO.File.Exists(remote)
        IO.Directory.CreateDirectory(recoveryRoot)
        StorageMaintenance.CleanOldNetworkCaches(recoveryRoot)
        ' Each session gets a fresh GUID folder, so sessions never share a working copy.
        Dim workspace = IO.Path.Combine(recoveryRoot, Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(workspace)
        localPath = IO.Path.Combine(workspace, "Workforce.local.sqlite") : pendingNote = IO.Path.Combine(workspace, "Pending.txt")
        ' The marker is written last, so a cancelled prompt or an earlier failure leaves the
        ' workstation uncommitted.
        IO.File.WriteAllText(marker, ShareFolder)
    End Sub

    ''' <summary>
    ''' The monitor is taken on every call, including nested ones, and every Leave exits it once, so
    ''' calls stay balanced. The share lock and download happen only at the outermost level.
    ''' </summary>
    Friend Shared Sub Enter()
        If Not Enabled Then Return
        Threading.Monitor.Enter(guard)
        Try
            If poisoned Then Throw New IO.IOException("Network publication is uncertain. IT recovery is required; restart only after reviewing the recovery note.")
            ' A nested scope joins the outer one, and only the outermost Leave publishes.
            If depth > 0 Then depth += 1 : Return
            ' The share lock file keeps other workstations out until the outermost Leave. aborted
            ' is reset for the new outer scope.
            gate = AcquireGate() : aborted = False
            If IO.File.Exists(remote) Then
                baseHash = HashFile(remote)
                ' The download is skipped when the local copy already matches the shared file byte
                ' for byte, for example after this process published it.
                If Not IO.File.Exists(localPath) OrElse HashFile(localPath) <> baseHash Then
                    ' A leftover journal means uncommitted local writes, which the copy would
                    ' silently discard.
                    If IO.File.Exists(localPath & "-wal") OrElse IO.File.Exists(localPath & "-journal") Then Throw New IO.IOException("Local recovery journal exists; refusing to replace the working database.")
                    IO.File.Copy(remote, localPath, True)
                    ' Rehashing the copy catches a shared file that changed while it was being
                    ' copied.
                    If HashFile(localPath) <> baseHash Then Throw New IO.IOException("Shared snapshot changed during download; retry.")
                    ValidateLocal(localPath)
                End If
                ' Setting originalHash to baseHash lets Leave publish only when the local bytes
                ' change.
                allowInitial = False : originalHash = baseHash
            Else
                ' With no shared file, work proceeds only under first-time setup. It is seeded
                ' from an existing standalone database if one exists.
                If Not allowInitial Then Throw New IO.IOException("Shared Workforce records are missing. Restore the shared backup; no new database was created.")
                baseHash = "" : If Not IO.File.Exists(localPath) AndAlso IO.File.Exists(Database.LocalDbFile) Then SeedFromLocal()
                originalHash = If(IO.File.Exists(localPath), HashFile(localPath), "")
            End If
            ' The note is flushed to disk before any work, so a crash leaves it behind and the
            ' next Configure refuses to start.
            Using note As New IO.FileStream(pendingNote, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                Dim b = System.Text.Encoding.UTF8.GetBytes("Working database: " & localPath & Environment.NewLine & "Base shared SHA256: " & baseHash &
                    Environment.NewLine & Date.UtcNow.ToString("o")) : note.Write(b, 0, b.Length) : note.Flush(True)
            End Using
            ' depth becomes 1 only after every step succeeded, so a failed Enter needs no Leave.
            depth = 1
        Catch
            Try
                If gate IsNot Nothing Then gate.Dispose() : gate = Nothing
            Finally
                Threading.Monitor.Exit(guard)
            End Try
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' One Abort at any nesting level marks the whole outer scope as aborted.
    ''' </summary>
    Friend Shared Sub Leave(shouldPublish As Boolean)
        If Not Enabled Then Return
        Try
            If Not shouldPublish Then aborted = True
            ' Inner levels return here, and the Finally block still exits the monitor.
            depth -= 1 : If depth > 0 Then Return
            Try
                Dim hash = If(IO.File.Exists(localPath), HashFile(localPath), "")
                If aborted Then
                    ' An aborted scope loses nothing only if the local file is unchanged and has
                    ' no journal. Otherwise the changes stay local and recovery is required.
                    If hash <> originalHash OrElse IO.File.Exists(localPath & "-wal") OrElse IO.File.Exists(localPath & "-journal") Then
                        MarkRecovery("A repository scope was aborted. The shared records were not published.")
                    Else
                        IO.File.Delete(pendingNote)
                    End If
                    Return
                End If
                ' An empty hash means no local file, so there is nothing to publish.
                If hash <> "" Then
                    ' Publishing also happens when baseHash is empty, so a seeded copy creates the
                    ' shared file even though it is unchanged.
                    If hash <> originalHash OrElse baseHash = "" Then Publish(hash)
                End If
                ' The pending note is removed only after publishing succeeds. TryDailyBackup
                ' catches its own errors.
                IO.File.Delete(pendingNote) : TryDailyBackup()
            Catch ex As Exception
                MarkRecovery(ex.Message)
                Throw New IO.IOException("Shared save could not be confirmed. Changes were retained in the local recovery folder; do not retry or overwrite the shared file until IT reviews it. " & ex.Message, ex)
            End Try
        Finally
            Try
                ' The share lock is held until the outermost level. The monitor exit always runs
                ' to match this call's Enter.
                If depth = 0 AndAlso gate IsNot Nothing Then gate.Dispose() : gate = Nothing
            Finally
                Threading.Monitor.Exit(guard)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Succeeds at most once per local day and tries at most every 30 minutes. For example, a
    ''' failure at 09:00 UTC blocks retries until 09:30 UTC.
    ''' </summary>
    Private Shared Sub TryDailyBackup()
        If backupDay = Date.Today OrElse Date.UtcNow < nextBackupAttempt OrElse Not IO.File.Exists(remote) Then Return
        ' The retry time is set before the attempt, so success and failure both wait 30 minutes.
        nextBackupAttempt = Date.UtcNow.AddMinutes(30)
        Try
            StorageMaintenance.DailyBackup(remote, Date.Today)
            ' Only a successful backup marks the day as done.
            backupDay = Date.Today : DailyBackupStatus = "Daily database snapshot available for " & Today.ToString("MM-dd-yyyy") & "."
        Catch ex As IO.IOException
            DailyBackupStatus = "Daily backup unavailable; retry in 30 minutes. " & ex.Message
        Catch ex As UnauthorizedAccessException
            DailyBackupStatus = "Daily backup access denied; retry in 30 minutes. " & ex.Message
        Catch ex As Exception
            DailyBackupStatus = "Daily backup unavailable; retry in 30 minutes. " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Retries every 100 ms for about 10 seconds while opening fails with low-word codes 32 or 33.
    ''' Any other I/O error, or timing out, rethrows immediately.
    ''' </summary>
    Private Shared Function AcquireGate() As IO.FileStream
        Dim timer = Stopwatch.StartNew()
        While True
            Try : Return New IO.FileStream(lockPath, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
            Catch ex As IO.IOException
                Dim code = ex.HResult And &HFFFF
                If (code <> 32 AndAlso code <> 33) OrElse timer.ElapsedMilliseconds >= 10000 Then Throw
                Threading.Thread.Sleep(100)
            End Try
        End While
    End Function

    ''' <summary>
    ''' Copies the standalone database into the workspace with SQLite's online backup. Pooling is
    ''' off, so both files are closed when disposed.
    ''' </summary>
    Private Shared Sub SeedFromLocal()
        Dim source As New Microsoft.Data.Sqlite.SqliteConnectionStringBuilder With {.DataSource = Database.LocalDbFile, .Mode = Microsoft.Data.Sqlite.SqliteOpenMode.ReadOnly, .Pooling = False}
        Using sourceConnection As New Microsoft.Data.Sqlite.SqliteConnection(source.ToString())
            Dim target As New Microsoft.Data.Sqlite.SqliteConnectionStringBuilder With {.DataSource = localPath, .Pooling = False}
            Using destination As New Microsoft.Data.Sqlite.SqliteConnection(target.ToString())
                sourceConnection.Open() : destination.Open() : sourceConnection.BackupDatabase(destination)
                ' DELETE journal mode leaves no -wal file once the connection closes, which
                ' Publish requires.
                Using command = destination.CreateCommand() : command.CommandText = "PRAGMA journal_mode=DELETE;"
                    If Not String.Equals(Convert.ToString(command.ExecuteScalar()), "delete", StringComparison.OrdinalIgnoreCase) Then Throw New IO.IOException("Cannot prepare standalone snapshot.")
                End Using
            End Using
        End Using
        ValidateLocal(localPath)
    End Sub

    ''' <summary>
    ''' quick_check returns the single row "ok" when no problems are found. Any other first value
    ''' throws.
    ''' </summary>
    Private Shared Sub ValidateLocal(filename As String)
        Dim builder As New Microsoft.Data.Sqlite.SqliteConnectionStringBuilder With {.DataSource = filename, .Mode = Microsoft.Data.Sqlite.SqliteOpenMode.ReadOnly, .Pooling = False}
        Using connection As New Microsoft.Data.Sqlite.SqliteConnection(builder.ToString())
            connection.Open() : Using command = connection.CreateCommand() : command.CommandText = "PRAGMA quick_check;"
                If Not String.Equals(Convert.ToString(command.ExecuteScalar()), "ok", StringComparison.OrdinalIgnoreCase) Then Throw New IO.IOException("Shared snapshot failed SQLite integrity check.")
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns uppercase hex SHA-256 of the whole file. All comparisons use this same format, so
    ''' string equality means identical bytes.
    ''' </summary>
    Private Shared Function HashFile(filename As String) As String
        Using file As New IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read Or IO.FileShare.Delete)
            Return BitConverter.ToString(SHA256.HashData(file)).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' Uploads to a staging file, verifies it, confirms the shared file is still at baseHash, then
    ''' swaps it in and verifies again.
    ''' </summary>
    Private Shared Sub Publish(expected As String)
        If IO.File.Exists(localPath & "-wal") OrElse IO.File.Exists(localPath & "-journal") Then Throw New IO.IOException("SQLite journal still exists. Refusing to publish an open database.")
        ValidateLocal(localPath)
        ' The staging file sits in the share folder, so Move and Replace stay on the same volume.
        Dim staged = IO.Path.Combine(ShareFolder, "Workforce.stage-" & Guid.NewGuid.ToString("N") & ".tmp")
        Try
            Using source As New IO.FileStream(localPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read),
                  destination As New IO.FileStream(staged, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                source.CopyTo(destination) : destination.Flush(True)
            End Using
            If HashFile(staged) <> expected Then Throw New IO.IOException("Uploaded snapshot verification failed.")
            ' Writes and flushes a byte through the held lock handle. If that fails, publishing
            ' stops before the shared file is touched.
            gate.Position = 0 : gate.WriteByte(1) : gate.Flush(True)
            ' The shared file must still be the revision downloaded in Enter, or absent when
            ' baseHash is empty.
            If (If(IO.File.Exists(remote), HashFile(remote), "")) <> baseHash Then Throw New IO.IOException("Shared records changed during this operation. Refusing to overwrite them.")
            ' Replace keeps the overwritten shared file as Workforce.previous.sqlite. The first
            ' publish has nothing to keep, so it moves the file.
            If baseHash = "" Then IO.File.Move(staged, remote) Else IO.File.Replace(staged, remote, IO.Path.Combine(ShareFolder, "Workforce.previous.sqlite"))
            If HashFile(remote) <> expected Then Throw New IO.IOException("Published snapshot could not be verified.")
            ' The local copy now matches the shared file, so the next Enter skips downloading.
            baseHash = expected : originalHash = expected : publishedHash = expected : allowInitial = False
        Finally
            ' Deleting the staging file is best effort. After a successful Move or Replace it no
            ' longer exists.
            Try
                If IO.File.Exists(staged) Then IO.File.Delete(staged)
            Catch ex As IO.IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Poisoning makes Enter and RemoteRevision throw for the rest of the process, and the note
    ''' makes the next Configure refuse to start.
    ''' </summary>
    Private Shared Sub MarkRecovery(detail As String)
        poisoned = True
        IO.File.WriteAllText(IO.Path.Combine(recoveryRoot, "Recovery-" & Guid.NewGuid.ToString("N") & ".txt"),
                             Date.UtcNow.ToString("o") & Environment.NewLine & detail & Environment.NewLine & "Working database: " & localPath & Environment.NewLine &
                                       "Last known shared SHA256: " & baseHash & Environment.NewLine & "Compare with shared snapshot and previous backup before deciding how to recover.")
    End Sub

    ''' <summary>
    ''' Uses the same format as LocalPublishedRevision, so equal strings mean the shared file is
    ''' what this process last published. It throws if the shared file is missing.
    ''' </summary>
    Friend Shared Function RemoteRevision() As String
        If Not Enabled Then Return ""
        If poisoned Then Throw New IO.IOException("Shared save requires IT recovery.")
        Return HashFile(remote)
    End Function

    ''' <summary>
    ''' Deletes the session workspace only when no recovery or pending note applies, and ignores
    ''' delete errors. The workstation lock is always released.
    ''' </summary>
    Friend Shared Sub Cleanup()
        Try
            If Enabled AndAlso Not poisoned AndAlso Not IO.File.Exists(pendingNote) Then IO.Directory.Delete(IO.Path.GetDirectoryName(localPath), True)
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        Finally
            If workstationGate IsNot Nothing Then workstationGate.Dispose()
        End Try
    End Sub
End Class
