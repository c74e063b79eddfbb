Imports System.ComponentModel

Partial Public NotInheritable Class TimesheetPage
    Inherits UserControl

    ''' <summary>
    ''' Builds a fresh set of cards and copies their sizes, colours, texts and tooltips onto the
    ''' cards already in the panel, then disposes the fresh ones, so existing controls are reused
    ''' instead of being replaced.
    ''' </summary>
    Private Sub RebuildCards(panel As FlowLayoutPanel)
        If panel.IsDisposed OrElse panel.Disposing OrElse rebuildingCards Then Return
        rebuildingCards = True
        panel.SuspendLayout()
        Try
            ' When there is no data, every card is disposed. Disposing a control removes it from
            ' its parent, so the loop ends. The cache is also cleared so the next call with data
            ' is never skipped.
            If rowsSource Is Nothing Then
                While panel.Controls.Count > 0
                    panel.Controls(0).Dispose()
                End While
                lastCardText = ""
                lastCardWidth = 0
                Return
            End If
            Dim columnCount = SummaryColumns(panel.ClientSize.Width)
            ' Each card gets an equal share of the width minus 8, which matches the 4-pixel margin
            ' on each side; for example, 900 pixels in 3 columns gives 300 - 8 = 292. The minimum
            ' is 1.
            Dim cardWidth = Math.Max(1, (panel.ClientSize.Width \ columnCount) - 8)
            Dim composeClock = Fingerprint(Nothing)
            ' Invariant culture keeps the fingerprint text the same under any regional settings,
            ' so it changes only when the data changes.
            Dim composeCard = composeClock & "|" & summaryLine.Text & "|" &
                If(benefitPreview Is Nothing, "", String.Join("|", benefitPreview.AsEnumerable().Select(Function(r) String.Join(";", r.ItemArray.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))))
            ' The rebuild is skipped only when the panel already holds seven cards and both the
            ' width and the fingerprint match the last build.
            If panel.Controls.Count = 7 AndAlso lastCardWidth = cardWidth AndAlso lastCardText = composeCard Then Return
            lastCardWidth = cardWidth
            lastCardText = composeCard
            Dim cards As New List(Of Panel)
            Dim total = rowsSource.Sum(Function(r) r.WorkPlusLeave)
            cards.Add(CompactCard("Total hours", total.ToString("0.##"), cardWidth))
            cards.Add(CompactCard("Actual duty", rowsSource.Sum(Function(r) r.WorkedHours).ToString("0.##"), cardWidth))
            Dim calculatedPotentialOt As Decimal
            ' With no currentInfo there is nothing to split, so possible OT stays at zero.
            If currentInfo IsNot Nothing Then
                calculatedPotentialOt = PayrollReview.SplitTable(currentInfo, rowsSource).AsEnumerable().Sum(Function(r) CDec(r("Potential OT")))
            End If
            cards.Add(CompactCard("Possible OT", calculatedPotentialOt.ToString("0.##") & " h", cardWidth))
            For Each card In cards.Take(3)
                card.Height = SummaryCardHeight
            Next
            For Each benefit In BenefitColumns
                Dim hours As Decimal
                Select Case benefit
                    Case "Vacation" : hours = rowsSource.Sum(Function(r) r.Vacation)
                    Case "Holiday" : hours = rowsSource.Sum(Function(r) r.Holiday)
                    Case "Sick" : hours = rowsSource.Sum(Function(r) r.Sick)
                    Case "Personal" : hours = rowsSource.Sum(Function(r) r.Personal)
                    ' A benefit column name that is not listed above gets a card showing zero
                    ' hours.
                    Case Else : hours = 0D
                End Select
                cards.Add(BenefitCard(benefit, cardWidth, hours))
            Next
            For index = 0 To cards.Count - 1
                Dim card = cards(index)
                card.Margin = New Padding(4)
                ' A card past the end of the existing controls is added itself and kept, so it is
                ' not disposed.
                If index >= panel.Controls.Count Then
                    panel.Controls.Add(card)
                    Continue For
                End If
                Dim existing As Control = panel.Controls(index)
                existing.Size = card.Size
                existing.BackColor = card.BackColor
                benefitTips.SetToolTip(existing, benefitTips.GetToolTip(card))
                ' Children are matched by position, so each existing card must have the same child
                ' layout as the card built for its slot.
                For child = 0 To card.Controls.Count - 1
                    Dim newChild = card.Controls(child)
                    Dim oldChild = existing.Controls(child)
                    oldChild.Text = newChild.Text
                    oldChild.Bounds = newChild.Bounds
                    oldChild.ForeColor = newChild.ForeColor
                    benefitTips.SetToolTip(oldChild, benefitTips.GetToolTip(newChild))
                Next
                ' Tooltips are removed from the temporary card and its children before it is
                ' disposed, so the shared ToolTip holds no entries for disposed controls.
                For Each cardChild As Control In card.Controls
                    benefitTips.SetToolTip(cardChild, Nothing)
                Next
                benefitTips.SetToolTip(card, Nothing)
                card.Dispose()
            Next
        Finally
            ' Runs on every exit path, including the early Returns, so layout always resumes and
            ' the guard flag is always reset.
            panel.ResumeLayout(True)
            rebuildingCards = False
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the summary line, marks grid rows with tooltips and error text, then updates the
    ''' benefit preview, the cards, the entry sequence, the row locks and the titles, and finally
    ''' queues an autosave.
    ''' </summary>
    Private Sub RefreshTotals()
        If rowsSource Is Nothing OrElse refreshing Then Return
        Dim worked = rowsSource.Sum(Function(r) r.WorkedHours)
        Dim paid = rowsSource.Sum(Function(r) r.WorkPlusLeave)
        Dim scheduled = scheduledFirst + scheduledSecond
        ' Only WorkedHours from rows with OTLogged set are counted here; leave hours on those rows
        ' are left out.
        Dim otFlagged = rowsSource.Where(Function(r) r.OTLogged).Sum(Function(r) r.WorkedHours)
        Dim potentialOt As Decimal
        If currentInfo IsNot Nothing Then
            ' The current scheduled amounts are written back first so that SplitTable, and
            ' RebuildCards later on, calculate overtime from up-to-date values.
            currentInfo("ScheduledFirst") = scheduledFirst
            currentInfo("ScheduledSecond") = scheduledSecond
            potentialOt = PayrollReview.SplitTable(currentInfo, rowsSource).AsEnumerable().Sum(Function(r) CDec(r("Potential OT")))
        End If
        summaryLine.Text = $"Worked + leave {paid:0.##}h  |  Actual duty {worked:0.##}h  |  Scheduled {scheduled:0.##}h  |  Potential OT {potentialOt:0.##}h (review only)  |  OT-flagged {otFlagged:0.##}h"
        Dim otherBenefitHours = rowsSource.Sum(Function(r) r.Comp + r.Bereavement + r.Corps + r.OtherHours)
        ' The extra segment appears only when Comp, Bereavement, Corps and Other add up to
        ' something other than zero.
        If otherBenefitHours <> 0D Then summaryLine.Text &= $"  |  Other recorded benefits {otherBenefitHours:0.##}h (included; see HR)"
        For Each grid In AllGrids()
            For Each row As DataGridViewRow In grid.Rows
                Dim entry = TryCast(row.DataBoundItem, TimeEntryRecord)
                If entry Is Nothing Then Continue For
                Dim retainedBenefitHours = entry.Comp + entry.Bereavement + entry.Corps + entry.OtherHours
                row.Cells("OtherEntryHours").ToolTipText = "Other hours require an explanation. Start with Bereavement: to classify bereavement hours."
                ' Error text is set here only when the explanation is missing; nothing in this
                ' loop clears it.
                If entry.OtherExplanationMissing Then row.ErrorText = "Other hours require an explanation before approval or printing."
                row.Cells("WorkedHours").ToolTipText = If(retainedBenefitHours = 0D, "", $"Includes retained benefit hours: Comp {entry.Comp:0.##}, Bereavement {entry.Bereavement:0.##}, Corps {entry.Corps:0.##}, Other {entry.OtherHours:0.##}. See HR or printed record.")
            Next
        Next
        ' The preview must be refreshed before the cards are rebuilt, because its contents are
        ' part of the card fingerprint.
        RefreshBenefitPreview()
        If cardStrip IsNot Nothing Then RebuildCards(cardStrip)
        Dim wasWaiting = waitingForFirst
        UpdateEntrySequence()
        ' Row locks are reapplied only if UpdateEntrySequence changed waitingForFirst.
        If wasWaiting <> waitingForFirst Then ApplyRowLocks()
        If topTitle IsNot Nothing AndAlso bottomTitle IsNot Nothing AndAlso currentInfo IsNot Nothing Then UpdateSectionTitles()
        ' The autosave is queued last so it sees all of the state updated above.
        QueueAutoSave()
    End Sub

    Private Sub ApplyColumnView()
        ' Pending cell edits are committed first; if that fails, the view stays as it is.
        If Not EndAllEdits() Then Return
        Dim mode = CStr(viewBox.SelectedItem)
        For Each grid In AllGrids()
            For Each column As DataGridViewColumn In grid.Columns
                ' These four columns are always shown, whatever the view. The "source" columns are
                ' shown only in the "Source / audit" view; for example, In1 is hidden under "All
                ' entries" but shown under "Source / audit".
                Dim required = {"DateLabel", "IsOff", "WorkedHours", "Reason"}.Contains(column.Name)
                Dim source = {"ManualTotal", "SourceTotal", "LegacyExtra", "In1", "Out1", "In2", "Out2", "WorkPlusLeave"}.Contains(column.Name)
                ' An unrecognised mode leaves only the required columns visible.
                column.Visible = required OrElse
                    (mode = "All entries" AndAlso Not source) OrElse
                    (mode = "Punches only" AndAlso (ClockColumns.Contains(column.Name) OrElse {"ScheduledShift", "ActualShiftHours", "OTTotal"}.Contains(column.Name))) OrElse
                    (mode = "Leave only" AndAlso HourColumns.Contains(column.Name)) OrElse
                    (mode = "Source / audit" AndAlso source)
            Next
        Next
        ' Section sizes are recalculated because changing column visibility changes the width the
        ' grids need.
        FitSections()
    End Sub

    Private Sub EditDay(sender As Object, e As EventArgs)
        Dim grid = TryCast(sender, DataGridView)
        ' When the sender is not a grid, such as a button or menu item, the active grid is used
        ' instead.
        If grid Is Nothing Then grid = ActiveGrid()
        ' Read-only grids and rows are left alone, and nothing opens unless pending edits commit
        ' first.
        If grid Is Nothing OrElse grid.ReadOnly OrElse grid.CurrentRow Is Nothing OrElse grid.CurrentRow.ReadOnly OrElse Not EndAllEdits() Then Return
        Dim row = TryCast(grid.CurrentRow.DataBoundItem, TimeEntryRecord)
        If row Is Nothing Then Return
        Using editor As New EditorDialog("Daily entry • " & row.DateLabel)
            Dim schedule = editor.TextField("Published schedule", If(row.ScheduledShift = "", "No shift published", row.ScheduledShift))
            schedule.ReadOnly = True
            ' The default value is ActualShiftHours if one is stored. Otherwise a new-format row
            ' starts at 0 and an old-format row starts at its WorkedHours; for example, an old row
            ' with 8 worked hours opens at 8.
            Dim actual = editor.NumberField("Actual shift hours (exclude OT; old total requires review)", If(row.ActualShiftHours, If(row.NewWorkFormat, 0D, row.WorkedHours)), False)
            Dim otStart = editor.TextField("OT Start (HHmm)", row.OTStart)
            Dim otEnd = editor.TextField("OT End (HHmm)", row.OTEnd)
            Dim off = editor.CheckField("Off shift", row.IsOff)
            ' Disables the actual-hours and OT fields while "Off shift" is ticked. It is run once
            ' straight away to match the starting checkbox state.
            Dim offChanged As Action = Sub()
                                           actual.Enabled = Not off.Checked
                                           otStart.Enabled = Not off.Checked
                                           otEnd.Enabled = Not off.Checked
                                       End Sub
            AddHandler off.CheckedChanged, Sub() offChanged()
            offChanged()
            Dim reason = editor.TextField("Explanation / notes", row.Reason)
            Dim vacation = editor.NumberField("Vacation", row.Vacation, False)
            Dim holiday = editor.NumberField("Holiday", row.Holiday, False)
            Dim sick = editor.NumberField("Sick", row.Sick, False)
            Dim personal = editor.NumberField("Personal", row.Personal, False)
            Dim military = editor.NumberField("Military leave", row.MilitaryLeave, False)
            Dim otherHours = editor.NumberField("Other hours (explanation required)", row.OtherEntryHours, False)
            For Each benefit In {actual, vacation, holiday, sick, personal, military, otherHours}
                ' The limit is 24 hours, raised to the current value if that is higher, so a
                ' stored value above 24 still fits in the field.
                benefit.Maximum = Math.Max(24D, benefit.Value)
            Next
            ' All fields are written back, even ones disabled by "Off shift", so a disabled field
            ' still saves whatever value it holds.
            editor.Submit(Sub()
                              row.ActualShiftHours = actual.Value
                              row.OTStart = otStart.Text.Trim()
                              row.OTEnd = otEnd.Text.Trim()
                              row.IsOff = off.Checked
                              row.Reason = reason.Text.Trim()
                              row.Vacation = vacation.Value
                              row.Holiday = holiday.Value
                              row.Sick = sick.Value
                              row.Personal = personal.Value
                              row.MilitaryLeave = military.Value
                              row.OtherEntryHours = otherHours.Value
                          End Sub, "Apply changes")
            If editor.ShowDialog(Me) = DialogResult.OK Then
                ' After the changes are applied, the rows are rebound and relocked, and the row is
                ' computed as a cell edit computes it, which refreshes the totals and queues an
                ' autosave.
                ResetSectionBindings()
                ApplyRowLocks()
                UpdateTotal(grid, New DataGridViewCellEventArgs(grid.Columns("Reason").Index, grid.CurrentRow.Index))
            End If
        End Using
    End Sub

    Private Sub ViewPlan(sender As Object, e As EventArgs)
        ' Nothing happens without a loaded period and a nonzero employee id.
        If currentInfo Is Nothing OrElse EmployeeId() = 0 Then Return
        Try
            ' Both period dates must be stored exactly as yyyy-MM-dd. A parse failure, like any
            ' failure loading shifts, ends up in the message box in the Catch block.
            Dim first = Date.ParseExact(CStr(currentInfo("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            Dim last = Date.ParseExact(CStr(currentInfo("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            Dim source = WorkforceStore.Shifts(session, EmployeeId(), first, last, True)
            Dim table As New DataTable
            For Each column In {"Start", "End", "Assignment", "Status", "Notes"}
                table.Columns.Add(column)
            Next
            For Each item As DataRow In source.Rows
                ' Start and end stamps are shown as month/day plus 24-hour time, such as "03/14
                ' 0730"; the other columns are copied as they are.
                table.Rows.Add(WorkforceStore.ParseStamp(item("StartAt")).ToString("MM/dd HHmm"), WorkforceStore.ParseStamp(item("EndAt")).ToString("MM/dd HHmm"), item("Label"), item("Status"), item("Notes"))
            Next
            Using form As New WorkforceForm With {.Text = "Schedule reference", .Size = New Size(850, 520), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
                Dim grid = UiKit.Table()
                UiKit.ConfigureAutoTable(grid, table)
                form.Controls.Add(grid)
                form.Controls.Add(UiKit.FullHeading("Scheduled assignments", "Planned shifts only • not actual time punches"))
                form.ShowDialog(Me)
            End Using
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs advisory checks on a copy of each entry and shows the findings in a read-only dialog;
    ''' nothing is approved or saved.
    ''' </summary>
    Private Sub ReviewEntries(sender As Object, e As EventArgs)
        If rowsSource Is Nothing OrElse Not EndAllEdits() Then Return
        Dim findings As New DataTable
        findings.Columns.Add("Date")
        findings.Columns.Add("Review item")
        For Each entry In rowsSource
            Try
                ' TimeMath.Compute is given a new record built from the entry's fields, so the row
                ' bound to the grid is not passed to it.
                Dim computed = TimeMath.Compute(New TimeEntryRecord With {.In1 = entry.In1, .Out1 = entry.Out1, .In2 = entry.In2, .Out2 = entry.Out2,
                    .ManualTotal = entry.ManualTotal, .SourceTotal = entry.SourceTotal, .ActualShiftHours = entry.ActualShiftHours, .OTStart = entry.OTStart,
                    .OTEnd = entry.OTEnd, .MilitaryLeave = entry.MilitaryLeave, .IsOff = entry.IsOff, .WorkedHours = entry.WorkedHours,
                    .Vacation = entry.Vacation, .Holiday = entry.Holiday, .Sick = entry.Sick, .Personal = entry.Personal,
                    .Comp = entry.Comp, .Corps = entry.Corps, .Bereavement = entry.Bereavement, .OtherHours = entry.OtherHours}, False)
                ' Coded hours are the computed work plus leave (WorkPlusLeave minus WorkedHours).
                ' For example, 9 computed hours with WorkedHours 8 and WorkPlusLeave 24 gives 9 +
                ' 24 - 8 = 25, which is flagged.
                If computed + entry.WorkPlusLeave - entry.WorkedHours > 24 Then findings.Rows.Add(entry.DateLabel, "More than 24 coded hours; verify entry")
                If Not entry.NewWorkFormat AndAlso entry.ManualTotal.HasValue Then findings.Rows.Add(entry.DateLabel, "Manual work override is active")
                If entry.IsOff AndAlso computed > 0D Then findings.Rows.Add(entry.DateLabel, "Call-in work recorded on a scheduled rest day; review hours")
                If entry.OTLogged Then findings.Rows.Add(entry.DateLabel, "Overtime flagged; verify approval")
            Catch ex As ArgumentException
                findings.Rows.Add(entry.DateLabel, ex.Message)
            End Try
        Next
        ' A placeholder row keeps the dialog from opening on an empty grid.
        If findings.Rows.Count = 0 Then findings.Rows.Add("—", "No review flags found by these checks.")
        Using form As New WorkforceForm With {.Text = "Timesheet review • advisory checks", .Size = New Size(850, 520), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
            Dim grid = UiKit.Table()
            UiKit.ConfigureAutoTable(grid, findings)
            form.Controls.Add(grid)
            form.Controls.Add(UiKit.FullHeading("Review entries", "Advisory checks only • review does not approve or save a timesheet"))
            form.ShowDialog(Me)
        End Using
    End Sub
End Class
