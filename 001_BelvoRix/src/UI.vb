''' <summary>
''' Hosts the payroll review and pay history tabs, building each tab's page the first time it is
''' shown and refreshing it on later visits.
''' </summary>
Public NotInheritable Class PayrollWorkspace
    Inherits UserControl

    ''' <summary>
    ''' Kept so the pages built later in ResumeWorkspace receive the same session that passed the
    ''' permission check.
    ''' </summary>
    Private ReadOnly session As UserSession
    Private ReadOnly tabs As WorkforceTabs

    ''' <summary>
    ''' Stays false until the first successful ResumeWorkspace, so tab changes before then never
    ''' build a page.
    ''' </summary>
    Private activated As Boolean
    ''' <summary>
    ''' Guards against reentry. Setting SelectedIndex inside ResumeWorkspace raises
    ''' SelectedIndexChanged, and this flag makes that handler return instead of loading the page a
    ''' second time.
    ''' </summary>
    Private loading As Boolean

    Public Sub New(s As UserSession)
        ' The permission check comes before any control is created, so a denied session gets the
        ' exception and no partly built screen.
        If Not Access.Can(s, "ViewPay") Then Throw New UnauthorizedAccessException()
        session = s
        BackColor = UiKit.Background
        tabs = New WorkforceTabs With {
            .Dock = DockStyle.Fill,
            .Font = UiKit.F(10, True),
            .ItemSize = New Size(170, 36)
        }
        tabs.TabPages.Add(New TabPage("Payroll review") With {.BackColor = UiKit.Background})
        tabs.TabPages.Add(New TabPage("Pay history") With {.BackColor = UiKit.Background})
        ' Reacts only after activation and outside a load. Errors go to an error box instead of
        ' escaping the event.
        AddHandler tabs.SelectedIndexChanged, Sub()
                                                  If Not activated OrElse loading Then Return
                                                  Try
                                                      ResumeWorkspace()
                                                  Catch ex As Exception
                                                      UiKit.ErrorBox(ex)
                                                  End Try
                                              End Sub
        Controls.Add(tabs)
    End Sub

    ''' <summary>
    ''' Ensures a tab is selected, then either refreshes the page already on that tab through
    ''' WorkspaceState.RefreshPage or builds it on first visit. activated is set only after
    ''' everything succeeds, so a failed first call takes the first-time path again on the next
    ''' call.
    ''' </summary>
    Friend Sub ResumeWorkspace()
        If loading Then Return
        loading = True
        Try
            If Not activated Then
                tabs.CreateControl()
                tabs.SelectedIndex = 0
            ElseIf tabs.SelectedIndex < 0 Then
                tabs.SelectedIndex = 0
            End If

            Dim page As TabPage = tabs.SelectedTab
            If page Is Nothing Then Throw New InvalidOperationException("Payroll tabs could not be initialized.")
            ' The first child is taken to be the page added on an earlier visit. It is refreshed
            ' rather than rebuilt, so its current choices stay in place.
            If page.Controls.Count > 0 Then
                WorkspaceState.RefreshPage(page.Controls(0))
            Else
                ' Index 0 gets the review page and any other tab gets PayPage. The CType gives
                ' both branches of If the common type Control.
                Dim child As Control = If(tabs.SelectedIndex = 0, New PayrollReviewPage(session), CType(New PayPage(session), Control))
                child.Dock = DockStyle.Fill
                page.Controls.Add(child)
                page.PerformLayout()
                WorkspaceState.RefreshPage(child)
            End If
            activated = True
        Finally
            ' Clearing the flag in Finally means a throwing page constructor or refresh cannot
            ' leave later tab changes ignored for good.
            loading = False
        End Try
    End Sub
End Class


''' <summary>
''' Lets a supervisor choose an employee and pay period. ReloadData queries the sheet, its rows and
''' a daily review table, fills the split grid and the summary line, and keeps the daily table.
''' BindDaily then shows all of those days or only the flagged ones.
''' </summary>
Public NotInheritable Class PayrollReviewPage
    Inherits UserControl

    Private ReadOnly session As UserSession
    Private ReadOnly employeeBox As ComboBox
    Private ReadOnly periodBox As ComboBox
    Private ReadOnly dailyGrid As DataGridView
    Private ReadOnly splitGrid As DataGridView
    Private ReadOnly summary As Label
    Private ReadOnly flaggedOnly As CheckBox
    ''' <summary>
    ''' Holds the unfiltered daily table from the last successful reload, so toggling the flagged
    ''' filter re-filters in memory with no new query.
    ''' </summary>
    Private dailyData As DataTable

    Public Sub New(s As UserSession)
        session = s
        If Not Access.Can(s, "ViewPay") Then Throw New UnauthorizedAccessException()
        BackColor = UiKit.Background
        ' Gives this page its own BindingContext, so its two bound combo boxes keep their
        ' positions independently of the parent's bindings.
        BindingContext = New BindingContext()
        Dim heading = UiKit.FullHeading("Payroll reconciliation", "Work-only estimate • rate effective on each work date • not a pay stub")
        Dim toolbar = UiKit.Toolbar(DockStyle.Top, Color.Empty)
        Dim actions = UiKit.Toolbar(DockStyle.Bottom, Color.Empty)

        employeeBox = UiKit.Combo(275)
        periodBox = UiKit.Combo(230)
        Dim refresh = UiKit.Button("Refresh", False, 100)
        flaggedOnly = New CheckBox() With {.Text = "Flagged days only", .AutoSize = True, .Margin = New Padding(7, 12, 0, 0)}
        Dim export = UiKit.Button("Export daily review", False, 155)
        toolbar.Controls.AddRange({
            UiKit.Label("EMPLOYEE", 10, False, Color.Empty), employeeBox,
            UiKit.Label("PERIOD", 10, False, Color.Empty), periodBox,
            refresh,
            flaggedOnly
        })
        actions.Controls.AddRange({UiKit.Label("REPORTS", 9, True, UiKit.Muted), export})
        AddHandler flaggedOnly.CheckedChanged, Sub() BindDaily()
        AddHandler export.Click,
            Sub()
                Try
                    UiKit.ExportVisibleTable(dailyGrid, "PayrollReview")
                Catch ex As Exception
                    UiKit.ErrorBox(ex)
                End Try
            End Sub

        summary = UiKit.Label("Select an employee and period", 11, True, UiKit.Forest)
        summary.Dock = DockStyle.Top
        summary.AutoSize = False
        summary.Height = 56
        summary.Padding = New Padding(10)
        splitGrid = UiKit.Table()
        splitGrid.Dock = DockStyle.Fill
        Dim splitCard = UiKit.TableCard(splitGrid)
        splitCard.Dock = DockStyle.Top
        splitCard.Height = 144
        dailyGrid = UiKit.Table()
        ' Controls added later dock first. The heading added last ends up outermost at the top,
        ' followed by the toolbar, summary and split card, while the daily grid card added first
        ' fills the remaining space.
        Controls.Add(UiKit.TableCard(dailyGrid))
        Controls.Add(actions)
        Controls.Add(splitCard)
        Controls.Add(summary)
        Controls.Add(toolbar)
        Controls.Add(heading)

        Dim employees = StoreTime.EmployeesFor(s, "")
        ' An expression column builds the display text as DSN, two spaces, a bar, two spaces and
        ' FullName. The Id column stays the value.
        employees.Columns.Add("Display", GetType(String), "DSN + '  |  ' + FullName")
        employeeBox.DisplayMember = "Display"
        employeeBox.ValueMember = "Id"
        employeeBox.DataSource = employees
        periodBox.DisplayMember = "Name"
        periodBox.ValueMember = "Id"
        Dim periods = StoreTime.PayPeriods(Nothing)
        periodBox.DataSource = periods
        ' The ordinal string comparison gives date order only if Database.Iso and the
        ' StartDate/EndDate columns use the same fixed-width, year-first text. The first period
        ' whose inclusive range contains today is selected. If none does, the combo keeps its
        ' default selection.
        Dim today = Database.Iso(Date.Today)
        For i = 0 To periods.Rows.Count - 1
            If String.CompareOrdinal(CStr(periods.Rows(i)("StartDate")), today) <= 0 AndAlso
               String.CompareOrdinal(CStr(periods.Rows(i)("EndDate")), today) >= 0 Then periodBox.SelectedIndex = i : Exit For
        Next

        ' Handlers are attached only after binding and the initial period selection, so those
        ' steps trigger no reloads. The single explicit ReloadData at the end loads the first
        ' view.
        AddHandler refresh.Click, Sub() ReloadData()
        AddHandler employeeBox.SelectedIndexChanged, Sub() ReloadData()
        AddHandler periodBox.SelectedIndexChanged, Sub() ReloadData()
        AddHandler dailyGrid.CellFormatting,
            Sub(sender, e)
                ' Header cells (row index -1) are skipped. Any non-empty Review text marks the
                ' cell red, which matches the test BindDaily and the summary use for a flagged
                ' day.
                If e.RowIndex >= 0 AndAlso dailyGrid.Columns(e.ColumnIndex).Name = "Review" AndAlso
                   Not Convert.ToString(e.Value) = "" Then e.CellStyle.ForeColor = Color.Firebrick
            End Sub
        ReloadData()
    End Sub

    ''' <summary>
    ''' Re-queries employees and periods and rebinds both boxes. If either box ends up with no
    ''' selection, the grids and dailyData are cleared, so figures from an earlier choice are not
    ''' left on screen.
    ''' </summary>
    Friend Sub ResumeWorkspace()
        Dim employees = StoreTime.EmployeesFor(session, "")
        employees.Columns.Add("Display", GetType(String), "DSN + '  |  ' + FullName")
        WorkspaceState.RefreshChoices(employeeBox, employees)
        WorkspaceState.RefreshChoices(periodBox, StoreTime.PayPeriods(Nothing))
        If employeeBox.SelectedIndex < 0 OrElse periodBox.SelectedIndex < 0 Then
            dailyData = Nothing
            dailyGrid.DataSource = Nothing
            splitGrid.DataSource = Nothing
            summary.Text = "No accessible employee or pay period is available."
            Return
        End If
        ReloadData()
    End Sub

    Private Sub BindDaily()
        If dailyData Is Nothing Then Return
        ' Clone copies only the schema. Rows are imported when the filter is off or their Review
        ' text is non-empty.
        Dim rows = dailyData.Clone()
        For Each row As DataRow In dailyData.Rows
            If Not flaggedOnly.Checked OrElse CStr(row("Review")) <> "" Then rows.ImportRow(row)
        Next
        UiKit.ConfigureAutoTable(dailyGrid, rows)
        ' Columns are looked up by name, so the daily table must contain both of these columns or
        ' the indexer throws.
        For Each column In {"Hourly rate", "Base work value"}
            dailyGrid.Columns(column).DefaultCellStyle.Format = "C2"
        Next
    End Sub

    Private Sub ReloadData()
        ' Returns without loading while either box has no value. It also returns while a box still
        ' yields a DataRowView, as can happen during binding before ValueMember takes effect,
        ' because CLng would fail on such a value.
        If employeeBox.SelectedValue Is Nothing OrElse periodBox.SelectedValue Is Nothing OrElse
           TypeOf employeeBox.SelectedValue Is DataRowView OrElse TypeOf periodBox.SelectedValue Is DataRowView Then Return
        Try
            Dim employeeId As Long = CLng(employeeBox.SelectedValue)
            Dim periodId As Long = CLng(periodBox.SelectedValue)
            Dim sheet = StoreTime.SheetInfo(session, employeeId, periodId)
            Dim rows = StoreTime.Rows(session, employeeId, periodId)
            Dim review = PayrollReview.DailyTable(session, employeeId, periodId)
            ' The split grid is built from the sheet and its rows, not from the daily review
            ' table.
            UiKit.ConfigureAutoTable(splitGrid, PayrollReview.SplitTable(sheet, rows))
            dailyData = review
            BindDaily()
            ' Only days with a known base value are summed. For example, 120.00, a null and 80.50
            ' give 200.50. The total and the flag count use the full review table, not the
            ' filtered grid.
            Dim total As Decimal = review.AsEnumerable().Where(Function(r) Not r.IsNull("Base work value")).Sum(Function(r) CDec(r("Base work value")))
            Dim issueCount As Integer = review.AsEnumerable().Count(Function(r) CStr(r("Review")) <> "")
            summary.Text = $"Known base work value: {total:C2}   |   Flagged days: {issueCount}   |   {SectionApproval.DisplayStatus(sheet)}   |   Excludes leave pay and OT premiums."
        Catch ex As Exception
            ' On failure the grids keep whatever they showed before, and the error is only
            ' displayed.
            UiKit.ErrorBox(ex)
        End Try
    End Sub
End Class

''' <summary>
''' Prints a personnel record as a compact, paginated form. Entries are grouped by section into
''' bands: two short fields side by side, or one tall field at full width, split into continued
''' parts when needed. A PrintDocument draws as many bands per page as fit and shows them in a
''' preview dialog.
''' </summary>
Friend NotInheritable Class PersonnelCompactPrint
    Friend NotInheritable Class Entry
        Public Property Section As String = ""
        Public Property Label As String = ""
        Public Property Value As String = ""
    End Class

    ''' <summary>
    ''' Stands for one printed row of one or two fields. Height is the tallest field's measured
    ''' height, at least 34.
    ''' </summary>
    Private NotInheritable Class Band
        Public Section As String = ""
        Public Fields As Entry()
        Public Height As Single
    End Class

    Friend Shared Sub Show(owner As IWin32Window, title As String, employee As String, entries As IEnumerable(Of Entry))
        Dim fields = entries.ToArray()
        ' An empty entry list opens no preview at all.
        If fields.Length = 0 Then Return
        Using doc As New System.Drawing.Printing.PrintDocument()
            doc.DocumentName = "TALRENO - " & title
            doc.DefaultPageSettings.Margins = New System.Drawing.Printing.Margins(35, 35, 35, 35)
            Dim bands As New List(Of Band)()
            ' These counters live in the closure across PrintPage calls. BeginPrint resets them so
            ' each run, such as the preview followed by a real print, starts again at page one.
            Dim nextBand = 0, pageNumber = 0
            AddHandler doc.BeginPrint,
                Sub(o, a)
                    ' Clearing the bands makes the first page of every run redo the layout with
                    ' that run's Graphics measurements.
                    bands.Clear()
                    nextBand = 0
                    pageNumber = 0
                End Sub
            AddHandler doc.PrintPage,
                Sub(o, a)
                    Dim g = a.Graphics, b = a.MarginBounds
                    ' The margin bounds are in hundredths of an inch, so this needs at least 4.2
                    ' by 4 inches. The exception aborts the print run.
                    If b.Width < 420 OrElse b.Height < 400 Then Throw New InvalidOperationException("Select Letter or A4 paper with usable margins.")
                    ' Two columns with an 8-unit gap. For example, a width of 780 gives half =
                    ' 386.
                    Dim left As Single = b.Left, width As Single = b.Width, y As Single = b.Top, half = (width - 8) / 2
                    Using titleFont As New Font("Segoe UI", 16, FontStyle.Bold),
                          smallFont As New Font("Segoe UI", 8.5F),
                          bodyFont As New Font("Segoe UI", 10),
                          labelFont As New Font("Segoe UI", 8.5F, FontStyle.Bold),
                          sectionFont As New Font("Segoe UI", 10, FontStyle.Bold),
                          forestBrush As New SolidBrush(UiKit.Forest),
                          borderPen As New Pen(Color.FromArgb(199, 192, 207)),
                          panelBrush As New SolidBrush(Color.FromArgb(246, 242, 251))
                        If bands.Count = 0 Then
                            ' Leaves 170 units of page height for the header bar, employee panel,
                            ' section heading and footer. Any single band must fit in what
                            ' remains.
                            Dim maxBody = b.Height - 170
                            ' GroupBy gathers all entries of a section together, in the order each
                            ' section first appears.
                            For Each group In fields.GroupBy(Function(f) f.Section)
                                Dim pending As New List(Of Entry)()
                                For Each f In group
                                    ' A field goes full width when its value contains a line feed,
                                    ' its value is taller than 44 at half width, or its label is
                                    ' taller than 28. Half-width fields waiting in pending are
                                    ' flushed first so print order is kept.
                                    If f.Value.Contains(vbLf) OrElse g.MeasureString(f.Value, bodyFont, CInt(half - 12)).Height > 44 OrElse
                                       g.MeasureString(f.Label, labelFont, CInt(half - 12)).Height > 28 Then
                                        If pending.Count > 0 Then bands.Add(MakeBand(g, group.Key, pending.ToArray(), half, labelFont, bodyFont)) : pending.Clear()
                                        Dim rest = f.Value, part = 0
                                        Do
                                            Dim lbl = f.Label & If(part = 0, "", " (continued)")
                                            Dim lh = g.MeasureString(lbl, labelFont, CInt(width - 12)).Height, take = rest.Length
                                            ' The text is split only when the rest is taller than
                                            ' the space left under the label. charsFit reports how
                                            ' many characters fit in that box, and taking at least
                                            ' 1 means the loop always moves forward. For example,
                                            ' a 3000-character note where 1200 fit prints 1200
                                            ' characters, then continues under a "(continued)"
                                            ' label.
                                            If rest.Length > 0 AndAlso g.MeasureString(rest, bodyFont, CInt(width - 12)).Height > maxBody - lh - 20 Then
                                                Dim charsFit As Integer, linesFit As Integer
                                                Using format As New StringFormat() With {.FormatFlags = StringFormatFlags.MeasureTrailingSpaces, .Trimming = StringTrimming.None}
                                                    g.MeasureString(rest, bodyFont, New SizeF(width - 12, Math.Max(20, maxBody - lh - 20)), format, charsFit, linesFit)
                                                End Using
                                                take = Math.Max(1, Math.Min(charsFit, rest.Length))
                                            End If
                                            Dim chunk = New Entry() With {.Section = f.Section, .Label = lbl, .Value = rest.Substring(0, take)}
                                            bands.Add(MakeBand(g, group.Key, {chunk}, width, labelFont, bodyFont)) : rest = rest.Substring(take) : part += 1
                                        Loop While rest.Length > 0
                                    Else
                                        pending.Add(f)
                                        ' Two short fields fill a band. An odd one left over is
                                        ' flushed after the loop as a band with a single field.
                                        If pending.Count = 2 Then bands.Add(MakeBand(g, group.Key, pending.ToArray(), half, labelFont, bodyFont)) : pending.Clear()
                                    End If
                                Next
                                If pending.Count > 0 Then bands.Add(MakeBand(g, group.Key, pending.ToArray(), half, labelFont, bodyFont))
                            Next
                        End If
                        ' The logo is optional. If the image file cannot be read, the
                        ' ArgumentException is ignored and the header text starts 8 units in.
                        g.FillRectangle(forestBrush, left, y, width, 46)
                        Dim logoWidth As Single = 8, logo = System.IO.Path.Combine(System.AppContext.BaseDirectory, "Assets", "talreno-logo.png")
                        If System.IO.File.Exists(logo) Then
                            Try
                                Using img = Image.FromFile(logo)
                                    g.DrawImage(img, New RectangleF(left + 6, y + 3, 40, 40))
                                End Using
                                logoWidth = 52
                            Catch ex As ArgumentException
                            End Try
                        End If
                        g.DrawString("LAKESIDE PUBLIC SAFETY AGENCY", smallFont, Brushes.White, left + logoWidth, y + 4)
                        g.DrawString(title, titleFont, Brushes.White, New RectangleF(left + logoWidth, y + 17, width - logoWidth - 5, 27))
                        y += 52
                        Dim employeeHeight = Math.Max(20, g.MeasureString(employee, bodyFont, CInt(width - 12)).Height + 8)
                        g.FillRectangle(panelBrush, left, y, width, employeeHeight)
                        g.DrawString(employee, bodyFont, Brushes.Black, New RectangleF(left + 6, y + 4, width - 12, employeeHeight - 4))
                        y += employeeHeight + 8
                        ' The section name resets on every page, so the first band of each page
                        ' repeats its section heading. firstHere marks the first band this page
                        ' tries.
                        Dim sectionName As String = Nothing, firstHere = nextBand
                        Do While nextBand < bands.Count
                            Dim band = bands(nextBand), newSection = Not String.Equals(sectionName, band.Section, StringComparison.Ordinal)
                            Dim heading = If(newSection, Math.Max(23, g.MeasureString(band.Section, sectionFont, CInt(width - 12)).Height + 8), 0)
                            ' When a band would reach into the 25 units above the bottom margin,
                            ' it moves to the next page. If that band is already the first on the
                            ' page it can never fit, so the code throws instead of producing
                            ' endless empty pages.
                            If y + heading + band.Height > b.Bottom - 25 Then
                                If nextBand <> firstHere Then Exit Do
                                Throw New InvalidOperationException("A report field is too tall for the selected paper. Use standard Letter or A4 margins.")
                            End If
                            If newSection Then g.FillRectangle(forestBrush, left, y, width, heading) : g.DrawString(band.Section.ToUpperInvariant(), sectionFont, Brushes.White, New RectangleF(left + 6, y + 3, width - 12, heading - 5)) : sectionName = band.Section : y += heading
                            ' A band with one field spans the full width. A lone short field was
                            ' measured at half width, which gives more than enough height for full
                            ' width.
                            Dim columns = If(band.Fields.Length = 1, width, half)
                            For i = 0 To band.Fields.Length - 1
                                ' The second field starts at left + half + 8.
                                Dim f = band.Fields(i), x = left + i * (columns + 8), cellHeight = band.Height
                                Dim labelHeight = g.MeasureString(f.Label, labelFont, CInt(columns - 12)).Height + 4
                                g.FillRectangle(panelBrush, x, y, columns, labelHeight)
                                g.DrawRectangle(borderPen, x, y, columns, cellHeight)
                                g.DrawString(f.Label, labelFont, forestBrush, New RectangleF(x + 6, y + 2, columns - 12, labelHeight))
                                g.DrawString(f.Value, bodyFont, Brushes.Black, New RectangleF(x + 6, y + labelHeight + 3, columns - 12, cellHeight - labelHeight - 3))
                            Next
                            y += band.Height + 3 : nextBand += 1
                        Loop
                        pageNumber += 1
                        ' The footer rule sits 22 units above the bottom margin, inside the 25
                        ' units the band-fit check keeps free.
                        g.DrawLine(borderPen, left, CSng(b.Bottom - 22), left + width, CSng(b.Bottom - 22))
                        g.DrawString("CONFIDENTIAL PERSONNEL RECORD   |   Printed " & Date.Today.ToString("MM-dd-yyyy") & "   |   Page " & pageNumber.ToString(), smallFont, forestBrush, left, CSng(b.Bottom - 18))
                        ' Printing continues while bands remain, and the next PrintPage resumes at
                        ' nextBand.
                        a.HasMorePages = nextBand < bands.Count
                    End Using
                End Sub
            ' ShowDialog blocks until the preview closes, and only then is the document disposed.
            Using viewer As New TimesheetPrintViewer(doc) With {.Text = "TALRENO Workforce | Personnel record print preview"}
                viewer.ShowDialog(owner)
            End Using
        End Using
    End Sub

    Private Shared Function MakeBand(g As Graphics, section As String, fields As Entry(), cellWidth As Single, labelFont As Font, body As Font) As Band
        ' The height is label plus value plus 13 units of padding, taken for the tallest field. An
        ' empty value is measured as a space, so an empty cell still gets one line.
        Dim height = fields.Max(Function(f) g.MeasureString(f.Label, labelFont, CInt(cellWidth - 12)).Height + g.MeasureString(If(f.Value = "", " ", f.Value), body, CInt(cellWidth - 12)).Height + 13)
        Return New Band() With {.Section = section, .Fields = fields, .Height = Math.Max(34, height)}
    End Function
End Class
