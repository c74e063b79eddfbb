''' <summary>
''' One employee's personnel record: profile (roster and protected fields, photo), documents,
''' training register, equipment and published custom forms, onboarding and change history. On
''' open it loads the vault key for the session, offering PersonnelStorageForm when the key is not
''' available, and reads the record through PersonnelFiles.LoadRecord. Without the key only the
''' roster part is shown and nothing protected can be edited.
''' </summary>
Friend NotInheritable Class PersonnelRecordForm
    Inherits WorkforceForm

    ''' <summary>Protected fields that have their own panel, or that LoadRecord fills from the DSN.</summary>
    Private Shared ReadOnly PanelFields As String() = {"TrainingRecords", "AnnualCLEETarget", "ApprovedCLEETarget", "CustomFieldAnswers", "EquipmentRegister", "BadgeNumber", "RadioCallSign"}
    ''' <summary>
    ''' These names are read from the editors and trimmed on save, so each one needs a text box,
    ''' which BuildProfile creates. If a name also appeared among the protected editor fields,
    ''' editors.Add would throw on the duplicate key.
    ''' </summary>
    Private Shared ReadOnly RosterFields As String() = {"FirstName", "LastName", "Title", "Division", "Squad", "UnitNumber", "WorkEmail"}

    Private ReadOnly session As UserSession
    Private ReadOnly emp As Long
    Private ReadOnly tabs As New PersonnelRecordTabs With {.Dock = DockStyle.Fill}
    Private ReadOnly status As Label = UiKit.Label("", 9, True, UiKit.Muted)
    Private ReadOnly heading As Label = UiKit.Label("", 16, True, UiKit.Forest)
    ''' <summary>
    ''' Keyed by record column name and filled by NewEditor. LoadProfile copies record(key) into
    ''' each box, and SaveProfile reads the boxes back under the same keys.
    ''' </summary>
    Private ReadOnly editors As New Dictionary(Of String, TextBox)(StringComparer.Ordinal)
    ''' <summary>
    ''' The check box stands for whether a hire date exists. Unchecked is saved as an empty string
    ''' and loaded back as unchecked.
    ''' </summary>
    Private ReadOnly hireDate As New WorkforceDatePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy", .ShowCheckBox = True, .Width = 200}
    Private ReadOnly supervisor As ComboBox = UiKit.Combo(300)
    Private ReadOnly leaveDelegate As ComboBox = UiKit.Combo(300)
    Private ReadOnly photoBox As New PictureBox With {.Size = New Size(96, 96), .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = UiKit.Mint}
    Private ReadOnly saveButton As Button = UiKit.Button("Save record", True, 140)
    Private ReadOnly photoButton As Button = UiKit.Button("Change photo", False, 140)
    Private ReadOnly documents As DataGridView = UiKit.Table()
    Private ReadOnly history As DataGridView = UiKit.Table()
    Private ReadOnly training As New PersonnelTrainingPanel()
    Private ReadOnly custom As PersonnelCustomPanel
    Private ReadOnly onboarding As OnboardingPanel
    ''' <summary>
    ''' The row from the last LoadProfile. SaveProfile takes unedited protected values and both
    ''' update stamps from it, so it must be loaded before any save.
    ''' </summary>
    Private record As DataRow
    ''' <summary>
    ''' Holds either the loaded photo bytes or the ones ChangePhoto picked, and SaveProfile sends
    ''' whichever is current.
    ''' </summary>
    Private photo As Byte()
    ''' <summary>
    ''' unlocked mirrors an empty ProtectionStatus. loading stops MarkDirty while LoadProfile fills
    ''' controls, so only user edits set dirty.
    ''' </summary>
    Private unlocked, dirty, loading As Boolean

    Public Sub New(s As UserSession, employeeId As Long)
        session = s : emp = employeeId
        Text = "Personnel record" : StartPosition = FormStartPosition.CenterParent
        Size = New Size(1180, 820) : MinimumSize = New Size(900, 620) : BackColor = UiKit.Background : Font = UiKit.F(10)
        ' The Equipment tab hosts this panel. LoadProfile fills it with the answers and gear
        ' register, and SaveProfile serializes them back.
        custom = New PersonnelCustomPanel(s, employeeId, "")
        ' BeforeWrite lets onboarding proceed only when ProfileSaved allows it. AfterWrite reloads
        ' the whole profile, because onboarding writes change the protected record.
        onboarding = New OnboardingPanel(s, employeeId) With {
            .BeforeWrite = AddressOf ProfileSaved,
            .AfterWrite = Sub() LoadProfile()}
        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 112, .BackColor = Color.White, .Padding = New Padding(14, 8, 14, 8)}
        photoBox.Location = New Point(14, 8)
        heading.Location = New Point(122, 14) : status.Location = New Point(124, 52) : status.AutoSize = False : status.Size = New Size(900, 44)
        top.Controls.AddRange({photoBox, heading, status})
        tabs.TabPages.Add(Page("Profile", BuildProfile()))
        tabs.TabPages.Add(Page("Documents", BuildDocuments()))
        tabs.TabPages.Add(Page("Training", BuildTraining()))
        tabs.TabPages.Add(Page("Equipment", custom))
        tabs.TabPages.Add(Page("Onboarding", onboarding))
        tabs.TabPages.Add(Page("History", UiKit.TableCard(history)))
        custom.AttachTabs(tabs)
        ' The Fill control is added before the Top panel, so docking places the header first and
        ' the tabs take the space left below it.
        Controls.Add(tabs) : Controls.Add(top)
        ' The record is opened only once the form is shown, so the storage dialog in OpenRecord
        ' has a visible owner.
        AddHandler Shown, Sub() Guard(AddressOf OpenRecord)
        AddHandler tabs.SelectedIndexChanged, Sub()
                                                  ' History is queried again each time its tab is
                                                  ' selected, not when the record loads.
                                                  If tabs.SelectedTab IsNot Nothing AndAlso tabs.SelectedTab.Text = "History" Then Guard(Sub() UiKit.ConfigureAutoTable(history, PersonnelFiles.History(session, emp)))
                                              End Sub
    End Sub

    Private Shared Function Page(title As String, body As Control) As TabPage
        Dim tab As New TabPage(title) With {.BackColor = UiKit.Background}
        body.Dock = DockStyle.Fill
        tab.Controls.Add(body)
        Return tab
    End Function

    ''' <summary>
    ''' Runs an action and shows any exception in an error box instead of letting it escape the
    ''' event handler.
    ''' </summary>
    Private Shared Sub Guard(action As Action)
        Try
            action()
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Function BuildProfile() As Control
        Dim host As New Panel With {.BackColor = UiKit.Background}
        Dim bar = UiKit.Toolbar()
        Dim reload = UiKit.Button("Reload", False, 100)
        bar.Controls.AddRange({saveButton, photoButton, reload})
        AddHandler saveButton.Click, Sub() Guard(AddressOf SaveProfile)
        AddHandler photoButton.Click, Sub() Guard(AddressOf ChangePhoto)
        AddHandler reload.Click, Sub() Guard(AddressOf LoadProfile)
        ' Only administrators get the storage setup button. The leave delegate field further down
        ' uses the same role check.
        If session.Role = "Administrator" Then
            Dim storage = UiKit.Button("Storage setup", False, 140)
            bar.Controls.Add(storage)
            AddHandler storage.Click, Sub() Guard(AddressOf OpenStorageSetup)
        End If
        Dim fields As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Color.White, .Padding = New Padding(12)}
        fields.Controls.Add(Section("Roster"))
        For Each fieldName In RosterFields : fields.Controls.Add(Field(fieldName, NewEditor(fieldName))) : Next
        fields.Controls.Add(Field("Hire date", hireDate))
        fields.Controls.Add(Field("Supervisor", supervisor))
        If session.Role = "Administrator" Then fields.Controls.Add(Field("Leave request delegate", leaveDelegate))
        fields.Controls.Add(Section("Protected personnel details"))
        ' Except drops the fields owned by the Training and Equipment panels, and it also removes
        ' duplicate names. Each remaining protected field gets its own text box after the roster
        ' ones.
        For Each fieldName In PersonnelFiles.ProtectedFields.Except(PanelFields) : fields.Controls.Add(Field(fieldName, NewEditor(fieldName))) : Next
        ' DropDownList limits both combos to the bound choices, and any change of selection marks
        ' the profile dirty.
        For Each box In {supervisor, leaveDelegate} : box.DropDownStyle = ComboBoxStyle.DropDownList : AddHandler box.SelectedIndexChanged, AddressOf MarkDirty : Next
        AddHandler hireDate.ValueChanged, AddressOf MarkDirty
        host.Controls.Add(UiKit.TableCard(fields)) : host.Controls.Add(bar)
        Return host
    End Function

    Private Shared Function Section(title As String) As Control
        Dim label = UiKit.Label(title.ToUpperInvariant(), 10, True, UiKit.Forest)
        ' The fixed 1060 width makes the heading take a whole row in the flow panel, which starts
        ' a new line of fields.
        label.AutoSize = False : label.Size = New Size(1060, 30)
        Return label
    End Function

    Private Function NewEditor(name As String) As TextBox
        Dim box = UiKit.Input("", 300)
        ' Only these three fields get multi-line boxes. Their 60-pixel height feeds into Field's
        ' cell size.
        box.Multiline = {"OptionalInformation", "EmergencyMedicalNotes", "SpecialAssignments"}.Contains(name)
        If box.Multiline Then box.Height = 60 : box.ScrollBars = ScrollBars.Vertical
        editors.Add(name, box)
        AddHandler box.TextChanged, AddressOf MarkDirty
        Return box
    End Function

    ''' <summary>A caption above its editor, two to a row on the default width.</summary>
    Private Shared Function Field(caption As String, editor As Control) As Control
        ' The label sits at the top and the editor at y = 24. A 60-high multi-line editor gives a
        ' 94-pixel cell, and a single-line one a shorter cell.
        Dim cell As New Panel With {.Size = New Size(340, 34 + editor.Height), .Margin = New Padding(4, 2, 14, 4)}
        ' A space goes between each lowercase letter and the capital after it.
        ' "EmergencyMedicalNotes" becomes "Emergency Medical Notes", and "Hire date" stays as it
        ' is.
        Dim label = UiKit.Label(System.Text.RegularExpressions.Regex.Replace(caption, "(?<=[a-z])(?=[A-Z])", " "), 9, True, UiKit.Muted)
        label.Location = New Point(0, 0) : label.Margin = Padding.Empty
        editor.Location = New Point(0, 24)
        cell.Controls.AddRange({label, editor})
        Return cell
    End Function

    Private Sub MarkDirty(sender As Object, e As EventArgs)
        If Not loading Then dirty = True
    End Sub

    Private Function BuildDocuments() As Control
        Dim host As New Panel With {.BackColor = UiKit.Background}
        Dim bar = UiKit.Toolbar()
        Dim upload = UiKit.Button("+ Upload documents", True, 180)
        Dim open = UiKit.Button("Open / preview", False, 140)
        Dim export = UiKit.Button("Export copy", False, 120)
        Dim archive = UiKit.Button("Archive / restore", False, 150)
        bar.Controls.AddRange({upload, open, export, archive})
        AddHandler upload.Click, Sub() Guard(AddressOf UploadDocuments)
        AddHandler open.Click, Sub() Guard(AddressOf OpenDocument)
        ' Double-clicking a header gives RowIndex -1, which is ignored.
        AddHandler documents.CellDoubleClick, Sub(o, e) If e.RowIndex >= 0 Then Guard(AddressOf OpenDocument)
        AddHandler export.Click, Sub() Guard(AddressOf ExportDocument)
        AddHandler archive.Click, Sub()
                                      Guard(Sub()
                                                Dim row = SelectedDocument()
                                                ' Toggles the state: an Archived document is passed
                                                ' False (restore), and any other status is passed
                                                ' True (archive).
                                                PersonnelFiles.SetArchived(session, emp, CStr(row("Id")), CStr(row("Status")) <> "Archived")
                                                LoadDocuments()
                                            End Sub)
                                  End Sub
        host.Controls.Add(UiKit.TableCard(documents)) : host.Controls.Add(bar)
        Return host
    End Function

    Private Function BuildTraining() As Control
        Dim host As New Panel With {.BackColor = UiKit.Background}
        Dim bar = UiKit.Toolbar()
        Dim print = UiKit.Button("Print register", False, 140)
        AddHandler print.Click, Sub() Guard(Sub() training.PrintRegister(Me, heading.Text))
        bar.Controls.Add(print)
        training.Dock = DockStyle.Fill
        host.Controls.Add(training) : host.Controls.Add(bar)
        Return host
    End Function

    ''' <summary>Loads the vault key, offering the storage setup when it is missing, then the record.</summary>
    Private Sub OpenRecord()
        ' The setup dialog's result is ignored. LoadProfile runs either way, and if the vault is
        ' still locked only roster data is shown and editing stays disabled.
        If Not PersonnelFiles.TryAutomaticVault(session) Then
            Using setup As New PersonnelStorageForm(session)
                setup.ShowDialog(Me)
            End Using
        End If
        LoadProfile()
    End Sub

    ''' <summary>The personnel storage setup, opened by an administrator with the vault unlocked.</summary>
    Private Sub OpenStorageSetup()
        Using setup As New PersonnelStorageForm(session)
            ' The record reloads only on OK, so a cancelled setup leaves the current view
            ' untouched.
            If setup.ShowDialog(Me) = DialogResult.OK Then LoadProfile()
        End Using
    End Sub

    Private Sub LoadProfile()
        ' Finally clears loading even when a read or parse throws, so later edits are still
        ' tracked.
        loading = True
        Try
            record = PersonnelFiles.LoadRecord(session, emp)
            unlocked = PersonnelFiles.ProtectionStatus() = ""
            Dim name = CStr(record("FirstName")) & " " & CStr(record("LastName"))
            heading.Text = name & "  •  DSN " & CStr(record("DSN"))
            Text = "Personnel record • " & name
            ' When locked, the status line shows only the reason from ProtectionStatus, with no
            ' title, division or inactive tag.
            status.Text = If(PersonnelFiles.ProtectionStatus() = "",
                             CStr(record("Title")) & " • " & CStr(record("Division")) & If(CInt(record("Active")) = 1, "", " • Inactive") &
                             If(CBool(record("LegacyProfileUnavailable")), " • Original profile needs its earlier key; saving keeps a recovery copy.", ""),
                             "Protected storage unavailable: " & PersonnelFiles.ProtectionStatus())
            For Each pair In editors
                pair.Value.Text = Convert.ToString(record(pair.Key))
                ' Roster editors follow the same rule as protected ones: writable only when the
                ' vault is unlocked and the user has EditHR.
                pair.Value.ReadOnly = Not (unlocked AndAlso Access.Can(session, "EditHR"))
            Next
            hireDate.Checked = Not record.IsNull("HireDate") AndAlso CStr(record("HireDate")) <> ""
            ' Stored dates are yyyy-MM-dd in the invariant culture. Any other text makes
            ' ParseExact throw, and Guard shows that error.
            If hireDate.Checked Then hireDate.Value = Date.ParseExact(CStr(record("HireDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            Dim people = StoreTime.AllEmployeesForHR(session)
            Dim choices As New DataTable() : choices.Columns.Add("Id", GetType(Long)) : choices.Columns.Add("Name", GetType(String))
            ' Id 0 is the "(None)" entry, which SaveProfile stores as the supervisor when nothing
            ' is chosen.
            choices.Rows.Add(0L, "(None)")
            For Each person As DataRow In people.Rows
                ' The person themselves and inactive employees are left out, so no one can be
                ' their own supervisor.
                If CLng(person("Id")) <> emp AndAlso CInt(person("Active")) = 1 Then choices.Rows.Add(CLng(person("Id")), CStr(person("FirstName")) & " " & CStr(person("LastName")))
            Next
            supervisor.DisplayMember = "Name" : supervisor.ValueMember = "Id" : supervisor.DataSource = choices
            ' A null supervisor selects the "(None)" row through its 0 id.
            supervisor.SelectedValue = If(record.IsNull("SupervisorEmployeeId"), 0L, CLng(record("SupervisorEmployeeId")))
            If session.Role = "Administrator" Then
                leaveDelegate.DisplayMember = "Reviewer" : leaveDelegate.ValueMember = "Id" : leaveDelegate.DataSource = WorkforceStore.DelegateOptions(session, emp)
                leaveDelegate.SelectedValue = WorkforceStore.DelegateId(session, emp)
            End If
            photo = If(record.IsNull("Photo"), Nothing, CType(record("Photo"), Byte()))
            ' The new image is assigned before the old one is disposed, so the box never holds a
            ' disposed image.
            Dim oldImage = photoBox.Image
            photoBox.Image = If(photo Is Nothing, Nothing, Image.FromStream(New IO.MemoryStream(photo)))
            If oldImage IsNot Nothing Then oldImage.Dispose()
            Dim canEdit = unlocked AndAlso Access.Can(session, "EditHR")
            ' The leave delegate combo is disabled as well, even for users who never see it.
            For Each control As Control In {hireDate, supervisor, leaveDelegate, saveButton, photoButton} : control.Enabled = canEdit : Next
            training.LoadRecords(Convert.ToString(record("TrainingRecords")), Convert.ToString(record("AnnualCLEETarget")), Convert.ToString(record("ApprovedCLEETarget")))
            training.SetEditable(canEdit)
            ' The unlocked flag goes to the panel along with the serialized text.
            custom.LoadData(Convert.ToString(record("CustomFieldAnswers")), Convert.ToString(record("EquipmentRegister")), unlocked)
            custom.SetEditable(canEdit)
            onboarding.SetContext(heading.Text, Convert.ToString(record("HireDate")), unlocked)
            onboarding.RefreshIfReady()
            LoadDocuments()
            ' Cleared only after every control is filled, so programmatic changes above don't
            ' count as edits.
            dirty = False
        Finally
            loading = False
        End Try
    End Sub

    Private Sub LoadDocuments()
        ' A locked vault binds Nothing, so no document list is shown.
        UiKit.ConfigureAutoTable(documents, If(unlocked, PersonnelFiles.List(session, emp), Nothing))
        For Each hidden In {"Id", "Access"}
            ' Id stays in the bound rows, where the archive, open and export actions read it, and
            ' is only hidden from view.
            If documents.Columns.Contains(hidden) Then documents.Columns(hidden).Visible = False
        Next
    End Sub

    ''' <summary>Onboarding writes change the protected profile, so they wait until profile edits are saved.</summary>
    Private Function ProfileSaved() As Boolean
        ' Any unsaved profile change blocks the onboarding write until the user saves or reloads.
        If Not dirty Then Return True
        MessageBox.Show(Me, "Save or reload the profile before changing onboarding items.", "Personnel record", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return False
    End Function

    Private Sub SaveProfile()
        ' Throwing here sends the message through Guard, or through the closing handler's catch.
        If Not unlocked Then Throw New UnauthorizedAccessException("Protected storage is locked.")
        Dim values As New Dictionary(Of String, Object)(StringComparer.Ordinal)
        For Each fieldName In PersonnelFiles.ProtectedFields
            ' Panel-owned fields have no editor, so they start from the loaded value. The lines
            ' below then overwrite the ones the panels manage.
            values(fieldName) = If(editors.ContainsKey(fieldName), editors(fieldName).Text, Convert.ToString(record(fieldName)))
        Next
        values("TrainingRecords") = training.SerializeRecords()
        values("AnnualCLEETarget") = training.TotalTarget
        values("ApprovedCLEETarget") = training.ApprovedTarget
        values("CustomFieldAnswers") = custom.SerializeAnswers()
        values("EquipmentRegister") = custom.SerializeGear()
        ' Roster values are trimmed, while protected editor text is saved as typed.
        For Each fieldName In RosterFields : values(fieldName) = editors(fieldName).Text.Trim() : Next
        ' Uses the same invariant yyyy-MM-dd form that LoadProfile parses.
        values("HireDate") = If(hireDate.Checked, hireDate.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), "")
        values("SupervisorEmployeeId") = Convert.ToInt64(supervisor.SelectedValue)
        ' Both update stamps come from the row read at load, so saving after a Reload sends the
        ' newer stamps.
        values("ExpectedRoster") = CStr(record("RosterUpdatedUtc"))
        If session.Role = "Administrator" Then values("LeaveDelegateId") = Convert.ToInt64(leaveDelegate.SelectedValue)
        PersonnelFiles.SaveRecord(session, emp, values, photo, Convert.ToString(record("ProfileUpdatedUtc")), CBool(record("LegacyProfileUnavailable")))
        ' Pending onboarding items are written after the profile. LoadProfile then refreshes every
        ' tab and clears dirty.
        If onboarding.HasPendingChanges Then onboarding.SavePending()
        LoadProfile()
        UiKit.Notify("Personnel record saved.")
        WorkforceToast.Show(Me, "Personnel record saved")
    End Sub

    Private Sub ChangePhoto()
        Using pick As New OpenFileDialog With {.Filter = "Images|*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.tif;*.tiff", .Title = "Profile photo"}
            If pick.ShowDialog(Me) <> DialogResult.OK Then Return
            Using editor As New PersonnelPhotoEditor(pick.FileName)
                ' Cancelling either dialog, or getting no image back, leaves the current photo and
                ' dirty flag unchanged.
                If editor.ShowDialog(Me) <> DialogResult.OK OrElse editor.Result Is Nothing Then Return
                photo = editor.Result
            End Using
        End Using
        Dim oldImage = photoBox.Image
        photoBox.Image = Image.FromStream(New IO.MemoryStream(photo))
        If oldImage IsNot Nothing Then oldImage.Dispose()
        ' No control event covers the photo, so dirty is set directly to make the close prompt
        ' offer a save.
        dirty = True
        status.Text = "New photo selected. Save the record to store it."
    End Sub

    Private Sub UploadDocuments()
        Dim paths As String()
        Using pick As New OpenFileDialog With {.Multiselect = True, .Title = "Documents to protect",
                                               .Filter = "Supported documents|" & String.Join(";", PersonnelFiles.Extensions.Select(Function(x) "*" & x))}
            If pick.ShowDialog(Me) <> DialogResult.OK Then Return
            paths = pick.FileNames
        End Using
        Dim categories = PersonnelFolderSettings.Paths(session)
        ' The first configured category is preselected. With no categories, FirstOrDefault passes
        ' Nothing.
        Using details As New PersonnelUploadForm(paths, categories.FirstOrDefault(), categories)
            If details.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Every chosen file gets the same category, reference, date and notes. If one upload
            ' throws, the files before it stay stored and the list is not refreshed.
            For Each path In paths
                PersonnelFiles.Upload(session, emp, path, details.SelectedCategory, details.ReferenceText, details.EffectiveDateText, details.NotesText)
            Next
        End Using
        LoadDocuments()
        UiKit.Notify(paths.Length.ToString() & " document(s) protected.")
    End Sub

    Private Function SelectedDocument() As DataRow
        If documents.CurrentRow Is Nothing Then Throw New InvalidOperationException("Select a document first.")
        ' Rows are bound through a DataView, so the DataRowView gives back the underlying DataRow.
        Return CType(documents.CurrentRow.DataBoundItem, DataRowView).Row
    End Function

    ''' <summary>Shows a document in the viewer its type needs: PDF pages, workbook sheets, Office text or an image.</summary>
    Private Sub OpenDocument()
        Dim row = SelectedDocument()
        ' The extension is lowercased, so ".PDF" matches the ".pdf" case below.
        Dim name = CStr(row("Document")), ext = IO.Path.GetExtension(name).ToLowerInvariant()
        Dim data = PersonnelFiles.OpenDocument(session, emp, CStr(row("Id")))
        Dim viewer As Control
        Select Case ext
            Case ".pdf"
                viewer = New PersonnelPdfViewer(data)
            Case ".xlsx"
                viewer = PersonnelOfficeViewer.Spreadsheet(data)
            Case ".docx", ".pptx"
                ' With a local Office renderer, Word and PowerPoint files are converted to PDF and
                ' paged. Otherwise only their text is shown.
                viewer = If(LocalOfficeRender.IsInstalled(ext), New PersonnelPdfViewer(LocalOfficeRender.ToPdf(data, ext)), PersonnelOfficeViewer.TextDocument(data, ext))
            Case ".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tif", ".tiff"
                viewer = New PictureBox With {.Image = Image.FromStream(New IO.MemoryStream(data)), .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.White}
            Case Else
                ' Unrecognized types are decoded as UTF-8 and shown read-only in a monospace box.
                viewer = New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .BackColor = Color.White,
                                           .Font = New Font(FontFamily.GenericMonospace, 10), .Text = System.Text.Encoding.UTF8.GetString(data)}
        End Select
        Array.Clear(data, 0, data.Length)
        ' Disposing the shell when the Using block ends also disposes the viewer it hosts.
        Using shell As New WorkforceForm With {.Text = name, .StartPosition = FormStartPosition.CenterParent, .Size = New Size(1000, 760), .BackColor = UiKit.Background}
            viewer.Dock = DockStyle.Fill
            shell.Controls.Add(viewer)
            shell.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ExportDocument()
        Dim row = SelectedDocument()
        ' The suggested file name is the stored document name, and cancelling returns before
        ' anything is decrypted.
        Using save As New SaveFileDialog With {.FileName = CStr(row("Document")), .Title = "Export decrypted copy"}
            If save.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim data = PersonnelFiles.OpenDocument(session, emp, CStr(row("Id")))
            Try
                IO.File.WriteAllBytes(save.FileName, data)
            Finally
                ' The decrypted bytes are zeroed even when the write fails.
                Array.Clear(data, 0, data.Length)
            End Try
            ' The export is audited only after the file write succeeds, since a write error skips
            ' this line.
            PersonnelFiles.AuditExport(session, emp, CStr(row("Id")))
        End Using
        UiKit.Notify("Document exported.")
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' The prompt appears only when unlocked. A locked record closes without asking, because
        ' SaveProfile would refuse it.
        If (dirty OrElse onboarding.HasPendingChanges) AndAlso unlocked Then
            Select Case MessageBox.Show(Me, "Save changes to this personnel record?", "Personnel record", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                Case DialogResult.Cancel
                    e.Cancel = True
                Case DialogResult.Yes
                    Try
                        SaveProfile()
                    Catch ex As Exception
                        UiKit.ErrorBox(ex)
                        ' A failed save shows the error and keeps the form open, so the edits are
                        ' not lost.
                        e.Cancel = True
                    End Try
            End Select
        End If
        ' The base handler runs in every case and sees whatever e.Cancel was set to above.
        MyBase.OnFormClosing(e)
    End Sub
End Class
