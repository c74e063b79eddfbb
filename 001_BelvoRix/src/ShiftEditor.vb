Friend NotInheritable Class ShiftEditor
    Inherits WorkforceForm

    ''' <summary>
    ''' Builds a two-column grid with a 22-pixel caption row and an input row that fills the
    ''' remaining height, so each caption sits above its input. The table's width is the sum of the
    ''' two absolute column widths. For example, 194 + 194 gives 388 for the time rows, and 264 +
    ''' 122 gives 386 for the role and color row.
    ''' </summary>
    Private Shared Function PairRow(leftCaption As String, leftInput As Control, rightCaption As String, rightInput As Control, leftWidth As Integer, rightWidth As Integer) As TableLayoutPanel
        Dim table As New TableLayoutPanel With {.ColumnCount = 2, .RowCount = 2, .Width = leftWidth + rightWidth, .Height = 65,
            .Margin = New Padding(2), .BackColor = Color.Transparent}
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, leftWidth)) : table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, rightWidth))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 22)) : table.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        ' Both captions share one margin and both inputs share another, so the paired fields line
        ' up across the two columns.
        Dim leftLabel = UiKit.Label(leftCaption, 9, True, UiKit.Muted), rightLabel = UiKit.Label(rightCaption, 9, True, UiKit.Muted)
        leftLabel.Margin = New Padding(4, 2, 2, 0)
        rightLabel.Margin = leftLabel.Margin
        leftInput.Margin = New Padding(4, 4, 8, 0)
        rightInput.Margin = leftInput.Margin
        ' Anchoring the inputs to the left and right stretches them to their column width minus
        ' the margins, whatever width they were created with.
        leftInput.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        rightInput.Anchor = leftInput.Anchor
        table.Controls.Add(leftLabel, 0, 0)
        table.Controls.Add(rightLabel, 1, 0)
        table.Controls.Add(leftInput, 0, 1)
        table.Controls.Add(rightInput, 1, 1)
        Return table
    End Function

    ''' <summary>
    ''' These input controls are assigned once in the constructor and are read later through the
    ''' public properties after the dialog closes.
    ''' </summary>
    Private ReadOnly startBox As TextBox
    Private ReadOnly endBox As TextBox
    Private ReadOnly labelBox As ComboBox
    Private ReadOnly colorBox As ComboBox
    Private ReadOnly noteBox As TextBox
    ''' <summary>
    ''' Holds one toggle button per offered date, in the same ascending order as the dates. Each
    ''' button's Tag holds its Date.
    ''' </summary>
    Private ReadOnly dateButtons As New List(Of CheckBox)
    Private ReadOnly splitBox As CheckBox
    Private ReadOnly secondStartBox As TextBox
    Private ReadOnly secondEndBox As TextBox

    Public ReadOnly Property SecondStartText As String
        Get
            ' Returns an empty string whenever the split box is unchecked, even if the second
            ' boxes still contain their defaults. Callers can therefore treat an empty string as
            ' "no second interval".
            Return If(splitBox.Checked, secondStartBox.Text, "")
        End Get
    End Property

    Public ReadOnly Property SecondEndText As String
        Get
            Return If(splitBox.Checked, secondEndBox.Text, "")
        End Get
    End Property

    Public ReadOnly Property StartText As String
        Get
            ' Returns the raw typed text. The normalized form is computed only inside the preview
            ' and is not stored.
            Return startBox.Text
        End Get
    End Property

    Public ReadOnly Property EndText As String
        Get
            Return endBox.Text
        End Get
    End Property

    Public ReadOnly Property ShiftLabel As String
        Get
            Return labelBox.Text
        End Get
    End Property

    Public ReadOnly Property NotesText As String
        Get
            Return noteBox.Text
        End Get
    End Property

    Public ReadOnly Property ColorKey As String
        Get
            ' Reads the selected item rather than the text. The constructor forces an index of at
            ' least 0, so an item is selected once the color list is non-empty.
            Return CStr(colorBox.SelectedItem)
        End Get
    End Property

    Public ReadOnly Property SelectedDates As Date()
        Get
            ' Returns the Tag dates of the checked buttons in button order, so the result is
            ' ascending and has no duplicates.
            Return dateButtons.Where(Function(b) b.Checked).Select(Function(b) CDate(b.Tag)).ToArray()
        End Get
    End Property

    Public Sub New(tile As ShiftTile, day As Date, employee As String, first As Date, days As Integer, allowMultiple As Boolean, Optional allowLeave As Boolean = True)
        ' The mode decides the caption: allowMultiple means adding new shifts, a missing tile
        ' means an open shift, and otherwise an existing tile is being edited. The same three-way
        ' choice recurs for the subtitle and the save button.
        Text = If(allowMultiple, "Add shift", If(tile Is Nothing, "Create open shift", "Edit shift")) : StartPosition = FormStartPosition.CenterParent
        AutoScaleMode = AutoScaleMode.Font
        Font = UiKit.F(10) : ClientSize = New Size(960, 670) : MinimumSize = New Size(620, 490)
        FormBorderStyle = FormBorderStyle.Sizable : MaximizeBox = True : MinimizeBox = False : BackColor = UiKit.Background
        ' Clamps the dialog to the working area of the screen under the cursor, with 24 pixels
        ' spare on each axis, so it fits on small monitors.
        Dim screenBounds = Screen.FromPoint(Cursor.Position).WorkingArea
        Size = New Size(Math.Min(Width, screenBounds.Width - 24), Math.Min(Height, screenBounds.Height - 24))
        Dim header As New WorkforceSurface With {.Dock = DockStyle.Top, .Height = 94, .Padding = New Padding(18, 10, 18, 8), .BackColor = Color.White}
        Dim title = UiKit.Label($"{Text}  |  {employee}", 17, True, UiKit.Ink)
        title.AutoSize = False
        title.AutoEllipsis = True
        title.Dock = DockStyle.Top
        title.Height = 38
        Dim subtitle = UiKit.Label($"{day:dddd, MM-dd-yyyy}   •   {If(allowMultiple, "New shifts are saved as drafts", If(tile Is Nothing, "Unassigned coverage", "Original shift start date"))}", 9, False, UiKit.Muted)
        subtitle.AutoSize = False
        subtitle.AutoEllipsis = True
        subtitle.Dock = DockStyle.Fill
        Dim headerGrid = New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2, .BackColor = Color.Transparent, .Margin = New Padding(0)}
        headerGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' A zero-width second column hides the slot reserved for the Time off button when leave is
        ' not allowed.
        headerGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, If(allowLeave, 124, 0)))
        headerGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        headerGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        title.Dock = DockStyle.Fill
        title.Margin = New Padding(0)
        subtitle.Margin = New Padding(0)
        headerGrid.Controls.Add(title, 0, 0)
        headerGrid.Controls.Add(subtitle, 0, 1)
        header.Controls.Add(headerGrid)
        Dim scroller As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = UiKit.Background, .Padding = New Padding(12)}
        ' The workspace is 902 wide at minimum, which is the 440-pixel left column plus the
        ' 462-pixel right column.
        Dim workspace As New TableLayoutPanel With {.ColumnCount = 2, .RowCount = 1, .Size = New Size(902, 568), .Location = New Point(12, 10), .BackColor = UiKit.Background, .Margin = New Padding(0)}
        workspace.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 440))
        workspace.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 462))
        workspace.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim leftCard As New WorkforceSurface With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Margin = New Padding(0, 0, 10, 0), .Padding = New Padding(14)}
        Dim rightCard As New WorkforceSurface With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Margin = New Padding(0), .Padding = New Padding(14)}
        Dim leftFlow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .BackColor = Color.Transparent, .Margin = New Padding(0)}
        Dim rightFlow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .BackColor = Color.Transparent, .Margin = New Padding(0)}
        leftCard.Controls.Add(leftFlow)
        rightCard.Controls.Add(rightFlow)
        workspace.Controls.Add(leftCard, 0, 0)
        workspace.Controls.Add(rightCard, 1, 0)
        scroller.Controls.Add(workspace)

        ' This is the initial scroll extent. It is replaced once syncWorkspace runs after the
        ' form's controls are added.
        scroller.AutoScrollMinSize = New Size(workspace.Right + 12, workspace.Bottom + 12)
        ' This flag stops syncWorkspace from re-entering itself while it is still resizing the
        ' workspace and scroll extent.
        Dim layoutUpdating = False
        Dim syncWorkspace As Action =
            Sub()
                If Not layoutUpdating AndAlso Not scroller.IsDisposed Then
                    layoutUpdating = True
                    Try
                        ' Widens the workspace to the scroller's client width, less the padding
                        ' and a scrollbar, but never below 902. The left column stays at 440 and
                        ' the right column takes the rest. For example, a client width of 1100
                        ' with a 17-pixel scrollbar gives 1059, and the right column becomes 619.
                        workspace.Width = Math.Max(902, scroller.ClientSize.Width - 24 - SystemInformation.VerticalScrollBarWidth)
                        workspace.ColumnStyles(0).Width = 440
                        workspace.ColumnStyles(1).Width = workspace.Width - 440
                        scroller.AutoScrollMinSize = New Size(workspace.Width + 24, workspace.Height + 22)
                    Finally
                        layoutUpdating = False
                    End Try
                End If
            End Sub
        AddHandler scroller.SizeChanged, Sub() syncWorkspace()

        leftFlow.Controls.Add(UiKit.Label("01  Shift details", 12, True, UiKit.Forest))
        ' Keeps only template entries with exactly three pipe-separated fields, which are used
        ' below as label, start and end. Entries with any other shape are dropped.
        Dim savedShiftPicker = UiKit.Combo(382), savedShifts = LookupStore.Values("Shift template").Where(Function(v) v.Split("|"c).Length = 3).ToArray()
        ' Item 0 is a placeholder, so picker index i maps to savedShifts(i - 1) in the selection
        ' handler.
        savedShiftPicker.Items.Add("Choose a reusable shift (optional)")
        For Each templateText In savedShifts
            Dim shift = templateText.Split("|"c)
            savedShiftPicker.Items.Add($"{shift(0)}   |   {shift(1)}–{shift(2)}")
        Next
        savedShiftPicker.SelectedIndex = 0
        leftFlow.Controls.Add(UiKit.Label("Quick template", 9, True, UiKit.Muted))
        leftFlow.Controls.Add(savedShiftPicker)
        labelBox = UiKit.Combo(252) : labelBox.DropDownStyle = ComboBoxStyle.DropDown : labelBox.MaxLength = 80
        ' Offers each distinct template label as a role suggestion. The box stays editable, so any
        ' text up to 80 characters can be typed.
        For Each templateText In savedShifts
            Dim label = templateText.Split("|"c)(0)
            If Not labelBox.Items.Contains(label) Then labelBox.Items.Add(label)
        Next
        labelBox.Text = If(tile Is Nothing, "Patrol", tile.Label)
        colorBox = UiKit.Combo(112) : colorBox.Items.AddRange(WorkforceStore.ColorKeys.Cast(Of Object).ToArray())
        ' When the key is not among the items, the index stays negative, and the next line falls
        ' back to the first color.
        colorBox.SelectedItem = If(tile Is Nothing, "Auto", tile.ColorKey)
        If colorBox.SelectedIndex < 0 Then colorBox.SelectedIndex = 0
        leftFlow.Controls.Add(PairRow("Assignment / role", labelBox, "Shift color", colorBox, 264, 122))
        ' A new shift defaults to 0600–1800. An edited shift starts from the tile's stored times.
        startBox = UiKit.Input("0600", 172) : startBox.Text = If(tile Is Nothing, "0600", tile.StartText)
        endBox = UiKit.Input("1800", 172) : endBox.Text = If(tile Is Nothing, "1800", tile.EndText)
        leftFlow.Controls.Add(PairRow("Start • HHmm", startBox, "End • HHmm", endBox, 194, 194))
        Dim quickTimes = New FlowLayoutPanel With {.Width = 400, .Height = 44, .WrapContents = False, .Margin = New Padding(0)}
        ' The night preset, 1800–0600, depends on the preview's rule that an end time earlier than
        ' the start runs into the next day.
        Dim day6 = UiKit.Button("0600–1800", False, 118), night = UiKit.Button("1800–0600", False, 118), day8 = UiKit.Button("0800–1600", False, 118)
        AddHandler day6.Click, Sub()
                                   startBox.Text = "0600"
                                   endBox.Text = "1800"
                               End Sub
        AddHandler night.Click, Sub()
                                    startBox.Text = "1800"
                                    endBox.Text = "0600"
                                End Sub
        AddHandler day8.Click, Sub()
                                   startBox.Text = "0800"
                                   endBox.Text = "1600"
                               End Sub
        quickTimes.Controls.AddRange(New Control() {day6, night, day8})
        leftFlow.Controls.Add(quickTimes)
        ' The split option is shown only when adding shifts with leave allowed. When it is hidden
        ' it cannot be checked, so the second interval properties return empty strings.
        splitBox = New CheckBox With {.Text = "Add a second interval (split shift)", .AutoSize = True, .Font = UiKit.F(10, True), .ForeColor = UiKit.Forest, .Visible = allowMultiple AndAlso allowLeave, .Margin = New Padding(5, 10, 0, 4)}
        secondStartBox = UiKit.Input("1300", 172) : secondStartBox.Text = "1300"
        secondEndBox = UiKit.Input("1800", 172) : secondEndBox.Text = "1800"
        ' The second-interval row stays hidden until the split box is checked.
        Dim splitTimes = PairRow("Second start", secondStartBox, "Second end", secondEndBox, 194, 194) : splitTimes.Visible = False
        Dim preview As New Label With {.Width = 382, .Height = 35, .Margin = New Padding(5, 4, 5, 4), .Font = UiKit.F(9, True), .TextAlign = ContentAlignment.MiddleCenter, .AutoEllipsis = True}
        leftFlow.Controls.Add(splitBox) : leftFlow.Controls.Add(splitTimes) : leftFlow.Controls.Add(preview)
        Dim note = UiKit.Label("Use military time. An end time earlier than the start automatically continues into the next day.", 9, False, UiKit.Muted)
        note.MaximumSize = New Size(385, 0)
        leftFlow.Controls.Add(note)
        ' SelectionChangeCommitted fires only for a user's choice, not when the code set index 0
        ' above. Choosing the placeholder changes nothing.
        AddHandler savedShiftPicker.SelectionChangeCommitted, Sub(o, e)
                                                                  If savedShiftPicker.SelectedIndex > 0 Then
                                                                      Dim shift = savedShifts(savedShiftPicker.SelectedIndex - 1).Split("|"c)
                                                                      ' Setting these texts raises their TextChanged
                                                                      ' handlers, which refresh the preview.
                                                                      labelBox.Text = shift(0) : startBox.Text = shift(1) : endBox.Text = shift(2)
                                                                  End If
                                                              End Sub

        rightFlow.Controls.Add(UiKit.Label("02  Dates and notes", 12, True, UiKit.Forest))
        rightFlow.Controls.Add(UiKit.Label(If(allowMultiple, "Select each date to apply this shift", "Original start date"), 9, True, UiKit.Muted))
        ' In multiple mode the offered dates are first through first + days - 1. Otherwise the
        ' only date is the dialog's day.
        Dim options = If(allowMultiple, Enumerable.Range(0, days).Select(Function(i) first.AddDays(i)).ToArray(), {day}), firstDate = options.First()
        Dim intro = UiKit.Label($"{firstDate.ToString("MM-dd-yyyy")} – {options.Last().ToString("MM-dd-yyyy")}", 9, False, UiKit.Muted)
        rightFlow.Controls.Add(intro)
        Dim dayHeader As New FlowLayoutPanel With {.Width = 418, .Height = 24, .WrapContents = False, .Margin = New Padding(3, 0, 3, 0), .BackColor = Color.Transparent}
        If allowMultiple Then
            ' The weekday headers start at first's weekday. Each header takes 55 + 4 = 59 pixels,
            ' the same as a date button, so the headers line up with the date rows: seven fit in
            ' 413 of the panel's 418 pixels.
            For weekday As Integer = 0 To 6
                Dim dayName = first.AddDays(weekday).ToString("ddd")
                Dim headerLabel = UiKit.Label(dayName, 8, True, UiKit.Muted)
                headerLabel.AutoSize = False
                headerLabel.Size = New Size(55, 22)
                headerLabel.TextAlign = ContentAlignment.MiddleCenter
                headerLabel.Margin = New Padding(2, 0, 2, 0)
                dayHeader.Controls.Add(headerLabel)
            Next
            rightFlow.Controls.Add(dayHeader)
        End If

        ' Each row of up to seven buttons needs 38 pixels, which is 34 for the button plus 4 for
        ' the margin. For example, 14 days gives 2 rows and 2 × 38 + 3 = 79 pixels. A single date
        ' gets a fixed 42.
        Dim datePanel As New FlowLayoutPanel With {.Width = 418, .Height = If(allowMultiple, CInt(Math.Ceiling(days / 7.0)) * 38 + 3, 42), .WrapContents = True, .Margin = New Padding(3), .BackColor = Color.Transparent}
        For Each d In options
            ' Only the button for the dialog's day starts checked. In single-date mode the buttons
            ' are disabled, so that selection cannot change.
            Dim button As WorkforceDayButton = New WorkforceDayButton With {.Appearance = Appearance.Button, .AutoSize = False, .Width = 55, .Height = 34, .Margin = New Padding(2), .Text = d.ToString("M/d"), .Tag = d, .Checked = d.Date = day.Date, .TextAlign = ContentAlignment.MiddleCenter, .FlatStyle = FlatStyle.Flat, .Font = UiKit.F(8), .Enabled = allowMultiple, .AccessibleName = d.ToString("dddd, MM-dd-yyyy")}
            button.FlatAppearance.BorderColor = UiKit.Green
            button.FlatAppearance.CheckedBackColor = UiKit.Mint
            dateButtons.Add(button)
            datePanel.Controls.Add(button)
        Next
        rightFlow.Controls.Add(datePanel)
        If allowMultiple Then
            Dim dateButtonsRow As New FlowLayoutPanel With {.Width = 420, .Height = 44, .WrapContents = False, .Margin = New Padding(0)}
            Dim thisDate = UiKit.Button("This date", False, 100), week = UiKit.Button("This week", False, 108), all = UiKit.Button("All dates", False, 100), clear = UiKit.Button("Clear", False, 74)
            AddHandler thisDate.Click, Sub()
                                           For Each button In dateButtons
                                               ' Resets the selection to just the dialog's own day.
                                               button.Checked = CDate(button.Tag).Date = day.Date
                                           Next
                                       End Sub
            AddHandler week.Click, Sub()
                                       ' Weeks are counted in 7-day blocks from first, not by
                                       ' calendar week. For example, a day 10 days after first
                                       ' gives an offset of 10, and (10 \ 7) * 7 = 7, so dates first
                                       ' + 7 through first + 13 are checked. A day before first
                                       ' clamps to the first block.
                                       Dim startOffset = Math.Max(0, (day.Date - first.Date).Days), weekStart = first.AddDays((startOffset \ 7) * 7)
                                       For Each button In dateButtons
                                           button.Checked = CDate(button.Tag) >= weekStart AndAlso CDate(button.Tag) < weekStart.AddDays(7)
                                       Next
                                   End Sub
            AddHandler all.Click, Sub()
                                      For Each button In dateButtons
                                          button.Checked = True
                                      Next
                                  End Sub
            AddHandler clear.Click, Sub()
                                        For Each button In dateButtons
                                            button.Checked = False
                                        Next
                                    End Sub
            dateButtonsRow.Controls.AddRange(New Control() {thisDate, week, all, clear})
            rightFlow.Controls.Add(dateButtonsRow)
        End If

        rightFlow.Controls.Add(UiKit.Label("Shift notes (optional)", 9, True, UiKit.Muted))
        ' Notes are multiline and limited to 2000 characters. They start from the tile's notes
        ' when editing.
        noteBox = UiKit.Input("Instructions for this shift", 410) : noteBox.Multiline = True : noteBox.Height = 74 : noteBox.MaxLength = 2000 : noteBox.ScrollBars = ScrollBars.Vertical : noteBox.Text = If(tile Is Nothing, "", tile.Notes)
        rightFlow.Controls.Add(noteBox)

        Dim footer As New WorkforceSurface With {.Dock = DockStyle.Bottom, .Height = 84, .BackColor = Color.White, .Padding = New Padding(12, 9, 12, 9)}
        Dim summary As Label = UiKit.Label("", 10, True, UiKit.Forest)
        summary.AutoSize = False
        summary.Dock = DockStyle.Fill
        summary.TextAlign = ContentAlignment.MiddleLeft
        Dim saveButton As Button = UiKit.Button(If(allowMultiple, "Add draft shifts", If(tile Is Nothing, "Create shift", "Save changes")), True, 158)
        Dim cancelButton = UiKit.Button("Cancel", False, 90)
        Dim buttonToolbar As FlowLayoutPanel = New FlowLayoutPanel With {.Dock = DockStyle.Right, .Width = 264, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(0, 10, 0, 0), .BackColor = Color.Transparent}
        buttonToolbar.Controls.AddRange(New Control() {saveButton, cancelButton})
        ' The summary is added before the right-docked toolbar. The toolbar therefore takes its
        ' 264 pixels first, and the summary fills what remains.
        footer.Controls.Add(summary)
        footer.Controls.Add(buttonToolbar)
        If allowLeave Then
            Dim leave = UiKit.Button("Time off", False, 108)
            leave.Anchor = AnchorStyles.None
            AddHandler leave.Click, Sub(sender, e)
                                        ' Setting DialogResult closes a modally shown form. Retry
                                        ' is the value the caller receives when the user asks for
                                        ' time off instead of a shift.
                                        DialogResult = DialogResult.Retry
                                    End Sub
            headerGrid.Controls.Add(leave, 1, 0)
            headerGrid.SetRowSpan(leave, 2)
        End If

        ' Docking runs from the last added control back to the first. The header therefore claims
        ' the top, the footer the bottom, and the scroller fills the space between them.
        Controls.Add(scroller)
        Controls.Add(footer)
        Controls.Add(header)

        ' Runs once now that the scroller is placed, so the workspace fits the initial client
        ' width before any resize event.
        syncWorkspace()

        Dim updatePreview As Action =
            Sub()
                Try
                    ' A normalized value is used as four characters, with hours in the first two
                    ' and minutes in the next two. An empty result is treated as missing input.
                    ' For example, 1830 becomes 18 * 60 + 30 = 1110 minutes.
                    Dim start = TimeMath.NormalizeTime(startBox.Text), endTime = TimeMath.NormalizeTime(endBox.Text)
                    If start = "" OrElse endTime = "" OrElse start = endTime Then Throw New ArgumentException("Enter distinct start and end times.")
                    Dim startMinutes = Integer.Parse(start.Substring(0, 2), Globalization.CultureInfo.InvariantCulture) * 60 + Integer.Parse(start.Substring(2, 2), Globalization.CultureInfo.InvariantCulture)
                    Dim endMinutes = Integer.Parse(endTime.Substring(0, 2), Globalization.CultureInfo.InvariantCulture) * 60 + Integer.Parse(endTime.Substring(2, 2), Globalization.CultureInfo.InvariantCulture)
                    ' An end before the start wraps to the next day. For example, 1800–0600 gives
                    ' 1080 and 360 + 1440 = 1800, so the duration is 720 minutes, or 12 h.
                    Dim overnight = endMinutes < startMinutes
                    If overnight Then endMinutes += 1440
                    Dim durationMinutes = endMinutes - startMinutes
                    If splitBox.Checked Then
                        Dim secondStart = TimeMath.NormalizeTime(secondStartBox.Text), secondEnd = TimeMath.NormalizeTime(secondEndBox.Text)
                        If secondStart = "" OrElse secondEnd = "" OrElse secondStart = secondEnd Then Throw New ArgumentException("Enter both distinct second interval times.")
                        Dim secondStartMinutes = Integer.Parse(secondStart.Substring(0, 2), Globalization.CultureInfo.InvariantCulture) * 60 + Integer.Parse(secondStart.Substring(2, 2), Globalization.CultureInfo.InvariantCulture)
                        Dim secondEndMinutes = Integer.Parse(secondEnd.Substring(0, 2), Globalization.CultureInfo.InvariantCulture) * 60 + Integer.Parse(secondEnd.Substring(2, 2), Globalization.CultureInfo.InvariantCulture)
                        ' The second interval must begin at or after the first one's end, and the
                        ' first interval must not be overnight. For example, 0600–1200 ends at
                        ' 720, so a second start of 1300 (780) is accepted and 1100 (660) is
                        ' rejected.
                        If overnight OrElse secondStartMinutes < endMinutes Then Throw New ArgumentException("Second interval must start after the first ends on the same day.")
                        ' Only the second interval may wrap past midnight, which then marks the
                        ' shift overnight. For example, 2200–0200 gives 1320 and 120 + 1440 =
                        ' 1560, adding 240 minutes.
                        If secondEndMinutes < secondStartMinutes Then
                            secondEndMinutes += 1440
                            overnight = True
                        End If
                        durationMinutes += secondEndMinutes - secondStartMinutes
                    End If
                    ' The date and label checks come after the time checks, so a time error is the
                    ' message shown first.
                    If SelectedDates.Length = 0 OrElse String.IsNullOrWhiteSpace(labelBox.Text) Then Throw New ArgumentException("Select dates and enter a shift label.")
                    ' Division by 60 yields a fractional number of hours. For example, 0600–1200
                    ' plus 1300–1800 is 360 + 300 = 660 minutes, which reads "11 h per date". With
                    ' 3 dates selected it shows 33 h total.
                    summary.Text = $"{durationMinutes / 60:0.##} h per date • {SelectedDates.Length} selected • {durationMinutes * SelectedDates.Length / 60:0.##} h total" & If(overnight, $"{Environment.NewLine}Overnight • continues on the next calendar day.", "")
                    ' This temporary tile exists only to obtain the planner's color for these
                    ' values. Its text color is then picked for contrast against that color.
                    Dim previewTile As New ShiftTile With {.Label = labelBox.Text, .StartText = start, .EndText = endTime, .ColorKey = ColorKey}
                    preview.BackColor = PlannerPage.TileColor(previewTile) : preview.ForeColor = ModernPaint.ContrastInk(preview.BackColor) : preview.Text = $"{labelBox.Text}  •  {start}–{endTime}{If(splitBox.Checked, " + second interval", "")}" : summary.ForeColor = UiKit.Forest : saveButton.Enabled = True
                Catch ex As ArgumentException
                    ' Any validation failure shows the message in red and disables saving until
                    ' the inputs become valid again.
                    preview.Text = "Complete the shift details" : preview.BackColor = UiKit.Mint : preview.ForeColor = UiKit.Forest : summary.Text = ex.Message : summary.ForeColor = Color.Firebrick : saveButton.Enabled = False
                End Try
            End Sub
        AddHandler splitBox.CheckedChanged, Sub()
                                                splitTimes.Visible = splitBox.Checked
                                                ' Turning on the split while the default 0600–1800
                                                ' is set shortens the first interval to 1200.
                                                ' Otherwise the default second interval, 1300–1800,
                                                ' would overlap it and fail validation.
                                                If splitBox.Checked AndAlso startBox.Text = "0600" AndAlso endBox.Text = "1800" Then endBox.Text = "1200"
                                                updatePreview()
                                            End Sub
        AddHandler secondStartBox.TextChanged, Sub() updatePreview()
        AddHandler secondEndBox.TextChanged, Sub() updatePreview()
        AddHandler startBox.TextChanged, Sub() updatePreview()
        AddHandler endBox.TextChanged, Sub() updatePreview()
        AddHandler labelBox.TextChanged, Sub() updatePreview()
        AddHandler colorBox.SelectedIndexChanged, Sub() updatePreview()
        For Each button In dateButtons
            ' Every date toggle, including the bulk selection buttons, re-runs the preview, so the
            ' totals follow the current selection.
            AddHandler button.CheckedChanged, Sub() updatePreview()
        Next

        AddHandler saveButton.Click, Sub(sender, e)
                                         DialogResult = DialogResult.OK
                                     End Sub
        ' Enter triggers the save button's click, which sets OK. Escape triggers the cancel
        ' button, which closes the dialog with Cancel.
        cancelButton.DialogResult = DialogResult.Cancel : AcceptButton = saveButton : Me.CancelButton = cancelButton
        ' The first preview run sets the summary, preview colors and save button state from the
        ' initial values before the dialog is shown.
        updatePreview()
    End Sub

End Class
