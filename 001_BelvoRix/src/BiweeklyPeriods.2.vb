Imports System.Globalization
Imports Microsoft.Data.Sqlite

''' <summary>
''' The confirmed 2026 payroll cycle and the generation of unconfirmed future cycles.
''' </summary>
Public Module BiweeklyPeriods

    Private ReadOnly _anchor As New Date(2026, 1, 4, 0, 0, 0, DateTimeKind.Unspecified)

    ''' <summary>
    ''' Generates unconfirmed periods until candidate starts pass three years beyond throughDate. It
    ''' opens no transaction itself, so the caller's scope decides whether the inserts and log
    ''' updates commit together. Each candidate gets a generation-log row and an overlap check, then
    ''' either becomes an inserted period or records a conflict that stops the loop.
    ''' </summary>
    Public Sub EnsureHorizon(c As SqliteConnection, throughDate As Date)
        Dim latestStart = CType(Database.Scalar(c, "SELECT StartDate FROM PayPeriods ORDER BY StartDate DESC LIMIT 1"), String)
        ' StartDate is stored as yyyy-MM-dd text, so it is parsed with the invariant culture. The
        ' next candidate begins 28 days after the newest stored start, and the anchor is used only
        ' when PayPeriods is empty.
        Dim nextStart = If(Not String.IsNullOrEmpty(latestStart), Date.ParseExact(latestStart, "yyyy-MM-dd", CultureInfo.InvariantCulture).AddDays(28), _anchor)
        Dim targetEnd = throughDate.AddYears(3)

        While nextStart <= targetEnd
            Dim attemptDate = nextStart.ToString("yyyy-MM-dd")
            ' The log row is keyed by the candidate start, and INSERT OR IGNORE keeps any existing
            ' row. A start already logged as Conflict or Resolved therefore keeps its outcome
            ' until the updates below change it.
            Database.Execute(
                c,
                "INSERT OR IGNORE INTO PayPeriodGenerationLog(Id,PeriodStart,Outcome,AttemptedUtc) VALUES(@id,@date,'Created',@now)",
                "@id", "payroll-create-" & attemptDate, "@date", attemptDate, "@now", Database.NowUtc())

            Dim nextEnd = nextStart.AddDays(27)
            ' Two inclusive ranges overlap unless one ends before the other begins. Example: an
            ' existing row for days 0-27 and a candidate for days 20-47 overlap, because neither
            ' EndDate<start nor StartDate>end holds. Comparing as text works because both sides
            ' use the same yyyy-MM-dd form.
            Dim overlapCount = CInt(Database.Scalar(
                c,
                "SELECT COUNT(*) FROM PayPeriods WHERE NOT(EndDate<@start OR StartDate>@end)",
                "@start", Database.Iso(nextStart), "@end", Database.Iso(nextEnd)))
            If overlapCount > 0 Then
                Dim attemptId = "payroll-create-" & attemptDate
                ' A Resolved attempt is never turned back into a conflict. The update also matches
                ' an attempt already marked Conflict, so while the conflict stays unresolved, each
                ' call audits it again and shows the warning again.
                Dim updated = Database.Execute(
                    c,
                    "UPDATE PayPeriodGenerationLog SET Outcome='Conflict',Reason='Overlap with an existing payroll record; confirm official dates or correct the record.',AttemptedUtc=@now WHERE Id=@id AND Outcome<>'Resolved'",
                    "@id", attemptId, "@now", Database.NowUtc())
                If updated = 1 Then
                    Database.Audit(c, Nothing, "PayPeriodCreationBlocked", "PayPeriodGeneration", attemptId, attemptDate, "", "Conflict")
                    MessageBox.Show(
                        "Automatic payroll-period creation is paused because " & attemptDate & " overlaps an existing record. Confirm correct official dates before continuing.",
                        "Payroll Cycle Review Required",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)
                End If
                ' Generation stops at the first conflict. No later candidate is tried in this
                ' call, so the horizon stays short until the conflict is repaired.
                Exit While
            End If

            Dim rowCount = Database.Execute(
                c,
                "INSERT OR IGNORE INTO PayPeriods(Name,StartDate,EndDate,SplitDays) VALUES(@n,@s,@e,@split)",
                "@n", nextStart.ToString("MM-dd-yyyy") & " - " & (nextStart.AddDays(27)).ToString("MM-dd-yyyy"),
                "@s", Database.Iso(nextStart), "@e", Database.Iso(nextStart.AddDays(27)), "@split", 14)
            If rowCount = 1 Then
                Dim attemptId = "payroll-create-" & attemptDate
                ' This audit carries no actor. That keeps automatic rows from counting as HR /
                ' admin entered, because RepairPeriodConflict and AdminPayPeriods both require
                ' ActorUserId to be present.
                Dim periodId = CType(Database.Scalar(c, "SELECT last_insert_rowid()"), Long)
                Database.Audit(c, Nothing, "AddPeriod", "PayPeriod", CStr(periodId),
                               Database.Iso(nextStart) & " through " & Database.Iso(nextStart.AddDays(27)), "", "Unconfirmed")
                Database.Execute(c,
                               "UPDATE PayPeriodGenerationLog SET Outcome='Resolved',Reason='Created and locked as an unconfirmed automatic row.',CreatedPeriodId=@period,AttemptedUtc=@now WHERE Id=@id",
                               "@id", attemptId, "@now", Database.NowUtc(), "@period", periodId)
            End If

            nextStart = nextStart.AddDays(28)
        End While
    End Sub

    ''' <summary>
    ''' Correct a previously recorded period conflict. Only a replacement row already confirmed
    ''' by HR / an administrator may repair it; the rejected dates remain manually editable.
    ''' </summary>
    Public Sub RepairPeriodConflict(s As UserSession, attemptId As String, replacementPeriodId As Long)
        If Not Access.Can(s, "ManagePeriods") OrElse Not {"Administrator", "HR"}.Contains(s.Role) Then Throw New UnauthorizedAccessException()
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            ' BEGIN IMMEDIATE takes the write lock before the checks run. No other writer can then
            ' add an overlapping period between the overlap test and the log update.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim replacement = Database.Table(c, "SELECT StartDate,EndDate FROM PayPeriods WHERE Id=@id", "@id", replacementPeriodId)
                If replacement.Rows.Count <> 1 Then Throw New ArgumentException("Replacement period not found.")
                Dim start = CStr(replacement.Rows(0)("StartDate")), finish = CStr(replacement.Rows(0)("EndDate"))
                Dim overlaps = Database.Table(c, "SELECT Id,Name FROM PayPeriods WHERE Id<>@id AND NOT(EndDate<@start OR StartDate>@end)",
                                              "@id", replacementPeriodId, "@start", start, "@end", finish)
                If overlaps.Rows.Count > 0 Then Throw New ArgumentException("Replacement dates still overlap period " & CStr(overlaps.Rows(0)("Name")) & ".")
                ' The replacement is accepted only if an AddPeriod or ConfirmPeriod audit with a
                ' non-null actor exists for it. This rules out rows created by EnsureHorizon.
                Dim replacementRowCount = CInt(Database.Scalar(c,
                               "SELECT COUNT(*) FROM AuditLog WHERE EntityType='PayPeriod' AND EntityId=@replacement AND ActorUserId IS NOT NULL AND Action IN ('AddPeriod','ConfirmPeriod')",
                               "@replacement", replacementPeriodId.ToString))
                If replacementRowCount = 0 Then Throw New ArgumentException("Only replacement dates entered or confirmed by an HR user or administrator can repair this conflict.")
                ' Only an attempt still in Conflict is matched. Repairing twice, or repairing an
                ' unknown id, affects no row; the error below then rolls back.
                Dim rowCount = Database.Execute(c,
                               "UPDATE PayPeriodGenerationLog SET Outcome='Resolved',Reason='Repaired with reviewed replacement dates.',CreatedPeriodId=@period,AttemptedUtc=@now WHERE Id=@id AND Outcome='Conflict'",
                               "@id", attemptId, "@now", Database.NowUtc(), "@period", replacementPeriodId)
                If rowCount <> 1 Then Throw New InvalidOperationException("No pending period-generation conflict was found.")
                Database.Audit(c, New Long?(s.Id), "RepairPeriodGeneration", "PayPeriodGeneration", attemptId, "Replacement period " & replacementPeriodId.ToString, "Conflict", "Resolved")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub

End Module
