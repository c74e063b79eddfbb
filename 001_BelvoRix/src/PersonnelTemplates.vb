Imports Microsoft.Data.Sqlite
Friend NotInheritable Class PersonnelTemplates
    ''' <summary>
    ''' Runs before any other work in every public method, so each call first passes all four gates:
    ''' the session may use personnel files, is still current in the store, and the PersonnelRecords
    ''' feature is on. Only after those cheap checks pass does it assert that the session may reach
    ''' employee emp; any failure ends the call before data is read or written.
    ''' </summary>
    Private Shared Sub Demand(c As SqliteConnection, s As UserSession, emp As Long)
        If Not PersonnelFiles.Allowed(s) OrElse
           Not StoreAuth.SessionIsCurrent(c, s) OrElse
           Not FeatureSettings.Enabled(c, s, "PersonnelRecords") Then Throw New UnauthorizedAccessException()
        StoreTime.AssertEmployeeAccess(c, s, emp)
    End Sub
    ''' <summary>
    ''' Returns the live fields that apply to one employee, each with its layout columns. The LEFT
    ''' JOIN keeps fields that have no layout row; their layout columns come back as DBNull.
    ''' Employee scope compares text, because writers store the id in invariant form (42 becomes
    ''' '42'). Position scope matches the employee's Title without regard to case. Account role
    ''' scope needs an active user linked to the employee with exactly that role. Ordering by
    ''' FormName, then CreatedUtc, then Id keeps fields of one form together in a stable order.
    ''' </summary>
    Public Shared Function List(s As UserSession, emp As Long) As DataTable
        Using sc = Database.OpenScope()
            Dim c As SqliteConnection = sc.Connection : Demand(c, s, emp)
            Return Database.Table(c, "SELECT t.Id,t.FormName,t.Label,t.FieldKind,t.Choices,t.ScopeKind,t.ScopeValue," &
                                  "l.LayoutX,l.LayoutY,l.LayoutWidth,l.LayoutHeight,l.IsRequired,l.Placeholder,l.HelpText " &
                                  "FROM PersonnelFieldTemplates t LEFT JOIN PersonnelFieldLayouts l ON l.FieldId=t.Id WHERE Archived=0 " &
                                  "AND (ScopeKind='All' OR (ScopeKind='Employee' AND ScopeValue=CAST(@e AS TEXT)) " &
                                  "OR (ScopeKind='Position' AND ScopeValue=(SELECT Title FROM Employees WHERE Id=@e) COLLATE NOCASE) " &
                                  "OR (ScopeKind='Account role' AND EXISTS(SELECT 1 FROM Users WHERE EmployeeId=@e AND Active=1 AND Role=ScopeValue))) " &
                                  "ORDER BY FormName,CreatedUtc,Id", "@e", emp)
        End Using
    End Function
    Public Shared Sub Publish(s As UserSession, emp As Long, oldName As String, formName As String, scopeKind As String,
        scopeValue As String, fields As DataTable, removedIds As IEnumerable(Of String))
        Using sc = Database.OpenScope()
            Dim c As SqliteConnection = sc.Connection : Demand(c, s, emp)
            ' Publishing needs both the Administrator role and the EditHR right, which is stricter
            ' than Demand alone.
            If s.Role <> "Administrator" OrElse Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException()
            formName = formName.Trim()
            If formName = "" OrElse formName.Length > 80 OrElse fields.Rows.Count = 0 OrElse fields.Rows.Count > 100 Then
                Throw New ArgumentException("Enter a form name and 1 to 100 fields.")
            End If
            If Not {"Employee", "Position", "Account role", "All"}.Contains(scopeKind) Then Throw New ArgumentException("Select a scope.")
            ' Scope values are normalized here, so one form is always identified by the same
            ' (ScopeKind, ScopeValue) pair that List and the later updates match on. For Employee
            ' and All, whatever value the caller sent is discarded.
            If scopeKind = "Employee" Then scopeValue = emp.ToString(Globalization.CultureInfo.InvariantCulture)
            If scopeKind = "All" Then scopeValue = ""
            If scopeKind = "Position" AndAlso CLng(Database.Scalar(c, "SELECT COUNT(*) FROM Employees WHERE Title=@t COLLATE NOCASE", "@t", scopeValue)) = 0 Then
                Throw New ArgumentException("Choose an existing job position.")
            End If
            If scopeKind = "Account role" AndAlso Not RolePolicies.RoleNames.Contains(scopeValue) Then
                Throw New ArgumentException("Choose a valid account role.")
            End If
            ' Collects the boxes already accepted, so each field is checked against every earlier
            ' one; with at most 100 fields this is at most 4950 comparisons.
            Dim occupied As New List(Of Rectangle)()
            For Each r As DataRow In fields.Rows
                Dim box As New Rectangle(CInt(r("LayoutX")), CInt(r("LayoutY")), CInt(r("LayoutWidth")), CInt(r("LayoutHeight")))
                ' Multiline fields need a taller minimum box: 112 instead of 88.
                Dim minHeight = If(CStr(r("FieldKind")) = "Multiline", 112, 88)
                ' The sums are taken in Long, so a huge X or Y cannot overflow Int32 and slip past
                ' the right-edge or bottom limit. For example, X=1700 with Width=160 gives 1860,
                ' which is over 1800 and is rejected.
                If box.X < 0 OrElse box.Y < 0 OrElse box.Width < 160 OrElse box.Width > 1600 OrElse
                   box.Height < minHeight OrElse box.Height > 600 OrElse
                   CLng(box.X) + CLng(box.Width) > 1800L OrElse CLng(box.Y) + CLng(box.Height) > 60000L Then
                    Throw New ArgumentException("A field is outside the permitted canvas dimensions.")
                End If
                ' IntersectsWith uses strict comparisons, so boxes that only share an edge are
                ' allowed. A field at Y=0 with Height=88 may sit directly above one at Y=88.
                If occupied.Any(Function(b) b.IntersectsWith(box)) Then Throw New ArgumentException("Fields overlap. Move or resize them before publishing.")
                occupied.Add(box)
                If CStr(r("Placeholder")).Length > 200 OrElse CStr(r("HelpText")).Length > 300 Then
                    Throw New ArgumentException("Placeholder and help text are limited to 200 and 300 characters.")
                End If
                If CInt(r("IsRequired")) <> 0 AndAlso CInt(r("IsRequired")) <> 1 Then Throw New ArgumentException("Invalid required setting.")
            Next
            ' BEGIN IMMEDIATE takes the write lock before the consistency check, so no other
            ' writer can change the form between that check and the updates below.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' An empty oldName means a brand-new form, so there are no existing rows to
                ' reconcile.
                If oldName <> "" Then
                    ' The editor's view of the form is the ids it still shows plus the ids it
                    ' removed. That set must equal exactly the live rows stored under the old
                    ' name. Any added, archived or missing row makes the sets differ, and the
                    ' publish is refused. The lookup uses the submitted scope, so an editor that
                    ' holds ids none of which are live under that scope also fails.
                    Dim expected = (From r As DataRow In fields.Rows Select Convert.ToString(r("Id"))).Where(Function(v) v <> "").ToHashSet(StringComparer.Ordinal)
                    expected.UnionWith(removedIds)
                    Dim actual = (From r As DataRow In Database.Table(c, "SELECT Id FROM PersonnelFieldTemplates WHERE FormName=@old AND ScopeKind=@s AND ScopeValue=@v AND Archived=0",
                        "@old", oldName, "@s", scopeKind, "@v", scopeValue).Rows Select CStr(r("Id"))).ToHashSet(StringComparer.Ordinal)
                    If Not expected.SetEquals(actual) Then Throw New InvalidOperationException("The form changed. Reopen the editor.")
                End If
                ' Distinct keeps a repeated id from being archived twice; the second attempt would
                ' affect 0 rows and abort the publish. Each archive must hit exactly one live row
                ' of this form.
                For Each id In removedIds.Distinct()
                    If Database.Execute(c, "UPDATE PersonnelFieldTemplates SET Archived=1 WHERE Id=@i AND FormName=@old AND ScopeKind=@s AND ScopeValue=@v AND Archived=0",
                        "@i", id, "@old", oldName, "@s", scopeKind, "@v", scopeValue) <> 1 Then Throw New InvalidOperationException("The form changed. Reopen the editor.")
                Next
                ' The name clash check runs only for a real rename. A change of case alone, such
                ' as Onboarding to onboarding, skips it, because the comparison here and the
                ' NOCASE lookup both ignore case.
                If Not String.Equals(oldName, formName, StringComparison.OrdinalIgnoreCase) AndAlso
                   CLng(Database.Scalar(c, "SELECT COUNT(*) FROM PersonnelFieldTemplates WHERE FormName=@f COLLATE NOCASE AND ScopeKind=@s AND ScopeValue=@v AND Archived=0",
                    "@f", formName, "@s", scopeKind, "@v", scopeValue)) > 0 Then Throw New ArgumentException("A form with that name and scope already exists.")
                For Each r As DataRow In fields.Rows
                    ' Convert.ToString turns DBNull into an empty string, so rows without an Id
                    ' are treated as new fields.
                    Dim id = Convert.ToString(r("Id")), label = Convert.ToString(r("Label")).Trim()
                    Dim kind = Convert.ToString(r("FieldKind")), choices = Convert.ToString(r("Choices"))
                    ' Field content is validated inside the transaction, so a bad field rolls back
                    ' the archives and updates already made for earlier fields.
                    If label = "" OrElse label.Length > 100 OrElse Not {"Text", "Number", "Date", "Yes/No", "List", "Multiline"}.Contains(kind) OrElse choices.Length > 4000 Then
                        Throw New ArgumentException("Check the label, type and choices of each field.")
                    End If
                    ' The return value is discarded. An exception thrown by either call reaches
                    ' the Catch below and rolls back the whole publish.
                    If AssetStore.IsAssetField(kind, choices) Then AssetStore.FieldCategory(choices)
                    ' Choices are split on both CR and LF, empty entries are dropped, and each
                    ' value is trimmed before distinct values are counted. For example,
                    ' "A\r\nA\r\n B" yields A and B, which is enough. The comparison is
                    ' case-sensitive, so "A" and "a" count as two choices.
                    If kind = "List" AndAlso Not AssetStore.IsAssetField(kind, choices) AndAlso choices.Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Select(Function(v) v.Trim()).Where(Function(v) v <> "").Distinct().Count() < 2 Then
                        Throw New ArgumentException("List fields require at least two choices, one per line.")
                    End If
                    If id = "" Then
                        ' A new id is a GUID in "N" format: 32 hex digits without hyphens.
                        id = Guid.NewGuid().ToString("N")
                        ' Choices are stored only for List fields; every other kind stores an
                        ' empty string.
                        Database.Execute(c, "INSERT INTO PersonnelFieldTemplates(Id,FormName,Label,FieldKind,Choices,ScopeKind,ScopeValue,CreatedBy,CreatedUtc) VALUES(@i,@f,@l,@k,@ch,@s,@v,@u,@now)",
                            "@i", id, "@f", formName, "@l", label, "@k", kind, "@ch", If(kind = "List", choices, ""),
                            "@s", scopeKind, "@v", scopeValue, "@u", s.Id, "@now", Database.NowUtc())
                    Else
                        ' The update must hit exactly one live row of the old name and scope. If
                        ' it does not, the form changed elsewhere and everything is rolled back.
                        If Database.Execute(c, "UPDATE PersonnelFieldTemplates SET FormName=@f,Label=@l,FieldKind=@k,Choices=@ch WHERE Id=@i AND FormName=@old AND ScopeKind=@s AND ScopeValue=@v AND Archived=0",
                           "@f", formName, "@l", label, "@k", kind, "@ch", If(kind = "List", choices, ""),
                           "@i", id, "@old", oldName, "@s", scopeKind, "@v", scopeValue) <> 1 Then Throw New InvalidOperationException("The form changed. Reopen the editor.")
                    End If
                    ' This upsert keeps one layout row per field. It inserts a row for new fields
                    ' and overwrites all layout columns for existing ones, using the raw values
                    ' from the editor row.
                    Database.Execute(c, "INSERT INTO PersonnelFieldLayouts(FieldId,LayoutX,LayoutY,LayoutWidth,LayoutHeight,IsRequired,Placeholder,HelpText) VALUES(@i,@x,@y,@w,@h,@r,@p,@help) " &
                                     "ON CONFLICT(FieldId) DO UPDATE SET LayoutX=excluded.LayoutX,LayoutY=excluded.LayoutY,LayoutWidth=excluded.LayoutWidth," &
                                     "LayoutHeight=excluded.LayoutHeight,IsRequired=excluded.IsRequired,Placeholder=excluded.Placeholder,HelpText=excluded.HelpText",
                                     "@i", id, "@x", r("LayoutX"), "@y", r("LayoutY"), "@w", r("LayoutWidth"), "@h", r("LayoutHeight"),
                                     "@r", r("IsRequired"), "@p", r("Placeholder"), "@help", r("HelpText"))
                Next
                ' The audit entry is written inside the same transaction, so it commits or rolls
                ' back together with the changes it records.
                Database.Audit(c, s.Id, "PublishPersonnelForm", "PersonnelTemplate", formName, "Published form definition; scope " & scopeKind, "", "")
                Database.Execute(c, "COMMIT")
            Catch
                ' Any failure, including validation errors, rolls back every change, and the
                ' original exception is then rethrown to the caller.
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Adds a single field as its own template row, with no layout row. It applies the same scope
    ''' normalization and choice rules as Publish.
    ''' </summary>
    Public Shared Sub Create(s As UserSession, emp As Long, formName As String, label As String, kind As String, choices As String,
        scopeKind As String, scopeValue As String)
        Using sc = Database.OpenScope()
            Dim c As SqliteConnection = sc.Connection : Demand(c, s, emp)
            If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException("Only administrators can create field templates.")
            formName = formName.Trim() : label = label.Trim()
            If formName.Length = 0 OrElse formName.Length > 80 OrElse label.Length = 0 OrElse label.Length > 100 Then Throw New ArgumentException("Enter a form name and field label (80 / 100 characters maximum).")
            If Not {"Text", "Number", "Date", "Yes/No", "List", "Multiline"}.Contains(kind) Then Throw New ArgumentException("Select a field type.")
            If Not {"Employee", "Position", "Account role", "All"}.Contains(scopeKind) Then Throw New ArgumentException("Select an assignment scope.")
            If scopeKind = "Employee" Then scopeValue = emp.ToString(Globalization.CultureInfo.InvariantCulture)
            If scopeKind = "All" Then scopeValue = ""
            If scopeKind = "Position" Then
                ' Position scope must name a job title that at least one employee holds, compared
                ' without regard to case; a blank value is refused before the lookup.
                If scopeValue.Trim() = "" OrElse CLng(Database.Scalar(c, "SELECT COUNT(*) FROM Employees WHERE Title=@t COLLATE NOCASE", "@t", scopeValue)) = 0 Then
                    Throw New ArgumentException("Choose an existing position.")
                End If
            End If
            If scopeKind = "Account role" AndAlso Not RolePolicies.RoleNames.Contains(scopeValue) Then
                Throw New ArgumentException("Choose an account role.")
            End If
            If kind = "List" Then
                Dim values = choices.Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries).
                    Select(Function(v) v.Trim()).Where(Function(v) v <> "").Distinct()
                If values.Count() < 2 Then Throw New ArgumentException("Enter at least two list choices, one per line.")
            End If
            ' The length limit applies to every field kind, even though only List fields keep
            ' their choices.
            If choices.Length > 4000 Then Throw New ArgumentException("List choices are too long.")
            Dim id = Guid.NewGuid().ToString("N")
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Database.Execute(c, "INSERT INTO PersonnelFieldTemplates(Id,FormName,Label,FieldKind,Choices,ScopeKind,ScopeValue,CreatedBy,CreatedUtc) VALUES(@i,@f,@l,@k,@ch,@s,@v,@u,@now)",
                    "@i", id, "@f", formName, "@l", label, "@k", kind, "@ch", If(kind = "List", choices, ""), "@s", scopeKind, "@v", scopeValue,
                    "@u", s.Id, "@now", Database.NowUtc())
                ' The audit target is the new field id, not the form name.
                Database.Audit(c, s.Id, "CreatePersonnelField", "PersonnelTemplate", id, "Created field template; scope " & scopeKind, "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Hides every live field of one form in one transaction. The stored answers stay in place, as
    ''' the audit text records. If no row matches, nothing changes, but the audit entry is still
    ''' committed.
    ''' </summary>
    Public Shared Sub DeleteForm(s As UserSession, emp As Long, name As String, kind As String, value As String)
        Using sc = Database.OpenScope()
            Dim c As SqliteConnection = sc.Connection : Demand(c, s, emp)
            If s.Role <> "Administrator" OrElse Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException()
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Database.Execute(c, "UPDATE PersonnelFieldTemplates SET Archived=1 WHERE FormName=@f AND ScopeKind=@k AND ScopeValue=@v AND Archived=0","@f",name,"@k",kind,"@v",value)
                Database.Audit(c, s.Id, "DeletePersonnelForm", "PersonnelTemplate", name, "Form removed; encrypted answers retained; scope " & kind, "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Hides one field by id alone, whatever form or scope it belongs to. An id that is already
    ''' archived or does not exist still commits and is audited.
    ''' </summary>
    Public Shared Sub Archive(s As UserSession, emp As Long, id As String)
        Using sc = Database.OpenScope()
            Dim c As SqliteConnection = sc.Connection : Demand(c, s, emp)
            If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Database.Execute(c, "UPDATE PersonnelFieldTemplates SET Archived=1 WHERE Id=@i", "@i", id)
                Database.Audit(c, s.Id, "ArchivePersonnelField", "PersonnelTemplate", id, "Template hidden; encrypted answers retained", "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
End Class
