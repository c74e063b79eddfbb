Public NotInheritable Class TemporarySquads
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Either planning permission or the EditHR right qualifies. The same check decides whether
    ''' Rows exposes drafts and whether Save is allowed.
    ''' </summary>
    Public Shared Function CanEdit(s As UserSession) As Boolean
        Return WorkforceStore.CanPlan(s) OrElse Access.Can(s, "EditHR")
    End Function

    ''' <summary>
    ''' The row must carry Id, SupervisorEmployeeId and Division, which Rows joins in from
    ''' Employees. A DBNull supervisor is passed to Access.CanSeeEmployee as Nothing.
    ''' </summary>
    Private Shared Function InScope(s As UserSession, r As DataRow) As Boolean
        Return Access.CanSeeEmployee(s, CLng(r("Id")), If(r.IsNull("SupervisorEmployeeId"), CType(Nothing, Long?), CLng(r("SupervisorEmployeeId"))), CStr(r("Division")))
    End Function

    ''' <summary>
    ''' Returns one period's rows for active employees the caller may see. Editors get every row.
    ''' Others get only rows with a published squad, with DraftSquad replaced by PublishedSquad and
    ''' Reason blanked. As a result, Pending returns 0 for them and Effective yields the published
    ''' value even when publishedOnly is False.
    ''' </summary>
    Public Shared Function Rows(s As UserSession, periodStart As Date) As DataTable
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            ' The period is matched by exact ISO string equality, so periodStart must equal a
            ' stored PeriodStart.
            Dim dbRows = Database.Table(c, "SELECT t.*,e.Id,e.SupervisorEmployeeId,e.Division FROM WorkforceTemporarySquads t JOIN Employees e ON e.Id=t.EmployeeId WHERE t.PeriodStart=@p AND e.Active=1", "@p", Database.Iso(periodStart))
            ' Clone copies only the schema; ImportRow then adds just the rows that pass the
            ' filter.
            Dim result = dbRows.Clone()
            For Each r As DataRow In dbRows.Rows
                If InScope(s, r) AndAlso (CanEdit(s) OrElse CStr(r("PublishedSquad")) <> "") Then result.ImportRow(r)
            Next
            If Not CanEdit(s) Then
                ' The overwrite only changes the in-memory result; nothing is written back.
                For Each r As DataRow In result.Rows : r("DraftSquad") = r("PublishedSquad") : r("Reason") = "" : Next
            End If
            Return result
        End Using
    End Function

    ''' <summary>
    ''' An empty squad means "use the permanent group", the same meaning Save gives by storing "".
    ''' With no row, or DraftSquad "" and publishedOnly False, the result is
    ''' SquadLabels.GroupFor(person); with DraftSquad "B" it is "B".
    ''' </summary>
    Public Shared Function Effective(person As DataRow, assignments As DataTable, publishedOnly As Boolean) As String
        Dim fallback = SquadLabels.GroupFor(person)
        ' Only the first matching row is used, so assignments should hold a single period, as Rows
        ' returns.
        Dim row = assignments.AsEnumerable().FirstOrDefault(Function(r) CLng(r("EmployeeId")) = CLng(person("Id")))
        If row Is Nothing Then Return fallback
        Dim value = CStr(row(If(publishedOnly, "PublishedSquad", "DraftSquad")))
        Return If(value = "", fallback, value)
    End Function

    Public Shared Function Pending(assignments As DataTable) As Integer
        ' Uses the same case-insensitive test as Publish, so draft "b" against published "B" is
        ' not pending and would not be published.
        Return assignments.AsEnumerable().Count(Function(r) Not String.Equals(CStr(r("DraftSquad")), CStr(r("PublishedSquad")), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Writes only the draft and leaves PublishedSquad unchanged, so non-editors see nothing new
    ''' until Publish runs.
    ''' </summary>
    Public Shared Sub Save(s As UserSession, emp As Long, periodStart As Date, squad As String, reason As String)
        If Not CanEdit(s) Then Throw New UnauthorizedAccessException("You do not have temporary squad assignment permission.")
        squad = SquadLabels.Normalize(squad)
        ' A null reason becomes "" and is then rejected; both limits apply after trimming.
        reason = If(reason, "").Trim()
        If reason.Length > 500 Then Throw New ArgumentException("Reason must be 500 characters or fewer.")
        If reason = "" Then Throw New ArgumentException("Enter a reason for the temporary assignment or removal.")
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            ' The write lock is taken before the reads, so the old value in the audit entry is the
            ' one the upsert replaces.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim e = Database.Table(c, "SELECT Id,Squad,Division,SupervisorEmployeeId,Active FROM Employees WHERE Id=@e", "@e", emp)
                ' Scope and Active are checked against the stored Employees row, not
                ' caller-supplied data.
                If e.Rows.Count <> 1 OrElse Not InScope(s, e.Rows(0)) OrElse CInt(e.Rows(0)("Active")) <> 1 Then Throw New UnauthorizedAccessException("Select an active employee within your scope.")
                If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM PayPeriods WHERE StartDate=@p", "@p", Database.Iso(periodStart))) <> 1 Then Throw New ArgumentException("Select a configured pay period.")
                ' A squad equal to the permanent group is stored as "". For example, group "A"
                ' with input "a" becomes "". Effective and Publish then fall back to the group.
                If String.Equals(squad, SquadLabels.GroupFor(e.Rows(0)), StringComparison.OrdinalIgnoreCase) Then squad = ""
                Dim oldRows = Database.Table(c, "SELECT DraftSquad FROM WorkforceTemporarySquads WHERE EmployeeId=@e AND PeriodStart=@p", "@e", emp, "@p", Database.Iso(periodStart))
                ' A missing row audits as old value "".
                Dim old = If(oldRows.Rows.Count = 0, "", CStr(oldRows.Rows(0)(0)))
                ' On conflict only the draft, reason and updater columns change, so PublishedSquad
                ' keeps its last published value.
                Database.Execute(c, "INSERT INTO WorkforceTemporarySquads(EmployeeId,PeriodStart,DraftSquad,Reason,UpdatedBy,UpdatedUtc) VALUES(@e,@p,@s,@r,@u,@n) ON CONFLICT(EmployeeId,PeriodStart) DO UPDATE SET DraftSquad=excluded.DraftSquad,Reason=excluded.Reason,UpdatedBy=excluded.UpdatedBy,UpdatedUtc=excluded.UpdatedUtc", "@e", emp, "@p", Database.Iso(periodStart), "@s", squad, "@r", reason, "@u", s.Id, "@n", Database.NowUtc())
                Database.Audit(c, s.Id, "TemporarySquadDraft", "Employee", emp.ToString(), "Pay period " & Database.Iso(periodStart) & ": " & reason, old, squad)
                Database.Execute(c, "COMMIT")
            Catch
                ' Validation failures inside the Try also roll back before being rethrown.
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The caller owns the connection and any transaction. first is the PeriodStart key, and last
    ''' appears only in the notice. Returns 1 when a change is published and 0 otherwise, so callers
    ''' can sum the results.
    ''' </summary>
    Friend Shared Function Publish(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession, person As DataRow, first As Date, last As Date) As Integer
        Dim emp = CLng(person("Id"))
        Dim r = Database.Table(c, "SELECT DraftSquad,PublishedSquad FROM WorkforceTemporarySquads WHERE EmployeeId=@e AND PeriodStart=@p", "@e", emp, "@p", Database.Iso(first))
        If r.Rows.Count = 0 Then Return 0
        Dim draft = CStr(r.Rows(0)("DraftSquad")), published = CStr(r.Rows(0)("PublishedSquad"))
        If String.Equals(draft, published, StringComparison.OrdinalIgnoreCase) Then Return 0
        Dim group = SquadLabels.GroupFor(person)
        ' If published is "" and draft is "C" with group "A", then before is "A" and after is "C".
        Dim before = If(published = "", group, published)
        Dim after = If(draft = "", group, draft)
        ' Copies DraftSquad inside SQL, so the stored value moves over as written.
        Database.Execute(c, "UPDATE WorkforceTemporarySquads SET PublishedSquad=DraftSquad WHERE EmployeeId=@e AND PeriodStart=@p", "@e", emp, "@p", Database.Iso(first))
        Database.Audit(c, s.Id, "PublishTemporarySquad", "Employee", emp.ToString(), "Published squad for " & Database.Iso(first), before, after)
        CommunicationStore.NotifyEmployee(c, emp, "Schedule", "Temporary squad assignment updated", $"Pay period {first:MM-dd-yyyy} – {last:MM-dd-yyyy}. Before: {before}. After: {after}. Your permanent squad is {group}. Open My Week to review published shifts.")
        Return 1
    End Function

    ''' <summary>
    ''' Sums each shift's overlap with the half-open range [fromDay, toExclusive). A shift from
    ''' 22:00 to 06:00 the next day, counted from that next midnight, contributes 6 hours.
    ''' </summary>
    Public Shared Function Hours(shifts As DataTable, fromDay As Date, toExclusive As Date) As Double
        ' An empty or reversed range returns 0 without reading shifts.
        If toExclusive <= fromDay Then Return 0
        Dim total As Double = 0
        For Each r As DataRow In shifts.Rows
            Dim startAt = WorkforceStore.ParseStamp(r("StartAt")), endAt = WorkforceStore.ParseStamp(r("EndAt"))
            Dim a = If(startAt > fromDay, startAt, fromDay), b = If(endAt < toExclusive, endAt, toExclusive)
            ' Shifts entirely outside the range give b <= a and add nothing.
            If b > a Then total += (b - a).TotalHours
        Next
        Return total
    End Function
End Class
