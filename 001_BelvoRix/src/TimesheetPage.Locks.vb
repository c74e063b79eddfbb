Imports System.Windows.Forms

Partial Public NotInheritable Class TimesheetPage
    Inherits UserControl

    Private Sub UpdateEntrySequence()
        If topGrid IsNot Nothing AndAlso bottomGrid IsNot Nothing Then
            ' Editing needs a loaded sheet, the EditTime permission and a Draft or Rejected
            ' status.
            Dim canEdit As Boolean = currentInfo IsNot Nothing AndAlso Access.Can(session, "EditTime") AndAlso (currentStatus = "Draft" OrElse currentStatus = "Rejected")
            ' Unlike canEdit this ignores permission, so the bottom section can show as waiting
            ' even for read-only viewers while section 1 still has remaining dates and the split
            ' date is not yet approved.
            waitingForFirst = currentInfo IsNot Nothing AndAlso (currentStatus = "Draft" OrElse currentStatus = "Rejected") AndAlso Not SectionApproval.Locked(approvedThrough, SplitDate()) AndAlso FirstSectionRemaining() > 0
            Dim locked As Boolean = Not canEdit OrElse waitingForFirst
            ' Compared first so the repeated calls from ApplyRowLocks do not reassign an unchanged
            ' ReadOnly value.
            If bottomGrid.ReadOnly <> locked Then
                bottomGrid.ReadOnly = locked
            End If
            If secondCard IsNot Nothing Then
                secondCard.BackColor = If(waitingForFirst, Color.FromArgb(239, 241, 245), Color.White)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads waitingForFirst, so UpdateEntrySequence must run first or the remaining-dates text and
    ''' unlock hint will reflect stale state.
    ''' </summary>
    Private Sub UpdateSectionTitles()
        If currentInfo Is Nothing Then
            topTitle.Text = "Top biweekly section"
            bottomTitle.Text = "Bottom biweekly section"
            Return
        End If
        Dim startDay As Date = Date.ParseExact(CStr(currentInfo("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim splitDay As Date = SplitDate()
        Dim endDay As Date = Date.ParseExact(CStr(currentInfo("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim [single] As Boolean = BiweeklyPeriods.IsSingle(currentInfo)
        ' Produces a two-line title, for example "Biweekly 1  •  range" followed by the section
        ' summary, with "  •  3 date(s) remaining" added while waiting.
        topTitle.Text = String.Format("{0}  •  {1:MM/dd/yy} - {2:MM/dd/yy}", If([single], "Legacy week 1", "Biweekly 1"), startDay, splitDay) & Environment.NewLine & SectionSummary(topRows, splitDay) & If(waitingForFirst, String.Format("  •  {0} date(s) remaining", FirstSectionRemaining()), "")
        ' While waiting, the bottom title shows the unlock hint and remaining count in place of
        ' its summary.
        bottomTitle.Text = String.Format("{0}  •  {1:MM/dd/yy} - {2:MM/dd/yy}", If([single], "Legacy week 2", "Biweekly 2"), splitDay.AddDays(1), endDay) & Environment.NewLine & If(waitingForFirst, "Complete section 1 to unlock entry  •  " & String.Format("{0} date(s) remaining", FirstSectionRemaining()), SectionSummary(bottomRows, endDay))
        If secondCard IsNot Nothing Then
            ' Hides the second card when the bottom section has no rows, as when the split falls
            ' at the period end.
            secondCard.Visible = bottomRows IsNot Nothing AndAlso bottomRows.Count > 0
        End If
    End Sub

    Private Function SectionSummary(records As IEnumerable(Of TimeEntryRecord), last As Date) As String
        If records Is Nothing Then
            Return ""
        End If
        ' Precedence runs from approved through the section's last date, or an approved status, to
        ' Submitted, then to open or read-only depending on EditTime.
        Dim state As String = If(IsApprovedOn(last), "Approved / locked", If(currentStatus = "Submitted", "Awaiting review", If(Access.Can(session, "EditTime"), "Open for entries", "Read only")))
        ' Sums both hour figures over the given rows; an empty section shows 0h for each.
        Return String.Format("{0}  •  Worked + leave {1:0.##}h  •  Actual duty {2:0.##}h", state, records.Sum(Function(x) x.WorkPlusLeave), records.Sum(Function(x) x.WorkedHours))
    End Function

    Private Sub RefreshPublishedHours()
        ' Schedule hours are refreshed only on sheets the user can still edit, so submitted or
        ' approved sheets keep the hours they were saved with.
        If currentInfo IsNot Nothing AndAlso Access.Can(session, "EditTime") AndAlso New String() {"Draft", "Rejected"}.Contains(currentStatus) Then
            Dim startDay As Date = Date.ParseExact(CStr(currentInfo("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            Dim endExclusive As Date = Date.ParseExact(CStr(currentInfo("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture).AddDays(1)
            ' The split point is clamped to the exclusive end: with SplitDays 7 on a 14-day period
            ' the first section covers days 1 to 7, but SplitDays 20 gives splitAt = endExclusive
            ' and an empty second range.
            Dim splitAt As Date = If(Date.Compare(startDay.AddDays(CInt(currentInfo("SplitDays"))), endExclusive) > 0, endExclusive, startDay.AddDays(CInt(currentInfo("SplitDays"))))
            ' Once any approval date is recorded, the first-section hours are left as they are.
            If approvedThrough = "" Then
                Dim firstHours As Decimal? = WorkforceStore.PublishedHoursIfAvailable(session, EmployeeId(), startDay, splitAt)
                If firstHours.HasValue Then
                    scheduledFirst = firstHours.Value
                End If
            End If
            ' The second range is fetched only when it is non-empty and its last day is not yet
            ' approved.
            If Date.Compare(splitAt, endExclusive) < 0 AndAlso Not SectionApproval.Locked(approvedThrough, endExclusive.AddDays(-1)) Then
                Dim secondHours As Decimal? = WorkforceStore.PublishedHoursIfAvailable(session, EmployeeId(), splitAt, endExclusive)
                If secondHours.HasValue Then
                    scheduledSecond = secondHours.Value
                End If
            End If
        End If
    End Sub

    Private Sub ApplyRowLocks()
        ' Runs first so grid.ReadOnly and waitingForFirst are current before row-level locks are
        ' derived from them.
        UpdateEntrySequence()
        For Each grid As DataGridView In AllGrids()
            If grid IsNot Nothing AndAlso grid.Rows IsNot Nothing Then
                For Each row As DataGridViewRow In grid.Rows
                    Dim record As TimeEntryRecord = TryCast(row.DataBoundItem, TimeEntryRecord)
                    If record IsNot Nothing Then
                        ' A row is locked when its grid is read-only or its own date falls inside
                        ' the approved range.
                        Dim rowLocked As Boolean = grid.ReadOnly OrElse SectionApproval.Locked(approvedThrough, record.WorkDate)
                        If row.ReadOnly <> rowLocked Then
                            row.ReadOnly = rowLocked
                        End If
                        Dim waiting As Boolean = grid Is bottomGrid AndAlso waitingForFirst
                        ' Rows are also shaded, though not locked, whenever the sheet is in any
                        ' status other than Draft or Rejected.
                        Dim shaded As Boolean = rowLocked OrElse waiting OrElse (currentStatus <> "Draft" AndAlso currentStatus <> "Rejected")
                        For Each cell As DataGridViewCell In row.Cells
                            ' Per-cell styles take precedence over the row DefaultCellStyle set in
                            ' ShadeRows, so lock shading wins; Color.Empty falls back to the row's
                            ' colours.
                            cell.Style.BackColor = If(shaded, If(row.Index Mod 2 = 0, Color.FromArgb(231, 233, 238), Color.FromArgb(218, 221, 229)), Color.Empty)
                            cell.Style.ForeColor = If(shaded, Color.FromArgb(90, 94, 106), Color.Empty)
                            cell.Style.SelectionBackColor = If(shaded, Color.FromArgb(205, 209, 217), Color.Empty)
                            cell.Style.SelectionForeColor = If(shaded, Color.FromArgb(70, 74, 86), Color.Empty)
                        Next
                        ' Runs after the section shading so the off-day colouring of the punch
                        ' cell is applied on top of it when the section is not shaded.
                        ApplyPunchLocks(row, record, shaded)
                        ' The waiting message takes priority over the read-only message.
                        row.Cells("DateLabel").ToolTipText = If(waiting, "Complete section 1 before editing this date.", If(shaded, LockTip(record.WorkDate), ""))
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' True when the day lies inside the approved sections or the whole sheet has an approved
    ''' status; the section summary and the read-only tooltips share it.
    ''' </summary>
    Private Function IsApprovedOn(day As Date) As Boolean
        Return SectionApproval.Locked(approvedThrough, day) OrElse New String() {"SupervisorApproved", "CommandApproved", "PayrollApproved"}.Contains(currentStatus)
    End Function

    Private Function LockTip(day As Date) As String
        Return If(IsApprovedOn(day), "Approved section - read only", If(currentStatus = "Submitted", "Awaiting review - read only", "Read only"))
    End Function

    Private Sub ApplyPunchLocks(row As DataGridViewRow, rec As TimeEntryRecord, sectionLocked As Boolean)
        Dim grid As DataGridView = row.DataGridView
        For Each columnName As String In New String() {"ActualShiftHours"}
            Dim cell As DataGridViewCell = row.Cells(columnName)
            ' Cell-level ReadOnly is changed only while the grid and row are editable, so cells in
            ' locked rows are left as the row lock set them.
            If grid IsNot Nothing AndAlso Not grid.ReadOnly AndAlso Not row.ReadOnly AndAlso cell.ReadOnly <> rec.IsOff Then
                cell.ReadOnly = rec.IsOff
            End If
            ' Off-day colours are skipped on shaded rows so they do not override the section
            ' shading.
            If Not sectionLocked Then
                cell.Style.BackColor = If(rec.IsOff, Color.FromArgb(220, 223, 229), Color.Empty)
                cell.Style.ForeColor = If(rec.IsOff, Color.FromArgb(100, 105, 115), Color.Empty)
                cell.Style.SelectionBackColor = If(rec.IsOff, Color.FromArgb(205, 209, 217), Color.Empty)
                cell.Style.SelectionForeColor = If(rec.IsOff, Color.FromArgb(75, 80, 90), Color.Empty)
            End If
            ' Tooltip precedence runs from waiting, to locked, to the off-day hint that points
            ' call-in work to the OT columns.
            cell.ToolTipText = If(grid Is bottomGrid AndAlso waitingForFirst, "Complete section 1 before editing this date.", If(sectionLocked, LockTip(rec.WorkDate), If(rec.IsOff, "OFF day - enter call-in work using OT Start / OT End.", "")))
        Next
    End Sub

    Private Sub GuardPunchEdit(sender As Object, e As DataGridViewCellCancelEventArgs)
        Dim grid As DataGridView = TryCast(sender, DataGridView)
        If grid IsNot Nothing AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            Dim row As DataGridViewRow = grid.Rows(e.RowIndex)
            Dim record As TimeEntryRecord = TryCast(row.DataBoundItem, TimeEntryRecord)
            If record IsNot Nothing Then
                Dim columnName As String = grid.Columns(e.ColumnIndex).Name
                ' Re-checks the approval date directly, so an edit is refused even if the ReadOnly
                ' flags were not refreshed after approvedThrough changed.
                If row.ReadOnly OrElse grid.ReadOnly OrElse SectionApproval.Locked(approvedThrough, record.WorkDate) Then
                    e.Cancel = True
                    Return
                End If
                ' On off days only ActualShiftHours is refused; other columns remain editable.
                If record.IsOff AndAlso columnName = "ActualShiftHours" Then
                    e.Cancel = True
                End If
            End If
        End If
    End Sub

    Private Sub PaintLockedCheckbox(sender As Object, e As DataGridViewCellPaintingEventArgs)
        Dim grid As DataGridView = TryCast(sender, DataGridView)
        If grid IsNot Nothing AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            Dim cell As DataGridViewCell = grid.Rows(e.RowIndex).Cells(e.ColumnIndex)
            If TypeOf cell Is DataGridViewCheckBoxCell Then
                ' Only checkbox cells that are read-only at grid, row or cell level are
                ' custom-painted; editable ones use the default drawing.
                If grid.ReadOnly OrElse cell.ReadOnly OrElse cell.OwningRow.ReadOnly Then
                    Dim record As TimeEntryRecord = TryCast(cell.OwningRow.DataBoundItem, TimeEntryRecord)
                    If record IsNot Nothing Then
                        ' The IsOff column shows record.IsOff and every other checkbox column
                        ' shows record.OTLogged.
                        Dim isChecked As Boolean = If(grid.Columns(e.ColumnIndex).Name = "IsOff", record.IsOff, record.OTLogged)
                        ' Paints background and borders but not the default check glyph, which is
                        ' replaced below.
                        e.Paint(e.ClipBounds, e.PaintParts And Not DataGridViewPaintParts.ContentForeground)
                        ' Box size is capped at 14 px with a 2 px margin: a 40×20 cell gives
                        ' min(14, 36, 16) = 14 and is centred at offsets (40-14)\2 = 13 and
                        ' (20-14)\2 = 3.
                        Dim size As Integer = Math.Min(14, Math.Min(e.CellBounds.Width - 4, e.CellBounds.Height - 4))
                        If size > 0 Then
                            Dim box As New Rectangle(e.CellBounds.Left + (e.CellBounds.Width - size) \ 2, e.CellBounds.Top + (e.CellBounds.Height - size) \ 2, size, size)
                            Dim state As ButtonState = ButtonState.Inactive Or If(isChecked, ButtonState.Checked, ButtonState.Normal)
                            ControlPaint.DrawCheckBox(e.Graphics, box, state)
                        End If
                        ' Marked handled even when the cell was too small for a box, so the
                        ' default glyph never appears on locked cells.
                        e.Handled = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Row colour precedence is off day, then OT logged, then alternating stripe; cell styles from
    ''' ApplyRowLocks still override these defaults.
    ''' </summary>
    Private Sub ShadeRows(sender As Object, e As DataGridViewRowPrePaintEventArgs)
        Dim grid As DataGridView = TryCast(sender, DataGridView)
        If grid IsNot Nothing AndAlso e.RowIndex >= 0 AndAlso e.RowIndex < grid.Rows.Count Then
            Dim record As TimeEntryRecord = TryCast(grid.Rows(e.RowIndex).DataBoundItem, TimeEntryRecord)
            If record IsNot Nothing Then
                If record.IsOff Then
                    grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.FromArgb(245, 247, 249)
                    Return
                End If
                If record.OTLogged Then
                    grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.FromArgb(241, 249, 240)
                    Return
                End If
                grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = If(e.RowIndex Mod 2 = 0, Color.White, UiKit.TableStripe)
            End If
        End If
    End Sub

    Private Sub RefreshClicked(sender As Object, e As EventArgs)
        ' Reloads directly when pending edits saved; otherwise the user must confirm losing them.
        If SavePendingOnLeave() Then
            Reload()
            Return
        End If
        ' The default button is Cancel, so pressing Enter keeps the unsaved edits.
        If MessageBox.Show("Some changes could not be saved. Reloading will discard only the unsaved edits. Reload anyway?", "Unsaved timesheet changes", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.OK Then
            For Each grid As DataGridView In AllGrids()
                ' Abandons any cell still in edit mode so its value is not committed during the
                ' reload.
                grid.CancelEdit()
            Next
            Reload()
        End If
    End Sub

    Private Sub SwitchSelection()
        If Not refreshing Then
            ' On a successful save the new combo selection is loaded.
            If SavePendingOnLeave() Then
                Reload()
                Return
            End If
            refreshing = True
            Try
                ' If saving failed, the combos go back to the sheet still shown, under the
                ' refreshing flag so the revert does not re-enter this method.
                If loadedEmployee <> 0L Then
                    employee.SelectedValue = loadedEmployee
                End If
                If loadedPeriod <> 0L Then
                    period.SelectedValue = loadedPeriod
                End If
            Finally
                refreshing = False
            End Try
        End If
    End Sub

    Friend Function CanRefreshFromNetwork() As Boolean
        If refreshing OrElse saving Then
            Return False
        End If
        ' An open or dirty cell edit blocks the refresh so typing is not lost.
        If AllGrids().Any(Function(g) g.IsCurrentCellInEditMode OrElse g.IsCurrentCellDirty) Then
            Return False
        End If
        ' With no rows or no saved snapshot there is nothing to protect; otherwise the rows must
        ' match their last saved fingerprint.
        Return rowsSource Is Nothing OrElse savedFingerprint = "" OrElse Fingerprint(Nothing) = savedFingerprint
    End Function

    Friend Sub RefreshSharedChanges()
        If CanRefreshFromNetwork() Then
            ' With no sheet loaded a full workspace rebuild is done without remembering a place.
            If currentInfo Is Nothing OrElse loadedEmployee = 0L OrElse loadedPeriod = 0L Then
                ResumeWorkspace()
                Return
            End If
            Dim latest As DataRow = StoreTime.SheetInfo(session, loadedEmployee, loadedPeriod)
            ' A different sheet, a new revision, or any changed column in the sheet info row
            ' triggers a full reload that keeps the user's place.
            If CLng(latest("SheetId")) <> currentSheet OrElse CInt(latest("Revision")) <> currentRevision OrElse latest.Table.Columns.Cast(Of DataColumn)().Any(Function(column) Not Equals(latest(column.ColumnName), currentInfo(column.ColumnName))) Then
                RememberWorkspace()
                ResumeWorkspace()
                Return
            End If
            Dim issues As New List(Of String)()
            ' Approved leave is synced into the sheet; problems are collected in issues rather
            ' than stopping the refresh.
            Dim synced As Integer = StoreTime.SyncApprovedLeave(session, loadedEmployee, loadedPeriod, Nothing, Nothing, issues)
            If issues.Count > 0 Then
                autoSaveLabel.Text = "Leave sync needs review — Refresh"
            End If
            ' Any synced leave changes the rows, so they are reloaded rather than patched.
            If synced > 0 Then
                RememberWorkspace()
                ResumeWorkspace()
                Return
            End If
            Dim fresh As List(Of TimeEntryRecord) = StoreTime.Rows(session, loadedEmployee, loadedPeriod)
            ' Rows are keyed by WorkDate, so the store must return one row per date or
            ' ToDictionary throws.
            Dim byDate As Dictionary(Of Date, TimeEntryRecord) = fresh.ToDictionary(Function(r) r.WorkDate)
            For Each grid As DataGridView In AllGrids()
                For Each row As DataGridViewRow In grid.Rows
                    Dim record As TimeEntryRecord = TryCast(row.DataBoundItem, TimeEntryRecord)
                    ' Only ScheduledShift is patched in place, and only the changed rows are
                    ' repainted, leaving the user's entries and current cell untouched.
                    If record IsNot Nothing AndAlso byDate.ContainsKey(record.WorkDate) AndAlso record.ScheduledShift <> byDate(record.WorkDate).ScheduledShift Then
                        record.ScheduledShift = byDate(record.WorkDate).ScheduledShift
                        grid.InvalidateRow(row.Index)
                    End If
                Next
            Next
            RefreshPublishedHours()
            RefreshTotals()
        End If
    End Sub

    Friend Sub OpenNotification(day As Nullable(Of Date), periodNumber As Long)
        ' Does nothing unless the user has their own employee id and pending edits were saved.
        If session.EmployeeId.HasValue AndAlso SavePendingOnLeave() Then
            If day.HasValue Then
                For Each payPeriod As DataRow In StoreTime.PayPeriods(Nothing).Rows
                    ' Finds the pay period containing the date by ordinal text comparison, which
                    ' matches date order for the yyyy-MM-dd form used in these columns; if none
                    ' matches, the passed periodNumber is kept.
                    If String.CompareOrdinal(CStr(payPeriod("StartDate")), Database.Iso(day.Value)) <= 0 AndAlso String.CompareOrdinal(CStr(payPeriod("EndDate")), Database.Iso(day.Value)) >= 0 Then
                        periodNumber = CLng(payPeriod("Id"))
                        Exit For
                    End If
                Next
            End If
            refreshing = True
            Try
                employee.SelectedValue = session.EmployeeId.Value
                ' A period number of zero or less leaves the current period selected.
                If periodNumber > 0L Then
                    period.SelectedValue = periodNumber
                End If
            Finally
                refreshing = False
            End Try
            Reload()
            If day.HasValue Then
                For Each grid As DataGridView In AllGrids()
                    For Each row As DataGridViewRow In grid.Rows
                        Dim record As TimeEntryRecord = TryCast(row.DataBoundItem, TimeEntryRecord)
                        If record IsNot Nothing AndAlso Date.Compare(record.WorkDate, day.Value) = 0 Then
                            For Each cell As DataGridViewCell In row.Cells
                                If cell.OwningColumn.Visible Then
                                    ' Focuses the first visible cell of that date's row, and
                                    ' Return ends the search across both grids.
                                    grid.CurrentCell = cell
                                    grid.Focus()
                                    Return
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        End If
    End Sub

    Friend Sub RememberWorkspace()
        ' Called before a reload so ResumeWorkspace can restore scroll position, date and column
        ' afterwards.
        rememberedScroll = sectionScroller.AutoScrollPosition
        rememberedDay = Nothing
        rememberedColumn = ""
        Dim grid As DataGridView = ActiveGrid()
        If grid.CurrentCell IsNot Nothing AndAlso grid.CurrentRow IsNot Nothing Then
            Dim record As TimeEntryRecord = TryCast(grid.CurrentRow.DataBoundItem, TimeEntryRecord)
            If record IsNot Nothing Then
                rememberedDay = record.WorkDate
            End If
            ' The column is recorded even when the current row has no bound record, but it is
            ' restored only together with a date.
            rememberedColumn = grid.CurrentCell.OwningColumn.Name
        End If
    End Sub

    Friend Sub ResumeWorkspace()
        ' The selection is captured before the combo lists are rebuilt, so the place is restored
        ' only if the same sheet comes back.
        Dim previousEmployee As Long = EmployeeId()
        Dim previousPeriod As Long = PeriodId()
        refreshing = True
        Try
            Dim people As DataTable = StoreTime.EmployeesFor(session, "")
            ' Adds a computed display column joining DSN and FullName for the employee combo.
            people.Columns.Add("Display", GetType(String), "DSN + '  |  ' + FullName")
            WorkspaceState.RefreshChoices(employee, people)
            WorkspaceState.RefreshChoices(period, StoreTime.PayPeriods(Nothing))
            NotePresets = LookupStore.Values("Timesheet note")
            HourPresets = LookupStore.Values("Leave hours")
        Finally
            refreshing = False
        End Try
        Reload()
        ' The place is restored only when the reload kept the same employee and period and a sheet
        ' loaded.
        If loadedEmployee = previousEmployee AndAlso loadedPeriod = previousPeriod AndAlso currentInfo IsNot Nothing Then
            If rememberedDay.HasValue Then
                For Each grid As DataGridView In AllGrids()
                    ' Grids lacking the remembered column, or showing it hidden, are skipped.
                    If grid.Columns.Contains(rememberedColumn) AndAlso grid.Columns(rememberedColumn).Visible Then
                        For Each row As DataGridViewRow In grid.Rows
                            Dim record As TimeEntryRecord = TryCast(row.DataBoundItem, TimeEntryRecord)
                            If record IsNot Nothing AndAlso Date.Compare(record.WorkDate, rememberedDay.Value) = 0 Then
                                grid.CurrentCell = row.Cells(rememberedColumn)
                                ' Recorded as the last active grid, so later remembering starts
                                ' from the grid where the place was restored.
                                lastGrid = grid
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
            ' Negates the stored offsets: a view scrolled 300 px down was read as (0, -300) and is
            ' written back as (0, 300).
            sectionScroller.AutoScrollPosition = New Point(0 - rememberedScroll.X, 0 - rememberedScroll.Y)
        End If
    End Sub
End Class
