Imports Microsoft.Data.Sqlite

Friend NotInheritable Class OperationsStore
    ''' <summary>
    ''' Shared SELECT for task rows: every column of the task plus the employee label "DSN | First
    ''' Last", the employee's division, supervisor and active flag, and the assigned supervisor's
    ''' display name, falling back to the username. It also adds the attached form as "Name (vN)".
    ''' Both subqueries collapse to an empty string when nothing matches. Callers append their own
    ''' WHERE or ORDER BY, so this text must end right after the join.
    ''' </summary>
    Private Const BaseQuery As String = "SELECT t.*,e.DSN||' | '||e.FirstName||' '||e.LastName AS Employee,e.Division,e.SupervisorEmployeeId,e.Active,COALESCE((SELECT COALESCE(NULLIF(u.DisplayName,''),u.Username) FROM Users u WHERE u.Id=t.AssignedSupervisorId),'') AssignedSupervisor,COALESCE((SELECT v.Name||' (v'||v.Version||')' FROM OperationsTaskForms tf JOIN OperationsFormVersions v ON v.Id=tf.VersionId WHERE tf.TaskId=t.Id),'') FormTemplate FROM OperationsTasks t JOIN Employees e ON e.Id=t.EmployeeId"
    ''' <summary>
    ''' Allowed task and form categories. Create and PublishOperationsForm reject any value not in
    ''' this list, and Create also requires an attached form's category to match it exactly.
    ''' </summary>
    Public Shared ReadOnly Categories As String() = {"General assignment", "Policy acknowledgment", "Equipment inspection", "Vehicle inspection", "Training follow-up", "FTO milestone", "Administrative deadline", "Facilities follow-up", "IT follow-up", "Onboarding", "Offboarding"}
    ''' <summary>
    ''' Allowed priority values, checked by exact, case-sensitive match in Create, Revise and
    ''' EditAssignment.
    ''' </summary>
    Public Shared ReadOnly Priorities As String() = {"Low", "Normal", "High", "Urgent"}

    Public Shared Function FormLibrary(s As UserSession, Optional includeArchived As Boolean = False) As DataTable
        If Not CanManage(s) Then Throw New UnauthorizedAccessException()
        Using scope = Database.OpenScope() : With scope
                ' Session currency is checked on the same connection before any query runs. The
                ' same order is used in every public entry point.
                Demand(.Connection, s)
                Return Database.Table(.Connection, "SELECT f.Id,f.Name,f.Category,f.CreatedBy,f.Archived,CASE WHEN f.Archived=1 THEN 'Archived' ELSE 'Published' END AS [Library status],v.Id VersionId,v.Version,v.PublishedUtc,(SELECT COUNT(*) FROM OperationsFormFields x WHERE x.VersionId=v.Id) Fields,(SELECT COUNT(*) FROM OperationsTaskForms t JOIN OperationsFormVersions w ON w.Id=t.VersionId WHERE w.FormId=f.Id) Assignments FROM OperationsForms f JOIN OperationsFormVersions v ON v.FormId=f.Id AND v.Version=(SELECT MAX(w.Version) FROM OperationsFormVersions w WHERE w.FormId=f.Id) WHERE @all=1 OR f.Archived=0 ORDER BY f.Name,f.Id", "@all", If(includeArchived, 1, 0))
            End With : End Using
    End Function

    ''' <summary>
    ''' Shared guard for editing a template: the form must exist, the caller must be its creator or
    ''' an Administrator, and expectedVersion must equal the largest version row Id. That is the
    ''' VersionId the library returned, not the version number. A stale library view therefore fails
    ''' here instead of overwriting a newer publish.
    ''' </summary>
    Private Shared Sub DemandFormOwner(c As SqliteConnection, s As UserSession, formId As Long, expectedVersion As Long)
        Dim info = Database.Table(c, "SELECT f.CreatedBy,(SELECT MAX(v.Id) FROM OperationsFormVersions v WHERE v.FormId=f.Id) VersionId FROM OperationsForms f WHERE f.Id=@i", "@i", formId)
        If info.Rows.Count <> 1 Then Throw New InvalidOperationException("Form no longer exists.")
        If s.Role <> "Administrator" AndAlso CLng(info.Rows(0)("CreatedBy")) <> s.Id Then Throw New UnauthorizedAccessException("Only the template creator or an administrator can edit this form.")
        ' Example: the library showed VersionId 12, but another manager published since then and
        ' MAX(v.Id) is now 15, so this throws and the caller must refresh.
        If CLng(info.Rows(0)("VersionId")) <> expectedVersion Then Throw New InvalidOperationException("This form has changed. Refresh the library.")
    End Sub

    ''' <summary>
    ''' Returns the field definitions of one version in reading order, top to bottom by LayoutY and
    ''' then left to right by LayoutX, with Id breaking ties. The version's name and category are
    ''' added to every row.
    ''' </summary>
    Public Shared Function FormFields(s As UserSession, versionId As Long) As DataTable
        If Not CanManage(s) Then Throw New UnauthorizedAccessException()
        Using c = Database.OpenScope() : Demand(c.Connection, s)
            Return Database.Table(c.Connection, "SELECT x.*,v.Name FormName,v.Category FROM OperationsFormFields x JOIN OperationsFormVersions v ON v.Id=x.VersionId WHERE x.VersionId=@v ORDER BY x.LayoutY,x.LayoutX,x.Id", "@v", versionId)
        End Using
    End Function

    ''' <summary>
    ''' Validates the whole field table in memory first, then writes a new form or a new version of
    ''' an existing one inside one immediate transaction. Published versions are never updated: each
    ''' publish inserts a fresh OperationsFormVersions row with its own field rows, so tasks already
    ''' attached to an older version keep their layout and answers.
    ''' </summary>
    Public Shared Sub PublishOperationsForm(s As UserSession, formId As Long, expectedVersion As Long, formName As String, category As String, fields As DataTable)
        If Not CanManage(s) Then Throw New UnauthorizedAccessException()
        formName = formName.Trim()
        ' The name is trimmed before the length check, so a name of only spaces counts as empty.
        ' The table must hold between 1 and 100 rows.
        If formName.Length = 0 OrElse formName.Length > 80 OrElse Not Categories.Contains(category) OrElse fields.Rows.Count = 0 OrElse fields.Rows.Count > 100 Then Throw New ArgumentException("Enter a form name, category and 1–100 fields.")
        ' Field Ids must be unique within one publish. The comparison is ordinal, so "a" and "A"
        ' count as different Ids.
        Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
        Dim rectangles As New List(Of Rectangle)
        For Each row As DataRow In fields.Rows
            Dim label = CStr(row("Label")).Trim(), kind = CStr(row("FieldKind")), id = CStr(row("Id"))
            ' A blank Id receives a new 32-character GUID. It is written back into the caller's
            ' DataTable, so the caller sees the generated Ids even if validation fails on a later
            ' row.
            If id = "" Then id = Guid.NewGuid().ToString("N") : row("Id") = id
            ' Each field needs a trimmed label of 1–160 characters and one of the six known kinds.
            ' Choices may hold up to 4000 characters, Placeholder up to 160 and HelpText up to
            ' 500.
            If Not seen.Add(id) OrElse label.Length = 0 OrElse label.Length > 160 OrElse Not {"Text", "Number", "Date", "Yes/No", "List", "Multiline"}.Contains(kind) OrElse CStr(row("Choices")).Length > 4000 OrElse CStr(row("Placeholder")).Length > 160 OrElse CStr(row("HelpText")).Length > 500 Then Throw New ArgumentException("Invalid field: " & label)
            If AssetStore.IsAssetField(kind, CStr(row("Choices"))) Then AssetStore.FieldCategory(CStr(row("Choices")))
            ' An ordinary List needs at least two distinct options after OptionsFor normalises
            ' them. "Red| Red |" collapses to one option and is rejected. List fields that
            ' AssetStore treats as asset fields skip this rule.
            If kind = "List" AndAlso Not AssetStore.IsAssetField(kind, CStr(row("Choices"))) AndAlso OptionsFor(row).Length < 2 Then Throw New ArgumentException(label & " requires at least two distinct choices.")
            Dim x = CInt(row("LayoutX")), y = CInt(row("LayoutY")), w = CInt(row("LayoutWidth")), hgt = CInt(row("LayoutHeight"))
            ' Bounds: width 160–1600, height 88–600, or at least 112 for Multiline. The right edge
            ' may not pass 1800 and the bottom edge may not pass 60000. Example: x=1500 with w=400
            ' gives a right edge of 1900 and is rejected.
            If x < 0 OrElse y < 0 OrElse w < 160 OrElse w > 1600 OrElse hgt < If(kind = "Multiline", 112, 88) OrElse hgt > 600 OrElse x + w > 1800 OrElse y + hgt > 60000 Then Throw New ArgumentException("Invalid field dimensions: " & label)
            Dim candidate As New Rectangle(x, y, w, hgt)
            ' Each rectangle is tested against every earlier one, which costs quadratic work for
            ' up to 100 fields. IntersectsWith needs real overlap, so a field at x=0,w=200 and one
            ' at x=200 share an edge and are both accepted.
            If rectangles.Any(Function(r) r.IntersectsWith(candidate)) Then Throw New ArgumentException("Fields overlap. Adjust the layout before publishing.")
            rectangles.Add(candidate)
        Next
        Using scope = Database.OpenScope() : With scope
                Demand(.Connection, s)
                ' BEGIN IMMEDIATE takes the write lock before anything is read, so the ownership
                ' check and the MAX(Version) read below cannot interleave with another publish.
                Database.Execute(.Connection, "BEGIN IMMEDIATE")
                Try
                    Dim version As Long = 1
                    ' formId 0 means a new template, which starts at version 1. Its id comes from
                    ' last_insert_rowid on this same connection.
                    If formId = 0 Then
                        Database.Execute(.Connection, "INSERT INTO OperationsForms(Name,Category,CreatedBy,CreatedUtc) VALUES(@n,@c,@u,@t)", "@n", formName, "@c", category, "@u", s.Id, "@t", Database.NowUtc())
                        formId = CLng(Database.Scalar(.Connection, "SELECT last_insert_rowid()"))
                    Else
                        DemandFormOwner(.Connection, s, formId, expectedVersion)
                        ' Archived forms must be restored through ArchiveForm before a new version
                        ' can be published.
                        If CLng(Database.Scalar(.Connection, "SELECT Archived FROM OperationsForms WHERE Id=@i", "@i", formId)) <> 0 Then Throw New InvalidOperationException("Restore this form before publishing.")
                        ' The next version number is the current maximum plus one. Example:
                        ' versions 1 and 2 exist, so this publish becomes 3.
                        version = CLng(Database.Scalar(.Connection, "SELECT MAX(Version)+1 FROM OperationsFormVersions WHERE FormId=@i", "@i", formId))
                        ' The form's header name and category follow the newest publish. Each
                        ' version row also keeps its own copy, so older versions still show what
                        ' they were published as.
                        Database.Execute(.Connection, "UPDATE OperationsForms SET Name=@n,Category=@c WHERE Id=@i", "@n", formName, "@c", category, "@i", formId)
                    End If
                    Database.Execute(.Connection, "INSERT INTO OperationsFormVersions(FormId,Version,Name,Category,PublishedBy,PublishedUtc) VALUES(@i,@v,@n,@c,@u,@t)", "@i", formId, "@v", version, "@n", formName, "@c", category, "@u", s.Id, "@t", Database.NowUtc())
                    Dim versionId = CLng(Database.Scalar(.Connection, "SELECT last_insert_rowid()"))
                    For Each row As DataRow In fields.Rows
                        ' Field rows are written exactly as the caller supplied them, keyed by the
                        ' new version id. Validation above did not change the values, except for
                        ' filling in generated Ids.
                        Database.Execute(.Connection, "INSERT INTO OperationsFormFields(VersionId,Id,Label,FieldKind,Choices,Placeholder,HelpText,LayoutX,LayoutY,LayoutWidth,LayoutHeight,IsRequired) VALUES(@v,@i,@l,@k,@c,@p,@h,@x,@y,@w,@height,@r)", "@v", versionId, "@i", row("Id"), "@l", row("Label"), "@k", row("FieldKind"), "@c", row("Choices"), "@p", row("Placeholder"), "@h", row("HelpText"), "@x", row("LayoutX"), "@y", row("LayoutY"), "@w", row("LayoutWidth"), "@height", row("LayoutHeight"), "@r", row("IsRequired"))
                    Next
                    Database.Audit(.Connection, s.Id, "OperationsFormPublished", "OperationsForm", formId.ToString(), "Published template version " & version.ToString(), "", "")
                    Database.Execute(.Connection, "COMMIT")
                Catch
                    Database.Execute(.Connection, "ROLLBACK")
                    Throw
                End Try
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Sets or clears the archived flag under the same owner and freshness rule as publishing.
    ''' versionId must be the current largest version row Id. Archiving hides the form from the
    ''' default library and from new task attachments, because Create requires f.Archived=0.
    ''' </summary>
    Public Shared Sub ArchiveForm(s As UserSession, formId As Long, versionId As Long, archived As Boolean)
        If Not CanManage(s) Then Throw New UnauthorizedAccessException()
        Using scope = Database.OpenScope() : With scope
                Demand(.Connection, s)
                Database.Execute(.Connection, "BEGIN IMMEDIATE")
                Try : DemandFormOwner(.Connection, s, formId, versionId)
                    Database.Execute(.Connection, "UPDATE OperationsForms SET Archived=@a WHERE Id=@i", "@a", If(archived, 1, 0), "@i", formId)
                    Database.Audit(.Connection, s.Id, "OperationsFormArchive", "OperationsForm", formId.ToString(), If(archived, "Archived", "Restored"), "", "")
                    Database.Execute(.Connection, "COMMIT")
                Catch
                    Database.Execute(.Connection, "ROLLBACK")
                    Throw
                End Try
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Turns Choices into a list of options: splits on "|", LF and CR, trims each piece, drops
    ''' empty pieces and removes exact duplicates. Example: "A|B\r\nA" gives {"A","B"}.
    ''' </summary>
    Private Shared Function OptionsFor(f As DataRow) As String()
        Return CStr(f("Choices")).Split({"|"c, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries).Select(Function(v) v.Trim()).Where(Function(v) v <> "").Distinct(StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>
    ''' Lists every field of the form version attached to a task, with the stored answer or an empty
    ''' string. The LEFT JOIN keeps unanswered fields. A task with no attached form returns no rows.
    ''' </summary>
    Private Shared Function AnswerRows(c As SqliteConnection, id As Long) As DataTable
        Return Database.Table(c, "SELECT x.*,v.Name FormName,v.Version,COALESCE(a.Answer,'') Answer FROM OperationsTaskForms t JOIN OperationsFormVersions v ON v.Id=t.VersionId JOIN OperationsFormFields x ON x.VersionId=v.Id LEFT JOIN OperationsFormAnswers a ON a.TaskId=t.TaskId AND a.FieldId=x.Id WHERE t.TaskId=@i ORDER BY x.LayoutY,x.LayoutX,x.Id", "@i", id)
    End Function

    ''' <summary>
    ''' TaskRow runs only for its scope check, and throws when the task is missing or outside the
    ''' caller's scope.
    ''' </summary>
    Public Shared Function TaskFields(s As UserSession, id As Long) As DataTable
        Using c = Database.OpenScope() : Demand(c.Connection, s) : TaskRow(c.Connection, s, id)
            Return AnswerRows(c.Connection, id)
        End Using
    End Function

    ''' <summary>
    ''' Validates every field of the task's form and, when answers is not Nothing, upserts only the
    ''' values that changed. Passing Nothing validates the stored answers alone. Change uses that
    ''' path when completing, so a reviewer cannot alter answers. requireComplete adds the
    ''' required-field rule.
    ''' </summary>
    Private Shared Sub WriteFormAnswers(c As SqliteConnection, id As Long, answers As Dictionary(Of String, String), requireComplete As Boolean)
        Dim fields = AnswerRows(c, id)
        ' Any key that does not match a field Id of this task's form version rejects the whole
        ' call before anything is written.
        If answers IsNot Nothing AndAlso answers.Keys.Any(Function(k) fields.AsEnumerable().All(Function(r) CStr(r("Id")) <> k)) Then Throw New ArgumentException("Unknown form field.")
        For Each row As DataRow In fields.Rows
            Dim fid = CStr(row("Id")), value = CStr(row("Answer")), candidate As String = Nothing
            ' A submitted Nothing becomes an empty string, which clears the answer. Fields missing
            ' from the dictionary keep their stored value.
            If answers IsNot Nothing AndAlso answers.TryGetValue(fid, candidate) Then value = (If(candidate, "")).Trim()
            Dim asset = AssetStore.IsAssetField(CStr(row("FieldKind")), CStr(row("Choices")))
            If asset Then
                ' For asset fields, any submitted text is discarded and replaced with the value
                ' AssetStore.FormIssue returns for this task, field and employee. The only path
                ' that issues assets is IssueFormAsset.
                Dim employeeId = CLng(Database.Scalar(c, "SELECT EmployeeId FROM OperationsTasks WHERE Id=@i", "@i", id))
                value = AssetStore.FormIssue(c, "Operations", id.ToString(Globalization.CultureInfo.InvariantCulture), fid, employeeId)
            End If
            ' The required check runs after trimming and after the asset substitution, so
            ' whitespace alone or an asset field with nothing issued counts as missing.
            If requireComplete AndAlso CInt(row("IsRequired")) = 1 AndAlso value = "" Then Throw New ArgumentException("Required: " & CStr(row("Label")))
            If value.Length > 4000 Then Throw New ArgumentException("Answer too long.")
            If value <> "" Then
                Dim decimalValue As Decimal, dateValue As Date
                Select Case CStr(row("FieldKind"))
                    Case "List"
                        If Not asset AndAlso Not OptionsFor(row).Contains(value) Then Throw New ArgumentException("Select a valid option: " & CStr(row("Label")))
                    Case "Yes/No"
                        If Not {"Yes", "No"}.Contains(value) Then Throw New ArgumentException("Select Yes or No: " & CStr(row("Label")))
                    Case "Number"
                        ' Numbers parse with the current culture and are stored exactly as typed,
                        ' not normalised. Under en-US, "1,234.5" is accepted.
                        If Not Decimal.TryParse(value, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, decimalValue) Then Throw New ArgumentException("Enter a number: " & CStr(row("Label")))
                    Case "Date"
                        ' Three date layouts are accepted and the text is stored as entered, so
                        ' one field can hold "2025-01-31" for one task and "01/31/2025" for
                        ' another.
                        If Not Date.TryParseExact(value, {"yyyy-MM-dd", "MM-dd-yyyy", "MM/dd/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dateValue) Then Throw New ArgumentException("Enter a date (MM-DD-YYYY): " & CStr(row("Label")))
                End Select
            End If
            ' Upsert keyed on (TaskId, FieldId). The VersionId comes from the field row, so the
            ' answer stays tied to the version the task was created with.
            If answers IsNot Nothing AndAlso value <> CStr(row("Answer")) Then Database.Execute(c, "INSERT INTO OperationsFormAnswers(TaskId,VersionId,FieldId,Answer) VALUES(@i,@v,@f,@a) ON CONFLICT(TaskId,FieldId) DO UPDATE SET Answer=excluded.Answer", "@i", id, "@v", row("VersionId"), "@f", fid, "@a", value)
        Next
    End Sub

    ''' <summary>
    ''' Issues one asset into an asset-type form field and records its number as that field's
    ''' answer, all in one transaction. The caller needs both operations and asset management
    ''' rights. The task must still be open and at the expected revision. Returns the asset number
    ''' it recorded.
    ''' </summary>
    Friend Shared Function IssueFormAsset(s As UserSession, id As Long, expectedRevision As Integer, fieldId As String, assetId As Long, assetRevision As Integer, note As String) As String
        Using scope = Database.OpenScope() : With scope
                Demand(.Connection, s)
                If Not CanManage(s) OrElse Not AssetStore.CanManage(s) Then Throw New UnauthorizedAccessException()
                Database.Execute(.Connection, "BEGIN IMMEDIATE")
                Try
                    Dim task = TaskRow(.Connection, s, id)
                    ' Closed tasks, meaning Completed or Cancelled, and any revision mismatch both
                    ' refuse the issue. The caller must reload the task and retry.
                    If CInt(task("Revision")) <> expectedRevision OrElse Not {"Assigned", "In progress", "Awaiting review"}.Contains(CStr(task("Status"))) Then Throw New InvalidOperationException("Assignment changed or is closed.")
                    If CStr(task("Category")) = "Vehicle inspection" AndAlso Not IsInspector(s, task) Then Throw New UnauthorizedAccessException("Only the authorized inspector can change inspection equipment fields.")
                    Dim answer = AnswerRows(.Connection, id).AsEnumerable().FirstOrDefault(Function(r) CStr(r("Id")) = fieldId)
                    If answer Is Nothing OrElse Not AssetStore.IsAssetField(CStr(answer("FieldKind")), CStr(answer("Choices"))) Then Throw New InvalidOperationException("Asset field unavailable.")
                    ' The issue runs inside this transaction on the same connection, so a later
                    ' failure here also rolls back the asset issue.
                    Dim assetNumber = AssetStore.IssueInTransaction(.Connection, s, assetId, assetRevision, CLng(task("EmployeeId")), AssetStore.FieldCategory(CStr(answer("Choices"))), note, "Operations", id.ToString(Globalization.CultureInfo.InvariantCulture), fieldId)
                    Database.Execute(.Connection, "INSERT INTO OperationsFormAnswers(TaskId,VersionId,FieldId,Answer) VALUES(@i,@v,@f,@a) ON CONFLICT(TaskId,FieldId) DO UPDATE SET Answer=excluded.Answer", "@i", id, "@v", answer("VersionId"), "@f", fieldId, "@a", assetNumber)
                    ' Bumping the revision makes any other open copy of this task stale, so a
                    ' concurrent save or status change fails its revision check.
                    Database.Execute(.Connection, "UPDATE OperationsTasks SET Revision=Revision+1,UpdatedUtc=@n WHERE Id=@i AND Revision=@r", "@n", Database.NowUtc(), "@i", id, "@r", expectedRevision)
                    Log(.Connection, s, id, "Asset issued", assetNumber)
                    Database.Execute(.Connection, "COMMIT") : Return assetNumber
                Catch
                    Database.Execute(.Connection, "ROLLBACK") : Throw
                End Try
            End With
        End Using
    End Function

    ''' <summary>
    ''' Saves partial answers without the required-field rule, then bumps the revision. The caller
    ''' must be allowed to edit the form under CanEditForm, and must send the revision it loaded.
    ''' </summary>
    Public Shared Sub SaveFormDraft(s As UserSession, id As Long, expectedRevision As Integer, answers As Dictionary(Of String, String))
        Using scope = Database.OpenScope() : With scope
                Demand(.Connection, s)
                Database.Execute(.Connection, "BEGIN IMMEDIATE")
                Try
                    Dim task = TaskRow(.Connection, s, id)
                    If Not CanEditForm(s, task) Then Throw New UnauthorizedAccessException("Only the authorized employee or designated vehicle inspector can edit this open form.")
                    If CInt(task("Revision")) <> expectedRevision Then Throw New InvalidOperationException("Assignment changed. Reopen before saving.")
                    WriteFormAnswers(.Connection, id, answers, False)
                    Database.Execute(.Connection, "UPDATE OperationsTasks SET Revision=Revision+1,UpdatedUtc=@n WHERE Id=@i AND Revision=@r", "@n", Database.NowUtc(), "@i", id, "@r", expectedRevision)
                    Log(.Connection, s, id, "Form draft saved", "")
                    Database.Execute(.Connection, "COMMIT")
                Catch
                    Database.Execute(.Connection, "ROLLBACK")
                    Throw
                End Try
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Private constructor; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Operations management right, resolved by Access.Can from the session.
    ''' </summary>
    Public Shared Function CanManage(s As UserSession) As Boolean
        Return Access.Can(s, "OperationsManage")
    End Function

    ''' <summary>
    ''' Throws when StoreAuth no longer accepts the session. Every public entry point calls this
    ''' before reading data.
    ''' </summary>
    Private Shared Sub Demand(c As SqliteConnection, s As UserSession)
        If Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException("Sign in again.")
    End Sub

    ''' <summary>
    ''' A row is always visible to the employee it belongs to. Any other row needs the management
    ''' right, plus Access.CanSeeEmployee with the employee's id, supervisor and division. The row
    ''' must carry EmployeeId, SupervisorEmployeeId and Division.
    ''' </summary>
    Private Shared Function Visible(s As UserSession, r As DataRow) As Boolean
        Dim employeeId = CLng(r("EmployeeId"))
        If s.EmployeeId Is Nothing OrElse s.EmployeeId.Value <> employeeId Then
            If Not CanManage(s) Then Return False
            Return Access.CanSeeEmployee(s, employeeId, If(r.IsNull("SupervisorEmployeeId"), CType(Nothing, Long?), CLng(r("SupervisorEmployeeId"))), CStr(r("Division")))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Loads one task with BaseQuery. A missing task and one outside the caller's scope raise the
    ''' same error, so a caller cannot tell the two apart.
    ''' </summary>
    Private Shared Function TaskRow(c As SqliteConnection, s As UserSession, id As Long) As DataRow
        Dim table = Database.Table(c, BaseQuery & " WHERE t.Id=@i", "@i", id)
        If table.Rows.Count <> 1 OrElse Not Visible(s, table.Rows(0)) Then Throw New UnauthorizedAccessException("Assignment is unavailable or outside your scope.")
        Return table.Rows(0)
    End Function

    ''' <summary>
    ''' The SQL pre-filters the rows: managers get every task, and everyone else only tasks whose
    ''' EmployeeId matches their own. A session without an employee sends -1. Visible then trims the
    ''' manager result to the caller's scope. Open tasks sort first, then by due date, then newest
    ''' Id.
    ''' </summary>
    Public Shared Function Tasks(s As UserSession) As DataTable
        Using scope = Database.OpenScope() : Demand(scope.Connection, s)
            Dim table = Database.Table(scope.Connection, BaseQuery & " WHERE @manage=1 OR t.EmployeeId=@e ORDER BY CASE WHEN t.Status IN ('Completed','Cancelled') THEN 1 ELSE 0 END,t.DueDate,t.Id DESC", "@manage", If(CanManage(s), 1, 0), "@e", If(s.EmployeeId, -1L))
            Dim result = table.Clone()
            For Each row As DataRow In table.Rows
                If Visible(s, row) Then result.ImportRow(row)
            Next
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Active employees from StoreTime.EmployeesFor, shaped as Id and a "DSN | FullName" label for
    ''' an assignee picker.
    ''' </summary>
    Public Shared Function Assignees(s As UserSession) As DataTable
        If Not CanManage(s) Then Throw New UnauthorizedAccessException()
        Dim source = StoreTime.EmployeesFor(s, ""), result As New DataTable()
        result.Columns.Add("Id", GetType(Long)) : result.Columns.Add("FullName", GetType(String))
        For Each row As DataRow In source.Rows
            If CInt(row("Active")) = 1 Then result.Rows.Add(CLng(row("Id")), CStr(row("DSN")) & " | " & CStr(row("FullName")))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Judges a candidate supervisor by the candidate's own permissions, not the caller's. It
    ''' builds a session for that user, loads their role policies, and requires the management
    ''' right, a Supervisor, Command or Administrator role, and that the candidate can see the
    ''' employee.
    ''' </summary>
    Private Shared Function SupervisorAllowed(c As SqliteConnection, user As DataRow, subject As DataRow) As Boolean
        Dim session As New UserSession() With {.Id = CLng(user("Id")), .Role = CStr(user("Role")), .EmployeeId = If(user.IsNull("EmployeeId"), CType(Nothing, Long?), CLng(user("EmployeeId")))}
        RolePolicies.Load(c, session)
        If Not CanManage(session) OrElse Not {"Supervisor", "Command", "Administrator"}.Contains(session.Role) Then Return False
        Return Access.CanSeeEmployee(session, CLng(subject("EmployeeId")), If(subject.IsNull("SupervisorEmployeeId"), CType(Nothing, Long?), CLng(subject("SupervisorEmployeeId"))), CStr(subject("Division")))
    End Function

    ''' <summary>
    ''' Lists the users who could be named inspecting supervisor for an employee. An unknown
    ''' employee, or one outside the caller's scope, yields an empty table rather than an error.
    ''' </summary>
    Public Shared Function Supervisors(s As UserSession, employeeId As Long) As DataTable
        If Not CanManage(s) Then Throw New UnauthorizedAccessException()
        Using c = Database.OpenScope() : Demand(c.Connection, s)
            Dim subject = Database.Table(c.Connection, "SELECT Id EmployeeId,SupervisorEmployeeId,Division,Active FROM Employees WHERE Id=@e", "@e", employeeId), result As New DataTable()
            result.Columns.Add("Id", GetType(Long)) : result.Columns.Add("FullName", GetType(String))
            If subject.Rows.Count <> 1 OrElse Not Visible(s, subject.Rows(0)) Then Return result
            ' Role policies are loaded once for each candidate user, so the cost grows with the
            ' number of active supervisory users.
            For Each user As DataRow In Database.Table(c.Connection, "SELECT Id,EmployeeId,Role,COALESCE(NULLIF(DisplayName,''),Username) FullName FROM Users WHERE Active=1 AND Role IN ('Supervisor','Command','Administrator') ORDER BY FullName").Rows
                If SupervisorAllowed(c.Connection, user, subject.Rows(0)) Then result.Rows.Add(CLng(user("Id")), CStr(user("FullName")) & " (" & CStr(user("Role")) & ")")
            Next

            Return result
        End Using
    End Function

    ''' <summary>
    ''' A supervisor is optional, with 0 meaning none, except for vehicle inspections. When one is
    ''' given, it must be an active user who passes SupervisorAllowed for this employee.
    ''' </summary>
    Private Shared Sub ValidateSupervisor(c As SqliteConnection, subject As DataRow, supervisorId As Long, category As String)
        If supervisorId = 0 Then
            If category = "Vehicle inspection" Then Throw New ArgumentException("Select the supervisor who will conduct the vehicle inspection.")
        Else
            Dim table = Database.Table(c, "SELECT Id,EmployeeId,Role FROM Users WHERE Id=@i AND Active=1", "@i", supervisorId)
            If table.Rows.Count <> 1 OrElse Not SupervisorAllowed(c, table.Rows(0), subject) Then Throw New UnauthorizedAccessException("Select an active supervisor authorized for this employee.")
        End If
    End Sub

    ''' <summary>
    ''' True only for vehicle inspections, for callers with the management right and a supervisory
    ''' role who can see the employee. If the task names a supervisor, that user must be the caller.
    ''' With none named, any qualifying supervisor counts.
    ''' </summary>
    Public Shared Function IsInspector(s As UserSession, r As DataRow) As Boolean
        Return CStr(r("Category")) = "Vehicle inspection" AndAlso CanManage(s) AndAlso {"Supervisor", "Command", "Administrator"}.Contains(s.Role) AndAlso
            Access.CanSeeEmployee(s, CLng(r("EmployeeId")), If(r.IsNull("SupervisorEmployeeId"), CType(Nothing, Long?), CLng(r("SupervisorEmployeeId"))), CStr(r("Division"))) AndAlso
            (r.IsNull("AssignedSupervisorId") OrElse CLng(r("AssignedSupervisorId")) = s.Id)
    End Function

    ''' <summary>
    ''' For inspections, only the inspector edits the form, and still may while the task awaits
    ''' review. For other tasks, only the assigned employee edits it, and only while Assigned or In
    ''' progress.
    ''' </summary>
    Public Shared Function CanEditForm(s As UserSession, r As DataRow) As Boolean
        If CStr(r("Category")) = "Vehicle inspection" Then Return IsInspector(s, r) AndAlso {"Assigned", "In progress", "Awaiting review"}.Contains(CStr(r("Status")))
        Return {"Assigned", "In progress"}.Contains(CStr(r("Status"))) AndAlso s.EmployeeId IsNot Nothing AndAlso s.EmployeeId.Value = CLng(r("EmployeeId"))
    End Function

    ''' <summary>
    ''' Writes the task activity row that History reads, and an audit entry whose event name is the
    ''' action with an "Operations" prefix. Example: "Start" becomes "OperationsStart".
    ''' </summary>
    Private Shared Sub Log(c As SqliteConnection, s As UserSession, id As Long, action As String, note As String)
        Database.Execute(c, "INSERT INTO OperationsActivity(TaskId,ActorId,Action,Note,OccurredUtc) VALUES(@i,@u,@a,@n,@t)", "@i", id, "@u", s.Id, "@a", action, "@n", note, "@t", Database.NowUtc())
        Database.Audit(c, s.Id, "Operations" & action, "OperationsTask", id.ToString(Globalization.CultureInfo.InvariantCulture), "Operational assignment " & action, "", "")
    End Sub

    ''' <summary>
    ''' Creates a task in one transaction. It checks the employee and supervisor, inserts the task,
    ''' optionally attaches a form version, captures the requester signature, logs the creation and
    ''' notifies the employee and supervisor. Any failure rolls all of it back. Returns the new task
    ''' Id.
    ''' </summary>
    Public Shared Function Create(s As UserSession, employeeId As Long, category As String, title As String, instructions As String, due As Date, priority As String, Optional formVersion As Long = 0, Optional supervisorId As Long = 0) As Long
        If Not CanManage(s) Then Throw New UnauthorizedAccessException()
        title = title.Trim() : instructions = instructions.Trim()
        If Not Categories.Contains(category) OrElse Not Priorities.Contains(priority) OrElse title.Length = 0 OrElse title.Length > 160 OrElse instructions.Length > 4000 Then Throw New ArgumentException("Enter valid assignment details.")
        Using scope = Database.OpenScope() : With scope
                Demand(.Connection, s)
                Database.Execute(.Connection, "BEGIN IMMEDIATE")
                Try
                    Dim employee = Database.Table(.Connection, "SELECT Id EmployeeId,SupervisorEmployeeId,Division,Active FROM Employees WHERE Id=@e", "@e", employeeId)
                    ' The employee must exist, be active and lie within the caller's scope.
                    ' Otherwise the call fails before anything is written.
                    If employee.Rows.Count <> 1 OrElse CInt(employee.Rows(0)("Active")) <> 1 OrElse Not Visible(s, employee.Rows(0)) Then Throw New UnauthorizedAccessException()
                    ValidateSupervisor(.Connection, employee.Rows(0), supervisorId, category)
                    Database.Execute(.Connection, "INSERT INTO OperationsTasks(EmployeeId,Category,Title,Instructions,DueDate,Priority,CreatedBy,CreatedUtc,UpdatedUtc) VALUES(@e,@c,@t,@n,@d,@p,@u,@now,@now)", "@e", employeeId, "@c", category, "@t", title, "@n", instructions, "@d", Database.Iso(due), "@p", priority, "@u", s.Id, "@now", Database.NowUtc())
                    Dim id = CLng(Database.Scalar(.Connection, "SELECT last_insert_rowid()"))
                    ' The supervisor is set in a separate UPDATE after the insert, so tasks
                    ' without a supervisor keep AssignedSupervisorId NULL.
                    If supervisorId <> 0 Then Database.Execute(.Connection, "UPDATE OperationsTasks SET AssignedSupervisorId=@s WHERE Id=@i", "@s", supervisorId, "@i", id)
                    If formVersion <> 0 Then
                        ' Only the latest version of an unarchived form whose version category
                        ' equals the task category can be attached. Example: passing version 1 of
                        ' a form that now has version 2 fails.
                        If CLng(Database.Scalar(.Connection, "SELECT COUNT(*) FROM OperationsFormVersions v JOIN OperationsForms f ON f.Id=v.FormId WHERE v.Id=@v AND f.Archived=0 AND v.Category=@c AND v.Version=(SELECT MAX(x.Version) FROM OperationsFormVersions x WHERE x.FormId=f.Id)", "@v", formVersion, "@c", category)) <> 1 Then Throw New InvalidOperationException("Select a current published form in this category.")
                        Database.Execute(.Connection, "INSERT INTO OperationsTaskForms(TaskId,VersionId) VALUES(@i,@v)", "@i", id, "@v", formVersion)
                    End If
                    SignatureStore.Capture(.Connection, s, "Operations", id, "Requester")
                    Log(.Connection, s, id, "Created", If(formVersion = 0, "", "Published form version ID: " & formVersion.ToString(Globalization.CultureInfo.InvariantCulture)) & If(supervisorId = 0, "", " | Supervisor account ID: " & supervisorId.ToString(Globalization.CultureInfo.InvariantCulture)))
                    ' The notification text branches on the category: inspections tell the
                    ' employee to present the vehicle, and other tasks describe the start, form
                    ' and submit steps.
                    CommunicationStore.NotifyEmployee(.Connection, employeeId, "Operations", "New operational assignment", "Assignment #" & id.ToString(Globalization.CultureInfo.InvariantCulture) & " | " & title & Chr(10) & "Category: " & category & " | Priority: " & priority & " | Due " & Database.Iso(due) & Chr(10) & "Instructions: " & If(instructions = "", "Open the assignment for details.", instructions) & Chr(10) & If(category = "Vehicle inspection", "Action: Present your vehicle to the assigned supervisor. The supervisor conducts and completes the inspection.", "Action: Open Operations Center, start the assignment, " & If(formVersion = 0, "complete the work", "complete the attached form and required fields") & ", and submit for review."))
                    ' Supervisor notices go straight to UserNotifications, addressed to the user
                    ' account, while the employee notice goes through CommunicationStore.
                    If supervisorId <> 0 Then Database.Execute(.Connection, "INSERT INTO UserNotifications(UserId,Kind,Title,Body,CreatedUtc) VALUES(@u,'Operations','Supervisor assignment',@b,@n)", "@u", supervisorId, "@b", title & " | Assignment #" & id.ToString() & " | Due " & Database.Iso(due), "@n", Database.NowUtc())
                    Database.Execute(.Connection, "COMMIT")
                    Return id
                Catch
                    Database.Execute(.Connection, "ROLLBACK") : Throw
                End Try
            End With
        End Using
    End Function

    ''' <summary>
    ''' Builds one row per active employee in the caller's scope for an inclusive date range. It
    ''' needs both the management and ViewAllTime rights. Helper columns are removed before the
    ''' table is returned.
    ''' </summary>
    Public Shared Function Readiness(s As UserSession, first As Date, last As Date) As DataTable
        If Not CanManage(s) OrElse Not Access.Can(s, "ViewAllTime") Then Throw New UnauthorizedAccessException()
        ' Both dates are compared without their time of day, so the range is inclusive. A
        ' difference of 90 days covers 91 calendar days. Example: first day 1 and last day 91
        ' pass, while last day 92 is rejected.
        If last.Date < first.Date OrElse (last.Date - first.Date).TotalDays > 90 Then Throw New ArgumentException("Select up to 91 calendar days.")
        Using scope = Database.OpenScope() : Demand(scope.Connection, s)
            ' Shift hours clip each overlapping shift to [first 00:00, day after last 00:00) and
            ' sum the hours. A shift from 22:00 on the last day to 06:00 the next day adds 2. Open
            ' and overdue counts ignore the range. Timesheet status comes from the pay period
            ' containing the first date.
            Dim table = Database.Table(scope.Connection, "SELECT e.Id EmployeeId,e.DSN,e.FirstName||' '||e.LastName Employee,e.Division,e.SupervisorEmployeeId,e.Active,ROUND(COALESCE((SELECT SUM((julianday(min(p.EndAt,@finish))-julianday(max(p.StartAt,@begin)))*24) FROM WorkforcePublishedShifts p WHERE p.EmployeeId=e.Id AND p.StartAt<@finish AND p.EndAt>@begin),0),2) AS [Published shift hours],(SELECT COUNT(*) FROM OperationsTasks t WHERE t.EmployeeId=e.Id AND t.Status NOT IN ('Completed','Cancelled')) AS [Open assignments],(SELECT COUNT(*) FROM OperationsTasks t WHERE t.EmployeeId=e.Id AND t.Status NOT IN ('Completed','Cancelled') AND t.DueDate<@today) AS [Overdue assignments],CASE WHEN @leave=1 THEN (SELECT COUNT(*) FROM WorkforceLeaveRequests q WHERE q.EmployeeId=e.Id AND q.Status='Pending' AND q.StartDate<=@last AND q.EndDate>=@first) ELSE NULL END AS [Pending leave],COALESCE((SELECT CASE WHEN t.ApprovedThrough>=p.EndDate OR t.Status='PayrollApproved' THEN 'Finalized' WHEN t.ApprovedThrough<>'' THEN 'Partially approved' ELSE t.Status END FROM PayPeriods p JOIN Timesheets t ON t.PeriodId=p.Id WHERE t.EmployeeId=e.Id AND p.StartDate<=@first AND p.EndDate>=@first ORDER BY p.StartDate DESC LIMIT 1),'Not started') AS [Timesheet at start date] FROM Employees e WHERE e.Active=1 ORDER BY e.Division,e.LastName,e.FirstName", "@begin", Database.Iso(first) & "T00:00", "@finish", Database.Iso(last.AddDays(1)) & "T00:00", "@first", Database.Iso(first), "@last", Database.Iso(last), "@today", Database.Iso(Date.Today), "@leave", If(Access.Can(s, "LeaveReview"), 1, 0))
            Dim result = table.Clone()
            For Each row As DataRow In table.Rows
                If Visible(s, row) Then result.ImportRow(row)
            Next
            ' EmployeeId, SupervisorEmployeeId and Active are needed only for the Visible check,
            ' so they are dropped after filtering.
            For Each hidden In {"EmployeeId", "SupervisorEmployeeId", "Active"} : result.Columns.Remove(hidden) : Next
            ' The query returns NULL for pending leave without LeaveReview, and the column is
            ' removed too, so the caller never sees it.
            If Not Access.Can(s, "LeaveReview") Then result.Columns.Remove("Pending leave")
            Return result
        End Using
    End Function


    ''' <summary>
    ''' Changes only the deadline and priority of an open task, and requires a reason. It refuses a
    ''' call that changes neither, bumps the revision, resets signatures to a fresh requester
    ''' signature, logs the old and new values and notifies the employee.
    ''' </summary>
    Public Shared Sub Revise(s As UserSession, id As Long, expectedRevision As Integer, due As Date, priority As String, note As String)
        If Not CanManage(s) Then Throw New UnauthorizedAccessException()
        note = note.Trim()
        If Not Priorities.Contains(priority) OrElse note.Length = 0 OrElse note.Length > 4000 Then Throw New ArgumentException("Select a priority and enter a reason.")
        Using scope = Database.OpenScope() : With scope
                Demand(.Connection, s)
                Database.Execute(.Connection, "BEGIN IMMEDIATE")
                Try
                    Dim row = TaskRow(.Connection, s, id)
                    If CInt(row("Revision")) <> expectedRevision Then Throw New InvalidOperationException("Assignment changed. Refresh and try again.")
                    If {"Completed", "Cancelled"}.Contains(CStr(row("Status"))) Then Throw New InvalidOperationException("Reopen the assignment before changing its deadline.")
                    Dim before = CStr(row("DueDate")) & " | " & CStr(row("Priority")), after = Database.Iso(due) & " | " & priority
                    ' The comparison joins the stored DueDate text to the priority. Example: "D |
                    ' Normal" against "D | High" differs and proceeds, while identical values
                    ' throw.
                    If before = after Then Throw New ArgumentException("No deadline or priority changes.")
                    ' Revision=@r in the WHERE repeats the optimistic check inside the write, on
                    ' top of the check on the row read above.
                    Database.Execute(.Connection, "UPDATE OperationsTasks SET DueDate=@d,Priority=@p,Revision=Revision+1,UpdatedUtc=@n WHERE Id=@i AND Revision=@r", "@d", Database.Iso(due), "@p", priority, "@n", Database.NowUtc(), "@i", id, "@r", expectedRevision)
                    SignatureStore.Clear(.Connection, "Operations", id, "")
                    SignatureStore.Capture(.Connection, s, "Operations", id, "Requester")
                    Log(.Connection, s, id, "Revised", before & " → " & after & Chr(13) & Chr(10) & note)
                    CommunicationStore.NotifyEmployee(.Connection, CLng(row("EmployeeId")), "Operations", "Assignment deadline or priority changed", "Assignment #" & id.ToString(Globalization.CultureInfo.InvariantCulture) & Chr(10) & "Before: " & before & Chr(10) & "After: " & after)
                    Database.Execute(.Connection, "COMMIT")
                Catch
                    Database.Execute(.Connection, "ROLLBACK") : Throw
                End Try
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Rewrites the employee, supervisor, title, instructions, due date and priority of an open
    ''' task in one step, and requires a reason. A change of employee is limited further, as checked
    ''' below.
    ''' </summary>
    Public Shared Sub EditAssignment(s As UserSession, id As Long, expectedRevision As Integer, employeeId As Long, supervisorId As Long, title As String, instructions As String, due As Date, priority As String, reason As String)
        If Not CanManage(s) Then Throw New UnauthorizedAccessException()
        title = title.Trim() : instructions = instructions.Trim() : reason = reason.Trim()
        If title.Length = 0 OrElse title.Length > 160 OrElse instructions.Length > 4000 OrElse reason.Length = 0 OrElse reason.Length > 4000 OrElse Not Priorities.Contains(priority) Then Throw New ArgumentException("Enter valid assignment details and a reason for the change.")
        Using scope = Database.OpenScope() : With scope
                Demand(.Connection, s)
                Database.Execute(.Connection, "BEGIN IMMEDIATE")
                Try
                    Dim row = TaskRow(.Connection, s, id)
                    If CInt(row("Revision")) <> expectedRevision Then Throw New InvalidOperationException("Assignment changed. Refresh and try again.")
                    If {"Completed", "Cancelled"}.Contains(CStr(row("Status"))) Then Throw New InvalidOperationException("Reopen the assignment before editing.")
                    Dim employee = Database.Table(.Connection, "SELECT Id EmployeeId,SupervisorEmployeeId,Division,Active FROM Employees WHERE Id=@e", "@e", employeeId)
                    If employee.Rows.Count <> 1 OrElse CInt(employee.Rows(0)("Active")) <> 1 OrElse Not Visible(s, employee.Rows(0)) Then Throw New UnauthorizedAccessException("Employee is outside your scope.")
                    ' Transfer to another employee is allowed only while the task is Assigned,
                    ' holds no form answers and has no work activity such as Start, a draft save,
                    ' an asset issue, a submission or a completion. "Add note" entries do not
                    ' block a transfer.
                    If employeeId <> CLng(row("EmployeeId")) AndAlso (CStr(row("Status")) <> "Assigned" OrElse CLng(Database.Scalar(.Connection, "SELECT COUNT(*) FROM OperationsFormAnswers WHERE TaskId=@i", "@i", id)) > 0 OrElse CLng(Database.Scalar(.Connection, "SELECT COUNT(*) FROM OperationsActivity WHERE TaskId=@i AND Action IN ('Start','Form draft saved','Asset issued','Submit for review','Complete','Complete inspection')", "@i", id)) > 0) Then Throw New InvalidOperationException("An assignment with work history or form answers cannot be transferred to another employee. Create a new assignment instead.")
                    ValidateSupervisor(.Connection, employee.Rows(0), supervisorId, CStr(row("Category")))
                    ' Before shows display names, while after shows raw Ids, because the new
                    ' employee and supervisor names are not looked up.
                    Dim before = "Employee " & CStr(row("Employee")) & " | Supervisor " & CStr(row("AssignedSupervisor")) & " | " & CStr(row("Title")) & " | " & CStr(row("DueDate")) & " | " & CStr(row("Priority")) & Chr(10) & CStr(row("Instructions"))
                    Dim after = "Employee ID " & employeeId.ToString() & " | Supervisor account ID " & supervisorId.ToString() & " | " & title & " | " & Database.Iso(due) & " | " & priority & Chr(10) & instructions
                    ' Passing 0 for the supervisor clears AssignedSupervisorId to NULL, which
                    ' IsInspector reads as "any qualifying supervisor".
                    Database.Execute(.Connection, "UPDATE OperationsTasks SET EmployeeId=@e,AssignedSupervisorId=@s,Title=@t,Instructions=@n,DueDate=@d,Priority=@p,Revision=Revision+1,UpdatedUtc=@now WHERE Id=@i AND Revision=@r", "@e", employeeId, "@s", If(supervisorId = 0, DBNull.Value, CObj(supervisorId)), "@t", title, "@n", instructions, "@d", Database.Iso(due), "@p", priority, "@now", Database.NowUtc(), "@i", id, "@r", expectedRevision)
                    SignatureStore.Clear(.Connection, "Operations", id, "")
                    SignatureStore.Capture(.Connection, s, "Operations", id, "Requester")
                    Log(.Connection, s, id, "Assignment edited", before & Chr(10) & "→ " & after & Chr(10) & "Reason: " & reason)
                    CommunicationStore.NotifyEmployee(.Connection, employeeId, "Operations", "Assignment details updated", title & " | Assignment #" & id.ToString() & " | Due " & Database.Iso(due))
                    ' On a transfer, the previous employee also gets a notice. The new employee
                    ' gets the general update from the line above.
                    If employeeId <> CLng(row("EmployeeId")) Then CommunicationStore.NotifyEmployee(.Connection, CLng(row("EmployeeId")), "Operations", "Assignment transferred", "Assignment #" & id.ToString() & " was reassigned.")
                    If supervisorId <> 0 Then Database.Execute(.Connection, "INSERT INTO UserNotifications(UserId,Kind,Title,Body,CreatedUtc) VALUES(@u,'Operations','Supervisor assignment updated',@b,@n)", "@u", supervisorId, "@b", title & " | Assignment #" & id.ToString(), "@n", Database.NowUtc())
                    Database.Execute(.Connection, "COMMIT")
                Catch
                    Database.Execute(.Connection, "ROLLBACK") : Throw
                End Try
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Returns the activity log newest first. TaskRow runs first only so that out-of-scope tasks
    ''' throw.
    ''' </summary>
    Public Shared Function History(s As UserSession, id As Long) As DataTable
        Using scope = Database.OpenScope() : Demand(scope.Connection, s)
            TaskRow(scope.Connection, s, id)
            ' The inner join drops activity whose ActorId has no matching Users row.
            Return Database.Table(scope.Connection, "SELECT a.OccurredUtc AS TimeUtc,COALESCE(NULLIF(u.DisplayName,''),u.Username) AS Actor,a.Action,a.Note FROM OperationsActivity a JOIN Users u ON u.Id=a.ActorId WHERE a.TaskId=@i ORDER BY a.Id DESC", "@i", id)
        End Using
    End Function

    ''' <summary>
    ''' Lists the actions the caller may take on a task in its current state, and Change uses it as
    ''' the authority for transitions. "Add note" is always offered. Employees start and submit
    ''' their own ordinary tasks, and the inspector starts and completes inspections. Managers
    ''' complete or return reviewed ordinary tasks, cancel open ones and reopen closed ones.
    ''' </summary>
    Public Shared Function Actions(s As UserSession, r As DataRow) As String()
        Dim values As New List(Of String) From {"Add note"}, status = CStr(r("Status"))
        Dim own = s.EmployeeId IsNot Nothing AndAlso s.EmployeeId.Value = CLng(r("EmployeeId")), inspection = CStr(r("Category")) = "Vehicle inspection"
        If inspection Then
            If IsInspector(s, r) AndAlso {"Assigned", "In progress"}.Contains(status) Then
                If status = "Assigned" Then values.Add("Start")
                values.Add("Complete inspection")
            End If
            ' Inspectors can also finish an inspection that is awaiting review.
            If IsInspector(s, r) AndAlso status = "Awaiting review" Then values.Add("Complete inspection")
        Else
            If own AndAlso status = "Assigned" Then values.Add("Start")
            If own Then If status = "Assigned" OrElse status = "In progress" Then values.Add("Submit for review")
        End If
        If CanManage(s) Then
            If status = "Awaiting review" Then
                ' Inspections in review cannot take the plain "Complete"; only the inspector's
                ' "Complete inspection" closes them.
                If Not inspection Then values.Add("Complete")
                values.Add("Return for work")
            End If
            If status <> "Completed" AndAlso status <> "Cancelled" Then values.Add("Cancel")
            If status = "Completed" OrElse status = "Cancelled" Then values.Add("Reopen")
        End If
        Return values.ToArray()
    End Function

    ''' <summary>
    ''' Applies one action, re-checking it against Actions on the freshly read row inside the
    ''' transaction. It validates or writes form answers where the action needs them, sets the new
    ''' status, bumps the revision, updates signatures, logs the action and notifies the other
    ''' people involved.
    ''' </summary>
    Public Shared Sub Change(s As UserSession, id As Long, expectedRevision As Integer, action As String, note As String, Optional answers As Dictionary(Of String, String) = Nothing)
        note = note.Trim()
        ' Start and Complete may have an empty note. Every other action needs one, and no note may
        ' exceed 4000 characters.
        If note.Length > 4000 OrElse ({"Add note", "Submit for review", "Return for work", "Cancel", "Reopen", "Complete inspection"}.Contains(action) AndAlso note = "") Then Throw New ArgumentException("A note is required for this action (maximum 4,000 characters).")
        Using scope = Database.OpenScope() : With scope
                Demand(.Connection, s)
                Database.Execute(.Connection, "BEGIN IMMEDIATE")
                Try
                    Dim row = TaskRow(.Connection, s, id)
                    If CInt(row("Revision")) <> expectedRevision Then Throw New InvalidOperationException("This assignment changed. Refresh and try again.")
                    If Not Actions(s, row).Contains(action) Then Throw New UnauthorizedAccessException("This action is not available.")
                    ' Submitting saves the employee's answers and requires every required field.
                    ' Complete passes Nothing, so the reviewer only confirms the stored answers.
                    If action = "Submit for review" Then WriteFormAnswers(.Connection, id, answers, True)
                    If action = "Complete" Then WriteFormAnswers(.Connection, id, Nothing, True)
                    ' Answers are written only if the caller may still edit the form. Otherwise
                    ' the stored answers are validated unchanged.
                    If action = "Complete inspection" Then WriteFormAnswers(.Connection, id, If(CanEditForm(s, row), answers, Nothing), True)
                    Dim status = CStr(row("Status"))
                    Select Case action
                        ' Transitions: Start and Return for work go to In progress, and Submit
                        ' goes to Awaiting review. Complete and Complete inspection go to
                        ' Completed, Cancel to Cancelled, and Reopen to Assigned. "Add note" keeps
                        ' the status but still bumps the revision.
                        Case "Start", "Return for work" : status = "In progress"
                        Case "Submit for review" : status = "Awaiting review"
                        Case "Complete", "Complete inspection" : status = "Completed"
                        Case "Cancel" : status = "Cancelled"
                        Case "Reopen" : status = "Assigned"
                    End Select
                    Database.Execute(.Connection, "UPDATE OperationsTasks SET Status=@s,Revision=Revision+1,UpdatedUtc=@n WHERE Id=@i AND Revision=@r", "@s", status, "@n", Database.NowUtc(), "@i", id, "@r", expectedRevision)
                    Select Case action
                        Case "Submit for review" : SignatureStore.Capture(.Connection, s, "Operations", id, "Submitter")
                        Case "Complete", "Complete inspection" : SignatureStore.Capture(.Connection, s, "Operations", id, "Reviewer")
                        ' Returning, reopening or cancelling clears the submitter and reviewer
                        ' signatures, so the task must be signed again after the next submission
                        ' or completion.
                        Case "Return for work", "Reopen", "Cancel" : SignatureStore.Clear(.Connection, "Operations", id, "Submitter") : SignatureStore.Clear(.Connection, "Operations", id, "Reviewer")
                    End Select
                    Log(.Connection, s, id, action, note)
                    ' The notification body includes the return note, so the employee sees the
                    ' feedback without opening History.
                    Dim preview = "Assignment #" & id.ToString(Globalization.CultureInfo.InvariantCulture) & " | " & CStr(row("Title")) & " | " & status & Chr(10) & "Due: " & CStr(row("DueDate")) & Chr(10) & If(action = "Return for work", "Action: Review the feedback and resubmit. " & note, If(action = "Submit for review", "Action: Review the submitted assignment.", "Open Operations Center to view details."))
                    ' Recipients are active users who created the task, are linked to the task's
                    ' employee, or are its assigned supervisor, excluding the actor. -1 is sent
                    ' when no supervisor is assigned.
                    Database.Execute(.Connection, "INSERT INTO UserNotifications(UserId,Kind,Title,Body,CreatedUtc) SELECT Id,'Operations','Assignment updated',@b,@n FROM Users WHERE Active=1 AND Id<>@actor AND (Id=@creator OR EmployeeId=@emp OR Id=@supervisor)", "@supervisor", If(row.IsNull("AssignedSupervisorId"), -1L, CLng(row("AssignedSupervisorId"))), "@b", preview, "@n", Database.NowUtc(), "@actor", s.Id, "@creator", CLng(row("CreatedBy")), "@emp", CLng(row("EmployeeId")))
                    Database.Execute(.Connection, "COMMIT")
                Catch
                    Database.Execute(.Connection, "ROLLBACK") : Throw
                End Try
            End With
        End Using
    End Sub
End Class
