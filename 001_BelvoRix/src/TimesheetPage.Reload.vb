Imports System.ComponentModel

Partial Public NotInheritable Class TimesheetPage
    Inherits UserControl

    ''' <summary>
    ''' Stops the autosave timer before anything else, so no tick runs while rows and bindings are
    ''' replaced; the timer is not restarted here.
    ''' </summary>
    Private Sub Reload()
        autoSaveTimer.Stop()
        SuspendLayout()
        sectionScroller.SuspendLayout()
        Try
            refreshing = True
            ' A zero id means no employee or period can be chosen; throwing sends control to the
            ' Catch below, which puts the page into its failed state.
            If EmployeeId() = 0 OrElse PeriodId() = 0 Then Throw New InvalidOperationException("No accessible employee or pay period is available.")
            Dim notices As New List(Of String)
            ' Notices win over the synced count, and at most the first two are shown, joined by "
            ' | ".
            Dim syncedCodes = StoreTime.SyncApprovedLeave(session, EmployeeId(), PeriodId(), Nothing, Nothing, notices)
            If notices.Count > 0 Then
                UiKit.Notify(String.Join(" | ", notices.Take(2)))
            ElseIf syncedCodes > 0 Then
                UiKit.Notify($"Applied {syncedCodes} approved time-off date(s) to the timesheet.")
            End If
            ' The sheet is loaded only after approved leave has been synchronised.
            Dim sheet = StoreTime.SheetInfo(session, EmployeeId(), PeriodId())
            Dim table = StoreTime.Rows(session, EmployeeId(), PeriodId())
            ' The scroll position is reset only when the employee or period differs from the last
            ' successful load; a refresh of the same sheet keeps it, and after a failure both are
            ' zero, so the next load always resets.
            If loadedEmployee <> EmployeeId() OrElse loadedPeriod <> PeriodId() Then
                sectionScroller.AutoScrollPosition = Point.Empty
            End If
            currentInfo = sheet
            metadata.Text = StoreTime.CurrentRateLabel(session, EmployeeId())
            currentSheet = CLng(sheet("SheetId"))
            currentRevision = CInt(sheet("Revision"))
            currentStatus = CStr(sheet("Status"))
            approvedThrough = CStr(sheet("ApprovedThrough"))
            status.Text = SectionApproval.DisplayStatus(sheet).ToUpperInvariant() & " • DSN " & CStr(sheet("DSN")) & " • " & CStr(sheet("PositionTitle"))
            ' PayrollApproved shows green, Rejected shows firebrick and every other status shows
            ' the forest colour; ConfigureApprovalControls recolours it again below.
            status.ForeColor = If(currentStatus = "PayrollApproved", UiKit.Green, If(currentStatus = "Rejected", Color.Firebrick, UiKit.Forest))
            scheduledFirst = CDec(sheet("ScheduledFirst")) : scheduledSecond = CDec(sheet("ScheduledSecond"))
            ' RebindSectionLists must run before ConfigureApprovalControls, because the approval
            ' logic reads bottomRows to decide whether a second section exists.
            rowsSource = New BindingList(Of TimeEntryRecord)(table)
            RebindSectionLists()
            ConfigureApprovalControls()
            RefreshTotals()
            ' The baseline is captured here, before ApplyPublishedRest runs below.
            loadedEmployee = EmployeeId() : loadedPeriod = PeriodId() : savedFingerprint = Fingerprint(Nothing)
            ' Shows "Read only" only when both grids were locked by ConfigureApprovalControls.
            autoSaveLabel.Text = If(topGrid.ReadOnly AndAlso bottomGrid.ReadOnly, "Read only", "All changes saved")
            autoSaveLabel.ForeColor = UiKit.Muted
            RefreshPublishedHours()
            ' A view must never write. Published rest already stored on the sheet is the
            ' saved baseline; only an editable sheet can record a schedule change here.
            If Not topGrid.ReadOnly OrElse Not bottomGrid.ReadOnly Then
                ' This call can change rowsSource, so the bindings are reset and row locks and
                ' totals reapplied afterwards.
                StoreTime.ApplyPublishedRest(session, EmployeeId(), PeriodId(), rowsSource)
                ResetSectionBindings() : ApplyRowLocks() : RefreshTotals()
            End If
        Catch ex As Exception
            ' A transient read failure marks the context unloaded; the next refresh retries.
            loadedEmployee = 0
            loadedPeriod = 0
            savedFingerprint = ""
            waitingForFirst = True
            approvedThrough = ""
            currentInfo = Nothing
            rowsSource = Nothing
            benefitPreview = Nothing
            ' Unbinding and locking both grids, together with the disabled buttons below, leaves
            ' nothing editable or exportable until a retry succeeds.
            topGrid.DataSource = Nothing
            bottomGrid.DataSource = Nothing
            importButton.Enabled = False
            exportButton.Enabled = False
            printButton.Enabled = False
            topGrid.ReadOnly = True
            bottomGrid.ReadOnly = True
            topApprove.Enabled = False
            bottomApprove.Enabled = False
            majorSign.Enabled = False
            autoSaveLabel.Text = "Load failed"
            reopen.Visible = False : stageApprove.Visible = False : stageReject.Visible = False
            status.Text = "LOAD FAILED — refresh to retry"
            metadata.Text = ""
            summaryLine.Text = ""
            topRows = Nothing : bottomRows = Nothing
            ' Section titles and cards are rebuilt from the cleared state, so the cards show their
            ' unavailable text.
            UpdateSectionTitles()
            RebuildCards(cardStrip)
            UiKit.ErrorBox(ex)
        Finally
            ' Layout is resumed in reverse order of suspension, on both the success and failure
            ' paths.
            refreshing = False
            sectionScroller.ResumeLayout(False)
            ResumeLayout(False)
        End Try
        ' Runs after layout has resumed, whether the load succeeded or failed.
        RefreshTotals() : FitSections()
    End Sub
    ''' <summary>
    ''' Derives edit rights, section approve or unapprove buttons, reopen, stage approval and the
    ''' Major signature from the loaded sheet. Example: a Draft sheet with an empty approvedThrough
    ''' shows "Approve section 1" and a disabled "Awaiting section 1"; once approvedThrough equals
    ''' the first end date, section 2 becomes approvable.
    ''' </summary>
    Private Sub ConfigureApprovalControls()
        If currentInfo Is Nothing Then Return
        ' The displayed sheet already carries whether it is Draft or Rejected, so editing needs only
        ' the permission check.
        Dim canEdit = Access.Can(session, "EditTime") AndAlso (currentStatus = "Draft" OrElse currentStatus = "Rejected")
        ' Used only to pick the wording of the partial-approval status line below.
        Dim singleMode = BiweeklyPeriods.IsSingle(currentInfo)
        topGrid.ReadOnly = Not canEdit
        bottomGrid.ReadOnly = Not canEdit
        If Not canEdit Then autoSaveLabel.Text = "Read only"
        ' Import is allowed only while no section has been approved.
        importButton.Enabled = canEdit AndAlso approvedThrough = ""
        exportButton.Enabled = True
        printButton.Enabled = True
        ' A null SupervisorEmployeeId is passed on as an empty Long? rather than zero.
        Dim supervisorId As Long? = If(currentInfo.IsNull("SupervisorEmployeeId"), CType(Nothing, Long?), CLng(currentInfo("SupervisorEmployeeId")))
        Dim canApproveSections = SectionApproval.CanApprove(session, EmployeeId(), supervisorId)
        ' True once any section is approved or the sheet has reached a supervisor, command or
        ' payroll stage.
        Dim firstApprovedSheet = approvedThrough <> "" OrElse {"SupervisorApproved", "CommandApproved", "PayrollApproved"}.Contains(currentStatus)
        Dim isMutableSheet = currentStatus = "Draft" OrElse currentStatus = "Rejected"
        Dim hasSecondSection = bottomRows IsNot Nothing AndAlso bottomRows.Count > 0
        ' Pre-approval needs a mutable sheet and either a stored sheet id or edit rights.
        Dim canPreApprove = canApproveSections AndAlso isMutableSheet AndAlso (currentSheet <> 0 OrElse canEdit)
        Dim firstEndDate = Database.Iso(SectionApproval.FirstEnd(currentInfo))
        Dim sheetEndDate = CStr(currentInfo("EndDate"))
        ' Section 2 counts as approved only when a second section exists and approval reaches the
        ' sheet's EndDate or the sheet is past supervisor stage.
        Dim secondApproved = hasSecondSection AndAlso (approvedThrough = sheetEndDate OrElse {"SupervisorApproved", "CommandApproved", "PayrollApproved"}.Contains(currentStatus))
        Dim canUnapprove = SectionApproval.CanUnapprove(session, EmployeeId(), supervisorId, currentStatus, approvedThrough)
        ' Section 1 can be unapproved only while approval stops exactly at its end and section 2
        ' is not approved, so unapproval runs in reverse order of approval.
        Dim canUnapproveFirst = canUnapprove AndAlso approvedThrough = firstEndDate AndAlso Not secondApproved
        Dim canUnapproveSecond = canUnapprove AndAlso hasSecondSection AndAlso approvedThrough = sheetEndDate
        topApprove.Visible = canApproveSections
        bottomApprove.Visible = canApproveSections AndAlso hasSecondSection
        topApprove.Enabled = (canPreApprove AndAlso Not firstApprovedSheet) OrElse canUnapproveFirst
        bottomApprove.Enabled = (canPreApprove AndAlso firstApprovedSheet AndAlso Not secondApproved AndAlso hasSecondSection) OrElse canUnapproveSecond
        topApprove.Text = If(canUnapproveFirst, "Unapprove section 1", If(firstApprovedSheet, "Approved", If(isMutableSheet, "Approve section 1", "Locked / review")))
        bottomApprove.Text = If(canUnapproveSecond, "Unapprove section 2", If(secondApproved, "Approved", If(Not isMutableSheet, "Locked / review", If(firstApprovedSheet, "Approve section 2", "Awaiting section 1"))))
        ' Reopen is offered only for a stored sheet with no section approval recorded.
        reopen.Visible = canUnapprove AndAlso approvedThrough = "" AndAlso currentSheet <> 0
        ' Stage approval excludes a viewer acting on their own sheet, unless the viewer is an
        ' Administrator or the session has no employee id.
        Dim canStage = currentSheet <> 0 AndAlso Access.CanApprove(session, currentStatus) AndAlso
            (session.Role = "Administrator" OrElse Not session.EmployeeId.HasValue OrElse session.EmployeeId.Value <> EmployeeId())
        ' A MajorSignedBy of 0 is treated as unsigned; signing also requires section 1 approved
        ' and a viewer other than the sheet's employee.
        majorSign.Enabled = session.Role = "Command" AndAlso Access.Can(session, "CommandApprove") AndAlso firstApprovedSheet AndAlso
            currentSheet <> 0 AndAlso CLng(currentInfo("MajorSignedBy")) = 0 AndAlso {"Draft", "Rejected", "SupervisorApproved"}.Contains(currentStatus) AndAlso
            (Not session.EmployeeId.HasValue OrElse session.EmployeeId.Value <> EmployeeId())
        majorSign.Text = If(CLng(currentInfo("MajorSignedBy")) <> 0, "Major signed", "Apply Major signature")
        ' At SupervisorApproved only Reject is shown; Approve is hidden.
        stageApprove.Visible = canStage AndAlso currentStatus <> "SupervisorApproved" : stageReject.Visible = canStage
        ' Submitted reads "Supervisor approve"; any other status, for example CommandApproved,
        ' reads "Payroll approve".
        stageApprove.Text = If(currentStatus = "Submitted", "Supervisor approve", If(currentStatus = "SupervisorApproved", "Command approve", "Payroll approve"))
        status.Text = SectionApproval.DisplayStatus(currentInfo).ToUpperInvariant() & " • DSN " & CStr(currentInfo("DSN"))
        UpdateEntrySequence()
        UpdateSectionTitles()
        ' A Draft or Rejected sheet with a section already approved replaces the status line with
        ' the partial-approval text.
        If approvedThrough <> "" AndAlso (currentStatus = "Draft" OrElse currentStatus = "Rejected") Then
            status.Text = If(singleMode, "WEEK 1 APPROVED • WEEK 2 OPEN", "BIWEEKLY 1 APPROVED • BIWEEKLY 2 OPEN")
        End If
        status.ForeColor = If(currentStatus = "Rejected", Color.Firebrick, If(approvedThrough <> "" OrElse currentStatus = "PayrollApproved", Color.FromArgb(36, 104, 71), UiKit.Forest))
        ' Row locks run last, after grid ReadOnly has been settled.
        ApplyRowLocks()
    End Sub
    ''' <summary>
    ''' Skips read-only grids, locked rows and header rows; any rule failure cancels the edit and
    ''' shows the message both on the row and in a dialog.
    ''' </summary>
    Private Sub ValidateCell(ByVal sender As Object, ByVal e As DataGridViewCellValidatingEventArgs)
        Dim sourceGrid = TryCast(sender, DataGridView) : If sourceGrid Is Nothing OrElse sourceGrid.ReadOnly OrElse e.RowIndex < 0 OrElse sourceGrid.Rows(e.RowIndex).ReadOnly Then Return
        Dim columnName = sourceGrid.Columns(e.ColumnIndex).Name, text = Convert.ToString(e.FormattedValue, Globalization.CultureInfo.CurrentCulture).Trim()
        Try
            Dim row = TryCast(sourceGrid.Rows(e.RowIndex).DataBoundItem, TimeEntryRecord)
            ' A row without actual shift hours that already holds punches, totals or old-format
            ' worked hours must get shift hours entered before any clock column is typed.
            If ClockColumns.Contains(columnName) AndAlso text <> "" AndAlso row IsNot Nothing Then
                If Not row.ActualShiftHours.HasValue Then
                    Dim alreadyWorked = (row.WorkedHours > 0D AndAlso Not row.NewWorkFormat) OrElse
                        row.In1 <> "" OrElse row.Out1 <> "" OrElse row.In2 <> "" OrElse row.Out2 <> "" OrElse
                        row.ManualTotal.HasValue OrElse row.SourceTotal.HasValue
                    If alreadyWorked Then Throw New ArgumentException(
                        "Enter actual shift hours first to convert this historical row. Original punches are retained in Source / audit.")
                End If
            End If
            ' NormalizeTime is called only so that its exception rejects a bad time; its result is
            ' discarded.
            If {"OTStart", "OTEnd"}.Contains(columnName) AndAlso text <> "" Then
                TimeMath.NormalizeTime(text)
            ElseIf columnName = "ManualTotal" OrElse columnName = "ActualShiftHours" OrElse HourColumns.Contains(columnName) Then
                If text <> "" Then
                    Dim parsed As Decimal
                    ' Parsing uses the current culture, so "7,5" is accepted where the comma is
                    ' the decimal mark; "24" passes, while "24.5" and "-1" are rejected.
                    If Not Decimal.TryParse(text, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, parsed) OrElse
                            parsed < 0D OrElse parsed > 24D Then
                        Throw New ArgumentException("Enter nonnegative hours no greater than 24.")
                    End If
                End If
            ElseIf columnName = "Reason" AndAlso text.Length > 2000 Then
                Throw New ArgumentException("Explanation is too long (maximum 2000 characters).")
            End If
            ' A valid value clears any earlier error on the row.
            sourceGrid.Rows(e.RowIndex).ErrorText = ""
        Catch ex As Exception
            ' Cancelling keeps the cell in edit mode until the value is corrected.
            e.Cancel = True
            sourceGrid.Rows(e.RowIndex).ErrorText = ex.Message
            MessageBox.Show(ex.Message, "Invalid timesheet entry", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    ''' <summary>
    ''' Recomputes a row's worked hours after an edit, falls back when punches are bad, then
    ''' reapplies punch locks and totals.
    ''' </summary>
    Private Sub UpdateTotal(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        Dim sourceGrid = TryCast(sender, DataGridView)
        If sourceGrid Is Nothing OrElse e.RowIndex < 0 OrElse e.RowIndex >= sourceGrid.Rows.Count OrElse sourceGrid.Rows(e.RowIndex).ReadOnly Then Return
        Dim row = TryCast(sourceGrid.Rows(e.RowIndex).DataBoundItem, TimeEntryRecord)
        If row Is Nothing Then Return
        Try
            ' Other-hours classification is re-run only when the other-hours or explanation column
            ' changed.
            If e.ColumnIndex >= 0 AndAlso {"OtherEntryHours", "Reason"}.Contains(sourceGrid.Columns(e.ColumnIndex).Name) Then row.ClassifyOther()
            ScheduleRest.RecordCallIn(row)
            row.WorkedHours = TimeMath.Compute(row, False)
            ' A missing explanation takes priority over the more-than-24-coded-hours warning.
            sourceGrid.Rows(e.RowIndex).ErrorText = If(row.OtherExplanationMissing, "Other hours require an explanation before approval or printing.", If(row.WorkPlusLeave > 24D, "More than 24 coded hours; review.", ""))
            sourceGrid.InvalidateRow(e.RowIndex)
        Catch
            Try
                ' If anything above throws, Compute is retried with True, and worked hours fall to
                ' 0 if that throws as well.
                row.WorkedHours = TimeMath.Compute(row, True)
            Catch
                row.WorkedHours = 0D
            End Try
            sourceGrid.Rows(e.RowIndex).ErrorText = "Incomplete or invalid punches; correct before approval."
            sourceGrid.InvalidateRow(e.RowIndex)
        End Try
        ' Punch locks and totals are reapplied on every path, using whether approvedThrough covers
        ' the row's WorkDate.
        ApplyPunchLocks(sourceGrid.Rows(e.RowIndex), row, SectionApproval.Locked(approvedThrough, row.WorkDate)) : RefreshTotals()
    End Sub
    ''' <summary>
    ''' The preview is cleared first, so a failure leaves it Nothing and the cards show dashes
    ''' rather than stale balances.
    ''' </summary>
    Private Sub RefreshBenefitPreview()
        benefitPreview = Nothing
        If currentInfo Is Nothing OrElse rowsSource Is Nothing Then Return
        Try
            benefitPreview = PayrollReview.ActiveLeavePreview(session, EmployeeId(), PeriodId(), rowsSource)
        Catch ex As Exception
            UiKit.Notify("Benefit balances unavailable. Refresh to retry. " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds one leave card from the first preview row whose Category matches; without a row it
    ''' shows dashes and the default review text, so its caption gets an asterisk.
    ''' </summary>
    Private Function BenefitCard(ByVal category As String, ByVal width As Integer, ByVal usage As Decimal) As Panel
        Dim row As DataRow = Nothing
        If benefitPreview IsNot Nothing Then row = benefitPreview.AsEnumerable().FirstOrDefault(Function(item) CStr(item("Category")) = category)
        Dim beforeText = "—", afterText = "—", reviewText = "Balance unavailable; refresh to retry.", critical = False
        If row IsNot Nothing Then
            ' "0.##" drops trailing zeros: 8 shows "8" and 12.456 shows "12.46".
            If Not row.IsNull("Before") Then beforeText = CDec(row("Before")).ToString("0.##")
            If Not row.IsNull("Remaining") Then
                afterText = CDec(row("Remaining")).ToString("0.##")
                ' A negative remaining balance, for example -3.5, turns the value red.
                critical = CDec(row("Remaining")) < 0D
            End If
            reviewText = CStr(row("Review"))
        End If
        Dim card = CompactCard(category & If(reviewText <> "", " *", ""), afterText & " h", width)
        card.Height = SummaryCardHeight
        ' Controls(1) is the value label as positioned by CompactCard.
        Dim value = TryCast(card.Controls(1), Label)
        If value IsNot Nothing Then
            value.Font = UiKit.F(14, True)
            If critical Then value.ForeColor = Color.Firebrick
        End If
        Dim detail = UiKit.Label($"Before {beforeText} · Used {usage:0.##}", 8, False, UiKit.Muted)
        detail.AutoSize = False : detail.AutoEllipsis = True
        ' Placed under the title and number, inside the 52-pixel card height.
        detail.SetBounds(8, 31, Math.Max(1, width - 16), 17)
        card.Controls.Add(detail)
        Dim tip = category & " (hours)" & vbCrLf &
            "Available before this sheet, today: " & beforeText & vbCrLf &
            "Used on this sheet: " & usage.ToString("0.##") & vbCrLf &
            "Projected remaining: " & afterText
        If reviewText <> "" Then tip &= vbCrLf & reviewText
        benefitTips.SetToolTip(card, tip)
        ' Each child gets the tooltip too, since hovering a child control does not show its
        ' parent's tooltip.
        For Each child As Control In card.Controls : benefitTips.SetToolTip(child, tip) : Next
        Return card
    End Function
    ''' <summary>
    ''' Splits the card at 57% of its width, but never less than 60 pixels: a width of 200 puts the
    ''' number at x 114 with width 78, and a width of 100 puts it at x 60.
    ''' </summary>
    Private Shared Function CompactCard(ByVal caption As String, ByVal number As String, ByVal width As Integer) As Panel
        Dim card = UiKit.Card(caption, number, width)
        card.Height = SummaryCardHeight
        Dim title = CType(card.Controls(0), Label), value = CType(card.Controls(1), Label)
        Dim numberLeft = Math.Max(60, CInt(width * 0.57))
        title.SetBounds(8, 6, Math.Max(1, numberLeft - 9), 24)
        value.Font = UiKit.F(14, True) : value.TextAlign = ContentAlignment.MiddleRight
        value.SetBounds(numberLeft, 5, Math.Max(1, width - numberLeft - 8), 26)
        Return card
    End Function
    Private Shared Function SummaryColumns(ByVal available As Integer) As Integer
        ' One column per 153 pixels, at least one: 500 gives 3, 1200 gives 7, and 100 gives 1.
        Dim preferred = Math.Max(1, available \ 153)
        ' The strip shows at most seven cards per row.
        Return Math.Min(7, preferred)
    End Function
    Private Shared Function SummaryHeight(ByVal available As Integer, ByVal verticalPadding As Integer) As Integer
        Dim columns = SummaryColumns(available)
        ' Ceiling of seven cards over the column count: 3 columns give 3 rows, so the height is
        ' the padding plus 180.
        Dim rows = (7 + columns - 1) \ columns
        Return verticalPadding + rows * 60
    End Function
End Class
