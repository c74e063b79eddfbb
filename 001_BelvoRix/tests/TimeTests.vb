Imports System.Reflection

''' <summary>Timesheet, time clock, benefits, time off and pay periods, through the stores as their pages call them.</summary>
Public Class TimeTests
    Private ReadOnly admin As UserSession
    Private ReadOnly employee As Long
    Private ReadOnly period As Long
    ''' <summary>
    ''' This is the start date of that pay period, and the first section is its first 14 dates.
    ''' </summary>
    Private ReadOnly first As Date

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from a fresh database with
    ''' one employee, DSN 701, and the pay period that contains today.
    ''' </summary>
    Public Sub New()
        admin = TestDatabase.Administrator()
        employee = TestDatabase.AddEmployee(admin, "701", "Riley", "Hart")
        Dim row = StoreTime.PeriodForDate(Date.Today)
        period = CLng(row("Id"))
        first = Date.ParseExact(CStr(row("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>Every date of the first section worked 0700–1500, so section 1 can be approved.</summary>
    Private Function FillFirstSection() As List(Of TimeEntryRecord)
        Dim rows = StoreTime.Rows(admin, employee, period)
        ' Dates from first through first + 13 form section 1, and each gets 0700–1500, which is 8
        ' hours.
        For Each entry In rows.Where(Function(r) r.WorkDate < first.AddDays(14))
            entry.In1 = "0700" : entry.Out1 = "1500"
        Next
        StoreTime.SaveRows(admin, employee, period, rows, 80D, 80D, Nothing, True)
        ' The sheet is read again so that values the store computes on save, such as WorkedHours,
        ' are the ones returned.
        Return StoreTime.Rows(admin, employee, period)
    End Function

    <Fact>
    Public Sub TimesheetPageLoadsASheetAndSavesHours()
        Using watch As New DialogWatch(), page As New TimesheetPage(admin)
            ' The private status label is read by reflection, so renaming that field breaks this
            ' test.
            Dim status = CType(GetType(TimesheetPage).GetField("status", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(page), Label)
            Assert.DoesNotContain("LOAD FAILED", status.Text)
            Assert.Empty(watch.Seen)
        End Using
        Dim saved = FillFirstSection()
        Assert.Equal(8D, saved.Single(Function(r) r.WorkDate = first).WorkedHours)
        ' TimeMath.Compute must reach the same 8 hours the store saved for 0700 to 1500.
        Assert.Equal(8D, TimeMath.Compute(saved.Single(Function(r) r.WorkDate = first)))
    End Sub

    <Fact>
    Public Sub SectionsAreApprovedInOrderAndLockTheirDates()
        FillFirstSection()
        Dim info = StoreTime.SheetInfo(admin, employee, period)
        StoreTime.ApproveNextSection(admin, employee, period, CInt(info("Revision")))
        info = StoreTime.SheetInfo(admin, employee, period)
        ' Approving section 1 sets ApprovedThrough to first + 13, the last of its 14 dates.
        Assert.Equal(Database.Iso(first.AddDays(13)), info("ApprovedThrough"))
        ' An approved date can no longer be changed.
        Dim rows = StoreTime.Rows(admin, employee, period)
        rows.Single(Function(r) r.WorkDate = first).Out1 = "1700"
        ' Out1 was moved on an approved date, so the save must throw.
        Assert.ThrowsAny(Of Exception)(Sub() StoreTime.SaveRows(admin, employee, period, rows, 80D, 80D, CInt(info("Revision")), True))
        ' Only the latest approved section can be reversed.
        Assert.ThrowsAny(Of Exception)(Sub() StoreTime.UnapproveSection(admin, employee, period, 2, CInt(info("Revision")), "Wrong section"))
        StoreTime.UnapproveSection(admin, employee, period, 1, CInt(info("Revision")), "Corrected dates")
        ' With no section approved, ApprovedThrough reads as an empty string.
        Assert.Equal("", StoreTime.SheetInfo(admin, employee, period)("ApprovedThrough"))
    End Sub

    <Fact>
    Public Sub ExcelExportImportsBackIntoTheSameSheet()
        Dim rows = FillFirstSection()
        ' OTLogged is set on one day to show that the flag survives the round trip.
        rows.Single(Function(r) r.WorkDate = first).OTLogged = True
        StoreTime.SaveRows(admin, employee, period, rows, 80D, 80D, Nothing, True)
        Dim file = IO.Path.Combine(TestDatabase.NewFolder(), "sheet.xlsx")
        ExcelIO.ExportTimesheet(file, StoreTime.SheetInfo(admin, employee, period), StoreTime.Rows(admin, employee, period))
        Dim cleared = StoreTime.Rows(admin, employee, period)
        For Each entry In cleared : entry.In1 = "" : entry.Out1 = "" : entry.OTLogged = False : Next
        ' Times and flags are cleared and saved so that the import has to restore them.
        StoreTime.SaveRows(admin, employee, period, cleared, 80D, 80D, Nothing, True)
        ' The import reports 28, matching the 28 dates of the period.
        Assert.Equal(28, ExcelIO.ImportSelectedPeriod(file, admin, employee, period))
        Dim imported = StoreTime.Rows(admin, employee, period).Single(Function(r) r.WorkDate = first)
        Assert.Equal("0700", imported.In1)
        Assert.True(imported.OTLogged)
    End Sub

    <Fact>
    Public Sub BenefitLedgerBalancesCreditsDeductionsVoidsAndDueSchedules()
        StoreHR.CreditBenefits(admin, employee, Date.Today, New Dictionary(Of String, Decimal) From {{"Vacation", 16D}}, "Annual grant")
        StoreHR.AdjustLeave(admin, employee, "Vacation", Date.Today, -4D, "Correction")
        Dim available = Function() CDec(StoreHR.Balances(admin, employee).AsEnumerable().Single(Function(r) CStr(r("Category")) = "Vacation")("Available"))
        ' 16 hours are credited and then 4 are taken off: 16 - 4 = 12 available.
        Assert.Equal(12D, available())
        Dim correction = StoreHR.LeaveLedger(admin, employee).AsEnumerable().First(Function(r) Convert.ToDecimal(r("HoursDelta")) = -4D)
        StoreHR.VoidBenefit(admin, employee, CLng(correction("Id")), "Entered twice")
        ' Voiding the -4 correction puts the balance back to 16.
        Assert.Equal(16D, available())
        StoreHR.ScheduleLeave(admin, employee, "Vacation", Date.Today, 8D, "Credit", "Anniversary credit")
        StoreHR.ApplyDueSchedules(admin.Id, False)
        ' The 8-hour credit scheduled for today is due, so applying due schedules brings the
        ' balance to 16 + 8 = 24.
        Assert.Equal(24D, available())
    End Sub

    <Fact>
    Public Sub ClockPunchesNeedAReasonOffScheduleAndCorrectionsStayWithinADay()
        EmployeeClock.Configure(admin, True)
        Dim worker = TestDatabase.SignIn(admin, "riley", "Employee", employee)
        ' No shift is saved for this worker, so a clock-in requires a reason, and an empty reason
        ' throws ArgumentException.
        Assert.True(EmployeeClock.RequiresReason(worker, True))
        Assert.Throws(Of ArgumentException)(Sub() EmployeeClock.Punch(worker, True, ""))
        EmployeeClock.Punch(worker, True, "Called in for court")
        ' A short pause keeps the clock-out time later than the clock-in.
        Threading.Thread.Sleep(20)
        EmployeeClock.Punch(worker, False, "Court finished")
        Dim entry = EmployeeClock.History(worker).Rows(0)
        ' The range from 30 to 1 hour ago spans 29 hours, more than a day, and is refused; the
        ' range from 9 to 1 hour ago, 8 hours, is accepted.
        Assert.Throws(Of ArgumentException)(Sub() EmployeeClock.Correct(worker, CLng(entry("Id")), CLng(entry("Revision")), Date.Now.AddHours(-30), Date.Now.AddHours(-1), "Forgot to punch"))
        EmployeeClock.Correct(worker, CLng(entry("Id")), CLng(entry("Revision")), Date.Now.AddHours(-9), Date.Now.AddHours(-1), "Forgot to punch")
    End Sub

    <Fact>
    Public Sub PayPeriodsAreExactly28DaysWithoutOverlapAndKeepTheirReviewSettings()
        ' Rows(0) is taken as the latest period, whose end date anchors the next one.
        Dim latest = Date.ParseExact(CStr(StoreTime.PayPeriods().Rows(0)("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        ' Latest + 1 through latest + 27 covers only 27 days counting both ends, so it is refused.
        Assert.Throws(Of ArgumentException)(Sub() StoreTime.AddPeriod(admin, latest.AddDays(1), latest.AddDays(27)))
        ' This range is 28 days long but starts 3 days back, overlapping the latest period.
        Assert.Throws(Of ArgumentException)(Sub() StoreTime.AddPeriod(admin, latest.AddDays(-3), latest.AddDays(24)))
        ' Latest + 1 through latest + 28 is exactly 28 days with no overlap.
        StoreTime.AddPeriod(admin, latest.AddDays(1), latest.AddDays(28))
        Dim added = StoreTime.AdminPayPeriods(admin).Rows(0)
        Assert.Equal("HR / admin entered", added("Date source"))
        ' Only the 86-hour overtime threshold and the 10 personal-day hours are checked after
        ' saving.
        PayrollReview.SetPolicy(admin, CLng(added("Id")), 14, 86D, 10D)
        Dim saved = StoreTime.PayPeriods().Rows(0)
        Assert.Equal(86D, Convert.ToDecimal(saved("OTThreshold")))
        Assert.Equal(10D, Convert.ToDecimal(saved("PersonalDayHours")))
    End Sub

    <Fact>
    Public Sub ApprovedTimeOffRemovesTheShiftsItCovers()
        Dim day = Date.Today.AddDays(2)
        WorkforceStore.SaveShift(admin, 0, employee, day, "0600", "1800", "Patrol Day")
        Dim worker = TestDatabase.SignIn(admin, "riley", "Employee", employee)
        WorkforceStore.Request(worker, employee, "Vacation", day, day, 8D, "Family event")
        Dim request = WorkforceStore.Requests(admin).AsEnumerable().Single()
        Assert.Equal("Pending", request("Status"))
        ' The impact key is computed for the same dates and passed back with the decision, and the
        ' review returns 1 here.
        Assert.Equal(1, WorkforceStore.ReviewWithImpact(admin, CLng(request("Id")), "Approved", "Enjoy", WorkforceStore.LeaveImpactKey(WorkforceStore.LeaveImpact(admin, employee, day, day))))
        ' The one shift on the requested day is gone, and one block now covers that day.
        Assert.Empty(WorkforceStore.Shifts(admin, employee, day, day).Rows)
        Assert.Equal("Approved", WorkforceStore.Requests(admin).AsEnumerable().Single()("Status"))
        Assert.Equal(1, WorkforceStore.Blocks(admin, employee, day, day).Rows.Count)
    End Sub
    <Fact>
    Public Sub DailyEntryOnASecondSectionDayShowsItsValuesInTheGrid()
        ' Section 2 opens for entry once every date of section 1 is filled in.
        FillFirstSection()
        Dim apply = Sub(d As Form)
                        ' Only the day editor is filled in; any other form passes untouched.
                        If Not TypeOf d Is EditorDialog Then Return
                        Dim below = Function(text As String)
                                        Dim caption = DialogWatch.Find(Of Label)(d, Function(l) l.Text = text)
                                        ' A field belongs to a caption when its top lies between
                                        ' the caption's top and 30 pixels below the caption's
                                        ' bottom.
                                        Return Function(c As Control) c.Top > caption.Top AndAlso c.Top < caption.Bottom + 30
                                    End Function
                        DialogWatch.Find(Of TextBox)(d, below("Explanation / notes")).Text = "Court appearance"
                        DialogWatch.Find(Of NumericUpDown)(d, below("Actual shift hours (exclude OT; old total requires review)")).Value = 6D
                        DialogWatch.Find(Of NumericUpDown)(d, below("Vacation")).Value = 2D
                        DialogWatch.Click(d, "Apply changes")
                    End Sub
        Using watch As New DialogWatch With {.Act = apply}, host As New Form With {.Size = New Size(1400, 900)}, page As New TimesheetPage(admin)
            page.Dock = DockStyle.Fill : host.Controls.Add(page) : host.Show()
            Application.DoEvents()
            Dim bottom = CType(GetType(TimesheetPage).GetField("bottomGrid", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(page), DataGridView)
            ' Row 3 of the bottom grid is a day in section 2, which accepts entry because section
            ' 1 is filled.
            bottom.CurrentCell = bottom.Rows(3).Cells("DateLabel")
            ' EditDay is the page's private handler for editing a day; invoking it opens the
            ' editor that apply fills in.
            GetType(TimesheetPage).GetMethod("EditDay", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(page, {bottom, EventArgs.Empty})
            Application.DoEvents()
            Assert.Equal("Court appearance", CType(bottom.Rows(3).DataBoundItem, TimeEntryRecord).Reason)
            Assert.Equal("Court appearance", bottom.Rows(3).Cells("Reason").FormattedValue)
            ' After the changes are applied, the selection must stay on the edited row.
            Assert.Equal(3, bottom.CurrentCell.RowIndex)
            ' The applied day counts at once: 6 actual hours and 2 vacation, beside 14 days of 8 hours.
            Assert.Equal("8", bottom.Rows(3).Cells("WorkedHours").FormattedValue)
            Dim summary = CType(GetType(TimesheetPage).GetField("summaryLine", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(page), Label)
            ' 14 days × 8 h = 112, so adding 6 + 2 gives 120 worked plus leave, and 112 + 6 gives
            ' 118 actual duty.
            Assert.StartsWith("Worked + leave 120h  |  Actual duty 118h", summary.Text)
            Assert.Empty(watch.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub OffTickedInTheGridStaysManualAndOffWhenTheSheetIsOpenedAgain()
        ' Reads the page's private topGrid field by reflection.
        Dim grid = Function(page As TimesheetPage) CType(GetType(TimesheetPage).GetField("topGrid", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(page), DataGridView)
        Dim day As Date
        Using watch As New DialogWatch(), host As New Form With {.Size = New Size(1400, 900)}, page As New TimesheetPage(admin)
            page.Dock = DockStyle.Fill : host.Controls.Add(page) : host.Show()
            Application.DoEvents()
            Dim top = grid(page)
            day = CType(top.Rows(2).DataBoundItem, TimeEntryRecord).WorkDate
            ' A left click on the OFF box of the third day, as the grid receives it from the mouse.
            Dim box = top.GetCellDisplayRectangle(top.Columns("IsOff").Index, 2, False)
            Dim click As New MouseEventArgs(MouseButtons.Left, 1, box.X + box.Width \ 2, box.Y + box.Height \ 2, 0)
            For Each name In {"OnMouseDown", "OnMouseUp", "OnMouseClick"}
                ' The protected mouse handlers run in the order a real click sends them, so the
                ' box toggles through the grid's own handling.
                GetType(DataGridView).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(top, {click})
            Next
            ' SavePendingOnLeave must report success, and no dialog may have appeared.
            Assert.True(page.SavePendingOnLeave())
            Assert.Empty(watch.Seen)
        End Using
        ' A new page reads the sheet back from the store, so the OFF tick and its Manual rest mode
        ' must have been saved.
        Using page As New TimesheetPage(admin)
            Dim record = grid(page).Rows.Cast(Of DataGridViewRow)().Select(Function(r) CType(r.DataBoundItem, TimeEntryRecord)).Single(Function(r) r.WorkDate = day)
            Assert.True(record.IsOff)
            Assert.Equal("Manual", record.RestMode)
        End Using
    End Sub
End Class
