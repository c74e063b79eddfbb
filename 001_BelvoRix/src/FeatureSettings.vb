''' <summary>
''' Feature switches live in AppSettings rows and are checked in two layers: agency-wide first, then
''' per role. Only the shared members are exposed, because the private constructor stops the class
''' from being created.
''' </summary>
Public NotInheritable Class FeatureSettings
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Every accepted feature key. Enabled(c, key) throws for anything else, so this list also
    ''' decides which keys Save will accept.
    ''' </summary>
    Public Shared ReadOnly Keys() As String = {"PersonnelRecords", "LeaveRequests", "LeaveReview", "LeaveExports", "ClockCorrections", "EmployeeClockEnabled", "MailSending", "SupportCreation", "SupportReplies", "SchedulePublishing"}
    ''' <summary>
    ''' Role-level keys exclude EmployeeClockEnabled, so that feature can never be switched off for
    ''' a single role.
    ''' </summary>
    Public Shared ReadOnly RoleKeys() As String = Keys.Where(Function(k) k <> "EmployeeClockEnabled").ToArray()
    Private Shared Function RoleKey(roleName As String, key As String) As String
        Return "RoleFeature:" & roleName & ":" & key
    End Function
    ''' <summary>
    ''' Administrators and non-role keys always pass. For other keys only a stored "0" disables the
    ''' feature, so a role with no row for a key has it enabled.
    ''' </summary>
    Private Shared Function RoleEnabled(c As Microsoft.Data.Sqlite.SqliteConnection, roleName As String, key As String) As Boolean
        Return roleName = "Administrator" OrElse Not RoleKeys.Contains(key) OrElse Convert.ToString(Database.Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", RoleKey(roleName, key))) <> "0"
    End Function
    ''' <summary>
    ''' A missing session always fails. Both layers must allow the feature: with LeaveExports on
    ''' agency-wide but RoleFeature:Clerk:LeaveExports = "0", a Clerk gets False.
    ''' </summary>
    Friend Shared Function Enabled(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession, key As String) As Boolean
        Return s IsNot Nothing AndAlso Enabled(c, key) AndAlso RoleEnabled(c, s.Role, key)
    End Function
    Public Shared Function ReadRole(s As UserSession, roleName As String) As Dictionary(Of String, Boolean)
        If Not RolePolicies.CanEdit(s, roleName) Then Throw New UnauthorizedAccessException("This role is protected.")
        Using scope = Database.OpenScope()
            InventoryRoleAccess.Demand(scope.Connection, s, roleName)
            Return RoleKeys.ToDictionary(Function(k) k, Function(k) RoleEnabled(scope.Connection, roleName, k), StringComparer.Ordinal)
        End Using
    End Function
    Public Shared Sub SaveRole(s As UserSession, roleName As String, values As Dictionary(Of String, Boolean))
        If Not RolePolicies.CanEdit(s, roleName) Then Throw New UnauthorizedAccessException("This role is protected.")
        ' The map must hold exactly every role key. A dictionary cannot repeat a key, so a
        ' matching count with no unknown keys means the full set, and partial updates are
        ' rejected.
        If values Is Nothing OrElse values.Count <> RoleKeys.Length OrElse values.Keys.Any(Function(k) Not RoleKeys.Contains(k)) Then Throw New ArgumentException("Invalid feature permissions.")
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            ' The write lock is taken before the old values are read, so each comparison and the
            ' write that follows it see the same data. The access demand runs inside the
            ' transaction, so a failure there rolls everything back.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                InventoryRoleAccess.Demand(c, s, roleName)
                For Each item In values
                    Dim old = RoleEnabled(c, roleName, item.Key), value = RoleKey(roleName, item.Key)
                    ' Only changed values are written and audited. Old and new values are logged
                    ' as True/False text.
                    If old <> item.Value Then
                        Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES(@k,@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value", "@k", value, "@v", If(item.Value, "1", "0"))
                        Database.Audit(c, s.Id, "RoleFeatureConfiguration", "Role", roleName, item.Key, old.ToString, item.Value.ToString)
                    End If
                Next
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    Friend Shared Function Enabled(c As Microsoft.Data.Sqlite.SqliteConnection, key As String) As Boolean
        If Not Keys.Contains(key) Then Throw New ArgumentException("Unknown feature.")
        ' EmployeeClockEnabled is stored under its bare name, and every other key under a
        ' "Feature:" prefix.
        Dim settingKey = If(key = "EmployeeClockEnabled", key, "Feature:" & key), value = Convert.ToString(Database.Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", settingKey))
        ' EmployeeClockEnabled is opt-in and needs a stored "1". Every other feature is opt-out
        ' and stays on unless its value is "0".
        Return If(key = "EmployeeClockEnabled", value = "1", value <> "0")
    End Function
    Public Shared Function Enabled(s As UserSession, key As String) As Boolean
        Using scope = Database.OpenScope() : Return Enabled(scope.Connection, s, key) : End Using
    End Function
    ''' <summary>
    ''' Throws when either the agency layer or the role layer blocks the key, so callers can guard
    ''' an action with one call.
    ''' </summary>
    Friend Shared Sub Demand(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession, key As String)
        If Not Enabled(c, s, key) Then Throw New InvalidOperationException("This feature is disabled by agency or role permissions: " & key)
    End Sub
    ''' <summary>
    ''' Unlike SaveRole, a partial map is accepted here. An unknown key makes Enabled throw inside
    ''' the Try, which rolls back every change made earlier in the loop.
    ''' </summary>
    Public Shared Sub Save(s As UserSession, values As Dictionary(Of String, Boolean))
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            ' Only an Administrator whose session is still current may change agency-wide
            ' settings. This check runs before the transaction opens.
            If s.Role <> "Administrator" OrElse Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                For Each item In values
                    Dim old = Enabled(c, item.Key), settingKey = If(item.Key = "EmployeeClockEnabled", item.Key, "Feature:" & item.Key)
                    If old <> item.Value Then
                        Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES(@k,@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value", "@k", settingKey, "@v", If(item.Value, "1", "0"))
                        Database.Audit(c, s.Id, "FeatureConfiguration", "Settings", settingKey, "Agency-wide feature setting", old.ToString, item.Value.ToString)
                    End If
                Next
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
End Class
