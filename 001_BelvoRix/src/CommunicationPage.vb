Imports System.Data
Imports System.Text.Json
Imports System.Text.RegularExpressions

Public NotInheritable Class CommunicationPage
    Inherits UserControl
    ''' <summary>
    ''' Signed-in user passed to every store call; its Role decides whether the administrator
    ''' leave-void toggle is built.
    ''' </summary>
    Private ReadOnly session As UserSession
    ''' <summary>
    ''' Fixed at construction: True builds only the mailbox layout, False builds only the
    ''' notification layout, and most methods branch on it.
    ''' </summary>
    Private ReadOnly mailMode As Boolean
    ''' <summary>
    ''' Both grids are created in either mode, but only one is placed on screen; the other is
    ''' disposed by the Disposed handler of the mode that leaves it out.
    ''' </summary>
    Private ReadOnly notices As DataGridView = Grid()
    Private ReadOnly inbox As DataGridView = Grid()
    Private ReadOnly mailSearch As TextBox = UiKit.Input("Search messages", 300)
    Private ReadOnly mailUnread As New CheckBox With {.Text = "Unread only", .AutoSize = True, .Margin = New Padding(8, 12, 4, 4)}
    Private ReadOnly readingTitle As Label = UiKit.Label("Select a message", 14, True, UiKit.Forest)
    Private ReadOnly readingBody As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .BorderStyle = BorderStyle.None, .BackColor = Color.White, .Font = UiKit.F(11, False)}
    ''' <summary>
    ''' Filled only in mail mode, so an empty dictionary tells RefreshMailbox it is running on a
    ''' notification page and must do nothing.
    ''' </summary>
    Private ReadOnly folderButtons As New Dictionary(Of String, Button)
    ''' <summary>
    ''' Folder shown in the mail grid; SelectFolder never assigns "Drafts", because that folder
    ''' opens the compose dialog instead.
    ''' </summary>
    Private folder As String = "Inbox"
    ''' <summary>
    ''' Set while RefreshMailbox rebinds, so the SelectionChanged events raised by rebinding neither
    ''' preview a row midway nor start another refresh.
    ''' </summary>
    Private bindingMail As Boolean
    Private ReadOnly unreadOnly As New CheckBox With {.Text = "Unread only", .AutoSize = True, .Margin = New Padding(8, 12, 4, 4)}
    Private ReadOnly filter As ComboBox = UiKit.Combo(145)
    Private ReadOnly summary As Label = UiKit.Label("", 13, True, UiKit.Forest)

    Public Sub New(s As UserSession, showMail As Boolean)
        mailMode = showMail : session = s : BackColor = UiKit.Background : Padding = New Padding(12)
        Dim bar = UiKit.Toolbar(DockStyle.Top, UiKit.Mint)
        bar.Controls.Add(summary)
        Dim refreshButton = UiKit.Button("Refresh", False, 92)
        AddHandler refreshButton.Click, Sub() ResumeWorkspace()
        bar.Controls.Add(refreshButton)
        ' The void-permission toggle appears only on the notification page and only for the
        ' Administrator role; it starts from the stored permission.
        If Not mailMode AndAlso s.Role = "Administrator" Then
            Dim allowToggle As New CheckBox With {.Text = "Allow my account to void employee leave", .AutoSize = True, .Checked = CommunicationStore.MayVoid(s), .Margin = New Padding(8, 12, 4, 4)}
            ' Click rather than CheckedChanged is used because a CheckBox has already flipped
            ' Checked when Click fires, and the resets to Checked inside this handler do not raise
            ' Click again.
            AddHandler allowToggle.Click, Sub()
                                              Try
                                                  ' Only turning the permission on asks for
                                                  ' confirmation; declining unticks the box and
                                                  ' returns before anything is stored, while turning
                                                  ' it off is saved at once.
                                                  If allowToggle.Checked AndAlso MessageBox.Show(Me, "Enable this override for your administrator account? Every void requires a reason and is audited.", "Leave void permission", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then allowToggle.Checked = False : Return
                                                  CommunicationStore.SetVoidPermission(s, allowToggle.Checked)
                                              Catch ex As Exception
                                                  Try
                                                      allowToggle.Checked = CommunicationStore.MayVoid(s)
                                                  Catch
                                                      allowToggle.Checked = Not allowToggle.Checked
                                                  End Try
                                                  UiKit.ErrorBox(ex)
                                              End Try
                                          End Sub
            bar.Controls.Add(allowToggle)
        End If
        If Not mailMode Then
            Dim noticeActions = UiKit.Toolbar(DockStyle.Top, Nothing) : Dim open = UiKit.Button("Open / mark read", True, 150) : Dim readAllButton = UiKit.Button("Mark all read", False, 130)
            filter.Items.AddRange({"All", "Schedule", "Timesheet", "Leave", "Support", "Message", "Operations", "Assets"}) : filter.SelectedIndex = 0
            noticeActions.Controls.AddRange({filter, unreadOnly, open, readAllButton})
            AddHandler filter.SelectedIndexChanged, Sub() ResumeWorkspace()
            AddHandler unreadOnly.CheckedChanged, Sub() ResumeWorkspace()
            AddHandler open.Click, Sub() OpenNotice()
            AddHandler readAllButton.Click, Sub()
                                                Try
                                                    ' Passes 0 as the notice id, so no row has to be
                                                    ' selected, then reloads so every row's status and
                                                    ' the unread count match the store.
                                                    CommunicationStore.ReadNotice(session, 0)
                                                    ResumeWorkspace()
                                                Catch ex As Exception
                                                    UiKit.ErrorBox(ex)
                                                End Try
                                            End Sub
            ' A single click marks a "New" notice read in place; a double click goes on to open
            ' it.
            AddHandler notices.CellClick, Sub(sender, e) If e.RowIndex >= 0 Then MarkClicked(notices, False)
            AddHandler notices.CellDoubleClick, Sub(sender, e) If e.RowIndex >= 0 Then OpenNotice()
            Dim stack As New Panel With {.Dock = DockStyle.Fill, .BackColor = UiKit.Background, .Padding = New Padding(8)}
            notices.DefaultCellStyle.WrapMode = DataGridViewTriState.False
            notices.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            notices.RowTemplate.Height = 32
            Dim changeBox As New TableLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 130, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(4), .Visible = False}
            changeBox.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            changeBox.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            Dim beforeBox As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .BorderStyle = BorderStyle.None, .BackColor = Color.FromArgb(252, 232, 230), .ForeColor = Color.FromArgb(120, 42, 42), .Font = UiKit.F(10, False), .Margin = New Padding(4)}
            Dim afterBox As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .BorderStyle = BorderStyle.None, .BackColor = Color.FromArgb(225, 243, 233), .ForeColor = Color.FromArgb(26, 97, 65), .Font = UiKit.F(10, False), .Margin = New Padding(4)}
            changeBox.Controls.Add(beforeBox, 0, 0) : changeBox.Controls.Add(afterBox, 1, 0)
            ' When the selected notice's Details text carries a "Before:" line followed by an
            ' "After:" line, both snapshots are shown side by side in the red and green boxes; any
            ' other text hides the panel.
            AddHandler notices.SelectionChanged, Sub()
                                                     Dim current = Selected(notices)
                                                     changeBox.Visible = False
                                                     If current Is Nothing Then Return
                                                     Dim detailText = Convert.ToString(current("Details"))
                                                     Dim beforeAt = detailText.IndexOf(ChrW(10) & "Before: ", StringComparison.Ordinal)
                                                     Dim afterAt = detailText.IndexOf(ChrW(10) & "After: ", StringComparison.Ordinal)
                                                     ' Both markers must exist and After must come after
                                                     ' Before; otherwise the slice lengths below would be
                                                     ' negative.
                                                     If beforeAt < 0 OrElse afterAt <= beforeAt Then Return
                                                     ' The offsets skip each marker: a line feed plus
                                                     ' "Before: " is 1 + 8 = 9 characters, and a line
                                                     ' feed plus "After: " is 1 + 7 = 8, so the before
                                                     ' text runs from just past its marker up to the line
                                                     ' feed that starts the After marker.
                                                     beforeBox.Text = "BEFORE" & ChrW(13) & ChrW(10) & FormatSnapshot(detailText.Substring(beforeAt + 9, afterAt - beforeAt - 9))
                                                     afterBox.Text = "AFTER" & ChrW(13) & ChrW(10) & FormatSnapshot(detailText.Substring(afterAt + 8))
                                                     changeBox.Visible = True
                                                 End Sub
            ' WinForms docks the last-added control first, so the toolbar and bar are added after
            ' the fill card to claim their edges first, and the card fills what is left.
            stack.Controls.Add(UiKit.TableCard(notices)) : stack.Controls.Add(changeBox) : stack.Controls.Add(noticeActions) : Controls.Add(stack) : Controls.Add(bar)
            ' Mail-only controls are never added to this control's tree in notification mode, so
            ' they are not disposed with it; this handler disposes them explicitly.
            AddHandler Disposed, Sub()
                                     inbox.Dispose()
                                     mailSearch.Dispose()
                                     mailUnread.Dispose()
                                     readingTitle.Dispose()
                                     readingBody.Dispose()
                                 End Sub
            ' Loads the first page of notifications and skips all mail-layout construction below.
            ResumeWorkspace() : Return
        End If

        Dim mailStack As New Panel With {.Dock = DockStyle.Fill, .BackColor = UiKit.Background, .Padding = New Padding(8)}
        Dim outer As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        ' Fixed 170-pixel folder rail on the left; the message area takes the remaining width.
        outer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170)) : outer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Dim navigation As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True, .BackColor = UiKit.Mint, .Padding = New Padding(8)}
        Dim composeButton = UiKit.Button("+ Compose", True, 145) : composeButton.Height = 38 : composeButton.Margin = New Padding(2, 4, 2, 4) : composeButton.Width = 138 : navigation.Controls.Add(composeButton)
        AddHandler composeButton.Click, Sub() Compose(0, "", "", False)
        ' Each folder button passes its own name to SelectFolder; the keys of folderButtons are
        ' these exact strings, which RefreshMailbox compares with folder to highlight the current
        ' one.
        For Each name As String In {"Inbox", "Starred", "Sent", "Drafts", "Archive", "Trash"}
            Dim folderName = name : Dim folderButton = UiKit.Button(name, False, 138) : folderButton.Height = 30 : folderButton.Margin = New Padding(2, 3, 2, 3) : folderButtons.Add(folderName, folderButton) : navigation.Controls.Add(folderButton)
            AddHandler folderButton.Click, Sub() SelectFolder(folderName)
        Next
        Dim main As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(8)}
        Dim toolbar As FlowLayoutPanel = UiKit.Toolbar(DockStyle.Top, Nothing)
        Dim refresh = UiKit.Button("Refresh", False, 90) : toolbar.Controls.AddRange({mailSearch, mailUnread, refresh})
        AddHandler mailSearch.TextChanged, Sub() RefreshMailbox()
        AddHandler mailUnread.CheckedChanged, Sub() RefreshMailbox()
        AddHandler refresh.Click, Sub() RefreshMailbox()

        Dim actions = UiKit.Toolbar(DockStyle.Top, Nothing)
        Dim read = UiKit.Button("Open / read", True, 105)
        Dim reply = UiKit.Button("Reply", False, 80)
        Dim forward = UiKit.Button("Forward", False, 90)
        actions.Controls.AddRange({read, reply, forward})
        AddHandler read.Click, Sub() ReadSelected()
        AddHandler reply.Click, Sub() ReplySelected(False)
        AddHandler forward.Click, Sub() ReplySelected(True)
        ' Each entry is "button label|store action"; Restore sends "Active", and ChangeMail picks
        ' its confirmation toast from the action part.
        For Each command As String In {"Star|Star", "Archive|Archive", "Trash|Trash", "Restore|Active", "Unread|Unread"}
            Dim pair = command.Split("|"c) : Dim commandButton = UiKit.Button(pair(0), False, 83) : actions.Controls.Add(commandButton)
            AddHandler commandButton.Click, Sub() ChangeMail(pair(1))
        Next
        For Each item As Control In actions.Controls : item.Margin = New Padding(3) : item.Height = 30 : Next
        actions.Padding = New Padding(6) : toolbar.Padding = New Padding(6)
        inbox.DefaultCellStyle.Font = UiKit.F(9, False) : inbox.RowTemplate.Height = 30
        inbox.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        inbox.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        Dim list As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 2, .ColumnCount = 1, .BackColor = UiKit.Background}
        list.RowStyles.Add(New RowStyle(SizeType.Percent, 52))
        list.RowStyles.Add(New RowStyle(SizeType.Percent, 48))
        Dim reading As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(15), .Margin = New Padding(0, 6, 0, 0)}
        ' A 54-pixel title leaves room for the two lines PreviewSelected writes: the subject, then
        ' the From or To line.
        readingTitle.Dock = DockStyle.Top : readingTitle.AutoSize = False : readingTitle.Height = 54 : readingTitle.Font = UiKit.F(11, True)
        ' The Fill body is added before the Top title so the title is docked first, following the
        ' same dock order rule as the notice layout.
        reading.Controls.Add(readingBody) : reading.Controls.Add(readingTitle)
        list.Controls.Add(UiKit.TableCard(inbox), 0, 0)
        list.Controls.Add(reading, 0, 1)
        ' Selection changes made by Bind during a refresh are ignored here; RefreshMailbox
        ' previews once after binding ends.
        AddHandler inbox.SelectionChanged, Sub() If Not bindingMail Then PreviewSelected()
        AddHandler inbox.CellClick, Sub(sender, e) If e.RowIndex >= 0 Then MarkClicked(inbox, True)
        AddHandler inbox.CellDoubleClick, Sub(sender, e) If e.RowIndex >= 0 Then ReadSelected()
        main.Controls.Add(list) : main.Controls.Add(actions) : main.Controls.Add(toolbar)
        outer.Controls.Add(navigation, 0, 0) : outer.Controls.Add(main, 1, 0)
        mailStack.Controls.Add(outer) : Controls.Add(mailStack) : Controls.Add(bar)
        ' The mirror of the notification-mode cleanup: the notice grid, its filter and its unread
        ' box are never placed on screen here, so they are disposed by hand.
        AddHandler Disposed, Sub()
                                 notices.Dispose()
                                 unreadOnly.Dispose()
                                 filter.Dispose()
                             End Sub
        ResumeWorkspace()
    End Sub

    ''' <summary>
    ''' Builds a read-only, auto-column grid whose rows are tinted lavender when the Status cell
    ''' reads "New" (notices) or "Unread" (mail), and striped otherwise.
    ''' </summary>
    Private Shared Function Grid() As DataGridView
        Dim table = UiKit.Table() : table.ReadOnly = True : table.AutoGenerateColumns = True
        table.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        table.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        table.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
        AddHandler table.RowPrePaint, Sub(sender, e)
                                          ' Skips header rows and any table without a Status
                                          ' column, so the highlight only applies to data rows
                                          ' that carry a status.
                                          If e.RowIndex < 0 OrElse Not table.Columns.Contains("Status") Then Return
                                          Dim state = Convert.ToString(table.Rows(e.RowIndex).Cells("Status").Value)
                                          table.Rows(e.RowIndex).DefaultCellStyle.BackColor = If(state = "New" OrElse state = "Unread", Color.FromArgb(228, 213, 250), UiKit.RowStripe(e.RowIndex))
                                      End Sub
        Return table
    End Function

    ''' <summary>
    ''' Returns the DataRowView behind the grid's current row, or Nothing when there is no current
    ''' row or it is not bound to a DataTable row.
    ''' </summary>
    Private Shared Function Selected(g As DataGridView) As DataRowView
        Return TryCast(g.CurrentRow?.DataBoundItem, DataRowView)
    End Function
    ''' <summary>
    ''' Rebinds a grid to a fresh table while keeping the same message or notice selected, matched
    ''' by its Id value.
    ''' </summary>
    Private Shared Sub Bind(g As DataGridView, table As DataTable)
        Dim current = Selected(g)
        ' Reads the Id before rebinding, because the old DataRowView stops mattering once
        ' DataSource is replaced.
        Dim currentId As Long = If(current Is Nothing, 0, CLng(current("Id")))
        g.DataSource = table
        ' Id, OtherId and Body stay in the table for code to read but are hidden from the grid.
        For Each column In {"Id", "OtherId", "Body"}
            If g.Columns.Contains(column) Then g.Columns(column).Visible = False
        Next
        If currentId <> 0 Then
            For Each row As DataGridViewRow In g.Rows
                If CLng(row.Cells("Id").Value) = currentId Then
                    ' The Status cell is used because the Id column is hidden, and a hidden cell
                    ' cannot become the current cell; if no row matches, the grid keeps the
                    ' selection its new binding gave it.
                    g.CurrentCell = row.Cells("Status")
                    Exit For
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Reloads whichever mode this page is in and updates the unread count in the header; a failure
    ''' is written into the header text instead of a dialog.
    ''' </summary>
    Friend Sub ResumeWorkspace()
        Try
            summary.Text = If(mailMode, "TALRENO Mail", "Notifications") & $"  •  {CommunicationStore.UnreadByKind(session, mailMode)} unread"
            ' An empty filter text is treated as "All", so the notice list is never asked for a
            ' blank category.
            If mailMode Then RefreshMailbox() Else Bind(notices, CommunicationStore.Notifications(session, unreadOnly.Checked, If(filter.Text = "", "All", filter.Text)))
        Catch ex As Exception
            summary.Text = If(mailMode, "Mail unavailable • ", "Notifications unavailable • ") & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Turns a JSON object snapshot into one "Name: value" line per property; text that does not
    ''' start with "{" or fails to parse is returned unchanged.
    ''' </summary>
    Private Shared Function FormatSnapshot(value As String) As String
        If Not value.TrimStart().StartsWith("{", StringComparison.Ordinal) Then Return value
        Try
            Using parsed = JsonDocument.Parse(value)
                Dim lines As New List(Of String)
                For Each item In parsed.RootElement.EnumerateObject()
                    ' Camel-case names get a space before each capital that follows a lowercase
                    ' letter, so "clockIn" becomes "clock In" and "ShiftEnd" becomes "Shift End".
                    Dim name = Regex.Replace(item.Name, "([a-z])([A-Z])", "$1 $2") : Dim details = item.Value.ToString()
                    ' Blank and null values are shown as an em dash, so {"note":null} becomes
                    ' "note: —".
                    If String.IsNullOrWhiteSpace(details) OrElse details = "null" Then details = "—"
                    lines.Add(name & ": " & details)
                Next
                Return String.Join(Environment.NewLine, lines)
            End Using
        Catch ex As JsonException
            Return value
        End Try
    End Function

    ''' <summary>
    ''' Marks the clicked row read only when it is still unread, using "Unread" for mail and "New"
    ''' for notices; rows in any other state cause no store call.
    ''' </summary>
    Private Sub MarkClicked(grid As DataGridView, isMail As Boolean)
        Dim selectedRow = Selected(grid) : If selectedRow Is Nothing Then Return
        Try
            If isMail Then
                If CStr(selectedRow("Status")) <> "Unread" Then Return
                CommunicationStore.ReadMessage(session, CLng(selectedRow("Id")))
            Else
                If CStr(selectedRow("Status")) <> "New" Then Return
                CommunicationStore.ReadNotice(session, CLng(selectedRow("Id")))
            End If
            ' The status is changed on the bound row instead of reloading, so the grid keeps its
            ' position and the row repaints without the unread tint; only the header count is
            ' fetched again.
            selectedRow("Status") = "Read" : summary.Text = If(isMail, "TALRENO Mail", "Notifications") & $"  •  {CommunicationStore.UnreadByKind(session, isMail)} unread"
        Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub

    ''' <summary>
    ''' Marks the notice read, then lets the main form open the screen for its category; if there is
    ''' no main form or it declines, the details are shown in a message box.
    ''' </summary>
    Private Sub OpenNotice()
        Dim row = Selected(notices) : If row Is Nothing Then Return
        Try
            Dim id = CLng(row("Id")) : Dim category = CStr(row("Category")) : Dim message = CStr(row("Details"))
            CommunicationStore.ReadNotice(session, id)
            Dim main = TryCast(FindForm(), MainForm)
            ' OpenNotification's Boolean result decides the fallback: False means the notice text
            ' is shown in a plain information box titled with the notice title.
            If main Is Nothing OrElse Not main.OpenNotification(category, message) Then MessageBox.Show(Me, message, CStr(row("Title")), MessageBoxButtons.OK, MessageBoxIcon.Information)
            ResumeWorkspace()
        Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub

    ''' <summary>Shows the folder that holds an allowed message and reads the message.</summary>
    ''' <param name="id">Internal message identifier.</param>
    Friend Sub OpenMessageById(id As Long)
        ' Only a mail-mode page has the mailbox grid, so a notification page refuses this call
        ' instead of failing later.
        If Not mailMode Then Throw New InvalidOperationException("Open TALRENO Mail to view messages.")
        ' The store supplies the folder that holds the message for this user; an empty answer is
        ' treated as no access.
        Dim targetFolder = CommunicationStore.MessageFolder(session, id)
        If String.IsNullOrEmpty(targetFolder) Then Throw New UnauthorizedAccessException("Message is unavailable.")
        ' Clearing the search box and the unread filter keeps them from hiding the target row;
        ' SelectFolder then binds that folder, though a "Drafts" result opens the compose dialog
        ' instead.
        mailSearch.Clear() : mailUnread.Checked = False : SelectFolder(targetFolder)
        For Each row As DataGridViewRow In inbox.Rows
            ' Ids are compared as text, so a cell value of any numeric type still matches; when no
            ' row matches, the method ends without selecting or reading anything.
            If Convert.ToString(row.Cells("Id").Value) = id.ToString() Then inbox.CurrentCell = row.Cells("Status") : ReadSelected() : Return
        Next
    End Sub

    Private Sub SelectFolder(name As String)
        ' Drafts is not a listable folder: it opens the compose dialog with the saved draft and
        ' leaves the current folder and list unchanged.
        If name = "Drafts" Then Compose(0, "", "", True) Else folder = name : RefreshMailbox()
    End Sub

    Private Sub RefreshMailbox()
        ' Returns at once on a notification page (no folder buttons) or when a rebind is already
        ' under way.
        If folderButtons.Count = 0 OrElse bindingMail Then Return
        bindingMail = True
        Try
            For Each pair In folderButtons
                ' The current folder button is drawn green with white text and the others mint
                ' with dark text.
                pair.Value.BackColor = If(pair.Key = folder, UiKit.Green, UiKit.Mint)
                pair.Value.ForeColor = If(pair.Key = folder, Color.White, UiKit.Forest)
            Next
            Bind(inbox, CommunicationStore.Mailbox(session, folder, mailSearch.Text, mailUnread.Checked))
            If inbox.Columns.Contains("Direction") Then inbox.Columns("Direction").Visible = False
            ' Relative fill weights of 25, 45 and 170 make Subject about seven times as wide as
            ' Star and nearly four times as wide as Status.
            If inbox.Columns.Contains("Star") Then inbox.Columns("Star").FillWeight = 25
            If inbox.Columns.Contains("Status") Then inbox.Columns("Status").FillWeight = 45
            If inbox.Columns.Contains("Subject") Then inbox.Columns("Subject").FillWeight = 170
            ' Called directly because SelectionChanged was suppressed during binding, so the
            ' reading pane would otherwise still show the old message.
            PreviewSelected()
        Catch ex As Exception : readingTitle.Text = "Mailbox unavailable: " & ex.Message
        Finally : bindingMail = False
        End Try
    End Sub

    Private Sub PreviewSelected()
        Dim row = Selected(inbox)
        ' With nothing selected the pane goes back to its placeholder title and an empty body.
        If row Is Nothing Then readingTitle.Text = "Select a message" : readingBody.Clear() : Return
        ' Messages whose Direction is "Sent" name the recipient with "To:", all others name the
        ' sender with "From:"; the date follows on the same line.
        readingTitle.Text = CStr(row("Subject")) & ChrW(10) & If(CStr(row("Direction")) = "Sent", "To: ", "From: ") & CStr(row("Contact")) & "  •  " & CStr(row("Sent"))
        readingBody.Text = CStr(row("Body"))
    End Sub

    Private Sub ReadSelected()
        Dim selectedMessage = Selected(inbox) : If selectedMessage Is Nothing Then Return
        ' Marks the message read and reloads; Bind keeps the same row selected, so the pane still
        ' shows it afterwards.
        Try : CommunicationStore.ReadMessage(session, CLng(selectedMessage("Id"))) : RefreshMailbox() : Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub
    ''' <summary>
    ''' Reply pre-selects the other party (OtherId) as recipient, while forward passes 0 so no
    ''' recipient is chosen; both quote the original under a separator line.
    ''' </summary>
    Private Sub ReplySelected(forward As Boolean)
        Dim selectedMessage = Selected(inbox) : If selectedMessage Is Nothing Then Return
        Dim quote = ChrW(13) & ChrW(10) & ChrW(13) & ChrW(10) & "--- Original message ---" & ChrW(13) & ChrW(10) & CStr(selectedMessage("Contact")) & " • " & CStr(selectedMessage("Sent")) & ChrW(13) & ChrW(10) & CStr(selectedMessage("Body"))
        ' A subject of "Shift swap" becomes "Re: Shift swap" or "Fwd: Shift swap"; prefixes are
        ' not checked, so replying to a reply gives "Re: Re: …".
        Compose(If(forward, 0, CLng(selectedMessage("OtherId"))), If(forward, "Fwd: ", "Re: ") & CStr(selectedMessage("Subject")), quote, False)
    End Sub
    Private Sub ChangeMail(action As String)
        Dim selectedMessage = Selected(inbox) : If selectedMessage Is Nothing Then Return
        ' Applies the action, reloads the folder, then toasts; the toast text follows the action,
        ' and any action not listed, here only "Star", falls through to "Star updated".
        Try : CommunicationStore.SetMailState(session, CLng(selectedMessage("Id")), action) : RefreshMailbox() : WorkforceToast.Show(FindForm(), If(action = "Trash", "Message moved to Trash", If(action = "Active", "Message restored", If(action = "Archive", "Message archived", If(action = "Unread", "Marked unread", "Star updated"))))) : Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub
    ''' <summary>
    ''' Shows a modal compose dialog; its buttons set a toast text and close with OK, and only an OK
    ''' close reloads the page and shows that toast, while Cancel or Esc leaves everything
    ''' unchanged.
    ''' </summary>
    Private Sub Compose(Optional recipient As Long = 0, Optional subject As String = "", Optional initialBody As String = "", Optional loadDraft As Boolean = False)
        Try
            Dim toast = ""
            ' The dialog is disposed when the Using block ends, after the toast text set by its
            ' handlers has been read.
            Using form As New WorkforceForm With {.Text = "TALRENO Mail | New message", .ClientSize = New Size(820, 640), .MinimumSize = New Size(640, 500), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
                Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .Padding = New Padding(16)}
                root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
                root.RowStyles.Add(New RowStyle(SizeType.Absolute, 100))
                root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                root.RowStyles.Add(New RowStyle(SizeType.Absolute, 35))
                root.RowStyles.Add(New RowStyle(SizeType.AutoSize))

                Dim header As New WorkforceSurface With {.Dock = DockStyle.Fill, .BackColor = UiKit.Forest, .Padding = New Padding(16), .AutoSize = True, .MinimumSize = New Size(0, 88)}
                Dim titleStack As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1, .RowCount = 2, .BackColor = UiKit.Forest}
                Dim composeTitle As New Label With {.AutoSize = True, .Text = "New message", .ForeColor = Color.White, .Font = UiKit.F(16, True), .BackColor = UiKit.Forest, .Margin = New Padding(0, 0, 0, 6)}
                Dim company As New Label With {.AutoSize = True, .Text = "TALRENO WORKFORCE • INTERNAL MAIL", .ForeColor = Color.White, .Font = UiKit.F(10, True), .BackColor = UiKit.Forest, .Margin = New Padding(0)}
                titleStack.Controls.Add(composeTitle, 0, 0)
                titleStack.Controls.Add(company, 0, 1)
                header.Controls.Add(titleStack)

                Dim recipients As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2, .Padding = New Padding(5), .BackColor = Color.White}
                recipients.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
                recipients.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
                recipients.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
                recipients.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
                Dim copies = UiKit.Combo(400)
                Dim subjectInput = UiKit.Input("Subject", 400)
                ' Binding a data source selects its first entry, so the index is reset to -1 to
                ' start with no recipient.
                copies.DisplayMember = "Name" : copies.ValueMember = "Id" : copies.DataSource = CommunicationStore.Directory(session) : copies.SelectedIndex = -1
                If recipient <> 0 Then copies.SelectedValue = recipient
                ' Substring with Math.Min cuts the subject to 150 characters without failing on
                ' shorter text; MaxLength then limits what the user can type.
                copies.Dock = DockStyle.Fill : subjectInput.Dock = DockStyle.Fill : subjectInput.Text = subject.Substring(0, Math.Min(150, subject.Length)) : subjectInput.MaxLength = 150
                recipients.Controls.Add(UiKit.Label("To", 11, True, Nothing), 0, 0) : recipients.Controls.Add(copies, 1, 0)
                recipients.Controls.Add(UiKit.Label("Subject", 11, True, Nothing), 0, 1) : recipients.Controls.Add(subjectInput, 1, 1)

                Dim bodyHost As New WorkforceSurface With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(14)}
                Dim bodyText As New CueTextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Font = UiKit.F(12, False), .MaxLength = 8000, .PlaceholderText = "Write your internal message…", .BorderStyle = BorderStyle.None, .AcceptsReturn = True}
                ' MaxLength does not limit text set from code, so a long quoted body is cut to
                ' 8000 characters here to match the typing limit.
                bodyText.Text = initialBody.Substring(0, Math.Min(8000, initialBody.Length))
                bodyHost.Controls.Add(bodyText)
                If loadDraft Then
                    Dim draft = CommunicationStore.Draft(session)
                    ' A stored draft replaces the recipient, subject and body; it is only read
                    ' when the dialog was opened for Drafts, which passes no values of its own.
                    If draft.Rows.Count > 0 Then copies.SelectedValue = CLng(draft.Rows(0)("RecipientId")) : subjectInput.Text = CStr(draft.Rows(0)("Subject")) : bodyText.Text = CStr(draft.Rows(0)("Body"))
                End If
                Dim status As Label = UiKit.Label("", 10, False, UiKit.Muted) : status.Text = bodyText.TextLength.ToString() & " / 8,000 characters  •  Ctrl+Enter to send"
                AddHandler bodyText.TextChanged, Sub() status.Text = bodyText.TextLength.ToString() & " / 8,000 characters  •  Ctrl+Enter to send"

                Dim actions As FlowLayoutPanel = UiKit.Toolbar(DockStyle.Fill, Nothing)
                Dim send = UiKit.Button("Send message", True, 150) : Dim cancel = UiKit.Button("Cancel", False, 100) : Dim saveDraft = UiKit.Button("Save draft", False, 110) : Dim discardDraft = UiKit.Button("Discard draft", False, 125)
                ' Cancel closes the dialog through its DialogResult; Send is enabled only when the
                ' "MailSending" feature setting is on for this session.
                cancel.DialogResult = DialogResult.Cancel : send.Enabled = FeatureSettings.Enabled(session, "MailSending")
                actions.Controls.AddRange({send, saveDraft, discardDraft, cancel})
                actions.Padding = New Padding(6)
                For Each item As Control In actions.Controls : item.Margin = New Padding(3) : item.Height = 32 : Next
                AddHandler saveDraft.Click, Sub()
                                                Try
                                                    If copies.SelectedValue Is Nothing Then Throw New ArgumentException("Select a recipient.")
                                                    CommunicationStore.SaveDraft(session, CLng(copies.SelectedValue), subjectInput.Text, bodyText.Text)
                                                    toast = "Draft saved"
                                                    ' Setting DialogResult closes the modal form, so a
                                                    ' saved draft also counts as an OK close and
                                                    ' triggers the reload and toast.
                                                    form.DialogResult = DialogResult.OK
                                                Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                            End Sub
                AddHandler discardDraft.Click, Sub()
                                                   Try
                                                       If MessageBox.Show(form, "Discard this composition and the saved draft?", "Discard draft", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
                                                       ' The stored draft is cleared only when this dialog
                                                       ' was opened from Drafts; otherwise discarding just
                                                       ' closes the dialog.
                                                       If loadDraft Then CommunicationStore.ClearDraft(session)
                                                       toast = "Draft discarded"
                                                       form.DialogResult = DialogResult.OK
                                                   Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                               End Sub
                AddHandler send.Click, Sub()
                                           Try
                                               If copies.SelectedValue Is Nothing Then Throw New ArgumentException("Select a recipient.")
                                               CommunicationStore.Send(session, CLng(copies.SelectedValue), subjectInput.Text, bodyText.Text)
                                               ' Sending a loaded draft removes the stored draft
                                               ' afterwards, so it does not come back the next time
                                               ' Drafts is opened.
                                               If loadDraft Then CommunicationStore.ClearDraft(session)
                                               toast = "Message sent" : form.DialogResult = DialogResult.OK
                                           Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
                                       End Sub
                AddHandler bodyText.KeyDown, Sub(sender, e)
                                                 ' Suppressing the key press stops the multiline box
                                                 ' from inserting a line break, and PerformClick
                                                 ' raises no click while Send is disabled.
                                                 If e.Control AndAlso e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : send.PerformClick()
                                             End Sub
                root.Controls.Add(header, 0, 0) : root.Controls.Add(recipients, 0, 1) : root.Controls.Add(bodyHost, 0, 2) : root.Controls.Add(status, 0, 3) : root.Controls.Add(actions, 0, 4)
                ' Making Cancel the CancelButton lets Esc close the dialog with a Cancel result.
                form.Controls.Add(root) : form.CancelButton = cancel
                ' ResumeWorkspace reloads the current folder, so a sent message or a changed draft
                ' shows up before the toast appears.
                If form.ShowDialog(Me) = DialogResult.OK Then ResumeWorkspace() : WorkforceToast.Show(FindForm(), toast)
            End Using
        Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub
End Class
