Imports System.Data

Partial Public NotInheritable Class RolesPage
    Inherits GridPage
    Public Sub New(s As UserSession)
        MyBase.New(s, "Roles & division access", "Configure permissions and workspace visibility • protected approval stages remain in effect")
        ' The permission check runs after the base page is built but before any action is added or
        ' any data is loaded, so an unauthorised session never sees a populated page.
        If Not InventoryRoleAccess.CanConfigure(s) Then Throw New UnauthorizedAccessException()
        AddAction("Inventory permissions", AddressOf EditInventory, True, 190)
        AddAction("Edit role access", AddressOf EditRole, True, 168)
        AddAction("Workspace visibility", AddressOf EditWorkspaces, False, 185)
        AddAction("Feature permissions", AddressOf EditFeatures, False, 185)
        AddAction("Reset permissions", AddressOf ResetPolicy, False, 165)
        ' The comparison is exact and case-sensitive, so only the literal "Administrator" role
        ' gets this action. Configure does not check the role again itself.
        If s.Role = "Administrator" Then AddAction("Rename / retire / restore", AddressOf Configure, False, 210)
        AddAction("Refresh", AddressOf ReloadRoles, False, 100)
        ' The grid is filled once here. After that, only successful edits, a reset, Refresh or
        ' ResumeWorkspace fill it again.
        ReloadRoles()
    End Sub
    ''' <summary>
    ''' Re-reads all role policies so the grid shows changes saved from other places while this page
    ''' was in the background.
    ''' </summary>
    Friend Sub ResumeWorkspace()
        ReloadRoles()
    End Sub
    ''' <summary>
    ''' Rebinds the grid from a fresh ReadPolicies call rather than patching rows. Each editor calls
    ''' it only when its dialog closes with OK, so a cancelled edit leaves the grid as it was.
    ''' </summary>
    Private Sub ReloadRoles()
        Bind(RolePolicies.ReadPolicies(Session))
    End Sub
    Private Sub EditWorkspaces()
        ' Every action takes the role from the "Role" cell of the selected row, and throws when no
        ' row is selected.
        If Grid.CurrentRow Is Nothing Then Throw New ArgumentException("Select a role.")
        Dim role As String = CStr(Grid.CurrentRow.Cells("Role").Value)
        ' An Administrator skips the CanEdit check here. EditRole applies CanEdit to every
        ' session.
        If Session.Role <> "Administrator" AndAlso Not RolePolicies.CanEdit(Session, role) Then Throw New UnauthorizedAccessException("This role is protected.")

        Dim visibility = NavigationPolicies.Read(Session, role)
        Using d As New EditorDialog("Workspace visibility • " & role)
            Dim fields As New Dictionary(Of String, CheckBox)(StringComparer.Ordinal)
            For Each pageName In NavigationPolicies.Pages
                ' A protected page still gets a checkbox, but it is disabled. Because its Checked
                ' state cannot change, Save still receives every page with protected pages at
                ' their stored value.
                Dim f = d.CheckField(pageName, visibility(pageName))
                f.Enabled = Not NavigationPolicies.ProtectedPage(role, pageName)
                fields.Add(pageName, f)
            Next
            ' Submit stores a lambda, so the Checked states are read when the user submits, not
            ' while the dialog is being built.
            d.Submit(Sub() NavigationPolicies.Save(Session, role, fields.ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value.Checked, StringComparer.Ordinal)), "Save visibility")
            If d.ShowDialog() = DialogResult.OK Then ReloadRoles()
        End Using
    End Sub
    Private Sub EditFeatures()
        If Grid.CurrentRow Is Nothing Then Throw New ArgumentException("Select a role.")
        Dim role As String = CStr(Grid.CurrentRow.Cells("Role").Value)
        Dim values = FeatureSettings.ReadRole(Session, role)
        Using d As New EditorDialog("Feature permissions • " & role)
            Dim fields As New Dictionary(Of String, CheckBox)(StringComparer.Ordinal)
            ' The "(subject to agency setting)" suffix only changes the label. The dictionary key
            ' stays the raw key, so SaveRole receives the same keys that ReadRole returned.
            For Each key In FeatureSettings.RoleKeys : fields.Add(key, d.CheckField(key & " (subject to agency setting)", values(key))) : Next
            d.Submit(Sub() FeatureSettings.SaveRole(Session, role, fields.ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value.Checked, StringComparer.Ordinal)), "Save feature permissions")
            If d.ShowDialog() = DialogResult.OK Then ReloadRoles()
        End Using
    End Sub
    Private Sub EditInventory()
        If Grid.CurrentRow Is Nothing Then Throw New ArgumentException("Select a role.")
        ' The values returned are looked up both by "Register access" and by each action name.
        Dim role As String = CStr(Grid.CurrentRow.Cells("Role").Value), values = InventoryRoleAccess.Read(Session, role)
        Using d As New EditorDialog("Inventory permissions • " & role)
            ' Register access is a single value for the whole role, kept separate from the
            ' Allow/Deny choices for each action below. It is saved as the combo's displayed Text.
            Dim register = d.ChoiceField("Register access", {"Default", "None", "Own assigned", "View register", "Edit register"}, values("Register access"))
            Dim fields As New Dictionary(Of String, ComboBox)(StringComparer.Ordinal)
            ' Actions and Labels are parallel arrays matched by index. Labels must have at least
            ' as many entries as Actions, or this loop fails.
            For index = 0 To InventoryRoleAccess.Actions.Length - 1
                Dim action = InventoryRoleAccess.Actions(index)
                fields.Add(action, d.ChoiceField(InventoryRoleAccess.Labels(index), {"Default", "Allow", "Deny"}, values(action)))
            Next
            d.Submit(Sub() InventoryRoleAccess.Save(Session, role, register.Text, fields.ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value.Text, StringComparer.Ordinal)), "Save permissions")
            If d.ShowDialog() = DialogResult.OK Then ReloadRoles()
        End Using
    End Sub
    Private Sub Configure()
        If Grid.CurrentRow Is Nothing Then Throw New ArgumentException("Select a role.")
        ' The role key from the grid is captured before editing, so ConfigureRole can find the
        ' role even when its display name changes.
        Dim original = CStr(Grid.CurrentRow.Cells("Role").Value)
        Using d As New EditorDialog("Role name and availability")
            ' The box starts checked only when the Availability cell is exactly "Retired".
            ' Clearing it and saving restores the role.
            Dim name = d.TextField("Display name", CStr(Grid.CurrentRow.Cells("Display name").Value)), retired = d.CheckField("Retire role (remove from new account choices)", CStr(Grid.CurrentRow.Cells("Availability").Value) = "Retired")
            d.Submit(Sub() RolePolicies.ConfigureRole(Session, original, name.Text, retired.Checked), "Save")
            If d.ShowDialog() = DialogResult.OK Then ReloadRoles()
        End Using
    End Sub
    Private Sub ResetPolicy()
        If Grid.CurrentRow Is Nothing Then Throw New ArgumentException("Select a role.")
        Dim role As String = CStr(Grid.CurrentRow.Cells("Role").Value)
        ' Nothing changes unless the user answers Yes. The reset covers only general permissions,
        ' so the inventory, workspace and feature editors keep their own settings.
        If MessageBox.Show("Restore built-in general role permissions? Inventory, workspace and feature settings are managed separately.", "Reset permissions", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            RolePolicies.ResetPermissions(Session, role) : ReloadRoles()
        End If
    End Sub
    ''' <summary>
    ''' Turns permission codes into readable labels. A code with no case falls back to the raw code,
    ''' so a new permission still shows up, just without a friendly name.
    ''' </summary>
    Private Shared Function Friendly(permission As String) As String
        Select Case permission
            Case "ViewAllTime" : Return "View timesheets within assigned scope"
            Case "EditTime" : Return "Edit timesheets"
            Case "SubmitTime" : Return "Submit timesheets"
            Case "SupervisorApprove" : Return "Supervisor stage approval"
            Case "CommandApprove" : Return "Command stage approval"
            Case "PayrollApprove" : Return "Payroll stage approval"
            Case "ScheduleEdit" : Return "Create and edit schedules"
            Case "LeaveReview" : Return "Review time-off requests"
            Case "CoverageManage" : Return "Manage open shifts and events"
            Case "ViewHR" : Return "View HR and benefit records"
            Case "EditHR" : Return "Edit HR and benefit records"
            Case "ViewPay" : Return "View payroll and pay history"
            Case "EditPay" : Return "Edit pay history"
            Case "ViewAudit" : Return "View agency activity log"
            Case "PersonnelRecords" : Return "Access personnel records"
            Case "PersonnelDocumentsUpload" : Return "Upload personnel documents"
            Case "OperationsManage" : Return "Manage operational assignments"
            Case "AssetsManage" : Return "Manage inventory register"
            Case "ManagePeriods" : Return "Manage official pay periods"
            Case Else : Return permission
        End Select
    End Function

    Private Sub EditRole()
        If Grid.CurrentRow Is Nothing Then Throw New ArgumentException("Select a role.")
        Dim roleName As String = Convert.ToString(Grid.CurrentRow.Cells("Role").Value)
        ' This check applies to every session, including Administrators, unlike the workspace
        ' editor.
        If Not RolePolicies.CanEdit(Session, roleName) Then Throw New UnauthorizedAccessException("This role is protected. The IT Administrator retains full access; Command cannot change its own role.")

        ' The policy is read again from storage instead of the grid row. First throws if the role
        ' has gone since the grid was loaded.
        Dim policy = RolePolicies.ReadPolicies(Session).AsEnumerable().First(Function(r) CStr(r("Role")) = roleName)
        ' The split does no trimming, so stored names must match exactly. An empty value gives one
        ' empty entry, which matches no permission.
        Dim disabled = CStr(policy("Disabled permissions")).Split(","c)
        Using d As New EditorDialog("Role access: " & roleName)
            ' A role that can be scoped gets two fixed choices plus the session's divisions, with
            ' duplicates removed ignoring case. Any other role gets only its current scope, so the
            ' disabled combo still shows it.
            Dim scopeOptions = If(RolePolicies.CanScope(roleName),
                                  (New String() {"Existing role scope", "Linked employee division"}).Concat(RolePolicies.Divisions(Session)).Distinct(StringComparer.OrdinalIgnoreCase).ToArray(),
                                  New String() {CStr(policy("Employee scope"))})
            Dim scope = d.ChoiceField("Employee division scope", scopeOptions, CStr(policy("Employee scope")))
            scope.Enabled = RolePolicies.CanScope(roleName)
            Dim fields As New Dictionary(Of String, CheckBox)(StringComparer.Ordinal)
            Dim delegateFields As New Dictionary(Of String, CheckBox)(StringComparer.Ordinal)
            Dim delegated = CStr(policy("Delegated permissions")).Split(","c)
            ' Each permission gets at most one box. A delegable permission the role lacks by
            ' default becomes a "(delegate)" box, ticked if it is already delegated. A default
            ' permission other than ViewHourlyRate becomes a normal box, ticked unless disabled.
            ' All others get no box.
            For Each permission In RolePolicies.Permissions
                If RolePolicies.Delegable.Contains(permission) AndAlso Not Access.DefaultPermission(roleName, permission) Then
                    delegateFields.Add(permission, d.CheckField(Friendly(permission) & " (delegate)", delegated.Contains(permission)))
                ElseIf permission <> "ViewHourlyRate" AndAlso Access.DefaultPermission(roleName, permission) Then
                    fields.Add(permission, d.CheckField(Friendly(permission), Not disabled.Contains(permission)))
                End If
            Next
            ' The hourly rate permission is kept out of the loop and handled here, ticked when the
            ' "Hourly rate access" column reads "Allowed".
            Dim hourly = d.CheckField("Allow viewing hourly rate on timesheet", CStr(policy("Hourly rate access")) = "Allowed")

            ' The normal boxes are inverted: unticked default permissions are sent as the disabled
            ' list. Ticked delegate boxes are sent as the delegated list. Both lazy queries read
            ' the checkboxes when Save enumerates them at submit.
            d.Submit(Sub() RolePolicies.Save(Session, roleName, CStr(scope.SelectedItem),
                                      fields.Where(Function(pair) Not pair.Value.Checked).Select(Function(pair) pair.Key),
                                      hourly.Checked,
                                      delegateFields.Where(Function(pair) pair.Value.Checked).Select(Function(pair) pair.Key)), "Save")
            If d.ShowDialog() = DialogResult.OK Then ReloadRoles()
        End Using
    End Sub
End Class
