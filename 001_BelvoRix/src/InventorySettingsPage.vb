Friend NotInheritable Class InventorySettingsPage
    Inherits UserControl

    ''' <summary>
    ''' Every InventoryPolicy call receives this session, and the category designer does too.
    ''' </summary>
    Private ReadOnly session As UserSession
    ''' <summary>
    ''' The three grids are refilled together by Reload and read back by Selected when an action
    ''' runs on the current row.
    ''' </summary>
    Private ReadOnly roles As DataGridView = UiKit.Table()
    Private ReadOnly categories As DataGridView = UiKit.Table()
    Private ReadOnly fields As DataGridView = UiKit.Table()

    Public Sub New(s As UserSession)
        session = s
        BackColor = UiKit.Background
        Dock = DockStyle.Fill
        Dim tabs As New WorkforceTabs With {.Dock = DockStyle.Fill}
        ' Captions and actions are paired by index in BuildTab, so both arrays must stay the same
        ' length and in the same order.
        tabs.TabPages.Add(BuildTab("Role access", roles, "Set None, own assigned, view register, or edit register. Deletion and audits have additional rank restrictions.", {"Change access", "Refresh"}, {AddressOf EditRole, AddressOf Reload}))
        tabs.TabPages.Add(BuildTab("Categories & audits", categories, "Add or archive categories. Enable a 90-day audit separately for each category; records and history are retained.", {"Add category", "Enable / archive", "90-day audit policy", "Serial rules", "Design category form / audit", "Refresh"}, {AddressOf AddCategory, AddressOf EditCategory, AddressOf SetAudit, AddressOf SerialRules, AddressOf DesignCategory, AddressOf Reload}))
        tabs.TabPages.Add(BuildTab("Custom fields", fields, "Add global or category-specific fields. Archive fields without erasing values. Category and field type remain fixed.", {"Add field", "Edit / archive field", "Refresh"}, {AddressOf AddField, AddressOf EditField, AddressOf Reload}))
        Controls.Add(tabs)
        ' The first load fills all three grids before the page is shown.
        Reload()
    End Sub

    Private Function BuildTab(title As String, g As DataGridView, help As String, captions As String(), actions As Action()) As TabPage
        Dim p As New TabPage(title)
        Dim bar = UiKit.Toolbar(DockStyle.Bottom)
        For i = 0 To captions.Length - 1
            ' The action is copied into a per-iteration local so that each click handler keeps its
            ' own delegate and does not depend on the loop counter.
            Dim act = actions(i)
            Dim b = UiKit.Button(captions(i), i = 0, 175)
            AddHandler b.Click, Sub(o, a)
                                    ' Any exception from an action is shown in an error box
                                    ' instead of escaping the click handler, including the "Select
                                    ' a record first." raised by Selected.
                                    Try
                                        act()
                                    Catch ex As Exception
                                        UiKit.ErrorBox(ex)
                                    End Try
                                End Sub
            bar.Controls.Add(b)
        Next
        g.ReadOnly = True
        Dim l = UiKit.Label(help, 10, False, UiKit.Muted)
        l.AutoSize = False
        l.Dock = DockStyle.Top : l.Height = 52 : l.Padding = New Padding(10)
        ' WinForms docks the most recently added controls first, so the help label takes the top
        ' edge and the toolbar takes the bottom before the card that was added first.
        p.Controls.Add(UiKit.TableCard(g))
        p.Controls.Add(bar)
        p.Controls.Add(l)
        Return p
    End Function

    ''' <summary>
    ''' All three tables are rebuilt from policy data after every successful save, so the grids
    ''' never keep stale rows.
    ''' </summary>
    Private Sub Reload()
        UiKit.ConfigureAutoTable(roles, InventoryPolicy.RoleRows(session))
        UiKit.ConfigureAutoTable(categories, InventoryPolicy.CategoriesForAdmin(session))
        UiKit.ConfigureAutoTable(fields, InventoryPolicy.FieldsForAdmin(session))
        ' The column is looked up by name, so the category rows must include AuditStart, and the
        ' Id column must exist for the next line.
        categories.Columns("AuditStart").HeaderText = "90-day audit enabled since (blank = off)"
        fields.Columns("Id").Visible = False
    End Sub

    Private Shared Function Selected(g As DataGridView, key As String) As String
        If g.CurrentRow Is Nothing Then Throw New ArgumentException("Select a record first.")
        ' Convert.ToString turns a null cell into an empty string, so a blank AuditStart reads as
        ' "" and SetAudit starts with the box unchecked.
        Return Convert.ToString(g.CurrentRow.Cells(key).Value)
    End Function

    Private Sub EditRole()
        ' The Role cell is the key that gets saved, while the Name cell only labels the dialog.
        Dim name = Selected(roles, "Role")
        Using d As New EditorDialog("Inventory access — " & Selected(roles, "Name"))
            ' The choices are "Default" followed by InventoryPolicy.Modes, and the row's current
            ' access value is passed as the initial choice.
            Dim mode = d.ChoiceField("Access level", {"Default"}.Concat(InventoryPolicy.Modes), Selected(roles, "Inventory access"))
            d.Submit(Sub() InventoryPolicy.SaveMode(session, name, mode.Text), "Save")
            If d.ShowDialog(Me) = DialogResult.OK Then
                Reload()
                ' Navigation is refreshed only when the page is hosted in a MainForm; otherwise
                ' TryCast yields Nothing and nothing happens.
                Dim win = TryCast(FindForm(), MainForm)
                If win IsNot Nothing Then win.RefreshNavigationAccess()
            End If
        End Using
    End Sub

    Private Sub AddCategory()
        Using d As New EditorDialog("Add inventory category")
            Dim name = d.TextField("Category name", "")
            ' New categories are always saved as active.
            d.Submit(Sub() InventoryPolicy.SaveCategory(session, name.Text, True), "Save")
            If d.ShowDialog(Me) = DialogResult.OK Then Reload()
        End Using
    End Sub

    Private Sub EditCategory()
        Dim original = Selected(categories, "Name")
        Using d As New EditorDialog("Manage category — " & original)
            ' Only a cell value of exactly "1" shows as checked.
            Dim active = d.CheckField("Enabled for new registrations", Selected(categories, "Active") = "1")
            ' The same SaveCategory call that adds a category is reused here with the original
            ' name, so only the active flag changes.
            d.Submit(Sub() InventoryPolicy.SaveCategory(session, original, active.Checked), "Save")
            If d.ShowDialog(Me) = DialogResult.OK Then Reload()
        End Using
    End Sub

    Private Sub SerialRules()
        Dim name = Selected(categories, "Name")
        Using d As New EditorDialog("Serial number rules — " & name)
            Dim required = d.CheckField("Require serial number when registering or editing", Selected(categories, "SerialRequired") = "1")
            Dim unique = d.CheckField("Prevent duplicate serial numbers within category", Selected(categories, "SerialUnique") = "1")
            d.Submit(Sub() InventoryPolicy.SetSerialRules(session, name, required.Checked, unique.Checked), "Save")
            If d.ShowDialog(Me) = DialogResult.OK Then Reload()
        End Using
    End Sub

    Private Sub SetAudit()
        Dim name = Selected(categories, "Name")
        Using d As New EditorDialog("90-day audit policy — " & name)
            Dim enabled = d.CheckField("Require physical verification every 90 days", Selected(categories, "AuditStart") <> "")
            Dim confirm = d.CheckField("Confirm audit policy change (history retained)", False)
            d.Submit(Sub()
                         ' Throwing before SetAudit leaves the policy untouched unless the
                         ' confirmation box is ticked.
                         If Not confirm.Checked Then Throw New ArgumentException("Confirm the change first.")
                         InventoryPolicy.SetAudit(session, name, enabled.Checked)
                     End Sub, "Save")
            If d.ShowDialog(Me) = DialogResult.OK Then Reload()
        End Using
    End Sub

    Private Sub DesignCategory()
        Using surface As New WorkforceForm With {.Text = "Category designer • " & Selected(categories, "Name"), .Size = New Size(1060, 690), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
            surface.Controls.Add(New InventoryCategoryDesigner(session, Selected(categories, "Name")))
            surface.ShowDialog(Me)
        End Using
        ' The grids reload however the designer closes, because the ShowDialog result is ignored.
        Reload()
    End Sub

    Private Sub AddField()
        Using d As New EditorDialog("Add custom inventory field")
            ' "*" is offered ahead of the asset categories, so a field can be global.
            Dim category = d.ChoiceField("Category (* = equipment categories)", {"*"}.Concat(AssetStore.Categories), "")
            Dim label = d.TextField("Field label", "")
            Dim kind = d.ChoiceField("Field type", {"Text", "Number", "Date", "Yes / No"}, "")
            ' Id 0 is passed for a new field, while EditField passes the row's existing Id to the
            ' same SaveField call.
            d.Submit(Sub() InventoryPolicy.SaveField(session, 0, category.Text, label.Text, kind.Text, True), "Save")
            If d.ShowDialog(Me) = DialogResult.OK Then Reload()
        End Using
    End Sub

    Private Sub EditField()
        ' A blank or non-numeric Id throws a FormatException, which the toolbar handler shows in
        ' an error box.
        Dim id = Long.Parse(Selected(fields, "Id"))
        Dim category = Selected(fields, "Category")
        ' Category and kind are read from the row and passed back unchanged, so this dialog can
        ' alter only the label and the enabled flag.
        Dim kind = Selected(fields, "Kind")
        Using d As New EditorDialog("Edit custom field — " & category)
            Dim label = d.TextField("Field label", Selected(fields, "Label"))
            Dim active = d.CheckField("Field enabled", Selected(fields, "Active") = "1")
            d.Submit(Sub() InventoryPolicy.SaveField(session, id, category, label.Text, kind, active.Checked), "Save")
            If d.ShowDialog(Me) = DialogResult.OK Then Reload()
        End Using
    End Sub
End Class
