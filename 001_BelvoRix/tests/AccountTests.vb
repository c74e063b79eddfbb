''' <summary>User accounts, through StoreAuth as the User accounts page calls it.</summary>
Public Class AccountTests
    <Fact>
    Public Sub AccountIsAddedResetAndDeactivated()
        Dim admin = TestDatabase.Administrator()
        StoreAuth.AddAccount(admin, "payroll.clerk", "Temporary1234!", "Payroll", Nothing, "Pat Clerk")
        Dim row = StoreAuth.AllAccounts(admin).AsEnumerable().Single(Function(r) CStr(r("Username")) = "payroll.clerk")
        Dim id = CLng(row("Id"))
        Assert.True(StoreAuth.Login("payroll.clerk", "Temporary1234!").MustChangePassword)
        StoreAuth.ChangePassword(StoreAuth.Login("payroll.clerk", "Temporary1234!"), "PayrollPassword99!")
        StoreAuth.ResetPassword(admin, id, "ResetPassword777!")
        Assert.True(StoreAuth.Login("payroll.clerk", "ResetPassword777!").MustChangePassword)
        StoreAuth.ToggleActive(admin, id)
        Dim refused = Assert.Throws(Of UnauthorizedAccessException)(Function() StoreAuth.Login("payroll.clerk", "ResetPassword777!"))
        Assert.Contains("disabled", refused.Message)
    End Sub

    <Fact>
    Public Sub LastActiveAdministratorCannotBeDeactivatedOrDemoted()
        Dim admin = TestDatabase.Administrator()
        Assert.Throws(Of ArgumentException)(Sub() StoreAuth.ToggleActive(admin, admin.Id))
        StoreAuth.AddAccount(admin, "second.admin", "Temporary1234!", "Administrator", Nothing)
        Dim second = StoreAuth.AllAccounts(admin).AsEnumerable().Single(Function(r) CStr(r("Username")) = "second.admin")
        StoreAuth.ToggleActive(admin, CLng(second("Id")))
        Assert.Throws(Of InvalidOperationException)(Sub() StoreAuth.UpdateAccount(admin, admin.Id, "HR", Nothing))
    End Sub
End Class
