Friend Module WorkspaceState
    ' Updates a combo box's Items only when its option list actually changes,
    ' or when nothing is selected although options exist.  The selection is
    ' kept by value; when that value is gone it falls to the first entry.
    Friend Sub RefreshOptions(box As ComboBox, options As String())
        ' Items are compared as strings against options in order, so a reordered list counts as
        ' changed.
        Dim unchanged As Boolean = box.Items.Cast(Of Object)().
            Select(Function(item) Convert.ToString(item)).SequenceEqual(options)
        ' An unchanged list is rebuilt anyway when it has options but no selection, so the box
        ' lands on an entry.
        If unchanged AndAlso (box.SelectedIndex >= 0 OrElse options.Length = 0) Then
            Return
        End If

        ' The text is captured before Clear, which would drop the current selection.
        Dim current As String = box.Text
        box.BeginUpdate()
        ' The Finally ensures EndUpdate runs even if AddRange throws, so painting is never left
        ' suspended.
        Try
            box.Items.Clear()
            box.Items.AddRange(options.Cast(Of Object)().ToArray())
            ' Matching ignores case and takes the first hit. With options {"A","B"}, a current "b"
            ' gives 1, a current "C" falls to 0, and an empty list gives -1.
            Dim kept As Integer = Array.FindIndex(options, Function(v) String.Equals(v, current, StringComparison.OrdinalIgnoreCase))
            box.SelectedIndex = If(kept >= 0, kept, If(options.Length > 0, 0, -1))
        Finally
            box.EndUpdate()
        End Try
    End Sub

    ' Swaps a combo box's underlying DataSource to a freshly loaded data table
    ' when the option list has actually changed, preserving the operator's
    ' selection by value.
    Friend Sub RefreshChoices(box As ComboBox, fresh As DataTable)
        ' SelectedValue is read before the DataSource is swapped, because rebinding resets the
        ' selection.
        Dim current As Object = box.SelectedValue
        Dim oldTable As DataTable = TryCast(box.DataSource, DataTable)

        ' A source that is not a DataTable always rebinds. Otherwise the tables count as equal
        ' when column count, row count and every row's values match in order; column names are not
        ' compared. An equal table leaves the box and its selection untouched.
        If oldTable Is Nothing OrElse oldTable.Columns.Count <> fresh.Columns.Count OrElse
           oldTable.Rows.Count <> fresh.Rows.Count OrElse
           Not Enumerable.Range(0, oldTable.Rows.Count).
               All(Function(i) oldTable.Rows(i).ItemArray.SequenceEqual(fresh.Rows(i).ItemArray)) Then

            ' The display and value members are reapplied after binding, so the box keeps showing
            ' and returning the same columns.
            Dim valueMember As String = box.ValueMember
            Dim displayMember As String = box.DisplayMember
            box.DataSource = fresh
            box.DisplayMember = displayMember
            box.ValueMember = valueMember

            ' The old value is restored only if it is a real value rather than a DataRowView, and
            ' a fresh row holds an equal one. Object.Equals compares boxed types, so an Integer 5
            ' does not match a Long 5.
            If current IsNot Nothing AndAlso Not TypeOf current Is DataRowView AndAlso
               fresh.Columns.Contains(valueMember) AndAlso
               fresh.AsEnumerable().Any(Function(r) Object.Equals(r(valueMember), current)) Then
                box.SelectedValue = current
            Else
                ' Otherwise the first row is chosen, or nothing when the table is empty.
                box.SelectedIndex = If(box.Items.Count > 0, 0, -1)
            End If
        End If
    End Sub

    ' Lets the page that is shown resume when the workspace returns.
    Friend Sub RefreshPage(page As Control)
        ' The types are tested in this order and the first match resumes and exits. A control of
        ' any other type, or Nothing, is left alone.
        If TypeOf page Is OperationsPage Then
            DirectCast(page, OperationsPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is CommunicationPage Then
            DirectCast(page, CommunicationPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is SupportPage Then
            DirectCast(page, SupportPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is TimesheetPage Then
            DirectCast(page, TimesheetPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is PlannerPage Then
            DirectCast(page, PlannerPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is LeavePage Then
            DirectCast(page, LeavePage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is LeaveCenterPage Then
            DirectCast(page, LeaveCenterPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is CoveragePage Then
            DirectCast(page, CoveragePage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is MyWeekPage Then
            DirectCast(page, MyWeekPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is DashboardPage Then
            DirectCast(page, DashboardPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is PayrollWorkspace Then
            DirectCast(page, PayrollWorkspace).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is PayrollReviewPage Then
            DirectCast(page, PayrollReviewPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is PayPage Then
            DirectCast(page, PayPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is TimeClockPage Then
            DirectCast(page, TimeClockPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is RolesPage Then
            DirectCast(page, RolesPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is EmployeesPage Then
            DirectCast(page, EmployeesPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is AccountsPage Then
            DirectCast(page, AccountsPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is PeriodsPage Then
            DirectCast(page, PeriodsPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is LookupPage Then
            DirectCast(page, LookupPage).ResumeWorkspace() : Exit Sub
        End If
        If TypeOf page Is AuditPage Then
            DirectCast(page, AuditPage).ResumeWorkspace() : Exit Sub
        End If
    End Sub
End Module
