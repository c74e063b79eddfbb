Public NotInheritable Class StoreHR
    ''' <summary>
    ''' Leave categories that have their own hour column in TimeEntries. ApplyDueSchedules uses the
    ''' category name directly as that column name, so only these names may reach that SQL.
    ''' </summary>
    Private Shared ReadOnly TimeCategories() As String = {"Vacation", "Holiday", "Sick", "Personal", "Comp", "Corps", "Bereavement"}
    ''' <summary>
    ''' Every category the ledger accepts: the timesheet categories plus two ledger-only ones. The
    ''' ledger-only ones can be credited or adjusted but never scheduled as a timesheet "Use".
    ''' </summary>
    Private Shared ReadOnly Categories() As String = TimeCategories.Concat(New String() {"Military Leave", "Other"}).ToArray
    ''' <summary>
    ''' A private constructor leaves the class as a holder of shared methods only.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds one row per category: the baseline hours, plus active positive ledger deltas, minus
    ''' active negative ones, counted from the baseline date through throughDate. For example, an
    ''' opening of 40 with credits of 8 and 4 and a use of -6 gives Added 12, Used 6, Available 46.
    ''' </summary>
    Public Shared Function Balances(s As UserSession, employeeId As Long, Optional throughDate As DateTime = Nothing) As DataTable
        ' Without ViewHR, a caller may still read the balances of the employee linked to their own
        ' session, and no other.
        If Not Access.Can(s, "ViewHR") AndAlso (Not s.EmployeeId.HasValue OrElse s.EmployeeId.Value <> employeeId) Then Throw New UnauthorizedAccessException()
        ' An omitted DateTime arrives as its default value, so it is replaced by today.
        If throughDate = Nothing Then throughDate = DateTime.Today
        Dim r As New DataTable
        r.Columns.Add("Category", GetType(String))
        r.Columns.Add("Opening", GetType(Decimal))
        r.Columns.Add("EarnedOrAdjusted", GetType(Decimal))
        r.Columns.Add("Used", GetType(Decimal))
        r.Columns.Add("Available", GetType(Decimal))
        r.Columns.Add("EffectiveFrom", GetType(String))

        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            For Each k In Categories
                Dim b = Database.Table(c, "SELECT AsOfDate,OpeningHours FROM LeaveOpening WHERE EmployeeId=@id AND Category=@cat", New Object() {"@id", employeeId, "@cat", k})
                ' "0001-01-01" is the no-baseline marker. As the start bound it admits every
                ' transaction, and it is shown as "No baseline".
                Dim opening = 0D, start = "0001-01-01"
                If b.Rows.Count > 0 Then
                    opening = CDec(b.Rows(0)("OpeningHours"))
                    start = CStr(b.Rows(0)("AsOfDate"))
                End If
                ' Dates are text compared ordinally, which orders correctly for the fixed-width
                ' year-month-day form. A baseline dated after throughDate does not exist yet at
                ' that date, so the balance falls back to all transactions from the beginning.
                If String.CompareOrdinal(start, Database.Iso(throughDate)) > 0 Then
                    opening = 0D
                    start = "0001-01-01"
                End If

                ' Only unvoided rows count. Positive deltas are summed as added and negative ones
                ' as used, and COALESCE turns an empty set into zero rather than NULL. Rows dated
                ' before the baseline are excluded because the opening hours already cover them.
                Dim x = Database.Table(c, "SELECT COALESCE(SUM(CASE WHEN HoursDelta>0 THEN HoursDelta ELSE 0 END),0) Added,COALESCE(SUM(CASE WHEN HoursDelta<0 THEN -HoursDelta ELSE 0 END),0) Used FROM LeaveTransactions WHERE VoidedUtc='' AND EmployeeId=@id AND Category=@cat AND EffectiveDate>=@start AND EffectiveDate<=@today", New Object() {"@id", employeeId, "@cat", k, "@start", start, "@today", Database.Iso(throughDate)})
                Dim add = CDec(x.Rows(0)("Added")), used = CDec(x.Rows(0)("Used"))
                r.Rows.Add(k, opening, add, used, opening + add - used, If(start = "0001-01-01", "No baseline", start))
            Next
        End Using
        Return r
    End Function

    ''' <summary>
    ''' Stores the single baseline per employee and category. Balances and the credit checks treat
    ''' its date as the point before which ledger entries no longer count.
    ''' </summary>
    Public Shared Sub SetOpeningBalance(s As UserSession, employeeId As Long, category As String, asOf As DateTime, hours As Decimal, note As String)
        If Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException()
        ' Baseline hours must lie between 0 and 10000 inclusive, and the category must be one the
        ' ledger knows.
        If Not Categories.Contains(category) OrElse hours < 0 OrElse hours > 10000 Then Throw New ArgumentException("Invalid balance/category.")
        If String.IsNullOrWhiteSpace(note) Then Throw New ArgumentException("Document why you changed the leave baseline.")
        Using sc = Database.OpenScope
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            Dim old = Database.Table(c, "SELECT AsOfDate,OpeningHours FROM LeaveOpening WHERE EmployeeId=@e AND Category=@cat", New Object() {"@e", employeeId, "@cat", category})
            ' The previous date and hours, or "Not set", are captured before the upsert so the
            ' audit entry can show the before and after values.
            Dim prior = If(old.Rows.Count > 0, Convert.ToString(old.Rows(0)("AsOfDate")) & " / " & Convert.ToString(old.Rows(0)("OpeningHours")), "Not set")
            ' The conflict clause on (EmployeeId, Category) replaces an existing baseline instead
            ' of adding a second row, keeping the one-row lookup in Balances valid.
            Database.Execute(c, "INSERT INTO LeaveOpening(EmployeeId,Category,AsOfDate,OpeningHours,Note) VALUES(@e,@c,@d,@h,@n) ON CONFLICT(EmployeeId,Category) DO UPDATE SET AsOfDate=excluded.AsOfDate,OpeningHours=excluded.OpeningHours,Note=excluded.Note", New Object() {"@e", employeeId, "@c", category, "@d", Database.Iso(asOf), "@h", hours, "@n", note.Trim})
            Database.Audit(c, s.Id, "SetLeaveBaseline", "Employee", employeeId.ToString, category & " baseline as of " & Database.Iso(asOf) & ": " & hours & "; " & note, prior, hours.ToString)
        End Using

    End Sub

    ''' <summary>
    ''' Records an immediate signed correction, either a credit or a debit, as an HRAdjustment
    ''' ledger row. Because of that source type, VoidBenefit can later void it.
    ''' </summary>
    Public Shared Sub AdjustLeave(s As UserSession, employeeId As Long, category As String, effectiveDate As DateTime, signedHours As Decimal, reason As String)
        If Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException()
        ' A zero adjustment is refused. Magnitudes above 1000 hours in either direction are also
        ' refused.
        If Not Categories.Contains(category) OrElse signedHours = 0 OrElse Math.Abs(signedHours) > 1000 Then Throw New ArgumentException("Choose a valid category and nonzero adjustment.")
        If String.IsNullOrWhiteSpace(reason) Then Throw New ArgumentException("Reason required for HR adjustments.")
        ' Only today or earlier is accepted here. Future effects go through the ScheduledLeave
        ' queue so that ApplyDueSchedules posts them when they fall due.
        If effectiveDate > DateTime.Today Then Throw New ArgumentException("Use Scheduled Credits/Uses for future dates.")

        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            ' Manual adjustments have no source record, so a fresh GUID in 32-digit form gives
            ' each row a distinct SourceId.
            Dim source = Guid.NewGuid.ToString("N")
            Database.Execute(c, "INSERT INTO LeaveTransactions(EmployeeId,Category,EffectiveDate,HoursDelta,SourceType,SourceId,Note,CreatedBy,CreatedUtc) VALUES(@e,@cat,@day,@h,'HRAdjustment',@source,@reason,@actor,@now)", New Object() {"@e", employeeId, "@cat", category, "@day", Database.Iso(effectiveDate), "@h", signedHours, "@source", source, "@reason", reason.Trim, "@actor", s.Id, "@now", Database.NowUtc})
            ' The format string shows the sign explicitly, for example "+8" or "-2.5", with at
            ' most two decimals.
            Database.Audit(c, s.Id, "AdjustLeave", "Employee", employeeId.ToString, $"{category} {signedHours:+0.##;-0.##} h effective {Database.Iso(effectiveDate)}. {reason}", "", "")
        End Using
    End Sub

    ''' <summary>
    ''' Returns at most the 500 newest ledger rows, newest effective date first with Id breaking
    ''' ties. Voided rows are included and labelled rather than hidden.
    ''' </summary>
    Public Shared Function LeaveLedger(s As UserSession, employeeId As Long) As DataTable
        If Not Access.Can(s, "ViewHR") AndAlso (Not s.EmployeeId.HasValue OrElse s.EmployeeId.Value <> employeeId) Then Throw New UnauthorizedAccessException()

        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            Return Database.Table(c, "SELECT Id,EffectiveDate,Category,HoursDelta,CASE WHEN VoidedUtc='' THEN 'Active' ELSE 'Voided' END Status,SourceType,Note,VoidReason,VoidedUtc,CreatedUtc FROM LeaveTransactions WHERE EmployeeId=@e ORDER BY EffectiveDate DESC,Id DESC LIMIT 500", New Object() {"@e", employeeId})
        End Using
    End Function

    ''' <summary>
    ''' Soft-voids one ledger row by stamping VoidedUtc, so Balances stops counting it while the
    ''' ledger keeps the history. The row must belong to the given employee.
    ''' </summary>
    Public Shared Sub VoidBenefit(s As UserSession, employeeId As Long, id As Long, reason As String)
        If Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException()
        If String.IsNullOrWhiteSpace(reason) Then Throw New ArgumentException("A void reason is required.")

        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            ' BEGIN IMMEDIATE takes the write lock before reading, so no other writer can change
            ' the row between the checks and the update.
            Database.Execute(c, "BEGIN IMMEDIATE", New Object() {})
            Try
                Dim found = Database.Table(c, "SELECT Category,EffectiveDate,HoursDelta,SourceType,VoidedUtc FROM LeaveTransactions WHERE Id=@id AND EmployeeId=@e", New Object() {"@id", id, "@e", employeeId})
                If found.Rows.Count <> 1 Then Throw New InvalidOperationException("Benefit transaction not found.")
                Dim r = found.Rows(0)
                ' An empty VoidedUtc means the row is active. Any other value means it was already
                ' voided.
                If CStr(r("VoidedUtc")) <> "" Then Throw New InvalidOperationException("This transaction is already voided.")
                ' Only HR adjustments and scheduled credits are voidable here. Other source types
                ' are refused with a message pointing the user to the original timesheet.
                If Not New String() {"HRAdjustment", "ScheduledCredit"}.Contains(CStr(r("SourceType"))) Then Throw New InvalidOperationException("Correct timesheet-generated leave on the original timesheet, not in the ledger.")
                ' The UPDATE repeats every precondition in its WHERE clause. An affected count
                ' other than one therefore means the row no longer qualifies, and the whole
                ' transaction is rolled back.
                If Database.Execute(c, "UPDATE LeaveTransactions SET VoidedUtc=@now,VoidReason=@reason,VoidedBy=@actor WHERE Id=@id AND EmployeeId=@e AND VoidedUtc='' AND SourceType IN ('HRAdjustment','ScheduledCredit')", New Object() {"@now", Database.NowUtc, "@reason", reason.Trim, "@actor", s.Id, "@id", id, "@e", employeeId}) <> 1 Then Throw New InvalidOperationException("Transaction changed; refresh and try again.")
                Database.Audit(c, s.Id, "VoidBenefit", "LeaveTransaction", id.ToString, $"Employee {employeeId}; {r("Category")} {r("HoursDelta")} h effective {r("EffectiveDate")}; {reason.Trim}", "Active", "Voided")
                Database.Execute(c, "COMMIT", New Object() {})
            Catch
                ' Any failure, including the validation throws above, rolls back and rethrows, so
                ' no partial void or stray audit entry is kept.
                Database.Execute(c, "ROLLBACK", New Object() {})
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Queues a future credit or timesheet use for ApplyDueSchedules. A "Use" is restricted to
    ''' timesheet categories because applying it writes into that category's TimeEntries column.
    ''' </summary>
    Public Shared Sub ScheduleLeave(s As UserSession, employeeId As Long, category As String, whenDate As DateTime, hours As Decimal, action As String, reason As String)
        If Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException()
        If Not Categories.Contains(category) Then Throw New ArgumentException("Unknown leave category.")
        If action <> "Credit" AndAlso action <> "Use" Then Throw New ArgumentException("Choose Credit or Use.")
        If action = "Use" AndAlso Not TimeCategories.Contains(category) Then Throw New ArgumentException("This is a ledger-only category. Record its usage as an HR debit, not a timesheet schedule.")
        ' Today itself is allowed. A schedule for today is already due and is picked up by the
        ' next ApplyDueSchedules run.
        If whenDate < DateTime.Today Then Throw New ArgumentException("A scheduled event cannot be in the past. Use a historical adjustment instead.")
        ' Hours must be positive and at most 1000. A "Use" is additionally capped at 24, since it
        ' lands on a single timesheet day.
        If hours <= 0 OrElse (hours > 24 AndAlso action = "Use") OrElse hours > 1000 Then Throw New ArgumentException("Invalid number of hours.")
        If String.IsNullOrWhiteSpace(reason) Then Throw New ArgumentException("Provide an explanation.")

        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "INSERT INTO ScheduledLeave(EmployeeId,Category,EffectiveDate,Hours,Action,Reason,CreatedBy,CreatedUtc) VALUES(@e,@cat,@day,@hours,@action,@reason,@actor,@now)", New Object() {"@e", employeeId, "@cat", category, "@day", Database.Iso(whenDate), "@hours", hours, "@action", action, "@reason", reason.Trim, "@actor", s.Id, "@now", Database.NowUtc()})
            ' last_insert_rowid() reads from the same connection, giving the Id of the row just
            ' inserted so the audit entry can reference it.
            Dim id = CLng(Database.Scalar(c, "SELECT last_insert_rowid()", New Object() {}))
            Database.Audit(c, s.Id, "ScheduleLeave", "ScheduledLeave", id.ToString, $"{action} {hours} h {category} on {Database.Iso(whenDate)} for Employee {employeeId}: {reason}", "", "")
        End Using
    End Sub

    ''' <summary>
    ''' Posts several category credits at once for one date, all or nothing. Zero amounts are
    ''' dropped first, so {Vacation: 8, Sick: 0, Comp: 4} yields two credits.
    ''' </summary>
    Public Shared Sub CreditBenefits(s As UserSession, employeeId As Long, effective As DateTime, amounts As IDictionary(Of String, Decimal), reason As String)
        If Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException()
        If String.IsNullOrWhiteSpace(reason) Then Throw New ArgumentException("Enter the reason or authorizing document.")
        Dim v = amounts.Where(Function(k) k.Value <> 0D).ToList
        ' Negative amounts are rejected rather than treated as debits, and a dictionary that is
        ' empty after dropping zeros is also rejected.
        If v.Count = 0 OrElse v.Any(Function(k) Not Categories.Contains(k.Key) OrElse k.Value <= 0 OrElse k.Value > 1000) Then Throw New ArgumentException("Enter at least one credit between 0.01 and 1000 hours.")
        Using sc = Database.OpenScope
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            ' The write lock and shared transaction make the batch atomic. One category failing
            ' the baseline check below undoes the credits already inserted for the others.
            Database.Execute(c, "BEGIN IMMEDIATE", New Object() {})
            Try
                ' The time of day is discarded. A date after today is flagged to go into the
                ' schedule queue instead of the ledger.
                Dim d = Database.Iso(effective.Date), f = effective.Date > DateTime.Today
                For Each item In v
                    Dim opening = Database.Scalar(c, "SELECT AsOfDate FROM LeaveOpening WHERE EmployeeId=@e AND Category=@cat", New Object() {"@e", employeeId, "@cat", item.Key})
                    ' A credit dated before the category's baseline would never appear in
                    ' Balances, which starts counting at the baseline date, so it is refused. A
                    ' category with no baseline skips this check.
                    If opening IsNot Nothing AndAlso opening IsNot DBNull.Value AndAlso String.CompareOrdinal(d, CStr(opening)) < 0 Then Throw New ArgumentException(item.Key & " credit precedes its opening balance date.")
                    If f Then
                        ' Future credits become ScheduledLeave rows with Action 'Credit'. They
                        ' reach the ledger only when ApplyDueSchedules processes them.
                        Database.Execute(c, "INSERT INTO ScheduledLeave(EmployeeId,Category,EffectiveDate,Hours,Action,Reason,CreatedBy,CreatedUtc) VALUES(@e,@cat,@day,@h,'Credit',@note,@actor,@now)", New Object() {"@e", employeeId, "@cat", item.Key, "@day", d, "@h", item.Value, "@note", reason.Trim, "@actor", s.Id, "@now", Database.NowUtc})
                        Dim i = CLng(Database.Scalar(c, "SELECT last_insert_rowid()", New Object() {}))
                        Database.Audit(c, s.Id, "ScheduleLeave", "ScheduledLeave", i.ToString, item.Key & " credit " & item.Value.ToString & " h effective " & d & ": " & reason, "", "")
                    Else
                        ' Credits dated today or earlier go straight to the ledger as HRAdjustment
                        ' rows with their own GUID, the same shape AdjustLeave writes, so
                        ' VoidBenefit can void them.
                        Database.Execute(c, "INSERT INTO LeaveTransactions(EmployeeId,Category,EffectiveDate,HoursDelta,SourceType,SourceId,Note,CreatedBy,CreatedUtc) VALUES(@e,@cat,@day,@h,'HRAdjustment',@source,@note,@actor,@now)", New Object() {"@e", employeeId, "@cat", item.Key, "@day", d, "@h", item.Value, "@source", Guid.NewGuid.ToString("N"), "@note", reason.Trim, "@actor", s.Id, "@now", Database.NowUtc})
                        Database.Audit(c, s.Id, "AdjustLeave", "Employee", employeeId.ToString, item.Key & " credit " & item.Value.ToString & " h effective " & d & ": " & reason, "", "")
                    End If
                Next
                Database.Execute(c, "COMMIT", New Object() {})
            Catch
                Database.Execute(c, "ROLLBACK", New Object() {})
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Lists one employee's pending scheduled credits in date order. A credit already due is
    ''' labelled as needing processing, because it stays Scheduled until ApplyDueSchedules posts it.
    ''' </summary>
    Public Shared Function EmployeeCreditQueue(s As UserSession, employeeId As Long) As DataTable
        If Not Access.Can(s, "ViewHR") Then Throw New UnauthorizedAccessException()
        Using sc = Database.OpenScope
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            Return Database.Table(c, "SELECT Id,Category,EffectiveDate,Hours,CASE WHEN EffectiveDate<=@today THEN 'Due / needs processing' ELSE 'Scheduled' END Status,Reason FROM ScheduledLeave WHERE EmployeeId=@e AND Action='Credit' AND Status='Scheduled' ORDER BY EffectiveDate,Id", New Object() {"@e", employeeId, "@today", Database.Iso(DateTime.Today)})
        End Using

    End Function

    ''' <summary>
    ''' Passing no employee lists schedules for everyone. Unapplied schedules come first, then the
    ''' rest, each group newest date first, capped at 1000 rows.
    ''' </summary>
    Public Shared Function ScheduleList(s As UserSession, Optional employeeId As Long? = Nothing) As DataTable
        If Not Access.Can(s, "ViewHR") Then Throw New UnauthorizedAccessException()

        Using sc = Database.OpenScope
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            ' A credit that was applied and whose ScheduledCredit ledger row was later voided is
            ' shown as Voided. The match uses the schedule Id stored as text in SourceId, because
            ' voiding does not change ScheduledLeave.Status.
            Return Database.Table(c, "SELECT q.Id,e.DSN,e.FirstName||' '||e.LastName Employee,q.Category,q.EffectiveDate,q.Hours,q.Action,CASE WHEN EXISTS(SELECT 1 FROM LeaveTransactions t WHERE t.SourceType='ScheduledCredit' AND t.SourceId=CAST(q.Id AS TEXT) AND t.VoidedUtc<>'') THEN 'Voided' ELSE q.Status END Status,q.Reason FROM ScheduledLeave q JOIN Employees e ON e.Id=q.EmployeeId WHERE (@emp IS NULL OR q.EmployeeId=@emp) ORDER BY CASE q.Status WHEN 'Scheduled' THEN 0 ELSE 1 END,q.EffectiveDate DESC LIMIT 1000", New Object() {"@emp", If(employeeId Is Nothing, DirectCast(DBNull.Value, Object), employeeId.Value)})

        End Using
    End Function

    ''' <summary>
    ''' Cancels a schedule that has not been applied yet, appending the cancellation reason to the
    ''' stored reason rather than replacing it.
    ''' </summary>
    Public Shared Sub CancelSchedule(s As UserSession, id As Long, reason As String)
        If Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException()
        If String.IsNullOrWhiteSpace(reason) Then Throw New ArgumentException("Cancellation reason required.")
        Using sc = Database.OpenScope
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            ' Schedules linked through WorkforceLeaveLinks are refused here and must be cancelled
            ' through the linked request instead.
            If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM WorkforceLeaveLinks WHERE ScheduleId=@id", New Object() {"@id", id})) > 0 Then Throw New InvalidOperationException("Cancel the linked request in the Leave Center instead.")
            ' The Status='Scheduled' condition makes applied or already-cancelled rows affect zero
            ' rows, which is reported as an error.
            If Database.Execute(c, "UPDATE ScheduledLeave SET Status='Cancelled',Reason=Reason||' | Cancelled: '||@reason WHERE Id=@id AND Status='Scheduled'", New Object() {"@reason", reason.Trim, "@id", id}) <> 1 Then Throw New InvalidOperationException("Only unapplied schedules can be cancelled.")
            Database.Audit(c, s.Id, "CancelSchedule", "ScheduledLeave", id.ToString, reason.Trim, "", "")
        End Using
    End Sub

    ''' <summary>
    ''' Posts every due Scheduled entry, oldest first, each in its own transaction, so one failure
    ''' does not stop the rest. A null actor is stored as DBNull in the ledger and passed unchanged
    ''' to the audit call. Returns a summary of applied and blocked counts.
    ''' </summary>
    Public Shared Function ApplyDueSchedules(Optional actor As Long? = Nothing, Optional creditsOnly As Boolean = False) As String
        Dim applied = 0, blocked = 0
        Using sc = Database.OpenScope
            Dim c = sc.Connection
            ' The @creditsOnly flag limits the run to credits when set. Otherwise "Use" entries
            ' are processed too.
            Dim x = Database.Table(c, "SELECT * FROM ScheduledLeave WHERE Status='Scheduled' AND EffectiveDate<=@today AND (@creditsOnly=0 OR Action='Credit') ORDER BY EffectiveDate,Id", New Object() {"@today", Database.Iso(DateTime.Today), "@creditsOnly", If(creditsOnly, 1, 0)})
            For Each row As DataRow In x.Rows
                Dim scheduleId = CLng(row("Id")), employeeId = CLng(row("EmployeeId")), category = CStr(row("Category")), iso = CStr(row("EffectiveDate")), h = CDec(row("Hours"))
                Try
                    Database.Execute(c, "BEGIN IMMEDIATE", New Object() {})
                    Try
                        ' Rechecks under the write lock, because the earlier snapshot may be stale
                        ' if another run applied or cancelled this schedule meanwhile. Such a row
                        ' is skipped and counted neither applied nor blocked.
                        If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM ScheduledLeave WHERE Id=@id AND Status='Scheduled'", New Object() {"@id", scheduleId})) = 0 Then
                            Database.Execute(c, "ROLLBACK", New Object() {}) : Continue For
                        End If
                        If CStr(row("Action")) = "Credit" Then
                            Dim opening = Database.Scalar(c, "SELECT AsOfDate FROM LeaveOpening WHERE EmployeeId=@e AND Category=@cat", New Object() {"@e", employeeId, "@cat", category})
                            ' As in CreditBenefits, a credit before the current baseline date
                            ' would be invisible to Balances. It throws and is counted as blocked,
                            ' and the schedule stays Scheduled.
                            If opening IsNot Nothing AndAlso opening IsNot DBNull.Value AndAlso String.CompareOrdinal(iso, CStr(opening)) < 0 Then Throw New InvalidOperationException("Credit predates the current opening balance; reconcile with HR.")
                            ' The ledger row uses the schedule Id as SourceId, which ScheduleList
                            ' relies on to detect voids. INSERT OR IGNORE skips the row silently
                            ' on a constraint conflict, and the schedule is still marked Applied.
                            Database.Execute(c, "INSERT OR IGNORE INTO LeaveTransactions(EmployeeId,Category,EffectiveDate,HoursDelta,SourceType,SourceId,Note,CreatedBy,CreatedUtc) VALUES(@e,@cat,@day,@h,'ScheduledCredit',@id,@note,@actor,@now)", New Object() {"@e", employeeId, "@cat", category, "@day", iso, "@h", h, "@id", scheduleId.ToString, "@note", CStr(row("Reason")), "@actor", If(actor Is Nothing, DBNull.Value, DirectCast(actor.Value, Object)), "@now", Database.NowUtc})
                        Else
                            ' Finds the pay period containing the day together with this
                            ' employee's timesheet, if any. A missing sheet reports Id 0, status
                            ' Draft and an empty ApprovedThrough.
                            Dim p = Database.Table(c, "SELECT p.Id PeriodId,p.StartDate,p.EndDate,p.SplitDays,COALESCE(t.ApprovedThrough,'') ApprovedThrough,COALESCE(t.Id,0) SheetId,COALESCE(t.Status,'Draft') Status FROM PayPeriods p LEFT JOIN Timesheets t ON t.PeriodId=p.Id AND t.EmployeeId=@e WHERE p.StartDate<=@day AND p.EndDate>=@day", New Object() {"@e", employeeId, "@day", iso})
                            If p.Rows.Count <> 1 Then Throw New InvalidOperationException("No pay period contains " & iso)
                            ' Only Draft or Rejected timesheets may be edited. Any other status
                            ' blocks this entry.
                            If Not New String() {"Draft", "Rejected"}.Contains(CStr(p.Rows(0)("Status"))) Then Throw New InvalidOperationException("Timesheet for " & iso & " is already locked")
                            Dim r = p.Rows(0)
                            Dim firstEnd = SectionApproval.FirstEnd(r)
                            ' A day after the first section's end is held back until
                            ' SectionApproval.Locked accepts the first section. The entry is
                            ' rolled back and counted blocked but left Scheduled, so a later run
                            ' retries it.
                            If String.CompareOrdinal(iso, Database.Iso(firstEnd)) > 0 AndAlso Not SectionApproval.Locked(CStr(r("ApprovedThrough")), firstEnd) Then
                                Database.Execute(c, "ROLLBACK", New Object() {}) : blocked += 1 : Continue For
                            End If
                            Dim periodId = CLng(p.Rows(0)("PeriodId")), sheet = CLng(p.Rows(0)("SheetId"))
                            ' When the employee has no timesheet for the period yet, one is
                            ' created from the employee's current title.
                            If sheet = 0 Then
                                Database.Execute(c, "INSERT INTO Timesheets(EmployeeId,PeriodId,PositionTitle) SELECT Id,@p,Title FROM Employees WHERE Id=@e", New Object() {"@p", periodId, "@e", employeeId})
                                sheet = CLng(Database.Scalar(c, "SELECT last_insert_rowid()", New Object() {}))
                            End If
                            Dim approvedThrough = CStr(Database.Scalar(c, "SELECT ApprovedThrough FROM Timesheets WHERE Id=@id", New Object() {"@id", sheet}))
                            ' Rereads ApprovedThrough from the sheet itself. Any day on or before
                            ' that date belongs to an approved section and must not change.
                            If approvedThrough <> "" AndAlso String.CompareOrdinal(iso, approvedThrough) <= 0 Then Throw New InvalidOperationException("Approved timesheet section is locked for " & iso)
                            ' Ensures a TimeEntries row exists for the day, so the following
                            ' UPDATE has a row to add to.
                            Database.Execute(c, "INSERT OR IGNORE INTO TimeEntries(TimesheetId,WorkDate) VALUES(@t,@day)", New Object() {"@t", sheet, "@day", iso})
                            ' This check must stay before the category is spliced into SQL as a
                            ' column name. It limits the name to the fixed timesheet categories.
                            If Not TimeCategories.Contains(category) Then Throw New InvalidOperationException("Not a timesheet leave category")
                            Dim leaveColumn = category
                            ' For a schedule that came from a linked request, existing hours
                            ' already in that column would mean double-recorded leave, so it stops
                            ' for HR reconciliation.
                            If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM WorkforceLeaveLinks WHERE ScheduleId=@id", New Object() {"@id", scheduleId})) > 0 AndAlso CDec(Database.Scalar(c, "SELECT " & leaveColumn & " FROM TimeEntries WHERE TimesheetId=@t AND WorkDate=@day", New Object() {"@t", sheet, "@day", iso})) > 0 Then Throw New InvalidOperationException("Approved leave overlaps a manually recorded leave entry; HR reconciliation required.")
                            ' Adds the hours to the category column and turns an automatic rest
                            ' day into a worked, manual day. The note is appended to any existing
                            ' Reason with a separator.
                            Database.Execute(c, "UPDATE TimeEntries SET " & leaveColumn & "=" & leaveColumn & "+@h, IsOff=CASE WHEN RestMode='Auto' THEN 0 ELSE IsOff END,RestMode='Manual',Reason=CASE WHEN Reason='' THEN @text ELSE Reason||' | '||@text END WHERE TimesheetId=@t AND WorkDate=@day", New Object() {"@h", h, "@text", "HR scheduled " & category & " leave: " & CStr(row("Reason")), "@t", sheet, "@day", iso})
                            ' The limit is checked after adding. For example, 20 existing hours
                            ' plus 8 scheduled gives 28, which throws, and the rollback undoes the
                            ' add.
                            If CDec(Database.Scalar(c, "SELECT " & leaveColumn & " FROM TimeEntries WHERE TimesheetId=@t AND WorkDate=@day", New Object() {"@t", sheet, "@day", iso})) > 24D Then Throw New InvalidOperationException("Scheduled leave would exceed 24 hours for a single day")
                            ' The revision bump marks the timesheet as changed.
                            Database.Execute(c, "UPDATE Timesheets SET Revision=Revision+1 WHERE Id=@id", New Object() {"@id", sheet})
                            Dim savedEntry = Database.Table(c, "SELECT Id,WorkDate,Vacation,Holiday,Sick,Personal,Comp,Corps,Bereavement FROM TimeEntries WHERE TimesheetId=@t AND WorkDate=@day", New Object() {"@t", sheet, "@day", iso}).Rows(0)
                            ' Rebuilds the day's leave columns as a TimeEntryRecord, parsing the
                            ' stored date in the invariant yyyy-MM-dd form, so the ledger sync
                            ' works from the values now saved.
                            Dim entry As New TimeEntryRecord With {.WorkDate = Date.ParseExact(iso, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), .Vacation = CDec(savedEntry("Vacation")), .Holiday = CDec(savedEntry("Holiday")), .Sick = CDec(savedEntry("Sick")), .Personal = CDec(savedEntry("Personal")), .Comp = CDec(savedEntry("Comp")), .Corps = CDec(savedEntry("Corps")), .Bereavement = CDec(savedEntry("Bereavement"))}
                            StoreTime.SyncLeaveLedger(c, employeeId, CLng(savedEntry("Id")), entry, actor)
                        End If
                        ' Status='Scheduled' in the WHERE clause repeats the guard from the
                        ' recheck above, inside the same transaction.
                        Database.Execute(c, "UPDATE ScheduledLeave SET Status='Applied',AppliedUtc=@now WHERE Id=@id AND Status='Scheduled'", New Object() {"@now", Database.NowUtc, "@id", scheduleId})
                        Database.Audit(c, actor, "ApplyScheduledLeave", "ScheduledLeave", scheduleId.ToString, CStr(row("Action")) & " " & h & " h " & category & " on " & iso, "", "")
                        Database.Execute(c, "COMMIT", New Object() {}) : applied += 1
                    Catch
                        ' The inner handler rolls back this entry's transaction and rethrows. The
                        ' outer handler then counts the entry as blocked and moves on to the next
                        ' schedule.
                        Database.Execute(c, "ROLLBACK", New Object() {}) : Throw
                    End Try
                Catch
                    blocked += 1
                End Try
            Next
        End Using
        ' Early skips for already-handled schedules appear in neither count.
        Return $"Applied {applied} due entries. {blocked} could not be applied (missing period, awaiting first-section approval, locked timesheet, or reconciliation required)."
    End Function

    ''' <summary>
    ''' Lists the pay history with derived columns. PreviousRate is the nearest earlier rate of the
    ''' same pay type, and RateChange is NULL for the first rate of a type. For example, hourly rows
    ''' of 20, 22 and a future 25 show 25 as Future with +3, 22 as Current with +2, and 20 as Prior
    ''' with no previous rate.
    ''' </summary>
    Public Shared Function PayRows(s As UserSession, employeeId As Long) As DataTable
        If Not Access.Can(s, "ViewPay") Then Throw New UnauthorizedAccessException("Pay history is restricted to authorized HR/payroll roles.")

        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            ' Current means the row's date equals the latest effective date on or before the local
            ' date across all pay types. Rows dated later are Future, and everything else is
            ' Prior.
            Return Database.Table(c, "SELECT Id,EffectiveDate,PayType,Amount, (SELECT prior.Amount FROM PayHistory prior WHERE prior.EmployeeId=h.EmployeeId AND prior.EffectiveDate<h.EffectiveDate AND prior.PayType=h.PayType ORDER BY prior.EffectiveDate DESC LIMIT 1) PreviousRate, Amount-(SELECT prior.Amount FROM PayHistory prior WHERE prior.EmployeeId=h.EmployeeId AND prior.EffectiveDate<h.EffectiveDate AND prior.PayType=h.PayType ORDER BY prior.EffectiveDate DESC LIMIT 1) RateChange, CASE WHEN EffectiveDate>date('now','localtime') THEN 'Future' WHEN EffectiveDate=(SELECT MAX(p.EffectiveDate) FROM PayHistory p WHERE p.EmployeeId=h.EmployeeId AND p.EffectiveDate<=date('now','localtime')) THEN 'Current' ELSE 'Prior' END RateStatus,Reason,RecordedUtc FROM PayHistory h WHERE EmployeeId=@e ORDER BY EffectiveDate DESC,Id DESC", New Object() {"@e", employeeId})
        End Using
    End Function

    ''' <summary>
    ''' Appends a new rate. Earlier rows are never edited, so PayRows derives the changes from this
    ''' history.
    ''' </summary>
    Public Shared Sub AddPayRate(s As UserSession, employeeId As Long, effectiveDate As DateTime, payType As String, amount As Decimal, reason As String)
        If Not Access.Can(s, "EditPay") Then Throw New UnauthorizedAccessException()

        If payType <> "Hourly" AndAlso payType <> "Salary" Then Throw New ArgumentException("Select Hourly or Salary.")
        ' Amounts must be positive and at most ten million.
        If amount <= 0 OrElse amount > 10000000D Then Throw New ArgumentException("Invalid pay amount")
        If String.IsNullOrWhiteSpace(reason) Then Throw New ArgumentException("A documented reason for the change is required.")

        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "INSERT INTO PayHistory(EmployeeId,EffectiveDate,PayType,Amount,Reason,RecordedBy,RecordedUtc) VALUES(@e,@day,@type,@amount,@reason,@actor,@now)", New Object() {"@e", employeeId, "@day", Database.Iso(effectiveDate), "@type", payType, "@amount", amount, "@reason", reason.Trim(), "@actor", s.Id, "@now", Database.NowUtc()})
            Dim id = Convert.ToInt64(Database.Scalar(c, "SELECT last_insert_rowid()", New Object() {}), Globalization.CultureInfo.InvariantCulture)
            ' The audit amount is formatted as currency with two decimals in the current culture.
            Database.Audit(c, s.Id, "AddPayRate", "PayHistory", id.ToString, $"Employee {employeeId}, {payType} rate {amount:C2} effective {Database.Iso(effectiveDate)}; {reason}", "", "")
        End Using
    End Sub

    ''' <summary>
    ''' Fetches one audit row. Without ViewPay, pay-related rows are filtered out in SQL, so they
    ''' report "not found" just as a missing Id does.
    ''' </summary>
    Public Shared Function AuditDetail(s As UserSession, id As Long) As DataRow
        If Not Access.Can(s, "ViewAudit") Then Throw New UnauthorizedAccessException()

        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            Dim r = Database.Table(c, "SELECT * FROM AuditLog WHERE Id=@id" & If(Access.Can(s, "ViewPay"), "", " AND EntityType<>'PayHistory' AND Action<>'AddPayRate'"), New Object() {"@id", id})
            If r.Rows.Count = 0 Then Throw New ArgumentException("Audit record not found")
            Return r.Rows(0)
        End Using
    End Function

    Public Shared Function AuditRows(s As UserSession) As DataTable
        If Not Access.Can(s, "ViewAudit") Then Throw New UnauthorizedAccessException()

        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            RolePolicies.AssertCurrent(c, s)
            ' Shows the newest 1500 audit rows. A null or unknown actor appears as SYSTEM through
            ' the left join, and pay-related rows are omitted for callers without ViewPay.
            Return Database.Table(c, "SELECT a.Id,a.OccurredUtc,COALESCE(u.Username,'SYSTEM') Actor,a.Action,a.EntityType,a.EntityId,a.Detail FROM AuditLog a LEFT JOIN Users u ON u.Id=a.ActorUserId " & If(Access.Can(s, "ViewPay"), "", "WHERE a.EntityType<>'PayHistory' AND a.Action<>'AddPayRate' ") & "ORDER BY a.Id DESC LIMIT 1500", New Object() {})
        End Using
    End Function

End Class
