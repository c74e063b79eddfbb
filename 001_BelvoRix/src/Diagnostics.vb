Imports System.Data.Common
Imports System.IO
Imports Microsoft.Data.Sqlite

Public NotInheritable Class Diagnostics
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Checks the caller's role, then rejects unsafe destinations before creating any folder,
    ''' then copies the live database with SQLite's online backup and writes an audit entry. Any
    ''' rejection throws before a file or folder is touched.
    ''' </summary>
    Public Shared Sub Backup(s As UserSession, destination As String)
        If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
        If String.IsNullOrWhiteSpace(destination) Then Throw New ArgumentException("Choose a backup destination.")
        ' Both sides are resolved to full paths and compared without regard to case, so a
        ' relative or differently cased spelling of the live database file is still refused.
        If Path.GetFullPath(destination).Equals(Path.GetFullPath(Database.DbFile), StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Backups must be saved to a different file.")
        ' A trailing separator is forced so the prefix test matches only paths inside the
        ' folder. For example, C:\B\ matches C:\B\x.sqlite but not C:\Backups\x.sqlite.
        Dim reserved = Path.GetFullPath(StorageMaintenance.BackupFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        ' The reserved-folder rule applies only while NetworkSync.Enabled is true.
        If NetworkSync.Enabled AndAlso Path.GetFullPath(destination).StartsWith(reserved, StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("The automatic backup folder is reserved. Choose a separate location for manual backups.")
        Dim fileName = Path.GetFileName(destination)
        ' Only the file name is tested, so these reserved names are refused in any folder.
        If fileName.Equals("Workforce.shared.sqlite", StringComparison.OrdinalIgnoreCase) OrElse fileName.Equals("Workforce.previous.sqlite", StringComparison.OrdinalIgnoreCase) OrElse fileName.StartsWith("Workforce.stage-", StringComparison.OrdinalIgnoreCase) OrElse fileName.Equals("Workforce.sync.lock", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Choose a separate backup filename; shared synchronization files are reserved.")
        ' Creates any missing parent folders and does nothing if they already exist.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(destination)))
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            ' ReadWriteCreate lets the destination file be created if it is absent.
            Dim builder As New SqliteConnectionStringBuilder With {.DataSource = destination, .Mode = SqliteOpenMode.ReadWriteCreate}
            Using backup As New SqliteConnection(builder.ToString())
                backup.Open()
                ' Copies the open database page by page into the destination connection. Any
                ' content already in that file is replaced.
                c.BackupDatabase(backup)
            End Using
            ' The audit runs only after BackupDatabase returns, so a failed copy throws before
            ' anything is logged.
            Database.Audit(c, s.Id, "BackupDatabase", "Database", "Local", "Database backed up by administrator to selected location", "", "")
        End Using
    End Sub

    ''' <summary>
    ''' Runs a fixed list of checks and returns a text report. A failing check only adds a FAIL
    ''' line, but an exception from a called routine ends the run with no report.
    ''' </summary>
    Public Shared Function SelfTest(s As UserSession) As String
        If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
        Dim total As Integer, passed As Integer, report As New Text.StringBuilder
        ' The lambda updates total, passed and report in the enclosing method through its
        ' closure, so the final counts reflect every check call.
        Dim check As Action(Of String, Boolean) = Sub(name, okay)
                                                      total += 1
                                                      If okay Then passed += 1
                                                      report.AppendLine((If(okay, "PASS  ", "FAIL  ")) & name)
                                                  End Sub
        ' The shift crosses midnight, so 12 hours comes out only if Compute wraps the out-time
        ' past 2400.
        check("Night shift 1800–0600 = 12 hours", TimeMath.Compute(New TimeEntryRecord With {.In1 = "1800", .Out1 = "0600"}, False) = 12D)
        ' 0600–1400 gives 8 hours and 1500–1900 gives 4, for a total of 12.
        check("Split shift = 12 hours", TimeMath.Compute(New TimeEntryRecord With {.In1 = "0600", .Out1 = "1400", .In2 = "1500", .Out2 = "1900"}, False) = 12D)
        ' The day is marked off and only the second punch pair is set, yet 0800–1600 is still
        ' expected to count as 8 hours.
        check("OFF + call-in punch = 8 hours", TimeMath.Compute(New TimeEntryRecord With {.IsOff = True, .In2 = "0800", .Out2 = "1600"}, False) = 8D)
        Dim comp As New TimeEntryRecord With {.Comp = 4D, .Vacation = 2D, .WorkedHours = 6D}
        ' Expects WorkPlusLeave to sum comp, vacation and worked hours: 4 + 2 + 6 = 12.
        check("Comp time included in coded hours", comp.WorkPlusLeave = 12D)
        check("Identical punches = zero hours", TimeMath.Compute(New TimeEntryRecord With {.In1 = "0600", .Out1 = "0600"}, False) = 0D)
        ' Each segment is 1 minute. Rounding the 2-minute total once gives 2/60 = 0.033 →
        ' 0.03. Rounding each segment first would give 0.02 + 0.02 = 0.04 and fail.
        check("Two segments round once", TimeMath.Compute(New TimeEntryRecord With {.In1 = "0600", .Out1 = "0601", .In2 = "0700", .Out2 = "0701"}, False) = 0.03D)
        Dim employee = New UserSession With {.Role = "Employee", .EmployeeId = 291}
        check("Employee cannot edit timesheets", Not Access.Can(employee, "EditTime"))
        ' One check covers both the linked employee (291) and a refused other employee (290).
        check("Employee can see linked employee only", Access.CanSeeEmployee(employee, 291, Nothing, "") AndAlso Not Access.CanSeeEmployee(employee, 290, Nothing, ""))
        Dim supervisor = New UserSession With {.Role = "Supervisor", .EmployeeId = 10}
        ' Visibility is expected when the third argument, 10, equals the supervisor session's
        ' EmployeeId. The next check expects a refusal when it is 21.
        check("Supervisor can see direct report", Access.CanSeeEmployee(supervisor, 11, 10, ""))
        check("Supervisor cannot see unrelated employee", Not Access.CanSeeEmployee(supervisor, 12, 21, ""))
        Dim credential = PasswordSecurity.Create("DiagnosticPassword0123!")
        ' Create returns a pair, and both parts must be passed back to Verify.
        check("Password hashing verifies valid password", PasswordSecurity.Verify("DiagnosticPassword0123!", credential.Item1, credential.Item2))
        check("Password hashing rejects incorrect password", Not PasswordSecurity.Verify("wrong", credential.Item1, credential.Item2))
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            Dim periodCount = CInt(Database.Scalar(c, "SELECT COUNT(*) FROM PayPeriods"))
            check("Pay periods exist", periodCount > 0)
            check("Imported workbook flag exists", CInt(Database.Scalar(c, "SELECT COUNT(*) FROM AppSettings WHERE Key='WorkbookSeedImported'")) = 1)
            ' integrity_check returns the single value "ok" for a healthy file. Otherwise the
            ' first row describes a problem, so the comparison fails.
            check("Schema integrity check", Convert.ToString(Database.Scalar(c, "PRAGMA integrity_check"), Globalization.CultureInfo.InvariantCulture) = "ok")
            ' The audit runs after every check, so it records the final passed/total counts.
            Database.Audit(c, s.Id, "SelfTest", "Diagnostics", "Local", $"{passed}/{total} tests passed", "", "")
        End Using
        report.AppendLine() : report.AppendLine($"RESULT: {passed}/{total} self-tests passed.") : report.AppendLine("This tests selected application logic, not an independent Visual Studio build or production security certification.")
        Return report.ToString()
    End Function
End Class
