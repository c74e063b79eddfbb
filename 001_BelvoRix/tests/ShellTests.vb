Imports System.Reflection

Public Class ShellTests
    <Fact>
    Public Sub AdministratorShellOpensEveryAllowedPage()
        Dim session = TestDatabase.Administrator()
        TestDatabase.AddEmployee(session, "101", "Avery", "Stone")
        Using watch As New DialogWatch(), main As New MainForm(session, False)
            main.Show()
            ' The handler is called directly, with the form itself as the sender, so the services
            ' start without waiting for an event.
            main.StartWorkforceServices(main, EventArgs.Empty)
            ' An administrator's list must be every policy page except "Time Clock", in the
            ' policy's order.
            Assert.Equal(NavigationPolicies.Pages.Where(Function(p) p <> "Time Clock").ToArray(), main.WpfPages())
            Dim failed As New List(Of String)
            For Each page In main.WpfPages()
                ' The count is taken before each page. Only dialogs raised while opening that page
                ' are charged to it, and all failures are reported in one message.
                Dim before = watch.Seen.Count
                If Not main.WpfNavigate(page) OrElse main.WpfCurrentPage() <> page Then failed.Add(page)
                If watch.Seen.Count > before Then failed.Add(page & ": " & String.Join(" | ", watch.Seen.Skip(before)))
            Next
            Assert.True(failed.Count = 0, String.Join(Environment.NewLine, failed))
        End Using
    End Sub

    <Fact>
    Public Sub EmployeeShellListsOnlyThePagesNavigationAllows()
        Dim admin = TestDatabase.Administrator()
        Dim employee = TestDatabase.SignIn(admin, "avery", "Employee", TestDatabase.AddEmployee(admin, "102", "Avery", "Stone"))
        Using main As New MainForm(employee, False)
            ' An employee's list also lacks "Overview", and asking to open it returns False.
            Assert.Equal(NavigationPolicies.Pages.Where(Function(p) p <> "Overview" AndAlso p <> "Time Clock").ToArray(), main.WpfPages())
            Assert.False(main.WpfNavigate("Overview"))
        End Using
    End Sub

    <Fact>
    Public Sub NotificationsOpenThePageTheyName()
        Dim session = TestDatabase.Administrator()
        Using watch As New DialogWatch(), main As New MainForm(session, False)
            main.Show()
            ' A notification's category chooses the page: Assets opens "Inventory & Assets" and
            ' Schedule opens "My Week". A Leave notification with no request number opens nothing
            ' and returns False.
            Assert.True(main.OpenNotification("Assets", "Equipment issued"))
            Assert.Equal("Inventory & Assets", main.WpfCurrentPage())
            Assert.True(main.OpenNotification("Schedule", "Your schedule for 12-19-2026 through 01-15-2027 has been published."))
            Assert.Equal("My Week", main.WpfCurrentPage())
            Assert.False(main.OpenNotification("Leave", "No request number here"))
            Assert.Empty(watch.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub StoppedSessionMayLeaveATimesheetEditItCanNoLongerSave()
        Dim admin = TestDatabase.Administrator()
        TestDatabase.AddEmployee(admin, "103", "Avery", "Stone")
        Dim hr = TestDatabase.SignIn(admin, "hr.lead", "HR")
        Using watch As New DialogWatch(), main As New MainForm(hr, False)
            main.Show()
            Assert.True(main.WpfNavigate("Timesheet"))
            Dim sheet = DialogWatch.Find(Of TimesheetPage)(main)
            Dim top = CType(GetType(TimesheetPage).GetField("topGrid", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(sheet), DataGridView)
            ' Changing Reason on the bound record leaves an unsaved edit on the timesheet.
            CType(top.Rows(0).DataBoundItem, TimeEntryRecord).Reason = "Court appearance"
            ' An administrator's change to the HR role's permissions ends the session; the shell sees it at its next check.
            RolePolicies.Save(admin, "HR", RolePolicies.ExistingScope, {"EditPay"}, False)
            GetType(MainForm).GetMethod("CheckSession", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(main, Nothing)
            Assert.True(main.WpfSessionStopped)
            ' Once the session has stopped, the shell lets the user leave even though the unsaved
            ' edit remains.
            Assert.True(main.WpfMayLeave())
        End Using
    End Sub
End Class
