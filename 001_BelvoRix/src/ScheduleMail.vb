Imports Microsoft.Data.Sqlite
Imports System.IO
Imports System.Text.Json
Imports System.Security.Cryptography
Imports System.Text

'---------------------------------------------------------------------------------------
' WORKFORCE EMAIL NOTIFICATIONS (MANAGED RELAY)
' Email pipeline for published schedules and queued notifications. Acts as the
' durable outbox drain and relay handoff.
'---------------------------------------------------------------------------------------
'-------------------------------------------------------------------
' SCHEDULE EMAIL MANAGER
' Shared static manager for approved schedule emails: queueing published
' schedules (QueuePublished), draining the outbox (DeliverOne) and the
' Administration status display (StatusRows).
'-------------------------------------------------------------------
Friend NotInheritable Class ScheduleMail
    ''' <summary>
    ''' The constructor is private because every member is Shared, so the class is never
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only outside the training workspace, when the relay is enabled and Validate
    ''' does not throw; any exception from loading or validating settings is swallowed and
    ''' reported as False instead of reaching the caller.
    ''' </summary>
    Friend Shared Function Configured() As Boolean
        If TrainingWorkspace.Active Then Return False
        Try
            Dim relay = MailRelaySettings.Load()
            If Not relay.Enabled Then Return False
            relay.Validate()
            Return True
        Catch
            Return False
        End Try
    End Function

    '-------------------------------------------------------------------
    ' QueuePublished: Durable publish snapshot
    ' Renders the employee's published schedule for the period and stores the
    ' roster payload in ScheduleMailSnapshots so the outbox is independent of later
    ' schedule changes. When the recipient or content changed, earlier pending
    ' revisions are superseded by a new entry, so the newest published state wins.
    '-------------------------------------------------------------------
    Friend Shared Sub QueuePublished(c As SqliteConnection, emp As Long, first As Date, last As Date)
        ' Only an active employee row is used, so an inactive or missing employee queues
        ' nothing.
        Dim row = Database.Table(c, "SELECT Email,FirstName,LastName,Squad,DSN,UnitNumber,Division FROM Employees WHERE Id=@e AND Active=1", "@e", emp)
        If row.Rows.Count <> 1 Then Return
        Dim r = row.Rows(0)
        ' The trimmed work email becomes the recipient; an empty value still produces an
        ' outbox row, stored as Skipped further down.
        Dim recipient = CStr(r("Email")).Trim()
        ' Opt-out rule: return only when the employee has at least one active user and every
        ' active user has a Schedule preference with Email=0. An employee with no active user
        ' is still queued. With two active users where only one opted out, the second count is
        ' 1, so the schedule is queued.
        If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Users WHERE EmployeeId=@e AND Active=1", "@e", emp)) > 0 AndAlso CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Users u WHERE u.EmployeeId=@e AND u.Active=1 AND NOT EXISTS(SELECT 1 FROM NotificationPreferences p WHERE p.UserId=u.Id AND p.Kind='Schedule' AND p.Email=0)", "@e", emp)) = 0 Then Return
        ' Overlap test: a shift qualifies when it starts before midnight after the last day
        ' and ends after midnight of the first day, so overnight shifts crossing either period
        ' edge are included.
        Dim shifts = Database.Table(c, "SELECT StartAt,EndAt,Label,Notes,ColorKey FROM WorkforcePublishedShifts WHERE EmployeeId=@e AND StartAt<@b AND EndAt>@a ORDER BY StartAt,Id", "@e", emp, "@a", Database.Iso(first) & "T00:00", "@b", Database.Iso(last.AddDays(1)) & "T00:00")
        ' Events are not filtered by employee; every non-cancelled event in the period appears
        ' in each employee's schedule.
        Dim events = Database.Table(c, "SELECT Day,Title,Notes,ColorHex FROM WorkforceEvents WHERE Cancelled=0 AND Day BETWEEN @a AND @b ORDER BY Day,Id", "@a", Database.Iso(first), "@b", Database.Iso(last))
        Dim blocks = Database.Table(c, "SELECT DISTINCT Day,Category FROM WorkforceBlockedDays WHERE EmployeeId=@e AND Day BETWEEN @a AND @b", "@e", emp, "@a", Database.Iso(first), "@b", Database.Iso(last))
        Dim sb = New System.Text.StringBuilder()
        sb.AppendLine("EXAMPLE AGENCY — TALRENO WORKFORCE")
        sb.AppendLine("Published personal schedule: " & first.ToString("MM-dd-yyyy") & " – " & last.ToString("MM-dd-yyyy"))
        sb.AppendLine(CStr(r("FirstName")) & " " & CStr(r("LastName")))
        ' Convert.ToString turns a missing row or DBNull into an empty string, so the
        ' employee's own Squad is used unless a temporary squad exists for exactly this
        ' PeriodStart.
        Dim emailSquad = Convert.ToString(Database.Scalar(c, "SELECT PublishedSquad FROM WorkforceTemporarySquads WHERE EmployeeId=@e AND PeriodStart=@p", "@e", emp, "@p", Database.Iso(first)))
        sb.AppendLine("Squad: " & If(emailSquad = "", CStr(r("Squad")), emailSquad))
        sb.AppendLine("Times are local, 24-hour format. Open My Week for the latest official schedule and details.")
        sb.AppendLine()
        ' The loop is inclusive at both ends: a seven-day period has (last - first).Days = 6,
        ' giving iterations 0 through 6.
        For i = 0 To (last.Date - first.Date).Days
            Dim d = first.Date.AddDays(i)
            Dim any = False
            sb.Append(d.ToString("ddd MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture)).Append(": ")
            For Each dr As DataRow In shifts.Rows
                Dim st = WorkforceStore.ParseStamp(dr("StartAt"))
                Dim en = WorkforceStore.ParseStamp(dr("EndAt"))
                ' A shift is listed on every day it touches, so a 2200–0600 shift appears on
                ' both calendar days.
                If st < d.AddDays(1) AndAlso en > d Then
                    If any Then sb.Append("; ")
                    ' CR and LF in labels are replaced with spaces so each day stays on one
                    ' body line.
                    sb.Append(st.ToString("MM-dd-yyyy HHmm")).Append(" – ").Append(en.ToString("MM-dd-yyyy HHmm")).Append(" | ").Append(CStr(dr("Label")).Replace(vbCr, " ").Replace(vbLf, " "))
                    any = True
                End If
            Next
            ' Blocked-day categories follow the shifts for that day, de-duplicated, sorted and
            ' joined with " / ".
            If blocks.AsEnumerable().Any(Function(b) CStr(b("Day")) = Database.Iso(d)) Then
                If any Then sb.Append("; ")
                sb.Append(String.Join(" / ", blocks.AsEnumerable().Where(Function(b) CStr(b("Day")) = Database.Iso(d)).Select(Function(b) CStr(b("Category"))).Distinct().OrderBy(Function(v) v)))
                any = True
            End If
            ' The placeholder appears only when a day has neither shifts nor blocks; notices
            ' are still appended after it.
            If Not any Then sb.Append("No published shift")
            For Each e As DataRow In events.Rows
                If CStr(e("Day")) = Database.Iso(d) Then sb.Append(" | Notice: ").Append(CStr(e("Title")).Replace(vbCr, " ").Replace(vbLf, " "))
            Next
            sb.AppendLine()
        Next
        sb.AppendLine().AppendLine("Please review this schedule. Contact your supervisor with questions. This email does not replace the live published schedule.")
        ' The signature length-prefixes each field so boundaries are unambiguous: "ab","c"
        ' gives "2:ab1:c" while "a","bc" gives "1:a2:bc". It also covers Notes and ColorKey,
        ' which the text body omits, so edits to those fields still change the key.
        Dim sig = New System.Text.StringBuilder()
        For Each t As DataRow In shifts.Rows
            For Each name In New String() {"StartAt", "EndAt", "Label", "Notes", "ColorKey"}
                Dim value = CStr(t(name)) : sig.Append(value.Length).Append(":").Append(value)
            Next
        Next
        For Each e As DataRow In events.Rows
            For Each name In New String() {"Day", "Title", "Notes", "ColorHex"}
                Dim value = CStr(e(name)) : sig.Append(value.Length).Append(":").Append(value)
            Next
        Next
        ' The snapshot is what DeliverOne later renders to PDF, so it must hold everything the
        ' roster needs without reading the schedule tables again.
        Dim snap = New MailRosterSnapshot With {
            .FirstDay = Database.Iso(first), .LastDay = Database.Iso(last),
            .Name = CStr(r("FirstName")) & " " & CStr(r("LastName")),
            .DSN = CStr(r("DSN")), .Unit = CStr(r("UnitNumber")), .GroupName = If(emailSquad = "", CStr(r("Squad")), emailSquad), .Division = CStr(r("Division"))
        }
        ' When both the temporary and the regular squad are empty, the division is used as the
        ' group name.
        If snap.GroupName = "" Then snap.GroupName = snap.Division
        For Each t As DataRow In shifts.Rows : snap.Shifts.Add(New MailRosterShift With {.StartAt = CStr(t("StartAt")), .EndAt = CStr(t("EndAt"))}) : Next
        For Each b As DataRow In blocks.Rows : snap.Blocks.Add(New MailRosterBlock With {.Day = CStr(b("Day")), .Category = CStr(b("Category"))}) : Next
        ' Day statuses are added as blocks flagged RosterStatus. They are absent from the text
        ' body and the signature but are part of snapJson, so they still affect the key.
        For Each v As DataRow In Database.Table(c, "SELECT Day,Category FROM WorkforceDayStatuses WHERE EmployeeId=@e AND Day BETWEEN @a AND @b", "@e", emp, "@a", Database.Iso(first), "@b", Database.Iso(last)).Rows : snap.Blocks.Add(New MailRosterBlock With {.Day = CStr(v("Day")), .Category = CStr(v("Category")), .RosterStatus = True}) : Next
        For Each e As DataRow In events.Rows : snap.Notices.Add(New MailRosterNotice With {.Day = CStr(e("Day")), .Title = CStr(e("Title")), .ColorHex = CStr(e("ColorHex"))}) : Next
        Dim snapJson = JsonSerializer.Serialize(snap)
        ' The key is the hex SHA-256 of body, signature and snapshot JSON together, so any
        ' rendered change gives a new key, and an identical rendering reproduces the previous
        ' one.
        Dim body = sb.ToString(), sigText = sig.ToString(), snapshotKey = BitConverter.ToString(SHA256.HashData(Encoding.UTF8.GetBytes(body & sigText & snapJson))).Replace("-", "")
        Dim subject = $"TALRENO Workforce – Published schedule {first:MM-dd-yyyy} – {last:MM-dd-yyyy}"
        ' This reads the newest entry for this employee and exact period, whatever its status.
        Dim old = Database.Table(c, "SELECT Recipient,SnapshotKey FROM ScheduleMailOutbox WHERE EmployeeId=@e AND PeriodStart=@a AND PeriodEnd=@b ORDER BY Id DESC LIMIT 1", "@e", emp, "@a", Database.Iso(first), "@b", Database.Iso(last))
        ' A new entry is written only when no entry exists, the recipient changed, or the key
        ' changed; republishing identical content does nothing, even after an earlier entry
        ' was Sent.
        If old.Rows.Count <> 1 OrElse CStr(old.Rows(0)("Recipient")) <> recipient OrElse CStr(old.Rows(0)("SnapshotKey")) <> snapshotKey Then
            ' Any earlier entry for the period, in any status, switches the subject to
            ' UPDATED.
            If old.Rows.Count > 0 Then subject = $"TALRENO Workforce – UPDATED schedule {first:MM-dd-yyyy} – {last:MM-dd-yyyy}"
            ' Only undelivered rows are superseded; Sent and Sending rows keep their status so
            ' delivery history stays intact.
            Database.Execute(c, "UPDATE ScheduleMailOutbox SET Status='Superseded',UpdatedUtc=@n WHERE EmployeeId=@e AND PeriodStart=@a AND PeriodEnd=@b AND Status IN ('Pending','Failed','Skipped')", "@e", emp, "@a", Database.Iso(first), "@b", Database.Iso(last), "@n", Database.NowUtc())
            ' An empty recipient is stored directly as Skipped with an explanatory detail, so
            ' it is never claimed for sending.
            Database.Execute(c, "INSERT INTO ScheduleMailOutbox(EmployeeId,PeriodStart,PeriodEnd,Recipient,Subject,Body,SnapshotKey,CreatedUtc,UpdatedUtc,Status,Detail) VALUES(@e,@a,@b,@r,@s,@body,@key,@n,@n,@status,@detail)", "@e", emp, "@a", Database.Iso(first), "@b", Database.Iso(last), "@r", recipient, "@s", subject, "@body", body, "@key", snapshotKey, "@n", Database.NowUtc(), "@status", If(recipient = "", "Skipped", "Pending"), "@detail", If(recipient = "", "No work email on employee record.", ""))
            ' last_insert_rowid is per connection and must be read immediately after the
            ' insert to get the new outbox Id.
            Dim id = CLng(Database.Scalar(c, "SELECT last_insert_rowid()"))
            ' The snapshot row is keyed by OutboxId; DeliverOne looks it up by that Id when
            ' sending a roster.
            Database.Execute(c, "INSERT INTO ScheduleMailSnapshots(OutboxId,Payload) VALUES(@i,@p)", "@i", id, "@p", snapJson)
        End If
    End Sub

    '-------------------------------------------------------------------
    ' DeliverOne: Durable outbox drain
    ' Claims one due pending outbox entry (or a batch of pending notifications for
    ' the same recipient), sends it through the configured relay and records the
    ' result. Returns an admin-friendly status string.
    '-------------------------------------------------------------------
    Friend Shared Function DeliverOne(s As UserSession) As String
        ' An empty string means nothing was attempted: in the training workspace, for
        ' non-administrators, or with the relay disabled.
        If TrainingWorkspace.Active OrElse s.Role <> "Administrator" Then Return ""
        Dim relay = MailRelaySettings.Load()
        If Not relay.Enabled Then Return ""
        ' Unlike Configured, a validation exception propagates to the caller here.
        relay.Validate()
        ' These values are captured inside the transaction and carried out of it into the send
        ' phase.
        Dim id As Long, recipient = "", subject = "", body = "" : Dim roster = False, json = "" : Dim ids As New List(Of Long)
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            If Not StoreAuth.SessionIsCurrent(c, s) Then Return ""
            ' BEGIN IMMEDIATE takes the write lock before anything is read, so two drainers
            ' cannot claim the same entry between the select and the Sending update.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                '--------------------------------------------------
                ' Turn queued schedule refreshes into durable outbox entries.
                '--------------------------------------------------
                Dim refresh = Database.Table(c, "SELECT EmployeeId,PeriodStart,PeriodEnd FROM ScheduleRefreshQueue ORDER BY PeriodStart LIMIT 30")
                ' Each call converts at most 30 refresh requests, earliest period first. Each
                ' queue row is removed by employee and PeriodStart after QueuePublished runs,
                ' inside the same transaction.
                For Each q As DataRow In refresh.Rows
                    Dim eid = CLng(q("EmployeeId")), qs = Date.ParseExact(CStr(q("PeriodStart")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), qe = Date.ParseExact(CStr(q("PeriodEnd")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                    QueuePublished(c, eid, qs, qe) : Database.Execute(c, "DELETE FROM ScheduleRefreshQueue WHERE EmployeeId=@e AND PeriodStart=@p", "@e", eid, "@p", Database.Iso(qs))
                Next
                '--------------------------------------------------
                ' Mark disabled notifications as skipped before choosing any entry to send.
                '--------------------------------------------------
                Database.Execute(c, "UPDATE ScheduleMailOutbox SET Status='Skipped',Detail='Notification disabled by administrator',UpdatedUtc=@n WHERE Status='Pending' AND ((PeriodStart='' AND EXISTS(SELECT 1 FROM UserNotifications n JOIN NotificationPreferences p ON p.UserId=n.UserId AND p.Kind=n.Kind WHERE SnapshotKey='notice:'||n.Id AND (p.Inbox=0 OR p.Email=0))) OR (PeriodStart<>'' AND EXISTS(SELECT 1 FROM Users u WHERE u.EmployeeId=ScheduleMailOutbox.EmployeeId AND u.Active=1) AND NOT EXISTS(SELECT 1 FROM Users u WHERE u.EmployeeId=ScheduleMailOutbox.EmployeeId AND u.Active=1 AND NOT EXISTS(SELECT 1 FROM NotificationPreferences p WHERE p.UserId=u.Id AND p.Kind='Schedule' AND p.Email=0))))", "@n", Database.NowUtc())
                ' Pending schedule entries without a snapshot row, at most 20 per call, are
                ' passed back through QueuePublished, which supersedes them when it writes a
                ' new revision.
                For Each entry As DataRow In Database.Table(c, "SELECT EmployeeId,PeriodStart,PeriodEnd FROM ScheduleMailOutbox q WHERE Status='Pending' AND PeriodStart<>'' AND NOT EXISTS(SELECT 1 FROM ScheduleMailSnapshots p WHERE p.OutboxId=q.Id) LIMIT 20").Rows
                    QueuePublished(c, CLng(entry("EmployeeId")), Date.ParseExact(CStr(entry("PeriodStart")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), Date.ParseExact(CStr(entry("PeriodEnd")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
                Next
                '--------------------------------------------------
                ' Claim a due, active, valid-recipient entry, marking it Sending so it is
                ' not delivered twice on retry/queue race.
                '--------------------------------------------------
                Dim rows = Database.Table(c, "SELECT q.*,e.Email CurrentEmail,e.Active FROM ScheduleMailOutbox q JOIN Employees e ON e.Id=q.EmployeeId WHERE q.Status='Pending' AND julianday(q.CreatedUtc)+COALESCE((SELECT MAX(COALESCE(t.DelayMinutes,20)) FROM Users u LEFT JOIN NotificationTiming t ON t.UserId=u.Id WHERE u.EmployeeId=e.Id AND u.Active=1),20)/1440.0<=julianday(@now) ORDER BY q.Id LIMIT 1", "@now", Database.NowUtc())
                ' Committing here keeps the refresh and skip work even when nothing is due.
                If rows.Rows.Count = 0 Then Database.Execute(c, "COMMIT") : Return ""
                ' A non-empty PeriodStart marks a roster entry; notifications store an empty
                ' PeriodStart.
                Dim row = rows.Rows(0) : id = CLng(row("Id")) : recipient = CStr(row("Recipient")) : subject = CStr(row("Subject")) : body = CStr(row("Body")) : roster = CStr(row("PeriodStart")) <> ""
                ' A missing snapshot becomes an empty string, which makes the send phase throw
                ' and record Failed.
                If roster Then json = Convert.ToString(Database.Scalar(c, "SELECT Payload FROM ScheduleMailSnapshots WHERE OutboxId=@i", "@i", id))
                ' All four checks must pass: the employee is active, the current email still
                ' matches ignoring case and surrounding spaces, the relay allows the address,
                ' and exactly one active employee uses it.
                If CInt(row("Active")) <> 1 OrElse Not String.Equals(CStr(row("CurrentEmail")).Trim(), recipient, StringComparison.OrdinalIgnoreCase) OrElse Not relay.AllowedAddress(recipient) OrElse CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Employees WHERE Active=1 AND trim(Email)=@r COLLATE NOCASE", "@r", recipient)) <> 1 Then
                    ' Only this single entry is skipped and committed, and the call ends
                    ' without sending anything.
                    Database.Execute(c, "UPDATE ScheduleMailOutbox SET Status='Skipped',Detail='Recipient inactive, changed, shared by multiple active employees, or outside approved domain',UpdatedUtc=@n WHERE Id=@i", "@n", Database.NowUtc(), "@i", id)
                    Database.Execute(c, "COMMIT")
                    Return "Email skipped: check employee work email."
                End If
                ids.Add(id)
                If Not roster Then
                    ' Notifications are batched: the id list is rebuilt from up to 250 pending
                    ' notification rows for the same employee and recipient, oldest first,
                    ' which includes the entry just claimed.
                    Dim pending = Database.Table(c, "SELECT Id,Subject FROM ScheduleMailOutbox WHERE EmployeeId=@e AND Recipient=@r AND PeriodStart='' AND Status='Pending' ORDER BY Id LIMIT 250", "@e", CLng(row("EmployeeId")), "@r", recipient) : ids.Clear()
                    For Each one As DataRow In pending.Rows : ids.Add(CLng(one("Id"))) : Next
                    ' A single notification keeps its own subject and body. Several are
                    ' summarised by subject in first-seen order: two "Shift swap approved" and
                    ' one "New message" become the lines "Shift swap approved (2)" and "New
                    ' message (1)".
                    If ids.Count > 1 Then
                        subject = "TALRENO Workforce - " & ids.Count.ToString() & " notifications"
                        body = "You have " & ids.Count.ToString() & " new Workforce notifications:" & vbCrLf & String.Join(vbCrLf, pending.AsEnumerable().GroupBy(Function(entry) CStr(entry("Subject"))).Select(Function(g) g.Key & " (" & g.Count().ToString() & ")")) & vbCrLf & "Sign in to Workforce to read the details."
                    End If
                End If
                ' Sending is the claim marker; the Status='Pending' guard leaves rows that
                ' another step already changed untouched.
                For Each one In ids
                    Database.Execute(c, "UPDATE ScheduleMailOutbox SET Status='Sending',UpdatedUtc=@n WHERE Id=@i AND Status='Pending'", "@n", Database.NowUtc(), "@i", one)
                Next
                ' Committing before the relay call means no database lock is held during
                ' network delivery.
                Database.Execute(c, "COMMIT")
            Catch
                ' On any error the refresh conversions, skips and claims are all undone
                ' together, then the exception is rethrown.
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
        '--------------------------------------------------
        ' Outside the DB scope, deliver via the relay; roster entries render a PDF for
        ' attachment, notifications use the (possibly aggregated) body built above.
        '--------------------------------------------------
        Dim status = "Sent", detail = "Relay accepted message."
        Try
            ' Rosters are sent with fixed text and a PDF rendered from the stored snapshot, so
            ' the attachment reflects the state at queue time rather than the live schedule;
            ' the stored text body is not sent for rosters.
            If roster Then
                If json = "" Then Throw New InvalidDataException("Missing roster snapshot. Republish the schedule.")
                Dim pdfBytes = PrintMonthlySchedule.RenderEmailSnapshot(JsonSerializer.Deserialize(Of MailRosterSnapshot)(json))
                relay.Send(recipient, subject, "Your published personal duty roster is attached. This replaces previous revisions. Open My Week for current details.", False, "", pdfBytes)
            Else
                relay.Send(recipient, subject, body, False, "", Nothing)
            End If
        Catch ex As Exception
            ' Any failure, including a missing snapshot or a rendering error, records Failed
            ' with the relay's diagnostic for every claimed id.
            status = "Failed" : detail = "Delivery not confirmed. IT review required. " & relay.Diagnostic(ex)
        End Try
        '--------------------------------------------------
        ' Record the final delivery status for the claimed (Sending) entries.
        '--------------------------------------------------
        Using scope = Database.OpenScope() : For Each one In ids : Database.Execute(scope.Connection, "UPDATE ScheduleMailOutbox SET Status=@s,Detail=@d,UpdatedUtc=@n WHERE Id=@i AND Status='Sending'", "@s", status, "@d", detail, "@n", Database.NowUtc(), "@i", one) : Next : End Using
        ' The preceding update writes the outcome only to rows still in Sending, and one
        ' status applies to the whole batch.
        Return If(status = "Sent", "Workforce email accepted by relay.", "Workforce email not confirmed; review the outbox in Administration.")
    End Function

    ''' <summary>
    ''' Administrator-only outbox view: the newest 1000 entries in every status, each with the
    ''' employee's name.
    ''' </summary>
    Friend Shared Function StatusRows(s As UserSession) As DataTable
        ' Unauthorised or stale sessions throw instead of returning an empty table, so callers
        ' cannot mistake a refusal for an empty outbox.
        If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException
        Using scope = Database.OpenScope()
            If Not StoreAuth.SessionIsCurrent(scope.Connection, s) Then Throw New UnauthorizedAccessException
            ' The inner join omits outbox rows whose employee record no longer exists.
            Return Database.Table(scope.Connection, "SELECT q.Id,e.FirstName||' '||e.LastName Employee,q.Subject,q.PeriodStart,q.PeriodEnd,q.Recipient,q.Status,q.UpdatedUtc,q.Detail FROM ScheduleMailOutbox q JOIN Employees e ON e.Id=q.EmployeeId ORDER BY q.Id DESC LIMIT 1000")
        End Using
    End Function

End Class
