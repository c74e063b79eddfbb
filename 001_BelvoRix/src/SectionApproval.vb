Imports System.Globalization

Public NotInheritable Class SectionApproval
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Administrators always pass. Others need the SupervisorApprove permission, a linked employee,
    ''' a sheet that is not their own, and must be that sheet's recorded supervisor.
    ''' </summary>
    Public Shared Function CanApprove(s As UserSession, employeeId As Long, supervisorId As Long?) As Boolean
        If s Is Nothing Then Return False
        If s.Role = "Administrator" Then Return True
        Return Access.Can(s, "SupervisorApprove") AndAlso
            s.EmployeeId IsNot Nothing AndAlso s.EmployeeId.Value <> employeeId AndAlso
            supervisorId IsNot Nothing AndAlso supervisorId.Value = s.EmployeeId.Value
    End Function

    Public Shared Function CanUnapprove(s As UserSession, employeeId As Long, supervisorId As Long?, state As String, boundary As String) As Boolean
        If Not CanApprove(s, employeeId, supervisorId) Then Return False
        ' Command or payroll approval, or a non-Draft, non-Rejected sheet with no section
        ' boundary, can be reopened only by an administrator.
        If state = "CommandApproved" OrElse state = "PayrollApproved" OrElse
           (boundary = "" AndAlso state <> "Draft" AndAlso state <> "Rejected") Then
            Return s.Role = "Administrator"
        End If
        ' Other approvers may reopen only a section boundary on a Draft, Rejected or
        ' SupervisorApproved sheet; Draft with no boundary returns False.
        Return boundary <> "" AndAlso {"Draft", "Rejected", "SupervisorApproved"}.Contains(state)
    End Function

    Public Shared Function FirstEnd(info As DataRow) As Date
        Dim startDate = Date.ParseExact(CStr(info("StartDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim days = (Date.ParseExact(CStr(info("EndDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture) - startDate).Days + 1
        ' Days are counted inclusively. A 14-day period always splits at 7; otherwise SplitDays is
        ' used if shorter than the period, else half. For example, 10 days with SplitDays 12 gives
        ' 5, and the result is clamped to 1 through days, so SplitDays 0 ends on the start date.
        Dim firstDays = If(days = 14, 7, If(CInt(info("SplitDays")) < days, CInt(info("SplitDays")), Math.Max(1, days \ 2)))
        Return startDate.AddDays(Math.Min(days, Math.Max(1, firstDays)) - 1)
    End Function

    Public Shared Function Locked(through As String, day As Date) As Boolean
        ' ISO dates compare ordinally, so a day on or before the boundary is locked, matching the
        ' trigger checks.
        Return through <> "" AndAlso String.CompareOrdinal(Database.Iso(day), through) <= 0
    End Function

    Public Shared Function DisplayStatus(info As DataRow) As String
        Dim status = CStr(info("Status"))
        ' Tolerates rows without an ApprovedThrough column. A Draft or Rejected sheet with a
        ' boundary reports its partial approval instead of the raw status.
        Dim through = If(info.Table.Columns.Contains("ApprovedThrough"), Convert.ToString(info("ApprovedThrough"), CultureInfo.InvariantCulture), "")
        If through <> "" AndAlso (status = "Draft" OrElse status = "Rejected") Then
            Return "Approved through " & Date.ParseExact(through, "yyyy-MM-dd", CultureInfo.InvariantCulture).ToString("MM-dd-yyyy")
        End If
        Return status
    End Function

    ''' <summary>
    ''' IF NOT EXISTS lets this run repeatedly, but it never replaces an existing trigger of the
    ''' same name. RAISE(ABORT) cancels the offending statement.
    ''' </summary>
    Public Shared Sub InstallGuards(c As Microsoft.Data.Sqlite.SqliteConnection)
        Database.Execute(c,
            "CREATE TRIGGER IF NOT EXISTS SectionLockInsert BEFORE INSERT ON TimeEntries WHEN EXISTS(SELECT 1 FROM Timesheets t WHERE t.Id=NEW.TimesheetId AND t.ApprovedThrough<>'' AND NEW.WorkDate<=t.ApprovedThrough) BEGIN SELECT RAISE(ABORT,'Approved timesheet section is locked'); END")
        ' Checks both the old and new rows, so moving an entry out of, or into, a locked date is
        ' refused.
        Database.Execute(c,
            "CREATE TRIGGER IF NOT EXISTS SectionLockUpdate BEFORE UPDATE ON TimeEntries WHEN EXISTS(SELECT 1 FROM Timesheets t WHERE t.ApprovedThrough<>'' AND ((t.Id=OLD.TimesheetId AND OLD.WorkDate<=t.ApprovedThrough) OR (t.Id=NEW.TimesheetId AND NEW.WorkDate<=t.ApprovedThrough))) BEGIN SELECT RAISE(ABORT,'Approved timesheet section is locked'); END")
        Database.Execute(c,
            "CREATE TRIGGER IF NOT EXISTS SectionLockDelete BEFORE DELETE ON TimeEntries WHEN EXISTS(SELECT 1 FROM Timesheets t WHERE t.Id=OLD.TimesheetId AND t.ApprovedThrough<>'' AND OLD.WorkDate<=t.ApprovedThrough) BEGIN SELECT RAISE(ABORT,'Approved timesheet section is locked'); END")
        ' First-section hours lock once any section is approved. Second-section hours lock only
        ' when ApprovedThrough reaches the period's EndDate.
        Database.Execute(c,
            "CREATE TRIGGER IF NOT EXISTS SectionLockHours BEFORE UPDATE OF ScheduledFirst,ScheduledSecond ON Timesheets WHEN OLD.ApprovedThrough<>'' AND (NEW.ScheduledFirst<>OLD.ScheduledFirst OR (OLD.ApprovedThrough>=(SELECT EndDate FROM PayPeriods WHERE Id=OLD.PeriodId) AND NEW.ScheduledSecond<>OLD.ScheduledSecond)) BEGIN SELECT RAISE(ABORT,'Approved scheduled hours are locked'); END")
    End Sub
End Class
