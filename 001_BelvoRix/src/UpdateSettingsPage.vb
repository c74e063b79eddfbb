Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms

Friend NotInheritable Class UpdateSettingsPage
    Inherits UserControl

    Public Sub New(s As UserSession)
        ' Any role other than exactly "Administrator" throws before any control is built, so
        ' callers must check the role or catch this.
        If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
        Dock = DockStyle.Fill
        BackColor = UiKit.Background

        ' A top-down, non-wrapping flow with AutoScroll, so the fixed-width cards stack and the
        ' page scrolls when the window is short.
        Dim root = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(18)}

        Dim status = New WorkforceSurface With {.Width = 760, .Height = 135, .BackColor = Color.White, .Padding = New Padding(18), .Margin = New Padding(0, 0, 0, 12)}
        Dim title = UiKit.Label("SOFTWARE UPDATE CENTER", 15, True, UiKit.Forest)
        title.Location = New Point(18, 15)
        Dim installed = UiKit.Label($"Installed application: {WorkforceUpdates.RunningVersion}", 12, True, UiKit.Forest)
        installed.Location = New Point(18, 51)
        ' The WPF runtime takes precedence; otherwise the text reports whether
        ' WorkforceUpdates.Installed shows the managed launcher as configured.
        Dim mode = UiKit.Label(If(WpfRuntime.IsWpf, "Automatic updates • checked before sign-in",
                                  If(WorkforceUpdates.Installed, "Managed launcher configured • installs newer releases at launch", "Managed launcher not configured • contact IT")),
                               10, True, UiKit.Forest)
        mode.Location = New Point(18, 85)
        status.Controls.AddRange(New Control() {title, installed, mode})
        root.Controls.Add(status)

        ' Starts with the WPF status or a ready message. A check later overwrites it with the
        ' result or with generic error text.
        Dim available = UiKit.Label(If(WpfRuntime.IsWpf, WpfRuntime.WpfUpdateStatus, "Ready to check for updates."), 11, False, UiKit.Forest)
        available.AutoSize = False
        available.Size = New Size(740, 115)
        available.Padding = New Padding(10)

        Dim checkButton = UiKit.Button("Check for updates", True, 190)
        Dim logButton = UiKit.Button("Open update log", False, 175)
        Dim button = New FlowLayoutPanel With {.AutoSize = True, .WrapContents = True, .Width = 740}
        If WpfRuntime.IsWpf Then
            button.Controls.AddRange(New Control() {checkButton, logButton})
        Else
            button.Controls.AddRange(New Control() {checkButton, logButton})
        End If
        root.Controls.Add(button)
        root.Controls.Add(available)

        ' The button is disabled during the check so checks cannot overlap. Code after Await
        ' resumes on the UI thread, and each UI write is skipped if the page was disposed in the
        ' meantime. Any exception produces the same generic message and hides the details.
        AddHandler checkButton.Click, Async Sub()
                                      checkButton.Enabled = False
                                      available.Text = If(WpfRuntime.IsWpf, "Checking published version...", "Checking version and publisher signature...")
                                      Try
                                          Dim result = Await WorkforceUpdates.CheckAsync()
                                          If Not IsDisposed Then available.Text = result
                                      Catch ex As Exception
                                          If Not IsDisposed Then available.Text = "Unable to check for updates. Contact IT if the issue persists."
                                      Finally
                                          If Not IsDisposed Then checkButton.Enabled = True
                                      End Try
                                  End Sub
        AddHandler logButton.Click, Sub()
                                       Try
                                           ' For WPF the log sits under the local application data
                                           ' folder; otherwise it sits under
                                           ' WorkforceUpdates.LocalRoot. The file is named
                                           ' Update.log in both cases.
                                           Dim log As String = Path.Combine(If(WpfRuntime.IsWpf,
                                                                         Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TALRENO", "WorkforceAutoUpdate"),
                                                                         WorkforceUpdates.LocalRoot),
                                                                          "Update.log")
                                           ' A missing file and any launch failure end in the same
                                           ' error box.
                                           If Not File.Exists(log) Then Throw New FileNotFoundException("No update log exists yet.")
                                           ' The path is quoted so that folders containing spaces
                                           ' reach the editor as one argument.
                                           Process.Start(New ProcessStartInfo("notepad.exe", $"""{log}""") With {.UseShellExecute = True})
                                       Catch
                                           UiKit.ErrorBox(New Exception("No update log is available, or it could not be opened."))
                                       End Try
                                   End Sub

        ' Added last so the explanatory text sits below the result area.
        Dim summary = UiKit.Label("Automatic updates are checked before sign-in. Save your work and reopen Workforce to install an available update. If the service is unavailable, the installed version remains available. Contact IT for assistance.", 10, False, UiKit.Muted)
        summary.AutoSize = False
        summary.Size = New Size(740, 85)
        summary.Padding = New Padding(10)
        root.Controls.Add(summary)
        Controls.Add(root)
    End Sub
End Class
