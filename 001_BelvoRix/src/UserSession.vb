''' <summary>
''' Holds the signed-in user's identity and permissions. MailRelaySettings.DemandAdmin compares Role
''' to "Administrator" exactly, so the default "Employee" fails.
''' </summary>
Public NotInheritable Class UserSession
    Public Property Id As Long
    Public Property EmployeeId As Long?
    Public Property Username As String = ""
    Public Property DisplayName As String = ""
    Public Property Role As String = "Employee"
    Public Property RoleDisplayName As String = ""
    Public Property MustChangePassword As Boolean
    Public Property RolePolicy As String = ""
    Public Property DivisionScope As String = ""
    ''' <summary>
    ''' Ordinal comparers make permission and grant lookups case-sensitive.
    ''' </summary>
    Public Property DisabledPermissions As New HashSet(Of String)(StringComparer.Ordinal)
    Public Property HourlyRateGranted As Boolean
    Public Property PersonnelGrants As New HashSet(Of String)(StringComparer.Ordinal)
End Class
