Imports Microsoft.Data.Sqlite

''' <summary>
''' Decides which workspace pages a session may open, and lets authorized users read or change the
''' on/off switches behind that decision. Each switch is an AppSettings row keyed by scope and page.
''' The scope is either the agency-wide Agency value or a role name. Save writes every change and
''' its audit entry inside one transaction.
''' </summary>
Public NotInheritable Class NavigationPolicies
	Public Const Agency As String = "All roles (agency)"

	''' <summary>
	''' Read returns one entry per name here, and Save rejects any other page name.
	''' </summary>
	Public Shared ReadOnly Pages As String() = {"Overview", "My Week", "Operations Center", "Schedule", "Open shifts & events", "Time off", "Timesheet", "Time Clock", "Employees", "Inventory & Assets", "Benefits", "Roles", "Payroll", "Feature settings", "User accounts", "Lists & settings", "Pay periods", "Backup & tools", "Activity log", "Help", "IT Support Center", "TALRENO Mail", "Notifications"}

	Private Sub New()
	End Sub

	''' <summary>
	''' For example, scope "Employee" and page "Schedule" give "Navigation:Employee:Schedule".
	''' </summary>
	Private Shared Function Key(scopeName As String, page As String) As String
		Return "Navigation:" & scopeName & ":" & page
	End Function

	Public Shared Function ProtectedPage(scopeName As String, page As String) As Boolean
		' IsEnabled always reports these three Administrator pages as on, and Save skips them.
		Return scopeName = "Administrator" AndAlso {"Feature settings", "Roles", "User accounts"}.Contains(page)
	End Function

	Private Shared Function IsEnabled(c As SqliteConnection, scopeName As String, page As String) As Boolean
		If ProtectedPage(scopeName, page) Then Return True
		' Only a stored value of "0" disables a page; any other value reads as enabled.
		Return Convert.ToString(Database.Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", Key(scopeName, page))) <> "0"
	End Function

	Public Shared Function Allowed(s As UserSession, page As String) As Boolean
		Using s1 = Database.OpenScope()
			' The Roles exception and the Employee and Time Clock blocks are settled before the
			' stored switches are read.
			If ProtectedPage(s.Role, page) Then Return True
			If page = "Roles" AndAlso InventoryRoleAccess.CanConfigure(s1.Connection, s) Then Return True
			If page = "Overview" AndAlso s.Role = "Employee" Then Return False
			If page = "Time Clock" AndAlso Not FeatureSettings.Enabled(s1.Connection, "EmployeeClockEnabled") Then Return False
			' A page needs both the agency-wide switch and the role's own switch to be on.
			Return IsEnabled(s1.Connection, Agency, page) AndAlso IsEnabled(s1.Connection, s.Role, page)
		End Using
	End Function

	Public Shared Function Read(s As UserSession, scopeName As String) As Dictionary(Of String, Boolean)
		If scopeName = Agency Then
			If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
		ElseIf Not RolePolicies.RoleNames.Contains(scopeName) _
			OrElse (s.Role <> "Administrator" AndAlso Not RolePolicies.CanEdit(s, scopeName)) Then
			Throw New UnauthorizedAccessException()
		End If
		Using s1 = Database.OpenScope()
			If Not InventoryRoleAccess.CanConfigure(s1.Connection, s) Then Throw New UnauthorizedAccessException()
			Dim values As New Dictionary(Of String, Boolean)(StringComparer.Ordinal)
			For Each p In Pages
				values.Add(p, IsEnabled(s1.Connection, scopeName, p))
			Next
			Return values
		End Using
	End Function

	Public Shared Sub Save(s As UserSession, scopeName As String, values As Dictionary(Of String, Boolean))
		If scopeName = Agency Then
			If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
		ElseIf Not RolePolicies.RoleNames.Contains(scopeName) _
			OrElse (s.Role <> "Administrator" AndAlso Not RolePolicies.CanEdit(s, scopeName)) Then
			Throw New UnauthorizedAccessException()
		End If
		Using s1 = Database.OpenScope()
			Dim c = s1.Connection
			' BEGIN IMMEDIATE takes the write lock before current values are read, so each compare
			' and write sees one state. The Catch rolls back, so an unknown page anywhere in
			' values leaves no earlier change saved.
			Database.Execute(c, "BEGIN IMMEDIATE")
			Try
				If Not InventoryRoleAccess.CanConfigure(c, s) Then Throw New UnauthorizedAccessException()
				If s.Role <> "Administrator" Then InventoryRoleAccess.Demand(c, s, scopeName)
				For Each kv In values
					If Not Pages.Contains(kv.Key) Then Throw New ArgumentException("Unknown workspace.")
					If ProtectedPage(scopeName, kv.Key) Then Continue For
					Dim wasEnabled = IsEnabled(c, scopeName, kv.Key)
					' Unchanged pages are skipped, so the audit log holds only real changes, with
					' old and new values as True or False.
					If wasEnabled = kv.Value Then Continue For
					Dim settingKey = Key(scopeName, kv.Key)
					Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES(@k,@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value", "@k", settingKey, "@v", If(kv.Value, "1", "0"))
					Database.Audit(c, s.Id, "NavigationConfiguration", "Settings", settingKey, "Workspace access changed", wasEnabled.ToString(), kv.Value.ToString())
				Next
				Database.Execute(c, "COMMIT")
			Catch
				Database.Execute(c, "ROLLBACK")
				Throw
			End Try
		End Using
	End Sub
End Class
