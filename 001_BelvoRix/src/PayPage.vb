''' <summary>
''' Preserves both current and historical pay rates. A new rate is an append-only
''' dated record; prior rates are never overwritten so pay history remains defensible.
''' </summary>
Public NotInheritable Class PayPage
    Inherits UserControl

    ''' <summary>
    ''' Session for this page; every StoreTime/StoreHR call and the EditPay permission check receive
    ''' it.
    ''' </summary>
    Private ReadOnly s As UserSession
    Private ReadOnly employee As ComboBox
    Private ReadOnly grid As DataGridView
    Private ReadOnly indicator As Label

    ''' <summary>
    ''' Builds the layout, loads the employee list, then shows the first employee's rates. The table
    ''' card is added first and the heading last; WinForms docks the last-added control first, so
    ''' the heading, toolbar, indicator and bottom bar take their edges before the table card is
    ''' laid out in the space that remains.
    ''' </summary>
    Public Sub New(session As UserSession)
        s = session : BackColor = UiKit.Background

        Dim heading = UiKit.FullHeading("Pay History", "Historical and current pay rates are retained as dated, append-only records")
        Dim toolbar = UiKit.Toolbar(DockStyle.Top, Nothing) : Dim bar = UiKit.Toolbar(DockStyle.Bottom, Nothing)
        bar.Controls.Add(UiKit.Label("PAY HISTORY ACTIONS", 9, True, UiKit.Muted))
        toolbar.Controls.Add(UiKit.Label("EMPLOYEE", 9, True, UiKit.Muted))
        employee = UiKit.Combo(290) : toolbar.Controls.Add(employee)
        Dim refresh = UiKit.Button("Refresh", False, 110) : toolbar.Controls.Add(refresh)
        Dim export = UiKit.Button("Export pay history", False, 145) : bar.Controls.Add(export)
        AddHandler export.Click,
            Sub()
                Try
                    UiKit.ExportVisibleTable(grid, "PayHistory")
                Catch ex As Exception
                    UiKit.ErrorBox(ex)
                End Try
            End Sub

        AddHandler refresh.Click, Sub() Reload()
        ' Only users allowed EditPay get the button that records a rate; refresh and export are
        ' there for everyone.
        If Access.Can(s, "EditPay") Then
            Dim add = UiKit.Button("+ Record new pay rate", True, 190) : bar.Controls.Add(add)
            AddHandler add.Click, Sub() AddPay()
        End If

        indicator = UiKit.Label("", 11, True, UiKit.Forest)
        indicator.Dock = DockStyle.Top : indicator.Height = 54 : indicator.AutoSize = False : indicator.Padding = New Padding(12, 13, 0, 0)
        grid = UiKit.Table() : grid.AutoGenerateColumns = True : grid.ReadOnly = True : grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Shading is worked out again each time a row is painted, so it follows the bound data
        ' after every Reload.
        AddHandler grid.RowPrePaint, AddressOf ShadeOldRates
        Controls.Add(UiKit.TableCard(grid)) : Controls.Add(bar) : Controls.Add(indicator) : Controls.Add(toolbar) : Controls.Add(heading)

        Dim employees = StoreTime.AllEmployeesForHR(s)
        ' A computed column joins the fields for display. For example, DSN 123, Ann Lee, Active 0
        ' gives "123  |  Ann Lee [Inactive]".
        employees.Columns.Add("DisplayName", GetType(String), "DSN + '  |  ' + FirstName + ' ' + LastName + IIF(Active=0, ' [Inactive]', '')")
        employee.DataSource = employees : employee.DisplayMember = "DisplayName" : employee.ValueMember = "Id"
        ' The handler is attached only after binding, so setting DataSource does not call Reload
        ' while ValueMember is still unset; the explicit Reload below does the first load.
        AddHandler employee.SelectedIndexChanged, Sub() Reload()
        Reload()
    End Sub

    ''' <summary>
    ''' Rebuilds the employee table with the same DisplayName column as the constructor, because the
    ''' combo's DisplayMember depends on that column.
    ''' </summary>
    Friend Sub ResumeWorkspace()
        Dim employees = StoreTime.AllEmployeesForHR(s)
        employees.Columns.Add("DisplayName", GetType(String), "DSN + '  |  ' + FirstName + ' ' + LastName + IIF(Active=0, ' [Inactive]', '')")
        WorkspaceState.RefreshChoices(employee, employees)
        Reload()
    End Sub

    ''' <summary>
    ''' Returns 0 when nothing is selected or when SelectedValue is still the bound DataRowView,
    ''' which happens before ValueMember is set. Callers treat 0 as "no employee" and do nothing.
    ''' </summary>
    Private Function SelectedEmployee() As Long
        Return If(employee.SelectedValue Is Nothing OrElse TypeOf employee.SelectedValue Is DataRowView, CLng(0), CLng(employee.SelectedValue))
    End Function

    Private Sub Reload()
        If SelectedEmployee() = 0 Then Return
        Try
            Dim rows = StoreHR.PayRows(s, SelectedEmployee())
            UiKit.ConfigureAutoTable(grid, rows)
            ' Each of these columns must be in the PayRows result; the indexer is used without a
            ' Contains check.
            For Each name As String In {"Amount", "PreviousRate", "RateChange"}
                grid.Columns(name).DefaultCellStyle.Format = "C2"
            Next
            ' Effective dates are compared as strings, ordinally, against Database.Iso(today). The
            ' result is the first row, in the order returned, that is not dated after today.
            Dim current = rows.AsEnumerable().FirstOrDefault(Function(r) String.Compare(CStr(r("EffectiveDate")), Database.Iso(Date.Today), StringComparison.Ordinal) <= 0)
            ' Three cases: no rows; rows that are all future-dated; or a summary built from the
            ' row found above.
            indicator.Text = If(rows.Rows.Count = 0, "No pay rates have been entered for this employee.",
                If(current Is Nothing, "Rates exist, but all effective dates are in the future.",
                   "CURRENT RATE: " & CStr(current("PayType")) & "  " & CDec(current("Amount")).ToString("C2") &
                   "   •   Effective " & CStr(current("EffectiveDate")) & "   •   Prior rates are preserved below."))
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets a row's colours against the latest effective date that is not after today. That row
    ''' gets forest text on mint, future rows get forest text on pale amber, and older rows get
    ''' muted text on light grey. Example: with rows dated last year, last month and next month,
    ''' last month is mint and last year is grey.
    ''' </summary>
    Private Sub ShadeOldRates(sender As Object, e As DataGridViewRowPrePaintEventArgs)
        ' Skips the header index, a table without EffectiveDate, and empty cells.
        If e.RowIndex < 0 OrElse Not grid.Columns.Contains("EffectiveDate") OrElse grid.Rows(e.RowIndex).Cells("EffectiveDate").Value Is Nothing Then Return
        ' latest starts as the empty string, so any real date beats it. If every row is in the
        ' future, latest stays empty and no row is shaded mint.
        Dim value = CStr(grid.Rows(e.RowIndex).Cells("EffectiveDate").Value), source = TryCast(grid.DataSource, DataTable), latest = ""
        If source IsNot Nothing Then
            For Each r As DataRow In source.Rows
                Dim effective = CStr(r("EffectiveDate"))
                ' Scans the whole bound table, so the mint row does not depend on the order of the
                ' rows.
                If String.Compare(effective, Database.Iso(Date.Today), StringComparison.Ordinal) <= 0 AndAlso effective > latest Then latest = effective
            Next
        End If
        Dim future = String.CompareOrdinal(value, Database.Iso(Date.Today)) > 0
        grid.Rows(e.RowIndex).DefaultCellStyle.ForeColor = If(value = latest OrElse future, UiKit.Forest, UiKit.Muted)
        grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = If(value = latest, UiKit.Mint, If(future, Color.FromArgb(255, 246, 221), Color.FromArgb(245, 245, 245)))
    End Sub

    ''' <summary>
    ''' Records a new dated rate through StoreHR.AddPayRate; this page never edits or deletes an
    ''' existing row.
    ''' </summary>
    Private Sub AddPay()
        If SelectedEmployee() = 0 Then Return
        Using d As New EditorDialog("Record effective pay rate")
            Dim effective = d.DateField("Effective date", Date.Today), kind = d.ChoiceField("Pay type", {"Hourly", "Salary"}, ""),
                rate = d.NumberField("Rate (hourly amount or annual salary)", 0D, False), reason = d.TextField("Reason / personnel action authorization", "")
            ' The lambda reads the dialog fields and SelectedEmployee() when it runs, not when it
            ' is registered.
            d.Submit(Sub() StoreHR.AddPayRate(s, SelectedEmployee(), effective.Value.Date, CStr(kind.SelectedItem), rate.Value, reason.Text), "Record pay rate")
            ' The grid is reloaded only when the dialog returns OK.
            If d.ShowDialog() = DialogResult.OK Then Reload()
        End Using
    End Sub
End Class

''' <summary>
''' Inventory forms are stored as append-only field rules. Core fields retain
''' their original keys; added fields create new, independent history keys; text
''' choices are replaced as a whole so historical labels remain defensible.
''' </summary>
Friend NotInheritable Class InventoryCategoryDesigner
    Inherits UserControl

    ''' <summary>
    ''' The grid is created when the field is initialised, so it exists before the constructor
    ''' builds the layout.
    ''' </summary>
    Private ReadOnly session As UserSession, category As String, grid As DataGridView = UiKit.Table()

    Public Sub New(s As UserSession, name As String)
        session = s : category = name : Dock = DockStyle.Fill : BackColor = UiKit.Background
        Dim bar = UiKit.Toolbar(DockStyle.Bottom, Nothing)
        ' names and actions are parallel arrays: "Reset override" runs RemoveSelected. Reordering
        ' only one of them wires buttons to the wrong handlers. Only index 0 gets the primary
        ' style.
        Dim names = {"Edit selected", "Add form field", "Add audit question", "Reset override", "Refresh"}
        Dim actions As Action() = {AddressOf EditSelected, AddressOf AddCustom, AddressOf AddAudit, AddressOf RemoveSelected, AddressOf Reload}
        For index = 0 To names.Length - 1
            ' A copy local to each pass is needed because a VB For variable is shared by lambdas,
            ' so they would otherwise all see its final value.
            Dim action = actions(index)
            Dim button = UiKit.Button(names(index), index = 0, 160)
            AddHandler button.Click, Sub(o, a) Run(action)
            bar.Controls.Add(button)
        Next
        Controls.Add(UiKit.TableCard(grid)) : Controls.Add(bar)
        Controls.Add(UiKit.FullHeading(category & " • form designer", "Core fields retain their data keys and validations. Text choices use | separators. Audit questions are saved with each audit."))
        ' Double-clicking the header row (index -1) is ignored.
        AddHandler grid.CellDoubleClick, Sub(o, a) If a.RowIndex >= 0 Then Run(AddressOf EditSelected)
        Reload()
    End Sub

    ''' <summary>
    ''' Every action goes through here, so the exceptions thrown by Selected, EditSelected and
    ''' RemoveSelected reach the user as error boxes.
    ''' </summary>
    Private Sub Run(action As Action)
        Try : action() : Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub

    ''' <summary>
    ''' Builds an unbound table of core, custom, protected audit and custom audit rows. The hidden
    ''' Kind column decides what EditSelected and RemoveSelected allow.
    ''' </summary>
    Private Sub Reload()
        Dim rules = InventoryFormRules.Read(session, category), rows As New DataTable
        For Each column In {"Key", "Section", "Field label", "Control", "Choices", "Enabled", "Kind"} : rows.Columns.Add(column) : Next
        ' Vehicles drop SerialNumber and add AssetStore.FleetFields; other categories use
        ' CommonKeys only.
        Dim keys = InventoryFormRules.CommonKeys.Where(Function(x) category <> "Vehicles" OrElse x <> "SerialNumber").Concat(If(category = "Vehicles", AssetStore.FleetFields, {}))
        For Each key In keys
            ' Condition falls back to a built-in choice list; other core keys default to no
            ' choices.
            Dim options = InventoryFormRules.Choices(rules, key, If(key = "Condition", "New|Excellent|Good|Fair|Poor|Damaged|Unserviceable", ""))
            rows.Rows.Add(key, "Core inventory", InventoryFormRules.Caption(rules, key, key), If(options <> "", "Dropdown", If(IsChoiceEditable(key), "Text", "Protected control")), options, "Yes", "Core")
        Next
        For Each field As DataRow In InventoryPolicy.FieldsForAdmin(session).Rows
            ' A category "*" field is shared with every category except Vehicles.
            If CStr(field("Category")) = category OrElse (CStr(field("Category")) = "*" AndAlso category <> "Vehicles") Then
                Dim key = "custom:" & CStr(field("Id")), options = InventoryFormRules.Choices(rules, key, "")
                ' Kind takes the custom field's own type, so EditSelected enables choices only for
                ' a custom field whose type is Text.
                rows.Rows.Add(key, If(CStr(field("Category")) = "*", "Shared custom field", "Custom inventory"), CStr(field("Label")), If(options <> "", "Dropdown", CStr(field("Kind"))), options, If(CInt(field("Active")) = 1, "Yes", "No"), CStr(field("Kind")))
            End If
        Next
        ' These four rows are fixed; the Kind value "Protected" blocks both editing and resetting.
        rows.Rows.Add("physical", "Protected audit", "Physically located item; tag and serial verified", "Checkbox", "", "Yes", "Protected")
        rows.Rows.Add("custody", "Protected audit", "Confirmed assigned custodian, location and condition", "Checkbox", "", "Yes", "Protected")
        rows.Rows.Add("result", "Protected audit", "Audit result", "Dropdown", "Discrepancy|Verified", "Yes", "Protected")
        rows.Rows.Add("notes", "Protected audit", "Findings / discrepancies", "Text", "", "Yes", "Protected")
        ' Custom audit questions exist only as rules whose key starts with "audit:".
        For Each rule As DataRow In rules.Rows
            Dim key = CStr(rule("FieldKey")), choices = CStr(rule("Choices"))
            If key.StartsWith("audit:", StringComparison.Ordinal) Then _
                rows.Rows.Add(key, "Custom audit", CStr(rule("Label")), If(choices = "", "Text", "Dropdown"), choices, "Yes", "Audit")
        Next
        ' Key and Kind are hidden but stay on the bound rows, where Selected reads them.
        UiKit.ConfigureAutoTable(grid, rows) : grid.Columns("Key").Visible = False : grid.Columns("Kind").Visible = False
    End Sub

    ''' <summary>
    ''' Core keys whose dropdown choices administrators may change.
    ''' </summary>
    Private Shared Function IsChoiceEditable(key As String) As Boolean
        Return {"Manufacturer", "Model", "Condition", "Location", "TrimLevel", "VehicleColor", "InsuranceCarrier",
                "FuelType", "Drivetrain", "Vendor", "AccountingCode"}.Contains(key)
    End Function

    ''' <summary>
    ''' Throws when no row is current; Run turns that into an error box.
    ''' </summary>
    Private Function Selected() As DataRow
        If grid.CurrentRow Is Nothing Then Throw New ArgumentException("Select a field.")
        Return DirectCast(grid.CurrentRow.DataBoundItem, DataRowView).Row
    End Function

    Private Sub EditSelected()
        Dim row = Selected(), key = CStr(row("Key")), kind = CStr(row("Kind"))
        If kind = "Protected" Then Throw New InvalidOperationException("Required audit checks cannot be removed or changed.")
        Using d As New EditorDialog("Configure field")
            Dim label = d.TextField("Display label", CStr(row("Field label")))
            ' Custom field labels are shown but locked; the unchanged text is still passed to
            ' SaveRule.
            If key.StartsWith("custom:", StringComparison.Ordinal) Then label.Enabled = False
            Dim choices = d.TextField("Dropdown choices separated by | (blank = normal control)", CStr(row("Choices")))
            ' Example: a custom Number field has Kind "Number", so its choices box is disabled.
            choices.Enabled = kind = "Audit" OrElse kind = "Text" OrElse IsChoiceEditable(key)
            ' When choices are disabled, an empty string is saved whatever the box shows.
            d.Submit(Sub() InventoryFormRules.SaveRule(session, category, key, label.Text, If(choices.Enabled, choices.Text, ""), False), "Save")
            If d.ShowDialog(Me) = DialogResult.OK Then Reload()
        End Using
    End Sub

    Private Sub AddCustom()
        Using d As New EditorDialog("Add category field")
            Dim label = d.TextField("Field label", ""), kind = d.ChoiceField("Field type", {"Text", "Number", "Date", "Yes / No"}, "")
            ' Id 0 and the current category are passed to InventoryPolicy.SaveField; Reload shows
            ' the field after OK.
            d.Submit(Sub() InventoryPolicy.SaveField(session, 0, category, label.Text, kind.Text, True), "Save")
            If d.ShowDialog(Me) = DialogResult.OK Then Reload()
        End Using
    End Sub

    Private Sub AddAudit()
        Using d As New EditorDialog("Add required audit question")
            Dim label = d.TextField("Question", ""), choices = d.TextField("Optional dropdown choices separated by |", "")
            ' A fresh GUID, written as 32 hex digits without hyphens, gives each question its own
            ' key; Reload finds it by the "audit:" prefix.
            d.Submit(Sub() InventoryFormRules.SaveRule(session, category, "audit:" & Guid.NewGuid().ToString("N"), label.Text, choices.Text, False), "Save")
            If d.ShowDialog(Me) = DialogResult.OK Then Reload()
        End Using
    End Sub

    Private Sub RemoveSelected()
        Dim row = Selected(), key = CStr(row("Key"))
        If CStr(row("Kind")) = "Protected" Then Throw New InvalidOperationException("Protected audit field.")
        ' Button2 (No) is the default button, so pressing Enter does not reset anything.
        If MessageBox.Show("Reset this override or remove this custom audit question? Prior records remain unchanged.",
            "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            ' Uses the same SaveRule call as editing, but with empty choices and True as the last
            ' argument.
            InventoryFormRules.SaveRule(session, category, key, CStr(row("Field label")), "", True) : Reload()
        End If
    End Sub
End Class
