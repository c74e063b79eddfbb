Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Friend NotInheritable Class WorkforceButton
    Inherits Button
    ''' <summary>
    ''' hot tracks pointer-over and pressed tracks a held left button; both only change which
    ''' background OnPaint picks.
    ''' </summary>
    Private hot As Boolean
    Private pressed As Boolean

    Public Property BadgeCount As Integer

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        hot = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        hot = False
        ' Leaving also clears pressed, so dragging off while holding the button drops the pressed
        ' shade before release.
        pressed = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            pressed = True
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        ' Cleared and repainted before calling the base handler, which is where Button raises
        ' Click, so handlers already see the unpressed state.
        pressed = False
        Invalidate()
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' High-contrast mode and buttons narrower or shorter than 16 pixels fall back to standard
        ' rendering instead of the rounded drawing.
        If SystemInformation.HighContrast OrElse ClientSize.Width < 16 OrElse ClientSize.Height < 16 Then
            MyBase.OnPaint(e)
            Return
        End If

        Dim graphics = e.Graphics
        ' Drawn before the rounded body, so only the area outside the rounded corners stays
        ' visible from this step.
        ModernPaint.PaintBackdrop(graphics, ClientRectangle, Parent)
        graphics.SmoothingMode = SmoothingMode.AntiAlias

        ' The dark shell navigation is the application's brand system. Operational
        ' buttons placed inside work surfaces retain their own white card language.
        Dim darkBrand As Boolean = BackColor.ToArgb() <> UiKit.Green.ToArgb() AndAlso
                                   (BackColor.ToArgb() = Color.White.ToArgb() OrElse
                                    BackColor.ToArgb() = Color.FromArgb(249, 248, 252).ToArgb())
        ' A white or near-white BackColor marks a shell button: its fill comes from the parent,
        ' and its border is blended 24% toward Forest. Any other BackColor, including Green, fills
        ' from the button itself with the configured border.
        Dim background = If(darkBrand, ModernPaint.OpaqueBackground(Parent), ModernPaint.OpaqueBackground(Me))
        Dim textColor = ForeColor
        Dim border = FlatAppearance.BorderColor
        If darkBrand Then border = ModernPaint.Blend(background, UiKit.Forest, 0.24)

        ' Disabled overrides pressed, which overrides hover. Pressed darkens 13% toward black.
        ' Hover moves 10% toward white on dark fills (brightness under 0.5) and toward Green on
        ' light fills.
        If Not Enabled Then
            background = Color.FromArgb(238, 235, 242)
            textColor = Color.FromArgb(105, 98, 119)
            border = Color.FromArgb(228, 223, 234)
        ElseIf pressed Then
            background = ModernPaint.Blend(background, Color.Black, 0.13)
        ElseIf hot Then
            background = ModernPaint.Blend(background, If(background.GetBrightness() < 0.5F, Color.White, UiKit.Green), 0.10)
        End If

        ' Inset one pixel on the top and left, with two more pixels trimmed from each size, so the
        ' 1.15-pixel outline stays inside the client area. For example, a 120x40 button gets a
        ' 117x37 shape at (1,1).
        Dim rectangle As New Rectangle(1, 1, ClientSize.Width - 3, ClientSize.Height - 3)
        Using path = ModernPaint.Round(rectangle, 12), pen As New Pen(border, 1.15F)
            ' Only an enabled button whose BackColor is exactly Green gets the vertical gradient;
            ' every other case is a flat fill.
            If Enabled AndAlso BackColor.ToArgb() = UiKit.Green.ToArgb() Then
                Using wash As New LinearGradientBrush(rectangle, ModernPaint.Blend(background, Color.White, 0.045), ModernPaint.Blend(background, Color.FromArgb(78, 30, 145), 0.18), LinearGradientMode.Vertical)
                    graphics.FillPath(wash, path)
                End Using
            Else
                Using brush As New SolidBrush(background)
                    graphics.FillPath(brush, path)
                End Using
            End If

            ' The outline width is always 1.15 pixels. BorderSize only decides whether the outline
            ' is drawn at all.
            If FlatAppearance.BorderSize > 0 Then
                graphics.DrawPath(pen, path)
            End If
        End Using

        Dim formatting = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or
                         TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis
        ' Any left alignment maps to Left and any right alignment to Right; the rest, including
        ' top and bottom center, map to HorizontalCenter. Vertical position always comes from the
        ' line layout below.
        Dim aligned = TextAlign = ContentAlignment.MiddleLeft OrElse TextAlign = ContentAlignment.TopLeft OrElse
                      TextAlign = ContentAlignment.BottomLeft
        Dim right = TextAlign = ContentAlignment.MiddleRight OrElse TextAlign = ContentAlignment.TopRight OrElse
                    TextAlign = ContentAlignment.BottomRight
        formatting = formatting Or If(aligned, TextFormatFlags.Left, If(right, TextFormatFlags.Right, TextFormatFlags.HorizontalCenter))

        ' CRLF is normalised and the text is split on line feeds, then each line is drawn on its
        ' own. This is needed because SingleLine would otherwise flatten the breaks.
        Dim lines As String() = Text.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
        ' Line height is the font height plus 2, shrunk to the inner height divided among the
        ' lines, and never below 1. For example, a 37-pixel shape with two lines and a 15-pixel
        ' font gives min(17, 33\2=16) = 16, and the block starts at y = 1 + (37-32)\2 = 3.
        Dim lineHeight As Integer = Math.Max(1, Math.Min(Font.Height + 2, (rectangle.Height - 4) \ Math.Max(1, lines.Length)))
        Dim y As Integer = rectangle.Top + (rectangle.Height - lineHeight * lines.Length) \ 2
        For index As Integer = 0 To lines.Length - 1
            ' Left-aligned text gets an 11-pixel indent and loses 19 pixels of width; centred or
            ' right-aligned text gets a 4-pixel indent and loses 8.
            TextRenderer.DrawText(graphics, lines(index), Font,
                                  New Rectangle(rectangle.Left + If(aligned, 11, 4), y + index * lineHeight,
                                                Math.Max(1, rectangle.Width - If(aligned, 19, 8)), lineHeight),
                                  textColor, formatting)
        Next

        ' The badge is a fixed 22x18 ellipse near the top-left corner, whatever the alignment.
        ' Counts above 99 show as 99+, and zero or negative counts draw nothing.
        If BadgeCount > 0 Then
            Dim badge As New Rectangle(3, 2, 22, 18)
            Using badgeBrush As New SolidBrush(Color.FromArgb(146, 65, 13))
                graphics.FillEllipse(badgeBrush, badge)
            End Using
            TextRenderer.DrawText(graphics, If(BadgeCount > 99, "99+", BadgeCount.ToString()), Font, badge,
                                  Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                                  TextFormatFlags.NoPadding)
        End If

        ' The focus rectangle is inset 4 pixels inside the shape and appears only when Windows
        ' reports that focus cues should show.
        If Focused AndAlso ShowFocusCues Then
            ControlPaint.DrawFocusRectangle(graphics, Rectangle.Inflate(rectangle, -4, -4), textColor, background)
        End If
    End Sub
End Class
