Imports System.ComponentModel

Partial Public NotInheritable Class TimesheetPage
    Inherits UserControl

    ''' <summary>
    ''' FitSections lays out both cards one below the other inside sectionStack. Each card is as
    ''' wide as the widest grid's visible columns, or as wide as the view if that is larger, and as
    ''' tall as its header plus all visible rows. The scroller's AutoScrollMinSize then takes the
    ''' stack size, so the page scrolls instead of the grids.
    ''' </summary>
    Private Sub FitSections()
        If fittingSections OrElse Disposing OrElse sectionScroller Is Nothing OrElse sectionStack Is Nothing _
            OrElse firstCard Is Nothing OrElse secondCard Is Nothing Then Return
        ' A scroller narrower than 40 pixels is treated as not yet laid out, and nothing is
        ' resized.
        If sectionScroller.ClientSize.Width < 40 Then Return
        fittingSections = True
        Try
            ' For example, a 1000-pixel client width with a 17-pixel scroll bar gives a viewWidth
            ' of 1000 - 17 - 3 = 980. The result is never below 100.
            Dim viewWidth = Math.Max(100, sectionScroller.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 3)
            Dim contentWidth = viewWidth
            For Each grid In AllGrids()
                Dim visibleWidth = 0
                For Each column As DataGridViewColumn In grid.Columns
                    If Not column.Visible Then Continue For
                    ' A Fill column counts only its MinimumWidth here, so the Reason column adds
                    ' 220 however wide it is currently drawn.
                    visibleWidth += If(column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, column.MinimumWidth, column.Width)
                Next
                ' If the visible columns sum to 1297 and the view is 980, contentWidth becomes
                ' 1297 plus the paddings and margins. The card is then wider than the view, and
                ' the scroller scrolls sideways.
                contentWidth = Math.Max(contentWidth, visibleWidth + firstCard.Padding.Horizontal + grid.Margin.Horizontal + 2)
            Next
            Dim cards = New Panel() {firstCard, secondCard}
            Dim grids = New DataGridView() {topGrid, bottomGrid}
            Dim nextTop = 0
            For i = 0 To 1
                Dim grid = grids(i)
                Dim card = cards(i)
                ' An empty bottom list gives the second card zero height. Otherwise the height is,
                ' for example, header 42 + eight 40-pixel rows (320) + 56 for the toolbar + card
                ' padding 20 + margin 10 + 8 = 456.
                Dim preferredHeight = If(i = 1 AndAlso bottomRows IsNot Nothing AndAlso bottomRows.Count = 0,
                    0, grid.ColumnHeadersHeight + grid.Rows.GetRowsHeight(DataGridViewElementStates.Visible) + 56 + card.Padding.Vertical + card.Margin.Vertical + 8)
                ' The card itself is drawn 446 pixels high, which is 456 less its vertical margin.
                ' nextTop still advances by the full 456, so the margin stays as a gap before the
                ' next card.
                card.SetBounds(0, nextTop, contentWidth, Math.Max(0, preferredHeight - card.Margin.Vertical))
                nextTop += preferredHeight
                ' The toolbar is taken from cell (0,0) of the TableLayoutPanel that is the card's
                ' first child. Any other card layout makes these DirectCast calls throw.
                Dim toolbar = DirectCast(DirectCast(card.Controls(0), TableLayoutPanel).GetControlFromPosition(0, 0), TableLayoutPanel)
                toolbar.Dock = DockStyle.None
                toolbar.Anchor = AnchorStyles.Left Or AnchorStyles.Top
                ' The toolbar's width follows viewWidth, not contentWidth. It therefore stays as
                ' wide as the visible area even when the card is wider and scrolls sideways.
                toolbar.Size = New Size(Math.Max(100, viewWidth - card.Padding.Horizontal), 56)
            Next
            sectionStack.Size = New Size(contentWidth, nextTop)
            sectionScroller.AutoScrollMinSize = sectionStack.Size
        Finally
            fittingSections = False
        End Try
    End Sub

    ''' <summary>
    ''' This builds one grid of fixed-width, unsortable columns and styles its headers by group. It
    ''' hides the legacy and source columns and wires all the editing, painting and focus handlers.
    ''' Both section grids come from this method, so they always share the same columns.
    ''' </summary>
    Private Function BuildTimesheetGrid() As DataGridView
        Dim grid = UiKit.Table()
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grid.CellBorderStyle = DataGridViewCellBorderStyle.None
        grid.AllowUserToOrderColumns = False
        grid.SelectionMode = DataGridViewSelectionMode.CellSelect
        grid.RowHeadersVisible = False
        grid.RowHeadersWidth = 26
        AddText(grid, "DateLabel", "DATE", 138, True)
        AddCheck(grid, "IsOff", "OFF", 44)
        AddText(grid, "ScheduledShift", "SCHEDULED SHIFT", 122, True)
        AddText(grid, "ActualShiftHours", "ACTUAL HOURS", 72, False, "0.##")
        AddText(grid, "OTStart", "OT START", 62, False)
        AddText(grid, "OTEnd", "OT END", 62, False)
        AddText(grid, "OTTotal", "OT TOTAL", 62, True, "0.##")
        AddText(grid, "WorkedHours", "TOTAL HOURS", 86, True, "0.##")
        ' These two columns bind crosswise. The one named WorkedHours shows the record's
        ' WorkPlusLeave, and the one named WorkPlusLeave shows WorkedHours. Code that looks up
        ' columns by name gets the other property's value.
        grid.Columns("WorkedHours").DataPropertyName = "WorkPlusLeave"
        grid.Columns("WorkedHours").ToolTipText = "Actual duty plus all coded benefit and leave hours"
        AddText(grid, "Vacation", "VACATION", 75, False, "0.##")
        AddText(grid, "Holiday", "HOLIDAY", 70, False, "0.##")
        AddText(grid, "Sick", "SICK", 56, False, "0.##")
        AddText(grid, "Personal", "PERSONAL", 76, False, "0.##")
        AddText(grid, "MilitaryLeave", "MILITARY LEAVE", 82, False, "0.##")
        AddText(grid, "OtherEntryHours", "OTHER", 70, False, "0.##")
        AddText(grid, "WorkPlusLeave", "ACTUAL DUTY", 82, True, "0.##")
        grid.Columns("WorkPlusLeave").DataPropertyName = "WorkedHours"
        AddText(grid, "In1", "LEGACY IN 1", 65, True)
        AddText(grid, "Out1", "LEGACY OUT 1", 65, True)
        AddText(grid, "In2", "LEGACY IN 2", 65, True)
        AddText(grid, "Out2", "LEGACY OUT 2", 65, True)
        AddText(grid, "Reason", "EXPLANATION / UNSCHEDULED HOURS", 220, False)
        Dim reasonColumn = grid.Columns("Reason")
        reasonColumn.MinimumWidth = 220
        ' Reason is the only Fill column, and it cannot shrink below 220 pixels. FitSections
        ' counts those 220 pixels as its share of the width.
        reasonColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        reasonColumn.Resizable = DataGridViewTriState.False
        AddText(grid, "ManualTotal", "LEGACY OVERRIDE", 113, True, "0.##")
        AddText(grid, "SourceTotal", "SOURCE TOTAL", 115, True, "0.##")
        AddText(grid, "LegacyExtra", "SOURCE NOTE", 125, True)
        ' The date column stays frozen at the left edge if the grid is ever scrolled sideways.
        grid.Columns("DateLabel").Frozen = True

        grid.Columns("DateLabel").DefaultCellStyle.BackColor = Color.FromArgb(231, 222, 242)

        grid.RowTemplate.Height = 40
        grid.DefaultCellStyle.Padding = New Padding(3, 2, 3, 2)
        ' Grid scroll bars are off because FitSections makes each grid tall enough for every row.
        ' Scrolling is left to sectionScroller.
        grid.ScrollBars = ScrollBars.None
        grid.ColumnHeadersHeight = 42
        For Each column As DataGridViewColumn In grid.Columns
            column.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            column.HeaderCell.Style.ForeColor = UiKit.Dark
            column.HeaderCell.Style.BackColor = UiKit.Mint
            column.HeaderCell.Style.WrapMode = DataGridViewTriState.True
            column.HeaderCell.Style.Padding = New Padding(3, 0, 3, 0)
            If column.Name <> "DateLabel" AndAlso column.Name <> "Reason" AndAlso column.Name <> "LegacyExtra" Then
                column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End If
        Next

        For Each columnName In New String() {"OTStart", "OTEnd"}
            grid.Columns(columnName).HeaderCell.Style.BackColor = Color.FromArgb(224, 235, 252)
        Next
        For Each columnName In HourColumns
            grid.Columns(columnName).HeaderCell.Style.BackColor = Color.FromArgb(224, 243, 231)
        Next
        For Each columnName In New String() {"WorkedHours", "WorkPlusLeave"}
            grid.Columns(columnName).DefaultCellStyle.BackColor = Color.FromArgb(241, 232, 251)
            grid.Columns(columnName).DefaultCellStyle.ForeColor = UiKit.Forest
            grid.Columns(columnName).HeaderCell.Style.BackColor = Color.FromArgb(226, 208, 249)
        Next
        ' These columns are hidden by default, and FitSections leaves hidden columns out of the
        ' width sum.
        For Each columnName In New String() {"ManualTotal", "SourceTotal", "LegacyExtra", "In1", "Out1", "In2", "Out2", "WorkPlusLeave"}
            grid.Columns(columnName).Visible = False
        Next

        AddHandler grid.CellMouseClick, AddressOf BeginSingleClickEdit
        AddHandler grid.KeyDown, AddressOf ClearSelectedCell
        AddHandler grid.CellParsing, AddressOf ParseBlankEntry
        AddHandler grid.CellEndEdit, AddressOf UpdateTotal
        ' Two CellMouseDown handlers are attached: QuickPick here and WireGridWheel's below. They
        ' run in the order they were added.
        AddHandler grid.CellMouseDown, AddressOf QuickPick
        AddHandler grid.EditingControlShowing, AddressOf ShowSuggestions
        AddHandler grid.CellValidating, AddressOf ValidateCell
        AddHandler grid.CellBeginEdit, AddressOf GuardPunchEdit
        AddHandler grid.CurrentCellDirtyStateChanged, AddressOf CommitCheckboxEdit
        AddHandler grid.CellContentClick, AddressOf CommitCheckboxEdit
        ' Errors from bad cell values are swallowed, so failed conversions do not raise the grid's
        ' default error dialog.
        AddHandler grid.DataError, Sub(sender As Object, args As DataGridViewDataErrorEventArgs) args.ThrowException = False
        AddHandler grid.RowPrePaint, AddressOf ShadeRows
        AddHandler grid.CellPainting, AddressOf PaintLockedCheckbox

        ' Row locks are applied again after every binding pass; the callers of
        ' ResetSectionBindings apply them again themselves.
        AddHandler grid.DataBindingComplete, Sub() ApplyRowLocks()
        WireGridWheel(grid)
        Return grid
    End Function

    ''' <summary>
    ''' A single left click starts editing right away in an editable text-box cell. Checkbox cells,
    ''' read-only cells, locked rows and clicks during refreshing are left to the default behaviour.
    ''' </summary>
    Private Sub BeginSingleClickEdit(sender As Object, e As DataGridViewCellMouseEventArgs)
        Dim grid = TryCast(sender, DataGridView)
        If refreshing OrElse grid Is Nothing OrElse e.Button <> MouseButtons.Left _
            OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse grid.ReadOnly Then Return

        Dim cell = grid.Rows(e.RowIndex).Cells(e.ColumnIndex)
        If cell.ReadOnly OrElse grid.Rows(e.RowIndex).ReadOnly OrElse Not TypeOf cell Is DataGridViewTextBoxCell Then Return

        If grid.CurrentCell IsNot cell Then grid.CurrentCell = cell
        ' BeginEdit(True) selects the cell's whole text, so typing replaces the value instead of
        ' appending to it.
        If Not grid.IsCurrentCellInEditMode Then grid.BeginEdit(True)
    End Sub

    ''' <summary>
    ''' This handler runs when an edited value is committed. Only blank or whitespace input is
    ''' changed; any other text, and blanks in columns not named below, fall through to the grid's
    ''' normal parsing.
    ''' </summary>
    Private Sub ParseBlankEntry(sender As Object, e As DataGridViewCellParsingEventArgs)
        Dim grid = TryCast(sender, DataGridView)
        If grid Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse grid.ReadOnly _
            OrElse grid.Rows(e.RowIndex).Cells(e.ColumnIndex).ReadOnly OrElse grid.Rows(e.RowIndex).ReadOnly Then Return

        Dim column = grid.Columns(e.ColumnIndex).Name
        If Not String.IsNullOrWhiteSpace(Convert.ToString(e.Value, Globalization.CultureInfo.CurrentCulture)) Then Return

        If HourColumns.Contains(column) Then
            e.Value = 0D
            e.ParsingApplied = True
        ElseIf column = "ManualTotal" OrElse column = "ActualShiftHours" Then
            e.Value = Nothing
            e.ParsingApplied = True
        ElseIf ClockColumns.Contains(column) OrElse column = "Reason" Then
            e.Value = ""
            e.ParsingApplied = True
        End If
    End Sub

    ''' <summary>
    ''' Delete or Backspace, pressed with no modifier keys while not in edit mode, passes an empty
    ''' value to PutPick for the current cell. The key press is marked handled so the grid does not
    ''' act on it as well.
    ''' </summary>
    Private Sub ClearSelectedCell(sender As Object, e As KeyEventArgs)
        Dim grid = TryCast(sender, DataGridView)
        ' AndAlso binds tighter than OrElse, so this returns when the key is neither Delete nor
        ' Back, or when a modifier is held.
        If grid Is Nothing OrElse e.KeyCode <> Keys.Delete AndAlso e.KeyCode <> Keys.Back _
            OrElse e.Modifiers <> Keys.None OrElse grid.IsCurrentCellInEditMode Then Return

        Dim cell = grid.CurrentCell
        If cell Is Nothing OrElse grid.ReadOnly OrElse cell.ReadOnly OrElse cell.OwningRow.ReadOnly Then Return

        Dim column = cell.OwningColumn.Name
        ' Only clock, hour, Reason, ManualTotal and ActualShiftHours cells can be cleared this
        ' way. Other columns ignore the key.
        If Not ClockColumns.Contains(column) AndAlso Not HourColumns.Contains(column) _
            AndAlso column <> "Reason" AndAlso column <> "ManualTotal" AndAlso column <> "ActualShiftHours" Then Return

        e.Handled = True
        e.SuppressKeyPress = True
        PutPick(cell, "")
    End Sub

    ''' <summary>
    ''' Every dirty change is committed at once, so a checkbox toggle reaches its bound record
    ''' without the user leaving the cell. For the IsOff column, the new value is then copied to the
    ''' record and the total is recomputed.
    ''' </summary>
    Private Sub CommitCheckboxEdit(sender As Object, args As EventArgs)
        Dim grid = TryCast(sender, DataGridView)
        ' Mono's grid raises no dirty-state change for a checkbox click and keeps the cell clean, so
        ' the content click runs this too while the ticked value differs from the bound one.
        If grid IsNot Nothing AndAlso (grid.IsCurrentCellDirty OrElse (TypeOf grid.CurrentCell Is DataGridViewCheckBoxCell AndAlso
                                       Not Equals(grid.CurrentCell.EditedFormattedValue, grid.CurrentCell.Value))) Then
            Dim cell = grid.CurrentCell
            ' The conditions are checked before CommitEdit, against the cell that is current at
            ' that moment, and then applied only if the commit succeeds.
            Dim unchecks = Not refreshing AndAlso Not grid.ReadOnly AndAlso cell IsNot Nothing AndAlso Not cell.ReadOnly _
                AndAlso Not cell.OwningRow.ReadOnly AndAlso grid.Columns(cell.ColumnIndex).Name = "IsOff"
            If grid.CommitEdit(DataGridViewDataErrorContexts.Commit) Then
                If unchecks AndAlso cell.RowIndex >= 0 Then
                    Dim item = TryCast(grid.Rows(cell.RowIndex).DataBoundItem, TimeEntryRecord)
                    If item IsNot Nothing Then
                        item.IsOff = Convert.ToBoolean(cell.Value, Globalization.CultureInfo.InvariantCulture)
                        item.RestMode = "Manual"
                        ' Checking OFF sets RestMode to "Manual" and zeroes the actual shift
                        ' hours. Unchecking keeps whatever hours the record already holds.
                        If item.IsOff Then item.ActualShiftHours = 0D
                        UpdateTotal(grid, New DataGridViewCellEventArgs(cell.ColumnIndex, cell.RowIndex))
                    End If
                ElseIf Not refreshing AndAlso cell IsNot Nothing AndAlso cell.RowIndex >= 0 AndAlso cell.OwningColumn.Name = "OTLogged" Then
                    Dim record = TryCast(cell.OwningRow.DataBoundItem, TimeEntryRecord)
                    If record IsNot Nothing Then record.OTLogged = Convert.ToBoolean(cell.Value, Globalization.CultureInfo.InvariantCulture)
                    UpdateTotal(grid, New DataGridViewCellEventArgs(cell.ColumnIndex, cell.RowIndex))
                End If
            End If
        End If
    End Sub

    Private arranging As Boolean

    ''' <summary>
    ''' Places the header card's rows one below the other, each as tall as its wrapped content,
    ''' with the metadata line under them; then the summary strip under the header, and the section
    ''' scroller in the rest of the page.
    ''' </summary>
    Private Sub ArrangePage(root As Control, headerCard As Panel, rows As FlowLayoutPanel(), summaryHost As Panel)
        If arranging OrElse root.ClientSize.Width < 40 Then Return
        arranging = True
        Try
            Dim width = root.ClientSize.Width, inner = Math.Max(1, width - headerCard.Padding.Horizontal)
            Dim y = headerCard.Padding.Top
            For Each row In rows
                Dim rowHeight = WrappedToolbarHeight(row, inner)
                row.SetBounds(headerCard.Padding.Left, y, inner, rowHeight)
                y += rowHeight
            Next
            Dim textHeight = HeaderTextHeight(metadata, inner)
            metadata.SetBounds(headerCard.Padding.Left, y, inner, textHeight)
            headerCard.SetBounds(0, 0, width, y + textHeight + headerCard.Padding.Bottom)
            summaryHost.SetBounds(0, headerCard.Bottom + 8, width, SummaryHeight(width - summaryHost.Padding.Horizontal, summaryHost.Padding.Vertical))
            sectionScroller.SetBounds(0, summaryHost.Bottom + 8, width, Math.Max(0, root.ClientSize.Height - summaryHost.Bottom - 8))
        Finally
            arranging = False
        End Try
    End Sub

    ''' <summary>
    ''' This simulates flow-layout wrapping to find the toolbar height. For example, with 300 pixels
    ''' available and three 120-wide, 30-high items, the third item wraps, which gives 30 + 30 plus
    ''' padding plus 6. The result is never below 46.
    ''' </summary>
    Private Shared Function WrappedToolbarHeight(row As FlowLayoutPanel, available As Integer) As Integer
        Dim x = 0, rowHeight = 0, wrappedHeight = 0
        For Each item As Control In row.Controls
            If Not item.Visible Then Continue For
            Dim s = If(item.AutoSize, item.GetPreferredSize(Size.Empty), item.Size)
            Dim w = s.Width + item.Margin.Horizontal
            Dim h = s.Height + item.Margin.Vertical
            ' An item wider than the space on its own still stays on the current line when that
            ' line is empty (x = 0), so this never loops on a single oversized item.
            If x > 0 AndAlso x + w > available Then
                wrappedHeight += rowHeight
                x = 0
                rowHeight = 0
            End If
            x += w
            rowHeight = Math.Max(rowHeight, h)
        Next
        Return Math.Max(46, wrappedHeight + rowHeight + row.Padding.Vertical + 6)
    End Function

    ''' <summary>
    ''' The label text is measured on one line with unlimited width, and the result allows one line
    ''' if the text fits or two if it does not. For example, a 15-pixel font with 4 pixels of
    ''' vertical padding gives 15 * 2 + 4 + 8 = 42 when the text is too wide.
    ''' </summary>
    Private Shared Function HeaderTextHeight(item As Label, available As Integer) As Integer
        Dim flags = TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix
        Dim textWidth = Math.Max(1, available - item.Padding.Horizontal - 8)
        Dim measured = TextRenderer.MeasureText(If(String.IsNullOrEmpty(item.Text), " ", item.Text), item.Font,
            New Size(Short.MaxValue, Math.Max(32, item.Font.Height * 3)), flags)
        Dim lines = If(measured.Width <= textWidth, 1, 2)
        Return item.Font.Height * lines + item.Padding.Vertical + 8
    End Function

    ''' <summary>
    ''' No selection, or a DataRowView value in place of an id, gives 0. PeriodId follows the same
    ''' rule.
    ''' </summary>
    Private Function EmployeeId() As Long
        Return If(employee.SelectedValue Is Nothing OrElse TypeOf employee.SelectedValue Is DataRowView, 0L,
            Convert.ToInt64(employee.SelectedValue, Globalization.CultureInfo.InvariantCulture))
    End Function

    Private Function PeriodId() As Long
        Return If(period.SelectedValue Is Nothing OrElse TypeOf period.SelectedValue Is DataRowView, 0L,
            Convert.ToInt64(period.SelectedValue, Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' The column name and the bound property name start out equal, and columns are read-only only
    ''' when asked. An empty format string leaves the default cell format in place.
    ''' </summary>
    Private Sub AddText(g As DataGridView, prop As String, caption As String, columnWidth As Integer, Optional isReadOnly As Boolean = False, Optional format As String = "")
        Dim column As New DataGridViewTextBoxColumn() With {
            .Name = prop,
            .DataPropertyName = prop,
            .HeaderText = caption,
            .Width = columnWidth,
            .ReadOnly = isReadOnly,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        }

        If format <> "" Then column.DefaultCellStyle.Format = format
        g.Columns.Add(column)
    End Sub

    Private Sub AddCheck(g As DataGridView, prop As String, caption As String, columnWidth As Integer)
        g.Columns.Add(New DataGridViewCheckBoxColumn() With {
            .Name = prop,
            .DataPropertyName = prop,
            .HeaderText = caption,
            .Width = columnWidth,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
    End Sub
    ''' <summary>
    ''' The grid choice follows a fixed order: the grid holding focus, then lastGrid if it has a
    ''' current cell, then whichever section grid has a current cell. topGrid is the final fallback,
    ''' so the result is never Nothing.
    ''' </summary>
    Private Function ActiveGrid() As DataGridView
        For Each grid In AllGrids()
            If grid.ContainsFocus Then Return grid
        Next
        If lastGrid IsNot Nothing AndAlso lastGrid.CurrentCell IsNot Nothing Then Return lastGrid
        If topGrid.CurrentCell IsNot Nothing Then Return topGrid
        If bottomGrid.CurrentCell IsNot Nothing Then Return bottomGrid
        Return topGrid
    End Function

    ''' <summary>
    ''' This stops at the first grid whose EndEdit fails and returns False, leaving later grids in
    ''' edit. Otherwise it also ends the currency manager's current edit, so pending row edits reach
    ''' the bound list.
    ''' </summary>
    Private Function EndAllEdits() As Boolean
        For Each grid In AllGrids()
            If grid Is Nothing Then Continue For
            If Not grid.EndEdit() Then Return False

            If grid.DataSource IsNot Nothing Then
                Dim manager = TryCast(grid.BindingContext(grid.DataSource), CurrencyManager)
                If manager IsNot Nothing Then manager.EndCurrentEdit()
            End If
        Next
        Return True
    End Function

    Private Function SplitDate() As Date
        Return SectionApproval.FirstEnd(currentInfo)
    End Function

    ''' <summary>
    ''' The records are split at the first-half end date: days on or before it go to the top grid
    ''' and later days to the bottom. New lists are bound each time, and the page then re-applies
    ''' column views and titles and refits the sections.
    ''' </summary>
    Private Sub RebindSectionLists()
        If rowsSource Is Nothing OrElse currentInfo Is Nothing Then
            topRows = Nothing
            bottomRows = Nothing
            topGrid.DataSource = Nothing
            bottomGrid.DataSource = Nothing
            Return
        End If

        Dim cutoff = SplitDate()
        ' Rows split on their work date: up to the cutoff in the first section, after it in the
        ' second.
        topRows = New BindingList(Of TimeEntryRecord)(rowsSource.Where(Function(r) r.WorkDate.Date <= cutoff).ToList())
        bottomRows = New BindingList(Of TimeEntryRecord)(rowsSource.Where(Function(r) r.WorkDate.Date > cutoff).ToList())

        topGrid.DataSource = topRows
        bottomGrid.DataSource = bottomRows

        ApplyColumnView()
        UpdateSectionTitles()
        FitSections()
    End Sub

    ''' <summary>
    ''' Resetting each item redraws the existing lists without rebuilding them, so records added to
    ''' or removed from rowsSource do not appear here until RebindSectionLists runs.
    ''' </summary>
    Private Sub ResetSectionBindings()
        ' Each item is reset rather than the whole list: Mono's grid fails a list reset while its
        ' current row is past the first.
        For Each rows In {topRows, bottomRows}
            If rows Is Nothing Then Continue For
            For index = 0 To rows.Count - 1 : rows.ResetItem(index) : Next
        Next
        FitSections()
    End Sub

    ''' <summary>
    ''' A day counts as complete when it is marked off, or has computed hours, leave hours or an
    ''' explanation. It is never complete when the computed hours exceed 24, the reason is over 2000
    ''' characters, an explanation is flagged missing, or the computation throws an
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function IsDateComplete(rec As TimeEntryRecord) As Boolean
        If rec Is Nothing Then Return False

        ' Compute works on this copy, and WorkPlusLeave is afterwards read from the copy, not from
        ' the bound record.
        Dim c = New TimeEntryRecord() With {
            .In1 = rec.In1, .Out1 = rec.Out1,
            .In2 = rec.In2, .Out2 = rec.Out2,
            .ManualTotal = rec.ManualTotal, .SourceTotal = rec.SourceTotal,
            .ActualShiftHours = rec.ActualShiftHours,
            .OTStart = rec.OTStart, .OTEnd = rec.OTEnd,
            .MilitaryLeave = rec.MilitaryLeave,
            .IsOff = rec.IsOff, .WorkedHours = rec.WorkedHours,
            .Vacation = rec.Vacation, .Holiday = rec.Holiday,
            .Sick = rec.Sick, .Personal = rec.Personal, .Comp = rec.Comp, .Corps = rec.Corps, .Bereavement = rec.Bereavement,
            .OtherHours = rec.OtherHours}

        Try
            Dim actual = TimeMath.Compute(c, False)
            If actual > 24D OrElse (If(rec.Reason, "")).Length > 2000 OrElse rec.OtherExplanationMissing Then Return False
            Return rec.IsOff OrElse actual > 0D OrElse c.WorkPlusLeave > 0D OrElse Not String.IsNullOrWhiteSpace(rec.Reason)
        Catch argEx As ArgumentException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This counts the days from StartDate through the split date that lack exactly one complete
    ''' row. For example, a 7-day first half with one blank day and one day with no row returns 2.
    ''' With no period or no list it returns 1, so the section never reads as finished.
    ''' </summary>
    Private Function FirstSectionRemaining() As Integer
        If currentInfo Is Nothing OrElse topRows Is Nothing Then Return 1

        Dim firstDay = Date.ParseExact(CStr(currentInfo!StartDate), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim cutoff = SplitDate()
        Dim incomplete = 0
        Dim d = firstDay
        Do While d <= cutoff
            Dim day = d
            ' The loop date is copied into day for the lambda, and ToList evaluates the filter
            ' before d moves on.
            Dim rows = topRows.Where(Function(r) r.WorkDate.Date = day).ToList()
            ' Zero rows and duplicate rows for a date both count as one incomplete day.
            If rows.Count <> 1 OrElse Not IsDateComplete(rows(0)) Then incomplete += 1
            d = d.AddDays(1)
        Loop
        Return incomplete
    End Function

End Class
