''' <summary>
''' Dialog with three modes: a correction when an existing row is passed, direct entry of approved
''' leave when opened from the scheduler, and otherwise a leave request sent for review. The
''' constructor's authorization checks and SendRequest's final `apply` decision both depend on this
''' mode.
''' </summary>
Friend NotInheritable Class LeaveRequestEditor
    Inherits WorkforceForm

    Private ReadOnly session As UserSession
    ''' <summary>
    ''' When set, the employee combo holds only a display name and is not bound. The balance lookup
    ''' and the save use this id instead of the combo's value.
    ''' </summary>
    Private ReadOnly fixedEmployee As Long?
    Private ReadOnly schedulerEntry As Boolean
    Private ReadOnly emp, category, payKind As ComboBox
    Private ReadOnly startDate, endDate As DateTimePicker
    Private ReadOnly hours As NumericUpDown
    Private ReadOnly note As TextBox
    Private ReadOnly total, balance, policy As Label
    ''' <summary>
    ''' Rebuilt by RefreshBalance. It stays Nothing when no employee is resolved or the lookup
    ''' throws, and RefreshTotal then reports the balance as unavailable.
    ''' </summary>
    Private balanceRows As DataTable
    ''' <summary>
    ''' Non-null only in correction mode. The code reads its Status, StartDate, EndDate, PayKind,
    ''' Reason, HoursPerDay, Note and Category columns.
    ''' </summary>
    Private ReadOnly editRow As DataRow
    ''' <summary>
    ''' Not ReadOnly because it is created only in correction mode. It stays Nothing otherwise, and
    ''' only the correction branch of SendRequest reads it.
    ''' </summary>
    Private correction As TextBox

    ''' <summary>
    ''' `d` is the suggested start date. For new requests it is raised to today, because assigning a
    ''' Value below the picker's MinDate throws.
    ''' </summary>
    Public Sub New(s As UserSession, d As Date,
                   Optional onlyEmployee As Long? = Nothing,
                   Optional fromScheduler As Boolean = False,
                   Optional existing As DataRow = Nothing)
        session = s : fixedEmployee = onlyEmployee : schedulerEntry = fromScheduler : editRow = existing
        Text = If(editRow Is Nothing, "Request time off", "Edit time-off request")
        StartPosition = FormStartPosition.CenterParent : ClientSize = New Size(720, 800) : FormBorderStyle = FormBorderStyle.Sizable : MinimumSize = New Size(640, 570) : MaximizeBox = True : MinimizeBox = False : BackColor = UiKit.Background

        Dim holder As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(22, 14, 12, 8), .AutoScroll = True}

        Dim head As New Panel With {.Dock = DockStyle.Top, .Height = 80, .BackColor = UiKit.Dark, .Padding = New Padding(18, 8, 8, 8)}
        Dim ht = UiKit.Label(If(editRow IsNot Nothing, "Edit time-off request", If(schedulerEntry, "Enter approved time off", "Request time off")), 20, True, Color.White)
        ht.Dock = DockStyle.Top
        Dim hs = UiKit.Label(If(editRow IsNot Nothing, "CORRECTION  •  " & CStr(editRow("Status")).ToUpperInvariant(), If(schedulerEntry, "SCHEDULE  •  DIRECT SUPERVISOR APPROVAL", "LEAVE REQUEST  •  SUPERVISOR REVIEW")), 9, True, Color.FromArgb(230, 216, 248))
        hs.Dock = DockStyle.Top
        ' Docked controls fill their edge in reverse order of addition, so `ht`, added last, sits
        ' above the subtitle `hs`.
        head.Controls.Add(hs) : head.Controls.Add(ht)

        holder.Controls.Add(UiKit.Label("01  •  Employee and leave type", 13, True, UiKit.Green))
        holder.Controls.Add(UiKit.Label("Employee", 9, True, Nothing))
        emp = UiKit.Combo(510) : Dim employees = WorkforceStore.LeaveEmployees(s, "", False)
        ' Each mode has its own check. A correction needs a leave corrector, a self-service
        ' request must be for the signed-in employee, and scheduler entry needs approval rights
        ' for that employee.
        If fixedEmployee.HasValue Then
            If editRow IsNot Nothing AndAlso Not WorkforceStore.CanCorrectLeave(s, fixedEmployee.Value) Then Throw New UnauthorizedAccessException("An authorized leave reviewer is required.")
            If editRow Is Nothing AndAlso Not fromScheduler AndAlso (Not s.EmployeeId.HasValue OrElse s.EmployeeId.Value <> fixedEmployee.Value) Then Throw New UnauthorizedAccessException("The request must use your own employee account.")
            If fromScheduler AndAlso Not WorkforceStore.CanEnterApprovedLeave(s, fixedEmployee.Value) Then Throw New UnauthorizedAccessException("Direct leave entry requires an authorized reviewer for another employee.")
            ' Clone copies only the table's columns. ImportRow then copies the matching row, so
            ' `mine` holds exactly the employees with this id.
            Dim mine = employees.Clone()
            For Each row As DataRow In employees.Rows
                If CLng(row("Id")) = fixedEmployee.Value Then mine.ImportRow(row)
            Next
            ' Exactly one match is required, so a missing employee and a duplicated id both stop
            ' the form from opening.
            If mine.Rows.Count <> 1 Then Throw New InvalidOperationException("Your account is not linked to an active employee record. Contact HR.")
            ' Only the name string is added, so SelectedValue stays Nothing. This is why later
            ' code branches on fixedEmployee first.
            emp.Items.Add(Convert.ToString(mine.Rows(0)("FullName")))
            If emp.Items.Count > 0 Then emp.SelectedIndex = 0
            emp.Enabled = False
        Else
            ' Until ValueMember takes effect, SelectedValue can be a DataRowView. RefreshBalance
            ' and SendRequest therefore reject that type rather than casting it.
            emp.DisplayMember = "FullName" : emp.ValueMember = "Id" : emp.DataSource = employees
        End If
        holder.Controls.Add(emp)

        holder.Controls.Add(UiKit.Label("Category", 9, True, Nothing))
        payKind = UiKit.Combo(510) : payKind.Items.AddRange({"Paid", "Unpaid"}) : payKind.SelectedIndex = 0
        holder.Controls.Add(payKind)

        holder.Controls.Add(UiKit.Label("Leave category", 9, True, Nothing))
        category = UiKit.Combo(510) : holder.Controls.Add(category)
        ' Attached before the first LoadCategories call. The second payKind handler added below
        ' runs after this one, so the totals refresh only once the category list has been
        ' reloaded.
        AddHandler payKind.SelectedIndexChanged, Sub() LoadCategories()
        LoadCategories()

        holder.Controls.Add(UiKit.Label("02  •  Request details", 13, True, UiKit.Green))
        holder.Controls.Add(UiKit.Label("Request explanation (required)", 9, True, Nothing))
        note = UiKit.Input("Reason and any relevant details", 510) : note.Multiline = True : note.Height = 65 : note.MaxLength = 2000 : holder.Controls.Add(note)
        holder.Controls.Add(UiKit.Label("Start date                             End date (inclusive)", 9, True, Nothing))
        Dim dateRow As New FlowLayoutPanel With {.Width = 444, .Height = 36, .WrapContents = False}
        startDate = New WorkforceDatePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy", .Width = 210, .MinDate = Date.Today, .Value = If(d < Date.Today, Date.Today, d)}
        ' The end date starts on the start date, which gives a one-day request.
        endDate = New WorkforceDatePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy", .Width = 210, .MinDate = Date.Today, .Value = startDate.Value}
        If editRow IsNot Nothing Then
            ' Lowers MinDate so stored past dates can be loaded without throwing. The stored
            ' strings must match yyyy-MM-dd exactly, or ParseExact throws and the form never
            ' opens.
            startDate.MinDate = New Date(1900, 1, 1) : endDate.MinDate = startDate.MinDate
            ' This runs before the startDate ValueChanged handler is attached, so the end date is
            ' not pushed forward here. It is set from the row on the next line instead.
            startDate.Value = Date.ParseExact(CStr(editRow("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            endDate.Value = Date.ParseExact(CStr(editRow("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        End If
        dateRow.Controls.AddRange({startDate, endDate}) : holder.Controls.Add(dateRow)

        holder.Controls.Add(UiKit.Label("Hours per calendar day", 9, True, Nothing))
        hours = New NumericUpDown With {.Width = 120, .Minimum = 0.25D, .Maximum = 24, .DecimalPlaces = 2, .Increment = 0.25D, .Value = 8}
        Dim hoursRow As New FlowLayoutPanel With {.Width = 515, .Height = 44, .WrapContents = False}
        hoursRow.Controls.Add(hours)
        For Each value As Decimal In {4D, 8D, 10D, 12D}
            ' Each quick-pick button's handler captures its own value, so the 4h button always
            ' sets 4.
            Dim hourChoice = value
            Dim choice = UiKit.Button(hourChoice.ToString() & "h", False, 65)
            AddHandler choice.Click, Sub() hours.Value = hourChoice
            hoursRow.Controls.Add(choice)
        Next
        holder.Controls.Add(hoursRow)
        If editRow IsNot Nothing Then
            ' Setting the pay kind fires LoadCategories, which rebuilds the category list. The
            ' stored Reason is therefore added after that, and only if the rebuilt list lacks it,
            ' so the selection below succeeds.
            payKind.SelectedItem = CStr(editRow("PayKind"))
            Dim existingCategory = CStr(editRow("Reason"))
            If Not category.Items.Contains(existingCategory) Then category.Items.Add(existingCategory)
            category.SelectedItem = existingCategory
            ' Lowered so stored hours below 0.25 can be assigned without Value throwing. A stored
            ' value above 24 would still throw.
            hours.Minimum = 0.01D
            hours.Value = CDec(editRow("HoursPerDay"))
            note.Text = CStr(editRow("Note"))
            holder.Controls.Add(UiKit.Label("Reason for correction (required; recorded in audit history)", 9, True, Nothing))
            correction = UiKit.Input("Explain what was corrected", 510) : correction.Multiline = True : correction.Height = 56 : correction.MaxLength = 2000 : holder.Controls.Add(correction)
        End If

        Dim sum As New WorkforceSurface With {.Width = 590, .Height = 145, .BackColor = Color.FromArgb(229, 245, 237), .Padding = New Padding(10)}
        Dim sumBox As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .BackColor = sum.BackColor}
        sumBox.Controls.Add(UiKit.Label("03  •  Request summary", 12, True, Color.FromArgb(23, 103, 74)))
        total = UiKit.Label("", 12, True, UiKit.Forest) : sumBox.Controls.Add(total)
        balance = UiKit.Label("", 10, True, UiKit.Forest) : sumBox.Controls.Add(balance)
        policy = UiKit.Label("", 9, False, UiKit.Muted) : sumBox.Controls.Add(policy)
        sum.Controls.Add(sumBox) : holder.Controls.Add(sum)
        holder.Controls.Add(UiKit.Label(If(editRow Is Nothing, "Calendar days include weekends. Paid balances are estimates, not approval." & vbCrLf & "Submitted requests stay in your history. Only you or an explicitly authorized" & vbCrLf & "administrator may cancel eligible requests. Posted leave requires reconciliation.", "The original employee and request ID stay unchanged. Posted leave requires HR reconciliation."), 9, False, UiKit.Muted))

        ' These refresh handlers are attached only after all fields are filled, so setup does not
        ' trigger them. The single RefreshBalance at the end of the constructor does the first
        ' calculation.
        AddHandler emp.SelectedValueChanged, Sub() RefreshBalance()
        AddHandler category.SelectedIndexChanged, Sub() RefreshTotal()
        AddHandler payKind.SelectedIndexChanged, Sub() RefreshTotal()

        Dim send = UiKit.Button(If(editRow IsNot Nothing, "Save correction", If(schedulerEntry, "Save approved time off", "Submit for approval")), True, 220)
        AddHandler send.Click, AddressOf SendRequest
        ' Keeps the end date from falling before the start date when the start moves. Moving the
        ' end date earlier directly is not blocked, and RefreshTotal then shows 0 days.
        AddHandler startDate.ValueChanged, Sub()
                                               If endDate.Value < startDate.Value Then endDate.Value = startDate.Value
                                               RefreshTotal()
                                           End Sub
        AddHandler endDate.ValueChanged, Sub() RefreshTotal()
        AddHandler hours.ValueChanged, Sub() RefreshTotal()
        Dim footer = UiKit.Toolbar(DockStyle.Bottom, Nothing)
        Dim cancel = UiKit.Button("Cancel", False, 100) : cancel.DialogResult = DialogResult.Cancel
        footer.Controls.AddRange({send, cancel})
        ' Because docking runs in reverse order of addition, head takes the top, footer takes the
        ' bottom and holder fills the remaining space.
        Controls.Add(holder) : Controls.Add(footer) : Controls.Add(head) : AcceptButton = send : CancelButton = cancel
        RefreshBalance()
    End Sub

    ''' <summary>
    ''' Always lists the seven base categories and appends four extra choices only for Unpaid.
    ''' Clearing the list drops any stored category that was added for a correction.
    ''' </summary>
    Private Sub LoadCategories()
        category.Items.Clear()
        category.Items.AddRange({"Vacation", "Sick", "Holiday", "Personal", "Comp", "Corps", "Bereavement"})
        If payKind.Text = "Unpaid" Then category.Items.AddRange({"Jury duty", "Personal medical emergency", "Family medical emergency", "Other"})
        If category.Items.Count > 0 Then category.SelectedIndex = 0
    End Sub

    Private Sub RefreshTotal()
        ' Counts both dates inclusively. For example, the 3rd to the 5th is 2 + 1 = 3 days, and at
        ' 8 h that gives 24 hours. A negative span is clamped to 0.
        Dim days = Math.Max(0D, CDec((endDate.Value.Date - startDate.Value.Date).TotalDays) + 1D)
        Dim totalHours = days * hours.Value
        total.Text = $"{days:0} calendar day(s)  ×  {hours.Value:0.##} h  =  {totalHours:0.##} hours"
        If editRow IsNot Nothing Then
            balance.Text = "Correction preview • existing leave is not deducted again here."
        ElseIf payKind.Text = "Unpaid" Then
            balance.Text = "Unpaid request • no paid leave balance deducted"
        Else
            ' Takes the first balance row whose Category equals the selected category's text. A
            ' Nothing table takes the unavailable branch.
            Dim available = balanceRows?.AsEnumerable().FirstOrDefault(Function(r) CStr(r("Category")) = category.Text)
            If available Is Nothing Then
                balance.Text = "Current balance unavailable for this category/account"
            Else
                Dim availableHours = CDec(available("Available"))
                ' With 40 h available and a 24 h request, this shows 16 h remaining. The result
                ' can go negative because nothing here blocks an overdraw.
                balance.Text = $"Available today: {availableHours:0.##} h  •  Estimated remaining: {availableHours - totalHours:0.##} h"
            End If
        End If
        ' The 91-day message replaces the mode message whenever the span is longer. It is only
        ' displayed here and is not enforced in this method.
        policy.Text = If(days > 91D, "Maximum request length: 91 days.",
            If(editRow IsNot Nothing, "Existing status is preserved; posted or locked dates require reconciliation.",
            If(schedulerEntry, "Approved on save • existing shift conflicts must be resolved first.", "Pending until reviewed • future accruals and other requests not included.")))
    End Sub

    ''' <summary>
    ''' Clears the old balances first, so a failed lookup cannot leave another employee's figures on
    ''' screen. Errors are swallowed, and the summary then shows the balance as unavailable.
    ''' </summary>
    Private Sub RefreshBalance()
        balanceRows = Nothing
        Try
            If fixedEmployee.HasValue Then
                balanceRows = StoreHR.Balances(session, fixedEmployee.Value, Date.MinValue)
            ElseIf emp.SelectedValue IsNot Nothing AndAlso Not TypeOf emp.SelectedValue Is DataRowView Then
                balanceRows = StoreHR.Balances(session, CLng(emp.SelectedValue), Date.MinValue)
            End If
        Catch
        End Try
        RefreshTotal()
    End Sub

    Private Sub SendRequest(sender As Object, e As EventArgs)
        Try
            If editRow IsNot Nothing Then
                If category.SelectedIndex < 0 Then Throw New ArgumentException("Select a leave category.")
                Dim editedType = category.Text
                ' If the category and pay kind are unchanged, the row's original Category value is
                ' kept. Otherwise the new type maps to itself when it is a base category, or to
                ' "Personal"; for example, "Jury duty" becomes "Personal".
                Dim editedReason = If(editedType = CStr(editRow("Reason")) AndAlso payKind.Text = CStr(editRow("PayKind")), CStr(editRow("Category")),
                    If({"Vacation", "Sick", "Holiday", "Personal", "Comp", "Corps", "Bereavement"}.Contains(editedType), editedType, "Personal"))
                ' The row itself is passed along with the correction reason. `correction` always
                ' exists in this mode, and the employee does not change.
                WorkforceStore.CorrectLeave(session, editRow, editedReason, startDate.Value, endDate.Value, hours.Value, note.Text, payKind.Text, editedType, correction.Text)
                UiKit.Notify("Time-off request corrected.")
                ' Return skips the new-request path entirely.
                DialogResult = DialogResult.OK : Return
            End If
            If fixedEmployee.HasValue Then
                ' Repeats the constructor's own-account check at save time for self-service
                ' requests.
                If Not schedulerEntry AndAlso (Not session.EmployeeId.HasValue OrElse session.EmployeeId.Value <> fixedEmployee.Value) Then Throw New UnauthorizedAccessException("The request must use your own employee account.")
            ElseIf emp.SelectedValue Is Nothing OrElse TypeOf emp.SelectedValue Is DataRowView Then
                Throw New ArgumentException("Select an employee.")
            End If
            If category.SelectedIndex < 0 Then Throw New ArgumentException("Select a leave category.")
            Dim leaveType = category.Text
            ' `leaveType` keeps the exact text chosen, while `reason` is narrowed to a base
            ' category using the same mapping as corrections.
            Dim reason = If({"Vacation", "Sick", "Holiday", "Personal", "Comp", "Corps", "Bereavement"}.Contains(leaveType), leaveType, "Personal")
            ' If() on the nullable uses fixedEmployee when it has a value. Otherwise it casts the
            ' combo value, which was checked above to be a non-null value that is not a
            ' DataRowView.
            Dim employeeId = If(fixedEmployee, CLng(emp.SelectedValue))
            ' Leave is approved on save only when the session holds approval rights and the
            ' request is either scheduler entry or for an employee picked from the list. A fixed
            ' self-service request stays pending even for an authorized user.
            Dim apply = WorkforceStore.CanEnterApprovedLeave(session, employeeId) AndAlso (schedulerEntry OrElse Not fixedEmployee.HasValue)
            ' Impact is fetched in every mode but used only when `apply` is true.
            Dim impact = WorkforceStore.LeaveImpact(session, employeeId, startDate.Value, endDate.Value)
            Dim fingerprint As String = Nothing
            If apply Then
                Dim removed = impact.AsEnumerable().
                    Select(Function(x) $"{x("StartAt")} – {x("EndAt")} {x("Label")} ({x("Source")})").ToArray()
                ' Asks for confirmation only when shifts would be removed, with No as the default
                ' button. Declining returns without saving and leaves the dialog open.
                If removed.Length > 0 AndAlso MessageBox.Show(Me,
                    "Approval removes these entire scheduled shifts. Check coverage and leave balance before confirming." & vbCrLf & String.Join(vbCrLf, removed),
                    "Review schedule impact", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
                ' A key derived from the confirmed impact is sent with the request. It stays
                ' Nothing for pending requests.
                fingerprint = WorkforceStore.LeaveImpactKey(impact)
            End If
            WorkforceStore.Request(session, employeeId, reason, startDate.Value, endDate.Value, hours.Value, note.Text, payKind.Text, leaveType, apply, fingerprint)
            UiKit.Notify(If(apply, "Time off entered and approved.", "Time-off request submitted for review.")) : DialogResult = DialogResult.OK
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub
End Class
