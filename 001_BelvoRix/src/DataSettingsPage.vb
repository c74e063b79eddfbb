Friend NotInheritable Class DataSettingsPage
    Inherits UserControl

    Private ReadOnly session As UserSession
    ''' <summary>
    ''' Its items come from DataReset.Modules, and ExecuteReset later casts the checked items to
    ''' String, so every module entry must be a string or the reset button fails with a cast error,
    ''' which AddAction then reports.
    ''' </summary>
    Private ReadOnly selections As New CheckedListBox With {
        .Dock = DockStyle.Fill,
        .CheckOnClick = True,
        .Font = UiKit.F(10),
        .BorderStyle = BorderStyle.None,
        .BackColor = Color.White
    }

    ''' <summary>
    ''' Builds a single tab: the module checklist, a bottom toolbar holding the reset action, and an
    ''' explanatory heading.
    ''' </summary>
    Public Sub New(s As UserSession)
        session = s
        Dock = DockStyle.Fill
        BackColor = UiKit.Background

        Dim tabs As New WorkforceTabs With {.Dock = DockStyle.Fill}
        Dim resetTab As New TabPage("Selective reset")
        selections.Items.AddRange(DataReset.Modules.Cast(Of Object)().ToArray())
        Dim bar = UiKit.Toolbar(DockStyle.Bottom)
        AddAction(bar, "Back up and reset selected", AddressOf ExecuteReset, True)
        ' The fill-docked checklist is added before the toolbar and heading, so it is laid out
        ' last and takes only the space the later-added docked controls leave.
        resetTab.Controls.Add(selections)
        resetTab.Controls.Add(bar)
        resetTab.Controls.Add(UiKit.FullHeading("Select only data to remove",
            "Unchecked modules remain unchanged. Approved payroll, protected personnel documents, inventory custody and the activity log are protected. Other user accounts may be disabled, not erased. Other workstations should be closed."))
        tabs.TabPages.Add(resetTab)
        Controls.Add(tabs)
    End Sub

    ''' <summary>
    ''' Wraps the operation so any exception it throws, including the validation errors thrown by
    ''' ExecuteReset, is shown in an error box instead of escaping the click handler.
    ''' </summary>
    Private Sub AddAction(bar As FlowLayoutPanel, caption As String, operation As Action, isEnabled As Boolean)
        Dim actionButton = UiKit.Button(caption, True, 235)
        actionButton.Enabled = isEnabled
        AddHandler actionButton.Click, Sub(sender, args)
            Try
                operation()
            Catch ex As Exception
                UiKit.ErrorBox(ex)
            End Try
        End Sub
        bar.Controls.Add(actionButton)
    End Sub

    ''' <summary>
    ''' Runs the reset in this order: check the selection, confirm in a dialog, check the
    ''' exclusivity box, choose a backup path, then call DataReset.Apply.
    ''' </summary>
    Private Sub ExecuteReset()
        Dim selected = selections.CheckedItems.Cast(Of String)().ToArray()
        ' An empty selection is rejected before any dialog opens.
        If selected.Length = 0 Then Throw New ArgumentException("Select one or more modules.")
        Using dialog As New EditorDialog("Confirm selective data reset")
            ' The read-only list repeats the checked modules, one per line, so the administrator
            ' reviews exactly what will be passed on.
            Dim selection = dialog.MultilineField("Selected modules (review)", String.Join(vbCrLf, selected), 4000)
            selection.ReadOnly = True
            ' The typed text is passed on unchanged to DataReset.Apply; this page does not compare
            ' it with the requested phrase itself.
            Dim confirmation = dialog.TextField("Type RESET SELECTED DATA", "")
            Dim exclusive = dialog.CheckField("Other workstations are closed; retention approval obtained.", False)
            dialog.Submit(
                Sub()
                    ' This check runs inside the submit action, so an unticked box stops the reset
                    ' before any backup file is chosen.
                    If Not exclusive.Checked Then Throw New ArgumentException("Confirm exclusive maintenance and retention approval.")
                    Using save As New SaveFileDialog With {
                        .Filter = "SQLite backup (*.sqlite)|*.sqlite",
                        .FileName = "TALRENO_PreReset_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".sqlite",
                        .OverwritePrompt = True}
                        ' Cancelling the save dialog throws, so DataReset.Apply is never reached
                        ' and neither the backup nor the reset happens.
                        If save.ShowDialog(Me) <> DialogResult.OK Then Throw New OperationCanceledException("Reset cancelled; no changes made.")
                        DataReset.Apply(session, selected, save.FileName, confirmation.Text)
                    End Using
                End Sub, "Back up and reset")
            ' The completion message appears only when the dialog closes with OK.
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                MessageBox.Show("Selected data reset. Sign out and reopen Workforce to refresh all workspaces.", "Reset complete",
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

End Class

''' <summary>
''' Edits the outgoing mail settings, saves them through MailRelaySettings, and sends a test
''' message. All status, errors and results are written to the shared output box.
''' </summary>
Public NotInheritable Class EmailSettingsPage
    Inherits UserControl

    Private ReadOnly session As UserSession
    Private ReadOnly enabledBox As New CheckBox With {
        .Text = "Enable outgoing Workforce email from this Windows account", .AutoSize = True, .Font = UiKit.F(10, True)}
    Private ReadOnly hostBox As TextBox = UiKit.Input("SMTP server hostname", 410)
    Private ReadOnly portBox As TextBox = UiKit.Input("587", 100)
    Private ReadOnly fromBox As TextBox = UiKit.Input("noreply@county.example", 410)
    Private ReadOnly nameBox As TextBox = UiKit.Input("TALRENO Workforce", 410)
    Private ReadOnly domainBox As TextBox = UiKit.Input("county.example", 410)
    Private ReadOnly authBox As ComboBox = UiKit.Combo(410)
    Private ReadOnly userBox As TextBox = UiKit.Input("SMTP account username", 410)
    Private ReadOnly passwordBox As TextBox = UiKit.Input("SMTP password or app password", 410)
    Private ReadOnly recipientBox As TextBox = UiKit.Input("recipient@county.example", 410)
    ''' <summary>
    ''' The one status area written by the constructor's load, by SaveClicked and by TestClicked;
    ''' each one replaces the whole text.
    ''' </summary>
    Private ReadOnly output As New TextBox With {
        .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Width = 610, .Height = 100, .BackColor = Color.White, .Font = UiKit.F(10)}
    Private ReadOnly saveButton As Button = UiKit.Button("Save email settings", True, 175)
    Private ReadOnly testButton As Button = UiKit.Button("Send test email", False, 175)

    Public Sub New(s As UserSession)
        ' The admin check comes before any state is set, so if it throws, no page is built;
        ' TestClicked repeats it before every send.
        MailRelaySettings.DemandAdmin(s)
        session = s

        Dock = DockStyle.Fill
        BackColor = UiKit.Background

        Dim body As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = False, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(14)}
        body.Controls.Add(UiKit.Label("Outgoing email / SMTP", 15, True))
        Dim note = UiKit.Label("Configure on each authorized sending Windows account. Passwords are encrypted locally; the shared database holds only the delivery queue. STARTTLS is required.", 10, False, UiKit.Muted)
        note.MaximumSize = New Size(620, 0)
        body.Controls.Add(note)
        body.Controls.Add(enabledBox)
        Field(body, "SMTP server", hostBox)
        Field(body, "SMTP port (STARTTLS)", portBox)
        Field(body, "From email address", fromBox)
        Field(body, "Sender display name", nameBox)
        Field(body, "Approved work email domain", domainBox)
        ' These captions are compared as literal strings by the authentication handler and matched
        ' against the saved Authentication value, so all three must stay in step.
        authBox.Items.AddRange(New Object() {"Username / password", "Windows integrated", "Relay / no login"})
        Field(body, "Authentication method", authBox)
        Field(body, "Account username", userBox)
        passwordBox.UseSystemPasswordChar = True
        Field(body, "Password / app password", passwordBox)
        Dim showPassword As New CheckBox With {.Text = "Show password", .AutoSize = True}
        AddHandler showPassword.CheckedChanged, Sub(sender, e) passwordBox.UseSystemPasswordChar = Not showPassword.Checked
        body.Controls.Add(showPassword)
        Field(body, "Test email recipient (approved work domain)", recipientBox)

        Dim bar = UiKit.Toolbar(DockStyle.Top)
        bar.Dock = DockStyle.None
        bar.Controls.AddRange(New Control() {saveButton, testButton})
        body.Controls.Add(bar)
        body.Controls.Add(UiKit.Label("Connection / delivery result", 11, True))
        body.Controls.Add(output)
        ' The handler is attached before the settings load, so selecting the saved method or the
        ' fallback index 0 fires it and sets the initial enabled state of the credential fields.
        AddHandler authBox.SelectedIndexChanged, Sub(sender, e)
            userBox.Enabled = CStr(authBox.SelectedItem) = "Username / password"
            passwordBox.Enabled = userBox.Enabled
            showPassword.Enabled = userBox.Enabled
            ' Unticking reruns the CheckedChanged handler, which masks the password again before
            ' the field is disabled.
            If Not showPassword.Enabled Then showPassword.Checked = False
        End Sub

        Try
            Dim current = MailRelaySettings.Load()
            enabledBox.Checked = current.Enabled
            hostBox.Text = current.Host
            portBox.Text = current.Port.ToString()
            fromBox.Text = current.Sender
            nameBox.Text = current.DisplayName
            domainBox.Text = current.Domain
            authBox.SelectedItem = current.Authentication
            userBox.Text = current.Username
            passwordBox.Text = current.Password
            ' The test recipient starts as the sender address.
            recipientBox.Text = current.Sender
            output.Text = If(current.Enabled, "Email is enabled. Send a test to verify relay acceptance.", "Email delivery is disabled until enabled and saved.")
        Catch ex As Exception
            ' If loading fails, fallback values are filled in. The host and password stay empty
            ' and email stays unticked, so the administrator must complete them before saving.
            authBox.SelectedIndex = 0
            portBox.Text = "587"
            fromBox.Text = "noreply@county.example"
            domainBox.Text = "county.example"
            nameBox.Text = "TALRENO Workforce"
            userBox.Text = fromBox.Text
            recipientBox.Text = fromBox.Text
            output.Text = "Unable to load saved settings: " & ex.Message
        End Try

        AddHandler saveButton.Click, AddressOf SaveClicked
        AddHandler testButton.Click, AddressOf TestClicked
        Controls.Add(body)
    End Sub

    ''' <summary>
    ''' Only the port is parsed here: " 587 " trims and becomes 587, while "abc" throws. Text fields
    ''' are trimmed except the password, whose spaces are kept as typed.
    ''' </summary>
    Private Function ReadEditor() As MailRelaySettings
        Dim parsedPort As Integer
        If Not Integer.TryParse(portBox.Text.Trim(), parsedPort) Then Throw New ArgumentException("Enter a numeric SMTP port.")
        Return New MailRelaySettings With {
            .Enabled = enabledBox.Checked,
            .Host = hostBox.Text.Trim(),
            .Port = parsedPort,
            .Sender = fromBox.Text.Trim(),
            .DisplayName = nameBox.Text.Trim(),
            .Domain = domainBox.Text.Trim(),
            .Authentication = Convert.ToString(authBox.SelectedItem),
            .Username = userBox.Text.Trim(),
            .Password = passwordBox.Text}
    End Function

    Private Sub SaveClicked(sender As Object, e As EventArgs)
        ' current stays Nothing when ReadEditor throws, so the catch shows the raw message; after
        ' a successful read, errors go through Diagnostic.
        Dim current As MailRelaySettings = Nothing
        Try
            current = ReadEditor()
            current.Save(session)
            output.Text = If(current.Enabled,
                "Settings saved. Outgoing Workforce email is enabled. Test delivery to verify the connection.",
                "Settings saved. Outgoing delivery disabled.")
        Catch ex As Exception
            output.Text = "Save reported an error: " & If(current Is Nothing, ex.Message, current.Diagnostic(ex))
        End Try
    End Sub

    ''' <summary>
    ''' An Async Sub is used because it is an event handler. Every exception is caught inside,
    ''' because nothing awaits this method.
    ''' </summary>
    Private Async Sub TestClicked(sender As Object, e As EventArgs)
        Dim active As MailRelaySettings = Nothing
        Try
            MailRelaySettings.DemandAdmin(session)
            active = ReadEditor()
            Dim recipient = recipientBox.Text.Trim()
            ' This page calls Validate only before a test, together with the recipient domain
            ' check.
            active.Validate()
            If Not active.AllowedAddress(recipient) Then Throw New ArgumentException("Enter a test recipient in the approved work email domain.")
            ' Both buttons stay disabled while the send is awaited, which prevents overlapping
            ' sends or a save during a test; Finally re-enables them.
            saveButton.Enabled = False
            testButton.Enabled = False
            output.Text = "Connecting to the SMTP server and sending test message…"
            ' Send runs on a pool thread so the UI stays responsive. It uses the settings object
            ' captured before the await, so edits made during the send do not affect it.
            Await Task.Run(Sub() active.Send(recipient, "TALRENO Workforce – SMTP test",
                "This is a test message from TALRENO Workforce. No employee information is included.", False, "", Nothing))
            ' The page may be closed while the send is awaited, so each later write to a control
            ' first checks IsDisposed.
            If Not IsDisposed Then output.Text = "SUCCESS: SMTP relay accepted the test message. Check the recipient inbox or junk folder. Acceptance does not guarantee final delivery."
        Catch ex As Exception
            If Not IsDisposed Then output.Text = "FAILED: " & If(active Is Nothing, ex.Message, active.Diagnostic(ex))
        Finally
            If Not IsDisposed Then
                saveButton.Enabled = True
                testButton.Enabled = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds a caption label followed by its editor, which the top-down flow stacks vertically.
    ''' </summary>
    Private Shared Sub Field(body As FlowLayoutPanel, caption As String, editor As Control)
        body.Controls.Add(UiKit.Label(caption, 10, True))
        body.Controls.Add(editor)
    End Sub

End Class
