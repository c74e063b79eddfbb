Public NotInheritable Class WpfLeave
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the data for the two leave pages as one DataSet with six tables: Requests, People,
    ''' Shifts, Blocks, Balances and Rights. All of them are read inside one database scope, so
    ''' every count query below shares the connection c.
    ''' </summary>
    Public Shared Function Snapshot(s As UserSession, page As String, first As Date, last As Date) As DataSet
        ' Only "My Week" and "Time off" are accepted. A wrong page name, a page the policy forbids
        ' and a stale session all raise the same exception.
        If Not {"My Week", "Time off"}.Contains(page) OrElse Not NavigationPolicies.Allowed(s, page) OrElse Not StoreAuth.SessionIsCurrent(s) Then Throw New UnauthorizedAccessException("Workspace access changed. Sign in again.")
        Dim result As New DataSet()
        Dim requests As DataTable, people As DataTable, shifts As DataTable, blocks As DataTable, balances As DataTable
        Dim rights As DataTable, c As Microsoft.Data.Sqlite.SqliteConnection
        Using sc = Database.OpenScope()
            c = sc.Connection
            requests = WorkforceStore.Requests(s, False)
            ' On My Week, or for a user who cannot review, only the user's own requests are kept.
            ' Clone copies the schema without rows, and ImportRow refills it. A session with no
            ' employee id leaves the table empty.
            If page = "My Week" OrElse Not WorkforceStore.CanReview(s) Then
                Dim own = requests.Clone()
                For Each r As DataRow In requests.Rows
                    If s.EmployeeId Is Nothing Then Exit For
                    If CLng(r("EmployeeId")) = s.EmployeeId.Value Then own.ImportRow(r)
                Next
                requests = own
            End If
            ' Both computed columns are added after filtering, so they exist on whichever table is
            ' finally returned.
            requests.Columns.Add("CanCancel", GetType(Boolean))
            requests.Columns.Add("ScheduleConflict", GetType(String))
            For Each r As DataRow In requests.Rows
                Dim own = If(s.EmployeeId Is Nothing, False, CLng(r("EmployeeId")) = s.EmployeeId.Value)
                ' Requests that are not Pending keep the dash, and no conflict queries run for
                ' them.
                r("ScheduleConflict") = "—"
                If CStr(r("Status")) = "Pending" Then
                    ' A shift overlaps when it starts before midnight after EndDate and ends after
                    ' midnight of StartDate. For a one-day request on day D, a shift ending
                    ' exactly at D T00:00 does not count. The comparison is textual, so StartAt
                    ' and EndAt must be stored in the same date-then-time text form.
                    Dim published = CInt(Database.Scalar(c, "SELECT COUNT(*) FROM WorkforcePublishedShifts WHERE EmployeeId=@e AND StartAt<date(@b,'+1 day')||'T00:00' AND EndAt>@a||'T00:00'", "@e", CLng(r("EmployeeId")), "@a", CStr(r("StartDate")), "@b", CStr(r("EndDate"))))
                    ' Unpublished working shifts are counted only when a reviewer looks at someone
                    ' else's request; otherwise the count is 0.
                    Dim working = If(Not own AndAlso WorkforceStore.CanReview(s), CInt(Database.Scalar(c, "SELECT COUNT(*) FROM WorkforceShifts WHERE EmployeeId=@e AND StartAt<date(@b,'+1 day')||'T00:00' AND EndAt>@a||'T00:00'", "@e", CLng(r("EmployeeId")), "@a", CStr(r("StartDate")), "@b", CStr(r("EndDate")))), 0)
                    ' Published shifts take priority: 2 published and 3 working shifts shows "2
                    ' published".
                    r("ScheduleConflict") = If(published > 0, published.ToString() & " published", If(working > 0, "Working shift(s)", "No conflict"))
                End If
                ' A request can be cancelled by its owner, or on Time off by a user MayVoid
                ' accepts. Its status must be Pending or Approved, and no linked ScheduledLeave
                ' entry may already be Applied.
                r("CanCancel") = (own OrElse (page = "Time off" AndAlso CommunicationStore.MayVoid(c, s))) AndAlso {"Pending", "Approved"}.Contains(CStr(r("Status"))) AndAlso CInt(Database.Scalar(c, "SELECT COUNT(*) FROM WorkforceLeaveLinks l JOIN ScheduledLeave q ON q.Id=l.ScheduleId WHERE l.RequestId=@i AND q.Status='Applied'", "@i", CLng(r("Id")))) = 0
            Next
            requests.TableName = "Requests"
            result.Tables.Add(requests)
            ' People is narrowed by the same rule as Requests, but this check uses the planning
            ' right rather than the review right.
            people = WorkforceStore.LeaveEmployees(s, "", False)
            If page = "My Week" OrElse Not WorkforceStore.CanPlan(s) Then
                Dim own = people.Clone()
                For Each r As DataRow In people.Rows
                    If s.EmployeeId Is Nothing Then Exit For
                    If CLng(r("Id")) = s.EmployeeId.Value Then own.ImportRow(r)
                Next
                people = own
            End If
            people.TableName = "People"
            result.Tables.Add(people)
            ' Empty named placeholders keep all six tables in the DataSet even when the session
            ' has no employee id.
            shifts = New DataTable("Shifts") : blocks = New DataTable("Blocks") : balances = New DataTable("Balances")
            If s.EmployeeId IsNot Nothing Then ' My Week must never fall back to organization-wide planning access.
                ' Each fetched table is renamed, so consumers find it by the fixed name whatever
                ' name the store returned.
                shifts = WorkforceStore.Shifts(s, s.EmployeeId.Value, first, last, True) : shifts.TableName = "Shifts"
                blocks = WorkforceStore.Blocks(s, s.EmployeeId.Value, first, last) : blocks.TableName = "Blocks"
                balances = StoreHR.Balances(s, s.EmployeeId.Value, Date.MinValue) : balances.TableName = "Balances"
            End If
            result.Tables.Add(shifts)
            result.Tables.Add(blocks)
            result.Tables.Add(balances)
            ' Rights holds a single row. Request depends only on the LeaveRequests feature flag.
            ' Review also needs the Time off page and the review right.
            rights = New DataTable("Rights")
            rights.Columns.Add("Request", GetType(Boolean)) : rights.Columns.Add("Review", GetType(Boolean))
            rights.Rows.Add(FeatureSettings.Enabled(c, s, "LeaveRequests"), page = "Time off" AndAlso WorkforceStore.CanReview(s) AndAlso FeatureSettings.Enabled(c, s, "LeaveReview"))
            result.Tables.Add(rights)
        End Using
        Return result
    End Function
End Class

Public NotInheritable Class WpfRuntime
    Friend Shared Property IsWpf As Boolean
    ''' <summary>
    ''' No default delegate is set here, so WpfUpdateCheck is Nothing until something assigns it.
    ''' WpfUpdateStatus starts with a ready message.
    ''' </summary>
    Public Shared Property WpfUpdateCheck As Func(Of System.Threading.Tasks.Task(Of String))
    Public Shared Property WpfUpdateStatus As String = "Ready to check for updates."
    Public Shared ReadOnly Property IsTraining As Boolean
        Get
            Return TrainingWorkspace.Active
        End Get
    End Property

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Startup must run before any data access. An active training workspace is refused before any
    ''' flag, file, sync or database step is touched.
    ''' </summary>
    Public Shared Sub Initialize()
        If TrainingWorkspace.Active Then Throw New InvalidOperationException("Training Demo has been retired. Close this window and launch TALRENO Workforce WPF without the old training argument. No live or demo records were opened.")
        IsWpf = True
        StorageMaintenance.CleanOldOfficePreviews()
        NetworkSync.Configure()
        Database.Initialize()
    End Sub

    Public Shared Sub Cleanup()
        ' Finally makes TrainingWorkspace.Release run even if NetworkSync.Cleanup throws, and that
        ' exception still propagates.
        Try : NetworkSync.Cleanup() : Finally : TrainingWorkspace.Release() : End Try
    End Sub

    Public Shared Function OwnPublishedShifts(s As UserSession, day As Date) As DataTable
        If Not StoreAuth.SessionIsCurrent(s) Then Throw New UnauthorizedAccessException("Sign in again.")
        ' A stale session throws. A session with no employee, or without Schedule access, gets an
        ' empty table with no columns instead.
        If s.EmployeeId Is Nothing OrElse Not NavigationPolicies.Allowed(s, "Schedule") Then Return New DataTable()
        Return WorkforceStore.Shifts(s, s.EmployeeId.Value, day, day, True)
    End Function

End Class

Public NotInheritable Class AccountMailSettingsPage
    Inherits UserControl

    Public Sub New(s As UserSession)
        Me.Dock = DockStyle.Fill
        Me.BackColor = UiKit.Background

        ' Settings is read by position: element 0 is "1" when auto-provisioning is on, and element
        ' 1 is the mail provider name.
        Dim settings = AccountProvisioning.Settings(s)
        Dim v As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False, .Padding = New Padding(20)
        }

        v.Controls.Add(UiKit.Label("Employee account onboarding", 18, True, UiKit.Forest))
        Dim autoProvision As New CheckBox() With {
            .Text = "Automatically provision new employees entered by an administrator",
            .AutoSize = True, .Checked = (settings(0) = "1"), .Font = UiKit.F(11, True)
        }
        v.Controls.Add(autoProvision)
        Dim accountPolicy = UiKit.Label("New logins use first.last and the Employee role. Duplicate usernames receive a numeric suffix. Until a valid work email and enabled SMTP relay are available, accounts stay disabled. A random temporary password is generated at delivery, and employees must change it at first sign-in.", 10, False, UiKit.Muted)
        accountPolicy.MaximumSize = New Size(660, 0)
        v.Controls.Add(accountPolicy)

        v.Controls.Add(UiKit.Label("Mail experience", 15, True, UiKit.Forest))
        Dim provider = UiKit.Combo(340)
        ' The provider selection follows the stored provider value.
        provider.Items.AddRange(New Object() {"Internal", "Outlook"}) : provider.SelectedItem = settings(1)
        v.Controls.Add(provider)
        Dim mailBoundary = UiKit.Label("Internal uses TALRENO Mail. Outlook opens Microsoft's web mailbox inside the WPF application using a local per-account browser profile. Microsoft manages authentication and MFA. SMTP remains separate. Existing TALRENO internal messages are retained, not imported to Outlook.", 10, False, UiKit.Muted)
        mailBoundary.MaximumSize = New Size(660, 0)
        v.Controls.Add(mailBoundary)

        Dim save = UiKit.Button("Save account & mail settings", True, 235)
        Dim deliver = UiKit.Button("Process next welcome email", False, 235)
        Dim row = UiKit.Toolbar(DockStyle.Top, Nothing)
        row.Dock = DockStyle.None : row.Controls.AddRange(New Control() {save, deliver}) : v.Controls.Add(row)
        Dim status = UiKit.Label("Delivery retries run while a WPF administrator is signed in.", 10, False, UiKit.Muted)
        status.MaximumSize = New Size(660, 0) : v.Controls.Add(status)

        AddHandler save.Click,
            Sub()
                Try
                    AccountProvisioning.SaveSettings(s, autoProvision.Checked, CStr(provider.SelectedItem))
                    ' Settings are read again after saving, so the status line shows the stored
                    ' provider rather than the combo text.
                    status.Text = "Agency settings saved. Active mail service: " & AccountProvisioning.Settings(s)(1) & ". Open the top-bar mail button."
                Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
            End Sub
        AddHandler deliver.Click,
            Async Sub()
                ' The button stays disabled while one delivery runs, so repeated clicks cannot
                ' start overlapping DeliverNext calls.
                deliver.Enabled = False
                Try
                    status.Text = "Checking the welcome delivery queue…"
                    ' DeliverNext runs on a pool thread. Await resumes on the UI thread, where the
                    ' label is updated.
                    status.Text = Await System.Threading.Tasks.Task.Run(Function() AccountProvisioning.DeliverNext(s))
                Catch ex As Exception : status.Text = ex.Message
                Finally
                    ' The page may be closed during the await, so the button is re-enabled only
                    ' while the control still exists.
                    If Not Me.IsDisposed Then deliver.Enabled = True
                End Try
            End Sub

        Me.Controls.Add(v)
    End Sub
End Class

Friend NotInheritable Class AssetIssuePicker
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the text from the issue or linkExisting callback, or "" when the dialog is
    ''' cancelled. When linkExisting is Nothing, already-issued assets are never offered.
    ''' </summary>
    Friend Shared Function Open(owner As IWin32Window, s As UserSession, emp As Long, category As String, issue As Func(Of Long, Integer, String, String), Optional linkExisting As Func(Of Long, Integer, String, String) = Nothing) As String
        If Not AssetStore.CanManage(s) Then Throw New UnauthorizedAccessException()
        ' An empty category is passed to the store as "*".
        Dim available As DataRow() = AssetStore.AvailableFor(s, emp, If(category = "", "*", category)).AsEnumerable().ToArray()
        ' An existing row qualifies only if it is held by this employee, is Issued, and has the
        ' same category ignoring case.
        Dim existing As DataRow() = If(linkExisting Is Nothing, Array.Empty(Of DataRow)(), AssetStore.ForEmployee(s, emp).AsEnumerable().Where(Function(r) Not r.IsNull("EmployeeId") AndAlso CLng(r("EmployeeId")) = emp AndAlso CStr(r("Status")) = "Issued" AndAlso String.Equals(CStr(r("Category")), category, StringComparison.OrdinalIgnoreCase)).ToArray())
        ' Available rows come first, then existing ones. Labels are built from this same array, so
        ' a choice index points straight into rows.
        Dim rows As DataRow() = available.Concat(existing).ToArray()
        If rows.Length = 0 Then Throw New InvalidOperationException("No available or eligible already-issued assets match this category and employee division.")
        ' Issued rows are labelled LINK EXISTING and all other rows ISSUE. A null cost or value
        ' prints "unknown", and amounts use the current culture's currency format.
        Dim labels As String() = rows.Select(Function(r) CStr(If(CStr(r("Status")) = "Issued", "LINK EXISTING • ", "ISSUE • ")) & CStr(r("ItemName")) & " | " & CStr(r("AssetTag")) & " | Serial: " & CStr(r("SerialNumber")) & If(CStr(r("AssignmentAttributes")) = "", "", " | " & CStr(r("AssignmentAttributes"))) & " | Cost: " & If(r.IsNull("PurchaseCost"), "unknown", Convert.ToDecimal(r("PurchaseCost")).ToString("C2")) & " | Value: " & If(r.IsNull("CurrentValue"), "unknown", Convert.ToDecimal(r("CurrentValue")).ToString("C2"))).ToArray()
        Dim result As String = ""
        Using ed As New EditorDialog("Issue asset • " & If(category = "*" OrElse category = "", "All categories", category))
            Dim choice = ed.ChoiceField("Choose item — issue new or link existing custody", labels, "")
            Dim notes = ed.MultilineField("Condition / issuance notes", "", 1000)
            Dim confirm = ed.CheckField("I confirm this item and its custody for the selected employee.", False)
            ed.Submit(Sub()
                           ' Both the confirmation tick and a selected item are required;
                           ' otherwise the submit action throws.
                           If Not confirm.Checked OrElse choice.SelectedIndex < 0 Then Throw New InvalidOperationException("Confirm the selected asset before issuing.")
                           Dim selected = rows(choice.SelectedIndex)
                           ' Issued rows go to linkExisting and every other row goes to issue.
                           ' Each call gets the asset Id, its Revision and the notes text.
                           If CStr(selected("Status")) = "Issued" AndAlso linkExisting IsNot Nothing Then
                               result = linkExisting(CLng(selected("Id")), CInt(selected("Revision")), notes.Text)
                           Else
                               result = issue(CLng(selected("Id")), CInt(selected("Revision")), notes.Text)
                           End If
                       End Sub, "Issue asset")
            ' result is only set by the submit action, so a cancelled dialog returns "" directly.
            If ed.ShowDialog(owner) <> DialogResult.OK Then Return ""
        End Using
        Return result
    End Function
End Class
