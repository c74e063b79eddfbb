Imports Microsoft.Data.Sqlite
Public NotInheritable Class CommunicationStore
    ''' <summary>
    ''' The private constructor keeps callers from creating instances, so every member is used
    ''' through the class as Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each public entry point calls this gate before any read or write, so a stale or revoked
    ''' session raises UnauthorizedAccessException instead of returning data.
    ''' </summary>
    Private Shared Sub Demand(ByVal c As SqliteConnection, ByVal s As UserSession)
        If Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException("Sign in again to access communications.")
    End Sub

    ''' <summary>
    ''' The checks run in AndAlso order, so the database is never queried for a non-administrator.
    ''' Unlike Demand, a stale session yields False instead of throwing. Only a stored value of
    ''' exactly "1" under "LeaveVoid:" plus the user id grants the permission, so a "0" row or any
    ''' other value denies it.
    ''' </summary>
    Friend Shared Function MayVoid(ByVal c As SqliteConnection, ByVal s As UserSession) As Boolean
        Return s.Role = "Administrator" AndAlso StoreAuth.SessionIsCurrent(c, s) AndAlso
            Convert.ToString(Database.Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k",
                "@k", "LeaveVoid:" & s.Id.ToString())) = "1"
    End Function

    ''' <summary>
    ''' This overload opens its own scope. The connection overload lets a caller reuse a connection
    ''' it already holds.
    ''' </summary>
    Public Shared Function MayVoid(ByVal s As UserSession) As Boolean
        Using scope As DatabaseScope = Database.OpenScope() : Return MayVoid(scope.Connection, s) : End Using
    End Function

    Public Shared Sub SetVoidPermission(ByVal s As UserSession, ByVal enabled As Boolean)
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c As SqliteConnection = scope.Connection
            ' Session freshness is checked before role, so a stale administrator session gets the
            ' sign-in message rather than a bare denial.
            Demand(c, s) : If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
            ' BEGIN IMMEDIATE takes the write lock up front, so the setting and its audit row
            ' commit together or, through the catch, not at all.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' The key is built from the caller's own session id, which is the same key MayVoid
                ' reads. The upsert keeps one row per key and overwrites any earlier value.
                Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES(@k,@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value",
                    "@k", "LeaveVoid:" & s.Id.ToString(), "@v", If(enabled, "1", "0"))
                Database.Audit(c, s.Id, "ConfigureLeaveVoid", "User", s.Id.ToString(),
                    If(enabled, "Explicit leave void permission enabled", "Leave void permission revoked"), "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' This uses the caller's connection and does no session check, so it joins whatever
    ''' transaction the caller has open. One notification is added for each active user account tied
    ''' to the employee: none if there is no such account, several if there are more than one.
    ''' </summary>
    Friend Shared Sub NotifyEmployee(ByVal c As SqliteConnection, ByVal emp As Long, ByVal kind As String, ByVal title As String, ByVal body As String)
        Database.Execute(c, "INSERT INTO UserNotifications(UserId,Kind,Title,Body,CreatedUtc) SELECT Id,@k,@t,@b,@n FROM Users WHERE EmployeeId=@e AND Active=1", "@e", emp, "@k", kind, "@t", title, "@b", body, "@n", Database.NowUtc())
    End Sub

    Public Shared Function Unread(ByVal s As UserSession) As Integer
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c As SqliteConnection = scope.Connection : Demand(c, s)
            ' Unread notifications and unread received messages are summed in one query. Unlike
            ' UnreadCounts, messages the user has archived or trashed still count here.
            Return CInt(Database.Scalar(c, "SELECT (SELECT COUNT(*) FROM UserNotifications WHERE UserId=@u AND ReadUtc='')+(SELECT COUNT(*) FROM InternalMessages WHERE RecipientId=@u AND ReadUtc='')", "@u", s.Id))
        End Using
    End Function

    ''' <summary>
    ''' Returns the pair in the order (unread notifications, unread mail).
    ''' </summary>
    Friend Shared Function UnreadCounts(ByVal s As UserSession) As (Integer, Integer)
        Using scope As DatabaseScope = Database.OpenScope() : Return UnreadCounts(scope.Connection, s) : End Using
    End Function

    Friend Shared Function UnreadCounts(ByVal c As SqliteConnection, ByVal s As UserSession) As (Integer, Integer)
        Demand(c, s)
        ' Mail counts only unread received messages whose per-user folder is Active. The LEFT JOIN
        ' plus COALESCE treats a message with no MailboxState row as Active. Example: with three
        ' unread received messages, one of them archived, the mail count is 2.
        Return (CInt(Database.Scalar(c, "SELECT COUNT(*) FROM UserNotifications WHERE UserId=@u AND ReadUtc=''", "@u", s.Id)),
                CInt(Database.Scalar(c, "SELECT COUNT(*) FROM InternalMessages m LEFT JOIN MailboxState st ON st.MessageId=m.Id AND st.UserId=@u WHERE m.RecipientId=@u AND m.ReadUtc='' AND COALESCE(st.Folder,'Active')='Active'", "@u", s.Id)))
    End Function

    Public Shared Function UnreadByKind(ByVal s As UserSession, ByVal mail As Boolean) As Integer
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c As SqliteConnection = scope.Connection : Demand(c, s)
            ' With mail set to True, this runs the same Active-folder query as UnreadCounts, so
            ' both report the same mail number. Otherwise it runs the notification count.
            Dim q As String = If(mail, "SELECT COUNT(*) FROM InternalMessages m LEFT JOIN MailboxState st ON st.MessageId=m.Id AND st.UserId=@u WHERE m.RecipientId=@u AND m.ReadUtc='' AND COALESCE(st.Folder,'Active')='Active'", "SELECT COUNT(*) FROM UserNotifications WHERE UserId=@u AND ReadUtc=''")
            Return CInt(Database.Scalar(c, q, "@u", s.Id))
        End Using
    End Function

    Public Shared Function Mailbox(ByVal s As UserSession, ByVal folder As String, ByVal query As String, ByVal unreadOnly As Boolean) As DataTable
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c As SqliteConnection = scope.Connection : Demand(c, s)
            ' Status and Contact are seen from the caller's side. On the caller's own sent mail,
            ' ReadUtc shows whether the recipient has opened it, and the joined user is always the
            ' other party. Inbox and Sent need an Active or absent state row. Starred, Archive and
            ' Trash need a MailboxState row, because NULL comparisons fail. Starred covers both
            ' directions but skips Trash, and an unrecognised folder matches nothing. The search
            ' is a case-insensitive substring test over the subject, the body and the contact's
            ' names. Only the newest 1000 rows by Id are returned.
            Dim q As String = "SELECT m.Id,CASE WHEN m.SenderId=@u THEN CASE WHEN m.ReadUtc='' THEN 'Sent' ELSE 'Read by recipient' END WHEN m.ReadUtc='' THEN 'Unread' ELSE 'Read' END Status,CASE WHEN COALESCE(st.Starred,0)=1 THEN '★' ELSE '☆' END Star,CASE WHEN m.SenderId=@u THEN m.RecipientId ELSE m.SenderId END OtherId,CASE WHEN m.SenderId=@u THEN 'Sent' ELSE 'Received' END Direction,CASE WHEN u.DisplayName='' THEN u.Username ELSE u.DisplayName END Contact,m.Subject,m.Body,m.SentUtc Sent FROM InternalMessages m JOIN Users u ON u.Id=CASE WHEN m.SenderId=@u THEN m.RecipientId ELSE m.SenderId END LEFT JOIN MailboxState st ON st.MessageId=m.Id AND st.UserId=@u WHERE (m.RecipientId=@u OR m.SenderId=@u) AND ((@f='Inbox' AND m.RecipientId=@u AND COALESCE(st.Folder,'Active')='Active') OR (@f='Sent' AND m.SenderId=@u AND COALESCE(st.Folder,'Active')='Active') OR (@f='Starred' AND st.Starred=1 AND st.Folder<>'Trash') OR (@f='Archive' AND st.Folder='Archive') OR (@f='Trash' AND st.Folder='Trash')) AND (@q='' OR instr(lower(m.Subject||' '||m.Body||' '||u.DisplayName||' '||u.Username),lower(@q))>0) AND (@only=0 OR (m.RecipientId=@u AND m.ReadUtc='')) ORDER BY m.Id DESC LIMIT 1000"
            ' The query is trimmed, so a search of only spaces becomes '' and matches everything.
            Return Database.Table(c, q, "@u", s.Id, "@f", folder, "@q", query.Trim(), "@only", If(unreadOnly, 1, 0))
        End Using
    End Function

    Public Shared Sub SetMailState(ByVal s As UserSession, ByVal id As Long, ByVal action As String)
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c As SqliteConnection = scope.Connection : Demand(c, s) : Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' Only the sender or the recipient may change a message's state. An unknown id
                ' also fails this check.
                If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM InternalMessages WHERE Id=@i AND (SenderId=@u OR RecipientId=@u)", "@i", id, "@u", s.Id)) <> 1 Then Throw New UnauthorizedAccessException()
                ' This makes sure the caller's state row exists, so the UPDATEs below always have
                ' a target, while an existing row keeps its values. State is kept per user, so a
                ' sender archiving a message leaves the recipient's copy untouched.
                Database.Execute(c, "INSERT OR IGNORE INTO MailboxState(UserId,MessageId) VALUES(@u,@i)", "@u", s.Id, "@i", id)
                Select Case action
                    ' Stars toggle between 0 and 1: a starred message (1) becomes 1-1=0, and an
                    ' unstarred one (0) becomes 1.
                    Case "Star" : Database.Execute(c, "UPDATE MailboxState SET Starred=1-Starred WHERE UserId=@u AND MessageId=@i", "@u", s.Id, "@i", id)
                    ' "Active" is the action that returns a message from Archive or Trash to Inbox
                    ' or Sent.
                    Case "Archive", "Trash", "Active" : Database.Execute(c, "UPDATE MailboxState SET Folder=@f WHERE UserId=@u AND MessageId=@i", "@f", action, "@u", s.Id, "@i", id)
                    ' This is limited to RecipientId, so "Unread" from the sender changes nothing
                    ' and raises no error. The state row inserted above still commits.
                    Case "Unread" : Database.Execute(c, "UPDATE InternalMessages SET ReadUtc='' WHERE RecipientId=@u AND Id=@i", "@u", s.Id, "@i", id)
                    ' Throwing here rolls back the state row inserted above.
                    Case Else : Throw New ArgumentException("Unknown mailbox action.")
                End Select
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub

    Public Shared Function Draft(ByVal s As UserSession) As DataTable
        Using scope As DatabaseScope = Database.OpenScope() : Demand(scope.Connection, s)
            ' MailDrafts is keyed by user, so this returns at most one row.
            Return Database.Table(scope.Connection, "SELECT RecipientId,Subject,Body FROM MailDrafts WHERE UserId=@u", "@u", s.Id) : End Using
    End Function

    Public Shared Sub SaveDraft(ByVal s As UserSession, ByVal recipient As Long, ByVal subject As String, ByVal body As String)
        Using scope As DatabaseScope = Database.OpenScope() : Demand(scope.Connection, s)
            ' Each user has one draft, so saving again overwrites the recipient, subject and body
            ' instead of adding a row.
            Database.Execute(scope.Connection, "INSERT INTO MailDrafts(UserId,RecipientId,Subject,Body) VALUES(@u,@r,@t,@b) ON CONFLICT(UserId) DO UPDATE SET RecipientId=excluded.RecipientId,Subject=excluded.Subject,Body=excluded.Body", "@u", s.Id, "@r", recipient, "@t", subject, "@b", body) : End Using
    End Sub

    Public Shared Sub ClearDraft(ByVal s As UserSession)
        Using scope As DatabaseScope = Database.OpenScope() : Demand(scope.Connection, s) : Database.Execute(scope.Connection, "DELETE FROM MailDrafts WHERE UserId=@u", "@u", s.Id) : End Using
    End Sub

    Public Shared Function Notifications(ByVal s As UserSession, ByVal unreadOnly As Boolean, ByVal kind As String) As DataTable
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c As SqliteConnection = scope.Connection : Demand(c, s)
            ' A kind of "All" turns off the category filter. Any other value must match Kind
            ' exactly.
            Return Database.Table(c, "SELECT Id,CASE WHEN ReadUtc='' THEN 'New' ELSE 'Read' END Status,Kind Category,Title,Body Details,CreatedUtc Received FROM UserNotifications WHERE UserId=@u AND (@only=0 OR ReadUtc='') AND (@k='All' OR Kind=@k) ORDER BY Id DESC LIMIT 1000", "@u", s.Id, "@only", If(unreadOnly, 1, 0), "@k", kind)
        End Using
    End Function

    Public Shared Sub ReadNotice(ByVal s As UserSession, ByVal id As Long)
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c As SqliteConnection = scope.Connection : Demand(c, s)
            ' An id of 0 marks every unread notice of the caller as read. Any other id marks only
            ' that notice, and only if it belongs to the caller. Notices already read keep their
            ' original ReadUtc.
            Database.Execute(c, "UPDATE UserNotifications SET ReadUtc=@n WHERE UserId=@u AND ReadUtc='' AND (@i=0 OR Id=@i)", "@n", Database.NowUtc(), "@u", s.Id, "@i", id)
        End Using
    End Sub

    Public Shared Function Directory(ByVal s As UserSession) As DataTable
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c As SqliteConnection = scope.Connection : Demand(c, s)
            ' Lists active users other than the caller. When DisplayName is empty, the username
            ' appears both outside and inside the parentheses.
            Return Database.Table(c, "SELECT Id,CASE WHEN DisplayName='' THEN Username ELSE DisplayName END||' ('||Username||')' Name FROM Users WHERE Active=1 AND Id<>@u ORDER BY Name", "@u", s.Id)
        End Using
    End Function

    Public Shared Function Messages(ByVal s As UserSession, ByVal sent As Boolean) As DataTable
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c As SqliteConnection = scope.Connection : Demand(c, s)
            ' Lists received or sent mail without looking at MailboxState, so archive, trash and
            ' star state is not reflected here.
            Return Database.Table(c, "SELECT m.Id,CASE WHEN m.ReadUtc='' THEN 'Unread' ELSE 'Read' END Status,CASE WHEN @sent=1 THEN m.RecipientId ELSE m.SenderId END OtherId,CASE WHEN u.DisplayName='' THEN u.Username ELSE u.DisplayName END Contact,m.Subject,m.Body,m.SentUtc Sent FROM InternalMessages m JOIN Users u ON u.Id=CASE WHEN @sent=1 THEN m.RecipientId ELSE m.SenderId END WHERE CASE WHEN @sent=1 THEN m.SenderId ELSE m.RecipientId END=@u ORDER BY m.Id DESC LIMIT 1000", "@sent", If(sent, 1, 0), "@u", s.Id)
        End Using
    End Function

    Public Shared Sub ReadMessage(ByVal s As UserSession, ByVal id As Long)
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c As SqliteConnection = scope.Connection : Demand(c, s)
            ' Only the recipient can mark a message as read, and the first read time is kept.
            Database.Execute(c, "UPDATE InternalMessages SET ReadUtc=@n WHERE RecipientId=@u AND Id=@i AND ReadUtc=''", "@n", Database.NowUtc(), "@u", s.Id, "@i", id)
            ' This clears the matching new-message notice by the body format Send writes. The "."
            ' after the id stops message 5 ("Message #5.%") from matching the notice for message
            ' 50.
            Database.Execute(c, "UPDATE UserNotifications SET ReadUtc=@n WHERE UserId=@u AND Kind='Message' AND Body LIKE @b AND ReadUtc=''", "@n", Database.NowUtc(), "@u", s.Id, "@b", "Message #" & id.ToString() & ".%")
        End Using
    End Sub

    Public Shared Function MessageFolder(ByVal s As UserSession, ByVal id As Long) As String
        Using scope As DatabaseScope = Database.OpenScope() : Dim c As SqliteConnection = scope.Connection : Demand(c, s)
            ' Archive or Trash is returned when set. Otherwise received mail maps to Inbox and
            ' sent mail to Sent, so an Active state row reads the same as no row. A message the
            ' caller neither sent nor received yields no row.
            Return Convert.ToString(Database.Scalar(c, "SELECT CASE WHEN st.Folder IN ('Archive','Trash') THEN st.Folder WHEN m.RecipientId=@u THEN 'Inbox' ELSE 'Sent' END FROM InternalMessages m LEFT JOIN MailboxState st ON st.MessageId=m.Id AND st.UserId=@u WHERE m.Id=@i AND (m.RecipientId=@u OR m.SenderId=@u)", "@u", s.Id, "@i", id)) : End Using
    End Function

    Public Shared Sub Send(ByVal s As UserSession, ByVal recipient As Long, ByVal subject As String, ByVal body As String)
        ' Trimming happens before the length check, so a subject of only spaces counts as empty
        ' and is rejected.
        subject = subject.Trim() : body = body.Trim()
        ' This check runs before any connection opens. After trimming, the subject must be 1–150
        ' characters and the body 1–8000.
        If subject.Length = 0 OrElse subject.Length > 150 OrElse body.Length = 0 OrElse body.Length > 8000 Then Throw New ArgumentException("Enter a subject (up to 150 characters) and message (up to 8,000 characters).")
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c As SqliteConnection = scope.Connection : Demand(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' A refusal here goes through the catch and rolls back the still-empty
                ' transaction.
                FeatureSettings.Demand(c, s, "MailSending")
                ' Sending to yourself, or to an inactive or unknown account, is rejected.
                If recipient = s.Id OrElse CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Users WHERE Id=@i AND Active=1", "@i", recipient)) <> 1 Then Throw New ArgumentException("Select an active recipient.")
                Database.Execute(c, "INSERT INTO InternalMessages(SenderId,RecipientId,Subject,Body,SentUtc) VALUES(@s,@r,@t,@b,@n)", "@s", s.Id, "@r", recipient, "@t", subject, "@b", body, "@n", Database.NowUtc())
                ' The id is read right after the message insert, because the notification insert
                ' below would change last_insert_rowid.
                Dim modelId As String = Convert.ToString(Database.Scalar(c, "SELECT last_insert_rowid()"))
                ' The "Message #id." prefix is the format ReadMessage matches when it clears this
                ' notice.
                Database.Execute(c, "INSERT INTO UserNotifications(UserId,Kind,Title,Body,CreatedUtc) VALUES(@u,'Message','New internal message',@b,@n)", "@u", recipient, "@b", "Message #" & modelId & ". Open TALRENO Mail to read it.", "@n", Database.NowUtc())
                ' The audit row commits or rolls back together with the message and its
                ' notification.
                Database.Audit(c, s.Id, "SendInternalMessage", "InternalMessage", modelId, "Recipient account " & recipient.ToString(), "", "")
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
End Class
