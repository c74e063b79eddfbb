Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.Json

Partial Public NotInheritable Class TimesheetPage
    Inherits UserControl

    ' Choices shared by the quick-pick menu and typing suggestions.

    ''' <summary>
    ''' Runs when a grid cell's text editor appears. The grid reuses one TextBox across columns, so
    ''' autocomplete is switched off first; otherwise suggestions from the previous column would
    ''' carry over.
    ''' </summary>
    Private Sub ShowSuggestions(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs)
        Dim grid = TryCast(sender, DataGridView)
        Dim box = TryCast(e.Control, TextBox)
        If grid Is Nothing OrElse box Is Nothing OrElse grid.CurrentCell Is Nothing Then Return
        Dim items() As String = {}
        Dim column = grid.Columns(grid.CurrentCell.ColumnIndex).Name
        If ClockColumns.Contains(column) Then
            ' Builds 288 five-minute steps as hhmm. For example, i = 15 gives 75 minutes, which is
            ' (75 \ 60) * 100 + 75 Mod 60 = 115, shown as "0115". The last step, i = 287, gives
            ' "2355".
            items = Enumerable.Range(0, 288).
                Select(Function(i) ((i * 5 \ 60) * 100 + i * 5 Mod 60).ToString("0000")).ToArray()
        ElseIf HourColumns.Contains(column) Then
            items = HourPresets
        ElseIf column = "Reason" Then
            items = NotePresets
        End If
        box.AutoCompleteMode = AutoCompleteMode.None
        box.AutoCompleteSource = AutoCompleteSource.None
        If items.Length > 0 Then
            Dim collection As New AutoCompleteStringCollection()
            collection.AddRange(items)
            box.AutoCompleteCustomSource = collection
            box.AutoCompleteSource = AutoCompleteSource.CustomSource
            box.AutoCompleteMode = AutoCompleteMode.Suggest
        End If
    End Sub

    ''' <summary>
    ''' Right-click handler. EndEdit must succeed first so a half-typed value is committed, and a
    ''' value that fails to commit cancels the menu.
    ''' </summary>
    Private Sub QuickPick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs)
        Dim grid = TryCast(sender, DataGridView)
        If grid Is Nothing OrElse e.Button <> System.Windows.Forms.MouseButtons.Right OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 _
            OrElse Not grid.EndEdit() Then Return
        Dim target = grid.Rows(e.RowIndex).Cells(e.ColumnIndex)
        Dim column = grid.Columns(e.ColumnIndex).Name
        ' The date column opens a day menu rather than a value menu. "Edit day" is offered only
        ' when both the grid and the row are editable.
        If column = "DateLabel" Then
            grid.CurrentCell = target
            picks.Items.Clear()
            If Not grid.ReadOnly AndAlso Not grid.Rows(e.RowIndex).ReadOnly Then picks.Items.Add("Edit day",
                Nothing, Sub() EditDay(grid, EventArgs.Empty))
            picks.Items.Add("Review entries", Nothing, AddressOf ReviewEntries)
            picks.Items.Add("View schedule", Nothing, AddressOf ViewPlan)
            picks.Items.Add("Leave / pay review", Nothing, AddressOf ReviewClicked)
            picks.Show(Cursor.Position)
            Return
        End If
        ' Value menus are offered only for clock, hour and "Reason" columns on editable cells.
        If grid.ReadOnly OrElse target.ReadOnly OrElse
            (Not ClockColumns.Contains(column) AndAlso Not HourColumns.Contains(column) AndAlso column <> "Reason") Then Return
        grid.CurrentCell = target
        picks.Tag = target
        picks.Items.Clear()
        If ClockColumns.Contains(column) Then
            picks.Items.Add("Clear punch", Nothing, Sub() PutPick(target, ""))
            ' Builds 24 submenus, one per hour, each holding 12 five-minute values. For example,
            ' hour 9 and minute 35 give "0935".
            For hour As Integer = 0 To 23
                Dim menu = New ToolStripMenuItem($"{hour:00}00 – {hour:00}55")
                For minute As Integer = 0 To 55 Step 5
                    Dim value = (hour * 100 + minute).ToString("0000")
                    ' value is declared inside the loop, so each lambda captures its own copy and
                    ' every menu item writes its own time.
                    menu.DropDownItems.Add(value, Nothing, Sub() PutPick(target, value))
                Next
                picks.Items.Add(menu)
            Next
        Else
            ' "Reason" gets the note presets. Any other column reaching this branch is an hour
            ' column and gets the hour presets.
            For Each value In If(column = "Reason", NotePresets, HourPresets)
                picks.Items.Add(value, Nothing, Sub() PutPick(target, value))
            Next
        End If
        picks.Show(Cursor.Position)
    End Sub

    ''' <summary>
    ''' Writes a menu pick straight to the bound record rather than the cell. The read-only checks
    ''' are repeated here because they are evaluated at click time, not when the menu opened.
    ''' </summary>
    Private Sub PutPick(ByVal target As DataGridViewCell, ByVal value As String)
        Dim grid = target.DataGridView
        If grid Is Nothing OrElse grid.ReadOnly OrElse target.ReadOnly Then Return
        Dim column = grid.Columns(target.ColumnIndex).Name
        Dim record = TryCast(target.OwningRow.DataBoundItem, TimeEntryRecord)
        ' Also refuses rows whose work date SectionApproval.Locked reports as locked against
        ' approvedThrough.
        If record Is Nothing OrElse target.OwningRow.ReadOnly OrElse SectionApproval.Locked(
            approvedThrough, record.WorkDate) Then Return
        ' The property is looked up by the column's Name, so grid column names must match
        ' TimeEntryRecord property names, or nothing is written.
        Dim prop = TypeDescriptor.GetProperties(record)(column)
        If prop Is Nothing OrElse prop.IsReadOnly Then Return
        If HourColumns.Contains(column) Then
            ' A blank pick stores 0. Any other pick is parsed with the invariant culture, so "7.5"
            ' becomes 7.5D.
            prop.SetValue(record, If(String.IsNullOrWhiteSpace(value), 0D,
                Decimal.Parse(value, CultureInfo.InvariantCulture)))
        ElseIf column = "ManualTotal" OrElse column = "ActualShiftHours" Then
            prop.SetValue(record, Nothing)
        Else
            prop.SetValue(record, value)
        End If
        ' Repaints the row and calls UpdateTotal with made-up cell arguments, so totals recompute
        ' as if the user had edited the cell.
        grid.InvalidateRow(target.RowIndex)
        UpdateTotal(grid, New DataGridViewCellEventArgs(target.ColumnIndex, target.RowIndex))
    End Sub

    ''' <summary>
    ''' Commits all editors first, so the split and projection are computed from the same values the
    ''' grid shows.
    ''' </summary>
    Private Sub ReviewClicked(sender As Object, e As EventArgs)
        If currentInfo Is Nothing OrElse rowsSource Is Nothing OrElse Not EndAllEdits() Then Return
        Try
            ' Projections need the forecast(s) finalized for currently-entered dates,
            ' so persist the screen's live forecast before opening the analysis.
            currentInfo("ScheduledFirst") = scheduledFirst
            currentInfo("ScheduledSecond") = scheduledSecond
            Using f = New WorkforceForm() With {.Text = "TALRENO Workforce | Leave projection and pay split",
                    .Size = New Drawing.Size(1100, 670), .StartPosition = FormStartPosition.CenterParent,
                    .BackColor = UiKit.Background}
                Dim head = UiKit.FullHeading("Leave availability and pay split",
                    "Live entries • includes draft usage • pending future events shown separately • overtime is a review flag")
                Dim pays = UiKit.Table()
                pays.Dock = DockStyle.Top
                pays.Height = 120
                ' The pay split is computed from the sheet metadata, which now holds the live
                ' forecasts, together with the unsaved rows.
                UiKit.ConfigureAutoTable(pays, PayrollReview.SplitTable(currentInfo, rowsSource))
                Dim leave = UiKit.Table()
                UiKit.ConfigureAutoTable(leave, PayrollReview.LeaveProjection(session, EmployeeId(), PeriodId(), rowsSource))
                ' Docking is laid out from the last-added control backwards, so this order decides
                ' which control gets the top of the form.
                f.Controls.Add(leave)
                f.Controls.Add(pays)
                f.Controls.Add(head)
                f.ShowDialog()
            End Using
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a change signature from both forecasts and the JSON of every row. For example,
    ''' forecasts of 40 and 40 give "40|40|[...]". Any serialized property change, including Id,
    ''' alters the result. The optional snapshot lets callers fingerprint a list other than the
    ''' bound one.
    ''' </summary>
    Private Function Fingerprint(Optional ByVal snapshot As IEnumerable(Of TimeEntryRecord) = Nothing) As String
        Dim rows = If(snapshot, rowsSource).ToList()
        Return scheduledFirst.ToString(CultureInfo.InvariantCulture) & "|" &
            scheduledSecond.ToString(CultureInfo.InvariantCulture) & "|" & JsonSerializer.Serialize(rows)
    End Function

    ''' <summary>
    ''' Skips while a rebind or save is running, while there is no baseline, without edit
    ''' permission, or when both grids are read-only. Otherwise it restarts the timer only if the
    ''' signature differs from the saved one.
    ''' </summary>
    Private Sub QueueAutoSave()
        If refreshing OrElse saving OrElse rowsSource Is Nothing OrElse
            savedFingerprint = "" OrElse Not Access.Can(session, "EditTime") OrElse
            (topGrid.ReadOnly AndAlso bottomGrid.ReadOnly) Then Return
        If Fingerprint() <> savedFingerprint Then
            autoSaveLabel.Text = "Saving changes…"
            autoSaveLabel.ForeColor = UiKit.Muted
            autoSaveTimer.Stop()
            autoSaveTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped first so each start produces a single save. If a cell is mid-edit with
    ''' uncommitted text, the save waits another full interval rather than committing from under the
    ''' user.
    ''' </summary>
    Private Sub AutoSaveTick(sender As Object, e As EventArgs)
        autoSaveTimer.Stop()
        If refreshing OrElse saving OrElse IsDisposed Then Return
        If AllGrids().Any(Function(g) g.IsCurrentCellInEditMode AndAlso g.IsCurrentCellDirty) Then
            autoSaveTimer.Start()
            Return
        End If
        ' Autosave does not force editors to commit and reports failures only through the label
        ' and a notification.
        PersistDraft(False, False)
    End Sub

    ''' <summary>
    ''' Commits open editors and shows an error dialog on failure. The approval paths call it before
    ''' any store write and stop when it returns False.
    ''' </summary>
    Public Function SavePendingOnLeave() As Boolean
        Return PersistDraft(True, True)
    End Function

    ''' <summary>
    ''' Returns False when busy or when saving fails. It returns True when there is nothing to save,
    ''' including when the screen is read-only or the user lacks "EditTime", so callers can go
    ''' ahead.
    ''' </summary>
    Private Function PersistDraft(ByVal commitEditors As Boolean, ByVal showError As Boolean) As Boolean
        autoSaveTimer.Stop()
        If refreshing OrElse saving Then Return False
        If rowsSource Is Nothing OrElse (topGrid.ReadOnly AndAlso bottomGrid.ReadOnly) OrElse
            Not Access.Can(session, "EditTime") OrElse savedFingerprint = "" Then Return True
        saving = True

        Try
            If commitEditors AndAlso Not EndAllEdits() Then Return False
            If Fingerprint() = savedFingerprint Then
                autoSaveLabel.Text = "All changes saved"
                autoSaveLabel.ForeColor = UiKit.Muted
                Return True
            End If
            ' The current revision is sent with the rows, and the local revision is raised only
            ' after this call returns.
            StoreTime.SaveRows(session, loadedEmployee, loadedPeriod,
                rowsSource.ToList(), scheduledFirst, scheduledSecond, currentRevision, True)
            currentRevision += 1
            savedFingerprint = Fingerprint()
            currentInfo("Revision") = currentRevision

            ' By this point the rows are already stored, so a failure in this reload reports
            ' success with a notice rather than a failed save.
            Try
                Dim fresh = StoreTime.SheetInfo(session, loadedEmployee, loadedPeriod)
                currentSheet = CLng(fresh("SheetId"))
                currentInfo("SheetId") = currentSheet
                Dim persisted = StoreTime.Rows(session, loadedEmployee, loadedPeriod).
                    ToDictionary(Function(r) r.WorkDate)
                ' Store ids are copied onto the on-screen rows only when the store's revision
                ' still matches ours. Because Id is serialized, the fingerprint is then rebuilt. A
                ' work date missing from the store throws here and falls to the notice below.
                If CInt(fresh("Revision")) = currentRevision Then
                    For Each row In rowsSource
                        row.Id = persisted(row.WorkDate).Id
                    Next
                    savedFingerprint = Fingerprint()
                End If
            Catch ex As Exception
                autoSaveLabel.Text = "Saved — refresh metadata"
                autoSaveLabel.ForeColor = UiKit.Muted
                UiKit.Notify("Timesheet saved; refresh to reload record details. " & ex.Message)
                Return True
            End Try

            autoSaveLabel.Text = "Saved • " & DateTime.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
            autoSaveLabel.ForeColor = UiKit.Green
            Return True
        Catch ex As Exception
            autoSaveLabel.Text = "NOT SAVED — refresh"
            autoSaveLabel.ForeColor = Drawing.Color.Firebrick
            UiKit.Notify("Autosave failed: " & ex.Message)
            If showError Then UiKit.ErrorBox(ex)
            Return False
        Finally
            saving = False
        End Try
    End Function

    ''' <summary>
    ''' One button toggles section 1: if any section is approved it reverses section 1, otherwise it
    ''' approves the next section.
    ''' </summary>
    Private Sub ApproveSectionTop(sender As Object, e As EventArgs)
        If approvedThrough <> "" Then UnapproveSection(1) Else ApproveNextSection()
    End Sub

    Private Sub ApproveSectionBottom(sender As Object, e As EventArgs)
        ' When approvedThrough has reached the period end, both sections are approved and this
        ' button reverses section 2. Section 2 cannot be approved before section 1.
        If currentInfo IsNot Nothing AndAlso approvedThrough = CStr(currentInfo("EndDate")) Then
            UnapproveSection(2) : Return
        End If
        If approvedThrough = "" Then UiKit.Notify("Approve section 1 before approving section 2.") Else ApproveNextSection()
    End Sub

    ''' <summary>
    ''' Saves any pending draft, stores the second-section rows, then asks the store to approve the
    ''' next section. A True result means the whole sheet is approved and is handled by a full
    ''' Reload. False means only section 1 was approved, and local state is updated in place.
    ''' </summary>
    Private Sub ApproveNextSection()
        Try
            If currentInfo Is Nothing OrElse rowsSource Is Nothing OrElse Not SavePendingOnLeave() Then Return
            Dim firstApproval = approvedThrough = "", firstEnd = SectionApproval.FirstEnd(currentInfo)
            ' Rows after the first section's end, which are the only rows written when the first
            ' section is submitted.
            Dim submitted = rowsSource.Where(Function(row) row.WorkDate > firstEnd).ToList()
            Dim persisted = StoreTime.Rows(session, EmployeeId(), PeriodId())
            Dim leaveChanged As New HashSet(Of Date)()
            ' On the first approval, each first-section row is compared as JSON with its stored
            ' copy. Dates that differ are collected in leaveChanged. A date missing from the store
            ' throws here.
            If firstApproval Then
                Dim saved = persisted.ToDictionary(Function(r) r.WorkDate)
                For Each row In rowsSource.Where(Function(r) r.WorkDate <= firstEnd)
                    Dim source = saved(row.WorkDate), wasOff = source.IsOff
                    ' Strict auto rows intentionally mirror their partner; keep the
                    ' reviewer's edited partner value on this locked source row.
                    If row.RestMode = "Auto" AndAlso source.RestMode = "Auto" Then source.IsOff = row.IsOff
                    If JsonSerializer.Serialize(row) <> JsonSerializer.Serialize(source) Then leaveChanged.Add(row.WorkDate)
                    ' Restores the stored row's flag because these persisted objects are reused
                    ' below to build the baseline fingerprint.
                    source.IsOff = wasOff
                Next
            End If
            If Not topGrid.ReadOnly OrElse Not bottomGrid.ReadOnly Then
                StoreTime.SaveRows(session, EmployeeId(), PeriodId(), submitted,
                    scheduledFirst, scheduledSecond, currentRevision, False)
                currentRevision += 1
                currentSheet = CLng(StoreTime.SheetInfo(session, EmployeeId(), PeriodId())("SheetId"))
                Dim submittedDates = New HashSet(Of Date)(submitted.Select(Function(r) r.WorkDate))
                Dim persistedByDate = persisted.ToDictionary(Function(r) r.WorkDate)
                ' The baseline uses on-screen rows for submitted or unstored dates and stored rows
                ' for all others. First-section dates that differ on screen therefore still count
                ' as unsaved.
                savedFingerprint = Fingerprint(rowsSource.Select(Function(row) If(submittedDates.Contains(row.WorkDate) OrElse
                    Not persistedByDate.ContainsKey(row.WorkDate), row, persistedByDate(row.WorkDate))))
            End If
            If StoreTime.ApproveNextSection(session, EmployeeId(), PeriodId(), currentRevision) Then
                Reload()
            Else
                ' Mirrors the approval write in local state without reloading. The approval itself
                ' stands even if the leave sync below fails.
                currentRevision += 1
                approvedThrough = Database.Iso(firstEnd)
                currentStatus = "Draft"
                currentInfo("ApprovedThrough") = approvedThrough
                currentInfo("MajorSignedBy") = 0
                currentInfo("Status") = currentStatus
                currentInfo("Revision") = currentRevision
                currentInfo("SheetId") = currentSheet
                currentInfo("ScheduledFirst") = scheduledFirst
                currentInfo("ScheduledSecond") = scheduledSecond
                Dim note = ""
                Try
                    Dim reconciliations As New List(Of String)()
                    Dim leaveWrites = StoreTime.SyncApprovedLeave(session, EmployeeId(), PeriodId(), currentRevision, leaveChanged, reconciliations)
                    ' The expected revision rises by one only when the sync wrote anything. With a
                    ' revision of 12, three leave writes expect 13, and zero writes expect 12.
                    Dim sectionRevision = currentRevision + If(leaveWrites > 0, 1, 0)
                    Dim currentRows = StoreTime.Rows(session, EmployeeId(), PeriodId())
                    Dim leaveInfo = StoreTime.SheetInfo(session, EmployeeId(), PeriodId())
                    ' A different stored revision means another write happened in between. The
                    ' thrown exception is turned into a refresh note below.
                    If CInt(leaveInfo("Revision")) <> sectionRevision Then _
                        Throw New InvalidOperationException("Timesheet changed during synchronization. Refresh before saving.")
                    Dim visibleByDate = rowsSource.ToDictionary(Function(r) r.WorkDate)
                    ' Suppresses autosave while the bound list is swapped out. ToDictionary above
                    ' throws if two rows share a work date.
                    refreshing = True
                    Try
                        currentRevision = sectionRevision
                        currentInfo = leaveInfo
                        savedFingerprint = Fingerprint(currentRows)
                        ' Uses the stored rows, but for leaveChanged dates keeps the on-screen
                        ' objects, carrying over the stored Id. Since the baseline is the stored
                        ' rows, those dates stay marked as unsaved.
                        rowsSource = New BindingList(Of TimeEntryRecord)(currentRows.Select(Function(row)
                            Dim visible As TimeEntryRecord = Nothing
                            If leaveChanged.Contains(row.WorkDate) AndAlso visibleByDate.TryGetValue(row.WorkDate, visible) Then
                                visible.Id = row.Id
                                Return visible
                            End If
                            Return row
                        End Function).ToList())
                        RebindSectionLists()
                    Finally
                        refreshing = False
                    End Try
                    note = $" {leaveWrites} approved time-off date(s) added."
                    ' Only the first two reconciliation messages are shown.
                    If reconciliations.Count > 0 Then note = note & " " & String.Join(" | ", reconciliations.Take(2))
                    If leaveChanged.Count > 0 Then note &= " Unsaved second-section edits retained; save or refresh to reconcile those dates."
                Catch ex As Exception
                    note = " Approved leave sync requires refresh: " & ex.Message
                End Try
                ' Locks, buttons and totals are rebuilt whether or not the leave sync succeeded.
                ResetSectionBindings()
                ApplyRowLocks()
                ConfigureApprovalControls()
                RefreshTotals()
                UiKit.Notify("First section approved and locked." & note)
                Return
            End If
            UiKit.Notify("Both sections approved. Timesheet locked and ready for command review.")
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Section 0 reverses the whole approval and always asks for a reason.
    ''' </summary>
    Private Sub ReopenClicked(sender As Object, e As EventArgs)
        UnapproveSection(0)
    End Sub

    ''' <summary>
    ''' Saves pending edits before reversing. A reason is prompted for when the sheet is
    ''' CommandApproved or PayrollApproved, or for section 0; a blank answer or cancel stops the
    ''' reversal. Otherwise a fixed reason is recorded.
    ''' </summary>
    Private Sub UnapproveSection(ByVal section As Integer)
        If currentInfo Is Nothing OrElse rowsSource Is Nothing OrElse Not SavePendingOnLeave() Then Return
        Dim reason = "Correction requested from timesheet workspace."
        If currentStatus = "CommandApproved" OrElse currentStatus = "PayrollApproved" OrElse section = 0 Then
            reason = UiKit.Prompt("Document the reason for reversing this approval:", "Unapprove timesheet", "")
            If String.IsNullOrWhiteSpace(reason) Then Return
        End If
        Try
            StoreTime.UnapproveSection(session, EmployeeId(), PeriodId(), section, currentRevision, reason)
            currentRevision += 1
            currentStatus = "Draft"
            ' Reversing section 2 moves approvedThrough back to the first section's end. Sections
            ' 0 and 1 clear it.
            approvedThrough = If(section = 2, Database.Iso(SectionApproval.FirstEnd(currentInfo)), "")
            ' Local metadata is patched to match the store instead of reloading the sheet.
            currentInfo("Revision") = currentRevision
            currentInfo("Status") = currentStatus
            currentInfo("ApprovedThrough") = approvedThrough
            currentInfo("MajorSignedBy") = 0
            currentInfo("RejectionReason") = ""
            ConfigureApprovalControls()
            RefreshTotals()
            UiKit.Notify("Approval reversed. Authorized timekeepers can correct the unlocked dates.")
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Sub StageApproveClicked(sender As Object, e As EventArgs)
        ReviewStage("Approve", "")
    End Sub

    ''' <summary>
    ''' A rejection is sent only with a non-blank reason.
    ''' </summary>
    Private Sub StageRejectClicked(sender As Object, e As EventArgs)
        Dim reason = UiKit.Prompt("Explain the correction needed:", "Return timesheet", "")
        If Not String.IsNullOrWhiteSpace(reason) Then ReviewStage("Reject", reason)
    End Sub

    ''' <summary>
    ''' Needs a stored sheet id. Editors are committed but the draft is not saved first. Advance
    ''' receives the current revision, and the whole sheet is reloaded afterwards to pick up the new
    ''' review stage.
    ''' </summary>
    Private Sub ReviewStage(ByVal action As String, ByVal reason As String)
        If currentInfo Is Nothing OrElse currentSheet = 0 OrElse Not EndAllEdits() Then Return
        Try
            StoreTime.Advance(session, currentSheet, action, reason, currentRevision)
            Reload() : UiKit.Notify("Timesheet review recorded.")
        Catch ex As Exception : UiKit.ErrorBox(ex) : End Try
    End Sub

End Class
