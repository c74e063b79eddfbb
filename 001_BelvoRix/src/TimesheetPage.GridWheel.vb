Imports System.Drawing.Drawing2D

Partial Public NotInheritable Class TimesheetPage
    Inherits UserControl


#Region "Grid builder"
    ''' <summary>
    ''' Routes wheel scrolling from a timesheet grid to the shared outer scroller, so all sections
    ''' scroll as one page. It also records this grid as lastGrid, and opens the day editor on a
    ''' double-click in the date column.
    ''' </summary>
    Private Sub WireGridWheel(section As DataGridView)
        AddHandler section.MouseWheel, Sub(sender As Object, args As System.Windows.Forms.MouseEventArgs)
                                           ' With no outer scroller there is nothing to move, and
                                           ' the grid keeps its own default wheel behaviour.
                                           If sectionScroller Is Nothing Then
                                               Exit Sub
                                           End If
                                           Dim handledArgs = TryCast(args, System.Windows.Forms.HandledMouseEventArgs)

                                           ' Marking the event handled stops the grid from also
                                           ' scrolling its own rows, so only the outer panel
                                           ' moves.
                                           If handledArgs IsNot Nothing Then
                                               handledArgs.Handled = True
                                           End If
                                           Dim currentScroll = sectionScroller.AutoScrollPosition
                                           Dim wheelLines As Integer = System.Windows.Forms.SystemInformation.MouseWheelScrollLines

                                           ' A zero lines-per-notch setting means the wheel should
                                           ' not scroll. The event is already marked handled, so
                                           ' nothing moves at all.
                                           If wheelLines = 0 Then
                                               Exit Sub
                                           End If
                                           ' A negative setting scrolls by the scroller's visible
                                           ' height. Otherwise each line is one grid row, for
                                           ' example 3 lines x 22 px rows = 66 px per notch.
                                           Dim pixels As Integer = If(wheelLines < 0, sectionScroller.ClientSize.Height, Math.Max(1, wheelLines) * section.RowTemplate.Height)

                                           ' Delta is 120 per notch, positive when the wheel turns
                                           ' away from the user. One notch with 66 px per notch
                                           ' gives 66, and -120 gives -66.
                                           Dim delta As Integer = CInt(args.Delta / 120.0R * pixels)
                                           ' AutoScrollPosition reads back negative but is set
                                           ' with positive values, hence the sign flips. Scrolled
                                           ' 100 px and wheeled down by -66 gives Math.Max(0, 100
                                           ' + 66) = 166. The clamp stops it going above the top.
                                           sectionScroller.AutoScrollPosition = New Point(-currentScroll.X, Math.Max(0, -currentScroll.Y - delta))
                                       End Sub

        ' lastGrid is set both on focus entry and on a cell press, so it follows whichever grid
        ' the user last touched.
        AddHandler section.Enter, Sub(sender As Object, args As EventArgs)
                                      lastGrid = section
                                  End Sub

        AddHandler section.CellMouseDown, Sub(sender As Object, args As DataGridViewCellMouseEventArgs)
                                              lastGrid = section
                                          End Sub

        AddHandler section.CellDoubleClick, Sub(sender As Object, args As DataGridViewCellEventArgs)
                                                ' Header cells report index -1 and are ignored. Only
                                                ' the "DateLabel" column opens the editor, with this
                                                ' grid passed as the sender.
                                                If args.RowIndex >= 0 AndAlso args.ColumnIndex >= 0 AndAlso section.Columns(args.ColumnIndex).Name = "DateLabel" Then
                                                    EditDay(section, EventArgs.Empty)
                                                End If
                                            End Sub
    End Sub
#End Region


End Class
