Imports System.Drawing.Printing

''' <summary>
''' Previews a PrintDocument supplied by the caller and lets the user pick a printer and print. The
''' same document object is held, so printer, paper and orientation changes made here stay on the
''' caller's document.
''' </summary>
Friend NotInheritable Class TimesheetPrintViewer
    Inherits WorkforceForm

    Private ReadOnly doc As PrintDocument
    ''' <summary>
    ''' AutoZoom starts on, which matches the zoom box's initial "Fit page" entry.
    ''' </summary>
    Private ReadOnly viewer As New PrintPreviewControl With {.Dock = DockStyle.Fill, .AutoZoom = True, .UseAntiAlias = True, .BackColor = Color.FromArgb(225, 221, 232)}
    Private ReadOnly printerLabel As New Label With {.AutoSize = True, .Padding = New Padding(8), .TextAlign = ContentAlignment.MiddleLeft}

    Public Sub New(document As PrintDocument)
        doc = document
        Text = "TALRENO Workforce | Timesheet print preview"
        StartPosition = FormStartPosition.CenterScreen
        ' The size is clamped to the working area of the screen under the cursor. Because the
        ' window then opens maximized, this size is what it restores to.
        Dim workArea As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea
        Size = New Size(Math.Min(1150, workArea.Width), Math.Min(900, workArea.Height))
        MinimumSize = New Size(Math.Min(650, workArea.Width), Math.Min(450, workArea.Height))
        WindowState = FormWindowState.Maximized
        BackColor = Color.White

        Dim toolbar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .WrapContents = True, .Padding = New Padding(8), .BackColor = Color.White}
        Dim fitButton As Button = UiKit.Button("Fit page", False, 95)
        Dim zoomBox As ComboBox = UiKit.Combo(120)
        Dim chooseButton As Button = UiKit.Button("Choose printer", False, 145)
        Dim printButton As Button = UiKit.Button("Print...", True, 100)
        Dim closeButton As Button = UiKit.Button("Close", False, 90)
        zoomBox.Items.AddRange(New Object() {"Fit page", "75%", "100%", "125%", "150%"})
        zoomBox.SelectedIndex = 0

        ' The change event fires only when the index actually changes, so AutoZoom is also set
        ' here for when "Fit page" is already selected.
        AddHandler fitButton.Click, Sub(sender As Object, e As EventArgs)
                                        zoomBox.SelectedIndex = 0
                                        viewer.AutoZoom = True
                                    End Sub
        AddHandler zoomBox.SelectedIndexChanged, Sub(sender As Object, e As EventArgs)
                                                     If zoomBox.SelectedIndex = 0 Then
                                                         viewer.AutoZoom = True
                                                         Exit Sub
                                                     End If
                                                     ' These values are index-aligned with the zoom box
                                                     ' items: "125%" is index 3, giving 1.25. Index 0 is
                                                     ' never read, because fit-page exits above.
                                                     Dim zooms As Double() = {1.0R, 0.75R, 1.0R, 1.25R, 1.5R}
                                                     viewer.AutoZoom = False
                                                     viewer.Zoom = zooms(zoomBox.SelectedIndex)
                                                 End Sub
        AddHandler chooseButton.Click, Sub(sender As Object, e As EventArgs) ChoosePrinter(False)
        AddHandler printButton.Click, Sub(sender As Object, e As EventArgs) ChoosePrinter(True)
        AddHandler closeButton.Click, Sub(sender As Object, e As EventArgs) Me.Close()

        Dim previousButton As Button = UiKit.Button("◀ Previous", False, 105)
        Dim nextButton As Button = UiKit.Button("Next ▶", False, 100)
        Dim pageLabel As Label = UiKit.Label("Page 1", 9.0F, True, Nothing)
        ' StartPage is zero-based, and Previous clamps it at the first page.
        AddHandler previousButton.Click, Sub(o As Object, a As EventArgs) viewer.StartPage = Math.Max(0, viewer.StartPage - 1)
        AddHandler nextButton.Click, Sub(o As Object, a As EventArgs) viewer.StartPage = viewer.StartPage + 1
        ' The label shows the page 1-based, so StartPage 0 reads "Page 1".
        AddHandler viewer.StartPageChanged, Sub(o As Object, a As EventArgs) pageLabel.Text = "Page " & (viewer.StartPage + 1).ToString()

        toolbar.Controls.AddRange(New Control() {fitButton, zoomBox, previousButton, nextButton, pageLabel, chooseButton, printButton, closeButton, printerLabel})
        ' The toolbar is added after the viewer, so it docks to the top first and the viewer fills
        ' the remaining area.
        Controls.Add(viewer)
        Controls.Add(toolbar)
        UpdatePreview()
    End Sub

    Private Sub UpdatePreview()
        ' Without valid printer settings the preview is unbound and the label says so.
        printerLabel.Text = If(doc.PrinterSettings.IsValid, "Printer: " & doc.PrinterSettings.PrinterName, "No printer selected")
        viewer.Document = If(doc.PrinterSettings.IsValid, doc, Nothing)
        ' Pages are regenerated so the preview reflects the current printer and page settings.
        viewer.InvalidatePreview()
    End Sub

    ''' <summary>
    ''' Shared by both buttons. True prints right after the dialog is accepted, and false only
    ''' changes the printer and refreshes the preview.
    ''' </summary>
    Private Sub ChoosePrinter(sendToPrinter As Boolean)
        Try
            ' The dialog writes the chosen printer into doc.PrinterSettings. Selection, page-range
            ' and current-page options are hidden, so the whole document is always printed.
            Using dialog As New PrintDialog With {.Document = doc, .UseEXDialog = True, .AllowSelection = False, .AllowSomePages = False, .AllowCurrentPage = False}
                ' Cancelling leaves the printer, paper and preview unchanged.
                If dialog.ShowDialog(Me) <> DialogResult.OK Then
                    Exit Sub
                End If
                ' Letter is looked up among the chosen printer's sizes. If the printer lists none,
                ' the existing paper size is kept.
                Dim letter As PaperSize = doc.PrinterSettings.PaperSizes.Cast(Of PaperSize)().FirstOrDefault(Function(p) p.Kind = PaperKind.Letter)
                If letter IsNot Nothing Then
                    doc.DefaultPageSettings.PaperSize = letter
                End If
                ' Portrait is forced after every printer choice, whatever the dialog set.
                doc.DefaultPageSettings.Landscape = False
                ' The preview is refreshed before printing, so it matches the pages about to be
                ' sent.
                UpdatePreview()
                If sendToPrinter Then
                    ' The preview leaves its own controller on the document under Mono, which would
                    ' print to the preview again.
                    doc.PrintController = New StandardPrintController()
                    doc.Print()
                End If
            End Using
        Catch ex As Exception
            ' Dialog, paper or print failures are shown to the user instead of propagating out of
            ' the click handler.
            UiKit.ErrorBox(ex)
        End Try
    End Sub
End Class
