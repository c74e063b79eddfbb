Imports System.Globalization

Partial Public NotInheritable Class PlannerPage
  Inherits UserControl

#Region "Data load"

  Private Sub Reload()
    ' The loading flag makes the method return immediately, so a Reload raised while the squad
    ' list is being refreshed further down cannot start a second, nested rebuild.
    If loading Then Return

    Try
      ' The current employee, cell date and both scroll positions are captured before the grid is
      ' cleared, so they can be restored once it is rebuilt. A cell in column 0 anchors to the
      ' selected date; day column n maps to first plus n−1 days.
      Dim anchorEmployee As Long? = Nothing
      Dim anchorDate = Me.first
      Dim verticalScroll = grid.FirstDisplayedScrollingRowIndex
      Dim horizontalScroll = grid.HorizontalScrollingOffset
      If grid.CurrentCell IsNot Nothing AndAlso TypeOf grid.Rows(grid.CurrentCell.RowIndex).Tag Is Long Then
        anchorEmployee = CType(grid.Rows(grid.CurrentCell.RowIndex).Tag, Long)
        anchorDate = If(grid.CurrentCell.ColumnIndex = 0, selectedDate, Me.first.AddDays(grid.CurrentCell.ColumnIndex - 1))
      End If
      Dim selectedWeekday = picker.Value.Date
      ' On the first load, or when the picker date differs from the last selected date, the grid
      ' later scrolls to that day; otherwise the old horizontal offset is kept.
      Dim userSelectionChanged = Not hasLoaded OrElse selectedWeekday <> selectedDate

      ' The period row supplies the start, end and split settings. Days is inclusive: a period
      ' starting on day 0 and ending on day 13 gives 14 columns.
      Dim pay = StoreTime.PeriodForDate(selectedWeekday)
      Me.first = DateTime.ParseExact(CStr(pay("StartDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
      days = (DateTime.ParseExact(CStr(pay("EndDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture) - Me.first).Days + 1
      selectedDate = selectedWeekday
      ' Only periods in the row's table that start on or before the picker's maximum date are
      ' offered in the period box. The start dates are kept in periodStarts, so an index in the
      ' box maps back to a start date.
      Dim availablePeriods = pay.Table.AsEnumerable().
        Where(Function(r) DateTime.ParseExact(CStr(r("StartDate")), "yyyy-MM-dd",
                                              CultureInfo.InvariantCulture) <= picker.MaxDate).ToArray()
      periodStarts = availablePeriods.Select(Function(r) DateTime.ParseExact(CStr(r("StartDate")), "yyyy-MM-dd",
                                                                             CultureInfo.InvariantCulture)).ToArray()
      Dim periodLabels =
        availablePeriods.Select(
            Function(r) DateTime.ParseExact(CStr(r("StartDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture).ToString(
              "MM-dd-yyyy") & " – " &
                        DateTime.ParseExact(CStr(r("EndDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture).ToString(
                          "MM-dd-yyyy")).ToArray()
      WorkspaceState.RefreshOptions(periodBox, periodLabels)
      ' If the current start is not among the offered periods, IndexOf returns −1 and the box
      ' shows no selection.
      periodBox.SelectedIndex = Array.IndexOf(periodStarts, Me.first)

      Dim source As New Dictionary(Of Long, DataTable)
      Dim draftBase As New Dictionary(Of Long, DataTable)
      Dim roleChanges = 0
      Dim pendingRemovals = 0
      Dim pendingChanges = 0
      ' SplitDays is clamped to the range 1 through days. With 14 days and a split of 7, the
      ' second half starts on day 7. A split of 0 becomes 1. A split of 20 becomes 14, which
      ' leaves no second half.
      Dim splitDays = Math.Max(1, Math.Min(days, CInt(pay("SplitDays"))))
      Dim secondStart = Me.first.AddDays(splitDays)
      ' periodEnd is exclusive: it is the midnight after the last day.
      Dim periodEnd = Me.first.AddDays(days)
      Dim publishEnabled = False
      Dim vacant As DataTable
      Dim visible As DataRow()
      Dim notices As DataTable
      Dim openShifts As DataTable
      ' All reads share one database scope. Only the counters and tables gathered here are used
      ' after it closes.
      Using Database.OpenScope()
        rosterAssignments = TemporarySquads.Rows(session, Me.first)
        ' Viewers who cannot edit always see zero pending squad changes and zero pending removals.
        pendingChanges = If(CanEdit, TemporarySquads.Pending(rosterAssignments), 0)
        vacant = VacantRoster.Rows(session, Me.first, Me.first.AddDays(days - 1))
        ' The squad choices are every visible employee's roster group plus every vacant position's
        ' group. Duplicates are removed case-insensitively, and the list is sorted by SortOrder,
        ' then by name.
        Dim groups = WorkforceStore.VisibleEmployees(session, "", False).AsEnumerable().Select(Function(r) RosterGroup(r)).
          Concat(vacant.AsEnumerable().Select(Function(r) SquadLabels.GroupFor(r))).Distinct(
            StringComparer.OrdinalIgnoreCase).OrderBy(Function(v) SquadLabels.SortOrder(v)).ThenBy(Function(v) v,
                                                                                                   StringComparer.
                                                                                                     OrdinalIgnoreCase)
        ' Loading is raised while the squad box is refilled, so any selection event it fires hits
        ' the guard at the top and returns.
        loading = True
        Try
          WorkspaceState.RefreshOptions(squadBox, ({"All squads / groups"}).Concat(groups).ToArray())
        Finally
          loading = False
        End Try

        visible = VisibleTeam()
        notices = CoverageStore.Events(session, Me.first, Me.first.AddDays(days - 1))
        openShifts = CoverageStore.OpenShifts(session, Me.first, Me.first.AddDays(days - 1), False)
        ' Shifts and leave blocks are loaded once per visible employee for the whole period. The
        ' row-building loop later reads them by Id, so both dictionaries must cover exactly the
        ' employees in visible.
        For Each employee In visible
          Dim id = CLng(employee("Id"))
          source(id) = WorkforceStore.Shifts(session, id, Me.first, Me.first.AddDays(days - 1), False)
          draftBase(id) = WorkforceStore.Blocks(session, id, Me.first, Me.first.AddDays(days - 1))
        Next
        ' When a division or squad filter is active, drafts are counted across all employees, not
        ' only the filtered ones. Already-loaded shifts are reused, and the rest are fetched.
        If CanEdit AndAlso (SelectedDivision() <> "" OrElse SelectedSquad() <> "") Then
          For Each employee As DataRow In WorkforceStore.VisibleEmployees(session, "", False).Rows
            Dim id = CLng(employee("Id"))
            Dim queue As DataTable = Nothing
            If Not source.TryGetValue(id, queue) Then queue = WorkforceStore.Shifts(session, id, Me.first, Me.first.AddDays(days - 1), False)
            ' Only draft shifts that start on or after the period start are counted. An overnight
            ' shift carried in from the previous period is excluded.
            roleChanges += queue.AsEnumerable().
              Count(Function(r) CStr(r("Status")) = "Draft" AndAlso WorkforceStore.ParseStamp(r("StartAt")) >= Me.first)
          Next
        End If
        pendingRemovals = If(CanEdit, WorkforceStore.PendingShiftRemovals(session, Me.first,
                                                                         Me.first.AddDays(days - 1)), 0)
        publishEnabled = CanEdit AndAlso FeatureSettings.Enabled(session, "SchedulePublishing")
      End Using
      ' The notice button may be absent, so its badge and colour are updated only when it exists.
      If noticeButton IsNot Nothing Then
        noticeButton.BadgeCount = notices.Rows.Count
        noticeButton.BackColor = If(notices.Rows.Count > 0, Color.FromArgb(255, 203, 133), Color.White)
        noticeButton.ForeColor = UiKit.Dark
        noticeButton.Invalidate()
      End If

      ' The daily counters are indexed by day offset. They only count employees with scheduled
      ' time on that day, never vacant positions.
      Dim staffCount(days - 1) As Integer
      Dim staffHours(days - 1) As Double
      grid.SuspendLayout()
      ClearCardSelection()
      grid.Rows.Clear()
      grid.Columns.Clear()
      ' Column 0 is frozen so names stay visible during horizontal scrolling. Day d always lives
      ' in column d+1.
      grid.Columns.Add(New DataGridViewTextBoxColumn With {
        .Name = "Employee", .HeaderText = "Employee · scheduled hours", .Width = 268, .Frozen = True,
        .SortMode = DataGridViewColumnSortMode.NotSortable})
      For d = 0 To days - 1
        Dim dayValue = Me.first.AddDays(d)
        Dim dayColumn = New DataGridViewTextBoxColumn With {
          .Name = "Day" & d, .HeaderText = dayValue.ToString("ddd  MM/dd"), .Width = 137, .MinimumWidth = 100,
          .SortMode = DataGridViewColumnSortMode.NotSortable}
        ' The selected date's header takes precedence over today's highlight when both fall on the
        ' same day.
        If dayValue = selectedDate Then
          dayColumn.HeaderCell.Style.BackColor = UiKit.Green
          dayColumn.HeaderCell.Style.ForeColor = Color.White
        ElseIf dayValue = Date.Today Then
          dayColumn.HeaderCell.Style.BackColor = Color.White
          dayColumn.HeaderCell.Style.ForeColor = UiKit.Forest
        End If
        grid.Columns.Add(dayColumn)
      Next
      Dim noticeRows As New List(Of DataGridViewRow)()
      ' There is one notice row per notice on the busiest start day, with at least one row. If
      ' three notices share a day, three rows are built, and the row with index i shows the i-th
      ' notice for each day.
      For level = 0 To Math.Max(1,
                                notices.AsEnumerable().GroupBy(Function(r) CStr(r("Day"))).Select(Function(g) g.
                                     Count()).DefaultIfEmpty(0).Max()) - 1
        Dim row = grid.Rows(grid.Rows.Add())
        row.Tag = "Coverage"
        ' The notice rows shrink to 36 pixels when there are no notices at all.
        row.Height = If(notices.Rows.Count = 0, 36, 68)
        ShadeNonEmployeeRow(row)
        row.Cells(0).Value = If(level = 0, $"▦  Notices / events ({notices.Rows.Count})", "    Additional notice")
        noticeRows.Add(row)
      Next
      Dim openRow = grid.Rows(grid.Rows.Add())
      openRow.Tag = "Coverage"
      openRow.Height = 44
      ShadeNonEmployeeRow(openRow)
      openRow.Cells(0).Value = $"◐  Open shifts ({openShifts.Rows.Count})"
      For day = 0 To days - 1
        Dim notationDate = Me.first.AddDays(day)
        ' A notice belongs to its single Day, compared as text in the DataTable filter.
        Dim rows = notices.Select($"Day = '{Database.Iso(notationDate)}'")
        For index = 0 To rows.Length - 1
          Dim row = rows(index)
          Dim cell = noticeRows(index).Cells(day + 1)
          Dim noticeColor = ScheduleNoticeEditor.DecodeColor(CStr(row("ColorHex")))
          ' Notes are appended on a second line only when present. The text colour comes from
          ' ContrastInk against the notice colour, so it stays readable.
          cell.Value = CStr(row("Title")) & If(CStr(row("Notes")) = "", "", Environment.NewLine & CStr(row("Notes")))
          cell.Style.BackColor = noticeColor
          cell.Style.ForeColor = ModernPaint.ContrastInk(noticeColor)
          cell.Style.SelectionBackColor = noticeColor
          cell.Style.SelectionForeColor = cell.Style.ForeColor
          cell.ToolTipText = CStr(cell.Value)
        Next
        ' An open shift belongs to the date it starts on. The cell shows the count and the summed
        ' hours of those shifts, with each shift's label, times and status listed in the tooltip.
        Dim openItems = openShifts.Select($"StartAt >= '{Database.Iso(notationDate)}T00:00' AND StartAt < '{Database.Iso(notationDate.AddDays(1))}T00:00'")
        If openItems.Length > 0 Then
          Dim openHours = openItems.Sum(Function(r) (WorkforceStore.ParseStamp(r("EndAt")) - WorkforceStore.ParseStamp(
            r("StartAt"))).TotalHours)
          openRow.Cells(day + 1).Value = $"{openItems.Length} open • {openHours:0.##}h"
          openRow.Cells(day + 1).Style.BackColor = Color.FromArgb(255, 239, 204)
          openRow.Cells(day + 1).Style.SelectionBackColor = openRow.Cells(day + 1).Style.BackColor
          openRow.Cells(day + 1).Style.ForeColor = UiKit.Ink
          openRow.Cells(day + 1).Style.SelectionForeColor = UiKit.Ink
          openRow.Cells(day + 1).ToolTipText = String.Join(Environment.NewLine, openItems.Select(Function(r) CStr(r(
            "Label")) & " | " & CStr(r("StartAt")) &
                                                                                         " – " & CStr(r("EndAt")) &
                                                                                         " | " & CStr(r("Status"))))
        End If
      Next
      ' The team header row separates the coverage rows from the employee rows. Its tag string,
      ' like the others here, marks the row as not being an employee.
      Dim teamHeader = grid.Rows(grid.Rows.Add())
      teamHeader.Height = 29
      teamHeader.Tag = "TeamHeader"
      ShadeNonEmployeeRow(teamHeader)
      teamHeader.Cells(0).Value = $"Team members ({visible.Length})"
      Dim totalOrders = 0, draftOrders = 0, blockedDays = 0, uncovered = 0, totalHours = 0.0
      Dim activeGroup As String = Nothing
      Dim stripe = 0
      ' The visible array is expected in roster-group order. A new squad header is emitted each
      ' time the group name changes, compared case-insensitively.
      For Each employee In visible
        Dim roster = RosterGroup(employee)
        If Not String.Equals(activeGroup, roster, StringComparison.OrdinalIgnoreCase) Then
          Dim groupRow = grid.Rows(grid.Rows.Add())
          groupRow.Tag = "SquadHeader"
          groupRow.Height = 29
          groupRow.ReadOnly = True
          groupRow.Cells(0).Value = roster
          groupRow.Cells(0).ToolTipText = roster
          ShadeNonEmployeeRow(groupRow)
          groupRow.Cells(0).Style.Font = cardFont
          activeGroup = roster
        End If
        Dim id = CLng(employee("Id"))
        Dim shifts = source(id)
        Dim base = draftBase(id)
        Dim index = grid.Rows.Add()
        Dim row = grid.Rows(index)
        ' Employee rows are the only rows whose Tag is a Long, namely the employee Id. Anchor
        ' restoration and other row checks rely on this.
        row.Tag = id
        ' Hours are split at secondStart: first through secondStart is the first half, and
        ' secondStart through periodEnd is the second. Their sum is the employee total.
        Dim firstSplitHours = TemporarySquads.Hours(shifts, Me.first, secondStart)
        Dim secondSplitHours = TemporarySquads.Hours(shifts, secondStart, periodEnd)
        Dim employeeHours = firstSplitHours + secondSplitHours
        For Each shift As DataRow In shifts.Rows
          Dim startAt = WorkforceStore.ParseStamp(shift("StartAt"))
          WorkforceStore.ParseStamp(shift("EndAt"))
          ' Shifts starting before the period are skipped here, so carried-in overnight work never
          ' counts as a shift start.
          If startAt < Me.first Then Continue For
          totalOrders += 1
          If CStr(shift("Status")) = "Draft" Then draftOrders += 1
        Next
        totalHours += employeeHours
        Dim primaryGroup = SquadLabels.GroupFor(employee)
        ' An employee counts as temporary when the roster group differs from the primary group.
        ' Such rows get an extra caption line and a taller minimum height.
        Dim isTemporary = Not String.Equals(primaryGroup, roster, StringComparison.OrdinalIgnoreCase)
        Dim firstLine = $"1st biweekly: {firstSplitHours:0.##} h"
        ' When the split covers the whole period, splitDays equals days and the second half is
        ' shown as N/A.
        Dim secondLine = If(splitDays < days, $"2nd biweekly: {secondSplitHours:0.##} h", "2nd biweekly: N/A")
        row.Cells(0).Value = RosterIdentity.Display(employee) & Environment.NewLine & firstLine & Environment.NewLine & secondLine & Environment.NewLine & $"Total scheduled: {employeeHours:0.##} h" & If(isTemporary, Environment.NewLine & "TEMP · Primary: " & primaryGroup, "")
        row.Cells(0).ToolTipText = "DSN " & CStr(employee("DSN")) & " | Division: " & CStr(employee("Division")) & " | Primary: " & primaryGroup & " | Schedule group: " & roster & Environment.NewLine &
                                   $"1st: {Me.first:MM/dd}–{secondStart.AddDays(-1):MM/dd} • {firstSplitHours:0.##} scheduled hrs" &
                                   If(splitDays < days, Environment.NewLine & $"2nd: {secondStart:MM/dd}–{periodEnd.AddDays(-1):MM/dd} • {secondSplitHours:0.##} scheduled hrs", "") & Environment.NewLine &
                                   $"Full pay period: {employeeHours:0.##} scheduled hrs (not actual worked or paid leave)." & Environment.NewLine & "Click employee name for options."
        ' Stripe is incremented right after use, so stripe−1 below refers to this row's stripe
        ' index.
        row.DefaultCellStyle.BackColor = UiKit.RowStripe(stripe) : stripe += 1

        For day = 0 To days - 1
          Dim d = Me.first.AddDays(day)
          Dim cell = row.Cells(day + 1)
          ' The selected-date column is tinted in two shades so the stripe pattern still shows
          ' within it.
          If d = selectedDate Then
            cell.Style.BackColor = If((stripe - 1) Mod 2 = 0, Color.FromArgb(239, 224, 253), Color.FromArgb(205, 177, 237))
          End If
          Dim dayBase = base.Select($"Day='{Database.Iso(d)}'")
          ' A shift appears on every day it overlaps. Take a shift from 22:00 one day to 06:00 the
          ' next: it gives a 22:00–24:00 segment of 120 minutes on the first day and a 00:00–06:00
          ' segment of 360 minutes on the second.
          Dim tiles = shifts.AsEnumerable().Where(Function(r) WorkforceStore.ParseStamp(r("StartAt")) < d.AddDays(1) AndAlso
                                                         WorkforceStore.ParseStamp(r("EndAt")) > d).OrderBy(Function(r) WorkforceStore.ParseStamp(r("StartAt"))).ToArray()
          Dim info As New PlannerCellInfo With {.Blocked = dayBase.Length > 0}
          Dim totalDayMinutes = 0.0
          For Each shift In tiles
            Dim startAt = WorkforceStore.ParseStamp(shift("StartAt"))
            Dim endAt = WorkforceStore.ParseStamp(shift("EndAt"))
            Dim iDay = If(startAt > d, startAt, d)
            Dim eDay = If(endAt < d.AddDays(1), endAt, d.AddDays(1))
            ' Only the part of each shift inside this day is summed, so the daily hours add up
            ' correctly across midnight.
            totalDayMinutes += (eDay - iDay).TotalMinutes
            info.Tiles.Add(New ShiftTile With {
              .Id = CLng(shift("Id")), .Label = CStr(shift("Label")), .StartText = startAt.ToString("HHmm", CultureInfo.InvariantCulture),
              .EndText = endAt.ToString("HHmm", CultureInfo.InvariantCulture), .Status = CStr(shift("Status")),
              .Notes = CStr(shift("Notes")), .ColorKey = CStr(shift("ColorKey")), .ShiftDay = startAt.Date,
              .DisplayDay = d, .SegmentStart = iDay, .SegmentEnd = eDay})
          Next
          ' An employee adds one to the day's staff count if any minutes fall on that day, however
          ' short. The count is therefore not simultaneous coverage.
          If totalDayMinutes > 0 Then
            staffCount(day) += 1
            staffHours(day) += totalDayMinutes / 60.0
          End If
          cell.Tag = info
          ' Leave or an all-day status takes precedence in the display. The shift tiles stay in
          ' the cell's info, and their hours have already been counted.
          If dayBase.Length > 0 Then
            blockedDays += 1
            ' DayStatus is the category of the first block that IsDayStatus accepts. If none
            ' qualifies, the cell shows "Time Off - Approved" with the distinct block categories.
            info.DayStatus = If(dayBase.Where(Function(r) WorkforceStore.IsDayStatus(r)).Select(Function(r) CStr(r("Category"))).FirstOrDefault(), "")
            cell.Value = If(info.DayStatus = "", "Time Off - Approved" & Environment.NewLine & String.Join(" / ", dayBase.Select(Function(r) CStr(r("Category"))).Distinct()), info.DayStatus & Environment.NewLine & "All day")
            cell.Style.BackColor = Color.FromArgb(246, 245, 248)
            cell.Style.ForeColor = Color.FromArgb(99, 104, 109)
            cell.Style.SelectionBackColor = Color.FromArgb(205, 207, 211)
            cell.Style.SelectionForeColor = Color.FromArgb(65, 67, 73)
            cell.ToolTipText = If(info.DayStatus = "", "Time Off - Approved", info.DayStatus & " • All day")
          ElseIf info.Tiles.Count > 0 Then
            cell.Value = String.Join(Environment.NewLine, info.Tiles.Select(Function(t) t.SegmentRange & " " & t.Label & " (" & t.SegmentCaption & ")"))
            cell.ToolTipText = String.Join(Environment.NewLine, info.Tiles.Select(Function(t) t.FullDescription & If(t.IsCarry, " • continuation; edits affect the whole shift", "") & If(t.Notes = "", "", Environment.NewLine & t.Notes)))
          Else
            ' An employee-day counts as unassigned only when there is neither leave nor any shift
            ' segment.
            uncovered += 1 : cell.Value = ""
            cell.Style.ForeColor = Color.FromArgb(174, 164, 185)
          End If
        Next
        ' The row height follows the busiest day without leave. Each non-overnight tile takes one
        ' line, and all overnight pieces share one extra line. With two regular tiles and one
        ' overnight piece, the height is 3×CardPitch+10, but never below 104 pixels, or 122 for
        ' temporary rows.
        Dim lineCount = 1
        For day = 1 To days
          Dim info = TryCast(row.Cells(day).Tag, PlannerCellInfo)
          If info IsNot Nothing AndAlso Not info.Blocked Then
            Dim segments = info.Tiles.Where(Function(t) Not IsOvernightPiece(t)).Count()
            lineCount = Math.Max(lineCount, segments + If(info.Tiles.Any(Function(t) IsOvernightPiece(t)), 1, 0))
          End If
        Next
        row.Height = Math.Max(If(isTemporary, 122, 104), lineCount * CardPitch + 10)
      Next

      ' Vacant positions obey the same division and squad filters as employees. Each one is placed
      ' after the last row of its group's section, just before the next squad header.
      For Each entry As DataRow In vacant.Rows
        Dim temporaryGroup = SquadLabels.GroupFor(entry)
        If SelectedDivision() <> "" AndAlso Not String.Equals(SelectedDivision(), CStr(entry("Division")), StringComparison.OrdinalIgnoreCase) Then Continue For
        If SelectedSquad() <> "" AndAlso Not String.Equals(SelectedSquad(), temporaryGroup, StringComparison.OrdinalIgnoreCase) Then Continue For
        Dim insertAt = -1
        For index = 0 To grid.Rows.Count - 1
          If Convert.ToString(grid.Rows(index).Tag) = "SquadHeader" AndAlso String.Equals(Convert.ToString(grid.Rows(index).Cells(0).Value), temporaryGroup, StringComparison.OrdinalIgnoreCase) Then
            insertAt = index + 1
            While insertAt < grid.Rows.Count AndAlso Convert.ToString(grid.Rows(insertAt).Tag) <> "SquadHeader"
              insertAt += 1
            End While
            Exit For
          End If
        Next
        ' If the group has no header yet, a new header is appended and the vacant row follows it
        ' at the end of the grid.
        If insertAt = -1 Then
          Dim header = grid.Rows(grid.Rows.Add())
          header.Tag = "SquadHeader"
          header.Height = 29
          header.Cells(0).Value = temporaryGroup
          ShadeNonEmployeeRow(header)
          insertAt = grid.Rows.Count
        End If
        ' An insert position equal to the row count means append, because Insert cannot target one
        ' past the end.
        If insertAt = grid.Rows.Count Then
          insertAt = grid.Rows.Add()
        Else
          grid.Rows.Insert(insertAt, 1)
        End If
        Dim row = grid.Rows(insertAt)
        row.Tag = "Vacant"
        row.Height = 46
        ShadeNonEmployeeRow(row)
        row.Cells(0).Value = $"Vacant ({CStr(entry("DSN"))})"
        row.Cells(0).ToolTipText = "Pending hire • staffing placeholder, not an employee record"
        For day = 0 To days - 1
          If VacantRoster.Applies(entry, Me.first.AddDays(day)) Then row.Cells(day + 1).Value = "VACANT"
        Next
      Next

      ' A target of zero turns off the below-target highlighting and count.
      Dim staffTarget = Convert.ToInt32(targetBox.Value)
      Dim belowTargetDays = 0
      For day = 0 To days - 1
        Dim col = grid.Columns(day + 1).HeaderCell
        With col
          .Value = Me.first.AddDays(day).ToString("ddd  MM/dd")
          If staffTarget > 0 AndAlso staffCount(day) < staffTarget Then
            belowTargetDays += 1
            ' A day below target keeps the green header when it is the selected date; only other
            ' days are recoloured.
            If Me.first.AddDays(day) <> selectedDate Then
              .Style.BackColor = Color.FromArgb(255, 231, 206) : .Style.ForeColor = Color.FromArgb(145, 65, 22)
            End If
          End If
        End With
      Next

      ' The totals row is added after all vacant inserts, so it always stays the last row.
      Dim total = grid.Rows(grid.Rows.Add())
      total.Tag = "Totals"
      total.Height = 49
      total.Cells(0).Value = $"TOTAL SCHEDULED{Environment.NewLine}{totalHours.ToString("0.00")} hours"
      ShadeNonEmployeeRow(total)
      For day = 0 To days - 1
        total.Cells(day + 1).Value = $"{staffCount(day)} staff{Environment.NewLine}{staffHours(day):0.00} hrs"
      Next
      ' With a filter active, the publish count uses the all-employee draft count from above;
      ' otherwise it uses the visible draft starts. Pending removals and squad changes are added
      ' in both cases.
      Dim publishCount = If(CanEdit AndAlso (SelectedDivision() <> "" OrElse SelectedSquad() <> ""), roleChanges,
                            draftOrders)
      publish.Text = $"Publish ({publishCount + pendingRemovals + pendingChanges})"
      publish.Enabled = publishEnabled
      FitWeekColumns()
      ' The previous cell is restored only if its employee is still shown and its date falls in
      ' the new period.
      If anchorEmployee.HasValue AndAlso anchorDate >= Me.first AndAlso anchorDate < Me.first.AddDays(days) Then
        For Each row As DataGridViewRow In grid.Rows
          If TypeOf row.Tag Is Long AndAlso CLng(row.Tag) = anchorEmployee.Value Then
            grid.CurrentCell = row.Cells(CInt((anchorDate - Me.first).TotalDays) + 1)
            Exit For
          End If
        Next
      End If
      grid.ResumeLayout()
      ' The old vertical scroll is reapplied only if that row still exists and is visible. An
      ' InvalidOperationException from the grid is ignored, and the scroll stays where it is.
      If grid.IsHandleCreated AndAlso grid.DisplayedRowCount(False) > 0 AndAlso verticalScroll >= 0 AndAlso verticalScroll < grid.Rows.Count AndAlso grid.Rows(verticalScroll).Visible Then
        Try
          grid.FirstDisplayedScrollingRowIndex = verticalScroll
        Catch ex As InvalidOperationException
        End Try
      End If
      If userSelectionChanged Then
        ShowSelectedDay()
      ElseIf grid.IsHandleCreated AndAlso grid.Columns.Count > 1 Then
        grid.HorizontalScrollingOffset = horizontalScroll
      End If
      ' hasLoaded is set only after a full successful rebuild, so a load that fails still counts
      ' as a first load next time.
      hasLoaded = True
      UpdateSelectionContext()
      metrics.Text = $"{visible.Length} staff     |     {totalHours:0.#} scheduled hrs     |     {draftOrders} draft starts     |     {blockedDays} leave days"
      summary.Text = $"{totalOrders} shift starts • {uncovered} unassigned employee-days" &
                     If(CanEdit, $" • {pendingRemovals} pending removals • {pendingChanges} squad changes • Draft edits saved automatically", "")
      assistant.Text = $"✓  {visible.Length} visible team members{Environment.NewLine}●  {draftOrders} draft starts{Environment.NewLine}●  {blockedDays} blocked / all-day status dates{Environment.NewLine}{If(staffTarget > 0, $"!  {belowTargetDays} dates below staff target", "Set a daily staff target below.")}{Environment.NewLine}Hours include overnight portions. Drafts count start dates. Staff counts are not simultaneous coverage."
    Catch ex As Exception
      ' Any failure is shown in an error box. The Finally block resumes the grid layout, so a
      ' failure never leaves it suspended.
      UiKit.ErrorBox(ex)
    Finally
      grid.ResumeLayout()
    End Try
  End Sub

#End Region

End Class
