Imports BelvoRix.Database
Imports Microsoft.Data.Sqlite

''' <summary>
''' Static helpers over the LookupOptions table. UpgradeDayStatuses and Seed work on a connection
''' the caller passes in, while the other methods each open their own scope through OpenScope.
''' </summary>
Public NotInheritable Class LookupStore
    ''' <summary>
    ''' These names must match the ListName CHECK list written in UpgradeDayStatuses. Values and
    ''' AddOption reject any list name that is not in this array, and the comparison is
    ''' case-sensitive.
    ''' </summary>
    Public Shared ReadOnly Lists() As String = {"Timesheet note", "Leave hours", "Rank / title", "Division", "Shift template", "All-day status"}

    ''' <summary> Widens the LookupOptions list check and drops the category rule from the day-status table; keeps existing rows. </summary>
    Public Shared Sub UpgradeDayStatuses(c As SqliteConnection)
        ' BEGIN IMMEDIATE takes the write lock before the schema is read, so no other writer can
        ' change the tables between the checks and the rebuilds.
        Database.Execute(c, "BEGIN IMMEDIATE")
        Try
            ' SQLite cannot alter a CHECK constraint in place. If the stored CREATE text lacks the
            ' 'All-day status' literal, the table is rebuilt by renaming the old one, creating the
            ' new one, copying the rows and dropping the old one.
            If Not Convert.ToString(Database.Scalar(c, "SELECT sql FROM sqlite_master WHERE type='table' AND name='LookupOptions'"), Globalization.CultureInfo.InvariantCulture).Contains("'All-day status'", StringComparison.Ordinal) Then
                Database.Execute(c, "ALTER TABLE LookupOptions RENAME TO LookupOptions_before_statuses")
                Database.Execute(c, "CREATE TABLE LookupOptions (Id INTEGER PRIMARY KEY AUTOINCREMENT,ListName TEXT NOT NULL CHECK(ListName IN ('Timesheet note','Leave hours','Rank / title','Division','Shift template','All-day status')),Value TEXT NOT NULL COLLATE NOCASE,Active INTEGER NOT NULL DEFAULT 1 CHECK(Active IN (0,1)),UNIQUE(ListName,Value))")
                ' Id is copied explicitly so existing rows keep their numbers, which preserves the
                ' Id order that Values sorts by and the ids that ToggleOption uses.
                Database.Execute(c, "INSERT INTO LookupOptions(Id,ListName,Value,Active) SELECT Id,ListName,Value,Active FROM LookupOptions_before_statuses")
                Database.Execute(c, "DROP TABLE LookupOptions_before_statuses")
            End If
            ' Deployed v6 created WorkforceDayStatuses before every referenced lookup
            ' value could be added. Rebuild it without the redundant category lookup.
            If Convert.ToString(Database.Scalar(c, "SELECT sql FROM sqlite_master WHERE type='table' AND name='WorkforceDayStatuses'"), Globalization.CultureInfo.InvariantCulture).Contains("Category IN", StringComparison.OrdinalIgnoreCase) Then
                ' Triggers that reference the rebuilt table are dropped and recreated afterwards.
                Dim triggers As DataTable = Database.Table(c, "SELECT name,sql FROM sqlite_master WHERE type='trigger' AND (instr(lower(sql),'workforcedaystatuses')>0 OR instr(lower(sql),'workforceblockeddays')>0)")
                ' Each trigger's name and SQL are kept in the triggers table so the same text can
                ' be replayed once the table has been replaced.
                For Each t As DataRow In triggers.Rows
                    ' The name is wrapped in double quotes, and any embedded quote is doubled, so
                    ' the result is a valid quoted identifier.
                    Database.Execute(c, "DROP TRIGGER """ & CStr(t("name")).Replace(ControlChars.Quote, New String(ControlChars.Quote, 2)) & """")
                Next
                ' DROP VIEW works even when the compatibility view was hand-dropped.
                Dim viewSql As String = Convert.ToString(Database.Scalar(c, "SELECT sql FROM sqlite_master WHERE type='view' AND name='WorkforceBlockedDays'"), Globalization.CultureInfo.InvariantCulture)
                Database.Execute(c, "DROP VIEW IF EXISTS WorkforceBlockedDays")
                ' Category now carries only a length rule: 1 to 40 characters after trimming. This
                ' matches the 40-character limit AddOption enforces for 'All-day status' labels.
                Database.Execute(c, "CREATE TABLE WorkforceDayStatuses_new (EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),Day TEXT NOT NULL,Category TEXT NOT NULL CHECK(length(trim(Category)) BETWEEN 1 AND 40),UpdatedBy INTEGER NOT NULL REFERENCES Users(Id),UpdatedUtc TEXT NOT NULL,PRIMARY KEY(EmployeeId,Day))")
                ' The columns are named in the original order, so every existing day status
                ' survives the rebuild.
                Database.Execute(c, "INSERT INTO WorkforceDayStatuses_new SELECT EmployeeId,Day,Category,UpdatedBy,UpdatedUtc FROM WorkforceDayStatuses")
                Database.Execute(c, "DROP TABLE WorkforceDayStatuses")
                Database.Execute(c, "ALTER TABLE WorkforceDayStatuses_new RENAME TO WorkforceDayStatuses")
                If viewSql <> "" Then Database.Execute(c, viewSql)
                ' Triggers are recreated only after the rename, so they attach to the new
                ' WorkforceDayStatuses table.
                For Each t As DataRow In triggers.Rows : Database.Execute(c, CStr(t("sql"))) : Next
            End If
            ' INSERT OR IGNORE against UNIQUE(ListName,Value) makes this step safe to run again.
            ' Because it runs inside the same transaction, the statuses exist only if the upgrade
            ' commits.
            For Each s As String In {"Workers' Compensation", "Academy", "Military Leave"}
                Database.Execute(c, "INSERT OR IGNORE INTO LookupOptions(ListName,Value) VALUES('All-day status',@v)", "@v", s)
            Next
            Database.Execute(c, "COMMIT")
        Catch
            ' ROLLBACK undoes any half-finished rename or copy, and the bare Throw rethrows the
            ' original exception to the caller.
            Database.Execute(c, "ROLLBACK") : Throw
        End Try
    End Sub
    ''' <summary>
    ''' Every insert uses OR IGNORE, so running Seed again adds nothing new and leaves deactivated
    ''' defaults inactive. Insertion order fixes the Ids, and therefore the order in which Values
    ''' lists the items.
    ''' </summary>
    Public Shared Sub Seed(c As SqliteConnection)
        ' Ranks and divisions are settings, not hard-coded program code.
        Dim ranks() As String = {"Sheriff", "Undersheriff", "Major", "Captain", "Lieutenant", "Sergeant", "Corporal", "Deputy", "Detective", "Investigator", "Reserve Deputy", "Detention Officer", "Dispatcher", "Administrative Assistant", "Civilian", "Other"}
        For Each s In ranks : Database.Execute(c, "INSERT OR IGNORE INTO LookupOptions(ListName,Value) VALUES(@list,@v)", "@list", "Rank / title", "@v", s) : Next
        Dim divisions() As String = {"Patrol", "Investigations", "Detention", "Dispatch", "Administration", "Civil Process", "Court Security", "School Resource", "Reserve", "Special Operations", "Other"}
        For Each d In divisions : Database.Execute(c, "INSERT OR IGNORE INTO LookupOptions(ListName,Value) VALUES(@list,@v)", "@list", "Division", "@v", d) : Next
        ' Templates use the Name|HHmm|HHmm form that AddOption and SaveShiftTemplate also produce.
        ' The end time may be earlier than the start, as in the night rows.
        For Each tpl In {"Patrol • Day|0600|1800", "Patrol • Night|1800|0600", "Detention • Day|0700|1900", "Detention • Night|1900|0700", "Administration|0800|1600", "Court security|0800|1700", "Training|0800|1600", "Dispatch • Day|0600|1800", "Dispatch • Night|1800|0600", "Special detail|1000|1800"}
            Database.Execute(c, "INSERT OR IGNORE INTO LookupOptions(ListName,Value) VALUES(@list,@v)", "@list", "Shift template", "@v", tpl)
        Next

        ' These strings are already in the "0.##" invariant form AddOption writes. So a user who
        ' adds "0.50" ends up with "0.5" and hits this seeded row instead of creating a duplicate.
        For Each v In {"0", "0.25", "0.5", "1", "1.5", "2", "3", "4", "5", "6", "7", "8", "10", "12", "16", "24"}
            Database.Execute(c, "INSERT OR IGNORE INTO LookupOptions(ListName,Value) VALUES(@list,@v)", "@list", "Leave hours", "@v", v)
        Next

        ' Time-off reasons; lookup-driven so they can be extended from Settings.
        For Each reason In {"Scheduled vacation", "Sick leave – illness", "Sick leave – appointment", "Personal day", "Holiday observed", "Court appearance", "Training / school", "Bereavement", "Comp time taken", "Callback / callout", "Shift extension", "Transport detail", "Special assignment", "Schedule adjustment", "Other – add details"}
            Database.Execute(c, "INSERT OR IGNORE INTO LookupOptions(ListName,Value) VALUES(@list,@v)", "@list", "Timesheet note", "@v", reason)
        Next
    End Sub
    Public Shared Function Values(listName As String) As String()
        If Not Lists.Contains(listName) Then Throw New ArgumentException("Unknown list.")
        Using r = OpenScope()
            ' Only active rows are returned, in Id order. The lambda parameter is named r2 so it
            ' does not shadow the scope variable r.
            Return Table(r.Connection, "SELECT Value FROM LookupOptions WHERE ListName=@list AND Active=1 ORDER BY Id", "@list", listName).AsEnumerable.Select(Function(r2) CStr(r2("Value"))).ToArray()
        End Using
    End Function
    ''' <summary>
    ''' Inactive rows are included so an administrator can see them and toggle them back on.
    ''' </summary>
    Public Shared Function AllOptions(s As UserSession) As DataTable
        If Not Access.Can(s, "Users") Then Throw New UnauthorizedAccessException()
        Using r = OpenScope() : Return Table(r.Connection, "SELECT Id,ListName,Value,Active FROM LookupOptions ORDER BY ListName,Id") : End Using
    End Function
    Public Shared Sub AddOption(s As UserSession, listName As String, value As String)
        If Not Access.Can(s, "Users") Then Throw New UnauthorizedAccessException()
        ' The 250-character limit is checked before trimming, so surrounding spaces count toward
        ' it. Whitespace-only values are rejected.
        If Not Lists.Contains(listName) OrElse String.IsNullOrWhiteSpace(value) OrElse value.Length > 250 Then Throw New ArgumentException("Invalid list option.")
        value = value.Trim()
        ' Control characters are refused, and the trimmed label must fit the 1–40 character
        ' Category rule of WorkforceDayStatuses.
        If listName = "All-day status" AndAlso (value.Length > 40 OrElse value.Any(AddressOf Char.IsControl)) Then Throw New ArgumentException("Use a status label of 1–40 characters.")
        If listName = "Shift template" Then
            Dim parts = value.Split("|"c)
            ' Splitting on the pipe must give exactly three parts, and the name part must be
            ' non-blank and at most 80 characters after trimming.
            If parts.Length <> 3 OrElse String.IsNullOrWhiteSpace(parts(0)) OrElse parts(0).Trim().Length > 80 Then Throw New ArgumentException("Use Name|HHmm|HHmm, for example Patrol Day|0600|1800.")
            Dim st = TimeMath.NormalizeTime(parts(1)), en = TimeMath.NormalizeTime(parts(2))
            ' An empty result from NormalizeTime counts as invalid input. Identical start and end
            ' times are also rejected.
            If st = "" OrElse en = "" OrElse st = en Then Throw New ArgumentException("Enter distinct start and end times in military time.")
            ' The value is rebuilt from the trimmed name and the normalized times. For example, "
            ' Patrol Day |0600|1800" is stored as "Patrol Day|0600|1800".
            value = parts(0).Trim() & "|" & st & "|" & en
        End If
        If listName = "Leave hours" Then
            Dim h As Decimal
            ' Parsing uses the invariant culture, so only a decimal point is accepted. The range 0
            ' to 24 is inclusive.
            If Not Decimal.TryParse(value, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, h) OrElse h < 0D OrElse h > 24D Then Throw New ArgumentException("Use a number from 0 to 24, with a decimal point.")
            ' The value is stored in canonical form: for example, "1.50" becomes "1.5" and "8.0"
            ' becomes "8".
            value = h.ToString("0.##", Globalization.CultureInfo.InvariantCulture)
        End If
        Using r = OpenScope()
            Dim c = r.Connection
            RolePolicies.AssertCurrent(c, s)
            ' The upsert reactivates an existing row rather than failing on the unique key. Since
            ' Value is COLLATE NOCASE, a differently cased entry matches the existing row, which
            ' keeps its stored casing.
            Execute(c, "INSERT INTO LookupOptions(ListName,Value) VALUES(@list,@v) ON CONFLICT(ListName,Value) DO UPDATE SET Active=1", "@list", listName, "@v", value)
            Audit(c, s.Id, "AddLookup", "LookupOptions", listName, value, "", "")
        End Using
    End Sub
    Public Shared Sub SaveShiftTemplate(s As UserSession, label As String, startText As String, endText As String)
        ' This method needs CoverageStore.CanManage rather than the "Users" permission that
        ' AddOption checks.
        If Not CoverageStore.CanManage(s) Then Throw New UnauthorizedAccessException("Shared template management requires an agency-wide scheduler.")
        Dim start = TimeMath.NormalizeTime(startText), fin = TimeMath.NormalizeTime(endText)
        ' A pipe is refused in the label because it is the field separator; otherwise the stored
        ' value would not split into three parts.
        If String.IsNullOrWhiteSpace(label) OrElse label.Trim().Length > 80 OrElse label.Contains("|") OrElse start = "" OrElse fin = "" OrElse start = fin Then Throw New ArgumentException("Enter a valid name and two distinct military times.")
        Dim value = label.Trim() & "|" & start & "|" & fin
        Using r = OpenScope()
            Dim c = r.Connection
            Execute(c, "BEGIN IMMEDIATE")
            Try
                ' The upsert and its audit row commit together or roll back together.
                Execute(c, "INSERT INTO LookupOptions(ListName,Value,Active) VALUES('Shift template',@v,1) ON CONFLICT(ListName,Value) DO UPDATE SET Active=1", "@v", value)
                Audit(c, s.Id, "SaveShiftTemplate", "LookupOptions", "Shift template", value, "", "")
                Execute(c, "COMMIT")
            Catch : Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    Public Shared Sub RemoveShiftTemplate(s As UserSession, value As String)
        If Not CoverageStore.CanManage(s) Then Throw New UnauthorizedAccessException("Shared template management requires an agency-wide scheduler.")
        Using r = OpenScope()
            Dim c = r.Connection
            Execute(c, "BEGIN IMMEDIATE")
            Try
                ' Exactly one active row must change. An unknown value, or a second removal of the
                ' same template, throws and rolls back, so no audit row is written. The row is
                ' only deactivated, never deleted, so saving the template again restores it.
                If Execute(c, "UPDATE LookupOptions SET Active=0 WHERE ListName='Shift template' AND Value=@v AND Active=1", "@v", value) <> 1 Then Throw New InvalidOperationException("Template no longer active.")
                Audit(c, s.Id, "RemoveShiftTemplate", "LookupOptions", "Shift template", value, "", "")
                Execute(c, "COMMIT")
            Catch : Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    Public Shared Sub ToggleOption(s As UserSession, id As Long)
        If Not Access.Can(s, "Users") Then Throw New UnauthorizedAccessException()
        Using r = OpenScope()
            Dim c = r.Connection
            RolePolicies.AssertCurrent(c, s)
            ' Computing 1-Active flips 0 and 1. An affected count other than one means no row had
            ' this Id.
            If Execute(c, "UPDATE LookupOptions SET Active=1-Active WHERE Id=@id", "@id", id) <> 1 Then Throw New ArgumentException("Option not found.")
            ' The audit stores the Id, not the value, so reading the record back needs a lookup of
            ' the row.
            Audit(c, s.Id, "ToggleLookup", "LookupOptions", id.ToString(), "Changed active state", "", "")
        End Using
    End Sub

End Class
