''' <summary>
''' A docked ticket list whose toolbar filters all funnel into ResumeWorkspace, plus modal dialogs
''' for creating a ticket, working one ticket's conversation and, for administrators only, granting
''' IT queue access. Every data call goes through SupportStore with the current session.
''' </summary>
Public NotInheritable Class SupportPage
    Inherits UserControl

    ''' <summary>
    ''' Passed to every SupportStore and FeatureSettings call, and compared by Id with author and
    ''' owner ids to decide which chat bubbles are the user's own.
    ''' </summary>
    Private ReadOnly session As UserSession
    ''' <summary>
    ''' Rebound on every reload by UiKit.ConfigureAutoTable. The handlers below expect Id, Ticket,
    ''' Priority and Status columns, and the bound rows to be DataRowView items.
    ''' </summary>
    Private ReadOnly grid As DataGridView = UiKit.Table()
    ''' <summary>
    ''' Index 0 is the literal "All" and the rest come from SupportStore.Statuses. The selected text
    ''' is passed unchanged to SupportStore.Tickets as the status filter.
    ''' </summary>
    Private ReadOnly statusFilter As ComboBox = UiKit.Combo(155)
    Private ReadOnly searchBox As TextBox = UiKit.Input("Search subject, page or ticket #", 250)
    ''' <summary>
    ''' Shown only to users SupportStore counts as agents. When checked, Tickets is asked for the IT
    ''' queue instead of the user's own tickets.
    ''' </summary>
    Private ReadOnly queueBox As New CheckBox With {
        .Text = "IT queue", .AutoSize = True, .Margin = New Padding(8, 12, 8, 4)}
    Private ReadOnly summary As Label = UiKit.Label("", 11, True, UiKit.Forest)

    Public Sub New(ByVal s As UserSession)
        session = s : BackColor = UiKit.Background : Padding = New Padding(12)

        Dim heading = UiKit.FullHeading("IT Support Center",
            "Report issues, attach screenshots and files, follow progress and chat with IT.")
        Dim toolbar = UiKit.Toolbar(DockStyle.Top, UiKit.Mint)
        Dim create = UiKit.Button("+ New support ticket", True, 180)
        Dim open = UiKit.Button("Open ticket", False, 115)
        Dim refreshButton = UiKit.Button("Refresh", False, 90)
        ' Adding "All" first and selecting index 0 makes the first load unfiltered by status.
        statusFilter.Items.Add("All") : statusFilter.Items.AddRange(SupportStore.Statuses)
        statusFilter.SelectedIndex = 0 : queueBox.Visible = SupportStore.IsAgent(s)
        toolbar.Controls.AddRange({create, open, refreshButton, searchBox, statusFilter, queueBox})

        ' The role is matched by exact string. Other roles never get the button, so ManageAgents
        ' can only be reached from here.
        If s.Role = "Administrator" Then
            Dim agents = UiKit.Button("IT access", False, 100)
            toolbar.Controls.Add(agents)
            AddHandler agents.Click, Sub() ManageAgents()
        End If

        Dim footer = UiKit.Toolbar(DockStyle.Top)
        footer.Controls.Add(summary)
        AddHandler create.Click, Sub() NewTicket()
        AddHandler open.Click, Sub() OpenTicket()
        ' Each of these triggers reloads the whole list from the store. The search box does this
        ' on every keystroke.
        AddHandler refreshButton.Click, Sub() ResumeWorkspace()
        AddHandler statusFilter.SelectedIndexChanged, Sub() ResumeWorkspace()
        AddHandler queueBox.CheckedChanged, Sub() ResumeWorkspace()
        AddHandler searchBox.TextChanged, Sub() ResumeWorkspace()
        ' RowIndex is -1 for a header double-click, which must not open the current row.
        AddHandler grid.CellDoubleClick, Sub(sender, args)
                                             If args.RowIndex >= 0 Then OpenTicket()
                                         End Sub
        ' Tints rows by state. Resolved or Closed wins over priority, then Critical, then High,
        ' else the normal stripe. For example, a Critical ticket that is Closed gets the resolved
        ' tint. The column check skips painting while the grid has no bound columns.
        AddHandler grid.RowPrePaint, Sub(sender, args)
                                         If args.RowIndex >= 0 AndAlso grid.Columns.Contains("Priority") Then
                                             Dim row = grid.Rows(args.RowIndex)
                                             Dim priority = Convert.ToString(row.Cells("Priority").Value)
                                             Dim status = Convert.ToString(row.Cells("Status").Value)
                                             row.DefaultCellStyle.BackColor =
                                                If(status = "Resolved" OrElse status = "Closed", Color.FromArgb(229, 245, 235),
                                                   If(priority = "Critical", Color.FromArgb(255, 220, 224),
                                                      If(priority = "High", Color.FromArgb(255, 239, 210), UiKit.RowStripe(args.RowIndex))))
                                         End If
                                     End Sub

        ' WinForms lays out docked controls from the last-added one backwards. The heading
        ' therefore takes the top edge first, the toolbar and footer stack under it, and the table
        ' card fills what is left.
        Controls.Add(UiKit.TableCard(grid)) : Controls.Add(footer) : Controls.Add(toolbar) : Controls.Add(heading)
        ResumeWorkspace()
    End Sub

    ''' <summary>
    ''' Reloads the list from the current filters. Agent status is read fresh each time, so losing
    ''' IT access hides and clears the queue box. Clearing it raises CheckedChanged, which runs this
    ''' method again before this call continues.
    ''' </summary>
    Friend Sub ResumeWorkspace()
        Try
            Dim agent = SupportStore.IsAgent(session)
            If Not agent AndAlso queueBox.Checked Then queueBox.Checked = False
            queueBox.Visible = agent
            Dim rows = SupportStore.Tickets(session, queueBox.Checked, Convert.ToString(statusFilter.SelectedItem), searchBox.Text)
            UiKit.ConfigureAutoTable(grid, rows)
            ' Id stays in the data so OpenTicket can read it from the bound row, but it is not
            ' shown.
            If grid.Columns.Contains("Id") Then grid.Columns("Id").Visible = False
            If grid.Columns.Contains("Ticket") Then grid.Columns("Ticket").DisplayIndex = 0
            ' For example, queue mode with 12 rows reads "IT service queue  •  12 result(s)".
            summary.Text = If(queueBox.Checked, "IT service queue", "My support tickets") & "  •  " & rows.Rows.Count.ToString & " result(s)"
        Catch ex As Exception
            ' A failed load shows an error box and leaves the grid and summary as they were.
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a 250-wide combo and preselects the item equal to selected, so ticket values from the
    ''' store reappear as the current choice.
    ''' </summary>
    Private Shared Function Choice(ByVal values As String(), ByVal selected As String) As ComboBox
        Dim combo = UiKit.Combo(250) : combo.Items.AddRange(values) : combo.SelectedItem = selected : Return combo
    End Function

    ''' <summary>
    ''' Every dialog here starts from this 820-wide, center-on-parent form. Callers pass only a
    ''' height, or resize it afterwards.
    ''' </summary>
    Private Shared Function DialogShell(ByVal title As String, ByVal subtitle As String,
                                        Optional ByVal formHeight As Integer = 700) As Form
        Return New WorkforceForm With {
            .Text = title, .Size = New Size(820, formHeight), .MinimumSize = New Size(650, 520), .StartPosition = FormStartPosition.CenterParent,
            .BackColor = UiKit.Background, .Font = UiKit.F(10)}
    End Function

    ''' <summary>
    ''' Gathers the ticket fields and an optional screenshot, then submits through
    ''' SupportStore.Create. The list reloads only if the submission succeeded.
    ''' </summary>
    Private Sub NewTicket()
        Using dialog = DialogShell("New IT support ticket", "", 740)
            ' The feature check runs inside the Using, so the unused dialog is still disposed on
            ' this early return.
            If Not FeatureSettings.Enabled(session, "SupportCreation") Then
                UiKit.Notify("New support tickets are disabled by administration.") : Return
            End If

            ' Defaults are picked by item text. A default missing from the store's list just
            ' leaves that combo without a selection.
            Dim feature = Choice(SupportStore.Features, "My Week")
            Dim issue = Choice(SupportStore.Types, "Bug / error")
            Dim priority = Choice(SupportStore.Priorities, "Normal")
            ' The 180 and 8000 character caps are enforced by the text boxes themselves. Any
            ' further checks are left to SupportStore.Create.
            Dim titles = UiKit.Input("Brief title", 400) : titles.MaxLength = 180
            Dim details As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Height = 160, .Width = 530}
            details.MaxLength = 8000 : details.Font = UiKit.F(11)
            Dim attach = UiKit.Button("Attach screenshot", False, 155)
            Dim remove = UiKit.Button("Remove", False, 90)
            Dim screenshotState = UiKit.Label("No screenshot attached", 10, False, UiKit.Muted)
            ' Captured by the attach, remove and submit handlers. Nothing means no screenshot, and
            ' that Nothing is what Create receives.
            Dim screenshot As Byte() = Nothing

            ' The scrollable body is intentionally docked before the button toolbar.
            ' DockStyle.Fill must fill what remains after the bottom toolbar is docked,
            ' otherwise the submit/cancel buttons become hidden or detached from the dialog.
            Dim view As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False,
                                                  .AutoScroll = True, .BackColor = Color.White, .Padding = New Padding(20)}
            ' The array order is the top-down order of the form body.
            For Each item As Control In New Control() {
                UiKit.Label("Feature / page", 10, True, UiKit.Forest), feature,
                UiKit.Label("Issue type", 10, True, UiKit.Forest), issue,
                UiKit.Label("Priority • Critical = essential service unavailable", 10, True, UiKit.Forest), priority,
                UiKit.Label("Subject", 10, True, UiKit.Forest), titles,
                UiKit.Label("Description • steps, expected result, actual result", 10, True, UiKit.Forest), details,
                attach, remove, screenshotState,
                UiKit.Label("Do not include passwords, CJIS data or confidential personnel details.", 10, True, UiKit.Forest)}
                view.Controls.Add(item)
            Next

            ' Validates and normalizes the picked image before storing it. Any failure throws an
            ' IOException that the Catch shows, and the previously attached screenshot is left
            ' unchanged.
            AddHandler attach.Click, Sub()
                                         Try
                                             Using picker As New OpenFileDialog With {.Filter = "Screenshots|*.png;*.jpg;*.jpeg;*.bmp",
                                                                                      .CheckFileExists = True}
                                                 If picker.ShowDialog(dialog) <> DialogResult.OK Then Return
                                                 ' The 20 MB file-size check runs before the image is
                                                 ' decoded, so oversized files are never loaded into
                                                 ' memory.
                                                 If New IO.FileInfo(picker.FileName).Length > 20L * 1024L * 1024L Then
                                                     Throw New IO.IOException("Choose an image below 20 MB.")
                                                 End If
                                                 Using original = Image.FromFile(picker.FileName)
                                                     ' Multiplying as Long keeps large dimensions from
                                                     ' overflowing Integer. The 40,000,000-pixel limit
                                                     ' rejects huge images before a resized copy is made.
                                                     If CLng(original.Width) * original.Height > 40000000L Then
                                                         Throw New IO.IOException("Image resolution is too large.")
                                                     End If
                                                     ' Scales so the longer side is at most 2000 and
                                                     ' never enlarges. A 4000×3000 image gives 0.5 and
                                                     ' becomes 2000×1500, while a 1600×900 image keeps
                                                     ' scale 1.
                                                     Dim scale = Math.Min(1.0, 2000.0 / Math.Max(original.Width, original.Height))
                                                     ' Math.Max(1, …) stops a very thin image from
                                                     ' rounding a side to zero. A 10000×1 image scales by
                                                     ' 0.2, and CInt(0.2) is 0, so the height is raised
                                                     ' to 1.
                                                     Using resized As New Bitmap(original, Math.Max(1, CInt(original.Width * scale)),
                                                                                 Math.Max(1, CInt(original.Height * scale)))
                                                         Using stream As New IO.MemoryStream()
                                                             ' Always re-encoded as PNG whatever the source
                                                             ' format. The 5 MB limit applies to this re-encoded
                                                             ' result, not to the picked file.
                                                             resized.Save(stream, Imaging.ImageFormat.Png)
                                                             If stream.Length > 5L * 1024L * 1024L Then
                                                                 Throw New IO.IOException("Resized screenshot is larger than 5 MB.")
                                                             End If
                                                             screenshot = stream.ToArray()
                                                         End Using
                                                     End Using
                                                 End Using
                                                 screenshotState.Text = IO.Path.GetFileName(picker.FileName) & " • ready to attach"
                                             End Using
                                         Catch ex As Exception
                                             UiKit.ErrorBox(ex)
                                         End Try
                                     End Sub
            ' Only clears the pending bytes; nothing has been sent yet.
            AddHandler remove.Click, Sub()
                                         screenshot = Nothing : screenshotState.Text = "No screenshot attached"
                                     End Sub

            ' Add the scrollable form body before docking the bottom button bar. In WinForms,
            ' DockStyle.Fill must still be below the bottom toolbar in Controls order; if it is
            ' above it, the scrollable body can overlay and hide the submit/cancel buttons.
            Dim footer = UiKit.Toolbar(DockStyle.Bottom)
            Dim submit = UiKit.Button("Submit ticket", True, 145), cancel = UiKit.Button("Cancel", False, 95)
            ' Cancel closes the modal through its DialogResult. Submit does not set one, so the
            ' dialog closes only when its handler sets OK after Create succeeds.
            cancel.DialogResult = DialogResult.Cancel : footer.Controls.AddRange({submit, cancel})
            AddHandler submit.Click, Sub()
                                         Try
                                             ' Create returns the new ticket's id. PublicNumber
                                             ' turns that id into the number shown to the user.
                                             Dim id = SupportStore.Create(session, Convert.ToString(feature.SelectedItem),
                                                                           Convert.ToString(issue.SelectedItem),
                                                                           Convert.ToString(priority.SelectedItem), titles.Text,
                                                                           details.Text, screenshot)
                                             UiKit.Notify(SupportStore.PublicNumber(session, id) & " submitted.")
                                             ' Setting DialogResult on a modal form closes it. If
                                             ' Create throws, this is skipped and the dialog stays
                                             ' open with everything typed still in place.
                                             dialog.DialogResult = DialogResult.OK
                                         Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                     End Sub

            ' The heading is added last, so under the reverse docking order it takes the top edge
            ' before the body fills the rest.
            dialog.Controls.Add(view) : dialog.Controls.Add(footer)
            dialog.Controls.Add(UiKit.FullHeading("Open a support ticket", "Choose the affected area and describe the issue."))
            If dialog.ShowDialog(Me) = DialogResult.OK Then ResumeWorkspace()
        End Using
    End Sub

    ''' <summary>
    ''' Opens the grid's current row. It does nothing when there is no current row or the row is not
    ''' bound to a DataRowView.
    ''' </summary>
    Private Sub OpenTicket()
        If grid.CurrentRow Is Nothing Then Return
        Dim row = TryCast(grid.CurrentRow.DataBoundItem, DataRowView) : If row Is Nothing Then Return
        OpenTicketById(CLng(row("Id")))
    End Sub

    ''' <summary>
    ''' Shows one ticket as a conversation with a reply editor and, for agents, status and priority
    ''' tools. Detail is loaded before the dialog is built, so an unknown or forbidden id ends in
    ''' the Catch without opening anything.
    ''' </summary>
    Friend Sub OpenTicketById(ByVal id As Long)
        Try
            Dim isAgent = SupportStore.IsAgent(session)
            Dim detail = SupportStore.Detail(session, id)
            Using dialog = DialogShell(CStr(detail("Ticket")), "", 860)
                ' Overrides the size DialogShell set, so the conversation dialog is always
                ' 1020×820.
                dialog.Size = New Size(1020, 820)

                ' Explicit rows keep the header, reply editor and buttons from being
                ' covered by the scrollable conversation.
                Dim workspace As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1,
                                                            .RowCount = 4, .Padding = New Padding(12),
                                                            .BackColor = UiKit.Background}
                ' The rows hold, in order: an autosized header, the conversation taking all
                ' remaining height, a fixed 170-pixel reply editor, and an autosized button bar.
                workspace.RowStyles.Add(New RowStyle(SizeType.AutoSize))
                workspace.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                workspace.RowStyles.Add(New RowStyle(SizeType.Absolute, 170.0F))
                workspace.RowStyles.Add(New RowStyle(SizeType.AutoSize))

                Dim header As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown,
                                                        .WrapContents = False, .AutoSize = True,
                                                        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                                        .BackColor = UiKit.Mint, .Padding = New Padding(8)}
                Dim title = UiKit.Label("", 13, True, UiKit.Forest), subtitle = UiKit.Label("", 10, False, UiKit.Forest)
                header.Controls.AddRange({title, subtitle})
                ' Preselected with the ticket's current values. The refresh timer treats any
                ' difference from detail as an unsaved edit.
                Dim status = Choice(SupportStore.Statuses, CStr(detail("WorkflowStatus")))
                Dim priority = Choice(SupportStore.Priorities, CStr(detail("Priority")))
                Dim assign As New CheckBox With {.Text = "Assign to me", .AutoSize = True, .Margin = New Padding(5, 10, 5, 5)}
                Dim updateButton = UiKit.Button("Update ticket", True, 125)
                ' Non-agents never see these tools. They are still created because refreshPage and
                ' the timer read status, priority and assign for every user.
                If isAgent Then
                    Dim tools As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = True}
                    tools.Margin = New Padding(0) : status.Width = 160 : priority.Width = 115
                    tools.Controls.AddRange({status, priority, assign, updateButton})
                    header.Controls.Add(tools)
                End If

                Dim messages As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True,
                                                          .FlowDirection = FlowDirection.TopDown,
                                                          .WrapContents = False, .BackColor = UiKit.Background,
                                                          .Padding = New Padding(8)}
                Dim replyFrame As New WorkforceSurface With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(12)}
                Dim reply As New CueTextBox With {.Dock = DockStyle.Fill, .Multiline = True}
                reply.MaxLength = 8000 : reply.PlaceholderText = "Write a reply…" : reply.ScrollBars = ScrollBars.Vertical
                reply.BorderStyle = BorderStyle.None : reply.Font = UiKit.F(11)
                ' files and fileList.Items are kept in the same order, so one index removes a file
                ' from both.
                Dim files As New List(Of KeyValuePair(Of String, Byte())), fileList As New ListBox With {.Dock = DockStyle.Bottom}
                fileList.Height = 48 : fileList.IntegralHeight = False : fileList.Font = UiKit.F(9)
                Dim replyCount = UiKit.Label("0 / 8000", 9, False, UiKit.Muted) : replyCount.Dock = DockStyle.Bottom
                ' The text box is added first so that, under reverse docking, the file list takes
                ' the bottom edge, the counter sits above it and the text box fills the rest.
                replyFrame.Controls.Add(reply) : replyFrame.Controls.Add(replyCount) : replyFrame.Controls.Add(fileList)
                Dim footer = UiKit.Toolbar(DockStyle.Fill), send = UiKit.Button("Send reply", True, 120)
                Dim close = UiKit.Button("Close", False, 85)
                Dim attach = UiKit.Button("+ Attach files", False, 125)
                Dim removeFile = UiKit.Button("Remove file", False, 110)
                Dim refreshButton = UiKit.Button("Refresh", False, 90)
                footer.Controls.AddRange({send, attach, removeFile, refreshButton, close})
                footer.Padding = New Padding(6)
                For Each item As Control In footer.Controls
                    item.Margin = New Padding(3) : item.Height = 30
                Next
                ' Combined with CancelButton, Close and Escape end the modal dialog without any
                ' handler code.
                close.DialogResult = DialogResult.Cancel

                ' Reloads the ticket and rebuilds the header and every message. It reassigns the
                ' captured detail, which is the value the timer later compares against. Text in
                ' the reply box and pending files are not touched.
                Dim refreshPage As Action = Sub()
                    detail = SupportStore.Detail(session, id)
                    title.Text = CStr(detail("Ticket")) & "  •  " & CStr(detail("Subject"))
                    subtitle.Text = CStr(detail("Feature")) & "  •  " & CStr(detail("Priority")) & "  •  " & CStr(detail("WorkflowStatus")) & "  •  " & CStr(detail("Requester"))
                    status.SelectedItem = CStr(detail("WorkflowStatus"))
                    priority.SelectedItem = CStr(detail("Priority"))
                    ' Replies stay possible until the ticket is Closed, and only while the
                    ' SupportReplies feature is enabled for this session.
                    Dim editable = CStr(detail("WorkflowStatus")) <> "Closed" AndAlso FeatureSettings.Enabled(session, "SupportReplies")
                    send.Enabled = editable : attach.Enabled = editable : reply.ReadOnly = Not editable
                    Dim attachments = SupportStore.Attachments(session, id)
                    ' Layout is suspended while dozens of controls are removed and added. The
                    ' Finally resumes it even when a store call throws partway through.
                    messages.SuspendLayout()
                    Try
                        ' Disposing a child also removes it from messages, so the count drops each
                        ' pass and the loop ends once the panel is empty.
                        While messages.Controls.Count > 0 : messages.Controls(0).Dispose() : End While
                        Dim requesterLinks As New List(Of Control)
                        ' The ticket's own screenshot is shown as a link inside the requester's
                        ' first bubble.
                        If Not detail.IsNull("Screenshot") Then
                            Dim view = UiKit.Button("View screenshot", False, 145)
                            AddHandler view.Click, Sub() SupportPage.ViewAttachment(
                                dialog, "Screenshot.png", CType(detail("Screenshot"), Byte()))
                            requesterLinks.Add(view)
                        End If
                        ' The first bubble is always the ticket description, marked as the
                        ' requester's and counted as the viewer's own when the viewer owns the
                        ' ticket.
                        AddBubble(messages, CStr(detail("Requester")), CStr(detail("CreatedUtc")),
                                  CStr(detail("Description")), CLng(detail("OwnerId")) = session.Id,
                                  True, requesterLinks)
                        ' The day is the stamp text before its "T", compared as stored. A date
                        ' divider is added only when a reply's day differs from the previous
                        ' message's, so replies made on the ticket's creation day get none.
                        Dim lastDay = Convert.ToString(detail("CreatedUtc")).Split("T"c)(0)
                        For Each row As DataRow In SupportStore.Replies(session, id).Rows
                            Dim day = Convert.ToString(row("CreatedUtc")).Split("T"c)(0)
                            If day <> lastDay Then
                                Dim divider = UiKit.Label(day, 10, True, UiKit.Muted)
                                divider.AutoSize = False : divider.Width = Math.Max(300, messages.ClientSize.Width - 42)
                                divider.Height = 32 : divider.TextAlign = ContentAlignment.MiddleCenter
                                messages.Controls.Add(divider) : lastDay = day
                            End If
                            ' Build one link per file attached to this reply.
                            Dim replyLinks As New List(Of Control)
                            Dim replyId = CLng(row("Id"))
                            ' The attachment table is fetched once per refresh and scanned for
                            ' each reply, matching on ReplyId.
                            For Each attachment As DataRow In attachments.Rows
                                If CLng(attachment("ReplyId")) <> replyId Then Continue For
                                Dim attachmentId = CLng(attachment("Id"))
                                Dim fileName = CStr(attachment("FileName"))
                                Dim link = UiKit.Button("Attachment: " & fileName, False, 270)
                                ' fileName and attachmentId are declared inside the loop, so each
                                ' link captures its own values. The file bytes are fetched from
                                ' the store on every click, not during the refresh.
                                AddHandler link.Click, Sub()
                                                           Try
                                                               SupportPage.ViewAttachment(
                                                                   dialog, fileName,
                                                                   SupportStore.Attachment(session, id, attachmentId))
                                                           Catch ex As Exception
                                                               UiKit.ErrorBox(ex)
                                                           End Try
                                                       End Sub
                                replyLinks.Add(link)
                            Next

                            ' A reply is labelled "Requester" when its author owns the ticket, and
                            ' "IT specialist" otherwise.
                            AddBubble(messages, CStr(row("Author")), CStr(row("CreatedUtc")), CStr(row("Body")),
                                      CLng(row("AuthorId")) = session.Id,
                                      CLng(row("AuthorId")) = CLng(detail("OwnerId")), replyLinks)
                        Next
                    Finally
                        messages.ResumeLayout(True)
                    End Try
                    ' Scrolls to the newest message after each rebuild.
                    If messages.Controls.Count > 0 Then messages.ScrollControlIntoView(messages.Controls(messages.Controls.Count - 1))
                End Sub

                AddHandler reply.TextChanged, Sub() replyCount.Text = reply.TextLength.ToString & " / 8000"
                ' Each picked file must pass SupportStore.AllowedFile and be 1 byte to 5 MB. All
                ' pending files together are capped at 8 and 25 MB. The first failing file throws,
                ' and files accepted earlier in the same pick stay in the list.
                AddHandler attach.Click, Sub()
                                             Try
                                                 Using picker As New OpenFileDialog With {.Multiselect = True, .CheckFileExists = True,
                                                                                          .Filter = "Support files|*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.pdf;*.txt;*.log;*.csv"}
                                                     If picker.ShowDialog(dialog) <> DialogResult.OK Then Return
                                                     For Each path In picker.FileNames
                                                         Dim information As New IO.FileInfo(path)
                                                         If Not SupportStore.AllowedFile(information.Name) OrElse information.Length = 0 OrElse
                                                            information.Length > 5L * 1024L * 1024L Then
                                                             Throw New IO.IOException("Choose a supported file up to 5 MB.")
                                                         End If
                                                         ' The count check comes before the add, so a ninth
                                                         ' file is refused. The sum includes the new file:
                                                         ' four 5 MB files plus a fifth make exactly 25 MB
                                                         ' and pass, while a sixth is refused.
                                                         If files.Count >= 8 OrElse files.Sum(Function(item) CLng(item.Value.Length)) + information.Length > 25L * 1024L * 1024L Then
                                                             Throw New IO.IOException("Up to 8 files and 25 MB per reply.")
                                                         End If
                                                         Dim content = System.IO.File.ReadAllBytes(path)
                                                         files.Add(New KeyValuePair(Of String, Byte())(information.Name, content))
                                                         fileList.Items.Add(information.Name)
                                                     Next
                                                 End Using
                                             Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                         End Sub
                ' Nothing happens unless a file is selected. The shared index keeps the byte list
                ' and the visible names in step.
                AddHandler removeFile.Click, Sub()
                                                  If fileList.SelectedIndex < 0 Then Return
                                                  Dim index = fileList.SelectedIndex
                                                  files.RemoveAt(index) : fileList.Items.RemoveAt(index)
                                              End Sub
                ' The reply box and file list are cleared only after Reply succeeds. On failure
                ' the error is shown and the draft and files stay for another try.
                AddHandler send.Click, Sub()
                                           Try
                                               SupportStore.Reply(session, id, reply.Text, files)
                                               reply.Clear() : files.Clear() : fileList.Items.Clear() : refreshPage.Invoke()
                                               WorkforceToast.Show(dialog, "Reply sent")
                                           Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                       End Sub
                AddHandler refreshButton.Click, Sub()
                                                    Try : refreshPage.Invoke() : Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                                End Sub
                ' The assign box acts as a one-shot request. It is unchecked after a successful
                ' update so the next update does not reassign.
                AddHandler updateButton.Click, Sub()
                                                   Try
                                                       SupportStore.Update(session, id, Convert.ToString(status.SelectedItem),
                                                                           Convert.ToString(priority.SelectedItem), assign.Checked)
                                                       assign.Checked = False : refreshPage.Invoke() : WorkforceToast.Show(dialog, "Ticket updated")
                                                   Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                               End Sub

                workspace.Controls.Add(header, 0, 0)
                workspace.Controls.Add(messages, 0, 1) : workspace.Controls.Add(replyFrame, 0, 2) : workspace.Controls.Add(footer, 0, 3)
                dialog.Controls.Add(workspace) : dialog.CancelButton = close

                ' A WinForms timer ticks on the UI thread every 15 seconds. A tick is skipped
                ' while the dialog is disabled by a child modal, a mouse button is held, assign is
                ' ticked, or an agent has unsaved status or priority choices. This keeps a rebuild
                ' from undoing in-progress edits.
                Using refreshTimer As New Timer With {.Interval = 15000}
                    AddHandler refreshTimer.Tick, Sub()
                                                       Try
                                                           If Not dialog.Enabled OrElse Control.MouseButtons <> MouseButtons.None OrElse assign.Checked OrElse
                                                              (isAgent AndAlso (CStr(status.SelectedItem) <> CStr(detail("WorkflowStatus")) OrElse
                                                               CStr(priority.SelectedItem) <> CStr(detail("Priority")))) Then Return
                                                           Dim current = SupportStore.Detail(session, id)
                                                           ' The full rebuild runs only when UpdatedUtc has
                                                           ' changed, so an unchanged ticket costs just one
                                                           ' Detail read per tick. Errors in polling are
                                                           ' swallowed so a failing tick does not raise an
                                                           ' error box every interval.
                                                           If CStr(current("UpdatedUtc")) <> CStr(detail("UpdatedUtc")) Then refreshPage.Invoke()
                                                       Catch : End Try
                                                   End Sub
                    ' The first rebuild runs once the dialog is shown, when the message panel has
                    ' its real width, because AddBubble sizes bubbles from that width.
                    AddHandler dialog.Shown, Sub()
                                                 Try : refreshPage.Invoke() : Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                                 refreshTimer.Start()
                                             End Sub
                    ' ShowDialog blocks until the dialog closes. The timer is stopped right away,
                    ' and the Using disposes it.
                    dialog.ShowDialog(Me) : refreshTimer.Stop()
                End Using
            End Using
            ' The list is reloaded after the dialog closes, since replies, status or priority may
            ' have changed inside it.
            ResumeWorkspace()
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one message as a full-width slot holding a bubble. The bubble is right-aligned when
    ''' mine is True and left-aligned otherwise, and its width and height are computed from the host
    ''' panel's current width.
    ''' </summary>
    Private Shared Sub AddBubble(ByVal host As FlowLayoutPanel, ByVal author As String, ByVal stamp As String,
                                 ByVal body As String, ByVal mine As Boolean, ByVal requester As Boolean,
                                 ByVal links As List(Of Control))
        ' Adaptive bubbles keep conversation messages readable at any window size.
        ' Fixed-width rows or oversized bubbles can overlap the reply editor.
        Const MinimumBody As Integer = 300
        ' Reserves 42 pixels of the panel width and never goes below 300.
        Dim visibleWidth = Math.Max(MinimumBody, host.ClientSize.Width - 42)
        ' The bubble is 68% of the visible width, clamped to 230–580. A visible width of 858 gives
        ' 583, which is capped at 580. A width of 458 gives 311. The 300 minimum gives 204, which
        ' is raised to 230.
        Dim bubbleWidth = Math.Max(230, Math.Min(580, CInt(visibleWidth * 0.68)))
        Dim slot As New Panel With {.Width = visibleWidth, .Margin = New Padding(0, 3, 0, 3), .BackColor = host.BackColor}
        ' Own messages take one fill, the requester's take white, and everyone else's take a
        ' third. Own messages keep their fill even when the author is also the requester.
        Dim fill = If(mine, Color.FromArgb(229, 215, 249), If(requester, Color.White, Color.FromArgb(221, 240, 248)))
        Dim bubble As New WorkforceSurface With {.Width = bubbleWidth, .BackColor = fill,
                                                .Padding = New Padding(8), .Location = New Point(If(mine, visibleWidth - bubbleWidth, 0), 0)}
        Dim stack As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown,
                                               .WrapContents = False, .BackColor = fill, .Padding = New Padding(4)}
        Dim authorLabel = UiKit.Label(author & If(requester, " • Requester", " • IT specialist"), 10, True, UiKit.Forest)
        authorLabel.MaximumSize = New Size(bubbleWidth - 40, 0)
        Dim content As New Label With {.Text = body, .AutoSize = True, .MaximumSize = New Size(bubbleWidth - 44, 0),
                                       .Font = UiKit.F(10), .ForeColor = UiKit.Ink, .BackColor = fill,
                                       .Margin = New Padding(2, 3, 2, 3)}
        Dim parsedTime As DateTimeOffset
        ' Stamps that parse are shown in local time in the fixed month-day-year format. Anything
        ' else is shown exactly as given.
        Dim displayStamp = If(DateTimeOffset.TryParse(stamp, parsedTime),
                              parsedTime.LocalDateTime.ToString("MM-dd-yyyy  HH:mm"),
                              stamp)
        Dim time = UiKit.Label(displayStamp, 9, False, UiKit.Muted)
        stack.Controls.Add(authorLabel) : stack.Controls.Add(content)
        For Each link In links
            ' Links are narrowed so they never stick out past the bubble's text width.
            link.Width = Math.Min(link.Width, bubbleWidth - 44) : stack.Controls.Add(link)
        Next
        stack.Controls.Add(time) : bubble.Controls.Add(stack)
        ' Measures the body wrapped at the label's maximum width so the bubble height matches the
        ' rendered text. NoPrefix keeps ampersands from being taken as mnemonics.
        Dim measured = TextRenderer.MeasureText(body, UiKit.F(10), New Size(bubbleWidth - 44, Integer.MaxValue),
                                                TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix Or TextFormatFlags.TextBoxControl)
        ' Header lines, wrapping body, optional attachments and actual timestamp must all fit.
        bubble.Height = Math.Max(70, measured.Height + 63 + links.Count * 48) : slot.Height = bubble.Height
        slot.Controls.Add(bubble) : host.Controls.Add(slot)
    End Sub

    ''' <summary>
    ''' Shows attachment bytes in a modal viewer: images as a zoomed picture, a PDF as a note only,
    ''' and anything else decoded as UTF-8 text. Every type gets a button that saves the unchanged
    ''' bytes to a chosen path.
    ''' </summary>
    Private Shared Sub ViewAttachment(ByVal owner As Form, ByVal fileName As String, ByVal bytes As Byte())
        Using viewer As New WorkforceForm With {.Text = fileName, .Size = New Size(1000, 760),
                                                .StartPosition = FormStartPosition.CenterParent}
            Dim save = UiKit.Button("Save a copy", True, 130) : Dim footer = UiKit.Toolbar(DockStyle.Bottom)
            footer.Controls.Add(save)
            AddHandler save.Click, Sub()
                                       Try
                                           Using picker As New SaveFileDialog With {.FileName = IO.Path.GetFileName(fileName),
                                                                                    .OverwritePrompt = True}
                                               If picker.ShowDialog(viewer) = DialogResult.OK Then
                                                   System.IO.File.WriteAllBytes(picker.FileName, bytes)
                                               End If
                                           End Using
                                       Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                   End Sub

            ' The extension is lower-cased, so names like SHOT.PNG are still treated as images.
            Dim extension = IO.Path.GetExtension(fileName).ToLowerInvariant()
            If {".png", ".jpg", ".jpeg", ".bmp", ".gif"}.Contains(extension) Then
                ' The stream and image stay alive until the viewer closes because the picture is
                ' drawn from them. The PictureBox is cleared before the image is disposed so it
                ' never paints a disposed image.
                Using stream As New IO.MemoryStream(bytes), picture = Image.FromStream(stream)
                    Dim preview As New PictureBox With {.Dock = DockStyle.Fill,
                                                        .SizeMode = PictureBoxSizeMode.Zoom,
                                                        .Image = picture}
                    viewer.Controls.Add(preview) : viewer.Controls.Add(footer)
                    viewer.ShowDialog(owner) : preview.Image = Nothing
                    Return
                End Using
            End If

            Dim textPreview As New TextBox With {.Dock = DockStyle.Fill, .ReadOnly = True,
                                                 .Multiline = True, .ScrollBars = ScrollBars.Both}
            ' PDF bytes are not rendered. Every other non-image file is shown as UTF-8 text,
            ' whatever its real encoding.
            textPreview.Text = If(extension = ".pdf",
                "PDF attachment. Save a copy to open in your approved PDF viewer.",
                System.Text.Encoding.UTF8.GetString(bytes))
            viewer.Controls.Add(textPreview) : viewer.Controls.Add(footer)
            viewer.ShowDialog(owner)
        End Using
    End Sub

    ''' <summary>
    ''' Lists accounts from SupportStore.Accounts. Grant or revoke acts on the selected row after a
    ''' Yes/No confirmation, and the list is reloaded after each change so it reflects the store.
    ''' </summary>
    Private Sub ManageAgents()
        Try
            Using dialog = DialogShell("IT specialist access", "", 550)
                ' This local grid shadows the page's list grid, so Change reads and rebinds only
                ' the dialog's table.
                Dim grid = UiKit.Table()
                Dim footer = UiKit.Toolbar(DockStyle.Bottom)
                Dim grant = UiKit.Button("Grant IT access", True, 145)
                Dim revoke = UiKit.Button("Revoke IT access", False, 145)
                footer.Controls.AddRange({grant, revoke})
                UiKit.ConfigureAutoTable(grid, SupportStore.Accounts(session))

                ' True grants IT access and False revokes it. Without a selected DataRowView row,
                ' or without a Yes answer, it returns without calling the store.
                Dim Change As Action(Of Boolean) = Sub(enabled As Boolean)
                    Try
                        If grid.CurrentRow Is Nothing Then Return
                        Dim row = TryCast(grid.CurrentRow.DataBoundItem, DataRowView) : If row Is Nothing Then Return
                        If MessageBox.Show(dialog, If(enabled, "Grant access to all support tickets?", "Revoke specialist access?"),
                                           "IT access", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
                        SupportStore.Grant(Me.session, CLng(row("Id")), enabled)
                        UiKit.ConfigureAutoTable(grid, SupportStore.Accounts(Me.session))
                    Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                End Sub
                AddHandler grant.Click, Sub() Change(True)
                AddHandler revoke.Click, Sub() Change(False)

                ' The grid is added before the footer and heading so that, under reverse docking,
                ' it fills the space between them.
                dialog.Controls.Add(grid) : dialog.Controls.Add(footer)
                dialog.Controls.Add(UiKit.FullHeading("IT specialist access", "Grant support queue permissions without giving full administrator rights."))
                dialog.ShowDialog(Me)
            End Using
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub
End Class
