''' <summary>
''' Shared helpers that keep the PayPeriods table on the 28-day grid, moving timesheets and entries
''' when draft periods merge; the private constructor stops instances.
''' </summary>
Public NotInheritable Class BiweeklyPeriods
    ''' <summary>
    ''' Anchor for the continuous 28-day cycle, which starts November 1, 2026.
    ''' </summary>
    Private Shared ReadOnly CycleAnchor As New DateTime(2026, 11, 1)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Parses a stored date column that must be exactly yyyy-MM-dd, read with the invariant
    ''' culture; any other text makes ParseExact throw, which inside Ensure rolls the whole pass
    ''' back.
    ''' </summary>
    Private Shared Function Day(ByVal value As Object) As DateTime
        Return DateTime.ParseExact(CStr(value), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' True for a 14-day period counted inclusively with SplitDays 14, so 2026-11-01 to 2026-11-14
    ''' gives 13 days of difference and qualifies.
    ''' </summary>
    Public Shared Function IsSingle(ByVal info As DataRow) As Boolean
        Return (Day(info("EndDate")) - Day(info("StartDate"))).Days = 13 AndAlso
               CInt(info("SplitDays")) = 14
    End Function

    ''' <summary>
    ''' Builds display names such as "11-01-2026 - 11-28-2026"; the invariant culture keeps the
    ''' separators fixed whatever the machine locale.
    ''' </summary>
    Private Shared Function PeriodName(ByVal first As DateTime, ByVal last As DateTime) As String
        Return first.ToString("MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture) & " - " &
               last.ToString("MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A date is a cycle start only on or after the anchor and a whole number of 28-day steps from
    ''' it: 2026-11-29 (28 days) qualifies, 2026-11-15 (14 days) does not, and nothing before the
    ''' anchor ever does.
    ''' </summary>
    Private Shared Function IsCycleStart(ByVal first As DateTime) As Boolean
        Return first >= CycleAnchor AndAlso ((first - CycleAnchor).Days Mod 28 = 0)
    End Function

    ''' <summary>
    ''' A period may change shape only when none of its sheets has left Draft, carries an
    ''' ApprovedThrough value or a nonzero ScheduledSecond, and none of its entries falls outside
    ''' first..last.
    ''' </summary>
    Private Shared Function CanReshape(ByVal c As Microsoft.Data.Sqlite.SqliteConnection, ByVal id As Long, ByVal first As DateTime, ByVal last As DateTime) As Boolean
        Return CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Timesheets WHERE PeriodId=@p AND (Status<>'Draft' OR ApprovedThrough<>'' OR ScheduledSecond<>0)", "@p", id)) = 0 AndAlso
               CInt(Database.Scalar(c, "SELECT COUNT(*) FROM TimeEntries e JOIN Timesheets t ON t.Id=e.TimesheetId WHERE t.PeriodId=@p AND (e.WorkDate<@a OR e.WorkDate>@b)", "@p", id, "@a", Database.Iso(first), "@b", Database.Iso(last))) = 0
    End Function

    ''' <summary>
    ''' The schedule is machine-controlled. Related draft pay periods are
    ''' merged into 28-day cycles, then the chain is seamlessly generated six
    ''' months past today or at the end of the calendar year, whichever comes
    ''' first. Consecutive launches simply continue the chain; nothing is
    ''' deleted except for merged draft periods that no historical or live
    ''' timesheet history was allowed to depend upon.
    ''' </summary>
    Public Shared Function AutomaticCutoff(ByVal today As DateTime) As DateTime
        ' Outside the anchor's year the MinValue result stops EnsureHorizon outright; a direct
        ' Ensure call still merges and migrates but extends and creates nothing, because no date
        ' passes the cutoff checks.
        If today.Year <> CycleAnchor.Year Then
            Return DateTime.MinValue
        End If

        Dim sixMonths As DateTime = today.Date.AddMonths(6)
        Dim yearEnd As New DateTime(today.Year, 12, 31)
        ' For 2026-03-15 the cutoff is 2026-09-15; for 2026-11-10 six months lands in 2027, so
        ' 2026-12-31 wins.
        Return If(sixMonths >= yearEnd, yearEnd, sixMonths)
    End Function

    ''' <summary>
    ''' Cheap read-only check so Ensure, which takes the write lock, runs only when the schedule
    ''' falls short of the horizon.
    ''' </summary>
    Public Shared Sub EnsureHorizon(ByVal c As Microsoft.Data.Sqlite.SqliteConnection,
                                    ByVal today As DateTime)
        Dim cutoff As DateTime = AutomaticCutoff(today)
        If cutoff = DateTime.MinValue Then Return

        ' A single 28-day cycle requires at most its closing edge, 27 days
        ' past the slate's beginning, to be inside the six-month window.
        Dim tail As String = Convert.ToString(Database.Scalar(c, "SELECT MAX(EndDate) FROM PayPeriods"), Globalization.CultureInfo.InvariantCulture)
        ' ISO dates compare ordinally in date order; an empty table yields an empty string, which
        ' sorts first and forces Ensure. With cutoff 2026-12-31 the bar is 2026-12-04, so a tail
        ' ending 2026-11-28 triggers Ensure and one ending 2026-12-26 does not.
        If String.CompareOrdinal(tail, Database.Iso(cutoff.AddDays(-27))) < 0 Then
            Ensure(c, today)
        End If
    End Sub

    ''' <summary>
    ''' BEGIN IMMEDIATE takes SQLite's write lock up front, so concurrent launches run one after
    ''' another, and any failure undoes merges, extension, new periods and migration together.
    ''' </summary>
    Public Shared Sub Ensure(ByVal c As Microsoft.Data.Sqlite.SqliteConnection, ByVal today As DateTime)
        Dim cutoff As DateTime = AutomaticCutoff(today)

        Database.Execute(c, "BEGIN IMMEDIATE")
        Try
            ' Merge pattern: two adjacent 14-day drafts forming the first and
            ' second halves of one 28-day cycle become one cycle. This
            ' preserves daily entry IDs; only unedited draft sheets are moved,
            ' then the retired second pay period is removed.
            Dim periods As DataTable = Database.Table(c, "SELECT * FROM PayPeriods ORDER BY StartDate")
            ' Iterates a snapshot taken before any merge; a second half deleted later is still
            ' listed but is skipped at the next check, being 14 days off the grid.
            For Each info As DataRow In periods.Rows
                Dim first As DateTime = Day(info("StartDate"))
                Dim last As DateTime = Day(info("EndDate"))
                Dim seedId As Long = CLng(info("Id"))
                If Not IsCycleStart(first) OrElse (last - first).Days <> 13 OrElse CInt(info("SplitDays")) <> 14 Then
                    Continue For
                End If

                Dim secondFirst As DateTime = first.AddDays(14)
                Dim secondLast As DateTime = first.AddDays(27)
                ' A cycle that would cross into the next year is not merged, e.g. a seed on
                ' 2026-12-27 would end 2027-01-23.
                If secondLast.Year <> CycleAnchor.Year Then Continue For

                Dim secondTable As DataTable = Database.Table(c, "SELECT * FROM PayPeriods WHERE StartDate=@a AND EndDate=@b AND SplitDays=14", "@a", Database.Iso(secondFirst), "@b", Database.Iso(secondLast))
                ' Exactly one matching second half is required; none or duplicates leave both
                ' periods alone.
                If secondTable.Rows.Count <> 1 Then Continue For
                Dim second As DataRow = secondTable.Rows(0)
                Dim secondId As Long = CLng(second("Id"))

                ' Merging needs equal overtime and personal-day settings, no third period
                ' overlapping the combined 28 days, both halves still reshapeable, and no employee
                ' holding two different non-empty position titles across the halves.
                If CDec(info("OTThreshold")) <> CDec(second("OTThreshold")) OrElse
                   CDec(info("PersonalDayHours")) <> CDec(second("PersonalDayHours")) OrElse
                   CInt(Database.Scalar(c, "SELECT COUNT(*) FROM PayPeriods WHERE Id NOT IN (@p,@q) AND NOT(EndDate<@a OR StartDate>@b)", "@p", seedId, "@q", secondId, "@a", Database.Iso(first), "@b", Database.Iso(secondLast))) <> 0 OrElse
                   Not CanReshape(c, seedId, first, last) OrElse
                   Not CanReshape(c, secondId, secondFirst, secondLast) OrElse
                   CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Timesheets a JOIN Timesheets b ON a.EmployeeId=b.EmployeeId WHERE a.PeriodId=@p AND b.PeriodId=@q AND a.PositionTitle<>b.PositionTitle AND a.PositionTitle<>'' AND b.PositionTitle<>''", "@p", seedId, "@q", secondId)) <> 0 Then
                    Continue For
                End If

                For Each old As DataRow In Database.Table(c, "SELECT * FROM Timesheets WHERE PeriodId=@q", "@q", secondId).Rows
                    Dim oldSheet As Long = CLng(old("Id"))
                    Dim collision As DataTable = Database.Table(c, "SELECT Id FROM Timesheets WHERE PeriodId=@p AND EmployeeId=@e", "@p", seedId, "@e", old("EmployeeId"))
                    ' With no sheet in the seed period the whole sheet moves; its first-half
                    ' scheduled hours become second-half hours because it now covers days 15 to
                    ' 28.
                    If collision.Rows.Count = 0 Then
                        Database.Execute(c, "UPDATE Timesheets SET PeriodId=@p,ScheduledSecond=ScheduledFirst,ScheduledFirst=0,Revision=Revision+1 WHERE Id=@old", "@p", seedId, "@old", oldSheet)
                    Else
                        ' Otherwise the entries move to the existing sheet, keeping their IDs, and
                        ' the sheet takes the hours, fills an empty title and gets a revision
                        ' above both; CanReshape ensured ScheduledSecond was zero, so nothing is
                        ' overwritten.
                        Dim targetSheet As Long = CLng(collision.Rows(0)("Id"))
                        Database.Execute(c, "UPDATE TimeEntries SET TimesheetId=@target WHERE TimesheetId=@old", "@target", targetSheet, "@old", oldSheet)
                        Database.Execute(c, "UPDATE Timesheets SET ScheduledSecond=@hours,PositionTitle=CASE WHEN PositionTitle='' THEN @title ELSE PositionTitle END,Revision=MAX(Revision,@rev)+1 WHERE Id=@target", "@hours", old("ScheduledFirst"), "@title", old("PositionTitle"), "@rev", old("Revision"), "@target", targetSheet)
                        Database.Execute(c, "DELETE FROM Timesheets WHERE Id=@old", "@old", oldSheet)
                        Database.Audit(c, Nothing, "MergeBiweekly", "Timesheet", oldSheet.ToString(), "Draft sheet consolidated into " & targetSheet.ToString() & "; daily entry IDs retained.", oldSheet.ToString(), targetSheet.ToString())
                    End If
                Next

                ' By now no timesheet points at the second period, so deleting it leaves no
                ' orphans.
                Database.Execute(c, "DELETE FROM PayPeriods WHERE Id=@q", "@q", secondId)
                Database.Execute(c, "UPDATE PayPeriods SET Name=@n,EndDate=@b,SplitDays=14 WHERE Id=@p", "@n", PeriodName(first, secondLast), "@b", Database.Iso(secondLast), "@p", seedId)
                ' Every sheet in the widened period gets a revision bump, including ones that did
                ' not move.
                Database.Execute(c, "UPDATE Timesheets SET Revision=Revision+1 WHERE PeriodId=@p", "@p", seedId)
                Database.Audit(c, Nothing, "MergeBiweekly", "PayPeriod", seedId.ToString(), "Combined draft pay periods into one 28-day cycle; retired period " & secondId.ToString(), secondId.ToString(), seedId.ToString())
            Next

            ' If the latest draft cycle is shorter than 28 days and untouched,
            ' extend it to the full cycle before adding the next periods.
            Dim tail As DataTable = Database.Table(c, "SELECT * FROM PayPeriods ORDER BY EndDate DESC LIMIT 1")
            ' With an empty table generation starts at the anchor with 80 overtime and 8
            ' personal-day hours; otherwise the latest period's values are carried forward.
            Dim nextStart As DateTime = CycleAnchor
            Dim otThreshold As Object = 80D
            Dim personalDayHours As Object = 8D
            If tail.Rows.Count > 0 Then
                Dim latest As DataRow = tail.Rows(0)
                Dim latestStart As DateTime = Day(latest("StartDate"))
                Dim latestEnd As DateTime = Day(latest("EndDate"))
                Dim latestId As Long = CLng(latest("Id"))
                otThreshold = latest("OTThreshold")
                personalDayHours = latest("PersonalDayHours")

                ' A short tail starting on the grid grows only if its full 28 days fit by the
                ' cutoff: 2026-11-29..2026-12-05 extends to 2026-12-26 under a 2026-12-31 cutoff.
                If latestStart.AddDays(27) <= cutoff AndAlso IsCycleStart(latestStart) AndAlso (latestEnd - latestStart).Days < 27 AndAlso CInt(latest("SplitDays")) = 14 AndAlso CanReshape(c, latestId, latestStart, latestEnd) Then
                    latestEnd = latestStart.AddDays(27)
                    Database.Execute(c, "UPDATE PayPeriods SET Name=@n,EndDate=@b,SplitDays=14 WHERE Id=@p", "@n", PeriodName(latestStart, latestEnd), "@b", Database.Iso(latestEnd), "@p", latestId)
                    Database.Execute(c, "UPDATE Timesheets SET Revision=Revision+1 WHERE PeriodId=@p", "@p", latestId)
                    Database.Audit(c, Nothing, "ExtendBiweekly", "PayPeriod", latestId.ToString(), "Extended final draft cycle to 28 days without changing entries.", "", "")
                End If
                nextStart = latestEnd.AddDays(1)
            End If

            While nextStart <= cutoff
                Dim nextEnd As DateTime = nextStart.AddDays(27)
                If nextStart >= CycleAnchor Then
                    ' Off-grid starts end the day before the next boundary: 2026-11-11 is 10 days
                    ' in, so the period ends 17 days later on 2026-11-28; starts before the anchor
                    ' take a plain 28 days.
                    Dim offset As Integer = (nextStart - CycleAnchor).Days Mod 28
                    If offset <> 0 Then
                        nextEnd = nextStart.AddDays(27 - offset)
                    End If
                End If
                ' Periods are never cut short at the cutoff; with 2026-12-31 the run stops after
                ' 2026-11-29..2026-12-26 because the next would end 2027-01-23.
                If nextEnd > cutoff Then Exit While

                Database.Execute(c, "INSERT INTO PayPeriods(Name,StartDate,EndDate,SplitDays,OTThreshold,PersonalDayHours) VALUES(@n,@a,@b,14,@ot,@personal)", "@n", PeriodName(nextStart, nextEnd), "@a", Database.Iso(nextStart), "@b", Database.Iso(nextEnd), "@ot", otThreshold, "@personal", personalDayHours)
                nextStart = nextEnd.AddDays(1)
            End While

            ' One-time step keyed on an AppSettings row: entirely blank entries on draft,
            ' unapproved sheets whose period has not ended are set to automatic rest mode.
            If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM AppSettings WHERE Key='BiweeklyRestMigration'")) = 0 Then
                Database.Execute(c, "UPDATE TimeEntries SET RestMode='Auto' WHERE IsOff=0 AND COALESCE(In1,'')='' AND COALESCE(Out1,'')='' AND COALESCE(In2,'')='' AND COALESCE(Out2,'')='' AND ManualTotal IS NULL AND SourceTotal IS NULL AND WorkedHours=0 AND Vacation=0 AND Holiday=0 AND Sick=0 AND Personal=0 AND Comp=0 AND Corps=0 AND Bereavement=0 AND OtherHours=0 AND OTLogged=0 AND Reason='' AND LegacyExtra='' AND TimesheetId IN (SELECT t.Id FROM Timesheets t JOIN PayPeriods p ON p.Id=t.PeriodId WHERE t.Status='Draft' AND t.ApprovedThrough='' AND p.EndDate>=@today)", "@today", Database.Iso(today))
                ' The marker is written inside the same transaction, so a rollback also undoes it
                ' and the migration runs again next time.
                Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES('BiweeklyRestMigration','1')")
            End If

            Database.Execute(c, "COMMIT")
        Catch
            ' Rolls back and rethrows the original exception so the caller sees the real failure.
            Database.Execute(c, "ROLLBACK")
            Throw
        End Try
    End Sub
End Class
