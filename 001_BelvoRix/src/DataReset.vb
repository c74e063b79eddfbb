Imports System.IO
Imports Microsoft.Data.Sqlite

''' <summary>
''' Apply picks a branch by the label's position in Modules, so reordering or rewording an entry
''' changes which data a selection clears. Callers must pass these labels exactly.
''' </summary>
Friend Module DataReset
    Friend ReadOnly Modules() As String = {
        "Schedules / roster (drafts and published)",
        "Operations tasks and submitted answers",
        "Personnel onboarding responses",
        "Internal messages and drafts",
        "Notifications and email queue",
        "Time clock punches",
        "Draft timesheets (unapproved only)",
        "Pending time-off requests",
        "IT support tickets and attachments",
        "Other user accounts (disable; retain history)"}

    ''' <summary>
    ''' Validates the request, writes and verifies a fresh backup, then clears the selected data
    ''' inside one transaction. Foreign keys are checked before commit, and any failure rolls
    ''' everything back, leaving only the backup file behind.
    ''' </summary>
    Friend Sub Apply(s As UserSession, selected() As String, backupPath As String, confirmation As String)
        ' The confirmation text must match exactly, including case. An empty selection or an
        ' unknown label is refused before any file work.
        If confirmation <> "RESET SELECTED DATA" OrElse selected.Length = 0 OrElse selected.Any(Function(x) Not Modules.Contains(x)) Then Throw New ArgumentException("Select supported modules and type RESET SELECTED DATA.")
        ' An existing file is refused so an earlier backup is never overwritten by this reset.
        If File.Exists(backupPath) Then Throw New IOException("Choose a new backup file; existing backups cannot be overwritten.")
        Dim backupFull = Path.GetFullPath(backupPath)
        ' Refuses the live database, the shared sync file and anything inside the P:\Timesheet
        ' Records folder. The prefix test uses a trailing separator, as in Backup.
        If backupFull.Equals(Path.GetFullPath(Database.DbFile), StringComparison.OrdinalIgnoreCase) OrElse backupFull.Equals(Path.GetFullPath(NetworkSync.SharedFile), StringComparison.OrdinalIgnoreCase) OrElse backupFull.StartsWith(Path.GetFullPath("P:\Timesheet Records").TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Choose an approved separate backup location, outside shared synchronization storage.")
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            ' Authorization is checked through the open connection before any backup is
            ' written.
            InventoryPolicy.DemandAdmin(c, s)
            ' Pooling is off so disposing the connection really closes the backup file, before
            ' the integrity check result is acted on.
            Dim builder As New SqliteConnectionStringBuilder With {.DataSource = backupFull, .Mode = SqliteOpenMode.ReadWriteCreate, .Pooling = False}
            Using backup As New SqliteConnection(builder.ToString())
                backup.Open() : c.BackupDatabase(backup)
                ' The copy is verified on its own connection, and a bad backup aborts before
                ' any data is removed.
                If Convert.ToString(Database.Scalar(backup, "PRAGMA integrity_check")) <> "ok" Then Throw New IOException("Backup failed integrity verification.")
            End Using
            ' IMMEDIATE takes the write lock at once, so no other writer can change the tables
            ' between the guard queries below and the deletes.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                For Each item In selected
                    If item = Modules(0) Then
                        ' Any timesheet that is no longer Draft, or has ApprovedThrough set,
                        ' blocks the roster reset.
                        If CLng(Database.Scalar(c, "SELECT count(*) FROM Timesheets WHERE Status<>'Draft' OR ApprovedThrough<>''")) > 0 Then Throw New InvalidOperationException("Schedule reset blocked because approved or submitted timesheets exist. Reconcile with payroll first.")
                        ' Captures the highest notification Id before the deletes. If the
                        ' table is empty, COALESCE gives 0.
                        Dim retainNotification = CLng(Database.Scalar(c, "SELECT COALESCE(MAX(Id),0) FROM UserNotifications"))
                        For Each table As String In {"WorkforceShifts", "WorkforcePublishedShifts", "WorkforceDayStatuses", "WorkforceTemporarySquads", "WorkforceOpenShifts", "WorkforceEvents", "WorkforcePublishedDays", "VacantRosterSlots", "ScheduleRefreshQueue"}
                            Database.Execute(c, "DELETE FROM " & table)
                        Next
                        ' Only notifications with an Id above the captured value are removed;
                        ' earlier ones are kept.
                        Database.Execute(c, "DELETE FROM UserNotifications WHERE Id>@n", "@n", retainNotification)
                        ' Pending or failed outbox rows with a period are marked Superseded,
                        ' not deleted.
                        Database.Execute(c, "UPDATE ScheduleMailOutbox SET Status='Superseded',Detail='Administrative schedule reset' WHERE PeriodStart<>'' AND Status IN ('Pending','Failed')")
                    ElseIf item = Modules(1) Then
                        For Each table As String In {"OperationsFormAnswers", "OperationsTaskForms", "OperationsActivity", "OperationsTasks"}
                            Database.Execute(c, "DELETE FROM " & table)
                        Next
                        ' Operations signatures are deactivated rather than deleted.
                        Database.Execute(c, "UPDATE FormSignatures SET Active=0 WHERE FormKind='Operations'")
                    ElseIf item = Modules(2) Then
                        Database.Execute(c, "DELETE FROM OnboardingResponse")
                        Database.Execute(c, "UPDATE FormSignatures SET Active=0 WHERE FormKind='Onboarding'")
                    ElseIf item = Modules(3) Then
                        For Each table As String In {"MailboxState", "MailDrafts", "InternalMessages"}
                            Database.Execute(c, "DELETE FROM " & table)
                        Next
                    ElseIf item = Modules(4) Then
                        ' Clearing is refused while any outbox row is still marked Sending.
                        If CLng(Database.Scalar(c, "SELECT count(*) FROM ScheduleMailOutbox WHERE Status='Sending'")) > 0 Then Throw New InvalidOperationException("Wait for email delivery to finish before clearing notifications.")
                        For Each table As String In {"ScheduleRefreshQueue", "ScheduleMailOutbox", "UserNotifications"}
                            Database.Execute(c, "DELETE FROM " & table)
                        Next
                    ElseIf item = Modules(5) Then
                        ' Uses the same timesheet guard as the roster reset.
                        If CLng(Database.Scalar(c, "SELECT count(*) FROM Timesheets WHERE Status<>'Draft' OR ApprovedThrough<>''")) > 0 Then Throw New InvalidOperationException("Clock reset blocked because submitted or approved timesheets exist.")
                        Database.Execute(c, "DELETE FROM EmployeeClockEntries")
                    ElseIf item = Modules(6) Then
                        ' Signatures must be deactivated before the drafts are deleted.
                        ' Otherwise the subquery would find no draft rows and leave them
                        ' active.
                        Database.Execute(c, "UPDATE FormSignatures SET Active=0 WHERE FormKind='Timesheet' AND RecordId IN (SELECT Id FROM Timesheets WHERE Status='Draft' AND ApprovedThrough='')")
                        Database.Execute(c, "DELETE FROM Timesheets WHERE Status='Draft' AND ApprovedThrough=''")
                    ElseIf item = Modules(7) Then
                        ' Only pending requests with no leave links and no unpaid days
                        ' qualify. The same filter is repeated in the delete below, and
                        ' signatures are handled first for the same reason as timesheets.
                        Database.Execute(c, "UPDATE FormSignatures SET Active=0 WHERE FormKind='Leave' AND RecordId IN (SELECT Id FROM WorkforceLeaveRequests WHERE Status='Pending' AND NOT EXISTS(SELECT 1 FROM WorkforceLeaveLinks WHERE RequestId=WorkforceLeaveRequests.Id) AND NOT EXISTS(SELECT 1 FROM WorkforceUnpaidDays WHERE RequestId=WorkforceLeaveRequests.Id))")
                        Database.Execute(c, "DELETE FROM WorkforceLeaveRequests WHERE Status='Pending' AND NOT EXISTS(SELECT 1 FROM WorkforceLeaveLinks WHERE RequestId=WorkforceLeaveRequests.Id) AND NOT EXISTS(SELECT 1 FROM WorkforceUnpaidDays WHERE RequestId=WorkforceLeaveRequests.Id)")
                    ElseIf item = Modules(8) Then
                        For Each table As String In {"SupportReplyFiles", "SupportWaitingTech", "SupportTicketNumbers", "SupportReplies", "SupportTickets"}
                            Database.Execute(c, "DELETE FROM " & table)
                        Next
                    ElseIf item = Modules(9) Then
                        ' Deactivates every non-administrator account except the caller's. The
                        ' rows stay in place, so their history remains.
                        Database.Execute(c, "UPDATE Users SET Active=0 WHERE Id<>@i AND Role<>'Administrator'", "@i", s.Id)
                    End If
                Next
                ' foreign_key_check returns one row per dangling reference. Any row aborts the
                ' whole reset, and the catch rolls it back.
                If Database.Table(c, "PRAGMA foreign_key_check").Rows.Count > 0 Then Throw New InvalidOperationException("Reset would leave dependent records. Nothing was removed.")
                ' The audit is written inside the transaction, so it is kept only if the reset
                ' commits.
                Database.Audit(c, s.Id, "Selective data reset", "Settings", "DataReset", String.Join("; ", selected), "", "")
                Database.Execute(c, "COMMIT")
            Catch
                ' Rolls back every delete and update from this call, then rethrows the
                ' original exception. The verified backup file remains.
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
End Module
