''' <summary>User accounts, through StoreAuth as the User accounts page calls it.</summary>
Public Class AccountTests
    ''' <summary>
    ''' Creating an account sets MustChangePassword on first login. After the password is changed,
    ''' an administrator reset sets the flag again. Deactivating the account then makes Login throw
    ''' instead of returning a session.
    ''' </summary>
    <Fact>
    Public Sub AccountIsAddedResetAndDeactivated()
        Dim admin = TestDatabase.Administrator()
        StoreAuth.AddAccount(admin, "payroll.clerk", "Temporary1234!", "Payroll", Nothing, "Pat Clerk")
        Dim row = StoreAuth.AllAccounts(admin).AsEnumerable().Single(Function(r) CStr(r("Username")) = "payroll.clerk")
        Dim id = CLng(row("Id"))
        ' The temporary password given to AddAccount logs in at once, but the session it returns
        ' is flagged to change its password.
        Assert.True(StoreAuth.Login("payroll.clerk", "Temporary1234!").MustChangePassword)
        StoreAuth.ChangePassword(StoreAuth.Login("payroll.clerk", "Temporary1234!"), "PayrollPassword99!")
        StoreAuth.ResetPassword(admin, id, "ResetPassword777!")
        Assert.True(StoreAuth.Login("payroll.clerk", "ResetPassword777!").MustChangePassword)
        ' The account is active at this point, so ToggleActive disables it.
        StoreAuth.ToggleActive(admin, id)
        Dim refused = Assert.Throws(Of UnauthorizedAccessException)(Function() StoreAuth.Login("payroll.clerk", "ResetPassword777!"))
        Assert.Contains("disabled", refused.Message)
    End Sub

    <Fact>
    Public Sub LastActiveAdministratorCannotBeDeactivatedOrDemoted()
        Dim admin = TestDatabase.Administrator()
        ' With only one administrator present, deactivating that account is refused with
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() StoreAuth.ToggleActive(admin, admin.Id))
        StoreAuth.AddAccount(admin, "second.admin", "Temporary1234!", "Administrator", Nothing)
        Dim second = StoreAuth.AllAccounts(admin).AsEnumerable().Single(Function(r) CStr(r("Username")) = "second.admin")
        ' Switching the second administrator off leaves admin as the only active administrator
        ' again. Demoting admin to HR is then refused too, but with InvalidOperationException.
        StoreAuth.ToggleActive(admin, CLng(second("Id")))
        Assert.Throws(Of InvalidOperationException)(Sub() StoreAuth.UpdateAccount(admin, admin.Id, "HR", Nothing))
    End Sub

    <Fact>
    Public Sub UpdatingAnAccountKeepsItsLinkedEmployee()
        Dim admin = TestDatabase.Administrator()
        ' A second employee exists besides the linked one, so the final check shows the link stays
        ' on employee 302.
        TestDatabase.AddEmployee(admin, "301", "Ann", "Abbott")
        Dim linked = TestDatabase.AddEmployee(admin, "302", "Zoe", "Young")
        StoreAuth.AddAccount(admin, "zoe.young", "Temporary1234!", "Supervisor", linked)
        Dim updates = 0
        ' Act clicks "Update" in each dialog that appears and counts the clicks. The assertion
        ' below expects exactly one.
        Using watch As New DialogWatch With {.Act = Sub(d) If DialogWatch.Click(d, "Update") Then updates += 1}, host As New Form, page As New AccountsPage(admin)
            host.Controls.Add(page) : host.Show()
            page.ResumeWorkspace()
            Dim grid = DialogWatch.Find(Of DataGridView)(page)
            ' Selecting a cell in zoe.young's row makes the Update button act on that account.
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Username").Value) = "zoe.young").Cells("Username")
            DialogWatch.Click(page, "Update role / employee")
        End Using
        Dim account = StoreAuth.AllAccounts(admin).AsEnumerable().Single(Function(r) CStr(r("Username")) = "zoe.young")
        Assert.Equal(1, updates)
        Assert.Equal(linked, CLng(account("EmployeeId")))
    End Sub
End Class
