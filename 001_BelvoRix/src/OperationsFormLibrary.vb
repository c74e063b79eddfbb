''' <summary>
''' Grid page for the form library; each action re-reads the chosen row from the store before acting
''' on it.
''' </summary>
Friend NotInheritable Class OperationsFormLibrary : Inherits GridPage
    ''' <summary>
    ''' Its checked state is passed to every FormLibrary query that fills the grid.
    ''' </summary>
    Private ReadOnly archived As New CheckBox() With {.Text = "Include archived", .AutoSize = True, .Margin = New Padding(8, 10, 8, 4)}
    Public Sub New(s As UserSession)
        MyBase.New(s, "Operations form library", "Design reusable assignment checklists • publish versions • preserve issued forms")
        ' The check runs before any control or action is added, so a session without rights never
        ' gets a built page.
        If Not OperationsStore.CanManage(s) Then Throw New UnauthorizedAccessException()
        Filters.Controls.Add(archived)
        AddAction("+ Create form", Sub() Design(Nothing), True, 130)
        AddAction("Edit selected form", Sub() Design(SelectedRecord()), False, 160)
        AddAction("Delete / archive", AddressOf ArchiveSelected, False, 145)
        AddAction("Restore", AddressOf RestoreSelected, False, 100)
        AddAction("Print blank form", AddressOf PrintSelected, False, 150)
        AddAction("Refresh", AddressOf RefreshForms, False, 90)
        AddHandler archived.CheckedChanged, Sub() RefreshForms()
        RefreshForms()
    End Sub
    Private Sub RefreshForms()
        Bind(OperationsStore.FormLibrary(Session, archived.Checked))
        ' Bookkeeping columns are hidden again after every bind; the Contains check avoids an
        ' error when a result lacks one of them.
        For Each column In New String() {"Id", "VersionId", "CreatedBy", "Archived"} : If Grid.Columns.Contains(column) Then Grid.Columns(column).Visible = False
        Next
    End Sub
    Private Function SelectedRecord() As DataRow
        Dim id = SelectedId("Id")
        ' The lookup always includes archived rows, so any id shown in the grid resolves whatever
        ' the checkbox says, and the Archived flag comes fresh from the store.
        Dim row = OperationsStore.FormLibrary(Session, True).AsEnumerable.FirstOrDefault(Function(r) CLng(r("Id")) = id)
        If row Is Nothing Then Throw New InvalidOperationException("Select a form.")
        Return row
    End Function
    Private Sub Design(row As DataRow)
        If row IsNot Nothing AndAlso CInt(row("Archived")) <> 0 Then Throw New InvalidOperationException("Restore this form before editing.")
        ' A Nothing row means "create": id and versionId are both 0, and fields below is Nothing.
        Dim id = If(row Is Nothing, CLng(0), CLng(row("Id"))), versionId = If(row Is Nothing, CLng(0), CLng(row("VersionId")))
        ' For an existing form, the designer starts from the fields of its current version.
        Dim fields = If(row Is Nothing, Nothing, OperationsStore.FormFields(Session, versionId).AsEnumerable.ToArray)
        Using f As New PersonnelFormDesigner(Session, 0L, "", fields, True, id, versionId)
            ' The grid reloads only when the designer closes with OK.
            If f.ShowDialog(Me) = DialogResult.OK Then RefreshForms() : WorkforceToast.Show(FindForm(), "Form published")
        End Using
    End Sub
    Private Sub ArchiveSelected()
        Dim row = SelectedRecord()
        ' Nothing happens if the row is already archived or the user declines the confirmation.
        If CInt(row("Archived")) <> 0 OrElse Not FormDeleteConfirmation.Ask(Me, CStr(row("Name"))) Then Return
        OperationsStore.ArchiveForm(Session, CLng(row("Id")), CLng(row("VersionId")), True) : RefreshForms()
    End Sub
    Private Sub RestoreSelected()
        ' Restore only acts on an archived row; on an active one it does nothing.
        Dim row = SelectedRecord() : If CInt(row("Archived")) <> 0 Then OperationsStore.ArchiveForm(Session, CLng(row("Id")), CLng(row("VersionId")), False) : RefreshForms()
    End Sub
    Private Sub PrintSelected()
        Dim row = SelectedRecord() : FormPrintPreview.Show(Me, CStr(row("Name")), PersonnelFieldLayout.ReadFields(OperationsStore.FormFields(Session, CLng(row("VersionId"))).AsEnumerable.ToArray), Nothing, Nothing, Nothing)
    End Sub
End Class
