''' <summary>
''' A grid page for operational assignments. It loads the session's tasks once into the cached
''' table, then rebuilds the summary cards and grid rows locally whenever a filter changes. Every
''' dialog that writes through OperationsStore ends by calling ResumeWorkspace to reload.
''' </summary>
Friend NotInheritable Class OperationsPage
    Inherits GridPage

    Private ReadOnly categoryFilter As ComboBox = UiKit.Combo(185)
    Private ReadOnly stateFilter As ComboBox = UiKit.Combo(150)
    Private ReadOnly mine As New CheckBox With {.Text = "My assignments", .AutoSize = True, .Margin = New Padding(5, 10, 5, 5)}
    ''' <summary>
    ''' Holds the summary cards, which ApplyFilters rebuilds each time. WrapContents off with
    ''' AutoScroll keeps the cards in one horizontally scrolling row.
    ''' </summary>
    Private ReadOnly metrics As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 90, .AutoScroll = True, .WrapContents = False, .BackColor = UiKit.Background}
    ''' <summary>
    ''' Full task table for the session. Only ResumeWorkspace refills it. ApplyFilters reads it
    ''' without querying the store, and does nothing while it is still Nothing.
    ''' </summary>
    Private tasks As DataTable

    Public Sub New(ByVal s As UserSession)
        MyBase.New(s, "Operations Center", "Assignments • inspections • policy acknowledgments • training and administrative follow-ups")
        Dim bar = UiKit.Toolbar(DockStyle.Top, Nothing)
        categoryFilter.Items.Add("All categories")
        ' Categories are cast to Object because Items.AddRange takes an Object array.
        categoryFilter.Items.AddRange(OperationsStore.Categories.Cast(Of Object).ToArray())
        ' ApplyFilters matches these texts literally. The first four are computed cases, and every
        ' other entry is compared with the Status column, so a new entry must equal a real Status
        ' value or get its own Case.
        stateFilter.Items.AddRange({"Open assignments", "All statuses", "Overdue", "Due within 7 days", "Awaiting review", "Completed", "Cancelled"})
        ' The handlers are attached only further down, so setting the indexes here triggers no
        ' filtering; the first pass happens in ResumeWorkspace at the end of the constructor.
        categoryFilter.SelectedIndex = 0 : stateFilter.SelectedIndex = 0
        ' Non-managers get the box checked but hidden. The scope test in ApplyFilters lets every
        ' row through for them anyway, so for them it has no effect.
        mine.Checked = Not OperationsStore.CanManage(s)
        ' The box is shown only to managers who have an employee id, because the "mine" test fails
        ' every row when EmployeeId is empty.
        mine.Visible = OperationsStore.CanManage(s) AndAlso s.EmployeeId.HasValue
        bar.Controls.AddRange({UiKit.Label("Category", 9.0F, True, Nothing), categoryFilter, UiKit.Label("Status", 9.0F, True, Nothing), stateFilter, mine})
        ' Both controls are inserted at child index 1, so metrics ends at 1 and the toolbar at 2.
        ' WinForms docks higher indexes first, so the toolbar sits above the cards, and both dock
        ' before the control left at index 0.
        Controls.Add(bar) : Controls.SetChildIndex(bar, 1)
        Controls.Add(metrics) : Controls.SetChildIndex(metrics, 1)
        ' Creating, designing and editing are manager-only. The readiness report additionally
        ' needs the ViewAllTime permission.
        If OperationsStore.CanManage(s) Then
            AddAction("+ Assign task", AddressOf NewAssignment, True, 135)
            AddAction("Form designer", AddressOf OpenFormLibrary, False, 145)
            AddAction("Edit assignment", AddressOf EditDeadline, False, 145)
            If Access.Can(s, "ViewAllTime") Then AddAction("Readiness report", AddressOf OpenReadiness, False, 155)
        End If
        AddAction("Open assignment", AddressOf OpenSelected, True, 155)
        ' Refresh re-queries the store rather than just re-filtering the cache.
        AddAction("Refresh", AddressOf ResumeWorkspace, False, 90)
        AddHandler categoryFilter.SelectedIndexChanged, Sub() ApplyFilters()
        AddHandler stateFilter.SelectedIndexChanged, Sub() ApplyFilters()
        AddHandler mine.CheckedChanged, Sub() ApplyFilters()
        ' The header row (index -1) is ignored. Failures such as an assignment that is no longer
        ' visible are shown in an error box instead of escaping the event.
        AddHandler Grid.CellDoubleClick, Sub(o, e)
                                             If e.RowIndex >= 0 Then
                                                 Try
                                                     OpenSelected()
                                                 Catch ex As Exception
                                                     UiKit.ErrorBox(ex)
                                                 End Try
                                             End If
                                         End Sub
        ' Rows are tinted by due status first, then by Completed, otherwise striped. The column
        ' check skips painting before a table with "Due status" is bound. Closed rows never carry
        ' Overdue or Due soon, because DueFlag returns "—" for them.
        AddHandler Grid.RowPrePaint, Sub(o, e)
                                         If e.RowIndex < 0 OrElse Not Grid.Columns.Contains("Due status") Then Return
                                         Dim row = Grid.Rows(e.RowIndex), flag = Convert.ToString(row.Cells("Due status").Value)
                                         row.DefaultCellStyle.BackColor = If(flag = "Overdue",
                                           Color.FromArgb(253, 231, 232), If(flag = "Due soon", Color.FromArgb(255, 244, 223),
                                           If(Convert.ToString(row.Cells("Status").Value) = "Completed", Color.FromArgb(231, 247, 239),
                                           UiKit.RowStripe(e.RowIndex))))
                                     End Sub
        ResumeWorkspace()
    End Sub

    ''' <summary>
    ''' Anything except Completed or Cancelled counts as open, including Awaiting review.
    ''' </summary>
    Private Shared Function IsOpen(ByVal r As DataRow) As Boolean
        Return CStr(r("Status")) <> "Completed" AndAlso CStr(r("Status")) <> "Cancelled"
    End Function
    ''' <summary>
    ''' DueDate is stored as yyyy-MM-dd text, and ParseExact throws on any other shape. For an open
    ''' row: due yesterday gives "Overdue", due today or exactly seven days ahead gives "Due soon",
    ''' and eight days ahead gives "Upcoming". Closed rows always get "—".
    ''' </summary>
    Private Shared Function DueFlag(ByVal r As DataRow) As String
        If Not IsOpen(r) Then Return "—"
        Dim due = Date.ParseExact(CStr(r("DueDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        If due < Date.Today Then Return "Overdue"
        If due <= Date.Today.AddDays(7) Then Return "Due soon"
        Return "Upcoming"
    End Function
    ''' <summary>
    ''' Friend so other screens can force a reload. It always reads fresh data from the store before
    ''' filtering.
    ''' </summary>
    Friend Sub ResumeWorkspace()
        tasks = OperationsStore.Tasks(Session)
        ApplyFilters()
    End Sub

    ''' <summary>
    ''' Works in two stages. The scope rule picks the rows the cards count; the category and status
    ''' dropdowns then narrow those rows for the grid only.
    ''' </summary>
    Private Sub ApplyFilters()
        If tasks Is Nothing Then Return
        ' A row passes if the box is off or the user is not a manager. Otherwise the user needs an
        ' employee id, and the row must either belong to that employee or have
        ' AssignedSupervisorId equal to Session.Id (a different id from EmployeeId). ToArray
        ' evaluates this once for all the counts below.
        Dim scoped = (From r In tasks
                      Where Not mine.Checked OrElse Not OperationsStore.CanManage(Session) OrElse
                          (Session.EmployeeId.HasValue AndAlso
                           (CLng(r("EmployeeId")) = Session.EmployeeId.Value OrElse
                            Not r.IsNull("AssignedSupervisorId") AndAlso CLng(r("AssignedSupervisorId")) = Session.Id))).ToArray()
        ' Layout is suspended while cards are swapped so the panel lays out once. Finally resumes
        ' it even if building a card throws.
        metrics.SuspendLayout()
        Try
            ' Disposing a control removes it from its parent's collection, so the loop ends when
            ' the panel is empty, and the old cards' handles are freed.
            While metrics.Controls.Count > 0 : metrics.Controls(0).Dispose() : End While
            ' The counts ignore the category and status dropdowns. Overdue and Due within 7 days
            ' are subsets of Open, since DueFlag flags only open rows.
            metrics.Controls.AddRange({
            UiKit.Card("Open assignments", scoped.Count(Function(r) IsOpen(r)).ToString(), 165),
            UiKit.Card("Overdue", scoped.Count(Function(r) DueFlag(r) = "Overdue").ToString(), 165),
            UiKit.Card("Due within 7 days", scoped.Count(Function(r) DueFlag(r) = "Due soon").ToString(), 165),
            UiKit.Card("Awaiting review", scoped.Count(Function(r) CStr(r("Status")) = "Awaiting review").ToString(), 165),
            UiKit.Card("Completed", scoped.Count(Function(r) CStr(r("Status")) = "Completed").ToString(), 165)})
        Finally : metrics.ResumeLayout() : End Try
        ' The grid table is rebuilt each pass. RowPrePaint reads the column names "Due status" and
        ' "Status", and selection commands read "Id".
        Dim rows As New DataTable
        rows.Columns.Add("Id", GetType(Long))
        For Each h In {"Employee", "Supervisor", "Category", "Assignment", "Form", "Priority", "Due date", "Due status", "Status"} : rows.Columns.Add(h, GetType(String)) : Next
        For Each r In scoped
            ' "All categories" is the sentinel for no category filter; any other text must equal
            ' the Category value exactly.
            If categoryFilter.Text <> "All categories" AndAlso CStr(r("Category")) <> categoryFilter.Text Then Continue For
            Dim flag = DueFlag(r), status = CStr(r("Status"))
            Dim pass As Boolean
            Select Case stateFilter.Text
                Case "Open assignments" : pass = IsOpen(r)
                Case "Overdue" : pass = flag = "Overdue"
                Case "Due within 7 days" : pass = flag = "Due soon"
                Case "All statuses" : pass = True
                ' Covers Awaiting review, Completed and Cancelled by direct comparison with
                ' Status.
                Case Else : pass = status = stateFilter.Text
            End Select
            ' The due date is reparsed and shown as MM-dd-yyyy text, the format used by the date
            ' pickers elsewhere.
            If pass Then rows.Rows.Add(CLng(r("Id")), CStr(r("Employee")), CStr(r("AssignedSupervisor")),
                                   CStr(r("Category")), CStr(r("Title")), CStr(r("FormTemplate")),
                                   CStr(r("Priority")),
                                   Date.ParseExact(CStr(r("DueDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture).ToString("MM-dd-yyyy"), flag, status)
        Next
        Bind(rows)
    End Sub
    Private Sub OpenFormLibrary()
        ' Using disposes the host window, and the library control inside it, once the modal dialog
        ' closes.
        Using host As New WorkforceForm With {.Text = "Operations form library", .Size = New Size(1120, 720), .MinimumSize = New Size(680, 480), .StartPosition = FormStartPosition.CenterScreen, .BackColor = UiKit.Background}
            host.Controls.Add(New OperationsFormLibrary(Session) With {.Dock = DockStyle.Fill})
            host.ShowDialog(Me)
        End Using
    End Sub
    ''' <summary>
    ''' The field is first created over an empty two-column table, because the choices depend on the
    ''' employee picked. The load routine refills it from the store on every employee change. The
    ''' selection is the preferred id if listed, else the current user, else 0. Because the inserted
    ''' "(None / Unassigned)" row has Id 0, a preferred value of 0 always matches and selects None.
    ''' </summary>
    Private Function SupervisorPicker(ByVal dlg As EditorDialog, ByVal employee As ComboBox, Optional ByVal preferred As Long = 0) As ComboBox
        Dim supervisors As New DataTable
        supervisors.Columns.Add("Id", GetType(Long)) : supervisors.Columns.Add("FullName", GetType(String))
        Dim picker = dlg.EmployeeField("Assigned supervisor / vehicle inspector", supervisors, 0L, True)
        Dim load = Sub()
                       ' The value is skipped while empty or still a DataRowView, which happens
                       ' while the employee combo's data binding has not yet applied its value
                       ' member.
                       If employee.SelectedValue Is Nothing OrElse TypeOf employee.SelectedValue Is DataRowView Then Return
                       Dim source = OperationsStore.Supervisors(Session, CType(employee.SelectedValue, Long))
                       ' The sentinel row uses Id 0, which SelectedSupervisor also returns for
                       ' nothing selected, so 0 means unassigned to Create and EditAssignment.
                       Dim none = source.NewRow() : none("Id") = 0L : none("FullName") = "(None / Unassigned)" : source.Rows.InsertAt(none, 0)
                       picker.DataSource = source
                       picker.SelectedValue = If(source.AsEnumerable().Any(Function(r) CLng(r("Id")) = preferred), preferred,
                                                 If(source.AsEnumerable().Any(Function(r) CLng(r("Id")) = Session.Id), Session.Id, 0L))
                   End Sub
        ' The handler stays attached for the dialog's lifetime, so each employee change rebuilds
        ' the list and re-applies the preference.
        AddHandler employee.SelectedValueChanged, Sub() load.Invoke()
        load.Invoke()
        Return picker
    End Function
    Private Shared Function SelectedSupervisor(ByVal picker As ComboBox) As Long
        Return If(picker.SelectedValue Is Nothing OrElse TypeOf picker.SelectedValue Is DataRowView, 0L, CLng(picker.SelectedValue))
    End Function

    ''' <summary>
    ''' Needs at least one assignable employee. The new assignment defaults to the current user as
    ''' supervisor, a due date seven days out and Normal priority.
    ''' </summary>
    Private Sub NewAssignment()
        Dim source = OperationsStore.Assignees(Session)
        If source.Rows.Count = 0 Then Throw New InvalidOperationException("No active employees in your scope.")
        Using dlg As New EditorDialog("New operational assignment")
            Dim employee = dlg.EmployeeField("Employee / inspection subject", source, Nothing, False)
            Dim supervisor = SupervisorPicker(dlg, employee, Session.Id)
            Dim category = dlg.ChoiceField("Assignment type", OperationsStore.Categories, "")
            ' Published forms are fetched once; loadForms then filters them locally by the chosen
            ' category.
            Dim forms = OperationsStore.FormLibrary(Session, False)
            Dim form = dlg.ChoiceField("Published checklist / form", {"No form"}, "")
            ' Maps each display label to its VersionId. Labels include the row Id, so forms with
            ' the same name and version stay distinct; a repeated label would make Add throw.
            Dim formLookup As New Dictionary(Of String, Long)(StringComparer.Ordinal)
            Dim loadForms As Action = Sub()
                                          formLookup.Clear() : form.Items.Clear() : form.Items.Add("No form")
                                          For Each r As DataRow In forms.Rows
                                              If CStr(r("Category")) = category.Text Then
                                                  ' For example, Name "Fleet", Version 3, Id 12 gives
                                                  ' "Fleet | v3 | #12", which maps to that row's
                                                  ' VersionId, not its Id.
                                                  Dim label As String = CStr(r("Name")) & " | v" & CStr(r("Version")) & " | #" & CStr(r("Id"))
                                                  formLookup.Add(label, CLng(r("VersionId"))) : form.Items.Add(label)
                                              End If
                                          Next : form.SelectedIndex = 0
                                      End Sub
            ' Changing the category rebuilds the list and resets the choice to "No form".
            AddHandler category.SelectedIndexChanged, Sub() loadForms.Invoke()
            loadForms.Invoke()
            Dim title = dlg.TextField("Assignment title", "") : title.MaxLength = 160
            Dim instructions = dlg.MultilineField("Instructions / reference (no case or medical data)", "", 4000)
            Dim deadline = dlg.DateField("Due date", Date.Today.AddDays(7)), priority = dlg.ChoiceField("Priority", OperationsStore.Priorities, "Normal")
            dlg.Submit(Sub()
                           If employee.SelectedValue Is Nothing OrElse TypeOf employee.SelectedValue Is DataRowView Then Throw New ArgumentException("Select an employee.")
                           Dim versionId As Long = 0
                           ' "No form" is never in the lookup, so TryGetValue leaves versionId at
                           ' 0, which is passed as "no form".
                           formLookup.TryGetValue(form.Text, versionId)
                           OperationsStore.Create(Session, CType(employee.SelectedValue, Long), category.Text, title.Text, instructions.Text, deadline.Value, priority.Text, versionId, SelectedSupervisor(supervisor))
                       End Sub, "Assign task")
            ' In a single-line If every statement after Then is conditional, so the reload and the
            ' toast happen only on OK.
            If dlg.ShowDialog(Me) = DialogResult.OK Then ResumeWorkspace() : WorkforceToast.Show(FindForm(), "Assignment created")
        End Using
    End Sub

    Private Sub EditDeadline()
        ' The task is re-read from the store instead of the grid, so the Revision sent with the
        ' save is current as of opening. A missing row is reported as unauthorized.
        Dim id = SelectedId("Id"), row = OperationsStore.Tasks(Session).AsEnumerable().FirstOrDefault(Function(r) CLng(r("Id")) = id)
        If row Is Nothing Then Throw New UnauthorizedAccessException()
        Using dlg As New EditorDialog("Revise assignment #" & id.ToString())
            Dim employee = dlg.EmployeeField("Employee / inspection subject", OperationsStore.Assignees(Session), CLng(row("EmployeeId")), False)
            ' A null AssignedSupervisorId becomes 0, which selects the None row in the picker.
            Dim supervisor = SupervisorPicker(dlg, employee, If(row.IsNull("AssignedSupervisorId"), 0L, CLng(row("AssignedSupervisorId"))))
            Dim title = dlg.TextField("Assignment title", CStr(row("Title"))) : title.MaxLength = 160
            Dim instructions = dlg.MultilineField("Assignment instructions", CStr(row("Instructions")), 4000)
            Dim deadline = dlg.DateField("New due date", Date.ParseExact(CStr(row("DueDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
            Dim priority = dlg.ChoiceField("Priority", OperationsStore.Priorities, CStr(row("Priority"))), reason = dlg.MultilineField("Reason for change", "", 4000)
            ' Category and attached form are not editable here. The dialog sends the Revision read
            ' when it opened, together with the reason text.
            dlg.Submit(Sub() OperationsStore.EditAssignment(Session, id, CInt(row("Revision")), CLng(employee.SelectedValue), SelectedSupervisor(supervisor), title.Text, instructions.Text, deadline.Value, priority.Text, reason.Text), "Save")
            If dlg.ShowDialog(Me) = DialogResult.OK Then ResumeWorkspace() : WorkforceToast.Show(FindForm(), "Assignment revised")
        End Using
    End Sub

    Private Sub OpenReadiness()
        ' Modal report window whose data is fetched by refresh on open, on Run report, and again
        ' before each export.
        Using host As New WorkforceForm With {.Text = "Workforce readiness report", .StartPosition = FormStartPosition.CenterScreen, .Size = New Size(1160, 720), .MinimumSize = New Size(660, 480), .BackColor = UiKit.Background}
            Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(12)}
            With layout.RowStyles : .Add(New RowStyle(SizeType.AutoSize)) : .Add(New RowStyle(SizeType.AutoSize)) : .Add(New RowStyle(SizeType.Percent, 100)) : End With
            Dim header = UiKit.FullHeading("Workforce readiness", "Published hours in selected range • open assignments • timesheet status at start date")
            header.Dock = DockStyle.Fill
            Dim toolbar = UiKit.Toolbar(DockStyle.Fill, Nothing), run = UiKit.Button("Run report", True, 115), exp = UiKit.Button("Export Excel", False, 125)
            Dim fromPicker As New WorkforceDatePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy", .Value = Date.Today, .Width = 120}
            ' The default range runs from today through today plus 13 days, fourteen days
            ' inclusive.
            Dim toPicker As New WorkforceDatePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy", .Value = Date.Today.AddDays(13), .Width = 120}
            toolbar.Controls.AddRange({UiKit.Label("From", 10, False, Nothing), fromPicker, UiKit.Label("Through", 10, False, Nothing), toPicker, run, exp})
            Dim table = UiKit.Table()
            ' .Date drops the time part of the picker values. The order of the two dates is not
            ' checked here.
            Dim refresh As Action = Sub() UiKit.ConfigureAutoTable(table, OperationsStore.Readiness(Session, fromPicker.Value.Date, toPicker.Value.Date))
            AddHandler run.Click, Sub()
                                      Try
                                          refresh()
                                      Catch ex As Exception
                                          UiKit.ErrorBox(ex)
                                      End Try
                                  End Sub
            AddHandler exp.Click, Sub()
                                      Try
                                          ' Refreshing first means the exported table always
                                          ' matches the current picker range.
                                          refresh()
                                          UiKit.ExportVisibleTable(table, "Readiness")
                                      Catch ex As Exception
                                          UiKit.ErrorBox(ex)
                                      End Try
                                  End Sub
            layout.Controls.Add(header, 0, 0) : layout.Controls.Add(toolbar, 0, 1) : layout.Controls.Add(UiKit.TableCard(table), 0, 2)
            ' The initial refresh runs outside any Try, so a failure here leaves OpenReadiness
            ' through an exception instead of an error box.
            host.Controls.Add(layout) : refresh() : host.ShowDialog(Me)
        End Using
    End Sub
    Private Sub OpenSelected()
        OpenAssignment(SelectedId("Id"))
    End Sub

    ''' <summary>
    ''' Loads a fresh copy of the row, then shows a modal detail window. Any nested action that sets
    ''' DialogResult OK closes it and reloads the page.
    ''' </summary>
    Friend Sub OpenAssignment(ByVal id As Long)
        Dim rows = OperationsStore.Tasks(Session), row = rows.AsEnumerable().FirstOrDefault(Function(r) CLng(r("Id")) = id)
        If row Is Nothing Then Throw New UnauthorizedAccessException("Assignment is unavailable.")
        Using host As New WorkforceForm With {.Text = "Assignment #" & id.ToString(), .StartPosition = FormStartPosition.CenterScreen, .Size = New Size(880, 660), .MinimumSize = New Size(580, 470), .BackColor = UiKit.Background}
            Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(12)}
            ' Rows: heading (auto), instructions (35%), form and history tabs (65%), action bar
            ' (auto).
            With layout.RowStyles : .Add(New RowStyle(SizeType.AutoSize)) : .Add(New RowStyle(SizeType.Percent, 35)) : .Add(New RowStyle(SizeType.Percent, 65)) : .Add(New RowStyle(SizeType.AutoSize)) : End With
            ' The subline shows DueDate as stored (yyyy-MM-dd), unlike the grid's reformatted
            ' date, and an empty supervisor reads "Unassigned".
            Dim heading As String = CStr(row("Title")), subline As String = CStr(row("Employee")) & "  •  " &
                CStr(row("Category")) & "  •  Supervisor: " &
                If(CStr(row("AssignedSupervisor")) = "", "Unassigned", CStr(row("AssignedSupervisor"))) & "  •  " &
                CStr(row("Status")) & "  •  Due " & CStr(row("DueDate"))
            Dim header = UiKit.FullHeading(heading, subline) : header.Dock = DockStyle.Fill
            Dim instructions As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill,
                                              .Text = CStr(row("Instructions")), .ScrollBars = ScrollBars.Vertical, .BackColor = Color.White, .Font = UiKit.F(11, False), .BorderStyle = BorderStyle.None}
            Dim history = UiKit.Table() : UiKit.ConfigureAutoTable(history, OperationsStore.History(Session, id))
            ' One row per form field, carrying its Id, saved Answer, FormName and Version.
            ' formRows(0) supplies the form name and version for the tab title and print title.
            Dim formRows = OperationsStore.TaskFields(Session, id).AsEnumerable().ToArray()
            Dim formFields = PersonnelFieldLayout.ReadFields(formRows)
            Dim formControls As New Dictionary(Of String, Control)(StringComparer.Ordinal)
            ' Snapshot of the current on-screen answers keyed by field id, trimmed. Print, draft
            ' save and workflow actions all read it.
            Dim collectValues As Func(Of Dictionary(Of String, String)) =
               Function() formControls.ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value.Text.Trim(), StringComparer.Ordinal)
            Dim formEditable = OperationsStore.CanEditForm(Session, row)
            Dim tabs As New WorkforceTabs With {.Dock = DockStyle.Fill}
            Dim historyTab As New TabPage("Activity history")
            historyTab.Controls.Add(UiKit.TableCard(history))
            ' The form tab is added only when fields exist, and before the history tab so it opens
            ' first.
            If formFields.Count > 0 Then
                Dim formTab As New TabPage(CStr(formRows(0)("FormName")) & " • v" & CStr(formRows(0)("Version")))
                Dim formHost As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = UiKit.Background},
                    formCanvas = PersonnelFieldCard.CreateCanvas(formFields)
                For Each field In formFields
                    ' First throws if a field has no matching row, so every parsed field must have
                    ' a row in formRows.
                    Dim fieldId = field.Id, existing = CStr(formRows.First(Function(r) CStr(r("Id")) = fieldId)("Answer"))
                    ' Asset-issue controls stay enabled even on a read-only form, because clicking
                    ' them opens the issue picker.
                    Dim page As New PersonnelFieldCard(field, existing, False) : page.AnswerControl.Enabled = formEditable OrElse field.Kind = "AssetIssue"
                    formControls.Add(fieldId, page.AnswerControl) : formCanvas.Controls.Add(page)
                    ' For vehicle inspections only the inspector can issue assets. The picker is
                    ' also limited to users who manage both operations and assets, to assignments
                    ' in an active state, and to fields with no answer yet.
                    If field.Kind = "AssetIssue" AndAlso (CStr(row("Category")) <> "Vehicle inspection" OrElse OperationsStore.IsInspector(Session, row)) Then
                        If OperationsStore.CanManage(Session) AndAlso AssetStore.CanManage(Session) AndAlso
                       {"Assigned", "In progress", "Awaiting review"}.Contains(CStr(row("Status"))) AndAlso existing = "" Then
                            Dim choices = field.Choices
                            AddHandler page.AnswerControl.Click, Sub(o, a)
                                                                     Try
                                                                         ' A non-empty result from the picker closes the
                                                                         ' window with OK so the page reloads. The Revision
                                                                         ' captured when the window opened is passed along
                                                                         ' with the field id.
                                                                         If AssetIssuePicker.Open(host, Session, CLng(row("EmployeeId")), choices,
                                                                             Function(assetId, revision, note) OperationsStore.IssueFormAsset(Session, id, CInt(row("Revision")), fieldId, assetId, revision, note), Nothing) <> "" Then host.DialogResult = DialogResult.OK
                                                                     Catch ex As Exception
                                                                         UiKit.ErrorBox(ex)
                                                                     End Try
                                                                 End Sub
                        End If
                    End If
                Next : formHost.Controls.Add(formCanvas) : formHost.AutoScrollMinSize = formCanvas.Size : formTab.Controls.Add(formHost) : tabs.TabPages.Add(formTab)
            End If : tabs.TabPages.Add(historyTab)
            Dim actionBar = UiKit.Toolbar(DockStyle.Fill, Nothing), choice = UiKit.Combo(185), apply = UiKit.Button("Apply action", True, 125), closing = UiKit.Button("Close", False, 90)
            ' Available actions come from the store for this row. With none, the combo stays empty
            ' and Apply does nothing.
            choice.Items.AddRange(OperationsStore.Actions(Session, row).Cast(Of Object).ToArray())
            If choice.Items.Count > 0 Then choice.SelectedIndex = 0
            actionBar.Controls.AddRange({UiKit.Label("Action", 10, True, Nothing), choice, apply, closing})
            If formFields.Count > 0 Then
                Dim print = UiKit.Button("Print form", False, 100)
                AddHandler print.Click, Sub()
                                            Try
                                                ' Saved signatures are printed only when every
                                                ' on-screen answer equals its saved answer and the
                                                ' revision is unchanged. If a field was edited,
                                                ' readback stays Nothing and the preview shows the
                                                ' unsaved values unsigned.
                                                Dim readback As Dictionary(Of String, SignatureStore.Mark) = Nothing
                                                Dim saved = formRows.ToDictionary(Function(r) CStr(r("Id")), Function(r) CStr(r("Answer")), StringComparer.Ordinal)
                                                Dim values = collectValues()
                                                If values.All(Function(pair) saved.ContainsKey(pair.Key) AndAlso saved(pair.Key) = pair.Value) Then
                                                    Dim current = OperationsStore.Tasks(Session).AsEnumerable().FirstOrDefault(Function(r) CLng(r("Id")) = id)
                                                    ' A revision change since opening stops the print,
                                                    ' so signatures are never paired with answers from
                                                    ' an older revision.
                                                    If current Is Nothing OrElse CInt(current("Revision")) <> CInt(row("Revision")) Then Throw New InvalidOperationException("Assignment changed. Reopen before printing.")
                                                    readback = SignatureStore.ForPrint(Session, "Operations", id, -1)
                                                End If
                                                FormPrintPreview.Show(host, CStr(formRows(0)("FormName")) & " | #" & id.ToString(), formFields, values, readback, {"Requester", "Submitter", "Reviewer"})
                                            Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                        End Sub
                actionBar.Controls.Add(print)
                If formEditable Then
                    Dim draft = UiKit.Button("Save form draft", True, 145)
                    AddHandler draft.Click, Sub()
                                                Try
                                                    ' The draft saves the current answers against the
                                                    ' opening Revision, then closes with OK to reload.
                                                    OperationsStore.SaveFormDraft(Session, id, CInt(row("Revision")), collectValues())
                                                    host.DialogResult = DialogResult.OK
                                                Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                            End Sub
                    actionBar.Controls.Add(draft)
                End If
            End If
            AddHandler closing.Click, Sub() host.Close()
            AddHandler apply.Click, Sub()
                                        Try
                                            If choice.SelectedItem Is Nothing Then Return
                                            Dim action = choice.Text
                                            Using dlg As New EditorDialog(action & " — assignment #" & id.ToString())
                                                ' The note text is sent to Change as the activity
                                                ' note for the chosen action.
                                                Dim restrictionLetter = dlg.MultilineField("Activity note / acknowledgment", "", 4000)
                                                ' Form answers go with the action only for "Submit
                                                ' for review" or "Complete inspection", and only
                                                ' when the form is editable; otherwise Nothing is
                                                ' passed.
                                                dlg.Submit(Sub() OperationsStore.Change(Session, id, CInt(row("Revision")), action, restrictionLetter.Text,
                                                        If({"Submit for review", "Complete inspection"}.Contains(action) AndAlso formEditable, collectValues(), Nothing)), "Confirm")
                                                ' Confirming the action closes the assignment window
                                                ' with OK, which triggers the reload below.
                                                If dlg.ShowDialog(host) = DialogResult.OK Then host.DialogResult = DialogResult.OK
                                            End Using
                                        Catch ex As Exception
                                            UiKit.ErrorBox(ex)
                                        End Try
                                    End Sub
            layout.Controls.Add(header, 0, 0) : layout.Controls.Add(UiKit.TableCard(instructions), 0, 1) : layout.Controls.Add(tabs, 0, 2) : layout.Controls.Add(actionBar, 0, 3)
            ' Only an OK result reloads the page and shows the toast; plain Close reloads nothing.
            host.Controls.Add(layout) : If host.ShowDialog(Me) = DialogResult.OK Then ResumeWorkspace() : WorkforceToast.Show(FindForm(), "Assignment updated")
        End Using
    End Sub

End Class
