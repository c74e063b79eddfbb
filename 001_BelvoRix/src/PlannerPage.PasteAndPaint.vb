Partial Public NotInheritable Class PlannerPage
    Inherits UserControl

    ''' <summary>
    ''' The menu cell is copied into locals first, so the posted action gets the cell that was
    ''' clicked even if menuRow or menuCol change before it runs. BeginInvoke needs a window handle,
    ''' hence the disposed and handle check. The action itself runs later, after the current message
    ''' has finished.
    ''' </summary>
    Private Sub QueueMenuAction(action As Action(Of Integer, Integer))
        Dim row = menuRow : Dim col = menuCol
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If Not ValidCell(row, col) Then Return
        Dim employeeId = CLng(grid.Rows(row).Tag)
        Dim day = first.AddDays(col - 1)
        BeginInvoke(New Action(Sub() action(row, col)))
    End Sub

    ''' <summary>
    ''' PickTile chooses the tile for the cell; when it returns Nothing, paste mode is not entered
    ''' and nothing changes.
    ''' </summary>
    Private Sub CopyAt(row As Integer, col As Integer)
        If Not canEdit Then Return
        Dim tile = PickTile(row, col) : If tile Is Nothing Then Return
        copiedTile = New ShiftTile With {.Label = tile.Label, .StartText = tile.StartText, .EndText = tile.EndText, .Notes = tile.Notes, .ColorKey = tile.ColorKey}
        pasteMode = True
        pasteBanner.Visible = True
        ' For a tile from 07:00 to 15:00 the banner reads "Shift copied • 07:00–15:00 | Click
        ' available cells to paste."
        pasteMessage.Text = "Shift copied • " & tile.StartText & "–" & tile.EndText & " | Click available cells to paste."
        grid.Cursor = Cursors.Cross
    End Sub

    ''' <summary>
    ''' Resets every piece of state CopyAt set; with copiedTile cleared, later PasteAt calls return
    ''' at once.
    ''' </summary>
    Private Sub EndPaste()
        pasteMode = False
        copiedTile = Nothing
        pasteBanner.Visible = False
        grid.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Paste mode stays on after a successful paste, so one copied tile can be pasted into several
    ''' cells until EndPaste runs.
    ''' </summary>
    Private Sub PasteAt(row As Integer, col As Integer)
        If Not canEdit OrElse copiedTile Is Nothing OrElse Not ValidCell(row, col) Then Return
        ' Blocked days are refused with a message before any save is attempted.
        If IsBlocked(row, col) Then MessageBox.Show("Approved leave blocks this day.", "Unavailable") : Return
        ' The employee id comes from the row Tag and the date from the column, with 0 passed as
        ' the shift id. Reload runs only after the save succeeds; any exception goes to
        ' UiKit.ErrorBox and the grid is left as it was.
        Try : WorkforceStore.SaveShift(session, 0, CLng(grid.Rows(row).Tag), first.AddDays(col - 1), copiedTile.StartText, copiedTile.EndText, copiedTile.Label, copiedTile.Notes, copiedTile.ColorKey) : Reload() : Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub

    ''' <summary>
    ''' Saves a copy of the picked tile for the same employee and notifies the user once Reload has
    ''' run.
    ''' </summary>
    Private Sub DuplicateAt(row As Integer, col As Integer)
        If Not canEdit OrElse Not ValidCell(row, col) Then Return
        Dim tile = PickTile(row, col) : If tile Is Nothing Then Return
        ' The target day is derived from the tile's own ShiftDay, not from the clicked column: a
        ' tile dated the 5th is copied to the 6th.
        Dim day = tile.ShiftDay.AddDays(1)
        Try : WorkforceStore.SaveShift(session, 0, CLng(grid.Rows(row).Tag), day, tile.StartText, tile.EndText, tile.Label, tile.Notes, tile.ColorKey) : Reload() : UiKit.Notify("Shift duplicated as a draft.") : Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub

    ''' <summary>
    ''' All shift cards share the corner radius 8; the caller owns and disposes the returned path.
    ''' </summary>
    Private Shared Function RoundPath(r As Rectangle) As Drawing2D.GraphicsPath
        Return ModernPaint.Round(r, 8)
    End Function

    ''' <summary>
    ''' Custom-paints the header pill for today, blocked leave or status cells, the totals row and
    ''' employee name cells. Cells that hold tiles are painted without content, so PaintShiftRow can
    ''' draw cards across them afterwards. Returning without setting e.Handled leaves the default
    ''' painting in place.
    ''' </summary>
    Private Sub PaintCell(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If IsDisposed OrElse Disposing OrElse e.ColumnIndex < 0 Then Return
        If e.RowIndex = -1 Then
            ' Only today's column gets the pill, and only when its style background is white and
            ' high contrast is off; other header cells paint normally.
            If e.ColumnIndex > 0 AndAlso first.AddDays(e.ColumnIndex - 1) = Date.Today AndAlso e.CellStyle.BackColor.ToArgb() = Color.White.ToArgb() AndAlso Not SystemInformation.HighContrast Then
                e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border)
                Dim g = e.Graphics, state = g.Save()
                Try
                    g.SetClip(Rectangle.Intersect(e.CellBounds, e.ClipBounds), System.Drawing.Drawing2D.CombineMode.Intersect)
                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    ' The pill is 30 pixels high, centred, and at most 106 wide: a 100-pixel cell
                    ' gives w = 86, and a 200-pixel cell gives 106.
                    Dim w = Math.Max(1, Math.Min(106, e.CellBounds.Width - 14))
                    Dim r = New Rectangle(e.CellBounds.Left + (e.CellBounds.Width - w) \ 2, e.CellBounds.Top + (e.CellBounds.Height - 30) \ 2, w, 30)
                    Using path = ModernPaint.Round(r, 15), fill As New SolidBrush(Color.White), outline As New Pen(UiKit.Green, 1.5F) : g.FillPath(fill, path) : g.DrawPath(outline, path) : End Using
                    TextRenderer.DrawText(g, Convert.ToString(e.FormattedValue, System.Globalization.CultureInfo.CurrentCulture), cardFont, r, UiKit.Green, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis Or TextFormatFlags.PreserveGraphicsClipping)
                Finally : g.Restore(state) : End Try
                e.Handled = True : Return
            End If
            Return
        End If
        If e.RowIndex < 0 Then Return
        Dim key = grid.Rows(e.RowIndex).Tag
        Dim day = TryCast(grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Tag, PlannerCellInfo)
        ' Under high contrast this branch is skipped, so blocked cells fall through to the plain
        ' two-line branch below.
        If day IsNot Nothing AndAlso day.Blocked AndAlso Not SystemInformation.HighContrast Then
            e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border)
            Dim g = e.Graphics, state = g.Save()
            Try
                g.SetClip(Rectangle.Intersect(e.CellBounds, e.ClipBounds), System.Drawing.Drawing2D.CombineMode.Intersect)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Dim r = Rectangle.Inflate(e.CellBounds, -5, -6)
                If r.Width > 5 AndAlso r.Height > 5 Then
                    Using path = ModernPaint.Round(r, 8), fill As New SolidBrush(Color.FromArgb(233, 231, 236)), outline As New Pen(Color.FromArgb(204, 199, 212))
                        g.FillPath(fill, path) : g.DrawPath(outline, path)
                    End Using
                    Dim p = Convert.ToString(e.FormattedValue, System.Globalization.CultureInfo.CurrentCulture).Split({Environment.NewLine}, StringSplitOptions.None), f = TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis Or TextFormatFlags.PreserveGraphicsClipping
                    ' With no DayStatus the block is approved leave: a fixed heading, then the
                    ' second line of the formatted value drawn 32 pixels lower.
                    If day.DayStatus = "" Then
                        TextRenderer.DrawText(g, "Time Off - Approved", smallFont, New Rectangle(r.Left + 5, r.Top + 2, Math.Max(1, r.Width - 10), 30), UiKit.Ink, TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix Or TextFormatFlags.PreserveGraphicsClipping)
                    End If
                    If day.DayStatus <> "" Then
                        Dim centered = TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix Or TextFormatFlags.PreserveGraphicsClipping
                        ' A status repaints the same rounded block, using one fill for "Academy"
                        ' and another for every other status, and its text replaces the cell
                        ' value.
                        Using path = ModernPaint.Round(r, 8), fill As New SolidBrush(If(day.DayStatus = "Academy", Color.FromArgb(222, 212, 249), Color.FromArgb(255, 231, 185)))
                            g.FillPath(fill, path)
                        End Using
                        TextRenderer.DrawText(g, day.DayStatus, smallFont, Rectangle.Inflate(r, -4, -4), UiKit.Ink, centered)
                    ElseIf p.Length > 1 Then
                        TextRenderer.DrawText(g, p(1), smallFont, New Rectangle(r.Left + 5, r.Top + 32, Math.Max(1, r.Width - 10), Math.Max(1, r.Height - 32)), UiKit.Muted, f)
                    End If
                End If
            Finally : g.Restore(state) : End Try
            e.Handled = True : Return
        ElseIf ((TypeOf key Is String AndAlso CStr(key) = "Totals") OrElse (day IsNot Nothing AndAlso day.Blocked)) Then
            e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border)
            Dim p = Convert.ToString(grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, System.Globalization.CultureInfo.CurrentCulture).Split({Environment.NewLine}, StringSplitOptions.None), f = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis Or TextFormatFlags.PreserveGraphicsClipping, state = e.Graphics.Save()
            Try
                e.Graphics.SetClip(Rectangle.Intersect(e.CellBounds, e.ClipBounds), System.Drawing.Drawing2D.CombineMode.Intersect)
                Dim textWidth = Math.Max(1, e.CellBounds.Width - 14)
                TextRenderer.DrawText(e.Graphics, p(0), cardFont, New Rectangle(e.CellBounds.X + 7, e.CellBounds.Y + 5, textWidth, 18), UiKit.Forest, f)
                If p.Length > 1 Then TextRenderer.DrawText(e.Graphics, p(1), smallFont, New Rectangle(e.CellBounds.X + 7, e.CellBounds.Y + 23, textWidth, 17), UiKit.Muted, f)
            Finally : e.Graphics.Restore(state) : End Try
            e.Handled = True : Return
        ElseIf e.ColumnIndex = 0 AndAlso TypeOf grid.Rows(e.RowIndex).Tag Is Long AndAlso grid.Rows(e.RowIndex).Cells(0).Value IsNot Nothing Then
            e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.SelectionBackground)
            Dim g = e.Graphics, state = g.Save()
            Try
                g.SetClip(Rectangle.Intersect(e.CellBounds, e.ClipBounds), System.Drawing.Drawing2D.CombineMode.Intersect)
                Dim parts = CStr(grid.Rows(e.RowIndex).Cells(0).Value).Split({Environment.NewLine}, StringSplitOptions.None)
                ' Initials are the upper-cased first letters of the first two words of line one,
                ' so "ana maria lopes" gives "AM".
                Dim initials = String.Concat(parts(0).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Take(2).Select(Function(v) v.Substring(0, 1).ToUpperInvariant()))
                Dim badgeLeft = e.CellBounds.X + 12, badgeTop = e.CellBounds.Y + 11 : Dim textFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis Or TextFormatFlags.PreserveGraphicsClipping
                If e.RowIndex = contextRow Then
                    Using selection As New SolidBrush(UiKit.TableSelection)
                        g.FillRectangle(selection, Rectangle.Inflate(e.CellBounds, -1, -1))
                    End Using
                    Using current As New SolidBrush(UiKit.Green)
                        g.FillRectangle(current, e.CellBounds.Left + 1, e.CellBounds.Top + 1, 4, Math.Max(1, e.CellBounds.Height - 2))
                    End Using
                End If
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Using bar As New SolidBrush(UiKit.Mint) : g.FillEllipse(bar, badgeLeft, badgeTop, 29, 29) : End Using
                TextRenderer.DrawText(g, initials, cardFont, New Rectangle(badgeLeft, badgeTop, 29, 29), UiKit.Forest, textFlags Or TextFormatFlags.HorizontalCenter)
                ' The name text is only drawn when the cell is wider than 58 pixels, because that
                ' is the text width; narrower cells show just the badge.
                If e.CellBounds.Width > 58 Then
                    TextRenderer.DrawText(g, parts(0), cardFont, New Rectangle(badgeLeft + 36, badgeTop - 3, e.CellBounds.Width - 58, 19), UiKit.Ink, textFlags)
                    For i = 1 To parts.Length - 1
                        Dim lineInk = If(i = 3, UiKit.Forest, UiKit.Ink)
                        TextRenderer.DrawText(g, parts(i), If(i = 3, cardFont, smallFont), New Rectangle(badgeLeft + 36, badgeTop + 15 + (i - 1) * 17, e.CellBounds.Width - 58, 17), lineInk, textFlags)
                    Next
                End If
            Finally : g.Restore(state) : e.Handled = True : End Try
            Return
        ElseIf e.ColumnIndex >= 1 Then
            Dim cell = TryCast(grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Tag, PlannerCellInfo)
            If cell IsNot Nothing AndAlso Not cell.Blocked AndAlso cell.Tiles.Count > 0 Then
                e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.SelectionBackground)
                e.Handled = True
            End If
            Return
        End If
    End Sub

    ''' <summary>
    ''' Runs after each row has painted, so cards overlay the cell backgrounds PaintCell left. Only
    ''' employee rows qualify.
    ''' </summary>
    Private Sub PaintShiftRow(sender As Object, e As DataGridViewRowPostPaintEventArgs)
        If IsDisposed OrElse Disposing OrElse e.RowIndex < 0 OrElse e.RowIndex >= grid.Rows.Count Then Return
        If Not TypeOf grid.Rows(e.RowIndex).Tag Is Long Then Return

        ' Every consecutive day segment belongs to one joined card so start, end,
        ' label, and optional note make one connected block.
        Dim joined As New Dictionary(Of Long, JoinedCard)()

        For day = 1 To grid.Columns.Count - 1
            ' Only displayed, unblocked columns with non-empty visible bounds add pieces, so
            ' scrolled-off days never widen a card.
            If Not grid.Columns(day).Displayed Then Continue For
            Dim cell = TryCast(grid.Rows(e.RowIndex).Cells(day).Tag, PlannerCellInfo)
            If cell Is Nothing OrElse cell.Blocked Then Continue For
            Dim visibleCell = VisibleDayBounds(e.RowIndex, day)
            If visibleCell.Width <= 0 OrElse visibleCell.Height <= 0 Then Continue For

            For Each tile In cell.Tiles
                Dim piece = PieceBounds(e.RowIndex, day, tile)
                Dim visiblePiece = Rectangle.Intersect(piece, visibleCell)
                If visiblePiece.Width <= 0 OrElse visiblePiece.Height <= 0 Then Continue For

                Dim fullPiece = piece
                ' Carry pieces reach left into the previous column and continuing pieces reach
                ' right into the next, leaving a 3-pixel gap. With a 120-pixel neighbour, the
                ' carry extends 120 - 60 - 3 = 57 pixels and the continuation 60 - 3 = 57. At the
                ' first or last column the cell's own width is used instead.
                If tile.IsCarry Then
                    Dim neighbourWidth = grid.Columns(If(day > 1, day - 1, day)).Width
                    fullPiece = Rectangle.FromLTRB(piece.Left - (neighbourWidth - neighbourWidth \ 2 - 3), piece.Top, piece.Right, piece.Bottom)
                ElseIf tile.Continues Then
                    Dim neighbourWidth = grid.Columns(If(day < grid.Columns.Count - 1, day + 1, day)).Width
                    fullPiece = Rectangle.FromLTRB(piece.Left, piece.Top, piece.Right + neighbourWidth \ 2 - 3, piece.Bottom)
                End If

                Dim card As JoinedCard = Nothing
                ' Pieces sharing a tile Id are unioned into one rectangle, so a multi-day shift
                ' draws as a single card. Visible unions only the on-screen parts and is used for
                ' clipping and text placement.
                If joined.TryGetValue(tile.Id, card) Then
                    card.Bounds = Rectangle.Union(card.Bounds, fullPiece)
                    card.Visible = Rectangle.Union(card.Visible, visiblePiece)
                Else
                    joined.Add(tile.Id, New JoinedCard With {.Tile = tile, .Bounds = fullPiece, .Visible = visiblePiece})
                End If
            Next
        Next

        Dim g = e.Graphics, wrap = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis Or TextFormatFlags.PreserveGraphicsClipping
        For Each box In joined.Values
            Dim tile = box.Tile, cardBounds = box.Bounds, visibleBounds = box.Visible
            ' Cards under 8 pixels in either dimension, or with nothing inside the repaint region,
            ' are skipped.
            If cardBounds.Width < 8 OrElse cardBounds.Height < 8 OrElse visibleBounds.Width < 1 OrElse Not visibleBounds.IntersectsWith(e.ClipBounds) Then Continue For
            Dim state = g.Save()
            Try
                g.SetClip(Rectangle.Intersect(visibleBounds, e.ClipBounds), System.Drawing.Drawing2D.CombineMode.Intersect)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                ' Draft cards use the tile colour blended 25% toward white; all other cards use
                ' PublishedColor.
                Dim published = TileColor(tile), saved = PublishedColor(tile), fill As Color = If(tile.Status = "Draft", ModernPaint.Blend(published, Color.White, 0.25), saved)
                Dim ink = ModernPaint.ContrastInk(fill), selected = selectedTile IsNot Nothing AndAlso selectedRow = e.RowIndex AndAlso selectedTile.Id = tile.Id
                If SystemInformation.HighContrast Then fill = If(selected, SystemColors.Highlight, SystemColors.Window) : ink = If(selected, SystemColors.HighlightText, SystemColors.WindowText)
                ' Selected cards get a 2-pixel green outline. Drafts get a dashed outline in the
                ' published colour, and other cards get that colour darkened 15% toward black.
                ' High contrast swaps the fill and ink for system colours.
                Using path = RoundPath(cardBounds), background As New SolidBrush(fill), outline As New Pen(If(selected, UiKit.Green, If(tile.Status = "Draft", saved, ModernPaint.Blend(saved, Color.Black, 0.15))), If(selected, 2.0F, 1.0F))
                    If tile.Status = "Draft" Then outline.DashStyle = Drawing2D.DashStyle.Dash
                    g.FillPath(background, path) : g.DrawPath(outline, path)
                End Using
                ' Text starts at the visible left edge rather than the card's, so times stay
                ' readable while part of the card is scrolled off. Continue For still runs the
                ' Finally, so the graphics state is restored.
                Dim inset = visibleBounds.Left + 5, textWidth = Math.Max(0, visibleBounds.Width - 10)
                If textWidth <= 0 Then Continue For
                Dim time = tile.StartText & "–" & tile.EndText
                TextRenderer.DrawText(g, time, cardFont, New Rectangle(inset, cardBounds.Top + 1, textWidth, 19), ink, wrap)
                ' A trailing " •" after the label marks a tile that has notes.
                TextRenderer.DrawText(g, tile.Label & If(tile.Notes <> "", " •", ""), smallFont, New Rectangle(inset, cardBounds.Top + 20, textWidth, 18), ink, wrap)
            Finally : g.Restore(state) : End Try
        Next
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The IsDisposed check keeps the menu, tooltip and fonts from being disposed twice.
        If disposing AndAlso Not IsDisposed Then menu.Dispose() : tips.Dispose() : cardFont.Dispose() : smallFont.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
