Imports System.Reflection
Imports Microsoft.Data.Sqlite

''' <summary>Schedule, open shifts and notices, through the stores as the Schedule page calls them.</summary>
Public Class ScheduleTests
    ''' <summary>
    ''' These fields are filled in the constructor. xUnit builds a new instance for each test, so
    ''' each test gets its own administrator, employee and pay period.
    ''' </summary>
    Private ReadOnly admin As UserSession
    Private ReadOnly employee As Long
    Private ReadOnly period As DataRow
    Private ReadOnly first As Date

    Public Sub New()
        admin = TestDatabase.Administrator()
        employee = TestDatabase.AddEmployee(admin, "401", "Casey", "Morgan", email:="casey.morgan@agency.example")
        ' The period is the one holding today. first is its StartDate, parsed as yyyy-MM-dd with
        ' the invariant culture so the machine's culture cannot change it.
        period = StoreTime.PeriodForDate(Date.Today)
        first = Date.ParseExact(CStr(period("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
    End Sub

    Private Function LastDay() As Date
        Return Date.ParseExact(CStr(period("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub ShiftsAreSavedAsDraftsAndOverlapsAreRefused()
        ' The batch saves 0600–1800 shifts on the period's first two days, and both come back with
        ' the status Draft.
        WorkforceStore.SaveShiftBatch(admin, 0, employee, {first, first.AddDays(1)}, "0600", "1800", "Patrol Day", "", "Auto")
        Dim drafts = WorkforceStore.Shifts(admin, employee, first, first.AddDays(1))
        Assert.Equal(2, drafts.Rows.Count)
        Assert.All(drafts.AsEnumerable(), Sub(r) Assert.Equal("Draft", r("Status")))
        ' 1700–2300 on the first day overlaps the 0600–1800 shift there. The refusal arrives as a
        ' SqliteException whose message holds "overlaps".
        Dim clash = Assert.Throws(Of SqliteException)(Sub() WorkforceStore.SaveShift(admin, 0, employee, first, "1700", "2300", "Evening"))
        Assert.Contains("overlaps", clash.Message)
        ' An overnight shift ending before the next day's start is not an overlap.
        WorkforceStore.SaveShift(admin, 0, employee, first.AddDays(2), "1900", "0500", "Night")
        Assert.Equal(3, WorkforceStore.Shifts(admin, employee, first, first.AddDays(3)).Rows.Count)
        ' The shift editor's "This week" picks the 7-day block holding its day; Escape cancels it.
        Using editor As New ShiftEditor(Nothing, first.AddDays(10), "Casey Morgan", first, 28, True)
            editor.Show()
            DialogWatch.Click(editor, "This week")
            Assert.Equal(Enumerable.Range(7, 7).Select(Function(d) first.AddDays(d)), editor.SelectedDates)
            ' The CancelButton's DialogResult being Cancel is what lets Escape close the editor as
            ' a cancel.
            Assert.Equal("Cancel", editor.CancelButton?.DialogResult.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub AllDayStatusAndApprovedLeaveBlockShifts()
        ' An all-day "Academy" status on day 3 makes the database refuse a shift that day with a
        ' message holding "Approved leave". Removing the status allows the shift.
        WorkforceStore.SetDayStatus(admin, employee, first.AddDays(3), first.AddDays(3), "Academy")
        Dim blocked = Assert.Throws(Of SqliteException)(Sub() WorkforceStore.SaveShift(admin, 0, employee, first.AddDays(3), "0600", "1800", "Patrol Day"))
        Assert.Contains("Approved leave", blocked.Message)
        WorkforceStore.RemoveDayStatus(admin, employee, first.AddDays(3))
        WorkforceStore.SaveShift(admin, 0, employee, first.AddDays(3), "0600", "1800", "Patrol Day")
    End Sub

    <Fact>
    Public Sub PublishCoversExactlyOnePayPeriodAndTellsTheEmployee()
        Dim login = TestDatabase.SignIn(admin, "casey", "Employee", employee)
        WorkforceStore.SaveShiftBatch(admin, 0, employee, {first, first.AddDays(1)}, "0600", "1800", "Patrol Day", "", "Auto")
        ' Publish accepts only the whole period. first to first+13 is refused, while first to
        ' LastDay publishes and returns the two drafts.
        Assert.Throws(Of ArgumentException)(Function() WorkforceStore.Publish(admin, first, first.AddDays(13)))
        Assert.Equal(2, WorkforceStore.Publish(admin, first, LastDay()))
        ' The employee's own session sees both published shifts.
        Assert.Equal(2, WorkforceStore.Shifts(login, employee, first, LastDay(), True).Rows.Count)
        Dim notices = CommunicationStore.Notifications(login, True, "Schedule")
        Assert.Equal(1, notices.Rows.Count)
        Using scope = Database.OpenScope()
            ' Publishing queues one pending schedule mail for the employee, carrying a period
            ' start.
            Assert.Equal(1L, Database.Scalar(scope.Connection, "SELECT COUNT(*) FROM ScheduleMailOutbox WHERE EmployeeId=@e AND PeriodStart<>'' AND Status='Pending'", "@e", employee))
        End Using
    End Sub

    <Fact>
    Public Sub CopyPreviousWeekSkipsShiftsThatWouldOverlap()
        WorkforceStore.SaveShiftBatch(admin, 0, employee, {first, first.AddDays(1)}, "0600", "1800", "Patrol Day", "", "Auto")
        WorkforceStore.SaveShift(admin, 0, employee, first.AddDays(8), "1000", "1400", "Court")
        ' Copying into the week at first+7 brings the shifts of first and first+1 to first+7 and
        ' first+8. The one on first+8 overlaps the 1000–1400 Court shift and is skipped, leaving
        ' Court plus one copy.
        Dim message = WorkforceStore.CopyPreviousWeek(admin, first.AddDays(7))
        Assert.StartsWith("1 draft shifts created; 1 skipped", message)
        Assert.Equal(2, WorkforceStore.Shifts(admin, employee, first.AddDays(7), first.AddDays(13)).Rows.Count)
    End Sub

    <Fact>
    Public Sub SchedulePageShowsNoticesAndOpenShiftsOnTheirDays()
        CoverageStore.AddEvent(admin, first.AddDays(2), "Range day", "Qualification")
        CoverageStore.AddOpen(admin, first.AddDays(4), "0700", "1500", "Court security", "", "", "Auto")
        Using watch As New DialogWatch(), page As New PlannerPage(admin)
            page.ResumeWorkspace()
            Dim grid = CType(GetType(PlannerPage).GetField("grid", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(page), DataGridView)
            ' Rows are found by the text of their first cell, so the test does not depend on row
            ' order.
            Dim noticeRow = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) Convert.ToString(r.Cells(0).Value).Contains("Notices / events"))
            Dim openRow = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) Convert.ToString(r.Cells(0).Value).Contains("Open shifts"))
            Assert.StartsWith("Range day", Convert.ToString(noticeRow.Cells(3).Value))
            Assert.True(String.IsNullOrEmpty(Convert.ToString(noticeRow.Cells(4).Value)))
            ' The open shift runs 0700–1500, which is 8 hours, and the cell shows its count and
            ' its hours together.
            Assert.Equal("1 open • 8h", Convert.ToString(openRow.Cells(5).Value))
            Assert.Contains(grid.Rows.Cast(Of DataGridViewRow)(), Function(r) Convert.ToString(r.Cells(0).Value).Contains("Morgan"))
            Assert.Empty(watch.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub PaletteTileReadsBackFromItsDragTextAndForeignTextIsRefused()
        ' ReadTile and EncodeTile are private and shared, so the test reaches them through
        ' reflection.
        Dim method = Function(name As String) GetType(PlannerPage).GetMethod(name, BindingFlags.Static Or BindingFlags.NonPublic)
        Dim read = Function(text As String) CType(method("ReadTile").Invoke(Nothing, {New DataObject(DataFormats.UnicodeText, text)}), ShiftTile)
        ' Notes contains a "|" on purpose. The encoding must still read back the label, start and
        ' notes intact.
        Dim dragged = CStr(method("EncodeTile").Invoke(Nothing, {New ShiftTile With {.Label = "Patrol • Night", .StartText = "1800", .EndText = "0600", .Notes = "Bring radio | keys"}}))
        Dim tile = read(dragged)
        Assert.Equal("Patrol • Night", tile.Label)
        Assert.Equal("1800", tile.StartText)
        Assert.Equal("Bring radio | keys", tile.Notes)
        Assert.Null(read("Patrol 0600-1800"))
        ' The encoded text holds Auto between bars. Putting an unknown value there makes ReadTile
        ' return Nothing, just as it does for plain text that is not a tile.
        Assert.Null(read(dragged.Replace("|Auto|", "|Plaid|")))
    End Sub
End Class
