Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text

Partial Public NotInheritable Class PlannerPage
    Inherits UserControl

    ''' <summary>
    ''' The coverage page is hosted modally in its own shell form. Reload runs whatever the dialog
    ''' returned, so changes made inside it always reach the grid. Disposing the shell also disposes
    ''' the hosted page.
    ''' </summary>
    Private Sub OpenCoverage(ByVal day As Date)
        Using shell As New WorkforceForm() With {.Text = "Schedule events & open shifts", .StartPosition = FormStartPosition.CenterParent, .Size = New Size(1120, 720), .MinimumSize = New Size(800, 520), .BackColor = UiKit.Background}
            Dim coverage As New CoveragePage(session, day) With {.Dock = DockStyle.Fill}
            shell.Controls.Add(coverage)
            shell.ShowDialog(Me)
        End Using
        Reload()
    End Sub

    ''' <summary>
    ''' Dates outside the picker's range are ignored, since a DateTimePicker rejects such a Value.
    ''' Assigning the date the picker already shows raises no ValueChanged event, so that case calls
    ''' Reload directly.
    ''' </summary>
    Private Sub GoToDay(ByVal day As Date)
        If day < picker.MinDate OrElse day > picker.MaxDate Then Return
        If picker.Value.Date = day.Date Then Reload() Else picker.Value = day.Date
    End Sub

    ''' <summary>
    ''' Leading =, +, - or @ gets an apostrophe, so a spreadsheet reads the field as text, not a
    ''' formula. Inner quotes are then doubled and the whole field is quoted. Example: -5 "x"
    ''' becomes "'-5 ""x""". An empty value becomes "".
    ''' </summary>
    Private Shared Function CsvField(ByVal value As String) As String
        If value.Length > 0 AndAlso "=+-@".Contains(value(0)) Then value = "'" & value
        Dim quote As String = Chr(34)
        Return quote & value.Replace(quote, quote & quote) & quote
    End Function


    ''' <summary>
    ''' Prints the month starting at first. People are filtered by division only, and the squad
    ''' filter is handed to ChooseAndPreview as a separate argument. With no division chosen, the
    ''' title reads "All divisions".
    ''' </summary>
    Private Sub PrintMonth(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim div As String = SelectedDivision()
            Dim squad As String = SelectedSquad()
            ' An empty division keeps every employee. Otherwise division names are compared
            ' ordinally and without case.
            Dim people As DataRow() = WorkforceStore.VisibleEmployees(session, "", False).AsEnumerable().
                Where(Function(r) div = "" OrElse StringComparer.OrdinalIgnoreCase.Equals(CStr(r("Division")), div)).ToArray()
            PrintMonthlySchedule.ChooseAndPreview(Me, session, first, people, If(div = "", "All divisions", div), squad)
        Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub

    ''' <summary>
    ''' For each person from VisibleTeam, this writes one CSV line per shift and one per all-day
    ''' status in the displayed range. Cancelling the dialog returns before any data is read.
    ''' </summary>
    Private Sub ExportPlan(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Using dialog As New SaveFileDialog() With {.Filter = "CSV schedule (*.csv)|*.csv", .FileName = "TALRENO_Schedule_" & Database.Iso(first) & ".csv"}
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                ' Every data line carries these eleven fields in this order. Shift lines leave
                ' AllDayDate empty. Status lines put the category in the Shift column, leave Start
                ' and End blank and write "All day" as the status.
                Dim rows As New List(Of String) From {"DSN,Employee,Division,Squad,Shift,Start,End,Status,Color,Notes,AllDayDate"}
                For Each person As DataRow In VisibleTeam()
                    ' The end date is inclusive, so with days = 30 from the 1st the query covers
                    ' the 1st through the 30th.
                    For Each row As DataRow In WorkforceStore.Shifts(session, CLng(person("Id")), first, first.AddDays(days - 1), False).Rows
                        rows.Add(String.Join(",", {CStr(person("DSN")), CStr(person("FullName")), CStr(person("Division")), RosterGroup(person), CStr(row("Label")), CStr(row("StartAt")), CStr(row("EndAt")), CStr(row("Status")), CStr(row("ColorKey")), CStr(row("Notes")), ""}.Select(Function(v) CsvField(v))))
                    Next
                    ' Blocks can return any category, but only rows that IsDayStatus accepts are
                    ' exported.
                    For Each slot As DataRow In WorkforceStore.Blocks(session, CLng(person("Id")), first, first.AddDays(days - 1)).Rows
                        Dim category As String = CStr(slot("Category"))
                        If WorkforceStore.IsDayStatus(slot) Then rows.Add(String.Join(",", {CStr(person("DSN")), CStr(person("FullName")), CStr(person("Division")), RosterGroup(person), category, "", "", "All day", "", "", CStr(slot("Day"))}.Select(Function(v) CsvField(v))))
                    Next
                Next
                ' WriteAllLines replaces any existing file. UTF8Encoding(True) writes a byte order
                ' mark, which lets spreadsheet programs recognise the text as UTF-8.
                File.WriteAllLines(dialog.FileName, rows, New UTF8Encoding(True))
                UiKit.Notify("Schedule exported. Store personnel information securely.")
            End Using
        Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub

    ''' <summary>
    ''' Earlier template tiles are found by their "ShiftTemplate" tag, removed and disposed. ToArray
    ''' takes a snapshot first, since removing children while enumerating Controls would break the
    ''' loop. New tiles start at child index 4 for coverage managers and 3 otherwise, and keep
    ''' lookup order after any fixed leading tiles.
    ''' </summary>
    Private Sub RefreshTemplates()
        For Each existing As Control In palette.Controls.Cast(Of Control)().Where(Function(c) TypeOf c.Tag Is String AndAlso CStr(c.Tag) = "ShiftTemplate").ToArray()
            palette.Controls.Remove(existing) : existing.Dispose()
        Next
        Dim position As Integer = If(CoverageStore.CanManage(session), 4, 3)
        For Each value As String In LookupStore.Values("Shift template")
            ' Each lookup value must look like label|start|end, and entries without exactly three
            ' parts are skipped. For example, "Detention|19:00|07:00" yields a Detention tile
            ' whose color comes from ShiftColor's overnight branch.
            Dim parts As String() = value.Split("|"c)
            If parts.Length = 3 Then
                AddPalette(palette, parts(0), parts(1), parts(2), ShiftColor(parts(0), parts(1), parts(2)))
                ' AddPalette appends the button last, so the final child is the tile just made
                ' before it is moved into place.
                Dim tile As Control = palette.Controls(palette.Controls.Count - 1)
                tile.Tag = "ShiftTemplate" : palette.Controls.SetChildIndex(tile, position) : position += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' The palette is rebuilt however the manager dialog closes.
    ''' </summary>
    Private Sub ManageTemplates(ByVal sender As Object, ByVal e As EventArgs)
        Using manager As New ShiftTemplateManager(session)
            manager.ShowDialog(Me)
        End Using
        RefreshTemplates()
    End Sub

    ''' <summary>
    ''' Defaults are the first visible person, the first shown day and "Workers' Compensation". A
    ''' valid current cell overrides all three: the row Tag supplies the employee Id, the column
    ''' supplies the day (offset by one) and the cell's DayStatus is preselected.
    ''' </summary>
    Private Sub ChooseDayStatus(ByVal sender As Object, ByVal e As EventArgs)
        If Not canEdit Then Return
        Dim people As DataRow() = VisibleTeam()
        If people.Length = 0 Then UiKit.Notify("No eligible employees match the current filters.") : Return
        Dim personId As Long = CLng(people(0)("Id"))
        Dim day As Date = first
        Dim category As String = "Workers' Compensation"
        If grid.CurrentCell IsNot Nothing AndAlso ValidCell(grid.CurrentCell.RowIndex, grid.CurrentCell.ColumnIndex) Then
            personId = CLng(CType(grid.Rows(grid.CurrentCell.RowIndex).Tag, Long))
            day = first.AddDays(grid.CurrentCell.ColumnIndex - 1)
            Dim cell As PlannerCellInfo = TryCast(grid.CurrentCell.Tag, PlannerCellInfo)
            If cell IsNot Nothing AndAlso cell.DayStatus <> "" Then category = cell.DayStatus
        End If
        Using shell As New WorkforceForm() With {.Text = "All-day schedule status", .ClientSize = New Size(460, 340), .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False, .BackColor = Color.White}
            Dim employeeBox As ComboBox = UiKit.Combo(412) : employeeBox.Location = New Point(24, 46)
            ' Clone copies only the schema and ImportRow copies each filtered row, so the combo
            ' lists just the visible team.
            Dim copy As DataTable = people(0).Table.Clone() : For Each person As DataRow In people : copy.ImportRow(person) : Next
            employeeBox.DataSource = copy : employeeBox.DisplayMember = "FullName" : employeeBox.ValueMember = "Id" : employeeBox.SelectedValue = personId
            Dim statusBox As ComboBox = UiKit.Combo(412) : statusBox.Location = New Point(24, 108) : statusBox.Items.AddRange(WorkforceStore.DayStatusCategories.Cast(Of Object)().ToArray())
            ' A category missing from DayStatusCategories falls back to the first listed one.
            If statusBox.Items.Contains(CType(category, Object)) Then
                statusBox.SelectedItem = category
            ElseIf statusBox.Items.Count > 0 Then
                statusBox.SelectedIndex = 0
            End If
            Dim fromPicker As New WorkforceDatePicker() With {.Location = New Point(24, 170), .Width = 194, .Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy", .Value = day}
            Dim toPicker As New WorkforceDatePicker() With {.Location = New Point(242, 170), .Width = 194, .Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy", .Value = day}
            ' Moving the start past the end pulls the end along. For example, end 03-05 with start
            ' moved to 03-08 sets the end to 03-08.
            AddHandler fromPicker.ValueChanged, Sub() If toPicker.Value.Date < fromPicker.Value.Date Then toPicker.Value = fromPicker.Value.Date
            Dim employeeLabel As Control = UiKit.Label("EMPLOYEE", 9, True, Nothing) : employeeLabel.Location = New Point(24, 23)
            Dim statusLabel As Control = UiKit.Label("STATUS", 9, True, Nothing) : statusLabel.Location = New Point(24, 85)
            Dim startLabel As Control = UiKit.Label("START DATE", 9, True, Nothing) : startLabel.Location = New Point(24, 147)
            Dim endLabel As Control = UiKit.Label("END DATE (INCLUSIVE)", 9, True, Nothing) : endLabel.Location = New Point(242, 147)
            Dim noteLabel As Control = UiKit.Label("No shift times or payroll hours are entered." & Environment.NewLine & "Saved statuses are immediately visible to employees.", 9, False, UiKit.Muted) : noteLabel.Location = New Point(24, 217)
            Dim saveButton As Control = UiKit.Button("Save status", True, 150) : saveButton.Location = New Point(286, 282)
            ' The range passed to SetDayStatus includes both dates. DialogResult is set only
            ' after a successful save, so a failed save shows the error and leaves the dialog
            ' open.
            AddHandler saveButton.Click, Sub()
                                             Try
                                                 WorkforceStore.SetDayStatus(session, CLng(employeeBox.SelectedValue), fromPicker.Value.Date, toPicker.Value.Date, statusBox.Text)
                                                 shell.DialogResult = DialogResult.OK
                                             Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                         End Sub
            ' AcceptButton makes Enter trigger the save handler.
            shell.Controls.AddRange(New Control() {employeeLabel, employeeBox, statusLabel, statusBox, startLabel, endLabel, fromPicker, toPicker, noteLabel, saveButton}) : shell.AcceptButton = CType(saveButton, IButtonControl)
            ' In a one-line If, both Reload and Notify run only when the dialog returned OK.
            If shell.ShowDialog(Me) = DialogResult.OK Then Reload() : UiKit.Notify("All-day schedule status saved.")
        End Using
    End Sub

    ''' <summary>
    ''' Works in two steps. First an employee and a start date are chosen, with the date limited to
    ''' the displayed range. Then ShiftEditor collects times and dates, which SaveShiftBatch stores
    ''' for that person.
    ''' </summary>
    Private Sub CustomShift(ByVal sender As Object, ByVal e As EventArgs)
        If Not canEdit Then Return
        Dim people As DataRow() = VisibleTeam()
        If people.Length = 0 Then UiKit.Notify("No eligible employees match the current filters.") : Return
        Dim personId As Long = CLng(people(0)("Id")) : Dim day As Date = first
        If grid.CurrentCell IsNot Nothing AndAlso ValidCell(grid.CurrentCell.RowIndex, grid.CurrentCell.ColumnIndex) Then
            personId = CLng(CType(grid.Rows(grid.CurrentCell.RowIndex).Tag, Long)) : day = first.AddDays(grid.CurrentCell.ColumnIndex - 1)
        End If
        Using pickerForm As New WorkforceForm() With {.Text = "Custom shift • choose assignment", .ClientSize = New Size(440, 240), .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False, .BackColor = Color.White}
            Dim peopleBox As ComboBox = UiKit.Combo(388) : peopleBox.Location = New Point(22, 49)
            Dim copy As DataTable = people(0).Table.Clone() : For Each person As DataRow In people : copy.ImportRow(person) : Next
            peopleBox.DataSource = copy : peopleBox.DisplayMember = "FullName" : peopleBox.ValueMember = "Id" : peopleBox.SelectedValue = personId
            Dim personLabel As Control = UiKit.Label("EMPLOYEE", 9, True, Nothing) : personLabel.Location = New Point(22, 20)
            Dim dateLabel As Control = UiKit.Label("START DATE", 9, True, Nothing) : dateLabel.Location = New Point(22, 91)
            Dim dayPicker As New WorkforceDatePicker() With {.Location = New Point(22, 115), .Width = 388, .Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy", .MinDate = first, .MaxDate = first.AddDays(days - 1), .Value = day}
            ' Setting the button's DialogResult closes the form with OK, with no click handler
            ' needed.
            Dim saveButton As Control = UiKit.Button("Continue", True, 130) : saveButton.Location = New Point(280, 175) : CType(saveButton, Button).DialogResult = DialogResult.OK
            pickerForm.Controls.AddRange(New Control() {personLabel, peopleBox, dateLabel, dayPicker, saveButton}) : pickerForm.AcceptButton = CType(saveButton, IButtonControl)
            ' This Return leaves both Using blocks, which disposes the form.
            If pickerForm.ShowDialog(Me) <> DialogResult.OK OrElse peopleBox.SelectedValue Is Nothing Then Return
            personId = CLng(peopleBox.SelectedValue) : day = dayPicker.Value.Date
            Dim employeeName As String = peopleBox.Text
            Using editor As New ShiftEditor(Nothing, day, employeeName, first, days, True, True)
                Dim result As DialogResult = editor.ShowDialog(Me)
                ' Retry from the editor switches to AddLeaveFor for the same person and day, and
                ' nothing is saved as a shift.
                If result = DialogResult.Retry Then AddLeaveFor(personId, day) : Return
                If result <> DialogResult.OK Then Return
                Try
                    WorkforceStore.SaveShiftBatch(session, 0, personId, editor.SelectedDates, editor.StartText, editor.EndText, editor.ShiftLabel, editor.NotesText, editor.ColorKey, editor.SecondStartText, editor.SecondEndText)
                    Reload() : UiKit.Notify("Custom shift saved as draft.")
                Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The ShiftTile built here, encoded as the grid's drag text, is the drag payload. A
    ''' left-button press starts a Copy drag with it, and DoDragDrop blocks until the drop ends, so
    ''' the drop target receives the tile's label, start text and end text.
    ''' </summary>
    Private Sub AddPalette(ByVal host As FlowLayoutPanel, ByVal label As String, ByVal a As String, ByVal b As String, ByVal background As Color)
        Dim tile As New ShiftTile() With {.Label = label, .StartText = a, .EndText = b}
        Dim tileButton As Button = UiKit.Button(label & Environment.NewLine & a & " – " & b, False, 205)
        tileButton.Height = 51 : tileButton.BackColor = background : tileButton.TextAlign = ContentAlignment.MiddleLeft : tileButton.Cursor = Cursors.Hand
        AddHandler tileButton.MouseDown, Sub(s, _args)
                                             If _args.Button = MouseButtons.Left Then tileButton.DoDragDrop(EncodeTile(tile), DragDropEffects.Copy)
                                         End Sub
        tips.SetToolTip(tileButton, "Drag onto an employee's available day")
        host.Controls.Add(tileButton)
    End Sub

    ''' <summary>
    ''' Index 0 is the catch-all entry, and -1 means nothing is selected. Both return "", which
    ''' every caller treats as no filter.
    ''' </summary>
    Private Function SelectedDivision() As String
        Return If(divisionBox.SelectedIndex > 0, divisionBox.Text, "")
    End Function

    Private Function SelectedSquad() As String
        Return If(squadBox.SelectedIndex > 0, squadBox.Text, "")
    End Function

    ''' <summary>
    ''' Without roster assignments, the squad comes from the person row alone. Otherwise
    ''' TemporarySquads.Effective resolves it from the assignments.
    ''' </summary>
    Private Function RosterGroup(ByVal person As DataRow) As String
        Return If(rosterAssignments Is Nothing, SquadLabels.GroupFor(person), TemporarySquads.Effective(person, rosterAssignments, Not canEdit))
    End Function

    ''' <summary>
    ''' Filters by division, then by effective squad, so temporary moves count. Rows are ordered by
    ''' squad sort order, then squad name, then full name, with names compared without case. Export,
    ''' day status and custom shift all use this list.
    ''' </summary>
    Private Function VisibleTeam() As DataRow()
        Dim div As String = SelectedDivision()
        Dim squad As String = SelectedSquad()
        Return WorkforceStore.VisibleEmployees(session, "", False).AsEnumerable().
            Where(Function(r) div = "" OrElse StringComparer.OrdinalIgnoreCase.Equals(CStr(r("Division")), div)).
            Where(Function(r) squad = "" OrElse StringComparer.OrdinalIgnoreCase.Equals(RosterGroup(r), squad)).
            OrderBy(Function(r) SquadLabels.SortOrder(RosterGroup(r))).
            ThenBy(Function(r) RosterGroup(r), StringComparer.OrdinalIgnoreCase).ThenBy(Function(r) CStr(r("FullName")), StringComparer.OrdinalIgnoreCase).ToArray()
    End Function

    Private Sub AddVacancy()
        Try
            Using shell As New WorkforceForm() With {.Text = "Add vacant staffing slot", .Size = New Size(460, 320), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
                Dim content As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(16), .AutoScroll = True}
                ' Badge entry is capped at 30 characters.
                Dim badge As New TextBox() With {.Width = 390} : badge.MaxLength = 30
                Dim divisionChoice As ComboBox = UiKit.Combo(390)
                Dim squadChoice As ComboBox = UiKit.Combo(390)
                ' Divisions come from the filter box without its "All divisions" entry. When that
                ' leaves none, two built-in names are offered.
                For Each value As String In divisionBox.Items.OfType(Of String)().Where(Function(x) x <> "All divisions") : divisionChoice.Items.Add(value) : Next
                If divisionChoice.Items.Count = 0 Then divisionChoice.Items.AddRange(New Object() {"Patrol", "Detention"})
                ' IndexOf returns -1 when the current filter is absent, and Math.Max turns that
                ' into the first entry.
                divisionChoice.SelectedIndex = Math.Max(0, divisionChoice.Items.IndexOf(SelectedDivision()))
                squadChoice.Items.Add("Unassigned")
                ' Skip(1) drops the filter's catch-all entry. Distinct without case keeps a squad
                ' in both lists from appearing twice.
                For Each squad As String In SquadLabels.Defaults.Concat(squadBox.Items.OfType(Of String)().Skip(1)).Distinct(StringComparer.OrdinalIgnoreCase) : squadChoice.Items.Add(squad) : Next
                squadChoice.SelectedIndex = Math.Max(0, squadChoice.Items.IndexOf(SelectedSquad()))
                Dim save As Button = UiKit.Button("Add vacant slot", True, 180)
                content.Controls.AddRange(New Control() {UiKit.Label("Badge / DSN", 10, True, Nothing), badge, UiKit.Label("Division", 10, True, Nothing), divisionChoice, UiKit.Label("Squad", 10, True, Nothing), squadChoice, save})
                AddHandler save.Click, Sub()
                                           ' "Unassigned" is saved as an empty squad. The dialog
                                           ' closes only after VacantRoster.Add succeeds.
                                           Try : VacantRoster.Add(session, badge.Text, divisionChoice.Text, If(squadChoice.Text = "Unassigned", "", squadChoice.Text), first) : shell.DialogResult = DialogResult.OK :
                                           Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                       End Sub
                shell.Controls.Add(content)
                If shell.ShowDialog(Me) = DialogResult.OK Then Reload()
            End Using
        Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub

    Private Sub EditSelectedTemporarySquad()
        If Not canEdit Then Return
        Try
            ' The row Tag must hold a Long employee Id. Otherwise the thrown message is shown
            ' through ErrorBox.
            If grid.CurrentRow Is Nothing OrElse Not TypeOf grid.CurrentRow.Tag Is Long Then Throw New ArgumentException("Select an employee row first.")
            ' Reload and the toast run only when the editor reports a save.
            If TemporarySquadEditor.Open(Me, session, CLng(grid.CurrentRow.Tag), first) Then Reload() : WorkforceToast.Show(FindForm(), "Temporary squad draft saved")
        Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub

    Private Sub OpenSelectedPersonnel()
        Try
            ' The method returns silently when personnel access is refused or no employee row is
            ' selected.
            If Not PersonnelFiles.Allowed(session) OrElse grid.CurrentRow Is Nothing OrElse Not TypeOf grid.CurrentRow.Tag Is Long Then Return
            Using record As New PersonnelRecordForm(session, CLng(grid.CurrentRow.Tag))
                record.ShowDialog(Me)
            End Using
        Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub

    ''' <summary>
    ''' Checks keywords in the lowercased label, and the first match wins, so "Night dispatch" takes
    ''' the dispatch color. Overnight is decided by ordinal text comparison, which matches time
    ''' order only when both times use the same zero-padded format. For example, "19:00" sorts after
    ''' "07:00".
    ''' </summary>
    Private Shared Function ShiftColor(ByVal label As String, ByVal a As String, ByVal b As String) As Color
        Dim key As String = label.ToLowerInvariant()
        If key.Contains("detention") Then Return If(String.CompareOrdinal(a, b) > 0, Color.FromArgb(234, 221, 253), Color.FromArgb(255, 235, 185))
        If key.Contains("training") OrElse key.Contains("court") Then Return Color.FromArgb(252, 220, 232)
        If key.Contains("dispatch") Then Return Color.FromArgb(213, 237, 250)
        If key.Contains("admin") Then Return Color.FromArgb(231, 221, 251)
        If key.Contains("detail") Then Return Color.FromArgb(255, 223, 196)
        If String.CompareOrdinal(a, b) > 0 OrElse key.Contains("night") Then Return Color.FromArgb(213, 227, 252)
        Return Color.FromArgb(203, 243, 226)
    End Function

End Class
