''' <summary>
''' Permission evaluation for the signed-in user's session. Pages gate their UI by
''' consulting <see cref="Can"/> / <see cref="CanSeeEmployee"/> / <see cref="CanApprove"/>.
''' </summary>
Public NotInheritable Class Access

    ''' <summary>
    ''' Decides what a signed-in session may do, in three layers: a per-permission check, a check on
    ''' which employees are visible, and an approval check for each stage. Every question flows
    ''' through Can, which applies a fixed order of overrides (administrator, revocation,
    ''' hourly-rate flag, division gate, delegable grant) before falling back to DefaultPermission's
    ''' table of roles for each permission. CanSeeEmployee applies the division lock first and then
    ''' rules for each role, deferring to Can for ViewAllTime. CanApprove maps a record's status to
    ''' the approve permission of the next tier and asks Can. The class holds no state of its own.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' True when <paramref name="s"/> may perform <paramref name="permission"/>. An
    ''' Administrator always passes; otherwise a disabled permission in the session's
    ''' <see cref="UserSession.DisabledPermissions"/> wins, then per-user grants
    ''' (<see cref="UserSession.PersonnelGrants"/>) are consulted for delegable
    ''' permissions, then the role's default decides. A null session receives <c>False</c>.
    ''' </summary>
    ''' <remarks>
    ''' A division-scoped account never receives the HR, pay, audit or coverage
    ''' permissions, regardless of any grants, since those act on every employee.
    ''' </remarks>
    Public Shared Function Can(s As UserSession, permission As String) As Boolean
        If s Is Nothing Then Return False
        If s.Role = "Administrator" Then Return True
        ' Revocation is checked before grants and role defaults, so a disabled permission beats
        ' both; only the Administrator return above outranks it.
        If s.DisabledPermissions.Contains(permission) Then Return False
        ' The hourly-rate permission ignores role defaults and grants entirely and follows only
        ' the session flag, though a revocation on the line above still blocks it.
        If permission = "ViewHourlyRate" Then Return s.HourlyRateGranted
        ' Personnel records, pay, audit data and coverage are command-wide; a
        ' division-scoped account may not use them.
        If s.DivisionScope <> "" AndAlso New String() {"ViewHR", "EditHR", "ViewPay", "EditPay",
                                                       "ViewAudit", "CoverageManage"}.Contains(permission) Then Return False
        ' Grants are consulted after the division gate, so a scoped account granted ViewPay still
        ' receives False. A grant counts only for permissions listed in RolePolicies.Delegable; a
        ' grant on any other name has no effect here.
        If RolePolicies.Delegable.Contains(permission) AndAlso s.PersonnelGrants.Contains(permission) Then Return True
        Return DefaultPermission(s.Role, permission)
    End Function

    ''' <summary>
    ''' The permission's standing decision for <paramref name="role"/>, ignoring
    ''' per-user grants, revocations, and the division scope gate.
    ''' </summary>
    Friend Shared Function DefaultPermission(role As String, permission As String) As Boolean
        If role = "Administrator" Then Return True
        ' Any permission name not matched below, including a misspelled one, falls through to the
        ' final False, as do Users and Import for every role but Administrator.
        Select Case permission
            Case "AssetsManage"
                Return New String() {"HR", "Supervisor", "Command"}.Contains(role)
            Case "OperationsManage"
                Return New String() {"HR", "Supervisor", "Command"}.Contains(role)
            Case "ScheduleEdit"
                Return New String() {"HR", "Timekeeper", "Supervisor", "Command"}.Contains(role)
            Case "LeaveReview"
                Return New String() {"HR", "Supervisor", "Command"}.Contains(role)
            Case "CoverageManage"
                Return New String() {"HR", "Timekeeper", "Command"}.Contains(role)
            Case "ViewAllTime"
                Return New String() {"HR", "Payroll", "Timekeeper", "Supervisor", "Command", "Auditor"}.Contains(role)
            Case "EditTime", "SubmitTime"
                Return New String() {"HR", "Timekeeper"}.Contains(role)
            Case "SupervisorApprove"
                Return role = "Supervisor"
            Case "CommandApprove"
                Return role = "Command"
            Case "PayrollApprove"
                Return role = "Payroll"
            Case "PersonnelRecords"
                Return New String() {"HR", "Command"}.Contains(role)
            Case "PersonnelDocumentsUpload"
                Return role = "HR"
            Case "ViewHR"
                Return New String() {"HR", "Payroll", "Auditor"}.Contains(role)
            Case "EditHR"
                Return role = "HR"
            Case "ViewPay"
                Return New String() {"HR", "Payroll"}.Contains(role)
            Case "EditPay"
                Return role = "HR"
            Case "Users"
                Return False
            Case "ViewAudit"
                Return New String() {"Auditor"}.Contains(role)
            Case "ManagePeriods"
                Return role = "HR"
            Case "Import"
                Return False
        End Select
        Return False
    End Function

    ''' <summary>
    ''' True when the session may see the employee. A session locked to a division
    ''' sees only employees of that <paramref name="division"/> (compared without
    ''' regard to case), and never anyone when it has no linked division. The
    ''' Employee role sees only its own EmployeeId; an unscoped Supervisor sees
    ''' itself and anyone whose <paramref name="supervisorId"/> is its EmployeeId.
    ''' Every other case follows the ViewAllTime permission.
    ''' </summary>
    Public Shared Function CanSeeEmployee(s As UserSession, employeeId As Long, supervisorId As Long?,
                                          Optional division As String = "") As Boolean
        If s Is Nothing Then Return False
        ' The division argument defaults to "", so a scoped session checked without a division is
        ' refused, since "" never equals a non-empty scope.
        If s.DivisionScope <> "" Then
            If s.DivisionScope = "[No linked division]" OrElse
               Not String.Equals(s.DivisionScope, division, StringComparison.OrdinalIgnoreCase) Then Return False
        End If
        Select Case s.Role
            Case "Employee"
                Return s.EmployeeId.HasValue AndAlso s.EmployeeId.Value = employeeId
            Case "Supervisor"
                ' A division-scoped Supervisor loses the direct-report rule and sees the whole
                ' division only if it has ViewAllTime, which Supervisor holds by default.
                If s.DivisionScope <> "" Then Return Can(s, "ViewAllTime")
                ' For example, a Supervisor with EmployeeId 7 sees employee 7 and any employee
                ' whose supervisorId is 7; a session without an EmployeeId sees no one through
                ' this branch.
                Return (s.EmployeeId.HasValue AndAlso s.EmployeeId.Value = employeeId) OrElse
                       (supervisorId.HasValue AndAlso s.EmployeeId.HasValue AndAlso
                        supervisorId.Value = s.EmployeeId.Value)
            Case Else
                Return Can(s, "ViewAllTime")
        End Select
    End Function

    ''' <summary>
    ''' True when the session may move a time record at
    ''' <paramref name="status"/> a step forward. Each status is gated by the
    ''' permission of its approval tier — Submitted by SupervisorApprove,
    ''' SupervisorApproved by CommandApprove, CommandApproved by PayrollApprove — so
    ''' per-user grants and revocations on the approve permissions apply to time
    ''' entry approval without any parallel path.
    ''' </summary>
    Public Shared Function CanApprove(s As UserSession, status As String) As Boolean
        ' Each status is matched by exact, case-sensitive text; a record at any other status, such
        ' as a draft or one already approved by payroll, returns False. A null session also yields
        ' False because Can rejects it.
        Select Case status
            Case "Submitted" : Return Can(s, "SupervisorApprove")
            Case "SupervisorApproved" : Return Can(s, "CommandApprove")
            Case "CommandApproved" : Return Can(s, "PayrollApprove")
        End Select
        Return False
    End Function

End Class
