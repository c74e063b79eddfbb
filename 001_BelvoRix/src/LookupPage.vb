''' <summary>
''' Admin grid page where staff choose a feature and add or toggle the options in that feature's
''' lookup list. featureNames, featureLists and descriptions are parallel arrays indexed by the
''' combo's SelectedIndex, so they must keep the same length and order. ReloadData pulls every
''' option from LookupStore, keeps the rows for the selected list, adds a display-only Availability
''' column and binds the result. Adding and toggling both go through LookupStore and then reload the
''' grid.
''' </summary>
Public NotInheritable Class LookupPage : Inherits GridPage
    Private Shared ReadOnly featureNames As String() = {"Schedule • All-day statuses", "Schedule • Shift templates", "Personnel • Ranks / titles", "Personnel • Divisions", "Timekeeping • Timesheet notes", "Leave • Hours"}
    ''' <summary>
    ''' Each value is compared exactly with a row's ListName, so it must match the stored list name.
    ''' </summary>
    Private Shared ReadOnly featureLists As String() = {"All-day status", "Shift template", "Rank / title", "Division", "Timesheet note", "Leave hours"}
    Private Shared ReadOnly descriptions As String() = {
        "Statuses occupy a whole roster date without adding payroll hours. Disable to hide an option without erasing history.",
        "Quick shift templates: Name|HHmm|HHmm (for example Patrol Day|0600|1800).",
        "Job title choices used in employee records.",
        "Division choices used in employee records.",
        "Quick explanations used on timesheets.",
        "Standard leave hour choices, from 0 to 24."}
    Private ReadOnly category As ComboBox
    Private ReadOnly helpText As Label
    Public Sub New(s As UserSession)
        MyBase.New(s, "Lists & Settings", "Manage dropdown options by feature. Disabled entries remain in historical records.")
        Dim bar = UiKit.Toolbar(DockStyle.Top, Color.FromArgb(232, 220, 248))
        category = UiKit.Combo(300)
        category.Items.AddRange(featureNames.Cast(Of Object)().ToArray())
        helpText = UiKit.Label("", 9, False, UiKit.Muted)
        bar.Controls.AddRange(New Control() {UiKit.Label("FEATURE", 9, True, Nothing), category, helpText})
        Controls.Add(bar)
        ' Docked controls lay out in child order, so this index decides where the bar stacks
        ' relative to Filters.
        Controls.SetChildIndex(bar, Controls.GetChildIndex(Filters) + 1)

        AddAction("+ Add option", AddressOf NewOption, True, 150)
        AddAction("Enable / remove", AddressOf Toggle, False, 155)
        AddAction("Refresh", AddressOf ReloadData, False, 150)

        AddHandler category.SelectedIndexChanged, Sub() ReloadData()
        ' The handler is already attached, so this assignment raises SelectedIndexChanged and
        ' performs the first load.
        category.SelectedIndex = 0
    End Sub

    Friend Sub ResumeWorkspace()
        ReloadData()
    End Sub

    Private Sub ReloadData()
        If category.SelectedIndex < 0 Then Return
        Dim list = featureLists(category.SelectedIndex)
        helpText.Text = descriptions(category.SelectedIndex)
        ' Clone copies only the schema, and ImportRow then copies the matching rows, so filtering
        ' happens in memory over all options.
        Dim all = LookupStore.AllOptions(Session), filtered = all.Clone()
        For Each row As DataRow In all.Rows
            If CStr(row("ListName")) = list Then filtered.ImportRow(row)
        Next
        filtered.Columns.Add("Availability", GetType(String))
        For Each row As DataRow In filtered.Rows
            ' Only an Active value of 1 counts as available; any other integer shows as removed.
            row("Availability") = If(CInt(row("Active")) = 1, "Available", "Removed / disabled")
        Next
        Bind(filtered)
        ' Contains guards each column, since the grid's columns come from whatever the store
        ' returns.
        For Each x In {"Id", "ListName", "Active"}
            If Grid.Columns.Contains(x) Then Grid.Columns(x).Visible = False
        Next
        If Grid.Columns.Contains("Value") Then Grid.Columns("Value").HeaderText = "Option"
        UiKit.FitTableColumns(Grid)
    End Sub

    Private Sub NewOption()
        Dim list = featureLists(category.SelectedIndex)
        Using dialog = New EditorDialog("Add option • " & featureNames(category.SelectedIndex))
            ' Shift templates get the Name|HHmm|HHmm pattern as the field label; every other list
            ' gets a generic label.
            Dim field = dialog.TextField(If(list = "Shift template", "Name|HHmm|HHmm", "Option label"), "")
            dialog.Submit(Sub() LookupStore.AddOption(Session, list, field.Text), "Save")
            ' The grid reloads only when the dialog closes with OK.
            If dialog.ShowDialog() = DialogResult.OK Then ReloadData()
        End Using
    End Sub

    Private Sub Toggle()
        ' Acts on the Id of the selected row, then reloads so the Availability text reflects the
        ' new state.
        LookupStore.ToggleOption(Session, SelectedId("Id"))
        ReloadData()
    End Sub
End Class
