Imports Microsoft.Data.Sqlite
Imports System.Globalization

''' <summary>
''' Records staff clock-ins, clock-outs and corrections in EmployeeClockEntries, checks each punch
''' against published shifts, and writes an audit row for every change. Each public method opens its
''' own database scope and first checks the session through Demand. Every write runs inside a BEGIN
''' IMMEDIATE transaction that is rolled back and rethrown on any error. Times are stored as
''' fixed-format UTC strings from Stamp, so SQL and ordinal string comparisons sort them in time
''' order. Each write increments Revision, and Correct only accepts a revision that still matches.
''' </summary>
Public NotInheritable Class EmployeeClock
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Any stored value other than "1" reads as off.
    ''' </summary>
    Private Shared Function Enabled(c As SqliteConnection) As Boolean
        Return Convert.ToString(Database.Scalar(c, "SELECT Value FROM AppSettings WHERE Key='EmployeeClockEnabled'")) = "1"
    End Function

    ''' <summary>
    ''' By default the session must be current and linked to an active employee. With
    ''' requireEmployee False, the employee check is skipped and the Administrator role is required
    ''' instead.
    ''' </summary>
    Private Shared Sub Demand(c As SqliteConnection, s As UserSession, Optional requireEmployee As Boolean = True)
        If Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException("Sign in again.")
        If requireEmployee Then
            If Not s.EmployeeId.HasValue OrElse Convert.ToInt32(Database.Scalar(c, "SELECT Active FROM Employees WHERE Id=@e", "@e", s.EmployeeId.Value)) <> 1 Then Throw New UnauthorizedAccessException("An active linked employee is required.")
        ElseIf s.Role <> "Administrator" Then
            Throw New UnauthorizedAccessException("Administrator access required.")
        End If
    End Sub

    Public Shared Sub Configure(s As UserSession, value As Boolean)
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s, False)
            ' The write lock is taken before the old value is read, so the audit's before value
            ' matches what was actually replaced.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim o = Enabled(c)
                ' The upsert creates the settings row when it is missing.
                Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES('EmployeeClockEnabled',@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value", "@v", If(value, "1", "0"))
                Database.Audit(c, s.Id, "ClockConfiguration", "Settings", "EmployeeClockEnabled", "Clock feature configuration", o.ToString(), value.ToString())
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    Public Shared Function IsEnabled(s As UserSession) As Boolean
        ' Only the session is checked here, with no employee link or role requirement.
        Using scope = Database.OpenScope() : If Not StoreAuth.SessionIsCurrent(scope.Connection, s) Then Throw New UnauthorizedAccessException()
            Return Enabled(scope.Connection)
        End Using
    End Function

    Public Shared Function History(s As UserSession) As DataTable
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s)
            ' Hours comes out null for an open entry because julianday(NULL) is null. Revision is
            ' returned so a caller can pass it back to Correct.
            Return Database.Table(c, "SELECT Id,InUtc,OutUtc,ROUND((julianday(OutUtc)-julianday(InUtc))*24,2) Hours,Reason,Revision FROM EmployeeClockEntries WHERE EmployeeId=@e ORDER BY InUtc DESC LIMIT 200", "@e", CLng(s.EmployeeId))
        End Using
    End Function

    Public Shared Function PunchAudit(s As UserSession) As DataTable
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s)
            ' The join matches the audit's text EntityId to the entry Id, so only audit rows for
            ' this employee's own entries are returned.
            Return Database.Table(c, "SELECT a.OccurredUtc AS Recorded, a.Action, a.BeforeValue AS Original, a.AfterValue AS Revised, a.Detail AS Reason, COALESCE(u.DisplayName,u.Username,'') AS Actor FROM AuditLog a JOIN EmployeeClockEntries p ON a.EntityId=CAST(p.Id AS TEXT) LEFT JOIN Users u ON u.Id=a.ActorUserId WHERE a.EntityType='EmployeeClock' AND a.Action IN ('ClockIn','ClockOut','ClockCorrection') AND p.EmployeeId=@e ORDER BY a.Id DESC LIMIT 500", "@e", CLng(s.EmployeeId))
        End Using
    End Function

    Public Shared Function PublishedToday(s As UserSession, day As Date) As DataTable
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s)
            ' The shift bounds are local minute strings, compared as text against local midnight
            ' of the day and of the next day. A shift from 22:00 to 06:00 therefore appears on
            ' both calendar days.
            Return Database.Table(c, "SELECT StartAt,EndAt,Label FROM WorkforcePublishedShifts WHERE EmployeeId=@e AND Status='Published' AND StartAt<@b AND EndAt>@a ORDER BY StartAt", "@e", CLng(s.EmployeeId), "@a", day.Date.ToString("yyyy-MM-ddTHH:mm", CultureInfo.InvariantCulture), "@b", day.Date.AddDays(1).ToString("yyyy-MM-ddTHH:mm", CultureInfo.InvariantCulture))
        End Using
    End Function

    Public Shared Function WeekEntries(s As UserSession, first As Date, last As Date) As DataTable
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s)
            ' An open entry counts as ending at '9999-12-31', so it overlaps any range that starts
            ' after its InUtc.
            Return Database.Table(c, "SELECT InUtc,OutUtc FROM EmployeeClockEntries WHERE EmployeeId=@e AND InUtc<@b AND COALESCE(OutUtc,'9999-12-31')>@a ORDER BY InUtc", "@e", CLng(s.EmployeeId), "@a", Stamp(first), "@b", Stamp(last))
        End Using
    End Function

    Private Shared Function Stamp(value As Date) As String
        ' The fixed width, seven fractional digits and trailing Z are what make string order match
        ' time order. Every stamp that is compared must use this format.
        Return value.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ", CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ParseUtc(value As Object) As Date
        ' A string without an offset is treated as UTC.
        Return Date.Parse(Convert.ToString(value, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal)
    End Function

    Private Shared Function Scheduled(c As SqliteConnection, emp As Long, punch As Date, isIn As Boolean) As Boolean
        ' The punch is truncated to the local minute. A shift starting at 09:00 counts a 09:00:45
        ' clock-in as scheduled, but not one at 09:01:10.
        Dim minute = punch.ToLocalTime().ToString("yyyy-MM-ddTHH:mm", CultureInfo.InvariantCulture)
        Dim column = If(isIn, "StartAt", "EndAt")
        ' The column is one of two fixed literals, so the concatenation can only ever name StartAt
        ' or EndAt.
        Return Convert.ToInt32(Database.Scalar(c, "SELECT COUNT(*) FROM WorkforcePublishedShifts WHERE EmployeeId=@e AND Status='Published' AND " & column & "=@t", "@e", emp, "@t", minute)) > 0
    End Function

    Public Shared Function RequiresReason(s As UserSession, isIn As Boolean) As Boolean
        ' This preview uses the current time. Punch checks again at its own time, so the answer
        ' can differ if the minute rolls over in between.
        Using scope = Database.OpenScope() : Demand(scope.Connection, s) : Return Not Scheduled(scope.Connection, CLng(s.EmployeeId), Date.UtcNow, isIn) : End Using
    End Function

    Private Shared Function CleanReason(value As String, required As Boolean) As String
        value = If(value, "").Trim()
        ' When a reason is optional it may be blank. The 2000-character limit applies after
        ' trimming.
        If (required AndAlso value = "") OrElse value.Length > 2000 Then Throw New ArgumentException("Enter a reason (1–2000 characters) for an unscheduled punch or time correction.")
        Return value
    End Function

    Private Shared Sub CheckOverlap(c As SqliteConnection, emp As Long, id As Long, start As String, finish As String)
        ' The overlap test is half-open. With an entry from 09:00 to 12:00, a new one from 12:00
        ' to 13:00 passes, because 12:00 > 12:00 is false. An empty finish is treated as
        ' open-ended.
        If Convert.ToInt32(Database.Scalar(c, "SELECT COUNT(*) FROM EmployeeClockEntries WHERE EmployeeId=@e AND Id<>@id AND InUtc<@end AND COALESCE(OutUtc,'9999-12-31')>@start", "@e", emp, "@id", id, "@end", If(finish = "", "9999-12-31", finish), "@start", start)) <> 0 Then Throw New ArgumentException("Punch overlaps another clock entry.")
    End Sub

    Public Shared Sub Punch(s As UserSession, isIn As Boolean, reason As String)
        ' The lock is taken before open entries are read, so two concurrent punches cannot both
        ' see none open.
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s) : Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim emp = CLng(s.EmployeeId), now = Date.UtcNow, stamped = Stamp(now)
                ' Disabling the feature blocks only clock-ins; an open entry can still be clocked
                ' out.
                If isIn AndAlso Not Enabled(c) Then Throw New InvalidOperationException("New clock-ins are disabled by administration.")
                ' A reason is required only when the punch misses a scheduled shift boundary.
                reason = CleanReason(reason, Not Scheduled(c, emp, now, isIn))
                Dim open = Database.Table(c, "SELECT Id,InUtc,Reason FROM EmployeeClockEntries WHERE EmployeeId=@e AND OutUtc IS NULL", "@e", emp)
                If isIn Then
                    If open.Rows.Count <> 0 Then Throw New InvalidOperationException("You are already clocked in.")
                    CheckOverlap(c, emp, 0L, stamped, "")
                    Database.Execute(c, "INSERT INTO EmployeeClockEntries(EmployeeId,InUtc,Reason,UpdatedBy,UpdatedUtc) VALUES(@e,@i,@r,@u,@t)", "@e", emp, "@i", stamped, "@r", reason, "@u", s.Id, "@t", stamped)
                    ' last_insert_rowid on the same connection, read straight after the insert,
                    ' gives the new entry's Id.
                    Database.Audit(c, s.Id, "ClockIn", "EmployeeClock", Convert.ToString(Database.Scalar(c, "SELECT last_insert_rowid()")), reason, "", stamped)
                Else
                    ' Clock-out is refused when there is no open entry and also when there are
                    ' several.
                    If open.Rows.Count <> 1 Then Throw New InvalidOperationException("No open clock entry.")
                    Dim row = open.Rows(0), id = CLng(row("Id")), start = CStr(row("InUtc"))
                    ' An ordinal comparison is valid because both values use the Stamp format. A
                    ' clock-out with the same stamp as the clock-in is also refused.
                    If String.CompareOrdinal(stamped, start) <= 0 Then Throw New ArgumentException("Clock-out must follow clock-in.")
                    CheckOverlap(c, emp, id, start, stamped)
                    ' The clock-out reason is appended on a new line after the clock-in reason.
                    ' The Revision bump invalidates any revision a client already holds.
                    Database.Execute(c, "UPDATE EmployeeClockEntries SET OutUtc=@t,Reason=@r,UpdatedBy=@u,UpdatedUtc=@t,Revision=Revision+1 WHERE Id=@id", "@t", stamped, "@r", (CStr(row("Reason")) & If(reason = "", "", vbLf & "Clock out: " & reason)).Trim(), "@u", s.Id, "@id", id)
                    Database.Audit(c, s.Id, "ClockOut", "EmployeeClock", id.ToString(), reason, start, stamped)
                End If
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    Public Shared Sub Correct(s As UserSession, id As Long, revision As Long, start As Date, finish As Date, reason As String)
        reason = CleanReason(reason, True)
        ' Validation happens before any database work. For example, 22:00 to 07:30 the next day is
        ' 9.5 hours and is accepted.
        If start >= finish OrElse finish.ToUniversalTime() > Date.UtcNow OrElse (finish - start).TotalHours > 24 Then Throw New ArgumentException("Enter a completed interval of up to 24 hours, not in the future.")
        ' Corrections also need the ClockCorrections feature check and, on the next line, the
        ' clock setting turned on.
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s) : FeatureSettings.Demand(c, s, "ClockCorrections")
            If Not Enabled(c) Then Throw New InvalidOperationException("Clock corrections are disabled.")
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim emp = CLng(s.EmployeeId), a = Stamp(start), b = Stamp(finish)
                ' Id, owner and revision must all match, and the entry must be completed.
                ' Otherwise someone else changed it first.
                Dim rows = Database.Table(c, "SELECT InUtc,OutUtc FROM EmployeeClockEntries WHERE EmployeeId=@e AND Id=@id AND Revision=@rev AND OutUtc IS NOT NULL", "@e", emp, "@id", id, "@rev", revision)
                If rows.Rows.Count <> 1 Then Throw New InvalidOperationException("Entry changed or is not a completed clock entry. Refresh first.")
                CheckOverlap(c, emp, id, a, b)
                ' Repeating the revision condition keeps the update tied to the row version that
                ' was read above.
                Database.Execute(c, "UPDATE EmployeeClockEntries SET InUtc=@a,OutUtc=@b,Reason=@r,Revision=Revision+1,UpdatedBy=@u,UpdatedUtc=@t WHERE Id=@id AND Revision=@rev", "@a", a, "@b", b, "@r", reason, "@u", s.Id, "@t", Database.NowUtc(), "@id", id, "@rev", revision)
                ' The before and after values are recorded as "in / out" pairs.
                Database.Audit(c, s.Id, "ClockCorrection", "EmployeeClock", id.ToString(), reason, CStr(rows.Rows(0)(0)) & " / " & CStr(rows.Rows(0)(1)), a & " / " & b)
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
End Class
