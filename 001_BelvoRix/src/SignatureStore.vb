Imports Microsoft.Data.Sqlite
Imports System.IO
Public NotInheritable Class SignatureStore
    ''' <summary>
    ''' One printable signature: the stage it prints on, the signer's name and UTC time text as
    ''' captured, and the PNG bytes copied into the FormSignatures row at signing.
    ''' </summary>
    Public Class Mark
        Public Stage, ActorName, SignedUtc As String
        Public Png() As Byte
    End Class
    ''' <summary>
    ''' These are the only keys SaveRules accepts and Rules returns. Each is form kind plus "." plus
    ''' stage, the same shape ForPrint builds to look up a rule.
    ''' </summary>
    Public Shared ReadOnly Lines() As String = {"Timesheet.Employee", "Timesheet.Supervisor", "Timesheet.Command", "Leave.Requester", "Leave.Reviewer", "Operations.Requester", "Operations.Submitter", "Operations.Reviewer", "Onboarding.Reviewer"}
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Throws unless the role is exactly "Administrator" and the session is still current on this
    ''' connection. Every caller runs it before starting a transaction.
    ''' </summary>
    Private Shared Sub DemandAdmin(c As SqliteConnection, s As UserSession)
        If s.Role <> "Administrator" OrElse Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException()
    End Sub
    ''' <summary>
    ''' An empty path removes the account's image. Any other path is decoded, checked, shrunk to fit
    ''' 1200x400 and stored as PNG. All image work finishes before the database scope opens, so no
    ''' write lock is held while decoding.
    ''' </summary>
    Public Shared Sub SaveImage(s As UserSession, userId As Long, path As String)
        Dim png() As Byte = Nothing
        If path <> "" Then
            If New FileInfo(path).Length > 10000000L Then Throw New ArgumentException("Image must be under 10 MB.")
            Using src = Image.FromFile(path)
                ' CLng keeps width times height from overflowing Integer. The 30 million pixel cap
                ' applies to the source before any scaling.
                If src.Width < 2 OrElse src.Height < 2 OrElse CLng(src.Width) * src.Height > 30000000 Then Throw New ArgumentException("Invalid or oversized image.")
                ' The outer Math.Min(1, ...) means images are never enlarged. Example: 2400x600
                ' gives min(1, 0.5, 0.667) = 0.5, so the result is 1200x300. A 600x200 image keeps
                ' scale 1.
                Dim scale = Math.Min(1, Math.Min(1200 / src.Width, 400 / src.Height))
                ' Math.Max(1, ...) stops a side from rounding to zero. Example: 30000x2 gives
                ' scale 0.04, and the height of 0.08 becomes 0 under CInt, so it is raised to 1.
                Using target As New Bitmap(Math.Max(1, CInt(src.Width * scale)), Math.Max(1, CInt(src.Height * scale)), System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                    Using g = Graphics.FromImage(target)
                        ' The target starts transparent, so transparent parts of the source stay
                        ' transparent in the saved 32-bit ARGB PNG.
                        g.Clear(Color.Transparent)
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        g.DrawImage(src, 0, 0, target.Width, target.Height)
                    End Using
                    Using m As New MemoryStream()
                        target.Save(m, Imaging.ImageFormat.Png)
                        png = m.ToArray()
                    End Using
                End Using
            End Using
        End If
        Using sc = Database.OpenScope() : Dim c = sc.Connection : DemandAdmin(c, s)
            ' BEGIN IMMEDIATE takes the write lock up front. The account check, the write and the
            ' audit entry then commit together, and any failure rolls all of them back and
            ' rethrows.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Users WHERE Id=@i", "@i", userId)) <> 1 Then Throw New ArgumentException("Account not found.")
                If png Is Nothing Then
                    Database.Execute(c, "DELETE FROM AccountSignatures WHERE UserId=@i", "@i", userId)
                Else
                    ' The upsert keeps at most one image row per UserId, replacing the bytes and
                    ' the updater fields.
                    Database.Execute(c, "INSERT INTO AccountSignatures(UserId,Png,UpdatedBy,UpdatedUtc) VALUES(@i,@b,@u,@n) ON CONFLICT(UserId) DO UPDATE SET Png=excluded.Png,UpdatedBy=excluded.UpdatedBy,UpdatedUtc=excluded.UpdatedUtc", "@i", userId, "@b", png, "@u", s.Id, "@n", Database.NowUtc())
                End If
                ' Past FormSignatures rows hold their own copy of Png, taken by Capture's
                ' INSERT...SELECT. Replacing or removing this image leaves already captured
                ' signatures unchanged.
                Database.Audit(c, s.Id, If(png Is Nothing, "RemoveSignatureImage", "UploadSignatureImage"), "User", userId.ToString(), "Administrator managed signature image; prior action snapshots retained.", "", "")
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    ''' <summary>
    ''' Signatures are soft-deactivated, never deleted. An empty stage deactivates every stage of
    ''' the record. No transaction is started here, so the caller's transaction covers it.
    ''' </summary>
    Friend Shared Sub Clear(c As SqliteConnection, kind As String, id As Long, Optional stage As String = "")
        Database.Execute(c, "UPDATE FormSignatures SET Active=0 WHERE FormKind=@k AND RecordId=@i AND Active=1 AND (@s='' OR Stage=@s)", "@k", kind, "@i", id, "@s", stage)
    End Sub
    ''' <summary>
    ''' Replaces the stage's active signature with a snapshot of the session user's role, name and
    ''' current image. DisplayName falls back to Username when it is null or empty. The LEFT JOIN
    ''' still inserts a row with a null Png when the account has no image, and ForPrint skips such
    ''' rows.
    ''' </summary>
    Friend Shared Sub Capture(c As SqliteConnection, s As UserSession, kind As String, id As Long, stage As String)
        Clear(c, kind, id, stage)
        Database.Execute(c, "INSERT INTO FormSignatures(FormKind,RecordId,Stage,ActorId,ActorRole,ActorName,SignedUtc,Png) SELECT @k,@i,@stage,u.Id,u.Role,COALESCE(NULLIF(u.DisplayName,''),u.Username),@now,p.Png FROM Users u LEFT JOIN AccountSignatures p ON p.UserId=u.Id WHERE u.Id=@u", "@k", kind, "@i", id, "@stage", stage, "@now", Database.NowUtc(), "@u", s.Id)
    End Sub
    ''' <summary>
    ''' Signs on the employee's behalf. A row is inserted only when exactly one active account is
    ''' linked to the employee. With zero or several linked accounts, the stage is still cleared but
    ''' nothing is inserted. ForPrint prints any stage starting with "EmployeeApproved" as
    ''' "Employee".
    ''' </summary>
    Friend Shared Sub CaptureApprovedEmployee(c As SqliteConnection, employeeId As Long, sheetId As Long, Optional stage As String = "EmployeeApproved")
        Clear(c, "Timesheet", sheetId, stage)
        Database.Execute(c, "INSERT INTO FormSignatures(FormKind,RecordId,Stage,ActorId,ActorRole,ActorName,SignedUtc,Png) SELECT 'Timesheet',@i,@stage,u.Id,u.Role,COALESCE(NULLIF(u.DisplayName,''),u.Username),@n,p.Png FROM Users u LEFT JOIN AccountSignatures p ON p.UserId=u.Id WHERE u.EmployeeId=@e AND u.Active=1 AND (SELECT COUNT(*) FROM Users v WHERE v.EmployeeId=@e AND v.Active=1)=1", "@i", sheetId, "@e", employeeId, "@n", Database.NowUtc(), "@stage", stage)
    End Sub
    Public Shared Sub Certify(s As UserSession, employeeId As Long, periodId As Long, revision As Integer)
        Using sc = Database.OpenScope() : Dim c = sc.Connection
            ' Only a current session linked to this same employee may certify. This is checked
            ' before the write lock is taken.
            If Not StoreAuth.SessionIsCurrent(c, s) OrElse Not s.EmployeeId.HasValue OrElse s.EmployeeId.Value <> employeeId Then Throw New UnauthorizedAccessException("Only the employee may certify their own timesheet.")
            Database.Execute(c, "BEGIN IMMEDIATE") : Try
                Dim t = Database.Table(c, "SELECT t.Id,t.Revision,t.Status,p.EndDate,t.ApprovedThrough FROM Timesheets t JOIN PayPeriods p ON p.Id=t.PeriodId WHERE t.EmployeeId=@e AND t.PeriodId=@p", "@e", employeeId, "@p", periodId)
                ' A missing sheet or a revision different from the one the caller loaded means the
                ' data changed since loading, so signing is refused.
                If t.Rows.Count <> 1 OrElse CInt(t.Rows(0)("Revision")) <> revision Then Throw New InvalidOperationException("Save and refresh before signing.")
                Dim r = t.Rows(0)
                If Not {"SupervisorApproved", "CommandApproved", "PayrollApproved"}.Contains(CStr(r("Status"))) Then Throw New InvalidOperationException("Certify after both sections are approved, or use the existing submission workflow.")
                Dim id = CLng(r("Id"))
                ' Stage "Employee" lines up with the "Timesheet.Employee" print rule.
                Capture(c, s, "Timesheet", id, "Employee")
                Database.Audit(c, s.Id, "CertifyTimesheet", "Timesheet", id.ToString(), "Employee certified their own approved timesheet.", "", "")
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    Public Shared Function Rules(s As UserSession) As Dictionary(Of String, String)
        Using sc = Database.OpenScope() : Dim c = sc.Connection : DemandAdmin(c, s)
            Return Lines.ToDictionary(Function(k) k, Function(k) ReadRule(c, k), StringComparer.Ordinal)
        End Using
    End Function
    Private Shared Function ReadRule(c As SqliteConnection, key As String) As String
        ' A missing, null or empty setting reads as "Actual signer", so every line prints the real
        ' signer until a rule is saved.
        Return If(Convert.ToString(Database.Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", "SignatureRule:" & key)) <> "", Convert.ToString(Database.Scalar(c, "SELECT Value FROM AppSettings WHERE Key=@k", "@k", "SignatureRule:" & key)), "Actual signer")
    End Function
    ''' <summary>
    ''' Only keys present in the dictionary are written. Accepted values are "Actual signer",
    ''' "Blank", "Role: &lt;name&gt;" and "Account: &lt;id&gt;|...". One invalid entry rolls back
    ''' the whole batch.
    ''' </summary>
    Public Shared Sub SaveRules(s As UserSession, rules As Dictionary(Of String, String))
        Using sc = Database.OpenScope() : Dim c = sc.Connection : DemandAdmin(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE") : Try
                For Each rule In rules
                    If Not Lines.Contains(rule.Key) Then Throw New ArgumentException("Unknown signature line.")
                    Dim v = rule.Value
                    If v <> "Actual signer" AndAlso v <> "Blank" Then
                        If v.StartsWith("Role: ", StringComparison.Ordinal) Then
                            If Not RolePolicies.RoleNames.Contains(v.Substring(6)) Then Throw New ArgumentException("Unknown role.")
                        ElseIf v.StartsWith("Account: ", StringComparison.Ordinal) Then
                            Dim userId As Long
                            ' The id is the text between "Account: " and the first "|". Example:
                            ' "Account: 42|label" parses as 42, which must match exactly one Users
                            ' row.
                            If Not Long.TryParse(v.Substring(9).Split("|"c)(0).Trim(), userId) OrElse CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Users WHERE Id=@i", "@i", userId)) <> 1 Then Throw New ArgumentException("Unknown account.")
                        Else
                            Throw New ArgumentException("Invalid signature rule.")
                        End If
                    End If
                    ' The old value is read before the upsert so the audit can record old and new
                    ' values. An audit entry is written only when the value actually changes.
                    Dim p = ReadRule(c, rule.Key)
                    Database.Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES(@k,@v) ON CONFLICT(Key) DO UPDATE SET Value=excluded.Value", "@k", "SignatureRule:" & rule.Key, "@v", v)
                    If p <> v Then Database.Audit(c, s.Id, "SignatureRule", "Settings", rule.Key, "Changed eligible signer filter", p, v)
                Next
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    ''' <summary>
    ''' Returns stage-to-Mark entries for the signatures that may print on a form. Id 0 returns an
    ''' empty result before any access check. The default revision of -1 skips the timesheet
    ''' revision check.
    ''' </summary>
    Public Shared Function ForPrint(s As UserSession, kind As String, id As Long, Optional revision As Integer = -1) As Dictionary(Of String, Mark)
        Dim result As New Dictionary(Of String, Mark)(StringComparer.Ordinal)
        If id = 0 Then Return result
        ' Leave and Operations access is judged by whether the id appears in the list that session
        ' may see. This runs before the kind is validated and before the scope opens.
        If kind = "Leave" AndAlso Not WorkforceStore.Requests(s, True).AsEnumerable().Any(Function(r) CLng(r("Id")) = id) Then Throw New UnauthorizedAccessException()
        If kind = "Operations" AndAlso Not OperationsStore.Tasks(s).AsEnumerable().Any(Function(r) CLng(r("Id")) = id) Then Throw New UnauthorizedAccessException()
        If kind <> "Timesheet" AndAlso kind <> "Onboarding" AndAlso kind <> "Leave" AndAlso kind <> "Operations" Then Throw New ArgumentException("Unknown form.")
        Using sc = Database.OpenScope() : Dim c = sc.Connection
            If Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException()
            If kind = "Onboarding" Then
                ' Only a completed response to the 'review' template at the template's current
                ' revision prints signatures. Any other response returns an empty result, not an
                ' error.
                Dim o = Database.Table(c, "SELECT r.EmployeeId FROM OnboardingResponse r JOIN OnboardingTemplate t ON t.Id=r.TemplateId WHERE r.Id=@i AND t.Id='review' AND r.State='Complete' AND r.TemplateRevision=t.Revision", "@i", id)
                If o.Rows.Count <> 1 Then Return result
                If Not PersonnelFiles.Allowed(s) OrElse Not FeatureSettings.Enabled(c, s, "PersonnelRecords") OrElse PersonnelFiles.ProtectionStatus() <> "" Then Throw New UnauthorizedAccessException()
                StoreTime.AssertEmployeeAccess(c, s, CLng(o.Rows(0)("EmployeeId")))
            End If
            If kind = "Timesheet" Then
                Dim t = Database.Table(c, "SELECT EmployeeId,Status,Revision,ApprovedThrough FROM Timesheets WHERE Id=@i", "@i", id)
                If t.Rows.Count <> 1 Then Throw New ArgumentException("Timesheet not found.")
                StoreTime.AssertEmployeeAccess(c, s, CLng(t.Rows(0)("EmployeeId")))
                If revision >= 0 AndAlso CInt(t.Rows(0)("Revision")) <> revision Then Throw New InvalidOperationException("Timesheet changed. Refresh before printing.")
                ' A timesheet with no ApprovedThrough and no approved status prints no signatures.
                If CStr(t.Rows(0)("ApprovedThrough")) = "" AndAlso Not {"SupervisorApproved", "CommandApproved", "PayrollApproved"}.Contains(CStr(t.Rows(0)("Status"))) Then Return result
            End If
            ' ORDER BY Id lets later rows for the same stage key overwrite earlier ones in the
            ' loop.
            Dim rows = Database.Table(c, "SELECT * FROM FormSignatures WHERE FormKind=@k AND RecordId=@i AND Active=1 ORDER BY Id", "@k", kind, "@i", id)
            For Each r As DataRow In rows.Rows
                Dim stage = CStr(r("Stage"))
                If kind = "Timesheet" Then
                    ' Payroll signatures never print. "Section1" prints as Supervisor. The earlier
                    ' entry is removed before the rule filter, so if the later row is filtered
                    ' out, that line prints blank instead of showing the older signature.
                    If stage = "Payroll" Then Continue For
                    If stage = "Section1" Then stage = "Supervisor"
                    If stage.StartsWith("EmployeeApproved", StringComparison.Ordinal) Then stage = "Employee"
                    If result.ContainsKey(stage) Then result.Remove(stage)
                End If
                ' Stages without an entry in Lines read the default, "Actual signer".
                Dim rule = ReadRule(c, kind & "." & stage)
                If rule = "Blank" OrElse r.IsNull("Png") Then Continue For
                ' The role filter compares the role snapshot taken at signing, not the signer's
                ' current role.
                If rule.StartsWith("Role: ", StringComparison.Ordinal) AndAlso rule.Substring(6) <> CStr(r("ActorRole")) Then Continue For
                If rule.StartsWith("Account: ", StringComparison.Ordinal) AndAlso rule.Substring(9).Split("|"c)(0).Trim() <> CLng(r("ActorId")).ToString() Then Continue For
                result(stage) = New Mark With {.Stage = stage, .ActorName = CStr(r("ActorName")), .SignedUtc = CStr(r("SignedUtc")), .Png = CType(r("Png"), Byte())}
            Next
        End Using
        Return result
    End Function
    ''' <summary>
    ''' Scales the image uniformly to fit the area and centres it. Example: a 300x100 area and a
    ''' 1200x300 image give scale min(0.25, 0.333) = 0.25, so it draws 300x75 offset 12.5 down. A
    ''' null mark or null Png draws nothing.
    ''' </summary>
    Public Shared Sub Draw(g As Graphics, mark As Mark, area As RectangleF)
        If mark Is Nothing OrElse mark.Png Is Nothing Then Return
        ' The stream stays open while the image is drawn, because GDI+ reads from it for the
        ' image's lifetime.
        Using stream As New MemoryStream(mark.Png), picture = Image.FromStream(stream)
            Dim scale = Math.Min(area.Width / picture.Width, area.Height / picture.Height)
            g.DrawImage(picture, New RectangleF(area.X + (area.Width - picture.Width * scale) / 2, area.Y + (area.Height - picture.Height * scale) / 2, picture.Width * scale, picture.Height * scale))
        End Using
    End Sub
End Class
