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
End Class
