Option Strict On
Imports Microsoft.Data.Sqlite

''' <summary>
''' Builds an employee's own scheduling dashboard as a single control and refreshes all of it
''' through Reload. Reload reads published shifts, day blocks, leave requests, open shifts, hours,
''' balances, assignments and notices for the range set by the mode and the anchor date. It then
''' rebinds every grid and redraws the calendar. The navigation buttons, the mode box,
''' OpenNotification, ResumeWorkspace, the dialogs and a half-minute timer each change the shared
''' anchor or mode before calling Reload, and RangeStart and RangeEnd turn that state into dates.
''' The calendar and the list view share one sorted schedule table, and request cancelling relies on
''' a hidden CanCancel column that Reload computes.
''' </summary>
Public NotInheritable Class MyWeekPage
    Inherits UserControl

    Private ReadOnly session As UserSession
    ''' <summary>
    ''' Seven equal columns, one per weekday starting on Saturday. RenderCalendar clears and
    ''' rebuilds its rows and children on every reload.
    ''' </summary>
    Private ReadOnly calendar As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 7, .RowCount = 1, .Padding = New Padding(4), .BackColor = UiKit.Background}
    Private ReadOnly scheduleGrid, openGrid, noticeGrid As DataGridView, noticeTab As TabPage
    Private ReadOnly assignmentTab As TabPage, assignmentGrid As DataGridView, leaveGrid, requestGrid As DataGridView, cancelRequest As Button
    ''' <summary>
    ''' Stays hidden until Reload finds at least one open assignment, and only switches tabs when
    ''' the assignments tab exists.
    ''' </summary>
    Private ReadOnly assignmentShortcut As Button
    Private ReadOnly totals, weekLabel As Label
    ''' <summary>
    ''' Holds either "Biweekly" or "Monthly", the two items of the mode box. Every range, navigation
    ''' and sizing decision compares against this text, so the strings must match exactly.
    ''' </summary>
    Private mode As String = "Biweekly"
    ''' <summary>
    ''' Ticks every 30 seconds only to notice that the calendar date has changed. The tick handler
    ''' reloads just when the day differs from renderedToday.
    ''' </summary>
    Private ReadOnly todayTimer As New Timer() With {.Interval = 30000}
    ''' <summary>
    ''' The date the view was last drawn for. A Reload that fails before setting it leaves the old
    ''' value, so the timer retries on each tick while the page is visible.
    ''' </summary>
    Private renderedToday As Date = Date.MinValue
    Private ReadOnly scheduleTabs As New WorkforceTabs() With {.Dock = DockStyle.Fill, .Font = UiKit.F(10, True), .Margin = New Padding(0, 0, 0, 10)}
    ''' <summary>
    ''' Anchor date moved by navigation. Unary minus binds before Mod, so this snaps back to the
    ''' latest Saturday on or before today: Wednesday (DayOfWeek 3) gives -(4) Mod 7 = -4, Sunday
    ''' gives -1, and Saturday gives 0.
    ''' </summary>
    Private first As Date = Date.Today.AddDays(-(CInt(Date.Today.DayOfWeek) + 1) Mod 7)

    ''' <summary>
    ''' Builds the whole layout once and wires navigation and the refresh timer. The initial Reload
    ''' comes last because it writes to every grid, label and tab created here.
    ''' </summary>
    Public Sub New(ByVal s As UserSession)
        session = s : BackColor = UiKit.Background
        Dim bar = UiKit.Toolbar(), title = UiKit.Label("Welcome back, " & s.DisplayName, 17, True, UiKit.Forest), prev = UiKit.Button("‹"), nex = UiKit.Button("›"), today = UiKit.Button("Today", False, 70)
        weekLabel = UiKit.Label("", 10, True) : weekLabel.AutoSize = False : weekLabel.Width = 235 : weekLabel.Height = 36 : weekLabel.TextAlign = ContentAlignment.MiddleCenter
        bar.Controls.AddRange(New Control() {title, today, prev, weekLabel, nex})
        scheduleGrid = MakeGrid() : requestGrid = MakeGrid() : leaveGrid = MakeGrid() : openGrid = MakeGrid() : noticeGrid = MakeGrid()
        With scheduleTabs
            Dim scheduleTab As New TabPage("My schedule") With {.BackColor = Color.White}, openTab As New TabPage("Open shifts") With {.BackColor = Color.White}
            Dim viewGrid As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .BackColor = UiKit.Background, .ColumnCount = 1, .RowCount = 2, .Margin = New Padding(0)}
            viewGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            viewGrid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            viewGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            ' Each weekday column gets 100/7 percent, so the seven columns share the width evenly.
            For d0 = 0 To 6 : calendar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F / 7)) : Next
            calendar.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            Dim viewBar = UiKit.Toolbar()
            Dim calView = UiKit.Button("Calendar", True, 100), listView = UiKit.Button("List view", False, 100), modeBox = UiKit.Combo(145)
            modeBox.Items.AddRange(New Object() {"Biweekly", "Monthly"}) : modeBox.SelectedIndex = 0
            viewBar.Controls.AddRange(New Control() {calView, listView, modeBox})
            ' Going from Monthly back to Biweekly while the anchor lies in the current month moves
            ' it to today, so the two-week view opens on this week rather than on the week holding
            ' the first of the month. Any other change keeps the anchor and lets RangeStart
            ' reinterpret it for the new mode.
            AddHandler modeBox.SelectedIndexChanged, Sub()
                                                         If modeBox.SelectedItem IsNot Nothing Then
                                                             Dim wasMonthly = mode = "Monthly"
                                                             mode = CStr(modeBox.SelectedItem)
                                                             If wasMonthly AndAlso mode = "Biweekly" Then
                                                                 If first.Year = Date.Today.Year Then
                                                                     If first.Month = Date.Today.Month Then
                                                                         first = Date.Today
                                                                     End If
                                                                 End If
                                                             End If
                                                             Reload()
                                                         End If
                                                     End Sub
            ' The list grid and the calendar host share one panel. The two view buttons switch
            ' which one is visible and bring it to the front, and the calendar is shown first.
            scheduleGrid.Dock = DockStyle.Fill : scheduleGrid.Visible = False
            Dim calendarHost As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = UiKit.Background}
            ' The calendar is docked to the top of an auto-scrolling host so that the explicit
            ' Height set by RenderCalendar can exceed the host and scroll instead of being
            ' squeezed.
            calendar.Dock = DockStyle.Top : calendarHost.Controls.Add(calendar)
            Dim calendarPanel As New Panel() With {.Dock = DockStyle.Fill, .Margin = New Padding(0), .BackColor = UiKit.Background}
            viewBar.Dock = DockStyle.Fill
            calendarPanel.Controls.Add(scheduleGrid) : calendarPanel.Controls.Add(calendarHost)
            viewGrid.Controls.Add(viewBar, 0, 0) : viewGrid.Controls.Add(calendarPanel, 0, 1)
            ' The active view button takes the green fill and the other reverts to white with
            ' forest text, so only one reads as selected.
            AddHandler calView.Click, Sub()
                                          scheduleGrid.Visible = False : calendarHost.Visible = True : calendarHost.BringToFront()
                                          calView.BackColor = UiKit.Green : calView.ForeColor = Color.White
                                          listView.BackColor = Color.White : listView.ForeColor = UiKit.Forest
                                      End Sub
            AddHandler listView.Click, Sub()
                                           calendarHost.Visible = False : scheduleGrid.Visible = True : scheduleGrid.BringToFront()
                                           listView.BackColor = UiKit.Green : listView.ForeColor = Color.White
                                           calView.BackColor = Color.White : calView.ForeColor = UiKit.Forest
                                       End Sub
            scheduleTab.Controls.Add(viewGrid) : openTab.Controls.Add(MakeCard("Published openings • contact your supervisor", openGrid))
            noticeTab = New TabPage("Notices") With {.BackColor = Color.White}
            ' Notice text wraps, and only displayed rows grow to fit it, which keeps long notices
            ' readable without measuring every row.
            noticeGrid.DefaultCellStyle.WrapMode = DataGridViewTriState.True
            noticeGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
            noticeTab.Controls.Add(MakeCard("Schedule notices • next 28 days from selected week", noticeGrid))
            assignmentGrid = MakeGrid()
            ' Gives this grid a binding context of its own instead of the one it would inherit
            ' from its containers.
            assignmentGrid.BindingContext = New BindingContext()
            assignmentTab = New TabPage("My assignments") With {.BackColor = Color.White}
            assignmentGrid.DefaultCellStyle.WrapMode = DataGridViewTriState.True
            assignmentGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
            Dim assignmentsCard = MakeCard("Action required • select an assignment to open", assignmentGrid)
            Dim openAssignment = UiKit.Button("Open selected assignment", True, 210)
            openAssignment.Dock = DockStyle.Bottom
            AddHandler openAssignment.Click, Sub() OpenMyAssignment()
            ' A negative RowIndex means the header was double-clicked, which opens nothing.
            AddHandler assignmentGrid.CellDoubleClick, Sub(sender, e)
                                                           If e.RowIndex >= 0 Then OpenMyAssignment()
                                                       End Sub
            assignmentsCard.Controls.Add(openAssignment) : openAssignment.BringToFront()
            assignmentTab.Controls.Add(assignmentsCard)
            .TabPages.AddRange(New TabPage() {scheduleTab, openTab, noticeTab})
            ' The assignments tab is added only when the policy allows "Operations Center" and the
            ' account is linked. Reload and the shortcut then test for the tab's presence instead
            ' of repeating the policy check.
            If NavigationPolicies.Allowed(s, "Operations Center") AndAlso s.EmployeeId.HasValue Then .TabPages.Add(assignmentTab)
        End With
        ' Tint rows by approval status: Pending is amber, Approved is green,
        ' Rejected is soft red. Any other value falls back to the striped row design.
        AddHandler requestGrid.RowPrePaint, Sub(sender, e)
                                                ' The Contains guard skips painting before a source
                                                ' with a Status column is bound. The status is
                                                ' compared as text, so any other spelling gets the
                                                ' plain stripe.
                                                If e.RowIndex >= 0 AndAlso requestGrid.Columns.Contains("Status") Then
                                                    Dim status = Convert.ToString(requestGrid.Rows(e.RowIndex).Cells("Status").Value)
                                                    requestGrid.Rows(e.RowIndex).DefaultCellStyle.BackColor =
                                                        If(status = "Approved", Color.FromArgb(219, 244, 232),
                                                        If(status = "Pending", Color.FromArgb(255, 241, 210),
                                                        If(status = "Rejected", Color.FromArgb(253, 230, 230), UiKit.RowStripe(e.RowIndex))))
                                                End If
                                            End Sub
        Dim requestsCard = MakeCard("My time-off requests", requestGrid)
        ' Starts hidden. Selection changes and completed bindings both re-run
        ' UpdateCancelVisibility so the button tracks the current row.
        cancelRequest = UiKit.Button("Cancel my selected request", False, 225) : cancelRequest.Dock = DockStyle.Bottom : cancelRequest.Visible = False
        AddHandler requestGrid.SelectionChanged, Sub() UpdateCancelVisibility()
        AddHandler requestGrid.DataBindingComplete, Sub(sender, e) UpdateCancelVisibility()
        AddHandler cancelRequest.Click, Sub() CancelOwnRequest()
        requestsCard.Controls.Add(cancelRequest) : cancelRequest.BringToFront()
        Dim planner As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Margin = New Padding(0, 0, 12, 0)}
        ' The schedule tabs take 72 percent of the left column's height and the request card takes
        ' the remaining 28 percent.
        planner.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F)) : planner.RowStyles.Add(New RowStyle(SizeType.Percent, 72.0F)) : planner.RowStyles.Add(New RowStyle(SizeType.Percent, 28.0F))
        planner.Controls.Add(scheduleTabs, 0, 0) : planner.Controls.Add(requestsCard, 0, 1)
        ' Later assignments on this line override earlier ones, so the label ends with Padding 8
        ' and Dock Top. The next lines host it and switch AutoSize back on.
        totals = UiKit.Label("", 11, False, UiKit.Ink) : totals.Dock = DockStyle.Fill : totals.AutoSize = False : totals.Padding = New Padding(14) : totals.Font = UiKit.F(10) : totals.Padding = New Padding(8) : totals.Height = 268 : totals.Dock = DockStyle.Top
        Dim totalsHost As New Panel() With {.AutoScroll = True, .Dock = DockStyle.Fill, .BackColor = Color.White}
        totalsHost.Controls.Add(totals)
        totals.AutoSize = True
        ' Caps only the width, since a height of 0 means no limit, so the auto-sized label wraps
        ' inside the host instead of widening. For example, a 400-pixel host with a 17-pixel
        ' scroll bar gives 377, and the floor is 120.
        AddHandler totalsHost.Resize, Sub() totals.MaximumSize = New Size(Math.Max(120, totalsHost.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 6), 0)
        Dim summaryCard = MakeCard("Your dashboard", totalsHost)
        assignmentShortcut = UiKit.Button("Review my assignments", True, 210) : assignmentShortcut.Dock = DockStyle.Bottom
        assignmentShortcut.Visible = False
        AddHandler assignmentShortcut.Click, Sub() If scheduleTabs.TabPages.Contains(assignmentTab) Then scheduleTabs.SelectedTab = assignmentTab
        summaryCard.Controls.Add(assignmentShortcut) : assignmentShortcut.BringToFront()
        Dim leaveCard = MakeCard("Upcoming approved time off", leaveGrid)
        ' Shown only for linked accounts. The handler still checks the link and reports an
        ' unlinked account through the error box.
        Dim request = UiKit.Button("Request time off", True, 155) : request.Dock = DockStyle.Bottom : request.Visible = s.EmployeeId.HasValue
        AddHandler request.Click, Sub()
                                      Try
                                          If Not session.EmployeeId.HasValue Then Throw New InvalidOperationException("Your account is not linked to an employee record.")
                                          ' The editor is disposed by Using, and the page reloads
                                          ' only when the dialog returns OK.
                                          Using edit As New LeaveRequestEditor(session, Date.Today, session.EmployeeId, False)
                                              If edit.ShowDialog(Me) = DialogResult.OK Then Reload()
                                          End Using
                                      Catch ex As Exception
                                          UiKit.ErrorBox(ex)
                                      End Try
                                  End Sub
        leaveCard.Controls.Add(request) : request.BringToFront()
        Dim rightColumn As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        rightColumn.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F)) : rightColumn.RowStyles.Add(New RowStyle(SizeType.Percent, 56.0F)) : rightColumn.RowStyles.Add(New RowStyle(SizeType.Percent, 44.0F))
        rightColumn.Controls.Add(summaryCard, 0, 0) : rightColumn.Controls.Add(leaveCard, 0, 1)
        Dim workspace As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(15, 0, 15, 15)}
        workspace.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 63.0F)) : workspace.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 37.0F)) : workspace.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        workspace.Controls.Add(planner, 0, 0) : workspace.Controls.Add(rightColumn, 1, 0)
        Controls.Add(workspace) : Controls.Add(bar)
        ' In Monthly mode this goes to the first of the previous month whatever the anchor's day,
        ' so March 17 becomes February 1. In Biweekly mode it steps back exactly 14 days.
        AddHandler prev.Click, Sub()
                                   first = If(mode = "Monthly", New Date(first.Year, first.Month, 1).AddMonths(-1), first.AddDays(-14))
                                   Reload()
                               End Sub
        AddHandler nex.Click, Sub()
                                  ' Mirrors the previous button: first of the next month, or 14
                                  ' days forward.
                                  first = If(mode = "Monthly", New Date(first.Year, first.Month, 1).AddMonths(1), first.AddDays(14))
                                  Reload()
                              End Sub
        AddHandler today.Click, Sub()
                                    ' Resets the anchor to the first of the current month or to
                                    ' this week's Saturday, using the same snapping as the field
                                    ' initializer.
                                    first = If(mode = "Monthly", New Date(Date.Today.Year, Date.Today.Month, 1), Date.Today.AddDays(-(CInt(Date.Today.DayOfWeek) + 1) Mod 7))
                                    Reload()
                                End Sub
        ' Reloads only when visible and only once the date has moved past the last rendered day,
        ' so the Today highlight rolls over at midnight.
        AddHandler todayTimer.Tick, Sub(sender, e) If Visible AndAlso renderedToday <> Date.Today Then Reload()
        AddHandler VisibleChanged, Sub()
                                       ' The timer runs only while the page is visible, so hidden
                                       ' pages never reload.
                                       If Visible Then todayTimer.Start() Else todayTimer.Stop()
                                   End Sub
        ' The timer is not in the Controls tree, so it is disposed here with the page.
        AddHandler Disposed, Sub() todayTimer.Dispose()
        todayTimer.Start() : Reload()
    End Sub

    ''' <summary>
    ''' Opens the current row's assignment through the hosting MainForm using the hidden Id column.
    ''' It does nothing when no row is current, no Id column is bound, or the page is not hosted in
    ''' a MainForm.
    ''' </summary>
    Private Sub OpenMyAssignment()
        Dim row = assignmentGrid.CurrentRow
        If row Is Nothing OrElse Not assignmentGrid.Columns.Contains("Id") Then Return
        TryCast(FindForm(), MainForm)?.OpenNotification("Operations", "Assignment #" & Convert.ToString(row.Cells("Id").Value))
    End Sub

    ''' <summary>
    ''' The button shows only for a linked account whose current row is a bound DataRowView with a
    ''' CanCancel value of "Yes", which Reload computes for each request.
    ''' </summary>
    Private Sub UpdateCancelVisibility()
        If cancelRequest Is Nothing Then Return
        Dim row = TryCast(If(requestGrid.CurrentRow Is Nothing, Nothing, requestGrid.CurrentRow.DataBoundItem), DataRowView)
        cancelRequest.Visible = session.EmployeeId.HasValue AndAlso row IsNot Nothing AndAlso row.Row.Table.Columns.Contains("CanCancel") AndAlso CStr(row!CanCancel) = "Yes"
    End Sub

    ''' <summary>
    ''' Repeats the CanCancel check because it reads the row again at click time. It then requires a
    ''' non-blank reason before recording the request as "Cancelled" through WorkforceStore.Review
    ''' and reloading.
    ''' </summary>
    Private Sub CancelOwnRequest()
        Dim row = If(requestGrid.CurrentRow Is Nothing, Nothing, TryCast(requestGrid.CurrentRow.DataBoundItem, DataRowView))
        If row Is Nothing Then Return
        If Not row.Row.Table.Columns.Contains("CanCancel") OrElse CStr(row!CanCancel) <> "Yes" Then UiKit.Notify("Only pending or eligible approved requests can be cancelled.") : Return
        Dim reason = UiKit.Prompt("Enter the reason for cancelling your request. The record remains in your history.", "Cancel my request")
        ' A blank or whitespace reason ends the action without any change.
        If String.IsNullOrWhiteSpace(reason) Then Return
        Try
            WorkforceStore.Review(session, CLng(row!Id), "Cancelled", reason)
            Reload()
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Read-only grids whose columns come from whatever DataTable Reload binds, filling the
    ''' available width.
    ''' </summary>
    Private Shared Function MakeGrid() As DataGridView
        Dim grid = UiKit.Table() : grid.ReadOnly = True : grid.AutoGenerateColumns = True : grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill : Return grid
    End Function

    ''' <summary>
    ''' Wraps a body control in a white card with a 40-pixel caption. The body is added before the
    ''' header, so the header docks to the top first and the body fills what remains.
    ''' </summary>
    Private Shared Function MakeCard(ByVal caption As String, ByVal body As Control) As Panel
        Dim box As New WorkforceSurface() With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(8), .Margin = New Padding(0, 0, 0, 10)}
        Dim head = UiKit.Label(caption, 13, True, UiKit.Forest) : head.AutoSize = False : head.Dock = DockStyle.Top : head.Height = 40 : head.Padding = New Padding(5, 5, 0, 0)
        body.Dock = DockStyle.Fill : box.Controls.Add(body) : box.Controls.Add(head) : Return box
    End Function

    ''' <summary>
    ''' Columns added by name alone are String columns, so every table Reload builds holds text, and
    ''' its sorting and comparisons are textual.
    ''' </summary>
    Private Shared Function MakeTable(ByVal ParamArray columns() As String) As DataTable
        Dim table As New DataTable()
        For Each c In columns : table.Columns.Add(c) : Next
        Return table
    End Function

    ' Sums the employee's worked hours from raw rows for every pay period
    ' overlapping the given range.
    Private Function ActualHours(ByVal emp As Long, ByVal start As Date, ByVal last As Date) As Decimal
        Dim total As Decimal = 0
        For Each period As DataRow In StoreTime.PayPeriods().Rows
            ' Keeps a pay period when it overlaps the range, meaning it starts on or before the
            ' last day and ends on or after the first. The comparison is ordinal on text, which
            ' relies on both sides being chronologically sortable strings.
            If String.CompareOrdinal(CStr(period("StartDate")), Database.Iso(last)) <= 0 AndAlso String.CompareOrdinal(CStr(period("EndDate")), Database.Iso(start)) >= 0 Then
                ' Only rows dated inside the range are summed. For a range of 03-02 to 03-15 and
                ' periods of 02-24 to 03-08 and 03-09 to 03-22, the first period adds 03-02 to
                ' 03-08 and the second adds 03-09 to 03-15.
                total += StoreTime.Rows(session, emp, CLng(period("Id"))).
                    Where(Function(x) x.WorkDate >= start AndAlso x.WorkDate <= last).Sum(Function(x) x.WorkedHours)
            End If
        Next
        Return total
    End Function


    ''' <summary>
    ''' Lets the host refresh the page when it is shown again. It reloads with the current mode and
    ''' anchor.
    ''' </summary>
    Friend Sub ResumeWorkspace()
        Reload()
    End Sub

    ''' <summary>
    ''' In Monthly mode this gives the first of the anchor's month. Otherwise it snaps the anchor
    ''' back to its Saturday, so an anchor of Tuesday, March 12 gives Saturday, March 9.
    ''' </summary>
    Private Function RangeStart() As Date
        Return If(mode = "Monthly", New Date(first.Year, first.Month, 1), first.AddDays(-(CInt(first.DayOfWeek) + 1) Mod 7))
    End Function

    ''' <summary>
    ''' Biweekly ranges run 14 days inclusive, Saturday through the second Friday. Monthly ranges
    ''' end on the month's last day, for example March 1 to March 31.
    ''' </summary>
    Private Function RangeEnd() As Date
        Dim startDate = RangeStart()
        Return If(mode = "Monthly", startDate.AddMonths(1).AddDays(-1), startDate.AddDays(13))
    End Function

    ''' <summary>
    ''' Moves the anchor to the notified day, if one is given, which RangeStart then snaps to its
    ''' week or month. It reloads and shows the first tab. For leave notices it then selects the
    ''' matching request by comparing Ids as text.
    ''' </summary>
    Friend Sub OpenNotification(ByVal category As String, ByVal day As Date?, ByVal recordId As Long)
        If day.HasValue Then first = day.Value
        Reload()
        scheduleTabs.SelectedIndex = 0
        If category = "Leave" AndAlso recordId > 0 Then
            For Each row As DataGridViewRow In requestGrid.Rows
                If Convert.ToString(row.Cells("Id").Value) = recordId.ToString() Then
                    ' The Dates cell is made current because the Id column is hidden, and a hidden
                    ' cell cannot be the current cell.
                    requestGrid.CurrentCell = row.Cells("Dates")
                    requestGrid.Focus()
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub RenderCalendar(ByVal schedule As DataTable)
        ' Layout is suspended while dozens of cells are rebuilt, and the Finally block resumes it
        ' even if building throws.
        calendar.SuspendLayout()
        Try
            ' Removed children are disposed explicitly, since removal alone would leave their
            ' handles alive across reloads.
            Do While calendar.Controls.Count > 0
                Dim child = calendar.Controls(0)
                calendar.Controls.RemoveAt(0)
                child.Dispose()
            Loop
            ' The grid starts on the Saturday on or before the range start. In Biweekly mode that
            ' is the start itself, and in Monthly mode it may reach back into the previous month.
            Dim start = RangeStart(), last = RangeEnd(), grid = start.AddDays(-(CInt(start.DayOfWeek) + 1) Mod 7)
            ' For March 2024, the 1st is a Friday, so the grid starts on February 24. That covers
            ' 36 days to March 31, plus 1 gives 37 days, and 37/7 rounds up to 6 rows.
            Dim rows = CInt(Math.Ceiling(((last - grid).TotalDays + 1) / 7.0R))
            ' Row 0 is the 28-pixel header. Six monthly rows give a height of 32 + 6 × 125 = 782,
            ' and two biweekly rows give 32 + 2 × 160 = 352, which the scrolling host
            ' accommodates.
            calendar.RowStyles.Clear() : calendar.RowCount = rows + 1 : calendar.Height = 32 + rows * If(mode = "Monthly", 125, 160)
            calendar.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
            For i = 1 To rows : calendar.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F / rows)) : Next
            For i = 0 To 6
                ' Header names come from the grid's first seven dates in the current culture,
                ' which puts Saturday first.
                Dim header = UiKit.Label(grid.AddDays(i).ToString("dddd"), 9, True, Color.White) : header.AutoSize = False : header.Dock = DockStyle.Fill : header.Margin = New Padding(2, 0, 2, 2) : header.TextAlign = ContentAlignment.MiddleCenter : header.BackColor = UiKit.Forest
                calendar.Controls.Add(header, i, 0)
            Next
            For offset = 0 To rows * 7 - 1
                ' Cells outside the range still show their date, greyed, so the month grid keeps
                ' full weeks.
                Dim current = grid.AddDays(offset), isToday = current.Date = Date.Today, inRange = current >= start AndAlso current <= last
                Dim item As New WorkforceSurface() With {.Dock = DockStyle.Fill, .Margin = New Padding(2), .BackColor = If(isToday, Color.FromArgb(231, 217, 250), If(inRange, Color.White, Color.FromArgb(234, 232, 239))), .Padding = New Padding(3)}
                ' Nested day layout: the date stays locked at the top while the
                ' shifts below scroll independently. Without this isolation, a
                ' busy day pushes the date off-screen and the user loses context.
                Dim day As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Margin = New Padding(0), .BackColor = item.BackColor}
                day.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
                day.RowStyles.Add(New RowStyle(SizeType.Absolute, 29))
                day.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                Dim number = UiKit.Label(current.ToString("MM-dd-yyyy") & If(isToday, " • Today", ""), 9, True, If(isToday, Color.White, If(inRange, UiKit.Forest, UiKit.Muted))) : number.AutoSize = False : number.Dock = DockStyle.Fill : number.Margin = New Padding(0) : number.TextAlign = ContentAlignment.MiddleCenter : number.BackColor = If(isToday, UiKit.Green, UiKit.Mint) : number.AutoEllipsis = True
                Dim daySchedule As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .Margin = New Padding(0), .Padding = New Padding(2), .BackColor = item.BackColor}
                ' Matches rows by the DayKey text that Reload built with Database.Iso, so the
                ' calendar and the list agree on each day.
                Dim rowsForDay = schedule.Select().Where(Function(r) CStr(r!DayKey) = Database.Iso(current)).ToArray()
                If inRange Then
                    ' Controls docked to the top stack with the last-added one highest, so walking
                    ' the sorted rows in reverse keeps them in time order from top to bottom.
                    For Each source As DataRow In rowsForDay.Reverse()
                        ' Skips the filler rows Reload adds with an empty Time for days without
                        ' entries, because the calendar draws its own placeholder below.
                        If CStr(source!Time) = "" Then Continue For
                        Dim entry = CStr(source!Shift) & vbLf & CStr(source!Time)
                        Dim label = UiKit.Label(entry, 9, True, UiKit.Forest)
                        ' All-day blocks get a green chip and timed shifts a purple one. Chips are
                        ' shorter in Monthly mode to fit the shorter rows.
                        label.AutoSize = False : label.Dock = DockStyle.Top : label.Height = If(mode = "Monthly", 42, 60) : label.Padding = New Padding(3) : label.BackColor = If(CStr(source!Time) = "All day", Color.FromArgb(222, 242, 232), Color.FromArgb(232, 218, 250))
                        ' The truncated calendar chip is never the only reference.
                        ' Double-clicking reveals the complete shift detail.
                        Dim detail = CStr(source!Shift) & vbCrLf & CStr(source!Time) & vbCrLf & CStr(source!Notes)
                        ' The detail text and the date are declared inside the loop, so each
                        ' chip's handler shows its own shift rather than the last one built.
                        AddHandler label.DoubleClick, Sub() MessageBox.Show(Me, detail, current.ToString("MM-dd-yyyy"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                        daySchedule.Controls.Add(label)
                    Next
                End If
                ' Out-of-range days get no placeholder, which leaves them visibly empty.
                If daySchedule.Controls.Count = 0 Then
                    If inRange Then
                        Dim empty = UiKit.Label("No published shift", 8, False, UiKit.Muted) : empty.AutoSize = False : empty.Dock = DockStyle.Top : empty.Height = 35
                        daySchedule.Controls.Add(empty)
                    End If
                End If
                day.Controls.Add(number, 0, 0) : day.Controls.Add(daySchedule, 0, 1)
                item.Controls.Add(day)
                ' Offset 9 lands in column 9 Mod 7 = 2 and row 1 + 9 \ 7 = 2, below the header
                ' row.
                calendar.Controls.Add(item, offset Mod 7, 1 + offset \ 7)
            Next
        Finally
            calendar.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds every table from the stores for the current range and binds them in one pass. Store
    ''' reads and the direct queries happen inside one database scope, and UI binding happens after
    ''' the scope closes.
    ''' </summary>
    Private Sub Reload()
        Dim start = RangeStart(), last = RangeEnd()
        ' This label is set before the Try, so it shows the new range even when loading later
        ' fails.
        weekLabel.Text = If(mode = "Monthly", start.ToString("MMMM yyyy"), start.ToString("MM-dd-yyyy") & " – " & last.ToString("MM-dd-yyyy"))
        Dim schedule = MakeTable("Date", "Time", "Shift", "Notes", "DayKey"), open = MakeTable("Date", "Time", "Shift", "Division")
        Dim leaves = MakeTable("Id", "Dates", "Type", "Reason", "Hours", "Status", "CanCancel"), approved = MakeTable("Dates", "Time off", "Hours")
        Dim tasks = MakeTable("Id", "Assignment", "Due", "Priority", "Status", "Instructions", "Next action")
        Try
            Dim coverage As DataTable
            Dim linked As DataTable
            Dim richText As String
            Dim employeeId As Long?
            Using scope = Database.OpenScope()
                employeeId = session.EmployeeId
                If Not employeeId.HasValue Then
                    totals.Text = "Your account is not linked to an employee. Ask an administrator to link it."
                Else
                    ' The brackets are needed because Stop is a Visual Basic keyword.
                    Dim employee = employeeId.Value, [stop] = last
                    ' Assignments are read only when the assignments tab exists, keeping only this
                    ' employee's items that are neither Completed nor Cancelled.
                    If scheduleTabs.TabPages.Contains(assignmentTab) Then
                        For Each item As DataRow In OperationsStore.Tasks(session).Rows
                            If CLng(item!EmployeeId) = employee AndAlso {"Completed", "Cancelled"}.Contains(CStr(item!Status)) = False Then
                                Dim status = CStr(item!Status)
                                ' The next-action text follows the status: "Awaiting review"
                                ' waits, "Assigned" must be started, and any other open status
                                ' must be finished and submitted.
                                tasks.Rows.Add(CStr(item!Id), CStr(item!Title), CStr(item!DueDate), CStr(item!Priority), status, CStr(item!Instructions), If(status = "Awaiting review", "Wait for supervisor review", If(status = "Assigned", "Start and complete assignment", "Complete work and submit for review")))
                            End If
                        Next
                    End If
                    ' Read published shifts across the selected calendar range.
                    For Each item As DataRow In WorkforceStore.Shifts(session, employee, start, [stop], True).Rows
                        ' Only published shifts reach the employee's view.
                        If CStr(item!Status) <> "Published" Then Continue For
                        Dim startAt = WorkforceStore.ParseStamp(item!StartAt), endAt = WorkforceStore.ParseStamp(item!EndAt)
                        ' A shift that started before the range is not listed on its start day. It
                        ' can still appear through the carry row below.
                        If startAt.Date >= start Then schedule.Rows.Add(startAt.ToString("ddd, MM-dd-yyyy"), startAt.ToString("HHmm") & "–" & endAt.ToString("HHmm") & If(endAt.Date > startAt.Date, " +1 day", ""), CStr(item!Label), CStr(item!Notes), Database.Iso(startAt.Date))

                        ' A shift that crosses midnight is a single payable record
                        ' but is also shown on the day it ends, so it does not
                        ' disappear from that day's view.
                        If endAt.Date > startAt.Date AndAlso endAt.Date >= start AndAlso endAt.Date <= [stop] AndAlso endAt.TimeOfDay > TimeSpan.Zero Then
                            ' A shift from 2200 Friday to 0600 Saturday lists "2200–0600 +1 day"
                            ' on Friday and "0000–0600" on Saturday. One ending exactly at
                            ' midnight adds no carry row.
                            schedule.Rows.Add(endAt.ToString("ddd, MM-dd-yyyy"),
                                               "0000–" & endAt.ToString("HHmm"),
                                               CStr(item!Label) & " (overnight carry)",
                                               CStr(item!Notes), Database.Iso(endAt.Date))
                        End If
                    Next
                    ' Day blocks become "All day" rows. Day statuses show their category as the
                    ' shift name, and other blocks show as approved time off with the category in
                    ' the notes.
                    For Each item As DataRow In WorkforceStore.Blocks(session, employee, start, [stop]).Rows
                        Dim category = CStr(item!Category), day = Date.ParseExact(CStr(item!Day), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                        schedule.Rows.Add(day.ToString("ddd, MM-dd-yyyy"), "All day", If(WorkforceStore.IsDayStatus(item), category, "Time Off - Approved"), If(WorkforceStore.IsDayStatus(item), "", category), Database.Iso(day))
                    Next
                    ' Ids of this employee's requests that are linked to scheduled leave already
                    ' marked Applied. These requests are offered no cancel.
                    linked = Database.Table(scope.Connection, "SELECT DISTINCT q.Id FROM WorkforceLeaveRequests q JOIN WorkforceLeaveLinks l ON l.RequestId=q.Id JOIN ScheduledLeave z ON z.Id=l.ScheduleId WHERE q.EmployeeId=@e AND z.Status='Applied'", "@e", employee)
                    ' Requests are ordered by their StartDate text, which keeps them
                    ' chronological.
                    For Each item In WorkforceStore.Requests(session, False).AsEnumerable().Where(Function(x) CLng(x!EmployeeId) = employee).OrderBy(Function(x) CStr(x!StartDate))
                        Dim firstDay = Date.ParseExact(CStr(item!StartDate), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), lastDay = Date.ParseExact(CStr(item!EndDate), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), day = firstDay.ToString("MM-dd-yyyy") & " – " & lastDay.ToString("MM-dd-yyyy")
                        ' Hours are the inclusive day count times HoursPerDay, so 03-04 to 03-06
                        ' at 8 gives 3 × 8 = 24. CanCancel is "Yes" only for Pending or Approved
                        ' requests not in the linked set.
                        leaves.Rows.Add(CStr(item!Id), day, CStr(item!PayKind), CStr(item!Reason), ((CDec((lastDay - firstDay).TotalDays) + 1) * CDec(item!HoursPerDay)).ToString("0.##"), CStr(item!Status), If({"Pending", "Approved"}.Contains(CStr(item!Status)) AndAlso Not linked.AsEnumerable().Any(Function(x) CLng(x!Id) = CLng(item!Id)), "Yes", "No"))
                        ' Approved requests whose last day is today or later stay listed,
                        ' including leave already under way.
                        If lastDay >= Date.Today AndAlso CStr(item!Status) = "Approved" Then
                            approved.Rows.Add(day, CStr(item!PayKind) & " • " & CStr(item!Reason), ((CDec((lastDay - firstDay).TotalDays) + 1) * CDec(item!HoursPerDay)).ToString("0.##"))
                        End If
                    Next
                    ' Open shifts cover the whole range and keep only published ones. They are not
                    ' filtered to this employee.
                    For Each item As DataRow In CoverageStore.OpenShifts(session, start, [stop]).Rows
                        If CStr(item!Status) <> "Published" Then Continue For
                        Dim startAt = WorkforceStore.ParseStamp(item!StartAt), endAt = WorkforceStore.ParseStamp(item!EndAt)
                        open.Rows.Add(startAt.ToString("ddd, MM-dd-yyyy"), startAt.ToString("HHmm") & "–" & endAt.ToString("HHmm") & If(endAt.Date > startAt.Date, " +1 day", ""), CStr(item!Label), CStr(item!Division))
                    Next
                    ' The scheduled total is given the day after the last day as its end, and the
                    ' previous window ends at the range start in the same way.
                    Dim hours = WorkforceStore.PublishedHours(session, employee, start, [stop].AddDays(1))
                    ' The previous window has the same length as the current range. A 14-day range
                    ' compares with the 14 days before it, while March 2024 (31 days) compares
                    ' with January 30 to February 29 rather than with February.
                    Dim previousHours = WorkforceStore.PublishedHours(session, employee, start.AddDays(-(([stop] - start).Days + 1)), start)
                    Dim workedHours = ActualHours(employee, start, [stop])
                    ' ActualHours takes inclusive bounds, so the previous window ends on the day
                    ' before the range start.
                    Dim previousWorked = ActualHours(employee, start.AddDays(-(([stop] - start).Days + 1)), start.AddDays(-1))
                    ' Counts pending requests across every loaded request, not only those inside
                    ' the range.
                    Dim pending = leaves.AsEnumerable().Count(Function(item) CStr(item!Status) = "Pending")
                    ' Show the vacation, sick, and holiday balances.
                    Dim balances = StoreHR.Balances(session, employee)
                    ' Only the Vacation, Sick and Holiday balances are shown, joined with bars,
                    ' each formatted to at most two decimals.
                    richText = String.Join("  |  ", balances.AsEnumerable().Where(Function(item) {"Vacation", "Sick", "Holiday"}.Contains(CStr(item!Category))).
                      Select(Function(item) CStr(item!Category) & " " & CDec(item!Available).ToString("0.##") & "h"))
                    ' Query the next published shift directly so the dashboard
                    ' states whether one exists and when it occurs.
                    Dim nextRows = Database.Table(scope.Connection, "SELECT StartAt,EndAt,Label FROM WorkforcePublishedShifts WHERE EmployeeId=@e AND EndAt>@n ORDER BY StartAt LIMIT 1",
                        "@e", employee, "@n", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture))
                    ' The query compares EndAt with the current time formatted as invariant text,
                    ' so a shift already in progress still counts as the next shift.
                    Dim nextShift = "No upcoming published shift"
                    If nextRows.Rows.Count > 0 Then
                        Dim item = nextRows.Rows(0)
                        nextShift = WorkforceStore.ParseStamp(item!StartAt).ToString("ddd MM-dd-yyyy HHmm") & " – " & WorkforceStore.ParseStamp(item!EndAt).ToString("MM-dd-yyyy HHmm") & " | " & CStr(item!Label)
                    End If
                    ' Assignment figures are appended to this text after the grids are bound.
                    totals.Text = $"Scheduled: {hours:0.00}h  |  Previous: {previousHours:0.00}h" & vbCrLf &
                        $"Worked: {workedHours:0.00}h  |  Previous: {previousWorked:0.00}h" & vbCrLf & vbCrLf &
                        "Next shift: " & nextShift & vbCrLf & vbCrLf &
                        $"Time off: {pending} pending • {approved.Rows.Count} upcoming approved" & vbCrLf &
                        "Available today: " & richText
                End If
                ' Notices cover at least 28 days from the range start, or the full month when it
                ' is longer. They are loaded even for an unlinked account.
                coverage = CoverageStore.Events(session, start, If(last > start.AddDays(27), last, start.AddDays(27)))
            End Using
            ' Each day in the range without a row gets a filler row with an empty Time, so the
            ' list view shows every day for a linked account.
            If employeeId.HasValue Then
                For offset = 0 To (last - start).Days
                    Dim day = start.AddDays(offset), iso = Database.Iso(day)
                    If Not schedule.AsEnumerable().Any(Function(item) CStr(item!DayKey) = iso) Then schedule.Rows.Add(day.ToString("ddd, MM-dd-yyyy"), "", "No published shift", "", iso)
                Next
            End If
            ' ToTable materializes the sorted view, so later loops and RenderCalendar see rows by
            ' date and then by Time text. "All day" sorts after digit times.
            Dim sorted = schedule.DefaultView : sorted.Sort = "DayKey ASC, Time ASC" : schedule = sorted.ToTable()
            For Each row As DataRow In schedule.Rows
                ' The Today marker is added after sorting because Date is display text and not a
                ' sort key.
                If CStr(row!DayKey) = Database.Iso(Date.Today) Then row!Date = CStr(row!Date) & " • Today"
            Next
            RenderCalendar(schedule)
            scheduleGrid.DataSource = schedule : scheduleGrid.Columns("DayKey").Visible = False
            ' The stripe flips at each new day, so all rows of one day share a band. The first row
            ' of a day gets a bold date and later rows a muted one.
            Dim lastKey = "", bandy = False
            For Each gridRow As DataGridViewRow In scheduleGrid.Rows
                Dim key = Convert.ToString(gridRow.Cells("DayKey").Value)
                If key <> lastKey Then
                    bandy = Not bandy : lastKey = key : gridRow.Cells("Date").Style.Font = UiKit.F(10, True)
                Else
                    gridRow.Cells("Date").Style.ForeColor = UiKit.Muted
                End If
                gridRow.DefaultCellStyle.BackColor = If(bandy, UiKit.TableStripe, Color.White)
                ' The all-day tint replaces the stripe, and the today styling below overrides both
                ' because it is applied last.
                If Convert.ToString(gridRow.Cells("Time").Value) = "All day" Then
                    gridRow.DefaultCellStyle.BackColor = Color.FromArgb(222, 242, 232)
                End If
                If key = Database.Iso(Date.Today) Then
                    gridRow.DefaultCellStyle.BackColor = Color.FromArgb(231, 217, 250)
                    gridRow.Cells("Date").Style.ForeColor = UiKit.Green : gridRow.Cells("Date").Style.Font = UiKit.F(10, True)
                    gridRow.DefaultCellStyle.SelectionBackColor = UiKit.Green : gridRow.DefaultCellStyle.SelectionForeColor = Color.White
                End If
            Next
            ' Set only after a complete render, so the timer's date check stays accurate.
            renderedToday = Date.Today
            scheduleGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
            ' Id and CanCancel are bound for lookups and cancel rules but hidden from view. The
            ' cancel button is then rechecked against the new rows.
            requestGrid.DataSource = leaves : requestGrid.Columns("Id").Visible = False : requestGrid.Columns("CanCancel").Visible = False
            leaveGrid.DataSource = approved : openGrid.DataSource = open : UpdateCancelVisibility()
            If scheduleTabs.TabPages.Contains(assignmentTab) Then
                assignmentGrid.DataSource = tasks : assignmentGrid.Columns("Id").Visible = False
                assignmentTab.Text = $"My assignments ({tasks.Rows.Count})"
                ' Every open assignment not awaiting review counts as needing action.
                Dim action = tasks.AsEnumerable().Count(Function(row) CStr(row!Status) <> "Awaiting review")
                assignmentShortcut.Visible = tasks.Rows.Count > 0 : assignmentShortcut.Text = $"My assignments ({action} need action)"
                ' "Next" names the first task in the order OperationsStore.Tasks returned. This
                ' method does not sort tasks.
                If tasks.Rows.Count > 0 Then totals.Text &= vbCrLf & vbCrLf & $"Operations: {action} need action • {tasks.Rows.Count - action} awaiting review" & vbCrLf & "Next: " & CStr(tasks.Rows(0)("Assignment")) & " • due " & CStr(tasks.Rows(0)("Due"))
            End If
            ' The tab caption carries the notice count for the loaded window.
            noticeGrid.DataSource = coverage : noticeTab.Text = $"Notices ({coverage.Rows.Count})"
            If noticeGrid.Columns.Contains("Id") Then
                noticeGrid.Columns("Id").Visible = False
            End If
            If noticeGrid.Columns.Contains("ColorHex") Then noticeGrid.Columns("ColorHex").Visible = False
            For Each row As DataGridViewRow In noticeGrid.Rows
                ' Each notice row is painted in its decoded color, with a contrasting text color,
                ' even when selected, so the color stays visible.
                Dim color = ScheduleNoticeEditor.DecodeColor(Convert.ToString(row.Cells("ColorHex").Value))
                row.DefaultCellStyle.BackColor = color : row.DefaultCellStyle.ForeColor = ModernPaint.ContrastInk(color)
                row.DefaultCellStyle.SelectionBackColor = color : row.DefaultCellStyle.SelectionForeColor = ModernPaint.ContrastInk(color)
            Next
        Catch ex As Exception
            ' Any failure in loading or binding is shown in the error box. Whatever was already
            ' assigned before the failure stays on screen.
            UiKit.ErrorBox(ex)
        End Try
    End Sub

End Class
