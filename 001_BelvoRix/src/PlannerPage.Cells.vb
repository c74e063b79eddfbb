Imports System.ComponentModel

Partial Public NotInheritable Class PlannerPage
    Inherits UserControl

    ' Scrolls the grid so the selected day sits at the left edge.
    Private Sub ShowSelectedDay()
        ' Setting the scroll column before the handle exists, or while no column is shown, is
        ' skipped.
        If Not grid.IsHandleCreated OrElse grid.DisplayedColumnCount(False) = 0 Then Return
        ' Column 0 holds employee names, so a day N days after first sits in column N + 1.
        Dim column = (selectedDate - first).Days + 1
        ' Days before first, or beyond the last column, leave the scroll position as it is.
        If column <= 0 OrElse column >= grid.Columns.Count Then Return
        Try
            ' The grid can still refuse this assignment, for example while it lays itself out; the
            ' exception is ignored and the scroll position stays.
            grid.FirstDisplayedScrollingColumnIndex = column
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ' The planner falls back to horizontal scrolling on narrower windows, but
    ' on a wide window all seven days should be visible at once.
    Private Sub FitWeekColumns()
        ' Only a week layout, one employee column plus seven day columns, is resized.
        If grid Is Nothing OrElse grid.Columns.Count <> 8 Then Return
        Const EmployeeColumnMinimumWidth As Integer = 0

        Dim employeeWidth = grid.Columns(0).Width
        ' Example: a client width of 1000, an employee column of 200 and a 17 pixel scroll bar
        ' give 1000 - 200 - 17 - 2 = 781 pixels for the days.
        Dim availableWidth = Math.Max(EmployeeColumnMinimumWidth, grid.ClientSize.Width - employeeWidth -
                                                              SystemInformation.VerticalScrollBarWidth - 2)
        Const DayColumnMinimumWidth As Integer = 100
        ' 781 \ 7 = 111. A narrow window is held at 100 per day, so the week grows wider than the
        ' view and scrolls.
        Dim baseDayWidth = Math.Max(DayColumnMinimumWidth, availableWidth \ 7)
        ' Pixels left over after integer division, 781 - 777 = 4 in the example; it is 0 whenever
        ' the 100 minimum applies.
        Dim spareWidth = Math.Max(0, availableWidth - baseDayWidth * 7)

        For index = 1 To 7
            ' The spare pixels go one each to the leftmost days, so columns 1 to 4 get 112 and 5
            ' to 7 get 111, which fills the width exactly.
            Dim targetWidth = baseDayWidth + If(index <= spareWidth, 1, 0)
            ' Widths are only assigned when they differ, which avoids extra layout passes.
            If grid.Columns(index).Width <> targetWidth Then grid.Columns(index).Width = targetWidth
        Next
        grid.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns the shift cards of a day cell, or a new empty list for the employee column, an
    ''' out-of-range cell or an untagged cell; callers never receive Nothing from here.
    ''' </summary>
    Private Function Tiles(row As Integer, col As Integer) As List(Of ShiftTile)
        If row < 0 OrElse row >= grid.Rows.Count OrElse col < 1 OrElse col >= grid.Columns.Count Then Return New List(Of ShiftTile)()
        Dim info = TryCast(grid.Rows(row).Cells(col).Tag, PlannerCellInfo)
        If info Is Nothing Then Return New List(Of ShiftTile)()
        Return info.Tiles
    End Function

    ''' <summary>
    ''' Chooses the one card to act on in a cell, and returns Nothing when the cell is empty or the
    ''' user cancels the chooser.
    ''' </summary>
    Private Function PickTile(row As Integer, col As Integer) As ShiftTile
        Dim options = Tiles(row, col)
        If options Is Nothing OrElse options.Count = 0 Then Return Nothing
        ' A card selected by the last mouse press in this same cell wins without a prompt, matched
        ' by Id because the list may have been rebuilt.
        If selectedTile IsNot Nothing AndAlso selectedRow = row AndAlso selectedCol = col Then
            Dim selected = options.FirstOrDefault(Function(t) t.Id = selectedTile.Id)
            If selected IsNot Nothing Then Return selected
        End If
        If options.Count = 1 Then Return options(0)

        ' With several cards and none selected, a modal list lets the user choose; an index in the
        ' list maps directly to an index in options.
        Using picker = New WorkforceForm With {.Text = "Choose a shift", .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(690, 320),
                                               .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False,
                                               .MinimizeBox = False, .BackColor = UiKit.Background}
            Dim choices = New ListBox With {.Dock = DockStyle.Fill, .Font = UiKit.F(11, False), .IntegralHeight = False}
            For Each tile In options
                choices.Items.Add(tile.FullDescription & If(tile.IsCarry, " (continuation)", ""))
            Next
            choices.SelectedIndex = 0
            Dim buttons = New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 52, .FlowDirection = FlowDirection.RightToLeft}
            Dim pick = UiKit.Button("Select", True, 120), cancel = UiKit.Button("Cancel", False, 100)
            pick.DialogResult = DialogResult.OK
            cancel.DialogResult = DialogResult.Cancel
            buttons.Controls.AddRange({pick, cancel})
            ' Double-clicking an entry closes the dialog with OK, just like the Select button.
            AddHandler choices.DoubleClick, Sub() picker.DialogResult = DialogResult.OK
            picker.Controls.Add(choices)
            picker.Controls.Add(buttons)
            picker.AcceptButton = pick
            picker.CancelButton = cancel
            If picker.ShowDialog(Me) = DialogResult.OK AndAlso choices.SelectedIndex >= 0 Then Return options(choices.SelectedIndex)
        End Using
        Return Nothing
    End Function

    ' Opens the editor for the shift in a cell.
    Private Sub EditSelected()
        If grid.CurrentCell Is Nothing Then Return
        EditAt(grid.CurrentCell.RowIndex, grid.CurrentCell.ColumnIndex)
    End Sub

    Private Sub EditCell(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Read-only users, other buttons, non-employee rows and blocked days are ignored.
        If Not canEdit OrElse e.Button <> MouseButtons.Left OrElse Not ValidCell(e.RowIndex, e.ColumnIndex) OrElse IsBlocked(e.RowIndex, e.ColumnIndex) Then Return
        ' Double-clicking an existing shift opens it in the editor.
        Dim tile = TileAtPoint(e.RowIndex, e.ColumnIndex, grid.PointToClient(Cursor.Position))
        ' Only a hit on a card opens the editor; empty space in the cell is left to ClickCell,
        ' which adds a shift.
        If tile IsNot Nothing AndAlso Not pasteMode Then EditTile(e.RowIndex, e.ColumnIndex, tile)
    End Sub

    ' Clicking a day already selects it. Left-clicking an empty day immediately
    ' opens a new shift; clicking an existing shift leaves the Edit menu to
    ' decide when that booking should change.
    Private Sub ClickCell(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Clicking the name cell of an employee row, whose tag is a Long id, opens the employee
        ' menu for that row instead of acting on a day.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex = 0 AndAlso TypeOf grid.Rows(e.RowIndex).Tag Is Long Then
            If e.Button = MouseButtons.Left OrElse e.Button = MouseButtons.Right Then
                grid.CurrentCell = grid.Rows(e.RowIndex).Cells(0)
                If employeeMenu.Items.Count > 0 Then employeeMenu.Show(grid, grid.PointToClient(Cursor.Position))
                Return
            End If
        End If
        ' The click that follows a drag is dropped here through suppressClick.
        If e.Button <> MouseButtons.Left OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse suppressClick Then Return
        Dim rowTag = grid.Rows(e.RowIndex).Tag
        ' String-tagged rows are summary rows; the coverage row opens the coverage view for the
        ' clicked column's date, and other summary rows do nothing.
        If TypeOf rowTag Is String Then
            If CStr(rowTag) = "Coverage" AndAlso e.ColumnIndex > 0 Then OpenCoverage(first.AddDays(e.ColumnIndex - 1))
            Return
        End If
        If Not canEdit OrElse Not ValidCell(e.RowIndex, e.ColumnIndex) OrElse IsBlocked(e.RowIndex, e.ColumnIndex) Then Return
        If pasteMode Then
            ' In paste mode, a click on empty space pastes the copied shift, while a click on a
            ' card does nothing.
            If TileAtPoint(e.RowIndex, e.ColumnIndex, grid.PointToClient(Cursor.Position)) Is Nothing Then PasteAt(e.RowIndex, e.ColumnIndex)
        ElseIf TileAtPoint(e.RowIndex, e.ColumnIndex, grid.PointToClient(Cursor.Position)) Is Nothing Then
            AddAt(e.RowIndex, e.ColumnIndex)
        End If
    End Sub

    ''' <summary>
    ''' A carry piece is the part of an overnight shift that spills into this day, and a Continues
    ''' piece is the part that runs on into the next day.
    ''' </summary>
    Private Shared Function IsOvernightPiece(tile As ShiftTile) As Boolean
        Return tile.IsCarry OrElse tile.Continues
    End Function

    ' Overnight pieces share the first row of the cell, split at its middle.
    ' Other shifts stack below them, one row each.
    Private Function PieceBounds(row As Integer, col As Integer, tile As ShiftTile) As Rectangle
        ' The last argument is False, so the full cell rectangle is used even when the cell is
        ' partly scrolled out of view.
        Dim cell = grid.GetCellDisplayRectangle(col, row, False)
        Dim info = TryCast(grid.Rows(row).Cells(col).Tag, PlannerCellInfo)
        If info Is Nothing OrElse cell.Width <= 0 Then Return Rectangle.Empty

        Dim standardIndex = 0
        If Not IsOvernightPiece(tile) Then
            ' Overnight pieces take row 0, so standard cards start at row 1 when one exists.
            If info.Tiles.Any(Function(t) IsOvernightPiece(t)) Then standardIndex = 1
            For Each item In info.Tiles
                If item Is tile Then Exit For
                ' Example: with a carry piece and two standard cards, the first standard card gets
                ' index 1 and top Y+48, and the second gets index 2 and top Y+90.
                If Not IsOvernightPiece(item) Then standardIndex += 1
            Next
        End If

        Dim top = cell.Y + 6 + standardIndex * CardPitch
        Dim middle = cell.Left + cell.Width \ 2
        ' The carry piece fills the left half up to 3 pixels before the middle, and a Continues
        ' piece fills the right half, so both can share row 0.
        If tile.IsCarry Then Return Rectangle.FromLTRB(cell.Left, top, middle - 3, top + CardHeight)
        If tile.Continues Then Return Rectangle.FromLTRB(middle + 3, top, cell.Right, top + CardHeight)
        Return Rectangle.FromLTRB(cell.Left + 5, top, cell.Right - 5, top + CardHeight)
    End Function

    ' The sticky employee column is not part of a shift target. Limit hit
    ' tests to the visible part of the day cell.
    Private Function VisibleDayBounds(row As Integer, col As Integer) As Rectangle
        ' The last argument is True, so only the on-screen part of each cell is measured.
        Dim cell = grid.GetCellDisplayRectangle(col, row, True)
        Dim employeeCell = grid.GetCellDisplayRectangle(0, row, True)
        ' When the day column scrolls under the fixed employee column, its covered part is cut off
        ' so clicks there do not hit cards hidden beneath.
        Dim visibleLeft = Math.Max(cell.Left, employeeCell.Right)
        Dim headerBottom = If(grid.ColumnHeadersVisible, grid.ColumnHeadersHeight, 0)
        Dim visibleTop = Math.Max(cell.Top, headerBottom)
        ' A cell wholly hidden by the employee column or by the header returns Empty, which
        ' contains no point.
        If cell.Right <= visibleLeft OrElse cell.Bottom <= visibleTop Then Return Rectangle.Empty
        Return Rectangle.Intersect(Rectangle.FromLTRB(visibleLeft, visibleTop, cell.Right, cell.Bottom), grid.ClientRectangle)
    End Function

    ''' <summary>
    ''' Returns the card under a grid client point, or Nothing when the point is outside the visible
    ''' part of the cell, on empty space, or in a blocked or non-employee cell.
    ''' </summary>
    Private Function TileAtPoint(row As Integer, col As Integer, point As Point) As ShiftTile
        If Not ValidCell(row, col) OrElse IsBlocked(row, col) Then Return Nothing
        ' The point must be in grid client coordinates, which is why callers convert
        ' Cursor.Position first.
        If Not VisibleDayBounds(row, col).Contains(point) Then Return Nothing
        For Each tile In Tiles(row, col)
            If PieceBounds(row, col, tile).Contains(point) Then Return tile
        Next
        Return Nothing
    End Function

    Private Sub UpdateSelectionContext()
        Dim previous = contextRow
        contextRow = -1
        ' Context is shown only for an employee row, identified by its Long tag, whose name cell
        ' has a value.
        If grid.CurrentCell IsNot Nothing AndAlso TypeOf grid.Rows(grid.CurrentCell.RowIndex).Tag Is Long AndAlso grid.Rows(grid.CurrentCell.RowIndex).Cells(0).Value IsNot Nothing Then
            contextRow = grid.CurrentCell.RowIndex
            ' The employee column has no date of its own, so selectedDate is shown for it.
            Dim day = If(grid.CurrentCell.ColumnIndex = 0, selectedDate, first.AddDays(grid.CurrentCell.ColumnIndex - 1))
            selectionContext.Text = "Selected: " & EmployeeCaption(contextRow) & "   |   " & day.ToString("dddd, MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture)
        Else
            selectionContext.Text = "Select an employee and date to edit a shift"
        End If
        ' Both the old and new name cells are repainted so the context highlight moves.
        If previous >= 0 AndAlso previous < grid.Rows.Count AndAlso grid.Columns.Count > 0 Then grid.InvalidateCell(0, previous)
        If contextRow >= 0 Then grid.InvalidateCell(0, contextRow)
    End Sub

    Private Sub ClearCardSelection()
        Dim previous = selectedRow
        selectedTile = Nothing
        selectedRow = -1
        selectedCol = -1
        ' The old row is repainted so its card highlight disappears; a disposed grid is skipped.
        If Not grid.IsDisposed AndAlso previous >= 0 AndAlso previous < grid.Rows.Count Then grid.InvalidateRow(previous)
    End Sub

    Private Sub SelectCard(row As Integer, col As Integer, tile As ShiftTile)
        ' Clearing first repaints the row that was previously selected, even when the new card is
        ' in another row.
        ClearCardSelection()
        If tile Is Nothing Then Return
        selectedTile = tile
        selectedRow = row
        selectedCol = col
        grid.InvalidateRow(row)
    End Sub

    ' Adds or edits a shift through one editor.
    Private Sub EditAt(row As Integer, col As Integer)
        ' The editor is opened only for editable employee day cells.
        If Not canEdit OrElse Not ValidCell(row, col) Then Return
        If IsBlocked(row, col) Then
            MessageBox.Show("Approved leave blocks this day.", "Unavailable")
            Return
        End If
        Dim selected = PickTile(row, col)
        ' When the cell has cards but the chooser was cancelled, nothing opens; an empty cell
        ' falls through with Nothing and opens the editor as an add.
        If Tiles(row, col).Count > 0 AndAlso selected Is Nothing Then Return
        EditTile(row, col, selected)
    End Sub

    Private Sub EditTile(row As Integer, col As Integer, existing As ShiftTile)
        ' The row tag is the employee id, checked as a Long by ValidCell.
        Dim emp = CLng(grid.Rows(row).Tag)
        ' An existing card opens on its own shift day, so a carry piece shown in the next column
        ' still edits the shift from the day it starts.
        Dim day = If(existing Is Nothing, first.AddDays(col - 1), existing.ShiftDay)
        ' The second-to-last argument marks a new shift exactly when no card was passed in.
        Using editor = New ShiftEditor(existing, day, EmployeeCaption(row), first, days, existing Is Nothing, True)
            Dim result = editor.ShowDialog(Me)
            ' Retry is the editor's signal to switch to a time-off request for the same employee
            ' and day.
            If result = DialogResult.Retry Then
                AddLeaveFor(emp, day)
                Return
            End If
            If result <> DialogResult.OK Then Return
            Try
                ' Id 0 asks the store to create the shift; a real id saves the edit. The editor's
                ' chosen dates let one save cover several days.
                WorkforceStore.SaveShiftBatch(session, If(existing Is Nothing, 0L, existing.Id), emp, editor.SelectedDates, editor.StartText, editor.EndText, editor.ShiftLabel,
                                              editor.NotesText, editor.ColorKey, editor.SecondStartText, editor.SecondEndText)
                ' The grid is rebuilt from the store after every save, so cards and cell tags are
                ' never patched in place.
                Reload()
            Catch ex As Exception
                UiKit.ErrorBox(ex)
            End Try
        End Using
    End Sub

    Private Sub OnCellDown(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Every press resets the drag candidate and the after-drag click guard.
        dragTile = Nothing
        suppressClick = False
        If Not canEdit OrElse Not ValidCell(e.RowIndex, e.ColumnIndex) Then Return
        ' Making the pressed cell current lets the keyboard shortcuts and WithSelected act on the
        ' same cell the mouse chose.
        grid.CurrentCell = grid.Rows(e.RowIndex).Cells(e.ColumnIndex)
        Dim tile = TileAtPoint(e.RowIndex, e.ColumnIndex, grid.PointToClient(Cursor.Position))
        SelectCard(e.RowIndex, e.ColumnIndex, tile)
        If e.Button = MouseButtons.Right Then
            menuRow = e.RowIndex
            menuCol = e.ColumnIndex
            ' Menu items are enabled from the cell's state on every right-click, so one menu
            ' instance serves all cells.
            Dim hasShift = Tiles(menuRow, menuCol).Count > 0
            Dim blocked = IsBlocked(menuRow, menuCol)
            addMenu.Enabled = Not blocked
            editMenu.Enabled = hasShift AndAlso Not blocked
            ' Copy and duplicate stay enabled on blocked days because they only read the card.
            copyMenu.Enabled = hasShift
            pasteMenu.Enabled = copiedTile IsNot Nothing AndAlso Not blocked
            duplicateMenu.Enabled = hasShift
            Dim info = TryCast(grid.Rows(menuRow).Cells(menuCol).Tag, PlannerCellInfo)
            Dim hasStatus = info IsNot Nothing AndAlso info.DayStatus <> ""
            ' On a blocked day the status item stays enabled only when there is a status to
            ' remove.
            statusMenu.Enabled = Not blocked OrElse hasStatus
            ' The Delete label follows DeleteAt, which removes a day status before it ever
            ' considers shifts.
            deleteMenu.Text = If(hasStatus, "Remove all-day status   Del", "Delete shift   Del")
            deleteMenu.Enabled = hasShift OrElse hasStatus
            menu.Show(grid, grid.PointToClient(Cursor.Position))
            Return
        End If
        If e.Button = MouseButtons.Left Then
            dragTile = tile
            ' A drag can only start from a card; the press point is kept so OnGridMove can measure
            ' distance from it.
            If dragTile IsNot Nothing Then startDrag = grid.PointToClient(Cursor.Position)
        End If
    End Sub

    ' Adds the clicked day as the first shift when the cell is empty.
    ' It is independent of an existing Continue shift that may flow into the
    ' same day, so the editor does not silently become an edit action.
    Private Sub AddAt(row As Integer, col As Integer)
        If Not canEdit OrElse Not ValidCell(row, col) OrElse IsBlocked(row, col) Then Return
        Dim existingCarry As ShiftTile = Nothing
        Dim occupants = Tiles(row, col)
        ' When the only occupant is a carry piece flowing in from the previous day, it is passed
        ' to the editor, yet the editor is still opened as new and saving uses id 0, so a separate
        ' shift is created.
        If occupants.Count = 1 AndAlso occupants(0).IsCarry Then existingCarry = occupants(0)
        Using editor = New ShiftEditor(existingCarry, first.AddDays(col - 1), EmployeeCaption(row), first, days, True, True)
            Dim result = editor.ShowDialog(Me)
            If result = DialogResult.Retry Then
                ' Retry turns the add into a leave request for the clicked day.
                AddLeaveFor(CLng(grid.Rows(row).Tag), first.AddDays(col - 1))
            ElseIf result = DialogResult.OK Then
                Try
                    WorkforceStore.SaveShiftBatch(session, 0L, CLng(grid.Rows(row).Tag), editor.SelectedDates, editor.StartText, editor.EndText, editor.ShiftLabel,
                                             editor.NotesText, editor.ColorKey, editor.SecondStartText, editor.SecondEndText)
                    Reload()
                Catch ex As Exception
                    UiKit.ErrorBox(ex)
                End Try
            End If
        End Using
    End Sub

    ' Opens the leave request editor for an employee.
    Private Sub AddLeaveFor(emp As Long, day As Date)
        ' Requests starting before today are refused before any store call is made.
        If day < Date.Today Then
            MessageBox.Show("New leave requests must start today or later.", "Time off")
            Return
        End If
        Try
            Dim canEnterApproved = WorkforceStore.CanEnterApprovedLeave(session, emp)
            ' Without the right to enter approved leave, a user may only request leave for the
            ' employee id on their own session; the exception is shown by the Catch below.
            If Not canEnterApproved AndAlso (Not session.EmployeeId.HasValue OrElse session.EmployeeId.Value <> emp) Then _
                Throw New UnauthorizedAccessException("You need leave-review permission to enter approved leave for another employee.")
            Using editor = New LeaveRequestEditor(session, day, emp, canEnterApproved, Nothing)
                If editor.ShowDialog(Me) = DialogResult.OK Then Reload()
            End Using
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Function EmployeeCaption(row As Integer) As String
        ' The name cell can hold several lines; only the first is used as the caption.
        Return CStr(grid.Rows(row).Cells(0).Value).Split({Environment.NewLine},
                                             StringSplitOptions.None)(0)
    End Function

    Private Sub OnGridMove(sender As Object, e As MouseEventArgs)
        ' A drag needs a card from the press, the left button still held, and paste mode off.
        If pasteMode OrElse dragTile Is Nothing OrElse e.Button <> MouseButtons.Left Then Return
        ' The pointer must move at least 6 pixels on either axis from the press before a drag
        ' starts, so small movements stay clicks.
        If Math.Abs(e.X - startDrag.X) < 6 AndAlso Math.Abs(e.Y - startDrag.Y) < 6 Then Return
        Dim tile = dragTile
        ' The candidate is cleared before the drag starts so further move events during the drag
        ' cannot start a second one.
        dragTile = Nothing
        suppressClick = True
        ' Move or Copy is offered; HandleGridDragOver chooses between them for each target.
        grid.DoDragDrop(EncodeTile(tile), DragDropEffects.Copy Or DragDropEffects.Move)
    End Sub

    ''' <summary>
    ''' Packs a card into eight pipe-separated text fields that start with a marker prefix, so a
    ''' drag can carry it as plain text.
    ''' </summary>
    Private Shared Function EncodeTile(tile As ShiftTile) As String
        Return "TALRENO_SHIFT|" & tile.Id.ToString(Globalization.CultureInfo.InvariantCulture) & "|" &
               tile.StartText & "|" & tile.EndText & "|" & tile.DayOffset.ToString(Globalization.CultureInfo.InvariantCulture) & "|" &
               tile.ColorKey & "|" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(tile.Notes)) & "|" & tile.Label
    End Function

    Private Shared Function ReadTile(data As IDataObject) As ShiftTile
        ' Only Unicode text that starts with the marker prefix is taken as a card; any other
        ' dropped text yields Nothing.
        If data Is Nothing OrElse Not data.GetDataPresent(DataFormats.UnicodeText) Then Return Nothing
        Dim value = TryCast(data.GetData(DataFormats.UnicodeText), String)
        If value Is Nothing OrElse Not value.StartsWith("TALRENO_SHIFT|", StringComparison.Ordinal) Then Return Nothing
        Dim parts = value.Split({"|"c}, 8)
        Dim id As Long, dayOffset As Integer
        ' The id must be zero or more and the day offset 0 or 1; any parse failure rejects the
        ' whole payload.
        If parts.Length <> 8 OrElse Not Long.TryParse(parts(1), id) OrElse id < 0 OrElse Not Integer.TryParse(parts(4), dayOffset) OrElse dayOffset < 0 OrElse dayOffset > 1 Then Return Nothing
        ' An offset of 1 marks the next-day piece of an overnight shift, so it must have a real
        ' id, a start that sorts after its end and an end other than 0000.
        If dayOffset = 1 AndAlso (id = 0 OrElse String.CompareOrdinal(parts(2), parts(3)) <= 0 OrElse parts(3) = "0000") Then Return Nothing
        ' Unknown color keys are rejected, so only keys the store knows reach SaveShift.
        If Not WorkforceStore.ColorKeys.Contains(parts(5)) Then Return Nothing
        Try
            ' The offset is stored as DragDayOffset, which OnDrop subtracts to find the shift's
            ' start day.
            Return New ShiftTile With {.Id = id, .StartText = parts(2), .EndText = parts(3), .DragDayOffset = dayOffset, .ColorKey = parts(5), .Notes = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(parts(6))), .Label = parts(7)}
        Catch ex As FormatException
            ' Base64 that fails to decode rejects the payload instead of raising an error.
            Return Nothing
        End Try
    End Function

    Private Sub HandleGridDragOver(sender As Object, e As DragEventArgs)
        ' Defaulting to None means a read-only user, foreign data or an invalid or blocked target
        ' all refuse the drop.
        e.Effect = DragDropEffects.None
        If Not canEdit Then Return
        Dim tile = ReadTile(e.Data)
        If tile Is Nothing Then Return
        Dim localPoint = grid.PointToClient(New Point(e.X, e.Y))
        Dim hit = grid.HitTest(localPoint.X, localPoint.Y)
        If Not ValidCell(hit.RowIndex, hit.ColumnIndex) OrElse IsBlocked(hit.RowIndex, hit.ColumnIndex) Then Return
        ' Bit 8 of KeyState is the Ctrl key, so a Ctrl-drag, or a card with id 0, copies; any
        ' other drag moves.
        e.Effect = If(tile.Id = 0 OrElse (e.KeyState And 8) <> 0, DragDropEffects.Copy, DragDropEffects.Move)
    End Sub

    Private Sub OnDrop(sender As Object, e As DragEventArgs)
        ' The effect chosen by HandleGridDragOver, including its blocked-day check, decides
        ' whether and how the drop proceeds.
        If Not canEdit OrElse e.Effect = DragDropEffects.None OrElse e.Data Is Nothing Then Return
        Dim localPoint = grid.PointToClient(New Point(e.X, e.Y))
        Dim hit = grid.HitTest(localPoint.X, localPoint.Y)
        If Not ValidCell(hit.RowIndex, hit.ColumnIndex) Then Return
        Dim tile = ReadTile(e.Data)
        If tile Is Nothing Then Return
        Try
            ' A moved shift dropped on a day that already holds it stays put.
            ' The target day accounts for the dragged piece's offset.
            If e.Effect = DragDropEffects.Move AndAlso Tiles(hit.RowIndex, hit.ColumnIndex).Any(Function(t) t.Id = tile.Id) Then Return
            ' Example: a next-day piece (offset 1) dropped on column 4 gives first + 4 - 1 - 1 =
            ' first + 2, so the shift starts the day before and its piece lands on the dropped
            ' day.
            Dim targetDay = first.AddDays(hit.ColumnIndex - 1 - tile.DragDayOffset)
            ' Copy saves with id 0 as a new shift; Move saves under the dragged id, which
            ' relocates that shift to the target employee and day.
            WorkforceStore.SaveShift(session, If(e.Effect = DragDropEffects.Copy, 0, tile.Id), CLng(grid.Rows(hit.RowIndex).Tag), targetDay,
                                     tile.StartText, tile.EndText, tile.Label, tile.Notes, tile.ColorKey)
            Reload()
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Sub OnGridKey(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            ' Escape leaves paste mode.
            EndPaste()
            e.Handled = True
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Delete Then
            DeleteSelected()
            e.Handled = True
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Enter Then
            EditSelected()
            e.Handled = True
            e.SuppressKeyPress = True
        ElseIf e.Control AndAlso e.KeyCode = Keys.C Then
            ' Ctrl+C and Ctrl+V act on the current cell through WithSelected, which returns for
            ' read-only users and non-day cells.
            WithSelected(AddressOf CopyAt)
            e.Handled = True
            e.SuppressKeyPress = True
        ElseIf e.Control AndAlso e.KeyCode = Keys.V Then
            WithSelected(AddressOf PasteAt)
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub DeleteSelected()
        WithSelected(AddressOf DeleteAt)
    End Sub

    ' Removes the all-day status when the day has one; otherwise the chosen
    ' shift is deleted.
    Private Sub DeleteAt(row As Integer, col As Integer)
        If Not canEdit OrElse Not ValidCell(row, col) Then Return
        Dim info = TryCast(grid.Rows(row).Cells(col).Tag, PlannerCellInfo)
        ' A day status takes priority: when one is present it is removed and the day's shifts are
        ' left alone.
        If info IsNot Nothing AndAlso info.DayStatus <> "" Then
            Try
                WorkforceStore.RemoveDayStatus(session, CLng(grid.Rows(row).Tag), first.AddDays(col - 1))
                Reload()
                UiKit.Notify("All-day status removed.")
            Catch ex As Exception
                UiKit.ErrorBox(ex)
            End Try
            Return
        End If
        ' With several shifts, the selected card or the chooser decides which one is deleted;
        ' cancelling deletes nothing.
        Dim existing = PickTile(row, col)
        If existing Is Nothing Then Return
        Try
            WorkforceStore.RemoveShift(session, existing.Id)
            Reload()
            UiKit.Notify("Shift deleted. The change is recorded in the audit log.")
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Sub ShadeNonEmployeeRow(row As DataGridViewRow)
        ' Summary rows cannot be edited, and their selection colors equal their normal colors so
        ' selecting them shows no highlight.
        row.ReadOnly = True
        row.DefaultCellStyle.BackColor = Color.FromArgb(205, 207, 216)
        row.DefaultCellStyle.ForeColor = Color.FromArgb(81, 79, 91)
        row.DefaultCellStyle.SelectionBackColor = row.DefaultCellStyle.BackColor
        row.DefaultCellStyle.SelectionForeColor = row.DefaultCellStyle.ForeColor
        row.Cells(0).Style.BackColor = Color.FromArgb(188, 190, 203)
        row.Cells(0).Style.ForeColor = UiKit.Forest
        row.Cells(0).Style.SelectionBackColor = row.Cells(0).Style.BackColor
        row.Cells(0).Style.SelectionForeColor = UiKit.Forest
    End Sub

    ' Day cells hold the shift tiles. The first column is the employee label
    ' and the row tag holds the employee identifier.
    Private Function ValidCell(row As Integer, col As Integer) As Boolean
        ' A cell counts only when its row tag is a Long employee id and its column is a day, so
        ' the employee column and summary rows are always rejected.
        Return row >= 0 AndAlso row < grid.Rows.Count AndAlso TypeOf grid.Rows(row).Tag Is Long AndAlso col >= 1 AndAlso col < grid.Columns.Count
    End Function

    Private Function IsBlocked(row As Integer, col As Integer) As Boolean
        ' Invalid cells count as blocked, so callers that only test IsBlocked also reject them.
        If Not ValidCell(row, col) Then Return True
        Dim info = TryCast(grid.Rows(row).Cells(col).Tag, PlannerCellInfo)
        ' Cells with no tag are not blocked.
        Return info IsNot Nothing AndAlso info.Blocked
    End Function

    ''' <summary>
    ''' Runs a cell action on the current cell for editable employee day cells only; otherwise the
    ''' action is never called.
    ''' </summary>
    Private Sub WithSelected(action As Action(Of Integer, Integer))
        If Not canEdit OrElse grid.CurrentCell Is Nothing OrElse Not ValidCell(grid.CurrentCell.RowIndex, grid.CurrentCell.ColumnIndex) Then Return
        action(grid.CurrentCell.RowIndex, grid.CurrentCell.ColumnIndex)
    End Sub

End Class
