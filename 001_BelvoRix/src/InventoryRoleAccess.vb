Imports Microsoft.Data.Sqlite
Public NotInheritable Class InventoryRoleAccess
    ''' <summary>
    ''' Each entry in Labels describes the action at the same position in Actions, so the two arrays
    ''' must keep the same length and order.
    ''' </summary>
    Public Shared ReadOnly Actions() As String = {"InventoryRegister", "InventoryEdit", "InventoryIssue", "InventoryReturn", "InventoryVehicleAssign", "InventoryLifecycle", "InventoryAudit"}
    Public Shared ReadOnly Labels() As String = {"Register new equipment and vehicles", "Edit equipment, custom fields and photos", "Issue equipment to employees", "Return issued equipment", "Assign equipment to vehicles", "Change condition / lifecycle status", "Conduct individual and group audits"}
    ''' <summary>
    ''' The private constructor prevents instances, so every member is used through the class.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function CanConfigure(s As UserSession) As Boolean
        Using sc = OpenScope() : Return CanConfigure(sc.Connection, s) : End Using
    End Function

    ''' <summary>
    ''' Administrators may always configure. Command may configure only when its linked employee is
    ''' active and titled sheriff or major. Every other role is refused, as is a null or stale
    ''' session.
    ''' </summary>
    Friend Shared Function CanConfigure(c As SqliteConnection, s As UserSession) As Boolean
        If s Is Nothing OrElse Not StoreAuth.SessionIsCurrent(c, s) Then Return False
        If s.Role = "Administrator" Then Return True
        If s.Role <> "Command" OrElse s.EmployeeId Is Nothing Then Return False
        Return CLng(Scalar(c, "SELECT COUNT(*) FROM Employees WHERE Id=@e AND Active=1 AND lower(trim(Title)) IN ('sheriff','major')", "@e", s.EmployeeId.Value)) = 1
    End Function

    ''' <summary>
    ''' Besides general configuration rights, the target role must be known. A non-administrator can
    ''' never configure the Administrator or Command roles.
    ''' </summary>
    Friend Shared Sub Demand(c As SqliteConnection, s As UserSession, roleName As String)
        If Not CanConfigure(c, s) OrElse Not RolePolicies.RoleNames.Contains(roleName) OrElse
           (s.Role <> "Administrator" AndAlso {"Administrator", "Command"}.Contains(roleName)) Then
            Throw New UnauthorizedAccessException("Only an administrator or authorized Sheriff/Major can configure this role. Protected roles cannot be changed by Command.")
        End If
    End Sub

    ''' <summary>
    ''' Builds keys such as "InventoryRoleAction:Supervisor:InventoryAudit".
    ''' </summary>
    Private Shared Function Key(roleName As String, action As String) As String
        Return "InventoryRoleAction:" & roleName & ":" & action
    End Function

    Private Shared Function Setting(c As SqliteConnection, roleName As String, action As String) As String
        Dim value = Convert.ToString(Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", Key(roleName, action)))
        ' A missing, empty or unrecognised value reads as "Default".
        Return If({"Allow", "Deny"}.Contains(value), value, "Default")
    End Function

    Public Shared Function EditableRoles(s As UserSession) As String()
        Using sc = OpenScope()
            If Not CanConfigure(sc.Connection, s) Then Throw New UnauthorizedAccessException()
            ' Administrators see every role. Command sees all roles except Administrator and
            ' Command, which matches the rule Demand enforces.
            Return RolePolicies.RoleNames.Where(Function(r) s.Role = "Administrator" OrElse Not {"Administrator", "Command"}.Contains(r)).ToArray()
        End Using
    End Function

    Public Shared Function Read(s As UserSession, roleName As String) As Dictionary(Of String, String)
        Using sc = OpenScope() : Dim c = sc.Connection : Demand(c, s, roleName)
            Dim r = New Dictionary(Of String, String)(StringComparer.Ordinal)
            ' Returns eight entries: "Register access" followed by one entry per action. A
            ' register access value that is not one of InventoryPolicy.Modes shows as "Default".
            Dim modeValue = Convert.ToString(Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", "InventoryAccess:" & roleName)) : r.Add("Register access", If(InventoryPolicy.Modes.Contains(modeValue), modeValue, "Default"))
            For Each a In Actions : r.Add(a, Setting(c, roleName, a)) : Next : Return r
        End Using
    End Function

    Public Shared Sub Save(s As UserSession, roleName As String, mode As String, values As Dictionary(Of String, String))
        ' values must hold exactly the seven action keys. Because dictionary keys are unique, an
        ' equal count combined with every key being known means none is missing.
        If Not {"Default", "None", "Own assigned", "View register", "Edit register"}.Contains(mode) OrElse values Is Nothing OrElse values.Count <> Actions.Length OrElse values.Any(Function(v) Not Actions.Contains(v.Key) OrElse Not {"Default", "Allow", "Deny"}.Contains(v.Value)) Then
            Throw New ArgumentException("Invalid inventory permissions.")
        End If
        Using sc = OpenScope() : Dim c = sc.Connection : Execute(c, "BEGIN IMMEDIATE")
            Try
                ' Demand runs inside the locked transaction, so a refusal rolls back before
                ' anything is written.
                Demand(c, s, roleName) : Write(c, s, "InventoryAccess:" & roleName, mode)
                For Each a In Actions : Write(c, s, Key(roleName, a), values(a)) : Next : Execute(c, "COMMIT")
            Catch : Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub

    ''' <summary>
    ''' "Default" is stored as deletion. An unchanged value returns early, so it produces no write
    ''' and no audit entry, and Save logs only the keys that actually change.
    ''' </summary>
    Private Shared Sub Write(c As SqliteConnection, s As UserSession, k As String, value As String)
        Dim old = Convert.ToString(Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", k))
        Dim nextValue = If(value = "Default", "", value)
        If old = nextValue Then Return
        If nextValue = "" Then
            Execute(c, "DELETE FROM AppSettings WHERE Key=@k", "@k", k)
        Else
            Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES(@k,@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value", "@k", k, "@v", nextValue)
        End If
        Audit(c, s.Id, "Inventory role permission", "Settings", k, "Changed by authorized role manager", old, nextValue)
    End Sub

    Public Shared Function Allowed(s As UserSession, action As String) As Boolean
        Using sc = OpenScope() : Return Allowed(sc.Connection, s, action) : End Using
    End Function

    Friend Shared Function Allowed(c As SqliteConnection, s As UserSession, action As String) As Boolean
        ' An unknown action, a null session or a stale session is denied before any setting is
        ' read.
        If Not Actions.Contains(action) OrElse s Is Nothing OrElse Not StoreAuth.SessionIsCurrent(c, s) Then Return False
        Dim mode = InventoryPolicy.Mode(c, s), roleSetting = Setting(c, s.Role, action)
        ' A stored Deny overrides the access level, the title and every other grant.
        If roleSetting = "Deny" Then Return False
        If action = "InventoryAudit" Then
            ' Auditing needs at least "View register" and a linked active employee. Allow, a
            ' Supervisor titled sergeant, or Command titled major or sheriff then grants it. For
            ' example, a sergeant Supervisor with "View register" and a Default setting may audit.
            If Not {"View register", "Edit register"}.Contains(mode) OrElse s.EmployeeId Is Nothing Then Return False
            Dim title = Convert.ToString(Scalar(c, "SELECT lower(trim(Title)) FROM Employees WHERE Id=@e AND Active=1", "@e", s.EmployeeId.Value))
            If CLng(Scalar(c, "SELECT COUNT(*) FROM Employees WHERE Id=@e AND Active=1", "@e", s.EmployeeId.Value)) <> 1 Then Return False
            Return roleSetting = "Allow" OrElse (s.Role = "Supervisor" AndAlso title = "sergeant") OrElse (s.Role = "Command" AndAlso {"major", "sheriff"}.Contains(title))
        End If
        ' For every other action, a stored Allow adds nothing: the action is permitted only under
        ' "Edit register" with AssetsManage still enabled.
        Return mode = "Edit register" AndAlso Not s.DisabledPermissions.Contains("AssetsManage")
    End Function

    ''' <summary>
    ''' Throws rather than returning false, for callers that must stop before making a change.
    ''' </summary>
    Friend Shared Sub AssertAllowed(c As SqliteConnection, s As UserSession, action As String)
        If Not Allowed(c, s, action) Then Throw New UnauthorizedAccessException("Your role does not permit this inventory action. Review Roles → Inventory permissions with your Sheriff, Major or administrator.")
    End Sub
End Class
