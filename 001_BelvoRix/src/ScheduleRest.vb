Friend NotInheritable Class ScheduleRest
    Private Sub New()
    End Sub

    ''' <summary>
    ''' An Auto entry with any clock time, hours, leave, overtime or reason becomes Manual, so later
    ''' rest syncing leaves it alone. Only first-pair times clear IsOff; other data keeps whatever
    ''' IsOff it had.
    ''' </summary>
    Public Shared Sub RecordCallIn(rec As TimeEntryRecord)
        If rec.RestMode = "Auto" AndAlso
           (Not String.IsNullOrWhiteSpace(rec.In1) OrElse
            Not String.IsNullOrWhiteSpace(rec.Out1) OrElse
            Not String.IsNullOrWhiteSpace(rec.In2) OrElse
            Not String.IsNullOrWhiteSpace(rec.Out2) OrElse
            rec.NewWorkFormat OrElse
            rec.ManualTotal IsNot Nothing OrElse rec.WorkedHours > 0D OrElse rec.WorkPlusLeave <> 0D OrElse
            rec.OTLogged OrElse
            Not String.IsNullOrWhiteSpace(rec.Reason)) Then
            If Not String.IsNullOrWhiteSpace(rec.In1) OrElse Not String.IsNullOrWhiteSpace(rec.Out1) Then rec.IsOff = False
            rec.RestMode = "Manual"
        End If
    End Sub

    Public Shared Sub SyncPublished(c As Microsoft.Data.Sqlite.SqliteConnection, actor As Long, employeeId As Long, first As Date, last As Date)
        ' One row per published day in range, paired with each pay period containing it. IsRest is
        ' 1 when no published shift starts on that day (text compare against dayT00:00 to next
        ' dayT00:00) and the day is not blocked.
        Dim rows = Database.Table(c, "SELECT p.Id PeriodId,d.Day,CASE WHEN NOT EXISTS(SELECT 1 FROM WorkforcePublishedShifts s WHERE s.EmployeeId=d.EmployeeId AND s.StartAt>=d.Day||'T00:00' AND s.StartAt<date(d.Day,'+1 day')||'T00:00') AND NOT EXISTS(SELECT 1 FROM WorkforceBlockedDays b WHERE b.EmployeeId=d.EmployeeId AND b.Day=d.Day) THEN 1 ELSE 0 END IsRest FROM WorkforcePublishedDays d JOIN PayPeriods p ON d.Day BETWEEN p.StartDate AND p.EndDate WHERE d.EmployeeId=@e AND d.Day BETWEEN @a AND @b",
            "@e", employeeId, "@a", Database.Iso(first), "@b", Database.Iso(last))
        Dim changedSheets As New HashSet(Of Long)
        For Each row As DataRow In rows.Rows
            Dim periodId = CLng(row("PeriodId"))
            Dim shouldBeOff = CInt(row("IsRest"))
            Dim day = CStr(row("Day"))
            Dim sheet = Database.Table(c, "SELECT Id,Status FROM Timesheets WHERE EmployeeId=@e AND PeriodId=@p", "@e", employeeId, "@p", periodId)
            If sheet.Rows.Count = 0 Then
                ' No timesheet is created just to record a working day; only a rest day creates
                ' one, filled from the employee's title.
                If shouldBeOff = 0 Then Continue For
                Database.Execute(c, "INSERT INTO Timesheets(EmployeeId,PeriodId,PositionTitle) SELECT Id,@p,Title FROM Employees WHERE Id=@e", "@p", periodId, "@e", employeeId)
                sheet = Database.Table(c, "SELECT Id,Status FROM Timesheets WHERE EmployeeId=@e AND PeriodId=@p", "@e", employeeId, "@p", periodId)
            End If
            ' Only Draft or Rejected sheets are touched, and within them only days after
            ' ApprovedThrough. The SectionLock triggers would abort writes on or before that date.
            If CStr(sheet.Rows(0)("Status")) = "Draft" OrElse CStr(sheet.Rows(0)("Status")) = "Rejected" Then
                Dim timesheetId = CLng(sheet.Rows(0)("Id"))
                Dim approvedThrough = CStr(Database.Scalar(c, "SELECT ApprovedThrough FROM Timesheets WHERE Id=@id", "@id", timesheetId))
                If approvedThrough = "" OrElse String.CompareOrdinal(day, approvedThrough) > 0 Then
                    Dim existing = Database.Table(c, "SELECT IsOff FROM TimeEntries WHERE TimesheetId=@t AND WorkDate=@d", "@t", timesheetId, "@d", day)
                    ' Working days with no existing entry are skipped, so syncing never adds "Not
                    ' OFF" rows for days nobody entered.
                    If existing.Rows.Count <> 0 OrElse shouldBeOff <> 0 Then
                        ' The upsert inserts a new Auto row, or flips IsOff on an existing one
                        ' only when it is still Auto, differs, and every time, hours, leave,
                        ' overtime and text field is empty. When the WHERE fails, SQLite counts no
                        ' change, so nothing is audited.
                        If Database.Execute(c, "INSERT INTO TimeEntries(TimesheetId,WorkDate,IsOff,RestMode) VALUES(@t,@d,@off,'Auto') ON CONFLICT(TimesheetId,WorkDate) DO UPDATE SET IsOff=excluded.IsOff WHERE RestMode='Auto' AND IsOff<>excluded.IsOff AND COALESCE(In1,'')='' AND COALESCE(Out1,'')='' AND COALESCE(In2,'')='' AND COALESCE(Out2,'')='' AND ManualTotal IS NULL AND SourceTotal IS NULL AND WorkedHours=0 AND Vacation=0 AND Holiday=0 AND Sick=0 AND Personal=0 AND Comp=0 AND Corps=0 AND Bereavement=0 AND OtherHours=0 AND MilitaryLeave=0 AND ActualShiftHours IS NULL AND OTStart='' AND OTEnd='' AND OTLogged=0 AND Reason='' AND LegacyExtra=''",
                            "@t", timesheetId, "@d", day, "@off", shouldBeOff) <> 0 Then
                            changedSheets.Add(timesheetId)
                            ' The audit records the old state ("Not entered", "OFF" or "Not OFF")
                            ' against the new one.
                            Database.Audit(c, actor, "SyncScheduledRest", "Timesheet", timesheetId.ToString(), day, If(existing.Rows.Count = 0, "Not entered", If(CInt(existing.Rows(0)("IsOff")) = 1, "OFF", "Not OFF")), If(shouldBeOff = 1, "OFF", "Not OFF"))
                        End If
                    End If
                End If
            End If
        Next
        ' Revision is bumped once per changed sheet, however many of its days changed.
        For Each timesheetId In changedSheets
            Database.Execute(c, "UPDATE Timesheets SET Revision=Revision+1 WHERE Id=@id", "@id", timesheetId)
        Next
    End Sub

    ''' <summary>
    ''' Applies the same rest-day rule to in-memory records, querying only the span from the
    ''' earliest to the latest WorkDate; an empty list returns before any query.
    ''' </summary>
    Public Shared Sub Apply(c As Microsoft.Data.Sqlite.SqliteConnection, employeeId As Long, entries As IEnumerable(Of TimeEntryRecord))
        Dim list = entries.ToList()
        If list.Count = 0 Then Return
        Dim first = Database.Iso(list.Min(Function(r) r.WorkDate))
        Dim last = Database.Iso(list.Max(Function(r) r.WorkDate))
        Dim restDays = Database.Table(c, "SELECT p.Day FROM WorkforcePublishedDays p WHERE p.EmployeeId=@e AND p.Day BETWEEN @a AND @b AND NOT EXISTS(SELECT 1 FROM WorkforcePublishedShifts s WHERE s.EmployeeId=p.EmployeeId AND s.StartAt>=p.Day||'T00:00' AND s.StartAt<date(p.Day,'+1 day')||'T00:00') AND NOT EXISTS(SELECT 1 FROM WorkforceBlockedDays b WHERE b.EmployeeId=p.EmployeeId AND b.Day=p.Day)",
            "@e", employeeId, "@a", first, "@b", last)
        Dim rest = New HashSet(Of String)(restDays.AsEnumerable().Select(Function(r) CStr(r("Day"))), StringComparer.Ordinal)
        For Each rec In list
            RecordCallIn(rec)
            ' Each record goes through RecordCallIn first, so only records still Auto get IsOff. A
            ' day that is not a published rest day, including an unpublished one, gets False.
            If rec.RestMode = "Auto" Then rec.IsOff = rest.Contains(Database.Iso(rec.WorkDate))
        Next
    End Sub
End Class
