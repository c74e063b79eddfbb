''' <summary>
''' The Windows Forms start, in the same order as the WPF App.OnStartup: culture, storage and
''' database start-up, first-run setup, then sign-in, an optional forced password change and the
''' workspace until the user stops. Only a sign-out returns to sign-in.
''' </summary>
Friend Module Program
    <STAThread>
    Public Sub Main()
        ' The patterns can be changed only on a clone, since GetCultureInfo is read-only.
        Dim culture = CType(Globalization.CultureInfo.GetCultureInfo("en-US").Clone(), Globalization.CultureInfo)
        culture.DateTimeFormat.ShortDatePattern = "MM-dd-yyyy"
        culture.DateTimeFormat.LongDatePattern = "MM-dd-yyyy"
        Globalization.CultureInfo.DefaultThreadCurrentCulture = culture
        Threading.Thread.CurrentThread.CurrentCulture = culture
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' Set before the first storage step, so a half-finished Configure still releases its lock.
        Dim initialized = False
        Try
            initialized = True
            ' WpfRuntime.Initialize without marking the process as WPF.
            If TrainingWorkspace.Active Then Throw New InvalidOperationException("Training Demo has been retired. Close this window and launch TALRENO Workforce without the old training argument. No live or demo records were opened.")
            StorageMaintenance.CleanOldOfficePreviews()
            NetworkSync.Configure()
            Database.Initialize()
            If Not Database.HasAnyUser() Then
                Using setup As New SetupForm()
                    If setup.ShowDialog() <> DialogResult.OK Then Return
                End Using
            End If
            Do
                Dim session As UserSession
                Using login As New LoginForm()
                    If login.ShowDialog() <> DialogResult.OK OrElse login.SignedInUser Is Nothing Then Exit Do
                    session = login.SignedInUser
                End Using
                If session.MustChangePassword Then
                    ' Declining the change returns to a fresh sign-in.
                    Using change As New PasswordChangeForm(session)
                        If change.ShowDialog() <> DialogResult.OK Then Continue Do
                    End Using
                End If
                Using main As New MainForm(session, False)
                    Application.Run(main)
                    If Not main.SignOutRequested Then Exit Do
                End Using
            Loop
        Catch ex As OperationCanceledException
        Catch ex As Exception
            MessageBox.Show("TALRENO Workforce could not start:" & vbLf & ex.Message, "Startup error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Try
                If initialized Then WpfRuntime.Cleanup()
            Catch cleanupEx As Exception
                MessageBox.Show(cleanupEx.Message, "Storage shutdown", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Try
    End Sub
End Module
