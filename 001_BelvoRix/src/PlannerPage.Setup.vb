Partial Public NotInheritable Class PlannerPage
    Inherits UserControl

    ''' <summary>
    ''' Starts at -1, which is never a valid DataGridView row index, so it marks that no row is held
    ''' yet.
    ''' </summary>
    Private contextRow As Integer = -1
    ''' <summary>
    ''' Index-aligned with the entries of periodBox, so entry i of periodBox navigates to
    ''' periodStarts(i). It starts empty, and the periodBox handler checks the bounds, so a
    ''' selection made before this array is filled does nothing.
    ''' </summary>
    Private periodStarts As Date() = Array.Empty(Of Date)()
    Private menu As New ContextMenuStrip
    Private employeeMenu As New ContextMenuStrip
    ''' <summary>
    ''' Both fields start at -1 to mean no row or column is selected, because -1 is outside every
    ''' valid grid index.
    ''' </summary>
    Private selectedRow As Integer = -1
    Private selectedCol As Integer = -1
    ''' <summary>
    ''' These fonts are created once per page and held in fields, so painting code can reuse them
    ''' instead of allocating a font per cell.
    ''' </summary>
    Private cardFont As New Font("Segoe UI", 9.0F, FontStyle.Bold)
    Private smallFont As New Font("Segoe UI", 8.0F)
    Private tips As New ToolTip
    ''' <summary>
    ''' Sets the length of the visible range in days. Save draft and Publish both cover first
    ''' through first.AddDays(days - 1), both ends included. For example, a first of March 1 gives
    ''' March 28. The next button jumps to first.AddDays(days), which is March 29.
    ''' </summary>
    Private days As Integer = 28
    ''' <summary>
    ''' Stays True through the whole constructor, while the filter boxes get their SelectedIndex and
    ''' the handlers are wired. It is cleared only as the last step, just before the first explicit
    ''' Reload.
    ''' </summary>
    Private loading As Boolean = True

    ''' <summary>
    ''' Builds the main toolbar, the filter and build toolbar, the grid, the context menus, the
    ''' assistant side panel and the paste banner, and places them in a two-column table. It then
    ''' wires the handlers and loads the data. canEdit is read once here and decides which editing
    ''' controls exist or are visible for the life of the page.
    ''' </summary>
    Sub New(s As UserSession)
        session = s
        canEdit = WorkforceStore.CanPlan(s)
        BackColor = UiKit.Background
        first = Date.Today
        selectedDate = Date.Today

        Dim bar = UiKit.Toolbar(DockStyle.Top, Nothing)
        Dim today = UiKit.Button("Today", False, 65)
        Dim prev = UiKit.Button("‹", False, 36)
        Dim nextButton = UiKit.Button("›", False, 36)
        picker = New WorkforceDatePicker With {
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "MM-dd-yyyy",
            .Width = 130,
            .Value = first,
            .Margin = New Padding(4, 10, 4, 0)
        }
        ' Only the last row's StartDate is used, and it becomes the earliest date the picker
        ' allows. ParseExact with the invariant culture makes the stored "yyyy-MM-dd" text parse
        ' the same under any user locale. If there are no pay-period rows, MinDate keeps its
        ' default.
        Dim periods = StoreTime.PayPeriods(Nothing)
        If periods.Rows.Count > 0 Then _
            picker.MinDate = Date.ParseExact(CStr(periods.Rows(periods.Rows.Count - 1)("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        picker.MaxDate = Date.Today.AddYears(5)
        tips.SetToolTip(picker, "Choose any date to jump to its configured pay period. The chosen day is highlighted.")
        divisionBox = UiKit.Combo(154)
        divisionBox.Items.Add("All divisions")
        ' Builds the division list from the distinct, non-blank Division values of the employees
        ' visible to this session. The default Distinct is case-sensitive, unlike the squad list
        ' below. Index 0, "All divisions", is a catch-all entry ahead of the real values.
        For Each division In WorkforceStore.VisibleEmployees(s, "", False).AsEnumerable() _
                                .Select(Function(r) CStr(r("Division"))) _
                                .Where(Function(v) v <> "").Distinct().OrderBy(Function(v) v)
            divisionBox.Items.Add(division)
        Next : divisionBox.SelectedIndex = 0
        squadBox = UiKit.Combo(208)
        squadBox.Items.Add("All squads / groups")
        ' Squad labels are deduplicated without regard to case. They are ordered first by
        ' SquadLabels.SortOrder, and labels with the same sort key are then ordered by name
        ' without regard to case. Blank labels are not filtered out here, unlike divisions, and
        ' the employee query runs a second time.
        For Each squad In WorkforceStore.VisibleEmployees(s, "", False).AsEnumerable() _
                                .Select(Function(r) SquadLabels.GroupFor(r)) _
                                .Distinct(StringComparer.OrdinalIgnoreCase) _
                                .OrderBy(Function(v) SquadLabels.SortOrder(v)) _
                                .ThenBy(Function(v) v, StringComparer.OrdinalIgnoreCase)
            squadBox.Items.Add(squad)
        Next : squadBox.SelectedIndex = 0
        publish = UiKit.Button("Publish schedule", True, 140)
        Dim draftSave = UiKit.Button("Save draft", False, 104) : draftSave.Visible = canEdit
        tips.SetToolTip(draftSave, "Shift edits are saved automatically as drafts. Save draft confirms the current working schedule without publishing.")
        ' The click saves the whole visible range. Any exception is shown in an error box, so a
        ' failed save never escapes the click handler.
        AddHandler draftSave.Click, Sub(sender, e)
                                        Try
                                            WorkforceStore.SaveDraftSchedule(session, first, first.AddDays(days - 1))
                                            WorkforceToast.Show(FindForm(), "Schedule draft saved")
                                        Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                    End Sub
        publish.Visible = canEdit
        periodBox = UiKit.Combo(232)
        tips.SetToolTip(periodBox, "Choose an existing pay period. Use the date picker to jump to an exact day.")
        ' SelectionChangeCommitted is raised only when the user commits a choice, not when code
        ' sets SelectedIndex. Filling or selecting periodBox in code therefore never triggers
        ' navigation.
        AddHandler periodBox.SelectionChangeCommitted, Sub()
                                                           If periodBox.SelectedIndex >= 0 AndAlso
                                                              periodBox.SelectedIndex < periodStarts.Length Then _
                                                               GoToDay(periodStarts(periodBox.SelectedIndex))
                                                       End Sub
        Dim printButton = UiKit.Button("Print roster", False, 112)
        tips.SetToolTip(printButton, "Print a 28-day duty cycle or calendar month on one landscape page")
        AddHandler printButton.Click, AddressOf PrintMonth
        tips.SetToolTip(publish, "Publish all draft shift starts and confirm rest days for the displayed dates and all authorized employees, including filtered-out rows.")
        bar.Controls.AddRange({today, prev, periodBox, nextButton, picker, draftSave, publish, printButton})

        Dim buildToolbar = UiKit.Toolbar(DockStyle.Top, Nothing)
        Dim plusShift = UiKit.Button("+ Shift", True, 94)
        Dim actions = UiKit.Button("Actions  ▾", False, 105)
        buildToolbar.Controls.AddRange({UiKit.Label("DIVISION", 9, True, UiKit.Muted), divisionBox,
                                        UiKit.Label("SQUAD", 9, True, UiKit.Muted), squadBox, plusShift, actions})
        plusShift.Visible = canEdit
        AddHandler plusShift.Click, AddressOf CustomShift
        ' The all-day button is created only for editors. By contrast, plusShift is always added
        ' and is only hidden.
        If canEdit Then
            Dim allDay = UiKit.Button("+ All-day status", False, 142)
            buildToolbar.Controls.Add(allDay)
            AddHandler allDay.Click, AddressOf ChooseDayStatus
        End If
        If CoverageStore.CanManage(session) Then
            noticeButton = UiKit.Button("+ Notice", False, 125)
            buildToolbar.Controls.Add(noticeButton)
            AddHandler noticeButton.Click, Sub()
                                               ' Column 0 is the employee column, so a day column
                                               ' maps to first plus its index minus one. For
                                               ' example, ColumnIndex 3 gives first.AddDays(2).
                                               ' With no current cell, or with the employee column
                                               ' current, the notice defaults to the first visible
                                               ' day.
                                               Dim targetDay = If(grid.CurrentCell Is Nothing OrElse grid.CurrentCell.ColumnIndex <= 0, first,
                                                                  first.AddDays(grid.CurrentCell.ColumnIndex - 1))
                                               Using editor As New ScheduleNoticeEditor(targetDay, Nothing)
                                                   ' A cancelled dialog exits before any store call.
                                                   ' The Using block disposes the editor on every path.
                                                   If editor.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                                                   Try
                                                       CoverageStore.AddEvent(session, editor.NoticeDay, editor.NoticeTitle,
                                                                              editor.NoticeText, editor.ColorHex, 0L)
                                                       Reload() : UiKit.Notify("Schedule notice saved.")
                                                   Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                               End Using
                                           End Sub
        End If
        ' This menu is never added to Controls, so its disposal is tied to the page's Disposed
        ' event below. Editing entries and their separator exist only for editors, while Refresh,
        ' Export and Print are always present.
        Dim actionsMenu As New ContextMenuStrip : UiKit.StyleMenu(actionsMenu)
        If canEdit Then
            actionsMenu.Items.Add("Add vacant badge / staffing slot…", Nothing, AddressOf AddVacancy)
            actionsMenu.Items.Add("Temporary squad assignment…", Nothing, AddressOf EditSelectedTemporarySquad)
            actionsMenu.Items.Add("Copy selected shift", Nothing, Sub() WithSelected(AddressOf CopyAt))
            actionsMenu.Items.Add("Paste shift", Nothing, Sub() WithSelected(AddressOf PasteAt))
            actionsMenu.Items.Add("Delete selected shift", Nothing, Sub() DeleteSelected())
            actionsMenu.Items.Add(New ToolStripSeparator)
        End If
        actionsMenu.Items.Add("Refresh schedule", Nothing, Sub() Reload())
        actionsMenu.Items.Add("Export schedule", Nothing, AddressOf ExportPlan)
        actionsMenu.Items.Add("Print duty roster (one page)", Nothing, AddressOf PrintMonth)
        ' Opens the menu at offset (0, actions.Height) relative to the button, which places it
        ' just below the button's bottom edge.
        AddHandler actions.Click, Sub() actionsMenu.Show(actions, 0, actions.Height)
        AddHandler Disposed, Sub() actionsMenu.Dispose()

        metrics = UiKit.Label("", 10, True, UiKit.Forest) : metrics.Dock = DockStyle.Top : metrics.AutoSize = False : metrics.Height = 28 : metrics.BackColor = Color.FromArgb(242, 240, 245) : metrics.Padding = New Padding(10, 5, 0, 0)
        summary = UiKit.Label("", 9, False, UiKit.Muted) : summary.Dock = DockStyle.Bottom : summary.AutoSize = False : summary.Height = 29 : summary.Padding = New Padding(8, 5, 0, 0)
        selectionContext = UiKit.Label("Select an employee and date to edit a shift", 10, True, UiKit.Forest)
        selectionContext.AutoSize = False : selectionContext.Dock = DockStyle.Top
        selectionContext.Height = 30 : selectionContext.Padding = New Padding(10, 5, 0, 0)
        selectionContext.BackColor = UiKit.Mint : selectionContext.AutoEllipsis = True

        ' The grid is read-only with cell selection, so clicks select cells instead of starting
        ' in-place editing. Changes go through the mouse, key and drag handlers wired below.
        grid = UiKit.Table()
        grid.ReadOnly = True : grid.SelectionMode = DataGridViewSelectionMode.CellSelect
        grid.RowTemplate.Height = 55
        grid.ScrollBars = ScrollBars.Both : grid.AllowUserToResizeColumns = True
        ' Drop is enabled only for editors. The DragOver and DragDrop handlers wired below
        ' therefore receive drops only when canEdit is true.
        grid.AllowDrop = canEdit : grid.ColumnHeadersHeight = 49
        grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        grid.CellBorderStyle = DataGridViewCellBorderStyle.None
        grid.AlternatingRowsDefaultCellStyle.BackColor = UiKit.TableStripe
        grid.ColumnHeadersDefaultCellStyle.BackColor = Color.White
        grid.ColumnHeadersDefaultCellStyle.ForeColor = UiKit.Ink
        grid.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        grid.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        grid.DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
        grid.DefaultCellStyle.Padding = New Padding(8, 7, 4, 4)
        grid.DefaultCellStyle.SelectionBackColor = UiKit.TableSelection
        grid.DefaultCellStyle.SelectionForeColor = UiKit.Ink
        AddHandler grid.CellPainting, AddressOf PaintCell
        AddHandler grid.RowPostPaint, AddressOf PaintShiftRow
        AddHandler grid.SizeChanged, Sub() FitWeekColumns()
        ' Scrolling and column resizing invalidate the whole grid, so the custom cell and row
        ' painting is redrawn in full and not only in the newly exposed strip.
        AddHandler grid.Scroll, Sub() grid.Invalidate()
        ' BeginInvoke defers ShowSelectedDay until handle creation has finished. The queued call
        ' rechecks IsDisposed, because the grid can be disposed before it runs. It also requires
        ' hasLoaded, so nothing is scrolled or selected before data exists.
        AddHandler grid.HandleCreated, Sub()
                                            grid.BeginInvoke(Sub()
                                                                 If Not grid.IsDisposed AndAlso hasLoaded Then ShowSelectedDay()
                                                             End Sub)
                                        End Sub
        AddHandler grid.ColumnWidthChanged, Sub() grid.Invalidate()
        ' The card selection is cleared before the caption is recomputed, so
        ' UpdateSelectionContext runs with no card selected.
        AddHandler grid.CurrentCellChanged, Sub()
                                                ClearCardSelection()
                                                UpdateSelectionContext()
                                            End Sub

        UiKit.StyleMenu(menu)
        UiKit.StyleMenu(employeeMenu)
        ' Only rows whose Tag is a Long respond. The message shows the tooltip text stored on the
        ' row's first cell, and any other row makes the item do nothing.
        employeeMenu.Items.Add("View scheduled hours and assignment", Nothing,
                               Sub() If grid.CurrentRow IsNot Nothing AndAlso TypeOf grid.CurrentRow.Tag Is Long _
                                     Then MessageBox.Show(Me, Convert.ToString(grid.CurrentRow.Cells(0).ToolTipText),
                                                          EmployeeCaption(grid.CurrentRow.Index), MessageBoxButtons.OK, MessageBoxIcon.Information))
        If canEdit Then _
            employeeMenu.Items.Add("Temporary squad / restore primary…", Nothing, AddressOf EditSelectedTemporarySquad)
        If PersonnelFiles.Allowed(session) Then employeeMenu.Items.Add("Open personnel record", Nothing,
                                           AddressOf OpenSelectedPersonnel)
        AddHandler Disposed, Sub() employeeMenu.Dispose()
        ' Every cell-menu item goes through QueueMenuAction with a (row, column) handler. The item
        ' references are kept in fields.
        addMenu = menu.Items.Add("+  Add shift", Nothing, Sub(o, a) QueueMenuAction(AddressOf AddAt))
        editMenu = menu.Items.Add("Edit shift", Nothing, Sub(o, a) QueueMenuAction(AddressOf EditAt))
        copyMenu = menu.Items.Add("Copy shift   Ctrl+C", Nothing, Sub(o, a) QueueMenuAction(AddressOf CopyAt))
        pasteMenu = menu.Items.Add("Paste shift   Ctrl+V", Nothing, Sub(o, a) QueueMenuAction(AddressOf PasteAt))
        duplicateMenu = menu.Items.Add("Duplicate to next day", Nothing, Sub(o, a) QueueMenuAction(AddressOf DuplicateAt))
        menu.Items.Add(New ToolStripSeparator)
        ' The lambda ignores the row and column it receives and calls ChooseDayStatus the same way
        ' the toolbar buttons do, with Me and EventArgs.Empty.
        statusMenu = menu.Items.Add("Set all-day status", Nothing, Sub(o, a) QueueMenuAction(Sub(r, c) ChooseDayStatus(Me, EventArgs.Empty)))
        deleteMenu = menu.Items.Add("Delete shift   Del", Nothing, Sub(o, a) QueueMenuAction(AddressOf DeleteAt))
        deleteMenu.ForeColor = Color.FromArgb(175, CardHeight, 62)
        AddHandler grid.CellMouseDoubleClick, AddressOf EditCell
        AddHandler grid.CellMouseClick, AddressOf ClickCell
        AddHandler grid.CellMouseDown, AddressOf OnCellDown
        AddHandler grid.MouseMove, AddressOf OnGridMove : AddHandler grid.DragOver, AddressOf HandleGridDragOver
        AddHandler grid.DragDrop, AddressOf OnDrop : AddHandler grid.KeyDown, AddressOf OnGridKey

        ' The Dock and Margin set here are replaced further down, once the panel is placed in the
        ' second layout column. That column starts at an absolute width of 0, so the panel takes
        ' no space at first.
        assist = New WorkforceSurface With {.Dock = DockStyle.Right, .Visible = False,
                                            .Width = 270, .BackColor = Color.White,
                                            .Padding = New Padding(12)}
        Dim assistantTitle = UiKit.Label("✦ Scheduling assistant", 13, True, UiKit.Forest) : assistantTitle.AutoSize = False : assistantTitle.Dock = DockStyle.Top : assistantTitle.Height = 36
        assistant = UiKit.Label("", 9, False, UiKit.Ink) : assistant.AutoSize = False : assistant.Dock = DockStyle.Top : assistant.Height = 176 : assistant.Padding = New Padding(4, 6, 4, 0)
        Dim targetRow = New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 38, .WrapContents = False, .Padding = New Padding(0)}
        targetRow.Controls.Add(UiKit.Label("Daily staff target", 8.5, True, Nothing))
        ' The range is 0 to 999 in whole numbers. Each change in value, including every
        ' spin-button step, triggers a full Reload.
        targetBox = New NumericUpDown With {
            .Minimum = 0D, .Maximum = 999, .Width = 56, .Margin = New Padding(2, 5, 0, 0), .Value = 0D}
        targetRow.Controls.Add(targetBox)
        tips.SetToolTip(targetBox, "Optional review target for distinct scheduled staff per date. Not concurrent staffing or a policy threshold. 0 = off.")
        AddHandler targetBox.ValueChanged, Sub() Reload()
        palette = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True, .Padding = New Padding(0, 4, 0, 0)}
        palette.Controls.Add(UiKit.Label(If(canEdit, "DRAG SHIFT TO CALENDAR", "PUBLISHED SCHEDULE"), 8.5, True, UiKit.Muted))
        If canEdit Then
            Dim customButton = UiKit.Button("+ Custom shift", True, 205)
            AddHandler customButton.Click, AddressOf CustomShift
            Dim allDayButton = UiKit.Button("+ All-day status", False, 205)
            AddHandler allDayButton.Click, AddressOf ChooseDayStatus
            palette.Controls.Add(customButton)
            palette.Controls.Add(allDayButton)
            If CoverageStore.CanManage(session) Then
                Dim templateButton = UiKit.Button("Manage templates", False, 205)
                AddHandler templateButton.Click, AddressOf ManageTemplates
                palette.Controls.Add(templateButton)
            End If
            RefreshTemplates()
            Dim copyLastWeek = UiKit.Button("Copy previous week", False, 205)
            tips.SetToolTip(copyLastWeek, "Copy the preceding 7 days into the first 7 days of the visible range only.")
            AddHandler copyLastWeek.Click, Sub()
                                               Try
                                                   Dim message = WorkforceStore.CopyPreviousWeek(session, first, "",
                                                                                                 SelectedDivision(), SelectedSquad())
                                                   Reload() : UiKit.Notify(message)
                                               Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                           End Sub
            palette.Controls.Add(copyLastWeek)
        End If
        Dim hints = UiKit.Label(If(canEdit,
            "Double-click a card to edit, or click an empty day to add. Overnight shifts span the midnight divider. " &
            "Drag either half to move the whole shift; Ctrl to copy. Gray = approved leave; pending requests are in Time off → Request center. Dashed = draft.",
            "Your published shifts appear here. Overnight shifts span two dates. Gray days are approved time off."),
                                9, False, UiKit.Muted) : hints.AutoSize = False : hints.Width = 203 : hints.Height = 142 : palette.Controls.Add(hints)
        ' WinForms docks the most recently added control first. The title therefore sits at the
        ' very top, followed by the assistant text and then the target row, and the palette fills
        ' what is left.
        assist.Controls.Add(palette) : assist.Controls.Add(targetRow) : assist.Controls.Add(assistant) : assist.Controls.Add(assistantTitle)
        Dim assistButton = UiKit.Button("Assistant", False, 84) : buildToolbar.Controls.Add(assistButton)

        ' Stays hidden until a paste sequence shows it. Finish pasting ends that sequence through
        ' EndPaste.
        pasteBanner = New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 48, .BackColor = Color.FromArgb(229, 239, 252), .Visible = False, .WrapContents = False}
        pasteMessage = UiKit.Label("", 9, True, Nothing)
        pasteMessage.AutoSize = False
        pasteMessage.Width = 420 : pasteMessage.Height = 31
        Dim finishPaste = UiKit.Button("Finish pasting", False, 112)
        AddHandler finishPaste.Click, Sub() EndPaste()
        pasteBanner.Controls.AddRange({pasteMessage, finishPaste})

        Dim gridSurface As New WorkforceSurface With {.Dock = DockStyle.Fill, .Padding = New Padding(8), .BackColor = Color.White}
        ' For the same docking reason, bar ends up topmost, followed by buildToolbar, metrics and
        ' selectionContext. Summary sits at the bottom with pasteBanner just above it, and the
        ' grid, added first, fills the rest.
        gridSurface.Controls.Add(grid) : gridSurface.Controls.Add(pasteBanner) : gridSurface.Controls.Add(summary) : gridSurface.Controls.Add(selectionContext) : gridSurface.Controls.Add(metrics) : gridSurface.Controls.Add(buildToolbar) : gridSurface.Controls.Add(bar)

        layout = New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2,
            .RowCount = 1, .Margin = New Padding(0), .Padding = New Padding(0),
            .BackColor = UiKit.Background}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        ' A percent column of 100 next to an absolute column of 0 gives the grid surface the full
        ' width until the second column is resized.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 0))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        gridSurface.Dock = DockStyle.Fill : gridSurface.Margin = New Padding(0)
        assist.Dock = DockStyle.Fill : assist.Margin = New Padding(8, 0, 0, 0)
        layout.Controls.Add(gridSurface, 0, 0)
        layout.Controls.Add(assist, 1, 0)
        Controls.Add(layout)

        AddHandler assistButton.Click, AddressOf ShowAssistant
        AddHandler today.Click, Sub() GoToDay(Date.Today)
        ' Steps back one day and jumps to the start of the pay period that contains that day. For
        ' example, a first of March 1 looks up the period containing February 28. The MinDate
        ' check stops navigation before the earliest configured period. Lookup or parse failures
        ' are shown in an error box.
        AddHandler prev.Click, Sub()
                                   Try
                                       Dim previousDate = first.AddDays(-1)
                                       If previousDate >= picker.MinDate Then _
                                           GoToDay(Date.ParseExact(CStr(StoreTime.PeriodForDate(previousDate)("StartDate")),
                                                                   "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
                                   Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                               End Sub
        ' With days at 28 and a first of March 1, this goes to March 29, the day after the visible
        ' range.
        AddHandler nextButton.Click, Sub() GoToDay(first.AddDays(days))
        ' Changing the date, division or squad each reloads the grid immediately.
        AddHandler picker.ValueChanged, Sub() Reload()
        AddHandler divisionBox.SelectedIndexChanged, Sub() Reload()
        AddHandler squadBox.SelectedIndexChanged, Sub() Reload()
        AddHandler publish.Click, Sub()
                                      Try
                                          ' Anything other than Yes exits before the store is
                                          ' called.
                                          If MessageBox.Show(Me, "Publish the entire selected pay period to all employees in your authorized scope? Draft additions, changes and removals will become visible.",
                                                             "Publish schedule", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
                                          ' Publish covers the same inclusive range as Save draft.
                                          ' The count it returns is shown in the confirmation
                                          ' toast.
                                          Dim changed = WorkforceStore.Publish(session, first, first.AddDays(days - 1))
                                          Reload() : WorkforceToast.Show(FindForm(), $"Schedule published • {changed} changed assignments")
                                      Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                  End Sub
        ' Clearing loading before the explicit Reload means this first load runs with loading
        ' already False.
        loading = False : Reload()
    End Sub

End Class
