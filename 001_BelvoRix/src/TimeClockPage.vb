''' <summary>
''' Builds the employee time-clock screen and drives it from data loaded through EmployeeClock:
''' punch history, entries for the current week, today's published shifts and the punch audit rows.
''' ResumeWorkspace is the single reload path. It resets the cached flags and the open-punch start,
''' reads the data, then calls ApplyFilter, UpdateActions and UpdateClock in that order, because
''' each depends on state set before it. A one-second ticker calls UpdateClock, which refreshes the
''' live clock and hour tiles and triggers a full reload once the local date changes. Every user
''' action goes through Run, which turns exceptions into feedback text plus an error box, and the
''' punch and correction dialogs reload only when they close with OK.
''' </summary>
Public NotInheritable Class TimeClockPage
    Inherits UserControl

    Private ReadOnly session As UserSession
    ''' <summary>
    ''' Ticks once a second to drive UpdateClock; it runs only while the control is visible and is
    ''' disposed with it.
    ''' </summary>
    Private ReadOnly ticker As New Timer() With {.Interval = 1000}
    Private ReadOnly live As Label
    Private ReadOnly dateLabel As Label
    Private ReadOnly stateLabel As Label
    Private ReadOnly elapsed As Label
    Private ReadOnly scheduleLabel As Label
    Private ReadOnly todayHours As Label
    Private ReadOnly weekHours As Label
    Private ReadOnly feedback As Label
    Private ReadOnly punchIn As Button
    Private ReadOnly punchOut As Button
    Private ReadOnly correctButton As Button
    Private ReadOnly grid As DataGridView
    Private ReadOnly auditGrid As DataGridView
    Private ReadOnly tabs As WorkforceTabs
    Private ReadOnly period As ComboBox
    Private ReadOnly search As TextBox
    ''' <summary>
    ''' Raw history rows and current-week rows as loaded; both stay Nothing until a linked employee
    ''' is loaded, which makes ApplyFilter and the hours part of UpdateClock skip their work.
    ''' </summary>
    Private historyData, weekData As DataTable
    ''' <summary>
    ''' UTC start of the open punch, or Nothing when no history row lacks OutUtc; it gates clock-in,
    ''' clock-out and the elapsed-session display.
    ''' </summary>
    Private activeStart As DateTime?
    Private currentEnabled As Boolean
    Private correctionsEnabled As Boolean
    ''' <summary>
    ''' Reentrancy guard, so a reload reached from inside another reload (for example through
    ''' UpdateClock) returns at once instead of nesting.
    ''' </summary>
    Private refreshing As Boolean
    ''' <summary>
    ''' Local date of the last reload; UpdateClock compares it with today to reload after midnight.
    ''' </summary>
    Private loadedDay As Date

    Public Sub New(s As UserSession)
        session = s
        BackColor = UiKit.Background

        ' Three rows: a fixed 248-pixel top band, the tabs taking the remaining height, and a
        ' fixed 30-pixel feedback strip.
        Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(0), .BackColor = UiKit.Background}
        With layout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 248))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        End With

        Dim top As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = New Padding(0, 0, 0, 10), .BackColor = UiKit.Background}
        With top
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 56))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 44))
        End With

        Dim status As New WorkforceSurface() With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(18), .Margin = New Padding(0, 0, 10, 0)}
        Dim clockPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .BackColor = Color.White}
        With clockPanel
            ' Heights for the state, live clock, date, elapsed-session and button rows, in the
            ' order the labels are added below.
            For Each rowHeight In {26, 61, 26, 32, 52}
                .RowStyles.Add(New RowStyle(SizeType.Absolute, rowHeight))
            Next

            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        End With

        stateLabel = Line("CLOCKED OUT", 11, True, UiKit.Forest)
        live = Line("--:--:--", 35, True, UiKit.Ink)
        dateLabel = Line("", 11, False, UiKit.Muted)
        elapsed = Line("", 11, True, UiKit.Forest)
        Dim punches As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(6, 4, 6, 2)}
        With punches
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        End With

        punchIn = UiKit.Button("Clock in", True, 130)
        punchOut = UiKit.Button("Clock out", False, 130)
        punchIn.Dock = DockStyle.Fill
        punchOut.Dock = DockStyle.Fill
        punches.Controls.Add(punchIn, 0, 0)
        punches.Controls.Add(punchOut, 1, 0)
        clockPanel.Controls.Add(stateLabel, 0, 0)
        clockPanel.Controls.Add(live, 0, 1)
        clockPanel.Controls.Add(dateLabel, 0, 2)
        clockPanel.Controls.Add(elapsed, 0, 3)
        clockPanel.Controls.Add(punches, 0, 4)
        status.Controls.Add(clockPanel)

        Dim metrics As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2, .Margin = New Padding(0)}
        With metrics
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 55))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 45))
        End With

        ' Metric hands back its value label through a ByRef argument, so these locals receive the
        ' labels before they are copied into the read-only fields.
        Dim scheduleHeading As Label = Nothing
        Dim todayHeading As Label = Nothing
        Dim weekHeading As Label = Nothing
        Dim scheduleTile = Metric("Today's published schedule", scheduleHeading, 12)
        scheduleLabel = scheduleHeading
        scheduleLabel.TextAlign = ContentAlignment.MiddleCenter
        metrics.Controls.Add(scheduleTile, 0, 0)
        metrics.SetColumnSpan(scheduleTile, 2)
        metrics.Controls.Add(Metric("Today · clock hours", todayHeading, 24), 0, 1)
        metrics.Controls.Add(Metric("This week · clock hours", weekHeading, 24), 1, 1)
        todayHours = todayHeading
        weekHours = weekHeading
        top.Controls.Add(status, 0, 0)
        top.Controls.Add(metrics, 1, 0)

        tabs = New WorkforceTabs() With {.Dock = DockStyle.Fill}
        Dim registerPage As New TabPage("Punch register") With {.BackColor = UiKit.Background}
        Dim auditPage As New TabPage("Punch audit log") With {.BackColor = UiKit.Background}
        Dim filters = UiKit.Toolbar(DockStyle.Top)
        period = UiKit.Combo(160)
        ' ApplyFilter matches these exact strings through period.Text, so renaming one makes that
        ' choice fall through to showing every row.
        period.Items.AddRange({"All recent punches", "Today", "This week", "Completed only", "Open punch"})
        period.SelectedIndex = 0
        search = UiKit.Input("Search punches or reasons", 210)
        correctButton = UiKit.Button("Correct selected punch", False, 188)
        Dim refreshButton = UiKit.Button("Refresh", False, 95)
        filters.Controls.AddRange({period, search, correctButton, refreshButton})
        ' Only a role string exactly equal to "Administrator" gets the toggle button.
        If s.Role = "Administrator" Then
            Dim adminButton = UiKit.Button("Enable / disable clock", False, 185)
            filters.Controls.Add(adminButton)
            AddHandler adminButton.Click, Sub() Run(AddressOf Configure)
        End If
        grid = UiKit.Table()
        ' Columns are generated from the table ApplyFilter binds, so the column names used
        ' elsewhere ("Id", "Clock in", "Clock out", "Revision") must match that table.
        grid.AutoGenerateColumns = True
        grid.ReadOnly = True
        grid.ClipboardCopyMode = DataGridViewClipboardCopyMode.Disable
        auditGrid = UiKit.Table()
        auditGrid.AutoGenerateColumns = True
        auditGrid.ReadOnly = True
        auditGrid.ClipboardCopyMode = DataGridViewClipboardCopyMode.Disable
        registerPage.Controls.Add(UiKit.TableCard(grid))
        registerPage.Controls.Add(filters)
        Dim auditFilters = UiKit.Toolbar(DockStyle.Top)
        auditFilters.Controls.Add(UiKit.Label("Original and revised timestamps, reasons and recorded actions • UTC audit timestamps", 9, True, UiKit.Muted))
        auditPage.Controls.Add(UiKit.TableCard(auditGrid))
        auditPage.Controls.Add(auditFilters)
        tabs.TabPages.AddRange(New TabPage() {registerPage, auditPage})

        feedback = Line("Clock records are separate from approved timesheets.", 9, False, UiKit.Muted)
        feedback.TextAlign = ContentAlignment.MiddleCenter
        layout.Controls.Add(top, 0, 0)
        layout.Controls.Add(tabs, 0, 1)
        layout.Controls.Add(feedback, 0, 2)
        Controls.Add(layout)
        AddHandler punchIn.Click, Sub() Run(Sub() Punch(True))
        AddHandler punchOut.Click, Sub() Run(Sub() Punch(False))
        AddHandler correctButton.Click, Sub() Run(AddressOf Correct)
        AddHandler refreshButton.Click, Sub() Run(AddressOf ResumeWorkspace)
        ' Filter and search changes rebuild the grid from the already-loaded history without
        ' reading from EmployeeClock again.
        AddHandler period.SelectedIndexChanged, Sub() ApplyFilter()
        AddHandler search.TextChanged, Sub() ApplyFilter()
        AddHandler grid.SelectionChanged, Sub() UpdateActions()
        ' Double-click opens a correction only when the button is enabled, so only completed rows
        ' respond.
        AddHandler grid.CellDoubleClick, Sub(_s, e) If e.RowIndex >= 0 AndAlso correctButton.Enabled Then Run(AddressOf Correct)
        Dim menu As New ContextMenuStrip()
        UiKit.StyleMenu(menu)
        Dim correctMenu = menu.Items.Add("Correct selected punch", Nothing, Sub() Run(AddressOf Correct))
        menu.Items.Add("View punch audit log", Nothing, Sub() tabs.SelectedIndex = 1)
        ' The menu item copies the button's enabled state each time the menu opens.
        AddHandler menu.Opening, Sub() correctMenu.Enabled = correctButton.Enabled
        grid.ContextMenuStrip = menu
        ' A right click moves the current cell to the clicked row, because Correct acts on
        ' grid.CurrentRow rather than the row under the mouse.
        AddHandler grid.CellMouseDown, Sub(_s, e) If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then grid.CurrentCell = grid.Rows(e.RowIndex).Cells(e.ColumnIndex)
        AddHandler ticker.Tick, Sub() UpdateClock()
        AddHandler VisibleChanged, Sub() ticker.Enabled = Visible
        AddHandler Disposed, Sub()
                                 ticker.Dispose()
                                 menu.Dispose()
                             End Sub
        ' Data is loaded before the ticker starts, so the first tick already has week data for the
        ' hour tiles.
        ResumeWorkspace()
        ticker.Start()
    End Sub

    Private Shared Function Line(value As String, size As Single, bold As Boolean, ink As Color) As Label
        Return New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .AutoEllipsis = True, .Text = value, .Font = UiKit.F(size, bold), .ForeColor = ink, .TextAlign = ContentAlignment.MiddleCenter, .BackColor = Color.Transparent, .Margin = New Padding(0)}
    End Function
    ''' <summary>
    ''' Builds a white tile with a caption docked to the top and a value label filling the rest; the
    ''' value starts as a dash and is returned through the ByRef argument.
    ''' </summary>
    Private Shared Function Metric(caption As String, ByRef value As Label, size As Single) As Panel
        Dim tile As New WorkforceSurface() With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Margin = New Padding(3, 0, 3, 5), .Padding = New Padding(13)}
        Dim head = Line(caption, 10, True, UiKit.Muted)
        head.Dock = DockStyle.Top
        head.Height = 25
        head.TextAlign = ContentAlignment.MiddleLeft
        value = Line("—", size, True, UiKit.Forest)
        value.TextAlign = ContentAlignment.MiddleLeft
        tile.Controls.Add(value)
        tile.Controls.Add(head)
        Return tile
    End Function
    ''' <summary>
    ''' Any exception from the action is shown both in the feedback strip and an error box; nothing
    ''' is retried.
    ''' </summary>
    Private Sub Run(action As Action)
        Try
            action()
        Catch ex As Exception
            feedback.Text = ex.Message
            UiKit.ErrorBox(ex)
        End Try
    End Sub
    Friend Sub ResumeWorkspace()
        If refreshing Then
            Return
        End If

        refreshing = True
        Try
            ' Both flags are re-read on every reload, so a change made by an administrator takes
            ' effect on the next refresh.
            currentEnabled = EmployeeClock.IsEnabled(session)
            correctionsEnabled = FeatureSettings.Enabled(session, "ClockCorrections")
            ' Cleared before scanning so that an open punch closed elsewhere does not stay active.
            activeStart = Nothing
            loadedDay = Date.Today
            ' With no linked employee, every action button is disabled and the history, week and
            ' audit data are not loaded.
            If session.EmployeeId Is Nothing Then
                stateLabel.Text = If(currentEnabled, "CLOCK ENABLED", "CLOCK DISABLED")
                feedback.Text = "Link your account to an active employee to use the clock."
                scheduleLabel.Text = "No linked employee"
                punchIn.Enabled = False
                punchOut.Enabled = False
                correctButton.Enabled = False
                UpdateClock()
                Return
            End If

            Dim history = EmployeeClock.History(session)
            ' Every row with a null OutUtc overwrites activeStart, so if several are open the last
            ' one in history order wins.
            For Each e As DataRow In history.Rows
                If e.IsNull("OutUtc") Then
                    activeStart = EmployeeClock.ParseUtc(e("InUtc"))
                End If
            Next

            historyData = history
            ' The week starts on Sunday: on a Wednesday DayOfWeek is 3, so three days are
            ' subtracted; on a Sunday nothing is.
            Dim thisWeek = Date.Today.AddDays(-CInt(Date.Today.DayOfWeek))
            weekData = EmployeeClock.WeekEntries(session, thisWeek, thisWeek.AddDays(7))
            Dim shifts = EmployeeClock.PublishedToday(session, Date.Today)
            ' Shift times must be stored in exactly the form yyyy-MM-ddTHH:mm, or ParseExact
            ' throws; each shift becomes one "start – end" line.
            scheduleLabel.Text = If(shifts.Rows.Count = 0, "No published shift today", String.Join(Environment.NewLine, shifts.AsEnumerable().Select(Function(r) Date.ParseExact(CStr(r("StartAt")), "yyyy-MM-ddTHH:mm", Globalization.CultureInfo.InvariantCulture).ToString("MM-dd-yyyy HH:mm") & " – " & Date.ParseExact(CStr(r("EndAt")), "yyyy-MM-ddTHH:mm", Globalization.CultureInfo.InvariantCulture).ToString("MM-dd-yyyy HH:mm"))))
            UiKit.ConfigureAutoTable(auditGrid, EmployeeClock.PunchAudit(session))
            ' Order matters: ApplyFilter needs historyData, UpdateActions needs activeStart and
            ' the grid, and UpdateClock needs weekData.
            ApplyFilter()
            UpdateActions()
            UpdateClock()
            feedback.Text = "Clock records are independent of approved timesheets. Week begins Sunday. Audit history shows up to 500 actions."
        Finally
            ' Reset in Finally so a failed load does not block all later reloads.
            refreshing = False
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds a display table from historyData on each call, applying the period choice and the
    ''' search text, then rebinds the grid.
    ''' </summary>
    Private Sub ApplyFilter()
        If historyData Is Nothing Then
            Return
        End If

        Dim data As New DataTable()
        data.Columns.Add("Id", GetType(Long))
        data.Columns.Add("Clock in")
        data.Columns.Add("Clock out")
        data.Columns.Add("Hours")
        data.Columns.Add("Status")
        data.Columns.Add("Reason")
        data.Columns.Add("Revision", GetType(Long))
        Dim weekStart = Date.Today.AddDays(-CInt(Date.Today.DayOfWeek))
        Dim query = search.Text.Trim()
        ' Remembers the selected punch Id so the same row can be reselected after rebinding; -1
        ' means no selection.
        Dim selectedId As Long = -1
        If grid.CurrentRow IsNot Nothing AndAlso grid.Columns.Contains("Id") Then
            selectedId = CLng(grid.CurrentRow.Cells("Id").Value)
        End If

        For Each entry As DataRow In historyData.Rows
            Dim startUtc = EmployeeClock.ParseUtc(entry("InUtc"))
            Dim inLocal = startUtc.ToLocalTime()
            Dim completed = Not entry.IsNull("OutUtc")
            ' An open punch is treated as ending now, so the overlap tests below include it.
            Dim endLocal = If(completed, EmployeeClock.ParseUtc(entry("OutUtc")).ToLocalTime(), Date.Now)
            Select Case period.Text
                Case "Today"
                    ' A punch is kept when it overlaps today: one from 22:00 yesterday to 02:00
                    ' today ends after today's midnight and is shown.
                    If inLocal >= Date.Today.AddDays(1) OrElse endLocal <= Date.Today Then Continue For
                Case "This week"
                    If inLocal >= weekStart.AddDays(7) OrElse endLocal <= weekStart Then Continue For
                Case "Completed only"
                    If Not completed Then Continue For
                Case "Open punch"
                    If completed Then Continue For
            End Select

            Dim startDisplay = inLocal.ToString("MM-dd-yyyy HH:mm:ss")
            ' An open punch gets a blank clock-out, which UpdateActions reads as "not completed".
            Dim endDisplay = If(completed, endLocal.ToString("MM-dd-yyyy HH:mm:ss"), "")
            Dim reason = Convert.ToString(entry("Reason"))
            ' The search is a case-insensitive substring match over the displayed times and the
            ' reason, so typing "14:3" finds punches at 14:30.
            If query = "" OrElse (startDisplay & " " & endDisplay & " " & reason).IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0 Then
                data.Rows.Add(entry("Id"), startDisplay, endDisplay, If(completed, Convert.ToString(entry("Hours")), ""), If(completed, "Completed", "Open"), reason, entry("Revision"))
            End If
        Next

        ' Replacing the data source resets the current row, which is why the saved Id is restored
        ' below.
        grid.DataSource = data
        grid.Columns("Id").Visible = False
        grid.Columns("Revision").Visible = False
        UiKit.FitTableColumns(grid)
        For Each row As DataGridViewRow In grid.Rows
            If CLng(row.Cells("Id").Value) = selectedId Then
                grid.CurrentCell = row.Cells("Clock in")
                Exit For
            End If
        Next

        UpdateActions()
    End Sub
    Private Sub UpdateActions()
        Dim linked = session.EmployeeId IsNot Nothing
        ' Clock-in needs the clock enabled and no open punch, but clock-out needs only an open
        ' punch, so an open session can still be closed while the clock is disabled.
        punchIn.Enabled = linked AndAlso currentEnabled AndAlso activeStart Is Nothing
        punchOut.Enabled = linked AndAlso activeStart IsNot Nothing
        ' A row counts as completed when its displayed clock-out text is not empty.
        Dim selectedCompleted = grid.CurrentRow IsNot Nothing AndAlso grid.Columns.Contains("Clock out") AndAlso Convert.ToString(grid.CurrentRow.Cells("Clock out").Value) <> ""
        correctButton.Enabled = linked AndAlso currentEnabled AndAlso correctionsEnabled AndAlso selectedCompleted
        stateLabel.Text = If(activeStart IsNot Nothing, "● CLOCKED IN", If(currentEnabled, "● CLOCKED OUT", "● CLOCK DISABLED"))
        stateLabel.ForeColor = If(activeStart IsNot Nothing, Color.FromArgb(28, 116, 72), UiKit.Forest)
    End Sub
    Private Sub UpdateClock()
        Dim now = Date.Now
        live.Text = now.ToString("HH:mm:ss")
        dateLabel.Text = now.ToString("dddd, MM-dd-yyyy")
        If activeStart IsNot Nothing Then
            ' Elapsed time compares UTC with UTC; hours use the floor of the total, so 26 hours 5
            ' minutes shows as 26:05:00, and Max(0) keeps a start slightly in the future from
            ' showing negative values.
            Dim span = Date.UtcNow - activeStart.Value
            elapsed.Text = "Current session  " & Math.Max(0, Math.Floor(span.TotalHours)).ToString("00") & ":" & Math.Max(0, span.Minutes).ToString("00") & ":" & Math.Max(0, span.Seconds).ToString("00")
        Else
            elapsed.Text = If(session.EmployeeId Is Nothing, "No linked employee", If(currentEnabled, "Ready for your next shift", "New clock-ins disabled by administration"))
        End If
        If weekData Is Nothing Then
            Return
        End If

        ' After midnight the whole page reloads; loadedDay is reset at the start of
        ' ResumeWorkspace, so the next tick goes on normally.
        If loadedDay <> Date.Today Then
            Run(AddressOf ResumeWorkspace)
            Return
        End If

        Dim thisWeek = Date.Today.AddDays(-CInt(Date.Today.DayOfWeek))
        ' Recomputed every tick from the loaded rows, so an open punch's hours grow live without
        ' reloading.
        todayHours.Text = HoursInRange(weekData, Date.Today, Date.Today.AddDays(1)).ToString("0.00") & " h"
        weekHours.Text = HoursInRange(weekData, thisWeek, thisWeek.AddDays(7)).ToString("0.00") & " h"
    End Sub
    ''' <summary>
    ''' Sums the hours each entry overlaps the local range [first, last), with open entries running
    ''' to now. A range of today 00:00–24:00 and an entry from 22:00 yesterday to 02:00 today gives
    ''' left = 00:00 and right = 02:00, which is 2 hours.
    ''' </summary>
    Private Shared Function HoursInRange(data As DataTable, first As DateTime, last As DateTime) As Double
        ' Range bounds are converted to UTC because entry times are stored and parsed as UTC.
        Dim firstUtc = first.ToUniversalTime()
        Dim lastUtc = last.ToUniversalTime()
        Dim total As Double
        For Each row As DataRow In data.Rows
            Dim begin = EmployeeClock.ParseUtc(row("InUtc"))
            Dim ending = If(row.IsNull("OutUtc"), DateTime.UtcNow, EmployeeClock.ParseUtc(row("OutUtc")))
            Dim left = If(begin > firstUtc, begin, firstUtc)
            Dim right = If(ending < lastUtc, ending, lastUtc)
            If right > left Then total += (right - left).TotalHours
        Next

        Return total
    End Function
    Private Sub Configure()
        ' Toggles from a fresh IsEnabled read rather than the cached flag, then reloads to show
        ' the new state.
        EmployeeClock.Configure(session, Not EmployeeClock.IsEnabled(session))
        ResumeWorkspace()
    End Sub
    Private Sub Punch(isIn As Boolean)
        Using dialog As New EditorDialog(If(isIn, "Clock in", "Clock out"))
            ' The field label depends on whether EmployeeClock.RequiresReason reports that this
            ' punch needs a reason; the text is passed to EmployeeClock.Punch as entered.
            Dim reason = dialog.TextField(If(EmployeeClock.RequiresReason(session, isIn), "Reason required: outside published schedule", "Reason (optional if on schedule)"), "")
            dialog.Submit(Sub() EmployeeClock.Punch(session, isIn, reason.Text), "Save")
            ' Reloads only when the dialog closes with OK, so a cancelled punch leaves the page
            ' unchanged.
            If dialog.ShowDialog() = DialogResult.OK Then ResumeWorkspace()
        End Using
    End Sub
    Private Sub Correct()
        ' Repeats the button's rules, so the menu and double-click paths cannot correct an open or
        ' unlinked row.
        If Not correctButton.Enabled Then
            Throw New InvalidOperationException("Select a completed punch. Corrections must be enabled by administration.")
        End If

        Dim existing = grid.CurrentRow
        Dim entry = CLng(existing.Cells("Id").Value)
        ' The row's hidden Revision is sent with its Id to EmployeeClock.Correct.
        Dim revision = CLng(existing.Cells("Revision").Value)
        Using dialog As New EditorDialog("Correct clock entry")
            ' Fields are prefilled with the grid's display text, which uses the same format
            ' ParseExact expects, so unedited values parse back unchanged.
            Dim startAt = dialog.TextField("Clock in (MM-dd-yyyy HH:mm:ss)", CStr(existing.Cells("Clock in").Value))
            Dim endAt = dialog.TextField("Clock out (MM-dd-yyyy HH:mm:ss)", CStr(existing.Cells("Clock out").Value))
            Dim reason = dialog.TextField("Required correction reason", "")
            ' Parsing happens inside the submit callback, so text that does not match MM-dd-yyyy
            ' HH:mm:ss throws there rather than when the dialog opens.
            dialog.Submit(Sub() EmployeeClock.Correct(session, entry, revision, Date.ParseExact(startAt.Text, "MM-dd-yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture), Date.ParseExact(endAt.Text, "MM-dd-yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture), reason.Text), "Save")
            If dialog.ShowDialog() = DialogResult.OK Then ResumeWorkspace()
        End Using
    End Sub
End Class
