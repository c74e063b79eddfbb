Imports ClosedXML.Excel

''' <summary>User-interface helpers used to keep the compact Legacy screens visually consistent.</summary>
Public NotInheritable Class UiKit
    ''' <summary>
    ''' Shared palette read by every factory below, by the grid and menu styling, and by the card
    ''' and heading layouts. Color is a structure, so each control keeps the value it was given.
    ''' Changing a value here only affects controls that are built afterwards.
    ''' </summary>
    Public Shared ReadOnly Forest As Color = Color.FromArgb(58, 36, 91),
                             Dark As Color = Color.FromArgb(31, 20, 49),
                             Green As Color = Color.FromArgb(105, 64, 171),
                             Mint As Color = Color.FromArgb(242, 236, 250),
                             Gold As Color = Color.FromArgb(215, 184, 113),
                             Background As Color = Color.FromArgb(243, 241, 247),
                             Ink As Color = Color.FromArgb(34, 27, 48),
                             InputEdge As Color = Color.FromArgb(151, 141, 166),
                             Muted As Color = Color.FromArgb(104, 97, 119),
                             TableStripe As Color = Color.FromArgb(248, 245, 252),
                             TableSelection As Color = Color.FromArgb(223, 208, 246)

    ''' <summary>
    ''' Even indexes give white and odd indexes give TableStripe, so index 0 is white, 1 is striped
    ''' and 2 is white again. This matches the grid's AlternatingRowsDefaultCellStyle, which also
    ''' stripes the second, fourth and later rows.
    ''' </summary>
    Public Shared Function RowStripe(index As Integer) As Color
        If index Mod 2 = 0 Then Return Color.White
        Return TableStripe
    End Function

    ''' <summary>Creates a standard font at the supplied size and weight.</summary>
    Public Shared Function F(size As Single, Optional bold As Boolean = False) As Font
        ' Each call builds a new Font object rather than sharing one. The bold flag only switches
        ' between the Bold and Regular styles.
        Return New Font("Segoe UI", size, If(bold, FontStyle.Bold, FontStyle.Regular))
    End Function

    ''' <summary>
    ''' accent chooses between a filled button and a white outlined one. The width defaults to 130
    ''' and the height is always 36.
    ''' </summary>
    Public Shared Function Button(text As String, Optional accent As Boolean = True, Optional width As Integer = 130) As Button
        Dim b As New WorkforceButton With {
            .Text = text,
            .Width = width,
            .Height = 36,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = If(accent, Green, Color.White),
            .ForeColor = If(accent, Color.White, Forest),
            .Font = F(10, True),
            .Cursor = Cursors.Hand,
            .Margin = New Padding(4),
            .UseVisualStyleBackColor = False
        }
        ' For accent buttons the border uses the fill colour, so no separate outline shows.
        ' Secondary buttons get a light outline instead.
        b.FlatAppearance.BorderColor = If(accent, Green, Color.FromArgb(222, 216, 229))
        b.FlatAppearance.BorderSize = 1
        ' Hover and press colours are set for each style because FlatStyle.Flat draws from
        ' FlatAppearance, and UseVisualStyleBackColor is turned off above.
        b.FlatAppearance.MouseOverBackColor = If(accent, Color.FromArgb(122, 39, 196), Color.FromArgb(247, 241, 253))
        b.FlatAppearance.MouseDownBackColor = If(accent, Color.FromArgb(103, 29, 169), Mint)
        ' A secondary button whose text contains ▾ is restyled as a drop-down trigger, with the
        ' input-edge border and an off-white fill so it lines up with text boxes. Accent buttons
        ' keep their fill even when they contain ▾.
        If Not accent AndAlso text.Contains("▾") Then
            b.FlatAppearance.BorderColor = InputEdge
            b.BackColor = Color.FromArgb(249, 248, 252)
        End If
        Return b
    End Function

    ''' <summary>
    ''' color defaults to Nothing, which for the Color structure is Color.Empty, so leaving it out
    ''' gives Ink. Passing Color.Empty explicitly also gives Ink. The transparent background lets a
    ''' card's tint show through the label.
    ''' </summary>
    Public Shared Function Label(text As String, Optional size As Single = 10, Optional bold As Boolean = False, Optional color As Color = Nothing) As Label
        Return New Label With {.Text = text, .AutoSize = True, .Font = F(size, bold), .ForeColor = If(color = System.Drawing.Color.Empty, Ink, color), .BackColor = System.Drawing.Color.Transparent, .Margin = New Padding(5, 8, 5, 5)}
    End Function

    ''' <summary>
    ''' A single-line TextBox with its default AutoSize takes its height from the font, so the font
    ''' decides the visible height more than the 33 set here. The placeholder only shows while the
    ''' text is empty.
    ''' </summary>
    Public Shared Function Input(Optional placeholder As String = "", Optional width As Integer = 220) As TextBox
        Dim t As New CueTextBox With {.Width = width, .Height = 33, .Font = F(10)}
        t.BorderStyle = BorderStyle.FixedSingle
        t.BackColor = Color.White
        t.ForeColor = Ink
        t.PlaceholderText = placeholder
        t.Margin = New Padding(4, 7, 10, 4)
        Return t
    End Function

    ''' <summary>
    ''' DropDownList limits the user to listed items and allows no typed text. The result is
    ''' returned as the base ComboBox type.
    ''' </summary>
    Public Shared Function Combo(width As Integer) As ComboBox
        Dim c As New WorkforceCombo With {.Width = width, .Height = 36, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = F(10), .FlatStyle = FlatStyle.Standard, .BackColor = Color.White, .ForeColor = Ink, .Margin = New Padding(5, 4, 10, 4)}
        Return c
    End Function

    ''' <summary>
    ''' tint defaults to Nothing, which is Color.Empty, and IsEmpty then selects white.
    ''' GrowAndShrink together with WrapContents lets the bar grow taller when buttons wrap onto
    ''' more lines on a narrow form. It does not scroll, because AutoScroll is off.
    ''' </summary>
    Public Shared Function Toolbar(Optional dock As DockStyle = DockStyle.Top, Optional tint As Color = Nothing) As FlowLayoutPanel
        Return New WorkforceToolbar With {
            .Dock = dock,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .AutoScroll = False,
            .Padding = New Padding(12, 9, 12, 12),
            .Margin = New Padding(0),
            .BackColor = If(tint.IsEmpty, Color.White, tint)
        }
    End Function

    ''' <summary>
    ''' The body's own Dock value is overwritten with Fill. The surface's 10-pixel padding then
    ''' leaves a white frame around it.
    ''' </summary>
    Public Shared Function TableCard(body As Control) As Panel
        Dim p As New WorkforceSurface With {.Dock = DockStyle.Fill, .Padding = New Padding(10), .BackColor = Color.White, .Margin = New Padding(0)}
        body.Dock = DockStyle.Fill : p.Controls.Add(body) : Return p
    End Function

    ''' <summary>
    ''' AutoGenerateColumns starts False, so screens that add their own columns get no generated
    ''' ones. Users can select only a single full row and cannot add, delete or resize rows.
    ''' </summary>
    Public Shared Function Table() As DataGridView
        Dim g As New WorkforceGrid With {
            .Dock = DockStyle.Fill,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .AutoGenerateColumns = False,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .RowHeadersVisible = False,
            .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeight = 44,
            .ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None,
            .CellBorderStyle = DataGridViewCellBorderStyle.None,
            .RowTemplate = New DataGridViewRow With {.Height = 44, .MinimumHeight = 36},
            .GridColor = Color.FromArgb(212, 202, 225),
            .Font = F(10),
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None,
            .ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText
        }
        ' This header colour takes effect because EnableHeadersVisualStyles is False above;
        ' otherwise the system theme would draw the headers.
        g.ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle With {.BackColor = Forest, .ForeColor = Color.White, .Font = F(10, True), .Alignment = DataGridViewContentAlignment.MiddleLeft, .Padding = New Padding(7, 0, 0, 0)}
        g.DefaultCellStyle = New DataGridViewCellStyle With {.Font = g.Font, .BackColor = Color.White, .ForeColor = Ink, .SelectionBackColor = TableSelection, .SelectionForeColor = Dark, .Padding = New Padding(8, 5, 6, 5)}
        ' Only the back colour is set for alternating rows; every other setting falls through to
        ' DefaultCellStyle.
        g.AlternatingRowsDefaultCellStyle = New DataGridViewCellStyle With {.BackColor = TableStripe}
        AddHandler g.DataBindingComplete,
            Sub(sender, args)
                ' The handler runs after every binding, but it refits only while
                ' AutoGenerateColumns is True, which ConfigureAutoTable sets. Hand-built grids
                ' keep their own widths.
                If g.AutoGenerateColumns Then FitTableColumns(g)
            End Sub
        Return g
    End Function

    ''' <summary>Binds request-backed tables as read-only and refits the generated columns without overriding manual screens.</summary>
    Public Shared Sub ConfigureAutoTable(g As DataGridView, data As Object)
        ' AutoGenerateColumns must be True before DataSource is assigned, so that columns come
        ' from the data and the refit in Table's DataBindingComplete handler is switched on. The
        ' direct FitTableColumns call below fits the columns even if that event is not raised.
        ' Running it twice only reapplies the same settings.
        g.AutoGenerateColumns = True
        g.DataSource = data
        g.ReadOnly = True
        FitTableColumns(g)
    End Sub

    ''' <summary>Gives request-backed tables stable readable column minima while preserving the later fill behavior.</summary>
    Public Shared Sub FitTableColumns(g As DataGridView)
        ' A grid with no columns is left untouched, so Fill mode is never switched on for it.
        If g.Columns.Count = 0 Then Exit Sub
        ' Switching to None first stops the grid from resizing while each column's minimum and
        ' weight are being changed.
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        g.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        For Each c As DataGridViewColumn In g.Columns
            If Not c.Visible Then Continue For
            ' identity joins the name and the header in lower case, so a keyword in either one
            ' counts. For example, name "ApprovedUtc" with header "Approved" gives "approvedutc
            ' approved", which contains "utc". preferred is the width that the header and the
            ' displayed cells need.
            Dim identity = $"{c.Name} {c.HeaderText}".ToLowerInvariant(), preferred = c.GetPreferredWidth(DataGridViewAutoSizeColumnMode.DisplayedCells, True), wide As Boolean = identity.Contains("date") OrElse identity.Contains("utc")
            ' Date and UTC columns start at 116 and others at 72. The checks below raise this
            ' floor with Math.Max, except the note group, which sets 140 outright. "ReviewUtc"
            ' reaches 160 on the utc check and then ends at 140, while "LastReviewDate" goes from
            ' 116 to 140.
            Dim minimum = If(wide, 116, 72)
            If identity.Contains("status") Then minimum = Math.Max(minimum, 120)
            If identity.Contains("utc") Then minimum = Math.Max(minimum, 160)
            If identity.Contains("note") OrElse identity.Contains("reason") OrElse identity.Contains("explanation") OrElse identity.Contains("review") Then minimum = 140
            ' The name check runs last and uses Math.Max, so an employee note column stays at 140.
            If identity.Contains("employee") OrElse identity.Contains("name") Then minimum = Math.Max(minimum, 105)
            c.MinimumWidth = minimum
            ' The weight is preferred clamped between the minimum and 320. A preferred width of
            ' 500 with a floor of 72 gives 320, and 40 gives 72. In Fill mode these weights share
            ' out spare width in proportion, so one column gets at most about 4.4 times the share
            ' of another.
            c.FillWeight = Math.Max(minimum, Math.Min(320, preferred))
            c.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            ' Wrapped cells, together with row auto-sizing below, let long notes make rows taller
            ' instead of being cut off.
            c.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        Next
        ' Fill is turned on for the whole grid only after every visible column has its minimum and
        ' weight.
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        g.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
        ' Header height is recomputed because header text was set to wrap at the start. Mono
        ' measures it a line short and then draws no caption, so a line of the header font is
        ' the least it keeps.
        g.AutoResizeColumnHeadersHeight()
        g.ColumnHeadersHeight = Math.Max(g.ColumnHeadersHeight, g.ColumnHeadersDefaultCellStyle.Font.Height * 2)
    End Sub

    ''' <summary>
    ''' BeginInvoke queues the action, so it runs after the current event handler, such as a menu
    ''' click, has returned. If the owner is missing, disposed or has no handle yet, the action is
    ''' dropped without notice.
    ''' </summary>
    Public Shared Sub PostMenuAction(owner As Control, operation As Action)
        If owner Is Nothing OrElse owner.IsDisposed OrElse owner.Disposing OrElse Not owner.IsHandleCreated Then Exit Sub
        owner.BeginInvoke(New Action(Sub()
                                         ' Disposal is checked again because the control can be
                                         ' disposed between queuing and running. Any exception
                                         ' from the action is shown in a message box instead of
                                         ' leaving the message loop.
                                         If owner.IsDisposed OrElse owner.Disposing Then Exit Sub
                                         Try
                                             operation.Invoke()
                                         Catch ex As Exception
                                             ErrorBox(ex)
                                         End Try
                                     End Sub))
    End Sub

    Public Shared Sub ClearMenuItems(menu As ContextMenuStrip)
        ' An open menu is never changed; the call throws instead, so the caller must close the
        ' menu first.
        If menu.Visible Then Throw New InvalidOperationException("Close the menu before rebuilding it.")
        ' Items are taken from the front until none remain, and each is disposed after removal.
        ' This loop keeps working while the collection shrinks.
        While menu.Items.Count > 0
            Dim item = menu.Items(0)
            menu.Items.RemoveAt(0)
            item.Dispose()
        End While
    End Sub

    Public Shared Sub StyleMenu(menu As ContextMenuStrip)
        menu.Font = F(10)
        ' The font is applied even in high-contrast mode, but the custom renderer and colours are
        ' skipped there, so the system's high-contrast colours stay in force.
        If SystemInformation.HighContrast Then Exit Sub
        menu.Renderer = New ToolStripProfessionalRenderer(New WorkforceMenuColors()) With {.RoundedEdges = True}
        ' ShowImageMargin off removes the icon column on the left of each item.
        menu.BackColor = Color.White : menu.ForeColor = Ink : menu.ShowImageMargin = False : menu.Padding = New Padding(5)
    End Sub

    Public Shared Function Card(title As String, value As String, Optional width As Integer = 165) As Panel
        ' The card colour is chosen by keywords in the lower-cased title, checked in order, and
        ' the last match wins. "Overdue sick days" matches sick and then overdue, so it ends with
        ' the overdue colour. A title with no matching keyword keeps the first colour.
        Dim bg = Color.FromArgb(243, 235, 253), key = title.ToLowerInvariant()
        If key.Contains("vacation") OrElse key.Contains("worked") OrElse key.Contains("payroll approved") Then bg = Color.FromArgb(231, 247, 239)
        If key.Contains("sick") Then bg = Color.FromArgb(230, 240, 253)
        If key.Contains("holiday") OrElse key.Contains("review") Then bg = Color.FromArgb(255, 244, 223)
        If key.Contains("personal") Then bg = Color.FromArgb(253, 235, 245)
        If key.Contains("overdue") Then bg = Color.FromArgb(252, 226, 229)
        If key.Contains("due within") Then bg = Color.FromArgb(255, 244, 223)
        If key.Contains("completed") Then bg = Color.FromArgb(224, 244, 233)
        Dim p As New WorkforceSurface With {.Width = width, .Height = 74, .BackColor = bg, .Margin = New Padding(4)}
        ' Fixed-size labels with AutoEllipsis cut long titles and values instead of letting them
        ' spill past the card. A 165-wide card gives 140-wide labels, and Math.Max keeps the width
        ' at least 1 on very narrow cards.
        Dim t = Label(title, 8.5F, True, Forest) : t.AutoSize = False : t.AutoEllipsis = True : t.Location = New Point(13, 8) : t.Size = New Size(Math.Max(1, width - 25), 18)
        Dim v = Label(value, 18, True, Ink) : v.AutoSize = False : v.AutoEllipsis = True : v.Location = New Point(13, 27) : v.Size = New Size(Math.Max(1, width - 25), 37)
        p.Controls.AddRange({t, v}) : Return p
    End Function

    Public Shared Sub Notify(message As String)
        ' The message goes to the first open MainForm that is not disposed, and the loop stops
        ' there. With no such form open, the message is dropped.
        For Each openForm As Form In System.Windows.Forms.Application.OpenForms
            Dim main = TryCast(openForm, MainForm)
            If main IsNot Nothing AndAlso Not main.IsDisposed Then
                main.ShowStatus(message)
                Exit For
            End If
        Next
    End Sub

    Public Shared Sub ErrorBox(ex As Exception)
        ' Only the exception's Message is shown, not its type or stack trace.
        MessageBox.Show(ex.Message, "TALRENO Workforce", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Public Shared Function Prompt(question As String, Optional title As String = "Enter information", Optional value As String = "") As String
        ' Using disposes the dialog and its controls, but only after the entered text has been
        ' read in the Return below.
        Using d As New WorkforceForm With {.Text = title, .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(560, 280), .MinimumSize = New Size(480, 280), .MaximizeBox = False, .MinimizeBox = False, .BackColor = Background, .Font = F(10)}
            Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(18)}
            ' Row 0 takes all spare height for the question, and the input and button rows size to
            ' their content.
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) : layout.RowStyles.Add(New RowStyle(SizeType.AutoSize)) : layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            ' The question sits in a read-only, borderless, multiline TextBox so that long text
            ' can scroll.
            Dim q As New TextBox With {.Text = question, .Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .BorderStyle = BorderStyle.None, .ScrollBars = ScrollBars.Vertical, .BackColor = Background, .Font = F(10)}
            Dim t = Input("", 450) : t.Dock = DockStyle.Fill : t.Text = value
            Dim ok = Button("Continue", True, 114) : ok.Anchor = AnchorStyles.Right
            ' Setting DialogResult on a modal form closes it, and AcceptButton makes Enter do the
            ' same.
            AddHandler ok.Click, Sub(sender, args) d.DialogResult = DialogResult.OK
            d.AcceptButton = ok
            layout.Controls.Add(q, 0, 0) : layout.Controls.Add(t, 0, 1) : layout.Controls.Add(ok, 0, 2) : d.Controls.Add(layout)
            ' OK returns the trimmed text, which may be an empty string. Any other way of closing
            ' returns Nothing, so callers can tell a cancel from a blank entry.
            Return If(d.ShowDialog() = DialogResult.OK, t.Text.Trim(), Nothing)
        End Using
    End Function

    Public Shared Sub ExportVisibleTable(g As DataGridView, title As String)
        ' Rows.Count also counts hidden rows, so a grid with only hidden rows still reaches the
        ' save dialog and exports just the header row.
        If g.Rows.Count = 0 Then MessageBox.Show("No records are available to export.", "Export") : Exit Sub
        Dim visible As New List(Of DataGridViewColumn)
        For Each c As DataGridViewColumn In g.Columns
            If c.Visible Then visible.Add(c)
        Next
        ' Columns are written in their on-screen DisplayIndex order, so a column the user has
        ' dragged keeps that position in the sheet.
        visible.Sort(Function(a, b) a.DisplayIndex.CompareTo(b.DisplayIndex))
        ' When every column is hidden, the export stops without any message.
        If visible.Count = 0 Then Exit Sub
        ' The suggested file name joins the title and today's date as yyyyMMdd; the title goes in
        ' unchanged.
        Using save As New SaveFileDialog With {.Filter = "Excel workbook (*.xlsx)|*.xlsx", .FileName = "TALRENO_" & title & "_" & Date.Today.ToString("yyyyMMdd") & ".xlsx"}
            If save.ShowDialog() <> DialogResult.OK Then Exit Sub
            Using workbook As New XLWorkbook()
                Dim workSheet = workbook.Worksheets.Add("Records")
                For c = 0 To visible.Count - 1
                    workSheet.Cell(1, c + 1).Value = visible(c).HeaderText
                    ' Every column gets a fixed width of 22, whatever its contents.
                    workSheet.Column(c + 1).Width = 22
                Next
                Dim row = 2
                For Each data As DataGridViewRow In g.Rows
                    ' Hidden rows and the new-row placeholder are skipped, and row only advances
                    ' for rows that are written, so the sheet has no gaps.
                    If Not data.Visible OrElse data.IsNewRow Then Continue For
                    For c = 0 To visible.Count - 1
                        ' c follows display order, so visible(c).Index maps back to the column's
                        ' real position in the row's Cells.
                        Dim value = data.Cells(visible(c).Index).Value
                        ' Null and DBNull cells stay blank, but the row is still counted.
                        If value Is Nothing OrElse IsDBNull(value) Then Continue For
                        ' Only these five numeric types become sheet numbers, converted with the
                        ' invariant culture. Every other value, including Date and Short, becomes
                        ' text in the current culture.
                        If TypeOf value Is Decimal OrElse TypeOf value Is Double OrElse TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Single Then
                            workSheet.Cell(row, c + 1).Value = Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture)
                        Else
                            workSheet.Cell(row, c + 1).Value = Convert.ToString(value, Globalization.CultureInfo.CurrentCulture)
                        End If
                    Next
                    row += 1
                Next
                With workSheet.Range(1, 1, 1, visible.Count).Style
                    .Fill.BackgroundColor = XLColor.FromHtml("#57248A")
                    .Font.FontColor = XLColor.White
                    .Font.Bold = True
                End With
                ' Freezing row 1 keeps the headers in view while scrolling.
                workSheet.SheetView.FreezeRows(1)
                ' If saving throws, the exception leaves this Sub and the Notify call below never
                ' runs.
                workbook.SaveAs(save.FileName)
            End Using
            Notify("Excel export completed. Store personnel records securely.")
        End Using
    End Sub

    Public Shared Function FieldLabel(text As String, top As Integer) As Label
        ' The x position is always 25, and the caller supplies top for absolute layout.
        Dim l As Label = Label(text, 9, True, Forest) : l.Location = New Point(25, top) : Return l
    End Function

    Public Shared Function FormBase(title As String, Optional width As Integer = 580, Optional height As Integer = 650) As Form
        ' A FixedDialog border with no minimise or maximise keeps these forms at the given size,
        ' which includes the border and title bar.
        Return New WorkforceForm With {.Text = title, .Size = New Size(width, height), .StartPosition = FormStartPosition.CenterParent, .BackColor = Background, .Font = F(10), .FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False}
    End Function

    Public Shared Function FullHeading(title As String, description As String) As Panel
        ' The height of 78 is only a starting value, because fitText recomputes it.
        Dim p As New Panel With {.Dock = DockStyle.Top, .Height = 78, .BackColor = Background, .Margin = New Padding(0)}
        Dim t = Label(title, 20, True, Ink) : t.Location = New Point(4, 4)
        Dim d = Label(description, 9.5F, False, Muted) : d.Location = New Point(5, 43)
        p.Controls.AddRange({t, d})
        ' Setting p.Height inside fitText raises SizeChanged, which calls fitText again. The flag
        ' makes that nested call return at once, and Finally clears it even if the layout throws.
        Dim laying = False
        Dim fitText As Action =
            Sub()
                If laying Then Exit Sub
                ' Widths under 40, as before docking gives the panel its real size, are skipped so
                ' the text does not wrap into very narrow columns.
                If p.ClientSize.Width < 40 Then Exit Sub
                laying = True
                Try
                    ' A MaximumSize height of 0 means no height limit, so the labels wrap at
                    ' wrapWidth and grow downward. A 600-wide panel wraps at 584, puts the
                    ' description 4 pixels under the title, and ends 12 pixels below the
                    ' description.
                    Dim wrapWidth = Math.Max(1, p.ClientSize.Width - 16)
                    t.MaximumSize = New Size(wrapWidth, 0)
                    d.MaximumSize = New Size(wrapWidth, 0)
                    d.Top = t.Bottom + 4
                    p.Height = d.Bottom + 12
                Finally
                    laying = False
                End Try
            End Sub
        AddHandler p.SizeChanged, Sub(sender, e) fitText.Invoke()
        AddHandler p.FontChanged, Sub(sender, e) fitText.Invoke()
        ' The first call sizes the heading before it is shown. The handlers above repeat it
        ' whenever the width or font changes.
        fitText.Invoke()
        Return p
    End Function
End Class
