Imports Microsoft.Data.Sqlite
Imports System.Text.Json

Public NotInheritable Class WorkforceStore
    ''' <summary>
    ''' Shift colour keys accepted by SaveShiftBatch. The check is case-sensitive, so a key must
    ''' match one of these spellings exactly. When a new shift has no colour, SaveShiftBatch
    ''' stores "Auto".
    ''' </summary>
    Public Shared ReadOnly ColorKeys() As String = {"Auto", "Blue", "Coral", "Mint", "Purple", "Gold", "Teal", "Pink"}

    ''' <summary>
    ''' The private constructor stops instances from being created, so every member is called
    ''' through the class name.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Gates every shift and all-day status write, the draft-table view in Shifts, and the
    ''' publish and copy operations.
    ''' </summary>
    Public Shared Function CanPlan(s As UserSession) As Boolean
        Return Access.Can(s, "ScheduleEdit")
    End Function

    ''' <summary>
    ''' Gates approving, rejecting and correcting leave. EligibleLeaveReviewers also calls it on
    ''' sessions built from user rows to decide who gets review notices.
    ''' </summary>
    Public Shared Function CanReview(s As UserSession) As Boolean
        Return Access.Can(s, "LeaveReview")
    End Function

    ''' <summary>
    ''' Scope check used before every per-employee schedule read or write. It throws instead of
    ''' returning false, so a caller inside a transaction rolls back when the employee is
    ''' outside the session's scope.
    ''' </summary>
    Private Shared Sub Scope(s As UserSession, c As SqliteConnection, emp As Long)
        ' The role policy check runs first, so a session with outdated permissions fails
        ' before any employee data is read.
        RolePolicies.AssertCurrent(c, s)
        Dim t = Database.Table(c, "SELECT SupervisorEmployeeId,Active,Division FROM Employees WHERE Id=@e", "@e", emp)
        ' A missing employee is reported separately from being out of scope, so callers can
        ' tell the two failures apart.
        If t.Rows.Count <> 1 Then Throw New InvalidOperationException("Employee not found.")
        Dim R = t.Rows(0)
        Dim Supervisor As Long? = Nothing
        If Not IsDBNull(R(0)) Then Supervisor = CLng(R(0))
        ' Visibility depends on the employee's supervisor link (null when none is set) and
        ' division.
        If Not Access.CanSeeEmployee(s, emp, Supervisor, CStr(R("Division"))) Then Throw New UnauthorizedAccessException("Employee is outside your assigned scope.")
    End Sub

    ''' <summary>
    ''' Leave visibility is wider than schedule visibility. Anyone Access.CanSeeEmployee allows
    ''' is accepted. A session with the Supervisor role, review permission and a linked employee
    ''' record is also accepted for any employee in its own division, if that linked record is
    ''' active and its title is a sergeant rank.
    ''' </summary>
    Private Shared Function CanSeeLeaveEmployee(c As SqliteConnection, s As UserSession,
                                                emp As Long, supervisor As Long?, division As String) As Boolean
        If Access.CanSeeEmployee(s, emp, supervisor, division) Then Return True
        ' The extra path below applies only to Supervisor-role reviewers who have a linked
        ' employee. Every other session depends on the normal scope alone.
        If Not CanReview(s) OrElse Not s.EmployeeId.HasValue OrElse s.Role <> "Supervisor" Then Return False
        ' When the session has a division scope, it must match the employee's division,
        ' ignoring case. The named placeholder value always fails.
        If s.DivisionScope <> "" Then
            If s.DivisionScope = "[No linked division]" OrElse
               Not String.Equals(s.DivisionScope, division, StringComparison.OrdinalIgnoreCase) Then Return False
        End If
        ' The title is lower-cased and trimmed in SQL, so " Sergeant" and "SGT." match the
        ' lower-case list below.
        Dim rank = Database.Table(c, "SELECT lower(trim(Title)) Rank,Division FROM Employees WHERE Id=@e AND Active=1",
                                  "@e", s.EmployeeId.Value)
        ' All three conditions must hold: exactly one active linked record, a listed rank, and
        ' the same division as the employee, ignoring case. For example, a linked record
        ' titled "Master Sgt." in division "North" can see a "north" employee's leave.
        Return rank.Rows.Count = 1 AndAlso
               {"sergeant", "master sergeant",
                "sgt", "sgt.", "master sgt", "master sgt.", "msg"}.Contains(CStr(rank.Rows(0)("Rank"))) AndAlso
               String.Equals(CStr(rank.Rows(0)("Division")), division,
                             StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The leave counterpart of Scope. It goes through CanSeeLeaveEmployee, so sergeant-rank
    ''' supervisors also pass for their division's employees. All leave request, review and
    ''' impact paths use it.
    ''' </summary>
    Private Shared Sub LeaveScope(s As UserSession, c As SqliteConnection, emp As Long)
        RolePolicies.AssertCurrent(c, s)
        Dim t = Database.Table(c, "SELECT SupervisorEmployeeId,Division FROM Employees WHERE Id=@e", "@e", emp)
        If t.Rows.Count <> 1 Then Throw New InvalidOperationException("Employee not found.")
        Dim row = t.Rows(0)
        Dim supervisor = If(row.IsNull("SupervisorEmployeeId"), CType(Nothing, Long?),
                            CLng(row("SupervisorEmployeeId")))
        ' A failure throws, so transactional callers roll back.
        If Not CanSeeLeaveEmployee(c, s, emp, supervisor, CStr(row("Division"))) Then _
            Throw New UnauthorizedAccessException("Employee is outside your time-off review scope.")
    End Sub

    ''' <summary>
    ''' Lists employees whose leave the session may handle. It filters with SQL first, then
    ''' checks each row against CanSeeLeaveEmployee. That check can query the session's own
    ''' employee row once per listed employee.
    ''' </summary>
    Public Shared Function LeaveEmployees(s As UserSession, Optional search As String = "",
                                          Optional includeInactive As Boolean = False) As DataTable
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s)
            ' The search term is trimmed and wrapped in % wildcards. An empty search therefore
            ' becomes "%%" and matches everyone. Active employees sort first, then by last and
            ' first name.
            Dim t = Database.Table(c,
                "SELECT Id,DSN,FirstName||' '||LastName FullName,Title,Division,Squad,UnitNumber,HireDate,
                            Active,SupervisorEmployeeId,FirstName,LastName
                     FROM Employees WHERE (DSN LIKE @q OR FirstName||' '||LastName LIKE @q)
                     AND (Active=1 OR @inactive=1) ORDER BY Active DESC,LastName,FirstName",
                "@q", "%" & search.Trim() & "%", "@inactive", If(includeInactive, 1, 0))
            ' Clone copies only the column layout, so rows that fail the scope check are left
            ' out, while the result keeps the same columns even when it is empty.
            Dim result = t.Clone()
            For Each r As DataRow In t.Rows
                Dim supervisor = If(r.IsNull("SupervisorEmployeeId"), CType(Nothing, Long?),
                                    CLng(r("SupervisorEmployeeId")))
                ' The supervisor link is passed as null when unset, matching how Scope and
                ' LeaveScope read it.
                If CanSeeLeaveEmployee(c, s, CLng(r("Id")), supervisor, CStr(r("Division"))) Then _
                    result.ImportRow(r)
            Next
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Shows an employee's recorded leave days for the leave calendar, using leave scope rather
    ''' than schedule scope. A day that also has an all-day roster status is dropped, because
    ''' the status takes its place on the roster. Every row is flagged 0.
    ''' </summary>
    Public Shared Function LeaveCalendarBlocks(s As UserSession, emp As Long, first As Date, last As Date) As DataTable
        Using db = Database.OpenScope()
            Dim c = db.Connection
            LeaveScope(s, c, emp)
            ' BETWEEN on ISO day strings includes both ends. For example, first and last on
            ' the same day return at most that day's row.
            Return Database.Table(c,
                "SELECT Day,Category,0 AS IsRosterStatus FROM WorkforceBlockedDays WHERE EmployeeId=@e AND Day BETWEEN @a AND @b
                     AND NOT EXISTS(SELECT 1 FROM WorkforceDayStatuses x WHERE x.EmployeeId=@e AND x.Day=WorkforceBlockedDays.Day)
                     ORDER BY Day", "@e", emp, "@a", Database.Iso(first), "@b", Database.Iso(last))
        End Using
    End Function

    ''' <summary>
    ''' Schedule-scope employee list from StoreTime.EmployeesFor. Inactive employees are removed
    ''' here unless requested. Publish and CopyPreviousWeek work through this list.
    ''' </summary>
    Public Shared Function VisibleEmployees(s As UserSession, Optional search As String = "",
                                            Optional includeInactive As Boolean = False) As DataTable
        Dim employees = StoreTime.EmployeesFor(s, search)
        Dim result = employees.Clone()
        For Each r As DataRow In employees.Rows
            ' Active is compared as an integer flag. Only 1 counts as active.
            If includeInactive OrElse CInt(r("Active")) = 1 Then result.ImportRow(r)
        Next
        Return result
    End Function

    Private Shared Function Stamp(d As Date) As String
        Return d.ToString("yyyy-MM-ddTHH:mm", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The exact inverse of Stamp. Any stored value in another layout throws FormatException.
    ''' </summary>
    Public Shared Function ParseStamp(v As Object) As Date
        Return Date.ParseExact(CStr(v), "yyyy-MM-ddTHH:mm", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds a time on the given day from user text. The normalized text is read as two hour
    ''' digits followed by minute digits. For example, a normalized "0730" gives 07:30 on that
    ''' day.
    ''' </summary>
    Private Shared Function AtTime(d As Date, value As String) As Date
        Dim t = TimeMath.NormalizeTime(value)
        If t = "" Then Throw New ArgumentException("Enter both shift times.")
        ' Hours and minutes are added to midnight of d, so the result is always on the same
        ' calendar day. Overnight handling is left to the caller.
        Return d.Date.AddHours(Integer.Parse(t.Substring(0, 2), Globalization.CultureInfo.InvariantCulture)).AddMinutes(Integer.Parse(t.Substring(2), Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' One-time copy of shifts marked Published in the working table into the published table.
    ''' The AppSettings flag makes later calls do nothing.
    ''' </summary>
    Friend Shared Sub InitializePublishedSnapshot(c As SqliteConnection)
        ' BEGIN IMMEDIATE takes the write lock before the flag is read, so two processes
        ' starting together cannot both run the copy.
        Database.Execute(c, "BEGIN IMMEDIATE")
        Try
            If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM AppSettings WHERE Key='PublishedShiftSnapshotV1'")) = 0 Then
                ' INSERT OR IGNORE keeps any published row that already has the same Id
                ' instead of overwriting it.
                Database.Execute(c,
                    "INSERT OR IGNORE INTO WorkforcePublishedShifts(Id,EmployeeId,StartAt,EndAt,Label,Notes,ColorKey,UpdatedBy,UpdatedUtc) SELECT Id,EmployeeId,StartAt,EndAt,Label,Notes,ColorKey,UpdatedBy,UpdatedUtc FROM WorkforceShifts WHERE Status='Published'")
                Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES('PublishedShiftSnapshotV1','1')")
            End If
            Database.Execute(c, "COMMIT")
        Catch
            Database.Execute(c, "ROLLBACK")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns shifts that overlap the day range. Planners see the working (draft) table unless
    ''' publishedOnly is set. Everyone else always sees the published table.
    ''' </summary>
    Public Shared Function Shifts(s As UserSession, emp As Long, first As Date, last As Date, Optional publishedOnly As Boolean = False) As DataTable
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s) : Scope(s, c, emp)
            ' The table name comes only from these two literals, so joining it into the SQL
            ' never inserts caller text.
            Dim table = If(Not publishedOnly AndAlso CanPlan(s), "WorkforceShifts", "WorkforcePublishedShifts")
            ' The overlap test includes shifts that cross into the range. For example, for a
            ' single day the window runs from that midnight to the next, so a shift from 22:00
            ' the evening before to 06:00 is returned.
            Return Database.Table(c, "SELECT Id,EmployeeId,StartAt,EndAt,Label,Status,Notes,ColorKey FROM " & table &
                " WHERE EmployeeId=@e AND StartAt<@end AND EndAt>@start ORDER BY StartAt",
                "@e", emp, "@start", Stamp(first.Date), "@end", Stamp(last.Date.AddDays(1)))
        End Using
    End Function

    ''' <summary>
    ''' Writes only an audit entry. Working shifts are already saved as they are edited, and the
    ''' published table is not touched.
    ''' </summary>
    Public Shared Sub SaveDraftSchedule(s As UserSession, first As Date, last As Date)
        If Not CanPlan(s) Then Throw New UnauthorizedAccessException()
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s)
            Database.Audit(c, s.Id, "SaveScheduleDraft", "WorkforceSchedule", Database.Iso(first),
                "Confirmed saved working schedule through " & Database.Iso(last) & "; employee publication unchanged.", "", "")
        End Using
    End Sub

    ''' <summary>
    ''' Counts published shifts starting in the range whose Id is no longer in the working
    ''' table. These are the rows the next Publish for the range will delete. Without plan
    ''' permission it returns 0 instead of throwing.
    ''' </summary>
    Public Shared Function PendingShiftRemovals(s As UserSession, first As Date, last As Date) As Integer
        If Not CanPlan(s) Then Return 0
        Dim employees = VisibleEmployees(s)
        Dim removals = 0
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s)
            For Each r As DataRow In employees.Rows
                Dim employeeId = CLng(r("Id"))
                Scope(s, c, employeeId)
                ' Only shifts starting inside the range are counted, which matches the delete
                ' condition Publish uses.
                removals += CInt(Database.Scalar(c,
                    "SELECT COUNT(*) FROM WorkforcePublishedShifts p WHERE p.EmployeeId=@e AND p.StartAt>=@a AND p.StartAt<@b AND NOT EXISTS(SELECT 1 FROM WorkforceShifts w WHERE w.Id=p.Id)",
                    "@e", employeeId, "@a", Stamp(first.Date), "@b", Stamp(last.Date.AddDays(1))))
            Next
        End Using
        Return removals
    End Function

    ''' <summary>
    ''' Combines recorded leave days with all-day roster statuses for the schedule view.
    ''' IsRosterStatus marks the source (0 for leave, 1 for status), and IsDayStatus reads that
    ''' flag.
    ''' </summary>
    Public Shared Function Blocks(s As UserSession, emp As Long, first As Date, last As Date) As DataTable
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s) : Scope(s, c, emp)
            ' A leave day that also has a status is dropped from the first half, so each day
            ' appears at most once across both halves, unless the leave table holds several
            ' rows for one day.
            Return Database.Table(c,
                "SELECT Day,Category,0 AS IsRosterStatus FROM WorkforceBlockedDays WHERE EmployeeId=@e AND Day BETWEEN @a AND @b
                     AND NOT EXISTS(SELECT 1 FROM WorkforceDayStatuses x WHERE x.EmployeeId=@e AND x.Day=WorkforceBlockedDays.Day)
                     UNION ALL SELECT Day,Category,1 AS IsRosterStatus FROM WorkforceDayStatuses WHERE EmployeeId=@e AND Day BETWEEN @a AND @b
                     ORDER BY Day", "@e", emp, "@a", Database.Iso(first), "@b", Database.Iso(last))
        End Using
    End Function

    ''' <summary>
    ''' One row per day with leave recorded in the range, carrying two 0/1 flags. MAX over each
    ''' day's rows sets a flag when any row for that day qualifies.
    ''' </summary>
    Public Shared Function RosterBlocks(s As UserSession, emp As Long, first As Date, last As Date) As DataTable
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s) : Scope(s, c, emp)
            ' A day counts as vacation when its category is Vacation (any case) or when an
            ' approved unpaid Vacation request for the same employee owns an unpaid-day row on
            ' that date.
            Return Database.Table(c,
                "SELECT b.Day,
                    MAX(CASE WHEN b.Category='Vacation' COLLATE NOCASE OR EXISTS(SELECT 1
                        FROM WorkforceUnpaidDays u JOIN WorkforceLeaveRequests q ON q.Id=u.RequestId
                        WHERE u.EmployeeId=b.EmployeeId AND u.Day=b.Day AND q.EmployeeId=b.EmployeeId AND
                        q.Status='Approved' AND q.PayKind='Unpaid' AND q.Category='Vacation' COLLATE NOCASE)
                        THEN 1 ELSE 0 END) IsVacation,
                    MAX(CASE WHEN b.Category='Military Leave' COLLATE NOCASE THEN 1 ELSE 0 END) IsMilitaryLeave
                     FROM WorkforceBlockedDays b WHERE b.EmployeeId=@e AND b.Day BETWEEN @a AND @b
                     GROUP BY b.Day ORDER BY b.Day", "@e", emp, "@a", Database.Iso(first), "@b", Database.Iso(last))
        End Using
    End Function

    ''' <summary>
    ''' Read fresh on every access from the lookup list, so list changes show without a restart.
    ''' </summary>
    Public Shared ReadOnly Property DayStatusCategories As String()
        Get
            Return LookupStore.Values("All-day status")
        End Get
    End Property

    ''' <summary>
    ''' Expects a row from Blocks, which has the IsRosterStatus column.
    ''' </summary>
    Public Shared Function IsDayStatus(entry As DataRow) As Boolean
        Return CInt(entry("IsRosterStatus")) = 1
    End Function

    ''' <summary>
    ''' Assigns one all-day status to every day of an inclusive range in a single transaction.
    ''' It overwrites any existing status on those days and audits each day with its previous
    ''' value.
    ''' </summary>
    Public Shared Sub SetDayStatus(s As UserSession, emp As Long, first As Date, last As Date, category As String)
        If Not CanPlan(s) Then Throw New UnauthorizedAccessException()
        ' TotalDays > 90 allows at most 91 days counted inclusively. For example, first day 1
        ' and last day 91 differ by 90 and are accepted.
        If String.IsNullOrWhiteSpace(category) OrElse
           last.Date < first.Date OrElse (last.Date - first.Date).TotalDays > 90 Then _
            Throw New ArgumentException("Select a status and 1–91 calendar dates.")
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Scope(s, c, emp)
                ' Assigning a status to an inactive employee is refused even when they are in
                ' scope.
                If CInt(Database.Scalar(c, "SELECT Active FROM Employees WHERE Id=@e", "@e", emp)) <> 1 Then _
                    Throw New InvalidOperationException("Employee is inactive.")
                ' The status must be an active entry in the lookup list. A retired value is
                ' refused even if it is still stored on older days.
                Dim active = Database.Table(c, "SELECT Value FROM LookupOptions WHERE ListName='All-day status' AND Active=1 AND Value=@v", "@v", category)
                If active.Rows.Count <> 1 Then Throw New ArgumentException("This status is not active. Ask an administrator to enable it in Lists & Settings.")
                ' Stores the value as the lookup list holds it, not as the caller passed it.
                category = CStr(active.Rows(0)("Value"))
                Dim d = first.Date
                Do While d <= last.Date
                    Dim day = Database.Iso(d)
                    ' Reads the previous category before the upsert, so the audit entry
                    ' records the old and new values for each day.
                    Dim before = Convert.ToString(Database.Scalar(c,
                        "SELECT Category FROM WorkforceDayStatuses WHERE EmployeeId=@e AND Day=@d", "@e", emp, "@d", day),
                        Globalization.CultureInfo.InvariantCulture)
                    ' The upsert relies on a unique (EmployeeId, Day) key, so repeating the
                    ' call for the same day replaces the status instead of adding a row.
                    Database.Execute(c, "INSERT INTO WorkforceDayStatuses(EmployeeId,Day,Category,UpdatedBy,UpdatedUtc) VALUES(@e,@d,@cat,@u,@utc) ON CONFLICT(EmployeeId,Day) DO UPDATE SET Category=excluded.Category,UpdatedBy=excluded.UpdatedBy,UpdatedUtc=excluded.UpdatedUtc",
                        "@e", emp, "@d", day, "@cat", category, "@u", s.Id, "@utc", Database.NowUtc())
                    Database.Audit(c, s.Id, "SetDayStatus", "WorkforceDayStatus", emp & "/" & day,
                        "All-day roster assignment", before, category)
                    d = d.AddDays(1)
                Loop
                ' The commit covers every day at once. Any failure, such as a scope or lookup
                ' error, rolls back all days.
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Removes one day's all-day status. An audit entry is written only when a row was actually
    ''' deleted, so removing a day with no status succeeds silently.
    ''' </summary>
    Public Shared Sub RemoveDayStatus(s As UserSession, emp As Long, day As Date)
        If Not CanPlan(s) Then Throw New UnauthorizedAccessException()
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Scope(s, c, emp)
                Dim key = Database.Iso(day)
                Dim before = Convert.ToString(Database.Scalar(c,
                    "SELECT Category FROM WorkforceDayStatuses WHERE EmployeeId=@e AND Day=@d", "@e", emp, "@d", key),
                    Globalization.CultureInfo.InvariantCulture)
                ' Execute returns the affected row count, which decides whether to audit.
                If Database.Execute(c, "DELETE FROM WorkforceDayStatuses WHERE EmployeeId=@e AND Day=@d",
                    "@e", emp, "@d", key) > 0 Then
                    Database.Audit(c, s.Id, "RemoveDayStatus", "WorkforceDayStatus", emp & "/" & key,
                        "Removed all-day roster assignment", before, "")
                End If
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Single-day wrapper. It passes one date and no split interval, so edits (id other than 0)
    ''' go through the same checks as new shifts.
    ''' </summary>
    Public Shared Sub SaveShift(s As UserSession, id As Long, emp As Long, day As Date,
                                startText As String, endText As String, label As String,
                                Optional notes As String = Nothing, Optional colorKey As String = Nothing)
        SaveShiftBatch(s, id, emp, {day}, startText, endText, label, notes, colorKey)
    End Sub

    ''' <summary>
    ''' Creates shifts on up to 28 dates, or edits one existing shift when id is not 0. Every
    ''' row is saved to the working table as a draft. Employees see the change only after
    ''' Publish copies it to the published table.
    ''' </summary>
    Public Shared Sub SaveShiftBatch(s As UserSession, id As Long, emp As Long,
                                     dates As IEnumerable(Of Date), startText As String,
                                     endText As String, label As String, notes As String,
                                     colorKey As String, Optional secondStart As String = "",
                                     Optional secondEnd As String = "")
        If Not CanPlan(s) Then Throw New UnauthorizedAccessException()
        ' Time parts are dropped and duplicates removed, so passing the same date twice makes
        ' one shift, not two.
        Dim days = dates.Select(Function(d) d.Date).Distinct().OrderBy(Function(d) d).ToArray()
        ' An edit must target exactly one date. New shifts accept between 1 and 28 distinct
        ' dates.
        If days.Length = 0 OrElse days.Length > 28 OrElse (id <> 0 AndAlso days.Length <> 1) Then _
            Throw New ArgumentException("Select 1–28 dates for new shifts; edits apply to one shift.")
        If String.IsNullOrWhiteSpace(label) OrElse label.Trim().Length > 80 Then Throw New ArgumentException("Enter a shift label (1–80 characters).")
        If notes IsNot Nothing AndAlso notes.Length > 2000 Then Throw New ArgumentException("Shift notes must be 2,000 characters or fewer.")
        ' A null colour means "keep the existing colour" on edits and "Auto" on inserts.
        If colorKey IsNot Nothing AndAlso Not ColorKeys.Contains(colorKey) Then Throw New ArgumentException("Choose a valid shift color.")
        Dim intervals As New List(Of (String, String)) From {(startText, endText)}
        If secondStart <> "" OrElse secondEnd <> "" Then
            If id <> 0 Then Throw New ArgumentException("Add split shifts as new assignments; edit each interval separately.")
            ' The split intervals are checked on a placeholder day only to compare times. The
            ' real dates are applied in the loop below.
            Dim s1 = AtTime(Date.Today, startText), e1 = AtTime(Date.Today, endText)
            Dim s2 = AtTime(Date.Today, secondStart), e2 = AtTime(Date.Today, secondEnd)
            ' Rules: the first interval must end later on the same day, the second must start
            ' at or after the first ends, and the second must have nonzero length but may wrap
            ' past midnight. For example, 06:00–10:00 plus 14:00–02:00 passes, and the second
            ' part ends the next morning.
            If e1 <= s1 OrElse s2 < e1 OrElse e2 = s2 Then _
                Throw New ArgumentException("First interval must end on the same date; second must begin after or at the first end. Second may continue overnight.")
            intervals.Add((secondStart, secondEnd))
        End If
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Scope(s, c, emp)
                If CInt(Database.Scalar(c, "SELECT Active FROM Employees WHERE Id=@e", "@e", emp)) <> 1 Then _
                    Throw New InvalidOperationException("Employee is inactive.")
                For Each d In days
                    For Each pair In intervals
                        ' Each interval is placed on the loop's date, then checked.
                        Dim start = AtTime(d, pair.Item1), [end] = AtTime(d, pair.Item2)
                        If start = [end] Then _
                            Throw New ArgumentException("Shift must have a nonzero duration.")
                        ' An end time earlier than the start moves to the next day. For
                        ' example, 22:00–06:00 on day D becomes D 22:00 to D+1 06:00.
                        If [end] < start Then [end] = [end].AddDays(1)
                        ' These defaults apply to inserts. The edit branch replaces them from
                        ' the stored row when notes or colour is null.
                        Dim audited = id, before = "", note = If(notes, ""), color = If(colorKey, "Auto")
                        If id = 0 Then
                            ' The new Id is one more than the largest Id in either the working
                            ' or the published table. For example, with 40 and 42 as the
                            ' maxima, the new shift gets 43. This keeps a published shift
                            ' whose working row was deleted from having its Id reused before
                            ' Publish removes it.
                            Database.Execute(c, "INSERT INTO WorkforceShifts(Id,EmployeeId,StartAt,EndAt,Label,Notes,ColorKey,UpdatedBy,UpdatedUtc) VALUES((SELECT MAX(COALESCE((SELECT MAX(Id) FROM WorkforceShifts),0),COALESCE((SELECT MAX(Id) FROM WorkforcePublishedShifts),0))+1),@e,@a,@b,@l,@notes,@color,@u,@n)",
                                "@e", emp, "@a", Stamp(start), "@b", Stamp([end]), "@l", label.Trim(),
                                "@notes", note, "@color", color, "@u", s.Id, "@n", Database.NowUtc())
                            audited = CLng(Database.Scalar(c, "SELECT last_insert_rowid()"))
                        Else
                            ' Reloads the shift inside the transaction, so an edit of a shift
                            ' deleted meanwhile fails instead of updating nothing.
                            Dim existing = Database.Table(c, "SELECT EmployeeId,StartAt,EndAt,Label,Status,Notes,ColorKey FROM WorkforceShifts WHERE Id=@i", "@i", id)
                            If existing.Rows.Count <> 1 Then Throw New InvalidOperationException("Shift no longer exists.")
                            ' Scope is checked for the shift's current owner as well as the
                            ' target employee, so reassigning needs access to both.
                            Scope(s, c, CLng(existing.Rows(0)("EmployeeId")))
                            before = String.Join(" | ", existing.Rows(0).ItemArray.Select(Function(x) Convert.ToString(x, Globalization.CultureInfo.InvariantCulture)))
                            ' Null notes or colour keep the stored value. Passing an empty
                            ' string clears the notes.
                            note = If(notes, CStr(existing.Rows(0)("Notes")))
                            color = If(colorKey, CStr(existing.Rows(0)("ColorKey")))
                            ' Any edit puts the shift back to Draft, so a changed published
                            ' shift must be published again before employees see it.
                            Database.Execute(c, "UPDATE WorkforceShifts SET EmployeeId=@e,StartAt=@a,EndAt=@b,Label=@l,Notes=@notes,ColorKey=@color,Status='Draft',UpdatedBy=@u,UpdatedUtc=@n WHERE Id=@i",
                                "@e", emp, "@a", Stamp(start), "@b", Stamp([end]), "@l", label.Trim(), "@notes", note, "@color", color, "@u", s.Id, "@n", Database.NowUtc(), "@i", id)
                        End If
                        ' Audits every row written. The after-value uses the untrimmed label,
                        ' while the trimmed label is what gets stored.
                        Database.Audit(c, s.Id, "SaveShift", "WorkforceShift", audited.ToString(), "Saved as draft", before,
                            $"{emp} | {Stamp(start)} | {Stamp([end])} | {label} | {color} | {note}")
                    Next
                Next
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Deletes a working shift. Its published copy stays until Publish for that range removes
    ''' the orphaned row, so employees keep seeing it until then.
    ''' </summary>
    Public Shared Sub RemoveShift(s As UserSession, id As Long)
        If Not CanPlan(s) Then Throw New UnauthorizedAccessException()
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim before = Database.Table(c, "SELECT EmployeeId,StartAt,EndAt,Label,Status,Notes,ColorKey FROM WorkforceShifts WHERE Id=@i", "@i", id)
                If before.Rows.Count <> 1 Then Throw New InvalidOperationException("Shift no longer exists.")
                Scope(s, c, CLng(before.Rows(0)("EmployeeId")))
                ' Coverage needs assigned to this shift return to Draft and lose the link
                ' before the shift is deleted, so no open-shift row points at a missing shift.
                Dim reopened = Database.Execute(c,
                    "UPDATE WorkforceOpenShifts SET Status='Draft',AssignedShiftId=NULL,UpdatedBy=@u,UpdatedUtc=@utc WHERE AssignedShiftId=@i AND Status='Assigned'",
                    "@i", id, "@u", s.Id, "@utc", Database.NowUtc())
                If reopened > 0 Then Database.Audit(c, s.Id, "ReopenCoverage", "WorkforceShift", id.ToString(), $"Reopened {reopened} linked coverage needs as drafts", "", "")
                ' The delete runs after the before-image was captured above for the audit.
                Database.Execute(c, "DELETE FROM WorkforceShifts WHERE Id=@i", "@i", id)
                Database.Audit(c, s.Id, "RemoveShift", "WorkforceShift", id.ToString(), "Removed shift", String.Join(" | ", before.Rows(0).ItemArray.Select(Function(x) Convert.ToString(x, Globalization.CultureInfo.InvariantCulture))), "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Publishes one configured pay period for every employee visible to the planner, all in
    ''' one transaction. The result counts drafts marked Published, orphaned published rows
    ''' deleted, and whatever TemporarySquads.Publish reports.
    ''' </summary>
    Public Shared Function Publish(s As UserSession, first As Date, last As Date) As Integer
        If Not CanPlan(s) Then Throw New UnauthorizedAccessException()
        Dim employees = VisibleEmployees(s), total = 0
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s) : Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                FeatureSettings.Demand(c, s, "SchedulePublishing")
                ' The range must equal exactly one PayPeriods row's start and end. A partial
                ' or multi-period range is refused.
                If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM PayPeriods WHERE StartDate=@a AND EndDate=@b", "@a", Database.Iso(first), "@b", Database.Iso(last))) <> 1 Then _
                    Throw New ArgumentException("Publish one configured pay period at a time.")
                ' Ids of the employees this planner is publishing for. They are used to judge
                ' whether a moved shift can be published here.
                Dim reviewerVisible = New HashSet(Of Long)(employees.AsEnumerable().Select(Function(r) CLng(r("Id"))))
                Dim firstStamp = Stamp(first.Date), nextStamp = Stamp(last.Date.AddDays(1))
                ' Finds shifts whose working row moved to another employee or start time
                ' compared with the published copy, where either the old or the new start
                ' falls in this period.
                Dim moved = Database.Table(c,
                    "SELECT p.EmployeeId OldEmployee,w.EmployeeId NewEmployee,p.StartAt OldStart,w.StartAt NewStart
                         FROM WorkforcePublishedShifts p JOIN WorkforceShifts w ON w.Id=p.Id
                         WHERE (p.EmployeeId<>w.EmployeeId OR p.StartAt<>w.StartAt)
                         AND ((p.StartAt>=@a AND p.StartAt<@b) OR (w.StartAt>=@a AND w.StartAt<@b))",
                    "@a", firstStamp, "@b", nextStamp)
                ' A move counts only if it involves an employee this planner publishes for.
                ' Moves wholly outside the planner's scope are ignored.
                For Each row As DataRow In moved.Rows
                    Dim oldEmployee = CLng(row("OldEmployee")), newEmployee = CLng(row("NewEmployee"))
                    If reviewerVisible.Contains(oldEmployee) OrElse reviewerVisible.Contains(newEmployee) Then
                        Dim oldStart = ParseStamp(row("OldStart")), newStart = ParseStamp(row("NewStart"))
                        ' A move is allowed only when both employees are in scope and both
                        ' starts are inside the period. For example, moving a shift from the
                        ' period's last day into the next period throws, because publishing
                        ' only one side would drop or duplicate it.
                        If reviewerVisible.Contains(oldEmployee) AndAlso reviewerVisible.Contains(newEmployee) AndAlso
                           oldStart >= first.Date AndAlso oldStart < last.Date.AddDays(1) AndAlso
                           newStart >= first.Date AndAlso newStart < last.Date.AddDays(1) Then Continue For
                        Throw New InvalidOperationException("A moved published shift crosses the selected pay period or reviewer scope. Restore the original assignment or remove it and publish the removal before adding it in the other period.")
                    End If
                Next
                ' First pass: for each employee, mark drafts Published and bring the published
                ' table in line. All employees finish this pass before the delete and overlap
                ' pass below. A shift moved between two visible employees has therefore
                ' already been reassigned when the overlap check runs.
                For Each r As DataRow In employees.Rows
                    Dim employeeId = CLng(r("Id")) : Scope(s, c, employeeId)
                    ' Only drafts starting in the period are counted. Shifts already marked
                    ' Published are synced by the next statement but not counted.
                    total += Database.Execute(c, "UPDATE WorkforceShifts SET Status='Published',UpdatedBy=@u,UpdatedUtc=@n WHERE EmployeeId=@e AND StartAt>=@a AND StartAt<@b AND Status='Draft'",
                                              "@e", employeeId, "@a", firstStamp, "@b", nextStamp, "@u", s.Id, "@n", Database.NowUtc())
                    ' Copies every working shift starting in the period, whatever its status.
                    ' Existing rows are updated only when a field differs, so unchanged shifts
                    ' keep their earlier UpdatedBy and UpdatedUtc.
                    Database.Execute(c, "INSERT INTO WorkforcePublishedShifts(Id,EmployeeId,StartAt,EndAt,Label,Notes,ColorKey,UpdatedBy,UpdatedUtc) SELECT Id,EmployeeId,StartAt,EndAt,Label,Notes,ColorKey,@u,@n FROM WorkforceShifts WHERE EmployeeId=@e AND StartAt>=@a AND StartAt<@b ON CONFLICT(Id) DO UPDATE SET EmployeeId=excluded.EmployeeId,StartAt=excluded.StartAt,EndAt=excluded.EndAt,Label=excluded.Label,Notes=excluded.Notes,ColorKey=excluded.ColorKey,UpdatedBy=excluded.UpdatedBy,UpdatedUtc=excluded.UpdatedUtc WHERE WorkforcePublishedShifts.EmployeeId<>excluded.EmployeeId OR WorkforcePublishedShifts.StartAt<>excluded.StartAt OR WorkforcePublishedShifts.EndAt<>excluded.EndAt OR WorkforcePublishedShifts.Label<>excluded.Label OR WorkforcePublishedShifts.Notes<>excluded.Notes OR WorkforcePublishedShifts.ColorKey<>excluded.ColorKey",
                                              "@e", employeeId, "@a", firstStamp, "@b", nextStamp, "@u", s.Id, "@n", Database.NowUtc())
                Next
                ' Second pass: remove published rows whose working shift was deleted, then run
                ' the checks that depend on the final published state.
                For Each r As DataRow In employees.Rows
                    Dim employeeId = CLng(r("Id"))
                    ' Only orphans starting in this period are deleted, so removals in other
                    ' periods stay visible until those periods are published.
                    total += Database.Execute(c,
                        "DELETE FROM WorkforcePublishedShifts WHERE EmployeeId=@e AND StartAt>=@a AND StartAt<@b AND NOT EXISTS(SELECT 1 FROM WorkforceShifts w WHERE w.Id=WorkforcePublishedShifts.Id)",
                        "@e", employeeId, "@a", firstStamp, "@b", nextStamp)
                    ' Self-join that finds any two of the employee's published shifts
                    ' overlapping in time where either touches the period. This also catches
                    ' clashes with a shift from the neighbouring period that crosses the
                    ' boundary.
                    If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM WorkforcePublishedShifts a JOIN WorkforcePublishedShifts b ON a.EmployeeId=b.EmployeeId AND a.Id<b.Id AND a.StartAt<b.EndAt AND a.EndAt>b.StartAt WHERE a.EmployeeId=@e AND (a.StartAt<@b AND a.EndAt>@a OR b.StartAt<@b AND b.EndAt>@a)",
                                            "@e", employeeId, "@a", firstStamp, "@b", nextStamp)) > 0 Then _
                        Throw New InvalidOperationException("The published schedule would contain overlapping shifts across a pay-period boundary. Review the adjacent period first.")
                    ' Checked before the day markers below are written. It is true only when
                    ' every day of the period was already published. For example, a 14-day
                    ' period with 14 marker rows counts as a republish, and no employee notice
                    ' is sent.
                    Dim previousComplete = CInt(Database.Scalar(c,
                        "SELECT COUNT(*) FROM WorkforcePublishedDays WHERE EmployeeId=@e AND Day BETWEEN @a AND @b",
                        "@e", employeeId, "@a", Database.Iso(first), "@b", Database.Iso(last))) = (last.Date - first.Date).Days + 1
                    ' Marks every day of the period published for the employee, inclusive,
                    ' refreshing who published it. PublishedHoursIfAvailable relies on these
                    ' markers.
                    Dim d = first.Date
                    Do While d <= last.Date
                        Database.Execute(c, "INSERT INTO WorkforcePublishedDays(EmployeeId,Day,PublishedBy,PublishedUtc) VALUES(@e,@d,@u,@n) ON CONFLICT(EmployeeId,Day) DO UPDATE SET PublishedBy=excluded.PublishedBy,PublishedUtc=excluded.PublishedUtc",
                            "@e", employeeId, "@d", Database.Iso(d), "@u", s.Id, "@n", Database.NowUtc())
                        d = d.AddDays(1)
                    Loop
                    ' The other publish steps run per employee inside the same transaction, so
                    ' a failure in any of them rolls back the whole publication.
                    total += TemporarySquads.Publish(c, s, r, first, last)
                    ScheduleRest.SyncPublished(c, s.Id, employeeId, first, last)
                    ScheduleMail.QueuePublished(c, employeeId, first, last)
                    ' The employee is told only on the first full publication of the period,
                    ' not on later republishes.
                    If Not previousComplete Then
                        CommunicationStore.NotifyEmployee(c, employeeId, "Schedule", "Schedule published",
                            $"Your schedule for {first:MM-dd-yyyy} through {last:MM-dd-yyyy} has been published. Open My Week to review.")
                    End If
                Next
                Database.Audit(c, s.Id, "PublishSchedule", "WorkforceSchedule", Database.Iso(first), $"Published {total} shifts through {Database.Iso(last)}", "", "")
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
        ' Returned only after the commit has succeeded.
        Return total
    End Function

    ''' <summary>
    ''' Copies each matching employee's working shifts from the seven days before first into the
    ''' following seven days as new drafts. Shifts rejected for overlap or approved leave are
    ''' skipped. Any other error rolls back the whole copy.
    ''' </summary>
    Public Shared Function CopyPreviousWeek(s As UserSession, first As Date, Optional search As String = "",
                                            Optional division As String = "", Optional squad As String = "") As String
        If Not CanPlan(s) Then Throw New UnauthorizedAccessException()
        Dim employees = VisibleEmployees(s, search)
        ' The pay period containing first decides which temporary squad setup is used for the
        ' squad filter.
        Dim firstPeriod = Date.ParseExact(CStr(StoreTime.PeriodForDate(first)("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim copied = 0, skipped = 0
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s) : Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim configured = TemporarySquads.Rows(s, firstPeriod)
                For Each r As DataRow In employees.Rows
                    ' Division and squad filters apply only when given. Both ignore case.
                    If division <> "" AndAlso Not String.Equals(CStr(r("Division")), division, StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' The squad compared is the employee's effective squad for that period,
                    ' which may differ from their stored squad.
                    If squad <> "" AndAlso Not String.Equals(TemporarySquads.Effective(r, configured, False), squad, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim employeeId = CLng(r("Id"))
                    Scope(s, c, employeeId)
                    ' Reads from the working table, so drafts and published shifts from the
                    ' previous week are both copied. The window runs from midnight seven days
                    ' earlier up to, but not including, midnight of first.
                    Dim previous = Database.Table(c, "SELECT StartAt,EndAt,Label,Notes,ColorKey FROM WorkforceShifts WHERE EmployeeId=@e AND StartAt>=@a AND StartAt<@b ORDER BY StartAt", "@e", employeeId, "@a", Stamp(first.Date.AddDays(-7)), "@b", Stamp(first.Date))
                    For Each p As DataRow In previous.Rows
                        ' Adding exactly seven days keeps each shift's weekday and times,
                        ' including overnight ends.
                        Dim start2 = ParseStamp(p("StartAt")).AddDays(7), end2 = ParseStamp(p("EndAt")).AddDays(7)
                        Try
                            ' Ids are allocated across both shift tables, as in
                            ' SaveShiftBatch.
                            Database.Execute(c, "INSERT INTO WorkforceShifts(Id,EmployeeId,StartAt,EndAt,Label,Notes,ColorKey,UpdatedBy,UpdatedUtc) VALUES((SELECT MAX(COALESCE((SELECT MAX(Id) FROM WorkforceShifts),0),COALESCE((SELECT MAX(Id) FROM WorkforcePublishedShifts),0))+1),@e,@a,@b,@l,@notes,@color,@u,@n)", "@e", employeeId, "@a", Stamp(start2), "@b", Stamp(end2), "@l", CStr(p("Label")), "@notes", CStr(p("Notes")), "@color", CStr(p("ColorKey")), "@u", s.Id, "@n", Database.NowUtc())
                        Catch ex As SqliteException When ex.SqliteErrorCode = 19 AndAlso (ex.Message.Contains("overlaps") OrElse ex.Message.Contains("Approved leave"))
                            ' SQLite error 19 is a constraint violation. Only those whose
                            ' message mentions overlap or approved leave are counted as
                            ' skipped. Other constraint failures go to the outer handler and
                            ' roll back.
                            skipped += 1 : Continue For
                        End Try
                        copied += 1
                        Database.Audit(c, s.Id, "CopyShift", "WorkforceShift", Convert.ToString(Database.Scalar(c, "SELECT last_insert_rowid()"), Globalization.CultureInfo.InvariantCulture), $"Copied previous week: Employee {employeeId}, {Stamp(start2)} – {Stamp(end2)}", "", "")
                    Next
                Next : Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
        Return $"{copied} draft shifts created; {skipped} skipped because of overlap or approved leave. Review the calendar before publishing."
    End Function

    ''' <summary>
    ''' Lets an employee move their own pending request to a new start date while keeping its
    ''' length. The request is re-signed and reviewers are told the new dates.
    ''' </summary>
    Public Shared Sub MovePendingRequest(s As UserSession, id As Long, newStart As Date)
        ' Only the date part is compared, so today itself is allowed.
        If newStart.Date < Date.Today Then Throw New ArgumentException("Choose today or a later date.")
        Using db = Database.OpenScope()
            Dim c = db.Connection
            RolePolicies.AssertCurrent(c, s)
            FeatureSettings.Demand(c, s, "LeaveRequests")
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim current = Database.Table(c, "SELECT EmployeeId,StartDate,EndDate,Status FROM WorkforceLeaveRequests WHERE Id=@i", "@i", id)
                If current.Rows.Count <> 1 Then Throw New InvalidOperationException("Request not found.")
                Dim row = current.Rows(0), employeeId = CLng(row("EmployeeId"))
                Scope(s, c, employeeId)
                ' Only the employee linked to the session may move the request. Planners and
                ' reviewers cannot, even when the request is in their scope.
                If Not StoreAuth.SessionIsCurrent(c, s) OrElse Not s.EmployeeId.HasValue OrElse s.EmployeeId.Value <> employeeId Then _
                    Throw New UnauthorizedAccessException("Only the employee may reschedule a pending request.")
                If CStr(row("Status")) <> "Pending" Then
                    Throw New InvalidOperationException("Only pending requests can be rescheduled. Approved leave requires a documented cancellation and new request.")
                End If
                ' The span is the whole-day difference. For example, a request from day 3 to
                ' day 5 has a two-day span, and moving it to start on day 10 makes it run to
                ' day 12.
                Dim span = Date.ParseExact(CStr(row("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) -
                    Date.ParseExact(CStr(row("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                ' The new dates are ISO day strings, so the overlap query below compares them
                ' as text in date order.
                Dim first = Database.Iso(newStart), last = Database.Iso(newStart.Date.Add(span))
                ' Overlap counts pending and approved requests only. Rejected or cancelled
                ' requests on the same days do not block the move.
                If CInt(Database.Scalar(c,
                    "SELECT COUNT(*) FROM WorkforceLeaveRequests WHERE Id<>@i AND EmployeeId=@e AND Status IN ('Pending','Approved') AND StartDate<=@b AND EndDate>=@a",
                    "@i", id, "@e", employeeId, "@a", first, "@b", last)) > 0 Then _
                    Throw New InvalidOperationException("Another request overlaps the new dates.")
                ' The Status='Pending' guard repeats the check above inside the update.
                Database.Execute(c, "UPDATE WorkforceLeaveRequests SET StartDate=@a,EndDate=@b WHERE Id=@i AND Status='Pending'", "@a", first, "@b", last, "@i", id)
                SignatureStore.Capture(c, s, "Leave", id, "Requester")
                Database.Audit(c, s.Id, "RescheduleLeave", "WorkforceLeave", id.ToString(), "Pending request moved",
                               CStr(row("StartDate")) & " – " & CStr(row("EndDate")), first & " – " & last)
                ' The notice body includes the new dates. NotifyLeaveReviewers skips only
                ' identical unread bodies, so reviewers get a fresh notice.
                NotifyLeaveReviewers(c, employeeId, id, first, last)
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns published hours only when every day in [first, exclusiveEnd) is marked published
    ''' for the employee. Otherwise it returns Nothing, so callers can tell "not yet published"
    ''' apart from zero hours.
    ''' </summary>
    Public Shared Function PublishedHoursIfAvailable(s As UserSession, emp As Long, first As Date, exclusiveEnd As Date) As Decimal?
        If exclusiveEnd <= first Then Return Nothing
        Dim totalHours As Decimal
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s) : Scope(s, c, emp)
            ' The marker count must equal the number of days in the half-open range. For
            ' example, 14 days need 14 WorkforcePublishedDays rows.
            If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM WorkforcePublishedDays WHERE EmployeeId=@e AND Day>=@a AND Day<@b",
                "@e", emp, "@a", Database.Iso(first), "@b", Database.Iso(exclusiveEnd))) <> (exclusiveEnd - first).Days Then Return Nothing
        End Using
        totalHours = PublishedHours(s, emp, first, exclusiveEnd)
        ' A total above 336 hours throws instead of being returned.
        If totalHours > 336D Then _
            Throw New InvalidOperationException("Published hours exceed the supported pay period total.")
        Return totalHours
    End Function

    ''' <summary>
    ''' Sums the published shift minutes that fall inside [first, exclusiveEnd), then converts
    ''' them to hours.
    ''' </summary>
    Public Shared Function PublishedHours(s As UserSession, emp As Long, first As Date, exclusiveEnd As Date) As Decimal
        If exclusiveEnd <= first Then Return 0
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s) : Scope(s, c, emp)
            ' The overlap test picks up shifts that cross either edge. The loop then clips
            ' them to the window.
            Dim table = Database.Table(c, "SELECT StartAt,EndAt FROM WorkforcePublishedShifts WHERE EmployeeId=@e AND Status='Published' AND StartAt<@b AND EndAt>@a",
                                       "@e", emp, "@a", Stamp(first), "@b", Stamp(exclusiveEnd))
            Dim minutes As Long = 0
            For Each r As DataRow In table.Rows
                Dim x = ParseStamp(r("StartAt")), y = ParseStamp(r("EndAt"))
                ' Clipping to the window. For example, a shift from 22:00 to 06:00 that starts
                ' before the window's midnight start counts only 360 minutes, which is 6.00
                ' hours.
                If x < first Then x = first
                If y > exclusiveEnd Then y = exclusiveEnd
                minutes += CLng((y - x).TotalMinutes)
            Next
            ' Rounded to two places, with halves rounded away from zero. For example, 50
            ' minutes gives 0.83 hours.
            Return Math.Round(CDec(minutes) / 60D, 2, MidpointRounding.AwayFromZero)
        End Using
    End Function

    ''' <summary>
    ''' Collects leave requests for every employee in leave scope. The rows come in
    ''' LeaveEmployees order and, within each employee, newest request first.
    ''' </summary>
    Public Shared Function Requests(s As UserSession, Optional includeInactive As Boolean = False) As DataTable
        Dim employees = LeaveEmployees(s, "", includeInactive)
        Dim result As DataTable = Nothing
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s)
            For Each employee As DataRow In employees.Rows
                ' One query per visible employee keeps the result limited to the employees
                ' LeaveScope rules allow.
                Dim requested = Database.Table(c,
                    "SELECT q.Id,q.EmployeeId,e.FirstName||' '||e.LastName Employee,q.Category,
                        q.PayKind,CASE WHEN q.ReasonLabel='' THEN q.Category ELSE q.ReasonLabel END Reason,
                        q.StartDate,q.EndDate,q.HoursPerDay,q.Status,
                        q.Note,q.ReviewNote,q.RequestedUtc,q.ReviewedUtc,
                        COALESCE(u.DisplayName,'') Reviewer
                     FROM WorkforceLeaveRequests q JOIN Employees e ON e.Id=q.EmployeeId
                     LEFT JOIN Users u ON u.Id=q.ReviewedBy WHERE q.EmployeeId=@e ORDER BY q.Id DESC",
                    "@e", CLng(employee("Id")))
                If requested.Rows.Count = 0 Then Continue For
                ' The first non-empty result gives the table its column layout.
                If result Is Nothing Then result = requested.Clone()
                For Each row As DataRow In requested.Rows
                    result.ImportRow(row)
                Next
            Next
            ' When no visible employee has requests, an empty table with the same columns is
            ' returned, so callers never receive Nothing.
            If result Is Nothing Then
                result = Database.Table(c,
                    "SELECT Id,EmployeeId,'' Employee,Category,PayKind,CASE WHEN ReasonLabel='' THEN Category ELSE ReasonLabel END Reason,StartDate,EndDate,HoursPerDay,Status,Note,ReviewNote,RequestedUtc,ReviewedUtc,'' Reviewer FROM WorkforceLeaveRequests WHERE 1=0")
            End If
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Builds a session for each active Administrator, HR, Supervisor or Command user, loads
    ''' their policies, and keeps those who may review leave and see this employee. A missing
    ''' employee gives an empty list.
    ''' </summary>
    Private Shared Function EligibleLeaveReviewers(c As SqliteConnection, emp As Long) As List(Of UserSession)
        Dim result As New List(Of UserSession)
        Dim employee = Database.Table(c, "SELECT SupervisorEmployeeId,Division FROM Employees WHERE Id=@e", "@e", emp)
        If employee.Rows.Count <> 1 Then Return result
        Dim Supervisor As Long? = Nothing
        If Not employee.Rows(0).IsNull("SupervisorEmployeeId") Then Supervisor = CLng(employee.Rows(0)("SupervisorEmployeeId"))
        Dim division = CStr(employee.Rows(0)("Division"))
        ' Display names fall back to the username when empty. The Id order makes the fallback
        ' choice in NotifyLeaveReviewers predictable.
        For Each row As DataRow In Database.Table(c,
            "SELECT Id,EmployeeId,Role,COALESCE(NULLIF(DisplayName,''),Username) Caption FROM Users WHERE Active=1 AND Role IN ('Administrator','HR','Supervisor','Command') ORDER BY Id").Rows
            Dim userEmployee As Long? = Nothing
            If Not row.IsNull("EmployeeId") Then userEmployee = CLng(row("EmployeeId"))
            ' The employee's own user account is never a reviewer of their own leave.
            If userEmployee.HasValue AndAlso userEmployee.Value = emp Then Continue For
            Dim user As New UserSession With {.Id = CLng(row("Id")),
                .EmployeeId = userEmployee, .Role = CStr(row("Role")),
                .DisplayName = CStr(row("Caption"))}
            ' Each candidate's own role policies are loaded before CanReview, so the check
            ' reflects that user's permissions, not the caller's.
            RolePolicies.Load(c, user)
            If CanReview(user) AndAlso CanSeeLeaveEmployee(c, user, emp, Supervisor, division) Then result.Add(user)
        Next
        Return result
    End Function

    ''' <summary>
    ''' AppSettings key holding the saved leave-notice delegate for one employee.
    ''' </summary>
    Private Shared Function DelegateKey(emp As Long) As String
        Return "LeaveDelegate:" & emp.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns the saved delegate's user Id. A missing or unparsable value gives 0, which means
    ''' automatic routing.
    ''' </summary>
    Private Shared Function SavedDelegate(c As SqliteConnection, emp As Long) As Long
        Dim value As Long = 0
        ' The TryParse result is ignored. On failure the value is left at 0.
        Long.TryParse(Convert.ToString(Database.Scalar(c,
            "SELECT Value FROM AppSettings WHERE Key=@k", "@k", DelegateKey(emp))), value)
        Return value
    End Function

    ''' <summary>
    ''' Administrator-only list of delegate choices for the employee. Row 0 stands for automatic
    ''' routing, followed by every currently eligible reviewer.
    ''' </summary>
    Public Shared Function DelegateOptions(s As UserSession, emp As Long) As DataTable
        If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
        Using db = Database.OpenScope()
            Dim c = db.Connection
            If Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException()
            Scope(s, c, emp)
            Dim result As New DataTable
            result.Columns.Add("Id", GetType(Long)) : result.Columns.Add("Reviewer", GetType(String))
            ' The 0 row matches what SavedDelegate returns when nothing is saved, so a picker
            ' can select it by default.
            result.Rows.Add(0L, "Automatic — assigned supervisor / authorized fallback")
            For Each user In EligibleLeaveReviewers(c, emp)
                result.Rows.Add(user.Id, $"{user.DisplayName} ({user.Role})")
            Next
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Administrator-only read of the saved delegate, with the same scope check as the other
    ''' delegate calls.
    ''' </summary>
    Public Shared Function DelegateId(s As UserSession, emp As Long) As Long
        If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
        Using db = Database.OpenScope()
            If Not StoreAuth.SessionIsCurrent(db.Connection, s) Then Throw New UnauthorizedAccessException()
            Scope(s, db.Connection, emp)
            Return SavedDelegate(db.Connection, emp)
        End Using
    End Function

    ''' <summary>
    ''' Administrator entry point that wraps SetDelegateInTransaction in its own immediate
    ''' transaction.
    ''' </summary>
    Public Shared Sub SetDelegate(s As UserSession, emp As Long, reviewerId As Long)
        If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
        Using db = Database.OpenScope()
            Dim c = db.Connection
            If Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException()
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                SetDelegateInTransaction(c, s, emp, reviewerId)
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Also callable from a caller that already holds a transaction, so the role and session
    ''' checks are repeated here.
    ''' </summary>
    Friend Shared Sub SetDelegateInTransaction(c As SqliteConnection, s As UserSession, emp As Long, reviewerId As Long)
        ' Only an Administrator with a current session may change routing.
        If s.Role <> "Administrator" OrElse Not StoreAuth.SessionIsCurrent(c, s) Then _
            Throw New UnauthorizedAccessException()
        Scope(s, c, emp)
        ' Passing 0 clears the delegate. Any other Id must belong to a reviewer who is
        ' eligible for this employee now.
        If reviewerId <> 0 AndAlso Not EligibleLeaveReviewers(c, emp).Any(Function(u) u.Id = reviewerId) Then _
            Throw New UnauthorizedAccessException("Choose an authorized reviewer in the employee's scope.")
        Dim previous = SavedDelegate(c, emp)
        ' Nothing is written, audited or re-sent when the choice is unchanged.
        If previous <> reviewerId Then
            Database.Execute(c,
                "INSERT INTO AppSettings(Key,Value) VALUES(@k,@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value",
                "@k", DelegateKey(emp), "@v", reviewerId.ToString(Globalization.CultureInfo.InvariantCulture))
            Database.Audit(c, s.Id, "AssignLeaveDelegate", "Employee", emp.ToString(),
                           "Leave notification routing changed", previous.ToString(), reviewerId.ToString())
            ' Every pending request is re-routed, so the new delegate gets notices for
            ' requests made before the change.
            For Each pending As DataRow In Database.Table(c, "SELECT Id,StartDate,EndDate FROM WorkforceLeaveRequests WHERE EmployeeId=@e AND Status='Pending'", "@e", emp).Rows
                NotifyLeaveReviewers(c, emp, CLng(pending("Id")), CStr(pending("StartDate")), CStr(pending("EndDate")))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sends a review notice to exactly one tier of reviewers, taken from the eligible list.
    ''' </summary>
    Friend Shared Sub NotifyLeaveReviewers(c As SqliteConnection, emp As Long, id As Long, first As String, last As String)
        Dim reviewers = EligibleLeaveReviewers(c, emp)
        ' A saved delegate who is no longer eligible matches nobody here, so routing falls
        ' through to the next tier.
        Dim delegateId = SavedDelegate(c, emp)
        Dim targets = reviewers.Where(Function(u) u.Id = delegateId).ToList()
        ' Second tier: the user or users linked to the employee's supervisor record, if any of
        ' them are eligible.
        If targets.Count = 0 Then
            Dim Supervisor = Database.Scalar(c, "SELECT SupervisorEmployeeId FROM Employees WHERE Id=@e", "@e", emp)
            If Supervisor IsNot Nothing AndAlso Not IsDBNull(Supervisor) Then _
                targets = reviewers.Where(Function(u) u.EmployeeId.HasValue AndAlso
                    u.EmployeeId.Value = CLng(Supervisor)).ToList()
        End If
        ' Third tier: any eligible Supervisor or Command user.
        If targets.Count = 0 Then targets = reviewers.Where(Function(u) {"Supervisor", "Command"}.Contains(u.Role)).ToList()
        ' Last tier: eligible HR, Command or Administrator users. If this is empty too, no
        ' notice is sent.
        If targets.Count = 0 Then targets = reviewers.Where(Function(u) {"HR", "Command", "Administrator"}.Contains(u.Role)).ToList()
        Dim employeeName = Convert.ToString(Database.Scalar(c, "SELECT FirstName||' '||LastName FROM Employees WHERE Id=@e", "@e", emp))
        Dim body = $"Action required: {employeeName} requested time off ({first} through {last}). Request #{id}. Open Request center to approve or reject."
        For Each user In targets
            ' The insert is skipped when the same user already has an unread Leave notice with
            ' an identical body, so re-routing or repeated calls do not stack duplicates.
            Database.Execute(c, "INSERT INTO UserNotifications(UserId,Kind,Title,Body,CreatedUtc) SELECT @u,'Leave','Time-off request needs review',@b,@n WHERE NOT EXISTS(SELECT 1 FROM UserNotifications WHERE UserId=@u AND Kind='Leave' AND Body=@b AND ReadUtc='')",
                "@u", user.Id, "@b", body, "@n", Database.NowUtc())
        Next
    End Sub

    ''' <summary>
    ''' Direct entry of approved leave needs both plan and review permission and can never
    ''' target the session's own employee.
    ''' </summary>
    Public Shared Function CanEnterApprovedLeave(s As UserSession, emp As Long) As Boolean
        Return CanPlan(s) AndAlso CanReview(s) AndAlso
               Not (s.EmployeeId.HasValue AndAlso s.EmployeeId.Value = emp)
    End Function

    ''' <summary>
    ''' Lists shifts that overlap the day range, from the published table and, when
    ''' includeWorking is set, from the working table as well. The same shift can appear twice,
    ''' once from each source, with the same Id.
    ''' </summary>
    Private Shared Function LeaveImpactRows(c As SqliteConnection, emp As Long,
                                            first As Date, last As Date,
                                            includeWorking As Boolean) As DataTable
        Dim sql = "SELECT Id,StartAt,EndAt,Label,'Published' Source,UpdatedUtc,Notes,ColorKey FROM WorkforcePublishedShifts WHERE EmployeeId=@e AND StartAt<@b AND EndAt>@a"
        ' UNION ALL keeps both copies, so the impact key reflects the state of both tables.
        If includeWorking Then sql &= " UNION ALL SELECT Id,StartAt,EndAt,Label,'Working' Source,UpdatedUtc,Notes,ColorKey FROM WorkforceShifts WHERE EmployeeId=@e AND StartAt<@b AND EndAt>@a"
        ' The fixed order makes LeaveImpactKey give the same text for the same data.
        Return Database.Table(c, sql & " ORDER BY StartAt,Id,Source", "@e", emp, "@a", Stamp(first.Date), "@b", Stamp(last.Date.AddDays(1)))
    End Function

    ''' <summary>
    ''' Preview of the shifts a leave would remove. The range must run forward and span at most
    ''' 91 days inclusive.
    ''' </summary>
    Public Shared Function LeaveImpact(s As UserSession, emp As Long,
                                       first As Date, last As Date) As DataTable
        If last.Date < first.Date OrElse (last.Date - first.Date).Days > 90 Then _
            Throw New ArgumentException("Select a valid date range of up to 91 calendar days.")
        Using db = Database.OpenScope()
            Dim c = db.Connection
            If Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException("Sign in again.")
            LeaveScope(s, c, emp)
            ' Drafts are shown only to a reviewer looking at someone else's leave. Employees
            ' see only their published schedule.
            Dim includeWorking = CanReview(s) AndAlso
                Not (s.EmployeeId.HasValue AndAlso s.EmployeeId.Value = emp)
            Return LeaveImpactRows(c, emp, first, last, includeWorking)
        End Using
    End Function

    ''' <summary>
    ''' Serializes the impact rows as a JSON array of string arrays. WithdrawLeaveShifts
    ''' compares this text ordinally to confirm the schedule has not changed since it was
    ''' reviewed.
    ''' </summary>
    Public Shared Function LeaveImpactKey(rows As DataTable) As String
        Return JsonSerializer.Serialize(
            rows.AsEnumerable().Select(Function(r) r.ItemArray.
                Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)).
                ToArray()).ToArray())
    End Function

    ''' <summary>
    ''' Removes every published and working shift overlapping the leave dates, after confirming
    ''' the reviewer saw the same set. Returns the number of distinct shift Ids removed.
    ''' </summary>
    Private Shared Function WithdrawLeaveShifts(c As SqliteConnection, s As UserSession,
                                                id As Long, emp As Long,
                                                first As Date, last As Date,
                                                expectedImpact As String) As Integer
        Dim affected = LeaveImpactRows(c, emp, first, last, True)
        ' When shifts overlap and no reviewed key was passed, approval is refused, so shifts
        ' are never removed unseen. With no overlaps, a missing key is fine.
        If affected.Rows.Count > 0 AndAlso expectedImpact Is Nothing Then _
            Throw New InvalidOperationException("Scheduled shifts overlap this leave. " &
                "Open Time off in the main workspace, review the affected shifts and confirm coverage before approving. " &
                "For an existing approved request correction, resolve conflicting shifts with the scheduler first.")
        ' A key that no longer matches, including any change to times, labels, notes or
        ' colours, forces the reviewer to reopen the request.
        If expectedImpact IsNot Nothing AndAlso
           Not String.Equals(expectedImpact, LeaveImpactKey(affected), StringComparison.Ordinal) Then _
            Throw New InvalidOperationException("The employee's schedule changed since you reviewed it. " &
                "Reopen the request and review the updated shifts before approving.")
        ' The leave dates themselves must not fall in an approved timesheet section.
        AssertLeaveDatesUnlocked(c, emp, Database.Iso(first), Database.Iso(last))
        For Each row As DataRow In affected.Rows
            Dim start = ParseStamp(row("StartAt")), [end] = ParseStamp(row("EndAt"))
            ' One tick before the end, so a shift ending exactly at midnight checks only its
            ' start day. For example, 22:00–06:00 checks two days, while 08:00 to midnight
            ' checks one.
            Dim instant = [end].AddTicks(-1)
            AssertLeaveDatesUnlocked(c, emp, Database.Iso(start), Database.Iso(instant))
            ' A draft that reassigns a shift to this employee is refused while the published
            ' copy still belongs to someone else, because deleting it here would also change
            ' the other employee's schedule.
            If CStr(row("Source")) = "Working" AndAlso
               CInt(Database.Scalar(c, "SELECT COUNT(*) FROM WorkforcePublishedShifts WHERE Id=@i AND EmployeeId<>@e",
                   "@i", CLng(row("Id")), "@e", emp)) > 0 Then _
                Throw New InvalidOperationException("A draft reassignment overlaps this leave and belongs to another employee in the published schedule. " &
                    "Ask the scheduler to resolve the draft reassignment, then retry approval.")
        Next
        ' Deletion happens only after every row has passed the checks above, so a failed check
        ' leaves nothing half-removed, even before the caller rolls back.
        For Each row As DataRow In affected.Rows
            Dim shiftId = CLng(row("Id")), source = CStr(row("Source"))
            Dim table = If(source = "Published", "WorkforcePublishedShifts", "WorkforceShifts")
            If source = "Working" Then
                Database.Execute(c, "UPDATE WorkforceOpenShifts SET Status='Draft',AssignedShiftId=NULL,UpdatedBy=@u,UpdatedUtc=@utc WHERE AssignedShiftId=@i AND Status='Assigned'",
                                 "@i", shiftId, "@u", s.Id, "@utc", Database.NowUtc())
            End If
            ' The EmployeeId guard keeps the delete to this employee's row for that Id.
            Database.Execute(c, "DELETE FROM " & table & " WHERE Id=@i AND EmployeeId=@e",
                             "@i", shiftId, "@e", emp)
            Database.Audit(c, s.Id, "LeaveWithdrawShift", "WorkforceLeave", id.ToString(Globalization.CultureInfo.InvariantCulture),
                           $"{source} shift #{shiftId} removed; check coverage",
                           JsonSerializer.Serialize(row.ItemArray.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)).ToArray()), "Removed")
        Next
        ' Distinct Ids, so a shift that appeared both as published and as working counts once.
        Return affected.AsEnumerable().Select(Function(r) CLng(r("Id"))).Distinct().Count()
    End Function

    ' Caller owns the immediate transaction and has already checked current scope.
    Private Shared Function ApplyApprovedLeave(c As SqliteConnection, s As UserSession,
                                               id As Long, emp As Long, r As DataRow,
                                               note As String,
                                               Optional expectedImpact As String = Nothing) As Integer
        ' Leave is never applied to an inactive employee, whichever path calls this.
        If CInt(Database.Scalar(c, "SELECT Active FROM Employees WHERE Id=@e", "@e", emp)) <> 1 Then
            Throw New InvalidOperationException("Employee is inactive.")
        End If
        Dim first = Date.ParseExact(CStr(r("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture),
            last = Date.ParseExact(CStr(r("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim startDay = first
        ' Captured before the withdrawal deletes these rows, because the list is still needed
        ' below to widen the rest-sync range.
        Dim affected = LeaveImpactRows(c, emp, startDay, last, True)
        ' Runs before any leave rows are written. If the schedule check fails, the caller
        ' rolls back and nothing is booked.
        Dim removedShifts = WithdrawLeaveShifts(c, s, id, emp, startDay, last, expectedImpact)
        Do While first <= last
            ' Any existing leave record on a requested day stops the whole approval, so days
            ' are never booked twice.
            If CInt(Database.Scalar(c,
               "SELECT COUNT(*) FROM WorkforceBlockedDays WHERE EmployeeId=@e AND Day=@d",
               "@e", emp,
               "@d", Database.Iso(first))) > 0 Then _
               Throw New InvalidOperationException(
                   "Leave is already recorded on " & Database.Iso(first))
            ' Unpaid leave is recorded only as unpaid-day rows tied to the request. No
            ' ScheduledLeave entry is made.
            If CStr(r("PayKind")) = "Unpaid" Then
                Database.Execute(c,
                    "INSERT INTO WorkforceUnpaidDays(RequestId,EmployeeId,Day,Category) VALUES(@i,@e,@d,@cat)",
                    "@i", id, "@e", emp, "@d", Database.Iso(first), "@cat", "Unpaid time off")
            Else
                ' Paid leave adds one 'Use' entry per calendar day at the request's hours per
                ' day. For example, a three-day request at 8 hours makes three 8-hour entries.
                Database.Execute(c,
                    "INSERT INTO ScheduledLeave(EmployeeId,Category,EffectiveDate,Hours,Action,Reason,CreatedBy,CreatedUtc)
                         VALUES(@e,@c,@d,@h,'Use',@n,@u,@utc)", "@e",
                    emp,
                    "@c", CStr(r("Category")), "@d", Database.Iso(first),
                    "@h", CDec(r("HoursPerDay")),
                    "@n", $"Approved request #{id}: {note}",
                    "@u", s.Id, "@utc", Database.NowUtc())
                ' Each entry is linked to the request, so cancellation and correction can find
                ' and cancel exactly these rows.
                Dim scheduleId = CLng(Database.Scalar(c, "SELECT last_insert_rowid()"))
                Database.Execute(c, "INSERT INTO WorkforceLeaveLinks(RequestId,ScheduleId) VALUES(@i,@l)",
                    "@i", id, "@l", scheduleId)
            End If
            first = first.AddDays(1)
        Loop
        ' The sync range starts as the leave dates and widens to cover the days touched by
        ' removed shifts. For example, an overnight shift from the evening before the leave
        ' extends the range back one day.
        Dim syncFirst = startDay
        Dim syncLast = last
        For Each row As DataRow In affected.Rows
            Dim shiftFirst = ParseStamp(row("StartAt")).Date
            Dim shiftLast = ParseStamp(row("EndAt")).AddTicks(-1).Date
            If shiftFirst < syncFirst Then syncFirst = shiftFirst
            If shiftLast > syncLast Then syncLast = shiftLast
        Next
        ScheduleRest.SyncPublished(c, s.Id, emp, syncFirst, syncLast)
        ' Notices go out only when shifts were actually removed. The acting reviewer also gets
        ' a coverage reminder.
        If removedShifts > 0 Then
            Dim coverageBody = $"Leave request #{id}: {removedShifts} scheduled shift(s) removed. " &
                "Review the schedule for coverage, including any overnight shifts. Cancellation does not restore shifts automatically."
            CommunicationStore.NotifyEmployee(c, emp, "Leave",
                "Scheduled shift removed for approved leave", coverageBody)
            ' Inserted directly, with no duplicate check, so each approval that removes shifts
            ' adds a new reminder.
            Database.Execute(c, "INSERT INTO UserNotifications(UserId,Kind,Title,Body,CreatedUtc) VALUES(@u,'Leave','Coverage review required',@b,@n)",
                             "@u", s.Id, "@b", coverageBody, "@n", Database.NowUtc())
        End If
        Return removedShifts
    End Function

    ''' <summary>
    ''' Creates a leave request that is either Pending or, for authorized reviewers, directly
    ''' Approved. Direct approval books the leave and withdraws overlapping shifts in the same
    ''' transaction.
    ''' </summary>
    Public Shared Sub Request(s As UserSession, emp As Long, cat As String,
                              first As Date, last As Date, hours As Decimal, note As String,
                              Optional payKind As String = "Paid", Optional reasonLabel As String = "",
                              Optional approveDirectly As Boolean = False,
                              Optional expectedImpact As String = Nothing)
        ' Direct approval is checked before anything else, so a self-entry with
        ' approveDirectly fails here.
        If approveDirectly AndAlso Not CanEnterApprovedLeave(s, emp) Then
            Throw New UnauthorizedAccessException(
                "Direct approval requires scheduling and leave-review permission for another employee.")
        End If
        ' Without plan permission, a session can request leave only for its own linked
        ' employee.
        If Not CanPlan(s) AndAlso (Not s.EmployeeId.HasValue OrElse s.EmployeeId.Value <> emp) Then _
            Throw New UnauthorizedAccessException()
        ' The start cannot be in the past, and the range is at most 91 days counted
        ' inclusively.
        If first.Date < Date.Today OrElse last.Date < first.Date OrElse (last.Date - first.Date).TotalDays > 90 Then _
            Throw New ArgumentException("Choose today or later, up to 91 calendar days.")
        ' The category must be one of these exact spellings. Hours per day must be greater
        ' than 0 and at most 24, and a note is required.
        If Not {"Vacation", "Sick", "Holiday", "Personal", "Comp", "Corps", "Bereavement"}.Contains(cat) OrElse
           hours <= 0 OrElse hours > 24 OrElse String.IsNullOrWhiteSpace(note) OrElse note.Length > 2000 Then _
            Throw New ArgumentException("Choose category, hours and an explanation of up to 2000 characters.")
        If Not {"Paid", "Unpaid"}.Contains(payKind) OrElse reasonLabel.Length > 80 Then _
            Throw New ArgumentException("Choose a valid category and reason.")
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s) : FeatureSettings.Demand(c, s, "LeaveRequests")
            If Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException("Sign in again.")
            ' Direct approval also needs the leave-review feature to be enabled for the
            ' session.
            If approveDirectly Then FeatureSettings.Demand(c, s, "LeaveReview")
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                LeaveScope(s, c, emp)
                If CInt(Database.Scalar(c, "SELECT Active FROM Employees WHERE Id=@e", "@e", emp)) <> 1 Then _
                    Throw New InvalidOperationException("Employee is inactive.")
                ' Any pending or approved request sharing even one day blocks the new one. The
                ' error names the lowest-Id clash.
                Dim overlapping = Database.Table(c,
                    "SELECT Id,StartDate,EndDate,Status FROM WorkforceLeaveRequests
                         WHERE EmployeeId=@e AND Status IN ('Pending','Approved')
                         AND StartDate<=@b AND EndDate>=@a ORDER BY Id",
                    "@e", emp, "@a", Database.Iso(first), "@b", Database.Iso(last))
                If overlapping.Rows.Count > 0 Then
                    Dim existing = overlapping.Rows(0)
                    Throw New InvalidOperationException(
                        $"Request #{existing("Id")} is already {existing("Status")} for {existing("StartDate")} through {existing("EndDate")}. Change the requested dates or review that existing request.")
                End If
                Database.Execute(c,
                    "INSERT INTO WorkforceLeaveRequests(EmployeeId,Category,StartDate,EndDate,HoursPerDay,Note,PayKind,ReasonLabel,RequestedBy,RequestedUtc,Status,ReviewedBy,ReviewedUtc,ReviewNote)
                         VALUES(@e,@c,@a,@b,@h,@n,@pay,@reason,@u,@utc,@status,@reviewer,@reviewed,@reviewNote)",
                    "@e", emp, "@c", cat,
                    "@a", Database.Iso(first), "@b", Database.Iso(last),
                    "@h", hours, "@n", note.Trim(), "@pay", payKind, "@reason", reasonLabel,
                    "@u", s.Id, "@utc", Database.NowUtc(),
                    "@status", If(approveDirectly, "Approved", "Pending"),
                    "@reviewer", If(approveDirectly, CType(s.Id, Object), DBNull.Value),
                    "@reviewed", If(approveDirectly, CType(Database.NowUtc(), Object), DBNull.Value),
                    "@reviewNote", If(approveDirectly, "Entered and approved by authorized reviewer: " & note.Trim(), ""))
                ' The new request Id, used for the signature, the audit entry and the notices.
                Dim id = CLng(Database.Scalar(c, "SELECT last_insert_rowid()"))
                SignatureStore.Capture(c, s, "Leave", id, "Requester")
                If approveDirectly Then SignatureStore.Capture(c, s, "Leave", id, "Reviewer")
                Database.Audit(c, s.Id, "RequestLeave", "WorkforceLeave", id.ToString(Globalization.CultureInfo.InvariantCulture),
                    $"Employee {emp}: {payKind} {cat} {reasonLabel}, {Database.Iso(first)} – {Database.Iso(last)}, {hours} h/day", "", "")
                If approveDirectly Then
                    ' Reloads the full stored row, because ApplyApprovedLeave reads its dates,
                    ' pay kind, category and hours from the table columns.
                    Dim row = Database.Table(c, "SELECT * FROM WorkforceLeaveRequests WHERE Id=@i", "@i", id).Rows(0)
                    ApplyApprovedLeave(c, s, id, emp, row, note.Trim(), expectedImpact)
                    Database.Audit(c, s.Id, "ApprovedLeave", "WorkforceLeave", id.ToString(Globalization.CultureInfo.InvariantCulture), "Direct approval by authorized reviewer", "Not entered", "Approved")
                    CommunicationStore.NotifyEmployee(c, emp, "Leave", "Time off approved by supervisor",
                        $"Request #{id} for {Database.Iso(first)} through {Database.Iso(last)} was entered and approved. Open My Week to review.")
                Else
                    ' Pending requests go through the normal reviewer routing. Direct
                    ' approvals notify only the employee.
                    NotifyLeaveReviewers(c, emp, id, Database.Iso(first), Database.Iso(last))
                End If
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Corrections need review permission and can never be made on the session's own employee.
    ''' </summary>
    Public Shared Function CanCorrectLeave(s As UserSession, emp As Long) As Boolean
        Return CanReview(s) AndAlso Not (s.EmployeeId.HasValue AndAlso s.EmployeeId.Value = emp)
    End Function

    ' Full current request identity for difference reviews.
    Public Shared Function LeaveRequestKey(r As DataRow) As String
        Return CorrectionSnapshot(r)
    End Function

    ''' <summary>
    ''' Builds a JSON fingerprint of a request for optimistic checks. It accepts raw table rows,
    ''' which have ReasonLabel, and Requests rows, which have a Reason column.
    ''' </summary>
    Private Shared Function CorrectionSnapshot(r As DataRow) As String
        ' Requests already turns a blank ReasonLabel into the category, so both row shapes
        ' give the same reason value.
        Dim reason = If(r.Table.Columns.Contains("ReasonLabel"), Convert.ToString(r("ReasonLabel")), Convert.ToString(r("Reason")))
        ' A blank reason becomes the category here too, so the two shapes always agree.
        If reason = "" Then reason = CStr(r("Category"))
        ' The review fields and Status are included, so any review or correction in between
        ' changes the key. Hours use invariant formatting.
        Return JsonSerializer.Serialize({Convert.ToString(r("EmployeeId")), CStr(r("Category")), CStr(r("PayKind")), reason, CStr(r("StartDate")), CStr(r("EndDate")), CDec(r("HoursPerDay")).ToString(Globalization.CultureInfo.InvariantCulture), CStr(r("Note")), CStr(r("Status")), Convert.ToString(r("ReviewedUtc")), CStr(r("ReviewNote"))})
    End Function

    ''' <summary>
    ''' Refuses any change when the employee has a timesheet in a pay period overlapping the day
    ''' range that is past Draft or Rejected, or approved through a date on or after the range
    ''' start.
    ''' </summary>
    Private Shared Sub AssertLeaveDatesUnlocked(c As SqliteConnection, emp As Long, first As String, last As String)
        ' Dates compare as ISO strings, and the range is inclusive at both ends.
        If CInt(Database.Scalar(c,
           "SELECT COUNT(*) FROM Timesheets t JOIN PayPeriods p ON p.Id=t.PeriodId WHERE t.EmployeeId=@e AND p.StartDate<=@b AND p.EndDate>=@a AND (t.Status NOT IN ('Draft','Rejected') OR (t.ApprovedThrough<>'' AND t.ApprovedThrough>=@a AND t.ApprovedThrough>=p.StartDate))",
           "@e", emp,
           "@a", first, "@b", last)) > 0 Then _
            Throw New InvalidOperationException(
                "The affected dates include an approved timesheet section. Reconcile or reopen it before correcting the leave.")
    End Sub

    ''' <summary>
    ''' Rewrites a pending or approved request in place. For an approved one, the old bookings
    ''' are undone and the new dates are booked again, all in one transaction.
    ''' </summary>
    Public Shared Sub CorrectLeave(s As UserSession, original As DataRow, cat As String,
                                   first As Date, last As Date, hours As Decimal, note As String,
                                   payKind As String, reasonLabel As String, correctionReason As String)
        If Not CanCorrectLeave(s, CLng(original("EmployeeId"))) Then _
            Throw New UnauthorizedAccessException("A separate authorized leave reviewer must make corrections.")
        ' Unlike Request, past dates are allowed, so old leave can be corrected.
        If last.Date < first.Date OrElse (last.Date - first.Date).TotalDays > 90 Then _
            Throw New ArgumentException("Choose a valid range of up to 91 calendar days.")
        If Not {"Vacation", "Sick", "Holiday", "Personal", "Comp", "Corps", "Bereavement"}.Contains(cat) OrElse
           hours <= 0 OrElse hours > 24 OrElse String.IsNullOrWhiteSpace(note) OrElse
           note.Length > 2000 Then _
            Throw New ArgumentException("Choose category, hours and a request explanation.")
        If Not {"Paid", "Unpaid"}.Contains(payKind) OrElse reasonLabel.Length > 80 OrElse
           String.IsNullOrWhiteSpace(correctionReason) OrElse correctionReason.Length > 2000 Then _
            Throw New ArgumentException("Choose a valid pay type and enter the correction reason (up to 2000 characters).")
        Dim id = CLng(original("Id"))
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s)
            If Not StoreAuth.SessionIsCurrent(c, s) Then _
                Throw New UnauthorizedAccessException("Sign in again.")
            FeatureSettings.Demand(c, s, "LeaveReview")
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' Reads the current row inside the transaction. The row passed in is used only
                ' to detect a change made in between.
                Dim current = Database.Table(c,
                    "SELECT * FROM WorkforceLeaveRequests WHERE Id=@i", "@i", id)
                If current.Rows.Count <> 1 Then Throw New InvalidOperationException("Request no longer exists.")
                Dim r = current.Rows(0), employeeId = CLng(r("EmployeeId")), oldStatus = CStr(r("Status"))
                LeaveScope(s, c, employeeId)
                If Not CanCorrectLeave(s, employeeId) Then _
                    Throw New UnauthorizedAccessException("You cannot correct your own request as its reviewer.")
                ' Any difference between the stored row and the opened row, including review
                ' fields, aborts the correction.
                Dim before = CorrectionSnapshot(r)
                If before <> CorrectionSnapshot(original) Then _
                    Throw New InvalidOperationException("This request changed after it was opened. Refresh and try again.")
                ' Rejected and cancelled requests are closed and cannot be corrected.
                If Not {"Pending", "Approved"}.Contains(oldStatus) Then _
                    Throw New InvalidOperationException("Only pending or approved requests can be corrected.")
                If CInt(Database.Scalar(c, "SELECT Active FROM Employees WHERE Id=@e", "@e", employeeId)) <> 1 Then _
                    Throw New InvalidOperationException("Employee is inactive.")
                Dim first2 = Database.Iso(first), last2 = Database.Iso(last)
                ' The request being corrected is left out of its own overlap test.
                If CInt(Database.Scalar(c,
                    "SELECT COUNT(*) FROM WorkforceLeaveRequests WHERE EmployeeId=@e AND Id<>@i AND Status IN ('Pending','Approved') AND StartDate<=@b AND EndDate>=@a",
                    "@e", employeeId, "@i", id, "@a", first2, "@b", last2)) > 0 Then _
                    Throw New InvalidOperationException("The corrected dates overlap another request.")
                ' Approved leave must be undone before it can be rebooked, and only while none
                ' of it is posted or inside an approved timesheet.
                If oldStatus = "Approved" Then
                    ' If any linked ScheduledLeave entry is already Applied, the request
                    ' cannot be corrected automatically.
                    If CInt(Database.Scalar(c,
                        "SELECT COUNT(*) FROM WorkforceLeaveLinks l JOIN ScheduledLeave q ON q.Id=l.ScheduleId WHERE l.RequestId=@i AND q.Status='Applied'",
                        "@i", id)) > 0 Then _
                        Throw New InvalidOperationException("This leave is already posted. HR must reconcile the timesheet and benefit ledger before correction.")
                    ' Both the old and the new date ranges must be free of approved timesheet
                    ' sections.
                    AssertLeaveDatesUnlocked(c, employeeId, CStr(r("StartDate")), CStr(r("EndDate")))
                    AssertLeaveDatesUnlocked(c, employeeId, first2, last2)
                    ' Entries still Scheduled are cancelled but kept. Their links stay in
                    ' place.
                    Database.Execute(c, "UPDATE ScheduledLeave SET Status='Cancelled' WHERE Id IN (SELECT ScheduleId FROM WorkforceLeaveLinks WHERE RequestId=@i) AND Status='Scheduled'",
                        "@i", id)
                    If CStr(r("PayKind")) = "Unpaid" Then StoreTime.RemoveUnpaidLeaveNotes(c, s.Id, id, employeeId, CStr(r("Category")))
                    Database.Execute(c, "DELETE FROM WorkforceUnpaidDays WHERE RequestId=@i", "@i", id)
                End If
                ' Only the request fields change here. Status stays as it was.
                Database.Execute(c, "UPDATE WorkforceLeaveRequests SET Category=@cat,PayKind=@pay,ReasonLabel=@reason,StartDate=@a,EndDate=@b,HoursPerDay=@h,Note=@n WHERE Id=@i",
                                 "@cat", cat, "@pay", payKind, "@reason", reasonLabel,
                                 "@a", first2,
                                 "@b", last2, "@h", hours, "@n", note.Trim(), "@i", id)
                ' A corrected approval is re-stamped with this reviewer and the correction
                ' reason.
                If oldStatus = "Approved" Then
                    Database.Execute(c, "UPDATE WorkforceLeaveRequests SET ReviewedBy=@u,ReviewedUtc=@utc,ReviewNote=@n WHERE Id=@i", "@u", s.Id, "@utc", Database.NowUtc(), "@n", "Approved correction: " & correctionReason.Trim(), "@i", id)
                End If
                Dim after = Database.Table(c, "SELECT * FROM WorkforceLeaveRequests WHERE Id=@i", "@i", id).Rows(0)
                ' Called without a reviewed impact key. If any shift overlaps the corrected
                ' dates, WithdrawLeaveShifts throws and the whole correction rolls back.
                If oldStatus = "Approved" Then ApplyApprovedLeave(c, s, id, employeeId, after, correctionReason.Trim())
                ' Signatures are cleared, and only an approved request gets a new reviewer
                ' signature.
                SignatureStore.Clear(c, "Leave", id, "")
                If oldStatus = "Approved" Then SignatureStore.Capture(c, s, "Leave", id, "Reviewer")
                Database.Audit(c, s.Id, "CorrectLeave", "WorkforceLeave", id.ToString(Globalization.CultureInfo.InvariantCulture),
                               correctionReason.Trim(), before, CorrectionSnapshot(after))
                CommunicationStore.NotifyEmployee(c, employeeId, "Leave", "Time-off request corrected",
                    $"Request #{id} was corrected by {s.DisplayName}: {first2} through {last2}, {hours:0.##} h/day. Status: {oldStatus}. Open Time off to review.")
                ' A corrected pending request is sent to reviewers again with its new dates.
                If oldStatus = "Pending" Then NotifyLeaveReviewers(c, employeeId, id, first2, last2)
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Review without any impact or request key. Approving a request that overlaps shifts
    ''' therefore fails in WithdrawLeaveShifts.
    ''' </summary>
    Public Shared Sub Review(s As UserSession, id As Long, action As String, note As String)
        ReviewWithImpact(s, id, action, note)
    End Sub

    ''' <summary>
    ''' Approves, rejects or cancels a request in one transaction and returns the number of
    ''' shifts removed by an approval (0 otherwise). A note is always required.
    ''' </summary>
    Public Shared Function ReviewWithImpact(s As UserSession, id As Long, action As String,
                                            note As String,
                                            Optional expectedImpact As String = Nothing,
                                            Optional expectedRequest As String = Nothing) As Integer
        Dim removedShifts = 0
        If Not {"Approved", "Rejected", "Cancelled"}.Contains(action) OrElse String.IsNullOrWhiteSpace(note) Then _
            Throw New ArgumentException("Review note required.")
        Using db = Database.OpenScope()
            Dim c = db.Connection : RolePolicies.AssertCurrent(c, s)
            If Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException("Sign in again.")
            ' Cancelling needs only the leave-request feature path. Approving and rejecting
            ' need the leave-review feature.
            If action <> "Cancelled" Then FeatureSettings.Demand(c, s, "LeaveReview")
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim current = Database.Table(c, "SELECT * FROM WorkforceLeaveRequests WHERE Id=@i", "@i", id)
                If current.Rows.Count <> 1 Then Throw New InvalidOperationException("Request not found.")
                Dim r = current.Rows(0), emp = CLng(r("EmployeeId")), old = CStr(r("Status"))
                LeaveScope(s, c, emp)
                ' When the caller passes the key it reviewed, any change to the request since
                ' then aborts the action.
                If expectedRequest IsNot Nothing AndAlso
                   Not String.Equals(expectedRequest, LeaveRequestKey(r), StringComparison.Ordinal) Then
                    Throw New InvalidOperationException("The request changed while you were reviewing it. Refresh and review the current request before proceeding.")
                End If
                ' True when the session's linked employee owns the request. This decides who
                ' may cancel and who may not approve.
                Dim selfReview = (s.EmployeeId.HasValue AndAlso s.EmployeeId.Value = emp)
                ' Cancellation: the owner, or a user allowed to void by
                ' CommunicationStore.MayVoid, may close a pending or approved request.
                If action = "Cancelled" Then
                    ' A non-owner cancel is recorded later as a void.
                    If Not StoreAuth.SessionIsCurrent(c, s) OrElse (Not selfReview AndAlso Not CommunicationStore.MayVoid(c, s)) Then _
                        Throw New UnauthorizedAccessException(
                            "Only the employee may cancel their request. An administrator must explicitly enable void permission to override.")
                    If old <> "Pending" AndAlso old <> "Approved" Then _
                        Throw New InvalidOperationException("Request is already closed.")
                    ' Posted leave cannot be cancelled automatically.
                    If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM WorkforceLeaveLinks l JOIN ScheduledLeave q ON q.Id=l.ScheduleId WHERE l.RequestId=@i AND q.Status='Applied'", "@i", id)) > 0 Then _
                        Throw New InvalidOperationException("Leave already posted. HR must reconcile the timesheet; cancellation is not automatic.")
                    ' Scheduled paid entries are cancelled, and unpaid days and their notes
                    ' are removed. Shifts removed at approval are not restored.
                    Database.Execute(c, "UPDATE ScheduledLeave SET Status='Cancelled' WHERE Id IN (SELECT ScheduleId FROM WorkforceLeaveLinks WHERE RequestId=@i) AND Status='Scheduled'", "@i", id)
                    If CStr(r("PayKind")) = "Unpaid" Then StoreTime.RemoveUnpaidLeaveNotes(c, s.Id, id, emp, CStr(r("Category")))
                    Database.Execute(c, "DELETE FROM WorkforceUnpaidDays WHERE RequestId=@i", "@i", id)
                Else
                    ' Approving and rejecting need review permission from someone other than
                    ' the employee.
                    If Not CanReview(s) OrElse selfReview Then _
                        Throw New UnauthorizedAccessException("A separate authorized reviewer must approve or reject employee leave.")
                    ' Only pending requests can be approved or rejected. An approved request
                    ' must be cancelled or corrected instead.
                    If old <> "Pending" Then Throw New InvalidOperationException("Only pending requests can be reviewed.")
                    If action = "Approved" Then
                        removedShifts = ApplyApprovedLeave(c, s, id, emp, r, note, expectedImpact)
                    End If
                End If
                ' Status and review fields are written only after every check and booking
                ' above has succeeded.
                Database.Execute(c, "UPDATE WorkforceLeaveRequests SET Status=@s,ReviewedBy=@u,ReviewedUtc=@utc,ReviewNote=@n WHERE Id=@i",
                                 "@s", action, "@u", s.Id, "@utc", Database.NowUtc(), "@n", note.Trim(), "@i", id)
                ' Any earlier reviewer signature is cleared. Approve and reject capture a new
                ' one, and cancel leaves none.
                SignatureStore.Clear(c, "Leave", id, "Reviewer")
                If action = "Approved" OrElse action = "Rejected" Then _
                    SignatureStore.Capture(c, s, "Leave", id, "Reviewer")
                ' The audit action becomes "VoidLeave" for a cancel by someone else. Otherwise
                ' the action name is prefixed to "Leave", such as "ApprovedLeave".
                Database.Audit(c, s.Id, If(action = "Cancelled" AndAlso Not selfReview, "VoidLeave", action & "Leave"), "WorkforceLeave", id.ToString(), note, old, action)
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
        ' Returned after the commit. It is 0 for rejections and cancellations.
        Return removedShifts
    End Function
End Class
