Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Globalization
''' <summary>
''' Shows agency inventory as a filtered grid. Matching items can be collapsed into summary rows,
''' and every change runs through a dialog that calls AssetStore and then reloads. ResumeWorkspace
''' keeps the full row set in `all` and refills the filter choices; ApplyFilters then rebuilds the
''' visible table, status counts, button states and cost totals from that cached set. Actions
''' re-read the selected row through SelectedAsset and pass its Id and Revision to the store. Page
''' state is shared across these steps: activeStatus picks the status view, grouped says whether
''' rows are collapsed, and groupCategory/groupName pin one opened group. Secondary toolbar buttons
''' stay hidden and are offered again through the More menu.
''' </summary>
Friend NotInheritable Class AssetPage : Inherits GridPage
    ''' <summary>
    ''' Index 0 of each filter combo holds an "All …" caption, so ApplyFilters treats only
    ''' SelectedIndex &gt; 0 as an active filter.
    ''' </summary>
    Private ReadOnly divisionFilter, categoryFilter, stateFilter As ComboBox, metrics As Label, locationFilter, conditionFilter, auditFilter, assigneeFilter As ComboBox
    Private ReadOnly statusBar As FlowLayoutPanel, nameSearch As TextBox
    ''' <summary>
    ''' Keys are the exact status view names that StatusMatches receives; ApplyFilters rewrites only
    ''' the button text with counts, so the keys must stay unchanged.
    ''' </summary>
    Private ReadOnly statusButtons As New Dictionary(Of String, Button)(StringComparer.Ordinal)
    ''' <summary>
    ''' Must equal one of the statusButtons keys for a button to show as active; the default view
    ''' shows every status except Deleted.
    ''' </summary>
    Private activeStatus As String = "All active / historical"
    ''' <summary>
    ''' Full asset table from the last ResumeWorkspace; ApplyFilters exits while it is Nothing, so
    ''' handlers that fire before the first load do nothing.
    ''' </summary>
    Private all As DataTable
    Private ReadOnly groupedToggle As New CheckBox With {.Text = "Group matching items", .Checked = True, .AutoSize = True, .Margin = New Padding(8, 10, 8, 4)}
    Private ReadOnly groupLabel As Label = UiKit.Label("", 9, True, UiKit.Muted)
    ''' <summary>
    ''' Buttons that act on one asset; ApplyFilters disables them in grouped mode because a grid row
    ''' then summarises a whole group.
    ''' </summary>
    Private ReadOnly individualActions As New List(Of Button)
    Private openGroupButton, photoButton, registerMatchingButton As Button
    ''' <summary>
    ''' Keys of the opened group; when groupName is empty no group restriction applies. OpenGroup
    ''' sets them, and a category change, ClearGroup, ResetFilters and re-enabling grouping clear
    ''' them.
    ''' </summary>
    Private groupCategory As String = "", groupName As String = ""
    ''' <summary>
    ''' Buttons hidden from the toolbar; ShowMore reads each one's Tag as an Action, skips those
    ''' without one, and lists the rest in the More menu.
    ''' </summary>
    Private ReadOnly secondary As New List(Of Button)
    Private moreButton, categoryAuditButton As Button
    Private ReadOnly custodyActionsMenu As New ContextMenuStrip, moreActionsMenu As New ContextMenuStrip
    Private custodyButton As Button
    ''' <summary>
    ''' Set on every ApplyFilters pass from the group toggle; it is never true in the vehicle view.
    ''' </summary>
    Private grouped As Boolean = False
    Private registerAssetButton, registerVehicleButton, editButton, issueButton, assignButton, returnButton, detailsButton, equipmentButton As Button
    ''' <summary>
    ''' Builds the filter, status and action controls and wires their handlers first, then loads
    ''' data through ResumeWorkspace as the last step.
    ''' </summary>
    Public Sub New(s As UserSession)
        MyBase.New(s, "Inventory & Assets", "Agency inventory & fleet • equipment, vehicle insurance, costs, assignments and history")
        UiKit.StyleMenu(custodyActionsMenu) : UiKit.StyleMenu(moreActionsMenu)
        ' The two context menus are never added to Controls, so they are disposed explicitly when
        ' the page is disposed.
        AddHandler Me.Disposed, Sub(o, e)
                                    custodyActionsMenu.Dispose()
                                    moreActionsMenu.Dispose()
                                End Sub
        divisionFilter = UiKit.Combo(145) : categoryFilter = UiKit.Combo(160)
        stateFilter = UiKit.Combo(125) : metrics = UiKit.Label("", 10, True, UiKit.Forest)
        locationFilter = UiKit.Combo(160) : conditionFilter = UiKit.Combo(135) : auditFilter = UiKit.Combo(150) : assigneeFilter = UiKit.Combo(160) : stateFilter.Visible = False
        nameSearch = UiKit.Input("Item name only...", 160) : Filters.Controls.AddRange({nameSearch, divisionFilter, categoryFilter, locationFilter, conditionFilter, assigneeFilter, auditFilter, groupedToggle, groupLabel, metrics})
        AddHandler nameSearch.TextChanged, Sub() ApplyFilters()
        ' Turning grouping back on drops any opened group, so the grouped view again lists every
        ' group instead of one.
        AddHandler groupedToggle.CheckedChanged, Sub()
                                                     If groupedToggle.Checked Then groupCategory = "" : groupName = ""
                                                     ApplyFilters()
                                                 End Sub
        statusBar = UiKit.Toolbar(DockStyle.Top, Nothing)
        statusBar.Controls.Add(UiKit.Label("STATUS VIEWS", 9, True, UiKit.Muted))
        ' The Deleted view is offered only to users who may delete; for everyone else deleted rows
        ' stay out of sight because the default view excludes them.
        For Each status In {"All active / historical", "Available", "Assigned", "Damaged", "Missing", "Maintenance", "Disposed", "Retired", "Deleted"}
            If status = "Deleted" AndAlso Not InventoryPolicy.CanDelete(s) Then Continue For
            ' c is a per-iteration copy captured by the click handler, so each button sets its own
            ' view name; the "All" button is wider to fit its count.
            Dim c = status : Dim b = UiKit.Button(c, c = activeStatus, If(c.StartsWith("All"), 170, 128)) : statusButtons.Add(c, b) : statusBar.Controls.Add(b)
            AddHandler b.Click, Sub()
                                    activeStatus = c
                                    ApplyFilters()
                                End Sub
        Next
        ' Moves the status bar to the filter row's z-order position, which decides where the two
        ' top-docked rows stack relative to each other.
        Controls.Add(statusBar) : Controls.SetChildIndex(statusBar, Controls.GetChildIndex(Filters))
        For Each f In {locationFilter, conditionFilter, auditFilter, assigneeFilter}
            AddHandler f.SelectedIndexChanged, Sub() ApplyFilters()
        Next
        ' Management buttons exist only for users who can manage; otherwise these fields stay
        ' Nothing, which is why ApplyFilters checks registerAssetButton before touching them.
        If AssetStore.CanManage(s) Then
            registerAssetButton = AddAction("Register asset", Sub() EditAsset(False), True, 135)
            registerVehicleButton = AddAction("Register vehicle", Sub() EditAsset(False, True), True, 145)
            ' SelectedAsset runs at click time, so the copied item is whatever row is selected
            ' then, and it throws if that asset is gone.
            registerMatchingButton = AddAction("Register another like selected", Sub() EditAsset(False, False, SelectedAsset()), False, 220)
            editButton = AddAction("Edit asset", Sub() EditAsset(True), False, 120)
            issueButton = AddAction("Issue to employee", AddressOf IssueSelected, True, 150)
            assignButton = AddAction("Assign to vehicle", AddressOf AssignVehicle, True, 150)
            returnButton = AddAction("Return asset", AddressOf ReturnSelected, False, 130)
            ' Status, custom-field and delete actions act on one asset, so they join
            ' individualActions and are disabled in grouped mode.
            individualActions.AddRange({editButton, issueButton, assignButton, returnButton, AddAction("Change status", AddressOf ChangeStatus, False, 130), AddAction("Custom fields", AddressOf EditCustom, False, 130)})
            If InventoryPolicy.CanDelete(s) Then individualActions.Add(AddAction("Delete / restore", AddressOf DeleteRestore, False, 145))
        End If
        ' Both buttons switch views only through the category combo; its change handler clears the
        ' group, refreshes status options and refilters. Index 0 is "All equipment".
        AddAction("Vehicles / fleet", Sub() categoryFilter.SelectedItem = "Vehicles", False, 145) : AddAction("Equipment inventory", Sub() categoryFilter.SelectedIndex = 0, False, 155)
        ' The details button counts as an individual action but stays on the toolbar, because the
        ' sweep below leaves it out of secondary.
        detailsButton = AddAction("Asset details / history", AddressOf Details, False, 175) : equipmentButton = AddAction("Unit equipment lookup", AddressOf ShowVehicleEquipment, False, 155) : individualActions.Add(detailsButton)
        openGroupButton = AddAction("Open item group", AddressOf OpenGroup, True, 150) : photoButton = AddAction("Shared item photo", AddressOf PhotoDialog, False, 155) : AddAction("Clear item group", Sub() ClearGroup(), False, 135)
        ' On a single-line If every colon-separated statement is conditional, so audit history,
        ' audit queue, inventory summary and custom values are all left out in "Own assigned"
        ' mode.
        If InventoryPolicy.Mode(s) <> "Own assigned" Then individualActions.Add(AddAction("Audit history", AddressOf ShowAudits, False, 120)) : AddAction("Audit queue", AddressOf AuditQueue, False, 120) : AddAction("Inventory summary", AddressOf InventorySummary, False, 145) : individualActions.Add(AddAction("Custom values", AddressOf ViewCustom, False, 130))
        If InventoryPolicy.CanAudit(s) Then individualActions.Add(AddAction("Perform 90-day audit", AddressOf PerformAudit, True, 180))
        AddAction("Reset filters", AddressOf ResetFilters, False, 125) : AddAction("Refresh", AddressOf ResumeWorkspace, False, 100)
        If InventoryPolicy.CanAudit(s) Then categoryAuditButton = AddAction("Audit category / group", AddressOf BatchAudit, True, 185)
        ' Every button added so far except the five primary ones is hidden and moved into
        ' secondary; ToArray takes a snapshot so the toolbar collection is not enumerated while it
        ' changes.
        For Each b In Actions.Controls.OfType(Of Button).ToArray()
            If b IsNot registerAssetButton AndAlso b IsNot registerVehicleButton AndAlso b IsNot openGroupButton AndAlso b IsNot detailsButton AndAlso b IsNot categoryAuditButton Then secondary.Add(b) : b.Visible = False
        Next
        ' Added after the sweep so they stay visible; the custody button is shown only to
        ' managers.
        custodyButton = AddAction("Issue / assign / return", AddressOf CustodyMenu, True, 175) : moreButton = AddAction("More actions ▾", AddressOf ShowMore, False, 145) : custodyButton.Visible = AssetStore.CanManage(s)
        AddHandler Grid.SelectionChanged, Sub() UpdateCustodyButton()
        AddHandler divisionFilter.SelectedIndexChanged, Sub() ApplyFilters()
        AddHandler categoryFilter.SelectedIndexChanged, Sub()
                                                            groupCategory = ""
                                                            groupName = ""
                                                            RefreshStatusOptions()
                                                            ApplyFilters()
                                                        End Sub
        AddHandler stateFilter.SelectedIndexChanged, Sub() ApplyFilters()
        ' Double-clicking a grouped row opens its group, and any other row opens details; a
        ' handler has no caller to catch exceptions, so they are shown in an error box here.
        AddHandler Grid.CellDoubleClick, Sub(o, a)
                                             If a.RowIndex >= 0 Then
                                                 Try
                                                     If grouped Then OpenGroup() Else Details()
                                                 Catch ex As Exception
                                                     UiKit.ErrorBox(ex)
                                                 End Try
                                             End If
                                         End Sub
        ' Colours Status text and highlights yyyy-MM-dd date columns. Example with today 10 Mar:
        ' due 5 Mar turns red, due 25 Mar (within 30 days) turns yellow, due 20 Apr is left plain.
        ' Empty or unparsable dates are never styled.
        AddHandler Grid.CellFormatting, Sub(sender, args)
                                            If args.RowIndex < 0 OrElse args.ColumnIndex < 0 Then Return
                                            Dim column = Grid.Columns(args.ColumnIndex).Name
                                            If column = "Status" Then
                                                Select Case Convert.ToString(args.Value)
                                                    Case "Available" : args.CellStyle.ForeColor = Color.DarkGreen
                                                    Case "Missing", "Damaged", "Deleted" : args.CellStyle.ForeColor = Color.DarkRed
                                                    Case "Maintenance", "Disposed", "Retired" : args.CellStyle.ForeColor = Color.DarkGoldenrod
                                                End Select
                                            ElseIf column = "InsuranceExpires" OrElse column = "RegistrationExpires" OrElse column = "AuditDue" Then
                                                Dim dueDate As Date
                                                If Date.TryParseExact(Convert.ToString(args.Value), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, dueDate) Then
                                                    If dueDate.Date < Date.Today Then
                                                        args.CellStyle.BackColor = Color.MistyRose : args.CellStyle.ForeColor = Color.DarkRed
                                                    ElseIf dueDate.Date <= Date.Today.AddDays(30) Then
                                                        args.CellStyle.BackColor = Color.LemonChiffon : args.CellStyle.ForeColor = Color.DarkGoldenrod
                                                    End If
                                                End If
                                            End If
                                        End Sub
        ResumeWorkspace()
    End Sub
    ''' <summary>
    ''' Reloads every row and refills all filter lists from them; the combos keep their captions at
    ''' index 0 so the filter logic still works after a reload.
    ''' </summary>
    Friend Sub ResumeWorkspace()
        all = AssetStore.List(Session)
        ' Divisions come only from loaded rows, de-duplicated ignoring case and then sorted.
        WorkspaceState.RefreshOptions(divisionFilter, {"All divisions"}.Concat(all.AsEnumerable().Select(Function(r) CStr(r("Division"))).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(v) v)).ToArray())
        ' Category order is the two fixed entries, then configured categories, then categories
        ' found only in data; the final case-insensitive Distinct keeps the first spelling, so
        ' "Vehicles" appears once at index 1.
        WorkspaceState.RefreshOptions(categoryFilter, {"All equipment", "Vehicles"}.Concat(AssetStore.Categories.Where(Function(v) Not String.Equals(v, "Vehicles", StringComparison.OrdinalIgnoreCase))).Concat(all.AsEnumerable().Select(Function(r) CStr(r("Category"))).Where(Function(v) Not String.Equals(v, "Vehicles", StringComparison.OrdinalIgnoreCase)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(v) v)).Distinct(StringComparer.OrdinalIgnoreCase).ToArray())
        WorkspaceState.RefreshOptions(locationFilter, FilterValues("All locations", "Location")) : WorkspaceState.RefreshOptions(conditionFilter, FilterValues("All conditions", "Condition")) : WorkspaceState.RefreshOptions(assigneeFilter, FilterValues("All custodians", "AssignedTo"))
        ' The audit list texts must match the Select cases in AuditMatches; the caption at index 0
        ' falls through to Case Else and matches everything.
        WorkspaceState.RefreshOptions(auditFilter, {"All audit states", "Audit required", "Due today / overdue", "Due within 30 days", "Discrepancy", "Not required", "Current"}) : RefreshStatusOptions() : ApplyFilters()
    End Sub
    ''' <summary>
    ''' Returns the caption followed by distinct non-empty values, ignoring case and sorted.
    ''' Example: "Depot", "depot", "" and "Annex" give {caption, "Annex", "Depot"}, with the
    ''' first-seen spelling kept.
    ''' </summary>
    Private Function FilterValues(caption As String, key As String) As String()
        Return {caption}.Concat(all.AsEnumerable().Select(Function(r) CStr(r(key))).Where(Function(v) v <> "").Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(v) v)).ToArray()
    End Function
    ''' <summary>
    ''' Maps a status view to row statuses. The default view shows everything but Deleted,
    ''' "Assigned" covers both Issued and Vehicle assigned, and any other view needs an exact
    ''' ordinal match.
    ''' </summary>
    Private Shared Function StatusMatches(status As String, view As String) As Boolean
        If view = "All active / historical" Then
            Return status <> "Deleted"
        ElseIf view = "Assigned" Then
            Return {"Issued", "Vehicle assigned"}.Contains(status)
        Else
            Return status = view
        End If
    End Function
    ''' <summary>
    ''' A row is audit-required only when AuditDue parses as yyyy-MM-dd, and a Discrepancy result
    ''' counts only for such rows. Example with today 1 Mar: due 1 Mar is "Due today / overdue"; due
    ''' 20 Mar matches both "Due within 30 days" and "Current" unless the last result was
    ''' Discrepancy.
    ''' </summary>
    Private Shared Function AuditMatches(r As DataRow, view As String) As Boolean
        Dim dueDate As Date, hasAudit = Date.TryParseExact(CStr(r("AuditDue")), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, dueDate), discrepancy = hasAudit AndAlso CStr(r("LastAuditResult")) = "Discrepancy"
        Select Case view
            Case "Audit required" : Return hasAudit
            Case "Due today / overdue" : Return hasAudit AndAlso dueDate.Date <= Date.Today
            Case "Due within 30 days" : Return hasAudit AndAlso dueDate.Date > Date.Today AndAlso dueDate.Date <= Date.Today.AddDays(30)
            Case "Discrepancy" : Return discrepancy
            Case "Not required" : Return Not hasAudit
            Case "Current" : Return hasAudit AndAlso Not discrepancy AndAlso dueDate.Date > Date.Today
            Case Else : Return True
        End Select
    End Function
    ''' <summary>
    ''' Fills the hidden state combo; the vehicle list leaves out "Vehicle assigned", since that
    ''' status belongs to equipment installed in a vehicle.
    ''' </summary>
    Private Sub RefreshStatusOptions()
        Dim vehicleView = String.Equals(categoryFilter.Text, "Vehicles", StringComparison.OrdinalIgnoreCase)
        WorkspaceState.RefreshOptions(stateFilter, If(vehicleView, {"All statuses", "Available", "Issued", "Maintenance", "Retired"}, {"All statuses", "Available", "Issued", "Vehicle assigned", "Maintenance", "Retired"}))
    End Sub
    ''' <summary>
    ''' Rebuilds the grid from the cached rows in four steps: filter the rows, count them per status
    ''' view, choose the columns, then set buttons, headers and totals. Every filter control and the
    ''' status buttons call it.
    ''' </summary>
    Private Sub ApplyFilters()
        If all Is Nothing Then Exit Sub
        ' The view is "Vehicles" whenever the category combo text says so; grouping is forced off
        ' there and the toggle is disabled, so vehicles always list individually.
        Dim vehicleView = String.Equals(categoryFilter.Text, "Vehicles", StringComparison.OrdinalIgnoreCase) : grouped = groupedToggle.Checked AndAlso Not vehicleView : groupedToggle.Enabled = Not vehicleView : groupLabel.Text = If(groupName = "", "", "OPEN GROUP: " & groupName & " (Clear item group to return)")
        ' Clone copies only the schema, so ImportRow can fill the tables. statusCounts holds rows
        ' that pass every filter except the status view, so each button count reflects the other
        ' filters.
        Dim filtered = all.Clone(), statusCounts = all.Clone()
        For Each r As DataRow In all.Rows
            ' A row is skipped if its vehicle/non-vehicle side differs from the view, or if it
            ' lies outside the opened group (checked only when not grouped). It is also skipped if
            ' its name lacks the trimmed search text (ignoring case) or if any active combo
            ' differs; category ignores case, the other combos compare exactly.
            If String.Equals(CStr(r("Category")), "Vehicles", StringComparison.OrdinalIgnoreCase) <> vehicleView OrElse (Not grouped AndAlso Not vehicleView AndAlso groupName <> "" AndAlso (CStr(r("GroupCategory")) <> groupCategory OrElse CStr(r("GroupName")) <> groupName)) OrElse (nameSearch.Text.Trim() <> "" AndAlso CStr(r("ItemName")).IndexOf(nameSearch.Text.Trim(), StringComparison.OrdinalIgnoreCase) < 0) OrElse
               (divisionFilter.SelectedIndex > 0 AndAlso CStr(r("Division")) <> divisionFilter.Text) OrElse
               (categoryFilter.SelectedIndex > 0 AndAlso Not String.Equals(CStr(r("Category")), categoryFilter.Text, StringComparison.OrdinalIgnoreCase)) OrElse
               (locationFilter.SelectedIndex > 0 AndAlso CStr(r("Location")) <> locationFilter.Text) OrElse
               (conditionFilter.SelectedIndex > 0 AndAlso CStr(r("Condition")) <> conditionFilter.Text) OrElse
               (assigneeFilter.SelectedIndex > 0 AndAlso CStr(r("AssignedTo")) <> assigneeFilter.Text) OrElse
               Not AuditMatches(r, auditFilter.Text) Then Continue For
            ' Every surviving row feeds the status counts, but only rows matching the active
            ' status view reach the grid.
            statusCounts.ImportRow(r) : If StatusMatches(CStr(r("Status")), activeStatus) Then filtered.ImportRow(r)
        Next
        ' Counts are recomputed on every pass. Example: 12 surviving rows with 2 Deleted label the
        ' default button "All records (10)". The active button gets inverted colours.
        For Each item In statusButtons
            Dim count = statusCounts.AsEnumerable().Count(Function(r) StatusMatches(CStr(r("Status")), item.Key)) : item.Value.Text = If(item.Key = "All active / historical", "All records", item.Key) & " (" & count.ToString() & ")" : item.Value.BackColor = If(item.Key = activeStatus, UiKit.Forest, Color.White) : item.Value.ForeColor = If(item.Key = activeStatus, Color.White, UiKit.Forest)
        Next
        ' The vehicle and equipment views project different column sets; both keep Id so
        ' SelectedId can find the asset, and it is hidden after binding.
        Dim view As DataTable = If(vehicleView, filtered.DefaultView.ToTable(False, "Id", "UnitNumber", "ItemName", "VehicleYear", "Manufacturer", "Model", "VIN", "PlateNumber", "Division", "Status", "AssignedTo", "InsuranceCarrier", "InsuranceExpires", "RegistrationExpires", "Mileage", "PurchaseCost", "CurrentValue", "AuditDue", "LastAuditResult"), filtered.DefaultView.ToTable(False, "Id", "AssetTag", "ItemName", "Category", "Division", "AssignedUnit", "SerialNumber", "Condition", "Status", "AssignedTo", "PurchaseCost", "CurrentValue", "InspectionDue", "AuditDue", "LastAuditResult"))
        ' Everything after Then on this line runs only for managers, because these buttons exist
        ' only then; labels switch between fleet and equipment wording.
        If registerAssetButton IsNot Nothing Then registerAssetButton.Visible = Not vehicleView : registerVehicleButton.Visible = vehicleView : assignButton.Visible = Not vehicleView : registerMatchingButton.Visible = Not vehicleView : registerMatchingButton.Enabled = filtered.Rows.Count > 0 : editButton.Text = If(vehicleView, "Edit vehicle", "Edit asset") : issueButton.Text = If(vehicleView, "Assign driver", "Issue to employee") : returnButton.Text = If(vehicleView, "Return vehicle", "Return asset")
        detailsButton.Text = If(vehicleView, "Vehicle details / history", "Asset details / history") : equipmentButton.Visible = False
        ' Secondary buttons are hidden again on every pass because they are only offered through
        ' the More menu.
        For Each b In secondary : b.Visible = False : Next
        For Each b In individualActions : b.Enabled = Not grouped : Next
        ' In grouped mode the bound table becomes group summaries, while the totals below still
        ' come from the individual filtered rows.
        openGroupButton.Visible = grouped : openGroupButton.Enabled = filtered.Rows.Count > 0 : photoButton.Enabled = filtered.Rows.Count > 0 : If grouped Then view = GroupRows(filtered)
        Bind(view)
        UpdateCustodyButton()
        ' Id stays in the bound table for selection lookups but is never shown.
        Grid.Columns("Id").Visible = False
        For Each c As DataGridViewColumn In Grid.Columns
            Select Case c.Name
                Case "AssetTag" : c.HeaderText = "Asset tag"
                Case "ItemName" : c.HeaderText = If(vehicleView, "Vehicle description", "Item")
                Case "SerialNumber" : c.HeaderText = "Serial #"
                Case "AssignedTo" : c.HeaderText = If(vehicleView, "Assigned driver", "Assigned to")
                Case "InspectionDue" : c.HeaderText = "Inspection due"
                Case "AuditDue" : c.HeaderText = "90-day audit due"
                Case "LastAuditResult" : c.HeaderText = "Audit result"
                Case "UnitNumber", "AssignedUnit" : c.HeaderText = "Unit #"
                Case "Manufacturer" : c.HeaderText = "Make"
                Case "InsuranceCarrier" : c.HeaderText = "Insurer"
                Case "VehicleYear" : c.HeaderText = "Year"
                Case "PlateNumber" : c.HeaderText = "Plate #"
                Case "InsuranceExpires" : c.HeaderText = "Insurance expires"
                Case "RegistrationExpires" : c.HeaderText = "Registration expires"
                ' Group sums skip blank amounts, so grouped headers say "Known" to mark possibly
                ' partial totals.
                Case "PurchaseCost", "CurrentValue"
                    c.HeaderText = If(c.Name = "PurchaseCost", If(grouped, "Known purchase cost", "Purchase cost"), If(grouped, "Known current value", "Current value"))
                    c.DefaultCellStyle.Format = "C2"
            End Select
        Next
        ' Sums only non-null amounts and falls back to 0 when none are known. Example: costs 100,
        ' blank, 50 and values 80, 40, blank give known cost 150, known value 120 and 2 incomplete
        ' rows.
        Dim costedRows = filtered.AsEnumerable().Where(Function(r) Not r.IsNull("PurchaseCost")), knownCost = If(costedRows.Any(), costedRows.Sum(Function(r) Convert.ToDecimal(r("PurchaseCost"))), 0D), valuedRows = filtered.AsEnumerable().Where(Function(r) Not r.IsNull("CurrentValue")), knownValue = If(valuedRows.Any(), valuedRows.Sum(Function(r) Convert.ToDecimal(r("CurrentValue"))), 0D), incompleteCount = filtered.AsEnumerable().Count(Function(r) r.IsNull("PurchaseCost") OrElse r.IsNull("CurrentValue"))
        ' The groups prefix appears only in grouped mode; the record count is always the number of
        ' individual rows.
        metrics.Text = If(grouped, String.Format("{0} groups / ", view.Rows.Count), "") & String.Format("{0} records | Known cost {1:C2} | Known value {2:C2} | {3} incomplete valuations", filtered.Rows.Count, knownCost, knownValue, incompleteCount)
    End Sub
    ''' <summary>
    ''' Collapses rows by GroupCategory and GroupName and orders groups by those keys. Each summary
    ''' row carries its first member's Id, so SelectedAsset on a group row returns a real member;
    ''' OpenGroup, PhotoDialog and BatchAudit read the group keys from it.
    ''' </summary>
    Private Shared Function GroupRows(rows As DataTable) As DataTable
        Dim grouped As New DataTable : grouped.Columns.Add("Id", GetType(Long)) : grouped.Columns.Add("ItemName") : grouped.Columns.Add("Category")
        For Each n In {"Quantity", "Available", "Assigned", "Damaged", "Missing", "Maintenance", "Disposed", "Retired", "Deleted", "Unknown values"} : grouped.Columns.Add(n, GetType(Integer)) : Next
        grouped.Columns.Add("PurchaseCost", GetType(Decimal)) : grouped.Columns.Add("CurrentValue", GetType(Decimal)) : grouped.Columns.Add("Photo")
        For Each g In rows.AsEnumerable().GroupBy(Function(row) New With {Key .Category = CStr(row("GroupCategory")), Key .Name = CStr(row("GroupName"))}).OrderBy(Function(grp) grp.Key.Category).ThenBy(Function(grp) grp.Key.Name)
            ' The display name and category come from the first member, trimmed; Quantity counts
            ' every member that passed the filters.
            Dim first = g.First() : Dim r = grouped.NewRow() : r("Id") = CLng(first("Id")) : r("ItemName") = CStr(first("ItemName")).Trim() : r("Category") = CStr(first("Category")).Trim() : r("Quantity") = g.Count()
            ' Per-status counts use StatusMatches, so the Assigned column counts both Issued and
            ' Vehicle assigned members.
            For Each status In {"Available", "Assigned", "Damaged", "Missing", "Maintenance", "Disposed", "Retired", "Deleted"}
                Dim s = status
                r(s) = g.Count(Function(x) StatusMatches(CStr(x("Status")), s))
            Next
            ' Unknown values counts members missing either amount. Cost and value sums skip blanks
            ' and are 0 when none are known. The photo flag is read from the first member only.
            r("Unknown values") = g.Count(Function(x) x.IsNull("PurchaseCost") OrElse x.IsNull("CurrentValue")) : r("PurchaseCost") = If(g.Where(Function(x) Not x.IsNull("PurchaseCost")).Any(), g.Where(Function(x) Not x.IsNull("PurchaseCost")).Sum(Function(x) Convert.ToDecimal(x("PurchaseCost"))), 0D) : r("CurrentValue") = If(g.Where(Function(x) Not x.IsNull("CurrentValue")).Any(), g.Where(Function(x) Not x.IsNull("CurrentValue")).Sum(Function(x) Convert.ToDecimal(x("CurrentValue"))), 0D) : r("Photo") = If(CInt(first("HasGroupPhoto")) = 1, "Uploaded", "None") : grouped.Rows.Add(r)
        Next
        Return grouped
    End Function
    ''' <summary>
    ''' Setting Checked raises no event when the box is already checked, so ApplyFilters is also
    ''' called directly to show the cleared group.
    ''' </summary>
    Private Sub ClearGroup()
        groupCategory = "" : groupName = "" : groupedToggle.Checked = True : ApplyFilters()
    End Sub
    ''' <summary>
    ''' Acts only in grouped mode. The group keys must be set before unchecking the toggle, because
    ''' its handler refilters straight away and then shows just that group's members.
    ''' </summary>
    Private Sub OpenGroup()
        If grouped Then
            Dim r = SelectedAsset() : groupCategory = CStr(r("GroupCategory")) : groupName = CStr(r("GroupName")) : ClearRecordSearch() : groupedToggle.Checked = False
        End If
    End Sub
    ''' <summary>
    ''' Re-lists from the store instead of the cached table, so actions see the current row and
    ''' Revision; it throws when the asset is no longer returned.
    ''' </summary>
    Private Function SelectedAsset() As DataRow
        Dim i = SelectedId("Id"), r = AssetStore.List(Session).AsEnumerable().FirstOrDefault(Function(x) CLng(x("Id")) = i)
        If r Is Nothing Then Throw New InvalidOperationException("Asset no longer available.")
        Return r
    End Function
    ''' <summary>
    ''' Resets every filter and the status view, and sets combos to their caption only when they
    ''' hold items. Several of these changes fire their own refilter, and the final ApplyFilters
    ''' covers the status view, which has no handler.
    ''' </summary>
    Private Sub ResetFilters()
        ClearRecordSearch() : nameSearch.Clear() : groupCategory = "" : groupName = "" : groupedToggle.Checked = True : activeStatus = "All active / historical"
        For Each c In {divisionFilter, categoryFilter, locationFilter, conditionFilter, assigneeFilter, auditFilter}
            If c.Items.Count > 0 Then c.SelectedIndex = 0
        Next
        ApplyFilters()
    End Sub

    ''' <summary>
    ''' Custody changes need one concrete asset, so the button is disabled in grouped mode or with
    ''' no current row.
    ''' </summary>
    Private Sub UpdateCustodyButton()
        If custodyButton IsNot Nothing Then custodyButton.Enabled = Not grouped AndAlso Grid.CurrentRow IsNot Nothing
    End Sub
    ''' <summary>
    ''' Offers custody actions that fit the current status. Available items get issue (plus vehicle
    ''' assignment for non-vehicles), Issued or Vehicle assigned items get a return, and any other
    ''' status throws.
    ''' </summary>
    Private Sub CustodyMenu()
        If grouped Then Throw New ArgumentException("Open the group and select a specific asset first.")
        Dim r = SelectedAsset(), expectedId = CLng(r("Id"))
        Dim actions As New List(Of KeyValuePair(Of String, Action))
        If CStr(r("Status")) = "Available" Then
            actions.Add(New KeyValuePair(Of String, Action)(If(CStr(r("Category")) = "Vehicles", "Assign driver", "Issue to employee"), AddressOf IssueSelected))
            If CStr(r("Category")) <> "Vehicles" Then actions.Add(New KeyValuePair(Of String, Action)("Assign to vehicle", AddressOf AssignVehicle))
        ElseIf {"Issued", "Vehicle assigned"}.Contains(CStr(r("Status"))) Then
            actions.Add(New KeyValuePair(Of String, Action)("Record return", AddressOf ReturnSelected))
        End If
        ' Checked before the menu is rebuilt, so an unfit status shows an error instead of an
        ' empty menu.
        If actions.Count = 0 Then Throw New InvalidOperationException("No custody change is available for this status. Resolve the lifecycle status first.")
        ' A menu that is already open is left as it is, not rebuilt under the cursor.
        If custodyActionsMenu.Visible Then Exit Sub
        UiKit.ClearMenuItems(custodyActionsMenu)
        For Each item In actions
            Dim action = item.Value
            Dim invoke = Sub()
                             ' The asset Id is captured when the menu is built; the item re-checks
                             ' the selection when clicked and refuses to act if the user moved to
                             ' another row or switched to grouped mode.
                             If grouped OrElse Grid.CurrentRow Is Nothing OrElse SelectedId("Id") <> expectedId Then Throw New InvalidOperationException("The selection changed. Select the intended asset again.")
                             action()
                         End Sub
            custodyActionsMenu.Items.Add(item.Key, Nothing, Sub(o, a) UiKit.PostMenuAction(Me, invoke))
        Next
        custodyActionsMenu.Show(custodyButton, New Point(0, custodyButton.Height))
    End Sub
    ''' <summary>
    ''' Rebuilds the More menu from secondary in toolbar order; each item copies its button's
    ''' Enabled state, so actions disabled in grouped mode stay disabled here.
    ''' </summary>
    Private Sub ShowMore()
        If moreActionsMenu.Visible Then Exit Sub
        UiKit.ClearMenuItems(moreActionsMenu)
        For Each source In secondary
            ' In the Vehicles view, vehicle assignment, register-matching and unit lookup are left
            ' out by reference; the view test is an exact text comparison.
            If (source Is assignButton OrElse source Is registerMatchingButton OrElse source Is equipmentButton) AndAlso categoryFilter.Text = "Vehicles" Then Continue For
            Dim action = TryCast(source.Tag, Action)
            If action Is Nothing Then Continue For
            Dim item As New ToolStripMenuItem(source.Text) With {.Enabled = source.Enabled}
            AddHandler item.Click, Sub(o, a) UiKit.PostMenuAction(Me, action)
            moreActionsMenu.Items.Add(item)
        Next
        moreActionsMenu.Show(moreButton, New Point(0, moreButton.Height))
    End Sub
    ''' <summary>
    ''' Picks the audit scope: an opened group, the highlighted group's keys if the user answers
    ''' Yes, or else the selected category. Example: grouped view with "All equipment" and the
    ''' answer No ends at the "Select a specific category first" error.
    ''' </summary>
    Private Sub BatchAudit()
        If categoryFilter.SelectedIndex <= 0 AndAlso groupName = "" AndAlso Not grouped Then Throw New ArgumentException("Select a category or open a group first.")
        Dim category = categoryFilter.Text, selectedGroupName = groupName, selectedGroupCategory = groupCategory
        If grouped AndAlso Grid.CurrentRow IsNot Nothing Then
            Dim highlighted = SelectedAsset()
            If MessageBox.Show("Audit the selected item group? Choose No to audit the selected category.", "Audit scope", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then selectedGroupName = CStr(highlighted("GroupName")) : selectedGroupCategory = CStr(highlighted("GroupCategory"))
        End If
        If selectedGroupName = "" AndAlso categoryFilter.SelectedIndex <= 0 Then Throw New ArgumentException("Select a specific category first.")
        ' Targets come from a fresh store list and need non-empty AuditDue text. Group scope
        ' matches both group keys exactly, while category scope ignores case.
        Dim targets = AssetStore.List(Session).AsEnumerable().Where(Function(r) CStr(r("AuditDue")) <> "" AndAlso If(selectedGroupName <> "", CStr(r("GroupName")) = selectedGroupName AndAlso CStr(r("GroupCategory")) = selectedGroupCategory, String.Equals(CStr(r("Category")), category, StringComparison.OrdinalIgnoreCase))).ToArray()
        If targets.Length = 0 Then Throw New ArgumentException("No audit-required items in this selection.")
        Using workflow As New WorkforceForm With {.Text = "Physical inventory audit • " & If(selectedGroupName <> "", selectedGroupName, category), .Size = New Size(1000, 650), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
            ' completion is the session's own checklist. Every target starts as "Not recorded",
            ' and the hidden Id column links a grid row back to its asset.
            Dim inventory = UiKit.Table(), completion = New DataTable(), progress As ProgressBar, counts As Label
            For Each name As String In {"Id", "Asset tag / serial", "Item", "Custodian", "Condition", "Audit due", "Session result"} : completion.Columns.Add(name) : Next
            For Each item In targets
                completion.Rows.Add(CStr(item("Id")), CStr(item("AssetTag")), CStr(item("ItemName")), CStr(item("AssignedTo")), CStr(item("Condition")), InventoryFormRules.DisplayDate(CStr(item("AuditDue"))), "Not recorded")
            Next
            UiKit.ConfigureAutoTable(inventory, completion)
            inventory.Columns("Id").Visible = False
            counts = UiKit.Label("0 / " & targets.Length.ToString() & " recorded", 11, True, UiKit.Forest)
            Dim toolbar = UiKit.Toolbar(DockStyle.Bottom, Nothing), auditSelected = UiKit.Button("Audit selected item", True, 190)
            ' The bar's maximum equals the target count, so a full bar means every item got a
            ' result in this session.
            progress = New ProgressBar With {.Minimum = 0, .Maximum = targets.Length, .Width = 150, .Height = 24, .Margin = New Padding(8, 10, 8, 4)}
            ' Re-reads the asset before each audit to use its current Revision. AuditItem returns
            ' "" when cancelled, and then nothing changes. Progress counts rows with any result,
            ' so auditing a row again does not add to it. Example: 5 targets, 2 Verified and 1
            ' Discrepancy give progress 3 and "2 verified | 1 discrepancies | 2 remaining".
            AddHandler auditSelected.Click, Sub()
                                                Try
                                                    If inventory.CurrentRow Is Nothing Then Exit Sub
                                                    Dim assetId = CLng(inventory.CurrentRow.Cells("Id").Value), selected = AssetStore.List(Session).AsEnumerable().FirstOrDefault(Function(r) CLng(r("Id")) = assetId)
                                                    If selected Is Nothing Then Throw New InvalidOperationException("Item is no longer available.")
                                                    Dim result = AuditItem(selected, workflow)
                                                    If result <> "" Then
                                                        CType(inventory.CurrentRow.DataBoundItem, DataRowView).Row("Session result") = result
                                                        progress.Value = completion.AsEnumerable().Count(Function(x) CStr(x("Session result")) <> "Not recorded") : counts.Text = completion.AsEnumerable().Count(Function(x) CStr(x("Session result")) = "Verified").ToString() & " verified | " & completion.AsEnumerable().Count(Function(x) CStr(x("Session result")) = "Discrepancy").ToString() & " discrepancies | " & completion.AsEnumerable().Count(Function(x) CStr(x("Session result")) = "Not recorded").ToString() & " remaining"
                                                    End If
                                                Catch ex As Exception
                                                    UiKit.ErrorBox(ex)
                                                End Try
                                            End Sub
            toolbar.Controls.AddRange({auditSelected, progress, counts})
            workflow.Controls.Add(UiKit.TableCard(inventory)) : workflow.Controls.Add(toolbar) : workflow.Controls.Add(UiKit.FullHeading("Category / group audit", "Select each physical item and record its own verification or discrepancy. Closing retains completed audits."))
            workflow.ShowDialog(Me)
        End Using
        ' Each audit is saved as it is recorded, so the page reloads after the dialog however it
        ' was closed.
        ResumeWorkspace()
    End Sub
    'Audit queue content
    Private Sub AuditQueue()
        ' Show all inventory with an assigned 90-day audit date and its latest audit result.
        Dim all = AssetStore.List(Session), queue = all.Clone()
        ' This local table shadows the page field, so the queue uses fresh store data and ignores
        ' the grid filters.
        For Each r As DataRow In all.Rows : If CStr(r("AuditDue")) <> "" Then queue.ImportRow(r)
        Next
        ' AuditDue is the first sort key; for the yyyy-MM-dd text this page parses elsewhere, text
        ' order is also date order, so the earliest due items come first.
        queue.DefaultView.Sort = "AuditDue ASC, Category ASC, ItemName ASC" : ShowTable("90-day audit queue — all authorized categories", queue.DefaultView.ToTable(False, "AssetTag", "ItemName", "Category", "Division", "Status", "AssignedTo", "LastAudit", "AuditDue", "LastAuditResult"))
    End Sub
    'Inventory summary content
    Private Sub InventorySummary()
        ' Summarises non-deleted rows per category and status pair, ordered by category and then
        ' status.
        Dim all = AssetStore.List(Session), grouped As New DataTable, groups = all.AsEnumerable().Where(Function(r) CStr(r("Status")) <> "Deleted").GroupBy(Function(r) New With {Key .Category = CStr(r("Category")), Key .Status = CStr(r("Status"))}).OrderBy(Function(grp) grp.Key.Category).ThenBy(Function(grp) grp.Key.Status)
        grouped.Columns.Add("Category") : grouped.Columns.Add("Status") : grouped.Columns.Add("Items", GetType(Integer)) : grouped.Columns.Add("Known cost", GetType(Decimal)) : grouped.Columns.Add("Known value", GetType(Decimal)) : grouped.Columns.Add("Unknown cost", GetType(Integer)) : grouped.Columns.Add("Unknown value", GetType(Integer))
        For Each g In groups
            ' Sum over no rows gives 0, so a group with no known costs shows 0 known cost; its
            ' blank amounts are counted separately in the unknown columns.
            grouped.Rows.Add(g.Key.Category, g.Key.Status, g.Count(), g.Where(Function(r) Not r.IsNull("PurchaseCost")).Sum(Function(r) Convert.ToDecimal(r("PurchaseCost"))), g.Where(Function(r) Not r.IsNull("CurrentValue")).Sum(Function(r) Convert.ToDecimal(r("CurrentValue"))), g.Count(Function(r) r.IsNull("PurchaseCost")), g.Count(Function(r) r.IsNull("CurrentValue")))
        Next
        ShowTable("Inventory summary — all authorized categories", grouped)
    End Sub
    Private Sub ChangeStatus()
        ' Deleted assets are rejected here so restoring goes only through the Delete / restore
        ' action.
        Dim r = SelectedAsset() : If CStr(r("Status")) = "Deleted" Then Throw New InvalidOperationException("Use Delete / restore.")
        Using d As New EditorDialog("Change asset lifecycle")
            Dim st = d.ChoiceField("New status (Available clears damage/missing and retains custody)", {"Available", "Maintenance", "Damaged", "Missing", "Disposed"}, ""), why = d.MultilineField("Required reason", "", 1000)
            ' The store call runs on submit with the Id and Revision of the row read when the
            ' action started, plus the chosen status and reason.
            d.Submit(Sub() AssetStore.ChangeLifecycle(Session, CLng(r("Id")), CInt(r("Revision")), st.Text, why.Text), "Save status")
            If d.ShowDialog(Me) = DialogResult.OK Then ResumeWorkspace()
        End Using
    End Sub
    Private Sub DeleteRestore()
        ' The action toggles: a Deleted asset is restored to Available, and any other status is
        ' moved to Deleted.
        Dim r = SelectedAsset(), deleted = CStr(r("Status")) = "Deleted", target = If(deleted, "Available", "Deleted")
        Using d As New EditorDialog(If(deleted, "Restore asset to Available", "Delete asset (recoverable)"))
            Dim why = d.MultilineField("Required reason — history is retained", "", 1000), confirm = d.CheckField("I confirm this lifecycle change", False)
            d.Submit(Sub()
                         ' The confirmation box is checked inside the submit action, so an
                         ' unchecked box throws before any store call.
                         If Not confirm.Checked Then Throw New ArgumentException("Confirm the change first.")
                         AssetStore.ChangeLifecycle(Session, CLng(r("Id")), CInt(r("Revision")), target, why.Text)
                     End Sub, "Confirm")
            If d.ShowDialog(Me) = DialogResult.OK Then ResumeWorkspace()
        End Using
    End Sub
    ''' <summary>
    ''' Edits the asset's active custom fields and throws when there are none. Inputs are keyed by
    ''' field Id so the saved dictionary maps Id to entered text.
    ''' </summary>
    Private Sub EditCustom()
        Dim r = SelectedAsset(), data = AssetStore.CustomValues(Session, CLng(r("Id")))
        If data.Rows.Count = 0 Then Throw New InvalidOperationException("No active fields. Configure them in Administration settings > Inventory settings.")
        Using d As New EditorDialog("Edit category-specific fields")
            Dim controls As New Dictionary(Of Long, Control)
            For Each f As DataRow In data.Rows
                ' Date fields use the display format and Yes / No fields get fixed choices. Other
                ' fields take choices configured under the key "custom:" plus the field Id for the
                ' asset's category.
                Dim kind = CStr(f("Kind")), label = CStr(f("Label")), value = CStr(f("Value")), input As Control = InventoryFormRules.Editor(d, label & If(kind = "Date", " (MM-DD-YYYY)", If(kind = "Number", " (number)", "")), If(kind = "Date", InventoryFormRules.DisplayDate(value), value), If(kind = "Yes / No", "Yes|No", InventoryFormRules.Choices(InventoryFormRules.Read(Session, CStr(r("Category"))), "custom:" & CStr(f("Id")), ""))) : controls.Add(CLng(f("Id")), input)
            Next
            d.Submit(Sub() AssetStore.SaveCustomValues(Session, CLng(r("Id")), CInt(r("Revision")), controls.ToDictionary(Function(x) x.Key, Function(x) x.Value.Text)), "Save")
            If d.ShowDialog(Me) = DialogResult.OK Then ResumeWorkspace()
        End Using
    End Sub
    Private Sub ViewCustom()
        Dim r = SelectedAsset()
        ShowTable("Custom asset information", AssetStore.CustomValues(Session, CLng(r("Id"))).DefaultView.ToTable(False, "Label", "Kind", "Value"))
    End Sub
    'Audit history content
    Private Sub ShowAudits()
        Dim r = SelectedAsset()
        ShowTable("90-day audit history", AssetStore.AuditHistory(Session, CLng(r("Id"))))
    End Sub
    'Display tables with formatting
    Private Sub ShowTable(title As String, data As DataTable)
        Using f As New WorkforceForm With {.Text = title, .Size = New Size(1100, 650), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
            Dim g = UiKit.Table() : UiKit.ConfigureAutoTable(g, data)
            For Each name As String In {"Known cost", "Known value"} : If g.Columns.Contains(name) Then g.Columns(name).DefaultCellStyle.Format = "C2"
            Next
            Dim t = UiKit.Toolbar(DockStyle.Bottom, Nothing), e = UiKit.Button("Export report", False, 140)
            AddHandler e.Click, Sub()
                                    Try
                                        UiKit.ExportVisibleTable(g, title)
                                    Catch ex As Exception
                                        UiKit.ErrorBox(ex)
                                    End Try
                                End Sub
            t.Controls.Add(e)
            f.Controls.Add(UiKit.TableCard(g)) : f.Controls.Add(t) : f.ShowDialog(Me)
        End Using
    End Sub
    Private Sub PerformAudit()
        ' The grid reloads only when AuditItem returns a result, that is, when an audit was
        ' recorded.
        If AuditItem(SelectedAsset(), Me) <> "" Then ResumeWorkspace()
    End Sub
    ''' <summary>
    ''' Records one audit and returns its result text, or "" if the dialog was cancelled; BatchAudit
    ''' and PerformAudit both depend on that empty value.
    ''' </summary>
    Private Function AuditItem(r As DataRow, owner As IWin32Window) As String
        If CStr(r("AuditDue")) = "" Then Throw New InvalidOperationException("This item is not subject to a 90-day audit.")
        Using d As New EditorDialog("Perform 90-day audit — " & CStr(r("AssetTag")))
            Dim result = d.ChoiceField("Audit result", {"Discrepancy", "Verified"}, ""), notes = d.MultilineField("Findings / discrepancies (required)", "", 1000), located = d.CheckField("Physically located item; tag and serial verified", False), confirmed = d.CheckField("Confirmed assigned custodian, location and condition", False)
            Dim auditQuestions As New List(Of KeyValuePair(Of String, Control))
            ' Audit questions are the category's configured fields whose key starts with "audit:";
            ' each gets an editor using its configured choices.
            For Each field As DataRow In InventoryFormRules.Read(Session, CStr(r("Category"))).Rows
                If CStr(field("FieldKey")).StartsWith("audit:", StringComparison.Ordinal) Then auditQuestions.Add(New KeyValuePair(Of String, Control)(CStr(field("Label")), InventoryFormRules.Editor(d, CStr(field("Label")), "", CStr(field("Choices")))))
            Next
            d.Submit(Sub()
                         ' Verified needs both physical checks ticked; a Discrepancy result can be
                         ' recorded without them.
                         If result.Text = "Verified" AndAlso (Not located.Checked OrElse Not confirmed.Checked) Then Throw New ArgumentException("Complete both verification checks before marking Verified.")
                         If auditQuestions.Any(Function(x) x.Value.Text.Trim() = "") Then Throw New ArgumentException("Answer each configured audit question.")
                         ' The saved details are the notes followed by one "Label: answer" line
                         ' per question. Example: notes "Scuffed" and question Seal = "Intact"
                         ' give "Scuffed", a line break, then "Seal: Intact".
                         Dim details = notes.Text & If(auditQuestions.Count = 0, "", vbCrLf & String.Join(vbCrLf, auditQuestions.Select(Function(x) x.Key & ": " & x.Value.Text)))
                         AssetStore.RecordAudit(Session, CLng(r("Id")), CInt(r("Revision")), result.Text, details)
                     End Sub, "Record audit")
            Return If(d.ShowDialog(owner) = DialogResult.OK, result.Text, "")
        End Using
    End Function
    ''' <summary>
    ''' Serves edit (existing), new vehicle registration (registerVehicle) and copying another item
    ''' (matching). It resolves the category first, because the form's captions, choices and custom
    ''' fields depend on it.
    ''' </summary>
    Private Sub EditAsset(existing As Boolean, Optional registerVehicle As Boolean = False, Optional matching As DataRow = Nothing)
        ' defaultValue returns "" for new items, so every field starts blank unless a row exists;
        ' vehicle mode comes from the flag or an existing Vehicles row.
        Dim r = If(existing, SelectedAsset(), Nothing), defaultValue As Func(Of String, String) = Function(k) If(r Is Nothing, "", Convert.ToString(r(k))), vehicle = registerVehicle OrElse String.Equals(defaultValue("Category"), "Vehicles", StringComparison.OrdinalIgnoreCase)
        ' Copying an item is refused while its category is no longer in the configured list.
        If matching IsNot Nothing AndAlso Not AssetStore.Categories.Contains(CStr(matching("Category")), StringComparer.OrdinalIgnoreCase) Then Throw New ArgumentException("Enable this archived category before registering another item.")
        ' Category priority: Vehicles for vehicles, then the existing row's category, then the
        ' copied item's category; an empty result sends the user to the chooser below.
        Dim vehicleCategory = If(vehicle, "Vehicles", If(existing, defaultValue("Category"), If(matching IsNot Nothing, CStr(matching("Category")), "")))
        If vehicleCategory = "" Then
            Using chooser As New EditorDialog("Choose inventory category")
                ' The chooser leaves out Vehicles, since vehicles have their own register action,
                ' and preselects the current filter text; cancelling aborts the whole
                ' registration.
                Dim choice = chooser.ChoiceField("Category", AssetStore.Categories.Where(Function(x) x <> "Vehicles").ToArray(), categoryFilter.Text)
                chooser.Submit(Sub() vehicleCategory = choice.Text, "Open category form")
                If chooser.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            End Using
        End If
        ' The category's option definitions supply the custom captions and choice lists used by
        ' every editor on this form.
        Dim optionDefinitions = InventoryFormRules.Read(Session, vehicleCategory), caption As Func(Of String, String, String) = Function(key, label) InventoryFormRules.Caption(optionDefinitions, key, label)
        Using d As New EditorDialog((If(existing, "Edit • ", "Register • ")) & vehicleCategory)
            Dim tag = d.TextField(caption("AssetTag", "Asset tag / inventory number (optional if serial or VIN entered)"), defaultValue("AssetTag"))
            ' The category combo offers only the resolved category; vehicles get no combo, so code
            ' below must test vehicle before reading cat.
            Dim cat As ComboBox = If(vehicle, Nothing, d.ChoiceField("Category", {vehicleCategory}, vehicleCategory))
            Dim name = d.TextField(caption("ItemName", If(vehicle, "Vehicle description", "Item name — type to reuse a saved name")), If(matching Is Nothing, defaultValue("ItemName"), CStr(matching("ItemName"))))
            Dim division = d.ChoiceField(caption("Division", "Division"), AssetStore.Divisions(Session), defaultValue("Division")), rememberedNames = AssetStore.RememberedNames(Session)
            ' Suggests remembered names for the current category. Autocomplete is switched off
            ' while the source is replaced and then set back to SuggestAppend.
            Dim updateAutoComplete As Action = Sub()
                                                   Dim category = If(vehicle, "Vehicles", cat.Text), source As New AutoCompleteStringCollection()
                                                   source.AddRange(rememberedNames.AsEnumerable().Where(Function(x) String.Equals(CStr(x("Category")), category, StringComparison.OrdinalIgnoreCase)).Select(Function(x) CStr(x("ItemName"))).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(x) x).ToArray())
                                                   name.AutoCompleteMode = AutoCompleteMode.None : name.AutoCompleteCustomSource = source : name.AutoCompleteSource = AutoCompleteSource.CustomSource : name.AutoCompleteMode = AutoCompleteMode.SuggestAppend
                                               End Sub
            If cat IsNot Nothing Then AddHandler cat.SelectedIndexChanged, Sub() updateAutoComplete()
            updateAutoComplete()
            ' Vehicles get no serial input, and the save passes their stored serial instead; new
            ' items default to condition Good with the standard condition list when none is
            ' configured.
            Dim serial = If(vehicle, Nothing, d.TextField(caption("SerialNumber", "Serial number"), defaultValue("SerialNumber"))), manufacturer = InventoryFormRules.Editor(d, caption("Manufacturer", If(vehicle, "Vehicle make", "Manufacturer")), defaultValue("Manufacturer"), InventoryFormRules.Choices(optionDefinitions, "Manufacturer", "")), model = InventoryFormRules.Editor(d, caption("Model", "Model"), defaultValue("Model"), InventoryFormRules.Choices(optionDefinitions, "Model", "")), condition = InventoryFormRules.Editor(d, caption("Condition", "Condition"), If(existing, defaultValue("Condition"), "Good"), InventoryFormRules.Choices(optionDefinitions, "Condition", "New|Excellent|Good|Fair|Poor|Damaged|Unserviceable")), location = InventoryFormRules.Editor(d, caption("Location", "Storage location"), defaultValue("Location"), InventoryFormRules.Choices(optionDefinitions, "Location", "")), acquired = d.TextField(caption("AcquiredDate", "Acquired (MM-DD-YYYY)"), InventoryFormRules.DisplayDate(defaultValue("AcquiredDate"))), inspectionDue = d.TextField(caption("InspectionDue", "Inspection due (MM-DD-YYYY)"), InventoryFormRules.DisplayDate(defaultValue("InspectionDue"))), notes = d.MultilineField(caption("Notes", "Notes"), defaultValue("Notes"), 2000), purchaseCost = d.TextField(caption("PurchaseCost", "Purchase cost ($) — blank if unknown"), defaultValue("PurchaseCost")), currentValue = d.TextField(caption("CurrentValue", "Current value ($) — blank if unknown"), defaultValue("CurrentValue"))
            Dim fleetControls As New Dictionary(Of String, Control)(StringComparer.Ordinal)
            If vehicle Then
                ' FleetFields and FleetLabels are parallel arrays matched by index; their date
                ' fields are shown in MM-DD-YYYY, and the label hint is rewritten to match.
                For i = 0 To AssetStore.FleetFields.Length - 1
                    Dim fieldName = AssetStore.FleetFields(i)
                    fleetControls.Add(fieldName, InventoryFormRules.Editor(d, caption(fieldName, AssetStore.FleetLabels(i).Replace("YYYY-MM-DD", "MM-DD-YYYY")), If({"RegistrationExpires", "InsuranceEffective", "InsuranceExpires", "LastService", "NextService"}.Contains(fieldName), InventoryFormRules.DisplayDate(defaultValue(fieldName)), defaultValue(fieldName)), InventoryFormRules.Choices(optionDefinitions, fieldName, "")))
                Next
            End If

            ' An Issued or Vehicle assigned item can only keep that status here, so custody
            ' changes go through return. Other items may pick Available, Maintenance or Retired.
            Dim allowedStatuses = If({"Issued", "Vehicle assigned"}.Contains(defaultValue("Status")), {defaultValue("Status")}, {"Available", "Maintenance", "Retired"}), status = d.ChoiceField(caption("Status", "Status"), allowedStatuses, defaultValue("Status")), customControls As New Dictionary(Of Long, Control)
            ' Existing assets load their saved custom values, while new items load the category's
            ' new-field defaults.
            Dim customTable = If(existing, AssetStore.CustomValues(Session, CLng(r("Id"))), InventoryFormRules.NewFields(Session, vehicleCategory))
            For Each f As DataRow In customTable.Rows
                Dim fieldId = CLng(f("Id")), kind = CStr(f("Kind")), label = CStr(f("Label")), value = CStr(f("Value"))
                customControls.Add(fieldId, InventoryFormRules.Editor(d, label & If(kind = "Date", " (MM-DD-YYYY)", ""), If(kind = "Date", InventoryFormRules.DisplayDate(value), value), If(kind = "Yes / No", "Yes|No", InventoryFormRules.Choices(optionDefinitions, "custom:" & fieldId.ToString(), ""))))
            Next
            d.Submit(Sub()
                         ' New items pass Id 0 and Revision 0. Blank money text goes through
                         ' ParseMoney, and the fleet dictionary is passed only for vehicles.
                         AssetStore.Save(Session, If(r Is Nothing, 0, CLng(r("Id"))), If(r Is Nothing, 0, CInt(r("Revision"))), tag.Text, name.Text, If(vehicle, "Vehicles", cat.Text), division.Text, If(vehicle, defaultValue("SerialNumber"), serial.Text), manufacturer.Text, model.Text, condition.Text, location.Text, acquired.Text.Trim(), inspectionDue.Text.Trim(), notes.Text, status.Text, AssetStore.ParseMoney(purchaseCost.Text), AssetStore.ParseMoney(currentValue.Text), If(vehicle, fleetControls.ToDictionary(Function(x) x.Key, Function(x) x.Value.Text, StringComparer.Ordinal), Nothing), customControls.ToDictionary(Function(x) x.Key, Function(x) x.Value.Text))
                     End Sub, "Save")
            If d.ShowDialog(Me) = DialogResult.OK Then
                ResumeWorkspace()
                ' After saving a vehicle the page switches to the fleet view so the saved vehicle
                ' is visible.
                If vehicle Then categoryFilter.SelectedItem = "Vehicles"
            End If
        End Using
    End Sub
    Private Sub AssignVehicle()
        Dim r = SelectedAsset()
        ' Only Available non-vehicle items can be installed in a vehicle.
        If CStr(r("Category")) = "Vehicles" OrElse CStr(r("Status")) <> "Available" Then Throw New InvalidOperationException("Select an available non-vehicle inventory item.")
        Dim vehicles = AssetStore.VehiclesFor(Session, r)
        If vehicles.Rows.Count = 0 Then Throw New InvalidOperationException("No eligible vehicles. Register a vehicle with a unit number first.")
        Using d As New EditorDialog("Assign asset to vehicle")
            ' The employee picker is reused with the vehicles table, and its SelectedValue is
            ' passed as the vehicle's Id.
            Dim unit = d.EmployeeField("Vehicle / Unit #", vehicles, Nothing, False), notes = d.MultilineField("Installation / assignment notes", "", 1000)
            d.Submit(Sub() AssetStore.AssignToVehicle(Session, CLng(r("Id")), CInt(r("Revision")), CLng(unit.SelectedValue), notes.Text), "Assign to vehicle")
            If d.ShowDialog(Me) = DialogResult.OK Then ResumeWorkspace()
        End Using
    End Sub
    Private Sub ShowVehicleEquipment()
        ' Only vehicles with a unit number are listed, sorted by unit number as text.
        Dim selection As DataRow = Nothing, units = AssetStore.List(Session).AsEnumerable().Where(Function(v) String.Equals(CStr(v("Category")), "Vehicles", StringComparison.OrdinalIgnoreCase) AndAlso CStr(v("UnitNumber")) <> "").OrderBy(Function(v) CStr(v("UnitNumber"))).ToArray()
        If units.Length = 0 Then Throw New InvalidOperationException("No registered vehicles in your authorized scope.")
        Using d As New EditorDialog("Equipment assigned to a unit")
            Dim unit = d.ChoiceField("Select vehicle / unit #", units.Select(Function(v) "Unit " & CStr(v("UnitNumber")) & " • " & CStr(v("Manufacturer")) & " " & CStr(v("Model")) & " [" & CStr(v("AssetTag")) & "]").ToArray(), "")
            ' The choice labels are built from units in the same order, so the selected index maps
            ' straight back to the vehicle row.
            d.Submit(Sub() selection = units(unit.SelectedIndex), "View equipment")
            If d.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
        End Using
        ' Totals skip blank amounts, and the unknown counts report how many were skipped for each.
        Dim rows = AssetStore.VehicleEquipment(Session, CLng(selection("Id"))), knownCost = rows.AsEnumerable().Where(Function(r) Not r.IsNull("PurchaseCost")).Sum(Function(r) Convert.ToDecimal(r("PurchaseCost"))), knownValue = rows.AsEnumerable().Where(Function(r) Not r.IsNull("CurrentValue")).Sum(Function(r) Convert.ToDecimal(r("CurrentValue"))), missingCost = rows.AsEnumerable().Count(Function(r) r.IsNull("PurchaseCost")), missingValue = rows.AsEnumerable().Count(Function(r) r.IsNull("CurrentValue"))
        Using f As New WorkforceForm With {.Text = "Unit " & CStr(selection("UnitNumber")) & " • assigned equipment", .Size = New Size(1050, 620), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
            Dim g = UiKit.Table()
            UiKit.ConfigureAutoTable(g, rows.DefaultView.ToTable(False, "AssetTag", "ItemName", "Category", "SerialNumber", "Condition", "PurchaseCost", "CurrentValue", "InspectionDue"))
            g.Columns("PurchaseCost").DefaultCellStyle.Format = "C2" : g.Columns("CurrentValue").DefaultCellStyle.Format = "C2"
            ' The footer marks the value as partial whenever any equipment value is blank.
            Dim summaryText = String.Format("{0} items • Known equipment cost {1:C2} ({2} unknown) • Known equipment value {3:C2} ({4} unknown)", rows.Rows.Count, knownCost, missingCost, knownValue, missingValue), totals = UiKit.Label(String.Format("Known equipment value: {0:C2}", knownValue) & If(missingValue > 0, " (partial total; some values unknown)", ""), 11, True, UiKit.Forest)
            totals.Dock = DockStyle.Bottom : totals.Height = 45 : totals.Padding = New Padding(12)
            f.Controls.Add(UiKit.TableCard(g)) : f.Controls.Add(totals) : f.Controls.Add(UiKit.FullHeading("Unit " & CStr(selection("UnitNumber")) & " • equipment", summaryText))
            f.ShowDialog(Me)
        End Using
    End Sub
    Private Sub IssueSelected()
        Dim r = SelectedAsset()
        If CStr(r("Status")) <> "Available" Then Throw New InvalidOperationException("Only available items can be issued.")
        ' An asset in the "Agency" division can go to any assignee; otherwise only assignees whose
        ' division matches, ignoring case, are offered.
        Dim employees = AssetStore.Assignees(Session), scoped = employees.Clone()
        For Each e As DataRow In employees.Rows
            If CStr(r("Division")) = "Agency" OrElse String.Equals(CStr(e("Division")), CStr(r("Division")), StringComparison.OrdinalIgnoreCase) Then scoped.ImportRow(e)
        Next

        If scoped.Rows.Count = 0 Then Throw New InvalidOperationException("No eligible employees in this division.")
        Using d As New EditorDialog("Issue " & CStr(r("AssetTag")))
            Dim e = d.EmployeeField("Employee", scoped, Nothing, False), n = d.MultilineField("Issuance / condition notes", "", 1000)
            d.Submit(Sub() AssetStore.Issue(Session, CLng(r("Id")), CInt(r("Revision")), CLng(e.SelectedValue), n.Text), "Issue asset")
            If d.ShowDialog(Me) = DialogResult.OK Then ResumeWorkspace()
        End Using
    End Sub
    Private Sub ReturnSelected()
        Dim r = SelectedAsset()
        ' Only Issued or Vehicle assigned items can be returned, and the destination is limited to
        ' Available or Maintenance.
        If Not {"Issued", "Vehicle assigned"}.Contains(CStr(r("Status"))) Then Throw New InvalidOperationException("Select an assigned asset.")
        Using d As New EditorDialog("Return " & CStr(r("AssetTag")))
            Dim c = InventoryFormRules.Editor(d, "Condition on return", CStr(r("Condition")), InventoryFormRules.Choices(InventoryFormRules.Read(Session, CStr(r("Category"))), "Condition", "New|Excellent|Good|Fair|Poor|Damaged|Unserviceable")), s = d.ChoiceField("Destination status", {"Available", "Maintenance"}, ""), n = d.MultilineField("Return reason / notes", "", 1000)
            d.Submit(Sub() AssetStore.ReturnItem(Session, CLng(r("Id")), CInt(r("Revision")), c.Text, s.Text, n.Text), "Record return")
            If d.ShowDialog(Me) = DialogResult.OK Then ResumeWorkspace()
        End Using
    End Sub
    ''' <summary>
    ''' Copies the decoded image into a new Bitmap so the memory stream can be disposed; an image
    ''' loaded with FromStream needs its stream for as long as it lives. Null data gives no image.
    ''' </summary>
    Private Shared Function DecodePhoto(data As Byte()) As Image
        If data Is Nothing Then Return Nothing
        Using m As New IO.MemoryStream(data), img = Image.FromStream(m, False, True)
            Return New Bitmap(img)
        End Using
    End Function
    ''' <summary>
    ''' Checks the photo before decoding and re-encoding it: files must be at most 20 MB and width ×
    ''' height at most 40,000,000 pixels.
    ''' </summary>
    Private Shared Function PreparePhoto(path As String) As Byte()
        If New IO.FileInfo(path).Length > 20971520 Then Throw New ArgumentException("Select a photo under 20 MB.")
        Using source = Image.FromFile(path)
            If source.Width * CLng(source.Height) > 40000000 Then Throw New ArgumentException("Photo dimensions are too large. Resize first.")
            ' Scales the longest side down to 1000 pixels and never enlarges. Example: 4000×3000
            ' gives ratio 0.25 and a 1000×750 copy, while 800×600 stays 800×600.
            Dim ratio = Math.Min(1.0R, 1000 / Math.Max(source.Width, source.Height))
            Using copy As New Bitmap(Math.Max(1, CInt(source.Width * ratio)), Math.Max(1, CInt(source.Height * ratio)), PixelFormat.Format24bppRgb)
                Using g = Graphics.FromImage(copy)
                    ' The white fill flattens any transparency before drawing into the 24-bit
                    ' copy, which is then saved as JPEG.
                    g.Clear(Color.White) : g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic : g.DrawImage(source, 0, 0, copy.Width, copy.Height)
                End Using
                Using output As New IO.MemoryStream()
                    copy.Save(output, ImageFormat.Jpeg) : Return output.ToArray()
                End Using
            End Using
        End Using
    End Function
    Private Sub PhotoDialog()
        ' The photo belongs to the item group and is looked up through the selected asset's Id.
        ' changed records whether a save happened, so the grid reloads only after a real change.
        Dim r = SelectedAsset(), id = CLng(r("Id")), photo = AssetStore.GroupPhoto(Session, id), changed = False
        Using photoView As New WorkforceForm With {.Text = "Shared reference photo — " & CStr(r("ItemName")), .Size = New Size(740, 590), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
            Dim pic As New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.White, .Image = DecodePhoto(photo)}
            Dim actions = UiKit.Toolbar(DockStyle.Bottom, Nothing), close = UiKit.Button("Close", False, 100)
            AddHandler close.Click, Sub() photoView.Close()
            ' Upload and remove are offered only to managers and only when the asset's Lifecycle
            ' is not Deleted.
            If AssetStore.CanManage(Session) AndAlso CStr(r("Lifecycle")) <> "Deleted" Then
                Dim upload = UiKit.Button("Upload / replace photo", True, 195), remove = UiKit.Button("Remove shared photo", False, 185)
                AddHandler upload.Click, Sub()
                                             Try
                                                 Using chooser As New OpenFileDialog With {.Filter = "Image files (*.jpg;*.jpeg;*.png;*.bmp)|*.jpg;*.jpeg;*.png;*.bmp", .CheckFileExists = True, .Multiselect = False}
                                                     If chooser.ShowDialog(photoView) <> DialogResult.OK Then Exit Sub
                                                     ' The user must confirm the shared use before the
                                                     ' file is processed or saved.
                                                     If MessageBox.Show(photoView, "Use this reference photo for every asset with this name and category? Do not include serial numbers, access codes or personal information.", "Shared photo", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
                                                     Dim replacement = PreparePhoto(chooser.FileName)
                                                     ' Both the new bytes and the photo loaded when the
                                                     ' dialog opened are passed to the store along with
                                                     ' the group keys.
                                                     AssetStore.SaveGroupPhoto(Session, id, CStr(r("GroupCategory")), CStr(r("GroupName")), replacement, photo)
                                                     changed = True
                                                     photoView.Close()
                                                 End Using
                                             Catch ex As Exception
                                                 UiKit.ErrorBox(ex)
                                             End Try
                                         End Sub
                AddHandler remove.Click, Sub()
                                             Try
                                                 If MessageBox.Show(photoView, "Remove the reference photo for all matching items?", "Remove photo", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Exit Sub
                                                 AssetStore.SaveGroupPhoto(Session, id, CStr(r("GroupCategory")), CStr(r("GroupName")), Nothing, photo)
                                                 changed = True
                                                 photoView.Close()
                                             Catch ex As Exception
                                                 UiKit.ErrorBox(ex)
                                             End Try
                                         End Sub
                ' Remove is disabled when the group has no photo.
                remove.Enabled = photo IsNot Nothing : actions.Controls.AddRange({upload, remove})
            End If
            actions.Controls.Add(close)
            photoView.Controls.Add(pic) : photoView.Controls.Add(actions) : photoView.Controls.Add(UiKit.FullHeading(CStr(r("ItemName")), CStr(r("Category")) & " • One reference photo for matching items (not an individual condition record)."))
            Try
                photoView.ShowDialog(Me)
            Finally
                ' The decoded image is disposed after the dialog closes, even if showing it threw.
                If pic.Image IsNot Nothing Then pic.Image.Dispose()
            End Try
        End Using
        If changed Then ResumeWorkspace()
    End Sub
    Private Sub Details()
        Dim r = SelectedAsset()
        Using f As New WorkforceForm With {.Text = "Asset • " & CStr(r("AssetTag")), .Size = New Size(1000, 650), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
            ' The top panel is taller for vehicles to fit the fleet fields; it shows the group
            ' photo when one exists, and the category illustration otherwise.
            Dim hero As New WorkforceSurface With {.Dock = DockStyle.Top, .Height = If(CStr(r("Category")) = "Vehicles", 320, 245), .Padding = New Padding(12), .BackColor = Color.White}, photo = DecodePhoto(AssetStore.GroupPhoto(Session, CLng(r("Id")))), shown As Control
            If photo Is Nothing Then
                shown = New AssetIllustration(CStr(r("Category"))) With {.Dock = DockStyle.Left, .Width = 150}
            Else
                shown = New PictureBox With {.Dock = DockStyle.Left, .Width = 200, .SizeMode = PictureBoxSizeMode.Zoom, .Image = photo, .BackColor = Color.White}
                ' The decoded photo is disposed together with the details form.
                AddHandler f.Disposed, Sub() photo.Dispose()
            End If
            Dim textBox As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .BorderStyle = BorderStyle.None, .BackColor = Color.White, .ScrollBars = ScrollBars.Vertical, .Font = UiKit.F(11, False)}
            textBox.Text = String.Join(vbCrLf, {CStr(r("ItemName")) & "  •  " & CStr(r("AssetTag")), "Division: " & CStr(r("Division")) & "   |   Category: " & CStr(r("Category")), "Serial: " & CStr(r("SerialNumber")) & "   |   " & CStr(r("Manufacturer")) & " " & CStr(r("Model")), "Status: " & CStr(r("Status")) & "   |   Condition: " & CStr(r("Condition")), "Assigned to: " & CStr(r("AssignedTo")), "Location: " & CStr(r("Location")), "Acquired: " & CStr(r("AcquiredDate")) & "   |   Inspection due: " & CStr(r("InspectionDue")), CStr(r("Notes"))})
            textBox.AppendText(vbCrLf & "Purchase cost: " & If(r.IsNull("PurchaseCost"), "Not entered", Convert.ToDecimal(r("PurchaseCost")).ToString("C2")) & "   |   Current value: " & If(r.IsNull("CurrentValue"), "Not entered", Convert.ToDecimal(r("CurrentValue")).ToString("C2")))
            ' For vehicles the whole text, including the cost line appended above, is replaced by
            ' a fleet layout, and the fleet fields are appended in label order.
            If String.Equals(CStr(r("Category")), "Vehicles", StringComparison.OrdinalIgnoreCase) Then
                textBox.Text = String.Join(vbCrLf, {"Unit " & CStr(r("UnitNumber")) & " • " & CStr(r("ItemName")), "Fleet asset ID: " & CStr(r("AssetTag")), "Vehicle: " & CStr(r("VehicleYear")) & " " & CStr(r("Manufacturer")) & " " & CStr(r("Model")), "Division: " & CStr(r("Division")), "Status: " & CStr(r("Status")) & " | Condition: " & CStr(r("Condition")), "Assigned driver: " & CStr(r("AssignedTo")), "Vehicle location: " & CStr(r("Location")), "Acquired: " & CStr(r("AcquiredDate")) & " | Vehicle inspection due: " & CStr(r("InspectionDue")), "Vehicle purchase cost: " & If(r.IsNull("PurchaseCost"), "Not entered", Convert.ToDecimal(r("PurchaseCost")).ToString("C2")), "Vehicle current value: " & If(r.IsNull("CurrentValue"), "Not entered", Convert.ToDecimal(r("CurrentValue")).ToString("C2")), "Vehicle notes: " & CStr(r("Notes"))})
                For i = 0 To AssetStore.FleetFields.Length - 1 : textBox.AppendText(vbCrLf & AssetStore.FleetLabels(i) & ": " & CStr(r(AssetStore.FleetFields(i)))) : Next
            End If
            hero.Controls.Add(textBox) : hero.Controls.Add(shown)
            Dim history = AssetStore.History(Session, CLng(r("Id")))
            If String.Equals(CStr(r("Category")), "Vehicles", StringComparison.OrdinalIgnoreCase) Then
                ' Vehicle history drops rows whose Action starts with "Equipment". The loop runs
                ' backwards so each removal does not shift rows not yet visited.
                For i = history.Rows.Count - 1 To 0 Step -1
                    If CStr(history.Rows(i)("Action")).StartsWith("Equipment", StringComparison.OrdinalIgnoreCase) Then history.Rows.RemoveAt(i)
                Next
            End If
            Dim g = UiKit.Table() : UiKit.ConfigureAutoTable(g, history)
            Dim a = UiKit.Toolbar(DockStyle.Bottom, Nothing)
            ' Managers get action buttons that fit the status, plus edit and status change; each
            ' button closes the details form, then runs its action and shows any error.
            If AssetStore.CanManage(Session) Then
                Dim actions As New List(Of KeyValuePair(Of String, Action))
                If CStr(r("Status")) = "Available" Then
                    actions.Add(New KeyValuePair(Of String, Action)(If(CStr(r("Category")) = "Vehicles", "Assign driver", "Issue to employee"), AddressOf IssueSelected))
                    If CStr(r("Category")) <> "Vehicles" Then actions.Add(New KeyValuePair(Of String, Action)("Assign to vehicle", AddressOf AssignVehicle))
                End If
                If {"Issued", "Vehicle assigned"}.Contains(CStr(r("Status"))) Then actions.Add(New KeyValuePair(Of String, Action)("Return", AddressOf ReturnSelected))
                actions.Add(New KeyValuePair(Of String, Action)("Edit", Sub() EditAsset(True))) : actions.Add(New KeyValuePair(Of String, Action)("Change status", AddressOf ChangeStatus))
                For Each item In actions
                    Dim action = item.Value, button = UiKit.Button(item.Key, True, 155)
                    AddHandler button.Click, Sub()
                                                 f.Close()
                                                 Try
                                                     action()
                                                 Catch ex As Exception
                                                     UiKit.ErrorBox(ex)
                                                 End Try
                                             End Sub
                    a.Controls.Add(button)
                Next
            End If
            f.Controls.Add(UiKit.TableCard(g)) : f.Controls.Add(a) : f.Controls.Add(hero) : f.Controls.Add(UiKit.FullHeading("Custody history", "Registration, issue, return and updates • shared item reference photo (if uploaded)")) : f.ShowDialog(Me)
        End Using
    End Sub
End Class
