Imports System.Drawing.Imaging

''' <summary>Operations Center assignments as the page and the assignment window drive the store.</summary>
Public Class OperationsTests
    <Fact>
    Public Sub AssignmentIsSubmittedSignedAndCompletedAtItsRevision()
        Dim admin = TestDatabase.Administrator()
        Dim emp = TestDatabase.AddEmployee(admin, "801", "Nia", "Boone")
        Dim worker = TestDatabase.SignIn(admin, "nia.boone", "Employee", emp)
        ' A blank 240×80 PNG is enough as a signature image. It is stored for the worker's user
        ' account, so a submission can attach a Submitter signature.
        Dim image = IO.Path.Combine(TestDatabase.NewFolder(), "signature.png")
        Using mark As New Bitmap(240, 80)
            mark.Save(image, ImageFormat.Png)
        End Using
        SignatureStore.SaveImage(admin, worker.Id, image)
        Dim id = OperationsStore.Create(admin, emp, "General assignment", "Count the radio room", "Every shelf", Date.Today.AddDays(3), "Normal")
        Dim task = Function(s As UserSession) OperationsStore.Tasks(s).AsEnumerable().Single(Function(r) CLng(r("Id")) = id)
        ' Before any change, a new assignment offers its own employee exactly these three actions,
        ' in this order.
        Assert.Equal({"Add note", "Start", "Submit for review"}, OperationsStore.Actions(worker, task(worker)))
        ' seen is the revision the worker read. Each accepted Change raises it by one, so it is
        ' seen+1 after Start and seen+2 after the submission.
        Dim seen = CInt(task(worker)("Revision"))
        OperationsStore.Change(worker, id, seen, "Start", "")
        ' A window still holding the old revision is refused; a submission needs its note.
        Assert.Throws(Of InvalidOperationException)(Sub() OperationsStore.Change(worker, id, seen, "Submit for review", "Done"))
        ' With the right revision, an empty submission note raises ArgumentException. Because the
        ' refused call changes nothing, the revision stays at seen+1 for the next attempt.
        Assert.Throws(Of ArgumentException)(Sub() OperationsStore.Change(worker, id, seen + 1, "Submit for review", ""))
        OperationsStore.Change(worker, id, seen + 1, "Submit for review", "Done")
        Assert.True(SignatureStore.ForPrint(admin, "Operations", id).ContainsKey("Submitter"))
        ' The worker may not complete their own submission. When the administrator returns it for
        ' work, the Submitter signature is removed and the status goes back to "In progress".
        Assert.Throws(Of UnauthorizedAccessException)(Sub() OperationsStore.Change(worker, id, seen + 2, "Complete", ""))
        OperationsStore.Change(admin, id, seen + 2, "Return for work", "Count the spares too")
        Assert.Empty(SignatureStore.ForPrint(admin, "Operations", id))
        Assert.Equal("In progress", task(worker)("Status"))
    End Sub

    <Fact>
    Public Sub EditingAnAssignmentKeepsItsEmployee()
        Dim admin = TestDatabase.Administrator()
        TestDatabase.AddEmployee(admin, "811", "Ann", "Abbott")
        Dim emp = TestDatabase.AddEmployee(admin, "812", "John", "Smith")
        Dim id = OperationsStore.Create(admin, emp, "General assignment", "Check the radios", "Every charger", Date.Today.AddDays(3), "Normal")
        ' Single works because the assignment is the only task. Its revision is kept so the edit
        ' can be shown to raise it by exactly one.
        Dim revision = CInt(OperationsStore.Tasks(admin).AsEnumerable().Single()("Revision"))
        Dim fill = Sub(d As Form)
                       ' The edit dialog's only empty multiline box gets the note before Save is
                       ' pressed. Another employee was added first, so the assertions catch an
                       ' edit that switches the employee.
                       DialogWatch.Find(Of TextBox)(d, Function(t) t.Multiline AndAlso t.Text = "").Text = "Priority review"
                       DialogWatch.Click(d, "Save")
                   End Sub
        Using watch As New DialogWatch With {.Act = fill}, host As New Form, page As New OperationsPage(admin)
            host.Controls.Add(page) : host.Show()
            page.ResumeWorkspace()
            DialogWatch.Click(page, "Edit assignment")
        End Using
        Dim task = OperationsStore.Tasks(admin).AsEnumerable().Single(Function(r) CLng(r("Id")) = id)
        Assert.Equal(emp, CLng(task("EmployeeId")))
        Assert.Equal(revision + 1, CInt(task("Revision")))
    End Sub
End Class
