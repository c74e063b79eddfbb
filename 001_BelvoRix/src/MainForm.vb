Imports System.Text.RegularExpressions

''' <summary>
''' The workspace shell. In its own window it shows a grouped sidebar of the pages
''' NavigationPolicies.Allowed gives the session, a header with mail and notification counts, and a
''' status strip. Hosted by the WPF front end (wpfHosted) it is a borderless child form holding only
''' the page area; the WPF window navigates it through the Wpf* members. One instance of each page
''' is built on first open and refreshed through WorkspaceState.RefreshPage whenever it is shown.
''' </summary>
Public Class MainForm
    Inherits WorkforceForm

    ''' <summary>"Group|page|page…": the sidebar groups, also the cards of the Menu &amp; workspace access settings.</summary>
    Friend Shared ReadOnly Groups As String() = {
        "Home|Overview|My Week|Operations Center",
        "Shifts & leave|Schedule|Open shifts & events|Time off",
        "Timekeeping|Timesheet|Time Clock",
        "People & HR|Employees|Inventory & Assets|Benefits|Roles",
        "Payroll|Payroll",
        "Administration|Feature settings|User accounts|Lists & settings|Pay periods|Backup & tools|Activity log",
        "Help|Help|IT Support Center"}
    Private Const FullWidth As Integer = 236, CompactWidth As Integer = 64

    Private ReadOnly session As UserSession
    Private ReadOnly hosted As Boolean
    Private ReadOnly content As Panel
    Private ReadOnly pages As New Dictionary(Of String, Control)(StringComparer.Ordinal)
    Private ReadOnly timers As New List(Of Timer)
    Private allowedPages As String() = {}
    Private current As String = ""
    Private started, stopped, delivering As Boolean
    Private lastStatus As String = "Ready."
    Private lastConnection As String = ""
    Private noticeCount, mailCount As Integer
    ' Own-window parts; Nothing when hosted.
    Private sidebar As Panel
    Private navItems As FlowLayoutPanel
    Private navigation As WorkforceNavigation
    Private compact As Boolean
    Private expandedGroup As String = ""
    Private title As Label
    Private mailButton, noticeButton As WorkforceButton
    Private statusText, connectionText As ToolStripStatusLabel

    ''' <summary>Set by the WPF host; True means it handled the mail request itself.</summary>
    Public Property WpfMailRouter As Func(Of Boolean)
    ''' <summary>True when the window closed through Sign out, so the start returns to sign-in.</summary>
    Public ReadOnly Property SignOutRequested As Boolean

    Public Sub New(session As UserSession, wpfHosted As Boolean)
        Me.session = session
        hosted = wpfHosted
        noticeCount = -1 : mailCount = -1
        Text = "TALRENO Workforce | " & session.DisplayName
        BackColor = UiKit.Background
        Font = UiKit.F(10)
        content = New Panel With {.Dock = DockStyle.Fill, .BackColor = UiKit.Background}
        Controls.Add(content)
        allowedPages = ReadAllowed()
        If hosted Then
            TopLevel = False
            FormBorderStyle = FormBorderStyle.None
            Return
        End If
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1400, 880)
        MinimumSize = New Size(1000, 640)
        BuildHeader()
        BuildSidebar()
        Dim strip As New StatusStrip With {.BackColor = Color.White, .SizingGrip = True}
        statusText = New ToolStripStatusLabel(lastStatus) With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
        connectionText = New ToolStripStatusLabel("")
        strip.Items.AddRange({statusText, connectionText})
        Controls.Add(strip)
        AddHandler Shown, AddressOf StartWorkforceServices
    End Sub

    Private Sub BuildHeader()
        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 58, .BackColor = Color.White, .Padding = New Padding(12, 8, 12, 8)}
        title = UiKit.Label("", 15, True, UiKit.Forest) : title.Dock = DockStyle.Left : title.AutoSize = False : title.Width = 420 : title.UseMnemonic = False : title.TextAlign = ContentAlignment.MiddleLeft
        Dim tools As New FlowLayoutPanel With {.Dock = DockStyle.Right, .AutoSize = True, .WrapContents = False, .BackColor = Color.White}
        mailButton = CType(UiKit.Button("   TALRENO Mail", False, 150), WorkforceButton)
        noticeButton = CType(UiKit.Button("   Notifications", False, 150), WorkforceButton)
        Dim signOut = UiKit.Button("Sign out", False, 100)
        AddHandler mailButton.Click, Sub() WpfNavigate("TALRENO Mail")
        AddHandler noticeButton.Click, Sub() WpfNavigate("Notifications")
        AddHandler signOut.Click, Sub()
                                      _SignOutRequested = True
                                      Close()
                                      If Not IsDisposed AndAlso Visible Then _SignOutRequested = False
                                  End Sub
        Dim who = UiKit.Label(session.DisplayName & "  •  " & If(session.RoleDisplayName <> "", session.RoleDisplayName, session.Role), 9, False, UiKit.Muted)
        tools.Controls.AddRange({mailButton, noticeButton, who, signOut})
        header.Controls.Add(title) : header.Controls.Add(tools)
        Controls.Add(header)
    End Sub

    Private Sub BuildSidebar()
        sidebar = New Panel With {.Dock = DockStyle.Left, .Width = FullWidth, .BackColor = UiKit.Dark}
        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 58, .BackColor = UiKit.Dark}
        Dim brand = UiKit.Label("TALRENO", 13, True, Color.White) : brand.Location = New Point(58, 16)
        Dim toggle As New SidebarNavButton With {.Text = "", .Glyph = "≡", .CompactMode = True, .ForeColor = Color.White, .Font = UiKit.F(14, True),
                                                 .Size = New Size(44, 40), .Location = New Point(10, 9), .FlatStyle = FlatStyle.Flat, .BackColor = UiKit.Dark}
        AddHandler toggle.Click, Sub()
                                     compact = Not compact
                                     brand.Visible = Not compact
                                     sidebar.Width = If(compact, CompactWidth, FullWidth)
                                     RebuildSidebar()
                                 End Sub
        top.Controls.AddRange({toggle, brand})
        navItems = New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .WrapContents = False, .BackColor = UiKit.Dark, .Padding = New Padding(8, 6, 8, 6)}
        navigation = New WorkforceNavigation(navItems) With {.Dock = DockStyle.Fill}
        sidebar.Controls.Add(navigation) : sidebar.Controls.Add(top)
        Controls.Add(sidebar)
        RebuildSidebar()
    End Sub

    ''' <summary>Shows each group with an allowed page: one page opens directly, several expand inline or, compact, in a flyout.</summary>
    Private Sub RebuildSidebar()
        If navItems Is Nothing Then Return
        navItems.SuspendLayout()
        For Each old As Control In navItems.Controls.Cast(Of Control)().ToArray() : old.Dispose() : Next
        For Each group In Groups
            Dim parts = group.Split("|"c), name = parts(0)
            Dim members = parts.Skip(1).Where(Function(p) allowedPages.Contains(p)).ToArray()
            If members.Length = 0 Then Continue For
            Dim singlePage = members.Length = 1
            Dim top = NavButton(If(singlePage, members(0), name), name.Substring(0, 1), False)
            top.HasSubmenu = Not singlePage AndAlso Not compact
            top.Expanded = expandedGroup = name
            top.ActiveItem = members.Contains(current)
            If singlePage Then
                AddHandler top.Click, Sub() WpfNavigate(members(0))
            ElseIf compact Then
                AddHandler top.Click, Sub()
                                          Dim flyout As New ContextMenuStrip()
                                          UiKit.StyleMenu(flyout)
                                          For Each page In members
                                              Dim target = page
                                              flyout.Items.Add(page, Nothing, Sub() WpfNavigate(target))
                                          Next
                                          flyout.Show(top, New Point(top.Width, 0))
                                      End Sub
            Else
                AddHandler top.Click, Sub()
                                          expandedGroup = If(expandedGroup = name, "", name)
                                          RebuildSidebar()
                                      End Sub
            End If
            navItems.Controls.Add(top)
            If singlePage OrElse compact OrElse expandedGroup <> name Then Continue For
            For Each page In members
                Dim child = NavButton(page, "", True)
                child.ActiveItem = page = current
                Dim target = page
                AddHandler child.Click, Sub() WpfNavigate(target)
                navItems.Controls.Add(child)
            Next
        Next
        navItems.ResumeLayout()
        navigation.RefreshLayout()
    End Sub

    Private Function NavButton(text As String, glyph As String, child As Boolean) As SidebarNavButton
        Return New SidebarNavButton With {.Text = text, .Glyph = glyph, .IsChild = child, .CompactMode = compact, .Height = If(child, 36, 42),
                                          .ForeColor = Color.White, .Font = UiKit.F(If(child, 9.5F, 10.5F), Not child), .FlatStyle = FlatStyle.Flat,
                                          .BackColor = UiKit.Dark, .Margin = New Padding(0, 2, 0, 2), .Cursor = Cursors.Hand}
    End Function

    Private Function ReadAllowed() As String()
        Return NavigationPolicies.Pages.Where(Function(p) NavigationPolicies.Allowed(session, p)).ToArray()
    End Function

    ''' <summary>Builds the page behind a NavigationPolicies.Pages name.</summary>
    Private Function CreatePage(page As String) As Control
        Select Case page
            Case "Overview" : Return New DashboardPage(session)
            Case "My Week" : Return New MyWeekPage(session)
            Case "Operations Center" : Return New OperationsPage(session)
            Case "Schedule" : Return New PlannerPage(session)
            Case "Open shifts & events" : Return New CoveragePage(session)
            Case "Time off" : Return New LeaveCenterPage(session)
            Case "Timesheet" : Return New TimesheetPage(session)
            Case "Time Clock" : Return New TimeClockPage(session)
            Case "Employees" : Return New EmployeesPage(session)
            Case "Inventory & Assets" : Return New AssetPage(session)
            Case "Benefits" : Return New LeavePage(session)
            Case "Roles" : Return New RolesPage(session)
            Case "Payroll" : Return New PayrollWorkspace(session)
            Case "Feature settings" : Return New FeatureSettingsPage(session)
            Case "User accounts" : Return New AccountsPage(session)
            Case "Lists & settings" : Return New LookupPage(session)
            Case "Pay periods" : Return New PeriodsPage(session)
            Case "Backup & tools" : Return New ToolsPage(session)
            Case "Activity log" : Return New AuditPage(session)
            Case "Help" : Return New HelpPage(session)
            Case "IT Support Center" : Return New SupportPage(session)
            Case "TALRENO Mail" : Return New CommunicationPage(session, True)
            Case "Notifications" : Return New CommunicationPage(session, False)
        End Select
        Throw New ArgumentException("Unknown workspace: " & page)
    End Function

    ''' <summary>Shows the page, building it on first use; every showing refreshes it.</summary>
    Private Function ShowPage(page As String) As Boolean
        Dim view As Control = Nothing
        Try
            If Not pages.TryGetValue(page, view) Then
                view = CreatePage(page)
                view.Dock = DockStyle.Fill
                pages.Add(page, view)
                content.Controls.Add(view)
            End If
            For Each other In pages.Values : other.Visible = other Is view : Next
            view.BringToFront()
            current = page
            expandedGroup = Groups.Select(Function(g) g.Split("|"c)).Where(Function(g) g.Contains(page)).Select(Function(g) g(0)).FirstOrDefault()
            If title IsNot Nothing Then title.Text = page
            RebuildSidebar()
            WorkspaceState.RefreshPage(view)
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
        Return current = page
    End Function

    Public Sub ShowStatus(message As String)
        lastStatus = message
        If statusText IsNot Nothing Then statusText.Text = message
    End Sub

    ''' <summary>Opens the page a notification names, at the record it names. False when the text gives no route.</summary>
    Public Function OpenNotification(category As String, message As String) As Boolean
        Dim number = Function(pattern As String) As Long
                         Dim m = Regex.Match(If(message, ""), pattern)
                         Return If(m.Success, CLng(m.Groups(1).Value), 0L)
                     End Function
        Select Case category
            Case "Operations"
                Dim id = number("Assignment #(\d+)")
                If id = 0 OrElse Not WpfNavigate("Operations Center") Then Return False
                CType(pages("Operations Center"), OperationsPage).OpenAssignment(id)
            Case "Support"
                Dim id = SupportStore.ResolveNotice(session, message)
                If id = 0 OrElse Not WpfNavigate("IT Support Center") Then Return False
                CType(pages("IT Support Center"), SupportPage).OpenTicketById(id)
            Case "Message"
                Dim id = number("Message #(\d+)\.")
                If id = 0 OrElse Not WpfNavigate("TALRENO Mail") Then Return False
                CType(pages("TALRENO Mail"), CommunicationPage).OpenMessageById(id)
            Case "Leave"
                Dim id = number("Request #(\d+)")
                If id = 0 Then Return False
                If Not message.Contains("My Week") AndAlso allowedPages.Contains("Time off") Then
                    If Not WpfNavigate("Time off") Then Return False
                    CType(pages("Time off"), LeaveCenterPage).OpenRequestById(id)
                Else
                    If Not WpfNavigate("My Week") Then Return False
                    CType(pages("My Week"), MyWeekPage).OpenNotification("Leave", Nothing, id)
                End If
            Case "Schedule"
                Dim m = Regex.Match(If(message, ""), "\d{2}-\d{2}-\d{4}")
                Dim day As Date
                If Not m.Success OrElse Not Date.TryParseExact(m.Value, "MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, day) Then Return False
                If Not WpfNavigate("My Week") Then Return False
                CType(pages("My Week"), MyWeekPage).OpenNotification("Schedule", day, 0)
            Case "Timesheet"
                If Not WpfNavigate("Timesheet") Then Return False
                CType(pages("Timesheet"), TimesheetPage).OpenNotification(Nothing, 0)
            Case "Assets"
                Return WpfNavigate("Inventory & Assets")
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>Reads the allowed pages again, after a settings page changed them, and rebuilds the sidebar.</summary>
    Public Sub RefreshNavigationAccess()
        allowedPages = ReadAllowed()
        RebuildSidebar()
    End Sub

    ''' <summary>
    ''' Starts the shell's timers once: session check, unread counts, connection text, the
    ''' schedule-mail outbox for administrators, and due scheduled leave.
    ''' </summary>
    Public Sub StartWorkforceServices(sender As Object, e As EventArgs)
        If started Then Return
        started = True
        Try
            ShowStatus(StoreHR.ApplyDueSchedules(Nothing, False))
        Catch ex As Exception
            ShowStatus("Scheduled leave not applied: " & ex.Message)
        End Try
        If Not hosted AndAlso current = "" Then
            Dim first = {"My Week", "Overview"}.Concat(allowedPages).FirstOrDefault(Function(p) allowedPages.Contains(p))
            If first IsNot Nothing Then ShowPage(first)
        End If
        Every(15000, AddressOf CheckSession)
        Every(20000, AddressOf RefreshCounts)
        Every(60000, AddressOf RefreshConnection)
        Every(60000, Sub()
                          Dim fresh = ReadAllowed()
                          If Not fresh.SequenceEqual(allowedPages) Then allowedPages = fresh : RebuildSidebar()
                      End Sub)
        If session.Role = "Administrator" Then Every(60000, AddressOf DeliverMail)
    End Sub

    Private Sub Every(interval As Integer, work As Action)
        Dim timer As New Timer With {.Interval = interval}
        AddHandler timer.Tick, Sub()
                                   If stopped OrElse IsDisposed Then Return
                                   Try
                                       work()
                                   Catch ex As Exception
                                       ShowStatus(ex.Message)
                                   End Try
                               End Sub
        timers.Add(timer)
        timer.Start()
        work()
    End Sub

    Private Sub CheckSession()
        If StoreAuth.SessionIsCurrent(session) Then Return
        stopped = True
        content.Enabled = False
        If sidebar IsNot Nothing Then sidebar.Enabled = False
        ShowStatus("Account changed. Sign out and sign in again.")
    End Sub

    Private Sub RefreshCounts()
        Dim notices = -1, mail = -1
        Try
            Dim counts = CommunicationStore.UnreadCounts(session)
            If allowedPages.Contains("Notifications") Then notices = counts.Item1
            If allowedPages.Contains("TALRENO Mail") Then mail = counts.Item2
        Catch
        End Try
        ' A rise in either count is announced with a toast, which also chimes.
        If (notices > noticeCount AndAlso noticeCount >= 0) OrElse (mail > mailCount AndAlso mailCount >= 0) Then
            WorkforceToast.Show(Me, If(mail > mailCount AndAlso mailCount >= 0, "New TALRENO Mail", "New notification"))
        End If
        noticeCount = notices : mailCount = mail
        If mailButton IsNot Nothing Then
            mailButton.BadgeCount = Math.Max(0, mail) : mailButton.Visible = mail >= 0 : mailButton.Invalidate()
            noticeButton.BadgeCount = Math.Max(0, notices) : noticeButton.Visible = notices >= 0 : noticeButton.Invalidate()
        End If
    End Sub

    ''' <summary>Network and shared-records state; in network mode a newer shared file refreshes the open page.</summary>
    Private Sub RefreshConnection()
        Dim probe = ConnectionStatus.ReadWindowsStatus()
        Dim records = If(NetworkSync.Enabled, If(NetworkSync.RecoveryRequired, "Shared records: recovery required", "Shared records • " & NetworkSync.DailyBackupStatus), "Standalone records")
        lastConnection = "Network: " & probe.LocalNetwork & "  •  Internet: " & probe.ExternalDevice & "  •  " & records
        If connectionText IsNot Nothing Then connectionText.Text = lastConnection
        If NetworkSync.Enabled AndAlso Not NetworkSync.RecoveryRequired AndAlso current <> "" AndAlso Not WpfModalOpen() AndAlso
           NetworkSync.RemoteRevision() <> NetworkSync.LocalPublishedRevision Then
            Dim sheet = TryCast(pages(current), TimesheetPage)
            If sheet IsNot Nothing Then sheet.RefreshSharedChanges() Else WorkspaceState.RefreshPage(pages(current))
        End If
    End Sub

    ''' <summary>Drains the schedule-mail outbox one claim at a time, off the UI thread.</summary>
    Private Sub DeliverMail()
        If delivering Then Return
        delivering = True
        Task.Run(Function() ScheduleMail.DeliverOne(session)).ContinueWith(
            Sub(t)
                delivering = False
                Dim result = If(t.IsFaulted, "Email delivery: " & t.Exception.GetBaseException().Message, t.Result)
                If result <> "" AndAlso Not IsDisposed Then BeginInvoke(New Action(Sub() ShowStatus(result)))
            End Sub)
    End Sub

    Public Function WpfNavigate(page As String) As Boolean
        If stopped OrElse Not allowedPages.Contains(page) OrElse WpfModalOpen() Then Return False
        If page = "TALRENO Mail" AndAlso WpfMailRouter IsNot Nothing AndAlso WpfMailRouter.Invoke() Then Return False
        If page <> current AndAlso Not WpfMayLeave() Then Return False
        Return ShowPage(page)
    End Function

    Public Function WpfCurrentPage() As String
        Return current
    End Function

    Public Function WpfPages() As String()
        Return allowedPages
    End Function

    ''' <summary>
    ''' False while a dialog is open or the open timesheet cannot save its pending edits; a stopped
    ''' session may always leave, as its edits can no longer be saved.
    ''' </summary>
    Public Function WpfMayLeave() As Boolean
        If stopped Then Return True
        If WpfModalOpen() Then Return False
        Dim sheet = If(current = "", Nothing, TryCast(pages(current), TimesheetPage))
        Return sheet Is Nothing OrElse sheet.SavePendingOnLeave()
    End Function

    Public Function WpfModalOpen() As Boolean
        Return Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Modal)
    End Function

    Public ReadOnly Property WpfSessionStopped As Boolean
        Get
            Return stopped
        End Get
    End Property

    Public ReadOnly Property WpfStatus As String
        Get
            Return lastStatus
        End Get
    End Property

    Public ReadOnly Property WpfConnection As String
        Get
            Return lastConnection
        End Get
    End Property

    Public ReadOnly Property WpfNoticeCount As Integer
        Get
            Return noticeCount
        End Get
    End Property

    Public ReadOnly Property WpfMailCount As Integer
        Get
            Return mailCount
        End Get
    End Property

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not WpfMayLeave() Then e.Cancel = True
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>Signing out or closing stops the services and locks the personnel vault this session opened.</summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            stopped = True
            For Each timer In timers : timer.Dispose() : Next
            timers.Clear()
            PersonnelFiles.LockVault()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
