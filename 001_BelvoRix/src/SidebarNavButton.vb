Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Friend NotInheritable Class SidebarNavButton
    Inherits Button

Public Property Glyph As String = ""
Public Property HasSubmenu As Boolean
Public Property IsChild As Boolean
Public Property Expanded As Boolean
Public Property CompactMode As Boolean
Public Property ActiveItem As Boolean
''' <summary>
''' Set on mouse enter and leave, and each change calls Invalidate so the hover tint is redrawn.
''' </summary>
Private hovered As Boolean

Public Sub New()
DoubleBuffered = True
ResizeRedraw = True
End Sub

Protected Overrides Sub OnMouseEnter(e As EventArgs)
MyBase.OnMouseEnter(e)
hovered = True
Invalidate()
End Sub

Protected Overrides Sub OnMouseLeave(e As EventArgs)
MyBase.OnMouseLeave(e)
hovered = False
Invalidate()
End Sub

Protected Overrides Sub OnPaint(e As PaintEventArgs)
' In high contrast mode, or when the button is under 24 by 18 pixels, it falls back to standard
' button painting and skips all custom drawing.
If SystemInformation.HighContrast OrElse Width < 24 OrElse Height < 18 Then
MyBase.OnPaint(e)
Return
End If
Dim g = e.Graphics
ModernPaint.PaintBackdrop(g, ClientRectangle, Parent)
g.SmoothingMode = SmoothingMode.AntiAlias
Dim body = New Rectangle(1, 1, Width - 3, Height - 3)
' Active child items use Forest, active top-level items use Green, and inactive items use Dark;
' hovering then mixes in 9 percent white.
Dim fill = If(ActiveItem, If(IsChild, UiKit.Forest, UiKit.Green), UiKit.Dark)
If hovered Then fill = ModernPaint.Blend(fill, Color.White, 0.09)
Using path = ModernPaint.Round(body, 8)
Using fillBrush As New SolidBrush(fill)
g.FillPath(fillBrush, path)
End Using
End Using
Dim ink = If(Enabled, ForeColor, UiKit.Muted)
Dim flags = TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis
If CompactMode Then
' Compact mode draws only the centred glyph, with no label, rail or chevron.
TextRenderer.DrawText(g, Glyph, Font, body, ink, flags Or TextFormatFlags.HorizontalCenter)
Else
If Not IsChild Then
TextRenderer.DrawText(g, Glyph, Font, New Rectangle(9, 1, 25, Height - 2), ink, flags Or TextFormatFlags.HorizontalCenter)
Else
Using rail As New Pen(Color.FromArgb(122, 91, 150), 1)
g.DrawLine(rail, 21, 0, 21, Height)
g.DrawLine(rail, 21, Height \ 2, 30, Height \ 2)
End Using
End If
' Text starts past the child rail, which ends at x 30, or past the glyph column, which ends at x
' 34, and a submenu reserves 25 pixels for the chevron. A 200-pixel top-level button with a
' submenu gets 200 - 43 - 25 = 132 pixels of text before the ellipsis.
Dim leftText = If(IsChild, 38, 43), rightText = If(HasSubmenu, 25, 8)
TextRenderer.DrawText(g, Text, Font, New Rectangle(leftText, 1, Math.Max(1, Width - leftText - rightText), Height - 2), ink, flags)
If HasSubmenu Then
Dim cx = Width - 15, cy = Height \ 2
Using chevronPen As New Pen(ink, 1.4F)
' When expanded, the chevron points up with its apex at cy - 2; when collapsed, it points down.
If Expanded Then
g.DrawLines(chevronPen, {New Point(cx - 4, cy + 2), New Point(cx, cy - 2), New Point(cx + 4, cy + 2)})
Else
g.DrawLines(chevronPen, {New Point(cx - 4, cy - 2), New Point(cx, cy + 2), New Point(cx + 4, cy - 2)})
End If
End Using
End If
End If
If Focused AndAlso ShowFocusCues Then ControlPaint.DrawFocusRectangle(g, Rectangle.Inflate(body, -3, -3), ink, fill)
End Sub
End Class
