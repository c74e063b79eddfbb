''' <summary>Read-only grid with friendly dates, row rules and status pills.</summary>
Friend NotInheritable Class WorkforceGrid
    Inherits DataGridView

    ''' <summary>
    ''' Double buffering keeps the default cell paint and the custom rules and pills drawn over it
    ''' from flickering as one frame. Its own BindingContext makes the columns of a DataSource at
    ''' once, before the grid is on a form.
    ''' </summary>
    Public Sub New()
        DoubleBuffered = True
        BindingContext = New BindingContext()
    End Sub

    ''' <summary>
    ''' Mono's grid binds again when its handle is made and generates its columns anew; the header,
    ''' style and visibility given to the columns before that are put back on the new ones.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        Dim kept = Columns.Cast(Of DataGridViewColumn)().ToList()
        MyBase.OnHandleCreated(e)
        For Each column In Columns.Cast(Of DataGridViewColumn)().Except(kept).ToList()
            Dim before = kept.FirstOrDefault(Function(c) c.Name = column.Name)
            If before Is Nothing Then Continue For
            column.HeaderText = before.HeaderText : column.DefaultCellStyle = before.DefaultCellStyle : column.Visible = before.Visible
        Next
    End Sub

    ''' <summary>
    ''' Rewrites the displayed text of string cells in date-like columns through
    ''' InventoryFormRules.DisplayDate; the underlying cell value is never changed.
    ''' </summary>
    Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
        MyBase.OnCellFormatting(e)
        ' Header cells (index -1), editable grids and non-string values keep default formatting,
        ' so text a user is editing is never replaced.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse Not Me.ReadOnly OrElse Not TypeOf e.Value Is String Then Return

        'Only date-like columns are formatted - other values are never reparsed.
        Dim shape = (Columns(e.ColumnIndex).Name & " " & Columns(e.ColumnIndex).HeaderText).ToLowerInvariant()
        ' Matching is by substring on the lower-cased name and header together, so a column named
        ' "EndDate" with header "End Date" gives "enddate end date" and qualifies, as would any
        ' name merely containing "day" or "end".
        If Not {"date", "due", "expire", "effective", "service", "hire", "completed",
                "opened", "closed", "start", "end", "day"}.Any(Function(x) shape.Contains(x)) Then Return
        Dim raw = CStr(e.Value)
        Dim display = InventoryFormRules.DisplayDate(raw)
        ' When DisplayDate returns the text unchanged, FormattingApplied stays False and the
        ' grid's own formatting still runs.
        If raw = display Then Return

        e.Value = display
        ' Marks the value as final so the grid applies no further type conversion to it.
        e.FormattingApplied = True
    End Sub

    ''' <summary>
    ''' After the default row paint, draws a dashed one-pixel rule on the last pixel row of each
    ''' row.
    ''' </summary>
    Protected Overrides Sub OnRowPostPaint(e As DataGridViewRowPostPaintEventArgs)
        MyBase.OnRowPostPaint(e)
        If e.RowIndex < 0 OrElse e.RowIndex >= Rows.Count Then Return

        ' With cutOverflow True only the on-screen part of the row is returned; for a row at top
        ' 40 with height 22 the rule sits at y 61, and a partly scrolled row whose bottom is
        ' hidden gets no rule.
        Dim row = GetRowDisplayRectangle(e.RowIndex, True)
        Dim rule = e.RowBounds.Bottom - 1
        If row.Width < 2 OrElse row.Height < 1 OrElse rule < row.Top OrElse rule >= row.Bottom Then Return

        ' Drawing is limited to the part of the row that is both invalidated and inside the client
        ' area.
        Dim visible = Rectangle.Intersect(Rectangle.Intersect(row, e.ClipBounds), ClientRectangle)
        If visible.Width < 1 OrElse visible.Height < 1 OrElse rule < visible.Top OrElse rule >= visible.Bottom Then Return

        ' Save and Restore in Finally return the clip and smoothing to their prior state even if
        ' drawing throws, since the grid keeps painting with this Graphics.
        Dim saved = e.Graphics.Save()
        Try
            e.Graphics.SetClip(visible, Drawing2D.CombineMode.Intersect)
            ' Without antialiasing the 1-pixel line stays on one pixel row instead of blurring
            ' across two.
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
            ' High contrast uses the system text colour; otherwise black at alpha 72 of 255 gives
            ' a faint line.
            Dim ruleColor = If(SystemInformation.HighContrast, SystemColors.WindowText, Color.FromArgb(72, 0, 0, 0))
            Using rulePen As New Pen(ruleColor, 1.0F)
                rulePen.DashStyle = Drawing2D.DashStyle.Custom
                ' Dash lengths scale with pen width, so at width 1 this is 4 pixels drawn, 4
                ' skipped.
                rulePen.DashPattern = {4.0F, 4.0F}
                e.Graphics.DrawLine(rulePen, row.Left, rule, row.Right - 1, rule)
            End Using
        Finally
            e.Graphics.Restore(saved)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces recognised status text with a coloured rounded pill; unrecognised values, tiny
    ''' cells and high-contrast mode keep default painting.
    ''' </summary>
    Protected Overrides Sub OnCellPainting(e As DataGridViewCellPaintingEventArgs)
        MyBase.OnCellPainting(e)
        If e.Handled OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse SystemInformation.HighContrast Then Return

        Dim column = Columns(e.ColumnIndex)
        ' A column counts as a status column if its Name, DataPropertyName or HeaderText is
        ' "Status", ignoring case.
        If Not String.Equals(column.Name, "Status", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(column.DataPropertyName, "Status", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(column.HeaderText, "Status", StringComparison.OrdinalIgnoreCase) Then Return

        ' Uses the formatted text, and Convert.ToString turns Nothing into an empty string, which
        ' falls to Case Else.
        Dim raw = Convert.ToString(e.FormattedValue)
        Dim fill As Color
        Dim textColor As Color
        ' Only spaces are stripped before matching, so "Payroll Approved" becomes
        ' "payrollapproved"; other separators such as hyphens are kept and will not match.
        Select Case raw.ToLowerInvariant().Replace(" ", "")
            Case "approved", "published", "payrollapproved", "active", "assigned"
                fill = Color.FromArgb(219, 242, 229)
                textColor = Color.FromArgb(26, 97, 65)
            Case "pending", "submitted", "supervisorapproved", "commandapproved"
                fill = Color.FromArgb(255, 238, 208)
                textColor = Color.FromArgb(111, 69, 15)
            Case "rejected", "cancelled", "canceled", "inactive", "terminated", "voided"
                fill = Color.FromArgb(250, 228, 233)
                textColor = Color.FromArgb(141, 42, 70)
            Case "draft", "notstarted", "open"
                fill = UiKit.Mint
                textColor = UiKit.Forest
            Case Else
                ' Leaving e.Handled False lets the grid paint unknown states normally.
                Return
        End Select

        ' Below 26 by 20 pixels the pill margins would leave no room, so default painting is used.
        If e.CellBounds.Width < 26 OrElse e.CellBounds.Height < 20 Then Return

        ' Only background and selection background are painted, so the selection highlight shows
        ' behind the pill while the default text is left out.
        e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.SelectionBackground)
        Dim g = e.Graphics
        Dim saved = g.Save()
        Try
            g.SetClip(Rectangle.Intersect(e.CellBounds, e.ClipBounds))
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            Dim cellFont = If(e.CellStyle.Font, Me.Font)
            ' Width is text width plus 14, capped at cell width minus 12: a 100-pixel cell with
            ' 60-pixel text gives 74, with 95-pixel text gives 88.
            Dim pillWidth = Math.Min(e.CellBounds.Width - 12, TextRenderer.MeasureText(raw, cellFont).Width + 14)
            ' Height is at most 26; a 22-pixel cell gives 16, centred with 3 pixels above.
            Dim pillHeight = Math.Min(26, e.CellBounds.Height - 6)
            Dim pill = New Rectangle(e.CellBounds.Left + 6, e.CellBounds.Top + (e.CellBounds.Height - pillHeight) \ 2, pillWidth, pillHeight)
            Using path = ModernPaint.Round(pill, 13)
                Using brush As New SolidBrush(fill)
                    g.FillPath(brush, path)
                End Using
            End Using

            ' The text is inset 4 pixels each side and ends in an ellipsis when the capped pill is
            ' too narrow.
            TextRenderer.DrawText(g, raw, cellFont, Rectangle.Inflate(pill, -4, 0), textColor,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                                  TextFormatFlags.NoPadding Or TextFormatFlags.EndEllipsis)
            ' Because default painting is skipped, the focus rectangle must be drawn here for the
            ' current cell while the grid has focus.
            If CurrentCellAddress.X = e.ColumnIndex AndAlso CurrentCellAddress.Y = e.RowIndex AndAlso Focused Then
                ControlPaint.DrawFocusRectangle(g, Rectangle.Inflate(e.CellBounds, -2, -2))
            End If
        Finally
            g.Restore(saved)
        End Try
        ' Set only after the pill is drawn, this stops the grid painting the cell's default
        ' content on top.
        e.Handled = True
    End Sub
End Class

''' <summary>A quieter tab strip that keeps the full control surface opaque.</summary>
Friend Class WorkforceTabs
    Inherits TabControl

    Public Sub New()
        ' High contrast is checked once at construction; otherwise tabs are owner drawn through
        ' OnDrawItem.
        If Not SystemInformation.HighContrast Then DrawMode = TabDrawMode.OwnerDrawFixed
        ItemSize = New Size(132, 36)
        Padding = New Point(18, 6)
    End Sub

    ''' <summary>
    ''' The backdrop depends on the parent, so pages are recoloured whenever the parent changes.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(e As EventArgs)
        MyBase.OnParentChanged(e)
        ApplyBackdrop()
    End Sub

    ''' <summary>
    ''' Newly added pages also need the backdrop colour, so it is reapplied on every addition.
    ''' </summary>
    Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        ApplyBackdrop()
    End Sub

    Private Sub ApplyBackdrop()
        If SystemInformation.HighContrast Then Return
        Dim backdrop = ModernPaint.OpaqueBackground(Parent)
        For Each page As TabPage In TabPages
            ' With the visual-style background on, a TabPage ignores BackColor, so it must be
            ' turned off first.
            page.UseVisualStyleBackColor = False
            page.BackColor = backdrop
        Next
        Invalidate()
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        ' Repaints so both the previously and newly selected tabs are redrawn with their new fill.
        Invalidate()
    End Sub

    ''' <summary>
    ''' After the default handling of WM_PAINT (&amp;HF), repaints everything outside the page area
    ''' with the opaque backdrop and redraws every tab over it, for top-aligned tabs only.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)

        'The tab strip can fall inside paint gaps from older parent surfaces.
        'Repair its client strip after the default paint.
        If m.Msg <> &HF OrElse SystemInformation.HighContrast OrElse
           Not IsHandleCreated OrElse TabCount = 0 OrElse Alignment <> TabAlignment.Top Then Return

        ' The strip runs from the client top to the page area's top; zero or less means there is
        ' nothing to repair.
        Dim stripHeight = Math.Min(ClientSize.Height, DisplayRectangle.Top)
        If stripHeight <= 0 Then Return

        Using g = Graphics.FromHwnd(Handle)
            Using strip As New Region(ClientRectangle),
                backdropBrush As New SolidBrush(ModernPaint.OpaqueBackground(Parent))
                ' Excluding the page area leaves the strip and the frame around the pages, so page
                ' contents are not overdrawn.
                strip.Exclude(DisplayRectangle)
                g.FillRegion(backdropBrush, strip)
                ' The fill erased the tabs, so all of them are redrawn through the same routine
                ' OnDrawItem uses.
                For index = 0 To TabCount - 1
                    PaintTab(g, index, GetTabRect(index))
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The base method is not called, so DrawItem event handlers are not raised.
    ''' </summary>
    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        PaintTab(e.Graphics, e.Index, e.Bounds)
    End Sub

    Private Sub PaintTab(g As Graphics, index As Integer, bounds As Rectangle)
        If index < 0 OrElse index >= TabPages.Count Then Return
        ' The tab is inset 3 pixels inside its bounds; tabs smaller than 8 pixels after inset are
        ' skipped.
        Dim tab = Rectangle.Inflate(bounds, -3, -3)
        If tab.Width < 8 OrElse tab.Height < 8 Then Return

        Dim selected = index = SelectedIndex
        Dim backdrop = ModernPaint.OpaqueBackground(Parent)
        Dim fill = If(selected, ModernPaint.Blend(backdrop, UiKit.Green, 0.13), backdrop)
        Dim textColor = If(selected, UiKit.Forest, UiKit.Ink)
        Dim edge = If(selected, UiKit.Green, ModernPaint.Blend(backdrop, UiKit.Forest, 0.2))

        Dim saved = g.Save()
        Try
            ' Drawing is clipped to the tab's bounds so the backdrop repaint cannot spill onto
            ' neighbouring tabs.
            g.SetClip(bounds, Drawing2D.CombineMode.Intersect)
            ModernPaint.PaintBackdrop(g, bounds, Parent)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            Using path = ModernPaint.Round(tab, 12),
                brush As New SolidBrush(fill),
                pen As New Pen(edge, If(selected, 1.5F, 1.0F))
                ' Only the selected tab is filled; others show the backdrop with an outline.
                If selected Then g.FillPath(brush, path)
                g.DrawPath(pen, path)
            End Using
            ' NoPrefix shows an ampersand in a page title literally instead of as a mnemonic
            ' underline.
            TextRenderer.DrawText(g, TabPages(index).Text, Font, tab, textColor,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                                  TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
            If selected AndAlso Focused AndAlso ShowFocusCues Then
                ControlPaint.DrawFocusRectangle(g, Rectangle.Inflate(tab, -4, -4), textColor, fill)
            End If
        Finally
            g.Restore(saved)
        End Try
    End Sub
End Class

''' <summary>The pill toggles behind a perform-on-days selection.</summary>
Friend NotInheritable Class WorkforceDayButton
    Inherits CheckBox

    ''' <summary>
    ''' Repaints so the fill follows the new checked state at once.
    ''' </summary>
    Protected Overrides Sub OnCheckedChanged(e As EventArgs)
        MyBase.OnCheckedChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' High contrast and controls under 10 pixels fall back to the standard checkbox paint.
        If SystemInformation.HighContrast OrElse Width < 10 OrElse Height < 10 Then
            MyBase.OnPaint(e)
            Return
        End If

        Dim g = e.Graphics
        ' The base paint is skipped, so the parent's backdrop is drawn first to cover the corners
        ' outside the pill.
        ModernPaint.PaintBackdrop(g, ClientRectangle, Parent)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim fill = If(Checked, UiKit.Green, Color.White)
        Dim textColor = If(Checked, Color.White, UiKit.Forest)
        ' Disabled colours override the checked colours, so a disabled checked day looks the same
        ' as an unchecked one.
        If Not Enabled Then
            fill = UiKit.Mint
            textColor = UiKit.Muted
        End If

        ' Insetting by 1 and shrinking by 3 keeps the border pen inside the client area: a
        ' 40-pixel-wide control gets a pill from x 1 to x 38.
        Dim button = New Rectangle(1, 1, Width - 3, Height - 3)
        Using path = ModernPaint.Round(button, 12), brush As New SolidBrush(fill),
            border As New Pen(If(Checked, UiKit.Green, Color.FromArgb(202, 186, 224)))
            g.FillPath(brush, path)
            g.DrawPath(border, path)
        End Using

        ' No ellipsis is requested, so text longer than the pill is clipped.
        TextRenderer.DrawText(g, Text, Font, button, textColor,
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                              TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix)
        If Focused AndAlso ShowFocusCues Then
            ControlPaint.DrawFocusRectangle(g, Rectangle.Inflate(button, -4, -4), textColor, fill)
        End If
    End Sub
End Class

''' <summary>Submenu colours matched to the nav rail's surfaces.</summary>
Friend NotInheritable Class WorkforceMenuColors
    Inherits ProfessionalColorTable

    ''' <summary>
    ''' These overrides take effect only where a professional renderer is given this table; every
    ''' other colour comes from the base table.
    ''' </summary>
    Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
        Get
            Return Color.White
        End Get
    End Property

    Public Overrides ReadOnly Property MenuBorder As Color
        Get
            Return Color.FromArgb(219, 210, 231)
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelected As Color
        Get
            ' Highlights hovered items with the same mint used for draft pills and disabled day
            ' buttons.
            Return UiKit.Mint
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemBorder As Color
        Get
            Return Color.FromArgb(201, 177, 231)
        End Get
    End Property

    Public Overrides ReadOnly Property SeparatorDark As Color
        Get
            Return Color.FromArgb(231, 226, 237)
        End Get
    End Property
End Class
