''' <summary>
''' The "User accounts" administration page: lists every sign-in account and runs the account
''' actions of StoreAuth, AccountProvisioning and SignatureStore on the selected row.
''' </summary>
Public NotInheritable Class AccountsPage
    Inherits GridPage

    Public Sub New(s As UserSession)
        MyBase.New(s, "User Accounts", "Sign-in accounts, roles, employee links, temporary passwords and signature images")
        AddAction("Refresh", AddressOf Reload, False, 120)
        AddAction("+ Add account", AddressOf AddAccount, True, 150)
        AddAction("Reset password", AddressOf ResetPassword, False, 150)
        AddAction("Update role / employee", AddressOf UpdateAccount, False, 190)
        AddAction("Activate / deactivate", AddressOf ToggleActive, False, 180)
        AddAction("Provision employee login", AddressOf Provision, False, 200)
        AddAction("Signature image", AddressOf SignatureImage, False, 160)
        InstallRowActions(AddressOf UpdateAccount, {
            New KeyValuePair(Of String, Action)("Reset password", AddressOf ResetPassword),
            New KeyValuePair(Of String, Action)("Activate / deactivate", AddressOf ToggleActive),
            New KeyValuePair(Of String, Action)("Signature image", AddressOf SignatureImage)})
    End Sub

    Friend Sub ResumeWorkspace()
        Reload()
    End Sub

    Private Sub Reload()
        Bind(StoreAuth.AllAccounts(Session))
        For Each hidden In {"Id", "EmployeeId"}
            If Grid.Columns.Contains(hidden) Then Grid.Columns(hidden).Visible = False
        Next
        UiKit.FitTableColumns(Grid)
    End Sub

    ''' <summary>Role choices by display name, each mapped to its role key.</summary>
    Private Function RoleField(d As EditorDialog, roles As Dictionary(Of String, String), currentRole As String) As ComboBox
        Return d.ChoiceField("Role", roles.Keys, roles.FirstOrDefault(Function(p) p.Value = currentRole).Key)
    End Function

    Private Shared Function EmployeeLink(box As ComboBox) As Long?
        Dim id = Convert.ToInt64(box.SelectedValue)
        Return If(id = 0, CType(Nothing, Long?), id)
    End Function

    Private Sub AddAccount()
        Dim roles = RolePolicies.AccountChoices(Session)
        Using d As New EditorDialog("Add user account")
            Dim username = d.TextField("Username")
            Dim display = d.TextField("Display name")
            Dim password = d.PasswordField("Temporary password (12+ characters; changed at first sign-in)")
            Dim role = RoleField(d, roles, "Employee")
            Dim employee = d.EmployeeField("Linked employee", StoreTime.AllEmployeesForHR(Session))
            d.Submit(Sub() StoreAuth.AddAccount(Session, username.Text, password.Text, roles(role.Text), EmployeeLink(employee), display.Text), "Create")
            If d.ShowDialog(Me) = DialogResult.OK Then Reload() : UiKit.Notify("Account " & username.Text.Trim() & " created.")
        End Using
    End Sub

    Private Sub ResetPassword()
        Dim id = SelectedId()
        Using d As New EditorDialog("Reset password • " & SelectedText("Username"))
            Dim password = d.PasswordField("New temporary password (12+ characters)")
            d.Submit(Sub() StoreAuth.ResetPassword(Session, id, password.Text), "Reset")
            If d.ShowDialog(Me) = DialogResult.OK Then Reload() : UiKit.Notify("Password reset; the user must change it at next sign-in.")
        End Using
    End Sub

    Private Sub UpdateAccount()
        Dim id = SelectedId()
        Dim row = CType(Grid.CurrentRow.DataBoundItem, DataRowView).Row
        Dim roles = RolePolicies.AccountChoices(Session)
        Using d As New EditorDialog("Update account • " & CStr(row("Username")))
            Dim role = RoleField(d, roles, CStr(row("Role")))
            Dim employee = d.EmployeeField("Linked employee", StoreTime.AllEmployeesForHR(Session), If(row.IsNull("EmployeeId"), 0L, CLng(row("EmployeeId"))))
            d.Submit(Sub() StoreAuth.UpdateAccount(Session, id, roles(role.Text), EmployeeLink(employee)), "Update")
            If d.ShowDialog(Me) = DialogResult.OK Then Reload() : UiKit.Notify("Account updated.")
        End Using
    End Sub

    Private Sub ToggleActive()
        StoreAuth.ToggleActive(Session, SelectedId())
        Reload()
        UiKit.Notify("Account status changed.")
    End Sub

    ''' <summary>Creates the pending first.last login for an employee; the welcome e-mail activates it.</summary>
    Private Sub Provision()
        Using d As New EditorDialog("Provision employee login")
            Dim employee = d.EmployeeField("Employee", StoreTime.AllEmployeesForHR(Session), Nothing, False)
            Dim message = ""
            d.Submit(Sub() message = AccountProvisioning.Provision(Session, Convert.ToInt64(employee.SelectedValue)), "Provision")
            If d.ShowDialog(Me) = DialogResult.OK Then Reload() : UiKit.Notify(message)
        End Using
    End Sub

    ''' <summary>Stores a PNG/JPEG signature image for the account, or clears it when the dialog is cancelled with Clear.</summary>
    Private Sub SignatureImage()
        Dim id = SelectedId()
        Dim answer = MessageBox.Show(Me, "Choose a signature image for " & SelectedText("Username") & "?" & vbLf & "Yes = choose a file, No = remove the stored signature.", "Signature image", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If answer = DialogResult.Cancel Then Return
        Dim path = ""
        If answer = DialogResult.Yes Then
            Using pick As New OpenFileDialog With {.Filter = "Images|*.png;*.jpg;*.jpeg;*.bmp;*.gif", .Title = "Signature image"}
                If pick.ShowDialog(Me) <> DialogResult.OK Then Return
                path = pick.FileName
            End Using
        End If
        SignatureStore.SaveImage(Session, id, path)
        Reload()
        UiKit.Notify(If(path = "", "Signature removed.", "Signature saved."))
    End Sub

    Private Function SelectedText(column As String) As String
        Return Convert.ToString(CType(Grid.CurrentRow.DataBoundItem, DataRowView).Row(column))
    End Function
End Class
