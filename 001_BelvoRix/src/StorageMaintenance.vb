Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Bounds local network caches and Office preview folders, and keeps verified daily database backups.
''' Backup pruning uses calendar dates so DST boundaries and Windows timestamp precision cannot erase
''' different days.
''' </summary>
Friend NotInheritable Class StorageMaintenance

    ''' <summary>
    ''' Local cache folders must be untouched for this many days before cleanup; backups are pruned
    ''' by whole calendar years instead.
    ''' </summary>
    Friend Const LocalRetentionDays As Integer = 28
    Friend Const BackupRetentionYears As Integer = 5

    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property OfficeRoot As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TALRENOOfficePreview")
        End Get
    End Property

    Friend Shared Function OrdinaryPath(filename As String) As Boolean
        ' True only when the path carries no reparse point, so junctions and symbolic links are
        ' never followed or deleted; a missing path throws from File.GetAttributes, which callers
        ' catch as IOException.
        Return (File.GetAttributes(filename) And FileAttributes.ReparsePoint) = 0
    End Function

    Private Shared Function GuidDirectory(folder As String) As Boolean
        Dim parsed As Guid
        ' Accepts only folders whose name is 32 hex digits with no hyphens (the Guid "N" form) and
        ' which are not reparse points, so hand-made or linked folders are never treated as
        ' disposable.
        Return Guid.TryParseExact(Path.GetFileName(folder), "N", parsed) AndAlso OrdinaryPath(folder)
    End Function

    ''' <summary>
    ''' Removes old cache folders only when no recovery records remain in the cache root.
    ''' A pending record stops the cleanup so its source rows stay for replay/reconciliation
    ''' tooling instead of being silently discarded by disk hygiene.
    ''' </summary>
    ''' <param name="cacheRoot">Machine-local cache root.</param>
    Friend Shared Sub CleanOldNetworkCaches(cacheRoot As String)
        Try
            ' A missing or linked cache root ends the cleanup before anything is listed.
            If Not Directory.Exists(cacheRoot) OrElse Not OrdinaryPath(cacheRoot) Then Exit Sub
            ' Any Recovery-*.txt file directly in the root blocks every folder's deletion, not
            ' just one.
            If Directory.EnumerateFiles(cacheRoot, "Recovery-*.txt").Any Then Exit Sub
            Dim cutoff As Date = Date.UtcNow.AddDays(-LocalRetentionDays)
            For Each folder In Directory.EnumerateDirectories(cacheRoot)
                Try
                    ' Folders written to within the retention window are skipped; for example, a
                    ' run 28 days after a folder's last write gives a cutoff equal to that write
                    ' time, which is not greater, so the folder is examined.
                    If Not GuidDirectory(folder) OrElse Directory.GetLastWriteTimeUtc(folder) > cutoff Then Continue For
                    ' A Pending.txt in any old folder ends the whole pass, leaving this and all
                    ' later folders in place.
                    If File.Exists(Path.Combine(folder, "Pending.txt")) Then Exit Sub
                    Dim entries = Directory.GetFileSystemEntries(folder)
                    ' A folder is deleted only if every entry is a plain, non-linked file named
                    ' Workforce.local.sqlite (any case) and none was written after the cutoff; an
                    ' empty folder passes both tests and is removed.
                    If entries.Any(Function(entry) Not String.Equals(Path.GetFileName(entry), "Workforce.local.sqlite", StringComparison.OrdinalIgnoreCase) OrElse
                                              Not File.Exists(entry) OrElse Not OrdinaryPath(entry)) OrElse
                       entries.Any(Function(entry) File.GetLastWriteTimeUtc(entry) > cutoff) Then Continue For
                    For Each entry In entries
                        File.Delete(entry)
                    Next
                    ' Non-recursive delete throws if an entry appeared after the listing, and the
                    ' catch below leaves that folder for a later run.
                    Directory.Delete(folder, False)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            Next
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' Deletes old disposable Office preview folders. Every file is opened exclusively first, so a
    ''' folder whose documents are still in use is left alone.
    ''' </summary>
    Friend Shared Sub CleanOldOfficePreviews()
        Try
            If Not Directory.Exists(OfficeRoot) OrElse Not OrdinaryPath(OfficeRoot) Then Exit Sub
            For Each folder In Directory.EnumerateDirectories(OfficeRoot)
                Try
                    ' Preview folders get a fixed seven-day window rather than LocalRetentionDays.
                    If Not GuidDirectory(folder) OrElse Directory.GetLastWriteTimeUtc(folder) > Date.UtcNow.AddDays(-7) Then Continue For
                    Dim entries = Directory.GetFileSystemEntries(folder)
                    ' Folders holding any subfolder, link or file outside the known preview names
                    ' are left alone.
                    If entries.Any(Function(entry) Not File.Exists(entry) OrElse Not OrdinaryPath(entry) OrElse Not IsPreviewFile(Path.GetFileName(entry))) Then Continue For
                    Dim lockFile = Path.Combine(folder, "preview.lock")
                    ' The lock file is created if absent and held with no sharing for the whole
                    ' check-and-delete sequence.
                    Using previewLock As New FileStream(lockFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                        For Each entry In entries
                            If Not String.Equals(entry, lockFile, StringComparison.OrdinalIgnoreCase) Then
                                ' Opening with FileShare.None throws IOException while another
                                ' process holds the file, which skips the folder before anything
                                ' is deleted.
                                Using preview As New FileStream(entry, FileMode.Open, FileAccess.Read, FileShare.None)
                                End Using
                            End If
                        Next
                        ' Deletion starts only after every file has been opened exclusively, so a
                        ' folder is either emptied or untouched by the check.
                        For Each entry In entries
                            If Not String.Equals(entry, lockFile, StringComparison.OrdinalIgnoreCase) Then File.Delete(entry)
                        Next
                    End Using
                    ' The lock file is removed only after the Using block has closed its own
                    ' handle, since an open exclusive handle would make this delete fail.
                    File.Delete(lockFile)
                    Directory.Delete(folder, False)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            Next
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    Private Shared Function IsPreviewFile(filename As String) As Boolean
        ' Lowercasing with the invariant culture makes the name match case-insensitive and
        ' independent of the user's locale.
        Select Case filename.ToLowerInvariant()
            Case "document.docx", "document.xlsx", "document.pptx", "preview.pdf", "preview.lock"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Friend Shared ReadOnly Property BackupFolder As String
        Get
            Return Path.Combine("P:\Timesheet Records", "Automatic Database Backups")
        End Get
    End Property

    Private Shared Function Digest(filename As String) As String
        ' Shares read and delete access, so other readers are not blocked while the hash is taken.
        Using stream As New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Delete)
            Return BitConverter.ToString(SHA256.HashData(stream)).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' Stages the daily SQLite image, verifies exact byte identity on the target, and moves it into a
    ''' named backup. Named daily backups older than the retention period are pruned by calendar date.
    ''' </summary>
    ''' <param name="source">Source authority database path.</param>
    ''' <param name="day">Backup day whose calendar date names the file.</param>
    Friend Shared Sub DailyBackup(source As String, day As Date)
        ' CreateDirectory does nothing if the folder already exists.
        Directory.CreateDirectory(BackupFolder)
        If Not OrdinaryPath(BackupFolder) Then Throw New IOException("Automatic backup folder is a redirected path.")
        ' The file name comes only from the calendar date of day, so one backup exists per day
        ' whatever the time of day.
        Dim target = Path.Combine(BackupFolder, "Workforce-daily-" & day.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & ".sqlite")
        ' If today's backup already exists, copying is skipped but pruning below still runs.
        If Not File.Exists(target) Then
            ' The stage file sits in the backup folder itself, so the final File.Move is a rename
            ' on the same volume.
            Dim stage = Path.Combine(BackupFolder, "Workforce-daily-stage-" & Guid.NewGuid().ToString("N") & ".tmp")
            Try
                Dim sourceHash = Digest(source)
                Using input As New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using output As New FileStream(stage, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                        input.CopyTo(output)
                        ' Flush(True) pushes the written bytes through to the storage device
                        ' before the hashes are compared.
                        output.Flush(True)
                    End Using
                End Using
                ' The source is hashed both before and after copying, so a source that changed
                ' during the copy fails verification even if the stage matches one of its states.
                If Digest(stage) <> sourceHash OrElse Digest(source) <> sourceHash Then Throw New IOException("Daily backup verification failed.")
                ' File.Move without overwrite throws if the target appeared meanwhile, and the
                ' Finally then removes the stage.
                File.Move(stage, target)
            Finally
                If File.Exists(stage) Then File.Delete(stage)
            End Try
        End If
        ' AddYears moves back whole years on the calendar; files dated exactly on the cutoff are
        ' kept because the test below is >=.
        Dim cutoff = day.Date.AddYears(-BackupRetentionYears)
        For Each existing In Directory.EnumerateFiles(BackupFolder, "Workforce-daily-*.sqlite")
            Try
                Dim stem = Path.GetFileNameWithoutExtension(existing)
                Dim existingDay As Date
                ' The 16-character prefix plus 8 date digits gives a 24-character stem, so
                ' Substring(16) yields just the digits and any other name is skipped.
                If stem.Length <> 24 OrElse Not stem.StartsWith("Workforce-daily-", StringComparison.Ordinal) OrElse
                   Not Date.TryParseExact(stem.Substring(16), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, existingDay) Then Continue For
                ' Old backups that are reparse points are kept rather than deleted.
                If existingDay.Date >= cutoff OrElse Not OrdinaryPath(existing) Then Continue For
                File.Delete(existing)
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        Next
    End Sub

End Class
