''' <summary>
''' Stores and validates a per-employee onboarding checklist built from shared template rows,
''' employee-only override rows in OnboardingScope, and one response per employee and row. Every
''' entry point opens a database scope and calls Demand before anything else; writing methods then
''' take a write lock with BEGIN IMMEDIATE and roll back on any exception. Read returns the visible
''' rows with derived states and values mirrored from the employee record, and its TemplateRevision
''' and ResponseRevision columns are the tokens that Publish and Save check for optimistic
''' concurrency. Any change that can affect completeness marks the final "review" response stale and
''' deactivates its onboarding signatures, so the review has to be signed again.
''' </summary>
NotInheritable Class OnboardingStore
    ''' <summary>
    ''' Statuses that Save accepts; "Needs review" is never stored and only appears as a state
    ''' derived by Read.
    ''' </summary>
    Friend Shared ReadOnly States() As String = {"Pending", "In progress", "Complete", "Not applicable"}
    ''' <summary>
    ''' Field types that Publish accepts; Save applies type checks for Text, Date and Number only to
    ''' rows with no asset category.
    ''' </summary>
    Friend Shared ReadOnly Kinds() As String = {"Checklist", "Text", "Date", "Number"}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Shared gate for every public method: the caller needs personnel access, a current session,
    ''' the PersonnelRecords feature and an empty protection status, and then access to this
    ''' specific employee; any failure throws before data is read or written.
    ''' </summary>
    Private Shared Sub Demand(ByVal c As Microsoft.Data.Sqlite.SqliteConnection, ByVal s As UserSession, ByVal emp As Long)
        If Not PersonnelFiles.Allowed(s) OrElse Not StoreAuth.SessionIsCurrent(c, s) OrElse Not FeatureSettings.Enabled(c, s, "PersonnelRecords") OrElse PersonnelFiles.ProtectionStatus() <> "" Then Throw New UnauthorizedAccessException("Open an authorized, unlocked personnel record first.")
        StoreTime.AssertEmployeeAccess(c, s, emp)
    End Sub

    Friend Shared Function CanEdit(ByVal s As UserSession, ByVal key As String) As Boolean
        ' The "review" row can be edited only by the Administrator or Command roles, "seed-007"
        ' needs both EditPay and EditHR, and every other row needs EditHR.
        Return If(key = "review", s.Role = "Administrator" OrElse s.Role = "Command", If(key = "seed-007", Access.Can(s, "EditPay") AndAlso Access.Can(s, "EditHR"), Access.Can(s, "EditHR")))
    End Function

    Friend Shared Function Read(ByVal s As UserSession, ByVal emp As Long) As DataTable
        ' The employee row is loaded first because several checklist values are shown from the
        ' personnel record rather than from the stored response.
        Dim employee As DataRow = PersonnelFiles.LoadRecord(s, emp)
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s, emp)
            ' Shows non-archived rows that are either shared (no scope rows) or scoped to this
            ' employee, and hides any shared row this employee has an override for; CanonicalId
            ' maps an override back to its OriginalId so it behaves like the row it replaces. With
            ' no response the state is Pending, and with a response recorded against an older
            ' template revision it is "Needs review". The review row sorts last, and
            ' ResponseRevision is -1 when no response exists.
            Dim t As DataTable = Database.Table(c, "SELECT t.Id,COALESCE((SELECT sc.OriginalId FROM OnboardingScope sc WHERE sc.TemplateId=t.Id AND sc.EmployeeId=@e),t.Id) CanonicalId,t.Section,t.SortOrder,t.Label,t.Responsible,t.FieldKind,t.AssetCategory,t.Revision AS TemplateRevision,COALESCE(r.Id,0) AS ResponseId,COALESCE(r.Revision,-1) AS ResponseRevision,CASE WHEN r.Id IS NULL THEN 'Pending' WHEN r.TemplateRevision<>t.Revision THEN 'Needs review' ELSE r.State END AS State,COALESCE(r.Detail,'') AS Detail,r.Expense,COALESCE(NULLIF(u.DisplayName,''),u.Username,'') AS RecordedBy,COALESCE(r.RecordedUtc,'') AS RecordedUtc FROM OnboardingTemplate t LEFT JOIN OnboardingResponse r ON r.TemplateId=t.Id AND r.EmployeeId=@e LEFT JOIN Users u ON u.Id=r.RecordedBy WHERE t.Archived=0 AND (NOT EXISTS(SELECT 1 FROM OnboardingScope sc WHERE sc.TemplateId=t.Id) OR EXISTS(SELECT 1 FROM OnboardingScope sc WHERE sc.TemplateId=t.Id AND sc.EmployeeId=@e)) AND NOT EXISTS(SELECT 1 FROM OnboardingScope sc WHERE sc.OriginalId=t.Id AND sc.EmployeeId=@e) ORDER BY CASE WHEN t.Id='review' THEN 1 ELSE 0 END,t.SortOrder,t.Section,t.Id", "@e", emp)
            For Each row As DataRow In t.Rows
                ' Matching on CanonicalId means an employee-specific copy of one of these rows
                ' still shows the mirrored value.
                Select Case CStr(row("CanonicalId"))
                    Case "seed-005", "seed-021", "seed-026" : row("Detail") = Convert.ToString(employee("WorkEmail"))
                    Case "seed-025" : row("Detail") = Convert.ToString(employee("DSN"))
                    Case "v71-poststatus" : row("Detail") = Convert.ToString(employee("POSTLicenseStatus"))
                    Case "v71-postnum" : row("Detail") = Convert.ToString(employee("POSTReference"))
                    Case "v71-startdate"
                        Dim d As String = Convert.ToString(employee("EmploymentStartDate"))
                        ' An empty EmploymentStartDate falls back to HireDate, so the field is not
                        ' blank for records that only have a hire date.
                        row("Detail") = If(d = "", Convert.ToString(employee("HireDate")), d)
                    Case "seed-007"
                        ' The pay value is cleared first, so a caller without pay visibility
                        ' always sees an empty value.
                        row("Detail") = ""
                        If Access.Can(s, "ViewPay") OrElse Access.Can(s, "ViewHourlyRate") Then
                            Dim rate As DataTable = Database.Table(c, "SELECT PayType,Amount FROM PayHistory WHERE EmployeeId=@e AND EffectiveDate<=date('now','localtime') ORDER BY EffectiveDate DESC,Id DESC LIMIT 1", "@e", emp)
                            ' Takes the latest rate already in effect today, with the highest Id
                            ' breaking ties on the same date. An hourly amount of 25 is shown as
                            ' "25.00" in the current culture, while a salaried row shows a
                            ' placeholder that Save recognizes and ignores.
                            If rate.Rows.Count = 1 Then row("Detail") = If(CStr(rate.Rows(0)("PayType")) = "Hourly", Convert.ToDecimal(rate.Rows(0)("Amount")).ToString("0.00", Globalization.CultureInfo.CurrentCulture), "Salary — use Payroll")
                        End If
                End Select
            Next
            Return t
        End Using
    End Function

    ''' <summary>
    ''' An empty key creates a new row. A shared key with currentOnly creates an override for this
    ''' employee only, and a key that is already scoped updates that override in place. Without
    ''' currentOnly the shared row is edited or archived for everyone.
    ''' </summary>
    Friend Shared Sub Publish(ByVal s As UserSession, ByVal emp As Long, ByVal key As String, ByVal revision As Integer, ByVal section As String, ByVal sortOrder As Integer, ByVal label As String, ByVal responsible As String, ByVal kind As String, ByVal category As String, ByVal archive As Boolean, Optional ByVal currentOnly As Boolean = False)
        ' The final review row is managed only through Save and the revision bumps below, so it
        ' cannot be edited as a template.
        If key = "review" Then Throw New InvalidOperationException("The final review row is reserved.")
        section = section.Trim() : label = label.Trim() : responsible = responsible.Trim()
        ' Inputs are trimmed before the limits are checked, so a label made only of spaces counts
        ' as empty; the category must be empty or one of the asset categories.
        If section = "" OrElse section.Length > 100 OrElse label = "" OrElse label.Length > 180 OrElse responsible.Length > 100 OrElse Not Kinds.Contains(kind) OrElse (category <> "" AndAlso Not AssetStore.Categories.Contains(category)) OrElse sortOrder < 0 OrElse sortOrder > 100000 Then Throw New ArgumentException("Check the section, label, field type, order and category.")
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s, emp)
            ' Only administrators with EditHR may publish, even though Demand already passed.
            If s.Role <> "Administrator" OrElse Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException("Only administrators may publish the shared checklist.")
            ' The write lock is taken before the revision and scope checks, so no other writer can
            ' change the row between a check and the write that depends on it.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim requested As String = key
                ' A key that has scope rows is an employee-specific row: only that employee's
                ' override may be edited, and the edit is always treated as current-only.
                If key <> "" AndAlso CLng(Database.Scalar(c, "SELECT COUNT(*) FROM OnboardingScope WHERE TemplateId=@i", "@i", key)) > 0 Then
                    If CLng(Database.Scalar(c, "SELECT COUNT(*) FROM OnboardingScope WHERE TemplateId=@i AND EmployeeId=@e", "@i", key, "@e", emp)) = 0 Then Throw New UnauthorizedAccessException()
                    currentOnly = True
                ElseIf currentOnly AndAlso key <> "" Then
                    ' A shared row is copied only if the caller saw its current revision; clearing
                    ' the key then sends the flow down the insert path and creates the override.
                    If CLng(Database.Scalar(c, "SELECT COUNT(*) FROM OnboardingTemplate WHERE Id=@i AND Revision=@v AND Archived=0", "@i", key, "@v", revision)) <> 1 Then Throw New InvalidOperationException("Template changed. Refresh.")
                    key = ""
                End If
                If key = "" Then
                    ' Archiving always needs an existing row to act on.
                    If archive AndAlso requested = "" Then Throw New ArgumentException("Select an existing row.")
                    If archive AndAlso Not currentOnly Then Throw New ArgumentException("Select an existing row.")
                    ' New row ids are random GUIDs in "N" format, so they never collide with named
                    ' keys such as "review".
                    key = Guid.NewGuid().ToString("N")
                    Database.Execute(c, "INSERT INTO OnboardingTemplate(Id,Section,SortOrder,Label,Responsible,FieldKind,AssetCategory) VALUES(@i,@s,@o,@l,@r,@k,@cat)", "@i", key, "@s", section, "@o", sortOrder, "@l", label, "@r", responsible, "@k", kind, "@cat", category)
                    If currentOnly Then
                        ' OriginalId records which shared row the override replaces, which both
                        ' hides that row for this employee and lets the override inherit its
                        ' special handling. A brand-new employee-only row stores NULL.
                        Database.Execute(c, "INSERT INTO OnboardingScope(TemplateId,EmployeeId,OriginalId) VALUES(@i,@e,@o)", "@i", key, "@e", emp, "@o", If(requested <> "", CObj(requested), DBNull.Value))
                        ' Archiving a shared row for one employee creates an override and archives
                        ' it at once, so the shared row disappears for that employee and nothing
                        ' replaces it.
                        If archive Then Database.Execute(c, "UPDATE OnboardingTemplate SET Archived=1 WHERE Id=@i", "@i", key)
                        If requested <> "" Then
                            ' Existing answers are copied to the override with TemplateRevision
                            ' -1, so they show as "Needs review" until they are saved again
                            ' against the new row.
                            Database.Execute(c, "INSERT INTO OnboardingResponse(EmployeeId,TemplateId,State,Detail,Expense,RecordedBy,RecordedUtc,TemplateRevision) SELECT EmployeeId,@new,State,Detail,Expense,RecordedBy,RecordedUtc,-1 FROM OnboardingResponse WHERE EmployeeId=@e AND TemplateId=@old", "@new", key, "@e", emp, "@old", requested)
                            ' Equipment linked to the shared row moves to the override, so the
                            ' link stays visible and Unassign can find it under the new key.
                            Database.Execute(c, "UPDATE OnboardingAssetLinks SET TemplateId=@new WHERE EmployeeId=@e AND TemplateId=@old", "@new", key, "@e", emp, "@old", requested)
                        End If
                    End If
                ElseIf Database.Execute(c, "UPDATE OnboardingTemplate SET Section=@s,SortOrder=@o,Label=@l,Responsible=@r,FieldKind=@k,AssetCategory=@cat,Archived=@a,Revision=Revision+1 WHERE Id=@i AND Revision=@v AND Archived=0", "@i", key, "@v", revision, "@s", section, "@o", sortOrder, "@l", label, "@r", responsible, "@k", kind, "@cat", category, "@a", If(archive, 1, 0)) <> 1 Then
                    ' The update matches only the revision the caller saw on a non-archived row;
                    ' zero affected rows means someone else changed or archived it.
                    Throw New InvalidOperationException("Template changed. Refresh and try again.")
                End If
                If currentOnly Then
                    ' A per-employee change only makes this employee's review stale, and the
                    ' revision bump makes any open edit of that review fail its concurrency check.
                    Database.Execute(c, "UPDATE OnboardingResponse SET TemplateRevision=-1,Revision=Revision+1 WHERE EmployeeId=@e AND TemplateId='review'", "@e", emp)
                    Database.Execute(c, "UPDATE FormSignatures SET Active=0 WHERE FormKind='Onboarding' AND RecordId IN (SELECT Id FROM OnboardingResponse WHERE EmployeeId=@e AND TemplateId='review')", "@e", emp)
                Else
                    ' A shared change bumps the review template revision, so every employee's
                    ' review response no longer matches and reads "Needs review"; all onboarding
                    ' signatures are then deactivated.
                    Database.Execute(c, "UPDATE OnboardingTemplate SET Revision=Revision+1 WHERE Id='review'")
                    Database.Execute(c, "UPDATE FormSignatures SET Active=0 WHERE FormKind='Onboarding'")
                End If
                ' The audit entry is written inside the transaction, so it is committed or rolled
                ' back together with the change.
                Database.Audit(c, s.Id, If(archive, "ArchiveOnboardingField", "PublishOnboardingField"), "OnboardingTemplate", key, "Shared template changed: " & label, "", "")
                Database.Execute(c, "COMMIT")
            Catch
                ' Any failure, including the concurrency and permission exceptions thrown above,
                ' undoes every write before the exception is rethrown.
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Issues an asset, or with linkExisting records custody that already exists, and optionally
    ''' ties it to a checklist requirement. Returns whatever the asset store reports.
    ''' </summary>
    Friend Shared Function Issue(ByVal s As UserSession, ByVal emp As Long, ByVal id As Long, ByVal revision As Integer, ByVal category As String, ByVal note As String, Optional ByVal key As String = "", Optional ByVal linkExisting As Boolean = False) As String
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s, emp)
            If Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException()
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' A requirement key must name a row that is visible to this employee, not
                ' archived, and set to exactly this asset category.
                If key <> "" AndAlso CLng(Database.Scalar(c,
                   "SELECT COUNT(*) FROM OnboardingTemplate t WHERE t.Id=@i AND t.Archived=0 AND t.AssetCategory=@cat AND (NOT EXISTS(SELECT 1 FROM OnboardingScope sc WHERE sc.TemplateId=t.Id) OR EXISTS(SELECT 1 FROM OnboardingScope sc WHERE sc.TemplateId=t.Id AND sc.EmployeeId=@e)) AND NOT EXISTS(SELECT 1 FROM OnboardingScope sc WHERE sc.OriginalId=t.Id AND sc.EmployeeId=@e)",
                   "@i", key, "@cat", category, "@e", emp)) <> 1 Then Throw New InvalidOperationException("Checklist field changed. Refresh.")
                If linkExisting AndAlso key = "" Then Throw New ArgumentException("Select a checklist requirement before linking existing custody.")
                ' Both asset operations run on this connection inside the open transaction, so a
                ' later failure also undoes the issue.
                Dim result As String = If(linkExisting, AssetStore.LinkIssuedInTransaction(c, s, id, revision, emp, category), AssetStore.IssueInTransaction(c, s, id, revision, emp, category, note, "", "", ""))
                If key <> "" Then
                    ' Any requirement previously satisfied by this asset is reset to Pending and
                    ' unlinked before the new link is inserted, so an asset satisfies at most one
                    ' requirement.
                    ClearAssetLink(c, s, id)
                    Database.Execute(c, "INSERT INTO OnboardingAssetLinks(EmployeeId,TemplateId,AssetId) VALUES(@e,@t,@a)", "@e", emp, "@t", key, "@a", id)
                    ' Linking marks the requirement Complete, which also makes the final review
                    ' stale.
                    SetAssignmentState(c, s, emp, key, "Complete")
                    Database.Audit(c, s.Id, "LinkOnboardingAsset", "AgencyAsset", id.ToString(), "Employee " & emp.ToString() & " | requirement " & key, "", "")
                End If
                Database.Execute(c, "COMMIT")
                Return result
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Runs only inside a caller's transaction on the caller's connection; it takes no lock of its
    ''' own.
    ''' </summary>
    Private Shared Sub SetAssignmentState(ByVal c As Microsoft.Data.Sqlite.SqliteConnection, ByVal s As UserSession, ByVal emp As Long, ByVal key As String, ByVal state As String)
        ' Upserts the response using the template's current revision, so the row is not stale
        ' afterwards; if the template id does not exist, the SELECT returns nothing and no row is
        ' written. On conflict the existing Detail is kept.
        Database.Execute(c, "INSERT INTO OnboardingResponse(EmployeeId,TemplateId,State,Detail,RecordedBy,RecordedUtc,TemplateRevision) SELECT @e,Id,@s,'',@u,@t,Revision FROM OnboardingTemplate WHERE Id=@i ON CONFLICT(EmployeeId,TemplateId) DO UPDATE SET State=excluded.State,RecordedBy=excluded.RecordedBy,RecordedUtc=excluded.RecordedUtc,TemplateRevision=excluded.TemplateRevision,Revision=OnboardingResponse.Revision+1", "@e", emp, "@i", key, "@s", state, "@u", s.Id, "@t", Database.NowUtc())
        ' The TemplateRevision>=0 filter skips a review that is already stale, so its revision is
        ' not bumped again.
        Database.Execute(c, "UPDATE OnboardingResponse SET TemplateRevision=-1,Revision=Revision+1 WHERE EmployeeId=@e AND TemplateId='review' AND TemplateRevision>=0", "@e", emp)
        ' Signatures are deactivated whatever the review's state, because a signed review no
        ' longer covers the changed item.
        Database.Execute(c, "UPDATE FormSignatures SET Active=0 WHERE FormKind='Onboarding' AND RecordId IN (SELECT Id FROM OnboardingResponse WHERE EmployeeId=@e AND TemplateId='review')", "@e", emp)
        Database.Audit(c, s.Id, "OnboardingAssignmentState", "OnboardingTemplate", key, "Employee " & emp.ToString() & " | " & state, "", "")
    End Sub

    ''' <summary>
    ''' Works within the caller's transaction. Every requirement linked to the asset goes back to
    ''' Pending before all of the asset's links are deleted.
    ''' </summary>
    Friend Shared Sub ClearAssetLink(ByVal c As Microsoft.Data.Sqlite.SqliteConnection, ByVal s As UserSession, ByVal id As Long)
        Dim links As DataTable = Database.Table(c, "SELECT EmployeeId,TemplateId FROM OnboardingAssetLinks WHERE AssetId=@a", "@a", id)
        For Each r As DataRow In links.Rows
            SetAssignmentState(c, s, CLng(r("EmployeeId")), CStr(r("TemplateId")), "Pending")
        Next
        Database.Execute(c, "DELETE FROM OnboardingAssetLinks WHERE AssetId=@a", "@a", id)
    End Sub

    ''' <summary>
    ''' Returns an asset that is linked to this employee's requirement, choosing its new status from
    ''' the reported condition.
    ''' </summary>
    Friend Shared Sub Unassign(ByVal s As UserSession, ByVal emp As Long, ByVal key As String, ByVal id As Long, ByVal revision As Integer, ByVal condition As String, ByVal note As String)
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s, emp)
            ' Permission is checked against the requirement key, so Unassign needs the same rights
            ' as editing that row.
            If Not CanEdit(s, key) Then Throw New UnauthorizedAccessException()
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' The link must exist and the asset must still be issued to this employee, which
                ' rejects a return based on an outdated screen.
                If CLng(Database.Scalar(c, "SELECT COUNT(*) FROM OnboardingAssetLinks l JOIN AgencyAssets a ON a.Id=l.AssetId WHERE l.EmployeeId=@e AND l.TemplateId=@k AND l.AssetId=@a AND a.EmployeeId=@e AND a.Status='Issued'", "@e", emp, "@k", key, "@a", id)) <> 1 Then Throw New InvalidOperationException("This assignment changed. Refresh first.")
                ' The match ignores case: "damaged" sends the asset to Maintenance, while "Good"
                ' or any other value makes it Available.
                Dim status As String = If({"Poor", "Damaged", "Unserviceable"}.Contains(condition, StringComparer.OrdinalIgnoreCase), "Maintenance", "Available")
                AssetStore.ReturnInTransaction(c, s, id, revision, condition, status, note)
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns the raw requirement-to-asset pairs for this employee, letting the caller match each
    ''' asset to the row it satisfies.
    ''' </summary>
    Friend Shared Function Links(ByVal s As UserSession, ByVal emp As Long) As DataTable
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s, emp)
            Return Database.Table(c, "SELECT TemplateId,AssetId FROM OnboardingAssetLinks WHERE EmployeeId=@e", "@e", emp)
        End Using
    End Function

    ''' <summary>
    ''' templateRevision and responseRevision are the values Read returned; a responseRevision of -1
    ''' means the caller saw no stored response.
    ''' </summary>
    Friend Shared Sub Save(ByVal s As UserSession, ByVal emp As Long, ByVal key As String, ByVal templateRevision As Integer, ByVal responseRevision As Integer, ByVal state As String, ByVal detail As String, ByVal expense As String)
        ' These checks run before the database is opened, so bad input never takes the write lock.
        If Not States.Contains(state) OrElse detail.Length > 180 Then Throw New ArgumentException("Use a valid status and at most 180 characters of non-sensitive detail.")
        ' The review can only be completed or left open; Not applicable is refused for it.
        If key = "review" AndAlso state = "Not applicable" Then Throw New ArgumentException("Final review cannot be marked not applicable.")
        Dim expenseValue As Object = AssetStore.ParseMoney(expense)
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s, emp)
            If Not CanEdit(s, key) Then Throw New UnauthorizedAccessException("You do not have permission to update this item.")
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' The row must still be visible to this employee, not archived, and at the
                ' revision the caller saw, or the save is refused.
                Dim t As DataTable = Database.Table(c, "SELECT t.* FROM OnboardingTemplate t WHERE t.Id=@i AND t.Archived=0 AND t.Revision=@v AND (NOT EXISTS(SELECT 1 FROM OnboardingScope sc WHERE sc.TemplateId=t.Id) OR EXISTS(SELECT 1 FROM OnboardingScope sc WHERE sc.TemplateId=t.Id AND sc.EmployeeId=@e)) AND NOT EXISTS(SELECT 1 FROM OnboardingScope sc WHERE sc.OriginalId=t.Id AND sc.EmployeeId=@e)", "@i", key, "@v", templateRevision, "@e", emp)
                If t.Rows.Count <> 1 Then Throw New InvalidOperationException("Template changed. Refresh before editing.")
                Dim fieldKind As String = CStr(t.Rows(0)("FieldKind")),
                    assigned As Boolean = CStr(t.Rows(0)("AssetCategory")) <> ""
                ' Asset-bound rows are completed through linking, so only plain Text, Date and
                ' Number rows need a value before they can be marked Complete.
                If state = "Complete" AndAlso Not assigned AndAlso fieldKind <> "Checklist" AndAlso detail.Trim() = "" Then Throw New ArgumentException("Enter the field value before completing it.")
                If Not assigned AndAlso fieldKind = "Date" Then detail = InventoryFormRules.IsoDate(detail)
                Dim n As Decimal
                ' Number fields are parsed in the current culture; an empty value is allowed
                ' unless the row is being completed.
                If Not assigned AndAlso detail.Trim() <> "" AndAlso fieldKind = "Number" AndAlso Not Decimal.TryParse(detail, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, n) Then Throw New ArgumentException("Enter a numeric value.")
                ' The review can be completed only when every other visible row has a response at
                ' the current template revision in Complete or Not applicable. A single Pending or
                ' stale row blocks it.
                If key = "review" AndAlso state = "Complete" AndAlso CLng(Database.Scalar(c, "SELECT COUNT(*) FROM OnboardingTemplate t LEFT JOIN OnboardingResponse r ON r.TemplateId=t.Id AND r.EmployeeId=@e WHERE t.Archived=0 AND (NOT EXISTS(SELECT 1 FROM OnboardingScope sc WHERE sc.TemplateId=t.Id) OR EXISTS(SELECT 1 FROM OnboardingScope sc WHERE sc.TemplateId=t.Id AND sc.EmployeeId=@e)) AND NOT EXISTS(SELECT 1 FROM OnboardingScope sc WHERE sc.OriginalId=t.Id AND sc.EmployeeId=@e) AND t.Id<>'review' AND (r.Id IS NULL OR r.TemplateRevision<>t.Revision OR r.State NOT IN ('Complete','Not applicable'))", "@e", emp)) > 0 Then Throw New InvalidOperationException("Complete or mark all other checklist items not applicable before final review.")
                ' Resolves an override back to its OriginalId, so the special cases below also
                ' apply to employee-specific copies.
                Dim canonical As String = Convert.ToString(Database.Scalar(c, "SELECT COALESCE((SELECT OriginalId FROM OnboardingScope WHERE TemplateId=@i AND EmployeeId=@e),@i)", "@i", key, "@e", emp))
                If canonical.EndsWith("time", StringComparison.Ordinal) AndAlso canonical.StartsWith("v71-", StringComparison.Ordinal) AndAlso detail.Trim() <> "" Then
                    Dim storedTime As Date
                    ' Only 24-hour four-digit times are accepted: "1800" is stored as "1800",
                    ' while "6pm" is rejected.
                    If Not Date.TryParseExact(detail.Trim(), "HHmm", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, storedTime) Then Throw New ArgumentException("Enter time in 24-hour HHmm format, such as 0600 or 1800.")
                    detail = storedTime.ToString("HHmm", Globalization.CultureInfo.InvariantCulture)
                End If
                ' The cases that copy the value to another record then clear the detail, so the
                ' value lives only in its source and Read shows it from there.
                Select Case canonical
                    Case "seed-005"
                        Dim email As String = detail.Trim()
                        If email <> "" Then
                            ' MailAddress throws on input it cannot parse, which aborts the
                            ' transaction.
                            Dim parsed = New Net.Mail.MailAddress(email)
                            ' Comparing the parsed address to the input rejects entries with a
                            ' display name, such as a name followed by an address in angle
                            ' brackets.
                            If Not String.Equals(parsed.Address, email, StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Enter the work email address only.")
                            ' The address must be unique among other active employees, ignoring
                            ' case and surrounding spaces.
                            If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Employees WHERE Active=1 AND Id<>@e AND trim(Email)=@m COLLATE NOCASE", "@e", emp, "@m", email)) > 0 Then Throw New ArgumentException("This work email is already assigned to another employee.")
                            Database.Execute(c, "UPDATE Employees SET Email=@m,UpdatedUtc=@u WHERE Id=@e AND Email<>@m", "@m", email, "@u", Database.NowUtc(), "@e", emp)
                            Database.Audit(c, s.Id, "OnboardingWorkEmail", "Employee", emp.ToString(), "Updated work email from onboarding", "", "")
                        ElseIf state = "Complete" Then
                            Throw New ArgumentException("Enter a work email before marking complete.")
                        End If
                        detail = ""
                    Case "seed-021", "seed-026", "seed-025"
                        ' The column name comes only from the two fixed choices, and these rows
                        ' show the personnel record without writing to it.
                        Dim fieldName As String = If(canonical = "seed-025", "DSN", "Email"), stored As String = Convert.ToString(Database.Scalar(c, "SELECT " & fieldName & " FROM Employees WHERE Id=@e", "@e", emp))
                        ' These rows can be completed only once the personnel record already holds
                        ' the value.
                        If state = "Complete" AndAlso stored = "" Then Throw New ArgumentException("Enter the employee's work email or DSN in the personnel record first.")
                        detail = ""
                    Case "v71-poststatus", "v71-postnum", "v71-startdate"
                        If detail.Trim() <> "" Then PersonnelFiles.SetOnboardingProfileField(c, s, emp, If(canonical = "v71-poststatus", "POSTLicenseStatus", If(canonical = "v71-postnum", "POSTReference", "EmploymentStartDate")), detail.Trim())
                        detail = ""
                    Case "seed-007"
                        ' The pay row also needs EditPay here, and this check runs even when the
                        ' row is not being completed.
                        If Not Access.Can(s, "EditPay") Then Throw New UnauthorizedAccessException("Payroll editing permission is required.")
                        ' The salaried placeholder from Read comes back unchanged when saved, so
                        ' it is ignored instead of being parsed as a rate.
                        If detail.Trim() <> "" AndAlso detail <> "Salary — use Payroll" Then
                            Dim rate As Decimal
                            If Not Decimal.TryParse(detail, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, rate) OrElse rate <= 0D OrElse rate > 10000000D Then Throw New ArgumentException("Enter a valid hourly pay rate.")
                            Dim current As DataTable = Database.Table(c, "SELECT PayType,Amount FROM PayHistory WHERE EmployeeId=@e AND EffectiveDate<=date('now','localtime') ORDER BY EffectiveDate DESC,Id DESC LIMIT 1", "@e", emp)
                            ' A new rate is written only when it differs from the rate in effect.
                            ' With Hourly 25.00 current, "25" changes nothing, while "26.50" adds
                            ' a row effective today.
                            If current.Rows.Count = 0 OrElse CStr(current.Rows(0)("PayType")) <> "Hourly" OrElse Convert.ToDecimal(current.Rows(0)("Amount")) <> rate Then
                                ' Only one pay row may exist for today's date, so a same-day
                                ' correction must be made through payroll.
                                If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM PayHistory WHERE EmployeeId=@e AND EffectiveDate=@d", "@e", emp, "@d", Database.Iso(Date.Today))) > 0 Then Throw New InvalidOperationException("Today's payroll rate already exists. Use Payroll for an effective-date correction.")
                                Database.Execute(c, "INSERT INTO PayHistory(EmployeeId,EffectiveDate,PayType,Amount,Reason,RecordedBy,RecordedUtc) VALUES(@e,@d,'Hourly',@r,'Rate recorded during onboarding',@u,@t)", "@e", emp, "@d", Database.Iso(Date.Today), "@r", rate, "@u", s.Id, "@t", Database.NowUtc())
                                Database.Audit(c, s.Id, "AddPayRate", "PayHistory", Convert.ToString(Database.Scalar(c, "SELECT last_insert_rowid()")), "Hourly rate recorded through onboarding", "", "")
                            End If
                        ElseIf state = "Complete" AndAlso CInt(Database.Scalar(c, "SELECT COUNT(*) FROM PayHistory WHERE EmployeeId=@e AND EffectiveDate<=date('now','localtime')", "@e", emp)) = 0 Then
                            ' With no rate entered, the row can still be completed if some pay
                            ' record is already in effect.
                            Throw New ArgumentException("Enter the pay rate or create a Payroll record first.")
                        End If
                        detail = ""
                    ' Unlike the other special rows, the mileage value is kept in the response
                    ' detail as well as written to the vehicle.
                    Case "v71-mileage"
                        If detail.Trim() <> "" Then
                            Dim miles As Integer
                            If Not Integer.TryParse(detail, miles) OrElse miles < 0 Then Throw New ArgumentException("Enter nonnegative whole miles.")
                            InventoryRoleAccess.AssertAllowed(c, s, "InventoryEdit")
                            ' Exactly one issued vehicle in an empty lifecycle must belong to the
                            ' employee, so the odometer being updated is never ambiguous.
                            Dim vehicles As DataTable = Database.Table(c, "SELECT Id,Revision,Mileage FROM AgencyAssets WHERE Category='Vehicles' AND EmployeeId=@e AND Status='Issued' AND Lifecycle=''", "@e", emp)
                            If vehicles.Rows.Count <> 1 Then Throw New InvalidOperationException("Assign exactly one active vehicle before updating mileage.")
                            Dim v As DataRow = vehicles.Rows(0), previousMiles As Integer
                            ' The odometer can only rise: with 12000 recorded, 11950 is refused
                            ' and 12050 is accepted. A stored value that is not an integer skips
                            ' this check.
                            If Integer.TryParse(Convert.ToString(v("Mileage")), previousMiles) AndAlso miles < previousMiles Then Throw New InvalidOperationException("Starting mileage cannot reduce the recorded odometer. Use the vehicle editor for a correction.")
                            Database.Execute(c, "UPDATE AgencyAssets SET Mileage=@m,Revision=Revision+1,UpdatedUtc=@u WHERE Id=@i AND Revision=@r", "@m", miles.ToString(Globalization.CultureInfo.InvariantCulture), "@u", Database.NowUtc(), "@i", CLng(v("Id")), "@r", CInt(v("Revision")))
                            Database.Audit(c, s.Id, "OnboardingMileage", "AgencyAsset", CStr(v("Id")), "Odometer updated from employee onboarding", Convert.ToString(v("Mileage")), miles.ToString())
                        End If
                End Select
                Dim response As DataTable = Database.Table(c, "SELECT Id,Revision,State FROM OnboardingResponse WHERE EmployeeId=@e AND TemplateId=@i", "@e", emp, "@i", key)
                If response.Rows.Count = 0 Then
                    ' No response exists, so the caller must also have seen none; otherwise
                    ' another user deleted or created it concurrently.
                    If responseRevision <> -1 Then Throw New InvalidOperationException("Record changed. Refresh.")
                    Database.Execute(c, "INSERT INTO OnboardingResponse(EmployeeId,TemplateId,State,Detail,Expense,RecordedBy,RecordedUtc,TemplateRevision) VALUES(@e,@i,@s,@d,@x,@u,@now,@v)", "@e", emp, "@i", key, "@s", state, "@d", detail.Trim(), "@x", expenseValue, "@u", s.Id, "@now", Database.NowUtc(), "@v", templateRevision)
                ElseIf Database.Execute(c, "UPDATE OnboardingResponse SET State=@s,Detail=@d,Expense=@x,RecordedBy=@u,RecordedUtc=@now,TemplateRevision=@v,Revision=Revision+1 WHERE EmployeeId=@e AND TemplateId=@i AND Revision=@r", "@e", emp, "@i", key, "@s", state, "@d", detail.Trim(), "@x", expenseValue, "@u", s.Id, "@now", Database.NowUtc(), "@v", templateRevision, "@r", responseRevision) <> 1 Then
                    ' The update matches only the response revision the caller saw, and each save
                    ' bumps that revision.
                    Throw New InvalidOperationException("Record changed. Refresh.")
                End If
                ' The id is read again because the insert path does not return it, and signatures
                ' and the audit entry refer to it.
                Dim responseId As Long = CLng(Database.Scalar(c, "SELECT Id FROM OnboardingResponse WHERE EmployeeId=@e AND TemplateId=@i", "@e", emp, "@i", key))
                If key = "review" Then
                    ' Completing the review captures the reviewer's signature in this transaction,
                    ' and any other state clears it.
                    If state = "Complete" Then SignatureStore.Capture(c, s, "Onboarding", responseId, "Reviewer") Else SignatureStore.Clear(c, "Onboarding", responseId, "")
                Else
                    ' Any other item edit voids the review signature and marks a completed review
                    ' stale, so the final review has to be redone.
                    Database.Execute(c, "UPDATE FormSignatures SET Active=0 WHERE FormKind='Onboarding' AND RecordId IN (SELECT Id FROM OnboardingResponse WHERE EmployeeId=@e AND TemplateId='review')", "@e", emp)
                    Database.Execute(c, "UPDATE OnboardingResponse SET TemplateRevision=-1,Revision=Revision+1 WHERE EmployeeId=@e AND TemplateId='review' AND State='Complete' AND TemplateRevision>=0", "@e", emp)
                End If
                ' The audit records the previous state, using Pending when no response existed,
                ' together with the new one.
                Database.Audit(c, s.Id, "UpdateOnboardingItem", "OnboardingResponse", responseId.ToString(Globalization.CultureInfo.InvariantCulture), "Employee " & emp.ToString() & " | " & CStr(t.Rows(0)("Label")), If(response.Rows.Count = 0, "Pending", CStr(response.Rows(0)("State"))), state)
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub
End Class
