Imports System.Globalization
Imports ClosedXML.Excel

''' <summary>
''' Holds only shared members. The export writes a two-sheet workbook, and the import reads either
''' of two workbook layouts into the stored rows of one pay period.
''' </summary>
Public NotInheritable Class ExcelIO
    ''' <summary>
    ''' The private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Builds the sheet from the top down: title in row 1, employee and period details in rows 2–5,
    ''' column headers in row 7, one data row per record from row 8, a blank row, then the total row
    ''' and three signature lines. Records are written in list order with no sorting. The workbook
    ''' is saved only at the end, so an exception before then leaves no file.
    ''' </summary>
    Public Shared Sub ExportTimesheet(filename As String, sheetInfo As DataRow, rows As List(Of TimeEntryRecord))
        Using wb As New XLWorkbook()
            Dim ws = wb.Worksheets.Add("TALRENO Time Sheet")
            Dim headers() As String = {"Date", "In", "Out", "In", "Out", "Total", "Vacation", "Holiday", "Sick", "Personal", "Corps", "Explanation for unscheduled hours", "Bereavement", "Other Hours", "OT Logged", "Manual Work Override", "Source Excel Total", "Physical Worked", "Comp"}
            ws.Range("A1:S1").Merge()
            ws.Cell(1, 1).Value = "TALTAFEN COUNTY SHERIFF'S OFFICE | TIME SHEET"
            ws.Range("A1:S1").Style.Fill.BackgroundColor = XLColor.FromHtml("#0D3027")
            ws.Range("A1:S1").Style.Font.FontColor = XLColor.White
            ws.Range("A1:S1").Style.Font.Bold = True
            ws.Range("A1:S1").Style.Font.FontSize = 16
            ws.Row(1).Height = 39
            ' The import matches the employee by the name in C2.
            ws.Cell(2, 1).Value = "Employee:" : ws.Cell(2, 3).Value = CStr(sheetInfo("FullName")) : ws.Cell(2, 5).Value = "DSN: " & CStr(sheetInfo("DSN"))
            ws.Cell(3, 1).Value = "Title: " & CStr(sheetInfo("PositionTitle")) & "  |  Division: " & CStr(sheetInfo("Division"))
            ws.Cell(4, 1).Value = "Period: " & CStr(sheetInfo("StartDate")) & " to " & CStr(sheetInfo("EndDate")) & "  |  Status: " & SectionApproval.DisplayStatus(sheetInfo)
            ' A single period shows one scheduled figure; any other period shows both the first
            ' and second pay figures.
            ws.Cell(5, 1).Value = If(BiweeklyPeriods.IsSingle(sheetInfo), "Scheduled hours: " & CStr(sheetInfo("ScheduledFirst")), "Scheduled 1st pay: " & CStr(sheetInfo("ScheduledFirst")) & "  |  2nd pay: " & CStr(sheetInfo("ScheduledSecond")))
            ' Headers go in row 7, columns 1–19 (A–S), matching the 19 columns filled for each
            ' data row below.
            For i = 0 To headers.Length - 1 : ws.Cell(7, i + 1).Value = headers(i) : Next
            With ws.Range(7, 1, 7, 19).Style
                .Fill.BackgroundColor = XLColor.FromHtml("#176748") : .Font.FontColor = XLColor.White : .Font.Bold = True
            End With
            For j = 0 To rows.Count - 1
                ' Record j goes to sheet row j + 8, so the first record sits directly under the
                ' header row.
                Dim r = rows(j), h = j + 8
                ws.Cell(h, 1).Value = r.WorkDate
                ws.Cell(h, 1).Style.DateFormat.Format = "ddd mm/dd/yyyy"
                ' An off day with no first punch shows OFF in the In column; an off day that does
                ' have a first punch shows the punch instead.
                ws.Cell(h, 2).Value = If(r.IsOff AndAlso r.In1 = "", "OFF", r.In1)
                ws.Cell(h, 3).Value = r.Out1
                ws.Cell(h, 4).Value = r.In2
                ws.Cell(h, 5).Value = r.Out2
                ws.Cell(h, 6).Value = CDbl(r.WorkPlusLeave)
                ws.Cell(h, 7).Value = CDbl(r.Vacation) : ws.Cell(h, 8).Value = CDbl(r.Holiday) : ws.Cell(h, 9).Value = CDbl(r.Sick)
                ws.Cell(h, 10).Value = CDbl(r.Personal) : ws.Cell(h, 11).Value = CDbl(r.Corps) : ws.Cell(h, 12).Value = r.Reason
                ws.Cell(h, 13).Value = CDbl(r.Bereavement) : ws.Cell(h, 14).Value = CDbl(r.OtherHours) : ws.Cell(h, 15).Value = If(r.OTLogged, "OT", "")
                ' The manual and source totals are written only when they have a value, so the
                ' cell stays empty rather than showing zero.
                If r.ManualTotal.HasValue Then ws.Cell(h, 16).Value = CDbl(r.ManualTotal.Value)
                If r.SourceTotal.HasValue Then ws.Cell(h, 17).Value = CDbl(r.SourceTotal.Value)
                ws.Cell(h, 18).Value = CDbl(r.WorkedHours) : ws.Cell(h, 19).Value = CDbl(r.Comp)
                If r.IsOff Then ws.Range(h, 1, h, 19).Style.Fill.BackgroundColor = XLColor.FromHtml("#EDF0F1")
                If r.OTLogged Then ws.Cell(h, 15).Style.Font.FontColor = XLColor.FromHtml("#176748")
            Next
            ' One blank row separates the data from the totals. Example: 14 records fill rows
            ' 8–21, row 22 stays empty, and the totals go on row 23, summing rows 8 through 21
            ' (totalRow − 2).
            Dim totalRow = rows.Count + 9
            ws.Cell(totalRow, 1).Value = "TOTAL"
            ' Only hour columns are summed. The explanation text (12), the OT flag (15) and the
            ' per-row manual and source totals (16, 17) get no total.
            For Each c In New Integer() {6, 7, 8, 9, 10, 11, 13, 14, 18, 19}
                Dim col = XLHelper.GetColumnLetterFromNumber(c)
                ws.Cell(totalRow, c).FormulaA1 = $"SUM({col}8:{col}{totalRow - 2})"
            Next
            ws.Range(totalRow, 1, totalRow, 19).Style.Fill.BackgroundColor = XLColor.FromHtml("#E1EFE8") : ws.Range(totalRow, 1, totalRow, 19).Style.Font.Bold = True
            ws.Cell(totalRow + 3, 1).Value = "Employee signature / date: _______________________________________"
            ws.Cell(totalRow + 4, 1).Value = "Supervisor signature / date: ______________________________________"
            ws.Cell(totalRow + 5, 1).Value = "Command signature / date: _________________________________________"
            ' Columns 1–11 are set to width 13 first and column 1 is then widened to 17, so the
            ' order of these two lines matters.
            ws.Columns(1, 11).Width = 13
            ws.Column(1).Width = 17 : ws.Column(12).Width = 53 : ws.Columns(13, 19).Width = 16
            ' Freezing the first seven rows keeps the title, details and headers visible while
            ' scrolling.
            ws.SheetView.FreezeRows(7)
            ws.PageSetup.PageOrientation = XLPageOrientation.Landscape : ws.PageSetup.FitToPages(1, 1)
            ' Borders span from the header row through the total row, including the blank spacer
            ' row.
            ws.Range(7, 1, totalRow, 19).Style.Border.OutsideBorder = XLBorderStyleValues.Thin : ws.Range(7, 1, totalRow, 19).Style.Border.InsideBorder = XLBorderStyleValues.Hair

            Dim split = wb.Worksheets.Add("PAY SPLIT")
            ' The header row comes from the table's column names. The first column is written as
            ' text and every other column is converted with CDbl, so each of those values must be
            ' numeric.
            Dim splitTable = PayrollReview.SplitTable(sheetInfo, rows)
            For i = 0 To splitTable.Columns.Count - 1 : split.Cell(1, i + 1).Value = splitTable.Columns(i).ColumnName : Next
            For i = 0 To splitTable.Rows.Count - 1
                split.Cell(i + 2, 1).Value = CStr(splitTable.Rows(i)(0))
                For c = 1 To splitTable.Columns.Count - 1 : split.Cell(i + 2, c + 1).Value = CDbl(splitTable.Rows(i)(c)) : Next
            Next
            split.Range(1, 1, 1, splitTable.Columns.Count).Style.Fill.BackgroundColor = XLColor.FromHtml("#176748") : split.Range(1, 1, 1, splitTable.Columns.Count).Style.Font.FontColor = XLColor.White : split.Range(1, 1, 1, splitTable.Columns.Count).Style.Font.Bold = True
            split.Columns().Width = 21
            ' The note sits at row 5 of the split sheet whatever the number of rows in the table.
            split.Cell(5, 1).Value = "Potential OT is a review estimate only; not authorized payable overtime."
            wb.SaveAs(filename)
        End Using
    End Sub

    ''' <summary>
    ''' Tries three readings in turn: a stored date, an Excel serial number converted with
    ''' FromOADate, then the displayed text parsed with the invariant culture. Any time part is
    ''' dropped. Any exception or failed parse returns Nothing instead of propagating.
    ''' </summary>
    Private Shared Function DateInCell(cell As IXLCell) As Date?
        Try
            If cell.DataType = XLDataType.DateTime Then Return cell.GetDateTime.Date
            If cell.DataType = XLDataType.Number Then Return DateTime.FromOADate(cell.GetDouble).Date
            Dim d As Date
            If Date.TryParse(cell.GetFormattedString, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d.Date
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Parses the displayed text, not the stored value, so a number shown with fewer decimals comes
    ''' back as shown. NumberStyles.Any accepts signs, thousands separators and currency symbols. An
    ''' empty or unparseable cell gives 0 with no error.
    ''' </summary>
    Private Shared Function NumberInCell(cell As IXLCell) As Decimal
        Dim n As Decimal
        If Decimal.TryParse(cell.GetFormattedString, NumberStyles.Any, CultureInfo.InvariantCulture, n) Then Return n
        Return 0
    End Function

    ''' <summary>
    ''' Returns a punch as four-digit HHmm text, or empty for an empty cell. Anything that is not a
    ''' valid time of day throws.
    ''' </summary>
    Private Shared Function AdvancedPunch(cell As IXLCell) As String
        If cell.IsEmpty Then Return ""
        If cell.DataType = XLDataType.TimeSpan Then
            Dim ts = cell.GetTimeSpan
            If ts.TotalHours < 0 OrElse ts.TotalHours >= 24 Then Throw New ArgumentException("Invalid time in " & cell.Address.ToStringRelative)
            Return ts.Hours.ToString("00") & ts.Minutes.ToString("00")
        End If
        If cell.DataType = XLDataType.Number Then
            Dim n = cell.GetDouble
            ' A fraction of a day becomes minutes, rounded half away from zero. Example: 0.5 is
            ' 720 minutes, giving 12*100 + 0 = "1200". A value close enough to 1 to round to 1440
            ' minutes is rejected.
            If n >= 0 AndAlso n < 1 Then
                Dim minutes = CInt(Math.Round(n * 1440, MidpointRounding.AwayFromZero))
                If minutes >= 1440 Then Throw New ArgumentException("Invalid time in " & cell.Address.ToStringRelative)
                Return ((minutes \ 60) * 100 + minutes Mod 60).ToString("0000")
            End If
            ' Whole numbers from 0 to 2359 are read as HHmm already and padded to four digits (930
            ' becomes "0930") before normalizing. Any other number throws.
            If n = Math.Truncate(n) AndAlso n >= 0 AndAlso n <= 2359 Then Return TimeMath.NormalizeTime(CInt(n).ToString("0000"))
            Throw New ArgumentException("Invalid time in " & cell.Address.ToStringRelative)
        End If
        ' Any other cell type is passed as text to TimeMath.NormalizeTime.
        Return TimeMath.NormalizeTime(cell.GetString)
    End Function

    ''' <summary>
    ''' Unlike NumberInCell, this throws on unreadable text and on values outside 0–24 inclusive. An
    ''' empty cell gives 0.
    ''' </summary>
    Private Shared Function AdvancedHours(cell As IXLCell) As Decimal
        If cell.IsEmpty Then Return 0D
        Dim h As Decimal
        If cell.DataType = XLDataType.Number Then
            h = CDec(cell.GetDouble)
        ElseIf Not Decimal.TryParse(cell.GetString, NumberStyles.Number, CultureInfo.InvariantCulture, h) Then
            Throw New ArgumentException("Invalid hours in " & cell.Address.ToStringRelative)
        End If
        If h < 0 OrElse h > 24 Then Throw New ArgumentException("Hours must be between 0 and 24 in " & cell.Address.ToStringRelative)
        Return h
    End Function

    ''' <summary>
    ''' Reads the two-sheet layout, running all checks before any record changes. The ADMIN CENTER
    ''' C5 DSN must equal info's DSN, ignoring case. G5 must hold a date and G7 a whole day count
    ''' from 1 to 31. The derived start and end must equal the stored period dates exactly. Example:
    ''' a 14-day cycle ends 13 days after the G5 date.
    ''' </summary>
    Private Shared Function ImportAdvanced(wb As XLWorkbook, s As UserSession, empId As Long, periodId As Long,
                                           info As DataRow, existing As List(Of TimeEntryRecord)) As Integer
        Dim admin = wb.Worksheet("ADMIN CENTER"), wsTime = wb.Worksheet("TIMESHEET")
        If Not String.Equals(admin.Cell("C5").GetString.Trim, CStr(info("DSN")), StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Workbook DSN does not match the selected employee.")
        Dim startDate = DateInCell(admin.Cell("G5")), cycle = NumberInCell(admin.Cell("G7"))
        If Not startDate.HasValue OrElse cycle < 1 OrElse cycle > 31 OrElse cycle <> Math.Truncate(cycle) Then Throw New ArgumentException("Invalid workbook cycle dates.")
        If Database.Iso(startDate.Value) <> CStr(info("StartDate")) OrElse Database.Iso(startDate.Value.AddDays(CInt(cycle) - 1)) <> CStr(info("EndDate")) Then
            Throw New ArgumentException("Workbook period does not exactly match the selected period. Select or create the matching dates; existing periods cannot overlap.")
        End If
        Dim count = 0
        ' Day i of the cycle is read from TIMESHEET row 14 + i and applied to existing(i). The
        ' records must therefore be in date order from the period start, one per day.
        For i = 0 To CInt(cycle) - 1
            Dim r = i + 14
            ' A row is skipped, and its record left untouched, only when the punch columns 3–6,
            ' the hour columns 8–15 and the reason column 17 are all empty. Columns 7 and 16 are
            ' never read.
            If Enumerable.All(Enumerable.Range(3, 4), Function(col) wsTime.Cell(r, col).IsEmpty) AndAlso Enumerable.All(Enumerable.Range(8, 8), Function(col) wsTime.Cell(r, col).IsEmpty) AndAlso wsTime.Cell(r, 17).IsEmpty Then Continue For
            Dim target = existing(i)
            ' An imported row is always treated as a manual, worked day. Its override total and OT
            ' flag are cleared further down.
            target.RestMode = "Manual" : target.IsOff = False
            target.In1 = AdvancedPunch(wsTime.Cell(r, 3)) : target.Out1 = AdvancedPunch(wsTime.Cell(r, 4))
            target.In2 = AdvancedPunch(wsTime.Cell(r, 5)) : target.Out2 = AdvancedPunch(wsTime.Cell(r, 6))
            ' Each In needs its Out and each Out its In. One missing half aborts the whole import,
            ' and because nothing has been saved yet, no partial import is stored.
            If (target.In1 = "") <> (target.Out1 = "") OrElse (target.In2 = "") <> (target.Out2 = "") Then Throw New ArgumentException("Incomplete punch pair on " & Database.Iso(target.WorkDate))
            target.Vacation = AdvancedHours(wsTime.Cell(r, 8)) : target.Holiday = AdvancedHours(wsTime.Cell(r, 9)) : target.Sick = AdvancedHours(wsTime.Cell(r, 10))
            target.Personal = AdvancedHours(wsTime.Cell(r, 11)) : target.Comp = AdvancedHours(wsTime.Cell(r, 12)) : target.Bereavement = AdvancedHours(wsTime.Cell(r, 13))
            target.Corps = AdvancedHours(wsTime.Cell(r, 14)) : target.OtherHours = AdvancedHours(wsTime.Cell(r, 15)) : target.Reason = wsTime.Cell(r, 17).GetString
            target.ManualTotal = Nothing : target.OTLogged = False : count += 1
        Next
        If count = 0 Then Throw New ArgumentException("No populated timesheet rows to import.")
        ' Saves the full list, including records the workbook left untouched, with the scheduled
        ' values and Revision taken from info.
        StoreTime.SaveRows(s, empId, periodId, existing, CDec(info("ScheduledFirst")), CDec(info("ScheduledSecond")), CInt(info("Revision")), False)
        Return count
    End Function

    ''' <summary>
    ''' Requires the Import permission before the file is opened. A workbook with sheets named
    ''' exactly ADMIN CENTER and TIMESHEET goes to ImportAdvanced. Otherwise every sheet whose A1
    ''' contains the title text is read row by row by date. Returns the number of rows applied.
    ''' </summary>
    Public Shared Function ImportSelectedPeriod(filename As String, s As UserSession, employeeId As Long, periodId As Long) As Integer
        If Not Access.Can(s, "Import") Then Throw New UnauthorizedAccessException
        Dim info = StoreTime.SheetInfo(s, employeeId, periodId), existing = StoreTime.Rows(s, employeeId, periodId)
        ' Keys the records by date for lookups. ToDictionary throws if two records share a date.
        Dim byDate = existing.ToDictionary(Function(x) x.WorkDate.Date)
        ' The stored period dates must be yyyy-MM-dd text, or ParseExact throws.
        Dim startDate = Date.ParseExact(CStr(info("StartDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim endDate = Date.ParseExact(CStr(info("EndDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim count = 0
        Using wb = New XLWorkbook(filename)
            If wb.Worksheets.Any(Function(w) w.Name = "ADMIN CENTER") AndAlso wb.Worksheets.Any(Function(w) w.Name = "TIMESHEET") Then
                Return ImportAdvanced(wb, s, employeeId, periodId, info, existing)
            End If
            For Each ws In wb.Worksheets
                If ws.Cell(1, 1).GetString.ToUpperInvariant.Contains("TALTAFEN COUNTY SHERIFF") Then
                    Dim sheetName = ws.Cell(2, 3).GetString.Trim()
                    ' Compares the trimmed C2 text with FullName, ignoring case. A mismatch stops
                    ' the import before anything is saved.
                    If Not String.Equals(sheetName, CStr(info("FullName")), StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Worksheet name '" & sheetName & "' does not match selected employee '" & CStr(info("FullName")) & "'.")
                    ' Scans rows 8 to 40 and skips any row whose column A is not a date inside the
                    ' period.
                    For r = 8 To 40
                        Dim d = DateInCell(ws.Cell(r, 1))
                        If d.HasValue AndAlso d.Value >= startDate AndAlso d.Value <= endDate Then
                            ' A later matching sheet overwrites the same date's record, and every
                            ' match adds to count, so one date can be counted more than once.
                            Dim tr = byDate(d.Value), raw = ws.Cell(r, 2).GetString.Trim()
                            tr.RestMode = "Manual"
                            ' OFF in column B, in any case, marks the day off with no first punch.
                            tr.IsOff = raw.ToUpperInvariant = "OFF" : tr.In1 = If(tr.IsOff, "", raw)
                            tr.Out1 = ws.Cell(r, 3).GetString.Trim() : tr.In2 = ws.Cell(r, 4).GetString.Trim() : tr.Out2 = ws.Cell(r, 5).GetString.Trim()
                            tr.Vacation = NumberInCell(ws.Cell(r, 7)) : tr.Holiday = NumberInCell(ws.Cell(r, 8)) : tr.Sick = NumberInCell(ws.Cell(r, 9))
                            tr.Personal = NumberInCell(ws.Cell(r, 10)) : tr.Corps = NumberInCell(ws.Cell(r, 11)) : tr.Reason = ws.Cell(r, 12).GetString()
                            ' OT is flagged whenever the column 15 text contains "OT" in any case.
                            ' Bereavement, other hours and comp are not read and keep their stored
                            ' values.
                            tr.LegacyExtra = ws.Cell(r, 15).GetString() : tr.OTLogged = tr.LegacyExtra.ToUpperInvariant.Contains("OT")
                            tr.ManualTotal = Nothing
                            ' Column F is always kept as SourceTotal. It becomes ManualTotal only
                            ' when the day has a punch and F differs by more than 0.01 from
                            ' computed work plus vacation, holiday, sick, personal and corps.
                            ' Example: F = 8.5 with 8 computed and no leave leaves a 0.5 gap, so
                            ' 8.5 is stored as the override.
                            Dim total = NumberInCell(ws.Cell(r, 6)) : tr.SourceTotal = total
                            ' If TimeMath.Compute throws, the error is swallowed and ManualTotal
                            ' stays Nothing.
                            Try
                                Dim computed = TimeMath.Compute(tr, False)
                                If (tr.In1 <> "" OrElse tr.Out1 <> "" OrElse tr.In2 <> "" OrElse tr.Out2 <> "") AndAlso Math.Abs(total - (computed + tr.Vacation + tr.Holiday + tr.Sick + tr.Personal + tr.Corps)) > 0.01D Then
                                    tr.ManualTotal = total
                                End If
                            Catch
                            End Try
                            count += 1
                        End If
                    Next
                End If
            Next
        End Using
        ' Nothing is saved unless at least one dated row matched.
        If count = 0 Then Throw New ArgumentException("No dated rows matched this pay period. Check the selected employee and pay period.")
        StoreTime.SaveRows(s, employeeId, periodId, existing, CDec(info("ScheduledFirst")), CDec(info("ScheduledSecond")), CInt(info("Revision")), False)
        Return count
    End Function
End Class
