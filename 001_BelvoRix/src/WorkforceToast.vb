''' <summary>
''' The private constructor leaves the class as a holder for the shared Show method only.
''' </summary>
Friend NotInheritable Class WorkforceToast
    Private Sub New()
    End Sub

    ' A small rounded toast that rises from the bottom edge of the owning
    ' form, holds for a moment, then slips back out of sight.  It is a
    ' passing acknowledgement layered over the page -- it asks nothing of the
    ' operator and cannot block the form, so it suits a quiet, confirmable
    ' save.
    Public Shared Sub Show(owner As Form, message As String)
        ' Nothing is shown for a missing, disposed or hidden owner, and the chime is skipped too
        ' because the return comes before it.
        If owner Is Nothing OrElse owner.IsDisposed OrElse Not owner.Visible Then
            Return
        End If

        Dim toast = New WorkforceSurface With {
            .Size = New Size(310, 64),
            .BackColor = Color.FromArgb(222, 245, 232),
            .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
        }
        Dim label = New Label With {
            .Dock = DockStyle.Fill,
            .Text = ChrW(&H2713) & "  " & message,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = UiKit.F(12, True),
            .ForeColor = Color.FromArgb(23, 104, 62),
            .BackColor = toast.BackColor
        }
        toast.Padding = New Padding(10)
        toast.Controls.Add(label)

        ' The toast keeps a 24-pixel margin from the right and bottom edges; for an 800 by 600
        ' client area, left is 800 - 310 - 24 = 466 and targetTop is 600 - 64 - 24 = 512.
        Dim left As Integer = Math.Max(0, owner.ClientSize.Width - toast.Width - 24)
        Dim targetTop As Integer = Math.Max(0, owner.ClientSize.Height - toast.Height - 24)
        ' It starts at the client height, just below the visible area, so the first ticks slide it
        ' upward.
        toast.Location = New Point(left, owner.ClientSize.Height)
        owner.Controls.Add(toast)
        toast.BringToFront()

        ' Rise into view, hold, then fall away.
        Dim timer = New Timer With {.Interval = 25}
        ' At 25 ms a tick, steps 1 to 10 rise for about a quarter second and steps 11 to 100 hold
        ' for about 2.25 seconds with no move. Steps 101 to 110 fall, and step 110 disposes the
        ' toast. At step 5 with height 600 and targetTop 512, Top is 512 + 88 * 5 / 10 = 556.
        Dim [step] As Integer = 0
        ' The timer is stopped and disposed whenever the toast is disposed, whether at step 110 or
        ' along with its owner, so ticks never touch a dead control.
        AddHandler toast.Disposed, Sub()
                                       timer.Stop()
                                       timer.Dispose()
                                   End Sub
        AddHandler timer.Tick, Sub()
                                   ' The client height is read again on every tick, so a resize
                                   ' mid-animation changes the travel while targetTop stays fixed.
                                   [step] += 1
                                   If [step] <= 10 Then
                                       ' Rise.
                                       toast.Top = targetTop + CInt((owner.ClientSize.Height - targetTop) * (10 - [step]) / 10)
                                   ElseIf [step] > 100 Then
                                       ' Fall away.
                                       toast.Top = targetTop + CInt((owner.ClientSize.Height - targetTop) * Math.Min(1, ([step] - 100) / 10))
                                       If [step] >= 110 Then
                                           toast.Dispose()
                                       End If
                                   End If
                               End Sub
        timer.Start()

        ' Any failure from the chime is swallowed so sound never stops the toast.
        Try : WorkforceChime.Play() : Catch : End Try
    End Sub
End Class
