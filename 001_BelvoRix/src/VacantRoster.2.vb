Imports Microsoft.Data.Sqlite
Imports System.Text.RegularExpressions
Public NotInheritable Class VacantRoster
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Rebuilds Employees without the column-level UNIQUE on DSN and adds a unique index limited to
    ''' Active=1 rows, so a badge can be reused once its prior holder is inactive. It returns early
    ''' when the pattern is absent, so running it again changes nothing.
    ''' </summary>
    Friend Shared Sub UpgradeBadgeConstraint(c As SqliteConnection)
        Dim sql = Convert.ToString(Database.Scalar(c, "SELECT sql FROM sqlite_master WHERE type='table' AND name='Employees'"))
        ' Only the exact "DSN TEXT NOT NULL COLLATE NOCASE UNIQUE" sequence matches, with any
        ' whitespace and any case.
        Dim changed = Regex.Replace(sql, "(DSN\s+TEXT\s+NOT\s+NULL\s+COLLATE\s+NOCASE)\s+UNIQUE", "$1", RegexOptions.IgnoreCase)
        If sql = changed Then Return
        Dim staged = Regex.Replace(changed, "^CREATE TABLE\s+(?:IF NOT EXISTS\s+)?[""\[]?Employees[""\]]?", "CREATE TABLE Employees_BadgeUpgrade", RegexOptions.IgnoreCase)
        ' An unrecognized CREATE TABLE header stops the process before anything is changed.
        If staged = changed Then Throw New InvalidOperationException("Unrecognized employee schema. IT must review badge migration.")
        ' The bracketed column list is taken from the current table, so the copy matches columns
        ' by name.
        Dim columns = String.Join(",", Database.Table(c, "PRAGMA table_info(Employees)").AsEnumerable().Select(Function(r) "[" & CStr(r("name")) & "]"))
        ' Index and trigger definitions are saved because dropping the table removes them.
        ' Automatic indexes have a null sql and are skipped.
        Dim children = Database.Table(c, "SELECT sql FROM sqlite_master WHERE tbl_name='Employees' AND type IN ('index','trigger') AND sql IS NOT NULL")
        Dim sequence = CLng(Database.Scalar(c, "SELECT COALESCE(MAX(seq),0) FROM sqlite_sequence WHERE name='Employees'"))
        Database.Execute(c, "PRAGMA foreign_keys=OFF")
        Database.Execute(c, "PRAGMA legacy_alter_table=ON")
        Try
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Database.Execute(c, staged)
                Database.Execute(c, "INSERT INTO Employees_BadgeUpgrade(" & columns & ") SELECT " & columns & " FROM Employees")
                Database.Execute(c, "DROP TABLE Employees")
                Database.Execute(c, "ALTER TABLE Employees_BadgeUpgrade RENAME TO Employees")
                For Each child As DataRow In children.Rows : Database.Execute(c, CStr(child("sql"))) : Next
                Database.Execute(c, "CREATE UNIQUE INDEX IF NOT EXISTS IX_Employees_ActiveDSN ON Employees(DSN COLLATE NOCASE) WHERE Active=1")
                Database.Execute(c, "UPDATE sqlite_sequence SET seq=MAX(seq,@s) WHERE name='Employees'", "@s", sequence)
                ' Every remaining reference must still resolve before the rebuilt table is
                ' committed.
                If Database.Table(c, "PRAGMA foreign_key_check").Rows.Count <> 0 Then Throw New InvalidOperationException("Badge migration failed foreign key verification.")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        Finally
            Database.Execute(c, "PRAGMA legacy_alter_table=OFF")
            Database.Execute(c, "PRAGMA foreign_keys=ON")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the caller's connection and transaction. A slot opens only if no active employee
    ''' holds the DSN, so the employee must already be inactive. INSERT OR IGNORE skips silently on
    ''' a constraint conflict.
    ''' </summary>
    Friend Shared Sub OpenForTermination(c As SqliteConnection, s As UserSession, emp As Long, effective As Date)
        Dim person = Database.Table(c, "SELECT * FROM Employees WHERE Id=@e", "@e", emp).Rows(0)
        If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Employees WHERE DSN=@d AND Active=1", "@d", CStr(person("DSN")))) = 0 Then
            Database.Execute(c, "INSERT OR IGNORE INTO VacantRosterSlots(DSN,Division,Squad,SupervisorEmployeeId,OpenedOn,FormerEmployeeId,CreatedBy) VALUES(@d,@v,@q,@sup,@a,@e,@u)", "@d", CStr(person("DSN")), "@v", CStr(person("Division")), "@q", CStr(person("Squad")), "@sup", person("SupervisorEmployeeId"), "@a", Database.Iso(effective), "@e", emp, "@u", s.Id)
        End If
    End Sub

    Friend Shared Sub CloseForHire(c As SqliteConnection, s As UserSession, emp As Long, effective As Date)
        Dim person = Database.Table(c, "SELECT DSN,Active FROM Employees WHERE Id=@e", "@e", emp).Rows(0)
        ' Only an active hire fills slots.
        If CInt(person("Active")) <> 1 Then Return
        ' ClosedOn '' marks a slot as open; every open slot for the badge is closed.
        Dim open = Database.Table(c, "SELECT Id FROM VacantRosterSlots WHERE DSN=@d AND ClosedOn=''", "@d", CStr(person("DSN")))
        For Each r As DataRow In open.Rows
            ' MAX over ISO strings keeps ClosedOn no earlier than OpenedOn. A hire effective
            ' before the opening date gives a zero-length slot that Applies rejects for every day.
            Database.Execute(c, "UPDATE VacantRosterSlots SET ClosedOn=MAX(OpenedOn,@a),FilledEmployeeId=@e WHERE Id=@id", "@a", Database.Iso(effective), "@e", emp, "@id", CLng(r("Id")))
            Database.Audit(c, s.Id, "FillVacantSlot", "VacantRosterSlot", CStr(r("Id")), "Filled by employee ID " & emp.ToString(), "", "")
        Next
    End Sub

    Private Shared Function InScope(s As UserSession, r As DataRow) As Boolean
        ' -1 is passed as the employee id because a slot has no employee of its own.
        Return Access.CanSeeEmployee(s, -1, If(r.IsNull("SupervisorEmployeeId"), CType(Nothing, Long?), CLng(r("SupervisorEmployeeId"))), CStr(r("Division")))
    End Function

    Public Shared Function Rows(s As UserSession, first As Date, last As Date) As DataTable
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection : RolePolicies.AssertCurrent(c, s)
            ' Selects slots overlapping [first, last]: opened by the last day and either still
            ' open or closed after the first day. This relies on ISO strings sorting like dates.
            Dim dbRows = Database.Table(c, "SELECT * FROM VacantRosterSlots WHERE OpenedOn<=@b AND (ClosedOn='' OR ClosedOn>@a) ORDER BY DSN", "@a", Database.Iso(first), "@b", Database.Iso(last))
            Dim result = dbRows.Clone()
            For Each r As DataRow In dbRows.Rows : If InScope(s, r) Then result.ImportRow(r)
            Next
            Return result
        End Using
    End Function

    Public Shared Function Applies(r As DataRow, day As Date) As Boolean
        Dim key = Database.Iso(day)
        ' The slot applies from OpenedOn inclusive up to ClosedOn exclusive, so a slot closed on
        ' day Y last applies on the day before Y.
        Return String.CompareOrdinal(CStr(r("OpenedOn")), key) <= 0 AndAlso (CStr(r("ClosedOn")) = "" OrElse String.CompareOrdinal(key, CStr(r("ClosedOn"))) < 0)
    End Function

    Public Shared Sub Add(s As UserSession, dsn As String, division As String, squad As String, first As Date)
        If Not WorkforceStore.CanPlan(s) Then Throw New UnauthorizedAccessException()
        dsn = dsn.Trim() : division = division.Trim() : squad = SquadLabels.Normalize(squad)
        If dsn = "" OrElse dsn.Length > 30 OrElse division = "" OrElse division.Length > 100 Then Throw New ArgumentException("Badge number and division are required.")
        ' A supervisor's own employee id becomes the slot's supervisor; for other roles it is
        ' DBNull.
        Dim supervisor = If(s.Role = "Supervisor" AndAlso s.EmployeeId.HasValue, CObj(s.EmployeeId.GetValueOrDefault()), DBNull.Value)
        If Not Access.CanSeeEmployee(s, -1, If(supervisor Is DBNull.Value, CType(Nothing, Long?), CLng(supervisor)), division) Then Throw New UnauthorizedAccessException("Division is outside your roster scope.")
        Using scope As DatabaseScope = Database.OpenScope()
            Dim c = scope.Connection : RolePolicies.AssertCurrent(c, s) : Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' The check runs inside the write transaction, so no hire can slip in between it
                ' and the insert. Comparison uses the DSN column's collation.
                If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Employees WHERE DSN=@d AND Active=1", "@d", dsn)) > 0 Then Throw New ArgumentException("This badge number belongs to an active employee.")
                Database.Execute(c, "INSERT INTO VacantRosterSlots(DSN,Division,Squad,SupervisorEmployeeId,OpenedOn,CreatedBy) VALUES(@d,@v,@q,@sup,@a,@u)", "@d", dsn, "@v", division, "@q", squad, "@sup", supervisor, "@a", Database.Iso(first), "@u", s.Id)
                ' last_insert_rowid on this connection, read right after the insert, gives the new
                ' slot's Id for the audit entry.
                Database.Audit(c, s.Id, "AddVacantSlot", "VacantRosterSlot", Convert.ToString(Database.Scalar(c, "SELECT last_insert_rowid()")), dsn & " • " & division & " • " & squad, "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
End Class
