Option Strict On
Imports System.Drawing.Printing

''' <summary>
''' Panel for one employee that rebuilds its whole control tree from store data on every Reload.
''' Field edits and typed passwords live only in the draft dictionaries until a save runs. Every
''' write first asks BeforeWrite through AllowWrite and then signals AfterWrite through NotifyWrite.
''' Nothing loads until SetContext has been called with unlocked set to True.
''' </summary>
Friend NotInheritable Class OnboardingPanel
    Inherits Panel

    ''' <summary>
    ''' Snapshot of one unsaved field edit. Revision and TemplateRevision are copied from the row on
    ''' the first changed keystroke and are not refreshed afterwards, so SaveRow sends the revisions
    ''' that the edit was based on, even after later reloads.
    ''' </summary>
    Private Class Draft
        Public Detail As String
        Public Revision As Integer
        Public TemplateRevision As Integer
    End Class

    Private ReadOnly session As UserSession
    Private ReadOnly emp As Long
    ''' <summary>
    ''' Scrolling viewport for stack. Its SizeChanged handler caps stack's width so that content
    ''' wraps and grows downward.
    ''' </summary>
    Private ReadOnly scrollHost As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = UiKit.Background}
    Private ReadOnly stack As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .ColumnCount = 1, .BackColor = UiKit.Background, .Padding = New Padding(6)}
    ''' <summary>
    ''' One menu shared by every status button and refilled on each click. It is not added to
    ''' Controls, so the Disposed handler disposes it explicitly.
    ''' </summary>
    Private ReadOnly statusMenu As New ContextMenuStrip
    ''' <summary>
    ''' Unsaved field edits keyed by requirement Id. An entry exists only while the editor text
    ''' differs from the stored detail.
    ''' </summary>
    Private ReadOnly drafts As New Dictionary(Of String, Draft)(StringComparer.Ordinal)
    ''' <summary>
    ''' Plaintext password drafts keyed by credential slot. They are cleared when SetContext locks
    ''' the panel, after each save and on dispose.
    ''' </summary>
    Private ReadOnly passwordDrafts As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Maps each slot to the revision string of its stored password. The presence of a key alone
    ''' decides whether "saved" and the View/Remove buttons appear. Reload replaces the whole
    ''' dictionary, which is why the field is not ReadOnly.
    ''' </summary>
    Private credentialRevisions As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Revision of the stored password at the moment a slot's draft was first created, later passed
    ''' to SaveOnboardingCredential.
    ''' </summary>
    Private ReadOnly passwordDraftRevisions As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Every password TextBox on screen for a slot. Several rows can share one slot, because
    ''' "v71-pcuser" and "v71-laptopuser" both map to "Laptop", so their boxes must be kept in step.
    ''' </summary>
    Private ReadOnly passwordEditors As New Dictionary(Of String, List(Of TextBox))(StringComparer.Ordinal)
    ''' <summary>
    ''' Set while one password box copies its text into its sibling boxes, so the sibling
    ''' TextChanged handlers do not re-record the draft or start syncing again.
    ''' </summary>
    Private syncingPasswordEditors As Boolean
    ''' <summary>
    ''' Id of the row that EditTemplate and ArchiveSelected act on. The Edit and Archive buttons set
    ''' it just before calling them.
    ''' </summary>
    Private selectedKey As String = ""
    ''' <summary>
    ''' Optional host veto checked before any write. When it returns False, the write is skipped or
    ''' an OperationCanceledException is thrown.
    ''' </summary>
    Friend Property BeforeWrite As Func(Of Boolean)
    Friend Property AfterWrite As Action
    Private ReadOnly summary As Label = UiKit.Label("", 11, True, UiKit.Forest)
    Private ReadOnly totals As Label = UiKit.Label("", 10, True, UiKit.Forest)
    Private ReadOnly issue As Button = UiKit.Button("Issue asset", True, 120)
    Private ReadOnly printAction As Button = UiKit.Button("Print record", False, 120)
    Private ReadOnly refreshAction As Button = UiKit.Button("Refresh", False, 100)
    Private ReadOnly design As New CheckBox With {.Text = "Template edit mode", .AutoSize = True, .Font = UiKit.F(10, True)}
    Private ReadOnly addField As Button = UiKit.Button("+ Add field / item", True, 155)
    ''' <summary>
    ''' Checklist rows plus the computed Linked* columns. The field is Nothing while the record is
    ''' locked.
    ''' </summary>
    Private records As DataTable
    Private inventory As DataTable
    ''' <summary>
    ''' True only after SetContext unlocked the record. Reload and every action button depend on it.
    ''' </summary>
    Private ready As Boolean
    Private employeeHeader As String = ""
    Private hire As String = ""
    Private due As String = ""

    ''' <summary>
    ''' Checked by EditTemplate, ArchiveSelected and PrintRecord before they touch shared data, and
    ''' exposed so a host can warn before leaving.
    ''' </summary>
    Friend ReadOnly Property HasPendingChanges As Boolean
        Get
            Return drafts.Count > 0 OrElse passwordDrafts.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' With no BeforeWrite handler attached, writes are always allowed.
    ''' </summary>
    Private Function AllowWrite() As Boolean
        Return BeforeWrite Is Nothing OrElse BeforeWrite.Invoke()
    End Function

    Private Sub NotifyWrite()
        AfterWrite?.Invoke()
    End Sub

    ''' <summary>
    ''' Builds the fixed chrome only. Section cards appear after SetContext unlocks the panel and a
    ''' Reload runs.
    ''' </summary>
    Public Sub New(s As UserSession, employeeId As Long)
        session = s
        emp = employeeId
        Dock = DockStyle.Fill
        BackColor = UiKit.Background
        Padding = New Padding(8)
        stack.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        scrollHost.Controls.Add(stack)
        ' Keeps stack narrower than the viewport, minus room for the vertical scrollbar. For
        ' example, a client width of 800 with a 17 px scrollbar gives a maximum of 779 px, and the
        ' width never drops below 320.
        AddHandler scrollHost.SizeChanged,
            Sub()
                stack.MaximumSize = New Size(
                    Math.Max(320, scrollHost.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 4), 0)
            End Sub
        Dim action = UiKit.Toolbar(DockStyle.Top, Nothing)
        action.Controls.AddRange({refreshAction, printAction, design, addField})
        ' The template checkbox is visible only for the "Administrator" role. UpdateButtons
        ' handles its enabled state separately.
        design.Visible = s.Role = "Administrator"
        summary.Dock = DockStyle.Top
        summary.AutoSize = False
        summary.Height = 42
        ' Docking is laid out from the last-added control back to the first, so summary takes the
        ' very top, the toolbar sits below it, and scrollHost fills whatever space remains.
        Controls.Add(scrollHost)
        Controls.Add(action)
        Controls.Add(summary)
        ' Every handler runs through Guard, so store or validation exceptions become an error box
        ' instead of escaping the event.
        AddHandler refreshAction.Click, Sub() Guard(AddressOf Reload)
        AddHandler design.CheckedChanged, Sub() Guard(AddressOf Reload)
        AddHandler addField.Click, Sub() Guard(Sub() EditTemplate(True))
        AddHandler issue.Click, Sub() Guard(Sub() IssueAsset("*", ""))
        AddHandler printAction.Click, Sub() Guard(AddressOf PrintRecord)
        ' Drops password drafts and editor references from memory when the panel goes away.
        AddHandler Disposed,
            Sub()
                passwordDrafts.Clear()
                passwordDraftRevisions.Clear()
                passwordEditors.Clear()
                statusMenu.Dispose()
            End Sub
        ' At this point ready is False, so every action starts disabled.
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Returns "" both for a missing row and for a DBNull value, which lets callers compare against
    ''' "" without null checks.
    ''' </summary>
    Private Shared Function TextOf(r As DataRow, key As String) As String
        If r Is Nothing OrElse r.IsNull(key) Then Return ""
        Return Convert.ToString(r(key), Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Matches on the text form of Id, the same form used for selectedKey and the draft keys. It
    ''' returns Nothing when nothing has loaded.
    ''' </summary>
    Private Function SelectedRow() As DataRow
        Return records?.AsEnumerable().FirstOrDefault(
            Function(r) TextOf(r, "Id") = selectedKey)
    End Function

    ''' <summary>
    ''' Shows any exception in an error box and swallows it, including the
    ''' OperationCanceledException thrown when AllowWrite refuses.
    ''' </summary>
    Private Sub Guard(action As Action)
        Try
            action()
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Must be called before any load. A hire date that does not parse leaves the review target as
    ''' "Not set"; otherwise the target is seven days after the hire date, written month-day-year.
    ''' </summary>
    Public Sub SetContext(header As String, hireDate As String, unlocked As Boolean)
        employeeHeader = header
        hire = InventoryFormRules.DisplayDate(hireDate)
        ready = unlocked
        Dim hired As Date
        due = If(Date.TryParse(hireDate, hired), hired.AddDays(7).ToString("MM-dd-yyyy"),
            "Not set")
        ' Locking discards the loaded data and password drafts and tears down the cards, so
        ' nothing protected remains on screen.
        If Not ready Then
            records = Nothing
            inventory = Nothing
            passwordDrafts.Clear()
            passwordDraftRevisions.Clear()
            ClearSections()
            summary.Text = "Protected personnel record unavailable."
            totals.Text = "Inventory unavailable."
        End If
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Does nothing until the panel is unlocked.
    ''' </summary>
    Public Sub RefreshIfReady()
        If ready Then Guard(AddressOf Reload)
    End Sub

    ''' <summary>
    ''' Issuing equipment needs all three: an unlocked record, the "EditHR" permission and asset
    ''' management rights. The per-row Assign buttons copy issue.Enabled.
    ''' </summary>
    Private Sub UpdateButtons()
        issue.Enabled = ready AndAlso Access.Can(session, "EditHR") AndAlso AssetStore.CanManage(session)
        design.Enabled = ready AndAlso session.Role = "Administrator"
        ' The Add button appears only while an administrator has template edit mode checked, and
        ' it is enabled only once the record is unlocked.
        addField.Visible = design.Visible AndAlso design.Checked
        addField.Enabled = ready AndAlso design.Checked
        refreshAction.Enabled = ready
        printAction.Enabled = ready
    End Sub

    ''' <summary>
    ''' Loads checklist rows, credential revisions, inventory and links, derives the display
    ''' columns, updates the summaries, then rebuilds every card. Any unsaved editor text survives
    ''' only through drafts.
    ''' </summary>
    Private Sub Reload()
        If ready = False Then Exit Sub
        UpdateButtons()
        records = OnboardingStore.Read(session, emp)
        ' Without the right to manage credentials, an empty map is used, so no slot ever shows as
        ' saved.
        credentialRevisions = If(PersonnelFiles.CanManageOnboardingCredentials(session),
            PersonnelFiles.OnboardingCredentialRevisions(session, emp),
            New Dictionary(Of String, String)(StringComparer.Ordinal))
        inventory = AssetStore.ForEmployee(session, emp)
        ' Custody is computed here and not stored. It feeds the inventory card and the printout.
        If inventory.Columns.Contains("Custody") = False Then inventory.Columns.Add("Custody", GetType(String))
        For Each asset In inventory.Rows.Cast(Of DataRow)()
            ' A vehicle-installed item shows "Installed • Unit <AssignedUnit>". An item in the
            ' "Vehicles" category shows "Unit <UnitNumber>". Anything else shows "Direct issue".
            asset("Custody") = If(Not asset.IsNull("VehicleAssetId"), "Installed • Unit " & TextOf(asset, "AssignedUnit"),
                If(CStr(asset("Category")) = "Vehicles", "Unit " & TextOf(asset, "UnitNumber"), "Direct issue"))
        Next
        ' Read returns a new table on each call, so adding these columns again on every Reload
        ' does not collide.
        records.Columns.Add("LinkedAssets", GetType(String))
        records.Columns.Add("LinkedCost", GetType(String))
        records.Columns.Add("LinkedValue", GetType(String))
        Dim links = OnboardingStore.Links(session, emp)
        For Each record In records.Rows.Cast(Of DataRow)()
            ' Links belong to a row when their TemplateId text equals the row's Id. Only links
            ' whose asset is in the current inventory are shown.
            Dim assetIds = links.AsEnumerable().Where(Function(l) CStr(l("TemplateId")) = CStr(record("Id"))) _
                .Select(Function(l) CLng(l("AssetId"))).ToArray()
            Dim linked = inventory.AsEnumerable().Where(Function(a) assetIds.Contains(CLng(a("Id")))).ToArray()
            ' One line per linked asset, joined by line feeds: name | maker model | tag | SN
            ' serial, then an optional unit and the assignment attributes.
            record("LinkedAssets") = String.Join(vbLf, linked.Select(
                Function(a) TextOf(a, "ItemName") & " | " & TextOf(a, "Manufacturer") & " " &
                    TextOf(a, "Model") & " | " & TextOf(a, "AssetTag") & " | SN " & TextOf(a, "SerialNumber") &
                    If(TextOf(a, "UnitNumber") = "", "", " | Unit " & TextOf(a, "UnitNumber")) &
                    InventoryAttributes(a)))
            ' CopyToDataTable throws on an empty sequence, so the cost and value columns stay
            ' empty for rows without links.
            If linked.Length > 0 Then
                Dim linkedTable = linked.CopyToDataTable()
                record("LinkedCost") = MoneySummary(linkedTable, "PurchaseCost")
                record("LinkedValue") = MoneySummary(linkedTable, "CurrentValue")
            End If
        Next
        ' For example, 12 rows with 9 of them "Complete" or "Not applicable" produce "9 / 12
        ' resolved".
        Dim resolved = records.AsEnumerable().Count(Function(r) {"Complete", "Not applicable"}.Contains(CStr(r("State"))))
        summary.Text = $"{resolved} / {records.Rows.Count} resolved  |  Final review target: {due}"
        totals.Text = "Current custody only • " & inventory.Rows.Count.ToString() & " item(s)" & Environment.NewLine &
            "Purchase cost: " & MoneySummary(inventory, "PurchaseCost") & "   |   Current value: " &
            MoneySummary(inventory, "CurrentValue") & Environment.NewLine &
            "Includes assigned vehicle and installed items; confirm no overlapping bundled values. Unknown amounts are not counted."
        BuildSections()
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Sections appear in the order they first occur in records. Names differing only by letter
    ''' case merge, keeping the first casing.
    ''' </summary>
    Private Function SectionNames() As String()
        Return If(records Is Nothing, Array.Empty(Of String)(),
            records.AsEnumerable().Select(Function(r) CStr(r("Section"))).Distinct(
                StringComparer.OrdinalIgnoreCase).ToArray())
    End Function

    ''' <summary>
    ''' Uses the same case-insensitive comparison as SectionNames, so each distinct name collects
    ''' all of its rows.
    ''' </summary>
    Private Function RowsInSection(section As String) As DataRow()
        Return If(records Is Nothing, Array.Empty(Of DataRow)(),
            records.AsEnumerable().Where(
                Function(r) String.Equals(CStr(r("Section")), section,
                StringComparison.OrdinalIgnoreCase)).ToArray())
    End Function

    ''' <summary>
    ''' Detaches the reused issue button and totals label before disposing the old cards, because
    ''' disposing a parent control also disposes its children. The password boxes die with their
    ''' cards, so their list is cleared here.
    ''' </summary>
    Private Sub ClearSections()
        passwordEditors.Clear()
        If issue.Parent IsNot Nothing Then issue.Parent.Controls.Remove(issue)
        If totals.Parent IsNot Nothing Then totals.Parent.Controls.Remove(totals)
        ' Takes a snapshot with ToArray because removing items while enumerating Controls would
        ' change the collection mid-loop.
        For Each ctl In stack.Controls.Cast(Of Control)().ToArray()
            stack.Controls.Remove(ctl)
            ctl.Dispose()
        Next
        stack.RowStyles.Clear()
        stack.RowCount = 0
    End Sub

    ''' <summary>
    ''' Appends child in a new auto-sized row at the bottom of a one-column table, docked to the top
    ''' so it stretches across the width.
    ''' </summary>
    Private Sub AppendRow(container As TableLayoutPanel, child As Control)
        Dim row = container.RowCount
        container.RowCount = row + 1
        container.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        child.Dock = DockStyle.Top
        container.Controls.Add(child, 0, row)
    End Sub

    ''' <summary>
    ''' White, auto-sizing, one-column card with a 12 px gap below it. It is also reused, restyled,
    ''' for the two columns inside each requirement row.
    ''' </summary>
    Private Shared Function VerticalCard() As TableLayoutPanel
        Dim card As New TableLayoutPanel With {
            .ColumnCount = 1, .RowCount = 0, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .BackColor = Color.White, .Margin = New Padding(0, 0, 0, 12), .Padding = New Padding(8)
        }
        card.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Return card
    End Function

    Private Shared Function WrapLabel(caption As String, bold As Boolean,
                                      colorValue As Color, Optional size As Single = 10) As Label
        Dim wrapped = UiKit.Label(caption, size, bold, colorValue)
        wrapped.AutoSize = True
        wrapped.Margin = New Padding(5, 5, 5, 5)
        Return wrapped
    End Function

    ''' <summary>
    ''' Lets a wrapping label follow its host's width. For example, a host 300 px wide limits the
    ''' label to 284 px, and the limit never drops below 100. A handler is added on each call, and
    ''' the cards are rebuilt on each Reload.
    ''' </summary>
    Private Shared Sub LimitLabel(l As Label, host As Control)
        Dim fit As Action = Sub() l.MaximumSize = New Size(Math.Max(100, host.ClientSize.Width - 16), 0)
        AddHandler host.SizeChanged, Sub() fit()
        fit()
    End Sub

    ''' <summary>
    ''' Repaints all cards while keeping the user's scroll position and suspending layout, so the
    ''' many AppendRow calls do not each trigger a relayout.
    ''' </summary>
    Private Sub BuildSections()
        ' AutoScrollPosition reports a negative Y, so it is negated here and assigned back as a
        ' positive value in Finally.
        Dim scrollOffset = -scrollHost.AutoScrollPosition.Y
        stack.MaximumSize = New Size(
            Math.Max(320, scrollHost.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 4), 0)
        stack.SuspendLayout()
        scrollHost.SuspendLayout()
        Try
            ClearSections()
            Dim sectionNames = Me.SectionNames()
            For Each sectionName In sectionNames
                Dim rows = RowsInSection(sectionName)
                If rows.Length = 0 Then Continue For
                Dim detailTable = VerticalCard()
                ' This count uses TextOf, so a null State counts as unresolved instead of failing
                ' the cast.
                Dim resolved = rows.Count(Function(r) {"Complete", "Not applicable"}.Contains(TextOf(r, "State")))
                Dim heading = WrapLabel(
                    $"{sectionName.ToUpperInvariant()}   •   {resolved}/{rows.Length} resolved",
                    True, Color.White, 11)
                heading.BackColor = UiKit.Forest
                heading.Padding = New Padding(10, 7, 10, 7)
                heading.Margin = New Padding(0, 0, 0, 5)
                AppendRow(detailTable, heading)
                For Each r In rows
                    AppendRow(detailTable, BuildRequirement(r))
                Next
                AppendRow(stack, detailTable)
            Next
            ' Inventory card: heading, totals, the shared Issue button, then one label per item in
            ' current custody.
            Dim assetTable = VerticalCard()
            Dim assetHead = WrapLabel("LIVE ASSIGNED INVENTORY", True, UiKit.Forest, 12)
            AppendRow(assetTable, assetHead)
            totals.AutoSize = True
            totals.Dock = DockStyle.Top
            AppendRow(assetTable, totals)
            LimitLabel(totals, assetTable)
            AppendRow(assetTable, issue)
            If inventory.Rows.Count = 0 Then
                AppendRow(assetTable, WrapLabel("No currently assigned assets.", False, UiKit.Muted))
            End If
            For Each asset In inventory.Rows.Cast(Of DataRow)()
                Dim l = WrapLabel(
                    TextOf(asset, "ItemName") & "  |  " & TextOf(asset, "Category") & Environment.NewLine &
                    "ID: " & TextOf(asset, "AssetTag") & "  •  Serial: " & TextOf(asset, "SerialNumber") &
                    "  •  " & TextOf(asset, "Custody") & Environment.NewLine &
                    "Condition: " & TextOf(asset, "Condition") & "  •  " & TextOf(asset, "Status") &
                    InventoryAttributes(asset) & "  •  Cost: " & MoneyValue(asset, "PurchaseCost") &
                    "  •  Value: " & MoneyValue(asset, "CurrentValue"), False, UiKit.Ink)
                AppendRow(assetTable, l)
                LimitLabel(l, assetTable)
            Next
            AppendRow(stack, assetTable)
        Finally
            stack.ResumeLayout(True)
            scrollHost.ResumeLayout(True)
            ' Restoring in Finally puts the view back near where it was, even if building a card
            ' threw.
            scrollHost.AutoScrollPosition = New Point(0, scrollOffset)
        End Try
    End Sub

    ''' <summary>
    ''' Formats in the current culture's currency. A null value shows as "Unknown" instead of zero.
    ''' </summary>
    Private Shared Function MoneyValue(r As DataRow, key As String) As String
        Return If(r.IsNull(key), "Unknown", Convert.ToDecimal(r(key)).ToString("C2"))
    End Function

    ''' <summary>
    ''' Builds one requirement as three columns: label and audit lines, a status button, then the
    ''' editor plus any save, credential, asset or template buttons. All event handlers close over
    ''' the row r and its Id.
    ''' </summary>
    Private Function BuildRequirement(r As DataRow) As Control
        Dim id = TextOf(r, "Id")
        Dim canonical = TextOf(r, "CanonicalId")
        Dim kind = TextOf(r, "FieldKind")
        Dim row As New TableLayoutPanel With {
            .ColumnCount = 3, .RowCount = 1, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = New Padding(0, 0, 0, 3), .Padding = New Padding(4),
            .BackColor = Color.FromArgb(249, 247, 252)
        }
        With row
            ' The middle column is a fixed 142 px for the 132 px status button. The two text
            ' columns split the remaining width 43 to 57.
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 43))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 142))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 57))
            .RowStyles.Add(New RowStyle(SizeType.AutoSize))
        End With
        Dim detailColumn = VerticalCard()
        Dim actionColumn = VerticalCard()
        detailColumn.Margin = New Padding(0)
        actionColumn.Margin = New Padding(0)
        detailColumn.Padding = New Padding(2)
        actionColumn.Padding = New Padding(2)
        detailColumn.BackColor = row.BackColor
        actionColumn.BackColor = row.BackColor
        detailColumn.Dock = DockStyle.Top
        actionColumn.Dock = DockStyle.Top
        row.Controls.Add(detailColumn, 0, 0)
        row.Controls.Add(actionColumn, 2, 0)

        Dim labelControl = WrapLabel(TextOf(r, "Label"), True, UiKit.Ink)
        AppendRow(detailColumn, labelControl)
        LimitLabel(labelControl, detailColumn)
        Dim responsibleControl = WrapLabel(TextOf(r, "Responsible"), False, UiKit.Muted, 8.5)
        AppendRow(detailColumn, responsibleControl)
        LimitLabel(responsibleControl, detailColumn)
        If TextOf(r, "RecordedBy") <> "" Then
            Dim recorded = WrapLabel(
                "Updated by " & TextOf(r, "RecordedBy") & " • " & TextOf(r, "RecordedUtc"),
                False, UiKit.Muted, 8)
            AppendRow(detailColumn, recorded)
            LimitLabel(recorded, detailColumn)
        End If

        ' Rows become read-only while template edit mode is on, so answers and template changes
        ' are never edited at the same time.
        Dim editable = ready AndAlso OnboardingStore.CanEdit(session, id) AndAlso Not design.Checked
        Dim state = TextOf(r, "State")
        ' The stored state "Complete" is displayed as "Completed". The ▾ marks the button as a
        ' menu.
        Dim status = UiKit.Button(If(state = "Complete", "Completed", state) & " ▾", False, 132)
        status.Dock = DockStyle.Top
        status.Enabled = editable
        ' Green text for resolved states and red for "Needs review". The background colour
        ' separates "Complete", "Pending", "In progress" and everything else.
        status.ForeColor = If(state = "Complete" OrElse state = "Not applicable", Color.DarkGreen,
            If(state = "Needs review", Color.Firebrick, UiKit.Forest))
        status.BackColor = If(state = "Complete", Color.Honeydew,
            If(state = "Pending", Color.LemonChiffon, If(state = "In progress", UiKit.Mint, Color.WhiteSmoke)))
        row.Controls.Add(status, 1, 0)

        ' Date fields are shown through DisplayDate. The same conversion is applied in
        ' contentChanged, so an untouched date does not count as a change.
        Dim detail = If(kind = "Date", InventoryFormRules.DisplayDate(TextOf(r, "Detail")), TextOf(r, "Detail"))
        Dim pending As Draft = Nothing
        ' A rebuild after Reload shows the unsaved draft text instead of the stored value, so
        ' edits survive a refresh.
        If drafts.TryGetValue(id, pending) Then detail = pending.Detail
        Dim editor As Control = Nothing
        ' Asset rows get no text editor. Checklist rows get one only when their CanonicalId
        ' appears in this list. All other kinds always get one.
        If TextOf(r, "AssetCategory") = "" AndAlso (kind <> "Checklist" OrElse
                                                     {"seed-005", "seed-007", "seed-021", "seed-026", "seed-025",
                                                       "v71-poststatus", "v71-postnum"}.Contains(canonical)) Then
            Dim choices As String() = Nothing
            ' Fixed pick lists for a few canonical ids. Any other id falls through to a free-text
            ' box.
            If canonical = "v71-drugsite" Then
                choices = {"", "Sedalia, MO", "Clinton, MO"}
            ElseIf canonical = "v71-startshift" OrElse canonical = "v71-ftoshift" Then
                choices = {"", "Day", "Mid", "Night"}
            ElseIf canonical = "v71-ftoname" Then
                ' Builds the officer list from active employees other than this one whose
                ' personnel record has IsFieldTrainingOfficer "1". Each entry reads "First Last |
                ' DSN value", with an empty first choice.
                Dim officers As New List(Of String) From {""}
                For Each employee In StoreTime.AllEmployeesForHR(session).Rows.Cast(Of DataRow)().Where(Function(x) CInt(x("Active")) = 1 AndAlso CLng(x("Id")) <> emp)
                    Try
                        Dim record = PersonnelFiles.LoadRecord(session, CLng(employee("Id")))
                        If Convert.ToString(record("IsFieldTrainingOfficer")) = "1" Then
                            officers.Add(Convert.ToString(record("FirstName")) & " " & Convert.ToString(record("LastName")) &
                                                " | DSN " & Convert.ToString(record("DSN")))
                        End If
                    Catch ex As UnauthorizedAccessException
                    End Try
                Next
                choices = officers.ToArray()
            End If
            If choices IsNot Nothing Then
                Dim combo = UiKit.Combo(200)
                ' Appends the current value and removes duplicates, so a stored value missing from
                ' the list stays selectable. For example, a detail of "Swing" gives "", "Day",
                ' "Mid", "Night", "Swing".
                combo.Items.AddRange(choices.Concat(New String() {detail}).Distinct().Cast(Of Object)().ToArray())
                combo.SelectedItem = detail
                editor = combo
            Else
                Dim prompt = If(kind = "Date", "MM-DD-YYYY",
                    If(kind = "Number", "Enter number", "Enter value"))
                Select Case canonical
                    Case "seed-005", "seed-021", "seed-026"
                        prompt = "Work email address"
                    Case "seed-007"
                        prompt = "Hourly pay rate ($)"
                    Case "v71-pcuser", "v71-laptopuser", "v71-csuser"
                        prompt = "Username"
                    Case "v71-poststatus"
                        prompt = "POST license status"
                    Case "v71-postnum"
                        prompt = "Missouri POST number"
                End Select
                ' Any canonical id that starts with "v71-" and ends with "time" is prompted as a
                ' four-digit 24-hour time.
                If canonical.EndsWith("time", StringComparison.Ordinal) AndAlso
                    canonical.StartsWith("v71-", StringComparison.Ordinal) Then prompt = "HHmm (24-hour time)"
                Dim input = UiKit.Input(prompt, 220)
                input.Text = detail
                input.MaxLength = 180
                input.ReadOnly = Not editable OrElse
                    {"seed-021", "seed-026", "seed-025"}.Contains(canonical)
                editor = input
            End If
            editor.Enabled = editable OrElse {"seed-021", "seed-026", "seed-025"}.Contains(canonical)
            AppendRow(actionColumn, editor)
        End If
        ' Keeps drafts in step with the editor. Text equal to the stored detail removes the draft.
        ' Any other text creates the draft once, capturing the row's revisions at that moment, and
        ' then only updates Detail.
        Dim contentChanged As System.Action =
            Sub()
                Dim current = If(editor Is Nothing, TextOf(r, "Detail"), editor.Text)
                Dim original = If(kind = "Date", InventoryFormRules.DisplayDate(TextOf(r, "Detail")),
                                   TextOf(r, "Detail"))
                If current = original Then
                    drafts.Remove(id)
                Else
                    Dim item As Draft = Nothing
                    If Not drafts.TryGetValue(id, item) Then
                        item = New Draft With {
                            .Revision = CInt(r("ResponseRevision")),
                            .TemplateRevision = CInt(r("TemplateRevision"))}
                        drafts(id) = item
                    End If
                    item.Detail = current
                End If
            End Sub
        ' This handler is attached before the Save field handler, so the draft is already added or
        ' removed when that button decides whether to show itself.
        If editor IsNot Nothing Then AddHandler editor.TextChanged, Sub() contentChanged()

        AddHandler status.Click,
            Sub()
                ' Ignores a second click while the shared menu is still open from an earlier
                ' click.
                If statusMenu.Visible Then Exit Sub
                UiKit.ClearMenuItems(statusMenu)
                For Each choice In OnboardingStore.States
                    ' The final review row cannot be marked "Not applicable".
                    If id = "review" AndAlso choice = "Not applicable" Then Continue For
                    Dim item = New ToolStripMenuItem(If(choice = "Complete", "Completed", choice)) With {
                        .Checked = choice = state
                    }
                    AddHandler item.Click,
                        Sub()
                            ' SaveRow ends in Reload, which disposes this row and its button, so
                            ' the save is passed to UiKit.PostMenuAction instead of running inside
                            ' the menu item's click.
                            UiKit.PostMenuAction(Me, Sub() SaveRow(r, choice))
                        End Sub
                    statusMenu.Items.Add(item)
                Next
                statusMenu.Show(status, New Point(0, status.Height))
            End Sub
        ' Save field appears only while a draft exists. It keeps the current state, except that
        ' "Needs review" goes back to "Pending" when new content is saved.
        If editable AndAlso editor IsNot Nothing Then
            Dim saveContentButton = UiKit.Button("Save field", False, 110)
            saveContentButton.Visible = drafts.ContainsKey(id)
            Dim updateSaveButton As System.Action = Sub() saveContentButton.Visible = drafts.ContainsKey(id)
            AddHandler editor.TextChanged, Sub() updateSaveButton()
            AddHandler saveContentButton.Click, Sub() Guard(Sub() SaveRow(r, If(state = "Needs review", "Pending", state)))
            AppendRow(actionColumn, saveContentButton)
        End If
        ' Credential boxes are added only outside template edit mode. AppendCredential itself
        ' checks who may manage passwords.
        Dim credentialSlot = Me.CredentialSlot(canonical)
        If credentialSlot <> "" AndAlso Not design.Checked Then AppendCredential(actionColumn, credentialSlot)
        ' Rows with an AssetCategory handle equipment. A row with links offers Unassign plus
        ' Assign another; a row without links offers one Assign button.
        If TextOf(r, "AssetCategory") <> "" Then
            Dim hasLinks = TextOf(r, "LinkedAssets") <> ""
            If hasLinks Then
                Dim summaryLabel = WrapLabel(
                    TextOf(r, "LinkedAssets") & Environment.NewLine &
                    "Cost: " & TextOf(r, "LinkedCost") & "  |  Value: " & TextOf(r, "LinkedValue"),
                    False, UiKit.Forest, 9)
                AppendRow(actionColumn, summaryLabel)
                LimitLabel(summaryLabel, actionColumn)
            End If
            Dim assign = UiKit.Button(If(hasLinks, "Unassign", "Click here to assign"), Not hasLinks, 165)
            ' Requires both the row's edit right and the issue rights captured in issue.Enabled.
            assign.Enabled = issue.Enabled AndAlso editable
            AddHandler assign.Click,
                Sub()
                    Guard(Sub()
                              If hasLinks Then
                                  UnassignAsset(r)
                              Else
                                  IssueAsset(TextOf(r, "AssetCategory"), id)
                              End If
                          End Sub)
                End Sub
            AppendRow(actionColumn, assign)
            If hasLinks Then
                Dim another = UiKit.Button("Assign another", False, 140)
                another.Enabled = assign.Enabled
                AddHandler another.Click,
                    Sub() Guard(Sub() IssueAsset(TextOf(r, "AssetCategory"), id))
                AppendRow(actionColumn, another)
            End If
        End If
        ' The "review" row gets no template buttons, so the final sign-off item cannot be edited
        ' or archived here.
        If design.Checked AndAlso session.Role = "Administrator" AndAlso id <> "review" Then
            Dim edit = UiKit.Button("Edit template item", False, 150)
            Dim archive = UiKit.Button("Archive item", False, 120)
            ' EditTemplate and ArchiveSelected work through SelectedRow, so selectedKey must be
            ' set before each call.
            AddHandler edit.Click, Sub() Guard(Sub()
                                                   selectedKey = id
                                                   EditTemplate(False)
                                               End Sub)
            AddHandler archive.Click, Sub() Guard(Sub()
                                                      selectedKey = id
                                                      ArchiveSelected()
                                                  End Sub)
            AppendRow(actionColumn, edit)
            AppendRow(actionColumn, archive)
        End If
        Return row
    End Function

    ''' <summary>
    ''' Maps a canonical id to its credential slot, or "" when the row has none. Two laptop ids
    ''' share one slot.
    ''' </summary>
    Private Shared Function CredentialSlot(canonical As String) As String
        Select Case canonical
            Case "seed-005" : Return "WorkEmail"
            Case "v71-pcuser", "v71-laptopuser" : Return "Laptop"
            Case "v71-csuser" : Return "CentralSquare"
            Case "seed-021" : Return "MSA"
            Case "seed-026" : Return "Evidence"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns the attributes with a " | " prefix, or "" when there are none, so callers can append
    ''' it directly.
    ''' </summary>
    Private Function InventoryAttributes(asset As DataRow) As String
        Dim attributes = TextOf(asset, "AssignmentAttributes")
        Return If(attributes = "", "", " | " & attributes)
    End Function

    ''' <summary>
    ''' Adds the password controls for one slot. It shows whether a password is stored, keeps any
    ''' draft across rebuilds and registers the box so all boxes for the slot stay in sync.
    ''' </summary>
    Private Sub AppendCredential(host As TableLayoutPanel, slot As String)
        If Not PersonnelFiles.CanManageOnboardingCredentials(session) Then
            AppendRow(host, WrapLabel("Password — restricted to authorized administrators",
                                       False, UiKit.Muted, 8.5))
            Return
        End If
        Dim saved As String = ""
        Dim draftText = ""
        ' Captures the saved revision for this slot. The change handler and the Remove button both
        ' use it.
        Dim hasSaved = credentialRevisions.TryGetValue(slot, saved)
        passwordDrafts.TryGetValue(slot, draftText)
        Dim state = WrapLabel(If(hasSaved, "Password • saved in protected vault", "Password • not saved"),
                              True, UiKit.Forest, 9)
        AppendRow(host, state)
        Dim input = UiKit.Input(If(hasSaved, "Enter replacement password", "Enter password"), 220)
        ' Masked, up to 512 characters, with clipboard and context-menu shortcuts turned off.
        input.UseSystemPasswordChar = True
        input.MaxLength = 512
        ' TryGetValue leaves draftText as Nothing when no draft exists, hence the fallback to "".
        input.Text = If(draftText, "")
        input.ShortcutsEnabled = False
        AppendRow(host, input)
        If Not passwordEditors.ContainsKey(slot) Then passwordEditors(slot) = New List(Of TextBox)
        passwordEditors(slot).Add(input)
        Dim save = UiKit.Button("Save password", False, 145)
        ' Saving an empty value is never offered from this button, because removal has its own
        ' confirmed path.
        save.Enabled = input.Text.Length > 0
        AppendRow(host, save)
        ' Records the draft and then mirrors the text into sibling boxes for the same slot. Typing
        ' "abc" in the Laptop box under v71-pcuser fills the v71-laptopuser box too; that box's
        ' own handler returns early because the syncing flag is set.
        AddHandler input.TextChanged,
            Sub()
                save.Enabled = input.Text.Length > 0
                If syncingPasswordEditors Then Return
                If input.Text.Length = 0 Then
                    passwordDrafts.Remove(slot)
                    passwordDraftRevisions.Remove(slot)
                Else
                    ' The baseline revision is taken only when the draft first appears. Later
                    ' keystrokes keep it.
                    If Not passwordDrafts.ContainsKey(slot) Then passwordDraftRevisions(slot) = If(saved, "")
                    passwordDrafts(slot) = input.Text
                End If
                syncingPasswordEditors = True
                Try
                    For Each editor As TextBox In passwordEditors(slot)
                        If editor IsNot input AndAlso editor.Text <> input.Text Then editor.Text = input.Text
                    Next
                Finally
                    syncingPasswordEditors = False
                End Try
            End Sub
        AddHandler save.Click, Sub() Guard(Sub() SaveCredential(slot, True))
        ' View and Remove are offered only when a revision shows a password is stored for this
        ' slot.
        If hasSaved Then
            Dim view = UiKit.Button("View saved password", False, 175)
            AddHandler view.Click, Sub() Guard(Sub() ViewCredential(slot))
            AppendRow(host, view)
            Dim remove = UiKit.Button("Remove password", False, 155)
            AddHandler remove.Click,
                Sub()
                    Guard(Sub()
                              ' Removal needs both a Yes, with No as the default button, and
                              ' AllowWrite. It is sent as a save with an empty value and the saved
                              ' revision.
                              If MessageBox.Show(Me,
                                  "Remove this stored credential from the protected vault? Historical backups may retain it.",
                                  "Remove password", MessageBoxButtons.YesNo,
                                  MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes AndAlso
                                  AllowWrite() Then
                                  PersonnelFiles.SaveOnboardingCredential(session, emp, slot, "", saved)
                                  passwordDrafts.Remove(slot)
                                  passwordDraftRevisions.Remove(slot)
                                  NotifyWrite()
                                  Reload()
                              End If
                          End Sub)
                End Sub
            AppendRow(host, remove)
        End If
    End Sub

    ''' <summary>
    ''' Sends the slot's draft with its baseline revision, then clears the draft. It does nothing
    ''' when there is no draft. SavePending passes reloadAfter False so it can reload once at the
    ''' end.
    ''' </summary>
    Private Sub SaveCredential(slot As String, reloadAfter As Boolean)
        Dim value As String = Nothing
        Dim revision = ""
        If Not passwordDrafts.TryGetValue(slot, value) Then Exit Sub
        ' Throwing here instead of returning quietly lets SavePending stop with the remaining
        ' drafts still pending.
        If Not AllowWrite() Then
            Throw New OperationCanceledException("Save or discard other personnel edits first.")
        End If
        passwordDraftRevisions.TryGetValue(slot, revision)
        PersonnelFiles.SaveOnboardingCredential(session, emp, slot, value, If(revision, ""))
        passwordDrafts.Remove(slot)
        passwordDraftRevisions.Remove(slot)
        NotifyWrite()
        If reloadAfter Then Reload()
    End Sub

    ''' <summary>
    ''' Reads the password only after an explicit Yes, because the warning says the reveal is
    ''' audited. Declining makes no store call.
    ''' </summary>
    Private Sub ViewCredential(slot As String)
        If MessageBox.Show(Me,
            "Reveal this employee credential? This access is recorded in the audit log.",
            "Protected credential", MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> System.Windows.Forms.DialogResult.Yes Then Exit Sub
        Dim password = PersonnelFiles.ReadOnboardingCredential(session, emp, slot)
        Using dialog As New WorkforceForm With {
            .Text = "Protected credential",
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(490, 200),
            .BackColor = UiKit.Background
        }

            Dim card = VerticalCard()
            Dim secret = UiKit.Input("", 360)
            secret.Text = password
            secret.ReadOnly = True
            secret.UseSystemPasswordChar = True
            ' The box is read-only with shortcuts off, so the value can be shown but not copied
            ' from it. The checkbox only toggles the mask.
            secret.ShortcutsEnabled = False
            AppendRow(card, WrapLabel("Confidential — do not share or print",
                                       True, UiKit.Forest, 10))
            AppendRow(card, secret)
            Dim reveal As New CheckBox With {.Text = "Show password", .AutoSize = True}
            AddHandler reveal.CheckedChanged,
                Sub() secret.UseSystemPasswordChar = Not reveal.Checked
            AppendRow(card, reveal)
            dialog.Controls.Add(card)
            card.Dock = DockStyle.Fill
            ' Clears the text box and drops the local reference once the dialog closes, even if
            ' showing it threw.
            Try
                dialog.ShowDialog(Me)
            Finally
                secret.Clear()
                password = Nothing
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Writes one row with the given state. When a draft exists, the draft's detail and captured
    ''' revisions are used instead of the row's current ones. The expense value is always taken from
    ''' the row.
    ''' </summary>
    Private Sub SaveRow(r As DataRow, state As String, Optional reloadAfter As Boolean = True)
        Dim id = TextOf(r, "Id")
        If AllowWrite() = False Then
            Throw New OperationCanceledException("Save or discard the other personnel edits before updating this item.")
        End If
        Dim detail = TextOf(r, "Detail")
        Dim expense = TextOf(r, "Expense")
        Dim responseRevision = CInt(r("ResponseRevision"))
        Dim templateRevision = CInt(r("TemplateRevision"))
        Dim item As Draft = Nothing
        If drafts.TryGetValue(id, item) Then
            detail = item.Detail
            responseRevision = item.Revision
            templateRevision = item.TemplateRevision
        End If
        OnboardingStore.Save(session, emp, id, templateRevision,
                             responseRevision, state, detail, expense)
        ' The draft is removed only after Save returns, so a failed save keeps the user's text.
        drafts.Remove(id)
        NotifyWrite()
        If reloadAfter Then Reload()
    End Sub

    ''' <summary>
    ''' Saves every field draft and then every password draft, reloading once at the end. Any
    ''' failure stops the loop and leaves the remaining drafts pending.
    ''' </summary>
    Friend Sub SavePending()
        ' Sorts "review" last, giving it key 1 against 0 for every other id, so the final sign-off
        ' is saved after the items it covers.
        For Each id In drafts.Keys.OrderBy(Function(key) If(key = "review", 1, 0)).ToArray()
            ' Re-reads the store for each draft so the state sent is the current one and not the
            ' one shown on screen.
            Dim r = OnboardingStore.Read(session, emp).AsEnumerable().FirstOrDefault(
                Function(row) TextOf(row, "Id") = id)
            If r Is Nothing Then Throw New InvalidOperationException(
                "A modified requirement is no longer available. Refresh and review it.")
            Dim state = TextOf(r, "State")
            ' Saving content resets "Needs review" to "Pending", the same rule the Save field
            ' button uses.
            SaveRow(r, If(state = "Needs review", "Pending", state), False)
        Next
        For Each slot In passwordDrafts.Keys.ToArray()
            SaveCredential(slot, False)
        Next
        If ready AndAlso records IsNot Nothing Then Reload()
    End Sub

    ''' <summary>
    ''' Returns one linked item that is still issued to this employee, chosen in a dialog with a
    ''' condition, a reason and a confirmation.
    ''' </summary>
    Private Sub UnassignAsset(r As DataRow)
        If AllowWrite() = False Then Exit Sub
        ' Refuses while this row has unsaved text, so the Reload after returning the item cannot
        ' discard it.
        If drafts.ContainsKey(TextOf(r, "Id")) Then
            Throw New InvalidOperationException("Save this field before unassigning its equipment.")
        End If
        Dim templateId = TextOf(r, "Id")
        ' Only assets linked to this row, currently "Issued" and held by this employee can be
        ' returned.
        Dim assetIds = OnboardingStore.Links(session, emp).AsEnumerable().Where(
            Function(l) TextOf(l, "TemplateId") = templateId).Select(Function(l) CLng(l("AssetId"))).ToArray()
        Dim assets = AssetStore.ForEmployee(session, emp).AsEnumerable().Where(
            Function(a) assetIds.Contains(CLng(a("Id"))) AndAlso TextOf(a, "Status") = "Issued" AndAlso
                    Not a.IsNull("EmployeeId") AndAlso CLng(a("EmployeeId")) = emp).ToArray()
        If assets.Length = 0 Then Throw New InvalidOperationException("No currently issued item to unassign. Refresh first.")
        Using dialog As New EditorDialog("Unassign / return equipment")
            Dim item = dialog.ChoiceField("Item to return to inventory",
                assets.Select(Function(a) AssetStore.Snapshot(a)).ToArray(), "")
            ' Standard grades come first, then any condition already on the assets, without
            ' case-insensitive duplicates, so each asset's current condition can be selected.
            Dim conditions = {"New", "Excellent", "Good", "Fair", "Poor", "Damaged", "Unserviceable"}.Concat(
                    assets.Select(Function(a) TextOf(a, "Condition"))).Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
            Dim condition = dialog.ChoiceField("Return condition", conditions, TextOf(assets(0), "Condition"))
            ' Picking an item preselects that asset's recorded condition as the return condition.
            Dim selectItem As EventHandler =
                Sub()
                    If item.SelectedIndex >= 0 Then
                        condition.SelectedItem = conditions.FirstOrDefault(
                            Function(v) String.Equals(v, TextOf(assets(item.SelectedIndex), "Condition"), StringComparison.OrdinalIgnoreCase))
                    End If
                End Sub
            AddHandler item.SelectedIndexChanged, selectItem
            Dim reason = dialog.MultilineField("Return reason (required)", "", 1000)
            Dim confirm = dialog.CheckField("Confirm the physical return of this item.", False)
            ' The submit action runs the store call. Throwing here is how the dialog reports that
            ' confirmation is missing.
            dialog.Submit(
                Sub()
                    If confirm.Checked = False OrElse item.SelectedIndex < 0 Then _
                        Throw New ArgumentException("Confirm the selected item.")
                    Dim asset = assets(item.SelectedIndex)
                    OnboardingStore.Unassign(session, emp, templateId, CLng(asset("Id")),
                                              CInt(asset("Revision")), condition.Text, reason.Text)
                End Sub, "Unassign")
            ' Cleanup and reload happen only when the dialog closed with OK after a successful
            ' submit.
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                drafts.Remove(templateId)
                NotifyWrite()
                Reload()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Adds up the known amounts and counts the nulls. For example, values 100.50, null and 20 give
    ''' "$120.50 (1 blank)" under a US culture.
    ''' </summary>
    Private Shared Function MoneySummary(dt As DataTable, key As String) As String
        Dim total = dt.AsEnumerable().Where(Function(r) Not r.IsNull(key)).Sum(
            Function(r) Convert.ToDecimal(r(key), Globalization.CultureInfo.InvariantCulture))
        Dim unknown = dt.AsEnumerable().Count(Function(r) r.IsNull(key))
        Return total.ToString("C2") & If(unknown > 0, $" ({unknown} blank)", "")
    End Function

    ''' <summary>
    ''' Adds a new shared field or edits the selected one. It runs only in template edit mode and
    ''' only when no field or password drafts are pending.
    ''' </summary>
    Private Sub EditTemplate(isNew As Boolean)
        Dim source = If(isNew, Nothing, SelectedRow())
        If design.Checked = False OrElse (Not isNew AndAlso source Is Nothing) Then Exit Sub
        If HasPendingChanges Then Throw New InvalidOperationException(
            "Save pending field edits before changing the template.")
        Using dialog As New EditorDialog(If(isNew, "Add shared checklist field", "Edit shared checklist field"))
            ' A new field defaults to the selected row's section, or "Front Office" when no row is
            ' selected.
            Dim section = dialog.TextField(
                "Section / group (enter a new section name if needed)",
                If(isNew,
                   If(TextOf(SelectedRow(), "Section") = "", "Front Office",
                      TextOf(SelectedRow(), "Section")),
                   TextOf(source, "Section")))
            Dim labelBox = dialog.TextField("Field or item label", TextOf(source, "Label"))
            Dim responsible = dialog.TextField("Responsible office / role (display label)",
                                                TextOf(source, "Responsible"))
            ' New fields default to display order 600. Whole numbers only, up to 100000.
            Dim sortIndex = dialog.NumberField("Display order", If(isNew, 600D, Convert.ToDecimal(source("SortOrder"))), False)
            sortIndex.DecimalPlaces = 0
            sortIndex.Maximum = 100000D
            Dim kind = dialog.ChoiceField("Field type", OnboardingStore.Kinds, TextOf(source, "FieldKind"))
            Dim category = dialog.ChoiceField("Optional issue category",
                {""}.Concat(AssetStore.Categories), TextOf(source, "AssetCategory"))
            ' The scope choice is passed to Publish as a flag that is True only for "Current
            ' employee only".
            Dim scope = dialog.ChoiceField("Apply changes to",
                {"All employees", "Current employee only"}, "")
            Dim confirm = dialog.CheckField("Confirm template publication.", False)
            dialog.Submit(
                Sub()
                    If confirm.Checked = False Then Throw New InvalidOperationException("Confirm shared publication.")
                    If AllowWrite() = False Then Throw New OperationCanceledException(
                        "Save or discard the other personnel edits before changing the template.")
                    ' A new field is published with template revision -1 and with source Nothing,
                    ' so TextOf gives an empty Id.
                    OnboardingStore.Publish(session, emp, TextOf(source, "Id"),
                                            If(isNew, -1, CInt(source("TemplateRevision"))), section.Text,
                                            Convert.ToInt32(sortIndex.Value),
                                            labelBox.Text, responsible.Text, kind.Text, category.Text, False,
                                            scope.Text = "Current employee only")
                End Sub, "Publish field")
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                NotifyWrite()
                Reload()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Archives the selected shared item after a delete confirmation. It does nothing outside
    ''' administrator template mode or for the "review" row.
    ''' </summary>
    Private Sub ArchiveSelected()
        Dim source = SelectedRow()
        If source Is Nothing OrElse design.Checked = False OrElse
                session.Role <> "Administrator" OrElse TextOf(source, "Id") = "review" Then Exit Sub
        If HasPendingChanges Then Throw New InvalidOperationException(
            "Save pending field edits before archiving a template item.")
        If FormDeleteConfirmation.Ask(Me, "Shared checklist item: " & TextOf(source, "Label")) = False Then Exit Sub
        If AllowWrite() = False Then
            Throw New OperationCanceledException("Save or discard the other personnel edits before archiving a template item.")
        End If
        ' The same Publish call as EditTemplate, resending the row's current values with the
        ' archive flag set to True and scope set to all employees.
        OnboardingStore.Publish(session, emp, CStr(source("Id")), CInt(source("TemplateRevision")),
                                CStr(source("Section")), CInt(source("SortOrder")),
                                CStr(source("Label")), CStr(source("Responsible")),
                                CStr(source("FieldKind")), CStr(source("AssetCategory")), True, False)
        NotifyWrite()
        Reload()
    End Sub

    ''' <summary>
    ''' Opens the asset picker. From a row, key is that row's Id and category its AssetCategory;
    ''' from the toolbar, category is "*" with no key.
    ''' </summary>
    Private Sub IssueAsset(category As String, Optional key As String = "")
        If issue.Enabled = False OrElse AllowWrite() = False Then Exit Sub
        If key <> "" AndAlso drafts.ContainsKey(key) Then
            Throw New InvalidOperationException("Save this field before assigning equipment.")
        End If
        If category = "" Then category = "*"
        Dim synchronize As Func(Of Long, Integer, String, String) = Nothing
        ' When the request comes from a row, a second callback with the key and a True flag is
        ' passed to the picker alongside the plain issue callback.
        If key <> "" Then
            synchronize = Function(id, rev, note) OnboardingStore.Issue(session, emp, id, rev, category, note, key, True)
        End If
        ' The picker returns "" when nothing was issued, and then nothing is refreshed.
        If AssetIssuePicker.Open(Me, session, emp, category,
            Function(id, rev, note) OnboardingStore.Issue(session, emp, id, rev, category, note, key, False),
            synchronize) = "" Then Return
        If key <> "" Then drafts.Remove(key)
        NotifyWrite()
        Reload()
    End Sub

    ''' <summary>
    ''' Offers to save pending drafts first, reloads so the printout matches the store, then builds
    ''' the page rows and previews them. Declining the save cancels printing.
    ''' </summary>
    Friend Sub PrintRecord()
        If HasPendingChanges Then
            If MessageBox.Show(Me, "Save unsaved onboarding fields before printing?",
                "Print personnel record", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <>
                System.Windows.Forms.DialogResult.Yes Then Exit Sub
            SavePending()
        End If
        ' Always reloads, so the printout reflects the stored data even when there was nothing to
        ' save.
        Reload()
        If records Is Nothing OrElse inventory Is Nothing Then Exit Sub
        Dim lines As New List(Of String())
        Dim sectionNames = Me.SectionNames()
        For Each sectionName In sectionNames
            Dim rows = RowsInSection(sectionName)
            If rows.Length = 0 Then Continue For
            Dim resolved = rows.Count(
                Function(r) {"Complete", "Not applicable"}.Contains(CStr(r("State"))))
            lines.Add({"section", $"{sectionName.ToUpperInvariant()}  |  {resolved}/{rows.Length} resolved", "", ""})
            For Each r In rows
                ' Asset rows print their linked-asset lines instead of a detail note. Date notes
                ' use the same display format as the screen.
                Dim note = If(TextOf(r, "AssetCategory") = "", TextOf(r, "Detail"), "")
                If TextOf(r, "FieldKind") = "Date" Then note = InventoryFormRules.DisplayDate(note)
                lines.Add({"row", CStr(r("Label")) &
                              If(note = "", "", vbLf & note) &
                              If(TextOf(r, "LinkedAssets") = "", "", vbLf & TextOf(r, "LinkedAssets") &
                                  vbLf & "Cost: " & TextOf(r, "LinkedCost") & " | Value: " & TextOf(r, "LinkedValue")),
                           CStr(r("Responsible")) & vbLf &
                              If(CStr(r("State")) = "Complete", "Completed", CStr(r("State"))) &
                               If(TextOf(r, "RecordedBy") = "", "",
                                  vbLf & TextOf(r, "RecordedBy") & " | " & TextOf(r, "RecordedUtc")),
                           ""})
            Next
        Next
        ' A reviewer signature is looked up only when the "review" row is "Complete". Otherwise
        ' the signature line prints blank.
        Dim finalReview = records.AsEnumerable().FirstOrDefault(
            Function(row) CStr(row("Id")) = "review" AndAlso CStr(row("State")) = "Complete")
        Dim reviewSignature As SignatureStore.Mark = Nothing
        If finalReview IsNot Nothing Then
            SignatureStore.ForPrint(session, "Onboarding", CLng(finalReview("ResponseId")), -1).TryGetValue("Reviewer", reviewSignature)
        End If
        ' Each print line has four cells: kind ("section", "signature" or "row"), then up to three
        ' text columns.
        lines.Add({"signature", "Final checklist reviewer signature", "", ""})
        lines.Add({"section", "LIVE INVENTORY • directly issued and vehicle-installed assets", "", ""})
        For Each asset In inventory.Rows.Cast(Of DataRow)()
            lines.Add({"row", TextOf(asset, "ItemName") & " | " & TextOf(asset, "AssetTag") &
                              If(TextOf(asset, "SerialNumber") = "", "",
                                  vbLf & "Serial: " & TextOf(asset, "SerialNumber")),
                       TextOf(asset, "Category") & vbLf & TextOf(asset, "Custody") &
                          vbLf & TextOf(asset, "Condition"),
                       "Cost: " & If(asset.IsNull("PurchaseCost"), "Unknown",
                                          Convert.ToDecimal(asset("PurchaseCost")).ToString("C2")) &
                       vbLf & "Value: " & If(asset.IsNull("CurrentValue"), "Unknown",
                                          Convert.ToDecimal(asset("CurrentValue")).ToString("C2"))})
        Next
        ' Page totals use MoneySummary, so blank amounts are counted and shown.
        lines.Add({"section", "Purchase cost: " & MoneySummary(inventory, "PurchaseCost"), "", ""})
        lines.Add({"section", "Current value: " & MoneySummary(inventory, "CurrentValue"), "", ""})
        lines.Add({"row", "Inventory is live, not a signed historical inventory snapshot. Verify bundled vehicle and installed equipment values do not overlap.", "", ""})
        PrintLines(lines, reviewSignature)
    End Sub

    ''' <summary>
    ''' Lays the lines out page by page and shows the document in a preview dialog. Row and page
    ''' progress are kept in variables captured by the handlers.
    ''' </summary>
    Private Sub PrintLines(lines As List(Of String()), mark As SignatureStore.Mark)
        Using document As New PrintDocument()
            If document.PrinterSettings.IsValid = False Then
                Throw New InvalidOperationException("Install a printer or Microsoft Print to PDF first.")
            End If
            document.DocumentName = "TALRENO - New hire in-processing and inventory"
            document.DefaultPageSettings.Margins = New Margins(32, 32, 32, 32)
            ' These persist across PrintPage calls, so each page resumes at the first row that did
            ' not fit.
            Dim row = 0
            Dim pageNumber = 0
            ' Resets progress whenever a print run starts, so the preview and any later print both
            ' begin at the first line.
            AddHandler document.BeginPrint, Sub(o, a)
                                                row = 0
                                                pageNumber = 0
                                            End Sub
            AddHandler document.PrintPage, Sub(o, a)
                                               Dim g = a.Graphics
                                               Dim area = a.MarginBounds
                                               ' Margin bounds under 400 px in either direction are
                                               ' rejected.
                                               If area.Width < 400 OrElse area.Height < 400 Then _
                                                   Throw New InvalidOperationException(
                                                   "Choose standard Letter or A4 paper for this record.")
                                               Dim x! = area.Left, y! = area.Top, pageWidth! = area.Width
                                               Using title As New Font("Segoe UI", 14, FontStyle.Bold),
                                                     fontValue As New Font("Segoe UI", 8.5),
                                                     bold As New Font("Segoe UI", 9, FontStyle.Bold),
                                                     brush As New SolidBrush(UiKit.Forest),
                                                     border As New Pen(Color.FromArgb(180, 170, 190))
                                                   g.FillRectangle(brush, x, y, pageWidth, 40)
                                                   g.DrawString("NEW HIRE IN-PROCESSING & INVENTORY", title,
                                                                Brushes.White, x + 5, y + 9)
                                                   ' Each page repeats the banner, employee header and
                                                   ' dates, which together use 99 px (46 + 29 + 24)
                                                   ' before the first row.
                                                   y += 46
                                                   g.DrawString(employeeHeader, fontValue, Brushes.Black,
                                                                New RectangleF(x, y, pageWidth, 27))
                                                   y += 29
                                                   g.DrawString("Hire date: " & hire & "  |  Review target: " & due,
                                                                fontValue, Brushes.Black, x, y)
                                                   y += 24
                                                   Do While row < lines.Count
                                                       Dim item = lines(row)
                                                       ' For a 750 px page, the columns are 367.5, 240 and
                                                       ' 142.5 px wide.
                                                       Dim noteWidth = pageWidth * 0.49F
                                                       Dim fileWidth = pageWidth * 0.32F
                                                       Dim actionWidth = pageWidth - noteWidth - fileWidth
                                                       Dim rowH As Single
                                                       ' A section row is its measured text plus 8 and at
                                                       ' least 22. A signature row is a fixed 65. A normal
                                                       ' row is the tallest of its three wrapped cells plus
                                                       ' 10 and at least 20.
                                                       If item(0) = "section" Then
                                                           rowH = Math.Max(22, g.MeasureString(item(1), bold, CInt(pageWidth - 10)).Height + 8)
                                                       ElseIf item(0) = "signature" Then
                                                           rowH = 65
                                                       Else
                                                           rowH = Math.Max(20,
                                                               Math.Max(g.MeasureString(item(1), fontValue, CInt(noteWidth - 8)).Height,
                                                               Math.Max(g.MeasureString(item(2), fontValue, CInt(fileWidth - 8)).Height,
                                                               g.MeasureString(item(3), fontValue, CInt(actionWidth - 8)).Height)) + 10)
                                                       End If
                                                       ' The bottom 25 px are kept for the footer.
                                                       If y + rowH > area.Bottom - 25 Then
                                                           ' A row that does not fit moves to the next page. On
                                                           ' a fresh page y is only 99 px below the top, so the
                                                           ' same row failing again throws instead of looping
                                                           ' forever.
                                                           If y > area.Top + 100 Then Exit Do
                                                           Throw New InvalidOperationException(
                                                               "A print row exceeds the available page height. Select larger paper.")
                                                       End If
                                                       If item(0) = "section" Then
                                                           g.FillRectangle(brush, x, y, pageWidth, rowH)
                                                           g.DrawString(item(1), bold, Brushes.White,
                                                               New RectangleF(x + 4, y + 3, pageWidth - 8, rowH - 5))
                                                       ElseIf item(0) = "signature" Then
                                                           g.DrawString(item(1), bold, brush, x + 4, y + 3)
                                                           If mark IsNot Nothing Then _
                                                               SignatureStore.Draw(g, mark,
                                                                   New RectangleF(x + 4, y + 20, pageWidth / 2, 35))
                                                           ' The signature line at y + 58 lies below the mark
                                                           ' area (y + 20 to y + 55) and inside the 65 px row.
                                                           g.DrawLine(border, x + 4, y + 58, x + pageWidth / 2, y + 58)
                                                       Else
                                                           g.DrawString(item(1), fontValue, Brushes.Black,
                                                               New RectangleF(x + 4, y + 4, noteWidth - 8, rowH - 8))
                                                           g.DrawString(item(2), fontValue, Brushes.Black,
                                                               New RectangleF(x + noteWidth + 4, y + 4, fileWidth - 8,
                                                                              rowH - 8))
                                                           g.DrawString(item(3), fontValue, Brushes.Black,
                                                               New RectangleF(x + noteWidth + fileWidth + 4, y + 4,
                                                                              actionWidth - 8, rowH - 8))
                                                           g.DrawLine(border, x + noteWidth, y, x + noteWidth, y + rowH)
                                                           g.DrawLine(border, x + noteWidth + fileWidth, y,
                                                                      x + noteWidth + fileWidth, y + rowH)
                                                       End If
                                                       g.DrawRectangle(border, x, y, pageWidth, rowH)
                                                       y += rowH
                                                       row += 1
                                                   Loop
                                                   pageNumber += 1
                                                   g.DrawString("CONFIDENTIAL • TALRENO personnel record | Page " &
                                                       pageNumber.ToString(), fontValue, Brushes.Black,
                                                       x, area.Bottom - 18)
                                                   ' Asks for another page as long as rows remain.
                                                   a.HasMorePages = row < lines.Count
                                               End Using
                                           End Sub
            ' The document is shown through the preview dialog and only disposed after the dialog
            ' closes.
            Using preview As New TimesheetPrintViewer(document) With {
                .Text = "TALRENO Workforce | In-processing print preview"
            }
                preview.ShowDialog(Me)
            End Using
        End Using
    End Sub

End Class
