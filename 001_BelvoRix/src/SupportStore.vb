Imports Microsoft.Data.Sqlite
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Support-ticket operations behind the help desk screens; every public entry point opens its own
''' connection scope and checks the session before it touches data, and every write runs inside a
''' BEGIN IMMEDIATE transaction that is rolled back and rethrown on any failure.
''' </summary>
Public NotInheritable Class SupportStore
    ''' <summary>
    ''' Allowed values for the ticket's feature field; Create rejects anything not in this list,
    ''' with exact, case-sensitive matching.
    ''' </summary>
    Public Shared ReadOnly Features() As String = {"My Week", "Schedule / shifts", "Time clock", "Timesheet", "Time off / benefits", "Payroll", "Personnel records", "Document viewer / vault", "Inventory / custom forms", "Messages / notifications", "Login / account", "Permissions / settings", "Network / P: drive", "Printing / exports", "Other"}
    Public Shared ReadOnly Priorities() As String = {"Low", "Normal", "High", "Critical"}
    Public Shared ReadOnly Types() As String = {"Bug / error", "Feature request", "Access issue", "Data issue", "Performance", "Question / help", "Other"}
    ''' <summary>
    ''' "Waiting for tech" is never stored in the Status column: SetWorkflow saves it as "Open" plus
    ''' a row in SupportWaitingTech, and the read queries map that row back to "Waiting for tech".
    ''' </summary>
    Public Shared ReadOnly Statuses() As String = {"Open", "In progress", "Waiting for user", "Waiting for tech", "Resolved", "Closed"}
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every public method calls this before any other query, so a session that is no longer
    ''' current fails with "Sign in again." before reading or writing anything.
    ''' </summary>
    Private Shared Sub Demand(c As SqliteConnection, s As UserSession)
        If Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException("Sign in again.")
    End Sub

    ''' <summary>
    ''' Administrators are agents by role alone; other users need exactly one SupportAgents row, so
    ''' removing that row takes away queue access on the next call.
    ''' </summary>
    Private Shared Function IsAgent(c As SqliteConnection, s As UserSession) As Boolean
        Return s.Role = "Administrator" OrElse CInt(Database.Scalar(c, "SELECT COUNT(*) FROM SupportAgents WHERE UserId=@u", "@u", s.Id)) = 1
    End Function

    Public Shared Function IsAgent(s As UserSession) As Boolean
        Using scope = Database.OpenScope()
            Demand(scope.Connection, s)
            Return IsAgent(scope.Connection, s)
        End Using
    End Function

    ''' <summary>
    ''' Passes only when the ticket exists and the caller owns it or is an agent; a missing ticket
    ''' and someone else's ticket raise the same error.
    ''' </summary>
    Private Shared Sub DemandTicket(c As SqliteConnection, s As UserSession, id As Long)
        Demand(c, s)
        If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM SupportTickets WHERE Id=@i AND (OwnerId=@u OR @a=1)", "@i", id, "@u", s.Id, "@a", If(IsAgent(c, s), 1, 0))) <> 1 Then Throw New UnauthorizedAccessException("Ticket is not available.")
    End Sub

    ''' <summary>
    ''' When queue is false the owner filter limits rows to the caller's own tickets; when it is
    ''' true, every ticket is returned, and only agents may ask for that.
    ''' </summary>
    Public Shared Function Tickets(s As UserSession, queue As Boolean, filter As String, search As String) As DataTable
        Using scope = Database.OpenScope()
            Dim c = scope.Connection : Demand(c, s)
            If queue AndAlso Not IsAgent(c, s) Then Throw New UnauthorizedAccessException()
            Return Database.Table(c, "SELECT t.Id, t.Priority," &
                "CASE WHEN w.TicketId IS NOT NULL THEN 'Waiting for tech' ELSE t.Status END AS Status," &
                "COALESCE(n.TicketNumber,CAST(t.Id AS TEXT)) AS Ticket,t.Feature,t.IssueType AS Type,t.Subject,u.DisplayName AS Requester," &
                "COALESCE(a.DisplayName,'Unassigned') AS Assigned,t.UpdatedUtc AS Updated," &
                "CASE WHEN t.Screenshot IS NULL THEN '' ELSE 'Attached' END AS Screenshot " &
                "FROM SupportTickets t JOIN Users u ON u.Id=t.OwnerId LEFT JOIN Users a ON a.Id=t.AssignedTo " &
                "LEFT JOIN SupportTicketNumbers n ON n.TicketId=t.Id LEFT JOIN SupportWaitingTech w ON w.TicketId=t.Id " &
                "WHERE (@q=1 OR t.OwnerId=@u) AND (@f='All' OR (CASE WHEN w.TicketId IS NOT NULL THEN 'Waiting for tech' ELSE t.Status END)=@f) AND (@s='' OR instr(lower(t.Subject||' '||t.Feature||' '||u.DisplayName||' '||t.Id||' '||COALESCE(n.TicketNumber,'')),lower(@s))>0) " &
                "ORDER BY CASE t.Priority WHEN 'Critical' THEN 0 WHEN 'High' THEN 1 WHEN 'Normal' THEN 2 ELSE 3 END,t.Id DESC",
                "@q", If(queue, 1, 0), "@u", s.Id, "@f", filter, "@s", search.Trim())
        End Using
    End Function

    Public Shared Function Detail(s As UserSession, id As Long) As DataRow
        Using scope = Database.OpenScope()
            ' Rows(0) cannot be empty here, because DemandTicket has already confirmed that the
            ' ticket exists.
            Dim c = scope.Connection : DemandTicket(c, s, id)
            Return Database.Table(c, "SELECT t.*,u.DisplayName AS Requester,COALESCE(n.TicketNumber,CAST(t.Id AS TEXT)) AS Ticket,CASE WHEN w.TicketId IS NOT NULL THEN 'Waiting for tech' ELSE t.Status END AS WorkflowStatus FROM SupportTickets t JOIN Users u ON u.Id=t.OwnerId LEFT JOIN SupportTicketNumbers n ON n.TicketId=t.Id LEFT JOIN SupportWaitingTech w ON w.TicketId=t.Id WHERE t.Id=@i", "@i", id).Rows(0)
        End Using
    End Function

    Public Shared Function Replies(s As UserSession, id As Long) As DataTable
        Using scope = Database.OpenScope()
            Dim c = scope.Connection : DemandTicket(c, s, id)
            ' Replies come back in insert order, which is the order in which they were posted.
            Return Database.Table(c, "SELECT r.Id,r.AuthorId,u.DisplayName AS Author,r.Body,r.CreatedUtc FROM SupportReplies r JOIN Users u ON u.Id=r.AuthorId WHERE TicketId=@i ORDER BY r.Id", "@i", id)
        End Using
    End Function

    Public Shared Function Create(s As UserSession, feature As String, kind As String, priority As String, subject As String, description As String, screenshot() As Byte) As Long
        ' Choice fields are checked before any database work, so an invalid value never opens a
        ' transaction.
        If Not Features.Contains(feature) OrElse Not Types.Contains(kind) OrElse Not Priorities.Contains(priority) Then Throw New ArgumentException("Select a valid feature, issue type and priority.")
        ' Length limits apply to the untrimmed text, while emptiness is judged after trimming; the
        ' stored values are trimmed.
        If subject.Trim = "" OrElse subject.Length > 180 OrElse description.Trim = "" OrElse description.Length > 8000 Then Throw New ArgumentException("Enter a subject and description.")
        If screenshot IsNot Nothing AndAlso screenshot.Length > 5 * 1024 * 1024 Then Throw New ArgumentException("Screenshot must be below 5 MB.")
        Using scope = Database.OpenScope()
            Dim c = scope.Connection : Demand(c, s)
            ' The immediate write lock also serialises the read-then-increment of the yearly
            ' number sequence in AssignNumber.
            Database.Execute(c, "BEGIN IMMEDIATE") : Try
                ' The feature-availability check runs inside the transaction, so its exception
                ' rolls everything back.
                FeatureSettings.Demand(c, s, "SupportCreation")
                Database.Execute(c, "INSERT INTO SupportTickets(OwnerId,Feature,IssueType,Priority,Subject,Description,CreatedUtc,UpdatedUtc,Screenshot) VALUES(@u,@f,@k,@p,@s,@d,@n,@n,@b)", "@u", s.Id, "@f", feature, "@k", kind, "@p", priority, "@s", subject.Trim(), "@d", description.Trim(), "@n", Database.NowUtc(), "@b", screenshot)
                ' The number takes its year from local time, while CreatedUtc is stored as UTC.
                Dim id = CLng(Database.Scalar(c, "SELECT last_insert_rowid()")) : AssignNumber(c, id, DateTime.Now.Year) : Notify(c, s, id, True, "New IT support ticket")
                Database.Audit(c, s.Id, "CreateSupportTicket", "SupportTicket", id.ToString(), feature & " / " & priority, "", "") : Database.Execute(c, "COMMIT") : Return id
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Function

    Private Shared Sub Notify(c As SqliteConnection, s As UserSession, id As Long, toIT As Boolean, title As String)
        Dim sql = "INSERT INTO UserNotifications(UserId,Kind,Title,Body,CreatedUtc) SELECT Id,'Support',@t,@b,@n FROM Users WHERE Active=1 AND Id<>@u AND @i>0 AND " &
            If(toIT, "(Role='Administrator' OR Id IN (SELECT UserId FROM SupportAgents))", "Id=(SELECT OwnerId FROM SupportTickets WHERE Id=@i)")
        Database.Execute(c, sql, "@t", title, "@b", TicketNumber(c, id) & " • Open Help > IT Support Center.", "@n", Database.NowUtc(), "@u", s.Id, "@i", id)
    End Sub

    Public Shared Sub Reply(s As UserSession, id As Long, body As String, Optional files As List(Of KeyValuePair(Of String, Byte())) = Nothing)
        ' A blank body is allowed when at least one file is attached; the 8,000-character cap
        ' counts the untrimmed text.
        If (body.Trim = "" AndAlso (files Is Nothing OrElse files.Count = 0)) OrElse body.Length > 8000 Then Throw New ArgumentException("Enter a reply or attach a file (8,000 character limit).")
        If files IsNot Nothing Then
            ' The 25 MB total can bind before the per-file cap, for example six 5 MB files total
            ' 30 MB and are rejected even though each file is allowed.
            If files.Count > 8 OrElse files.Sum(Function(f) CLng(f.Value.Length)) > 25 * 1024 * 1024 Then Throw New ArgumentException("Up to 8 attachments and 25 MB per reply.")
            For Each f In files
                ' Every file is validated before the database is opened, so one bad file rejects
                ' the whole reply and nothing is stored.
                If f.Value.Length = 0 OrElse f.Value.Length > 5 * 1024 * 1024 OrElse Not AllowedFile(f.Key) Then Throw New ArgumentException("Unsupported attachment or file larger than 5 MB.")
            Next
        End If
        Using scope = Database.OpenScope()
            Dim c = scope.Connection : DemandTicket(c, s, id)
            Database.Execute(c, "BEGIN IMMEDIATE") : Try
                FeatureSettings.Demand(c, s, "SupportReplies")
                ' Only the stored Status is checked, so a ticket shown as "Waiting for tech"
                ' (stored Open) still accepts replies; only Closed blocks them.
                If CStr(Database.Scalar(c, "SELECT Status FROM SupportTickets WHERE Id=@i", "@i", id)) = "Closed" Then Throw New InvalidOperationException("This ticket is closed.")
                Database.Execute(c, "INSERT INTO SupportReplies(TicketId,AuthorId,Body,CreatedUtc) VALUES(@i,@u,@b,@n)", "@i", id, "@u", s.Id, "@b", body.Trim(), "@n", Database.NowUtc())
                Dim rid = CLng(Database.Scalar(c, "SELECT last_insert_rowid()"))
                If files IsNot Nothing Then
                    For Each f In files
                        ' Only the final name segment is stored, so a name such as
                        ' "C:\logs\app.log" is saved as "app.log".
                        Database.Execute(c, "INSERT INTO SupportReplyFiles(ReplyId,FileName,Content) VALUES(@r,@f,@b)", "@r", rid, "@f", Path.GetFileName(f.Key), "@b", f.Value)
                    Next
                End If
                ' A reply by the owner moves the ticket to "Waiting for tech" and notifies IT; a
                ' reply by anyone else moves it to "Waiting for user" and notifies the owner. An
                ' agent replying on their own ticket counts as the owner.
                Dim it = CLng(Database.Scalar(c, "SELECT OwnerId FROM SupportTickets WHERE Id=@i", "@i", id)) = s.Id
                Dim status = If(it, "Waiting for tech", "Waiting for user")
                SetWorkflow(c, id, status)
                Notify(c, s, id, it, "IT ticket reply • " & status)
                Database.Audit(c, s.Id, "ReplySupportTicket", "SupportTicket", id.ToString(), "Reply added", "", "") : Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub

    Public Shared Sub Update(s As UserSession, id As Long, status As String, priority As String, assignSelf As Boolean)
        If Not Statuses.Contains(status) OrElse Not Priorities.Contains(priority) Then Throw New ArgumentException("Invalid status or priority.")
        Using scope = Database.OpenScope()
            ' DemandTicket alone would let an owner through, so the explicit agent check limits
            ' updates to agents and administrators.
            Dim c = scope.Connection : DemandTicket(c, s, id) : If Not IsAgent(c, s) Then Throw New UnauthorizedAccessException()
            Database.Execute(c, "BEGIN IMMEDIATE") : Try
                ' AssignedTo changes only when assignSelf is set; otherwise the current assignee,
                ' including none, is kept. Unassigning someone is not possible here.
                Database.Execute(c, "UPDATE SupportTickets SET Status=@s,Priority=@p,AssignedTo=CASE WHEN @a=1 THEN @u ELSE AssignedTo END,UpdatedUtc=@n WHERE Id=@i", "@s", If(status = "Waiting for tech", "Open", status), "@p", priority, "@a", If(assignSelf, 1, 0), "@u", s.Id, "@n", Database.NowUtc(), "@i", id)
                ' SetWorkflow writes Status again and also adds or clears the waiting-for-tech
                ' row; the owner is notified even when the agent changed only the priority.
                SetWorkflow(c, id, status) : Notify(c, s, id, False, "IT ticket updated: " & status)
                Database.Audit(c, s.Id, "UpdateSupportTicket", "SupportTicket", id.ToString(), status & " / " & priority, "", "") : Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub

    Private Shared Sub SetWorkflow(c As SqliteConnection, id As Long, status As String)
        ' Maps "Waiting for tech" to "Open" in the column, so a reader that ignores
        ' SupportWaitingTech sees Open.
        Database.Execute(c, "UPDATE SupportTickets SET Status=@s,UpdatedUtc=@n WHERE Id=@i", "@s", If(status = "Waiting for tech", "Open", status), "@n", Database.NowUtc(), "@i", id)
        ' The delete-then-insert keeps at most one waiting row per ticket, and any other status
        ' clears it.
        Database.Execute(c, "DELETE FROM SupportWaitingTech WHERE TicketId=@i", "@i", id)
        If status = "Waiting for tech" Then Database.Execute(c, "INSERT INTO SupportWaitingTech(TicketId) VALUES(@i)", "@i", id)
    End Sub

    ''' <summary>
    ''' Builds numbers of the form IT-yy-nnnnnn. A year's counter is seeded once, by INSERT OR
    ''' IGNORE, with a random start from 100000 to 499999; later calls leave the seed alone. For
    ''' example, NextNumber 123456 gives "-123456" after the two-digit year, and the counter then
    ''' becomes 123457.
    ''' </summary>
    Private Shared Sub AssignNumber(c As SqliteConnection, id As Long, year As Integer)
        Database.Execute(c, "INSERT OR IGNORE INTO SupportTicketSequence(TicketYear,NextNumber) VALUES(@y,@n)", "@y", year, "@n",
                         RandomNumberGenerator.GetInt32(100000, 500000))
        Dim n = CLng(Database.Scalar(c, "SELECT NextNumber FROM SupportTicketSequence WHERE TicketYear=@y", "@y", year))
        ' Six digits hold at most 999999, so the year's sequence stops there rather than producing
        ' a seven-digit number.
        If n > 999999 Then Throw New InvalidOperationException("Ticket number sequence exhausted for this year.")
        Dim code = "IT-" & (year Mod 100).ToString("00", Globalization.CultureInfo.InvariantCulture) & "-" & n.ToString("000000", Globalization.CultureInfo.InvariantCulture)
        Database.Execute(c, "INSERT INTO SupportTicketNumbers(TicketId,TicketNumber) VALUES(@i,@t)", "@i", id, "@t", code)
        Database.Execute(c, "UPDATE SupportTicketSequence SET NextNumber=NextNumber+1 WHERE TicketYear=@y", "@y", year)
    End Sub

    ''' <summary>
    ''' Gives a number to every ticket that lacks one, in id order, using the year of its
    ''' CreatedUtc. It runs on the caller's connection and opens no transaction of its own.
    ''' </summary>
    Friend Shared Sub BackfillNumbers(c As SqliteConnection)
        For Each row As DataRow In Database.Table(c, "SELECT t.Id,t.CreatedUtc FROM SupportTickets t LEFT JOIN SupportTicketNumbers n ON n.TicketId=t.Id WHERE n.TicketId IS NULL ORDER BY t.Id").Rows
            Dim created As DateTime
            ' An unparseable creation time falls back to the current local year.
            If Not DateTime.TryParse(Convert.ToString(row("CreatedUtc")), created) Then created = DateTime.Now
            AssignNumber(c, CLng(row("Id")), created.Year)
        Next
    End Sub

    Private Shared Function TicketNumber(c As SqliteConnection, id As Long) As String
        Return Convert.ToString(Database.Scalar(c, "SELECT TicketNumber FROM SupportTicketNumbers WHERE TicketId=@i", "@i", id))
    End Function

    ''' <summary>
    ''' Maps notification text to a ticket id. An IT-yy-nnnnnn code takes priority; only text
    ''' without one falls back to "#123" style ids. An unknown code, no match, or an overflowing
    ''' number returns 0, and 0 skips the access check.
    ''' </summary>
    Public Shared Function ResolveNotice(s As UserSession, details As String) As Long
        Dim code = Regex.Match(details, "IT-\d{2}-\d{6}")
        Using scope = Database.OpenScope()
            Dim c = scope.Connection : Demand(c, s)
            Dim id As Long = 0
            If code.Success Then
                Dim v = Database.Scalar(c, "SELECT TicketId FROM SupportTicketNumbers WHERE TicketNumber=@n", "@n", code.Value)
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then id = CLng(v)
            Else
                Dim legacy = Regex.Match(details, "#(\d+)")
                If legacy.Success Then Long.TryParse(legacy.Groups(1).Value, id)
            End If
            ' A resolved id is returned only when the caller may see that ticket; otherwise
            ' DemandTicket throws.
            If id > 0 Then DemandTicket(c, s, id)
            Return id
        End Using
    End Function

    Public Shared Function PublicNumber(s As UserSession, id As Long) As String
        Using scope = Database.OpenScope()
            DemandTicket(scope.Connection, s, id) : Return TicketNumber(scope.Connection, id)
        End Using
    End Function

    Public Shared Function AllowedFile(name As String) As Boolean
        ' The check uses only the extension and ignores case, so "SCREEN.PNG" passes; file content
        ' is not inspected.
        Return {".png", ".jpg", ".jpeg", ".bmp", ".gif", ".pdf", ".txt", ".log", ".csv"}.Contains(Path.GetExtension(name).ToLowerInvariant())
    End Function

    Public Shared Function Attachments(s As UserSession, id As Long) As DataTable
        Using scope = Database.OpenScope()
            Dim c = scope.Connection : DemandTicket(c, s, id)
            ' Returns file sizes rather than content, so listing attachments does not load the
            ' blobs.
            Return Database.Table(c, "SELECT f.Id,f.ReplyId,f.FileName,length(f.Content) AS Bytes FROM SupportReplyFiles f JOIN SupportReplies r ON r.Id=f.ReplyId WHERE r.TicketId=@i ORDER BY f.Id", "@i", id)
        End Using
    End Function

    Public Shared Function Attachment(s As UserSession, id As Long, fileId As Long) As Byte()
        Using scope = Database.OpenScope()
            Dim c = scope.Connection : DemandTicket(c, s, id)
            ' The join on the ticket means a file id belonging to another ticket finds nothing and
            ' raises IOException, even though the caller passed DemandTicket for this ticket.
            Dim v = Database.Scalar(c, "SELECT f.Content FROM SupportReplyFiles f JOIN SupportReplies r ON r.Id=f.ReplyId WHERE r.TicketId=@i AND f.Id=@f", "@i", id, "@f", fileId)
            If v Is Nothing OrElse IsDBNull(v) Then Throw New IOException("Attachment not available.")
            Return DirectCast(v, Byte())
        End Using
    End Function

    Public Shared Function Accounts(s As UserSession) As DataTable
        Using scope = Database.OpenScope()
            Dim c = scope.Connection : Demand(c, s) : If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
            ' Access shows Enabled for administrators even without a SupportAgents row, matching
            ' IsAgent; only active users are listed.
            Return Database.Table(c, "SELECT u.Id,u.DisplayName||' ('||u.Username||')' AS Account,CASE WHEN u.Role='Administrator' OR a.UserId IS NOT NULL THEN 'Enabled' ELSE 'Disabled' END AS Access FROM Users u LEFT JOIN SupportAgents a ON a.UserId=u.Id WHERE u.Active=1 ORDER BY Account")
        End Using
    End Function

    Public Shared Sub Grant(s As UserSession, id As Long, enabled As Boolean)
        Using scope = Database.OpenScope()
            Dim c = scope.Connection : Demand(c, s) : If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
            Database.Execute(c, "BEGIN IMMEDIATE") : Try
                ' Granting succeeds only for an active user, and a repeat grant keeps the original
                ' GrantedBy and time. Revoking deletes the row whatever the user's state, and has
                ' no effect on an administrator's access.
                If enabled Then Database.Execute(c, "INSERT OR IGNORE INTO SupportAgents(UserId,GrantedBy,GrantedUtc) SELECT Id,@u,@n FROM Users WHERE Active=1 AND Id=@i", "@u", s.Id, "@n", Database.NowUtc(), "@i", id) Else Database.Execute(c, "DELETE FROM SupportAgents WHERE UserId=@i", "@i", id)
                Database.Audit(c, s.Id, "SupportAgentAccess", "User", id.ToString(), If(enabled, "Granted IT support queue", "Revoked IT support queue"), "", "") : Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
End Class
