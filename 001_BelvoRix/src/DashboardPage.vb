Public NotInheritable Class DashboardPage : Inherits UserControl
    Private ReadOnly session As UserSession
    Public Sub New(s As UserSession)
        session = s : BackColor = UiKit.Background
        ' The toolbar is created in the same Dim as the heading.
        Dim heading = UiKit.FullHeading("Workforce overview", "Selected cycle • employees within your permitted scope • saved records only"), toolbar = UiKit.Toolbar(DockStyle.Top, Nothing)
        periodBox = UiKit.Combo(260)
        Dim refresh = UiKit.Button("Refresh", False, 100)
        toolbar.Controls.AddRange({UiKit.Label("PAY PERIOD", 10, False, Nothing), periodBox, refresh})
        cards = New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 108, .AutoScroll = True, .WrapContents = False}
        tableGrid = UiKit.Table()
        Controls.Add(UiKit.TableCard(tableGrid))
        ' Controls are added from fill to top, so under docking order the heading ends up at the
        ' very top, followed by the toolbar and then the cards.
        Controls.Add(cards) : Controls.Add(toolbar) : Controls.Add(heading)
        periodBox.DisplayMember = "Name" : periodBox.ValueMember = "Id"
        Dim periods = StoreTime.PayPeriods(Nothing)
        periodBox.DataSource = periods
        ' Period bounds are compared with today as text, using an ordinal comparison. This orders
        ' them correctly only if both sides are in the same fixed-width, year-first form. If no
        ' period contains today, the combo keeps the selection it got from binding.
        Dim today = Database.Iso(Date.Today)
        For i = 0 To periods.Rows.Count - 1
            If String.CompareOrdinal(CStr(periods.Rows(i)("StartDate")), today) <= 0 AndAlso String.CompareOrdinal(CStr(periods.Rows(i)("EndDate")), today) >= 0 Then
                periodBox.SelectedIndex = i : Exit For
            End If
        Next
        ' The handlers are attached after the initial selection, so that selection does not
        ' trigger a reload; the explicit ReloadData call below loads the first view.
        AddHandler refresh.Click, Sub(sender, e) ReloadData()
        AddHandler periodBox.SelectedIndexChanged, Sub(sender, e) ReloadData()
        ReloadData()
    End Sub

    Friend Sub ResumeWorkspace()
        WorkspaceState.RefreshChoices(periodBox, StoreTime.PayPeriods(Nothing))
        ReloadData()
    End Sub
    Private Sub ReloadData()
        ' During data binding, SelectedValue can briefly be the row view instead of the Id, and
        ' then no load is attempted.
        If periodBox.SelectedValue Is Nothing OrElse TypeOf periodBox.SelectedValue Is DataRowView Then Return
        Try
            Dim payPeriodId = CLng(periodBox.SelectedValue), data As New DataTable
            For Each name As String In {"DSN", "Employee", "Division", "Status"} : data.Columns.Add(name) : Next
            For Each name As String In {"Worked", "Leave / other", "Coded", "Potential OT"} : data.Columns.Add(name, GetType(Decimal)) : Next
            For Each employee As DataRow In StoreTime.EmployeesFor(session, "").Rows
                ' Inactive employees get no row and are left out of every card total.
                If CInt(employee("Active")) = 0 Then Continue For
                Dim employeeId = CLng(employee("Id")), info = StoreTime.SheetInfo(session, employeeId, payPeriodId), rows = StoreTime.Rows(session, employeeId, payPeriodId)
                Dim worked = rows.Sum(Function(r) r.WorkedHours), allocated = rows.Sum(Function(r) r.WorkPlusLeave), split = PayrollReview.SplitTable(info, rows)
                Dim cyclePotentialOt = split.AsEnumerable().Sum(Function(r) CDec(r("Potential OT")))
                ' Leave / other is the allocated hours minus the worked hours; for example, 80
                ' allocated and 72 worked gives 8. A SheetId of 0 means no sheet exists yet, and
                ' the row shows "Not started".
                data.Rows.Add(CStr(employee("DSN")), CStr(employee("FullName")), CStr(employee("Division")), If(CLng(info("SheetId")) = 0, "Not started", SectionApproval.DisplayStatus(info)), worked, allocated - worked, allocated, cyclePotentialOt)
            Next
            UiKit.ConfigureAutoTable(tableGrid, data)
            ' Disposing a child also removes it from cards.Controls, so the count falls on each
            ' pass and the loop ends. The old cards are disposed, not only removed.
            While cards.Controls.Count > 0
                cards.Controls(0).Dispose()
            End While
            ' Every card is computed from the rows just built. "Awaiting review" counts only the
            ' three in-progress statuses, so "Not started" sheets are not included. Totals are
            ' formatted with "0.##", so 80.50 is shown as 80.5.
            cards.Controls.AddRange({
                UiKit.Card("Active employees", data.Rows.Count.ToString(), 165),
                UiKit.Card("Worked hours", data.AsEnumerable().Sum(Function(r) CDec(r("Worked"))).ToString("0.##"), 165),
                UiKit.Card("Awaiting review", data.AsEnumerable().Count(Function(r) {"Submitted", "SupervisorApproved", "CommandApproved"}.Contains(CStr(r("Status")))).ToString(), 165),
                UiKit.Card("Payroll approved", data.AsEnumerable().Count(Function(r) CStr(r("Status")) = "PayrollApproved").ToString(), 165),
                UiKit.Card("OT review only", data.AsEnumerable().Sum(Function(r) CDec(r("Potential OT"))).ToString("0.##"), 165)})
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub
End Class
