''' <summary>
''' Holds every control of the leave screen together with the cached request table and calendar maps
''' that Reload fills and the bind methods read back.
''' </summary>
Public NotInheritable Class LeaveCenterPage
    Inherits UserControl
    ''' <summary>
    ''' Controls the handlers reach after construction. reviewActions is ordered Approve, Reject,
    ''' Cancel request; UpdateSelectionActions and Reload rely on index 2 being the cancel button.
    ''' metricCards is keyed by the exact status text that is also written into statusFilter.
    ''' </summary>
    Private ReadOnly session As UserSession, workspaceTabs As WorkforceTabs, requestTab As TabPage,
        calendar As DataGridView, requests As DataGridView, title As Label, details As Label,
        statusFilter As ComboBox, upcoming As DataGridView, annual As DataGridView,
        requestTitle As Label, upcomingTitle As Label, yearBox As NumericUpDown,
        kindBox As ComboBox, employeeFilter As TextBox, inactiveBox As CheckBox,
        monthOnly As CheckBox, payFilter As ComboBox, metricText As Label,
        selectedRequestInfo As Label, metricCards As New Dictionary(Of String, Button)(StringComparer.Ordinal),
        newAction As Button, reviewActions() As Button, editAction As Button
    ''' <summary>
    ''' Copied in Reload from the LeaveReview feature flag and CommunicationStore.MayVoid. The
    ''' Can*Selection checks read these copies, so button states reflect the last Reload, not the
    ''' current setting.
    ''' </summary>
    Private correctionEnabled As Boolean, voidAllowed As Boolean
    Private ReadOnly exports() As Button
    Private ReadOnly historyToggle As Button
    ''' <summary>
    ''' month is always the first day of the displayed month. selectedDay seeds new requests.
    ''' allRequests is the shared source for every grid and count, and stays Nothing until the first
    ''' Reload succeeds.
    ''' </summary>
    Private selectedDay As Date = Date.Today, historyMode As Boolean,
        month As New Date(Date.Today.Year, Date.Today.Month, 1), allRequests As DataTable
    ''' <summary>
    ''' Rebuilt from scratch on each Reload. dayDetails holds the text lines per approved day, and
    ''' approvedDays marks the cells painted green.
    ''' </summary>
    Private ReadOnly dayDetails As New Dictionary(Of Date, List(Of String)),
        approvedDays As New HashSet(Of Date)

    ''' <summary>
    ''' Builds the toolbar, the four tabs, the status cards and every handler. It ends with Reload,
    ''' which fetches data and binds all grids.
    ''' </summary>
    Sub New(s As UserSession)
        session = s : BackColor = UiKit.Background
        Dim b = UiKit.Toolbar(DockStyle.Top, Nothing)
        Dim c = UiKit.Button("‹", False, 38), d = UiKit.Button("›", False, 38), f = UiKit.Button("Today", False, 72)
        title = UiKit.Label("", 13, True, UiKit.Forest) : title.AutoSize = False : title.Width = 175 : title.Height = 32
        ' Only planners or employees see the add button. Reload later enables it only when the
        ' LeaveRequests feature is on.
        newAction = UiKit.Button("+ Add time off", True, 135) : newAction.Visible = WorkforceStore.CanPlan(s) OrElse s.Role = "Employee"
        Dim refresh = UiKit.Button("Refresh", False, 85)
        Dim toggle = UiKit.Button("View history", False, 108)
        historyToggle = toggle
        b.Controls.AddRange({newAction, toggle, c, f, d, title, refresh})
        ' Flips between the pending queue and full history. Setting statusFilter also raises its
        ' own change handler, so BindQueue runs twice. The second toggle handler added further
        ' down then switches to the request tab.
        AddHandler toggle.Click, Sub()
                                     historyMode = Not historyMode
                                     toggle.Text = If(historyMode, "View requests", "View history")
                                     statusFilter.SelectedItem = If(historyMode, "All", "Pending")
                                     BindQueue()
                                 End Sub
        ' The month grid is read-only text cells. Each cell's Tag carries its Date, which the
        ' click and double-click handlers cast back.
        calendar = UiKit.Table() : calendar.ReadOnly = True : calendar.SelectionMode = DataGridViewSelectionMode.CellSelect
        calendar.CellBorderStyle = DataGridViewCellBorderStyle.None : calendar.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(241, 237, 246)
        calendar.ColumnHeadersDefaultCellStyle.ForeColor = UiKit.Ink : calendar.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        calendar.DefaultCellStyle.WrapMode = DataGridViewTriState.[True] : calendar.DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
        calendar.DefaultCellStyle.Padding = New Padding(7, 5, 2, 2)
        calendar.RowTemplate.Height = 92 : calendar.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        calendar.ScrollBars = ScrollBars.Vertical
        ' Columns run Sunday to Saturday. This matches Reload, which starts the grid on the Sunday
        ' found by subtracting DayOfWeek, where Sunday is zero.
        For Each day In {"SUN", "MON", "TUE", "WED", "THU", "FRI", "SAT"}
            calendar.Columns.Add(New DataGridViewTextBoxColumn With {
                .HeaderText = day, .Name = day, .SortMode = DataGridViewColumnSortMode.NotSortable, .MinimumWidth = 45
            })
        Next
        details = UiKit.Label("Select a day to see leave details.", 9, False, UiKit.Ink) : details.AutoSize = False
        details.Dock = DockStyle.Bottom : details.Height = 88 : details.Padding = New Padding(8, 5, 0, 0)
        Dim ctl As New WorkforceSurface With {
            .Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(9)
        }
        ' The Fill grid is added before the bottom details label. The later-added docked label is
        ' laid out first and keeps its 88 pixels, and the grid takes what remains.
        ctl.Controls.Add(calendar) : ctl.Controls.Add(details)
        Dim requestControls = UiKit.Toolbar(DockStyle.Top, Nothing)
        requestTitle = UiKit.Label("Requests", 12, True, UiKit.Forest)
        requestControls.Controls.Add(requestTitle)
        statusFilter = UiKit.Combo(108) : statusFilter.Items.AddRange(
            {"All", "Pending", "Approved", "Rejected", "Cancelled"}) : statusFilter.SelectedItem = "Pending"
        requestControls.Controls.Add(statusFilter)
        ' The local Approve button shadows the reviewActions field until the array is stored on
        ' the next line. Later handlers that say reviewActions in this constructor mean this
        ' Approve button.
        Dim reviewActions = UiKit.Button("Approve", True, 91), reject = UiKit.Button("Reject", False, 76),
            cancelRequest = UiKit.Button("Cancel request", False, 119)
        Me.reviewActions = {reviewActions, reject, cancelRequest}
        reviewActions.Visible = WorkforceStore.CanReview(s)
        reject.Visible = reviewActions.Visible
        ' Cancel is offered to anyone tied to an employee record and to administrators.
        ' CanCancelSelection still decides per row.
        cancelRequest.Visible = s.EmployeeId IsNot Nothing OrElse s.Role = "Administrator"
        Dim reschedule = UiKit.Button("Reschedule mine", False, 142)
        reschedule.Visible = s.EmployeeId IsNot Nothing
        AddHandler reschedule.Click, Sub() RescheduleSelected()
        Dim delegateAction = UiKit.Button("Assign delegate", False, 138) : delegateAction.Visible = s.Role = "Administrator"
        AddHandler delegateAction.Click, Sub() AssignDelegate()
        editAction = UiKit.Button("Edit request", False, 112) : editAction.Visible = WorkforceStore.CanReview(s)
        editAction.Enabled = False
        AddHandler editAction.Click, Sub() EditSelected()
        requestControls.Controls.AddRange({reviewActions, reject, editAction, cancelRequest, reschedule, delegateAction})
        requests = UiKit.Table() : requests.ReadOnly = True : requests.AutoGenerateColumns = True
        requests.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Dim requestSurface As New WorkforceSurface With {
            .Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(9)
        }
        selectedRequestInfo = UiKit.Label("Select a request to review.", 10, True, UiKit.Forest)
        selectedRequestInfo.Dock = DockStyle.Bottom : selectedRequestInfo.AutoSize = False : selectedRequestInfo.Height = 105
        selectedRequestInfo.Padding = New Padding(12) : selectedRequestInfo.BackColor = Color.FromArgb(241, 237, 246)
        requestSurface.Controls.Add(requests) : requestSurface.Controls.Add(selectedRequestInfo)
        requestSurface.Controls.Add(requestControls)
        Dim requestFilters = UiKit.Toolbar(DockStyle.Top, Nothing)
        ' Including inactive employees is offered only to reviewers. Changing it forces a full
        ' Reload, because allRequests is fetched with this flag.
        employeeFilter = UiKit.Input("Find employee", 145) : inactiveBox = New CheckBox With {.Text = "Include inactive", .AutoSize = True,
            .Margin = New Padding(4, 9, 4, 3), .Visible = WorkforceStore.CanReview(s)}
        Dim requestExport = UiKit.Button("Export requests", False, 135)
        AddHandler requestExport.Click, Sub()
                                            Try
                                                ' The session and feature flag are checked again at
                                                ' click time, not taken from the Enabled state
                                                ' Reload last set, so an expired session or a newly
                                                ' disabled export is refused.
                                                If Not StoreAuth.SessionIsCurrent(session) OrElse
                                                 Not FeatureSettings.Enabled(session, "LeaveExports") Then _
                                                 Throw New UnauthorizedAccessException("Time off exports are disabled.")
                                                UiKit.ExportVisibleTable(requests, "TimeOffRequests")
                                            Catch ex As Exception : UiKit.ErrorBox(ex)
                                            End Try
                                        End Sub
        monthOnly = New CheckBox With {.Text = "Selected month only", .AutoSize = True, .Margin = New Padding(5, 9, 5, 4)}
        payFilter = UiKit.Combo(120) : payFilter.Items.AddRange({"All pay types", "Paid", "Unpaid"}) : payFilter.SelectedIndex = 0
        Dim printRequest = UiKit.Button("Print request", False, 120)
        AddHandler printRequest.Click, Sub()
                                           Try
                                               ' Printing fetches the request again with inactive
                                               ' employees included. It then reads values from that
                                               ' fetched row, not from the grid, so columns hidden
                                               ' in the grid still print.
                                               If requests.CurrentRow Is Nothing Then Throw New ArgumentException("Select a request first.")
                                               Dim id = CLng(requests.CurrentRow.Cells("Id").Value)
                                               Dim row = WorkforceStore.Requests(session, True).AsEnumerable().FirstOrDefault(Function(r) CLng(r("Id")) = id)
                                               ' If the fresh list no longer contains the id for
                                               ' this session, printing stops with an access error
                                               ' instead of using stale grid data.
                                               If row Is Nothing Then Throw New UnauthorizedAccessException()
                                               Dim layout As New List(Of PersonnelFieldLayout),
                                                   values As New Dictionary(Of String, String)(StringComparer.Ordinal)
                                               Dim ids = {"Employee", "Category", "PayKind", "StartDate", "EndDate",
                                               "HoursPerDay", "Status", "RequestedUtc", "Note", "ReviewNote"},
                                               labels = {"Employee", "Leave category", "Pay type", "Start date", "End date",
                                               "Hours per day", "Request status", "Requested UTC", "Request explanation", "Review explanation"}
                                               ' The first eight fields form a two-column grid of
                                               ' 350×88 boxes, and the last two are full-width
                                               ' 715×144 text areas. For example, item 5
                                               ' (HoursPerDay) lands at X 16+365=381, Y
                                               ' 16+2×96=208. Item 9 (ReviewNote) lands at Y
                                               ' 400+150=550.
                                               For item = 0 To ids.Length - 1
                                                   Dim area = item >= 8
                                                   layout.Add(New PersonnelFieldLayout With {
                               .Id = ids(item), .Label = labels(item),
                               .X = If(area, 16, 16 + (item Mod 2) * 365),
                               .Y = If(area, 400 + (item - 8) * 150, 16 + (item \ 2) * 96),
                               .Width = If(area, 715, 350), .Height = If(area, 144, 88)})
                                                   values.Add(ids(item), Convert.ToString(row(ids(item))))
                                               Next
                                               ' The print preview gets the field layout, the
                                               ' values and the signature data for this leave id,
                                               ' and labels two signature slots.
                                               FormPrintPreview.Show(Me, "Time off request #" & CStr(id), layout, values,
                                                SignatureStore.ForPrint(session, "Leave", id, -1),
                                                {"Requester", "Reviewer"})
                                           Catch ex As Exception : UiKit.ErrorBox(ex)
                                           End Try
                                       End Sub
        requestFilters.Controls.AddRange({employeeFilter, payFilter, monthOnly, inactiveBox,
            requestExport, printRequest})
        requestSurface.Controls.Add(requestFilters)
        Dim annualSurface As New WorkforceSurface With {
            .Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(9), .Margin = New Padding(0, 10, 0, 0)
        }
        Dim annualControls = UiKit.Toolbar(DockStyle.Top, Nothing)
        annualControls.Controls.Add(UiKit.Label("Hours approved", 12, True, UiKit.Forest))
        ' The year picker is limited to 2000–2100 and starts at the current year. Changing it only
        ' rebinds the totals tab.
        yearBox = New NumericUpDown With {.Minimum = 2000, .Maximum = 2100, .Value = Date.Today.Year,
                .Width = 73, .Margin = New Padding(4, 10, 4, 0)}
        kindBox = UiKit.Combo(108) : kindBox.Items.AddRange({"All types", "Paid", "Unpaid"}) : kindBox.SelectedIndex = 0
        Dim annualExport = UiKit.Button("Export totals", False, 120)
        AddHandler annualExport.Click, Sub()
                                           Try
                                               If Not StoreAuth.SessionIsCurrent(session) OrElse
                                                Not FeatureSettings.Enabled(session, "LeaveExports") Then _
                                                Throw New UnauthorizedAccessException("Time off exports are disabled.")
                                               UiKit.ExportVisibleTable(annual, "ApprovedLeaveTotals")
                                           Catch ex As Exception : UiKit.ErrorBox(ex)
                                           End Try
                                       End Sub
        annualControls.Controls.AddRange({yearBox, kindBox, annualExport})
        annual = UiKit.Table() : annual.ReadOnly = True : annual.AutoGenerateColumns = True
        annual.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        annualSurface.Controls.Add(annual) : annualSurface.Controls.Add(annualControls)
        Dim upcomingSurface As New WorkforceSurface With {
            .Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(9)
        }
        upcomingTitle = UiKit.Label("Upcoming time off", 12, True, UiKit.Forest) : upcomingTitle.Dock = DockStyle.Top
        upcomingTitle.Height = 38 : upcomingTitle.AutoSize = False
        upcomingTitle.Padding = New Padding(8) : upcoming = UiKit.Table() : upcoming.ReadOnly = True
        upcoming.AutoGenerateColumns = True : upcoming.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        upcomingSurface.Controls.Add(upcoming) : upcomingSurface.Controls.Add(upcomingTitle)
        ' These two export buttons are the ones Reload enables or disables together from the
        ' LeaveExports flag.
        exports = {requestExport, annualExport}
        workspaceTabs = New WorkforceTabs With {.Dock = DockStyle.Fill, .Font = UiKit.F(10, True)}
        Dim planTab As New TabPage("Upcoming leave") With {.BackColor = Color.White},
            calendarTab As New TabPage("Monthly calendar") With {.BackColor = Color.White},
            requestCenterTab As New TabPage("Request center") With {.BackColor = Color.White},
            totalsTab As New TabPage("Annual totals") With {.BackColor = Color.White}
        planTab.Controls.Add(upcomingSurface)
        calendarTab.Controls.Add(ctl)
        requestCenterTab.Controls.Add(requestSurface)
        totalsTab.Controls.Add(annualSurface)
        ' The calendar tab is first and therefore the default. Reviewers are moved to the request
        ' center right after.
        workspaceTabs.TabPages.AddRange({calendarTab, requestCenterTab, planTab, totalsTab})
        Me.workspaceTabs = workspaceTabs
        requestTab = requestCenterTab
        If WorkforceStore.CanReview(s) Then workspaceTabs.SelectedTab = requestCenterTab
        metricText = UiKit.Label("", 11, True, UiKit.Forest) : metricText.Dock = DockStyle.Top
        metricText.AutoSize = False : metricText.Height = 48 : metricText.Padding = New Padding(15, 10, 0, 0)
        Dim metricBar = UiKit.Toolbar(DockStyle.Top, Nothing) : metricBar.Height = 54
        ' One card per status shows a live count. Clicking it jumps to the request tab and sets
        ' the filter, which rebinds the queue. Each handler keeps its own status value from its
        ' loop pass.
        For Each status In {"Pending", "Approved", "Rejected", "Cancelled", "All"}
            Dim metric = UiKit.Button(status, status = "Pending", 122)
            metricCards.Add(status, metric) : metricBar.Controls.Add(metric)
            AddHandler metric.Click, Sub()
                                         workspaceTabs.SelectedTab = requestCenterTab
                                         statusFilter.SelectedItem = status
                                     End Sub
        Next
        ' The Fill tabs go in first and the top-docked bars after. The last one added, the
        ' heading, sits at the very top, followed by the toolbar, the metric text, the metric bar,
        ' and then the tabs.
        Controls.Add(workspaceTabs) : Controls.Add(metricBar)
        Controls.Add(metricText) : Controls.Add(b)
        Controls.Add(UiKit.FullHeading("Time Off & Leave Review",
            "Review requests, check approved coverage and manage employee corrections."))
        ' This is a second Click handler on the toggle. It runs after the first one, so the tab
        ' switch happens once the queue is already rebound.
        AddHandler toggle.Click, Sub() workspaceTabs.SelectedTab = requestCenterTab
        AddHandler monthOnly.CheckedChanged, Sub() BindQueue()
        AddHandler payFilter.SelectedIndexChanged, Sub() BindQueue()
        Dim requestMenu As New ContextMenuStrip : UiKit.StyleMenu(requestMenu)
        requestMenu.Items.Add("View request details", Nothing, Sub() ShowRequest())
        ' Edit, approve and reject menu entries exist only for reviewers. Whether each one is
        ' enabled is decided when the menu opens.
        If WorkforceStore.CanReview(s) Then
            requestMenu.Items.Add("Edit request", Nothing, Sub() EditSelected())
            requestMenu.Items.Add("Approve request", Nothing, Sub() ReviewSelected("Approved"))
            requestMenu.Items.Add("Reject request", Nothing, Sub() ReviewSelected("Rejected"))
        End If
        If cancelRequest.Visible Then requestMenu.Items.Add("Cancel request", Nothing, Sub() ReviewSelected("Cancelled"))
        requests.ContextMenuStrip = requestMenu
        ' Enabled states are recomputed from the current row each time the menu opens. Items are
        ' matched by their text, so these strings must stay identical to the ones added above.
        AddHandler requestMenu.Opening, Sub()
                                            For Each item As ToolStripItem In requestMenu.Items
                                                If item.Text = "Cancel request" Then item.Enabled = CanCancelSelection()
                                                If item.Text = "Edit request" Then item.Enabled = CanEditSelection()
                                                If item.Text = "Approve request" OrElse item.Text = "Reject request" Then _
                                                    item.Enabled = CanReviewSelection()
                                            Next
                                        End Sub
        AddHandler requests.SelectionChanged, Sub() UpdateSelectionActions()
        ' A right-click moves the current cell to the clicked row before the menu opens. Without
        ' this, the menu's checks and actions would apply to the previously selected row.
        AddHandler requests.CellMouseDown, Sub(sender, e)
                                               If e.Button = MouseButtons.Right AndAlso
                                                e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then _
                                                 requests.CurrentCell = requests.Rows(e.RowIndex).Cells(e.ColumnIndex)
                                           End Sub
        ' Header double-clicks (row index -1) are ignored.
        AddHandler requests.CellDoubleClick, Sub(sender, e) If e.RowIndex >= 0 Then ShowRequest()
        ' The context menu is not part of the Controls tree, so it is disposed explicitly with the
        ' page.
        AddHandler Me.Disposed, Sub() requestMenu.Dispose()
        AddHandler yearBox.ValueChanged, Sub() BindSummary()
        AddHandler kindBox.SelectedIndexChanged, Sub() BindSummary()
        ' Employee search affects both the queue and the totals but needs no refetch, because
        ' FilteredRequests filters the cached table.
        AddHandler employeeFilter.TextChanged, Sub()
                                                   BindQueue()
                                                   BindSummary()
                                               End Sub
        AddHandler inactiveBox.CheckedChanged, Sub() Reload()
        ' Moving a month sets selectedDay to the first of the new month, so the add button
        ' proposes a date inside the visible month.
        AddHandler c.Click, Sub()
                                month = month.AddMonths(-1)
                                selectedDay = month
                                Reload()
                            End Sub
        AddHandler d.Click, Sub()
                                month = month.AddMonths(1)
                                selectedDay = month
                                Reload()
                            End Sub
        AddHandler f.Click, Sub()
                                month = New Date(Date.Today.Year, Date.Today.Month, 1)
                                selectedDay = Date.Today
                                Reload()
                            End Sub
        AddHandler refresh.Click, Sub() Reload()
        ' A past selected day is clamped to today, so the editor never opens with a date in the
        ' past.
        AddHandler newAction.Click, Sub() NewLeave(If(selectedDay < Date.Today, Date.Today, selectedDay))
        AddHandler statusFilter.SelectedIndexChanged, Sub() BindQueue()
        AddHandler calendar.CellClick, AddressOf DaySelected
        ' A double-click opens a new request only for today or later, and only when the add button
        ' is both shown and enabled. The same visibility and feature gates apply as for the
        ' toolbar button.
        AddHandler calendar.CellDoubleClick, Sub(sender, e)
                                                 If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso
                                                    newAction.Visible Then
                                                     Dim selected = CDate(calendar.Rows(e.RowIndex).Cells(e.ColumnIndex).Tag)
                                                     If selected >= Date.Today AndAlso newAction.Enabled Then NewLeave(selected)
                                                 End If
                                             End Sub
        AddHandler reviewActions.Click, Sub() ReviewSelected("Approved")
        AddHandler reject.Click, Sub() ReviewSelected("Rejected")
        AddHandler cancelRequest.Click, Sub() ReviewSelected("Cancelled")
        Reload()
    End Sub
    ''' <summary>
    ''' Appends one text line for a day and marks it approved, creating the list on the first entry
    ''' for that date.
    ''' </summary>
    Private Sub AddDay(d As Date, message As String)
        If Not dayDetails.ContainsKey(d) Then dayDetails(d) = New List(Of String)
        dayDetails(d).Add(message) : approvedDays.Add(d)
    End Sub
    ''' <summary>
    ''' Clears every filter and history mode so the target row cannot be hidden, reloads, then
    ''' selects the row with that id. Each filter assignment may rebind on its own before Reload
    ''' rebinds once more.
    ''' </summary>
    Friend Sub OpenRequestById(id As Long)
        workspaceTabs.SelectedTab = requestTab
        historyMode = False : historyToggle.Text = "View history"
        statusFilter.SelectedItem = "All" : employeeFilter.Clear() : monthOnly.Checked = False : payFilter.SelectedIndex = 0
        Reload()
        For Each row As DataGridViewRow In requests.Rows
            ' Ids are compared as invariant-culture text, so the check does not depend on the cell
            ' value's boxed numeric type.
            If Convert.ToString(row.Cells("Id").Value) = id.ToString(Globalization.CultureInfo.InvariantCulture) Then
                requests.CurrentCell = row.Cells("Employee") : row.Selected = True
                requests.Focus() : Return
            End If
        Next
        UiKit.Notify("Request is no longer available in your permitted scope.")
    End Sub
    ''' <summary>
    ''' Only sessions linked to an employee can reschedule. The bound row must be their own and
    ''' still pending, otherwise the user is told and nothing opens.
    ''' </summary>
    Private Sub RescheduleSelected()
        If requests.CurrentRow Is Nothing Then Return

        If session.EmployeeId IsNot Nothing Then
            Dim row = TryCast(requests.CurrentRow.DataBoundItem, DataRowView)
            If row Is Nothing OrElse CLng(row("EmployeeId")) <> session.EmployeeId.Value OrElse
               CStr(row("Status")) <> "Pending" Then
                UiKit.Notify("Select one of your own pending requests.") : Return
            End If
            Using ui = New WorkforceForm() With {.Text = "Reschedule pending request",
        .Size = New Size(420, 190), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
                Dim picker = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy",
            .MinDate = Date.Today, .Dock = DockStyle.Top}
                Dim originalStart = Date.ParseExact(CStr(row("StartDate")), "yyyy-MM-dd",
            System.Globalization.CultureInfo.InvariantCulture)
                ' The picker's MinDate is today, and assigning an earlier Value would throw. A
                ' request whose start has already passed is therefore shown with today.
                picker.Value = If(originalStart < Date.Today, Date.Today, originalStart)
                Dim save = UiKit.Button("Save new start date", True, 175)
                save.Dock = DockStyle.Bottom : save.DialogResult = DialogResult.OK
                ui.Controls.Add(picker) : ui.Controls.Add(save) : ui.AcceptButton = save
                If ui.ShowDialog(Me) <> DialogResult.OK Then Return
                Try
                    ' Only the new start date is sent. Reload afterwards refreshes the calendar,
                    ' counts and queue.
                    WorkforceStore.MovePendingRequest(session, CLng(row("Id")), picker.Value.Date)
                    Reload() : UiKit.Notify("Pending leave rescheduled.")
                Catch ex As Exception
                    UiKit.ErrorBox(ex)
                End Try
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Administrator-only: picks the reviewer that leave requests of the selected row's employee
    ''' are routed to. Errors from loading or saving are shown in an error box.
    ''' </summary>
    Private Sub AssignDelegate()
        If session.Role <> "Administrator" OrElse requests.CurrentRow Is Nothing Then Return
        Dim row = TryCast(requests.CurrentRow.DataBoundItem, DataRowView)
        If row Is Nothing Then Return
        Try
            Dim employeeId = CLng(row("EmployeeId")), reviewers = WorkforceStore.DelegateOptions(session, employeeId)
            Using ui = New WorkforceForm() With {.Text = "Leave reviewer delegate — " & CStr(row("Employee")),
                .Size = New Size(550, 220), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
                Dim reviewer = New WorkforceCombo With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList,
                .DisplayMember = "Reviewer", .ValueMember = "Id", .DataSource = reviewers},
                        savedDelegate = WorkforceStore.DelegateId(session, employeeId)
                ' The saved delegate is selected once the dialog is shown and the combo has bound
                ' its list. If that value is not in the list, the first option is used, so Save
                ' never sends an empty choice when options exist.
                AddHandler ui.Shown, Sub()
                                         reviewer.SelectedValue = savedDelegate
                                         If reviewer.SelectedIndex < 0 AndAlso reviewer.Items.Count > 0 _
                                            Then reviewer.SelectedIndex = 0
                                     End Sub
                Dim hint = UiKit.Label("Choose an already authorized reviewer, or use the assigned supervisor.", 10, False, UiKit.Muted)
                hint.Dock = DockStyle.Top : hint.AutoSize = False : hint.Height = 48
                Dim save = UiKit.Button("Save routing", True, 145) : save.Dock = DockStyle.Bottom : save.DialogResult = DialogResult.OK
                ui.Controls.Add(reviewer) : ui.Controls.Add(hint) : ui.Controls.Add(save)
                ui.AcceptButton = save
                ' Cancelling the dialog or having no selectable reviewer leaves the routing
                ' unchanged.
                If ui.ShowDialog(Me) <> DialogResult.OK OrElse reviewer.SelectedValue Is Nothing Then Return
                WorkforceStore.SetDelegate(session, employeeId, Convert.ToInt64(reviewer.SelectedValue))
                UiKit.Notify("Leave reviewer routing saved.")
            End Using
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub
    Friend Sub ResumeWorkspace()
        Reload()
    End Sub
    ''' <summary>
    ''' Refreshes the whole screen. It re-reads feature flags into button states and the cached
    ''' permissions, rebuilds the calendar maps and cells, refetches allRequests and the status
    ''' counts, then rebinds the queue and totals. Any failure shows one error box and leaves the
    ''' remaining steps undone.
    ''' </summary>
    Private Sub Reload()
        Try
            newAction.Enabled = FeatureSettings.Enabled(session, "LeaveRequests") : Dim review = FeatureSettings.Enabled(session, "LeaveReview")
            correctionEnabled = review : voidAllowed = CommunicationStore.MayVoid(session)
            For Each requestButton In reviewActions
                ' The cancel button uses the cancel rule and the others the review rule, all for
                ' the currently selected row.
                requestButton.Enabled = If(requestButton Is reviewActions(2), CanCancelSelection(), CanReviewSelection())
            Next
            Dim export = FeatureSettings.Enabled(session, "LeaveExports")
            For Each action In exports : action.Enabled = export : Next
            title.Text = month.ToString("MMMM yyyy") : dayDetails.Clear() : approvedDays.Clear()
            ' The grid always spans 42 days, starting on the Sunday on or before the first of the
            ' month. For a month starting on a Wednesday (DayOfWeek 3), gridStart is 3 days
            ' earlier and gridEnd 41 days after that.
            Dim gridStart = month.AddDays(-CInt(month.DayOfWeek)), gridEnd = gridStart.AddDays(41)
            ' Calendar blocks are gathered per employee, for all active employees in scope,
            ' ignoring the employee search box and the inactive checkbox.
            For Each person As DataRow In WorkforceStore.LeaveEmployees(session, "", False).Rows
                Dim name = CStr(person("FullName"))
                For Each item As DataRow In WorkforceStore.LeaveCalendarBlocks(session, CLng(person("Id")), gridStart, gridEnd).Rows
                    ' Only blocks for which IsDayStatus is false become calendar entries.
                    If Not WorkforceStore.IsDayStatus(item) Then
                        Dim d = Date.ParseExact(CStr(item("Day")), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                        AddDay(d, name & " • " & CStr(item("Category")) & " (approved)")
                    End If
                Next
            Next
            allRequests = WorkforceStore.Requests(session, inactiveBox.Checked)
            calendar.Rows.Clear()
            For r = 0 To 5
                Dim row = calendar.Rows(calendar.Rows.Add())
                For c = 0 To 6
                    Dim d = gridStart.AddDays(r * 7 + c), cell = row.Cells(c)
                    cell.Tag = d
                    Dim details As List(Of String) = Nothing
                    If dayDetails.TryGetValue(d, details) Then
                        ' A cell shows the day number, the first entry, and a count of the rest. A
                        ' day with three entries shows the number, one line, and "+2 more". The
                        ' tooltip lists all entries.
                        cell.Value = d.Day.ToString() & Environment.NewLine &
                                    String.Join(Environment.NewLine, details.Take(1)) &
                                    If(details.Count > 1, Environment.NewLine & "+" & CStr(details.Count - 1) & " more", "")
                        cell.ToolTipText = String.Join(Environment.NewLine, details)
                    Else
                        cell.Value = d.Day.ToString()
                    End If
                    ' Approved green takes precedence. Days of the shown month otherwise use the
                    ' row stripe, and days spilling in from neighbouring months are grey with
                    ' muted text.
                    cell.Style.BackColor = If(approvedDays.Contains(d), Color.FromArgb(210, 244, 231),
              If(d.Month = month.Month, UiKit.RowStripe(r), Color.FromArgb(229, 230, 236)))
                    cell.Style.ForeColor = If(d.Month = month.Month, UiKit.Ink, UiKit.Muted)
                Next
            Next
            details.Text = "Green = approved time off only. Pending requests are in Request center. " &
                       "Double-click a future date to request leave."
            For Each metric In metricCards
                ' Card counts use every fetched request, unaffected by the search, pay or month
                ' filters. The All card is simply the row count.
                Dim count = If(metric.Key = "All", allRequests.Rows.Count,
                               (Aggregate item In allRequests.AsEnumerable() Where CStr(item("Status")) = metric.Key Into matched = Count()))
                metric.Value.Text = metric.Key & " (" & count.ToString() & ")"
            Next
            metricText.Text = String.Format("Pending: {0}     |     Approved: {1}     |     Visible employees only",
    CInt(allRequests.AsEnumerable().Count(Function(x) CStr(x("Status")) = "Pending")),
    CInt(allRequests.AsEnumerable().Count(Function(x) CStr(x("Status")) = "Approved")))
            BindQueue()
            BindSummary()
        Catch ex As Exception : UiKit.ErrorBox(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Applies only the employee search, as a case-insensitive substring match on the trimmed text.
    ''' An empty box matches every row. The query is lazy, so it reads the box's text each time it
    ''' is enumerated.
    ''' </summary>
    Private Function FilteredRequests() As IEnumerable(Of DataRow)
        If allRequests Is Nothing Then Return Enumerable.Empty(Of DataRow)()
        Return allRequests.AsEnumerable().Where(
      Function(r) CStr(r("Employee")).Contains(employeeFilter.Text.Trim(), StringComparison.OrdinalIgnoreCase))
    End Function
    Private Sub BindQueue()
        If allRequests Is Nothing Then Return
        ' Clone copies only the schema. Matching rows are imported one by one, so the grid binds
        ' to a separate table and never to allRequests itself.
        Dim shown = allRequests.Clone()
        For Each row As DataRow In FilteredRequests().Where(Function(x)
                                                                ' Status All or blank passes everything, and pay
                                                                ' index 0 means all types. In month-only mode a
                                                                ' request is kept when it overlaps the month: it
                                                                ' starts before the next month's first day and ends
                                                                ' on or after this month's first. This text
                                                                ' comparison orders correctly only while
                                                                ' Database.Iso gives the same yyyy-MM-dd form the
                                                                ' dates are parsed with.
                                                                Return (statusFilter.Text = "All" OrElse statusFilter.Text = "" OrElse CStr(x("Status")) = statusFilter.Text) AndAlso
                   (payFilter.SelectedIndex <= 0 OrElse CStr(x("PayKind")) = payFilter.Text) AndAlso
                   (Not monthOnly.Checked OrElse (String.CompareOrdinal(CStr(x("StartDate")), Database.Iso(month.AddMonths(1))) < 0 AndAlso
                    String.CompareOrdinal(CStr(x("EndDate")), Database.Iso(month)) >= 0))
                                                            End Function).OrderByDescending(Function(x) CLng(x("Id")))
            shown.ImportRow(row)
        Next
        ' Rebinding replaces the rows and can move or drop the current row, so the button states
        ' and summary panel are refreshed right after.
        requests.DataSource = shown
        UpdateSelectionActions()
        requestTitle.Text = If(historyMode, "History", "Requests") & " (" & shown.Rows.Count & ")"
        ' The tab caption counts all pending requests in scope, whatever filters are applied.
        requestTab.Text = "Request center (" &
                          CInt(allRequests.AsEnumerable().Count(
                                Function(x) CStr(x("Status")) = "Pending")).ToString() & " pending)"
        ' Ids and category stay in the bound table for lookups but are hidden. Notes, timestamps
        ' and reviewer show only in history mode.
        For Each column As String In {"EmployeeId", "Id", "Category"}
            If requests.Columns.Contains(column) Then requests.Columns(column).Visible = False
        Next
        For Each column As String In {"Note", "ReviewNote", "RequestedUtc", "ReviewedUtc", "Reviewer"}
            If requests.Columns.Contains(column) Then requests.Columns(column).Visible = historyMode
        Next
        If requests.Columns.Contains("HoursPerDay") Then requests.Columns("HoursPerDay").HeaderText = "Hrs/day"
        If requests.Columns.Contains("PayKind") Then requests.Columns("PayKind").HeaderText = "Type"
        UiKit.FitTableColumns(requests)
        ' Status colours are set per cell after every bind, because new grid rows start with
        ' default styles. Cancelled and any unknown status share the grey style.
        For Each row As DataGridViewRow In requests.Rows
            Dim cell = row.Cells("Status")
            Select Case CStr(cell.Value)
                Case "Approved"
                    cell.Style.BackColor = Color.FromArgb(220, 242, 229)
                    cell.Style.ForeColor = Color.FromArgb(25, 108, 64)
                Case "Pending"
                    cell.Style.BackColor = Color.FromArgb(255, 239, 208)
                    cell.Style.ForeColor = Color.FromArgb(138, 87, 23)
                Case "Rejected"
                    cell.Style.BackColor = Color.FromArgb(251, 226, 229)
                    cell.Style.ForeColor = Color.Firebrick
                Case Else
                    cell.Style.BackColor = Color.FromArgb(238, 235, 241)
                    cell.Style.ForeColor = UiKit.Muted
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Builds two tables from approved requests that pass the employee search: upcoming absences,
    ''' and per-employee paid and unpaid hours for the chosen year. The pay-type and month filters
    ''' of the queue do not apply here.
    ''' </summary>
    Private Sub BindSummary()
        If allRequests Is Nothing Then Return
        Dim up As New DataTable
        For Each field In {"Employee", "Time off", "Dates", "Hours"}
            up.Columns.Add(field)
        Next
        Dim approved = FilteredRequests().Where(Function(r) CStr(r("Status")) = "Approved").ToArray()
        ' A request counts as upcoming while it has not ended: EndDate on or after today. Rows are
        ' ordered by start date text.
        For Each item As DataRow In approved.Where(Function(x) String.CompareOrdinal(CStr(x("EndDate")), Database.Iso(Date.Today)) >= 0).OrderBy(Function(x) CStr(x("StartDate")))
            Dim s = Date.ParseExact(CStr(item("StartDate")), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture),
            e = Date.ParseExact(CStr(item("EndDate")), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
            ' Hours count every calendar day inclusively times hours per day. Start and end three
            ' days apart at 8 hours/day gives (2+1)×8 = 24, shown as "24".
            up.Rows.Add(CStr(item("Employee")), CStr(item("PayKind")) & " • " & CStr(item("Reason")),
                    s.ToString("MM-dd-yyyy") & " – " & e.ToString("MM-dd-yyyy"),
                    ((CDec((e - s).TotalDays) + 1D) * CDec(item("HoursPerDay"))).ToString("0.##"))
        Next
        upcomingTitle.Text = $"Upcoming time off ({up.Rows.Count})" : upcoming.DataSource = up
        Dim data As New DataTable
        data.Columns.Add("Employee") : data.Columns.Add("Paid hours", GetType(Decimal))
        data.Columns.Add("Unpaid hours", GetType(Decimal))
        Dim selectedYear = CInt(yearBox.Value), first = New Date(selectedYear, 1, 1),
        last = New Date(selectedYear, 12, 31)
        ' Every employee returned for the search is listed, including those with no approved
        ' leave, who show zeros. Inactive staff appear only when the checkbox is on.
        For Each person As DataRow In WorkforceStore.LeaveEmployees(session, employeeFilter.Text, inactiveBox.Checked).Rows
            Dim paid As Decimal = 0, unpaid As Decimal = 0
            For Each item As DataRow In approved.Where(Function(x) CLng(x("EmployeeId")) = CLng(person("Id")))
                Dim s = Date.ParseExact(CStr(item("StartDate")), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture),
                e = Date.ParseExact(CStr(item("EndDate")), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                ' Requests are clipped to the selected year before hours are counted. A request
                ' from the 30 December before to 2 January at 8 h/day becomes 1–2 January, so
                ' (1+1)×8 = 16 hours. Requests wholly outside the year end up with e < s and are
                ' skipped.
                If s < first Then s = first
                If e > last Then e = last
                If e < s Then Continue For
                Dim hours = (CDec((e - s).TotalDays) + 1D) * CDec(item("HoursPerDay"))
                ' Any pay kind other than exactly "Paid" is added to unpaid.
                If CStr(item("PayKind")) = "Paid" Then paid += hours Else unpaid += hours
            Next
            data.Rows.Add(CStr(person("FullName")), paid, unpaid)
        Next
        annual.DataSource = data
        ' The type selector only hides a column. Both totals are always computed.
        If annual.Columns.Contains("Paid hours") Then annual.Columns("Paid hours").Visible = kindBox.Text <> "Unpaid"
        If annual.Columns.Contains("Unpaid hours") Then annual.Columns("Unpaid hours").Visible = kindBox.Text <> "Paid"
    End Sub
    ''' <summary>
    ''' Remembers the clicked date as the default for a new request and shows all its entries in the
    ''' details strip, joined on one line.
    ''' </summary>
    Private Sub DaySelected(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim d = CDate(calendar.Rows(e.RowIndex).Cells(e.ColumnIndex).Tag) : selectedDay = d
        Dim details As List(Of String) = Nothing
        If dayDetails.TryGetValue(d, details) Then
            Me.details.Text = d.ToString("ddd, MM-dd-yyyy") & " • " & String.Join("   |   ", details)
            Me.details.MaximumSize = New Size(0, 0)
        Else
            Me.details.Text = d.ToString("ddd, MM-dd-yyyy") & " • No approved time off."
        End If
    End Sub
    ''' <summary>
    ''' Read-only dialog listing the bound row's fields, including those hidden in the grid, in a
    ''' fixed order.
    ''' </summary>
    Private Sub ShowRequest()
        If requests.CurrentRow Is Nothing Then Return
        Dim x = TryCast(requests.CurrentRow.DataBoundItem, DataRowView)
        If x Is Nothing Then Return
        Using f = New WorkforceForm() With {.Text = "Time off request details", .Size = New Size(650, 570),
            .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
            Dim t = New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .Font = UiKit.F(11, False), .BorderStyle = BorderStyle.None, .BackColor = Color.White}
            For Each s In {"Employee", "Status", "PayKind", "Reason", "StartDate", "EndDate", "HoursPerDay", "Note",
                           "Reviewer", "ReviewNote", "RequestedUtc", "ReviewedUtc"}
                t.AppendText(s & ": " & Convert.ToString(x(s)) & Environment.NewLine & Environment.NewLine)
            Next
            f.Controls.Add(t) : f.ShowDialog(Me)
        End Using
    End Sub
    ''' <summary>
    ''' The feature flag is checked again here, since the button state was set at the last Reload.
    ''' The screen reloads only when the editor returns OK.
    ''' </summary>
    Private Sub NewLeave(d As Date)
        If Not FeatureSettings.Enabled(session, "LeaveRequests") Then _
            UiKit.Notify("New leave requests are disabled by administration.") : Return
        Using f = New LeaveRequestEditor(session, d, Nothing, False, Nothing)
            If f.ShowDialog(Me) = DialogResult.OK Then Reload()
        End Using
    End Sub
    ''' <summary>
    ''' Review needs a pending row, the LeaveReview feature and reviewer rights. A reviewer tied to
    ''' an employee record can never approve or reject their own request.
    ''' </summary>
    Private Function CanReviewSelection() As Boolean
        If requests Is Nothing OrElse requests.CurrentRow Is Nothing OrElse
           Not correctionEnabled OrElse Not WorkforceStore.CanReview(session) Then _
            Return False
        Dim row = TryCast(requests.CurrentRow.DataBoundItem, DataRowView)
        Return row IsNot Nothing AndAlso CStr(row("Status")) = "Pending" AndAlso
               (session.EmployeeId Is Nothing OrElse CLng(row("EmployeeId")) <> session.EmployeeId.Value)
    End Function
    ''' <summary>
    ''' Returns early while the buttons are not yet assigned. Otherwise it sets the button states
    ''' and writes a three-line summary of the selected request.
    ''' </summary>
    Private Sub UpdateSelectionActions()
        If reviewActions Is Nothing OrElse editAction Is Nothing Then Return
        reviewActions(0).Enabled = CanReviewSelection()
        reviewActions(1).Enabled = CanReviewSelection() : reviewActions(2).Enabled = CanCancelSelection()
        editAction.Enabled = CanEditSelection()
        If selectedRequestInfo Is Nothing Then Return
        Dim row = If(requests.CurrentRow Is Nothing, Nothing, TryCast(requests.CurrentRow.DataBoundItem, DataRowView))
        If row Is Nothing Then selectedRequestInfo.Text = "Select a request to review." : Return
        Dim start = Date.ParseExact(CStr(row("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture),
            [end] = Date.ParseExact(CStr(row("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        ' Days are counted inclusively and hours are days times hours per day. For example, start
        ' and end 4 days apart at 7.5 h/day gives 5 days and 37.5 hours.
        selectedRequestInfo.Text = $"{row("Employee")}  |  {row("Reason")}  |  {row("Status")}" & vbCrLf &
            $"{start:MM-dd-yyyy} – {[end]:MM-dd-yyyy}  •  {([end] - start).Days + 1} days  •  " &
            $"{(([end] - start).Days + 1) * CDec(row("HoursPerDay")):0.##} hours  •  {row("PayKind")}" &
            vbCrLf & "Request: " & Convert.ToString(row("Note"))
    End Sub
    ''' <summary>
    ''' Edit is offered for pending or approved rows when the reviewer may correct that employee's
    ''' leave and the LeaveReview feature was on at the last Reload.
    ''' </summary>
    Private Function CanEditSelection() As Boolean
        If requests Is Nothing OrElse requests.CurrentRow Is Nothing OrElse
           Not WorkforceStore.CanReview(session) Then Return False
        Dim row = TryCast(requests.CurrentRow.DataBoundItem, DataRowView)
        Return row IsNot Nothing AndAlso {"Pending", "Approved"}.Contains(CStr(row("Status"))) AndAlso
               WorkforceStore.CanCorrectLeave(session, CLng(row("EmployeeId"))) AndAlso correctionEnabled
    End Function
    Private Sub EditSelected()
        If Not CanEditSelection() Then Return
        Dim row = TryCast(requests.CurrentRow.DataBoundItem, DataRowView)
        If row Is Nothing Then Return
        Try
            Dim id = CLng(row("Id"))
            Using ui = New LeaveRequestEditor(session, Date.ParseExact(
                CStr(row("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture),
                CLng(row("EmployeeId")), False, row.Row)
                ' After a saved edit, OpenRequestById clears the filters and reselects the same
                ' id, so the changed row stays visible.
                If ui.ShowDialog(Me) = DialogResult.OK Then OpenRequestById(id)
            End Using
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only pending or approved requests can be cancelled, by their own employee or by a session
    ''' that had void permission at the last Reload.
    ''' </summary>
    Private Function CanCancelSelection() As Boolean
        If requests Is Nothing OrElse requests.CurrentRow Is Nothing Then Return False
        Dim row = TryCast(requests.CurrentRow.DataBoundItem, DataRowView)
        Return row IsNot Nothing AndAlso
            {"Pending", "Approved"}.Contains(CStr(row("Status"))) AndAlso
            (voidAllowed OrElse (session.EmployeeId IsNot Nothing AndAlso
            session.EmployeeId.Value = CLng(row("EmployeeId"))))
    End Function
    ''' <summary>
    ''' Handles approve, reject and cancel. It checks permissions, shows a confirmation dialog,
    ''' sends the decision with the captured keys and reloads. Cancel skips the review check and
    ''' uses its own ownership rule below.
    ''' </summary>
    Private Sub ReviewSelected(action As String)
        If requests.CurrentRow Is Nothing OrElse
           (action <> "Cancelled" AndAlso Not CanReviewSelection()) Then Return
        Dim id = CLng(requests.CurrentRow.Cells("Id").Value)
        If action = "Cancelled" Then
            Dim own = TryCast(requests.CurrentRow.DataBoundItem, DataRowView)
            If own Is Nothing Then Return
            If session.EmployeeId Is Nothing OrElse session.EmployeeId.Value <> CLng(own("EmployeeId")) Then
                ' Permission to void someone else's request is asked fresh here, not taken from
                ' the cached voidAllowed.
                If Not CommunicationStore.MayVoid(session) Then _
                    UiKit.Notify("This request is locked. Only the employee or an administrator with explicit void permission can cancel it.") : Return
            End If
        End If
        Dim row = TryCast(requests.CurrentRow.DataBoundItem, DataRowView)
        If row Is Nothing Then Return
        Dim comment = "", impactKey As String = Nothing
        Try
            Using dialog = New EditorDialog(action & " • " & CStr(row("Employee")))
                Dim start = Date.ParseExact(CStr(row("StartDate")), "yyyy-MM-dd",
                    Globalization.CultureInfo.InvariantCulture),
                    [end] = Date.ParseExact(CStr(row("EndDate")), "yyyy-MM-dd",
                    Globalization.CultureInfo.InvariantCulture)
                dialog.MultilineField("Request summary", $"{row("Reason")} • {start:MM-dd-yyyy} through " &
                    $"{[end]:MM-dd-yyyy} • {row("HoursPerDay")} hours/day" & vbCrLf &
                    CStr(row("Note")), 2000).ReadOnly = True
                ' Only approvals list the overlapping shifts and capture impactKey. For reject or
                ' cancel the key stays Nothing when passed on.
                If action = "Approved" Then
                    Dim impact = WorkforceStore.LeaveImpact(session, CLng(row("EmployeeId")), start,
                        [end])
                    impactKey = WorkforceStore.LeaveImpactKey(impact)
                    Dim shifts = impact.AsEnumerable().Select(
                        Function(x) $"{x("StartAt")} – {x("EndAt")} {x("Label")} ({x("Source")})").ToArray()
                    dialog.MultilineField("Affected shifts — approval removes whole assignments; check coverage",
                                          If(shifts.Length = 0, "No overlapping scheduled shifts.",
                                             String.Join(vbCrLf, shifts)), 8000).ReadOnly = True
                End If
                Dim reason = dialog.MultilineField(If(action = "Approved", "Approval note (optional)",
                "Reason (required)"), "", 2000), confirmation = dialog.CheckField(If(action = "Approved",
                "I reviewed coverage and leave balance.", "I confirm this decision."), False)
                ' The decision runs only with the box ticked. An empty approval note is replaced
                ' with a default text, while reject and cancel require a reason.
                dialog.Submit(Sub()
                                  If Not confirmation.Checked Then Throw New ArgumentException("Confirm your decision first.")
                                  comment = reason.Text.Trim()
                                  If comment = "" AndAlso action = "Approved" Then
                                      comment = "Coverage and leave balance reviewed."
                                  End If
                                  If comment = "" Then Throw New ArgumentException("Enter a reason.")
                              End Sub, If(action = "Approved", "Approve request",
            If(action = "Rejected", "Reject request", "Cancel request")))
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            End Using
            ' The impact key from the dialog and a key for the row as it was displayed go with the
            ' decision. The returned count of removed shifts feeds the message below.
            Dim removed = WorkforceStore.ReviewWithImpact(session, id, action, comment,
                                                               impactKey, WorkforceStore.LeaveRequestKey(row.Row))
            Reload()
            UiKit.Notify(If(action = "Approved" AndAlso removed > 0,
            $"Leave approved. {removed} scheduled shift(s) removed. Check schedule for coverage.",
            "Leave request: " & action))
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub
End Class
