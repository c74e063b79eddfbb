Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

''' <summary>
''' Draws a one-page time sheet onto a fixed 540 by 720 point canvas, then scales that canvas to fit
''' the page. ShowPreview is the only member that draws. The header, the table body and the summary
''' all use canvas coordinates.
''' </summary>
Public NotInheritable Class PrintTimesheet
    ''' <summary>
    ''' The private constructor stops instances from being created; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every coordinate below is a canvas point, and the PrintPage handler maps this width and
    ''' CanvasHeight onto the printable margins.
    ''' </summary>
    Private Const CanvasWidth As Single = 540.0F
    Private Const CanvasHeight As Single = 720.0F
    ''' <summary>
    ''' The header row starts here, and 103 plus HeaderHeight gives the 125 at which the row body
    ''' starts.
    ''' </summary>
    Private Const TableStart As Single = 103.0F
    Private Const HeaderHeight As Single = 22.0F
    ''' <summary>
    ''' Body rows are stretched or squeezed vertically so that they end exactly here, which leaves
    ''' room for the summary drawn at 522.
    ''' </summary>
    Private Const BodyLimit As Single = 515.0F
    Private Shared ReadOnly Ink As Color = Color.FromArgb(34, 32, 45)
    Private Shared ReadOnly Accent As Color = Color.FromArgb(58, 34, 80)
    Private Shared ReadOnly Edge As Color = Color.FromArgb(180, 181, 190)
    Private Shared ReadOnly Pale As Color = Color.FromArgb(240, 239, 245)

    ''' <summary>
    ''' The widths sum to 540, matching CanvasWidth. They must stay the same length and order as
    ''' Heads, because BuildRows and the drawing loop index both arrays by position.
    ''' </summary>
    Private Shared ReadOnly Widths() As Single = {58.0F, 65.0F, 36.0F, 31.0F, 31.0F, 30.0F, 33.0F, 27.0F, 26.0F, 25.0F, 27.0F, 24.0F, 30.0F, 30.0F, 67.0F}
    Private Shared ReadOnly Heads() As String = {"Date", "Scheduled", "Actual", "OT start", "OT end", "OT total", "Total hrs", "Vac", "Hol", "Sick", "Pers", "Corps", "Military", "Other", "Explanation"}
    ''' <summary>
    ''' This is index 14, the last column, which BuildRows fills with wrapped note text instead of a
    ''' value.
    ''' </summary>
    Private Shared ReadOnly NoteColumn As Integer = Heads.Length - 1

    ''' <summary>
    ''' One drawn table line. A day whose note needs more than four wrapped lines produces extra
    ''' continuation rows.
    ''' </summary>
    Private Class PrintRow
        Public Values() As String
        ''' <summary>
        ''' The height is in canvas units before the body's vertical scale is applied.
        ''' </summary>
        Public Height As Single
        ''' <summary>
        ''' This is set from the entry index, not the row index, so continuation rows share their
        ''' day's shading.
        ''' </summary>
        Public Alternate As Boolean
        ''' <summary>
        ''' When true, an accent line is drawn across the top of the row.
        ''' </summary>
        Public Boundary As Boolean
    End Class

    ''' <summary>
    ''' Zero becomes an empty cell unless blankZero is False, so 0 gives "" and 7.5 gives "7.50",
    ''' formatted in the invariant culture.
    ''' </summary>
    Private Shared Function Hours(ByVal n As Decimal, Optional ByVal blankZero As Boolean = True) As String
        Return If(blankZero AndAlso n = 0D, "", n.ToString("0.00", Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' A value that parses in the invariant culture is reformatted as MM-dd-yyyy; anything else is
    ''' returned as its original text.
    ''' </summary>
    Private Shared Function DateText(ByVal o As Object) As String
        Dim v As DateTime, t = Convert.ToString(o, Globalization.CultureInfo.InvariantCulture)
        Return If(DateTime.TryParse(t, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, v), v.ToString("MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture), t)
    End Function

    ''' <summary>
    ''' Starting at the font's size, tries smaller sizes in 0.4-point steps until the measured text
    ''' fits the rectangle, with 5.2 points as the lower limit. For example, text that first fits at
    ''' 6.8 points from an 8-point font tries 8, 7.6, 7.2 and then 6.8. Empty text or a rectangle
    ''' with no area draws nothing.
    ''' </summary>
    Private Shared Sub TextIn(ByVal g As Graphics, ByVal value As String, ByVal f As Font, ByVal color As Color, ByVal r As RectangleF, Optional ByVal center As Boolean = False, Optional ByVal shrink As Boolean = True, Optional ByVal singleLine As Boolean = False)
        If String.IsNullOrEmpty(value) OrElse r.Width <= 0 OrElse r.Height <= 0 Then Return
        Using l As New StringFormat() With {.Alignment = If(center, StringAlignment.Center, StringAlignment.Near), .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter}
            If singleLine Then l.FormatFlags = l.FormatFlags Or StringFormatFlags.NoWrap
            Dim size = f.Size
            If shrink Then
                Do While size > 5.2F
                    Using t As New Font(f.FontFamily, size, f.Style, GraphicsUnit.Point)
                        ' The wrapped height must fit, and for single-line text the unwrapped
                        ' width must also fit, because NoWrap text would otherwise be trimmed with
                        ' an ellipsis.
                        Dim fits = g.MeasureString(value, t, r.Size, l).Height <= r.Height AndAlso (Not singleLine OrElse g.MeasureString(value, t).Width <= r.Width)
                        If fits Then Exit Do
                    End Using
                    size -= 0.4F
                Loop
            End If
            ' The Max clamp covers a final decrement that drops below 5.2, so text is never drawn
            ' smaller than that.
            Using t As New Font(f.FontFamily, Math.Max(5.2F, size), f.Style, GraphicsUnit.Point), b As New SolidBrush(color) : g.DrawString(value, t, b, r, l) : End Using
        End Using
    End Sub

    Private Shared Sub Fill(ByVal g As Graphics, ByVal color As Color, ByVal r As RectangleF)
        Using t As New SolidBrush(color) : g.FillRectangle(t, r) : End Using
    End Sub

    ''' <summary>
    ''' A fillColor left at Nothing is Color.Empty, so only the border is drawn; the 0.45-wide Edge
    ''' border is always drawn.
    ''' </summary>
    Private Shared Sub Box(ByVal g As Graphics, ByVal r As RectangleF, Optional ByVal fillColor As Color = Nothing)
        If Not fillColor.IsEmpty Then Fill(g, fillColor, r)
        Using p As New Pen(Edge, 0.45F) : g.DrawRectangle(p, r.X, r.Y, r.Width, r.Height) : End Using
    End Sub

    ''' <summary>
    ''' Reads "Section 2" from the first row whose Category matches and prints it with up to two
    ''' decimals, so 12.50 becomes "12.5 h". First throws if no row matches.
    ''' </summary>
    Private Shared Function Balance(ByVal projection As DataTable, ByVal category As String) As String
        Return (CDec(projection.AsEnumerable().First(Function(r) CStr(r("Category")) = category)("Section 2"))).ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " h"
    End Function

    ''' <summary>
    ''' Normalizes CR and CRLF to LF and breaks the text into paragraphs. An empty paragraph,
    ''' including null input, yields one empty line, so every entry gets at least one row in
    ''' BuildRows. Each paragraph is cut greedily into lines that fit the width.
    ''' </summary>
    Private Shared Function NoteLines(ByVal g As Graphics, ByVal value As String, ByVal f As Font, ByVal width As Single) As List(Of String)
        Dim lines As New List(Of String)
        For Each paragraph In (If(value, "")).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
            If paragraph.Length = 0 Then lines.Add("") : Continue For
            Do While paragraph.Length > 0
                ' At most 200 characters are measured per line, so a long paragraph is handled in
                ' pieces.
                Dim length = Math.Min(paragraph.Length, 200)
                ' Removes one character at a time until the prefix fits. Stopping at a length of 1
                ' guarantees progress even when a single character is wider than the column.
                Do While length > 1 AndAlso g.MeasureString(paragraph.Substring(0, length), f).Width > width : length -= 1 : Loop
                If length < paragraph.Length Then
                    ' Searches backward from the last kept character for a space so that words
                    ' stay whole. For "leave early today" where "leave early t" fits, the space at
                    ' index 11 gives length 12, the line "leave early " and then "today". A space
                    ' at index 0 is ignored.
                    Dim gap = paragraph.LastIndexOf(" "c, length - 1, length)
                    If gap > 0 Then length = gap + 1
                End If
                lines.Add(paragraph.Substring(0, length))
                paragraph = paragraph.Substring(length)
            Loop
        Next
        Return lines
    End Function

    ''' <summary>
    ''' True when SectionApproval.Locked returns true for ApprovedThrough and the first section's
    ''' end, or when Status is one of the three listed values.
    ''' </summary>
    Private Shared Function SecondSectionReleased(ByVal info As DataRow) As Boolean
        Return SectionApproval.Locked(CStr(info("ApprovedThrough")), SectionApproval.FirstEnd(info)) OrElse {"SupervisorApproved", "CommandApproved", "PayrollApproved"}.Contains(CStr(info("Status")))
    End Function

    ''' <summary>
    ''' Keeps the count and order of entries. While the second section is not released, any entry
    ''' dated after FirstEnd is replaced by a record that carries only its WorkDate, so that day
    ''' prints with a date and blank values.
    ''' </summary>
    Public Shared Function EntriesForPrint(ByVal info As DataRow, ByVal entries As IEnumerable(Of TimeEntryRecord)) As List(Of TimeEntryRecord)
        Dim firstEnd = SectionApproval.FirstEnd(info), released = SecondSectionReleased(info)
        Return entries.Select(Function(r) If(released OrElse r.WorkDate.Date <= firstEnd, r, New TimeEntryRecord With {.WorkDate = r.WorkDate})).ToList()
    End Function

    ''' <summary>
    ''' Turns each entry into one row per four note lines. The first row carries every value; later
    ''' rows carry only the date and "cont." plus their note lines.
    ''' </summary>
    Private Shared Function BuildRows(ByVal g As Graphics, ByVal entries As List(Of TimeEntryRecord), ByVal f As Font, ByVal singlePay As Boolean, ByVal cutoff As Date) As List(Of PrintRow)
        Dim rows As New List(Of PrintRow)
        ' Short periods get taller rows. For example, 14 rows of 24 total 336, which the body's
        ' 390 points of space stretch by about 1.16, while 28 rows of 13 total 364 and stretch by
        ' about 1.07.
        Dim baseHeight As Single = If(entries.Count <= 14, 24.0F, 13.0F)
        For index = 0 To entries.Count - 1
            Dim entry = entries(index)
            Dim notes = NoteLines(g, entry.Reason, f, Widths(NoteColumn) - 5.0F)
            For segment = 0 To notes.Count - 1 Step 4
                Dim visible As String()
                If segment = 0 Then
                    ' An off day with no scheduled shift prints OFF.
                    Dim scheduled As String = If(entry.IsOff AndAlso entry.ScheduledShift = "", "OFF", entry.ScheduledShift)
                    ' Actual uses ActualShiftHours when it has a value. Otherwise a record not in
                    ' the new work format with non-zero WorkedHours shows those hours with an
                    ' asterisk, which matches the footer's legacy note. The note cell is filled
                    ' later.
                    visible = {entry.WorkDate.ToString("MM-dd-yyyy"), scheduled, If(entry.ActualShiftHours.HasValue, Hours(entry.ActualShiftHours.Value), If(entry.NewWorkFormat OrElse entry.WorkedHours = 0, "", Hours(entry.WorkedHours) & "*")), entry.OTStart, entry.OTEnd, Hours(entry.OTTotal), Hours(entry.WorkPlusLeave), Hours(entry.Vacation), Hours(entry.Holiday), Hours(entry.Sick), Hours(entry.Personal), Hours(entry.Corps), Hours(entry.MilitaryLeave), Hours(entry.OtherEntryHours), ""}
                Else
                    ' Upper bound NoteColumn gives 15 elements, all Nothing, and TextIn skips
                    ' Nothing values, so the cells stay blank.
                    visible = New String(NoteColumn) {}
                    visible(0) = entry.WorkDate.ToString("MM-dd-yyyy") : visible(1) = "cont."
                End If
                ' The last segment may hold fewer than four lines; for example, six note lines
                ' give segments of 4 and then 2.
                Dim count As Integer = Math.Min(4, notes.Count - segment)
                visible(NoteColumn) = String.Join(vbLf, notes.Skip(segment).Take(count))
                ' Height grows to fit the note lines plus 4 points of padding. Boundary is set
                ' only for split periods, only on the first row of the entry dated at the cutoff.
                rows.Add(New PrintRow With {.Values = visible, .Height = Math.Max(baseHeight, count * f.GetHeight(g) + 4.0F), .Alternate = (index Mod 2 = 1), .Boundary = (Not singlePay AndAlso segment = 0 AndAlso entry.WorkDate = cutoff)})
            Next
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Filters entries through EntriesForPrint, sorts them by date and sets up a portrait
    ''' PrintDocument. It then wires the print handlers and shows the document modally in
    ''' TimesheetPrintViewer. marks may be Nothing.
    ''' </summary>
    Public Shared Sub ShowPreview(ByVal info As DataRow, ByVal entries As List(Of TimeEntryRecord), ByVal projection As DataTable, ByVal unsaved As Boolean, Optional ByVal marks As Dictionary(Of String, SignatureStore.Mark) = Nothing)
        Dim visibleEntries = EntriesForPrint(info, entries)
        Dim orderedEntries = visibleEntries.OrderBy(Function(r) r.WorkDate).ToList()
        Dim singlePay = BiweeklyPeriods.IsSingle(info)
        ' The cutoff is the day after FirstEnd, the first day of the second half, and the boundary
        ' line is drawn above it.
        Dim cutoff As Date = SectionApproval.FirstEnd(info).AddDays(1)
        Dim split = PayrollReview.SplitTable(info, orderedEntries)
        Using document As New PrintDocument()
            document.DocumentName = "TALRENO Time Sheet - " & CStr(info("FullName"))
            document.DefaultPageSettings.Landscape = False
            ' Margins are in hundredths of an inch, so each is a quarter inch.
            document.DefaultPageSettings.Margins = New Printing.Margins(25, 25, 25, 25)
            ' An invalid default printer falls back to the first installed printer so that paper
            ' sizes can be read. With no printers, the defaults are kept.
            If Not document.PrinterSettings.IsValid AndAlso Printing.PrinterSettings.InstalledPrinters.Count > 0 Then document.PrinterSettings.PrinterName = Printing.PrinterSettings.InstalledPrinters(0)
            If document.PrinterSettings.IsValid Then
                Dim letter = document.PrinterSettings.PaperSizes.Cast(Of PaperSize).FirstOrDefault(Function(p) p.Kind = PaperKind.Letter)
                If letter IsNot Nothing Then document.DefaultPageSettings.PaperSize = letter
            End If
            ' page, y and rows are captured by the handlers below and persist between their calls.
            ' y is the index of the next row to draw.
            Dim page As Integer = 0
            Dim y As Integer = 0
            Dim rows As List(Of PrintRow) = Nothing
            ' Resets state before every print run, so a preview and a later real print each start
            ' at page 1 and rebuild rows against the new device.
            AddHandler document.BeginPrint, Sub()
                                                page = 0 : y = 0 : rows = Nothing
                                            End Sub
            AddHandler document.PrintPage, Sub(sender, e)
                                               Dim g = e.Graphics
                                               page += 1
                                               Dim margin = e.MarginBounds, printable = e.PageSettings.PrintableArea
                                               ' Mono reports no printable area; the whole page
                                               ' then counts as printable.
                                               If printable.IsEmpty Then printable = e.PageBounds
                                               ' Intersects the margin bounds with the printable
                                               ' area, both in hundredths of an inch, so that
                                               ' nothing falls in the printer's hard margins.
                                               Dim left = Math.Max(CSng(margin.Left), printable.Left), top = Math.Max(CSng(margin.Top), printable.Top), right = Math.Min(CSng(margin.Right), printable.Right), bottom = Math.Min(CSng(margin.Bottom), printable.Bottom)
                                               margin = Rectangle.FromLTRB(CInt(Math.Ceiling(left)), CInt(Math.Ceiling(top)), CInt(Math.Floor(right)), CInt(Math.Floor(bottom)))
                                               ' 0.72 converts hundredths of an inch to points, and
                                               ' the smaller ratio keeps the whole canvas on the
                                               ' page. For example, an untrimmed 800 by 1050 area
                                               ' is 576 by 756 points, giving ratios of 1.067 and
                                               ' 1.05, so the scale is 1.05.
                                               Dim scale As Single = CSng(Math.Min(margin.Width * 0.72 / CanvasWidth, margin.Height * 0.72 / CanvasHeight))
                                               g.PageUnit = GraphicsUnit.Point
                                               ' Subtracts the hard margins because the Graphics
                                               ' origin is the printable corner. It also centers
                                               ' the canvas horizontally, so the example above
                                               ' shifts by (576 - 567) / 2 = 4.5 points, and aligns
                                               ' it to the top.
                                               g.TranslateTransform(CSng((margin.Left - e.PageSettings.HardMarginX) * 0.72) + (CSng(margin.Width * 0.72) - CanvasWidth * scale) / 2.0F, CSng((margin.Top - e.PageSettings.HardMarginY) * 0.72))
                                               g.ScaleTransform(scale, scale)

                                               Using title As New Font("Segoe UI", 14, FontStyle.Bold), bold As New Font("Segoe UI", 8, FontStyle.Bold), body As New Font("Segoe UI", 7), small As New Font("Segoe UI", 6.4F), tiny As New Font("Segoe UI", 6.5F)
                                                   ' Rows are built once, with this page's transformed
                                                   ' Graphics, so note wrapping is measured in canvas
                                                   ' units.
                                                   If rows Is Nothing Then rows = BuildRows(g, orderedEntries, tiny, singlePay, cutoff)
                                                   DrawHeader(g, info, projection, unsaved, singlePay, title, bold, body, small)
                                                   Dim x As Single = 0
                                                   For i = 0 To Heads.Length - 1
                                                       Dim heading As New RectangleF(x, TableStart, Widths(i), HeaderHeight)
                                                       Box(g, heading, Accent)
                                                       TextIn(g, Heads(i), If(i <= 1, bold, small), Color.White, RectangleF.Inflate(heading, -1.0F, -1.0F), True)
                                                       x += Widths(i)
                                                   Next
                                                   ' 125 is TableStart plus HeaderHeight.
                                                   Dim currentY As Single = 125.0F
                                                   ' Fits all rows between 125 and BodyLimit, so the
                                                   ' whole table always fits on one page. The Max call
                                                   ' guards against a zero height sum.
                                                   Dim scaleY As Single = If(rows.Count = 0, 1.0F, (BodyLimit - currentY) / Math.Max(1.0F, rows.Sum(Function(r) r.Height)))
                                                   ' Save and Restore confine the vertical scale to the
                                                   ' body, so the header and summary are not distorted.
                                                   ' currentY restarts at 0 in the translated space.
                                                   Dim saved = g.Save() : g.TranslateTransform(0, currentY) : g.ScaleTransform(1, scaleY) : currentY = 0
                                                   Do While y < rows.Count
                                                       Dim row = rows(y)
                                                       x = 0
                                                       For i = 0 To Widths.Length - 1
                                                           Dim cell As New RectangleF(x, currentY, Widths(i), row.Height)
                                                           ' The OT total column is always pale; other cells
                                                           ' use the row's alternating shade.
                                                           Dim shade = If(i = 5, Pale, If(row.Alternate, Color.FromArgb(248, 248, 250), Color.White))
                                                           Box(g, cell, shade)
                                                           If i = NoteColumn Then
                                                               ' The note is drawn line by line without TextIn so
                                                               ' that the wrapping from NoteLines is kept and not
                                                               ' shrunk. The block of lines is centered vertically
                                                               ' in the cell.
                                                               Dim noteLines = row.Values(i).Split(vbLf)
                                                               Dim noteHeight = tiny.GetHeight(g)
                                                               Dim noteY = cell.Y + (cell.Height - noteLines.Length * noteHeight) / 2.0F
                                                               Using noteFormat As New StringFormat(StringFormatFlags.NoWrap), noteBrush As New SolidBrush(Ink)
                                                                   For Each noteLine In noteLines
                                                                       g.DrawString(noteLine, tiny, noteBrush, New PointF(cell.X + 2.0F, noteY), noteFormat)
                                                                       noteY += noteHeight
                                                                   Next
                                                               End Using
                                                           Else
                                                               ' The date column is single-line so it never wraps.
                                                               ' The first two columns use the bold font.
                                                               TextIn(g, row.Values(i), If(i <= 1, bold, small), Ink, RectangleF.Inflate(cell, -1.6F, -1.0F), True, True, i = 0)
                                                           End If
                                                           x += Widths(i)
                                                       Next
                                                       If row.Boundary Then
                                                           ' The line runs across the full canvas at the row's
                                                           ' top edge, separating the two halves.
                                                           Using pen As New Pen(Accent, 1.2F) : g.DrawLine(pen, 0, currentY, CanvasWidth, currentY) : End Using
                                                       End If
                                                       currentY += row.Height : y += 1
                                                   Loop
                                                   ' HasMorePages is always False here, so everything
                                                   ' prints on one page.
                                                   g.Restore(saved) : e.HasMorePages = False
                                                   ' An unsaved sheet with no ApprovedThrough gets
                                                   ' Nothing for marks, so no signatures are drawn.
                                                   DrawSummary(g, 522.0F, info, orderedEntries, split, singlePay, bold, body, small, If(unsaved AndAlso CStr(info("ApprovedThrough")) = "", Nothing, marks))
                                                   ' Passing False to Hours makes zero totals print as
                                                   ' "0.00" instead of blank.
                                                   Dim totalText = "Total work: " & Hours(orderedEntries.Sum(Function(r) r.WorkedHours), False) & " h | Coded: " & Hours(orderedEntries.Sum(Function(r) r.WorkPlusLeave), False) & " h"
                                                   If orderedEntries.Any(Function(r) Not r.NewWorkFormat AndAlso r.WorkedHours <> 0D) Then totalText &= " | * Legacy total"
                                                   ' Comp has no column of its own, so a non-zero Comp
                                                   ' value is flagged here.
                                                   If orderedEntries.Any(Function(r) r.Comp <> 0D) Then totalText &= " | Includes previously coded leave not shown separately."
                                                   ' These are the same Marker values that DrawHeader
                                                   ' appends to the balance labels, which is why "*"
                                                   ' and "#" get footnotes.
                                                   Dim footerMarkers = projection.AsEnumerable().Select(Function(r) CStr(r("Marker"))).ToList()
                                                   Dim footerNote = ""
                                                   If footerMarkers.Any(Function(m) m.Contains("*")) Then footerNote = "* No active opening balance; ledger total shown."
                                                   If footerMarkers.Any(Function(m) m.Contains("#")) Then footerNote &= If(footerNote = "", "", " ") & "# Usage before opening balance excluded."
                                                   ' With a footnote, the total line moves up to 699
                                                   ' and the note sits below it; otherwise the total
                                                   ' alone sits at 706.
                                                   If footerNote <> "" Then TextIn(g, totalText, small, Ink, New RectangleF(0, 699.0F, 460.0F, 8.0F)) : TextIn(g, footerNote, small, Ink, New RectangleF(0, 707.0F, 460.0F, 11.0F)) Else TextIn(g, totalText, small, Ink, New RectangleF(0, 706.0F, 460.0F, 13.0F))
                                                   TextIn(g, "Page " & page.ToString(), small, Ink, New RectangleF(466.0F, 706.0F, 74.0F, 13.0F), True)
                                               End Using
                                           End Sub
            Using viewer As New TimesheetPrintViewer(document) : viewer.ShowDialog() : End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws the logo if its file exists, the titles and a status box. It then draws employee and
    ''' pay-period boxes and four leave-balance cells taken from projection.
    ''' </summary>
    Private Shared Sub DrawHeader(ByVal g As Graphics, ByVal info As DataRow, ByVal projection As DataTable, ByVal unsaved As Boolean, ByVal singlePay As Boolean, ByVal title As Font, ByVal bold As Font, ByVal body As Font, ByVal small As Font)
        Dim logoPath = IO.Path.Combine(AppContext.BaseDirectory, "Assets", "talreno-logo.png")
        If IO.File.Exists(logoPath) Then
            Using logo = Image.FromFile(logoPath)
                ' Fits the logo into a 39 by 39 box while keeping its aspect ratio. A 200 by 100
                ' image scales by 0.195 to 39 by 19.5 and is centered at y 9.75.
                Dim scale As Single = Math.Min(39.0F / logo.Width, 39.0F / logo.Height), width = logo.Width * scale, height = logo.Height * scale
                g.DrawImage(logo, New RectangleF((39.0F - width) / 2.0F, (39.0F - height) / 2.0F, width, height))
            End Using
        End If
        TextIn(g, "RIVERTON PUBLIC SAFETY AGENCY", bold, Accent, New RectangleF(47, 0, 385, 13)) : TextIn(g, If(singlePay, "Biweekly time sheet", "Employee time sheet"), title, Ink, New RectangleF(47, 13, 380, 24))
        ' An unsaved draft adds the approval status on a second line only when ApprovedThrough is
        ' set. A saved sheet shows the status in upper case.
        Box(g, New RectangleF(430, 4, 110, 29), Pale) : TextIn(g, If(unsaved, "UNSAVED DRAFT" & If(CStr(info("ApprovedThrough")) <> "", vbLf & SectionApproval.DisplayStatus(info), ""), SectionApproval.DisplayStatus(info).ToUpperInvariant()), bold, Accent, New RectangleF(433, 5, 104, 27), True)
        Fill(g, Accent, New RectangleF(0, 42, CanvasWidth, 2.0F))
        Box(g, New RectangleF(0, 47, 330, 31)) : Box(g, New RectangleF(335, 47, 205, 31))
        TextIn(g, "EMPLOYEE  /  DSN " & CStr(info("DSN")), small, Accent, New RectangleF(4, 47, 322, 8), shrink:=True, singleLine:=True) : TextIn(g, CStr(info("FullName")) & "  |  " & CStr(info("PositionTitle")), bold, Ink, New RectangleF(4, 55, 322, 12), shrink:=True, singleLine:=True) : TextIn(g, CStr(info("Division")) & "  |  Hire: " & DateText(info("HireDate")), body, Ink, New RectangleF(4, 67, 322, 10), shrink:=True, singleLine:=True)
        TextIn(g, "PAY PERIOD", small, Accent, New RectangleF(339, 48, 197, 9)) : TextIn(g, DateText(info("StartDate")) & " - " & DateText(info("EndDate")), bold, Ink, New RectangleF(339, 57, 197, 19), shrink:=True, singleLine:=True)
        Dim categories() As String = {"Vacation", "Holiday", "Sick", "Personal"}
        Using balanceFont As New Font("Segoe UI", 12, FontStyle.Bold), balanceLabel As New Font("Segoe UI", 9.5F, FontStyle.Bold)
            For index = 0 To categories.Length - 1
                ' Cells start every 135 points (0, 135, 270, 405). First throws if a category row
                ' is missing, as Balance does.
                Dim x As Single = index * 135.0F, marker = CStr(projection.AsEnumerable().First(Function(r) CStr(r("Category")) = categories(index))("Marker"))
                ' The 59-wide label is followed by the value at x + 61, 71 wide, so the last cell
                ' ends at 537.
                Box(g, New RectangleF(x, 83, 59, 15), Pale) : TextIn(g, categories(index) & marker, balanceLabel, Accent, New RectangleF(x + 2, 83, 55, 15), True) : TextIn(g, Balance(projection, categories(index)), balanceFont, Ink, New RectangleF(x + 61, 80, 71, 21), True, True, True)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Draws a per-half leave grid on the left and a clerk box with four empty labeled rows on the
    ''' right. Below them come the approval note and three signature slots.
    ''' </summary>
    Private Shared Sub DrawSummary(ByVal g As Graphics, ByVal y As Single, ByVal info As DataRow, ByVal entries As List(Of TimeEntryRecord), ByVal splits As DataTable, ByVal singlePay As Boolean, ByVal bold As Font, ByVal body As Font, ByVal small As Font, ByVal marks As Dictionary(Of String, SignatureStore.Mark))
        ' 132 plus two columns of 85, or one column of 170, equals leaveWidth of 302.
        Dim leaveWidth As Single = 302, tableWidth As Single = 230, clerkX As Single = 310, balanceWidth As Single = 132, columnWidth As Single = If(singlePay, 170, 85)
        Box(g, New RectangleF(0, y, leaveWidth, 15), Accent) : Box(g, New RectangleF(clerkX, y, tableWidth, 15), Accent) : TextIn(g, "SHERIFF'S ADMIN OFFICE", bold, Color.White, New RectangleF(4, y, 294, 15)) : TextIn(g, "CLERK'S OFFICE", bold, Color.White, New RectangleF(clerkX + 4, y, 222, 15)) : y += 15
        Box(g, New RectangleF(0, y, balanceWidth, 12), Pale)
        ' One caption is drawn per row of splits, and the widths leave room for at most two.
        For i = 0 To splits.Rows.Count - 1
            Dim caption As New RectangleF(balanceWidth + i * columnWidth, y, columnWidth, 12)
            Box(g, caption, Pale) : TextIn(g, CStr(splits.Rows(i)("Pay half")), small, Ink, caption, True)
        Next
        ' Mirrors the blanking in EntriesForPrint.
        Dim secondLocked As Boolean = Not SecondSectionReleased(info)
        Dim labels() As String = {"Scheduled hours", "Overtime Hours", "Vacation used", "Holiday used", "Sick used", "Personal used (hours)", "Holiday Payout", "Bereavement", "Military leave"}
        For row = 0 To labels.Length - 1
            Dim rowY As Single = y + 12 + row * 9.5F
            Box(g, New RectangleF(0, rowY, balanceWidth, 9.5F), If(row = labels.Length - 1, Pale, Color.White)) : TextIn(g, labels(row), If(row = 0, bold, small), Ink, New RectangleF(3, rowY, balanceWidth - 6, 9.5F))
            For column = 0 To splits.Rows.Count - 1
                ' The halves divide at StartDate plus SplitDays, so with 7 the first column covers
                ' dates before the eighth day. StartDate must be yyyy-MM-dd or ParseExact throws.
                ' A single pay period takes every entry.
                Dim rowsForHalf = entries.Where(Function(r) If(singlePay, True, If(column = 0, r.WorkDate < DateTime.ParseExact(CStr(info("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture).AddDays(CInt(info("SplitDays"))), r.WorkDate >= DateTime.ParseExact(CStr(info("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture).AddDays(CInt(info("SplitDays")))))).ToList()
                Dim value As String = ""
                ' While the second section is locked, column 1 stays blank. In a single pay
                ' period, Scheduled also stays blank because its one column spans both halves.
                If Not secondLocked OrElse (column <> 1 AndAlso Not (singlePay AndAlso row = 0)) Then
                    Select Case row
                        Case 0 : value = Hours(CDec(splits.Rows(column)("Scheduled")))
                        Case 1 : value = Hours(CDec(splits.Rows(column)("Potential OT")))
                        Case 2 : value = Hours(rowsForHalf.Sum(Function(r) r.Vacation))
                        Case 3 : value = Hours(rowsForHalf.Sum(Function(r) r.Holiday))
                        Case 4 : value = Hours(rowsForHalf.Sum(Function(r) r.Sick))
                        Case 5 : value = Hours(rowsForHalf.Sum(Function(r) r.Personal))
                        ' Holiday Payout is always printed blank.
                        Case 6 : value = ""
                        Case 7 : value = Hours(rowsForHalf.Sum(Function(r) r.Bereavement))
                        Case 8 : value = Hours(rowsForHalf.Sum(Function(r) r.MilitaryLeave))
                    End Select
                End If
                Dim cell As New RectangleF(balanceWidth + column * columnWidth, rowY, columnWidth, 9.5F)
                Box(g, cell, If(row = labels.Length - 1, Pale, Color.White)) : TextIn(g, value, If(row = 0, bold, small), Ink, cell, True)
            Next
        Next
        ' Rows of 20 from 537 end at 617. The left grid ends at 634.5, just above the approval
        ' note at 635.
        Dim clerkLabels() As String = {"Holiday", "Regular Comp", "x overtime", "Total"}
        For row = 0 To clerkLabels.Length - 1
            Dim rowY As Single = y + row * 20
            Box(g, New RectangleF(clerkX, rowY, tableWidth, 20)) : TextIn(g, clerkLabels(row) & ":", body, Ink, New RectangleF(clerkX + 4, rowY, tableWidth - 8, 20))
        Next
        Dim approvedThrough = CStr(info("ApprovedThrough"))
        If approvedThrough <> "" Then TextIn(g, "Signatures apply to approved dates through " & DateText(approvedThrough) & ".", small, Ink, New RectangleF(0, 635, CanvasWidth, 9), True)
        Dim actors() As String = {"Employee", "Supervisor", "Command"}, captions() As String = {"Employee signature (applied at approval)", "Approving supervisor signature", "Major signature"}
        ' Slots sit 182 apart and are each 176 wide, so the third ends at 540.
        For signature = 0 To actors.Length - 1
            Dim x As Single = signature * 182
            Using line As New Pen(Ink, 0.6F) : g.DrawLine(line, x, 681, x + 176, 681) : End Using
            TextIn(g, captions(signature), body, Ink, New RectangleF(x, 644, 176, 11), True)
            Dim mark As SignatureStore.Mark = Nothing
            ' Marks are looked up by actor name. A missing key leaves only the blank line and
            ' caption.
            If marks IsNot Nothing AndAlso marks.TryGetValue(actors(signature), mark) Then
                SignatureStore.Draw(g, mark, New RectangleF(x + 2, 655, 172, 25))
                TextIn(g, mark.ActorName & " | " & DateText(mark.SignedUtc), small, Ink, New RectangleF(x, 683, 176, 13), True, True, True)
            End If
        Next
    End Sub
End Class
