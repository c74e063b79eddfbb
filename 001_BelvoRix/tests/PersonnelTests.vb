Imports System.Reflection

''' <summary>The personnel record form as the Employees page opens it, on shared records with the vault.</summary>
Public Class PersonnelTests
    <Fact>
    Public Sub RecordOpensWithTheVaultAndSavesARosterChange()
        Try
            Dim admin = TestDatabase.SharedRecordsAdministrator()
            Dim emp = TestDatabase.AddEmployee(admin, "601", "Dana", "Whitfield")
            Using watch As New DialogWatch(), record As New PersonnelRecordForm(admin, emp)
                record.Show()
                Application.DoEvents()
                Dim editors = CType(GetType(PersonnelRecordForm).GetField("editors", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(record), Dictionary(Of String, TextBox))
                Assert.Equal("Dana", editors("FirstName").Text)
                editors("Squad").Text = "Bravo"
                editors("Phone").Text = "555-0199"
                CType(GetType(PersonnelRecordForm).GetField("saveButton", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(record), Button).PerformClick()
                Assert.Empty(watch.Seen)
            End Using
            Dim saved = PersonnelFiles.LoadRecord(admin, emp)
            Assert.Equal("Bravo", saved("Squad"))
            Assert.Equal("555-0199", saved("Phone"))
            Assert.Contains(PersonnelFiles.History(admin, emp).AsEnumerable(), Function(r) CStr(r("Action")) = "PersonnelRosterUpdate")
        Finally
            TestDatabase.LeaveSharedRecords()
        End Try
    End Sub

    <Fact>
    Public Sub RecordWithoutTheSharedVaultShowsWhyAndSavesNothing()
        Dim admin = TestDatabase.Administrator()
        Dim emp = TestDatabase.AddEmployee(admin, "602", "Lee", "Park")
        Using watch As New DialogWatch(), record As New PersonnelRecordForm(admin, emp)
            record.Show()
            Application.DoEvents()
            Dim status = CType(GetType(PersonnelRecordForm).GetField("status", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(record), Label)
            Assert.StartsWith("Protected storage unavailable", status.Text)
            Assert.False(CType(GetType(PersonnelRecordForm).GetField("saveButton", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(record), Button).Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub OnboardingItemsFollowTheirRightsAndTheFinalReviewWaitsForTheRest()
        Try
            Dim admin = TestDatabase.SharedRecordsAdministrator()
            Dim emp = TestDatabase.AddEmployee(admin, "603", "Rae", "Moss")
            Assert.True(PersonnelFiles.TryAutomaticVault(admin))
            Dim item = Function(key As String) OnboardingStore.Read(admin, emp).AsEnumerable().Single(Function(r) CStr(r("Id")) = key)
            Dim save = Sub(key As String, state As String, detail As String)
                           Dim r = item(key)
                           OnboardingStore.Save(admin, emp, key, CInt(r("TemplateRevision")), CInt(r("ResponseRevision")), state, detail, "")
                       End Sub
            ' The start date goes to the sealed profile, the drug screen site stays on the item.
            save("v71-startdate", "Complete", "02-01-2026")
            save("v71-drugsite", "Complete", "Clinton, MO")
            Assert.Equal("2026-02-01", PersonnelFiles.LoadRecord(admin, emp)("EmploymentStartDate"))
            Assert.Equal("Clinton, MO", item("v71-drugsite")("Detail"))
            Assert.Throws(Of ArgumentException)(Sub() save("v71-ftoshift", "Complete", ""))
            Assert.Throws(Of InvalidOperationException)(Sub() save("review", "Complete", ""))
            Assert.Throws(Of ArgumentException)(Sub() save("review", "Not applicable", ""))
            For Each r In OnboardingStore.Read(admin, emp).AsEnumerable().Where(Function(x) CStr(x("Id")) <> "review" AndAlso CStr(x("State")) <> "Complete").ToArray()
                save(CStr(r("Id")), "Not applicable", "")
            Next
            save("review", "Complete", "")
            Assert.Equal("Complete", item("review")("State"))
            ' HR edits items and pay; only an administrator or command closes the review; payroll edits none.
            Dim hr = TestDatabase.SignIn(admin, "hr.one", "HR")
            Assert.True(OnboardingStore.CanEdit(hr, "seed-007"))
            Assert.False(OnboardingStore.CanEdit(hr, "review"))
            Assert.False(OnboardingStore.CanEdit(TestDatabase.SignIn(admin, "pay.one", "Payroll"), "seed-007"))
        Finally
            TestDatabase.LeaveSharedRecords()
        End Try
    End Sub
End Class
