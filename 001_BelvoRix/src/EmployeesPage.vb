Imports System.Globalization

''' <summary>
''' Employee directory grid with two mutually exclusive views, active and former. Buttons and row
''' actions are created only when the session holds the matching permission, and Refresh reloads the
''' data and sets which controls are visible for the current view.
''' </summary>
Public NotInheritable Class EmployeesPage
    Inherits GridPage

    ''' <summary>
    ''' False shows the active view and True the former view; only SwitchDirectory changes it, and
    ''' Refresh reads it to filter rows and choose which columns and buttons are visible.
    ''' </summary>
    Private showFormer As Boolean

    Private ReadOnly activeView As Button
    Private ReadOnly formerView As Button
    Private terminateButton As Button
    Private reactivateButton As Button
    Private addEmployeeButton As Button
    Private assignSquadButton As Button
    Private temporarySquadButton As Button

    ''' <summary>
    ''' Buttons are created only when the session holds the right permission; otherwise their fields
    ''' stay Nothing, which is why Refresh checks each one before changing its visibility.
    ''' </summary>
    Public Sub New(s As UserSession)
        MyBase.New(s, "Employee Directory", "Personnel profiles, division, roster squad, hire date and reporting supervisor")

        activeView = UiKit.Button("Active employees", True, 160)
        formerView = UiKit.Button("Terminated / inactive", False, 190)
        Filters.Controls.Add(activeView)
        Filters.Controls.Add(formerView)
        ' Both toggles go through SwitchDirectory, so the flag is always set before the grid
        ' reloads.
        AddHandler activeView.Click, Sub() SwitchDirectory(False)
        AddHandler formerView.Click, Sub() SwitchDirectory(True)

        AddAction("Refresh directory", AddressOf Refresh, False, 150)
        If Access.Can(Session, "EditHR") Then
            addEmployeeButton = AddAction("+ Add employee", Sub() EditEmployee(False), True, 150)
            AddAction("Edit selected", Sub() EditEmployee(True), False, 150)
            assignSquadButton = AddAction("Assign squad", AddressOf AssignSelectedSquad, False, 150)
            terminateButton = AddAction("Mark terminated", Sub() ChangeStatus(True), False, 160)
            reactivateButton = AddAction("Reactivate employee", Sub() ChangeStatus(False), False, 180)
        End If
        ' Temporary squad editing is checked separately from EditHR, so a session can have this
        ' button without the other HR actions.
        If TemporarySquads.CanEdit(Session) Then temporarySquadButton = AddAction("Temporary squad", AddressOf AssignTemporarySquad, False, 150)
        If PersonnelFiles.Allowed(Session) Then
            AddAction("Personnel record", AddressOf OpenPersonnel, True, 160)
            ' The row action menu is built only when personnel files are allowed; EditHR and
            ' temporary squad entries are appended under the same checks as the toolbar buttons.
            Dim actions As New List(Of KeyValuePair(Of String, Action)) From {
                New KeyValuePair(Of String, Action)("Open personnel record", AddressOf OpenPersonnel)}
            If Access.Can(Session, "EditHR") Then
                actions.Add(New KeyValuePair(Of String, Action)("Edit employee", Sub() EditEmployee(True)))
                actions.Add(New KeyValuePair(Of String, Action)("Assign squad", AddressOf AssignSelectedSquad))
                actions.Add(New KeyValuePair(Of String, Action)("Terminate employee", Sub() ChangeStatus(True)))
                actions.Add(New KeyValuePair(Of String, Action)("Reactivate employee", Sub() ChangeStatus(False)))
            End If
            If TemporarySquads.CanEdit(Session) Then actions.Add(New KeyValuePair(Of String, Action)("Temporary squad assignment", AddressOf AssignTemporarySquad))
            InstallRowActions(AddressOf OpenPersonnel, actions)
        End If

        ' Runs last, after every optional button exists, so the first load can set their
        ' visibility.
        Refresh()
    End Sub

    Private Sub OpenPersonnel()
        Using form As New PersonnelRecordForm(Session, SelectedId("Id"))
            form.ShowDialog(Me)
        End Using
    End Sub
    ''' <summary>
    ''' Reloads from the store, keeping whichever view was last chosen.
    ''' </summary>
    Friend Sub ResumeWorkspace()
        Refresh()
    End Sub

    Private Sub Refresh()
        ' The full HR table is loaded and then filtered in memory by view below.
        Dim currentTable = StoreTime.AllEmployeesForHR(Session)
        Dim temporary As DataTable = Nothing
        Try
            Dim period = StoreTime.PeriodForDate(DateTime.Today)
            ' The temporary squad rows are keyed by the start date of the period containing today,
            ' parsed from its "yyyy-MM-dd" text.
            temporary = TemporarySquads.Rows(Session, DateTime.ParseExact(CStr(period!StartDate), "yyyy-MM-dd", CultureInfo.InvariantCulture))
        Catch ex As InvalidOperationException
        End Try
        currentTable.Columns.Add("TemporarySquad", GetType(String))
        For Each row As DataRow In currentTable.Rows
            Dim permanent = SquadLabels.GroupFor(row)
            ' When no temporary rows are available, effective equals permanent, so the
            ' TemporarySquad cell ends up blank.
            Dim effective = If(temporary Is Nothing, permanent, TemporarySquads.Effective(row, temporary, Not TemporarySquads.CanEdit(Session)))
            ' A cell is filled only when the effective squad differs from the permanent one,
            ' ignoring case; for example, permanent "Squad A" and effective "squad a" give "",
            ' while effective "Squad C" gives "Squad C".
            row("TemporarySquad") = If(String.Equals(permanent, effective, StringComparison.OrdinalIgnoreCase), "", effective)
        Next
        ' Clone copies the schema, including the added TemporarySquad column, with no rows;
        ' ImportRow then copies only the rows for this view.
        Dim employees = currentTable.Clone()
        For Each row As DataRow In currentTable.Rows
            ' "Active employees" and "Terminated / inactive" are mutually exclusive views.
            If (CInt(row!Active) = 0) = showFormer Then employees.ImportRow(row)
        Next
        Bind(employees)
        ' These columns stay in the bound table so SelectedId and the row lookups can still read
        ' them, but they are hidden from users.
        For Each technical In {"Id", "SupervisorEmployeeId", "Active"}
            If Grid.Columns.Contains(technical) Then Grid.Columns(technical).Visible = False
        Next
        Grid.Columns("TemporarySquad").HeaderText = "Temporary squad (current period)"
        ' Termination date and reason only mean something for former employees, so they appear
        ' only in that view.
        Grid.Columns("TerminatedOn").Visible = showFormer
        Grid.Columns("TerminationReason").Visible = showFormer
        Grid.Columns("TerminatedOn").HeaderText = "Termination date"
        Grid.Columns("TerminationReason").HeaderText = "Termination reason"

        UiKit.FitTableColumns(Grid)
        If addEmployeeButton IsNot Nothing Then addEmployeeButton.Visible = Not showFormer
        If assignSquadButton IsNot Nothing Then assignSquadButton.Visible = Not showFormer
        If temporarySquadButton IsNot Nothing Then temporarySquadButton.Visible = Not showFormer
        ' In the active view the terminate button always shows; in the former view it shows only
        ' if some listed row has Status "Inactive".
        If terminateButton IsNot Nothing Then terminateButton.Visible = Not showFormer OrElse employees.AsEnumerable().Any(Function(r) CStr(r!Status) = "Inactive")
        If reactivateButton IsNot Nothing Then reactivateButton.Visible = showFormer
        ' The selected toggle is drawn filled green and the other white, so the current view is
        ' visible at a glance.
        activeView.BackColor = If(showFormer, Color.White, UiKit.Green) : activeView.ForeColor = If(showFormer, UiKit.Forest, Color.White)
        formerView.BackColor = If(showFormer, UiKit.Green, Color.White) : formerView.ForeColor = If(showFormer, Color.White, UiKit.Forest)
    End Sub

    Private Sub SwitchDirectory(former As Boolean)
        showFormer = former
        Refresh()
    End Sub

    ''' <summary>
    ''' Terminate and reactivate share one dialog that collects an effective date, defaulting to
    ''' today, and a reason, then passes both to StoreTime.ChangeEmploymentStatus.
    ''' </summary>
    Private Sub ChangeStatus(terminate As Boolean)
        Dim id = SelectedId("Id")
        ' Reads the bound row from the grid's current row for the name in the title, so a row must
        ' be selected.
        Dim row = CType(Grid.CurrentRow.DataBoundItem, DataRowView).Row
        Using d As New EditorDialog((If(terminate, "Terminate employee — ", "Reactivate employee — ") & CStr(row!FirstName) & " " & CStr(row!LastName)))
            Dim dateControl = d.DateField("Effective date", DateTime.Today)
            Dim reason = d.TextField("Required reason / personnel action", "")
            d.Submit(Sub() StoreTime.ChangeEmploymentStatus(Session, id, terminate, dateControl.Value.Date, reason.Text),
                     If(terminate, "Mark terminated", "Reactivate"))
            ' After a successful change the page moves to the view where the employee now appears:
            ' former after terminating, active after reactivating.
            If d.ShowDialog() = DialogResult.OK Then SwitchDirectory(terminate)
        End Using
    End Sub

    ''' <summary>
    ''' Builds an editable squad combo whose options come from every employee's squad, so a user can
    ''' pick an existing group or type a new one of up to 100 characters.
    ''' </summary>
    Private Function SquadField(d As EditorDialog, current As String) As ComboBox
        Dim options = SquadLabels.Options(StoreTime.AllEmployeesForHR(Session))
        Dim control = d.ChoiceField("Squad / roster group (select or type)", options, If(current = "", "Unassigned", current))
        control.DropDownStyle = ComboBoxStyle.DropDown : control.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        control.AutoCompleteSource = AutoCompleteSource.ListItems : control.MaxLength = 100
        ' Text is set again after changing to DropDown style so a blank current squad shows as
        ' "Unassigned", and a typed squad not in the options still appears.
        control.Text = If(current = "", "Unassigned", current)
        Return control
    End Function

    Private Sub AssignTemporarySquad()
        ' Reloading and the toast happen only when the editor reports True.
        If TemporarySquadEditor.Open(Me, Session, SelectedId("Id"), Date.Today) Then Refresh() : WorkforceToast.Show(FindForm(), "Temporary squad draft saved")
    End Sub

    Private Sub AssignSelectedSquad()
        Dim id = SelectedId("Id")
        Dim row = CType(Grid.CurrentRow.DataBoundItem, DataRowView).Row
        Using d As New EditorDialog("Assign squad — " & CStr(row!FirstName) & " " & CStr(row!LastName))
            d.Height = 300 : Dim squadInput = SquadField(d, CStr(row!Squad))
            d.Submit(Sub() StoreTime.AssignSquad(Session, id, squadInput.Text), "Save")
            If d.ShowDialog = DialogResult.OK Then Refresh() : UiKit.Notify("Squad assignment saved.")
        End Using
    End Sub

    ''' <summary>
    ''' Suggest mode shows a drop-down list of matches without auto-filling the text box.
    ''' </summary>
    Private Shared Sub ApplySuggestions(editor As TextBox, values As String())
        Dim collection As New AutoCompleteStringCollection()
        collection.AddRange(values)
        editor.AutoCompleteCustomSource = collection
        editor.AutoCompleteSource = AutoCompleteSource.CustomSource
        editor.AutoCompleteMode = AutoCompleteMode.Suggest
    End Sub

    ''' <summary>
    ''' One dialog serves both add and edit; for a new employee the id stays 0 and row stays
    ''' Nothing.
    ''' </summary>
    Private Sub EditEmployee(existing As Boolean)
        Dim id As Long = 0 : Dim row As DataRow = Nothing
        If existing Then id = SelectedId("Id") : row = CType(Grid.CurrentRow.DataBoundItem, DataRowView).Row
        ' Returns "" for a new employee or a DBNull column, and formats other values with the
        ' invariant culture.
        Dim value As Func(Of String, String) = Function(name) If(row Is Nothing OrElse row(name) Is DBNull.Value, "", Convert.ToString(row(name), CultureInfo.InvariantCulture))
        Using d As New EditorDialog(If(existing, "Edit employee", "New employee"))
            Dim badge = d.TextField("Badge / DSN", value("DSN"))
            Dim first = d.TextField("First name", value("FirstName"))
            Dim last = d.TextField("Last name", value("LastName"))
            Dim rank = d.TextField("Rank / title", value("Title"))
            ' New employees start with "Patrol" as their division; existing ones keep their stored
            ' value.
            Dim division = d.TextField("Division", If(existing, value("Division"), "Patrol"))
            ApplySuggestions(rank, LookupStore.Values("Rank / title"))
            ApplySuggestions(division, LookupStore.Values("Division"))
            Dim squadInput = SquadField(d, value("Squad"))
            ' New employees default to today's date as the hire date.
            Dim hire = DateTime.Today
            If existing AndAlso value("HireDate") <> "" Then DateTime.TryParse(value("HireDate"), hire)
            Dim hireDate = d.DateField("Hire date", hire)
            Dim email = d.TextField("Work email (optional)", value("Email"))
            Dim supervisor As Long? = Nothing
            If existing AndAlso row("SupervisorEmployeeId") IsNot DBNull.Value Then supervisor = CLng(row("SupervisorEmployeeId"))
            Dim supervisorInput = d.EmployeeField("Reports to (supervisor)", StoreTime.AllEmployeesForHR(Session), supervisor, True)
            ' A new employee is always saved as active; an existing one keeps its stored flag ("1"
            ' means active), so status only changes through ChangeStatus.
            Dim active = Not existing OrElse value("Active") = "1"
            d.Submit(Sub()
                         ' A selected value of 0 is saved as no supervisor (Nothing); any other
                         ' value, such as 42, is passed as that id.
                         Dim supervisorId = Convert.ToInt64(supervisorInput.SelectedValue, CultureInfo.InvariantCulture)
                         StoreTime.SaveEmployee(Session, id, badge.Text, first.Text, last.Text, rank.Text, division.Text,
                             hireDate.Value.Date, email.Text, If(supervisorId <> 0, CType(supervisorId, Long?), CType(Nothing, Long?)), active, squadInput.Text)
                     End Sub, "Save")
            If d.ShowDialog() = DialogResult.OK Then Refresh()
        End Using
    End Sub

End Class

''' <summary>
''' Pay period administration grid: HR enters official period dates and edits each period's pay
''' split, overtime threshold and personal day hours, and the grid is reloaded after each save.
''' </summary>
Public NotInheritable Class PeriodsPage
    Inherits GridPage
    Public Sub New(s As UserSession)
        MyBase.New(s, "Pay Period Administration", "HR / administrator enters official 28-day dates. Future years are never assumed.")
        AddAction("+ Enter / confirm dates", AddressOf NewPeriod, True, 150) : AddAction("Review settings", AddressOf EditPolicy, False, 155)
        ' Refresh, ResumeWorkspace and both dialogs all rebind from AdminPayPeriods, so the grid
        ' always shows stored data.
        AddAction("Refresh", Sub() Bind(StoreTime.AdminPayPeriods(Session)), False, 150) : Bind(StoreTime.AdminPayPeriods(Session))
    End Sub
    Friend Sub ResumeWorkspace()
        Bind(StoreTime.AdminPayPeriods(Session))
    End Sub
    Private Sub EditPolicy()
        ' The policy applies to the selected period, and its current values fill the dialog.
        Dim id = SelectedId("Id"), row = CType(Grid.CurrentRow.DataBoundItem, DataRowView).Row
        Using d As New EditorDialog("Pay split and review settings")
            Dim splitDays = d.NumberField("First pay length (days)", CDec(row!SplitDays), False)
            Dim threshold = d.NumberField("Potential OT threshold per half (hours)", CDec(row!OTThreshold), False)
            Dim personalHours = d.NumberField("Hours per personal day", CDec(row!PersonalDayHours), False)
            d.Submit(Sub()
                         ' Fractional splits are rejected before SetPolicy is called; for example,
                         ' 14.5 truncates to 14 and throws, while 14 passes and CInt gives 14.
                         If splitDays.Value <> Decimal.Truncate(splitDays.Value) Then Throw New ArgumentException("Split must be a whole number of days.")
                         PayrollReview.SetPolicy(Session, id, CInt(splitDays.Value), threshold.Value, personalHours.Value)
                     End Sub, "Save")
            If d.ShowDialog() = DialogResult.OK Then Bind(StoreTime.AdminPayPeriods(Session))
        End Using
    End Sub
    Private Sub NewPeriod()
        Using d As New EditorDialog("Enter official pay period dates")
            ' The start date has no default, so HR must enter it.
            Dim start = d.DateField("Official period start date", Nothing)
            ' The end date is inclusive and defaults to today plus 27, so a period starting today
            ' would cover 28 days.
            Dim enddate = d.DateField("Official period end date (inclusive)", DateTime.Today.AddDays(27))
            d.Submit(Sub() StoreTime.AddPeriod(Session, start.Value.Date, enddate.Value.Date), "Save")
            If d.ShowDialog() = DialogResult.OK Then Bind(StoreTime.AdminPayPeriods(Session))
        End Using
    End Sub

End Class
