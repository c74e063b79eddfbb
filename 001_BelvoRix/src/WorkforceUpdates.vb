Imports System.IO
Imports System.Net.Http
Imports System.Reflection
Imports System.Xml

''' <summary>
''' Live WPF update source. WPF receives a fire-and-forget ClickOnce application link;
''' Framework Workforce can assess the same HTTPS release channel without updating or
''' launching WPF, while the existing PowerShell engine remains the ADS mutation path.
''' </summary>
Friend NotInheritable Class WorkforceUpdates
    ''' <summary>
    ''' Network share path used as the update channel outside WPF mode; Channel chooses between it
    ''' and WebRoot.
    ''' </summary>
    Friend Const LegacyChannel As String = "P:\Timesheet Records\Updates"
    Friend Const WebRoot As String = "https://workforce-updates.example/Workforce/"
    Friend Const InstallPage As String = WebRoot & "publish.html"
    ''' <summary>
    ''' The deployment manifest that CheckWebAsync fetches; the version on its root assemblyIdentity
    ''' is compared against RunningVersion.
    ''' </summary>
    Friend Const ManifestUrl As String =
        "https://workforce-updates.example/Workforce/Workforce%20WPF.application"

    ''' <summary>
    ''' Private constructor: the class exposes only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property Channel() As String
        Get
            Return If(WpfRuntime.IsWpf, WebRoot, LegacyChannel)
        End Get
    End Property

    ''' <summary>
    ''' Per-user folder under local application data where non-WPF installs must hold the PowerShell
    ''' launcher, publisher certificate and current.json.
    ''' </summary>
    Friend Shared ReadOnly Property LocalRoot() As String
        Get
            Return Path.Combine(Environment.GetFolderPath(
                                    Environment.SpecialFolder.LocalApplicationData),
                                "TALRENO", "WorkforceDeployment")
        End Get
    End Property

    ''' <summary>
    ''' In WPF mode, true only when the ClickOnce_IsNetworkDeployed environment variable equals
    ''' "true" in any casing. Otherwise all three deployment files must exist in LocalRoot, so a
    ''' partial copy counts as not installed.
    ''' </summary>
    Friend Shared ReadOnly Property Installed() As Boolean
        Get
            If WpfRuntime.IsWpf Then
                Return String.Equals(
                    Environment.GetEnvironmentVariable("ClickOnce_IsNetworkDeployed"),
                    "true", StringComparison.OrdinalIgnoreCase)
            End If
            Return File.Exists(Path.Combine(LocalRoot, "Workforce-Launcher.ps1")) AndAlso
                File.Exists(Path.Combine(LocalRoot, "publisher.cer")) AndAlso
                File.Exists(Path.Combine(LocalRoot, "current.json"))
        End Get
    End Property

    ''' <summary>
    ''' The version that update checks compare against. WPF uses the ClickOnce version when
    ''' installed and parsable, then the entry assembly's version. Every other case, including an
    ''' entry assembly with no version, falls back to the version of the assembly that contains this
    ''' class.
    ''' </summary>
    Friend Shared ReadOnly Property RunningVersion() As String
        Get
            If WpfRuntime.IsWpf Then
                Dim activeVersion As Version = Nothing
                If Installed AndAlso Version.TryParse(
                       Environment.GetEnvironmentVariable("ClickOnce_CurrentVersion"),
                       activeVersion) Then Return activeVersion.ToString()
                Dim entry = Assembly.GetEntryAssembly()
                If entry IsNot Nothing AndAlso entry.GetName().Version IsNot Nothing Then
                    Return entry.GetName().Version.ToString()
                End If
            End If
            Return GetType(WorkforceUpdates).Assembly.GetName().Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Returns a user-facing status message rather than throwing. Training mode stops everything.
    ''' WPF uses a registered check if there is one, or else the web manifest. The legacy path runs
    ''' the launcher script with -CheckOnly.
    ''' </summary>
    Friend Shared Async Function CheckAsync() As Task(Of String)
        If TrainingWorkspace.Active Then Return "Updates are disabled in training mode."
        If WpfRuntime.IsWpf Then
            If WpfRuntime.WpfUpdateCheck IsNot Nothing Then
                Return Await WpfRuntime.WpfUpdateCheck.Invoke()
            End If
            Return Await CheckWebAsync()
        End If
        If Not Installed Then Return "Automatic updates are not configured. Contact IT."

        Dim launcher = Path.Combine(LocalRoot, "Workforce-Launcher.ps1")
        ' PowerShell is taken by full path from the System folder rather than found through PATH.
        ' Output is redirected so the script's message can be returned, and no window is shown.
        Dim start As New ProcessStartInfo(Path.Combine(Environment.GetFolderPath(
                                              Environment.SpecialFolder.System),
                                          "WindowsPowerShell", "v1.0", "powershell.exe")) With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        ' The launcher path is quoted, so a path that contains spaces stays one argument.
        start.Arguments = "-NoProfile -NonInteractive -File """ & launcher & """ -CheckOnly"
        Return Await Task.Run(
            Function()
                ' Runs on a thread-pool thread because WaitForExit blocks for up to 30 seconds.
                Using checker = Process.Start(start)
                    If checker Is Nothing Then Return "Unable to start the update checker. The installed version is unchanged."
                    ' Both streams are drained asynchronously before the wait. If one redirected
                    ' pipe filled while nothing read it, the script could block and end only at
                    ' the timeout.
                    Dim output = checker.StandardOutput.ReadToEndAsync()
                    Dim errors = checker.StandardError.ReadToEndAsync()
                    If Not checker.WaitForExit(30000) Then
                        Try
                            ' A failure here, such as the process having just exited, is ignored
                            ' because the timeout message is returned either way.
                            checker.Kill()
                        Catch
                        End Try
                        Return "Update check timed out. The installed version is unchanged."
                    End If
                    Dim message = output.GetAwaiter().GetResult().Trim()
                    Dim stderrMessage = errors.GetAwaiter().GetResult().Trim()
                    ' Standard output takes priority over standard error; if both are empty, a
                    ' fixed fallback message is returned.
                    If message <> "" Then Return message
                    Return If(stderrMessage <> "", stderrMessage, "No update status was returned.")
                End Using
            End Function)
    End Function

    ''' <summary>
    ''' Every exception is caught at the end and reported as the service being unavailable. This
    ''' covers timeouts, non-success or redirect statuses, oversized bodies and malformed XML.
    ''' </summary>
    Private Shared Async Function CheckWebAsync() As Task(Of String)
        Try
            Using handler As New HttpClientHandler()
                ' The signed manifest must point to the exact HTTPS .application
                ' URI; protocol downgrade or an untrusted redirect is fail-closed.
                handler.AllowAutoRedirect = False
                Using client As New HttpClient(handler)
                    ' A 15-second timeout and a 1 MiB response cap bound the check; going past
                    ' either throws into the catch below.
                    client.Timeout = TimeSpan.FromSeconds(15)
                    client.MaxResponseContentBufferSize = 1024 * 1024
                    Dim xml = Await client.GetStringAsync(ManifestUrl)
                    ' Prohibiting DTDs and clearing the resolver stops the manifest from pulling
                    ' in external entities; the character cap matches the HTTP body cap.
                    Dim settings As New XmlReaderSettings() With {
                        .DtdProcessing = DtdProcessing.Prohibit,
                        .XmlResolver = Nothing,
                        .MaxCharactersInDocument = 1024 * 1024
                    }
                    Using reader As XmlReader = XmlReader.Create(New StringReader(xml), settings)
                        Dim document = XDocument.Load(reader)
                        Dim ns As XNamespace = "urn:schemas-microsoft-com:asm.v1"
                        ' The root must be the assembly element in the asm.v1 namespace. Anything
                        ' else, such as an HTML error page, returns here.
                        If document.Root Is Nothing OrElse document.Root.Name <> ns + "assembly" _
                           Then Return "The update server did not return a deployment manifest. Contact IT."
                        Dim identity = document.Root.Element(ns + "assemblyIdentity")
                        Dim releaseVersion As Version = Nothing
                        Dim installedVersion As Version = Nothing
                        If identity Is Nothing Then Return "The release version could not be read. Contact IT."
                        Dim versionAttribute = identity.Attribute("version")
                        ' Fails if the version attribute is missing or either version does not
                        ' parse, so no comparison is ever made on partial data.
                        If versionAttribute Is Nothing OrElse
                        Not Version.TryParse(versionAttribute.Value, releaseVersion) OrElse
                        Not Version.TryParse(RunningVersion, installedVersion) Then
                            Return "The release version could not be read. Contact IT."
                        End If
                        If releaseVersion > installedVersion Then
                            Return "Update available: " & releaseVersion.ToString() &
                                If(Installed,
                                   ". Save your work, close Workforce and reopen its installed Start menu shortcut to install the signed update.",
                                   ". Contact IT to enable automatic updates.")
                        End If
                        Return If(Installed,
                                  "Installed version is current. Automatic update checks run at launch.",
                                  "No newer version reported. This is a direct build; contact IT to enable automatic updates.")
                    End Using
                End Using
            End Using
        Catch
            Return "Update service unavailable or not yet published. Installed files are unchanged. Contact IT if the issue persists."
        End Try
    End Function
End Class
