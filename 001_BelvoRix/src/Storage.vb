''' <summary>
''' Panel that draws a simple illustration of an asset category.
''' </summary>
Friend NotInheritable Class AssetIllustration
    Inherits Panel

    ''' <summary>
    ''' Selects the drawing branch in OnPaint by exact match against the category labels listed
    ''' there, and is also printed as the caption, so any other text still appears under the generic
    ''' box.
    ''' </summary>
    Private ReadOnly category As String

    Public Sub New(value As String)
        category = value
        ' Double buffering paints each frame off-screen first, so the shapes do not flicker when
        ' the panel is resized or invalidated.
        DoubleBuffered = True
        BackColor = Color.FromArgb(239, 230, 250)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim graphics = e.Graphics
        graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' The drawing is centred on (cx, cy). cy is lifted 15 pixels so the picture sits above the
        ' caption band at the bottom; for a 200 by 180 client area, cx is 100 and cy is 75.
        Dim cx = ClientSize.Width / 2.0F
        Dim cy = ClientSize.Height / 2.0F - 15.0F
        ' Every brush, pen, font and format is created on each paint and released by the nested
        ' Using blocks. Each branch below picks from the dark shape brush, the light fill brush
        ' and the 3-pixel outline pen.
        Using shape = New SolidBrush(Color.FromArgb(95, 60, 132))
            Using fill = New SolidBrush(Color.FromArgb(222, 204, 244))
                Using outline = New Pen(Color.FromArgb(64, 30, 92), 3.0F)
                    Using font = New Font("Segoe UI", 8.0F, FontStyle.Bold)

                        Using text = New StringFormat() With
                            {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                            Select Case category
                                Case "Body armor", "Uniforms"
                                    ' The points run around the outline of a garment: shoulders at
                                    ' cy-39, sleeve tips at cx±38, and a body down to cy+40. The
                                    ' shape is filled and then outlined with the same points.
                                    Dim silhouette = {
                                        New PointF(cx - 25.0F, cy - 39.0F), New PointF(cx - 10.0F, cy - 32.0F), New PointF(cx + 10.0F, cy - 32.0F),
                                        New PointF(cx + 25.0F, cy - 39.0F), New PointF(cx + 38.0F, cy - 18.0F), New PointF(cx + 27.0F, cy - 7.0F),
                                        New PointF(cx + 27.0F, cy + 40.0F), New PointF(cx - 27.0F, cy + 40.0F), New PointF(cx - 27.0F, cy - 7.0F),
                                        New PointF(cx - 38.0F, cy - 18.0F)
                                    }
                                    graphics.FillPolygon(shape, silhouette)
                                    graphics.DrawPolygon(outline, silhouette)
                                    ' Drawn after the polygon so the lighter chest panel lies on
                                    ' top of the dark body.
                                    graphics.FillRectangle(fill, cx - 17.0F, cy - 6.0F, 34.0F, 27.0F)

                                Case "Radios"
                                    ' The antenna starts at cy-25, one pixel inside the body that
                                    ' begins at cy-26, so the body rectangle covers its base.
                                    graphics.DrawLine(outline, cx - 17.0F, cy - 25.0F, cx - 17.0F, cy - 57.0F)
                                    graphics.FillRectangle(shape, cx - 27.0F, cy - 26.0F, 54.0F, 75.0F)
                                    graphics.FillRectangle(fill, cx - 19.0F, cy - 15.0F, 38.0F, 20.0F)
                                    For line = 0 To 2
                                        graphics.DrawLine(outline, cx - 15.0F, cy + 15.0F + line * 8, cx + 15.0F, cy + 15.0F + line * 8)
                                    Next

                                Case "Body cameras", "IT equipment"
                                    graphics.FillRectangle(shape, cx - 36.0F, cy - 27.0F, 72.0F, 54.0F)
                                    ' The lens circle's 32-pixel box starts 16 pixels left of and
                                    ' above the centre, so the lens is centred on (cx, cy). It is
                                    ' filled first and then outlined with the same bounds.
                                    graphics.FillEllipse(fill, cx - 16.0F, cy - 16.0F, 32.0F, 32.0F)
                                    graphics.DrawEllipse(outline, cx - 16.0F, cy - 16.0F, 32.0F, 32.0F)

                                Case "Vehicles"
                                    graphics.FillRectangle(shape, cx - 50.0F, cy - 7.0F, 100.0F, 27.0F)
                                    ' The cabin is a trapezoid whose base lies on the body's top
                                    ' edge at cy-7 and whose roof is at cy-30.
                                    graphics.FillPolygon(shape, {New PointF(cx - 32.0F, cy - 7.0F), New PointF(cx - 16.0F, cy - 30.0F), New PointF(cx + 22.0F, cy - 30.0F), New PointF(cx + 39.0F, cy - 7.0F)})
                                    ' Each wheel spans cy+10 to cy+29, so it hangs 9 pixels below
                                    ' the body's bottom edge at cy+20.
                                    graphics.FillEllipse(Brushes.Black, cx - 34.0F, cy + 10.0F, 19.0F, 19.0F)
                                    graphics.FillEllipse(Brushes.Black, cx + 15.0F, cy + 10.0F, 19.0F, 19.0F)

                                Case Else
                                    graphics.FillRectangle(shape, cx - 35.0F, cy - 35.0F, 70.0F, 70.0F)
                                    graphics.FillRectangle(fill, cx - 26.0F, cy - 26.0F, 52.0F, 13.0F)
                                    graphics.DrawLine(outline, cx - 25.0F, cy + 13.0F, cx + 25.0F, cy + 13.0F)
                            End Select
                            ' The caption is drawn for every category in a 35-pixel band that ends
                            ' 4 pixels above the bottom edge and is inset 4 pixels on each side.
                            ' The StringFormat centres the text both ways inside that band.
                            graphics.DrawString(category, font, Brushes.Black, New RectangleF(4.0F, ClientSize.Height - 39, ClientSize.Width - 8, 35.0F), text)
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Sub
End Class


''' <summary>
''' First-run dialog that collects the first administrator's username, display name and password
''' twice. It closes with OK only after StoreAuth.CreateInitialAdmin returns without throwing.
''' </summary>
Public NotInheritable Class SetupForm
    Inherits WorkforceForm
    Private ReadOnly username As TextBox
    Private ReadOnly display As TextBox
    Private ReadOnly password As TextBox
    Private ReadOnly confirm As TextBox
    Public Sub New()
        Text = "First-run setup | TALRENO Workforce"
        Size = New Size(545, 465)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        Dim title = UiKit.Label("Create the first administrator", 17, True, UiKit.Forest)
        title.Location = New Point(30, 19)
        Dim intro = UiKit.Label("No default passwords are provided. Create an account with 12+ characters.", 9, False, UiKit.Muted)
        intro.Location = New Point(30, 62)
        username = UiKit.Input("Username", 455)
        username.Location = New Point(30, 118)
        display = UiKit.Input("Administrator name", 455)
        display.Location = New Point(30, 172)
        password = UiKit.Input("Password (12+ characters)", 455)
        password.Location = New Point(30, 226)
        password.UseSystemPasswordChar = True
        confirm = UiKit.Input("Repeat password", 455)
        confirm.Location = New Point(30, 280)
        confirm.UseSystemPasswordChar = True
        Dim create = UiKit.Button("Create administrator", True, 210)
        create.Location = New Point(275, 348)
        ' AcceptButton below routes the Enter key to this same handler, so pressing Enter and
        ' clicking the button follow one path.
        AddHandler create.Click, AddressOf CreateAdmin
        Controls.AddRange({title, intro, username, display, password, confirm, create})
        AcceptButton = create
    End Sub
    ''' <summary>
    ''' Only the match between the two password boxes is checked here, and it is checked before the
    ''' store call, so a mismatch never reaches CreateInitialAdmin. Any exception, from this check
    ''' or from the store, is shown by ErrorBox and the form stays open for another try.
    ''' </summary>
    Private Sub CreateAdmin(sender As Object, e As EventArgs)
        Try
            If password.Text <> confirm.Text Then Throw New ArgumentException("Passwords do not match.")
            StoreAuth.CreateInitialAdmin(username.Text, display.Text, password.Text)
            ' Setting DialogResult on a modal form closes it and hands OK back to the caller of
            ' ShowDialog.
            DialogResult = DialogResult.OK
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub
End Class

''' <summary>
''' Sign-in dialog with a banner, username and password. It exposes the session produced by
''' StoreAuth.Login through SignedInUser.
''' </summary>
Public NotInheritable Class LoginForm
    Inherits WorkforceForm
    Private ReadOnly user As TextBox
    Private ReadOnly pwd As TextBox
    ''' <summary>
    ''' Assigned only when Login returns, just before the dialog result becomes OK. A caller should
    ''' read it only after an OK result.
    ''' </summary>
    Public Property SignedInUser As UserSession
    Public Sub New()
        Text = "TALRENO Workforce | Secure Sign In"
        Size = New Size(535, 520)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False

        ' The banner is docked at the top and is 160 pixels tall. The remaining controls are
        ' placed from y 188 downward so they stay clear of it.
        Dim banner As New Panel With {.Dock = DockStyle.Top, .Height = 160, .BackColor = UiKit.Forest}
        Dim logo As New PictureBox With {
            .Size = New Size(94, 94),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.Transparent,
            .Location = New Point(34, 30)
        }
        ' The logo is optional. If the file is missing, the picture box stays empty.
        Dim logoPath = IO.Path.Combine(AppContext.BaseDirectory, "Assets", "talreno-logo.png")
        If IO.File.Exists(logoPath) Then
            ' The image is copied into a new Bitmap and the loaded one is disposed. Image.FromFile
            ' keeps its file open until disposal, so this releases the file while the picture box
            ' keeps the copy.
            Using image = Drawing.Image.FromFile(logoPath)
                logo.Image = New Bitmap(image)
            End Using
        End If
        banner.Controls.Add(logo)
        Dim county = UiKit.Label("MAPLE RIDGE", 17, True, Color.White)
        county.Location = New Point(137, 40)
        Dim title = UiKit.Label("SHERIFF'S OFFICE", 14, True, UiKit.Gold)
        title.Location = New Point(140, 77)
        banner.Controls.AddRange({county, title})

        Dim heading = UiKit.Label("Welcome to TALRENO Workforce", 15, True, UiKit.Forest)
        heading.Location = New Point(33, 188)
        Dim [sub] = UiKit.Label("Sign in to your secure workforce workspace. Activity is audited.", 9, False, UiKit.Muted)
        [sub].Location = New Point(35, 222)
        Dim userLabel = UiKit.Label("Username", 10, True, UiKit.Forest)
        userLabel.Location = New Point(35, 251)
        ' The tab indexes alternate 0 to 4 across label, box, label, box, button. Labels do not
        ' take focus, so Tab moves from username to password to the button.
        userLabel.TabIndex = 0
        user = UiKit.Input("", 455)
        user.Location = New Point(35, 274)
        user.AccessibleName = "Username"
        user.TabIndex = 1
        Dim passwordLabel = UiKit.Label("Password", 10, True, UiKit.Forest)
        passwordLabel.Location = New Point(35, 313)
        passwordLabel.TabIndex = 2
        pwd = UiKit.Input("", 455)
        pwd.Location = New Point(35, 336)
        pwd.AccessibleName = "Password"
        pwd.TabIndex = 3
        pwd.UseSystemPasswordChar = True
        Dim signInButton = UiKit.Button("Sign in", True, 455)
        signInButton.Location = New Point(35, 390)
        signInButton.TabIndex = 4
        AddHandler signInButton.Click, AddressOf SignIn
        AcceptButton = signInButton
        Controls.AddRange({banner, heading, [sub], userLabel, user, passwordLabel, pwd, signInButton})
        ' Focus starts in the username box when the form opens.
        ActiveControl = user
    End Sub

    ''' <summary>
    ''' When Login throws, only the password is cleared. The username is kept for retyping, and the
    ''' dialog stays open with SignedInUser unchanged.
    ''' </summary>
    Private Sub SignIn(sender As Object, e As EventArgs)
        Try
            SignedInUser = StoreAuth.Login(user.Text, pwd.Text)
            DialogResult = DialogResult.OK
        Catch ex As Exception
            pwd.Clear()
            UiKit.ErrorBox(ex)
        End Try
    End Sub
End Class

''' <summary>
''' Dialog that requires a new password for an existing session. It closes with OK only after
''' StoreAuth.ChangePassword succeeds for that session.
''' </summary>
Public NotInheritable Class PasswordChangeForm
    Inherits WorkforceForm
    Public Sub New(session As UserSession)
        Text = "Change temporary password"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(470, 280)
        FormBorderStyle = FormBorderStyle.FixedDialog
        BackColor = Color.White
        Dim label = UiKit.Label("You must set a new password (12+ characters).", 10, False, Nothing)
        label.Location = New Point(20, 15)
        ' pwd and confirm are locals, not fields. The click handler below reads them through its
        ' closure, together with session.
        Dim pwd = UiKit.Input("New password", 400)
        pwd.Location = New Point(20, 66)
        pwd.UseSystemPasswordChar = True
        Dim confirm = UiKit.Input("Confirm new password", 400)
        confirm.Location = New Point(20, 116)
        confirm.UseSystemPasswordChar = True
        Dim save = UiKit.Button("Change password", True, 185)
        save.Location = New Point(238, 173)
        ' Follows the same steps as setup: the two boxes must match before the store is called,
        ' any exception goes to ErrorBox, and the dialog only closes when the result is set to OK.
        AddHandler save.Click, Sub(o As Object, e As EventArgs)
                                   Try
                                       If pwd.Text <> confirm.Text Then Throw New ArgumentException("Passwords do not match.")
                                       StoreAuth.ChangePassword(session, pwd.Text)
                                       DialogResult = DialogResult.OK
                                   Catch ex As Exception
                                       UiKit.ErrorBox(ex)
                                   End Try
                               End Sub
        AcceptButton = save
        Controls.AddRange({label, pwd, confirm, save})
    End Sub
End Class
