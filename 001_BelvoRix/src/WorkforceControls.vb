Imports System.Drawing.Drawing2D

''' <summary>A rounded white card: the parent's colour shows outside its corners.</summary>
Friend Class WorkforceSurface
    Inherits Panel

    Public Sub New()
        DoubleBuffered = True
        ResizeRedraw = True
    End Sub

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        If SystemInformation.HighContrast OrElse Width < 16 OrElse Height < 16 Then
            MyBase.OnPaintBackground(e)
            Return
        End If
        ModernPaint.PaintBackdrop(e.Graphics, ClientRectangle, Parent)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Using path = ModernPaint.Round(New Rectangle(0, 0, Width - 1, Height - 1), 10),
              brush As New SolidBrush(ModernPaint.OpaqueBackground(Me)),
              pen As New Pen(ModernPaint.Blend(ModernPaint.OpaqueBackground(Me), UiKit.Forest, 0.12))
            e.Graphics.FillPath(brush, path)
            e.Graphics.DrawPath(pen, path)
        End Using
    End Sub
End Class

''' <summary>The date picker the pages and dialogs share.</summary>
Friend Class WorkforceDatePicker
    Inherits DateTimePicker

    Public Sub New()
        Font = UiKit.F(10)
    End Sub
End Class

''' <summary>
''' The combo box UiKit.Combo returns. Its own BindingContext binds a DataSource at once, so
''' SelectedValue can be matched before the box is on a form.
''' </summary>
Friend Class WorkforceCombo
    Inherits ComboBox

    Public Sub New()
        BindingContext = New BindingContext()
    End Sub
End Class

''' <summary>The flow panel UiKit.Toolbar returns.</summary>
Friend Class WorkforceToolbar
    Inherits FlowLayoutPanel

    Public Sub New()
        DoubleBuffered = True
    End Sub
End Class

''' <summary>A TextBox that shows PlaceholderText in a muted colour while it is empty and not focused.</summary>
Friend Class CueTextBox
    Inherits TextBox

    Private cue As String = ""

    Public Property PlaceholderText As String
        Get
            Return cue
        End Get
        Set(value As String)
            cue = If(value, "")
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If m.Msg <> &HF OrElse cue = "" OrElse TextLength > 0 OrElse Focused OrElse Not IsHandleCreated Then Return
        Using g = CreateGraphics()
            TextRenderer.DrawText(g, cue, Font, New Rectangle(1, 1, ClientSize.Width - 2, ClientSize.Height - 2), UiKit.Muted, BackColor,
                                  TextFormatFlags.Left Or TextFormatFlags.Top Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis Or
                                  If(Multiline, TextFormatFlags.WordBreak, TextFormatFlags.SingleLine))
        End Using
    End Sub
End Class
