Imports System.Globalization
Imports Microsoft.Data.Sqlite
' Presentation-neutral payroll calculations and settings services. These do not
' replace audited save/approval workflows; they aggregate verified rows for review.
Public NotInheritable Class PayrollReview
    ''' <summary>
    ''' Builds one summary row per pay half. Each half's potential overtime counts worked hours
    ''' only, so leave never pushes a half over the threshold. For example, with a threshold of 80
    ''' and 86.5 worked hours plus 8 leave hours, the half shows 6.5.
    ''' </summary>
    Public Shared Function SplitTable(ByVal info As DataRow, ByVal entries As IEnumerable(Of TimeEntryRecord)) As DataTable
        Dim start = Date.ParseExact(CStr(info("StartDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        ' The split falls SplitDays after the start date. With SplitDays 7, days 0 to 6 form the
        ' first half and day 7 onward the second.
        Dim splitDate = start.AddDays(CInt(info("SplitDays")))
        Dim t As New DataTable()
        t.Columns.Add("Pay half", GetType(String))
        For Each c In {"Worked", "Leave / other", "Total coded", "Scheduled", "Review threshold", "Potential OT"}
            t.Columns.Add(c, GetType(Decimal))
        Next
        Dim threshold = CDec(info("OTThreshold"))
        Dim [single] = BiweeklyPeriods.IsSingle(info)
        ' A single biweekly period ignores SplitDays and keeps only entries dated before start
        ' plus 14 days in its one row.
        If [single] Then splitDate = start.AddDays(14)
        ' The loop runs once for a single period and twice otherwise, with i selecting the half.
        For i = 0 To If([single], 0, 1)
            ' The first half takes dates strictly before the split and the second half takes dates
            ' on or after it, so no entry is counted in both halves.
            Dim half = entries.Where(Function(r) If(i = 0, r.WorkDate < splitDate, r.WorkDate >= splitDate)).ToList()
            Dim worked = half.Sum(Function(r) r.WorkedHours)
            Dim total = half.Sum(Function(r) r.WorkPlusLeave)
            ' Leave / other is derived as total minus worked. A single-period row takes its
            ' scheduled hours from ScheduledFirst, because i is 0.
            t.Rows.Add(If([single], "Biweekly pay", If(i = 0, "First pay", "Second pay")), worked, total - worked, total, CDec(info(If(i = 0, "ScheduledFirst", "ScheduledSecond"))), threshold, Math.Max(0D, worked - threshold))
        Next
        Return t
    End Function
    ''' <summary>
    ''' Requires the ViewPay permission. Emits one row per stored time entry, with the applicable
    ''' hourly rate, its base value and review flags.
    ''' </summary>
    Public Shared Function DailyTable(ByVal s As UserSession, ByVal empId As Long, ByVal periodId As Long) As DataTable
        If Not Access.Can(s, "ViewPay") Then Throw New UnauthorizedAccessException()
        Dim rows = StoreTime.Rows(s, empId, periodId)
        Dim pay = StoreHR.PayRows(s, empId)
        Dim t As New DataTable()
        t.Columns.Add("Date", GetType(String))
        For Each c In {"Worked", "Leave / other", "Total coded", "Hourly rate", "Base work value"}
            t.Columns.Add(c, GetType(Decimal))
        Next
        t.Columns.Add("Review", GetType(String))
        For Each e In rows
            Dim flags As New List(Of String)
            ' Takes the first pay row whose effective date is on or before the work date. Ordinal
            ' comparison of yyyy-MM-dd strings matches date order, so the order PayRows returns
            ' decides which rate wins when several rows qualify.
            Dim p = pay.AsEnumerable().FirstOrDefault(Function(r) String.CompareOrdinal(CStr(r("EffectiveDate")), Database.Iso(e.WorkDate)) <= 0)
            Dim rate As Object = DBNull.Value, pv As Object = DBNull.Value
            If p IsNot Nothing AndAlso CStr(p("PayType")) = "Hourly" Then
                ' The value is rounded to cents with midpoints going away from zero, e.g. 0.5
                ' hours at 10.01 gives 5.005, which becomes 5.01.
                rate = CDec(p("Amount")) : pv = Decimal.Round(e.WorkedHours * CDec(rate), 2, MidpointRounding.AwayFromZero)
            ElseIf e.WorkedHours > 0 Then
                ' Only days with worked hours are flagged. With no pay row the flag is RATE
                ' MISSING; any non-Hourly pay type gets the salary flag whatever its actual type
                ' string is.
                flags.Add(If(p Is Nothing, "RATE MISSING", "SALARY - manual review"))
            End If
            ' A lone punch in a pair triggers the flag, since the <> compares two emptiness tests.
            ' New-format entries check only the OT start/end pair; old-format entries check both
            ' in/out pairs.
            If If(e.NewWorkFormat, (e.OTStart = "") <> (e.OTEnd = ""), (e.In1 = "") <> (e.Out1 = "") OrElse (e.In2 = "") <> (e.Out2 = "")) Then flags.Add("CHECK PUNCH")
            ' Exactly 24 coded hours passes; only totals above 24 are flagged.
            If e.WorkPlusLeave > 24D Then flags.Add("OVER 24 CODED HOURS")
            If Not e.NewWorkFormat AndAlso e.ManualTotal IsNot Nothing Then flags.Add("MANUAL OVERRIDE")
            If Not e.NewWorkFormat AndAlso e.WorkedHours > 0D AndAlso e.In1 = "" AndAlso e.In2 = "" Then flags.Add("WORK WITHOUT PUNCHES")
            ' Rate and value stay DBNull for non-hourly or unmatched days, so those cells stay
            ' empty rather than zero. With no flags the review text is an empty string.
            t.Rows.Add(Database.Iso(e.WorkDate), e.WorkedHours, e.WorkPlusLeave - e.WorkedHours, e.WorkPlusLeave, rate, pv, String.Join("; ", flags))
        Next
        Return t
    End Function
    ''' <summary>
    ''' Projects each leave category across the whole pay cycle. The projection starts from a
    ''' verified opening baseline and adds non-voided ledger deltas, then subtracts this sheet's
    ''' usage. Amounts are shown in hours, except Personal, which is shown in days.
    ''' </summary>
    Public Shared Function LeaveProjection(ByVal s As UserSession, ByVal empId As Long, ByVal periodId As Long, ByVal entries As IEnumerable(Of TimeEntryRecord)) As DataTable
        Dim period = StoreTime.SheetInfo(s, empId, periodId)
        Dim t As New DataTable()
        t.Columns.Add("Category", GetType(String)) : t.Columns.Add("Unit", GetType(String))
        For Each c In {"Opening at cycle", "Ledger before this sheet", "This cycle used", "Projected remaining", "Pending scheduled net"}
            t.Columns.Add(c, GetType(Decimal))
        Next
        t.Columns.Add("Review", GetType(String))
        Dim cycleStart = CStr(period("StartDate")), cycleEnd = CStr(period("EndDate")), sheetId = CLng(period("SheetId"))
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            For Each cat In {"Vacation", "Holiday", "Sick", "Personal", "Comp", "Bereavement", "Corps", "Military Leave", "Other"}
                ' Only the first opening row for a category is used.
                Dim op = Database.Table(c, "SELECT AsOfDate,OpeningHours FROM LeaveOpening WHERE EmployeeId=@e AND Category=@cat", "@e", empId, "@cat", cat)
                ' Without a baseline, the balance starts at zero from the earliest possible date,
                ' so the whole ledger counts; the row is still flagged.
                Dim baseDate = "0001-01-01" : Dim baseHours = 0D : Dim flag = ""
                If op.Rows.Count > 0 Then
                    baseDate = CStr(op.Rows(0)("AsOfDate")) : baseHours = CDec(op.Rows(0)("OpeningHours"))
                Else
                    flag = "NO VERIFIED BASELINE"
                End If
                ' Personal leave is converted to days, e.g. 16 hours at 8 per day gives 2 days.
                ' SetPolicy rejects zero or negative day hours.
                Dim hoursPerDay = If(cat = "Personal", CDec(period("PersonalDayHours")), 1D)
                ' The Other category always sums to zero, because LeaveHours has no case for it.
                Dim usedInSheet = entries.Sum(Function(r) LeaveHours(r, cat))
                ' Credits add and every other action subtracts, within the cycle's inclusive
                ' dates. This figure is reported only and never enters Projected remaining.
                Dim pendingScheduled = CDec(Database.Scalar(c, "SELECT COALESCE(SUM(CASE WHEN Action='Credit' THEN Hours ELSE -Hours END),0) FROM ScheduledLeave WHERE EmployeeId=@e AND Category=@cat AND EffectiveDate>=@a AND EffectiveDate<=@b AND Status='Scheduled'", "@e", empId, "@cat", cat, "@a", cycleStart, "@b", cycleEnd))
                ' When the baseline is dated after the cycle start, the balances can't be
                ' anchored. Only usage and pending amounts are shown.
                If String.CompareOrdinal(baseDate, cycleStart) > 0 Then
                    t.Rows.Add(cat, If(cat = "Personal", "days", "hours"), DBNull.Value, DBNull.Value, usedInSheet / hoursPerDay, DBNull.Value, pendingScheduled / hoursPerDay, "BASELINE AFTER CYCLE START")
                    Continue For
                End If
                ' This is the balance just before the cycle: the baseline plus entries from the
                ' baseline date up to, but not including, the cycle start.
                Dim beforePeriod = baseHours + CDec(Database.Scalar(c, "SELECT COALESCE(SUM(HoursDelta),0) FROM LeaveTransactions WHERE VoidedUtc='' AND EmployeeId=@e AND Category=@cat AND EffectiveDate>=@base AND EffectiveDate<@start", "@e", empId, "@cat", cat, "@base", baseDate, "@start", cycleStart))
                ' Ledger rows posted from this sheet's own time entries are excluded, so the
                ' sheet's usage is subtracted once through usedInSheet. For example, a baseline of
                ' 40 plus an 8-hour accrual, with 8 hours already posted from this sheet, gives 48
                ' here and 40 remaining.
                Dim afterOpen = baseHours + CDec(Database.Scalar(c, "SELECT COALESCE(SUM(HoursDelta),0) FROM LeaveTransactions WHERE VoidedUtc='' AND EmployeeId=@e AND Category=@cat AND EffectiveDate>=@base AND EffectiveDate<=@end AND NOT (SourceType='TimeEntry' AND SourceId IN (SELECT CAST(Id AS TEXT) FROM TimeEntries WHERE TimesheetId=@sheet))", "@e", empId, "@cat", cat, "@base", baseDate, "@end", cycleEnd, "@sheet", sheetId))
                Dim remaining = afterOpen - usedInSheet
                ' NEGATIVE is appended to any baseline flag rather than replacing it.
                If remaining < 0 Then flag = If(flag = "", "NEGATIVE", flag & "; NEGATIVE")
                ' Rounding to three decimals happens after the division into days.
                t.Rows.Add(cat, If(cat = "Personal", "days", "hours"), Decimal.Round(beforePeriod / hoursPerDay, 3), Decimal.Round(afterOpen / hoursPerDay, 3), Decimal.Round(usedInSheet / hoursPerDay, 3), Decimal.Round(remaining / hoursPerDay, 3), Decimal.Round(pendingScheduled / hoursPerDay, 3), flag)
            Next
        End Using
        Return t
    End Function
    ''' <summary>
    ''' Shows balances as of today rather than at cycle end. The same exclusion of this sheet's
    ''' ledger rows is applied, and usage comes from the passed-in entries.
    ''' </summary>
    Public Shared Function ActiveLeavePreview(ByVal s As UserSession, ByVal empId As Long, ByVal periodId As Long, ByVal entries As IEnumerable(Of TimeEntryRecord)) As DataTable
        Dim period = StoreTime.SheetInfo(s, empId, periodId)
        Dim t As New DataTable()
        t.Columns.Add("Category", GetType(String))
        For Each c In {"Before", "Used", "Remaining"} : t.Columns.Add(c, GetType(Decimal)) : Next
        t.Columns.Add("Review", GetType(String))
        Dim today = Database.Iso(Date.Today)
        Dim sheetEntries = entries.ToList()
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            ' The inline category list guarantees a row per category even when there is no opening
            ' or ledger data. The LEFT JOINs then give BeforeHours as the opening plus non-voided
            ' deltas from the opening date through today.
            Dim rows = Database.Table(c, "WITH cats(Category) AS (VALUES ('Vacation'),('Holiday'),('Sick'),('Personal'),('Comp'),('Bereavement'),('Corps'),('Military Leave'),('Other')) SELECT cats.Category, o.AsOfDate, COALESCE(o.OpeningHours,0) + COALESCE(SUM(t.HoursDelta),0) AS BeforeHours FROM cats LEFT JOIN LeaveOpening o ON o.EmployeeId=@e AND o.Category=cats.Category LEFT JOIN LeaveTransactions t ON t.EmployeeId=@e AND t.Category=cats.Category AND t.VoidedUtc='' AND t.EffectiveDate>=COALESCE(o.AsOfDate,'0001-01-01') AND t.EffectiveDate<=@today AND NOT (t.SourceType='TimeEntry' AND t.SourceId IN (SELECT CAST(Id AS TEXT) FROM TimeEntries WHERE TimesheetId=@sheet)) GROUP BY cats.Category,o.AsOfDate,o.OpeningHours", "@e", empId, "@today", today, "@sheet", CLng(period("SheetId")))
            For Each r As DataRow In rows.Rows
                Dim cat = CStr(r("Category"))
                Dim used = sheetEntries.Sum(Function(e) LeaveHours(e, cat))
                Dim flag = If(r.IsNull("AsOfDate"), "Unverified opening balance", "")
                Dim opening = If(r.IsNull("AsOfDate"), "0001-01-01", Convert.ToString(r("AsOfDate"), CultureInfo.InvariantCulture))
                ' A future-dated opening leaves Before and Remaining empty and reports usage only.
                If String.CompareOrdinal(opening, today) > 0 Then
                    t.Rows.Add(cat, DBNull.Value, used, DBNull.Value, "Opening balance is future-dated") : Continue For
                End If
                Dim before = CDec(r("BeforeHours"))
                ' If the sheet uses this category on a date before the opening, that usage isn't
                ' covered by the baseline, so no remaining balance is computed.
                If sheetEntries.Any(Function(e) LeaveHours(e, cat) <> 0D AndAlso String.CompareOrdinal(Database.Iso(e.WorkDate), opening) < 0) Then
                    t.Rows.Add(cat, before, used, DBNull.Value, "Sheet usage predates opening balance; review with HR") : Continue For
                End If
                Dim remaining = before - used
                ' Remaining below zero adds an insufficiency note, which is appended to any
                ' opening flag.
                If remaining < 0 Then flag = If(flag = "", "Insufficient balance", flag & "; insufficient balance")
                t.Rows.Add(cat, before, used, remaining, flag)
            Next
        End Using
        Return t
    End Function
    ''' <summary>
    ''' Produces printable balances for four categories. Section 1 is the balance after leave used
    ''' through the first section's end. Section 2 also subtracts later usage, but only once the
    ''' sheet is locked; otherwise it repeats Section 1.
    ''' </summary>
    Public Shared Function PrintLeaveBalances(ByVal s As UserSession, ByVal empId As Long, ByVal periodId As Long, ByVal entries As IEnumerable(Of TimeEntryRecord)) As DataTable
        Dim period = StoreTime.SheetInfo(s, empId, periodId)
        Dim firstEnd = SectionApproval.FirstEnd(period)
        Dim periodEnd = Date.ParseExact(CStr(period("EndDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim periodStart = Date.ParseExact(CStr(period("StartDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        ' The sheet counts as locked when SectionApproval.Locked reports true for ApprovedThrough
        ' against the period end, or when the status is one of the three approved states.
        Dim locked = SectionApproval.Locked(CStr(period("ApprovedThrough")), periodEnd) OrElse
            {"SupervisorApproved", "CommandApproved", "PayrollApproved"}.Contains(CStr(period("Status")))
        ' Entries outside the period's inclusive start and end dates are ignored.
        Dim sheetEntries = entries.Where(Function(e) e.WorkDate >= periodStart AndAlso e.WorkDate <= periodEnd).ToList()
        Dim today = Database.Iso(Date.Today)
        Dim t As New DataTable()
        t.Columns.Add("Category", GetType(String))
        t.Columns.Add("Section 1", GetType(Decimal))
        t.Columns.Add("Section 2", GetType(Decimal))
        t.Columns.Add("Marker", GetType(String))
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            ' Unlike the preview, an opening dated after today is dropped by the join itself, so
            ' that category is treated as having no opening and is marked with *.
            Dim rows = Database.Table(c, "WITH cats(Category) AS (VALUES ('Vacation'),('Holiday'),('Sick'),('Personal')) SELECT cats.Category,o.AsOfDate,COALESCE(o.OpeningHours,0)+COALESCE(SUM(t.HoursDelta),0) AS BeforeHours FROM cats LEFT JOIN LeaveOpening o ON o.EmployeeId=@e AND o.Category=cats.Category AND o.AsOfDate<=@today LEFT JOIN LeaveTransactions t ON t.EmployeeId=@e AND t.Category=cats.Category AND t.VoidedUtc='' AND t.EffectiveDate>=COALESCE(o.AsOfDate,'0001-01-01') AND t.EffectiveDate<=@today AND NOT (t.SourceType='TimeEntry' AND t.SourceId IN (SELECT CAST(Id AS TEXT) FROM TimeEntries WHERE TimesheetId=@sheet)) GROUP BY cats.Category,o.AsOfDate,o.OpeningHours", "@e", empId, "@today", today, "@sheet", CLng(period("SheetId")))
            For Each r As DataRow In rows.Rows
                Dim cat = CStr(r("Category"))
                Dim opening = If(r.IsNull("AsOfDate"), "0001-01-01", CStr(r("AsOfDate")))
                Dim marker = If(r.IsNull("AsOfDate"), "*", "")
                Dim category = cat
                ' Only entries on or after the opening date are subtracted; earlier usage is
                ' signalled by # instead.
                Dim rawRows = sheetEntries.Where(Function(e) String.CompareOrdinal(Database.Iso(e.WorkDate), opening) >= 0).ToList()
                ' A row can't carry both marks. With no opening the date falls back to the
                ' earliest possible value, and no entry can precede it.
                If sheetEntries.Any(Function(e) LeaveHours(e, category) <> 0D AndAlso String.CompareOrdinal(Database.Iso(e.WorkDate), opening) < 0) Then marker &= "#"
                Dim before = CDec(r("BeforeHours"))
                ' Example: Before 40, with 8 hours in section one and 4 in section two, gives
                ' Section 1 of 32. Section 2 is 28 when locked and 32 when not.
                Dim s1 = before - rawRows.Where(Function(e) e.WorkDate <= firstEnd).Sum(Function(e) LeaveHours(e, category))
                Dim s2 = s1
                If locked Then s2 = s2 - rawRows.Where(Function(e) e.WorkDate > firstEnd).Sum(Function(e) LeaveHours(e, category))
                t.Rows.Add(cat, s1, s2, marker)
            Next
        End Using
        Return t
    End Function
    ''' <summary>
    ''' Maps a category name to the matching field of an entry. Any unlisted name, including Other,
    ''' yields zero.
    ''' </summary>
    Private Shared Function LeaveHours(ByVal r As TimeEntryRecord, ByVal category As String) As Decimal
        Select Case category
            Case "Vacation"
                Return r.Vacation
            Case "Holiday"
                Return r.Holiday
            Case "Sick"
                Return r.Sick
            Case "Personal"
                Return r.Personal
            Case "Comp"
                Return r.Comp
            Case "Bereavement"
                Return r.Bereavement
            Case "Military Leave"
                Return r.MilitaryLeave
            Case "Corps"
                Return r.Corps
            Case Else
                Return 0D
        End Select
    End Function
    ''' <summary>
    ''' Requires ManagePeriods. Changes a period's split, overtime threshold and personal-day hours,
    ''' checks them against the cycle, and audits the change atomically.
    ''' </summary>
    Public Shared Sub SetPolicy(ByVal s As UserSession, ByVal periodId As Long, ByVal split As Integer, ByVal threshold As Decimal, ByVal dayHours As Decimal)
        If Not Access.Can(s, "ManagePeriods") Then Throw New UnauthorizedAccessException()
        ' Accepted ranges are a split of 1 to 36 days, a threshold of 0 to 336 hours, and day
        ' hours above 0 up to 24.
        If split < 1 OrElse split > 36 OrElse threshold < 0D OrElse threshold > 336D OrElse dayHours <= 0D OrElse dayHours > 24D Then Throw New ArgumentException("Invalid review settings.")
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            ' BEGIN IMMEDIATE takes SQLite's write lock before the checks, so no other writer can
            ' lock a timesheet between the check and the update.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' Rows(0) throws when the period doesn't exist; the Catch rolls back and rethrows.
                Dim period = Database.Table(c, "SELECT * FROM PayPeriods WHERE Id=@p", "@p", periodId).Rows(0)
                ' A single period, or a cycle whose end is 27 days after its start (28 days
                ' inclusive), only accepts a split of 14.
                If BiweeklyPeriods.IsSingle(period) OrElse (Date.ParseExact(CStr(period("EndDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture) - Date.ParseExact(CStr(period("StartDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)).Days = 27 Then
                    If split <> 14 Then Throw New ArgumentException("Standard pay cycles require 14-day pay intervals.")
                End If
                ' The split can't exceed the inclusive cycle length, e.g. 28 for a start-to-end
                ' span of 27 days.
                If split > (Date.ParseExact(CStr(period("EndDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture) - Date.ParseExact(CStr(period("StartDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)).Days + 1 Then Throw New ArgumentException("Split exceeds cycle length.")
                ' Any sheet past Draft/Rejected, or with a non-empty ApprovedThrough, blocks the
                ' change for the whole period.
                If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Timesheets WHERE PeriodId=@p AND (Status NOT IN ('Draft','Rejected') OR ApprovedThrough<>'')", "@p", periodId)) > 0 Then Throw New InvalidOperationException("Cannot change settings for a period containing locked timesheets.")
                Database.Execute(c, "UPDATE PayPeriods SET SplitDays=@s,OTThreshold=@t,PersonalDayHours=@h WHERE Id=@p", "@s", split, "@t", threshold, "@h", dayHours, "@p", periodId)
                ' Every timesheet in the period gets its Revision incremented along with the
                ' settings change.
                Database.Execute(c, "UPDATE Timesheets SET Revision=Revision+1 WHERE PeriodId=@p", "@p", periodId)
                ' Old and new values are recorded as split/threshold/dayHours. The old values come
                ' from the row read before the update.
                Database.Audit(c, s.Id, "PeriodPolicy", "PayPeriod", periodId.ToString(), "Review settings updated", $"{period("SplitDays")}/{period("OTThreshold")}/{period("PersonalDayHours")}", $"{split}/{threshold}/{dayHours}")
                Database.Execute(c, "COMMIT")
            Catch
                ' The transaction is rolled back before the original exception is rethrown, so a
                ' failed check leaves the period unchanged.
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
End Class
