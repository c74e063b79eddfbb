Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization

Friend NotInheritable Class MailRelaySettings
    ''' <summary>
    ''' Serializes Load and the file-replacing part of Save within this process, so a load never
    ''' interleaves with a write of the same settings file.
    ''' </summary>
    Private Shared ReadOnly Gate As New Object()
    ''' <summary>
    ''' The settings file sits in the same directory as the local database file.
    ''' </summary>
    Private Shared ReadOnly SettingsPath As String = Path.Combine(Path.GetDirectoryName(Database.LocalDbFile), "mail-relay.json")

    ''' <summary>
    ''' These defaults leave Host empty and Enabled False, so a fresh instance cannot send until a
    ''' host is configured. Empty Cipher, Nonce, Tag and WrappedKey mean no stored secret.
    ''' </summary>
    Public Sub New()
        Host = ""
        Port = 587
        Sender = "noreply@agency.example"
        DisplayName = "TALRENO Workforce"
        Domain = "agency.example"
        Authentication = "Username / password"
        Username = "noreply@agency.example"
        WrappedKey = ""
        Cipher = ""
        Nonce = ""
        Tag = ""
        Password = ""
    End Sub

    Public Property Enabled As Boolean
    Public Property Host As String
    Public Property Port As Integer
    Public Property Sender As String
    Public Property DisplayName As String
    Public Property Domain As String
    Public Property Authentication As String
    Public Property Username As String
    ''' <summary>
    ''' WrappedKey, Cipher, Nonce and Tag hold the Base64 encrypted password written by Save and
    ''' read back by Load. All four are empty when no password is stored.
    ''' </summary>
    Public Property WrappedKey As String
    Public Property Cipher As String
    Public Property Nonce As String
    Public Property Tag As String
    ''' <summary>
    ''' Excluded from JSON, so the plaintext password exists only in memory. Load fills it after
    ''' decryption, or the caller sets it before Save.
    ''' </summary>
    <JsonIgnore>
    Public Property Password As String

    ''' <summary>
    ''' A missing variable becomes an empty string, so callers compare against "" rather than
    ''' Nothing.
    ''' </summary>
    Private Shared Function Env(key As String) As String
        Return If(Environment.GetEnvironmentVariable("TALRENO_SCHEDULE_MAIL_" & key), "").Trim()
    End Function

    Friend Shared Function Load() As MailRelaySettings
        SyncLock Gate
            ' With no settings file, environment variables seed the settings. Without a HOST
            ' variable the plain defaults come back, still disabled.
            If Not File.Exists(SettingsPath) Then
                Dim fromEnvironment = New MailRelaySettings()
                If Env("HOST") <> "" Then
                    fromEnvironment.Host = Env("HOST")
                    ' Sender and Domain are overwritten even when their variables are unset, which
                    ' leaves them empty and keeps Enabled False.
                    fromEnvironment.Sender = Env("FROM")
                    fromEnvironment.Domain = Env("DOMAIN")
                    fromEnvironment.Authentication = If(Env("WINDOWS_AUTH") = "1", "Windows integrated", "Relay / no login")
                    fromEnvironment.Enabled = fromEnvironment.Sender <> "" AndAlso fromEnvironment.Domain <> ""
                    If Env("PORT") <> "" Then
                        Dim p As Integer
                        ' An unparsable PORT becomes 0, which Validate later rejects as out of
                        ' range.
                        If Not Integer.TryParse(Env("PORT"), p) Then p = 0
                        fromEnvironment.Port = p
                    End If
                End If
                Return fromEnvironment
            End If
            Dim settings = JsonSerializer.Deserialize(Of MailRelaySettings)(File.ReadAllText(SettingsPath))
            ' A file containing the JSON literal null deserializes to Nothing and is treated as
            ' unreadable rather than replaced with defaults.
            If settings Is Nothing Then Throw New InvalidDataException("Email settings are unreadable.")
            ' An empty Cipher means no password was saved, and Password stays empty.
            If settings.Cipher <> "" Then
                Dim key = WindowsVaultKey.Unwrap(Convert.FromBase64String(settings.WrappedKey))
                Dim cipherBytes = Convert.FromBase64String(settings.Cipher)
                ' AES-GCM output has the same length as its input, so the plaintext buffer is
                ' sized from the ciphertext.
                Dim passwordBytes(cipherBytes.Length - 1) As Byte
                Try
                    Using aes As New AesGcm(key, 16)
                        ' An altered ciphertext, nonce or tag makes Decrypt throw, so loading
                        ' fails instead of yielding a wrong password.
                        aes.Decrypt(Convert.FromBase64String(settings.Nonce), cipherBytes, Convert.FromBase64String(settings.Tag), passwordBytes)
                    End Using
                    settings.Password = Encoding.UTF8.GetString(passwordBytes)
                Finally
                    ' Runs whether or not decryption succeeds, clearing the raw key and plaintext
                    ' bytes. The decoded Password string itself is not cleared.
                    CryptographicOperations.ZeroMemory(key)
                    CryptographicOperations.ZeroMemory(passwordBytes)
                End Try
            End If
            Return settings
        End SyncLock
    End Function

    ''' <summary>
    ''' Requires both the exact, case-sensitive role "Administrator" and a true result from
    ''' StoreAuth.SessionIsCurrent. Either failing throws.
    ''' </summary>
    Friend Shared Sub DemandAdmin(s As UserSession)
        If s.Role <> "Administrator" OrElse Not StoreAuth.SessionIsCurrent(s) Then
            Throw New UnauthorizedAccessException("Administrator access required.")
        End If
    End Sub

    Friend Sub Validate()
        If String.IsNullOrWhiteSpace(Host) OrElse Uri.CheckHostName(Host) = UriHostNameType.Unknown Then
            Throw New ArgumentException("Enter the SMTP server hostname or IP address (not a URL).")
        End If
        If Port < 1 OrElse Port > 65535 Then Throw New ArgumentException("Enter a valid SMTP port.")
        ' SmtpClient only upgrades with STARTTLS when EnableSsl is set in Send, so 465 is rejected
        ' outright.
        If Port = 465 Then Throw New ArgumentException("Port 465 uses implicit TLS, which this SMTP client does not support. Use your server's STARTTLS port, typically 587 or 25.")
        ' The sender must itself pass AllowedAddress, so it has to be a bare address in Domain.
        If String.IsNullOrWhiteSpace(Domain) OrElse Not AllowedAddress(Sender) Then
            Throw New ArgumentException("Sender address must use the approved recipient domain.")
        End If
        If Not {"Username / password", "Windows integrated", "Relay / no login"}.Contains(Authentication) Then Throw New ArgumentException("Select a supported authentication mode.")
        ' Only username/password mode needs credentials here. Windows integrated and relay modes
        ' carry none.
        If Authentication = "Username / password" AndAlso (String.IsNullOrWhiteSpace(Username) OrElse String.IsNullOrEmpty(Password)) Then
            Throw New ArgumentException("Enter the SMTP username and password.")
        End If
    End Sub

    Friend Function AllowedAddress(address As String) As Boolean
        Try
            Dim parsed = New MailAddress(address)
            Return String.Equals(parsed.Address, address, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(parsed.Host, Domain, StringComparison.OrdinalIgnoreCase)
        Catch formatError As FormatException
            Return False
        Catch argumentError As ArgumentException
            Return False
        End Try
    End Function

    Friend Sub Save(s As UserSession)
        DemandAdmin(s)
        ' A disabled, hostless configuration may be saved without validation so the settings can
        ' be cleared. Anything else must validate first.
        If Enabled OrElse Host <> "" Then Validate()
        ' Old encrypted values are always discarded, so saving without a fresh Password leaves no
        ' stored password.
        WrappedKey = "" : Cipher = "" : Nonce = "" : Tag = ""
        If Authentication = "Username / password" AndAlso Password <> "" Then
            ' Each save uses a fresh 256-bit key and 96-bit nonce. The key is never written
            ' directly, only the form returned by WindowsVaultKey.Wrap.
            Dim key = RandomNumberGenerator.GetBytes(32)
            Dim nonceBytes = RandomNumberGenerator.GetBytes(12)
            Dim passwordBytes = Encoding.UTF8.GetBytes(Password)
            Dim cipherBytes(passwordBytes.Length - 1) As Byte
            Dim tagBytes(15) As Byte
            Try
                Using aes As New AesGcm(key, 16)
                    aes.Encrypt(nonceBytes, passwordBytes, cipherBytes, tagBytes)
                End Using
                WrappedKey = Convert.ToBase64String(WindowsVaultKey.Wrap(key, ""))
                Cipher = Convert.ToBase64String(cipherBytes)
                Nonce = Convert.ToBase64String(nonceBytes)
                Tag = Convert.ToBase64String(tagBytes)
            Finally
                CryptographicOperations.ZeroMemory(key)
                CryptographicOperations.ZeroMemory(passwordBytes)
            End Try
        End If
        SyncLock Gate
            Directory.CreateDirectory(Path.GetDirectoryName(SettingsPath))
            ' Writes to a uniquely named temporary file, then moves it over the target, so an
            ' interrupted write cannot leave a half-written settings file.
            Dim temporary = SettingsPath & "." & Guid.NewGuid().ToString("N") & ".tmp"
            Try
                File.WriteAllText(temporary, JsonSerializer.Serialize(Me))
                If File.Exists(SettingsPath) Then File.Replace(temporary, SettingsPath, Nothing) Else File.Move(temporary, SettingsPath)
            Finally
                ' Removes the temporary file only when the move did not happen.
                If File.Exists(temporary) Then File.Delete(temporary)
            End Try
        End SyncLock
        ' The audit row is written only after the file move succeeded. A failed write throws
        ' before auditing.
        Using scope = Database.OpenScope()
            Database.Audit(scope.Connection, s.Id, "ConfigureEmailRelay", "Settings", "SMTP", "Workstation SMTP settings updated; password excluded.", "", "")
        End Using
    End Sub

    Friend Sub Send(recipient As String, subject As String, body As String, Optional scheduleAttachment As Boolean = False, Optional scheduleSnapshot As String = "", Optional schedulePdfBytes As Byte() = Nothing)
        ' Training mode blocks delivery before any validation or network work.
        If TrainingWorkspace.Active Then Throw New InvalidOperationException("Email delivery is disabled in Training Demo.")
        ' Settings are revalidated on every send, so hand-edited or environment-seeded settings
        ' are checked too.
        Validate()
        If Not AllowedAddress(recipient) Then Throw New ArgumentException("Recipient must use the approved work email domain.")
        Using smtp = New SmtpClient(Host, Port)
            smtp.EnableSsl = True
            ' 15000 ms gives each synchronous send a 15-second limit.
            smtp.Timeout = 15000
            smtp.DeliveryMethod = SmtpDeliveryMethod.Network
            ' Relay mode leaves UseDefaultCredentials off and Credentials unset, so the client
            ' sends without authenticating.
            smtp.UseDefaultCredentials = Authentication = "Windows integrated"
            If Authentication = "Username / password" Then smtp.Credentials = New NetworkCredential(Username, Password)
            Using message = New MailMessage(New MailAddress(Sender, DisplayName), New MailAddress(recipient))
                message.Subject = subject
                message.Body = body
                message.BodyEncoding = Encoding.UTF8
                message.SubjectEncoding = Encoding.UTF8
                ' Ready-made PDF bytes take precedence. Otherwise, when requested, a PDF is
                ' generated from scheduleSnapshot, or from body when no snapshot was given.
                If schedulePdfBytes IsNot Nothing Then
                    message.Attachments.Add(New Attachment(New MemoryStream(schedulePdfBytes), "TALRENO-Published-Schedule.pdf", "application/pdf"))
                ElseIf scheduleAttachment Then
                    message.Attachments.Add(New Attachment(New MemoryStream(SchedulePdf.Create(If(scheduleSnapshot = "", body, scheduleSnapshot))), "TALRENO-Published-Schedule.pdf", "application/pdf"))
                End If
                ' Disposing the message also disposes its attachments and their memory streams.
                smtp.Send(message)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds one line per exception for up to five messages, outermost first. An SmtpException
    ''' with status MailboxUnavailable wrapping a SocketException with TimedOut yields "SMTP
    ''' MailboxUnavailable: ..." followed by "Network TimedOut: ...".
    ''' </summary>
    Friend Function Diagnostic(ex As Exception) As String
        Dim parts = New List(Of String)()
        Dim current = ex
        While current IsNot Nothing AndAlso parts.Count < 5
            Dim text = current.Message
            ' Strips the password from any server or library message. The emptiness check is
            ' required because String.Replace throws on an empty search string.
            If Not String.IsNullOrEmpty(Password) Then text = text.Replace(Password, "[redacted]")
            If TypeOf current Is SmtpException Then text = "SMTP " & CType(current, SmtpException).StatusCode.ToString() & ": " & text
            If TypeOf current Is System.Net.Sockets.SocketException Then text = "Network " & CType(current, System.Net.Sockets.SocketException).SocketErrorCode.ToString() & ": " & text
            parts.Add(text)
            current = current.InnerException
        End While
        Return String.Join(Environment.NewLine, parts)
    End Function
End Class

''' <summary>
''' Strings default to empty and lists to new empty lists, so no property is Nothing after
''' construction.
''' </summary>
Public NotInheritable Class MailRosterSnapshot
    Public Property FirstDay As String = ""
    Public Property LastDay As String = ""
    Public Property Name As String = ""
    Public Property DSN As String = ""
    Public Property Unit As String = ""
    Public Property GroupName As String = ""
    Public Property Division As String = ""
    Public Property Shifts As New List(Of MailRosterShift)
    Public Property Blocks As New List(Of MailRosterBlock)
    Public Property Notices As New List(Of MailRosterNotice)
End Class

Public NotInheritable Class MailRosterShift
    Public Property StartAt As String = ""
    Public Property EndAt As String = ""
End Class

Public NotInheritable Class MailRosterBlock
    Public Property Day As String = ""
    Public Property Category As String = ""
    Public Property RosterStatus As Boolean
End Class

Public NotInheritable Class MailRosterNotice
    Public Property Day As String = ""
    Public Property Title As String = ""
    Public Property ColorHex As String = ""
End Class
