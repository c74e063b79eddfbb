Public NotInheritable Class CoveragePage : Inherits UserControl

    ''' <summary>
    ''' Set once in the constructor and passed to every CoverageStore call, so all reads and writes
    ''' on this page use the same session.
    ''' </summary>
    Private ReadOnly session As UserSession

    ''' <summary>
    ''' When day is omitted it keeps the default Date value, and the picker then opens on today.
    ''' </summary>
    Public Sub New(s As UserSession, Optional day As Date = Nothing)
        session = s
        BackColor = UiKit.Background
        Dim nav = UiKit.Toolbar(DockStyle.Top, Nothing)
        ' The picker's value is the first day of the displayed window, and every query and new
        ' open shift is taken from it.
        picker = New WorkforceDatePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy", .Value = If(day = Nothing, Date.Today, day), .Width = 120, .Margin = New Padding(7, 10, 5, 0)}
        Dim previous = UiKit.Button("‹", False, 36), nextButton = UiKit.Button("›", False, 36), refreshButton = UiKit.Button("Refresh", False, 80)
        nav.Controls.AddRange({previous, picker, nextButton, UiKit.Label("28-day coverage window", 10, True, Nothing), refreshButton})
        openGrid = UiKit.Table() : openGrid.ReadOnly = True : openGrid.AutoGenerateColumns = True : openGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        eventGrid = UiKit.Table() : eventGrid.ReadOnly = True : eventGrid.AutoGenerateColumns = True : eventGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Dim openToolbar = UiKit.Toolbar(DockStyle.Top, Nothing)
        openToolbar.Controls.Add(UiKit.Label("Open shifts", 13, True, UiKit.Forest))
        Dim openButton = UiKit.Button("+ Open shift", True, 115), publish = UiKit.Button("Publish", False, 85), assign = UiKit.Button("Assign", False, 85), cancel = UiKit.Button("Cancel shift", False, 105)
        openToolbar.Controls.AddRange({openButton, publish, assign, cancel})
        Dim eventToolbar = UiKit.Toolbar(DockStyle.Top, Nothing)
        eventToolbar.Controls.Add(UiKit.Label("Agency-wide events", 13, True, UiKit.Forest))
        Dim addEvent = UiKit.Button("+ Notice", True, 100), editEvent = UiKit.Button("Edit notice", False, 110), cancelEvent = UiKit.Button("Cancel notice", False, 115)
        eventToolbar.Controls.AddRange({addEvent, editEvent, cancelEvent})
        ' The management buttons are shown or hidden only here, from CanManage on the
        ' constructor's session, and are not checked again on later reloads.
        For Each managed In {openButton, publish, assign, cancel, addEvent, editEvent, cancelEvent}
            managed.Visible = CoverageStore.CanManage(s)
        Next
        Dim openSurface = New WorkforceSurface With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(9)}
        openSurface.Controls.Add(openGrid)
        openSurface.Controls.Add(openToolbar)
        Dim eventSurface = New WorkforceSurface With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(9)}
        eventSurface.Controls.Add(eventGrid)
        eventSurface.Controls.Add(eventToolbar)
        Dim all = New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(9)}
        With all
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 57))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 43))
            .Controls.Add(openSurface, 0, 0)
            .Controls.Add(eventSurface, 0, 1)
        End With
        ' The fill layout is added before the top toolbar so that, under WinForms docking order,
        ' the toolbar takes its strip first and the layout fills the rest; each surface adds its
        ' grid before its toolbar for the same reason.
        Controls.Add(all)
        Controls.Add(nav)
        AddHandler picker.ValueChanged, Sub(sender, e) Reload()
        ' The arrow buttons only move the picker by a whole 28-day window; the ValueChanged
        ' handler above then runs Reload, so no reload call is needed here.
        AddHandler previous.Click, Sub(sender, e) picker.Value = picker.Value.AddDays(-28)
        AddHandler nextButton.Click, Sub(sender, e) picker.Value = picker.Value.AddDays(28)
        AddHandler refreshButton.Click, Sub(sender, e) Reload()
        AddHandler openButton.Click, AddressOf NewOpenShift
        AddHandler assign.Click, AddressOf AssignSelected
        AddHandler publish.Click, Sub(sender, e) ChangeSelected("Published")
        AddHandler cancel.Click, Sub(sender, e) ChangeSelected("Cancelled")
        AddHandler addEvent.Click, AddressOf NewEvent
        AddHandler editEvent.Click, Sub(sender, e)
                                        ' This only acts when the current row is bound to a
                                        ' DataRowView, so that the underlying DataRow can be
                                        ' passed to EditNotice as an existing notice.
                                        If eventGrid.CurrentRow IsNot Nothing AndAlso TypeOf eventGrid.CurrentRow.DataBoundItem Is DataRowView Then EditNotice(CType(eventGrid.CurrentRow.DataBoundItem, DataRowView).Row)
                                    End Sub
        AddHandler cancelEvent.Click, Sub(sender, e)
                                          If eventGrid.CurrentRow Is Nothing Then Return
                                          Try
                                              ' The hidden Id column still holds its value, which
                                              ' is how the selected notice is identified.
                                              CoverageStore.CancelEvent(session, CLng(eventGrid.CurrentRow.Cells("Id").Value))
                                              Reload()
                                              UiKit.Notify("Event cancelled.")
                                          Catch ex As Exception
                                              UiKit.ErrorBox(ex)
                                          End Try
                                      End Sub
        Reload()
    End Sub

    Friend Sub ResumeWorkspace()
        Reload()
    End Sub
    ''' <summary>
    ''' Both grids are rebound for the same inclusive window: the start plus 27 days, so day 1
    ''' through day 28. Any failure is reported in a dialog instead of being raised.
    ''' </summary>
    Private Sub Reload()
        Try
            openGrid.DataSource = CoverageStore.OpenShifts(session, picker.Value, picker.Value.AddDays(27), True)
            eventGrid.DataSource = CoverageStore.Events(session, picker.Value, picker.Value.AddDays(27))
            ' Columns are generated automatically, so Id exists only after binding; it is hidden
            ' here but other methods still read it through Cells("Id").
            If openGrid.Columns.Contains("Id") Then openGrid.Columns("Id").Visible = False
            If eventGrid.Columns.Contains("Id") Then eventGrid.Columns("Id").Visible = False
            ' The colour cells can only be styled after the DataSource is set, because the rows
            ' exist only then. Each cell's background shows its decoded colour, and ContrastInk
            ' picks a text colour for that background.
            If eventGrid.Columns.Contains("ColorHex") Then
                eventGrid.Columns("ColorHex").HeaderText = "Color"
                For Each grid As DataGridViewRow In eventGrid.Rows
                    ' The placeholder new row has no data, so it is skipped.
                    If grid.IsNewRow Then Continue For
                    Dim color = ScheduleNoticeEditor.DecodeColor(Convert.ToString(grid.Cells("ColorHex").Value))
                    grid.Cells("ColorHex").Style.BackColor = color : grid.Cells("ColorHex").Style.ForeColor = ModernPaint.ContrastInk(color)
                Next
            End If
            If openGrid.Columns.Contains("ColorKey") Then openGrid.Columns("ColorKey").Visible = False
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Sub NewOpenShift(sender As Object, e As EventArgs)
        ' The editor only collects the shift fields. The day saved is the picker's current date,
        ' not a date chosen in the editor.
        Using editor As ShiftEditor = New ShiftEditor(Nothing, picker.Value.Date, "Unassigned coverage", picker.Value.Date, 7, False, False)
            If editor.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim divisionRestriction = UiKit.Prompt("Division restriction (leave blank for any division):", "Open shift", "")
            ' A Nothing result ends the action without saving. An empty string is kept and passed
            ' on as the blank restriction described in the prompt.
            If divisionRestriction Is Nothing Then Return
            Try
                CoverageStore.AddOpen(session, picker.Value, editor.StartText, editor.EndText, editor.ShiftLabel, divisionRestriction, editor.NotesText, editor.ColorKey)
                Reload()
            Catch ex As Exception
                UiKit.ErrorBox(ex)
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' The same routine is used for Publish and Cancel; only the status text passed to ChangeOpen
    ''' differs, and that text is also shown in the confirmation.
    ''' </summary>
    Private Sub ChangeSelected(status As String)
        If openGrid.CurrentRow Is Nothing Then Return
        Try
            CoverageStore.ChangeOpen(session, CLng(openGrid.CurrentRow.Cells("Id").Value), status)
            Reload() : UiKit.Notify("Open shift: " & status)
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Sub AssignSelected(sender As Object, e As EventArgs)
        If openGrid.CurrentRow Is Nothing Then Return
        ' Clone copies only the schema of the employee table, so filtered starts with no rows.
        ' Only matching employees are then imported into it.
        Dim openId = CLng(openGrid.CurrentRow.Cells("Id").Value), division = CStr(openGrid.CurrentRow.Cells("Division").Value), employees = WorkforceStore.VisibleEmployees(session, "", False), filtered = employees.Clone()
        For Each source As DataRow In employees.Rows
            ' An empty division on the open shift lets every visible employee through. Otherwise
            ' names are compared without regard to case, so "north" matches "North".
            If division = "" OrElse String.Equals(division, CStr(source("Division")), StringComparison.OrdinalIgnoreCase) Then filtered.ImportRow(source)
        Next
        ' Inside this block, picker means the dialog and not the date picker field.
        Using picker As WorkforceForm = New WorkforceForm With {.Text = "Assign open shift", .ClientSize = New Size(420, 150), .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False, .BackColor = Color.White}
            Dim employee = UiKit.Combo(365) : employee.Location = New Point(20, 35) : employee.DataSource = filtered : employee.DisplayMember = "FullName" : employee.ValueMember = "Id"
            Dim assignButton = UiKit.Button("Assign as draft", True, 145) : assignButton.Location = New Point(230, 86) : assignButton.DialogResult = DialogResult.OK
            picker.Controls.AddRange({employee, assignButton})
            ' A closed dialog or an empty combo (no employee in the division) ends without calling
            ' Assign.
            If picker.ShowDialog(Me) <> DialogResult.OK OrElse employee.SelectedValue Is Nothing Then Return
            Try
                CoverageStore.Assign(session, openId, CLng(employee.SelectedValue))
                Reload()
            Catch ex As Exception
                UiKit.ErrorBox(ex)
            End Try
        End Using
    End Sub
    Private Sub NewEvent(sender As Object, e As EventArgs)
        EditNotice(Nothing)
    End Sub

    Private Sub EditNotice(row As DataRow)
        ' The date picker field is read here, before the Using block gives the name picker to the
        ' dialog. A stored Day must be exact "yyyy-MM-dd" text, or ParseExact throws before the
        ' editor opens.
        Dim noticeDay = If(row Is Nothing, picker.Value.Date, Date.ParseExact(CStr(row("Day")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
        Using picker As ScheduleNoticeEditor = New ScheduleNoticeEditor(noticeDay, row)
            If picker.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' A null row means a new notice, so Id 0 is passed; otherwise the row's Id is
                ' passed, and AddEvent handles both a new notice and an edit.
                CoverageStore.AddEvent(session, picker.NoticeDay, picker.NoticeTitle, picker.NoticeText, picker.ColorHex, If(row Is Nothing, 0, CLng(row("Id"))))
                Reload() : UiKit.Notify("Schedule notice saved.")
            Catch ex As Exception
                UiKit.ErrorBox(ex)
            End Try
        End Using
    End Sub
End Class
