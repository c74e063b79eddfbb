Option Strict On
Option Explicit On

Imports Microsoft.Data.Sqlite
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

''' <summary>
''' Holds only Shared members, and its private constructor blocks instances. Every public entry
''' point opens its own database scope, and every public entry point that writes first calls Demand
''' on that connection.
''' </summary>
Public NotInheritable Class AccountProvisioning
    Private Sub New()
    End Sub

    ''' <summary>
    ''' All three checks must pass: the role string must be exactly "Administrator", the session
    ''' needs the "Users" permission, and it must still be current on this connection. Otherwise the
    ''' call throws before any read or write.
    ''' </summary>
    Private Shared Sub Demand(c As SqliteConnection, s As UserSession)
        If s.Role <> "Administrator" OrElse Not Access.Can(s, "Users") OrElse
           Not StoreAuth.SessionIsCurrent(c, s) Then _
            Throw New UnauthorizedAccessException("Current administrator access required.")
    End Sub

    ''' <summary>
    ''' Only the exact stored value "1" counts as enabled. A missing row or a null value converts to
    ''' an empty string and reads as disabled.
    ''' </summary>
    Friend Shared Function AutoEnabled(c As SqliteConnection) As Boolean
        Return Convert.ToString(Database.Scalar(c, _
            "SELECT Value FROM AppSettings WHERE Key='AutoEmployeeAccounts'")) = "1"
    End Function

    ''' <summary>
    ''' Returns two elements: index 0 is "1" or "0" for auto-creation, and index 1 is the normalized
    ''' mail mode from ReadMode.
    ''' </summary>
    Public Shared Function Settings(s As UserSession) As String()
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s)
            Return {If(AutoEnabled(c), "1", "0"), ReadMode(c)}
        End Using
    End Function

    Private Shared Function ReadMode(c As SqliteConnection) As String
        Dim stored = Convert.ToString(Database.Scalar(c, _
            "SELECT Value FROM AppSettings WHERE Key='WorkforceMailMode'"))
        ' A missing or blank setting falls back to "Internal". Stored values are trimmed and
        ' matched case-insensitively, so " outlook " returns "Outlook".
        If String.IsNullOrWhiteSpace(stored) Then Return "Internal"
        If String.Equals(stored.Trim(), "Outlook", StringComparison.OrdinalIgnoreCase) Then _
            Return "Outlook"
        If String.Equals(stored.Trim(), "Internal", StringComparison.OrdinalIgnoreCase) Then _
            Return "Internal"
        ' Any other stored text throws instead of being guessed, so callers never receive a mode
        ' outside the two known values.
        Throw New InvalidOperationException("Unrecognized agency mail mode. Ask an " &
                                            "administrator to correct the stored mail setting.")
    End Function

    ''' <summary>Reads the admin-selected agency mail mode.</summary>
    Public Shared Function MailMode(s As UserSession) As String
        ' Unlike Settings, this needs no administrator role, only a current session and the mail
        ' navigation permission. This lets ordinary mail users read the mode.
        Using scope = Database.OpenScope()
            If Not StoreAuth.SessionIsCurrent(scope.Connection, s) OrElse
               Not NavigationPolicies.Allowed(s, "TALRENO Mail") Then _
                Throw New UnauthorizedAccessException("Mail access required.")
            Return ReadMode(scope.Connection)
        End Using
    End Function

    Public Shared Sub SaveSettings(s As UserSession, autoCreate As Boolean, mode As String)
        ' The check is case-sensitive and runs before the database opens, so only the exact
        ' strings "Internal" and "Outlook" are ever written. ReadMode's case-insensitive matching
        ' then always finds them.
        If Not New String() {"Internal", "Outlook"}.Contains(mode) Then _
            Throw New ArgumentException("Choose a mail mode.")
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s)
            ' BEGIN IMMEDIATE takes the write lock up front. Both upserts and the audit row then
            ' commit together, or the ROLLBACK below discards all three.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES('AutoEmployeeAccounts',@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value", "@v", If(autoCreate, "1", "0"))
                Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES('WorkforceMailMode',@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value", "@v", mode)
                Database.Audit(c, s.Id, "Configure account onboarding", "Settings", "Accounts / mail", "Auto-create=" & autoCreate.ToString() & "; mail=" & mode, "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub

    Private Shared Function TemporaryPassword() As String
        ' The fixed prefix ensures an uppercase letter, a lowercase letter, a digit and a symbol,
        ' because the hex part holds only digits and A–F. The result is always 36 characters: 4
        ' plus 32 hex digits from 16 random bytes.
        Return "Aa1!" & BitConverter.ToString(RandomNumberGenerator.GetBytes(16)).Replace("-", "")
    End Function

    ''' <summary>Provision a disabled pending account. It cannot sign in until a real
    ''' welcome email is accepted by the configured relay.</summary>
    Friend Shared Function CreatePendingInTransaction(
            c As SqliteConnection, s As UserSession, employeeId As Long) As String
        ' Expects the caller to have already begun a transaction on c, as Provision does. The role
        ' and employee checks and the insert then see one consistent state.
        Demand(c, s)
        If RolePolicies.IsRetired(c, "Employee") Then _
            Throw New InvalidOperationException("Employee role is retired.")
        Dim employees = Database.Table(c,
            "SELECT FirstName,LastName FROM Employees WHERE Id=@e AND Active=1",
            "@e", employeeId)
        If employees.Rows.Count <> 1 Then Throw New ArgumentException("Choose an active employee.")
        ' An existing link returns a message instead of throwing, so the caller commits a
        ' transaction that changed nothing.
        If CLng(Database.Scalar(c, "SELECT COUNT(*) FROM Users WHERE EmployeeId=@e", "@e", employeeId)) <> 0 Then
            Return "An account is already linked to this employee."
        End If
        Dim first = CStr(employees.Rows(0)("FirstName")), last = CStr(employees.Rows(0)("LastName"))
        ' Removes everything except letters and digits from each lowercased name. For example,
        ' "Ana María" "O'Neil" becomes "anamaría.oneil".
        Dim baseName = Regex.Replace(first.ToLowerInvariant(), "[^\p{L}\p{Nd}]", "") & "." &
                       Regex.Replace(last.ToLowerInvariant(), "[^\p{L}\p{Nd}]", "")
        ' This catches names that strip to almost nothing. Empty names give "." and one letter
        ' gives "a.", and both trim to fewer than 2 characters, so they fall back to "employee.42"
        ' for employee 42.
        If baseName.Trim("."c).Length < 2 Then baseName = "employee." &
            employeeId.ToString(CultureInfo.InvariantCulture)
        ' The suffix starts at 1 but is incremented before use. Collisions therefore produce
        ' "anamaría.oneil2", then "anamaría.oneil3", and the NOCASE comparison treats usernames
        ' differing only by case as taken.
        Dim username = baseName, suffix = 1
        While CLng(Database.Scalar(c, "SELECT COUNT(*) FROM Users WHERE Username=@u COLLATE NOCASE",
                                   "@u", username)) <> 0
            suffix += 1 : username = baseName & suffix.ToString(CultureInfo.InvariantCulture)
        End While
        ' This password is hashed and then discarded. DeliverNext issues a fresh one, so this hash
        ' only fills the row until activation.
        Dim credentials = PasswordSecurity.Create(TemporaryPassword())
        ' The row is inserted with Active=0 and PendingWelcome=1. These are the exact conditions
        ' DeliverNext selects on and its UPDATE requires.
        Database.Execute(c, "INSERT INTO Users(EmployeeId,Username,DisplayName,PasswordSalt,PasswordHash,Role,Active,MustChangePassword,CreatedUtc,PendingWelcome) VALUES(@e,@u,@n,@s,@h,'Employee',0,1,@t,1)",
            "@e", employeeId, "@u", username, "@n", first & " " & last, "@s", credentials.Item1, "@h", credentials.Item2, "@t", Database.NowUtc())
        ' Reads the rowid on the same connection and inside the same transaction, so it refers to
        ' the insert just made.
        Dim id = CLng(Database.Scalar(c, "SELECT last_insert_rowid()"))
        Database.Audit(c, s.Id, "Queue employee login", "User", id.ToString(CultureInfo.InvariantCulture),
                       "Provisioned " & username & "; disabled until welcome email accepted", "", "")
        Return username & " • queued for welcome email"
    End Function

    Public Shared Function Provision(s As UserSession, employeeId As Long) As String
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s)
            ' Demand has already run, but CreatePendingInTransaction repeats it inside the locked
            ' transaction. Any exception rolls back the user row and the audit entry together.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim message = CreatePendingInTransaction(c, s, employeeId)
                Database.Execute(c, "COMMIT")
                Return message
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Function

    ''' <summary>Delivery first; relay acceptance commits activation.
    ''' Training Demo performs no network delivery.</summary>
    Public Shared Function DeliverNext(s As UserSession) As String
        ' Both of these early returns happen before any database access, so nothing is read,
        ' locked or audited.
        If TrainingWorkspace.Active Then Return "Training Demo: delivery disabled."
        Dim relay = MailRelaySettings.Load()
        If Not relay.Enabled Then Return "Welcome email waiting for an enabled SMTP relay."
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' Selects inactive pending Employee accounts whose active employee has a non-blank
                ' email. That email must be held by exactly one active employee, compared trimmed
                ' and case-insensitively, so shared addresses are skipped. Results are oldest
                ' first.
                Dim rows = Database.Table(c, _
                    "SELECT u.Id,u.Username,e.Email,e.FirstName FROM Users u JOIN Employees e ON e.Id=u.EmployeeId WHERE u.PendingWelcome=1 AND u.Active=0 AND u.Role='Employee' AND e.Active=1 AND trim(e.Email)<>'' AND (SELECT COUNT(*) FROM Employees other WHERE other.Active=1 AND trim(other.Email)=trim(e.Email) COLLATE NOCASE)=1 ORDER BY u.Id")
                ' Takes the first row whose address the relay permits, so each call delivers at
                ' most one welcome email.
                Dim row = rows.AsEnumerable().FirstOrDefault(Function(r) relay.AllowedAddress(CStr(r("Email"))))
                ' The retired-role check comes after selection. Either way the empty transaction
                ' is committed and nothing changes.
                If row Is Nothing OrElse RolePolicies.IsRetired(c, "Employee") Then
                    Database.Execute(c, "COMMIT")
                    Return "No eligible welcome email ready."
                End If
                Dim userId = CLng(row("Id")), password = TemporaryPassword()
                Dim credentials = PasswordSecurity.Create(password)
                Dim username = CStr(row("Username")), email = CStr(row("Email"))
                ' The send happens inside the open transaction and before the UPDATE. If it
                ' throws, the catch rolls back and the account stays pending with its old hash.
                relay.Send(email, "Welcome to TALRENO Workforce",
                    "Hello " & CStr(row("FirstName")) & "," & vbCrLf & vbCrLf &
                    "Your TALRENO Workforce employee account is ready." & vbCrLf &
                    "Username: " & username & vbCrLf &
                    "Temporary password: " & password & vbCrLf & vbCrLf &
                    "You must change this password when you first sign in. Do not forward this message. Contact the agency administrator for assistance.",
                    False, "", Nothing)
                ' The UPDATE repeats the pending and inactive conditions and must affect exactly
                ' one row. If another change activated or altered the account during the send, the
                ' whole activation rolls back.
                If Database.Execute(c, "UPDATE Users SET PasswordSalt=@s,PasswordHash=@h,Active=1,MustChangePassword=1,PendingWelcome=0 WHERE Id=@i AND PendingWelcome=1 AND Active=0",
                        "@s", credentials.Item1, "@h", credentials.Item2, "@i", userId) <> 1 Then _
                    Throw New InvalidOperationException("Account changed before activation.")
                Database.Audit(c, s.Id, "Activate provisioned employee", "User", userId.ToString(CultureInfo.InvariantCulture),
                               "Welcome email accepted by relay; temporary password omitted from audit.", "", "")
                Database.Execute(c, "COMMIT")
                Return "Welcome email accepted for " & username & "."
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw New InvalidOperationException("Welcome email or activation failed. The account remains pending unless activation was already committed. Check SMTP settings and retry.")
            End Try
        End Using
    End Function
End Class
