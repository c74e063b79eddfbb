Imports System.Drawing.Imaging
Imports System.Drawing.Printing

''' <summary>
''' Holds only shared members, so the private constructor keeps it from being created. The dialogs
''' collect options, BuildRows turns stored shifts and leave into RosterRow and DayCell grids, and
''' Render draws the single page, either into a print preview or into a bitmap for the e-mailed PDF.
''' </summary>
Public NotInheritable Class PrintMonthlySchedule
    ''' <summary>
    ''' Blocks instances, because every entry point is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Shows the options dialog and, on OK, works out the first printed day and the day count, then
    ''' hands everything to ShowPreview. It returns quietly on cancel and throws
    ''' InvalidOperationException when no printer is listed. Each row in team must carry an Id plus
    ''' the name and DSN columns read by EditGroups and BuildRows. The search text is passed on as
    ''' the squad filter.
    ''' </summary>
    Public Shared Sub ChooseAndPreview(owner As IWin32Window, s As UserSession, selectedDate As Date, team As DataRow(), division As String, search As String)
        Using dialog As New WorkforceForm With {
            .Text = "Print duty roster", .ClientSize = New Size(600, 490),
            .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False, .MinimizeBox = False, .BackColor = Color.White, .Font = UiKit.F(10, False)
        }
            Dim title = UiKit.Label("Print duty roster", 17, True, Nothing), subtitle = UiKit.Label("Pay period or monthly roster • one landscape page", 9, False, UiKit.Muted)
            title.Location = New Point(20, 12) : subtitle.Location = New Point(20, 48)
            Dim rangeLabel = UiKit.Label("PERIOD", 9, True, UiKit.Muted) : rangeLabel.Location = New Point(20, 78)
            ' Index 0 is the configured pay period and index 1 is the calendar month. PrintRange,
            ' updateGroups and the final date calculation all test the index by number, so
            ' reordering these items would swap their meaning everywhere.
            Dim rangeMode = UiKit.Combo(260) : rangeMode.Location = New Point(20, 102) : rangeMode.Items.AddRange({"Configured pay period", "Calendar month"}) : rangeMode.SelectedIndex = 0
            Dim findLabel = UiKit.Label("FIND DAY / MONTH", 9, True, UiKit.Muted) : findLabel.Location = New Point(300, 78)
            Dim day As New WorkforceDatePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy", .Value = selectedDate, .Location = New Point(300, 102), .Width = 260}
            ' Only the display format changes, and the picker still holds a full date. In month
            ' mode only its Year and Month are read later.
            AddHandler rangeMode.SelectedIndexChanged, Sub() day.CustomFormat = If(rangeMode.SelectedIndex = 1, "MMMM yyyy", "MM-dd-yyyy")
            Dim codes = UiKit.Label("Start codes (6a / 6p) • R = Rest • V = Vacation • ML = Military Leave", 10, True, UiKit.Muted) : codes.Location = New Point(20, 148)
            Dim times = UiKit.Label("Overnight ending times are omitted.", 9, False, UiKit.Muted) : times.Location = New Point(20, 176)
            Dim totals As New CheckBox With {.Text = "Include daily staff and hours totals", .AutoSize = True, .Location = New Point(20, 204)}
            ' Hidden for users who cannot plan. The flag passed to ShowPreview is ANDed with
            ' CanPlan again, so an unchecked or hidden box can never pull drafts in.
            Dim drafts As New CheckBox With {.Text = "Include unpublished drafts (*)", .AutoSize = True, .Location = New Point(20, 232), .Checked = False, .Visible = WorkforceStore.CanPlan(s)}
            Dim gray As New CheckBox With {.Text = "Grayscale / ink-saving", .AutoSize = True, .Location = New Point(320, 232)}
            ' Maps each employee Id to their default squad label for the chosen period. It is
            ' cleared and refilled in place rather than replaced, so the EditGroups handler always
            ' sees the current contents through the same dictionary.
            Dim groups As New Dictionary(Of Long, String), updateGroups As Action = Sub()
                                                                                        ' In month mode the anchor is the 1st, so the pay
                                                                                        ' period containing the 1st decides temporary
                                                                                        ' squads. For example, a picked March 17 anchors on
                                                                                        ' March 1, while pay-period mode uses March 17
                                                                                        ' itself.
                                                                                        Dim anchor = If(rangeMode.SelectedIndex = 1, New Date(day.Value.Year, day.Value.Month, 1), day.Value.Date), active As DataTable = Nothing
                                                                                        Try
                                                                                            ' If PeriodForDate throws InvalidOperationException,
                                                                                            ' the catch leaves active as Nothing and every
                                                                                            ' employee falls back to SquadLabels.GroupFor.
                                                                                            Dim r As DataRow = StoreTime.PeriodForDate(anchor)
                                                                                            active = TemporarySquads.Rows(s, Date.ParseExact(CStr(r("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
                                                                                        Catch ex As InvalidOperationException
                                                                                        End Try
                                                                                        groups.Clear()
                                                                                        For Each rowItem In team
                                                                                            ' The third argument is True when drafts are
                                                                                            ' excluded or the user cannot plan, matching the
                                                                                            ' draft flag BuildRows later passes to Effective.
                                                                                            groups(CLng(rowItem("Id"))) = If(active Is Nothing, SquadLabels.GroupFor(rowItem), TemporarySquads.Effective(rowItem, active, Not drafts.Checked OrElse Not WorkforceStore.CanPlan(s)))
                                                                                        Next
                                                                                    End Sub
            ' Holds only labels the user changed away from the defaults in groups. This
            ' dictionary, not groups, reaches BuildRows, where an entry replaces the squad on
            ' every printed day.
            Dim printOverrides As New Dictionary(Of Long, String)
            ' Filled once before any handler is attached, because EditGroups looks up groups(id)
            ' for every team member and would fail on an empty map.
            updateGroups()
            AddHandler drafts.CheckedChanged, Sub() updateGroups()
            AddHandler rangeMode.SelectedIndexChanged, Sub() updateGroups()
            AddHandler day.ValueChanged, Sub() updateGroups()
            Dim squads = UiKit.Button("Squad / group labels", False, 185) : squads.Location = New Point(350, 174) : AddHandler squads.Click, Sub() EditGroups(dialog, team, groups, printOverrides)
            Dim printerLabel = UiKit.Label("PRINTER", 9, True, UiKit.Muted) : printerLabel.Location = New Point(20, 270)
            Dim printers = UiKit.Combo(540) : printers.Location = New Point(20, 293)
            For Each printerName As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                printers.Items.Add(printerName)
            Next
            Dim paperLabel = UiKit.Label("PAPER", 9, True, UiKit.Muted) : paperLabel.Location = New Point(20, 328)
            ' PaperSize objects are stored directly and shown by their PaperName. The selected
            ' object is read back with TryCast when the preview starts.
            Dim papers = UiKit.Combo(540) : papers.Location = New Point(20, 351) : papers.DisplayMember = "PaperName"
            ' Custom highlight colors keyed by date (midnight values). They survive reopening the
            ' "Highlight dates…" dialog for as long as this options dialog is open.
            Dim highlights As New Dictionary(Of Date, Color)
            ' Controls only whether saved notice dates color the headers. The notice boxes at the
            ' bottom of the page are still printed either way.
            Dim scheduleNotice As New CheckBox With {.Text = "Highlight saved notice dates", .Checked = True, .AutoSize = True, .Location = New Point(20, 426)}
            Dim overrideNotice = UiKit.Button("Highlight dates…", False, 165) : overrideNotice.Location = New Point(395, 393)
            AddHandler overrideNotice.Click, Sub()
                                                 Try
                                                     ' The range is recomputed on each click. Dates
                                                     ' highlighted under an earlier period setting stay
                                                     ' in the dictionary, and ShowPreview drops any that
                                                     ' fall outside the final printed range.
                                                     Dim range = PrintRange(rangeMode.SelectedIndex, day.Value)
                                                     EditHighlights(dialog, range.Item1, range.Item2, highlights)
                                                     overrideNotice.Text = "Highlight dates (" & highlights.Count.ToString() & ")"
                                                 Catch ex As Exception
                                                     UiKit.ErrorBox(ex)
                                                 End Try
                                             End Sub
            ' Only planners may add custom highlights. For everyone else the dictionary stays
            ' empty.
            overrideNotice.Enabled = WorkforceStore.CanPlan(s)
            Dim preview = UiKit.Button("Print preview", True, 150) : preview.Location = New Point(410, 448) : preview.DialogResult = DialogResult.OK
            Dim info = UiKit.Label(If(search = "", team.Length & " employee(s) in selected division", "Squad filter: " & search), 9, False, UiKit.Muted) : info.Location = New Point(20, 452)
            ' Rebuilds the paper list for each chosen printer. Letter is preselected when offered,
            ' otherwise the first size. An invalid printer leaves the list empty, and the page
            ' then falls back to the printer's default paper.
            AddHandler printers.SelectedIndexChanged, Sub()
                                                          papers.Items.Clear()
                                                          If printers.SelectedItem Is Nothing Then Return
                                                          Dim printer As New PrinterSettings() With {.PrinterName = CStr(printers.SelectedItem)}
                                                          If Not printer.IsValid Then Return
                                                          For Each paper As PaperSize In printer.PaperSizes
                                                              papers.Items.Add(paper)
                                                              If paper.Kind = PaperKind.Letter Then papers.SelectedItem = paper
                                                          Next
                                                          If papers.SelectedIndex < 0 AndAlso papers.Items.Count > 0 Then papers.SelectedIndex = 0
                                                      End Sub
            ' A fresh PrinterSettings names the system default printer. The SelectedIndexChanged
            ' handler above is already attached, so selecting a printer here also fills the paper
            ' list.
            Dim defaultPrinter As New PrinterSettings()
            If printers.Items.Contains(defaultPrinter.PrinterName) Then
                printers.SelectedItem = defaultPrinter.PrinterName
            ElseIf printers.Items.Count > 0 Then
                printers.SelectedIndex = 0
            End If
            dialog.AcceptButton = preview
            dialog.Controls.AddRange({title, subtitle, rangeLabel, rangeMode, findLabel, day, codes, times, totals, drafts, gray, squads, printerLabel, printers, paperLabel, papers, overrideNotice, scheduleNotice, info, preview})
            If dialog.ShowDialog(owner) <> DialogResult.OK Then Return
            ' Reached only after OK. An empty printer list makes the preview impossible, so this
            ' throws instead of returning silently.
            If printers.SelectedItem Is Nothing Then Throw New InvalidOperationException("No printer is installed. Add a Windows printer or Microsoft Print to PDF first.")
            ' Calendar-month default. For example, a picked day in February 2024 gives the 1st and
            ' n = 29.
            Dim first = New Date(day.Value.Year, day.Value.Month, 1), n = Date.DaysInMonth(first.Year, first.Month)
            ' Pay-period mode replaces both values with the stored period, and the count is
            ' inclusive. For example, a period from 2024-03-03 to 2024-03-16 is 13 days apart, so
            ' n = 14.
            If rangeMode.SelectedIndex = 0 Then
                Dim period = StoreTime.PeriodForDate(day.Value.Date)
                first = Date.ParseExact(CStr(period("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                n = CInt((Date.ParseExact(CStr(period("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) - first).TotalDays) + 1
            End If
            ' Passes no free-text note and Color.Empty, so only saved schedule notices fill the
            ' notice boxes from this dialog. The division is used only to filter vacant positions.
            PrintMonthlySchedule.ShowPreview(owner, s, first, n, team, printOverrides, search, highlights, scheduleNotice.Checked, drafts.Checked AndAlso WorkforceStore.CanPlan(s), CStr(printers.SelectedItem), TryCast(papers.SelectedItem, PaperSize), gray.Checked, totals.Checked, "", Color.Empty, division)
        End Using
    End Sub
    ''' <summary>
    ''' Returns the inclusive first and last day for a mode. Month mode runs from the 1st to one day
    ''' before the next month's 1st; for example, April 20 gives April 1 to April 30. Otherwise it
    ''' returns the stored pay period containing the date.
    ''' </summary>
    Private Shared Function PrintRange(mode As Integer, selected As Date) As (Date, Date)
        If mode = 1 Then
            Dim f = New Date(selected.Year, selected.Month, 1)
            Return (f, f.AddMonths(1).AddDays(-1))
        End If

        Dim period = StoreTime.PeriodForDate(selected.Date)
        Return (Date.ParseExact(CStr(period("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture),
                Date.ParseExact(CStr(period("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Edits a working copy, so the caller's dictionary changes only when Apply is pressed. Closing
    ''' the window any other way discards the edits. Dates outside first..last that were already in
    ''' the copy are kept untouched.
    ''' </summary>
    Private Shared Sub EditHighlights(owner As IWin32Window, first As Date, last As Date, highlights As Dictionary(Of Date, Color))
        Dim working As New Dictionary(Of Date, Color)(highlights)
        Using dialog As New WorkforceForm With {.Text = "Print highlights • Holidays and special events", .ClientSize = New Size(590, 490), .StartPosition = FormStartPosition.CenterParent, .BackColor = Color.White, .Font = UiKit.F(10, False)}
            Dim table = UiKit.Table() : table.ReadOnly = True : table.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill : table.Columns.Add("Day", "Date") : table.Columns.Add("Marked", "Print highlight")
            ' Rebuilds every row after each change. Each row's Tag holds its Date, which the color
            ' buttons read back. The loop is inclusive, so April 1 to April 30 gives 30 rows for i
            ' = 0 to 29.
            Dim refresh As Action = Sub()
                                        table.Rows.Clear()
                                        For i = 0 To CInt((last - first).TotalDays)
                                            Dim rowValue As Date = first.AddDays(i)
                                            Dim rowIndex = table.Rows.Add(rowValue.ToString("ddd, MM-dd-yyyy"), If(working.ContainsKey(rowValue), "Highlighted", "—"))
                                            table.Rows(rowIndex).Tag = rowValue
                                            If working.ContainsKey(rowValue) Then
                                                ' Tints the marker cell with the chosen color
                                                ' blended toward white, and uses black text so it
                                                ' stays readable on any color.
                                                table.Rows(rowIndex).Cells(1).Style.BackColor = ModernPaint.Blend(working(rowValue), Color.White, 0.35)
                                                table.Rows(rowIndex).Cells(1).Style.ForeColor = Color.Black
                                            End If
                                        Next
                                    End Sub
            refresh()
            Dim controls = UiKit.Toolbar(DockStyle.Bottom, Nothing), setColor = UiKit.Button("Set date color", True, 145), clearColor = UiKit.Button("Remove highlight", False, 150), done = UiKit.Button("Apply", True, 105)
            AddHandler setColor.Click, Sub()
                                           If table.CurrentRow Is Nothing Then Return
                                           Dim target As Date = CDate(table.CurrentRow.Tag)
                                           ' Opens on the date's current color, or gold when the
                                           ' date has no highlight yet.
                                           Using picker As New ColorDialog With {.FullOpen = True, .Color = If(working.ContainsKey(target), working(target), Color.Gold)}
                                               If picker.ShowDialog(dialog) = DialogResult.OK Then
                                                   working(target) = picker.Color
                                                   refresh()
                                               End If
                                           End Using
                                       End Sub
            AddHandler clearColor.Click, Sub()
                                             If table.CurrentRow Is Nothing Then Return
                                             ' Removing a date that has no highlight leaves the
                                             ' dictionary unchanged.
                                             working.Remove(CDate(table.CurrentRow.Tag))
                                             refresh()
                                         End Sub
            done.DialogResult = DialogResult.OK : controls.Controls.AddRange({setColor, clearColor, done})
            dialog.Controls.Add(table) : dialog.Controls.Add(controls)
            ' Copies back in place rather than assigning a new dictionary, because the caller
            ' keeps its own reference to this same object.
            If dialog.ShowDialog(owner) = DialogResult.OK Then
                highlights.Clear()
                For Each item In working
                    highlights(item.Key) = item.Value
                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Lists each employee with their print label, showing the override if one exists or else the
    ''' default. On Apply, a label equal to the default (ignoring case) removes the override, a
    ''' blank label becomes "Unassigned", and anything else is stored. For example, with default
    ''' "Squad A", typing "squad a" clears the override.
    ''' </summary>
    Private Shared Sub EditGroups(owner As IWin32Window, team As DataRow(), groupNames As Dictionary(Of Long, String), printOverrides As Dictionary(Of Long, String))
        Using dialog As New WorkforceForm With {.Text = "Print-only squad labels", .ClientSize = New Size(650, 465), .StartPosition = FormStartPosition.CenterParent, .MinimumSize = New Size(500, 350), .Font = UiKit.F(10, False), .BackColor = Color.White}
            Dim caption = UiKit.Label("Defaults follow each pay period. Changed labels override placement only for this printout.", 10, False, UiKit.Muted)
            caption.Dock = DockStyle.Top : caption.AutoSize = False : caption.Height = 44 : caption.Padding = New Padding(12, 10, 0, 0)
            Dim grid = UiKit.Table(), apply = UiKit.Button("Apply", True, 120)
            grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill : grid.SelectionMode = DataGridViewSelectionMode.CellSelect
            grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Person", .HeaderText = "Employee", .ReadOnly = True}) : grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Squad", .HeaderText = "Squad / section", .MaxInputLength = 80})
            For Each rowData As DataRow In team
                ' groupNames must hold every team Id. updateGroups fills it for the whole team
                ' before this button can be clicked.
                Dim id As Long = CLng(rowData("Id")), rowIndex As Integer = grid.Rows.Add(CStr(rowData("FullName")) & " - " & CStr(rowData("DSN")), If(printOverrides.ContainsKey(id), printOverrides(id), groupNames(id))) : grid.Rows(rowIndex).Tag = id
            Next
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 52, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(8)}
            apply.DialogResult = DialogResult.OK
            buttons.Controls.Add(apply)
            dialog.Controls.Add(grid) : dialog.Controls.Add(buttons)
            dialog.Controls.Add(caption)
            If dialog.ShowDialog(owner) <> DialogResult.OK Then Return
            ' Commits the cell being edited when Apply was pressed, so the text still being typed
            ' is included.
            grid.EndEdit()
            For Each row As DataGridViewRow In grid.Rows
                ' A cell that was never filled gives an empty string through Convert.ToString,
                ' which then reaches the "Unassigned" branch below unless the default is also
                ' empty.
                Dim name = Convert.ToString(row.Cells("Squad").Value).Trim(), id = CLng(row.Tag)
                If String.Equals(name, groupNames(id), StringComparison.OrdinalIgnoreCase) Then printOverrides.Remove(id) Else printOverrides(id) = If(name = "", "Unassigned", name)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Builds a 12-hour start code with minutes only when they are not zero. For example, 06:00
    ''' gives "6a", 18:30 gives "6:30p", 00:15 gives "12:15a", and 12:00 gives "12p".
    ''' </summary>
    Friend Shared Function RosterTimeCode(value As Date) As String
        Dim hour = value.Hour Mod 12 : If hour = 0 Then hour = 12
        Return hour.ToString(Globalization.CultureInfo.InvariantCulture) & If(value.Minute = 0, "", ":" & value.Minute.ToString("00", Globalization.CultureInfo.InvariantCulture)) & If(value.Hour < 12, "a", "p")
    End Function
    ''' <summary>
    ''' Produces one RosterRow per employee for each distinct squad label they hold during the
    ''' range. Days under another label are replaced by OutsideGroup cells. A non-empty squadFilter
    ''' keeps only rows whose label matches it, ignoring case.
    ''' </summary>
    Private Shared Function BuildRows(s As UserSession, first As Date, count As Integer, team As DataRow(), groupNames As Dictionary(Of Long, String), includeDrafts As Boolean, Optional squadFilter As String = "") As List(Of RosterRow)
        Dim last = first.AddDays(count - 1), rows As New List(Of RosterRow)
        ' Maps each printed day to the temporary-squad table of the pay period covering it. Days
        ' with no stored period have no entry and keep the base label.
        Dim activeSquads As New Dictionary(Of Date, DataTable)
        For Each stored As DataRow In StoreTime.PayPeriods(last).Rows
            Dim periodFirst = Date.ParseExact(CStr(stored("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            Dim periodLast = Date.ParseExact(CStr(stored("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            ' Skips periods that do not overlap first..last. Overlapping periods are then clipped
            ' day by day so only days inside the range are recorded.
            If periodFirst > last OrElse periodLast < first Then Continue For
            Dim active = TemporarySquads.Rows(s, periodFirst)
            For i = 0 To CInt((periodLast - periodFirst).TotalDays)
                If periodFirst.AddDays(i) >= first AndAlso periodFirst.AddDays(i) <= last Then activeSquads(periodFirst.AddDays(i)) = active
            Next
        Next
        For Each item In team
            Dim firstName = CStr(item("FirstName")).Trim(), lastName = CStr(item("LastName")).Trim()
            ' Shortens the name to an initial and the last name; for example, "Ann" and "Lee" give
            ' "A. Lee". An empty first name leaves the last name alone. One empty DayCell is made
            ' for each printed day.
            Dim person = New RosterRow With {.Name = If(firstName = "", lastName, firstName.Substring(0, 1) & ". " & lastName), .DSN = CStr(item("DSN")), .UnitNumber = CStr(item("UnitNumber")), .Division = CStr(item("Division")), .GroupName = SquadLabels.GroupFor(item), .Days = Enumerable.Range(0, count).Select(Function(i) New DayCell()).ToArray()}
            For Each staffed As DataRow In WorkforceStore.RosterBlocks(s, CLng(item("Id")), first, last).Rows
                Dim current = Date.ParseExact(CStr(staffed("Day")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                ' The day index is the offset from first; for example, with first on March 1, a
                ' block on March 4 fills Days(3).
                Dim cell = person.Days(CInt((current.Date - first.Date).TotalDays)) : cell.Blocked = True : cell.IsVacation = Convert.ToInt32(staffed("IsVacation"), Globalization.CultureInfo.InvariantCulture) = 1 : cell.IsMilitaryLeave = Convert.ToInt32(staffed("IsMilitaryLeave"), Globalization.CultureInfo.InvariantCulture) = 1
            Next
            For Each row As DataRow In WorkforceStore.Blocks(s, CLng(item("Id")), first, last).Rows
                Dim category = CStr(row("Category"))
                If WorkforceStore.IsDayStatus(row) Then
                    Dim current = Date.ParseExact(CStr(row("Day")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                    ' Maps day-status categories to short codes: Military Leave (matched ignoring
                    ' case) becomes ML, Academy becomes ACMY, Workers' Compensation becomes WC,
                    ' and any other category prints as its own text.
                    person.Days(CInt((current.Date - first.Date).TotalDays)).DayStatusCode = If(String.Equals(category, "Military Leave", StringComparison.OrdinalIgnoreCase), "ML", If(category = "Academy", "ACMY", If(category = "Workers' Compensation", "WC", category)))
                End If
            Next
            For Each row As DataRow In WorkforceStore.Shifts(s, CLng(item("Id")), first, last, Not includeDrafts).Rows
                ' Drafts are skipped here as well as through the Shifts argument, so an
                ' unpublished shift never prints unless drafts were requested.
                Dim draft = CStr(row("Status")) = "Draft" : If draft AndAlso Not includeDrafts Then Continue For
                Dim startAt = WorkforceStore.ParseStamp(row("StartAt")), endAt = WorkforceStore.ParseStamp(row("EndAt"))
                ' A shift that began before the range is clamped to the first day, so its carry-in
                ' hours still count. Its start code is not shown, because the start date lies
                ' outside the range.
                Dim day = If(startAt.Date < first, first, startAt.Date)
                ' Splits the shift at each midnight and gives each calendar day its own hours. For
                ' example, 22:00 March 4 to 06:00 March 5 gives March 4 the code "10p" and 2 h,
                ' and March 5 gets 6 h with no code. This is why overnight end times never appear.
                Do While day <= last AndAlso day < endAt
                    Dim segmentStart = If(startAt > day, startAt, day), segmentEnd = If(endAt < day.AddDays(1), endAt, day.AddDays(1))
                    ' Zero or negative spans add neither hours nor a start code.
                    If segmentEnd > segmentStart Then
                        Dim cell = person.Days(CInt((day.Date - first.Date).TotalDays))
                        If startAt.Date = day.Date Then cell.Starts.Add(If(draft, "*", "") & PrintMonthlySchedule.RosterTimeCode(startAt))
                        ' Hours are stored as a Decimal from minutes; for example, 90 minutes adds
                        ' 1.5.
                        cell.Hours += CDec((segmentEnd - segmentStart).TotalMinutes) / 60
                    End If
                    day = day.AddDays(1)
                Loop
            Next
            ' Works out each day's label in order: the base label, then the temporary squad where
            ' that day's pay period has one, then the print override, which wins on every day.
            Dim groupForDate As New List(Of String)
            For i = 0 To count - 1
                Dim active As DataTable = Nothing, groupName = SquadLabels.GroupFor(item)
                If activeSquads.TryGetValue(first.AddDays(i), active) Then groupName = TemporarySquads.Effective(item, active, Not includeDrafts)
                If groupNames.ContainsKey(CLng(item("Id"))) Then groupName = groupNames(CLng(item("Id")))
                groupForDate.Add(groupName)
            Next
            ' Distinct ignores case and keeps the first spelling it meets. For example, "Squad A"
            ' on March 1–7 and "Squad B" on March 8–14 give two rows, each shaded on the other's
            ' days.
            For Each squad In groupForDate.Distinct(StringComparer.OrdinalIgnoreCase)
                Dim groupRow As New RosterRow With {
                    .Name = person.Name,
                    .DSN = person.DSN,
                    .UnitNumber = person.UnitNumber,
                    .Division = person.Division,
                    .GroupName = squad,
                    .Days = Enumerable.Range(0, count).Select(Function(i)
                                                                  ' Each day belongs to exactly one label, so every
                                                                  ' real cell lands in exactly one row. The new
                                                                  ' OutsideGroup cells carry zero hours, so row and
                                                                  ' daily totals are not double-counted.
                                                                  If Not String.Equals(groupForDate(i), squad, StringComparison.OrdinalIgnoreCase) Then Return New DayCell() With {.OutsideGroup = True}
                                                                  Return person.Days(i)
                                                              End Function).ToArray()
                }
                If squadFilter = "" OrElse String.Equals(groupRow.GroupName, squadFilter, StringComparison.OrdinalIgnoreCase) Then
                    rows.Add(groupRow)
                End If
            Next
        Next
        Return rows
    End Function


    ''' <summary>
    ''' Gathers every input for the page and shows the preview. It builds the employee rows, adds
    ''' vacant positions, merges highlight colors, chooses at most four notices, then sets up a
    ''' landscape PrintDocument. The PrintPage handler captures these finished lists, so redrawing
    ''' the preview and printing from it draw the same data.
    ''' </summary>
    Private Shared Sub ShowPreview(owner As IWin32Window, s As UserSession, first As Date, count As Integer, team As DataRow(), groupNames As Dictionary(Of Long, String), squadFilter As String, customHighlights As Dictionary(Of Date, Color), highlightNotices As Boolean, includeDrafts As Boolean, printerName As String, paper As PaperSize, monochrome As Boolean, totals As Boolean, notes As String, noteColor As Color, divisionFilter As String)
        Dim rows = BuildRows(s, first, count, team, groupNames, includeDrafts, squadFilter)
        For Each v As DataRow In VacantRoster.Rows(s, first, first.AddDays(count - 1)).Rows
            Dim groupName = SquadLabels.GroupFor(v)
            ' An empty division or "All divisions" accepts every vacant position. Otherwise the
            ' division must match, ignoring case.
            If divisionFilter = "All divisions" OrElse divisionFilter = "" OrElse String.Equals(divisionFilter, CStr(v("Division")), StringComparison.OrdinalIgnoreCase) Then
                ' Vacant positions get cells marked IsVacant, and days when VacantRoster.Applies
                ' is false are also OutsideGroup. Codes returns nothing for these cells, so the
                ' row prints as shading with no codes.
                If squadFilter = "" OrElse String.Equals(squadFilter, groupName, StringComparison.OrdinalIgnoreCase) Then rows.Add(New RosterRow With {.Name = "Vacant", .DSN = CStr(v("DSN")), .Division = CStr(v("Division")), .GroupName = groupName, .Days = Enumerable.Range(0, count).Select(Function(i) New DayCell() With {.IsVacant = True, .OutsideGroup = Not VacantRoster.Applies(v, first.AddDays(i))}).ToArray()})
            End If
        Next
        ' Read into an array once, because both the highlight pass and the notice pass walk the
        ' same events.
        Dim scheduleNotices = CoverageStore.Events(s, first, first.AddDays(count - 1)).AsEnumerable().ToArray()
        Dim highlights As New Dictionary(Of Date, Color)
        If highlightNotices Then
            For Each item In scheduleNotices
                Dim current As Date = Date.ParseExact(CStr(item("Day")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                ' When several notices fall on one date, the first one's color wins.
                If Not highlights.ContainsKey(current) Then highlights(current) = ScheduleNoticeEditor.DecodeColor(CStr(item("ColorHex")))
            Next
        End If
        For Each item In customHighlights
            ' Custom colors override notice colors. Only dates from first up to, but not
            ' including, first plus count are kept.
            If item.Key >= first AndAlso item.Key < first.AddDays(count) Then highlights(item.Key) = item.Value
        Next

        Dim notices As New List(Of (String, Color))
        If notes <> "" Then notices.Add((notes, noteColor))
        For Each item In scheduleNotices
            ' Builds the printed text as "Day | Title", with the notes on a second line when
            ' present.
            Dim printedTitle As String = CStr(item("Day")) & " | " & CStr(item("Title")) & If(CStr(item("Notes")) = "", "", vbLf & CStr(item("Notes")))
            ' The comparison treats newlines as separators, so a free-text note identical to a
            ' saved notice is not printed twice.
            If notices.Any(Function(n) n.Item1.Replace(vbLf, " — ") = printedTitle.Replace(vbLf, " — ")) Then Continue For
            ' Stops at four boxes, because Render splits the page width among at most four.
            If notices.Count >= 4 Then Exit For
            notices.Add((printedTitle, ScheduleNoticeEditor.DecodeColor(CStr(item("ColorHex")))))
        Next
        ' Warns when candidates were dropped. For example, a free-text note plus four saved
        ' notices makes five, and only four print.
        If scheduleNotices.Length > 4 OrElse (notes <> "" AndAlso scheduleNotices.Length >= 4) Then
            MessageBox.Show(owner, "The one-page roster prints up to four notices. Review the first four in print preview.", "Roster notices", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Using document As New PrintDocument()
            document.DocumentName = "TALRENO Duty Roster - " & first.ToString("yyyy-MM-dd")
            document.PrinterSettings.PrinterName = printerName : If Not document.PrinterSettings.IsValid Then Throw New InvalidOperationException("The selected printer is not available.")
            If paper IsNot Nothing Then document.DefaultPageSettings.PaperSize = paper
            document.DefaultPageSettings.Landscape = True
            ' PrintDocument margins are in hundredths of an inch, so each side is 0.3 inch.
            document.DefaultPageSettings.Margins = New Printing.Margins(30, 30, 30, 30)
            ' Draws the whole roster on every page event and always ends the document, so the
            ' output is exactly one page.
            AddHandler document.PrintPage, Sub(sender, args)
                                               PrintMonthlySchedule.Render(args.Graphics, args.MarginBounds, first, count, rows, includeDrafts, monochrome, totals, notices, highlights)
                                               args.HasMorePages = False
                                           End Sub
            Using preview As New PrintPreviewDialog With {.Document = document, .Width = 1300, .Height = 850, .StartPosition = FormStartPosition.CenterParent, .UseAntiAlias = True}
                preview.PrintPreviewControl.AutoZoom = True : preview.ShowDialog(owner)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws one line of centered or left-aligned text, shrunk to fit the rectangle. It measures at
    ''' the requested size and scales by the tighter of the width and height ratios, with a 3%
    ''' allowance. It never grows past size and never drops below 0.5 pt. For example, size 9 with
    ''' text twice the available width draws at about 4.37 pt.
    ''' </summary>
    Private Shared Sub CellText(g As Graphics, text As String, rect As RectangleF, size As Single, brush As Brush, Optional bold As Boolean = False, Optional alignLeft As Boolean = False)
        ' Empty text and rectangles too small to inset are skipped, which also avoids negative
        ' drawing areas.
        If text = "" OrElse rect.Width <= 2 OrElse rect.Height <= 2 Then Return
        Dim area As New RectangleF(rect.X + 1, rect.Y + 1, rect.Width - 2, rect.Height - 2)
        Dim fs = If(bold, FontStyle.Bold, FontStyle.Regular)
        Using format As New StringFormat(StringFormat.GenericTypographic)
            format.Alignment = If(alignLeft, StringAlignment.Near, StringAlignment.Center)
            format.LineAlignment = StringAlignment.Center
            format.FormatFlags = StringFormatFlags.NoWrap
            Dim likelySize As Single = size
            Using probe As New Font("Segoe UI", size, fs, GraphicsUnit.Point)
                ' The very wide layout width measures the text as one unbroken line, matching the
                ' NoWrap format used to draw it.
                Dim fit = g.MeasureString(text, probe, 10000, format)
                likelySize = CSng(Math.Max(0.5, Math.Min(size, size * Math.Min(area.Width / Math.Max(1, fit.Width), area.Height / Math.Max(1, fit.Height)) * 0.97)))
            End Using
            Using font As New Font("Segoe UI", likelySize, fs, GraphicsUnit.Point)
                g.DrawString(text, font, brush, area, format)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the stacked text lines for one cell. Outside and vacant cells get none. A day-status
    ''' code, or else a leave code, comes first, followed by every start code. "R" is used only when
    ''' nothing else applies. The count also sets the row height in Render; for example, starts at
    ''' 6a and 6p need two lines.
    ''' </summary>
    Private Shared Function Codes(cell As DayCell) As List(Of String)
        Dim values As New List(Of String)
        If cell.OutsideGroup OrElse cell.IsVacant Then Return values
        ' A day-status code wins over the blocked flags. Among those, ML wins over V, and OFF is
        ' used for any other blocked day.
        If cell.DayStatusCode <> "" Then values.Add(cell.DayStatusCode) Else If cell.Blocked Then values.Add(If(cell.IsMilitaryLeave, "ML", If(cell.IsVacation, "V", "OFF")))
        values.AddRange(cell.Starts)
        If values.Count = 0 Then values.Add("R")
        Return values
    End Function

    Private Shared Function RosterGroupOrder(label As String) As Integer
        Return SquadLabels.SortOrder(label)
    End Function

    ''' <summary>
    ''' Renders one employee's roster from a mail snapshot into PDF bytes. Shifts and blocks are
    ''' rebuilt into a single RosterRow, drawn on an 11 × 8.5 inch page at 300 dpi (3300 × 2550
    ''' pixels), saved as JPEG, and wrapped by SchedulePdf.
    ''' </summary>
    Friend Shared Function RenderEmailSnapshot(snapshot As MailRosterSnapshot) As Byte()
        Dim first As Date = Date.ParseExact(snapshot.FirstDay, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), last = Date.ParseExact(snapshot.LastDay, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), count = CInt((last - first).TotalDays) + 1
        ' The count is inclusive and must be 1 to 62, or InvalidDataException is thrown. For
        ' example, 2024-03-01 to 2024-03-31 gives 31.
        If count < 1 OrElse count > 62 Then Throw New IO.InvalidDataException("Invalid schedule period.")
        Dim person = New RosterRow With {.Name = snapshot.Name, .DSN = snapshot.DSN, .UnitNumber = snapshot.Unit, .GroupName = snapshot.GroupName, .Division = snapshot.Division}
        person.Days = Enumerable.Range(0, count).Select(Function(i) New DayCell()).ToArray()
        ' Uses the same midnight-splitting as BuildRows, but without the draft marker, because
        ' snapshot shifts carry no status.
        For Each entry In snapshot.Shifts
            Dim startAt = WorkforceStore.ParseStamp(entry.StartAt), endAt = WorkforceStore.ParseStamp(entry.EndAt)
            Dim day = If(startAt.Date < first, first, startAt.Date)
            Do While day <= last AndAlso day < endAt
                Dim left = If(startAt > day, startAt, day), right = If(endAt < day.AddDays(1), endAt, day.AddDays(1))
                If right > left Then
                    Dim cell = person.Days(CInt((day.Date - first.Date).TotalDays))
                    If startAt.Date = day.Date Then cell.Starts.Add(RosterTimeCode(startAt))
                    cell.Hours += CDec((right - left).TotalMinutes) / 60
                End If
                day = day.AddDays(1)
            Loop
        Next
        For Each block In snapshot.Blocks
            Dim current As Date = Date.ParseExact(block.Day, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            If current < first OrElse current > last Then Continue For
            ' Blocks outside the range are ignored. Flags are ORed, so several blocks on one day
            ' add up rather than overwrite. Only blocks with RosterStatus set a day code, and here
            ' the Military Leave match is case-sensitive.
            Dim cell = person.Days(CInt((current.Date - first.Date).TotalDays)) : cell.Blocked = True : cell.IsVacation = cell.IsVacation OrElse block.Category = "Vacation" : cell.IsMilitaryLeave = cell.IsMilitaryLeave OrElse block.Category = "Military Leave" : If block.RosterStatus Then cell.DayStatusCode = If(block.Category = "Military Leave", "ML", If(block.Category = "Academy", "ACMY", If(block.Category = "Workers' Compensation", "WC", block.Category)))
        Next
        ' The first notice on a date sets its color. Only the first four notices become boxes,
        ' printed as date and title without the body.
        Dim highlights As New Dictionary(Of Date, Color), notes As New List(Of (String, Color))
        For Each item In snapshot.Notices
            Dim current As Date = Date.ParseExact(item.Day, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), noticeColor As Color = ScheduleNoticeEditor.DecodeColor(item.ColorHex)
            If Not highlights.ContainsKey(current) Then highlights.Add(current, noticeColor)
            If notes.Count < 4 Then notes.Add((current.ToString("MM-dd-yyyy") & " | " & item.Title, noticeColor))
        Next
        Using bitmap As New Bitmap(3300, 2550, PixelFormat.Format24bppRgb)
            bitmap.SetResolution(300, 300)
            Using g As Graphics = Graphics.FromImage(bitmap)
                ' With the inch page unit scaled by 0.01, drawing units are hundredths of an inch,
                ' the same units as printer margin bounds, so Render lays out identically in both
                ' paths.
                g.Clear(Color.White) : g.PageUnit = GraphicsUnit.Inch : g.PageScale = 0.01F : g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias : g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
                ' The rectangle is the 1100 × 850 page minus the 30-unit margin on each side: 1100
                ' − 60 = 1040 and 850 − 60 = 790. Drafts are excluded, color is kept, and totals
                ' are on.
                Render(g, New Rectangle(30, 30, 1040, 790), first, count, New List(Of RosterRow) From {person}, False, False, True, notes, highlights)
            End Using
            Using stream As New IO.MemoryStream()
                bitmap.Save(stream, ImageFormat.Jpeg)
                ' Pixel dimensions are passed along with the JPEG bytes so SchedulePdf can place
                ' the image.
                Return SchedulePdf.WrapRosterImage(stream.ToArray(), bitmap.Width, bitmap.Height)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Lays out the page by proportion. The name column takes 20% of the width and the hours column
    ''' 5% when totals are on, and the day columns share the rest. Vertically, the title takes 7%,
    ''' the header 6.5%, notes 21% (or 10% with no notices) and totals 6.5%, and the grid gets what
    ''' remains. For example, with w = 1040, n = 14 and totals, each day column is (1040 − 208 − 52)
    ''' / 14 ≈ 55.7.
    ''' </summary>
    Private Shared Sub Render(g As Graphics, area As Rectangle, first As Date, n As Integer, rows As List(Of RosterRow), includeDrafts As Boolean, monochrome As Boolean, totals As Boolean, printNotes As List(Of (String, Color)), highlights As Dictionary(Of Date, Color))
        Dim x As Single = area.Left, y As Single = area.Top, w As Single = area.Width, h As Single = area.Height
        Dim left = w * 0.2F, totalW = If(totals, w * 0.05F, 0.0F), cell = (w - left - totalW) / n, titleH = h * 0.07F, headerH = h * 0.065F, noteH = h * If(printNotes.Count > 0, 0.21F, 0.1F), totalH = If(totals, h * 0.065F, 0.0F), gridH = h - titleH - headerH - noteH - totalH
        ' Groups rows by label, ignoring case. They are ordered by SquadLabels.SortOrder, with
        ' ties broken by name.
        Dim groups = rows.GroupBy(Function(r) r.GroupName, StringComparer.OrdinalIgnoreCase).OrderBy(Function(grp) RosterGroupOrder(grp.Key)).ThenBy(Function(grp) grp.Key, StringComparer.OrdinalIgnoreCase).ToList()
        ' Each row is as tall as its busiest day needs, with a minimum of one line. For example,
        ' an employee with two starts on one day takes two line heights across the whole row.
        Dim visibleRows = rows.ToDictionary(Function(r) r, Function(r) Math.Max(1, r.Days.Max(Function(c) Codes(c).Count)))
        ' The grid height is shared among group header bands and row lines, capped at 25 units
        ' each. For example, a grid height of 500 with 3 groups and 30 lines gives about 15.15.
        Dim totalRows = groups.Count + visibleRows.Values.Sum(), rowH = If(totalRows = 0, 0.0F, Math.Min(25.0F, gridH / Math.Max(1, totalRows)))
        Using alternate As New SolidBrush(If(monochrome, Color.FromArgb(235, 235, 235), Color.FromArgb(250, 211, 181))), outside As New SolidBrush(Color.FromArgb(190, 190, 190)), blocked As New SolidBrush(Color.FromArgb(220, 220, 220)), pen As New Pen(Color.Black, 0.85F), bold As New Pen(Color.Black, 1.5F)
            ' Same-year ranges read like "March 3 to 03-16-2024". A range crossing a year boundary
            ' prints full dates on both sides.
            Dim last As Date = first.AddDays(n - 1), title As String = first.ToString("MMMM d", Globalization.CultureInfo.InvariantCulture) & " to " & last.ToString("MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture)
            If first.Year <> last.Year Then title = first.ToString("MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture) & " to " & last.ToString("MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture)
            Dim logoW As Single = 0
            Dim logoPath As String = IO.Path.Combine(AppContext.BaseDirectory, "Assets", "talreno-logo.png")
            If IO.File.Exists(logoPath) Then
                Using logo As Image = Image.FromFile(logoPath)
                    ' The logo fits in a square no larger than the title band or 10% of the width,
                    ' keeping its aspect ratio. The same width is reserved on both sides of the
                    ' title so the title stays centered.
                    Dim target = Math.Min(titleH - 4, w * 0.1F)
                    If target > 0 Then
                        Dim scale = Math.Min(target / logo.Width, target / logo.Height), actual = logo.Width * scale, actualH = logo.Height * scale
                        g.DrawImage(logo, New RectangleF(x + (target - actual) / 2, y + (titleH - actualH) / 2, actual, actualH))
                        logoW = target + 4
                    End If
                End Using
            End If
            CellText(g, "Lakeshore Regional Patrol " & title, New RectangleF(x + logoW, y, w - 2 * logoW, titleH), 17, Brushes.Black, True)
            Dim top = y + titleH, smallH = headerH / 2
            CellText(g, "Day of the week", New RectangleF(x, top, left, smallH), 9, Brushes.Black, False, True)
            CellText(g, "Date of month", New RectangleF(x, top + smallH, left, smallH), 9, Brushes.Black, False, True)
            For i = 0 To n - 1
                Dim d = first.AddDays(i), cx = x + left + i * cell
                ' Integer division binds tighter than Mod, so days 0–6 are shaded, 7–13 are not,
                ' and so on. The shading counts weeks from the first printed day, not from
                ' calendar weeks.
                g.FillRectangle(outside, cx, top, cell, smallH) : If i \ 7 Mod 2 = 0 Then g.FillRectangle(alternate, cx, top + smallH, cell, smallH)
                If highlights.ContainsKey(d) Then
                    ' A highlight covers both header halves and paints over the alternate week
                    ' shading. Monochrome uses a fixed gray instead of the color.
                    Using highlightBrush As New SolidBrush(If(monochrome, Color.FromArgb(175, 175, 175), ModernPaint.Blend(highlights(d), Color.White, 0.55)))
                        g.FillRectangle(highlightBrush, cx, top, cell, headerH)
                    End Using
                End If
                g.DrawRectangle(pen, cx, top, cell, smallH) : g.DrawRectangle(pen, cx, top + smallH, cell, smallH)
                CellText(g, d.ToString("ddd", Globalization.CultureInfo.InvariantCulture), New RectangleF(cx, top, cell, smallH), 8, Brushes.Black, True)
                CellText(g, d.Day.ToString(Globalization.CultureInfo.InvariantCulture), New RectangleF(cx, top + smallH, cell, smallH), 9, Brushes.Black, True)
            Next
            If totals Then g.FillRectangle(outside, x + left + n * cell, top, totalW, headerH) : g.DrawRectangle(pen, x + left + n * cell, top, totalW, headerH) : CellText(g, "HRS", New RectangleF(x + left + n * cell, top, totalW, headerH), 8, Brushes.Black, True)
            top += headerH
            For Each group In groups
                ' Each group starts with a full-width shaded band carrying its label.
                g.FillRectangle(outside, x, top, w, rowH) : g.DrawRectangle(pen, x, top, w, rowH) : CellText(g, group.Key, New RectangleF(x + 2, top, w - 4, rowH), 9, Brushes.Black, True, True) : top += rowH
                For Each rowData In group
                    Dim height = rowH * visibleRows(rowData)
                    g.DrawRectangle(pen, x, top, left, height) : CellText(g, rowData.Name & " (" & rowData.DSN & ")" & RosterIdentity.UnitSuffix(rowData.UnitNumber), New RectangleF(x + 2, top, left - 4, height), 9, Brushes.Black, False, True)
                    For i = 0 To n - 1
                        Dim cellData = rowData.Days(i)
                        Dim cx = x + left + i * cell
                        ' Fills are layered in order: week shading, then highlight, then blocked
                        ' gray, then outside gray. The later fill wins, so out-of-squad and vacant
                        ' days always show plain gray.
                        If i \ 7 Mod 2 = 0 Then g.FillRectangle(alternate, cx, top, cell, height)
                        If highlights.ContainsKey(first.AddDays(i)) Then
                            Using highlightBrush As New SolidBrush(If(monochrome, Color.FromArgb(215, 215, 215), ModernPaint.Blend(highlights(first.AddDays(i)), Color.White, 0.65)))
                                g.FillRectangle(highlightBrush, cx, top, cell, height)
                            End Using
                        End If
                        If cellData.Blocked Then g.FillRectangle(blocked, cx, top, cell, height)
                        If cellData.OutsideGroup OrElse cellData.IsVacant Then g.FillRectangle(outside, cx, top, cell, height)
                        ' A heavier line marks the start of each 7-day block, lining up with the
                        ' shading bands.
                        g.DrawRectangle(pen, cx, top, cell, height) : If i Mod 7 = 0 Then g.DrawLine(bold, cx, top, cx, top + height)
                        Dim codesForDay = Codes(cellData)
                        If codesForDay.Count > 0 Then
                            Dim entryHeight = height / Math.Max(1, codesForDay.Count)
                            For entryIndex = 0 To codesForDay.Count - 1
                                Dim text = codesForDay(entryIndex)
                                ' Draft start codes (prefixed "*") print dark red unless
                                ' monochrome. Leave and status codes print bold.
                                CellText(g, text, New RectangleF(cx, top + entryIndex * entryHeight, cell, entryHeight), 9, If(text.StartsWith("*", StringComparison.Ordinal) AndAlso Not monochrome, Brushes.DarkRed, Brushes.Black), text = "OFF" OrElse text = "V" OrElse text = "WC" OrElse text = "ACMY" OrElse text = "ML")
                            Next
                        End If
                    Next
                    If totals Then
                        Dim totalX = x + left + n * cell
                        ' Hours use up to two decimals; for example, 80 prints "80" and 7.5 prints
                        ' "7.5".
                        g.FillRectangle(outside, totalX, top, totalW, height) : g.DrawRectangle(pen, totalX, top, totalW, height) : CellText(g, rowData.Hours.ToString("0.##"), New RectangleF(totalX, top, totalW, height), 9, Brushes.Black, True)
                    End If
                    top += height
                Next
            Next
            If rows.Count = 0 Then CellText(g, "No employees match current filters.", New RectangleF(x, top, w, 25), 10, Brushes.Black) : top += 25
            ' Adds two footer rows. DAILY STAFF counts rows with any hours that day, and DAILY
            ' HOURS sums them. An employee split across squads is never counted twice on one day,
            ' because their other row has an empty outside cell there.
            If totals Then
                Dim totalRowH = totalH / 2
                For metric = 0 To 1
                    g.FillRectangle(outside, x, top + metric * totalRowH, w, totalRowH) : g.DrawRectangle(pen, x, top + metric * totalRowH, w, totalRowH) : CellText(g, If(metric = 0, "DAILY STAFF", "DAILY HOURS"), New RectangleF(x, top + metric * totalRowH, left, totalRowH), 8, Brushes.Black, True, True)
                    For i = 0 To n - 1
                        Dim cellX = x + left + i * cell, value As String = If(metric = 0, rows.Where(Function(row) row.Days(i).Hours > 0).Count().ToString(), rows.Sum(Function(row) row.Days(i).Hours).ToString("0.##")) : g.DrawRectangle(pen, cellX, top + metric * totalRowH, cell, totalRowH) : CellText(g, value, New RectangleF(cellX, top + metric * totalRowH, cell, totalRowH), 7, Brushes.Black, True)
                    Next
                Next
                ' The grand total sits in the hours column of the DAILY HOURS row.
                CellText(g, rows.Sum(Function(row) row.Hours).ToString("0.##"), New RectangleF(x + left + n * cell, top + totalRowH, totalW, totalRowH), 8, Brushes.Black, True)
                top += totalH
            End If
            ' Notes follow the grid closely, but never so low that the note band would run off the
            ' page. With no rows, the band is pinned to the bottom.
            Dim noteY As Single = If(rows.Count = 0, y + h - noteH, Math.Min(top + 3, y + h - noteH))
            If printNotes.Count > 0 Then
                ' Up to four boxes share the width with 4-unit gaps. The boxes take 70% of the
                ' note band, and the legend and footer lines use the rest.
                Dim gap As Single = 4, count As Integer = Math.Min(4, printNotes.Count), width = (w - gap * (count - 1)) / count, noteTextH = noteH * 0.7F
                For index = 0 To printNotes.Count - 1
                    Dim noteBox As New RectangleF(x + index * (width + gap), noteY, width, noteTextH), noteColor = If(monochrome, Color.FromArgb(235, 235, 235), printNotes(index).Item2)
                    Using noteBrush As New SolidBrush(noteColor), inkBrush As New SolidBrush(ModernPaint.ContrastInk(noteColor)), noteFont As New Font("Segoe UI", 8, FontStyle.Regular), format As New StringFormat() With {.Trimming = StringTrimming.EllipsisWord}
                        g.FillRectangle(noteBrush, noteBox)
                        g.DrawRectangle(pen, noteBox.X, noteBox.Y, noteBox.Width, noteBox.Height)
                        Dim noteArea As RectangleF = RectangleF.Inflate(noteBox, -4, -4), noteText As String = printNotes(index).Item1
                        Dim charsFitted As Integer, linesFilled As Integer
                        g.MeasureString(noteText, noteFont, noteArea.Size, format, charsFitted, linesFilled)
                        ' On overflow, the fitted text is cut 24 characters short to make room for
                        ' the suffix. For example, if 100 of 300 characters fit, 76 are kept
                        ' before the pointer to the app.
                        If charsFitted < noteText.Length Then noteText = noteText.Substring(0, Math.Max(0, charsFitted - 24)) & "… See full notice in app."
                        g.DrawString(noteText, noteFont, inkBrush, noteArea, format)
                    End Using
                Next
            End If
            Dim legend As String = "Start times only (a = AM, p = PM). R = Rest / no new listed shift; overnight carry-in may still apply. V = approved vacation; ML = Military Leave; OFF = other approved leave. WC = Workers' Compensation; ACMY = Academy. Shaded inactive squad dates are blank."
            ' The legend sits lower in the band when note boxes are present, and higher when they
            ' are not.
            CellText(g, legend, New RectangleF(x, noteY + noteH * If(printNotes.Count > 0, 0.72F, 0.39F), w, noteH * If(printNotes.Count > 0, 0.13F, 0.28F)), 8, Brushes.Black, False, True)
            CellText(g, If(includeDrafts, "* = unpublished draft. ", "Published assignments only. ") & "Totals, if shown, allocate overnight hours by calendar date.  |  Page 1 of 1", New RectangleF(x, noteY + noteH * If(printNotes.Count > 0, 0.86F, 0.67F), w, noteH * If(printNotes.Count > 0, 0.13F, 0.3F)), 8, Brushes.Black, False, True)
        End Using
    End Sub

    ''' <summary>
    ''' One employee's day. Starts holds the start codes in the order found. Hours hold the time
    ''' falling on this calendar date. The flags and DayStatusCode drive both the shading and the
    ''' text chosen by Codes.
    ''' </summary>
    Private NotInheritable Class DayCell
        Public ReadOnly Starts As New List(Of String)
        Public Hours As Decimal
        Public OutsideGroup As Boolean, IsVacant As Boolean, Blocked As Boolean, IsVacation As Boolean, IsMilitaryLeave As Boolean, DayStatusCode As String = ""
    End Class

    Private NotInheritable Class RosterRow
        Public Name As String = "", DSN As String = "", UnitNumber As String = "", Division As String = "", GroupName As String = ""
        Public Days As DayCell()
        ''' <summary>
        ''' Sums every day cell. OutsideGroup cells hold zero hours, so an employee split across
        ''' squads shows each row's own share.
        ''' </summary>
        Public ReadOnly Property Hours As Decimal
            Get
                Return Days.Sum(Function(cell) cell.Hours)
            End Get
        End Property
    End Class
End Class
