Option Strict On

Imports System.Data
Imports System.Collections.Generic

''' <summary>
''' Lets an administrator choose the agency scope or one role, shows which sidebar pages that scope
''' may see as checkboxes, tracks unsaved edits, and saves the whole map back through
''' NavigationPolicies.
''' </summary>
Friend NotInheritable Class NavigationSettingsPage
    Inherits UserControl

    Private ReadOnly session As UserSession
    Private ReadOnly scopePicker As New ComboBox() With {.Width = 225}
    ''' <summary>
    ''' The checkboxes are keyed by their caption text, compared ordinally. The same string is the
    ''' page key passed to NavigationPolicies.Read, Save and ProtectedPage. Dictionary.Add throws if
    ''' two groups list the same page name.
    ''' </summary>
    Private ReadOnly checks As New Dictionary(Of String, CheckBox)(StringComparer.Ordinal)
    ''' <summary>
    ''' This is the scope whose values are on screen. Save writes to it, and the picker reverts to
    ''' it when a discard is declined. It stays empty until the constructor's SelectedIndex = 0
    ''' triggers the first LoadScope.
    ''' </summary>
    Private loadedScope As String = ""
    ''' <summary>
    ''' This flag is set while code fills checkboxes or resets the picker. It stops those changes
    ''' from marking the page dirty or re-entering the scope handler.
    ''' </summary>
    Private loading As Boolean
    Private dirty As Boolean

    Public Sub New(ByVal s As UserSession)
        session = s
        Dock = DockStyle.Fill
        BackColor = UiKit.Background

        Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(12)}
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim actions = UiKit.Toolbar()
        Dim enableAll = UiKit.Button("Enable all", False, 110)
        Dim disableAll = UiKit.Button("Disable all", False, 110)
        scopePicker.Items.Add("All roles (agency)")
        scopePicker.Items.AddRange(RolePolicies.RoleNames.Cast(Of Object).ToArray())
        actions.Controls.AddRange(New Control() {UiKit.Label("Configure for", 11, True), scopePicker, enableAll, disableAll})

        Dim sections = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True, .Padding = New Padding(8)}
        AddHandler sections.Resize, Sub()
            ' Each card stretches to the panel's client width minus the scrollbar and a 28-pixel
            ' margin, but never below 300. For example, a width of 900 with a 17-pixel scrollbar
            ' gives 855.
            For Each c As Control In sections.Controls : c.Width = CInt(Math.Max(300, sections.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 28)) : Next
        End Sub

        ' Each string is "Heading|page|page…". The first element becomes the card heading, and
        ' each later element becomes one checkbox.
        Dim sectionGroups = MainForm.Groups.Concat({"Header icons|TALRENO Mail|Notifications"})
        For Each group In sectionGroups
            Dim names = group.Split("|"c)
            ' The height is 40 plus 30 per page. For example, Timekeeping has two pages and gets
            ' 100. Its checkbox tops fall at 35 and 65, matching the Location formula below.
            Dim card = New WorkforceSurface() With {
                .Width = 680, .Height = 40 + (names.Length - 1) * 30,
                .Padding = New Padding(12), .BackColor = Color.White,
                .Margin = New Padding(0, 0, 0, 10)}
            Dim heading = UiKit.Label(names(0), 12, True, UiKit.Forest)
            heading.Location = New Point(12, 9)
            card.Controls.Add(heading)
            For i = 1 To names.Length - 1
                Dim check = New CheckBox() With {.Text = names(i), .AutoSize = True, .Location = New Point(16, 35 + (i - 1) * 30), .Font = UiKit.F(10)}
                checks.Add(names(i), check)
                card.Controls.Add(check)
                ' Only user clicks and SetAll mark the page dirty, because LoadScope sets loading
                ' while it assigns values.
                AddHandler check.CheckedChanged, Sub()
                    If Not loading Then dirty = True
                End Sub
            Next
            sections.Controls.Add(card)
        Next

        Dim bottom = UiKit.Toolbar()
        Dim save = UiKit.Button("Save navigation access", True, 205)
        bottom.Controls.Add(save)
        bottom.Controls.Add(UiKit.Label("Your sidebar refreshes now; other sessions refresh at sign-in.", 9, False, UiKit.Muted))

        root.Controls.Add(actions, 0, 0)
        root.Controls.Add(sections, 0, 1)
        root.Controls.Add(bottom, 0, 2)
        Controls.Add(root)

        AddHandler save.Click, Sub()
            Try
                ' Save receives a snapshot of every checkbox, including disabled protected pages,
                ' and always targets loadedScope. dirty is cleared and the sidebar is refreshed
                ' only if Save returns without throwing. The refresh happens only when the hosting
                ' form is a MainForm.
                NavigationPolicies.Save(session, loadedScope, checks.ToDictionary(Function(p) p.Key, Function(p) p.Value.Checked, StringComparer.Ordinal))
                dirty = False
                TryCast(FindForm(), MainForm)?.RefreshNavigationAccess()
                WorkforceToast.Show(FindForm(), "Navigation settings saved")
            Catch ex As Exception
                UiKit.ErrorBox(ex)
            End Try
        End Sub
        AddHandler enableAll.Click, Sub() SetAll(True)
        AddHandler disableAll.Click, Sub() SetAll(False)
        AddHandler scopePicker.SelectedIndexChanged, Sub()
            If loading OrElse scopePicker.SelectedItem Is Nothing Then Return
            ' If there are unsaved edits and the user does not answer Yes, the picker is set back
            ' to loadedScope. loading is set around that change so this handler returns
            ' immediately instead of asking again.
            If dirty AndAlso MessageBox.Show(Me, "Discard unsaved navigation changes?", "Switch role", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                loading = True : scopePicker.SelectedItem = loadedScope : loading = False : Return
            End If
            Try
                LoadScope(CStr(scopePicker.SelectedItem))
            Catch ex As Exception
                UiKit.ErrorBox(ex)
            End Try
        End Sub
        ' Setting index 0 fires SelectedIndexChanged, which loads the agency scope. For that
        ' reason the handlers must already be attached when this line runs. Because dirty is still
        ' False, no prompt appears.
        scopePicker.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Disabled checkboxes belong to protected pages and keep their loaded values. A checkbox whose
    ''' value actually changes marks the page dirty through its CheckedChanged handler.
    ''' </summary>
    Private Sub SetAll(ByVal value As Boolean)
        For Each c In checks.Values
            If c.Enabled Then c.Checked = value
        Next
    End Sub

    ''' <summary>
    ''' The read happens before loading is set, so a failing Read leaves every checkbox and
    ''' loadedScope untouched. The returned values must contain a key for every checkbox, or the
    ''' indexer throws. loadedScope and dirty change only after every box has been filled.
    ''' </summary>
    Private Sub LoadScope(ByVal scopeName As String)
        Dim values = NavigationPolicies.Read(session, scopeName)
        loading = True
        Try
            For Each p In checks
                p.Value.Enabled = Not NavigationPolicies.ProtectedPage(scopeName, p.Key)
                p.Value.Checked = values(p.Key)
            Next
            loadedScope = scopeName
            dirty = False
        Finally
            loading = False
        End Try
    End Sub
End Class

''' <summary>
''' Administrator-only panel for one active user at a time. It loads that user's email delay and an
''' in-app and email flag per notification category, then saves all of them in one transaction with
''' an audit entry.
''' </summary>
Friend NotInheritable Class NotificationSettingsPage
    Inherits Panel

    Private ReadOnly session As UserSession
    Private ReadOnly accounts As ComboBox = UiKit.Combo(350)
    ''' <summary>
    ''' The delay is limited to 0 through 1440 minutes, and 0 means immediate. The default of 20
    ''' matches the fallback Reload uses when no timing row exists.
    ''' </summary>
    Private ReadOnly delay As New NumericUpDown() With {.Minimum = 0, .Maximum = 1440, .Value = 20, .Width = 100}
    Private ReadOnly grid As DataGridView = UiKit.Table()
    Private ReadOnly people As DataTable

    Public Sub New(ByVal s As UserSession)
        session = s : Dock = DockStyle.Fill : BackColor = UiKit.Background
        ' The constructor throws before building any UI unless the session is an Administrator
        ' that StoreAuth still reports as current.
        If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
        Using scope = Database.OpenScope()
            If Not StoreAuth.SessionIsCurrent(scope.Connection, s) Then Throw New UnauthorizedAccessException()
            ' Only active users are listed, ordered by username. Each caption joins the username
            ' and display name.
            people = Database.Table(scope.Connection, "SELECT Id,Username||' — '||DisplayName AS Caption FROM Users WHERE Active=1 ORDER BY Username")
        End Using
        ' DisplayMember and ValueMember are set before DataSource, so SelectedValue yields the Id
        ' column.
        accounts.DisplayMember = "Caption" : accounts.ValueMember = "Id" : accounts.DataSource = people
        grid.AutoGenerateColumns = False : grid.ReadOnly = False
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Kind", .HeaderText = "Notification category", .ReadOnly = True, .Width = 230})
        grid.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "Inbox", .HeaderText = "In-app enabled", .Width = 145})
        grid.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "Email", .HeaderText = "Email enabled", .Width = 145})
        Dim tools = UiKit.Toolbar(DockStyle.Top)
        Dim save = UiKit.Button("Save preferences", True, 160)
        tools.Controls.AddRange({UiKit.Label("User", 10, True, UiKit.Forest), accounts, UiKit.Label("Email delay (minutes)", 10, True, UiKit.Forest), delay, save})
        Controls.Add(UiKit.TableCard(grid))
        Controls.Add(tools)
        Controls.Add(UiKit.FullHeading("Notification preferences", "In-app notices appear immediately. Email batches wait for the configured interval; 0 = immediate. Disabling in-app also suppresses new generic emails."))
        AddHandler accounts.SelectedIndexChanged, Sub() Reload()
        AddHandler save.Click, Sub()
            Try
                ' With no user selected nothing is written. EndEdit commits a checkbox still being
                ' edited so its new value is read below.
                If accounts.SelectedValue Is Nothing Then Return
                grid.EndEdit()
                Dim target = CLng(accounts.SelectedValue)
                Using scope = Database.OpenScope()
                    Dim con = scope.Connection
                    ' The session and role are checked again at save time, not only when the page
                    ' was built.
                    If Not StoreAuth.SessionIsCurrent(con, session) OrElse session.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
                    ' BEGIN IMMEDIATE takes the write lock up front. The timing row, every
                    ' preference row and the audit entry then commit together. Any failure rolls
                    ' back and rethrows to the outer ErrorBox.
                    Database.Execute(con, "BEGIN IMMEDIATE")
                    Try
                        Database.Execute(con, "INSERT INTO NotificationTiming(UserId,DelayMinutes) VALUES(@u,@d) ON CONFLICT(UserId) DO UPDATE SET DelayMinutes=excluded.DelayMinutes",
                            "@u", target, "@d", CInt(delay.Value))
                        For Each row As DataGridViewRow In grid.Rows
                            If row.IsNewRow Then Continue For
                            ' Each grid row is upserted on UserId and Kind, with booleans stored
                            ' as 1 or 0. Convert.ToBoolean turns an empty cell into False.
                            Database.Execute(con, "INSERT INTO NotificationPreferences(UserId,Kind,Inbox,Email) VALUES(@u,@k,@i,@m) ON CONFLICT(UserId,Kind) DO UPDATE SET Inbox=excluded.Inbox,Email=excluded.Email",
                                "@u", target, "@k", CStr(row.Cells("Kind").Value), "@i", If(Convert.ToBoolean(row.Cells("Inbox").Value), 1, 0), "@m", If(Convert.ToBoolean(row.Cells("Email").Value), 1, 0))
                        Next
                        Database.Audit(con, session.Id, "NotificationPreferences", "User", target.ToString(), "Notification preferences updated")
                        Database.Execute(con, "COMMIT")
                    Catch
                        Database.Execute(con, "ROLLBACK") : Throw
                    End Try
                End Using
                UiKit.Notify("Notification preferences saved.")
            Catch ex As Exception
                UiKit.ErrorBox(ex)
            End Try
        End Sub
        Reload()
    End Sub

    Private Sub Reload()
        ' Reload skips an empty selection and the DataRowView that SelectedValue can hold during
        ' data binding, because CLng below needs the Id.
        If accounts.SelectedValue Is Nothing OrElse TypeOf accounts.SelectedValue Is DataRowView Then Return
        Try
            Using scope = Database.OpenScope()
                Dim con = scope.Connection
                Dim id = CLng(accounts.SelectedValue)
                If Not StoreAuth.SessionIsCurrent(con, session) Then Throw New UnauthorizedAccessException()
                ' A user without a NotificationTiming row shows 20 minutes.
                delay.Value = Convert.ToDecimal(Database.Scalar(con, "SELECT COALESCE((SELECT DelayMinutes FROM NotificationTiming WHERE UserId=@u),20)", "@u", id))
                grid.Rows.Clear()
                ' The category list is the seven fixed kinds followed by every distinct Kind found
                ' in UserNotifications for any user. Distinct keeps the first occurrence, so fixed
                ' kinds stay first. For example, stored kinds Leave and Payroll add only Payroll.
                For Each kind In {"Schedule", "Timesheet", "Leave", "Operations", "Support", "Message", "Assets"}.Concat(Database.Table(con, "SELECT DISTINCT Kind FROM UserNotifications").AsEnumerable().Select(Function(r) CStr(r("Kind")))).Distinct()
                    Dim pref = Database.Table(con, "SELECT Inbox,Email FROM NotificationPreferences WHERE UserId=@u AND Kind=@k", "@u", id, "@k", kind)
                    ' A category with no saved row shows both boxes checked. Otherwise a stored 1
                    ' means checked, so categories are enabled until someone turns them off.
                    grid.Rows.Add(kind, pref.Rows.Count = 0 OrElse CInt(pref.Rows(0)("Inbox")) = 1, pref.Rows.Count = 0 OrElse CInt(pref.Rows(0)("Email")) = 1)
                Next
            End Using
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub
End Class
