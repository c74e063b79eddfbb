Imports System.Drawing
Imports System.Windows.Forms

Public NotInheritable Class FeatureSettingsPage
    Inherits UserControl

    Private ReadOnly session As UserSession
    ''' <summary>
    ''' This maps each feature key to the checkbox that shows it. AddChoice fills it, and the Apply
    ''' handler reads it back. The keys use ordinal comparison, so they are case-sensitive. A
    ''' repeated key makes Dictionary.Add throw, which aborts the constructor.
    ''' </summary>
    Private ReadOnly choices As New Dictionary(Of String, CheckBox)(StringComparer.Ordinal)

    Public Sub New(ByVal s As UserSession)
        ' The check compares the role text exactly against "Administrator". Any other role makes
        ' construction throw before any tab, setting or child page is created.
        If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
        ' The session must be assigned before the AddChoice calls below. Each of those calls reads
        ' the stored state through FeatureSettings.Enabled(session, key).
        session = s
        BackColor = UiKit.Background
        Dim heading = UiKit.FullHeading("Administration settings", "Agency-wide controls • permissions and division access remain enforced")

        Dim tabs As New WorkforceTabs() With {.Dock = DockStyle.Fill}
        Dim features As New TabPage("Features") With {.BackColor = UiKit.Background}
        Dim panel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(16)}
        ' The order of the AddChoice calls sets the top-to-bottom order of the cards. Each
        ' checkbox starts with the value saved at construction time, not a live value.
        AddChoice(panel, "PersonnelRecords", "Personnel record access", "Allow authorized personnel to open employee profiles and document records.")
        AddChoice(panel, "LeaveRequests", "New time off requests", "Allow requests and rescheduling pending requests.")
        AddChoice(panel, "LeaveReview", "Time off review", "Allow approval, rejection and cancellation of requests.")
        AddChoice(panel, "LeaveExports", "Time off exports", "Allow export of request lists and annual totals from Time Off.")
        AddChoice(panel, "EmployeeClockEnabled", "Employee time clock", "Show Time Clock and allow new clock-ins. Re-enable to access open punches.")
        AddChoice(panel, "ClockCorrections", "Clock corrections", "Allow employee corrections when the time clock is enabled.")
        AddChoice(panel, "MailSending", "Send internal mail", "Disable sending and forwarding; existing messages and drafts remain available.")
        AddChoice(panel, "SupportCreation", "New IT support tickets", "Disable new ticket submission without removing the existing queue.")
        AddChoice(panel, "SupportReplies", "IT support conversation replies", "Disable new replies and attachments; existing ticket history remains readable.")
        AddChoice(panel, "SchedulePublishing", "Publish schedules", "Disable schedule publication while retaining draft editing and published schedules.")
        Dim apply As Button = UiKit.Button("Apply feature settings", True, 190)
        AddHandler apply.Click, Sub()
                                    Try
                                        ' Every key is sent, including unchanged ones, so Save
                                        ' always receives a full snapshot of all ten features in
                                        ' one call.
                                        Dim values As New Dictionary(Of String, Boolean)(StringComparer.Ordinal)
                                        For Each entry In choices
                                            values.Add(entry.Key, entry.Value.Checked)
                                        Next
                                        FeatureSettings.Save(session, values)
                                        ' TryCast yields Nothing when this page is not hosted in a
                                        ' MainForm. In that case only the menu refresh is skipped;
                                        ' the save has already happened.
                                        Dim shell = TryCast(FindForm(), MainForm)
                                        If shell IsNot Nothing Then shell.RefreshNavigationAccess()
                                        UiKit.Notify("Agency-wide settings saved. Other workstations refresh menus at next sign-in.")
                                    Catch ex As Exception
                                        UiKit.ErrorBox(ex)
                                    End Try
                                End Sub
        Dim tools = UiKit.Toolbar(DockStyle.Bottom)
        tools.Controls.Add(apply)
        ' The Fill panel is added before the Bottom toolbar. Docking is laid out from the
        ' last-added control backwards, so the toolbar takes its strip first and the panel fills
        ' the rest.
        features.Controls.Add(panel)
        features.Controls.Add(tools)

        Dim rolesTab As New TabPage("Role permissions") With {.BackColor = UiKit.Background}
        Dim rolesPage As New RolesPage(s) With {.Dock = DockStyle.Fill}
        rolesTab.Controls.Add(rolesPage)

        Dim navigationTab As New TabPage("Menu & workspace access") With {.BackColor = UiKit.Background}
        navigationTab.Controls.Add(New NavigationSettingsPage(s))

        Dim mailTab As New TabPage("Email / SMTP") With {.BackColor = UiKit.Background}
        mailTab.Controls.Add(New EmailSettingsPage(s))

        Dim accountsTab As New TabPage("Accounts & mail mode") With {.BackColor = UiKit.Background}
        accountsTab.Controls.Add(New AccountMailSettingsPage(s))

        Dim historyTab As New TabPage("Email delivery history") With {.BackColor = UiKit.Background}
        Dim historyGrid = UiKit.Table()
        historyGrid.AutoGenerateColumns = True
        ' This text reflects the relay state when the page is built. The tab-selection handler
        ' recomputes it so that changes made in the Email / SMTP tab show up.
        Dim historySummary = UiKit.Label(If(ScheduleMail.Configured(), "Outgoing relay enabled on this Windows account.", "Configure and test your outgoing relay in Email / SMTP."), 11, True, UiKit.Forest)
        historySummary.AutoSize = False
        historySummary.Dock = DockStyle.Top
        historySummary.Height = 56
        historySummary.Padding = New Padding(10)
        Dim refreshHistory As Button = UiKit.Button("Refresh delivery history", False, 210)
        Dim historyTools = UiKit.Toolbar(DockStyle.Bottom)
        historyTools.Controls.Add(refreshHistory)
        ' Both the Refresh button and tab selection use this one loader. The grid stays empty
        ' until the history tab is first opened. A failure shows an error box and leaves the grid
        ' as it was.
        Dim loadHistory As Action = Sub()
                                        Try
                                            UiKit.ConfigureAutoTable(historyGrid, ScheduleMail.StatusRows(session))
                                        Catch ex As Exception
                                            UiKit.ErrorBox(ex)
                                        End Try
                                    End Sub
        AddHandler refreshHistory.Click, Sub() loadHistory()
        ' This fires on every tab change but only acts when the history tab becomes selected. Each
        ' visit therefore re-queries the delivery status and the relay state.
        AddHandler tabs.SelectedIndexChanged, Sub()
                                                  If tabs.SelectedTab Is historyTab Then
                                                      historySummary.Text = If(ScheduleMail.Configured(), "Outgoing relay enabled on this Windows account.", "Configure and test your outgoing relay in Email / SMTP.")
                                                      loadHistory()
                                                  End If
                                              End Sub
        ' The grid is added first, then the toolbar, then the summary. In reverse docking order
        ' the summary (Top) and the toolbar (Bottom) are placed before the grid fills the space
        ' between them.
        historyTab.Controls.Add(historyGrid)
        historyTab.Controls.Add(historyTools)
        historyTab.Controls.Add(historySummary)

        Dim operationsForms As New TabPage("Operations forms") With {.BackColor = UiKit.Background}
        Dim openFormDesigner As Button = UiKit.Button("Open operations form designer", True, 260)
        ' A fixed position is used because the tab page has no layout container for this button.
        openFormDesigner.Location = New Point(18, 18)
        AddHandler openFormDesigner.Click, Sub()
                                               Try
                                                   ' Each click builds a new host and library, so no
                                                   ' state carries between openings. Using disposes
                                                   ' both once ShowDialog returns. ShowDialog(Me)
                                                   ' blocks this page until the library window closes.
                                                   Using host As New WorkforceForm() With {
                                                       .Text = "Operations form library",
                                                       .Size = New Size(1120, 720),
                                                       .StartPosition = FormStartPosition.CenterParent,
                                                       .BackColor = UiKit.Background
                                                   }
                                                       host.Controls.Add(New OperationsFormLibrary(session) With {.Dock = DockStyle.Fill})
                                                       host.ShowDialog(Me)
                                                   End Using
                                               Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                           End Sub
        operationsForms.Controls.Add(openFormDesigner)

        Dim signatureRules As New TabPage("Signature rules") With {.BackColor = UiKit.Background}
        signatureRules.Controls.Add(New SignatureSettingsPage(s))

        Dim inventoryTab As New TabPage("Inventory settings") With {.BackColor = UiKit.Background}
        inventoryTab.Controls.Add(New InventorySettingsPage(s))

        Dim dataTab = New TabPage("Demo & data management") With {.BackColor = UiKit.Background}
        dataTab.Controls.Add(New DataSettingsPage(s))

        Dim notificationTab = New TabPage("Notifications") With {.BackColor = UiKit.Background}
        notificationTab.Controls.Add(New NotificationSettingsPage(s))

        Dim folderTab = New TabPage("Document folders") With {.BackColor = UiKit.Background}
        folderTab.Controls.Add(New PersonnelFolderSettings(s))

        Dim updatesTab = New TabPage("Software updates") With {.BackColor = UiKit.Background}
        updatesTab.Controls.Add(New UpdateSettingsPage(s))

        ' The tabs appear in the order of this array, not the order they were created. For
        ' example, Accounts & mail mode comes before Email / SMTP.
        tabs.TabPages.AddRange({features, rolesTab, navigationTab, accountsTab, mailTab, historyTab, notificationTab, operationsForms, signatureRules, inventoryTab, folderTab, dataTab, updatesTab})
        Controls.Add(tabs) : Controls.Add(heading)
    End Sub

    Private Sub AddChoice(ByVal host As FlowLayoutPanel, ByVal key As String, ByVal caption As String, ByVal detail As String)
        ' The starting width of 720 lasts only until the host first resizes. After that the Resize
        ' handler below sets the width.
        Dim card As New WorkforceSurface() With {.Width = 720, .Height = 86, .BackColor = Color.White, .Padding = New Padding(14), .Margin = New Padding(0, 0, 0, 10)}
        Dim check As New CheckBox() With {.Text = caption, .Font = UiKit.F(12, True), .AutoSize = True, .ForeColor = UiKit.Forest, .Location = New Point(14, 12), .Checked = FeatureSettings.Enabled(session, key)}
        Dim note = UiKit.Label(detail, 10, False, UiKit.Muted) : note.Location = New Point(35, 42)
        card.Controls.AddRange(New Control() {check, note})
        ' The checkbox is registered only after it is built. If the key is a duplicate, Add throws
        ' and this card is never added to the host.
        choices.Add(key, check)
        host.Controls.Add(card)
        ' Each card subscribes separately to the host's Resize and sizes itself to the client
        ' width minus the scrollbar width and 35, with 330 as the minimum. For example, with a
        ' client width of 900 and a 17-pixel scrollbar the card becomes 848. With a client width
        ' of 300 the result would be 248, so 330 is used.
        AddHandler host.Resize, Sub() card.Width = Math.Max(330, host.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 35)
    End Sub
End Class
