Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates

''' <summary>The personnel record form as the Employees page opens it, on shared records with the vault.</summary>
Public Class PersonnelTests
    <Fact>
    Public Sub RecordOpensWithTheVaultAndSavesARosterChange()
        ' Each use of SharedRecordsAdministrator is paired with LeaveSharedRecords in Finally.
        ' That way a failing assertion cannot leave the shared-records setup in place for later
        ' tests.
        Try
            Dim admin = TestDatabase.SharedRecordsAdministrator()
            Dim emp = TestDatabase.AddEmployee(admin, "601", "Dana", "Whitfield")
            ' The watch closes any dialog the form raises and records its text. So an error box on
            ' load or save shows up in Seen instead of blocking the test.
            Using watch As New DialogWatch(), record As New PersonnelRecordForm(admin, emp)
                record.Show()
                ' DoEvents runs the messages queued by Show, so the form's load work is done
                ' before the editors are read.
                Application.DoEvents()
                ' The private editors field maps field names such as FirstName, Squad and Phone to
                ' their text boxes. It is read through reflection.
                Dim editors = CType(GetType(PersonnelRecordForm).GetField("editors", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(record), Dictionary(Of String, TextBox))
                Assert.Equal("Dana", editors("FirstName").Text)
                editors("Squad").Text = "Bravo"
                editors("Phone").Text = "555-0199"
                ' Clicking the private save button runs the same path as a user's click. An empty
                ' Seen then means the save raised no dialog.
                CType(GetType(PersonnelRecordForm).GetField("saveButton", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(record), Button).PerformClick()
                Assert.Empty(watch.Seen)
            End Using
            ' The values are read back from the store after the form is disposed. This proves they
            ' were saved, not merely held in the text boxes.
            Dim saved = PersonnelFiles.LoadRecord(admin, emp)
            Assert.Equal("Bravo", saved("Squad"))
            Assert.Equal("555-0199", saved("Phone"))
            Assert.Contains(PersonnelFiles.History(admin, emp).AsEnumerable(), Function(r) CStr(r("Action")) = "PersonnelRosterUpdate")
        Finally
            TestDatabase.LeaveSharedRecords()
        End Try
    End Sub

    <Fact>
    Public Sub RecordWithoutTheSharedVaultShowsWhyAndSavesNothing()
        ' With a plain administrator and no shared records, the form must say why storage is
        ' unavailable and keep Save disabled.
        Dim admin = TestDatabase.Administrator()
        Dim emp = TestDatabase.AddEmployee(admin, "602", "Lee", "Park")
        Using watch As New DialogWatch(), record As New PersonnelRecordForm(admin, emp)
            record.Show()
            Application.DoEvents()
            Dim status = CType(GetType(PersonnelRecordForm).GetField("status", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(record), Label)
            Assert.StartsWith("Protected storage unavailable", status.Text)
            Assert.False(CType(GetType(PersonnelRecordForm).GetField("saveButton", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(record), Button).Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub OnboardingItemsFollowTheirRightsAndTheFinalReviewWaitsForTheRest()
        Try
            Dim admin = TestDatabase.SharedRecordsAdministrator()
            Dim emp = TestDatabase.AddEmployee(admin, "603", "Rae", "Moss")
            ' The vault must open before items whose values go into the sealed profile can be
            ' saved.
            Assert.True(PersonnelFiles.TryAutomaticVault(admin))
            ' item rereads the rows on every call. Each Save therefore passes the current template
            ' and response revisions, even after earlier saves have moved them.
            Dim item = Function(key As String) OnboardingStore.Read(admin, emp).AsEnumerable().Single(Function(r) CStr(r("Id")) = key)
            Dim save = Sub(key As String, state As String, detail As String)
                           Dim r = item(key)
                           OnboardingStore.Save(admin, emp, key, CInt(r("TemplateRevision")), CInt(r("ResponseRevision")), state, detail, "")
                       End Sub
            ' The start date goes to the sealed profile, the drug screen site stays on the item.
            save("v71-startdate", "Complete", "02-01-2026")
            save("v71-drugsite", "Complete", "Clinton, MO")
            ' The start date typed month-day-year is stored in the profile as year-month-day. The
            ' drug screen site stays only in the item's Detail.
            Assert.Equal("2026-02-01", PersonnelFiles.LoadRecord(admin, emp)("EmploymentStartDate"))
            Assert.Equal("Clinton, MO", item("v71-drugsite")("Detail"))
            ' Completing the FTO shift item needs a detail (ArgumentException). The review cannot
            ' be completed while other items are open (InvalidOperationException), and it can
            ' never be marked "Not applicable" (ArgumentException).
            Assert.Throws(Of ArgumentException)(Sub() save("v71-ftoshift", "Complete", ""))
            Assert.Throws(Of InvalidOperationException)(Sub() save("review", "Complete", ""))
            Assert.Throws(Of ArgumentException)(Sub() save("review", "Not applicable", ""))
            ' ToArray takes the list before the loop starts saving. Every item other than the
            ' review that is not yet Complete becomes "Not applicable", which frees the review to
            ' be completed.
            For Each r In OnboardingStore.Read(admin, emp).AsEnumerable().Where(Function(x) CStr(x("Id")) <> "review" AndAlso CStr(x("State")) <> "Complete").ToArray()
                save(CStr(r("Id")), "Not applicable", "")
            Next
            save("review", "Complete", "")
            Assert.Equal("Complete", item("review")("State"))
            ' HR edits items and pay; only an administrator or command closes the review; payroll edits none.
            Dim hr = TestDatabase.SignIn(admin, "hr.one", "HR")
            Assert.True(OnboardingStore.CanEdit(hr, "seed-007"))
            Assert.False(OnboardingStore.CanEdit(hr, "review"))
            Assert.False(OnboardingStore.CanEdit(TestDatabase.SignIn(admin, "pay.one", "Payroll"), "seed-007"))
        Finally
            TestDatabase.LeaveSharedRecords()
        End Try
    End Sub

    <Fact>
    Public Sub RotatedPhotoIsSavedTurned()
        ' Red on the left, blue on the right; turned a quarter clockwise, red is on top.
        Dim picture = IO.Path.Combine(TestDatabase.NewFolder(), "photo.png")
        ' The 200×100 picture is red in columns 0–99 and blue in columns 100–199.
        Using wide As New Bitmap(200, 100), paint = Graphics.FromImage(wide)
            paint.Clear(Color.Red) : paint.FillRectangle(Brushes.Blue, 100, 0, 100, 100)
            wide.Save(picture, ImageFormat.Png)
        End Using
        Using editor As New PersonnelPhotoEditor(picture)
            editor.Show()
            DialogWatch.Click(editor, "Rotate 90°")
            ' After one rotation, the private source bitmap measures 100×200, because width and
            ' height have swapped.
            Assert.Equal(New Size(100, 200), CType(GetType(PersonnelPhotoEditor).GetField("source", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(editor), Bitmap).Size)
            DialogWatch.Click(editor, "Use profile photo")
            ' Result holds the encoded bytes of the saved photo, which is larger than the source.
            ' The point (400,100) near the top must be red and the point (100,450) lower down must
            ' be blue, as a clockwise quarter turn puts the left half on top.
            Using saved As New Bitmap(New IO.MemoryStream(editor.Result))
                Assert.True(saved.GetPixel(400, 100).R > 200 AndAlso saved.GetPixel(400, 100).B < 60)
                Assert.True(saved.GetPixel(100, 450).B > 200 AndAlso saved.GetPixel(100, 450).R < 60)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LegacyCertificateWrapsAndUnwrapsAKey()
        Try
            Dim admin = TestDatabase.SharedRecordsAdministrator()
            ' A dedicated RSA key-encipherment certificate made by openssl, put with its key into
            ' this user's store by Mono's certmgr.
            Dim work = TestDatabase.NewFolder()
            ' The commands run in a fresh folder. They make a self-signed RSA certificate limited
            ' to key encipherment, export it with its key as PKCS#12 using SHA1 and 3DES, then add
            ' the certificate and import its key into the user's "My" store.
            For Each line In {"openssl req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 30 -subj /CN=Personnel-legacy-key -addext keyUsage=critical,keyEncipherment",
                                 "openssl pkcs12 -export -in cert.pem -inkey key.pem -out key.pfx -passout pass:test -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1",
                                 "certmgr -add -c -p test My key.pfx", "certmgr -importKey -c -p test My key.pfx"}
                ' Each command splits at its first space into the program and its argument string.
                Dim parts = line.Split({" "c}, 2)
                Using tool = Process.Start(New ProcessStartInfo(parts(0), parts(1)) With {.WorkingDirectory = work, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
                    ' The error stream is read to its end before waiting, so the tool's error
                    ' output is drained while it runs.
                    tool.StandardError.ReadToEnd() : tool.WaitForExit()
                End Using
            Next
            Using cert As New X509Certificate2(IO.Path.Combine(work, "cert.pem"))
                ' Only the thumbprint is handed over, and the private key is found through the
                ' store. The test passes when configuring raises no exception.
                PersonnelFiles.ConfigureCertificate(admin, cert.Thumbprint)
            End Using
        Finally
            TestDatabase.LeaveSharedRecords()
        End Try
    End Sub

    ''' <summary>Opens the record, presses its "Storage setup" button with act answering the dialogs, and returns the dialogs closed unanswered.</summary>
    Private Shared Function StorageSetup(admin As UserSession, emp As Long, act As Action(Of Form)) As List(Of String)
        ' The watch is made before the form, so it is polling when "Storage setup" opens dialogs.
        ' Each dialog goes to act once. A dialog still open on a later tick is closed with Cancel
        ' and recorded, so the returned list holds the dialogs that act did not finish.
        Using watch As New DialogWatch With {.Act = act}, record As New PersonnelRecordForm(admin, emp)
            record.Show()
            Application.DoEvents()
            DialogWatch.Click(record, "Storage setup")
            Return watch.Seen
        End Using
    End Function

    <Fact>
    Public Sub StorageSetupRewrapsTheVaultKeyForAWindowsGroup()
        Try
            Dim admin = TestDatabase.SharedRecordsAdministrator()
            Dim emp = TestDatabase.AddEmployee(admin, "604", "Ira", "Voss")
            ' The vault's key files live in the "Personnel Vault" folder under the network share
            ' folder.
            Dim folder = IO.Path.Combine(NetworkSync.ShareFolder, "Personnel Vault")
            Dim setup = Sub(d As Form)
                            If TypeOf d Is PersonnelStorageForm Then
                                DialogWatch.Click(d, "Windows group access")
                            ElseIf d.Text = "Windows vault access" Then
                                ' The group's SID is typed into the dialog's only editable text
                                ' box before Continue is pressed.
                                DialogWatch.Find(Of TextBox)(d, Function(t) Not t.ReadOnly).Text = "S-1-5-21-1004336348-1177238915-682003330-1123"
                                DialogWatch.Click(d, "Continue")
                            End If
                        End Sub
            ' An empty list means every dialog was answered. The setup must also leave exactly one
            ' key backup file and write a PersonnelVaultWindowsAccess audit row.
            Assert.Empty(StorageSetup(admin, emp, setup))
            Assert.Single(IO.Directory.GetFiles(folder, "vault-windows-key-backup-*.bin"))
            Assert.Contains(StoreHR.AuditRows(admin).AsEnumerable(), Function(r) CStr(r("Action")) = "PersonnelVaultWindowsAccess")
            ' Locking the vault and reopening it automatically shows that the rewrapped key works
            ' for this Windows identity. ProtectionStatus supplies the failure message.
            PersonnelFiles.LockVault()
            Assert.True(PersonnelFiles.TryAutomaticVault(admin), PersonnelFiles.ProtectionStatus())
            Assert.Equal("Voss", PersonnelFiles.LoadRecord(admin, emp)("LastName"))
        Finally
            TestDatabase.LeaveSharedRecords()
        End Try
    End Sub

    <Fact>
    Public Sub StorageSetupUnlocksALegacyPassphraseVaultAndRefusesAWrongPassphrase()
        Try
            Dim admin = TestDatabase.SharedRecordsAdministrator()
            Dim emp = TestDatabase.AddEmployee(admin, "605", "Noa", "Reid")
            Assert.True(PersonnelFiles.TryAutomaticVault(admin))
            ' The key information of an older vault: 32 bytes of salt, then the verifier of the passphrase.
            Const phrase As String = "correct horse battery staple vault"
            Dim salt(31) As Byte
            RandomNumberGenerator.Fill(salt)
            ' The verifier is HMAC-SHA256 of a fixed label, keyed with a 32-byte PBKDF2-SHA256 key
            ' derived from the passphrase and salt over 600000 iterations. The file therefore
            ' holds 32 bytes of salt followed by the 32-byte verifier, 64 bytes in all.
            Dim verifier = HMACSHA256.HashData(Rfc2898DeriveBytes.Pbkdf2(phrase, salt, 600000, Security.Cryptography.HashAlgorithmName.SHA256, 32), Text.Encoding.UTF8.GetBytes("TALRENO personnel vault verification v2"))
            IO.File.WriteAllBytes(IO.Path.Combine(NetworkSync.ShareFolder, "Personnel Vault", "vault-key-info-v2.bin"), salt.Concat(verifier).ToArray())
            ' The wrong passphrase goes first and must leave an "Incorrect vault passphrase"
            ' dialog. The right one then unlocks the vault with no dialog left over.
            For Each attempt In {"a wrong passphrase for this vault", phrase}
                Dim unlock = Sub(d As Form)
                                 If Not TypeOf d Is PersonnelStorageForm Then Return
                                 ' The passphrase goes into the visible password box, because the
                                 ' form may hold other password boxes that are hidden.
                                 DialogWatch.Find(Of TextBox)(d, Function(t) t.UseSystemPasswordChar AndAlso t.Visible).Text = attempt
                                 DialogWatch.Click(d, "Unlock passphrase")
                             End Sub
                Dim seen = StorageSetup(admin, emp, unlock)
                If attempt = phrase Then Assert.Empty(seen) Else Assert.Contains(seen, Function(m) m.Contains("Incorrect vault passphrase"))
            Next
            ' A successful unlock must leave a PersonnelVaultUnlocked row in the audit log.
            Assert.Contains(StoreHR.AuditRows(admin).AsEnumerable(), Function(r) CStr(r("Action")) = "PersonnelVaultUnlocked")
        Finally
            TestDatabase.LeaveSharedRecords()
        End Try
    End Sub
End Class
