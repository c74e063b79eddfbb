Imports System.IO

Friend NotInheritable Class PersonnelPdfViewer

    ''' <summary>
    ''' Private copy of the PDF bytes; it is zeroed once they are written into buffer, on load
    ''' failure, and on Dispose.
    ''' </summary>
    Private ReadOnly data() As Byte
    Private document As Windows.Data.Pdf.PdfDocument
    Private buffer As Windows.Storage.Streams.InMemoryRandomAccessStream
    ''' <summary>
    ''' Zero-based page index, unsigned, so each decrement is guarded against going below zero.
    ''' </summary>
    Private index As UInteger
    ''' <summary>
    ''' Set while loading or rendering; it blocks overlapping renders and navigation, and tells
    ''' Dispose to leave ReleaseBuffer to the running async method.
    ''' </summary>
    Private busy As Boolean
    ''' <summary>
    ''' Set by Dispose; the async methods check it after each Await and stop touching controls
    ''' or the document once it is set.
    ''' </summary>
    Private ended As Boolean

    Public Sub New(ByVal bytes() As Byte)
        ' Cloned so that clearing data never zeroes the caller's array.
        data = CType(bytes.Clone(), Byte())

        Dock = DockStyle.Fill
        BackColor = UiKit.Background

        Dim toolbar = UiKit.Toolbar(DockStyle.Top, Nothing)
        previous = UiKit.Button("Previous", False, 84)
        following = UiKit.Button("Next", False, 74)
        zoom = UiKit.Combo(100)
        zoom.Items.AddRange(New Object() {"Fit", "100%", "150%", "200%"})
        zoom.SelectedIndex = 0
        message = UiKit.Label("Opening PDF...", 9, True, UiKit.Muted)
        toolbar.Controls.AddRange(New Control() {previous, following, zoom, message})
        toolbar.Height = 74
        toolbar.WrapContents = True

        Dim canvas As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = UiKit.Background}
        picture = New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = UiKit.Background}
        canvas.Controls.Add(picture)
        Controls.Add(canvas)
        Controls.Add(toolbar)

        ' Both buttons stay disabled until a finished render sets them from the page position.
        previous.Enabled = False
        following.Enabled = False

        AddHandler Load, AddressOf StartLoad
        AddHandler previous.Click, Async Sub(sender, e)
                                       ' The index = 0 test stops an unsigned 0 - 1, which
                                       ' would overflow.
                                       If busy OrElse index = 0 Then Return
                                       index -= 1UI
                                       Await RenderPage()
                                   End Sub
        AddHandler following.Click, Async Sub(sender, e)
                                        ' With PageCount 3 and index 2, 2 + 1 >= 3, so Next
                                        ' does nothing on the last page.
                                        If busy OrElse document Is Nothing OrElse index + 1UI >= document.PageCount Then Return
                                        index += 1UI
                                        Await RenderPage()
                                    End Sub
        AddHandler zoom.SelectedIndexChanged, AddressOf ApplyZoom
    End Sub

    ''' <summary>
    ''' Fit fills the canvas and lets Zoom mode scale the image. Any other choice sizes the
    ''' undocked picture to the image times the factor, so the AutoScroll canvas can scroll. A
    ''' 1600-pixel-wide render at 150% becomes 2400 pixels wide.
    ''' </summary>
    Private Sub ApplyZoom()
        ' Before the first page exists a zoom change does nothing; RenderPage calls this again
        ' after each new image.
        If picture.Image Is Nothing Then Return
        If zoom.SelectedIndex <= 0 Then
            picture.Dock = DockStyle.Fill
            picture.SizeMode = PictureBoxSizeMode.Zoom
            Return
        End If
        Dim factor = If(zoom.SelectedIndex = 1, 1.0, If(zoom.SelectedIndex = 2, 1.5, 2.0))
        picture.Dock = DockStyle.None
        picture.Location = Point.Empty
        picture.Size = New Size(CInt(picture.Image.Width * factor), CInt(picture.Image.Height * factor))
        picture.SizeMode = PictureBoxSizeMode.StretchImage
    End Sub

    ''' <summary>
    ''' Drops the document reference before disposing the stream it was loaded from.
    ''' </summary>
    Private Sub ReleaseBuffer()
        document = Nothing
        If buffer IsNot Nothing Then
            buffer.Dispose()
            buffer = Nothing
        End If
    End Sub

    Private Async Sub StartLoad(ByVal sender As Object, ByVal e As EventArgs)
        ' Unhooked first so loading runs only once even if Load is raised again.
        RemoveHandler Load, AddressOf StartLoad
        busy = True
        Try
            buffer = New Windows.Storage.Streams.InMemoryRandomAccessStream()
            Using writer As New Windows.Storage.Streams.DataWriter(buffer)
                writer.WriteBytes(data)
                Await writer.StoreAsync()
                ' Detached so that disposing the writer at End Using does not close buffer.
                writer.DetachStream()
            End Using
            ' Cleared as soon as the bytes live in the stream; Finally repeats it for paths
            ' that fail earlier.
            Array.Clear(data, 0, data.Length)
            If ended Then Return

            ' Writing left the position at the end, so it is rewound before the PDF is parsed.
            buffer.Seek(0UL)
            document = Await Windows.Data.Pdf.PdfDocument.LoadFromStreamAsync(buffer)
            If ended Then Return
            If document.PageCount = 0UI Then Throw New InvalidDataException("PDF contains no pages.")
            ' Cleared here because RenderPage returns at once while busy is True.
            busy = False
            Await RenderPage()
        Catch ex As Exception
            If Not ended Then message.Text = "PDF unavailable: " & ex.Message
        Finally
            Array.Clear(data, 0, data.Length)
            busy = False
            ' If Dispose ran during the load it skipped ReleaseBuffer because busy was set, so
            ' the release happens here.
            If ended Then ReleaseBuffer()
        End Try
    End Sub

    Private Async Function RenderPage() As Task
        If busy OrElse ended OrElse document Is Nothing Then Return
        busy = True
        previous.Enabled = False
        following.Enabled = False
        Dim rendered() As Byte = Nothing
        Try
            Using page = document.GetPage(index)
                Using rendering = New Windows.Storage.Streams.InMemoryRandomAccessStream()
                    ' Only the width is fixed, so the height follows the page's aspect ratio.
                    Dim options = New Windows.Data.Pdf.PdfPageRenderOptions With {.DestinationWidth = 1600UI}
                    Await page.RenderToStreamAsync(rendering, options)
                    If ended Then Return
                    If rendering.Size = 0UL Then Throw New InvalidDataException("Windows returned an empty PDF page.")
                    ' The cap is 48 × 1024 × 1024 = 50,331,648 bytes, which also keeps the
                    ' CInt below within range.
                    If rendering.Size > 48UL * 1024UL * 1024UL Then Throw New InvalidDataException("PDF page exceeds preview memory limit.")
                    rendered = New Byte(CInt(rendering.Size) - 1) {}
                    Using reader As New Windows.Storage.Streams.DataReader(rendering.GetInputStreamAt(0UL))
                        Dim loaded = Await reader.LoadAsync(CUInt(rendered.Length))
                        ' A short load means the stream held fewer bytes than its Size
                        ' reported.
                        If loaded <> CUInt(rendered.Length) Then Throw New EndOfStreamException("The rendered PDF page is incomplete.")
                        reader.ReadBytes(rendered)
                    End Using
                    If ended Then Return
                    Using stream = New MemoryStream(rendered, False)
                        ' validateImageData is True so malformed bytes fail here and not when
                        ' the image is drawn.
                        Using loadedImage = Image.FromStream(stream, False, True)
                            Dim previousImage = picture.Image
                            ' A copy is kept because an Image from FromStream depends on its
                            ' stream, which is closed when the Using blocks end.
                            picture.Image = New Bitmap(loadedImage)
                            ' The old image is disposed only after the new one is shown, so
                            ' the PictureBox never holds a disposed image.
                            If previousImage IsNot Nothing Then previousImage.Dispose()
                        End Using
                    End Using
                    ApplyZoom()
                    ' Shown one-based, so index 0 of 5 pages reads "Page 1 / 5".
                    message.Text = "Page " & (index + 1UI).ToString() & " / " & document.PageCount.ToString()
                End Using
            End Using
        Catch ex As Exception
            If Not ended Then message.Text = "Page unavailable: " & ex.Message
        Finally
            ' The rendered page bytes are zeroed on every path, including failures.
            If rendered IsNot Nothing Then Array.Clear(rendered, 0, rendered.Length)
            busy = False
            If ended Then
                ReleaseBuffer()
            Else
                ' Recomputed after every render, so a one-page document leaves both buttons
                ' disabled.
                previous.Enabled = index <> 0UI
                following.Enabled = index + 1UI < document.PageCount
            End If
        End Try
    End Function
End Class
