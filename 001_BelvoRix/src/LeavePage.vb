Imports System.Globalization

Public NotInheritable Class LeavePage
    Inherits UserControl
    ''' <summary>
    ''' Session passed to every StoreHR and StoreTime call and to each Access.Can check, so every
    ''' read and write runs as this user.
    ''' </summary>
    Private ReadOnly s As UserSession
    Private ReadOnly employee, categoryFilter As ComboBox
    Private ReadOnly balances, ledger, pendingGrid As DataGridView
    Private ReadOnly asOf As DateTimePicker
    Private ReadOnly balanceCards As FlowLayoutPanel
    Private ReadOnly ledgerSearch As TextBox
    Private ReadOnly ledgerCount, pendingLabel As Label
    ''' <summary>
    ''' Unfiltered ledger from the last Reload; FilterLedger rebuilds the grid from it, so changing
    ''' the search text or category never goes back to the store.
    ''' </summary>
    Private ledgerData As DataTable

    Public Sub New(session As UserSession)
        s = session
        BackColor = UiKit.Background
        Dim heading = UiKit.FullHeading("Employee benefits", "Available hours, future credits and leave use, and benefit history in one place. All amounts are in hours.")
        Dim mainTools = UiKit.Toolbar(DockStyle.Top, Nothing)
        Dim secondary = UiKit.Toolbar(DockStyle.Bottom, Nothing)
        secondary.Controls.Add(UiKit.Label("BENEFIT RECORDS", 9, True, UiKit.Muted))
        mainTools.Controls.Add(UiKit.Label("EMPLOYEE", 9, True, UiKit.Muted))
        employee = UiKit.Combo(235)
        mainTools.Controls.Add(employee)
        asOf = New WorkforceDatePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy", .Value = Date.Today, .Width = 120, .Margin = New Padding(5, 8, 5, 5)}
        mainTools.Controls.Add(UiKit.Label("AS OF", 9, True, UiKit.Muted))
        mainTools.Controls.Add(asOf)
        Dim refreshButton = UiKit.Button("Refresh", False, 95)
        mainTools.Controls.Add(refreshButton)
        Dim exportBalances = UiKit.Button("Export balances", False, 140)
        secondary.Controls.Add(exportBalances)
        ' Exports what the balances grid shows; a failure is reported in an error box and does not
        ' escape the click handler.
        AddHandler exportBalances.Click, Sub()
                                             Try
                                                 UiKit.ExportVisibleTable(balances, "LeaveBalances")
                                             Catch ex As Exception
                                                 UiKit.ErrorBox(ex)
                                             End Try
                                         End Sub
        AddHandler refreshButton.Click, Sub() Reload()
        ' Changing the as-of date reloads everything, because Available is computed by the store
        ' for that date.
        AddHandler asOf.ValueChanged, Sub() Reload()
        ' Without EditHR none of the add, adjust or baseline buttons are created, so the page
        ' stays read-only for that user.
        If Access.Can(s, "EditHR") Then
            Dim addCredit = UiKit.Button("+ Add benefit hours", True, 182)
            mainTools.Controls.Add(addCredit)
            AddHandler addCredit.Click, Sub() AddBenefits()
            Dim adjustButton = UiKit.Button("Deduct / correct", False, 145)
            secondary.Controls.Add(adjustButton)
            AddHandler adjustButton.Click, Sub() Adjust()
            Dim baseline = UiKit.Button("Set opening balance", False, 170)
            secondary.Controls.Add(baseline)
            AddHandler baseline.Click, Sub() SetBaseline()
        End If
        ' With WrapContents off and AutoScroll on, the balance cards stay in one horizontal row
        ' that scrolls when there are more categories than fit.
        balanceCards = New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 108, .WrapContents = False, .AutoScroll = True, .Padding = New Padding(5, 6, 0, 0), .BackColor = UiKit.Background}
        Dim tabs = New WorkforceTabs With {.Dock = DockStyle.Fill, .Font = UiKit.F(10, True)}
        Dim balanceTab As New TabPage("Balances") With {.BackColor = Color.White}
        balances = UiKit.Table()
        balanceTab.Controls.Add(UiKit.TableCard(balances))
        Dim ledgerTab As New TabPage("Activity history") With {.BackColor = Color.White}
        ledger = UiKit.Table()
        ledgerTab.Controls.Add(UiKit.TableCard(ledger))
        Dim ledgerFilters = UiKit.Toolbar(DockStyle.Top, Nothing)
        categoryFilter = UiKit.Combo(145)
        categoryFilter.Items.Add("All categories")
        ' Categories is a field initializer, so it is already filled when the constructor body
        ' runs; the filter gets "All categories" at index 0 and then one entry per category.
        categoryFilter.Items.AddRange(Categories.Cast(Of Object).ToArray())
        categoryFilter.SelectedIndex = 0
        ledgerSearch = UiKit.Input("Search notes / source", 230)
        ledgerCount = UiKit.Label("", 9, True, UiKit.Muted)
        Dim exportLedger = UiKit.Button("Export ledger", False, 130)
        AddHandler exportLedger.Click, Sub()
                                           Try
                                               UiKit.ExportVisibleTable(ledger, "LeaveLedger")
                                           Catch ex As Exception
                                               UiKit.ErrorBox(ex)
                                           End Try
                                       End Sub
        ledgerFilters.Controls.AddRange({categoryFilter, ledgerSearch, exportLedger, ledgerCount})
        If Access.Can(s, "EditHR") Then
            Dim voidBenefit = UiKit.Button("Void selected", False, 140)
            ledgerFilters.Controls.Add(voidBenefit)
            AddHandler voidBenefit.Click, Sub() VoidSelectedBenefit()
        End If
        ledgerTab.Controls.Add(ledgerFilters)
        ' Both filters call FilterLedger, which works only on the cached ledgerData and returns
        ' early until the first Reload has filled it.
        AddHandler categoryFilter.SelectedIndexChanged, Sub() FilterLedger()
        AddHandler ledgerSearch.TextChanged, Sub() FilterLedger()
        Dim pendingTab As New TabPage("Scheduled leave") With {.BackColor = Color.White}
        pendingGrid = UiKit.Table()
        Dim pendingTools = UiKit.Toolbar(DockStyle.Top, Nothing)
        pendingLabel = UiKit.Label("", 9, True, UiKit.Muted)
        pendingTools.Controls.Add(pendingLabel)
        If Access.Can(s, "EditHR") Then
            Dim cancel = UiKit.Button("Void pending event", False, 165)
            Dim scheduleRangeButton = UiKit.Button("+ Schedule date range", True, 190)
            pendingTools.Controls.Add(scheduleRangeButton)
            AddHandler scheduleRangeButton.Click, Sub() ScheduleRange()
            Dim processDue = UiKit.Button("Process due now", False, 150)
            pendingTools.Controls.Add(cancel)
            pendingTools.Controls.Add(processDue)
            AddHandler cancel.Click, Sub() CancelCredit()
            AddHandler processDue.Click, Sub()
                                             Try
                                                 ' Processes due schedules, shows the store's
                                                 ' message, then reloads so newly posted hours appear
                                                 ' in balances and the ledger.
                                                 UiKit.Notify(StoreHR.ApplyDueSchedules(s.Id, False))
                                                 Reload()
                                             Catch ex As Exception
                                                 UiKit.ErrorBox(ex)
                                             End Try
                                         End Sub
        End If
        pendingTab.Controls.Add(UiKit.TableCard(pendingGrid))
        pendingTab.Controls.Add(pendingTools)
        tabs.TabPages.AddRange({balanceTab, pendingTab, ledgerTab})
        Dim note As New Label With {.Text = "Available hours are posted ledger balances as of the selected date. Pending credits are not included until processed. Opening balances are historical snapshots.", .Height = 49, .Dock = DockStyle.Bottom, .BackColor = UiKit.Mint, .Font = UiKit.F(9, False), .ForeColor = UiKit.Forest, .Padding = New Padding(15, 14, 0, 3)}
        ' WinForms docks controls in reverse order of adding, so heading (added last) sits at the
        ' very top with mainTools and balanceCards below it, note is at the very bottom with
        ' secondary above it, and tabs, added first, fills the space left in the middle.
        Controls.Add(tabs)
        Controls.Add(secondary)
        Controls.Add(note)
        Controls.Add(balanceCards)
        Controls.Add(mainTools)
        Controls.Add(heading)
        Dim emps = StoreTime.AllEmployeesForHR(s)
        ' Computed DataColumn expression: a row with DSN "D1", first and last names, and Active =
        ' 0 shows as "D1  |  First Last [Inactive]"; active employees get no suffix.
        emps.Columns.Add("DisplayName", GetType(String), "DSN + '  |  ' + FirstName + ' ' + LastName + IIF(Active=0, ' [Inactive]', '')")
        employee.DisplayMember = "DisplayName"
        employee.ValueMember = "Id"
        employee.DataSource = emps
        ' The handler is attached after DataSource is set, so binding the list does not trigger
        ' Reload; the explicit call below does the first load.
        AddHandler employee.SelectedIndexChanged, Sub() Reload()
        Reload()
    End Sub

    Friend Sub ResumeWorkspace()
        ' Rebuilds the employee list with the same DisplayName column as the constructor, so the
        ' combo keeps showing the same text after RefreshChoices.
        Dim emps = StoreTime.AllEmployeesForHR(s)
        emps.Columns.Add("DisplayName", GetType(String), "DSN + '  |  ' + FirstName + ' ' + LastName + IIF(Active=0, ' [Inactive]', '')")
        WorkspaceState.RefreshChoices(employee, emps)
        Reload()
    End Sub

    Private Function CurrentEmployee() As Long
        ' Returns 0 when nothing is selected or when SelectedValue is still a DataRowView rather
        ' than the Id column value; every caller treats 0 as "no employee" and stops.
        Return If(employee.SelectedValue Is Nothing OrElse TypeOf employee.SelectedValue Is DataRowView, 0, CLng(employee.SelectedValue))
    End Function

    Private ReadOnly Categories() As String = {"Vacation", "Holiday", "Sick", "Personal", "Comp", "Corps", "Bereavement", "Military Leave", "Other"}

    ''' <summary>
    ''' Fills, in order, the balance grid (merged with pending credits), the scheduled grid and its
    ''' label, the balance cards and the ledger. All of it sits in one Try, so an error partway
    ''' through leaves earlier parts refreshed and later parts showing the previous employee.
    ''' </summary>
    Private Sub Reload()
        If CurrentEmployee() = 0 Then Return
        Try
            ' Time of day is dropped so the store is asked for balances as of the whole selected
            ' date.
            Dim b = StoreHR.Balances(s, CurrentEmployee(), asOf.Value.Date)
            ' Pending credits are authorized benefits that have not been
            ' posted to the ledger yet; join the schedules to the balance
            ' rows so the operator sees both values together.
            Dim pending = StoreHR.EmployeeCreditQueue(s, CurrentEmployee())
            b.Columns.Add("PendingCredits", GetType(Decimal))
            b.Columns.Add("NextCredit", GetType(String))
            For Each balanceRow As DataRow In b.Rows
                Dim category As String = CStr(balanceRow("Category"))
                ' Matches pending rows to a balance row by exact category text; a category with no
                ' pending rows sums to 0 and shows "—" as the next date.
                Dim credits = pending.AsEnumerable().Where(Function(r) CStr(r("Category")) = category).ToList()
                ' Example: Vacation pending rows of 8 and 4 hours give PendingCredits 12, and
                ' NextCredit takes the EffectiveDate of the first matching row in the order
                ' EmployeeCreditQueue returned them.
                balanceRow("PendingCredits") = credits.Sum(Function(r) CDec(r("Hours")))
                balanceRow("NextCredit") = If(credits.Count = 0, "—", CStr(credits(0)("EffectiveDate")))
            Next
            UiKit.ConfigureAutoTable(pendingGrid, StoreHR.ScheduleList(s, CurrentEmployee()))
            ' Hides the internal columns by name; if ScheduleList lacks one of them, the indexer
            ' yields Nothing and the resulting exception ends up in Reload's error box.
            pendingGrid.Columns("Id").Visible = False
            pendingGrid.Columns("DSN").Visible = False
            pendingGrid.Columns("Employee").Visible = False
            pendingGrid.Columns("EffectiveDate").HeaderText = "Effective date"
            pendingGrid.Columns("Hours").DefaultCellStyle.Format = "0.00"
            ' The ":0.##" format drops trailing zeros, so totals of 12.5 and 16 show as "12.5" and
            ' "16".
            pendingLabel.Text = $"{pending.Rows.Count} pending credit(s) • {pending.AsEnumerable().Sum(Function(r) CDec(r("Hours"))):0.##} hours not yet posted"
            UiKit.ConfigureAutoTable(balances, b)
            balances.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            ' Only numeric columns get two-decimal, right-aligned formatting; this depends on
            ' Balances returning these column names, with PendingCredits added above.
            For Each col In {"Opening", "EarnedOrAdjusted", "Used", "Available", "PendingCredits"}
                balances.Columns(col).DefaultCellStyle.Format = "0.00"
                balances.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            Next
            balances.Columns("EarnedOrAdjusted").HeaderText = "Earned / adjusted"
            balances.Columns("EffectiveFrom").HeaderText = "Baseline date"
            balances.Columns("Available").HeaderText = "Available as of date"
            balances.Columns("PendingCredits").HeaderText = "Pending credits (h)"
            balances.Columns("NextCredit").HeaderText = "Next credit date"
            balances.Columns("Available").DefaultCellStyle.BackColor = UiKit.Mint
            For Each r As DataGridViewRow In balances.Rows
                ' Negative availability, such as -4 after using more than was earned, is drawn in
                ' red; the cards below use the same below-zero test.
                If CDec(r.Cells("Available").Value) < 0 Then r.Cells("Available").Style.ForeColor = Color.Firebrick
            Next
            ' Disposing a control removes it from its parent, so the count falls each pass and the
            ' loop empties the panel before new cards are added.
            Do While balanceCards.Controls.Count > 0 : balanceCards.Controls(0).Dispose() : Loop
            For Each row As DataRow In b.Rows
                Dim label = CStr(row("Category"))
                Dim available = CDec(row("Available"))
                Dim card = UiKit.Card($"{label} available", $"{available:0.00} h", 170)
                ' A negative balance gets a pink card so an overdrawn category stands out in the
                ' row.
                If available < 0 Then card.BackColor = Color.FromArgb(253, 228, 227)
                balanceCards.Controls.Add(card)
            Next
            ledgerData = StoreHR.LeaveLedger(s, CurrentEmployee())
            FilterLedger()
        Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub

    Private Sub FilterLedger()
        If ledgerData Is Nothing Then Return
        Dim search = ledgerSearch.Text.Trim()
        Dim category = CStr(categoryFilter.SelectedItem)
        ' Clone copies only the schema, and ImportRow copies matching rows into that new table, so
        ' filtering never changes the cached ledgerData.
        Dim filtered = ledgerData.Clone()
        For Each row As DataRow In ledgerData.Rows
            ' The category combo and free-text box are deliberately applied
            ' together, so an operator can narrow by type and phrase.
            If category <> "All categories" AndAlso CStr(row("Category")) <> category Then Continue For
            ' Searches every column value, converted with the current culture and ignoring case,
            ' so "8" matches a delta of 8.00 as well as any date or note containing an 8.
            If search <> "" AndAlso Not row.ItemArray.Any(Function(v) Convert.ToString(v, CultureInfo.CurrentCulture).IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0) Then Continue For
            filtered.ImportRow(row)
        Next
        UiKit.ConfigureAutoTable(ledger, filtered)
        ' Example: 3 rows pass the filters out of 20 loaded, giving "3 of 20 recent entries".
        ledgerCount.Text = $"{filtered.Rows.Count} of {ledgerData.Rows.Count} recent entries"
        ledger.Columns("Id").Visible = False
        ' Three-part format: 8 shows as "+8.00", -4 as "-4.00", zero as "0.00".
        ledger.Columns("HoursDelta").DefaultCellStyle.Format = "+0.00;-0.00;0.00"
        ledger.Columns("VoidReason").HeaderText = "Void reason"
        ledger.Columns("VoidedUtc").HeaderText = "Voided (UTC)"
        ledger.Columns("EffectiveDate").HeaderText = "Effective date"
        For Each r As DataGridViewRow In ledger.Rows
            ' Each row is first colored by sign, green for credits and red for debits; voided rows
            ' then have the whole row greyed, overriding that color.
            r.Cells("HoursDelta").Style.ForeColor = If(CDec(r.Cells("HoursDelta").Value) < 0, Color.Firebrick, Color.SeaGreen)
            If CStr(r.Cells("Status").Value) = "Voided" Then
                r.DefaultCellStyle.BackColor = Color.FromArgb(250, 228, 233)
                r.DefaultCellStyle.ForeColor = UiKit.Muted
                r.Cells("HoursDelta").Style.ForeColor = UiKit.Muted
            End If
        Next
    End Sub

    Public Sub RefreshBenefits()
        Reload()
    End Sub

    Private Sub VoidSelectedBenefit()
        ' Works on the ledger's current row and needs a selected employee, because VoidBenefit is
        ' called with both the employee and the row Id.
        If ledger.CurrentRow Is Nothing OrElse CurrentEmployee() = 0 Then Return
        Dim rowId = CLng(ledger.CurrentRow.Cells("Id").Value)
        If CStr(ledger.CurrentRow.Cells("Status").Value) = "Voided" Then
            UiKit.Notify("This benefit transaction is already voided.")
            Return
        End If
        Dim sourceType = CStr(ledger.CurrentRow.Cells("SourceType").Value)
        ' Only HR adjustments and scheduled credits can be voided here; any other source, such as
        ' usage posted from a timesheet, is sent back to its origin.
        If Not {"HRAdjustment", "ScheduledCredit"}.Contains(sourceType) Then
            UiKit.Notify("Correct this usage on its original timesheet.")
            Return
        End If
        Dim reason = UiKit.Prompt("Reason for voiding the selected benefit transaction (its hours will be removed from balances):", "Void benefit transaction", "")
        ' A blank or whitespace-only reason stops the void, so every void sent to the store has a
        ' stated reason.
        If String.IsNullOrWhiteSpace(reason) Then Return
        Try
            StoreHR.VoidBenefit(s, CurrentEmployee(), rowId, reason)
            Reload()
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Sub CancelCredit()
        ' Cancels by schedule Id alone; the selected employee is not checked here because the row
        ' already comes from that employee's ScheduleList.
        If pendingGrid.CurrentRow Is Nothing Then Return
        Dim id = CLng(pendingGrid.CurrentRow.Cells("Id").Value)
        Dim reason = UiKit.Prompt("Reason for cancelling this scheduled event:", "Cancel scheduled event", "")
        If String.IsNullOrWhiteSpace(reason) Then Return
        Try
            StoreHR.CancelSchedule(s, id, reason)
            Reload()
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Sub ScheduleRange()
        If CurrentEmployee() = 0 OrElse Not Access.Can(s, "EditHR") Then Return
        ' Builds one schedule entry per date in the range. Everything runs inside the Submit
        ' callback, and the page reloads only when the dialog closes with OK.
        Using dlg As New EditorDialog("Schedule future leave or credit")
            Dim cat = dlg.ChoiceField("Leave category", {"Vacation", "Holiday", "Sick", "Personal", "Comp", "Corps", "Bereavement", "Military Leave", "Other"}, "")
            Dim kind = dlg.ChoiceField("Event type", {"Credit", "Use"}, "Credit")
            Dim effective = dlg.DateField("Effective date", Date.Today.AddDays(1))
            Dim lastDate = dlg.DateField("Last date (same date for one day)", Date.Today.AddDays(1))
            Dim hours = dlg.NumberField("Hours each date", 8, False)
            Dim skipWeekends = dlg.CheckField("Exclude Saturdays and Sundays", False)
            Dim noteField = dlg.TextField("Documented reason / approval", "")
            dlg.Submit(Sub()
                           Dim first = effective.Value.Date
                           Dim last = lastDate.Value.Date
                           ' Days between the dates may be 0 to 90, so at most 91 dates are
                           ' scheduled; a last date before the first is rejected before anything
                           ' is saved.
                           If last < first OrElse (last - first).TotalDays > 90 Then Throw New ArgumentException("Select a range of 1–91 days.")
                           Dim emp = CurrentEmployee()
                           Dim created As Integer
                           Dim d As Date = first
                           While d <= last
                               ' DayOfWeek.Sunday has the value 0, so this skips both weekend days
                               ' only when the box is ticked. Example: Friday through Monday with
                               ' the box ticked schedules Friday and Monday, two entries each of
                               ' the given hours.
                               If Not skipWeekends.Checked OrElse (d.DayOfWeek <> DayOfWeek.Saturday AndAlso CInt(d.DayOfWeek) <> 0) Then
                                   StoreHR.ScheduleLeave(s, emp, CStr(cat.SelectedItem), d, hours.Value, CStr(kind.SelectedItem), noteField.Text)
                                   created += 1
                               End If
                               d = d.AddDays(1)
                           End While
                           ' A range made only of weekend days, with the box ticked, makes no
                           ' ScheduleLeave calls and is reported as an error instead of succeeding
                           ' silently.
                           If created = 0 Then Throw New ArgumentException("No dates were selected after filtering weekends.")
                       End Sub, "Save schedule")
            If dlg.ShowDialog() = DialogResult.OK Then Reload()
        End Using
    End Sub

    Private Sub AddBenefits()
        If CurrentEmployee() = 0 OrElse Not Access.Can(s, "EditHR") Then Return
        Try
            ' The combo's display text is passed along with the Id so the dialog can show which
            ' employee it is crediting.
            Using dlg As New BenefitCreditDialog(s, CurrentEmployee(), employee.Text)
                If dlg.ShowDialog(Me) = DialogResult.OK Then Reload()
            End Using
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Posts one signed adjustment through the Submit callback; as the field label says, positive
    ''' hours credit the category and negative hours debit it.
    ''' </summary>
    Private Sub Adjust()
        If CurrentEmployee() = 0 Then Return
        Using dlg As New EditorDialog("Post documented leave adjustment")
            Dim cat = dlg.ChoiceField("Leave type", Categories, "")
            Dim d = dlg.DateField("Effective date (today or earlier)", Date.MinValue)
            Dim hours = dlg.NumberField("Hours (+ credit / − debit)", 8, True)
            Dim reason = dlg.TextField("Reason / authorizing document", "")
            ' CurrentEmployee is read when Submit runs, not when the dialog opens; the modal
            ' dialog keeps the selection from changing in between.
            dlg.Submit(Sub() StoreHR.AdjustLeave(s, CurrentEmployee(), CStr(cat.SelectedItem), d.Value.Date, hours.Value, reason.Text), "Post adjustment")
            If dlg.ShowDialog() = DialogResult.OK Then Reload()
        End Using
    End Sub

    ''' <summary>
    ''' Records an opening balance for one category from the given date; the page note describes
    ''' these values as historical snapshots.
    ''' </summary>
    Private Sub SetBaseline()
        If CurrentEmployee() = 0 Then Return
        Using dlg As New EditorDialog("Set leave opening balance")
            Dim cat = dlg.ChoiceField("Leave category", Categories, "")
            Dim d = dlg.DateField("Balance effective from", Date.Today)
            Dim bal = dlg.NumberField("Available balance at baseline date", 0, False)
            Dim reason = dlg.TextField("Required explanation / verified HR source", "")
            ' The entered balance is sent as the available amount on the baseline date, and the
            ' page reloads only on OK so the grids show the new opening value.
            dlg.Submit(Sub() StoreHR.SetOpeningBalance(s, CurrentEmployee(), CStr(cat.SelectedItem), d.Value.Date, bal.Value, reason.Text), "Set baseline")
            If dlg.ShowDialog() = DialogResult.OK Then Reload()
        End Using
    End Sub

End Class
