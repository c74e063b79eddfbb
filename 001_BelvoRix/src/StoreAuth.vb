Imports Microsoft.Data.Sqlite

''' <summary>
''' Account operations all open their own Database.OpenScope and audit through Database.Audit on
''' that same connection; admin operations check Access.Can against the in-memory session first,
''' then most of them recheck the session against the database with SessionIsCurrent.
''' </summary>
Public NotInheritable Class StoreAuth
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Opens its own scope for callers that hold no connection and delegates to the
    ''' connection-taking overload.
    ''' </summary>
    Friend Shared Function SessionIsCurrent(s As UserSession) As Boolean
        Using scope = Database.OpenScope()
            Return SessionIsCurrent(scope.Connection, s)
        End Using
    End Function

    ''' <summary>
    ''' A session is current only while its row still exists, is active, has no pending forced
    ''' password change, and keeps the same role and employee link it had at sign-in;
    ''' RolePolicies.IsCurrent then decides whether the loaded role policy still matches.
    ''' </summary>
    Friend Shared Function SessionIsCurrent(c As SqliteConnection, s As UserSession) As Boolean
        Dim t = Database.Table(c, "SELECT Role,EmployeeId,Active,MustChangePassword FROM Users WHERE Id=@id", "@id", s.Id)
        If t.Rows.Count <> 1 Then Return False
        Dim r = t.Rows(0)
        ' Object.Equals on the nullable values treats two Nothing links as equal, so an unlinked
        ' account matches a session with no EmployeeId.
        Dim employeeId As Long? = Nothing
        If Not r.IsNull("EmployeeId") Then employeeId = CLng(r("EmployeeId"))
        Return CInt(r("Active")) = 1 AndAlso CInt(r("MustChangePassword")) = 0 AndAlso CStr(r("Role")) = s.Role AndAlso Object.Equals(employeeId, s.EmployeeId) AndAlso RolePolicies.IsCurrent(c, s)
    End Function

    Public Shared Sub CreateInitialAdmin(username As String, displayName As String, password As String)
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(displayName) Then Throw New ArgumentException("Provide the administrator username and name.")
        ' Creating the credentials before any database work means a password rejected by
        ' PasswordSecurity.Create fails without touching the table; Item1 is stored as the salt
        ' and Item2 as the hash.
        Dim creds = PasswordSecurity.Create(password)
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            ' Setup runs only while the Users table is empty; a second call throws instead of
            ' adding another administrator.
            If Database.HasAnyUser() Then Throw New InvalidOperationException("Administrator setup already completed.")
            Database.Execute(c, "INSERT INTO Users(Username,DisplayName,PasswordSalt,PasswordHash,Role,Active,CreatedUtc) VALUES(@u,@display,@s,@h,'Administrator',1,@n)", "@u", username.Trim(), "@display", displayName.Trim(), "@s", creds.Item1, "@h", creds.Item2, "@n", Database.NowUtc())
            ' last_insert_rowid is read on the same connection as the insert, so it returns the
            ' new administrator's Id, which is also used as the acting user in the audit entry.
            Dim id = Convert.ToInt64(Database.Scalar(c, "SELECT last_insert_rowid()"), Globalization.CultureInfo.InvariantCulture)
            Database.Audit(c, id, "CreateAdministrator", "User", id.ToString(Globalization.CultureInfo.InvariantCulture), "Initial administrator: " & displayName)
        End Using
    End Sub

    Public Shared Function Login(username As String, password As String) As UserSession
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            ' DisplayLabel falls back in order: a non-empty DisplayName, then the linked
            ' employee's full name, then the username; with no employee linked the concatenation
            ' is NULL in SQLite, so an account without DisplayName shows its username. The
            ' username match ignores case.
            Dim t = Database.Table(c, "SELECT u.*, COALESCE(NULLIF(u.DisplayName,''),e.FirstName || ' ' || e.LastName,u.Username) DisplayLabel FROM Users u LEFT JOIN Employees e ON e.Id=u.EmployeeId WHERE u.Username=@name COLLATE NOCASE", "@name", username.Trim())
            ' An unknown username gets the same message as a wrong password, so the response does
            ' not reveal which accounts exist.
            If t.Rows.Count <> 1 Then Throw New UnauthorizedAccessException("Invalid username or password.")
            Dim r = t.Rows(0)
            Dim userId = CLng(r("Id"))
            ' Disabled or retired-role accounts are refused before the lock and password checks,
            ' so attempts against them never add to FailedLogins.
            If CInt(r("Active")) = 0 OrElse RolePolicies.IsRetired(c, CStr(r("Role"))) Then Throw New UnauthorizedAccessException("Account disabled. Contact your administrator.")
            Dim lockText = Convert.ToString(r("LockedUntilUtc"), Globalization.CultureInfo.InvariantCulture)
            Dim lockedUntil As DateTime
            ' A lock that is missing, unparseable or already in the past is ignored. A live lock
            ' rejects even a correct password, and such attempts are neither counted nor audited.
            If Not String.IsNullOrEmpty(lockText) AndAlso DateTime.TryParse(lockText, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal, lockedUntil) AndAlso lockedUntil > DateTime.UtcNow Then Throw New UnauthorizedAccessException("Account temporarily locked. Contact your administrator or try later.")
            If Not PasswordSecurity.Verify(password, CStr(r("PasswordSalt")), CStr(r("PasswordHash"))) Then
                Dim failures = CInt(r("FailedLogins")) + 1
                Dim lockUntil As Object = DBNull.Value
                ' Example: FailedLogins is 4 and the password is wrong, so failures becomes 5; the
                ' row is locked for 15 minutes and the counter is stored as 0, so a fresh run of
                ' five failures starts after the lock expires.
                If failures >= 5 Then lockUntil = DateTime.UtcNow.AddMinutes(15).ToString("o", Globalization.CultureInfo.InvariantCulture)
                ' Below the threshold LockedUntilUtc is written as NULL, which also clears any
                ' expired lock left from an earlier run.
                Database.Execute(c, "UPDATE Users SET FailedLogins=@f,LockedUntilUtc=@lock WHERE Id=@id", "@f", If(failures >= 5, 0, failures), "@lock", lockUntil, "@id", userId)
                Database.Audit(c, userId, "FailedLogin", "User", userId.ToString(Globalization.CultureInfo.InvariantCulture), "Incorrect password")
                Throw New UnauthorizedAccessException("Invalid username or password.")
            End If
            ' A successful sign-in clears the failure count and lock before the session is built,
            ' and stamps LastLoginUtc.
            Database.Execute(c, "UPDATE Users SET FailedLogins=0, LockedUntilUtc=NULL, LastLoginUtc=@t WHERE Id=@id", "@t", Database.NowUtc(), "@id", userId)
            Database.Audit(c, userId, "Login", "User", userId.ToString(Globalization.CultureInfo.InvariantCulture), "Successful sign in")
            Dim employeeId As Long? = Nothing
            If r("EmployeeId") IsNot DBNull.Value Then employeeId = CLng(r("EmployeeId"))
            ' MustChangePassword is carried into the session; while it is set, SessionIsCurrent
            ' returns False for this session.
            Dim session = New UserSession() With {.Id = userId, .EmployeeId = employeeId, .Username = CStr(r("Username")), .DisplayName = CStr(r("DisplayLabel")), .Role = CStr(r("Role")), .MustChangePassword = CInt(r("MustChangePassword")) = 1}
            session.RoleDisplayName = RolePolicies.Display(c, session.Role)
            ' Role display name and policies are loaded on the same connection after the login is
            ' audited.
            RolePolicies.Load(c, session)
            Return session
        End Using
    End Function

    Public Shared Sub ChangePassword(session As UserSession, newPassword As String)
        Dim creds = PasswordSecurity.Create(newPassword)
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            ' Besides the new hash, this clears the forced-change flag and any lockout state.
            Database.Execute(c, "UPDATE Users SET PasswordSalt=@s,PasswordHash=@h,MustChangePassword=0,FailedLogins=0,LockedUntilUtc=NULL WHERE Id=@id", "@s", creds.Item1, "@h", creds.Item2, "@id", session.Id)
            Database.Audit(c, session.Id, "ChangePassword", "User", session.Id.ToString(), "User changed password")
        End Using
        ' The in-memory flag changes only after the Using block completes, so a failed update
        ' leaves the session still marked for a password change.
        session.MustChangePassword = False
    End Sub

    Public Shared Sub ChangeOwnPassword(session As UserSession, currentPassword As String, newPassword As String)
        Dim creds = PasswordSecurity.Create(newPassword)
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            ' Only active accounts qualify; a missing or disabled row reports the same
            ' incorrect-password message.
            Dim current = Database.Table(c, "SELECT PasswordSalt,PasswordHash FROM Users WHERE Id=@id AND Active=1", "@id", session.Id)
            If current.Rows.Count <> 1 OrElse Not PasswordSecurity.Verify(currentPassword, CStr(current.Rows(0)("PasswordSalt")), CStr(current.Rows(0)("PasswordHash"))) Then Throw New UnauthorizedAccessException("Current password was incorrect.")
            ' Reuse is detected by verifying the new password against the stored hash, not by
            ' comparing strings.
            If PasswordSecurity.Verify(newPassword, CStr(current.Rows(0)("PasswordSalt")), CStr(current.Rows(0)("PasswordHash"))) Then Throw New ArgumentException("Your new password must differ from your current password.")
            ' Unlike ChangePassword, FailedLogins and LockedUntilUtc are left as they are, and the
            ' session object is not updated.
            Database.Execute(c, "UPDATE Users SET PasswordSalt=@s,PasswordHash=@h,MustChangePassword=0 WHERE Id=@id", "@s", creds.Item1, "@h", creds.Item2, "@id", session.Id)
            Database.Audit(c, session.Id, "SelfServicePasswordChange", "User", session.Id.ToString(), "Account holder changed own password")
        End Using
    End Sub

    Public Shared Function AllAccounts(admin As UserSession) As DataTable
        If Not Access.Can(admin, "Users") Then Throw New UnauthorizedAccessException()
        Using scope = Database.OpenScope()
            ' Onboarding is derived per row: PendingWelcome=1 with a blank or whitespace-only
            ' employee email gives 'Waiting for work email'; PendingWelcome=1 with an email gives
            ' 'Waiting for welcome delivery'; anything else gives 'Not pending'. Signature is 'On
            ' file' when any AccountSignatures row exists for the user.
            Return Database.Table(scope.Connection, "SELECT u.Id,u.Username,u.DisplayName,u.Role,u.EmployeeId,COALESCE(e.FirstName||' '||e.LastName,'Unlinked') Employee,u.Active,u.MustChangePassword,u.LastLoginUtc,CASE WHEN u.PendingWelcome=1 THEN CASE WHEN trim(COALESCE(e.Email,''))='' THEN 'Waiting for work email' ELSE 'Waiting for welcome delivery' END ELSE 'Not pending' END AS [Onboarding],CASE WHEN EXISTS(SELECT 1 FROM AccountSignatures p WHERE p.UserId=u.Id) THEN 'On file' ELSE 'Not uploaded' END Signature FROM Users u LEFT JOIN Employees e ON e.Id=u.EmployeeId ORDER BY u.Username")
        End Using
    End Function

    Public Shared Sub AddAccount(admin As UserSession, username As String, password As String, role As String, employeeId As Long?, Optional displayName As String = "")
        If Not Access.Can(admin, "Users") Then Throw New UnauthorizedAccessException()
        ' UpdateAccount checks the same role list; a role present in one list but not the other
        ' could be created but not assigned later, or the reverse.
        If Array.IndexOf({"Administrator", "HR", "Payroll", "Timekeeper", "Supervisor", "Command", "Employee", "Auditor"}, role) < 0 Then Throw New ArgumentException("Unknown role")
        If role = "Employee" AndAlso Not employeeId.HasValue Then Throw New ArgumentException("Employee logins must be linked to an employee.")
        ' Length is measured after trimming, so "  ab " becomes "ab" and is rejected.
        If String.IsNullOrWhiteSpace(username) OrElse username.Trim().Length < 3 Then Throw New ArgumentException("Username must have at least three characters.")
        Dim creds = PasswordSecurity.Create(password)
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            ' Rechecking the admin inside the scope refuses an admin whose stored role, link or
            ' status has changed since sign-in, even though Access.Can passed on the in-memory
            ' session.
            If Not SessionIsCurrent(c, admin) OrElse RolePolicies.IsRetired(c, role) Then Throw New UnauthorizedAccessException("Role is unavailable.")
            ' New accounts are created with MustChangePassword=1, so their first sign-in yields a
            ' session that SessionIsCurrent does not accept until the password is changed.
            Database.Execute(c, "INSERT INTO Users(EmployeeId,Username,DisplayName,PasswordSalt,PasswordHash,Role,MustChangePassword,CreatedUtc) VALUES(@e,@u,@display,@s,@h,@r,1,@utc)", "@e", If(employeeId.HasValue, CObj(employeeId.Value), DBNull.Value), "@u", username.Trim(), "@display", displayName.Trim(), "@s", creds.Item1, "@h", creds.Item2, "@r", role, "@utc", Database.NowUtc())
            Dim id = Convert.ToInt64(Database.Scalar(c, "SELECT last_insert_rowid()"), Globalization.CultureInfo.InvariantCulture)
            Database.Audit(c, admin.Id, "CreateUser", "User", id.ToString(), "Created " & username.Trim() & " as " & role)
        End Using
    End Sub

    Public Shared Sub ResetPassword(admin As UserSession, userId As Long, password As String)
        If Not Access.Can(admin, "Users") Then Throw New UnauthorizedAccessException()
        Dim creds = PasswordSecurity.Create(password)
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            If Not SessionIsCurrent(c, admin) Then Throw New UnauthorizedAccessException()
            ' The PendingWelcome=0 condition is part of the update itself, so a pending account
            ' and a missing account both leave zero rows changed.
            Dim changed = Database.Execute(c, "UPDATE Users SET PasswordSalt=@s,PasswordHash=@h,MustChangePassword=1,FailedLogins=0,LockedUntilUtc=NULL WHERE Id=@id AND PendingWelcome=0", "@s", creds.Item1, "@h", creds.Item2, "@id", userId)
            If changed <> 1 Then Throw New InvalidOperationException("Account not found or still waiting for welcome delivery.")
            ' The audit entry records the admin as actor and the target account as subject.
            Database.Audit(c, admin.Id, "ResetPassword", "User", userId.ToString(), "Administrator reset temporary password; user must change on next login")
        End Using
    End Sub

    Public Shared Sub UpdateAccount(admin As UserSession, userId As Long, role As String, employeeId As Long?)
        If Not Access.Can(admin, "Users") Then Throw New UnauthorizedAccessException()
        If Array.IndexOf({"Administrator", "HR", "Payroll", "Timekeeper", "Supervisor", "Command", "Employee", "Auditor"}, role) < 0 Then Throw New ArgumentException("Unknown role")
        If role = "Employee" AndAlso Not employeeId.HasValue Then Throw New ArgumentException("Employee role must be linked to an employee record.")
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            If Not SessionIsCurrent(c, admin) OrElse RolePolicies.IsRetired(c, role) Then Throw New UnauthorizedAccessException("Role is unavailable.")
            Dim account = Database.Table(c, "SELECT Role,EmployeeId,Active,PendingWelcome FROM Users WHERE Id=@id", "@id", userId)
            If account.Rows.Count <> 1 Then Throw New ArgumentException("Account not found")
            ' Accounts still awaiting welcome delivery cannot have their role or employee link
            ' changed.
            If CInt(account.Rows(0)("PendingWelcome")) = 1 Then Throw New InvalidOperationException("Deliver the pending welcome email before changing access.")
            Dim oldRole = CStr(account.Rows(0)("Role"))
            ' The guard applies only when an active administrator is being demoted. Example: two
            ' active administrators give a count of 2, so demotion is allowed; with one, it is
            ' refused. An inactive administrator can always be demoted.
            If oldRole = "Administrator" AndAlso role <> "Administrator" AndAlso CInt(account.Rows(0)("Active")) = 1 AndAlso CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Users WHERE Role='Administrator' AND Active=1")) <= 1 Then Throw New InvalidOperationException("The last active administrator may not be demoted.")
            Database.Execute(c, "UPDATE Users SET Role=@role,EmployeeId=@employee WHERE Id=@id", "@role", role, "@employee", If(employeeId.HasValue, CObj(employeeId.Value), DBNull.Value), "@id", userId)
            ' The audit text records both the old and new role and the new employee link, or
            ' 'none' when it is cleared.
            Database.Audit(c, admin.Id, "UpdateUser", "User", userId.ToString(), "Role " & oldRole & " -> " & role & "; linked employee=" & If(employeeId.HasValue, employeeId.Value.ToString(), "none"))
        End Using
    End Sub

    Public Shared Sub ToggleActive(admin As UserSession, userId As Long)
        If Not Access.Can(admin, "Users") Then Throw New UnauthorizedAccessException()
        ' The self-check comes before any database access, so an admin can never toggle their own
        ' row.
        If userId = admin.Id Then Throw New ArgumentException("You cannot disable your own active session.")
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            Dim rows = Database.Table(c, "SELECT Role,Active,PendingWelcome FROM Users WHERE Id=@id", "@id", userId)
            If rows.Rows.Count = 0 Then Throw New ArgumentException("Account not found")
            Dim row = rows.Rows(0)
            If CInt(row("PendingWelcome")) = 1 Then Throw New InvalidOperationException("Pending logins activate only after welcome email delivery.")
            ' State is the current flag, and the update writes the opposite value: 1 becomes 0,
            ' and any other value becomes 1.
            Dim state = Convert.ToInt32(row("Active"), Globalization.CultureInfo.InvariantCulture)
            ' The retired-role check applies only when enabling (state 0), so accounts on a
            ' retired role can still be disabled.
            If Not SessionIsCurrent(c, admin) OrElse (state = 0 AndAlso RolePolicies.IsRetired(c, CStr(row("Role")))) Then Throw New UnauthorizedAccessException("Restore or change the retired role first.")
            ' Disabling is refused when the target is the only active administrator. Enabling an
            ' administrator is never blocked by this count.
            If CStr(row("Role")) = "Administrator" AndAlso state = 1 AndAlso Convert.ToInt32(Database.Scalar(c, "SELECT COUNT(*) FROM Users WHERE Role='Administrator' AND Active=1"), Globalization.CultureInfo.InvariantCulture) <= 1 Then Throw New ArgumentException("Cannot disable the final administrator.")
            Database.Execute(c, "UPDATE Users SET Active=@status WHERE Id=@id", "@status", If(state = 1, 0, 1), "@id", userId)
            Database.Audit(c, admin.Id, "ToggleAccount", "User", userId.ToString(), "Active=" & If(state = 1, "false", "true"))
        End Using
    End Sub
End Class
