Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Globalization

''' <summary>
''' Every drawing routine works in a fixed portrait frame W by H, measured in points. DrawPage
''' scales and centers that frame inside the printer's margin bounds. The other drawing methods
''' position their boxes by absolute coordinates within it.
''' </summary>
Friend NotInheritable Class EmployeeFilloutPrint
    ''' <summary>
    ''' At 72 points per inch, 540 by 720 points is a 7.5 by 10 inch form, which fits inside letter
    ''' paper with 0.35 inch margins.
    ''' </summary>
    Private Const W As Single = 540.0F, H As Single = 720.0F
    ''' <summary>
    ''' Accent fills banners and colors label text, Pale fills header cells, and Edge is the outline
    ''' color used by Rect and every rule line.
    ''' </summary>
    Private Shared ReadOnly Accent As Color = Color.FromArgb(64, 30, 92)
    Private Shared ReadOnly Pale As Color = Color.FromArgb(239, 231, 247)
    Private Shared ReadOnly Edge As Color = Color.FromArgb(155, 145, 166)
    ''' <summary>
    ''' Heads and Widths are parallel arrays and must stay the same length. Widths are relative
    ''' weights, not points: both grid drawers scale each one by W divided by their sum of 586, so
    ''' the first column becomes 70 * 540 / 586, about 64.5 points.
    ''' </summary>
    Private Shared ReadOnly Heads() As String = {"Date / day", "Off", "Regular", "OT", "Sick", "Holiday", "Vacation", "Personal", "Comp", "Bereav.", "Military", "Other", "Total"}
    Private Shared ReadOnly Widths() As Single = {70, 28, 46, 40, 44, 46, 47, 45, 39, 47, 46, 40, 48}
    ''' <summary>
    ''' The private constructor means the class is used only through the shared Open method.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub Open(owner As IWin32Window, s As UserSession, Optional selectedDate As Date = Nothing)
        ' The session is checked before any employee data is read, and checked again later inside
        ' a database scope before printing.
        If Not StoreAuth.SessionIsCurrent(s) Then Throw New UnauthorizedAccessException("Sign in again.")
        ' Only rows whose Active flag is 1 are offered or printed, so inactive employees are never
        ' selectable.
        Dim visible As DataRow() = StoreTime.EmployeesFor(s, "").AsEnumerable().Where(Function(r) CInt(r("Active")) = 1).ToArray()
        ' This finds the signed-in employee's own row. It stays empty when the session has no
        ' EmployeeId or that employee is not active and visible.
        Dim own As DataRow() = visible.Where(Function(r) s.EmployeeId.HasValue AndAlso CLng(r("Id")) = s.EmployeeId.Value).ToArray()
        ' An omitted date arrives as the default Date value, so the comparison with Nothing
        ' substitutes today.
        Dim requested As Date = If(selectedDate = Nothing, Date.Today, selectedDate)
        ' Bulk printing needs both one of the listed roles and the ViewAllTime permission. A
        ' supervisor lacking the permission is treated like an ordinary employee.
        Dim privileged = {"Administrator", "Supervisor", "Command"}.Contains(s.Role) AndAlso Access.Can(s, "ViewAllTime")
        If Not privileged AndAlso own.Length = 0 Then Throw New InvalidOperationException("Your account is not linked to an active employee.")
        ' These defaults apply until the dialog callback overwrites them: seven records per side,
        ' and for non-privileged users their own row only.
        Dim sides As Integer = 7, selected As DateTimePicker = Nothing, layout As ComboBox = Nothing, employeeChoice As ComboBox = Nothing

        Using dialog As New EditorDialog("Employee fillout • print")
            If privileged Then
                If visible.Length = 0 Then Throw New InvalidOperationException("No active employees are available in your authorized scope.")
                Dim choices As New List(Of String) From {"All active employees in my scope"}
                choices.AddRange(visible.Select(Function(r) CStr(r("FullName")) & " (" & CStr(r("DSN")) & ")"))
                ' The picker preselects the user's own entry when they are linked to exactly one
                ' visible employee; otherwise it preselects the bulk option.
                employeeChoice = dialog.ChoiceField("Employee / bulk printing", choices,
                    If(own.Length = 1, CStr(own(0)("FullName")) & " (" & CStr(own(0)("DSN")) & ")", choices(0)))
            End If
            selected = dialog.DateField("Any date in the desired 14-day pay period", requested)
            layout = dialog.ChoiceField("Daily form print layout", {"Two sides / 14 days (7 daily records per side)", "Two days per page (7 pages; cut apart)", "One day per page (14 pages)"}, "")
            dialog.Submit(Sub()
                              requested = selected.Value.Date
                              ' The layout index maps to records drawn per DrawPage call: 0 gives
                              ' 7 (two sides), 1 gives 2 per page, 2 gives 1 per page.
                              sides = If(layout.SelectedIndex = 0, 7, If(layout.SelectedIndex = 1, 2, 1))
                              ' Choice 0 is the prepended "All" entry, so the index is shifted by
                              ' one to reach visible. Picking the third list item selects
                              ' visible(1).
                              If employeeChoice IsNot Nothing Then own = If(employeeChoice.SelectedIndex = 0, visible, {visible(employeeChoice.SelectedIndex - 1)})
                          End Sub, "Print preview")
            ' Cancelling the dialog ends the call without printing.
            If dialog.ShowDialog(owner) <> DialogResult.OK Then Return
        End Using
        ' The print handler indexes own by page number, so an empty selection must stop here
        ' rather than fail while drawing.
        If own.Length = 0 Then Throw New InvalidOperationException("Your account is not linked to an active employee.")
        ' The period's dates come back as text and must be exactly yyyy-MM-dd; ParseExact throws
        ' on any other format.
        Dim period = StoreTime.PeriodForDate(requested)
        Dim periodStart = Date.ParseExact(CStr(period("StartDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim periodEnd = Date.ParseExact(CStr(period("EndDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        ' Historical pay periods exist before the current fixed two-week calendar.
        ' Printing accordingly begins on the first date of the requested complete
        ' 14-day section; it never forces a selected historical date into the
        ' preceding anchored block.
        Dim first = periodStart.AddDays(((requested - periodStart).Days \ 14) * 14)
        ' If the period starts on the 1st and the user picks the 20th, then (19 \ 14) * 14 = 14. The
        ' block therefore starts on the 15th and needs the 28th to be inside the period, or
        ' printing is refused.
        If first.AddDays(13) > periodEnd Then Throw New InvalidOperationException("This historical period does not contain a complete 14-day section. Select a complete biweekly period.")
        ' Access is re-asserted for every selected employee before any page is built. One failure
        ' aborts the whole print instead of producing a partial set.
        Using scope = Database.OpenScope()
            If Not StoreAuth.SessionIsCurrent(scope.Connection, s) Then Throw New UnauthorizedAccessException()
            For Each selectedEmployee In own : StoreTime.AssertEmployeeAccess(scope.Connection, s, CLng(selectedEmployee("Id"))) : Next
        End Using
        ' page is the index into own, and day is the next day offset (0 to 13). Both are captured
        ' by the handlers and advanced by DrawPage through ByRef.
        Dim page = 0, day = 0
        Using doc As New PrintDocument()
            doc.DocumentName = "TALRENO Employee Fillout - " & first.ToString("MM-dd-yyyy")
            doc.DefaultPageSettings.Landscape = False
            ' Margins are in hundredths of an inch, so 35 is 0.35 inch on every side.
            doc.DefaultPageSettings.Margins = New Margins(35, 35, 35, 35)
            ' Letter paper is chosen only if the printer lists it; otherwise the printer's default
            ' size stays.
            Dim sel = doc.PrinterSettings.PaperSizes.Cast(Of PaperSize)().FirstOrDefault(Function(p) p.Kind = PaperKind.Letter)
            If sel IsNot Nothing Then doc.DefaultPageSettings.PaperSize = sel
            ' In the two-side layout each employee takes exactly two consecutive pages, so
            ' double-sided printing puts days 1 to 7 and 8 to 14 on one sheet.
            If sides = 7 AndAlso doc.PrinterSettings.CanDuplex Then doc.PrinterSettings.Duplex = Duplex.Vertical
            ' The preview renders the document once and may render it again when printed from the
            ' preview. Without this reset a second pass would start with page already past the
            ' last employee and draw nothing useful.
            AddHandler doc.BeginPrint, Sub()
                                           page = 0
                                           day = 0
                                       End Sub
            AddHandler doc.PrintPage, Sub(sender, e)
                                          DrawPage(e.Graphics, e.MarginBounds, e.PageSettings.HardMarginX, e.PageSettings.HardMarginY, own, first, sides, page, day)
                                          ' DrawPage increments page only after day 14 is drawn.
                                          ' Each employee therefore yields 14 / sides pages (2, 7
                                          ' or 14), and printing stops after the last employee's
                                          ' final page.
                                          e.HasMorePages = page < own.Length
                                      End Sub
            Using preview As New PrintPreviewDialog() With {.Document = doc, .Width = 1040, .Height = 850, .StartPosition = FormStartPosition.CenterParent} : preview.ShowDialog(owner) : End Using
        End Using
    End Sub

    ''' <summary>
    ''' Text is vertically centered in the box and trimmed with an ellipsis rather than wrapped past
    ''' the box.
    ''' </summary>
    Private Shared Sub TextAt(g As Graphics, txt As String, font As Font, color As Color, x As Single, y As Single, width As Single, height As Single, Optional center As Boolean = False)
        Using brush As New SolidBrush(color), fmt As New StringFormat With {.Alignment = If(center, StringAlignment.Center, StringAlignment.Near), .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter}
            g.DrawString(txt, font, brush, New RectangleF(x, y, width, height), fmt)
        End Using
    End Sub

    ''' <summary>
    ''' Each cell is filled first and then outlined, so the 0.45-point Edge border stays visible on
    ''' top of the fill.
    ''' </summary>
    Private Shared Sub Rect(g As Graphics, x As Single, y As Single, width As Single, height As Single, fill As Color)
        Using b As New SolidBrush(fill), p As New Pen(Edge, 0.45F)
            g.FillRectangle(b, x, y, width, height)
            g.DrawRectangle(p, x, y, width, height)
        End Using
    End Sub

    ''' <summary>
    ''' Blank division, title or hire date values print as explicit "not recorded" text. A hire date
    ''' that is not exactly yyyy-MM-dd is treated as missing.
    ''' </summary>
    Private Shared Function EmploymentLine(employee As DataRow) As String
        Dim division = Convert.ToString(employee("Division")).Trim()
        Dim rank = Convert.ToString(employee("Title")).Trim()
        Dim hire As Date, hireText = "Not recorded"
        If Date.TryParseExact(Convert.ToString(employee("HireDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, hire) Then hireText = hire.ToString("MM-dd-yyyy", CultureInfo.InvariantCulture)
        Return (If(division = "", "Division not recorded", division)) & "   |   RANK: " & (If(rank = "", "Not recorded", rank)) & "   |   HIRE DATE: " & hireText
    End Function

    ''' <summary>
    ''' The text is shrunk in half-point steps until it fits. A 9-point label tries 9, 8.5, and so
    ''' on down to 6.5, and at 6.5 it is drawn regardless, with TextAt's ellipsis trimming.
    ''' </summary>
    Private Shared Sub FittedLine(g As Graphics, txt As String, font As Font, color As Color, x As Single, y As Single, width As Single, height As Single)
        ' Compact labels may safely contract on plain paper.  They must not fall
        ' below an effective 6.5-point output size or become unreadable letter-by-letter.
        Dim size As Single = font.SizeInPoints
        ' A font already below 6.5 points skips the loop and is drawn unchanged by the final call.
        Do While size >= 6.5F
            Using trial As New Font(font.FontFamily, size, font.Style, GraphicsUnit.Point)
                If g.MeasureString(txt, trial).Width <= width OrElse size <= 6.5F Then
                    TextAt(g, txt, trial, color, x, y, width, height)
                    Return
                End If
            End Using
            size -= 0.5F
        Loop
        TextAt(g, txt, font, color, x, y, width, height)
    End Sub

    ''' <summary>
    ''' dayIndex is 0 for the first side and 7 for the second, which selects the "SIDE 1 OF 2" or
    ''' "SIDE 2 OF 2" label. The header occupies y 0 to 71, and DrawPage starts the day blocks at
    ''' 72.
    ''' </summary>
    Private Shared Sub DrawCompactHeader(g As Graphics, employee As DataRow, first As Date, dayIndex As Integer)
        Using title As New Font("Segoe UI", 12, FontStyle.Bold), label As New Font("Segoe UI", 9), small As New Font("Segoe UI", 7)
            Rect(g, 0, 0, W, 25, Accent)
            TextAt(g, "HARBORVIEW PUBLIC SAFETY AGENCY | EMPLOYEE FILL OUT", title, Color.White, 6, 0, 528, 25)
            FittedLine(g, "EMPLOYEE: " & CStr(employee("FullName")) & "   |   DSN: " & CStr(employee("DSN")), label, Accent, 3, 25, 534, 12)
            FittedLine(g, EmploymentLine(employee), label, Accent, 3, 37, 534, 12)
            TextAt(g, "PAY PERIOD: " & first.ToString("MM-dd-yyyy") & " - " & first.AddDays(13).ToString("MM-dd-yyyy") & "   |   SIDE " & If(dayIndex = 0, "1", "2") & " OF 2", label, Accent, 3, 49, 534, 12)
            TextAt(g, "Enter decimal hours; regular excludes OT. Obtain signatures daily. No weekly subtotals.", small, Color.Black, 3, 61, 534, 10)
        End Using
    End Sub

    ''' <summary>
    ''' Each compact block is 86 points tall: a 12-point heading row, a 19-point entry row, a
    ''' 24-point overtime area and 31-point signature boxes. DrawPage spaces blocks 92 apart, so
    ''' seven of them end at 72 + 6 * 92 + 86 = 710, inside H.
    ''' </summary>
    Private Shared Sub DrawCompactDay(g As Graphics, workDay As Date, dayIndex As Integer)
        Using small As New Font("Segoe UI", 7), head As New Font("Segoe UI", 7, FontStyle.Bold), p As New Pen(Edge, 0.45F)
            Dim x As Single = 0
            Dim total = Widths.Sum()
            For i = 0 To Heads.Length - 1
                Dim fieldWidth = Widths(i) * W / total
                Rect(g, x, 0, fieldWidth, 12, Pale)
                TextAt(g, Heads(i), head, Accent, x + 1, 0, fieldWidth - 2, 12, True)
                Rect(g, x, 12, fieldWidth, 19, Color.White)
                If i = 0 Then TextAt(g, workDay.ToString("ddd MM/dd") & " #" & (dayIndex + 1).ToString(), head, Accent, x + 2, 12, fieldWidth - 4, 19)
                ' The Off column gets a 9-point checkbox centered horizontally in its cell.
                If i = 1 Then g.DrawRectangle(p, x + (fieldWidth - 9) / 2, 17, 9, 9)
                x += fieldWidth
            Next

            Rect(g, 0, 31, W, 24, Color.White)
            TextAt(g, "OVERTIME REASON / EXPLANATION:", head, Accent, 3, 31, 153, 11)
            g.DrawLine(p, 158, 43, 536, 43)
            g.DrawLine(p, 4, 53, 536, 53)
            Dim signatures() As String = {"Employee signature", "Overtime approving officer signature", "Receiving supervisor signature"}
            For i = 0 To 2
                ' Three 180-point boxes at x 0, 180 and 360 tile the full 540-point width with no
                ' gaps.
                Dim signX = i * W / 3
                Dim signWidth As Single = 180
                Rect(g, signX, 55, signWidth, 31, Color.White)
                TextAt(g, signatures(i), small, Accent, signX + 3, 55, signWidth - 6, 10, True)
                g.DrawLine(p, signX + 5, 82, signX + signWidth - 5, 82)
            Next
        End Using
    End Sub

    Private Shared Sub DrawPage(g As Graphics, b As Rectangle, hardMarginX As Single, hardMarginY As Single, rows() As DataRow, start As Date, sides As Integer, ByRef page As Integer, ByRef day As Integer)
        ' Margin bounds are in hundredths of an inch, and multiplying by 0.72 converts them to
        ' points. With letter paper and 35 margins the bounds are 780 by 1030, giving 561.6 by
        ' 741.6 points, so scale = min(1.04, 1.03) = 1.03.
        Dim scale = CSng(Math.Min(b.Width * 0.72 / 540, b.Height * 0.72 / 720))
        ' The page Graphics origin sits at the printer's hard margin, so the offset subtracts it.
        ' The form is centered horizontally in the leftover width: (561.6 - 540 * 1.03) / 2 is
        ' about 2.7 points.
        g.PageUnit = GraphicsUnit.Point
        g.TranslateTransform(CSng((b.Left - hardMarginX) * 0.72) + ((CSng(b.Width * 0.72) - W * scale) / 2),
                             CSng((b.Top - hardMarginY) * 0.72))
        g.ScaleTransform(scale, scale)
        ' Only the two-side layout has a shared page header; the other layouts draw a full header
        ' inside each DrawDay.
        If sides = 7 Then DrawCompactHeader(g, rows(page), start, day)
        Dim heightPerDay = If(sides = 1, H, 352.0F)
        For d = 0 To sides - 1
            ' This guard stops the seven-record layout after day 14, so a page never draws days
            ' beyond the pay period.
            If day >= 14 Then Exit For
            ' Saving and restoring the state around each day lets every day draw from its own
            ' origin at 0,0 without offsets accumulating.
            Dim st = g.Save()
            If sides = 7 Then
                g.TranslateTransform(0, 72 + d * 92)
                DrawCompactDay(g, start.AddDays(day), day)
            Else
                ' With two per page, the forms start at 0 and 368 (352 + 16), so the second ends
                ' exactly at H = 720. With one per page, d is always 0.
                g.TranslateTransform(0, d * (heightPerDay + 16))
                DrawDay(g, rows(page), start, day, heightPerDay)
            End If
            g.Restore(st)
            day += 1
        Next
        If sides = 2 Then
            Using dash As New Pen(Edge, 0.7F) With {.DashStyle = DashStyle.Dash}
                ' The dashed cut line at 360 sits in the middle of the 16-point gap between the
                ' two forms.
                g.DrawLine(dash, 0, heightPerDay + 8, W, heightPerDay + 8)
            End Using
        End If
        ' After the 14th day the next call starts a new employee at day 0.
        If day = 14 Then page += 1 : day = 0
    End Sub

    Private Shared Sub DrawDay(g As Graphics, employee As DataRow, first As Date, dayIndex As Integer, formHeight As Single)
        ' A form shorter than the full frame, which happens only in the two-per-page layout at 352
        ' points, uses smaller fonts and boxes.
        Dim compact = formHeight < H
        Dim workDay = first.AddDays(dayIndex)
        Using title As New Font("Segoe UI", If(compact, 14, 18), FontStyle.Bold), subtitle As New Font("Segoe UI", 10, FontStyle.Bold), label As New Font("Segoe UI", 9), small As New Font("Segoe UI", 8), head As New Font("Segoe UI", 7, FontStyle.Bold), p As New Pen(Edge, 0.6F)
            Using b As New SolidBrush(Accent) : g.FillRectangle(b, 0, 0, W, 47) : End Using
            TextAt(g, "HARBORVIEW PUBLIC SAFETY AGENCY", title, Color.White, 12, 3, 516, 25)
            TextAt(g, "EMPLOYEE FILL OUT  |  DAILY HANDWRITTEN TIME RECORD", subtitle, Color.White, 12, 27, 516, 17)
            Rect(g, 0, 53, W, 70, Pale)
            TextAt(g, "EMPLOYEE: " & CStr(employee("FullName")), subtitle, Accent, 8, 55, 360, 20)
            TextAt(g, "DSN: " & CStr(employee("DSN")), subtitle, Accent, 375, 55, 157, 20)
            FittedLine(g, EmploymentLine(employee), label, Accent, 8, 76, 524, 17)
            FittedLine(g, "PAY PERIOD: " & first.ToString("MM-dd-yyyy") & " - " & first.AddDays(13).ToString("MM-dd-yyyy"), small, Accent, 8, 96, 253, 22)
            FittedLine(g, workDay.ToString("dddd, MM-dd-yyyy", CultureInfo.InvariantCulture) & " | DAY " & (dayIndex + 1).ToString(CultureInfo.InvariantCulture) & " OF 14", subtitle, Accent, 266, 96, 266, 22)
            TextAt(g, "Enter decimal hours. Regular excludes OT. Mark Off if off shift. Total includes regular, OT and leave/other.", small, Color.Black, 2, 126, 536, 22)

            Dim y As Single = 150, total = Widths.Sum(), x As Single = 0
            For i = 0 To Heads.Length - 1
                Dim columnWidth = Widths(i) * W / total
                Rect(g, x, y, columnWidth, 22, Accent) : TextAt(g, Heads(i), head, Color.White, x + 1, y, columnWidth - 2, 22, True) : x += columnWidth
            Next
            ' Compact forms stack the header row, a 27-point entry row, the overtime area and
            ' signatures to end at y 324, leaving room for the footer at 337 within 352. Full
            ' forms end at 603, with the footer at 705.
            y += 22 : x = 0 : Dim rowH = If(compact, 27.0F, 42.0F)
            For i = 0 To Heads.Length - 1
                Dim columnWidth = Widths(i) * W / total
                Rect(g, x, y, columnWidth, rowH, Color.White)
                If i = 0 Then TextAt(g, workDay.ToString("ddd MM/dd", CultureInfo.InvariantCulture), head, Accent, x + 3, y, columnWidth - 6, rowH)
                If i = 1 Then g.DrawRectangle(p, x + (columnWidth - 10) / 2, y + (rowH - 10) / 2, 10, 10)
                x += columnWidth
            Next

            y += rowH + 5
            TextAt(g, "OVERTIME REASON / EXPLANATION", subtitle, Accent, 0, y, W, 16) : y += 17
            Dim explainH As Single = If(compact, 38.0F, 232.0F)
            Rect(g, 0, y, W, explainH, Color.White)
            Dim lineSpacing As Single = If(compact, 18.0F, 28.0F)
            Dim yy As Single = y + lineSpacing
            ' The loop draws ruled lines at each spacing step that stays 3 points clear of the box
            ' bottom. A 38-point compact box gets one line at 18; a 232-point box gets lines at
            ' 28, 56 and so on through 224, eight lines in all.
            Do While yy < y + explainH - 3
                g.DrawLine(p, 8, yy, 532, yy)
                yy += lineSpacing
            Loop

            y += explainH + 7
            Dim names() As String = {"Employee signature", "Overtime approving officer signature", "Receiving supervisor signature"}
            ' Three boxes with two 5-point gaps fill the width: sigW = 530 / 3, about 176.7, and
            ' the last box ends at 2 * 181.7 + 176.7 = 540.
            Dim sigW As Single = (W - 10) / 3, signatureHeight As Single = If(compact, 58.0F, 128.0F)
            For i = 0 To names.Length - 1
                x = i * (sigW + 5) : Rect(g, x, y, sigW, signatureHeight, Color.White) : TextAt(g, names(i), small, Accent, x + 4, y + 2, sigW - 8, 20, True) : g.DrawLine(p, x + 8, y + signatureHeight - 10, x + sigW - 8, y + signatureHeight - 10)
            Next
            ' The footer is placed relative to formHeight rather than y, so it stays pinned 15
            ' points above the bottom of each form in both sizes.
            TextAt(g, "Paper worksheet only • Submit this daily record to your supervisor. Not an electronic payroll approval.", small, Color.DimGray, 0, formHeight - 15, W, 13)
        End Using
    End Sub
End Class
