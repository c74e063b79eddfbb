Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' Scrolls a FlowLayoutPanel by moving it upward inside a clipping panel, with a 6-pixel custom
''' thumb docked right instead of AutoScroll.
''' </summary>
Friend NotInheritable Class WorkforceNavigation
    Inherits Panel

    Private ReadOnly items As FlowLayoutPanel
    Private ReadOnly clip As Panel
    Private ReadOnly track As Panel
    Private dragging As Boolean
    Private dragAnchor As Integer
    ''' <summary>
    ''' offset is how far the content is shifted up, always kept in 0..extent. extent is how much
    ''' taller the content is than the visible area, and it is 0 when everything fits.
    ''' </summary>
    Private offset As Integer
    Private extent As Integer
    ''' <summary>
    ''' Blocks re-entry into RefreshLayout, because resizing items and showing the track raise
    ''' events that call it again.
    ''' </summary>
    Private updating As Boolean

    Public Sub New(content As FlowLayoutPanel)
        items = content
        BackColor = UiKit.Dark
        clip = New Panel With {.Dock = DockStyle.Fill, .BackColor = UiKit.Dark, .AutoScroll = False, .Margin = Padding.Empty}
        ' clip has AutoScroll off, so the content can sit at a negative Top and the overflow is
        ' simply cut off.
        clip.Controls.Add(items)
        track = New Panel With {.Dock = DockStyle.Right, .Width = 6, .BackColor = UiKit.Dark, .Cursor = Cursors.Hand, .Visible = False}
        Controls.Add(clip)
        Controls.Add(track)

        AddHandler track.Paint, AddressOf PaintTrack
        AddHandler track.MouseDown, AddressOf TrackDown
        AddHandler track.MouseMove, AddressOf TrackMove
        AddHandler track.MouseUp, Sub(sender, e)
                                      dragging = False
                                      track.Capture = False
                                  End Sub
        ' Losing capture some other way also ends the drag, so later pointer moves stop scrolling.
        AddHandler track.MouseCaptureChanged, Sub(sender, e)
                                                  If Not track.Capture Then dragging = False
                                              End Sub
        AddHandler track.MouseWheel, AddressOf WheelMoved
        AddHandler clip.Resize, Sub(sender, e) RefreshLayout()
        AddHandler VisibleChanged, Sub(sender, e) RefreshLayout()
        AddHandler MouseWheel, AddressOf WheelMoved
        AddHandler clip.MouseWheel, AddressOf WheelMoved
        AddHandler items.MouseWheel, AddressOf WheelMoved
        ' Each added item forwards wheel scrolling, scrolls itself into view on focus and
        ' re-measures when shown or hidden. Items already in the panel before construction get
        ' none of these handlers.
        AddHandler items.ControlAdded, Sub(sender, e)
                                           AddHandler e.Control.MouseWheel, AddressOf WheelMoved
                                           AddHandler e.Control.Enter, AddressOf ItemEntered
                                           AddHandler e.Control.VisibleChanged, Sub(source, args) RefreshLayout()
                                           RefreshLayout()
                                       End Sub
    End Sub

    Public Sub RefreshLayout()
        If updating OrElse IsDisposed OrElse clip Is Nothing OrElse clip.IsDisposed Then Return

        updating = True
        Try
            ' FlowLayoutPanel does not expand for vertical overflow beneath a
            ' clipped parent. Measure its children explicitly, then move the
            ' complete taskbar surface beneath the clipping region.
            Dim contentHeight As Integer = items.Padding.Vertical
            For Each item As Control In items.Controls
                If item.Visible Then contentHeight += item.Height + item.Margin.Vertical
            Next

            ' For example, content 600 tall in a clip 450 high gives extent 150. The offset is
            ' re-clamped so that shrinking the list never leaves a gap at the bottom.
            extent = Math.Max(0, contentHeight - clip.ClientSize.Height)
            offset = Math.Max(0, Math.Min(offset, extent))
            track.Visible = extent > 0

            ' Every item, visible or not, is stretched to the clip width minus the panel padding
            ' and its own horizontal margin.
            Dim itemWidth As Integer = Math.Max(1, clip.ClientSize.Width - items.Padding.Horizontal)
            For Each item As Control In items.Controls
                item.Width = Math.Max(1, itemWidth - item.Margin.Horizontal)
            Next
            ' The content is placed at -offset and made at least as tall as the clip, so its
            ' background covers the clip when the list is short.
            items.SetBounds(0, -offset, Math.Max(1, clip.ClientSize.Width), Math.Max(1, Math.Max(contentHeight, clip.ClientSize.Height)))
            track.Invalidate()
        Finally
            updating = False
        End Try
    End Sub

    Private Function Thumb() As Rectangle
        Dim height = Math.Max(1, track.ClientSize.Height)
        ' Thumb height is the visible share of the track, at least 24 and at most the track
        ' height. For example, with track 450 and extent 150: 450*450/600 = 337.5, which rounds to
        ' 338. Offset 75 then maps to 75*112/150 = 56.
        Dim thumbHeight = Math.Min(height, Math.Max(24, CInt(height * height / Math.Max(1, height + extent))))
        Dim travel = CInt(If(extent = 0, 0, offset * (height - thumbHeight) / extent))
        Return New Rectangle(1, travel, Math.Max(1, track.ClientSize.Width - 2), thumbHeight)
    End Function

    Private Sub PaintTrack(sender As Object, e As PaintEventArgs)
        If extent <= 0 Then Return
        Using brush As New SolidBrush(Color.FromArgb(140, 105, 174))
            e.Graphics.FillRectangle(brush, Thumb())
        End Using
    End Sub

    Private Sub TrackDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse extent <= 0 Then Return
        Dim thumb = Me.Thumb()
        dragging = True
        ' Grabbing the thumb keeps the grab point under the cursor. Clicking elsewhere on the
        ' track centres the thumb on the cursor, and the following call jumps there at once.
        dragAnchor = If(thumb.Contains(e.Location), e.Y - thumb.Top, thumb.Height \ 2)
        track.Capture = True
        TrackMove(sender, e)
    End Sub

    Private Sub TrackMove(sender As Object, e As MouseEventArgs)
        If Not dragging OrElse extent <= 0 Then Return
        Dim travel = Math.Max(1, track.ClientSize.Height - Thumb().Height)
        ' Pointer minus anchor, taken as a fraction of the free travel clamped to 0..1, then
        ' scaled by extent. For example, with travel 112, anchor 0 and y 56, the result is 0.5*150
        ' = 75.
        offset = CInt(Math.Max(0R, Math.Min(1R, (e.Y - dragAnchor) / travel)) * extent)
        RefreshLayout()
    End Sub

    Private Sub ScrollBy(delta As Integer)
        offset = Math.Max(0, Math.Min(extent, offset + delta))
        RefreshLayout()
    End Sub

    Private Sub WheelMoved(sender As Object, e As MouseEventArgs)
        ' A wheel event already marked handled is ignored, so one notch reaching several
        ' registered controls scrolls only once.
        Dim handled = TryCast(e, HandledMouseEventArgs)
        If handled IsNot Nothing Then
            If handled.Handled Then Return
            handled.Handled = True
        End If
        ' Each notch moves a fixed 105 pixels whatever the delta size; a positive delta (wheel up)
        ' scrolls toward the top.
        ScrollBy(-Math.Sign(e.Delta) * 105)
    End Sub

    Private Sub ItemEntered(sender As Object, e As EventArgs)
        Dim selected = TryCast(sender, Control)
        If selected Is Nothing Then Return
        ' An item focused above the view aligns its top with the view top, and one below the view
        ' aligns its bottom with the view bottom. An item that is already fully visible leaves the
        ' offset unchanged.
        If selected.Top < offset Then
            offset = selected.Top
        ElseIf selected.Bottom > offset + clip.ClientSize.Height Then
            offset = selected.Bottom - clip.ClientSize.Height
        End If
        RefreshLayout()
    End Sub
End Class
