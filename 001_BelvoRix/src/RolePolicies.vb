Imports System.Runtime.CompilerServices
Imports Microsoft.Data.Sqlite

''' <summary>
''' Keeps each role's settings in AppSettings under three keys, "RoleName:", "RoleRetired:" and
''' "RolePolicy:" followed by the role. The policy value holds up to four lines joined by a line
''' feed: the scope, a comma list of disabled permissions, a "1" or "0" hourly rate flag, and a
''' comma list of delegated grants.
''' </summary>
Public NotInheritable Class RolePolicies
    ''' <summary>
    ''' ScopeFrom returns this when a linked division cannot be resolved, so the session gets a
    ''' division name that no real division is expected to match.
    ''' </summary>
    Public Const NoDivision As String = "[No linked division]"
    Public Const LinkedDivision As String = "Linked employee division"
    ''' <summary>
    ''' Means no division limit, and ScopeFrom turns it into an empty scope. ReadPolicies also shows
    ''' it for a scopable role whose first policy line is empty.
    ''' </summary>
    Public Const ExistingScope As String = "Existing role scope"
    Public Shared ReadOnly RoleNames As String() = {"Administrator", "HR", "Command", "Payroll", "Auditor", "Timekeeper", "Supervisor", "Employee"}
    ''' <summary>
    ''' Load and Save drop any disabled token that is not in this list.
    ''' </summary>
    Public Shared ReadOnly Permissions As String() = {"ViewAllTime", "EditTime", "SubmitTime", "SupervisorApprove", "CommandApprove", "PayrollApprove", "ScheduleEdit", "LeaveReview", "CoverageManage", "ViewHR", "EditHR", "ViewPay", "EditPay", "ViewAudit", "ViewHourlyRate", "PersonnelRecords", "OperationsManage", "AssetsManage", "PersonnelDocumentsUpload", "ManagePeriods"}
    ''' <summary>
    ''' A subset of Permissions without the three approval permissions, ViewHourlyRate and
    ''' ManagePeriods, so those can never be delegated as extra grants.
    ''' </summary>
    Public Shared ReadOnly Delegable As String() = {"ViewAllTime", "EditTime", "SubmitTime", "ScheduleEdit", "LeaveReview", "CoverageManage", "ViewHR", "EditHR", "ViewPay", "EditPay", "ViewAudit", "PersonnelRecords", "OperationsManage", "AssetsManage", "PersonnelDocumentsUpload"}
    Private Sub New()
    End Sub
    Public Shared Function CanConfigure(s As UserSession) As Boolean
        Return InventoryRoleAccess.CanConfigure(s)
    End Function
    Public Shared Function CanEdit(s As UserSession, roleName As String) As Boolean
        ' The Administrator role can never be edited, and the Command role can be edited only from
        ' an Administrator session. The role must also be one of RoleNames, and the session must
        ' pass CanConfigure.
        Return s IsNot Nothing AndAlso roleName <> "Administrator" AndAlso RoleNames.Contains(roleName) AndAlso CanConfigure(s) AndAlso (s.Role = "Administrator" OrElse roleName <> "Command")
    End Function
    Friend Shared Function IsRetired(c As SqliteConnection, roleName As String) As Boolean
        ' Only the exact stored value "1" counts as retired. A missing row converts to an empty
        ' string and so reads as active. Administrator is never retired.
        Return roleName <> "Administrator" AndAlso Convert.ToString(Database.Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", "RoleRetired:" & roleName)) = "1"
    End Function
    Friend Shared Function Display(c As SqliteConnection, roleName As String) As String
        Dim value = Convert.ToString(Database.Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", "RoleName:" & roleName))
        ' A stored display name wins. Without one, Administrator shows as "IT Administrator" and
        ' every other role shows its key.
        Return If(value <> "", value, If(roleName = "Administrator", "IT Administrator", roleName))
    End Function
    Public Shared Function AccountChoices(s As UserSession) As Dictionary(Of String, String)
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            ' Only an Administrator whose session is still current may list account roles.
            If s.Role <> "Administrator" OrElse Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException()
            ' Maps display name to role key, ignoring case. Add throws if two active roles share a
            ' display name, and ConfigureRole's uniqueness check is what keeps them apart.
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each role In RoleNames
                If Not IsRetired(c, role) Then values.Add(Display(c, role), role)
            Next
            Return values
        End Using
    End Function
    Public Shared Sub ConfigureRole(s As UserSession, roleName As String, displayName As String, retire As Boolean)
        ' Input is checked before the database is opened. Non-control characters are accepted in
        ' the 1–60 length range after trimming.
        If Not RoleNames.Contains(roleName) OrElse roleName = "Administrator" Then Throw New UnauthorizedAccessException("The administrator role is protected.")
        displayName = displayName.Trim()
        If displayName.Length = 0 OrElse displayName.Length > 60 OrElse displayName.Any(Function(ch) Char.IsControl(ch)) Then Throw New ArgumentException("Enter a role name (1–60 characters).")
        Using sc = Database.OpenScope()
            Dim c = sc.Connection
            ' The session check runs on the same connection that will perform the write.
            If s.Role <> "Administrator" OrElse Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException()
            ' Takes the write lock before the uniqueness check, so no other writer can claim the
            ' same name between the check and the insert.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                For Each existingRole In RoleNames
                    ' A new name may not equal another role's display name or another role's key.
                    ' The role's own current name is skipped, so it can be re-saved with different
                    ' casing.
                    If existingRole <> roleName AndAlso (String.Equals(Display(c, existingRole), displayName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(existingRole, displayName, StringComparison.OrdinalIgnoreCase)) Then Throw New ArgumentException("This role name is already in use.")
                Next
                ' Only retiring is blocked by active users. Setting retire to False always
                ' succeeds.
                If retire AndAlso CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Users WHERE Role=@r AND Active=1", "@r", roleName)) > 0 Then Throw New InvalidOperationException("Reassign or disable active accounts in this role before retiring it.")
                ' The prior state is recorded for the audit entry, for example "Payroll |
                ' retired=False".
                Dim previous = Display(c, roleName) & " | retired=" & IsRetired(c, roleName).ToString()
                Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES(@k,@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value", "@k", "RoleName:" & roleName, "@v", displayName)
                Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES(@k,@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value", "@k", "RoleRetired:" & roleName, "@v", If(retire, "1", "0"))
                Database.Audit(c, s.Id, "ConfigureRole", "Role", roleName, "Updated role name or availability", previous, displayName & " | retired=" & retire.ToString())
                Database.Execute(c, "COMMIT")
            Catch
                ' Rolls back the whole change, including the audit row, and then rethrows the
                ' original exception.
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
    Public Shared Sub ResetPermissions(s As UserSession, roleName As String)
        If roleName = "Administrator" OrElse Not RoleNames.Contains(roleName) Then Throw New UnauthorizedAccessException()
        Using sc = Database.OpenScope()
            Dim c = sc.Connection : Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' Authorization runs inside the transaction, so it is checked against the same
                ' state that gets deleted.
                InventoryRoleAccess.Demand(c, s, roleName)
                Dim previous = Raw(c, roleName)
                ' Without the key, Raw returns an empty string. Load then gives the role no scope,
                ' no disabled permissions, no rate access and no grants.
                Database.Execute(c, "DELETE FROM AppSettings WHERE Key=@k", "@k", "RolePolicy:" & roleName)
                Database.Audit(c, s.Id, "ResetRolePolicy", "Role", roleName, "Restored built-in permissions", previous, "")
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    Public Shared Function CanScope(roleName As String) As Boolean
        ' Only these two roles can be limited to a division. ReadPolicies shows every other role
        ' as "All divisions", except Employee, which shows as own employee only.
        Return New String() {"Timekeeper", "Supervisor"}.Contains(roleName)
    End Function
    Private Shared Function Raw(c As SqliteConnection, roleName As String) As String
        Return Convert.ToString(Database.Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", "RolePolicy:" & roleName))
    End Function
    Private Shared Function ScopeFrom(c As SqliteConnection, s As UserSession, rawPolicy As String) As String
        ' Scope follows the session's own role, not the role that owns the policy text.
        If Not CanScope(s.Role) OrElse rawPolicy = "" Then Return ""
        Dim policy = rawPolicy.Split(ChrW(10))(0)
        If policy = ExistingScope OrElse policy = "" Then Return ""
        If policy = LinkedDivision Then
            If Not s.EmployeeId.HasValue Then Return NoDivision
            ' The linked employee must be active. For example, the division " North " becomes
            ' "North", and a missing or blank division becomes NoDivision.
            Dim division = Convert.ToString(Database.Scalar(c, "SELECT Division FROM Employees WHERE Id=@e AND Active=1", "@e", s.EmployeeId.Value)).Trim()
            Return If(division = "", NoDivision, division)
        End If
        ' Any other first line is used as a literal division name.
        Return policy
    End Function
    ''' <summary>
    ''' Refreshes the session snapshot. For example, "Existing role
    ''' scope\nEditTime,ViewPay\n1\nViewAudit" disables EditTime and ViewPay, grants hourly rate
    ''' access, and adds the ViewAudit grant.
    ''' </summary>
    Friend Shared Sub Load(c As SqliteConnection, s As UserSession)
        s.RolePolicy = Raw(c, s.Role)
        s.DivisionScope = ScopeFrom(c, s, s.RolePolicy)
        s.DisabledPermissions.Clear()
        Dim allParts = s.RolePolicy.Split(ChrW(10))
        If allParts.Length > 1 Then
            For Each permission In allParts(1).Split(ChrW(44))
                If Permissions.Contains(permission) Then s.DisabledPermissions.Add(permission)
            Next
        End If
        s.HourlyRateGranted = allParts.Length > 2 AndAlso allParts(2) = "1"
        ' Both lists are cleared before they are filled, so a session that is loaded again does
        ' not keep tokens from an earlier policy.
        s.PersonnelGrants.Clear()
        If allParts.Length > 3 Then
            For Each grant In allParts(3).Split(ChrW(44))
                If Delegable.Contains(grant) Then s.PersonnelGrants.Add(grant)
            Next
        End If
    End Sub
    Friend Shared Function IsCurrent(c As SqliteConnection, s As UserSession) As Boolean
        ' Administrator sessions never go stale. For other roles, a retirement, any change to the
        ' stored text, or a change in the linked employee's division makes the session out of
        ' date.
        If s.Role = "Administrator" Then Return True
        Dim raw = RolePolicies.Raw(c, s.Role)
        ' Compares the raw text exactly, so even a reordered token list in storage counts as a
        ' change.
        Return Not IsRetired(c, s.Role) AndAlso raw = s.RolePolicy AndAlso String.Equals(ScopeFrom(c, s, raw), s.DivisionScope, StringComparison.OrdinalIgnoreCase)
    End Function
    Friend Shared Sub AssertCurrent(c As SqliteConnection, s As UserSession)
        If Not IsCurrent(c, s) Then Throw New UnauthorizedAccessException("Your role permissions or division changed. Sign out and sign in again.")
    End Sub
    Public Shared Function ReadPolicies(s As UserSession) As DataTable
        Dim table As New DataTable()
        table.Columns.Add("Role") : table.Columns.Add("Display name") : table.Columns.Add("Availability") : table.Columns.Add("Employee scope") : table.Columns.Add("Disabled permissions") : table.Columns.Add("Hourly rate access") : table.Columns.Add("Delegated permissions")
        Using sc = Database.OpenScope()
            If Not InventoryRoleAccess.CanConfigure(sc.Connection, s) Then Throw New UnauthorizedAccessException()
            For Each role In RoleNames
                ' Split always yields at least one element, so parts(0) is always safe to read,
                ' even when no policy is stored.
                Dim parts = Raw(sc.Connection, role).Split(ChrW(10))
                Dim scopeText = If(CanScope(role), If(parts(0) = "", ExistingScope, parts(0)), If(role = "Employee", "Own employee only", "All divisions"))
                Dim permissionText = If(parts.Length > 1, parts(1), "")
                Dim rateAccess = parts.Length > 2 AndAlso parts(2) = "1"
                table.Rows.Add(role, Display(sc.Connection, role), If(IsRetired(sc.Connection, role), "Retired", "Active"), scopeText, permissionText, If(rateAccess, "Allowed", "Own rate only"), If(parts.Length > 3, parts(3), ""))
            Next
        End Using
        Return table
    End Function
    Public Shared Function Divisions(s As UserSession) As String()
        Using sc = Database.OpenScope()
            If Not InventoryRoleAccess.CanConfigure(sc.Connection, s) Then Throw New UnauthorizedAccessException()
            ' UNION removes exact duplicates, and Distinct then drops case variants, keeping the
            ' first spelling in the sorted order.
            Return Database.Table(sc.Connection, "SELECT Division Value FROM Employees WHERE TRIM(Division)<>'' UNION SELECT Value FROM LookupOptions WHERE ListName='Division' AND Active=1 ORDER BY Value").AsEnumerable().Select(Function(r) CStr(r("Value"))).Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
        End Using
    End Function
    Public Shared Sub Save(s As UserSession, roleName As String, scope As String, disabled As IEnumerable(Of String), allowRate As Boolean, Optional grants As IEnumerable(Of String) = Nothing)
        If Not CanEdit(s, roleName) Then Throw New UnauthorizedAccessException("This role is protected or you are not authorized to configure it.")
        ' Scope values sent for non-scopable roles are ignored.
        If Not CanScope(roleName) Then scope = ExistingScope
        ' Divisions repeats the configure check and opens its own scope before the transaction
        ' begins.
        If scope <> ExistingScope AndAlso scope <> LinkedDivision AndAlso Not Divisions(s).Contains(scope, StringComparer.OrdinalIgnoreCase) Then Throw New ArgumentException("Select a valid division.")
        ' Only permissions the role has by default can be disabled. Removing duplicates and
        ' sorting gives one stored string per selection, which matters because IsCurrent compares
        ' the text exactly.
        Dim disabledTokens = disabled.Where(Function(permission) Permissions.Contains(permission) AndAlso Access.DefaultPermission(roleName, permission)).Distinct().OrderBy(Function(permission) permission).ToArray()
        ' A grant is kept only if it is delegable and the role does not already have it by
        ' default.
        Dim delegatedTokens = If(grants, Array.Empty(Of String)()).Where(Function(grant) Delegable.Contains(grant) AndAlso Not Access.DefaultPermission(roleName, grant)).Distinct().OrderBy(Function(grant) grant).ToArray()
        ' For example, Supervisor with "North", disabled {EditTime}, rate allowed and grants
        ' {ViewPay} stores "North\nEditTime\n1\nViewPay".
        Dim policy = scope & ChrW(10) & String.Join(",", disabledTokens) & ChrW(10) & If(allowRate, "1", "0") & ChrW(10) & String.Join(",", delegatedTokens)
        Using sc = Database.OpenScope()
            Dim c = sc.Connection : Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' The previous value is read under the write lock, so the audit entry records
                ' exactly what this save replaced.
                InventoryRoleAccess.Demand(c, s, roleName) : Dim previous = Raw(c, roleName)
                Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES(@k,@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value", "@k", "RolePolicy:" & roleName, "@v", policy)
                ' Any session that loaded the old text will now fail AssertCurrent.
                Database.Audit(c, s.Id, "UpdateRolePolicy", "Role", roleName, "Role permission and employee scope changed. Users must sign in again.", previous, policy)
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
End Class
''' <summary>Formats roster rows using the same compact name and unit format everywhere.</summary>
Friend NotInheritable Class RosterIdentity
    Public Shared Function UnitSuffix(unit As String) As String
        unit = If(unit, "").Trim()
        ' For example, "12" gives " Unit 12", "unit 5" gives " unit 5" unchanged, and Nothing or a
        ' blank value gives "".
        Return If(unit = "", "", " " & If(unit.StartsWith("Unit ", StringComparison.OrdinalIgnoreCase), unit, "Unit " & unit))
    End Function
    Public Shared Function Display(row As DataRow) As String
        Dim firstName = CStr(row("FirstName")).Trim(), lastName = CStr(row("LastName"))
        ' For example, FirstName "John", LastName "Smith", DSN "1234" and UnitNumber "7" give "J.
        ' Smith (1234) Unit 7". Only the first name is trimmed, and a blank first name leaves out
        ' the initial.
        Return (If(firstName = "", "", firstName.Substring(0, 1) & ". ")) & lastName & " (" & CStr(row("DSN")) & ")" & UnitSuffix(CStr(row("UnitNumber")))
    End Function
End Class
