Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Partial Friend NotInheritable Class PersonnelPhotoEditor
    Inherits WorkforceForm

    ''' <summary>
    ''' The upload limit is 1024 cubed bytes, which matches the 1 GB in the error message that
    ''' OpenPhoto throws. Files of zero length are also rejected.
    ''' </summary>
    Public Const MaxUploadBytes As Long = 1024L * 1024L * 1024L
    ''' <summary>
    ''' This is a working copy of the upload, at most 4096 pixels on its longer side. Rotate changes
    ''' it in place. Crop, paint and output all read from it.
    ''' </summary>
    Private ReadOnly source As Bitmap
    ''' <summary>
    ''' offsetX and offsetY are fractions from 0 to 1 of the slack, which is the source size minus
    ''' the crop side. At 0.5 the crop is centred. MoveCrop clamps them, and Rotate and Reset set
    ''' them back to 0.5.
    ''' </summary>
    Private offsetX As Double = 0.5
    Private offsetY As Double = 0.5
    Private dragging As Boolean
    Private lastPoint As Point
    ''' <summary>
    ''' Only the accept handler sets this. It stays Nothing when the dialog is cancelled.
    ''' </summary>
    Public Property Result As Byte()

    Public Sub New(pathName As String)
        Me.New(OpenPhoto(pathName))
    End Sub

    Public Sub New(bytes As Byte())
        ' This stream is read-only. The private constructor's Using disposes it, as it does the
        ' file stream.
        Me.New(New IO.MemoryStream(bytes, False))
    End Sub

    Private Shared Function OpenPhoto(pathName As String) As IO.Stream
        Dim info As New IO.FileInfo(pathName)
        If info.Length <= 0 OrElse info.Length > MaxUploadBytes Then Throw New ArgumentException("Select an image up to 1 GB.")
        Return New IO.FileStream(pathName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
    End Function

    Private Sub New(input As IO.Stream)
        ' The Using disposes the stream and decoded image even when the size check throws. The
        ' third argument asks the decoder to validate the image data.
        Using stream = input, picture = Image.FromStream(stream, True, True)
            ' CLng makes the pixel count a Long, so very large sides cannot overflow Integer
            ' before the 80 megapixel comparison.
            If CLng(picture.Width) * picture.Height > 80000000L OrElse picture.Width > 24000 OrElse picture.Height > 24000 Then Throw New ArgumentException("Image dimensions exceed the safe decoder limit (80 megapixels / 24,000 pixels per side). Resize the original first.")
            ApplyOrientation(picture)
            ' Only large images shrink. A 6000 x 4000 upload gets scale 4096 / 6000, about 0.683,
            ' and becomes 4096 x 2730. Smaller images keep scale 1.
            Dim scale = Math.Min(1.0R, 4096.0R / Math.Max(picture.Width, picture.Height))
            ' Math.Max keeps each side at least one pixel. A 1 x 10000 strip would scale to 0.41
            ' wide, which rounds to 0, so it is kept at 1.
            source = New Bitmap(Math.Max(1, CInt(picture.Width * scale)), Math.Max(1, CInt(picture.Height * scale)), PixelFormat.Format32bppArgb)
            Using drawing = Graphics.FromImage(source)
                ' The working copy is 32-bit because libgdiplus crashes rotating a 24-bit bitmap.
                ' Clearing to opaque white first makes transparent areas of the upload white.
                drawing.Clear(Color.White)
                drawing.InterpolationMode = InterpolationMode.HighQualityBicubic
                drawing.DrawImage(picture, New Rectangle(0, 0, source.Width, source.Height))
            End Using
        End Using
        Me.Text = "Employee profile photo | Crop and adjust"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(920, 740)
        Me.MinimumSize = New Size(740, 620)
        Me.BackColor = UiKit.Background
        Me.Font = UiKit.F(10, False)
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 4, .Padding = New Padding(18)}
        With layout.ColumnStyles
            .Add(New ColumnStyle(SizeType.Percent, 68))
            .Add(New ColumnStyle(SizeType.Percent, 32))
        End With
        With layout.RowStyles
            .Add(New RowStyle(SizeType.Absolute, 64))
            .Add(New RowStyle(SizeType.Percent, 100))
            .Add(New RowStyle(SizeType.Absolute, 68))
            .Add(New RowStyle(SizeType.Absolute, 56))
        End With
        Dim title = UiKit.Label("Adjust profile photograph", 20, True, UiKit.Forest)
        layout.Controls.Add(title, 0, 0)
        layout.SetColumnSpan(title, 2)
        ' The canvas, zoomBar and live fields are ReadOnly and are set only here. They must exist
        ' before the final RefreshCrop call.
        canvas = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(35, 40, 48), .Cursor = Cursors.SizeAll, .Margin = New Padding(0, 0, 12, 0)}
        layout.Controls.Add(canvas, 0, 1)
        Dim preview As New TableLayoutPanel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(12), .ColumnCount = 1, .RowCount = 3}
        With preview.RowStyles
            .Add(New RowStyle(SizeType.Absolute, 32))
            .Add(New RowStyle(SizeType.Absolute, 190))
            .Add(New RowStyle(SizeType.Percent, 100))
        End With
        preview.Controls.Add(UiKit.Label("LIVE PROFILE PREVIEW", 10, True, UiKit.Forest), 0, 0)
        live = New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = UiKit.Background}
        preview.Controls.Add(live, 0, 1)
        Dim note = UiKit.Label("Drag the image to position the face. Use the zoom slider to crop, rotate to correct orientation, or reset. The final 512 x 512 photo is stored, not the original upload.", 10, False, UiKit.Muted)
        note.AutoSize = False
        note.Dock = DockStyle.Fill
        preview.Controls.Add(note, 0, 2)
        layout.Controls.Add(preview, 1, 1)
        Dim zoom As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(8)}
        Dim zoomLabel = UiKit.Label("ZOOM  100% - 500%", 9, True, UiKit.Forest)
        zoomLabel.Dock = DockStyle.Top
        zoomBar = New TrackBar With {.Minimum = 100, .Maximum = 500, .Value = 100, .TickFrequency = 50, .Dock = DockStyle.Fill, .SmallChange = 10, .LargeChange = 50}
        zoom.Controls.Add(zoomBar)
        zoom.Controls.Add(zoomLabel)
        layout.Controls.Add(zoom, 0, 2)
        Dim orientation = UiKit.Toolbar(DockStyle.Fill, Nothing)
        orientation.WrapContents = True
        Dim rotate = UiKit.Button("Rotate 90°", False, 110)
        Dim reset = UiKit.Button("Reset", False, 80)
        orientation.Controls.AddRange({rotate, reset})
        layout.Controls.Add(orientation, 1, 2)
        Dim buttons = UiKit.Toolbar(DockStyle.Fill, Nothing)
        Dim accept = UiKit.Button("Use profile photo", True, 170)
        Dim cancel = UiKit.Button("Cancel", False, 100)
        cancel.DialogResult = DialogResult.Cancel
        Me.CancelButton = cancel
        buttons.Controls.AddRange({accept, cancel})
        layout.Controls.Add(buttons, 0, 3)
        layout.SetColumnSpan(buttons, 2)
        AddHandler canvas.Paint, AddressOf PaintCrop
        AddHandler canvas.Resize, Sub() canvas.Invalidate()
        AddHandler canvas.MouseDown, Sub(sender, e)
                                         If e.Button = MouseButtons.Left Then
                                             dragging = True
                                             lastPoint = e.Location
                                             ' Capturing the mouse keeps MouseMove and MouseUp
                                             ' arriving while the drag leaves the canvas.
                                             canvas.Capture = True
                                         End If
                                     End Sub
        AddHandler canvas.MouseUp, Sub()
                                       dragging = False
                                       canvas.Capture = False
                                   End Sub
        AddHandler canvas.MouseMove, AddressOf MoveCrop
        ' Only the sign of the wheel delta is used. Each notch moves the zoom by 20 within the
        ' slider's 100 to 500 range, and ValueChanged then redraws.
        AddHandler canvas.MouseWheel, Sub(sender, e) zoomBar.Value = Math.Max(100, Math.Min(500, zoomBar.Value + If(e.Delta > 0, 20, -20)))
        AddHandler zoomBar.ValueChanged, Sub() RefreshCrop()
        AddHandler rotate.Click, Sub()
                                     ' Rotating swaps the width and height, so the old offsets no
                                     ' longer fit the new axes. That is why the crop is centred
                                     ' again.
                                     source.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                     offsetX = 0.5
                                     offsetY = 0.5
                                     RefreshCrop()
                                 End Sub
        AddHandler reset.Click, Sub()
                                    offsetX = 0.5
                                    offsetY = 0.5
                                    ' If the zoom is already 100, ValueChanged does not fire. The
                                    ' explicit RefreshCrop below covers that case.
                                    zoomBar.Value = 100
                                    RefreshCrop()
                                End Sub
        AddHandler accept.Click, Sub()
                                     ' The saved photo always comes from the current crop at 512 x
                                     ' 512, never from the upload.
                                     Using cropped = CropBitmap(512), buffer As New IO.MemoryStream()
                                         cropped.Save(buffer, ImageFormat.Jpeg)
                                         Result = buffer.ToArray()
                                     End Using
                                     ' Result is filled before DialogResult is set, so a caller
                                     ' that sees OK can read the bytes.
                                     Me.DialogResult = DialogResult.OK
                                     Me.Close()
                                 End Sub
        Me.Controls.Add(layout)
        ' This draws the first preview. The zoom value was set before its handler was attached, so
        ' no earlier refresh happened.
        RefreshCrop()
    End Sub

    Private Shared Sub ApplyOrientation(image As Image)
        ' The method returns early when the image has no property &H112.
        If Array.IndexOf(image.PropertyIdList, &H112) < 0 Then Return
        Dim item = image.GetPropertyItem(&H112)
        If item Is Nothing OrElse item.Value.Length < 2 Then Return
        ' The first two bytes are read as a 16-bit value. Values 2 to 8 each map to one rotation
        ' or flip. Any other value leaves the image unchanged.
        Select Case BitConverter.ToUInt16(item.Value, 0)
            Case 2 : image.RotateFlip(RotateFlipType.RotateNoneFlipX)
            Case 3 : image.RotateFlip(RotateFlipType.Rotate180FlipNone)
            Case 4 : image.RotateFlip(RotateFlipType.RotateNoneFlipY)
            Case 5 : image.RotateFlip(RotateFlipType.Rotate90FlipX)
            Case 6 : image.RotateFlip(RotateFlipType.Rotate90FlipNone)
            Case 7 : image.RotateFlip(RotateFlipType.Rotate270FlipX)
            Case 8 : image.RotateFlip(RotateFlipType.Rotate270FlipNone)
        End Select
    End Sub

    Private Function CropSource() As RectangleF
        ' The crop side is the source's shorter side times 100 over the zoom. For a 4096 x 2730
        ' source at zoom 200, the side is 1365 and the centred origin is (1365.5, 682.5).
        Dim side = CSng(Math.Min(source.Width, source.Height) * 100.0R / zoomBar.Value)
        Return New RectangleF(CSng((source.Width - side) * offsetX), CSng((source.Height - side) * offsetY), side, side)
    End Function

    Private Function Frame() As Rectangle
        ' The frame is the canvas's shorter side less 28 pixels. A 600 x 500 canvas gives a
        ' 472-pixel square at (64, 14).
        Dim side = Math.Max(1, Math.Min(canvas.ClientSize.Width, canvas.ClientSize.Height) - 28)
        Return New Rectangle((canvas.ClientSize.Width - side) \ 2, (canvas.ClientSize.Height - side) \ 2, side, side)
    End Function

    Private Sub PaintCrop(sender As Object, e As PaintEventArgs)
        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        Dim box = Frame()
        Dim crop = CropSource()
        ' The crop is drawn into the frame with the source scaled to fit.
        e.Graphics.DrawImage(source, box, crop.X, crop.Y, crop.Width, crop.Height, GraphicsUnit.Pixel)
        Using pen As New Pen(Color.White, 2)
            e.Graphics.DrawRectangle(pen, box)
        End Using
        Using pen As New Pen(Color.FromArgb(125, Color.White))
            For index = 1 To 2
                ' Here \ binds more loosely than *, so the width times the index is divided by 3.
                ' With a frame 472 wide, the grid lines fall at 157 and 314.
                Dim x = box.Left + box.Width * index \ 3
                Dim y = box.Top + box.Height * index \ 3
                e.Graphics.DrawLine(pen, x, box.Top, x, box.Bottom)
                e.Graphics.DrawLine(pen, box.Left, y, box.Right, y)
            Next
        End Using
    End Sub

    Private Sub MoveCrop(sender As Object, e As MouseEventArgs)
        If Not dragging Then Return
        Dim crop = CropSource()
        ' This gives the source pixels per screen pixel. With a 1365-pixel crop in a 472-pixel
        ' frame, it is about 2.89.
        Dim movedPerPosition = crop.Width / Math.Max(1, Frame().Width)
        ' Subtracting the change makes the image follow the cursor. With the numbers above and a
        ' slack of 2731, a 10-pixel drag to the right lowers offsetX by about 0.0106. The guard
        ' skips the axis when the crop already covers it.
        If source.Width > crop.Width Then offsetX = Math.Max(0.0R, Math.Min(1.0R, offsetX - (e.X - lastPoint.X) * movedPerPosition / (source.Width - crop.Width)))
        If source.Height > crop.Height Then offsetY = Math.Max(0.0R, Math.Min(1.0R, offsetY - (e.Y - lastPoint.Y) * movedPerPosition / (source.Height - crop.Height)))
        lastPoint = e.Location
        RefreshCrop()
    End Sub

    Private Function CropBitmap(size As Integer) As Bitmap
        ' The caller owns the returned bitmap and must dispose it.
        Dim destination = New Bitmap(size, size, PixelFormat.Format24bppRgb)
        Dim crop = CropSource()
        Using drawing = Graphics.FromImage(destination)
            drawing.InterpolationMode = InterpolationMode.HighQualityBicubic
            drawing.DrawImage(source, New Rectangle(0, 0, size, size), crop.X, crop.Y, crop.Width, crop.Height, GraphicsUnit.Pixel)
        End Using
        Return destination
    End Function

    Private Sub RefreshCrop()
        canvas.Invalidate()
        ' The old preview is disposed only after the new one is assigned, so the PictureBox never
        ' shows a disposed image. The designer's Dispose releases the last preview.
        Dim previous = live.Image
        live.Image = CropBitmap(160)
        If previous IsNot Nothing Then previous.Dispose()
    End Sub
End Class
