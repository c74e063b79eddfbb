Imports Microsoft.Data.Sqlite
Friend NotInheritable Class InventoryPolicy
    ''' <summary>
    ''' Only these exact strings count as a stored access level, and Mode ignores any other stored
    ''' value.
    ''' </summary>
    Friend Shared ReadOnly Modes() As String = {"None", "Own assigned", "View register", "Edit register"}
    ''' <summary>
    ''' Resolves a role's register access level in three steps. A valid stored InventoryAccess
    ''' setting for the role wins outright. Otherwise a holder of AssetsManage gets "Edit register".
    ''' Otherwise a session linked to an employee gets "Own assigned" and one without gets "None".
    ''' For example, a role with no setting, no AssetsManage and EmployeeId 42 resolves to "Own
    ''' assigned".
    ''' </summary>
    Friend Shared Function Mode(c As SqliteConnection, s As UserSession) As String
        ' A missing key and an unrecognised value both fall through here, so a stored "Default" or
        ' a misspelled level acts like no setting.
        Dim v As String = Convert.ToString(Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", "InventoryAccess:" & s.Role)) : If Modes.Contains(v) Then Return v
        If Access.Can(s, "AssetsManage") Then Return "Edit register"
        Return If(s.EmployeeId Is Nothing, "None", "Own assigned")
    End Function
    ''' <summary>
    ''' Opens its own scope. Callers already inside a transaction should use the connection overload
    ''' so the read shares their connection.
    ''' </summary>
    Friend Shared Function Mode(s As UserSession) As String
        Using sc = OpenScope() : Return Mode(sc.Connection, s) : End Using
    End Function
    ''' <summary>
    ''' Deletion needs every condition to hold: the Command role, a linked employee, a current
    ''' session, an active employee whose trimmed lower-case title is sheriff or major, a resolved
    ''' mode of "Edit register", and AssetsManage not disabled. A stored title of " Major " passes
    ''' because it becomes "major".
    ''' </summary>
    Friend Shared Function CanDelete(c As SqliteConnection, s As UserSession) As Boolean
        If s.Role <> "Command" OrElse s.EmployeeId Is Nothing OrElse Not StoreAuth.SessionIsCurrent(c, s) Then Return False
        ' The count must be exactly 1, so an inactive employee or an unmatched Id yields false
        ' rather than an error.
        Return CLng(Scalar(c, "SELECT COUNT(*) FROM Employees WHERE Id=@e AND Active=1 AND lower(trim(Title)) IN ('sheriff','major')", "@e", s.EmployeeId.Value)) = 1 AndAlso Mode(c, s) = "Edit register" AndAlso Not s.DisabledPermissions.Contains("AssetsManage")
    End Function
    Friend Shared Function CanDelete(s As UserSession) As Boolean
        Using sc = OpenScope() : Return CanDelete(sc.Connection, s) : End Using
    End Function
    ''' <summary>
    ''' Both the role name and the session's currency are checked, so an administrator whose session
    ''' is no longer current is refused.
    ''' </summary>
    Friend Shared Sub DemandAdmin(c As SqliteConnection, s As UserSession)
        If s.Role <> "Administrator" OrElse Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException("Administrator required.")
    End Sub
    ''' <summary>
    ''' Lists every known role with its stored access level. An empty value is shown as "Default",
    ''' meaning Mode will compute the level from permissions.
    ''' </summary>
    Friend Shared Function RoleRows(s As UserSession) As DataTable
        Using sc = OpenScope() : Dim c = sc.Connection : DemandAdmin(c, s)
            Dim t = New DataTable : t.Columns.Add("Role") : t.Columns.Add("Name") : t.Columns.Add("Inventory access")
            For Each r In RolePolicies.RoleNames
                Dim v = Convert.ToString(Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", "InventoryAccess:" & r))
                t.Rows.Add(r, RolePolicies.Display(c, r), If(v = "", "Default", v))
            Next : Return t
        End Using
    End Function
    ''' <summary>
    ''' Arguments are validated before any connection opens. "Default" is accepted here even though
    ''' it is not one of Modes, because it removes the setting.
    ''' </summary>
    Friend Shared Sub SaveMode(s As UserSession, role As String, value As String)
        If Not RolePolicies.RoleNames.Contains(role) OrElse (value <> "Default" AndAlso Not Modes.Contains(value)) Then Throw New ArgumentException("Invalid role or access level.")
        Using sc = OpenScope() : Dim c = sc.Connection : DemandAdmin(c, s)
            ' BEGIN IMMEDIATE takes the write lock before the old value is read, so the audit's
            ' old and new values describe the same change.
            Dim k = "InventoryAccess:" & role : Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim old = Convert.ToString(Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", k))
                If value = "Default" Then
                    ' Deleting the key, rather than storing "Default", lets Mode fall back to its
                    ' computed default.
                    Execute(c, "DELETE FROM AppSettings WHERE Key=@k", "@k", k)
                Else
                    Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES(@k,@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value", "@k", k, "@v", value)
                End If
                ' The audit row is written inside the same transaction, so the setting change and
                ' its log entry commit or roll back together.
                Audit(c, s.Id, "Inventory access", "Role", role, "Inventory role access changed", old, value) : Execute(c, "COMMIT")
            Catch
                ' The transaction is rolled back before the exception is rethrown, which leaves
                ' the connection free of an open transaction.
                Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
    Friend Shared Function CategoryRows(c As SqliteConnection) As DataTable
        Return Table(c, "SELECT Name,Active,AuditStart,SerialRequired,SerialUnique FROM InventoryCategories ORDER BY Name")
    End Function
    Friend Shared Sub SaveCategory(s As UserSession, name As String, active As Boolean)
        ' "*" is refused because InventoryFields uses it as the category for fields that apply to
        ' every category except Vehicles. Control characters and names over 100 characters are
        ' also rejected.
        name = name.Trim() : If name.Length = 0 OrElse name.Length > 100 OrElse name = "*" OrElse name.Any(AddressOf Char.IsControl) Then Throw New ArgumentException("Enter a category name (1–100 characters).")
        ' Vehicles may be saved as active but never archived.
        If String.Equals(name, "Vehicles", StringComparison.OrdinalIgnoreCase) AndAlso Not active Then Throw New ArgumentException("The fleet category is protected.")
        Using sc = OpenScope() : Dim c = sc.Connection : DemandAdmin(c, s) : Execute(c, "BEGIN IMMEDIATE")
            ' An upsert keyed on Name means saving an existing name only changes its Active flag.
            Try : Execute(c, "INSERT INTO InventoryCategories(Name,Active) VALUES(@n,@a) ON CONFLICT(Name) DO UPDATE SET Active=excluded.Active", "@n", name, "@a", If(active, 1, 0)) : Audit(c, s.Id, "Inventory category", "InventoryCategory", name, If(active, "Enabled", "Archived")) : Execute(c, "COMMIT")
            Catch : Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    Friend Shared Function Fields(c As SqliteConnection, category As String) As DataTable
        ' Returns the category's own fields plus the "*" fields, but the "*" fields are left out
        ' when the category is Vehicles. Ordering by Category then Label keeps the rows in a
        ' stable order.
        Return Table(c, "SELECT Id,Category,Label,Kind,Active FROM InventoryFields WHERE Category=@c COLLATE NOCASE OR (Category='*' AND @c<>'Vehicles' COLLATE NOCASE) ORDER BY Category,Label", "@c", category)
    End Function
    Friend Shared Sub SaveField(s As UserSession, id As Long, category As String, label As String, kind As String, active As Boolean)
        label = label.Trim() : If label.Length = 0 OrElse label.Length > 100 OrElse Not {"Text", "Number", "Date", "Yes / No"}.Contains(kind) Then Throw New ArgumentException("Invalid custom field.")
        Using sc = OpenScope() : Dim c = sc.Connection : DemandAdmin(c, s)
            ' The category is checked before the transaction opens. Only "*" may bypass the
            ' existence check.
            If category <> "*" AndAlso CLng(Scalar(c, "SELECT COUNT(*) FROM InventoryCategories WHERE Name=@n", "@n", category)) <> 1 Then Throw New ArgumentException("Invalid category.")
            Execute(c, "BEGIN IMMEDIATE")
            Try
                ' An id of 0 creates a new field. Any other id updates an existing field.
                If id = 0 Then
                    Execute(c, "INSERT INTO InventoryFields(Category,Label,Kind,Active) VALUES(@c,@l,@k,@a)", "@c", category, "@l", label, "@k", kind, "@a", If(active, 1, 0))
                ElseIf Execute(c, "UPDATE InventoryFields SET Label=@l,Active=@a WHERE Id=@i AND Category=@c AND Kind=@k", "@l", label, "@a", If(active, 1, 0), "@i", id, "@c", category, "@k", kind) <> 1 Then
                    Throw New InvalidOperationException("Field changed; category and type are fixed to preserve responses.")
                End If
                Audit(c, s.Id, "Inventory custom field", "InventoryField", label, If(active, "Enabled", "Archived")) : Execute(c, "COMMIT")
            Catch : Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    ' Category serial policy protects identifiers entered for equipment in the selected category.
    Friend Shared Sub SetSerialRules(s As UserSession, category As String, required As Boolean, unique As Boolean)
        ' Vehicles are refused whatever their letter case, so their rules cannot be set here.
        If String.Equals(category, "Vehicles", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Vehicles use VIN validation instead.")
        Using sc = OpenScope() : Dim c = sc.Connection : DemandAdmin(c, s) : Execute(c, "BEGIN IMMEDIATE")
            Try
                ' The update must touch exactly one row. An unknown category name throws, and the
                ' catch rolls back.
                If Execute(c, "UPDATE InventoryCategories SET SerialRequired=@r,SerialUnique=@u WHERE Name=@n",
                           "@r", If(required, 1, 0), "@u", If(unique, 1, 0), "@n", category) <> 1 Then Throw New ArgumentException("Select an existing category.")
                Audit(c, s.Id, "Inventory serial rules", "InventoryCategory", category, $"Required: {required}; Unique: {unique}") : Execute(c, "COMMIT")
            Catch : Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    ''' <summary>
    ''' Enforces a category's serial rules for an asset row. The id is excluded from the duplicate
    ''' search, so re-saving an asset with its own serial does not clash with itself.
    ''' </summary>
    Friend Shared Sub ValidateSerial(c As SqliteConnection, id As Long, category As String, serial As String)
        If String.Equals(category, "Vehicles", StringComparison.OrdinalIgnoreCase) Then Return
        Dim rule = Table(c, "SELECT SerialRequired,SerialUnique FROM InventoryCategories WHERE Name=@n", "@n", category)
        ' A category with no row imposes no rules.
        If rule.Rows.Count = 0 Then Return
        If CInt(rule.Rows(0)("SerialRequired")) = 1 AndAlso serial = "" Then Throw New ArgumentException("A serial number is required for this category.")
        ' The search ignores letter case and Active state and trims stored serials. For example,
        ' if asset 5 in "Radios" holds " AB12 ", saving asset 7 with "ab12" throws, while
        ' re-saving asset 5 with it does not.
        If CInt(rule.Rows(0)("SerialUnique")) = 1 AndAlso serial <> "" AndAlso
           CLng(Scalar(c, "SELECT COUNT(*) FROM AgencyAssets WHERE Category=@c COLLATE NOCASE AND trim(SerialNumber)=@s COLLATE NOCASE AND Id<>@i", "@c", category, "@s", serial, "@i", id)) > 0 Then
            Throw New ArgumentException("This serial number is already registered in this category, including archived records.")
        End If
    End Sub
    ' Category audit policy governs future scheduling while preserving historical audits.
    Friend Shared Sub SetAudit(s As UserSession, category As String, enabled As Boolean)
        Using sc = OpenScope() : Dim c = sc.Connection : DemandAdmin(c, s) : Execute(c, "BEGIN IMMEDIATE")
            Try
                ' Disabling clears AuditStart. Enabling stamps today's local date only when
                ' AuditStart is empty, so re-enabling an already enabled category keeps its
                ' original start date.
                If Execute(c, "UPDATE InventoryCategories SET AuditStart=CASE WHEN @e=0 THEN '' WHEN AuditStart='' THEN date('now','localtime') ELSE AuditStart END WHERE Name=@n",
                           "@e", If(enabled, 1, 0), "@n", category) <> 1 Then Throw New ArgumentException("Select an existing category.")
                Audit(c, s.Id, "Inventory audit policy", "InventoryCategory", category, If(enabled, "90-day audit enabled", "90-day audit disabled")) : Execute(c, "COMMIT")
            Catch : Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    ''' <summary>
    ''' Delegates to the role-action rules for "InventoryAudit", which add title checks to the
    ''' register access level.
    ''' </summary>
    Friend Shared Function CanAudit(c As SqliteConnection, s As UserSession) As Boolean
        Return InventoryRoleAccess.Allowed(c, s, "InventoryAudit")
    End Function
    Friend Shared Function CanAudit(s As UserSession) As Boolean
        Using sc = OpenScope() : Return CanAudit(sc.Connection, s) : End Using
    End Function
    ''' <summary>
    ''' Returns archived categories as well, since the underlying query does not filter on Active.
    ''' </summary>
    Friend Shared Function CategoriesForAdmin(s As UserSession) As DataTable
        Using sc = OpenScope() : DemandAdmin(sc.Connection, s) : Return CategoryRows(sc.Connection) : End Using
    End Function
    Friend Shared Function FieldsForAdmin(s As UserSession) As DataTable
        ' Unlike Fields, this lists every field in every category, including "*" and archived
        ' ones.
        Using sc = OpenScope() : DemandAdmin(sc.Connection, s) : Return Table(sc.Connection, "SELECT Id,Category,Label,Kind,Active FROM InventoryFields ORDER BY Category,Label") : End Using
    End Function
End Class
