''' <summary>The program's own code running through the stand-ins for the Windows hosts.</summary>
Public Class StandInTests
    ''' <summary>
    ''' Wraps a 32-byte secret, checks that it unwraps, then points XDG_CONFIG_HOME at a second
    ''' folder, so the same blob meets a key that did not wrap it and Unwrap must throw.
    ''' </summary>
    <Fact>
    Public Sub VaultKeyRoundTripsAndIsRefusedUnderAnotherUsersKey()
        Dim keys = IO.Path.Combine(IO.Path.GetTempPath(), "belvorix-tests", Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", keys & "-a")
        ' The text is exactly 32 ASCII characters, so the secret is 32 bytes.
        Dim secret = Text.Encoding.UTF8.GetBytes("thirty-two bytes of vault key!!!")
        Dim wrapped = WindowsVaultKey.Wrap(secret, "")
        ' Only the last 32 bytes of the wrapped blob are compared, so this shows the secret does
        ' not sit there in plain form.
        Assert.NotEqual(secret, wrapped.Skip(wrapped.Length - secret.Length).ToArray())
        Assert.Equal(secret, WindowsVaultKey.Unwrap(wrapped))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", keys & "-b")
        Assert.Throws(Of Security.Cryptography.CryptographicException)(Function() WindowsVaultKey.Unwrap(wrapped))
    End Sub

    <Fact>
    Public Sub PdfPageRendersAtThePagesProportions()
        ' The page is 612 by 792 points, US Letter. DialogWatch records any dialog the viewer
        ' raises, and the test ends by requiring that none appeared.
        Using watch As New DialogWatch(), host As New Form With {.Size = New Size(900, 900)}, viewer As New PersonnelPdfViewer(TestPdf(612, 792))
            host.Controls.Add(viewer)
            host.Show()
            ' Single fails if the viewer gains or loses a picture box inside its panels.
            Dim picture = viewer.Controls.OfType(Of Panel)().SelectMany(Function(p) p.Controls.OfType(Of PictureBox)()).Single()
            Dim waited = System.Diagnostics.Stopwatch.StartNew()
            ' The render completes later, so the message loop is pumped until the image is set or
            ' 20 seconds pass.
            While picture.Image Is Nothing AndAlso waited.ElapsedMilliseconds < 20000
                Application.DoEvents()
            End While
            Assert.NotNull(picture.Image)
            ' The page is rendered 1600 pixels wide and the height keeps the page's ratio: 792 ×
            ' 1600 / 612 ≈ 2070.6, which comes out as 2070.
            Assert.Equal(New Size(1600, 2070), picture.Image.Size)
            Assert.Empty(watch.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub SharedRecordsPublishEachChangeAndHoldThePersonnelVault()
        Try
            Dim admin = TestDatabase.SharedRecordsAdministrator()
            Assert.True(NetworkSync.Enabled)
            Dim emp = TestDatabase.AddEmployee(admin, "301", "Blake", "Rivera")
            ' With pooling off, disposing this read-only connection releases the shared file at
            ' once instead of leaving it held open by a pool.
            Using copy As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & IO.Path.GetFullPath(NetworkSync.SharedFile) & ";Mode=ReadOnly;Pooling=False")
                copy.Open()
                ' The employee just added through the store must already be in the shared file,
                ' with no explicit sync call.
                Assert.Equal(1L, Database.Scalar(copy, "SELECT COUNT(*) FROM Employees WHERE DSN='301'"))
            End Using
            ' When the vault does not open, the assertion message is the protection status text.
            Assert.True(PersonnelFiles.TryAutomaticVault(admin), PersonnelFiles.ProtectionStatus())
            Dim source = IO.Path.Combine(TestDatabase.NewFolder(), "contract.txt")
            IO.File.WriteAllText(source, "Signed employment contract")
            PersonnelFiles.Upload(admin, emp, source, "Employment")
            Dim listed = PersonnelFiles.List(admin, emp).Rows(0)
            Assert.Equal("contract.txt", listed("Document"))
            Assert.Equal(IO.File.ReadAllBytes(source), PersonnelFiles.OpenDocument(admin, emp, CStr(listed("Id"))))
            Dim stored = IO.Directory.GetFiles(IO.Path.Combine(NetworkSync.ShareFolder, "Personnel Vault"), "*.talreno-document").Single()
            ' The stored vault file must not contain the plain text of the upload.
            Assert.DoesNotContain("Signed", IO.File.ReadAllText(stored))
        Finally
            ' Restores the current directory and NetworkSync's static fields so later tests do not
            ' start inside shared records.
            TestDatabase.LeaveSharedRecords()
        End Try
    End Sub

    <Fact>
    Public Sub TestScheduleAndWelcomeMailReachTheLocalRelay()
        Dim admin = TestDatabase.Administrator()
        ' Picks a port from 20000 to 39999, random so that separate runs are less likely to
        ' collide.
        Dim port = 20000 + New Random().Next(20000)
        Dim folder = TestDatabase.NewFolder()
        Dim arguments = String.Format("""{0}"" {1} ""{2}""", RepositoryFile("stubs/smtp/start.sh"), port, folder)
        Dim start = System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo("bash", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The start script prints the relay's process id, which the Finally block uses to stop it.
        Dim server = CInt(start.StandardOutput.ReadToEnd().Trim())
        Try
            Dim relay As New MailRelaySettings With {.Enabled = True, .Host = "localhost", .Port = port, .Authentication = "Relay / no login"}
            relay.Save(admin)
            MailRelaySettings.Load().Send("blake.rivera@agency.example", "Relay check", "Test message from Workforce")
            ' Messages arrive as files under mail/new in the given folder, and Single expects only
            ' the relay check so far.
            Dim received = IO.File.ReadAllText(IO.Directory.GetFiles(IO.Path.Combine(folder, "mail", "new")).Single())
            Assert.Contains("Subject: Relay check", received)
            Assert.Contains("blake.rivera@agency.example", received)
            ' A published schedule leaves the outbox as the shell drains it, with the roster PDF.
            Dim emp = TestDatabase.AddEmployee(admin, "402", "Blake", "Rivera", email:="blake.rivera@agency.example")
            ' The shift goes on the first day of the current pay period, and the whole period is
            ' then published.
            Dim period = StoreTime.PeriodForDate(Date.Today)
            Dim first = Date.ParseExact(CStr(period("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            WorkforceStore.SaveShiftBatch(admin, 0, emp, {first}, "0600", "1800", "Patrol Day", "", "Auto")
            WorkforceStore.Publish(admin, first, Date.ParseExact(CStr(period("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
            ' Mail waits 20 minutes after publishing; the entry is made older instead of waiting.
            Using scope = Database.OpenScope()
                ' CreatedUtc is stored as round-trip ISO text, and one hour back is past the
                ' 20-minute wait.
                Database.Execute(scope.Connection, "UPDATE ScheduleMailOutbox SET CreatedUtc=@t", "@t", Date.UtcNow.AddHours(-1).ToString("o"))
            End Using
            Assert.Equal("Workforce email accepted by relay.", ScheduleMail.DeliverOne(admin))
            Assert.Contains(IO.Directory.GetFiles(IO.Path.Combine(folder, "mail", "new")).Select(AddressOf IO.File.ReadAllText), Function(m) m.Contains("application/pdf"))
            Assert.Contains(ScheduleMail.StatusRows(admin).AsEnumerable(), Function(r) CStr(r("Status")) = "Sent")
            ' A provisioned login is switched on once its welcome mail is accepted.
            AccountProvisioning.Provision(admin, emp)
            Assert.Equal("Welcome email accepted for blake.rivera.", AccountProvisioning.DeliverNext(admin))
            Assert.Contains(IO.Directory.GetFiles(IO.Path.Combine(folder, "mail", "new")).Select(AddressOf IO.File.ReadAllText), Function(m) m.Contains("Subject: Welcome to TALRENO Workforce"))
        Finally
            ' Stops the relay even when an assertion above failed.
            System.Diagnostics.Process.GetProcessById(server).Kill()
        End Try
    End Sub

    ''' <summary>A file of the repository, found upward from the test folder.</summary>
    Private Shared Function RepositoryFile(relative As String) As String
        Dim folder = AppContext.BaseDirectory
        ' Climbs one folder per pass. Past the root, GetDirectoryName returns Nothing, and
        ' Path.Combine then throws, which ends the search.
        While Not IO.File.Exists(IO.Path.Combine(folder, relative))
            folder = IO.Path.GetDirectoryName(folder.TrimEnd(IO.Path.DirectorySeparatorChar))
        End While
        Return IO.Path.Combine(folder, relative)
    End Function

    ''' <summary>A one-page PDF of the given size in points, with a line of text.</summary>
    Private Shared Function TestPdf(width As Integer, height As Integer) As Byte()
        Dim content = "BT /F1 24 Tf 72 700 Td (Personnel record) Tj ET"
        Dim objects = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            $"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {width} {height}] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
            $"<< /Length {content.Length} >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
        Dim pdf As New Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i = 0 To objects.Length - 1
            ' Each object's start offset is needed for the xref table; the character count equals
            ' the byte offset because the text is ASCII.
            offsets.Add(pdf.Length)
            pdf.Append($"{i + 1} 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = pdf.Length
        ' The table has one entry per object plus entry 0, the free-list head, hence objects + 1.
        pdf.Append($"xref" & vbLf & $"0 {objects.Length + 1}" & vbLf & "0000000000 65535 f " & vbLf)
        ' Each entry is a 10-digit offset, a space, a 5-digit generation, a space, n, a space and
        ' a newline: the fixed 20 bytes a PDF reader expects.
        For Each offset In offsets : pdf.Append(offset.ToString("0000000000") & " 00000 n " & vbLf) : Next
        pdf.Append($"trailer << /Size {objects.Length + 1} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
        Return Text.Encoding.ASCII.GetBytes(pdf.ToString())
    End Function
End Class
