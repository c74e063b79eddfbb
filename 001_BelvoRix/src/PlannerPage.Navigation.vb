Partial Public NotInheritable Class PlannerPage
    Inherits UserControl

    Private Sub CopyWeek(sender As Object, e As EventArgs)
        Try
            Dim message As String = WorkforceStore.CopyPreviousWeek(session, first, "", SelectedDivision(), SelectedSquad())
            ' Reloading first means the grid already shows the copied shifts when the notice
            ' appears.
            Reload()
            UiKit.Notify(message)
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Sub Paste(sender As Object, e As EventArgs)
        EndPaste()
    End Sub

    Private Sub ToToday(sender As Object, e As EventArgs)
        GoToDay(Date.Today)
    End Sub

    Private Sub Previous(sender As Object, e As EventArgs)
        Try
            Dim dayBefore As Date = first.AddDays(-1)
            ' Snaps to the start of the pay period holding the day before first: if the view
            ' starts on day 15 and that period covers days 1 to 14, the view moves to day 1; if
            ' that day is before the picker's minimum, nothing happens.
            If dayBefore >= picker.MinDate Then GoToDay(Date.ParseExact(CStr(StoreTime.PeriodForDate(dayBefore)("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Sub Advance(sender As Object, e As EventArgs)
        GoToDay(first.AddDays(days))
    End Sub

    Private Sub PeriodChanged(sender As Object, e As EventArgs)
        Reload()
    End Sub

    Private Sub DivisionChanged(sender As Object, e As EventArgs)
        Reload()
    End Sub

    Private Sub SquadChanged(sender As Object, e As EventArgs)
        Reload()
    End Sub

    Private Sub PublishSchedule(sender As Object, e As EventArgs)
        Try

            If MessageBox.Show(Me, "Publish the entire selected pay period to all employees in your authorized scope? Draft additions, changes and removals will become visible.", "Publish schedule", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

            ' The end is inclusive, so with days = 14 from day 1, days 1 through 14 are published.
            Dim count As Integer = WorkforceStore.Publish(session, first, first.AddDays(days - 1))

            Reload()
            WorkforceToast.Show(FindForm(), $"Schedule published • {count} changed assignments")

        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub

    Private Function StartsWithinPicker(r As DataRow) As Boolean
        ' StartDate must be yyyy-MM-dd text; rows whose period starts after the picker's maximum
        ' are rejected.
        Return Date.ParseExact(CStr(r("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) <= picker.MaxDate
    End Function

    Private Function GroupOfRow(r As DataRow) As String
        Return RosterGroup(r)
    End Function

    Private Function IsDraftInView(r As DataRow) As Boolean
        ' Draft rows pass when StartAt is on or after first; no upper bound is checked.
        Return CStr(r("Status")) = "Draft" AndAlso Not (WorkforceStore.ParseStamp(r("StartAt")) < first)
    End Function

    Private NotInheritable Class JoinedCard
        Public Property Tile As ShiftTile
        Public Property Bounds As Rectangle
        Public Property Visible As Rectangle
    End Class
End Class
