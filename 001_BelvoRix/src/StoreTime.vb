Imports System.Globalization
Imports Microsoft.Data.Sqlite
Imports System.Text.Json

''' <summary>
''' A non-instantiable holder of shared operations. Public methods open their own Database scope,
''' recheck the session through RolePolicies.AssertCurrent, and run writes under BEGIN IMMEDIATE,
''' with ROLLBACK and rethrow on any exception. Friend and Private helpers take the caller's
''' connection and rely on its transaction.
''' </summary>
Public NotInheritable Class StoreTime
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns employee picker rows for the session. The SQL narrows by role first, then every row
    ''' is filtered again through Access.CanSeeEmployee, so both layers must allow an employee for
    ''' it to appear. Active employees sort before inactive ones.
    ''' </summary>
    Public Shared Function EmployeesFor(s As UserSession, Optional search As String = "") As DataTable
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            ' search is trimmed and wrapped in % on both sides, so an empty search matches every
            ' employee. The same parameter is tested against DSN and against the combined "First
            ' Last" name.
            Dim q = "SELECT e.Id,e.DSN,e.FirstName||' '||e.LastName FullName,e.Title,e.Division,e.Squad,e.UnitNumber,e.HireDate,e.Active,e.SupervisorEmployeeId,e.FirstName,e.LastName FROM Employees e WHERE (e.DSN LIKE @s OR e.FirstName||' '||e.LastName LIKE @s) "
            ' An Employee sees only their own row, and a Supervisor with no division scope sees
            ' self and direct reports. Every other case needs ViewAllTime and gets the unfiltered
            ' query.
            If s.Role = "Employee" Then
                q &= " AND e.Id=@mine "
            ElseIf s.Role = "Supervisor" AndAlso s.DivisionScope = "" Then
                q &= " AND (e.Id=@mine OR e.SupervisorEmployeeId=@mine) "
            Else
                If Not Access.Can(s, "ViewAllTime") Then Throw New UnauthorizedAccessException
            End If
            RolePolicies.AssertCurrent(c, s)
            q &= " ORDER BY e.Active DESC,e.LastName,e.FirstName"
            ' A session with no linked employee binds -1 for @mine instead of a null.
            Dim a = Database.Table(c, q, "@s", "%" & search.Trim() & "%", "@mine", If(s.EmployeeId.HasValue, CObj(s.EmployeeId.Value), CObj(-1)))
            ' Clone copies only the schema. Rows reach f through ImportRow, and only when
            ' CanSeeEmployee allows them.
            Dim f = a.Clone()
            For Each r As DataRow In a.Rows
                Dim sup As Long? = If(Not r.IsNull("SupervisorEmployeeId"), New Long?(CLng(r("SupervisorEmployeeId"))), Nothing)
                If Access.CanSeeEmployee(s, CType(r("Id"), Long), sup, CStr(r("Division"))) Then f.ImportRow(r)
            Next
            Return f
        End Using
    End Function

    ''' <summary>
    ''' Any of ViewHR, Users or PersonnelRecords admits the caller; holding none of them throws
    ''' before the database is opened.
    ''' </summary>
    Public Shared Function AllEmployeesForHR(s As UserSession) As DataTable
        If Not Access.Can(s, "ViewHR") AndAlso Not Access.Can(s, "Users") AndAlso Not Access.Can(s, "PersonnelRecords") Then Throw New UnauthorizedAccessException
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            ' Status is derived: Active=1 gives Active, an inactive row with a TerminatedOn value
            ' gives Terminated, and anything else gives Inactive. The LEFT self-join yields an
            ' empty Supervisor name when the employee has no supervisor.
            Dim raw = Database.Table(c, "SELECT e.Id,e.DSN,e.FirstName,e.LastName,e.Title,e.Division,e.Squad,e.UnitNumber,e.HireDate,e.Email,e.SupervisorEmployeeId,e.Active,CASE WHEN e.Active=1 THEN 'Active' WHEN e.TerminatedOn<>'' THEN 'Terminated' ELSE 'Inactive' END Status,e.TerminatedOn,e.TerminationReason,COALESCE(s.FirstName||' '||s.LastName,'') Supervisor FROM Employees e LEFT JOIN Employees s ON s.Id=e.SupervisorEmployeeId ORDER BY e.LastName,e.FirstName")
            ' Holders of ViewHR, and Administrators, get every employee unfiltered. Other
            ' permitted callers fall through to the per-row CanSeeEmployee filter.
            If Access.Can(s, "ViewHR") OrElse s.Role = "Administrator" Then Return raw
            Dim result = raw.Clone()
            For Each r As DataRow In raw.Rows
                Dim supervisorId As Long? = If(Not r.IsNull("SupervisorEmployeeId"), New Long?(CLng(r("SupervisorEmployeeId"))), Nothing)
                If Access.CanSeeEmployee(s, CType(r("Id"), Long), supervisorId, CStr(r("Division"))) Then
                    result.ImportRow(r)
                End If
            Next
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Every read extends the generated horizon first (BiweeklyPeriods.EnsureHorizon), so calling
    ''' this can insert periods. Newest periods come first.
    ''' </summary>
    Public Shared Function PayPeriods(Optional through As Date? = Nothing) As DataTable
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            BiweeklyPeriods.EnsureHorizon(c, Date.Today)
            Return Database.Table(c, "SELECT Id,Name,StartDate,EndDate,SplitDays,OTThreshold,PersonalDayHours FROM PayPeriods ORDER BY StartDate DESC")
        End Using
    End Function

    ''' <summary>
    ''' Both bounds are inclusive and are compared as yyyy-MM-dd text in ordinal order, which
    ''' matches date order. Example: a day equal to one period's EndDate and the next period's
    ''' StartDate would match both periods and throw.
    ''' </summary>
    Public Shared Function PeriodForDate(day As Date) As DataRow
        Dim matches = PayPeriods(day.Date).AsEnumerable().
            Where(Function(r) String.CompareOrdinal(CStr(r("StartDate")), Database.Iso(day)) <= 0 AndAlso
                              String.CompareOrdinal(CStr(r("EndDate")), Database.Iso(day)) >= 0).ToArray()
        ' Zero matches and several matches both throw. Callers never receive an arbitrary period
        ' when rows overlap or leave a gap.
        If matches.Length <> 1 Then
            Throw New InvalidOperationException("No unique configured pay period covers " & day.ToString("MM-dd-yyyy") &
                                                ". Review Pay Period Administration.")
        End If
        Return matches(0)
    End Function

    ''' <summary>
    ''' Uses the same rule as the other period-administration entry points: ManagePeriods plus an
    ''' Administrator or HR role.
    ''' </summary>
    Public Shared Function AdminPayPeriods(s As UserSession) As DataTable
        If Not Access.Can(s, "ManagePeriods") OrElse Not {"Administrator", "HR"}.Contains(s.Role) Then Throw New UnauthorizedAccessException
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            BiweeklyPeriods.EnsureHorizon(c, Date.Today)
            ' A period with an AddPeriod or ConfirmPeriod audit by a non-null actor is HR / admin
            ' entered. Otherwise, one ending after the year-end literal needs review, and the rest
            ' belong to the base cycle. AuditLog.EntityId is text, so the Id is cast to match.
            Return Database.Table(c,
                                  "SELECT p.Id,p.Name,p.StartDate,p.EndDate,p.SplitDays,p.OTThreshold,p.PersonalDayHours,CASE " &
                                  "WHEN EXISTS(SELECT 1 FROM AuditLog a WHERE a.EntityType='PayPeriod' AND a.EntityId=CAST(p.Id AS TEXT) AND a.Action IN ('AddPeriod','ConfirmPeriod') AND a.ActorUserId IS NOT NULL) THEN 'HR / admin entered' " &
                                  "WHEN p.EndDate>'2026-12-31' THEN 'Existing dates - review required' " &
                                  "ELSE 'Existing / 2026 cycle' END AS [Date source] " &
                                  "FROM PayPeriods p ORDER BY p.StartDate DESC")
        End Using
    End Function

    ''' <summary>
    ''' Either confirms an existing row with exactly these dates or inserts a new one. In both cases
    ''' the audit carries the session's actor, which later marks the period as HR / admin entered.
    ''' </summary>
    Public Shared Sub AddPeriod(s As UserSession, start As Date, finish As Date)
        If Not Access.Can(s, "ManagePeriods") OrElse Not {"Administrator", "HR"}.Contains(s.Role) Then Throw New UnauthorizedAccessException
        ' Days=27 means 28 calendar days counted inclusively: start on day 0, finish on day 27. A
        ' pair 28 days apart, or a reversed pair, is refused.
        If (finish.Date - start.Date).Days <> 27 Then Throw New ArgumentException("New pay periods must contain exactly 28 calendar days (two 14-day sections).")
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' An exact date match is not an error. It only records a ConfirmPeriod audit,
                ' which marks the row as HR / admin entered.
                Dim existing = Database.Table(c, "SELECT Id FROM PayPeriods WHERE StartDate=@start AND EndDate=@end",
                                              "@start", Database.Iso(start), "@end", Database.Iso(finish))
                If existing.Rows.Count = 1 Then
                    Database.Audit(c, New Long?(s.Id), "ConfirmPeriod", "PayPeriod", CStr(existing.Rows(0)("Id")),
                                   "HR / administrator confirmed official dates: " & Database.Iso(start) & " through " & Database.Iso(finish), "", "")
                Else
                    Dim overlapCount = Convert.ToInt32(Database.Scalar(c, "SELECT COUNT(*) FROM PayPeriods WHERE NOT(EndDate<@start OR StartDate>@end)",
                                      "@start", Database.Iso(start), "@end", Database.Iso(finish)), CultureInfo.InvariantCulture)
                    ' Any partial overlap with another row is refused before anything is written,
                    ' and the throw rolls back the transaction.
                    If overlapCount > 0 Then
                        Throw New ArgumentException("Official dates overlap an existing period. Review the existing dates with IT before changing records; no existing data has been modified.")
                    End If
                    Database.Execute(c, "INSERT INTO PayPeriods(Name,StartDate,EndDate,SplitDays) VALUES(@n,@s,@e,@split)",
                                     "@n", start.ToString("MM-dd-yyyy") & " - " & finish.ToString("MM-dd-yyyy"), "@s", Database.Iso(start), "@e", Database.Iso(finish), "@split", 14)
                    ' last_insert_rowid() is read on the same connection straight after the
                    ' insert, so it returns the new period's Id.
                    Database.Audit(c, New Long?(s.Id), "AddPeriod", "PayPeriod", Convert.ToString(Database.Scalar(c, "SELECT last_insert_rowid()"), CultureInfo.InvariantCulture),
                                   Database.Iso(start) & " through " & Database.Iso(finish), "", "")
                End If
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Looks up supervisor and division for CanSeeEmployee. A missing employee raises
    ''' ArgumentException before any access decision, and a null SupervisorEmployeeId is passed as
    ''' an empty Long?.
    ''' </summary>
    Friend Shared Sub AssertEmployeeAccess(c As SqliteConnection, s As UserSession, employeeId As Long)
        RolePolicies.AssertCurrent(c, s)
        Dim a = Database.Table(c, "SELECT SupervisorEmployeeId,Division FROM Employees WHERE Id=@id", "@id", employeeId)
        If a.Rows.Count = 0 Then Throw New ArgumentException("Employee not found")
        Dim sup As Long? = Nothing
        If a.Rows(0)(0) IsNot DBNull.Value Then sup = CType(a.Rows(0)(0), Long)
        If Not Access.CanSeeEmployee(s, employeeId, sup, CStr(a.Rows(0)("Division"))) Then Throw New UnauthorizedAccessException("You may only view your own or assigned employees' timesheets.")
    End Sub
    ''' <summary>Current master pay shown within employee/supervisor/HR/admin scope.</summary>
    Public Shared Function CurrentRateLabel(s As UserSession, employeeId As Long) As String
        ' Without ViewPay or ViewHourlyRate, a user sees only their own rate. For anyone else this
        ' returns an empty string instead of throwing.
        If Not Access.Can(s, "ViewPay") AndAlso Not Access.Can(s, "ViewHourlyRate") AndAlso Not (s.EmployeeId.HasValue AndAlso s.EmployeeId.Value = employeeId) Then
            Return ""
        End If
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            AssertEmployeeAccess(c, s, employeeId)
            ' Picks the pay row in force today: the latest EffectiveDate not after today, with the
            ' higher Id winning a tie. Future-dated rows are ignored until their date arrives.
            Dim rate = Database.Table(c,
                                      "SELECT PayType,Amount FROM PayHistory WHERE EmployeeId=@e AND EffectiveDate<=@d ORDER BY EffectiveDate DESC,Id DESC LIMIT 1",
                                      "@e", employeeId, "@d", Database.Iso(Date.Today))
            If rate.Rows.Count = 0 Then Return "Hourly pay: Not recorded"
            Dim type = CStr(rate.Rows(0)("PayType"))
            ' Any PayType other than Hourly is reported as salary, and its amount is not shown.
            If type <> "Hourly" Then Return "Pay type: Salary"
            Dim amount = CType(rate.Rows(0)("Amount"), Decimal)
            ' Formatting always uses the en-US culture, whatever the machine's settings; for
            ' example, 32.5 becomes "$32.50/hr".
            Return "Hourly pay: " & amount.ToString("C2", CultureInfo.GetCultureInfo("en-US")) & "/hr"
        End Using
    End Function

    ''' <summary>
    ''' Returns the header values for one sheet. CROSS JOIN with a LEFT JOIN on Timesheets returns a
    ''' row even before a sheet exists, with SheetId 0, Status Draft, Revision 0 and the employee's
    ''' current title.
    ''' </summary>
    Public Shared Function SheetInfo(s As UserSession, employeeId As Long, periodId As Long) As DataRow
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            AssertEmployeeAccess(c, s, employeeId)
            Dim a = Database.Table(c, "SELECT p.StartDate,p.EndDate,p.SplitDays,p.OTThreshold,p.PersonalDayHours,p.Name PeriodName,COALESCE(t.Id,0) SheetId,COALESCE(t.Status,'Draft') Status,COALESCE(t.Revision,0) Revision,COALESCE(t.ScheduledFirst,0) ScheduledFirst,COALESCE(t.ScheduledSecond,0) ScheduledSecond,COALESCE(t.PositionTitle,e.Title) PositionTitle,e.DSN,e.FirstName||' '||e.LastName FullName,e.Title,e.Division,e.HireDate,COALESCE(t.RejectionReason,'') RejectionReason,COALESCE(t.ApprovedThrough,'') ApprovedThrough,COALESCE(t.CommandBy,0) MajorSignedBy,e.SupervisorEmployeeId FROM PayPeriods p CROSS JOIN Employees e LEFT JOIN Timesheets t ON t.PeriodId=p.Id AND t.EmployeeId=e.Id WHERE p.Id=@p AND e.Id=@e",
                                  "@p", periodId, "@e", employeeId)
            ' AssertEmployeeAccess has already rejected a missing employee, so no rows here means
            ' the period Id is unknown.
            If a.Rows.Count = 0 Then Throw New ArgumentException("Pay period not found")
            Return a.Rows(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns exactly one record per calendar day from StartDate to EndDate inclusive, which is 28
    ''' records for a 28-day period. Saved entries fill their own day, and every other day gets a
    ''' blank record with RestMode Auto.
    ''' </summary>
    Public Shared Function Rows(s As UserSession, employeeId As Long, periodId As Long) As List(Of TimeEntryRecord)
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            AssertEmployeeAccess(c, s, employeeId)
            ' The LEFT JOIN keeps the period row when no sheet exists. SheetId is then 0 and every
            ' returned day is a placeholder.
            Dim a = Database.Table(c, "SELECT p.StartDate,p.EndDate,COALESCE(t.Id,0) SheetId FROM PayPeriods p LEFT JOIN Timesheets t ON t.PeriodId=p.Id AND t.EmployeeId=@e WHERE p.Id=@p", "@e", employeeId, "@p", periodId)
            If a.Rows.Count = 0 Then Throw New ArgumentException("Invalid period")
            Dim d0 = Date.ParseExact(CStr(a.Rows(0)("StartDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
            Dim d1 = Date.ParseExact(CStr(a.Rows(0)("EndDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
            ' Entries are keyed by WorkDate, so each saved entry replaces the blank placeholder
            ' for its day. A saved row dated outside the period is never reached by the day loop.
            Dim e As New Dictionary(Of Date, TimeEntryRecord)
            Dim t = CType(a.Rows(0)("SheetId"), Long)
            If t <> 0 Then
                For Each r As DataRow In Database.Table(c, "SELECT * FROM TimeEntries WHERE TimesheetId=@id", "@id", t).Rows
                    Dim x As New TimeEntryRecord With {
                        .Id = CType(r("Id"), Long), .WorkDate = Date.ParseExact(CStr(r("WorkDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture), .IsOff = CInt(r("IsOff")) = 1, .RestMode = CStr(r("RestMode")), .In1 = Convert.ToString(r("In1"), CultureInfo.InvariantCulture), .Out1 = Convert.ToString(r("Out1"), CultureInfo.InvariantCulture), .In2 = Convert.ToString(r("In2"), CultureInfo.InvariantCulture), .Out2 = Convert.ToString(r("Out2"), CultureInfo.InvariantCulture), .WorkedHours = CType(r("WorkedHours"), Decimal), .Vacation = CType(r("Vacation"), Decimal), .Holiday = CType(r("Holiday"), Decimal), .Sick = CType(r("Sick"), Decimal), .Personal = CType(r("Personal"), Decimal), .Comp = CType(r("Comp"), Decimal), .Corps = CType(r("Corps"), Decimal), .Bereavement = CType(r("Bereavement"), Decimal), .OtherHours = CType(r("OtherHours"), Decimal), .OTLogged = CInt(r("OTLogged")) = 1, .Reason = CStr(r("Reason")), .LegacyExtra = CStr(r("LegacyExtra"))
                    }
                    ReadNewTimeFields(x, r)
                    If r("ManualTotal") IsNot DBNull.Value Then x.ManualTotal = CType(r("ManualTotal"), Decimal)
                    If r("SourceTotal") IsNot DBNull.Value Then x.SourceTotal = CType(r("SourceTotal"), Decimal)
                    e(x.WorkDate) = x
                Next
            End If
            ' Walks day by day with both ends inclusive, so the list is chronological whatever
            ' order the entries came back in.
            Dim dayByDay As New List(Of TimeEntryRecord)
            Dim d = d0
            Do While d <= d1
                dayByDay.Add(If(e.ContainsKey(d), e(d), New TimeEntryRecord With {.WorkDate = d, .RestMode = "Auto"}))
                d = d.AddDays(1)
            Loop

            ' Published shifts are grouped by the date their StartAt falls on, so a shift crossing
            ' midnight appears on its start day only. Several shifts on one day are joined, e.g.
            ' "0700–1500 / 1900–2300". The upper bound, midnight after EndDate, is exclusive.
            Dim scheduleGroups = Database.Table(c,
                                                "SELECT StartAt,EndAt FROM WorkforcePublishedShifts WHERE EmployeeId=@e AND StartAt>=@a AND StartAt<@b ORDER BY StartAt",
                                                "@e", employeeId, "@a", Database.Iso(d0) & "T00:00", "@b", Database.Iso(d1.AddDays(1)) & "T00:00").AsEnumerable().
                GroupBy(Function(r) WorkforceStore.ParseStamp(r("StartAt")).Date).
                ToDictionary(Function(g) g.Key, Function(g) String.Join(" / ", g.Select(
                                Function(r) WorkforceStore.ParseStamp(r("StartAt")).ToString("HHmm") & "–" & WorkforceStore.ParseStamp(r("EndAt")).ToString("HHmm"))))
            ' Days without a published shift keep ScheduledShift unset.
            For Each entry In dayByDay
                Dim shift As String = Nothing
                If scheduleGroups.TryGetValue(entry.WorkDate, shift) Then entry.ScheduledShift = shift
            Next
            Return dayByDay
        End Using
    End Function

    ''' <summary>
    ''' Reads the columns shared by Rows and the DataRow overload of AuditState. A null
    ''' ActualShiftHours leaves the record's value unchanged.
    ''' </summary>
    Private Shared Sub ReadNewTimeFields(e As TimeEntryRecord, r As DataRow)
        If Not r.IsNull("ActualShiftHours") Then e.ActualShiftHours = CType(r("ActualShiftHours"), Decimal)
        e.OTStart = CStr(r("OTStart"))
        e.OTEnd = CStr(r("OTEnd"))
        e.MilitaryLeave = CType(r("MilitaryLeave"), Decimal)
    End Sub

    ''' <summary>
    ''' Silently does nothing without EditTime, or when the sheet is not Draft or Rejected. Dates
    ''' already inside an approved section are filtered out before ScheduleRest.Apply sees them.
    ''' </summary>
    Public Shared Sub ApplyPublishedRest(s As UserSession, employeeId As Long, periodId As Long, records As IEnumerable(Of TimeEntryRecord))
        If Not Access.Can(s, "EditTime") Then Exit Sub
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            AssertEmployeeAccess(c, s, employeeId)
            Dim info = SheetInfo(s, employeeId, periodId)
            If CStr(info("Status")) <> "Draft" AndAlso CStr(info("Status")) <> "Rejected" Then Exit Sub
            ScheduleRest.Apply(c, employeeId, records.Where(Function(r) Not SectionApproval.Locked(CStr(info("ApprovedThrough")), r.WorkDate)))
        End Using
    End Sub

    ''' <summary>Carry newly approved, unrecorded scheduled time off into the paid timesheet days.</summary>
    Public Shared Function SyncApprovedLeave(s As UserSession, employeeId As Long, periodId As Long, Optional expectedRevision As Integer? = Nothing,
                                             Optional protectedDates As HashSet(Of Date) = Nothing, Optional warnings As List(Of String) = Nothing) As Integer
        ' Callers with EditTime may write. So may SupervisorApprove holders who pass CanApprove
        ' for this employee. Everyone else gets 0 without an error, and the open transaction is
        ' committed before returning.
        If Not Access.Can(s, "EditTime") AndAlso Not Access.Can(s, "SupervisorApprove") Then Return 0
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            ' The access check and all reads happen after BEGIN IMMEDIATE, so the sheet cannot
            ' change between reading its status and writing leave.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                AssertEmployeeAccess(c, s, employeeId)
                Dim info = Database.Table(c,
                                          "SELECT p.StartDate,p.EndDate,p.SplitDays,COALESCE(t.Id,0) SheetId,COALESCE(t.Status,'Draft') Status,COALESCE(t.Revision,0) Revision,COALESCE(t.ApprovedThrough,'') ApprovedThrough,e.SupervisorEmployeeId FROM PayPeriods p CROSS JOIN Employees e LEFT JOIN Timesheets t ON t.PeriodId=p.Id AND t.EmployeeId=e.Id WHERE p.Id=@p AND e.Id=@e",
                                          "@p", periodId, "@e", employeeId).Rows(0)
                Dim supervisorId As Long? = If(Not info.IsNull("SupervisorEmployeeId"), New Long?(CLng(info("SupervisorEmployeeId"))), Nothing)
                ' SupervisorApprove alone is not enough. The caller must also pass
                ' SectionApproval.CanApprove for this employee and supervisor.
                If Not Access.Can(s, "EditTime") AndAlso Not SectionApproval.CanApprove(s, employeeId, supervisorId) Then
                    Database.Execute(c, "COMMIT") : Return 0
                End If
                ' Optimistic concurrency: when an expected revision is given, any change since the
                ' caller loaded the sheet aborts the sync.
                If expectedRevision.HasValue AndAlso CInt(info("Revision")) <> expectedRevision.Value Then Throw New InvalidOperationException("Timesheet changed. Refresh before synchronizing approved leave.")
                ' Locked sheets are never changed, and 0 is returned.
                If Not {"Draft", "Rejected"}.Contains(CStr(info("Status"))) Then
                    Database.Execute(c, "COMMIT") : Return 0
                End If
                ' The writable window runs from the day after ApprovedThrough, or from StartDate
                ' when nothing is approved, to the end of section one. Once section one is locked,
                ' it runs to EndDate instead. Example: with ApprovedThrough at FirstEnd, only the
                ' second section's days are filled.
                Dim approvedThrough = CStr(info("ApprovedThrough"))
                Dim visibleEnd = SectionApproval.FirstEnd(info)
                Dim writableEnd = If(SectionApproval.Locked(approvedThrough, visibleEnd), CStr(info("EndDate")), Database.Iso(visibleEnd))
                Dim nextStart = If(approvedThrough = "", CStr(info("StartDate")), Database.Iso(Date.ParseExact(approvedThrough, "yyyy-MM-dd", CultureInfo.InvariantCulture).AddDays(1)))

                ' Paid leave comes from ScheduledLeave rows still Scheduled and linked to an
                ' Approved Paid request for the same employee. Unpaid leave comes from the
                ' WorkforceUnpaidDays of Approved Unpaid requests. Both are limited to the
                ' writable window.
                Dim paid = Database.Table(c,
                                          "SELECT q.Id ScheduleId,q.EffectiveDate Day,q.Category,q.Hours,r.Id RequestId FROM ScheduledLeave q JOIN WorkforceLeaveLinks l ON l.ScheduleId=q.Id JOIN WorkforceLeaveRequests r ON r.Id=l.RequestId WHERE q.EmployeeId=@e AND r.EmployeeId=@e AND q.Action='Use' AND q.Status='Scheduled' AND r.Status='Approved' AND r.PayKind='Paid' AND q.EffectiveDate BETWEEN @a AND @b ORDER BY q.EffectiveDate,q.Id",
                                          "@e", employeeId, "@a", nextStart, "@b", writableEnd)
                Dim unpaid = Database.Table(c,
                                            "SELECT u.Day,r.Id RequestId,r.Category FROM WorkforceUnpaidDays u JOIN WorkforceLeaveRequests r ON r.Id=u.RequestId WHERE u.EmployeeId=@e AND r.EmployeeId=@e AND r.Status='Approved' AND r.PayKind='Unpaid' AND u.Day BETWEEN @a AND @b ORDER BY u.Day",
                                            "@e", employeeId, "@a", nextStart, "@b", writableEnd)
                ' sheetId stays 0 until a day actually needs writing. EnsureSheet is called
                ' lazily, so a sync with nothing to apply creates no sheet.
                Dim sheetId = CType(info("SheetId"), Long), changed = 0
                For Each leave As DataRow In paid.Rows
                    Dim dayText = CStr(leave("Day")), category = CStr(leave("Category")), hours = CType(leave("Hours"), Decimal), requestId = CType(leave("RequestId"), Long)
                    ' Dates in protectedDates are skipped entirely. Their leave stays Scheduled
                    ' and is picked up by a later sync.
                    If protectedDates IsNot Nothing AndAlso protectedDates.Contains(Date.ParseExact(dayText, "yyyy-MM-dd", CultureInfo.InvariantCulture)) Then Continue For
                    ' Only these categories are accepted, and they double as TimeEntries column
                    ' names spliced into the SQL below. This check therefore limits which columns
                    ' the UPDATE can write. Hours must be above 0 and at most 24.
                    If Not {"Vacation", "Holiday", "Sick", "Personal", "Comp", "Corps", "Bereavement"}.Contains(category) OrElse hours <= 0D OrElse hours > 24D Then Continue For
                    If sheetId = 0 Then sheetId = EnsureSheet(c, employeeId, periodId)

                    Dim entry = Database.Table(c, "SELECT * FROM TimeEntries WHERE TimesheetId=@t AND WorkDate=@d", "@t", sheetId, "@d", dayText)
                    ' An existing non-zero value that differs from the approved hours is left
                    ' alone with a warning. An equal value is written again and still marks the
                    ' leave Applied. Example: 8 approved against 6 recorded warns; 8 against 8
                    ' applies.
                    Dim current = If(entry.Rows.Count = 0, 0D, CType(entry.Rows(0)(category), Decimal))
                    If current <> 0D AndAlso current <> hours Then
                        If warnings IsNot Nothing Then warnings.Add(dayText & ": " & category & " differs from approved hours; reconcile before approval.")
                        Continue For
                    End If

                    ' The source tag is appended only once: Reason is split on " | " and the tag
                    ' added only if absent. For example, "Court" becomes "Court | Approved
                    ' Vacation (#42)".
                    Dim source = "Approved " & category & " (#" & requestId.ToString(CultureInfo.InvariantCulture) & ")"
                    Dim reason = If(entry.Rows.Count = 0, "", CStr(entry.Rows(0)("Reason")))
                    If Not reason.Split({" | "}, StringSplitOptions.None).Contains(source) Then reason = If(reason = "", source, reason & " | " & source)
                    ' 2000 characters is the same limit SaveRows enforces. An over-long result
                    ' skips the day with a warning instead of truncating.
                    If reason.Length > 2000 Then
                        If warnings IsNot Nothing Then warnings.Add(dayText & ": explanation is too long to add approved leave.")
                        Continue For
                    End If

                    ' The insert creates a default row for a new day. The update then sets the
                    ' hours and reason, clears OFF only when RestMode was Auto, and switches
                    ' RestMode to Manual.
                    Database.Execute(c, "INSERT OR IGNORE INTO TimeEntries(TimesheetId,WorkDate) VALUES(@t,@d)", "@t", sheetId, "@d", dayText)
                    Database.Execute(c, "UPDATE TimeEntries SET " & category & "=@h,Reason=@n,IsOff=CASE WHEN RestMode='Auto' THEN 0 ELSE IsOff END,RestMode='Manual' WHERE TimesheetId=@t AND WorkDate=@d",
                                     "@h", hours, "@n", reason, "@t", sheetId, "@d", dayText)
                    ' The ledger is resynced from the stored row, not from this leave alone. Every
                    ' benefit category on the day is rewritten against the entry's Id.
                    Dim updated = Database.Table(c, "SELECT Id,Vacation,Holiday,Sick,Personal,Comp,Corps,Bereavement FROM TimeEntries WHERE TimesheetId=@t AND WorkDate=@d", "@t", sheetId, "@d", dayText).Rows(0)
                    Dim leaveEntry As New TimeEntryRecord With {.WorkDate = Date.ParseExact(dayText, "yyyy-MM-dd", CultureInfo.InvariantCulture),
                        .Vacation = CType(updated("Vacation"), Decimal), .Holiday = CType(updated("Holiday"), Decimal), .Sick = CType(updated("Sick"), Decimal),
                        .Personal = CType(updated("Personal"), Decimal), .Comp = CType(updated("Comp"), Decimal), .Corps = CType(updated("Corps"), Decimal),
                        .Bereavement = CType(updated("Bereavement"), Decimal)}
                    SyncLeaveLedger(c, employeeId, CType(updated("Id"), Long), leaveEntry, s.Id)
                    ' Marking the ScheduledLeave Applied removes it from later syncs and from the
                    ' pending-leave check in ApproveNextSection. The Status='Scheduled' guard
                    ' keeps the change one-way.
                    Database.Execute(c, "UPDATE ScheduledLeave SET Status='Applied',AppliedUtc=@now WHERE Id=@id AND Status='Scheduled'", "@now", Database.NowUtc(), "@id", CType(leave("ScheduleId"), Long))
                    Database.Audit(c, New Long?(s.Id), "ApplyApprovedLeave", "Timesheet", sheetId.ToString(), dayText & " " & source, current.ToString(CultureInfo.InvariantCulture), hours.ToString(CultureInfo.InvariantCulture))
                    changed += 1
                Next

                ' Unpaid days add only a reason tag, and nothing marks them applied, so the tag
                ' itself is the record. ApproveNextSection searches for this exact tag.
                For Each unpaidDay As DataRow In unpaid.Rows
                    Dim dayText = CStr(unpaidDay("Day"))
                    If protectedDates IsNot Nothing AndAlso protectedDates.Contains(Date.ParseExact(dayText, "yyyy-MM-dd", CultureInfo.InvariantCulture)) Then Continue For
                    If sheetId = 0 Then sheetId = EnsureSheet(c, employeeId, periodId)
                    Dim entry = Database.Table(c, "SELECT Reason FROM TimeEntries WHERE TimesheetId=@t AND WorkDate=@d", "@t", sheetId, "@d", dayText)
                    Dim source = "Approved unpaid " & CStr(unpaidDay("Category")) & " (#" & CType(unpaidDay("RequestId"), Long).ToString(CultureInfo.InvariantCulture) & ")"
                    Dim previousReason = If(entry.Rows.Count = 0, "", CStr(entry.Rows(0)("Reason")))
                    ' A tag already present means the day was recorded earlier. Skipping it keeps
                    ' days already in sync out of the change count.
                    If previousReason.Split({" | "}, StringSplitOptions.None).Contains(source) Then Continue For
                    Dim reason = If(previousReason = "", source, previousReason & " | " & source)
                    If reason.Length > 2000 Then
                        If warnings IsNot Nothing Then warnings.Add(dayText & ": explanation is too long to add unpaid leave.")
                        Continue For
                    End If
                    Database.Execute(c, "INSERT OR IGNORE INTO TimeEntries(TimesheetId,WorkDate) VALUES(@t,@d)", "@t", sheetId, "@d", dayText)
                    Database.Execute(c, "UPDATE TimeEntries SET Reason=@n,IsOff=CASE WHEN RestMode='Auto' THEN 0 ELSE IsOff END,RestMode='Manual' WHERE TimesheetId=@t AND WorkDate=@d",
                                     "@n", reason, "@t", sheetId, "@d", dayText)
                    Database.Audit(c, New Long?(s.Id), "ApplyApprovedUnpaidLeave", "Timesheet", sheetId.ToString(), dayText, previousReason, reason)
                    changed += 1
                Next
                ' One revision bump covers all days changed in this call, which invalidates any
                ' screen loaded earlier.
                If changed > 0 Then Database.Execute(c, "UPDATE Timesheets SET Revision=Revision+1 WHERE Id=@id", "@id", sheetId)
                Database.Execute(c, "COMMIT")
                Return changed
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Function

    ''' <summary>Remove the reason text of cancelled unpaid leave from the editable timesheet days that recorded it.</summary>
    Friend Shared Sub RemoveUnpaidLeaveNotes(c As SqliteConnection, actor As Long, requestId As Long, employeeId As Long, category As String)
        ' Runs in the caller's transaction. The tag must be built exactly as SyncApprovedLeave
        ' builds it, or nothing will match.
        Dim source = "Approved unpaid " & category & " (#" & requestId.ToString(CultureInfo.InvariantCulture) & ")"
        ' Joins each unpaid day of the request to any of the employee's sheets with an entry on
        ' that day, so entries in several periods are covered.
        Dim recorded = Database.Table(c,
            "SELECT e.Id EntryId,e.Reason,e.WorkDate,t.Id SheetId,t.Status,t.ApprovedThrough FROM WorkforceUnpaidDays u JOIN Timesheets t ON t.EmployeeId=u.EmployeeId JOIN TimeEntries e ON e.TimesheetId=t.Id AND e.WorkDate=u.Day WHERE u.RequestId=@i AND u.EmployeeId=@e",
            "@i", requestId, "@e", employeeId)
        Dim changedSheets As New HashSet(Of Long)
        For Each r As DataRow In recorded.Rows
            Dim reason = CStr(r("Reason")), parts = reason.Split({" | "}, StringSplitOptions.None)
            If Not parts.Contains(source) Then Continue For
            ' Editable entries lose only this tag and keep their other reason parts. An entry on a
            ' locked sheet or approved date throws, and since earlier updates in this loop have
            ' already run, the caller must roll back to undo them.
            If {"Draft", "Rejected"}.Contains(CStr(r("Status"))) AndAlso Not SectionApproval.Locked(CStr(r("ApprovedThrough")), Date.ParseExact(CStr(r("WorkDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)) Then
                Dim updatedReason = String.Join(" | ", parts.Where(Function(part) part <> source))
                Database.Execute(c, "UPDATE TimeEntries SET Reason=@n WHERE Id=@id", "@n", updatedReason, "@id", CType(r("EntryId"), Long))
                Dim changedSheetId = CType(r("SheetId"), Long)
                changedSheets.Add(changedSheetId)
                Database.Audit(c, New Long?(actor), "CancelApprovedUnpaidLeave", "Timesheet", changedSheetId.ToString(),
                               CStr(r("WorkDate")), reason, updatedReason)
            Else
                Throw New InvalidOperationException("Unapprove the affected timesheet section before cancelling its recorded unpaid leave.")
            End If
        Next
        ' Each touched sheet gets one revision bump, however many of its days changed.
        For Each sheetId In changedSheets
            Database.Execute(c, "UPDATE Timesheets SET Revision=Revision+1 WHERE Id=@id", "@id", sheetId)
        Next
    End Sub

    ''' <summary>
    ''' Returns the sheet for the employee and period, creating it with the employee's current title
    ''' and zero scheduled hours when absent. A missing employee or period makes the INSERT ...
    ''' SELECT produce no row, and the lookup then throws.
    ''' </summary>
    Private Shared Function EnsureSheet(c As SqliteConnection, employeeId As Long, periodId As Long) As Long
        Database.Execute(c, "INSERT OR IGNORE INTO Timesheets(EmployeeId,PeriodId,PositionTitle,ScheduledFirst,ScheduledSecond) SELECT e.Id,p.Id,e.Title,0,0 FROM Employees e CROSS JOIN PayPeriods p WHERE e.Id=@e AND p.Id=@p", "@e", employeeId, "@p", periodId)
        Dim id = Database.Scalar(c, "SELECT Id FROM Timesheets WHERE EmployeeId=@e AND PeriodId=@p", "@e", employeeId, "@p", periodId)
        If id Is Nothing Then Throw New ArgumentException("Cannot create a timesheet without an employee and period.")
        Return CType(id, Long)
    End Function

    ''' <summary>
    ''' Only Draft and Rejected sheets accept edits; every other status throws.
    ''' </summary>
    Private Shared Sub AssertUnlocked(c As SqliteConnection, sheetId As Long)
        Dim s = CStr(Database.Scalar(c, "SELECT Status FROM Timesheets WHERE Id=@id", "@id", sheetId))
        If s <> "Draft" AndAlso s <> "Rejected" Then Throw New InvalidOperationException("This timesheet is locked (" & s & "). A system administrator must reopen it before editing.")
    End Sub

    ''' <summary>
    ''' Serializes every stored field in a fixed key order. SaveRows can then detect a change by
    ''' comparing two strings and store those strings as the audit's before and after values.
    ''' </summary>
    Private Shared Function AuditState(e As TimeEntryRecord) As String
        Return JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
            {"Off", e.IsOff}, {"RestMode", e.RestMode}, {"In1", e.In1}, {"Out1", e.Out1}, {"In2", e.In2}, {"Out2", e.Out2},
            {"ManualTotal", e.ManualTotal}, {"SourceTotal", e.SourceTotal}, {"WorkedHours", e.WorkedHours},
            {"Vacation", e.Vacation}, {"Holiday", e.Holiday}, {"Sick", e.Sick}, {"Personal", e.Personal},
            {"Comp", e.Comp}, {"Corps", e.Corps}, {"Bereavement", e.Bereavement}, {"OtherHours", e.OtherHours},
            {"ActualShiftHours", e.ActualShiftHours}, {"OTStart", e.OTStart}, {"OTEnd", e.OTEnd},
            {"MilitaryLeave", e.MilitaryLeave}, {"OTLogged", e.OTLogged}, {"Reason", e.Reason},
            {"LegacyExtra", e.LegacyExtra}})
    End Function

    ''' <summary>
    ''' Rebuilds a TimeEntryRecord from a stored row with the same field handling as Rows. Its
    ''' string therefore compares equal to the one produced from an unchanged incoming record.
    ''' </summary>
    Private Shared Function AuditState(r As DataRow) As String
        Dim e As New TimeEntryRecord With {.IsOff = CInt(r("IsOff")) = 1, .RestMode = CStr(r("RestMode")), .In1 = Convert.ToString(r("In1"), CultureInfo.InvariantCulture), .Out1 = Convert.ToString(r("Out1"), CultureInfo.InvariantCulture), .In2 = Convert.ToString(r("In2"), CultureInfo.InvariantCulture), .Out2 = Convert.ToString(r("Out2"), CultureInfo.InvariantCulture), .WorkedHours = CType(r("WorkedHours"), Decimal), .Vacation = CType(r("Vacation"), Decimal), .Holiday = CType(r("Holiday"), Decimal), .Sick = CType(r("Sick"), Decimal), .Personal = CType(r("Personal"), Decimal), .Comp = CType(r("Comp"), Decimal), .Corps = CType(r("Corps"), Decimal), .Bereavement = CType(r("Bereavement"), Decimal), .OtherHours = CType(r("OtherHours"), Decimal), .OTLogged = CInt(r("OTLogged")) = 1, .Reason = Convert.ToString(r("Reason"), CultureInfo.InvariantCulture), .LegacyExtra = Convert.ToString(r("LegacyExtra"), CultureInfo.InvariantCulture)}
        ReadNewTimeFields(e, r)
        If r("ManualTotal") IsNot DBNull.Value Then e.ManualTotal = CType(r("ManualTotal"), Decimal)
        If r("SourceTotal") IsNot DBNull.Value Then e.SourceTotal = CType(r("SourceTotal"), Decimal)
        Return AuditState(e)
    End Function

    ''' <summary>
    ''' Checks field by field, nullable totals included, that an incoming record matches the stored
    ''' row exactly. SaveRows uses it to let unchanged approved dates pass while refusing any
    ''' difference on them.
    ''' </summary>
    Private Shared Function SameApprovedRow(e As TimeEntryRecord, r As DataRow) As Boolean
        If e.IsOff <> (CInt(r("IsOff")) = 1) OrElse e.OTLogged <> (CInt(r("OTLogged")) = 1) OrElse
           e.RestMode <> CStr(r("RestMode")) OrElse e.In1 <> Convert.ToString(r("In1")) OrElse
           e.Out1 <> Convert.ToString(r("Out1")) OrElse e.In2 <> Convert.ToString(r("In2")) OrElse
           e.Out2 <> Convert.ToString(r("Out2")) OrElse e.Reason <> CStr(r("Reason")) OrElse
           e.LegacyExtra <> CStr(r("LegacyExtra")) Then Return False
        Dim manual As Decimal? = Nothing, sourceTotal As Decimal? = Nothing
        If Not r.IsNull("ManualTotal") Then manual = CType(r("ManualTotal"), Decimal)
        If Not r.IsNull("SourceTotal") Then sourceTotal = CType(r("SourceTotal"), Decimal)
        If Not Nullable.Equals(e.ManualTotal, manual) OrElse Not Nullable.Equals(e.SourceTotal, sourceTotal) Then
            Return False
        End If
        Dim actual As Decimal? = Nothing
        If Not r.IsNull("ActualShiftHours") Then actual = CType(r("ActualShiftHours"), Decimal)
        Return Nullable.Equals(e.ActualShiftHours, actual) AndAlso e.OTStart = CStr(r("OTStart")) AndAlso e.OTEnd = CStr(r("OTEnd")) AndAlso
               e.MilitaryLeave = CType(r("MilitaryLeave"), Decimal) AndAlso e.WorkedHours = CType(r("WorkedHours"), Decimal) AndAlso
               e.Vacation = CType(r("Vacation"), Decimal) AndAlso e.Holiday = CType(r("Holiday"), Decimal) AndAlso e.Sick = CType(r("Sick"), Decimal) AndAlso
               e.Personal = CType(r("Personal"), Decimal) AndAlso e.Comp = CType(r("Comp"), Decimal) AndAlso e.Corps = CType(r("Corps"), Decimal) AndAlso
               e.Bereavement = CType(r("Bereavement"), Decimal) AndAlso e.OtherHours = CType(r("OtherHours"), Decimal)
    End Function

    ''' <summary>
    ''' Runs every check that needs no lock first. Then, under BEGIN IMMEDIATE, it creates the sheet
    ''' if needed, checks status and revision, and upserts only rows whose audit state differs. The
    ''' revision and scheduled hours are updated even when no row changed.
    ''' </summary>
    Public Shared Sub SaveRows(s As UserSession, employeeId As Long, periodId As Long, records As IEnumerable(Of TimeEntryRecord), schedFirst As Decimal, schedSecond As Decimal, Optional expectedRevision As Integer? = Nothing, Optional allowIncompleteDraft As Boolean = False)
        If Not Access.Can(s, "EditTime") Then Throw New UnauthorizedAccessException("Your role does not allow editing timesheets.")
        ' Each section's scheduled hours must lie between 0 and 336 inclusive.
        If schedFirst < 0D OrElse schedSecond < 0D OrElse schedFirst > 336D OrElse schedSecond > 336D Then Throw New ArgumentException("Scheduled hours outside valid range.")
        Dim rs = records.ToList()
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            AssertEmployeeAccess(c, s, employeeId)
            Dim p = Database.Table(c, "SELECT StartDate,EndDate FROM PayPeriods WHERE Id=@p", "@p", periodId)
            If p.Rows.Count = 0 Then Throw New ArgumentException("Period not found")
            Dim d0 = CStr(p.Rows(0)(0)), d1 = CStr(p.Rows(0)(1))
            ' Duplicate dates and dates outside the period are rejected before the transaction
            ' begins, so nothing is written.
            If rs.Select(Function(x) x.WorkDate).Distinct().Count() <> rs.Count Then Throw New ArgumentException("Dates are repeated.")
            For Each r In rs
                If String.CompareOrdinal(Database.Iso(r.WorkDate), d0) < 0 OrElse String.CompareOrdinal(Database.Iso(r.WorkDate), d1) > 0 Then Throw New ArgumentException("Row date outside the selected pay period.")
            Next
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' EnsureSheet runs inside the transaction, so a sheet created here disappears
                ' again if any later check fails.
                Dim sheetId As Long = EnsureSheet(c, employeeId, periodId)
                AssertUnlocked(c, sheetId)
                Dim actualRevision = CType(Database.Scalar(c, "SELECT Revision FROM Timesheets WHERE Id=@id", "@id", sheetId), Integer)
                If expectedRevision.HasValue AndAlso actualRevision <> expectedRevision.Value Then
                    Throw New InvalidOperationException("This timesheet was changed by another action or user. Refresh the sheet before saving to avoid overwriting the newer version.")
                End If
                ' ApprovedThrough is read once under the lock and applied to every incoming row.
                Dim approvedThrough = CStr(Database.Scalar(c, "SELECT ApprovedThrough FROM Timesheets WHERE Id=@id", "@id", sheetId))
                Database.Execute(c, "UPDATE Timesheets SET ScheduledFirst=@f,ScheduledSecond=@s,Revision=Revision+1 WHERE Id=@id", "@f", schedFirst, "@s", schedSecond, "@id", sheetId)
                Dim changed = 0
                For Each r In rs
                    Dim existing = Database.Table(c, "SELECT * FROM TimeEntries WHERE TimesheetId=@t AND WorkDate=@d", "@t", sheetId, "@d", Database.Iso(r.WorkDate))
                    Dim old = If(existing.Rows.Count > 0, AuditState(existing.Rows(0)), "")
                    ' Dates inside an approved section must arrive unchanged. A matching row is
                    ' skipped, while any difference or a missing stored row aborts the whole save.
                    If SectionApproval.Locked(approvedThrough, r.WorkDate) Then
                        If existing.Rows.Count <> 1 OrElse Not SameApprovedRow(r, existing.Rows(0)) Then Throw New InvalidOperationException("Approved date " & Database.Iso(r.WorkDate) & " cannot be changed. An administrator must reopen the timesheet first.")
                        Continue For
                    End If
                    ' RecordCallIn runs on the record before WorkedHours is recomputed. A
                    ' WorkedHours value supplied by the client is always replaced by
                    ' TimeMath.Compute.
                    ScheduleRest.RecordCallIn(r)
                    r.WorkedHours = TimeMath.Compute(r, allowIncompleteDraft)
                    If r.WorkedHours > 24D Then Throw New ArgumentException("Worked hours exceed 24 on " & Database.Iso(r.WorkDate))
                    If r.Reason.Length > 2000 Then Throw New ArgumentException("Explanation is too long.")
                    Dim [new] = AuditState(r)
                    ' Only rows whose serialized state differs are written, ledger-synced and
                    ' audited. A day with no stored row compares against an empty string, so it
                    ' always counts as changed.
                    If old <> [new] Then
                        changed += 1
                        Database.Execute(c, "INSERT INTO TimeEntries(TimesheetId,WorkDate,IsOff,RestMode,In1,Out1,In2,Out2,ManualTotal,SourceTotal,WorkedHours,Vacation,Holiday,Sick,Personal,Comp,Corps,Bereavement,OtherHours,OTLogged,Reason,LegacyExtra,ActualShiftHours,OTStart,OTEnd,MilitaryLeave) VALUES(@t,@d,@off,@mode,@i1,@o1,@i2,@o2,@manual,@sourceTotal,@w,@vac,@hol,@sick,@pers,@comp,@corps,@bereav,@other,@ot,@reason,@legacy,@actual,@otStart,@otEnd,@military) ON CONFLICT(TimesheetId,WorkDate) DO UPDATE SET IsOff=excluded.IsOff,RestMode=excluded.RestMode,In1=excluded.In1,Out1=excluded.Out1,In2=excluded.In2,Out2=excluded.Out2,ManualTotal=excluded.ManualTotal,SourceTotal=excluded.SourceTotal,WorkedHours=excluded.WorkedHours,Vacation=excluded.Vacation,Holiday=excluded.Holiday,Sick=excluded.Sick,Personal=excluded.Personal,Comp=excluded.Comp,Corps=excluded.Corps,Bereavement=excluded.Bereavement,OtherHours=excluded.OtherHours,OTLogged=excluded.OTLogged,Reason=excluded.Reason,LegacyExtra=excluded.LegacyExtra,ActualShiftHours=excluded.ActualShiftHours,OTStart=excluded.OTStart,OTEnd=excluded.OTEnd,MilitaryLeave=excluded.MilitaryLeave",
                                         "@t", sheetId, "@d", Database.Iso(r.WorkDate), "@off", If(r.IsOff, 1, 0), "@mode", r.RestMode, "@i1", r.In1, "@o1", r.Out1, "@i2", r.In2, "@o2", r.Out2, "@manual", If(r.ManualTotal.HasValue, CObj(r.ManualTotal.Value), DBNull.Value), "@sourceTotal", If(r.SourceTotal.HasValue, CObj(r.SourceTotal.Value), DBNull.Value),
                                         "@w", r.WorkedHours, "@vac", r.Vacation, "@hol", r.Holiday, "@sick", r.Sick, "@pers", r.Personal, "@comp", r.Comp, "@corps", r.Corps, "@bereav", r.Bereavement, "@other", r.OtherHours, "@ot", If(r.OTLogged, 1, 0), "@reason", r.Reason, "@legacy", r.LegacyExtra, "@actual", If(r.ActualShiftHours.HasValue, CObj(r.ActualShiftHours.Value), DBNull.Value), "@otStart", r.OTStart, "@otEnd", r.OTEnd, "@military", r.MilitaryLeave)
                        Dim entryId = CType(Database.Scalar(c, "SELECT Id FROM TimeEntries WHERE TimesheetId=@t AND WorkDate=@d", "@t", sheetId, "@d", Database.Iso(r.WorkDate)), Long)
                        SyncLeaveLedger(c, employeeId, entryId, r, s.Id)
                        ' A new row holding no data at all is audited as InitializeTimeRow instead
                        ' of SaveTimeRow. This separates blank placeholders from real edits in the
                        ' audit trail.
                        Dim initializedNewRow = existing.Rows.Count = 0 AndAlso Not r.IsOff AndAlso r.In1 = "" AndAlso r.Out1 = "" AndAlso r.In2 = "" AndAlso r.Out2 = "" AndAlso Not r.ManualTotal.HasValue AndAlso Not r.SourceTotal.HasValue AndAlso
                                                r.WorkedHours = 0D AndAlso r.Vacation = 0D AndAlso r.Holiday = 0D AndAlso r.Sick = 0D AndAlso r.Personal = 0D AndAlso
                                                r.Comp = 0D AndAlso r.Corps = 0D AndAlso r.Bereavement = 0D AndAlso r.OtherHours = 0D AndAlso r.MilitaryLeave = 0D AndAlso
                                                Not r.NewWorkFormat AndAlso Not r.OTLogged AndAlso String.IsNullOrWhiteSpace(r.Reason) AndAlso String.IsNullOrWhiteSpace(r.LegacyExtra)
                        Database.Audit(c, New Long?(s.Id), If(initializedNewRow, "InitializeTimeRow", "SaveTimeRow"), "TimeEntry", entryId.ToString(), "Date " & Database.Iso(r.WorkDate), old, [new])
                    End If
                Next
                ' Writes one summary audit per save, even when no row changed.
                Database.Audit(c, New Long?(s.Id), "SaveTimesheet", "Timesheet", sheetId.ToString(), String.Format("Reviewed {0} rows; {1} changed; scheduled {2}+{3} hours", rs.Count, changed, schedFirst, schedSecond), "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Each benefit category on the entry maps to one ledger row keyed by SourceType 'TimeEntry',
    ''' the entry Id and the category. Non-zero hours upsert a negative delta, and zero deletes it.
    ''' Example: 8 Vacation hours store HoursDelta -8, and saving that day later with 0 removes the
    ''' row.
    ''' </summary>
    Public Shared Sub SyncLeaveLedger(c As SqliteConnection, employeeId As Long, entryId As Long, e As TimeEntryRecord, actor As Long?)
        Dim categories As New Dictionary(Of String, Decimal) From {
            {"Vacation", e.Vacation}, {"Holiday", e.Holiday}, {"Sick", e.Sick}, {"Personal", e.Personal},
            {"Comp", e.Comp}, {"Corps", e.Corps}, {"Bereavement", e.Bereavement}, {"Military Leave", e.MilitaryLeave}}
        For Each pair In categories
            If pair.Value = 0D Then
                Database.Execute(c, "DELETE FROM LeaveTransactions WHERE SourceType='TimeEntry' AND SourceId=@source AND Category=@cat", "@source", entryId.ToString(), "@cat", pair.Key)
            Else
                ' ON CONFLICT targets (SourceType,SourceId,Category), so a resave replaces hours,
                ' date, note and actor instead of adding a second debit.
                Database.Execute(c, "INSERT INTO LeaveTransactions(EmployeeId,Category,EffectiveDate,HoursDelta,SourceType,SourceId,Note,CreatedBy,CreatedUtc) VALUES(@e,@cat,@day,@hours,'TimeEntry',@source,@note,@actor,@utc) ON CONFLICT(SourceType,SourceId,Category) DO UPDATE SET HoursDelta=excluded.HoursDelta,EffectiveDate=excluded.EffectiveDate,Note=excluded.Note,CreatedBy=excluded.CreatedBy,CreatedUtc=excluded.CreatedUtc",
                               "@e", employeeId, "@cat", pair.Key, "@day", Database.Iso(e.WorkDate), "@hours", -pair.Value, "@source", entryId.ToString(), "@note", "Timesheet leave: " & Database.Iso(e.WorkDate), "@actor", If(actor.HasValue, CObj(actor.Value), DBNull.Value), "@utc", Database.NowUtc())
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sums the employee's sheet for the period. With no sheet or no entries, the COALESCEs still
    ''' return one row of zeros. MarkedOT sums WorkedHours only on rows flagged OTLogged, and
    ''' OffDays counts rows marked OFF.
    ''' </summary>
    Public Shared Function Summary(s As UserSession, employeeId As Long, periodId As Long) As DataRow
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            AssertEmployeeAccess(c, s, employeeId)
            Return Database.Table(c,
                "SELECT COALESCE(SUM(e.WorkedHours),0) Worked,COALESCE(SUM(e.Vacation),0) Vacation,COALESCE(SUM(e.Holiday),0) Holiday,COALESCE(SUM(e.Sick),0) Sick,COALESCE(SUM(e.Personal),0) Personal,COALESCE(SUM(e.Comp),0) Comp,COALESCE(SUM(e.Corps),0) Corps,COALESCE(SUM(e.Bereavement),0) Bereavement,COALESCE(SUM(e.OtherHours),0) OtherHours,COALESCE(SUM(e.MilitaryLeave),0) MilitaryLeave,COALESCE(SUM(CASE WHEN e.OTLogged=1 THEN e.WorkedHours ELSE 0 END),0) MarkedOT,COALESCE(SUM(CASE WHEN e.IsOff=1 THEN 1 ELSE 0 END),0) OffDays FROM TimeEntries e JOIN Timesheets t ON t.Id=e.TimesheetId WHERE t.EmployeeId=@emp AND t.PeriodId=@per",
                "@emp", employeeId, "@per", periodId).Rows(0)
        End Using
    End Function

    ''' <summary>Return timesheets currently awaiting the authenticated user's approval.</summary>
    Public Shared Function ApprovalQueue(s As UserSession) As DataTable
        ' Any one of the three approval permissions admits the caller. Supervisor, Command and
        ' Payroll each see only their own stage, and Supervisors are further limited to direct
        ' reports.
        If Not Access.Can(s, "SupervisorApprove") AndAlso Not Access.Can(s, "CommandApprove") AndAlso Not Access.Can(s, "PayrollApprove") Then Throw New UnauthorizedAccessException
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            Dim q = "SELECT t.Id,t.EmployeeId,t.PeriodId,e.DSN,e.FirstName||' '||e.LastName Employee,p.Name Period,t.Status,t.Revision,COALESCE(t.RejectionReason,'') RejectionReason FROM Timesheets t JOIN Employees e ON e.Id=t.EmployeeId JOIN PayPeriods p ON p.Id=t.PeriodId WHERE t.Status IN ('Submitted','SupervisorApproved','CommandApproved') "
            ' The role branches only narrow the base status list. An Administrator or any other
            ' role holding an approval permission sees every pending stage.
            If s.Role = "Supervisor" Then
                q &= "AND t.Status='Submitted' AND e.SupervisorEmployeeId=@mine "
            ElseIf s.Role = "Command" Then
                q &= "AND t.Status='SupervisorApproved' "
            ElseIf s.Role = "Payroll" Then
                q &= "AND t.Status='CommandApproved' "
            End If
            RolePolicies.AssertCurrent(c, s)
            ' With a division scope, rows must match it case-insensitively. The extra
            ' @division<>@none term returns nothing when the scope is the '[No linked division]'
            ' placeholder.
            If s.DivisionScope <> "" Then q &= " AND e.Division=@division COLLATE NOCASE AND @division<>@none "
            q &= "ORDER BY p.StartDate DESC,e.LastName"
            Return Database.Table(c, q, "@mine", If(s.EmployeeId.HasValue, CObj(s.EmployeeId.Value), CObj(-1)), "@division", s.DivisionScope, "@none", "[No linked division]")
        End Using
    End Function

    ''' <summary>
    ''' Checks the dates between first and last inclusive, which callers pass as yyyy-MM-dd text. It
    ''' raises on the earliest problem found, so the message names a single date.
    ''' </summary>
    Private Shared Sub AssertCompletePunches(c As SqliteConnection, sheetId As Long, first As String, last As String)
        ' An IN without an OUT, or an OUT without an IN, in either pair is incomplete. Rows with
        ' ActualShiftHours or any OT time are exempt, and so is a SourceTotal row with only In1
        ' and Out2 filled, which reads as one span across both pairs.
        Dim incomplete = Database.Table(c,
                                       "SELECT WorkDate FROM TimeEntries WHERE TimesheetId=@id AND WorkDate BETWEEN @a AND @b AND ActualShiftHours IS NULL AND OTStart='' AND OTEnd='' AND " &
                                       "((COALESCE(In1,'')='' AND COALESCE(Out1,'')<>'') OR (COALESCE(In1,'')<>'' AND COALESCE(Out1,'')='') OR (COALESCE(In2,'')='' AND COALESCE(Out2,'')<>'') OR (COALESCE(In2,'')<>'' AND COALESCE(Out2,'')='')) AND " &
                                       "NOT (SourceTotal IS NOT NULL AND COALESCE(In1,'')<>'' AND COALESCE(Out1,'')='' AND COALESCE(In2,'')='' AND COALESCE(Out2,'')<>'') " &
                                       "ORDER BY WorkDate LIMIT 1", "@id", sheetId, "@a", first, "@b", last)
        If incomplete.Rows.Count > 0 Then Throw New InvalidOperationException("Complete IN/OUT punches for " & CStr(incomplete.Rows(0)("WorkDate")) & " before approval or submission.")
        ' OT Start and OT End must both be present or both be blank.
        Dim incompleteOt = Database.Table(c,
                                          "SELECT WorkDate FROM TimeEntries WHERE TimesheetId=@id AND WorkDate BETWEEN @a AND @b AND ((OTStart='' AND OTEnd<>'') OR (OTStart<>'' AND OTEnd='')) LIMIT 1",
                                          "@id", sheetId, "@a", first, "@b", last)
        If incompleteOt.Rows.Count > 0 Then Throw New InvalidOperationException("Complete OT Start and OT End for " & CStr(incompleteOt.Rows(0)("WorkDate")) & ".")
        ' Any positive OtherHours or Bereavement needs a non-blank Reason.
        Dim otherRows = Database.Table(c, "SELECT WorkDate,Reason FROM TimeEntries WHERE TimesheetId=@id AND WorkDate BETWEEN @a AND @b AND (OtherHours>0 OR Bereavement>0)", "@id", sheetId, "@a", first, "@b", last)
        For Each row As DataRow In otherRows.Rows
            If String.IsNullOrWhiteSpace(CStr(row("Reason"))) Then Throw New InvalidOperationException("Other hours require an explanation for " & CStr(row("WorkDate")) & " before approval or submission.")
        Next
    End Sub

    ''' <summary>Approve the first section or the remaining second section.</summary>
    Public Shared Function ApproveNextSection(s As UserSession, employeeId As Long, periodId As Long, expectedRevision As Integer) As Boolean
        ' Approves section one when nothing is approved yet, and otherwise the rest of the period.
        ' Only the final section moves the sheet to SupervisorApproved. An earlier section leaves
        ' it Draft with ApprovedThrough set, so the remaining dates stay editable.
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                AssertEmployeeAccess(c, s, employeeId)
                Dim info = Database.Table(c,
                                          "SELECT t.*,p.StartDate,p.EndDate,p.SplitDays,e.SupervisorEmployeeId FROM Timesheets t JOIN PayPeriods p ON p.Id=t.PeriodId JOIN Employees e ON e.Id=t.EmployeeId WHERE t.EmployeeId=@e AND t.PeriodId=@p",
                                          "@e", employeeId, "@p", periodId)
                ' Approval needs a saved sheet; the placeholder row SheetInfo returns with SheetId
                ' 0 is not enough.
                If info.Rows.Count <> 1 Then Throw New InvalidOperationException("Save the completed section before approving it.")
                Dim row = info.Rows(0)
                Dim supervisorId As Long? = If(Not row.IsNull("SupervisorEmployeeId"), New Long?(CLng(row("SupervisorEmployeeId"))), Nothing)
                If Not SectionApproval.CanApprove(s, employeeId, supervisorId) Then Throw New UnauthorizedAccessException("Only an authorized supervisor or administrator can approve this timesheet section.")
                Dim status = CStr(row("Status")), approvedThrough = CStr(row("ApprovedThrough")), sheetId = CType(row("Id"), Long)
                ' Status and revision are checked here and again in the UPDATE's WHERE, so a
                ' concurrent change between the read and the write still fails.
                If status <> "Draft" AndAlso status <> "Rejected" Then Throw New InvalidOperationException("This timesheet is already locked.")
                If CInt(row("Revision")) <> expectedRevision Then Throw New InvalidOperationException("Timesheet changed. Refresh before approving.")

                Dim start = Date.ParseExact(CStr(row("StartDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                Dim [end] = Date.ParseExact(CStr(row("EndDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                ' Example: with nothing approved, the section runs from StartDate to FirstEnd.
                ' With ApprovedThrough at FirstEnd, it runs from the next day to EndDate. With
                ' ApprovedThrough at EndDate, the start passes the end and the request is refused.
                Dim sectionStart = start
                If approvedThrough <> "" Then
                    Dim approved = Date.ParseExact(approvedThrough, "yyyy-MM-dd", CultureInfo.InvariantCulture)
                    sectionStart = approved.AddDays(1)
                End If
                Dim sectionEnd = If(approvedThrough = "", SectionApproval.FirstEnd(row), [end])
                If sectionStart > sectionEnd Then Throw New InvalidOperationException("This section is already approved.")
                AssertCompletePunches(c, sheetId, Database.Iso(sectionStart), Database.Iso(sectionEnd))
                ' Paid leave still Scheduled inside the section means SyncApprovedLeave has not
                ' applied it yet, so approval waits for a refresh.
                Dim pendingLeave = CInt(Database.Scalar(c,
                                 "SELECT COUNT(*) FROM ScheduledLeave q JOIN WorkforceLeaveLinks l ON l.ScheduleId=q.Id JOIN WorkforceLeaveRequests r ON r.Id=l.RequestId WHERE q.EmployeeId=@e AND r.EmployeeId=@e AND q.Action='Use' AND q.Status='Scheduled' AND r.Status='Approved' AND r.PayKind='Paid' AND q.EffectiveDate BETWEEN @a AND @b",
                                 "@e", employeeId, "@a", Database.Iso(sectionStart), "@b", Database.Iso(sectionEnd)))
                If pendingLeave > 0 Then Throw New InvalidOperationException("Approved time off is waiting to be added to this section. Refresh the timesheet and reconcile any differing benefit hours before approval.")
                ' Unpaid leave counts as pending unless the entry's Reason contains its exact tag.
                ' Padding both strings with ' | ' makes instr match whole tag segments only, so
                ' "#4" cannot match inside "#42".
                Dim pendingUnpaid = CInt(Database.Scalar(c,
                                 "SELECT COUNT(*) FROM WorkforceUnpaidDays u JOIN WorkforceLeaveRequests r ON r.Id=u.RequestId LEFT JOIN TimeEntries e ON e.TimesheetId=@t AND e.WorkDate=u.Day WHERE u.EmployeeId=@e AND r.EmployeeId=@e AND r.Status='Approved' AND r.PayKind='Unpaid' AND u.Day BETWEEN @a AND @b AND instr(' | '||COALESCE(e.Reason,'')||' | ',' | Approved unpaid '||r.Category||' (#'||r.Id||') | ')=0",
                                 "@t", sheetId, "@e", employeeId, "@a", Database.Iso(sectionStart), "@b", Database.Iso(sectionEnd)))
                If pendingUnpaid > 0 Then Throw New InvalidOperationException("Approved unpaid time off is waiting to be recorded. Refresh the timesheet before approving.")

                ' Review every date in the section, not only the saved rows.
                Dim entries = Database.Table(c, "SELECT * FROM TimeEntries WHERE TimesheetId=@id AND WorkDate BETWEEN @a AND @b ORDER BY WorkDate",
                                             "@id", sheetId, "@a", Database.Iso(sectionStart), "@b", Database.Iso(sectionEnd))
                ' Entries come back sorted, so each row must be the next expected day, and a gap
                ' is caught at the first row past it. Example: a section of days 0-13 with rows
                ' for 0, 1 and 3 fails on row 3 and names day 2. A row counts when it is OFF or
                ' has worked hours, benefit hours or a reason.
                Dim expectedDay = sectionStart
                For Each e As DataRow In entries.Rows
                    If CStr(e("WorkDate")) <> Database.Iso(expectedDay) Then Throw New InvalidOperationException("Complete the entry for " & Database.Iso(expectedDay) & " before approving.")
                    If CInt(e("IsOff")) <> 1 AndAlso CType(e("WorkedHours"), Decimal) <= 0D AndAlso
                       Not {"Vacation", "Holiday", "Sick", "Personal", "Comp", "Corps", "Bereavement", "OtherHours", "MilitaryLeave"}.Any(Function(k) CType(e(k), Decimal) > 0D) AndAlso
                       String.IsNullOrWhiteSpace(CStr(e("Reason"))) Then Throw New InvalidOperationException("Complete the entry or mark OFF for " & Database.Iso(expectedDay) & " before approving.")
                    expectedDay = expectedDay.AddDays(1)
                Next
                ' Catches days missing after the last saved row, including a section with no rows
                ' at all.
                If expectedDay <= sectionEnd Then Throw New InvalidOperationException("Complete the entry for " & Database.Iso(expectedDay) & " before approving.")

                ' final is true when this section reaches EndDate, either as the second section or
                ' because the first section already ends there.
                Dim final = (sectionEnd = [end])
                Dim nextStatus = If(final, "SupervisorApproved", "Draft")
                ' The update also clears the command, payroll and rejection fields, so a signature
                ' given on earlier sections must be given again. SupervisorBy is set only on the
                ' final section.
                If Database.Execute(c,
                                    "UPDATE Timesheets SET ApprovedThrough=@through,Status=@status,Revision=Revision+1,SupervisorBy=CASE WHEN @final=1 THEN @u ELSE NULL END,SupervisorUtc=CASE WHEN @final=1 THEN @now ELSE NULL END,CommandBy=NULL,CommandUtc=NULL,PayrollBy=NULL,PayrollUtc=NULL,RejectionReason=NULL WHERE Id=@id AND Revision=@rev AND Status=@old",
                                    "@through", Database.Iso(sectionEnd), "@status", nextStatus, "@final", If(final, 1, 0), "@u", s.Id, "@now", Database.NowUtc(), "@id", sheetId, "@rev", expectedRevision, "@old", status) <> 1 Then
                    Throw New InvalidOperationException("Timesheet changed. Refresh before approving.")
                End If
                ' Command's signature is removed because it covered fewer dates. The employee's
                ' stored signature is applied as EmployeeApproved1 or EmployeeApproved2 depending
                ' on the section, and the approver signs as Section1 or Supervisor.
                SignatureStore.Clear(c, "Timesheet", sheetId, "Command")
                SignatureStore.CaptureApprovedEmployee(c, employeeId, sheetId, If(final, "EmployeeApproved2", "EmployeeApproved1"))
                If final Then SignatureStore.Capture(c, s, "Timesheet", sheetId, "Supervisor") Else SignatureStore.Capture(c, s, "Timesheet", sheetId, "Section1")
                Database.Audit(c, New Long?(s.Id), "ApproveTimeSection", "Timesheet", sheetId.ToString(),
                               "Approved " & Database.Iso(sectionStart) & " through " & Database.Iso(sectionEnd) &
                               If(final, "; ready for command review.", "; remaining dates remain editable.") &
                               " Employee signature image auto-applied by approval policy, not a personal certification.", approvedThrough, Database.Iso(sectionEnd))
                Database.Execute(c, "COMMIT")
                Return final
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Function

    ''' <summary>Reverse the latest approved section of a timesheet.</summary>
    Public Shared Sub UnapproveSection(s As UserSession, employeeId As Long, periodId As Long, section As Integer, expectedRevision As Integer, reason As String)
        ' Only the latest approved section can be reversed. section must be 0 for a legacy
        ' approval with an empty ApprovedThrough, 2 when both sections are approved, and 1 when
        ' only the first is; any other boundary is refused as unexpected.
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                AssertEmployeeAccess(c, s, employeeId)
                Dim info = Database.Table(c, "SELECT t.*,p.StartDate,p.EndDate,p.SplitDays,e.SupervisorEmployeeId FROM Timesheets t JOIN PayPeriods p ON p.Id=t.PeriodId JOIN Employees e ON e.Id=t.EmployeeId WHERE t.EmployeeId=@e AND t.PeriodId=@p", "@e", employeeId, "@p", periodId)
                If info.Rows.Count <> 1 Then Throw New InvalidOperationException("Timesheet not found.")
                Dim row = info.Rows(0), status = CStr(row("Status")), approvedThrough = CStr(row("ApprovedThrough")), sheetId = CType(row("Id"), Long)
                Dim supervisorId As Long? = If(Not row.IsNull("SupervisorEmployeeId"), New Long?(CLng(row("SupervisorEmployeeId"))), Nothing)
                If Not SectionApproval.CanUnapprove(s, employeeId, supervisorId, status, approvedThrough) Then Throw New UnauthorizedAccessException("You cannot unapprove this timesheet.")
                ' The revision is compared before the boundary rules, so a stale screen is refused
                ' before the section number is checked.
                If CInt(row("Revision")) <> expectedRevision Then Throw New InvalidOperationException("Timesheet changed. Refresh before unapproving.")
                Dim firstEnd = Database.Iso(SectionApproval.FirstEnd(row)), wholeEnd = CStr(row("EndDate")), newBoundary = ""
                If approvedThrough = "" Then
                    If section <> 0 Then Throw New InvalidOperationException("Use Unapprove sheet for a legacy approval.")
                ElseIf approvedThrough = wholeEnd AndAlso firstEnd <> wholeEnd Then
                    If section <> 2 Then Throw New InvalidOperationException("Unapprove section 2 first.")
                    ' Reversing section 2 moves the boundary back to FirstEnd. Reversing section 1
                    ' or a legacy approval leaves the boundary empty.
                    newBoundary = firstEnd
                ElseIf approvedThrough = firstEnd Then
                    If section <> 1 Then Throw New InvalidOperationException("Only section 1 is approved.")
                Else
                    Throw New InvalidOperationException("Unexpected approval boundary. Refresh before making changes.")
                End If
                ' A written reason is required only when a CommandApproved, PayrollApproved or
                ' legacy approval is reversed.
                If (status = "CommandApproved" OrElse status = "PayrollApproved" OrElse approvedThrough = "") AndAlso String.IsNullOrWhiteSpace(reason) Then Throw New ArgumentException("Document the reason for reversing a finalized or legacy approval.")

                ' Every approval stamp and the submission fields are cleared, whichever section is
                ' reversed. The WHERE repeats revision, status and boundary, so a concurrent
                ' change makes this update affect no row.
                If Database.Execute(c,
                                    "UPDATE Timesheets SET Status='Draft',ApprovedThrough=@newBoundary,SupervisorBy=NULL,SupervisorUtc=NULL,CommandBy=NULL,CommandUtc=NULL,PayrollBy=NULL,PayrollUtc=NULL,SubmittedBy=NULL,SubmittedUtc=NULL,RejectionReason=NULL,Revision=Revision+1 WHERE Id=@id AND Revision=@rev AND Status=@old AND ApprovedThrough=@oldBoundary",
                                    "@newBoundary", newBoundary, "@id", sheetId, "@rev", expectedRevision, "@old", status, "@oldBoundary", approvedThrough) <> 1 Then
                    Throw New InvalidOperationException("Timesheet changed. Refresh and retry.")
                End If
                ' A full reversal clears every signature. Reversing section 2 clears only the
                ' later-stage and section-two signatures, keeping Section1 and EmployeeApproved1
                ' for the first section that stays approved.
                If newBoundary = "" Then
                    SignatureStore.Clear(c, "Timesheet", sheetId, "")
                Else
                    For Each role In {"Supervisor", "Command", "Payroll", "Employee", "EmployeeApproved2"}
                        SignatureStore.Clear(c, "Timesheet", sheetId, role)
                    Next
                End If
                Database.Audit(c, New Long?(s.Id), "UnapproveTimeSection", "Timesheet", sheetId.ToString(),
                               "Section " & section.ToString() & " unapproved. " & reason.Trim(), status & " | " & approvedThrough, "Draft | " & newBoundary)
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>Allow command to approve the completed sheet by signing one time.</summary>
    Public Shared Sub MajorSign(s As UserSession, employeeId As Long, periodId As Long, expectedRevision As Integer)
        ' Only a Command-role account holding CommandApprove may sign, and never on its own
        ' employee's sheet.
        If s.Role <> "Command" OrElse Not Access.Can(s, "CommandApprove") OrElse (s.EmployeeId IsNot Nothing AndAlso s.EmployeeId.Value = employeeId) Then Throw New UnauthorizedAccessException("An authorized command account must sign another employee's timesheet.")
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                AssertEmployeeAccess(c, s, employeeId)
                Dim info = Database.Table(c, "SELECT Id,Revision,Status,ApprovedThrough FROM Timesheets WHERE EmployeeId=@e AND PeriodId=@p", "@e", employeeId, "@p", periodId)
                If info.Rows.Count <> 1 Then Throw New InvalidOperationException("Save and approve a section first.")
                Dim row = info.Rows(0), sheetId = CType(row("Id"), Long), status = CStr(row("Status")), approvedThrough = CStr(row("ApprovedThrough"))
                If CInt(row("Revision")) <> expectedRevision Then Throw New InvalidOperationException("Timesheet changed. Refresh before signing.")
                ' Signing needs an approved section or a legacy SupervisorApproved sheet. On Draft
                ' or Rejected the status stays the same and only CommandBy is recorded; on
                ' SupervisorApproved the status advances to CommandApproved. ApproveNextSection
                ' clears CommandBy, so each later section needs a new signature.
                If approvedThrough = "" AndAlso status <> "SupervisorApproved" Then Throw New InvalidOperationException("At least one section must be approved.")
                If Not {"Draft", "Rejected", "SupervisorApproved"}.Contains(status) Then Throw New InvalidOperationException("This timesheet is already finalized for command review.")
                ' The UPDATE repeats the revision in its WHERE, so a concurrent change between the
                ' read and the write updates nothing and raises.
                If Database.Execute(c, "UPDATE Timesheets SET CommandBy=@u,CommandUtc=@n,Status=CASE WHEN Status='SupervisorApproved' THEN 'CommandApproved' ELSE Status END,Revision=Revision+1 WHERE Id=@i AND Revision=@v", "@u", s.Id, "@n", Database.NowUtc(), "@i", sheetId, "@v", expectedRevision) <> 1 Then Throw New InvalidOperationException("Refresh before signing.")
                SignatureStore.Capture(c, s, "Timesheet", sheetId, "Command")
                Database.Audit(c, New Long?(s.Id), "MajorSignTimesheet", "Timesheet", sheetId.ToString(), "Command signature applied to approved dates through " & If(approvedThrough = "", "full sheet", approvedThrough), "", "")
                CommunicationStore.NotifyEmployee(c, employeeId, "Timesheet", "Major signature recorded", "Command signed your approved timesheet section. Open Timesheet to review.")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Runs the whole-sheet workflow: Submit, Approve, Reject and Reopen. Each action checks
    ''' permission and status, picks the next status, and applies it with an UPDATE guarded on the
    ''' old status, so two reviewers acting at once cannot both advance the sheet.
    ''' </summary>
    Public Shared Sub Advance(s As UserSession, sheetId As Long, action As String, Optional reason As String = "", Optional expectedRevision As Integer? = Nothing)
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim info = Database.Table(c, "SELECT t.Id,t.EmployeeId,t.Status,t.ApprovedThrough,t.Revision,e.SupervisorEmployeeId FROM Timesheets t JOIN Employees e ON e.Id=t.EmployeeId WHERE t.Id=@id",
                "@id", sheetId)
                If info.Rows.Count = 0 Then Throw New ArgumentException("Timesheet not found")
                Dim row = info.Rows(0), employeeId = CType(row("EmployeeId"), Long), status = CStr(row("Status"))
                ' The revision check is optional here. Queue actions can pass none and rely on the
                ' status guard in each UPDATE.
                If expectedRevision.HasValue AndAlso CInt(row("Revision")) <> expectedRevision.Value Then Throw New InvalidOperationException("Timesheet changed. Refresh before reviewing.")
                AssertEmployeeAccess(c, s, employeeId)

                Dim nextStatus As String
                If action = "Submit" Then
                    ' Submission is only for sheets without section approvals. Once
                    ' ApprovedThrough is set, the sheet must go through ApproveNextSection.
                    If CStr(row("ApprovedThrough")) <> "" Then Throw New InvalidOperationException("Approve the remaining section on the timesheet instead.")
                    If Not Access.Can(s, "SubmitTime") Then Throw New UnauthorizedAccessException
                    If status <> "Draft" AndAlso status <> "Rejected" Then Throw New InvalidOperationException("Only draft/rejected timesheets can be submitted.")
                    nextStatus = "Submitted"
                ElseIf action = "Approve" Then
                    ' Access.CanApprove decides the stage. Beyond that, SupervisorApproved sheets
                    ' may only be advanced by Command, no one except an Administrator may approve
                    ' their own sheet, and a Supervisor approving a Submitted sheet must be the
                    ' employee's direct supervisor.
                    If Not Access.CanApprove(s, status) OrElse (status = "SupervisorApproved" AndAlso s.Role <> "Command") Then Throw New UnauthorizedAccessException("You cannot approve this stage. Major signature requires an authorized command account.")
                    If s.Role <> "Administrator" AndAlso s.EmployeeId IsNot Nothing AndAlso s.EmployeeId.Value = employeeId Then Throw New UnauthorizedAccessException("You cannot approve your own timesheet.")
                    If status = "Submitted" AndAlso s.Role = "Supervisor" Then
                        If row("SupervisorEmployeeId") Is DBNull.Value OrElse s.EmployeeId Is Nothing OrElse CType(row("SupervisorEmployeeId"), Long) <> s.EmployeeId.Value Then Throw New UnauthorizedAccessException("Supervisor approval is limited to assigned direct reports.")
                    End If
                    ' Stage order: Submitted goes to SupervisorApproved, and SupervisorApproved
                    ' goes to CommandApproved. Any other status that Access.CanApprove admits goes
                    ' to PayrollApproved.
                    nextStatus = If(status = "Submitted", "SupervisorApproved", If(status = "SupervisorApproved", "CommandApproved", "PayrollApproved"))
                ElseIf action = "Reject" Then
                    If Not Access.CanApprove(s, status) OrElse (s.Role <> "Administrator" AndAlso s.EmployeeId IsNot Nothing AndAlso s.EmployeeId.Value = employeeId) Then Throw New UnauthorizedAccessException
                    If String.IsNullOrWhiteSpace(reason) Then Throw New ArgumentException("A rejection explanation is required.")
                    nextStatus = "Rejected"
                ElseIf action = "Reopen" Then
                    If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException
                    If String.IsNullOrWhiteSpace(reason) Then Throw New ArgumentException("A reason is required to reopen a timesheet.")
                    nextStatus = "Draft"
                Else
                    Throw New ArgumentException("Invalid action")
                End If
                ' Punch completeness is checked over the whole sheet, using bounds that enclose
                ' any yyyy-MM-dd date.
                If action = "Submit" OrElse action = "Approve" Then AssertCompletePunches(c, sheetId, "0001-01-01", "9999-12-31")

                Dim rowsChanged As Integer
                If nextStatus = "Submitted" Then
                    rowsChanged = Database.Execute(c, "UPDATE Timesheets SET Status='Submitted',SubmittedBy=@u,SubmittedUtc=@now,RejectionReason=NULL,SupervisorBy=NULL,SupervisorUtc=NULL,CommandBy=NULL,CommandUtc=NULL,PayrollBy=NULL,PayrollUtc=NULL WHERE Id=@id AND Status=@old",
                                                  "@u", s.Id, "@now", Database.NowUtc(), "@id", sheetId, "@old", status)
                ElseIf nextStatus = "SupervisorApproved" Then
                    rowsChanged = Database.Execute(c, "UPDATE Timesheets SET Status=@status,SupervisorBy=@u,SupervisorUtc=@now,Revision=Revision+1 WHERE Id=@id AND Status=@old",
                                                  "@status", nextStatus, "@u", s.Id, "@now", Database.NowUtc(), "@id", sheetId, "@old", status)
                ElseIf nextStatus = "CommandApproved" Then
                    rowsChanged = Database.Execute(c, "UPDATE Timesheets SET Status=@status,CommandBy=@u,CommandUtc=@now,Revision=Revision+1 WHERE Id=@id AND Status=@old",
                                                  "@status", nextStatus, "@u", s.Id, "@now", Database.NowUtc(), "@id", sheetId, "@old", status)
                ElseIf nextStatus = "PayrollApproved" Then
                    rowsChanged = Database.Execute(c, "UPDATE Timesheets SET Status=@status,PayrollBy=@u,PayrollUtc=@now,Revision=Revision+1 WHERE Id=@id AND Status=@old",
                                                  "@status", nextStatus, "@u", s.Id, "@now", Database.NowUtc(), "@id", sheetId, "@old", status)
                ElseIf nextStatus = "Rejected" Then
                    ' Rejection also clears ApprovedThrough, so every section must be approved
                    ' again after corrections.
                    rowsChanged = Database.Execute(c, "UPDATE Timesheets SET Status='Rejected',ApprovedThrough='',Revision=Revision+1,RejectedBy=@u,RejectionReason=@r WHERE Id=@id AND Status=@old",
                                                  "@u", s.Id, "@r", reason.Trim(), "@id", sheetId, "@old", status)
                Else
                    ' Reopen has no status guard in its WHERE. It stores the reason, prefixed with
                    ' 'Reopened: ', in RejectionReason.
                    rowsChanged = Database.Execute(c, "UPDATE Timesheets SET Status='Draft',ApprovedThrough='',SupervisorBy=NULL,SupervisorUtc=NULL,CommandBy=NULL,CommandUtc=NULL,PayrollBy=NULL,PayrollUtc=NULL,RejectionReason=@r,Revision=Revision+1 WHERE Id=@id",
                                                  "@r", "Reopened: " & reason.Trim(), "@id", sheetId)
                End If
                ' Zero affected rows means another request changed the status first; the throw
                ' rolls everything back.
                If rowsChanged <> 1 Then Throw New InvalidOperationException("The status changed while this request was being processed. Refresh the approval queue.")
                ' Submitting clears all earlier signatures. It adds the employee's own signature
                ' only when the submitter is that employee.
                If nextStatus = "Submitted" Then
                    SignatureStore.Clear(c, "Timesheet", sheetId, "")
                    If s.EmployeeId IsNot Nothing AndAlso s.EmployeeId.Value = employeeId Then SignatureStore.Capture(c, s, "Timesheet", sheetId, "Employee")
                ElseIf nextStatus = "SupervisorApproved" Then
                    SignatureStore.CaptureApprovedEmployee(c, employeeId, sheetId, "EmployeeApproved")
                    SignatureStore.Capture(c, s, "Timesheet", sheetId, "Supervisor")
                ElseIf nextStatus = "CommandApproved" Then
                    SignatureStore.Capture(c, s, "Timesheet", sheetId, "Command")
                ElseIf nextStatus = "PayrollApproved" Then
                    SignatureStore.Capture(c, s, "Timesheet", sheetId, "Payroll")
                Else
                    SignatureStore.Clear(c, "Timesheet", sheetId, "")
                End If
                Database.Audit(c, New Long?(s.Id), action & "Timesheet", "Timesheet", sheetId.ToString(), status & " -> " & nextStatus & ". " & reason, "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Terminates or reactivates an employee, updates the roster history through VacantRoster in
    ''' the same transaction, and audits the before and after state. Future effective dates are
    ''' refused.
    ''' </summary>
    Public Shared Sub ChangeEmploymentStatus(s As UserSession, id As Long, terminate As Boolean, effective As Date, reason As String)
        If Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException
        If String.IsNullOrWhiteSpace(reason) Then Throw New ArgumentException("A personnel action reason is required.")
        If effective.Date > Date.Today Then Throw New ArgumentException("Use today or an earlier date; this action changes the roster immediately.")
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim current = Database.Table(c, "SELECT Active,TerminatedOn,HireDate,TerminationReason FROM Employees WHERE Id=@id",
                                             "@id", id)
                If current.Rows.Count <> 1 Then Throw New InvalidOperationException("Employee not found.")
                ' The row is read inside the transaction, so the status checks and the update see
                ' the same data.
                Dim row = current.Rows(0), active = CInt(row("Active")) = 1
                ' Terminating an inactive employee who has a TerminatedOn date is refused, but an
                ' inactive employee without one can be terminated. Reactivation only requires the
                ' employee to be inactive.
                If terminate AndAlso Not active AndAlso CStr(row("TerminatedOn")) <> "" Then Throw New InvalidOperationException("Employee is already terminated.")
                If Not terminate AndAlso active Then Throw New InvalidOperationException("Employee is already active.")
                Dim hired As Date
                ' The hire-date check applies only when HireDate parses; an unparseable value
                ' skips it.
                If terminate AndAlso Date.TryParse(Convert.ToString(row("HireDate")), hired) AndAlso effective.Date < hired.Date Then Throw New ArgumentException("Termination cannot precede hire date.")
                ' Reactivation sets TerminatedOn and TerminationReason to empty strings.
                Database.Execute(c, "UPDATE Employees SET Active=@active,TerminatedOn=@day,TerminationReason=@reason,UpdatedUtc=@now WHERE Id=@id",
                                 "@active", If(terminate, 0, 1), "@day", If(terminate, Database.Iso(effective), ""),
                                 "@reason", If(terminate, reason.Trim(), ""), "@now", Database.NowUtc(), "@id", id)
                ' VacantRoster receives this connection, so roster history changes commit or roll
                ' back together with the status change.
                If terminate Then VacantRoster.OpenForTermination(c, s, id, effective) Else VacantRoster.CloseForHire(c, s, id, effective)
                Database.Audit(c, New Long?(s.Id), If(terminate, "TerminateEmployee", "ReactivateEmployee"), "Employee", id.ToString(),
                               String.Format("Effective {0}; {1}", Database.Iso(effective), reason.Trim()),
                               If(active, "Active", String.Format("Inactive; {0}; {1}", row("TerminatedOn"), row("TerminationReason"))),
                               If(terminate, "Terminated", "Active"))
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' id 0 inserts a new employee, and any other id updates an existing one. Active is written
    ''' only on insert; updates do not change it.
    ''' </summary>
    Public Shared Sub SaveEmployee(s As UserSession, id As Long, dsn As String, first As String, last As String, title As String, division As String, hire As Date, email As String, supervisor As Long?, active As Boolean, squad As String)
        If Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException("Only HR can change personnel records.")
        If String.IsNullOrWhiteSpace(dsn) OrElse String.IsNullOrWhiteSpace(first) OrElse String.IsNullOrWhiteSpace(last) Then Throw New ArgumentException("DSN, first and last names are required.")
        ' Self-supervision can only be checked for existing ids, because a new employee has no id
        ' yet.
        If id <> 0 AndAlso supervisor.HasValue AndAlso supervisor.Value = id Then Throw New ArgumentException("An employee cannot supervise themselves.")
        squad = SquadLabels.Normalize(squad)
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim previousSquad = ""
                If id <> 0 Then
                    Dim current = Database.Table(c, "SELECT Squad FROM Employees WHERE Id=@id", "@id", id)
                    If current.Rows.Count <> 1 Then Throw New ArgumentException("Employee not found.")
                    previousSquad = CStr(current.Rows(0)("Squad"))
                End If
                If id = 0 Then
                    Database.Execute(c, "INSERT INTO Employees(DSN,FirstName,LastName,Title,Division,Squad,HireDate,Email,SupervisorEmployeeId,Active,CreatedUtc,UpdatedUtc) VALUES(@dsn,@f,@l,@t,@d,@squad,@h,@email,@sup,@active,@now,@now)",
                           "@dsn", dsn.Trim(), "@f", first.Trim(), "@l", last.Trim(), "@t", title.Trim(), "@d", division.Trim(), "@squad", squad, "@h", Database.Iso(hire), "@email", email.Trim(), "@sup", If(supervisor.HasValue, CObj(supervisor.Value), DBNull.Value), "@active", If(active, 1, 0), "@now", Database.NowUtc())
                    id = CType(Database.Scalar(c, "SELECT last_insert_rowid()"), Long)
                    ' A pending account is created in the same transaction only under all of these
                    ' conditions: a new active employee, saved by an Administrator with Users
                    ' permission, while AccountProvisioning.AutoEnabled reports true.
                    If active AndAlso s.Role = "Administrator" AndAlso Access.Can(s, "Users") AndAlso AccountProvisioning.AutoEnabled(c) Then
                        AccountProvisioning.CreatePendingInTransaction(c, s, id)
                    End If
                Else
                    Database.Execute(c, "UPDATE Employees SET DSN=@dsn,FirstName=@f,LastName=@l,Title=@t,Division=@d,Squad=@squad,HireDate=@h,Email=@email,SupervisorEmployeeId=@sup,UpdatedUtc=@now WHERE Id=@id",
                           "@dsn", dsn.Trim(), "@f", first.Trim(), "@l", last.Trim(), "@t", title.Trim(), "@d", division.Trim(), "@squad", squad, "@h", Database.Iso(hire), "@email", email.Trim(), "@sup", If(supervisor.HasValue, CObj(supervisor.Value), DBNull.Value), "@now", Database.NowUtc(), "@id", id)
                End If
                ' CloseForHire runs on every save, inside this transaction, with the hire date as
                ' its effective date.
                VacantRoster.CloseForHire(c, s, id, hire)
                ' Active is read back from the table, so the audit shows the stored value instead
                ' of the parameter.
                Database.Audit(c, New Long?(s.Id), "SaveEmployee", "Employee", id.ToString(),
                               "DSN=" & dsn & "; Name=" & first & " " & last & "; Title=" & title & "; Division=" & division & "; Squad=" & squad & "; Active=" & (CInt(Database.Scalar(c, "SELECT Active FROM Employees WHERE Id=@id", "@id", id)) = 1).ToString, "", "")
                ' For a new employee previousSquad is empty, and Normalize never returns an empty
                ' string, so a squad audit is always written on insert.
                If Not String.Equals(previousSquad, squad, StringComparison.Ordinal) Then
                    Database.Audit(c, New Long?(s.Id), "AssignSquad", "Employee", id.ToString(), "Changed roster squad", previousSquad, squad)
                End If
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
    ''' <summary>Assign an employee to the vertical squad inside its existing division.</summary>
    Public Shared Sub AssignSquad(s As UserSession, id As Long, squad As String)
        ' The squad is normalized first, so an invalid squad throws before any database work. An
        ' unchanged squad writes nothing and adds no audit, but the transaction still commits.
        If Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException("Only HR or administrators can change squad assignments.")
        squad = SquadLabels.Normalize(squad)
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' The stored squad is compared ordinally with the normalized value. A stored
                ' spelling that differs only in case or prefix therefore counts as a change.
                Dim current = Database.Table(c, "SELECT Squad FROM Employees WHERE Id=@id", "@id", id)
                If current.Rows.Count <> 1 Then Throw New ArgumentException("Employee not found.")
                Dim previousSquad = CStr(current.Rows(0)("Squad"))
                If Not String.Equals(previousSquad, squad, StringComparison.Ordinal) Then
                    Database.Execute(c, "UPDATE Employees SET Squad=@squad,UpdatedUtc=@now WHERE Id=@id",
                                     "@squad", squad, "@now", Database.NowUtc(), "@id", id)
                    Database.Audit(c, New Long?(s.Id), "AssignSquad", "Employee", id.ToString(), "Changed roster squad",
                                   previousSquad, squad)
                End If
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub
End Class
