Option Strict On
Imports System.ComponentModel

Partial Public NotInheritable Class TimesheetPage
    Inherits UserControl

    ' Unsaved-change baseline.

    Private Sub ExportClicked(sender As Object, e As EventArgs)
        Try
            ' Export needs loaded rows and a True result from SavePendingOnLeave; a False result
            ' cancels the export silently.
            If rowsSource Is Nothing OrElse Not SavePendingOnLeave() Then Exit Sub
            Dim info As DataRow = StoreTime.SheetInfo(session, EmployeeId(), PeriodId())
            ' The suggested file name is built from the sheet's DSN and StartDate columns as text,
            ' for example TALRENO_Timesheet_<DSN>_<StartDate>.xlsx.
            Using dialog As New SaveFileDialog With {.Filter = "Excel workbook (*.xlsx)|*.xlsx", .FileName = "TALRENO_Timesheet_" & CStr(info("DSN")) & "_" & CStr(info("StartDate")) & ".xlsx"}
                ' Only the in-memory rows are written to the chosen workbook, so an export never
                ' touches stored records.
                If dialog.ShowDialog() = DialogResult.OK Then ExcelIO.ExportTimesheet(dialog.FileName, info, rowsSource.ToList()) : UiKit.Notify("Excel copy exported. Database records unchanged.")
            End Using
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Sub ImportClicked(sender As Object, e As EventArgs)
        If Not Access.Can(session, "Import") Then Exit Sub
        ' Any non-empty approvedThrough blocks import, even when the status would allow it. This
        ' check runs before the status check.
        If approvedThrough <> "" Then UiKit.Notify("Reopen the timesheet before importing Excel into an approved section.") : Exit Sub
        ' Only Draft or Rejected sheets accept an import. Any other status shows a warning and
        ' stops.
        If currentStatus <> "Draft" AndAlso currentStatus <> "Rejected" Then MessageBox.Show("Reopen the period before importing.", "Locked timesheet", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
        If Not SavePendingOnLeave() Then Exit Sub
        Try
            Using dialog As New OpenFileDialog With {.Filter = "Excel workbooks (*.xlsx)|*.xlsx"}
                ' Reload runs after a successful import so the grids show the imported rows. If
                ' the import throws, Reload and the notice are skipped and the error is shown
                ' instead.
                If dialog.ShowDialog() = DialogResult.OK Then Dim imported As Integer = ExcelIO.ImportSelectedPeriod(dialog.FileName, session, EmployeeId(), PeriodId()) : Reload() : UiKit.Notify($"Imported {imported} dated rows; changes audited.")
            End Using
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Sub PrintClicked(sender As Object, e As EventArgs)
        Try
            If currentInfo Is Nothing OrElse rowsSource Is Nothing OrElse Not SavePendingOnLeave() Then Exit Sub
            Dim info As DataRow = StoreTime.SheetInfo(session, EmployeeId(), PeriodId())
            ' The sheet row is fetched again and its SheetId and Revision are compared with the
            ' loaded values. For example, a stored revision of 4 against a loaded 3 throws here,
            ' and the Catch below shows the message.
            If CLng(info("SheetId")) <> currentSheet OrElse CInt(info("Revision")) <> currentRevision Then Throw New InvalidOperationException("This timesheet changed since loading. Refresh before printing.")
            ' The scheduled totals held on the page overwrite the freshly fetched row, so the
            ' preview uses the page's values.
            info("ScheduledFirst") = scheduledFirst : info("ScheduledSecond") = scheduledSecond
            Dim printEntries As List(Of TimeEntryRecord) = PrintTimesheet.EntriesForPrint(info, rowsSource)
            ' An "Other" override with no explanation is incomplete in any unlocked
            ' state, not just a pending submission.
            If New String() {"Draft", "Rejected", "Submitted"}.Contains(CStr(info("Status"))) AndAlso printEntries.Any(Function(r) r.OtherExplanationMissing AndAlso Not SectionApproval.Locked(CStr(info("ApprovedThrough")), r.WorkDate)) Then Throw New InvalidOperationException("Enter an explanation for Other hours before printing.")
            ' This is True only when a grid is editable and the current fingerprint differs from
            ' the saved baseline. If both grids are read-only, it is always False.
            Dim pendingChanges As Boolean = (Not topGrid.ReadOnly OrElse Not bottomGrid.ReadOnly) AndAlso Fingerprint(Nothing) <> savedFingerprint
            Dim leave As DataTable = PayrollReview.PrintLeaveBalances(session, EmployeeId(), PeriodId(), printEntries)
            ' Signatures are looked up for the exact SheetId and Revision that passed the check
            ' above.
            Dim printMarks As Dictionary(Of String, SignatureStore.Mark) = SignatureStore.ForPrint(session, "Timesheet", CLng(info("SheetId")), CInt(info("Revision")))
            PrintTimesheet.ShowPreview(info, printEntries, leave, pendingChanges, printMarks)
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Double buffering draws the panel off-screen first, which reduces flicker while its cards
    ''' redraw.
    ''' </summary>
    Private NotInheritable Class BufferedSummaryPanel : Inherits FlowLayoutPanel
        Public Sub New()
            DoubleBuffered = True
        End Sub
    End Class

    ''' <summary>
    ''' Yields topGrid and then bottomGrid, so callers can handle both grids in one loop.
    ''' </summary>
    Private Iterator Function AllGrids() As IEnumerable(Of DataGridView)
        Yield topGrid : Yield bottomGrid
    End Function

End Class
