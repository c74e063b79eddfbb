Imports System.IO
Imports ClosedXML.Excel

''' <summary>
''' Administrator page that shows data locations and storage notes. It creates database backup files
''' and displays a self-test report, both through Diagnostics with the current session.
''' </summary>
Public NotInheritable Class ToolsPage
    Inherits UserControl
    ''' <summary>
    ''' Passed to Diagnostics for both backup and self-test.
    ''' </summary>
    Private ReadOnly s As UserSession

    Public Sub New(session As UserSession)
        s = session
        BackColor = UiKit.Background
        Dim heading As Panel = UiKit.FullHeading("Administrator Tools", "Verified backups, diagnostics, data locations and deployment notes")
        Dim toolbar As FlowLayoutPanel = UiKit.Toolbar(DockStyle.Top, Nothing)
        Dim backupButton As Button = UiKit.Button("Create SQLite backup", True, 190)
        Dim testButton As Button = UiKit.Button("Run self-tests", False, 155)
        toolbar.Controls.AddRange(New Control() {backupButton, testButton})

        ' The text is built once at construction. It reads NetworkSync.Enabled to show either the
        ' shared file or the local database file, with the automatic-backup details only in shared
        ' mode.
        Dim output As New TextBox With {
            .Multiline = True,
            .ReadOnly = True,
            .Dock = DockStyle.Fill,
            .Font = New Font("Consolas", 10.0F),
            .ScrollBars = ScrollBars.Both,
            .BackColor = Color.White,
            .ForeColor = UiKit.Ink,
            .WordWrap = True,
            .Text = "DATABASE LOCATION:" & Environment.NewLine &
                    If(NetworkSync.Enabled, NetworkSync.SharedFile, Database.DbFile) & Environment.NewLine & Environment.NewLine &
                    If(NetworkSync.Enabled,
                       "AUTOMATIC DATABASE BACKUPS:" & Environment.NewLine &
                       StorageMaintenance.BackupFolder & Environment.NewLine &
                       NetworkSync.DailyBackupStatus & Environment.NewLine &
                       "Automatic database snapshots retained for five calendar years. Abandoned local working copies eligible for cleanup after 28 days; recovery files are preserved. Personnel vault files and encryption keys require separate agency backup." & Environment.NewLine & Environment.NewLine,
                       "Standalone mode: automatic shared backups are not available." & Environment.NewLine & Environment.NewLine) &
                    "Backups created here are NOT encrypted by the application. Protect with approved agency storage, encryption and retention policies." & Environment.NewLine & Environment.NewLine &
                    "Shared mode uses local SQLite working copies and publishes verified closed snapshots under a network lock. Do not open or manually replace the shared snapshot. Restrict the entire share and local cache to authorized Windows accounts. For production multi-user deployment use a managed central database and IT security review."
        }

        AddHandler backupButton.Click, Sub(sender As Object, args As EventArgs)
                                           Try
                                               ' The starting folder depends on the mode: a fixed
                                               ' share path in shared mode, else the local
                                               ' database's folder. The yyyyMMdd stamp makes backup
                                               ' names sort by date.
                                               Using dialog As New SaveFileDialog With {
                                                   .Title = "Save secure copy to approved location",
                                                   .InitialDirectory = If(NetworkSync.Enabled, "P:\Timesheet Records", Path.GetDirectoryName(Database.DbFile)),
                                                   .Filter = "SQLite database backup (*.sqlite)|*.sqlite",
                                                   .FileName = "TALRENO_Workforce_Backup_" & Date.Today.ToString("yyyyMMdd") & ".sqlite"
                                               }
                                                   ' Backup runs only when the user confirms a path.
                                                   ' The success notice appears only if Backup returns
                                                   ' without throwing.
                                                   If dialog.ShowDialog() = DialogResult.OK Then
                                                       Diagnostics.Backup(s, dialog.FileName)
                                                       UiKit.Notify("Database backup created. Store it securely.")
                                                   End If
                                               End Using
                                           Catch ex As Exception
                                               ' Dialog and backup errors are reported here rather
                                               ' than escaping the click handler.
                                               UiKit.ErrorBox(ex)
                                           End Try
                                       End Sub

        AddHandler testButton.Click, Sub(sender As Object, args As EventArgs)
                                         Try
                                             ' The self-test report replaces the whole text,
                                             ' including the location notes shown at startup.
                                             output.Text = Diagnostics.SelfTest(s)
                                         Catch ex As Exception
                                             UiKit.ErrorBox(ex)
                                         End Try
                                     End Sub

        ' Add order sets docking precedence: controls added later are laid out first. So the
        ' heading and toolbar claim their edges before the card is placed.
        Controls.Add(UiKit.TableCard(output))
        Controls.Add(toolbar)
        Controls.Add(heading)
    End Sub
End Class
