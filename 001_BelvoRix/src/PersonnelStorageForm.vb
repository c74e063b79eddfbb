''' <summary>
''' Builds the vault setup dialog, which closes with DialogResult.OK only after a successful
''' automatic setup with an empty status, an applied group SID or a passphrase unlock; Close and the
''' legacy-key action leave it unset.
''' </summary>
Friend NotInheritable Class PersonnelStorageForm : Inherits WorkforceForm
    Public Sub New(s As UserSession)
        Text="Personnel storage setup" : StartPosition=FormStartPosition.CenterScreen : Size=New Size(860,650) : MinimumSize=New Size(740,570) : BackColor=Color.White : Font=UiKit.F(10,False)
        ' The five rows hold, from top to bottom, the heading, the status text (which takes all
        ' remaining height), the legacy label, the passphrase panel and the button toolbar.
        Dim p=New TableLayoutPanel With{.Dock=DockStyle.Fill,.ColumnCount=1,.RowCount=5,.Padding=New Padding(20)} : With p.RowStyles : .Add(New RowStyle(SizeType.Absolute,48)) : .Add(New RowStyle(SizeType.Percent,100)) : .Add(New RowStyle(SizeType.Absolute,32)) : .Add(New RowStyle(SizeType.Absolute,84)) : .Add(New RowStyle(SizeType.Absolute,100)) : End With
        p.Controls.Add(UiKit.Label("Protected personnel storage",18,True,UiKit.Forest),0,0)
        Dim info=New RichTextBox With{.Dock=DockStyle.Fill,.ReadOnly=True,.BorderStyle=BorderStyle.None,.BackColor=Color.White,.Font=UiKit.F(10,False),.DetectUrls=False}
        Dim hasVault=PersonnelFiles.VaultInitialized()
        ' An empty ProtectionStatus string is shown as "Unlocked"; any other value is shown word
        ' for word as the status line.
        info.Text="WINDOWS-PROTECTED VAULT"&Environment.NewLine &If(PersonnelFiles.ProtectionStatus()="","Unlocked",PersonnelFiles.ProtectionStatus())&Environment.NewLine &Environment.NewLine &"P: DRIVE STORAGE"&Environment.NewLine &If(hasVault,"Existing vault detected","Automatic setup pending")&Environment.NewLine &Environment.NewLine &"New vaults initialize automatically when an administrator opens Personnel on the shared workspace. By default only that Windows account can unwrap the key. For multiple authorized Windows users, IT must configure a dedicated Active Directory security group SID. Existing passphrase vaults remain readable; unlock the original vault, then enable Windows access to wrap the same encryption key. Never delete the key files. Back up the vault, database and account recovery information; restrict NTFS/SMB permissions. Legacy certificate records require their original key."
        p.Controls.Add(info,0,1)
        p.Controls.Add(UiKit.Label("Existing passphrase vault (legacy)",10,True,UiKit.Forest),0,2)
        Dim pass=UiKit.Input("Enter a strong vault passphrase",220) : pass.Dock=DockStyle.Fill : pass.UseSystemPasswordChar=True
        Dim repeat=UiKit.Input("Repeat the new vault passphrase",220) : repeat.Dock=DockStyle.Top : repeat.UseSystemPasswordChar=True : repeat.Visible=False
        ' Both boxes dock to the top, and the control added last sits highest, so pass appears
        ' above repeat.
        Dim passPanel=New Panel With{.Dock=DockStyle.Fill} : pass.Dock=DockStyle.Top : passPanel.Controls.Add(repeat) : passPanel.Controls.Add(pass) : p.Controls.Add(passPanel,0,3)
        ' The passphrase box and its unlock button are enabled together, and only when a
        ' passphrase vault already exists.
        Dim pt=UiKit.Toolbar(DockStyle.Fill,Nothing) : Dim unlockPassphrase=UiKit.Button("Unlock passphrase",True,160) : unlockPassphrase.Enabled=PersonnelFiles.PassphraseVaultExists() : pass.Enabled=unlockPassphrase.Enabled
        Dim automaticSetup=UiKit.Button("Automatic setup / retry",True,190)
        ' The Windows group action is enabled only for the Administrator role; the automatic setup
        ' button stays enabled for everyone.
        Dim groupAccess=UiKit.Button("Windows group access",False,184) : groupAccess.Enabled=(s.Role="Administrator")
        pt.WrapContents=True
        AddHandler automaticSetup.Click,Sub()
            ' If TryAutomaticVault returns False, the handler does nothing further and the dialog
            ' stays open.
            If PersonnelFiles.TryAutomaticVault(s) Then
                ' Success closes the dialog only when no status text remains; otherwise the status
                ' is shown and the user can retry.
                If PersonnelFiles.ProtectionStatus()="" Then
                    DialogResult=DialogResult.OK : Close()
                Else
                    MessageBox.Show(Me,PersonnelFiles.ProtectionStatus(),"Vault status",MessageBoxButtons.OK,MessageBoxIcon.Information)
                End If
            End If
        End Sub
        AddHandler groupAccess.Click,Sub()
            Try
                ' The prompt is prefilled from an environment variable, or empty when the variable
                ' is not set.
                Dim sid=UiKit.Prompt("Enter the dedicated AD security group SID. Use the security group containing authorized personnel users.","Windows vault access",If(Environment.GetEnvironmentVariable("TALRENO_PERSONNEL_VAULT_GROUP_SID"),""))
                ' A blank or cancelled entry leaves the dialog open without changing anything.
                If String.IsNullOrWhiteSpace(sid) Then Return
                PersonnelFiles.EnableAutomaticVault(s,sid.Trim()) : DialogResult=DialogResult.OK : Close()
            Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
        End Sub
        Dim closeButton=UiKit.Button("Close",False,96) : Dim legacyKey=UiKit.Button("Legacy key (optional)",False,174) : legacyKey.Enabled=(s.Role="Administrator") : pt.Controls.AddRange({automaticSetup,groupAccess,unlockPassphrase,legacyKey,closeButton})
        AddHandler legacyKey.Click,Sub()
            Try
                Dim thumbprint=UiKit.Prompt("Enter the original certificate thumbprint (legacy records only).","Legacy key",If(Environment.GetEnvironmentVariable("TALRENO_PERSONNEL_CERT_THUMBPRINT"),""))
                If String.IsNullOrWhiteSpace(thumbprint) Then Return
                ' After a legacy thumbprint is configured the dialog stays open, because the vault
                ' still has to be unlocked before legacy records can be read.
                PersonnelFiles.ConfigureCertificate(s,thumbprint.Trim()) : UiKit.Notify("Original certificate selected. Unlock the application vault to read legacy records.")
            Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
        End Sub
        p.Controls.Add(pt,0,4)
        AddHandler closeButton.Click,Sub() Close()
        AddHandler unlockPassphrase.Click,Sub()
            ' The passphrase is cleared only after UnlockVault returns; if it throws, the text
            ' stays so the user can correct it, and the error is shown.
            Try : PersonnelFiles.UnlockVault(s,pass.Text,False) : pass.Clear() : repeat.Clear() : DialogResult=DialogResult.OK : Close() : Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
        End Sub
        Controls.Add(p)
    End Sub
End Class
Friend NotInheritable Class PersonnelUploadForm : Inherits WorkforceForm
    ''' <summary>
    ''' These four inputs are read back through the trimmed properties below once the caller sees
    ''' DialogResult.OK.
    ''' </summary>
    Private ReadOnly categoryInput As ComboBox, refInput As TextBox, dateInput As DateTimePicker, notesInput As TextBox
    Public ReadOnly Property SelectedCategory As String
        Get
            Return categoryInput.Text.Trim()
        End Get
    End Property
    Public ReadOnly Property ReferenceText As String
        Get
            Return refInput.Text.Trim()
        End Get
    End Property
    Public ReadOnly Property EffectiveDateText As String
        Get
            ' The picker shows MM-dd-yyyy, but this returns an invariant yyyy-MM-dd string, or an
            ' empty string when the date checkbox is unticked.
            Return If(dateInput.Checked,dateInput.Value.ToString("yyyy-MM-dd",Globalization.CultureInfo.InvariantCulture),"")
        End Get
    End Property
    Public ReadOnly Property NotesText As String
        Get
            Return notesInput.Text.Trim()
        End Get
    End Property
    ''' <summary>
    ''' The paths are only listed here; this form records the metadata and reads no file contents.
    ''' </summary>
    Public Sub New(paths As String(),initialCategory As String,categories As String())
        Text="Upload protected personnel documents" : StartPosition=FormStartPosition.CenterScreen : Size=New Size(760,710) : MinimumSize=New Size(620,650) : BackColor=UiKit.Background : Font=UiKit.F(10,False)
        Dim pnl=New TableLayoutPanel With{.Dock=DockStyle.Fill,.ColumnCount=2,.RowCount=8,.Padding=New Padding(18),.BackColor=Color.White} : With pnl.ColumnStyles : .Add(New ColumnStyle(SizeType.Absolute,146)) : .Add(New ColumnStyle(SizeType.Percent,100)) : End With : With pnl.RowStyles : For Each h In {56,32,42,42,42} : .Add(New RowStyle(SizeType.Absolute,h)) : Next : .Add(New RowStyle(SizeType.Absolute,100)) : .Add(New RowStyle(SizeType.Percent,100)) : .Add(New RowStyle(SizeType.Absolute,60)) : End With
        Dim title=UiKit.Label("Upload to personnel vault",18,True,UiKit.Forest) : pnl.Controls.Add(title,0,0) : pnl.SetColumnSpan(title,2) : Dim subtitle=UiKit.Label("Encrypted copy only • original files remain unchanged • 10 MB per file",9,False,UiKit.Muted) : pnl.Controls.Add(subtitle,0,1) : pnl.SetColumnSpan(subtitle,2)
        ' DropDown style lets the user type a new category as well as pick one of the supplied
        ' entries, up to 100 characters.
        categoryInput=UiKit.Combo(300) : categoryInput.Dock=DockStyle.Fill : categoryInput.DropDownStyle=ComboBoxStyle.DropDown : categoryInput.MaxLength=100 : categoryInput.Items.AddRange(categories.Cast(Of Object)().ToArray()) : categoryInput.Text=initialCategory
        refInput=UiKit.Input("Optional certificate, case or reference number",220) : refInput.Dock=DockStyle.Fill : refInput.MaxLength=150
        dateInput=New WorkforceDatePicker With{.Format=DateTimePickerFormat.Custom,.CustomFormat="MM-dd-yyyy",.ShowCheckBox=True,.Checked=False,.Dock=DockStyle.Top}
        notesInput=New TextBox With{.Multiline=True,.ScrollBars=ScrollBars.Vertical,.MaxLength=1000,.Dock=DockStyle.Fill,.BorderStyle=BorderStyle.FixedSingle}
        pnl.Controls.Add(UiKit.Label("Category",10,True,Nothing),0,2) : pnl.Controls.Add(categoryInput,1,2) : pnl.Controls.Add(UiKit.Label("Reference",10,True,Nothing),0,3) : pnl.Controls.Add(refInput,1,3) : pnl.Controls.Add(UiKit.Label("Effective date",10,True,Nothing),0,4) : pnl.Controls.Add(dateInput,1,4) : pnl.Controls.Add(UiKit.Label("Notes",10,True,Nothing),0,5) : pnl.Controls.Add(notesInput,1,5)
        Dim filesBox=New ListBox With{.Dock=DockStyle.Fill,.IntegralHeight=False,.HorizontalScrollbar=True,.BorderStyle=BorderStyle.FixedSingle}
        ' Sizes round up to whole kilobytes, so a 1,500-byte file shows as 2 KB and an empty file
        ' as 0 KB.
        For Each x In paths : Dim fi=New IO.FileInfo(x) : filesBox.Items.Add(fi.Name &"  |  "&Math.Ceiling(fi.Length/1024).ToString("N0")&" KB") : Next
        pnl.Controls.Add(filesBox,0,6) : pnl.SetColumnSpan(filesBox,2)
        ' Cancel has DialogResult.Cancel, so clicking it closes the form without running any
        ' validation.
        Dim bt=UiKit.Toolbar(DockStyle.Fill,Nothing) : Dim upload=UiKit.Button("Upload "&paths.Length.ToString()&" file(s)",True,172),cancel=UiKit.Button("Cancel",False,96) : cancel.DialogResult=DialogResult.Cancel : bt.Controls.AddRange({upload,cancel}) : pnl.Controls.Add(bt,0,7) : pnl.SetColumnSpan(bt,2)
        AddHandler upload.Click,Sub()
            ' Category is the only required field; reference, date and notes may all be empty.
            If SelectedCategory.Length=0 Then MessageBox.Show(Me,"Enter or select a category.") : Return
            DialogResult=DialogResult.OK
            Close()
        End Sub
        CancelButton=cancel : Controls.Add(pnl)
    End Sub
End Class
Friend NotInheritable Class PersonnelFolderSettings : Inherits Panel
    ''' <summary>
    ''' Used when no folder list has been saved yet, and by the Restore button, which only refills
    ''' the editor until Save is pressed.
    ''' </summary>
    Shared ReadOnly Defaults=New String(){"General","Employment/Hiring","Employment/Policies","Training/FTO","Training/Certifications","Evaluations","Disciplinary","Benefits","Licenses","Awards","Equipment","Background records"}
    ''' <summary>
    ''' Checks that the session is current and allowed for personnel files, then returns either the
    ''' saved folder paths in Path order or a copy of the defaults.
    ''' </summary>
    Friend Shared Function Paths(s As UserSession) As String()
        Using scope=Database.OpenScope() : Dim conn=scope.Connection : If Not StoreAuth.SessionIsCurrent(conn,s) OrElse Not PersonnelFiles.Allowed(s) Then Throw New UnauthorizedAccessException()
            ' Unless the configured flag is exactly "1", the defaults are returned as a fresh
            ' array, so callers can modify it without changing the shared list.
            If Not String.Equals(Convert.ToString(Database.Scalar(conn,"SELECT Value FROM AppSettings WHERE Key='PersonnelFoldersConfigured'")),"1") Then Return CType(Defaults.Clone(),String())
            Return Database.Table(conn,"SELECT Path FROM PersonnelFolderPaths ORDER BY Path").AsEnumerable().Select(Function(r) CStr(r("Path"))).ToArray()
        End Using
    End Function
    Public Sub New(s As UserSession)
        ' Non-administrators fail here before any control is built; Paths then checks separately
        ' that the session is still current.
        If s.Role<>"Administrator" Then Throw New UnauthorizedAccessException()
        Dock=DockStyle.Fill : BackColor=UiKit.Background : Dim editor=New TextBox With{.Multiline=True,.Dock=DockStyle.Fill,.ScrollBars=ScrollBars.Vertical,.Font=UiKit.F(12,False),.Text=String.Join(vbCrLf,Paths(s)),.MaxLength=30000},save=UiKit.Button("Save folder structure",True,180),restore=UiKit.Button("Restore default list",False,175)
        Dim toolbar=UiKit.Toolbar(DockStyle.Bottom,Nothing) : toolbar.Controls.AddRange({save,restore}) : Controls.Add(editor) : Controls.Add(toolbar) : Controls.Add(UiKit.FullHeading("Personnel document folders","One folder path per line. Use / to create subfolders. Existing protected documents and historical folder names are preserved."))
        AddHandler restore.Click,Sub() editor.Text=String.Join(vbCrLf,Defaults)
        AddHandler save.Click,Sub()
            Try
                ' Each line is split on slashes, each segment is trimmed, and empty lines are
                ' dropped. For example, " Training / FTO " becomes "Training/FTO", and a later
                ' "training/fto" is discarded as a case-insensitive duplicate of it.
                Dim lines=editor.Lines.Select(Function(line) String.Join("/",line.Split("/"c).Select(Function(part) part.Trim()))).Where(Function(v) v<>"").Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
                ' Rejects an empty or oversized list, any path over 100 characters, and any
                ' segment that is empty, "." or ".." or contains control characters, so "A//B" and
                ' "/A" both fail.
                If lines.Length=0 OrElse lines.Length>200 OrElse lines.Any(Function(v) v.Length>100 OrElse v.Split("/"c).Any(Function(part) part="" OrElse part="." OrElse part=".." OrElse part.Any(Function(ch) Char.IsControl(ch)))) Then Throw New ArgumentException("Enter 1–200 valid folder paths, each up to 100 characters.")
                ' The session and role are checked again at save time, because the session may
                ' have expired since the panel opened.
                Using scope=Database.OpenScope() : Dim conn=scope.Connection : If Not StoreAuth.SessionIsCurrent(conn,s) OrElse s.Role<>"Administrator" Then Throw New UnauthorizedAccessException()
                ' BEGIN IMMEDIATE takes the write lock before the table is replaced. The delete,
                ' the inserts, the configured flag (which makes Paths read the table from then on)
                ' and the audit record all commit together. Any failure rolls everything back and
                ' is rethrown to the error box.
                Database.Execute(conn,"BEGIN IMMEDIATE") : Try : Database.Execute(conn,"DELETE FROM PersonnelFolderPaths") : For Each p In lines : Database.Execute(conn,"INSERT INTO PersonnelFolderPaths(Path) VALUES(@p)","@p",p) : Next : Database.Execute(conn,"INSERT INTO AppSettings(Key,Value) VALUES('PersonnelFoldersConfigured','1') ON CONFLICT(Key) DO UPDATE SET Value='1'") : Database.Audit(conn,s.Id,"ConfigurePersonnelFolders","Settings","Personnel folders","Updated virtual folder structure; documents retained","","") : Database.Execute(conn,"COMMIT") : Catch : Database.Execute(conn,"ROLLBACK") : Throw : End Try : End Using
                ' Only the stored list changes; libraries that are already open keep showing their
                ' loaded folders until they are reopened or refreshed.
                UiKit.Notify("Folder structure saved. Reopen or refresh the personnel library.")
            Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
        End Sub
    End Sub
End Class
