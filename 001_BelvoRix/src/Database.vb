Imports Microsoft.Data.Sqlite

''' <summary>
''' Shared-only helper class that locates the database file, opens connections, runs parameterized
''' SQL and upgrades the schema. Initialize must run before other callers rely on the added columns,
''' triggers and lookup rows.
''' </summary>
Public NotInheritable Class Database
    Friend Shared ReadOnly Property LocalDbFile As String
        Get
            ' The training workspace replaces the per-user file under the local application-data
            ' folder. This keeps practice data separate from real records.
            Return If(TrainingWorkspace.Active,
                      TrainingWorkspace.DatabasePath,
                      IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                      "TALRENO", "Timekeeping", "TALRENO.Timekeeping.sqlite"))
        End Get
    End Property
    Public Shared ReadOnly Property DbFile As String
        Get
            ' Every open and every migration goes through this property. With network sync
            ' enabled, the connection works on the sync working file and never on the local file.
            Return If(NetworkSync.Enabled, NetworkSync.WorkingFile, LocalDbFile)
        End Get
    End Property
    ''' <summary>
    ''' Callers hold the scope in a Using block and take scope.Connection from it. Initialize also
    ''' calls scope.Abort before rethrowing a failure.
    ''' </summary>
    Friend Shared Function OpenScope() As DatabaseScope
        Return New DatabaseScope()
    End Function
    Friend Shared Function OpenRaw() As SqliteConnection
        ' ReadWriteCreate creates a missing file but not its folder, which is why Initialize
        ' creates the directory first. Pooling is turned off when network sync is on, so each call
        ' in that mode opens a new physical connection.
        Dim sb = New SqliteConnectionStringBuilder With {
            .DataSource = DbFile, .Mode = SqliteOpenMode.ReadWriteCreate, .Cache = SqliteCacheMode.Default, .Pooling = Not NetworkSync.Enabled}
        Dim c = New SqliteConnection(sb.ToString())
        Try
            c.Open()
            Using pragma = c.CreateCommand()
                ' SQLite sets foreign_keys per connection, so it has to run on every open or
                ' REFERENCES clauses go unchecked. busy_timeout makes a locked database retry for
                ' up to 10000 ms before the call fails.
                pragma.CommandText = "PRAGMA foreign_keys=ON; PRAGMA busy_timeout=10000;"
                pragma.ExecuteNonQuery()
            End Using
            Return c
        Catch
            c.Dispose()
            Throw
        End Try
    End Function
    Public Shared Function Cmd(c As SqliteConnection, sql As String, ByVal ParamArray fields() As Object) As SqliteCommand
        Dim command = c.CreateCommand() : command.CommandText = sql
        For i = 0 To fields.Length - 1 Step 2 : command.Parameters.AddWithValue(CStr(fields(i)), If(fields(i + 1), DBNull.Value)) : Next
        Return command
    End Function
    ''' <summary>
    ''' The command is disposed as soon as it returns. The result is the first column of the first
    ''' row, or Nothing when the query returns no rows.
    ''' </summary>
    Public Shared Function Scalar(c As SqliteConnection, sql As String, ByVal ParamArray fields() As Object) As Object
        Using command = Cmd(c, sql, fields) : Return command.ExecuteScalar() : End Using
    End Function
    ''' <summary>
    ''' Returns the number of rows changed by the statement. It is used both for DML and for DDL or
    ''' transaction control, where that count is not meaningful.
    ''' </summary>
    Public Shared Function Execute(c As SqliteConnection, sql As String, ByVal ParamArray fields() As Object) As Integer
        Using command = Cmd(c, sql, fields) : Return command.ExecuteNonQuery() : End Using
    End Function
    ''' <summary>
    ''' SQLite is dynamically typed, so the method reads all rows before building any columns. Each
    ''' column's CLR type is then chosen from the values actually returned, not only from the
    ''' declared type.
    ''' </summary>
    Public Shared Function Table(c As SqliteConnection, sql As String, ByVal ParamArray fields() As Object) As DataTable
        Using command = Cmd(c, sql, fields), r = command.ExecuteReader()
            Dim t = New DataTable(), count = r.FieldCount, values = New List(Of Object())(), types = New Type(count - 1) {}
            Dim names = New String(count - 1) {}, declared = New String(count - 1) {}
            For i = 0 To count - 1
                names(i) = r.GetName(i)
                ' A declared type that cannot be read becomes an empty string. It only matters for
                ' columns that never hold a value, and those then fall back to String below.
                Try : declared(i) = r.GetDataTypeName(i) : Catch ex As InvalidOperationException : declared(i) = "" : End Try
            Next
            While r.Read()
                Dim row = New Object(count - 1) {} : r.GetValues(row)
                For i = 0 To count - 1
                    ' NULLs play no part in type inference, so a column with mixed NULL and Long
                    ' values stays Long.
                    If row(i) Is Nothing OrElse IsDBNull(row(i)) Then Continue For
                    Dim rowType = row(i).GetType()
                    ' The first non-null value sets the type. A Long mixed with a Double widens to
                    ' Double, for example 3 then 2.5 gives Double. Any other mix, such as 3 then
                    ' "a", falls back to Object.
                    If types(i) Is Nothing Then
                        types(i) = rowType
                    ElseIf types(i) Is rowType Then
                    ElseIf types(i) Is GetType(Long) AndAlso rowType Is GetType(Double) OrElse types(i) Is GetType(Double) AndAlso rowType Is GetType(Long) Then
                        types(i) = GetType(Double)
                    Else
                        types(i) = GetType(Object)
                    End If
                Next
                values.Add(row)
            End While
            For i = 0 To count - 1
                Dim name = names(i), unique = name, ordinal = 1
                ' Duplicate result names, common in joins, get a numeric suffix. Three columns
                ' named Id become Id, Id1 and Id2.
                While t.Columns.Contains(unique) : unique = name & ordinal.ToString(Globalization.CultureInfo.InvariantCulture) : ordinal += 1 : End While
                Dim columnType = types(i)
                ' This applies only when every row was NULL or there were no rows. The declared
                ' type decides the column type: BIGINT maps to Long, NUMERIC or FLOAT to Double,
                ' and TEXT or an empty type to String.
                If columnType Is Nothing Then
                    Dim kind = (declared(i) & "").ToUpperInvariant()
                    If kind.Contains("INT") Then
                        columnType = GetType(Long)
                    ElseIf kind.Contains("REAL") OrElse kind.Contains("DOUBLE") OrElse kind.Contains("FLOAT") OrElse kind.Contains("NUM") Then
                        columnType = GetType(Double)
                    Else
                        columnType = GetType(String)
                    End If
                End If
                t.Columns.Add(unique, columnType)
            Next
            ' Rows are added only after every column exists, since the column types depend on the
            ' full scan.
            For Each row In values : t.Rows.Add(row) : Next
            Return t
        End Using
    End Function
    ''' <summary>
    ''' A fixed-width UTC text with seven fractional digits and a Z suffix. Stored values therefore
    ''' sort chronologically as plain strings, and the invariant culture keeps local calendar
    ''' settings out of the output.
    ''' </summary>
    Public Shared Function NowUtc() As String
        Return DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ", Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Shared Function Iso(value As Date) As String
        ' Only the date part is kept, for example 2024-03-05, and the time of day is dropped.
        Return value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Upgrades run in a fixed order. Schema script, journal mode, the transacted asset and
    ''' inventory block, lookups, the remaining columns, the one-time workbook import, then guards
    ''' and pay periods. Any exception aborts the scope and is rethrown.
    ''' </summary>
    Public Shared Sub Initialize()
        ' Create the folder first so the first open can create the file on a new machine or in a
        ' new workspace.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(DbFile))
        Using scope As DatabaseScope = OpenScope()
            Dim c = scope.Connection
            Try
                Using command = c.CreateCommand()
                    ' The schema script runs on every start, so it must succeed against a database
                    ' that already has its objects.
                    command.CommandText = IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Data", "schema.sql"))
                    command.ExecuteNonQuery()
                    ' WAL is incompatible with a drive-letter/UNC file opened directly by
                    ' many users. Network mode opens the private working copy instead and
                    ' uses rollback journaling.
                    command.CommandText = If(NetworkSync.Enabled, "PRAGMA journal_mode=DELETE;", "PRAGMA journal_mode=WAL;") : command.ExecuteNonQuery()
                End Using
                ' IMMEDIATE takes the write lock up front, so another connection cannot write
                ' between the existence checks and the ALTERs. The whole block commits or rolls
                ' back as one unit.
                Execute(c, "BEGIN IMMEDIATE")
                Try
                    ' EnsureColumn only adds a column that is missing, so this list can run on
                    ' every start. A new column belongs at the end, because later steps may depend
                    ' on earlier ones.
                    EnsureColumn(c, "Users", "PendingWelcome",
                        "INTEGER NOT NULL DEFAULT 0 CHECK(PendingWelcome IN (0,1))")
                    EnsureColumn(c, "OperationsTasks", "AssignedSupervisorId",
                        "INTEGER REFERENCES Users(Id)")
                    EnsureColumn(c, "Employees", "UnitNumber",
                        "TEXT NOT NULL DEFAULT '' CHECK(length(UnitNumber)<=30)")
                    EnsureColumn(c, "Employees", "Squad",
                        "TEXT NOT NULL DEFAULT '' COLLATE NOCASE CHECK(length(Squad)<=100)")
                    EnsureColumn(c, "WorkforceEvents", "ColorHex",
                        "TEXT NOT NULL DEFAULT '#EBDCF9'")
                    EnsureColumn(c, "AgencyAssets", "UnitNumber", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "VIN", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "VehicleYear", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "TrimLevel", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "VehicleColor", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "PlateNumber", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "RegistrationNumber", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "RegistrationExpires", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "InsuranceCarrier", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "PolicyNumber", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "InsuranceEffective", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "InsuranceExpires", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "InsuranceContact", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "Deductible", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "Mileage", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "FuelType", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "Drivetrain", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "LastService", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "NextService", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "Vendor", "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "AgencyAssets", "AccountingCode", "TEXT NOT NULL DEFAULT ''")
                    ' The cost columns may stay NULL when unknown; a value that is given cannot be
                    ' negative.
                    EnsureColumn(c, "AgencyAssets", "PurchaseCost", "REAL CHECK(PurchaseCost IS NULL OR PurchaseCost>=0)")
                    EnsureColumn(c, "AgencyAssets", "CurrentValue", "REAL CHECK(CurrentValue IS NULL OR CurrentValue>=0)")
                    EnsureColumn(c, "AgencyAssets", "VehicleAssetId", "INTEGER REFERENCES AgencyAssets(Id)")
                    ' Partial unique index. Active vehicles cannot share a unit number, compared
                    ' case-insensitively. Blank unit numbers and retired vehicles may repeat.
                    Execute(c, "CREATE UNIQUE INDEX IF NOT EXISTS IX_Assets_ActiveUnit ON AgencyAssets(UnitNumber COLLATE NOCASE) WHERE Category='Vehicles' COLLATE NOCASE AND UnitNumber<>'' AND Status<>'Retired'")
                    ' A VIN must be unique once entered, while any number of rows may leave it
                    ' blank.
                    Execute(c, "CREATE UNIQUE INDEX IF NOT EXISTS IX_Assets_VIN ON AgencyAssets(VIN COLLATE NOCASE) WHERE VIN<>''")
                    Execute(c, "CREATE INDEX IF NOT EXISTS IX_Assets_Vehicle ON AgencyAssets(VehicleAssetId)")
                    ' Equipment linked to a vehicle must be Available, held by no employee and not
                    ' itself a vehicle. The parent must be a non-retired vehicle with a unit
                    ' number, in the same division unless the equipment's division is Agency.
                    Execute(c, "CREATE TRIGGER IF NOT EXISTS TR_AssetVehicleGuardInsert BEFORE INSERT ON AgencyAssets WHEN NEW.VehicleAssetId IS NOT NULL AND (NEW.Status<>'Available' OR NEW.EmployeeId IS NOT NULL OR NEW.Category='Vehicles' COLLATE NOCASE OR NOT EXISTS(SELECT 1 FROM AgencyAssets v WHERE v.Id=NEW.VehicleAssetId AND v.Category='Vehicles' COLLATE NOCASE AND v.UnitNumber<>'' AND v.Status<>'Retired' AND (NEW.Division=v.Division COLLATE NOCASE OR NEW.Division='Agency' COLLATE NOCASE))) BEGIN SELECT RAISE(ABORT,'Invalid vehicle equipment assignment'); END")
                    ' Repeats the insert rule for updates, so a link cannot be made valid on
                    ' insert and then broken by editing.
                    Execute(c, "CREATE TRIGGER IF NOT EXISTS TR_AssetVehicleGuardUpdate BEFORE UPDATE ON AgencyAssets WHEN NEW.VehicleAssetId IS NOT NULL AND (NEW.Status<>'Available' OR NEW.EmployeeId IS NOT NULL OR NEW.Category='Vehicles' COLLATE NOCASE OR NOT EXISTS(SELECT 1 FROM AgencyAssets v WHERE v.Id=NEW.VehicleAssetId AND v.Category='Vehicles' COLLATE NOCASE AND v.UnitNumber<>'' AND v.Status<>'Retired' AND (NEW.Division=v.Division COLLATE NOCASE OR NEW.Division='Agency' COLLATE NOCASE))) BEGIN SELECT RAISE(ABORT,'Invalid vehicle equipment assignment'); END")
                    ' A vehicle that still has equipment linked to it cannot be retired, moved out
                    ' of the Vehicles category, cleared of its unit number or moved to another
                    ' division. The equipment must be unlinked first.
                    Execute(c, "CREATE TRIGGER IF NOT EXISTS TR_AssetVehicleParentGuard BEFORE UPDATE ON AgencyAssets WHEN EXISTS(SELECT 1 FROM AgencyAssets x WHERE x.VehicleAssetId=OLD.Id) AND (NEW.Status='Retired' OR NEW.Category<>'Vehicles' COLLATE NOCASE OR NEW.UnitNumber='' OR NEW.Division<>OLD.Division COLLATE NOCASE) BEGIN SELECT RAISE(ABORT,'Return vehicle equipment before retiring or changing division'); END")
                    EnsureColumn(c, "AgencyAssets", "Lifecycle",
                        "TEXT NOT NULL DEFAULT '' CHECK(Lifecycle IN ('','Damaged','Missing','Disposed','Deleted'))")
                    EnsureColumn(c, "InventoryCategories", "AuditStart",
                        "TEXT NOT NULL DEFAULT ''")
                    EnsureColumn(c, "InventoryCategories", "SerialRequired",
                        "INTEGER NOT NULL DEFAULT 0 CHECK(SerialRequired IN (0,1))")
                    EnsureColumn(c, "InventoryCategories", "SerialUnique",
                        "INTEGER NOT NULL DEFAULT 0 CHECK(SerialUnique IN (0,1))")
                    ' Firearms starts its audit period on today's local date and requires unique
                    ' serials. If the insert conflicts with an existing row, that row keeps its
                    ' settings.
                    Execute(c, "INSERT OR IGNORE INTO InventoryCategories(Name,AuditStart,SerialRequired,SerialUnique) VALUES('Firearms',date('now','localtime'),1,1)")
                    For Each name In AssetStore.DefaultCategories
                        Execute(c, "INSERT OR IGNORE INTO InventoryCategories(Name) VALUES(@n)", "@n", name)
                    Next
                    ' Every category already used by an asset gets a row, so the category list
                    ' covers existing data.
                    Execute(c, "INSERT OR IGNORE INTO InventoryCategories(Name) SELECT DISTINCT Category FROM AgencyAssets")
                    Execute(c, "CREATE INDEX IF NOT EXISTS IX_Inventory_Lifecycle ON AgencyAssets(Lifecycle,Category,Division)")
                    ' Unlike the IF NOT EXISTS triggers, this one is dropped and recreated on
                    ' every start. The stored definition therefore always matches the rule written
                    ' below.
                    Execute(c, "DROP TRIGGER IF EXISTS TR_InventoryLifecycleGuard")
                    ' Disposed or Deleted needs no custody and Retired status. Damaged or Missing
                    ' needs custody or Maintenance status. While an item stays Damaged or Missing,
                    ' its employee and vehicle links cannot change.
                    Execute(c, "CREATE TRIGGER TR_InventoryLifecycleGuard BEFORE UPDATE ON AgencyAssets WHEN (NEW.Lifecycle IN ('Disposed','Deleted') AND (NEW.EmployeeId IS NOT NULL OR NEW.VehicleAssetId IS NOT NULL OR NEW.Status<>'Retired')) OR (NEW.Lifecycle IN ('Damaged','Missing') AND ((NEW.EmployeeId IS NULL AND NEW.VehicleAssetId IS NULL AND NEW.Status<>'Maintenance') OR (OLD.Lifecycle IN ('Damaged','Missing') AND (NEW.EmployeeId IS NOT OLD.EmployeeId OR NEW.VehicleAssetId IS NOT OLD.VehicleAssetId)))) BEGIN SELECT RAISE(ABORT,'Invalid inventory lifecycle/custody'); END")
                    ' Physical deletes always abort. Removal is done by setting Lifecycle to
                    ' Deleted.
                    Execute(c, "CREATE TRIGGER IF NOT EXISTS TR_InventoryNoHardDelete BEFORE DELETE ON AgencyAssets BEGIN SELECT RAISE(ABORT,'Use recoverable inventory deletion'); END")
                    ' Runs inside the open transaction, so its changes commit or roll back with
                    ' the asset and inventory upgrades.
                    SupportStore.BackfillNumbers(c)
                    Execute(c, "COMMIT")
                Catch
                    Execute(c, "ROLLBACK") : Throw
                End Try
                ' These run after COMMIT. EnsureShiftTemplateLookup opens its own transaction, so
                ' nesting it inside the earlier block would fail.
                EnsureShiftTemplateLookup(c) : LookupStore.UpgradeDayStatuses(c) : LookupStore.Seed(c)
                ' From here on, statements run in autocommit mode, so each ALTER is committed on
                ' its own. A failure part way keeps the earlier columns, and the next run adds
                ' only the rest.
                EnsureColumn(c,"WorkforceLeaveRequests","PayKind",
                    "TEXT NOT NULL DEFAULT 'Paid' CHECK(PayKind IN ('Paid','Unpaid'))")
                EnsureColumn(c,"WorkforceLeaveRequests","ReasonLabel",
                    "TEXT NOT NULL DEFAULT ''")
                ' Placed after the lookup and day-status steps above.
                EnsureWorkforceBlockedView(c)
                EnsureColumn(c,"WorkforceShifts","Notes","TEXT NOT NULL DEFAULT ''")
                EnsureColumn(c,"WorkforceShifts","ColorKey",
                    "TEXT NOT NULL DEFAULT 'Auto'")
                WorkforceStore.InitializePublishedSnapshot(c)
                EnsureColumn(c,"TimeEntries","RestMode","TEXT NOT NULL DEFAULT 'Manual' CHECK(RestMode IN ('Auto','Manual'))")
                EnsureColumn(c,"TimeEntries","Comp","REAL NOT NULL DEFAULT 0")
                EnsureColumn(c,"TimeEntries","ActualShiftHours","REAL CHECK(ActualShiftHours IS NULL OR (ActualShiftHours>=0 AND ActualShiftHours<=24))")
                EnsureColumn(c,"TimeEntries","OTStart","TEXT NOT NULL DEFAULT ''")
                EnsureColumn(c,"TimeEntries","OTEnd","TEXT NOT NULL DEFAULT ''")
                EnsureColumn(c,"TimeEntries","MilitaryLeave","REAL NOT NULL DEFAULT 0 CHECK(MilitaryLeave>=0 AND MilitaryLeave<=24)")
                EnsureColumn(c,"PayPeriods","SplitDays","INTEGER NOT NULL DEFAULT 14")
                EnsureColumn(c,"PayPeriods","OTThreshold","REAL NOT NULL DEFAULT 80")
                EnsureColumn(c,"PayPeriods","PersonalDayHours","REAL NOT NULL DEFAULT 8")
                ' The AppSettings flag makes the import run at most once. Its absence means no
                ' import decision has been made yet.
                If Convert.ToInt32(Scalar(c, "SELECT COUNT(*) FROM AppSettings WHERE Key='WorkbookSeedImported'"), Globalization.CultureInfo.InvariantCulture) = 0 Then
                    ' In a training workspace, or when the bundled JSON is absent, the flag is
                    ' written without importing. Later starts then skip this check.
                    If TrainingWorkspace.Active OrElse Not IO.File.Exists(
                        IO.Path.Combine(AppContext.BaseDirectory,"Data","Imported2026.json")) Then
                        Execute(c,"INSERT INTO AppSettings(Key,Value) VALUES('WorkbookSeedImported','1')")
                    Else
                        ' SeedWorkbook writes the flag inside its own transaction, so a failed
                        ' import leaves no flag and is tried again on the next start.
                        SeedWorkbook(c)
                    End If
                End If
                EnsureColumn(c, "Employees", "TerminatedOn", "TEXT NOT NULL DEFAULT ''") : EnsureColumn(c, "Employees", "TerminationReason", "TEXT NOT NULL DEFAULT ''")
                VacantRoster.UpgradeBadgeConstraint(c)
                EnsureColumn(c, "LeaveTransactions", "VoidedUtc", "TEXT NOT NULL DEFAULT ''")
                EnsureColumn(c, "LeaveTransactions", "VoidReason", "TEXT NOT NULL DEFAULT ''")
                EnsureColumn(c, "LeaveTransactions", "VoidedBy", "INTEGER REFERENCES Users(Id)")
                EnsureColumn(c, "Timesheets", "ApprovedThrough", "TEXT NOT NULL DEFAULT ''")
                SectionApproval.InstallGuards(c)
                ' Passes today's date so the biweekly period rows can be brought up to date on
                ' each start.
                BiweeklyPeriods.Ensure(c,Date.Today)
            Catch : scope.Abort() : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The view is rebuilt only when its stored SQL lacks one of the two added sources. A missing
    ''' view yields Nothing, which Convert.ToString turns into an empty string, so the view is then
    ''' created.
    ''' </summary>
    Private Shared Sub EnsureWorkforceBlockedView(c As SqliteConnection)
        Execute(c,"BEGIN IMMEDIATE")
        Try
            Dim sql = Convert.ToString(Scalar(c,
                "SELECT sql FROM sqlite_master WHERE type='view' AND name='WorkforceBlockedDays'"),
                Globalization.CultureInfo.InvariantCulture)
            If Not sql.Contains("WorkforceUnpaidDays",StringComparison.OrdinalIgnoreCase) OrElse
                    Not sql.Contains("WorkforceDayStatuses",StringComparison.OrdinalIgnoreCase) Then
                Execute(c,"DROP VIEW IF EXISTS WorkforceBlockedDays")
                ' UNION ALL keeps duplicates, so a day listed by several sources appears once per
                ' source. Leave entries count only for Use actions with Scheduled or Applied
                ' status.
                Execute(c,
                    "CREATE VIEW WorkforceBlockedDays AS " &
                    "SELECT EmployeeId,EffectiveDate Day,Category FROM ScheduledLeave " &
                    "WHERE Action='Use' AND Status IN ('Scheduled','Applied') " &
                    "UNION ALL SELECT EmployeeId,Day,Category FROM WorkforceUnpaidDays " &
                    "UNION ALL SELECT EmployeeId,Day,Category FROM WorkforceDayStatuses")
            End If
            Execute(c,"COMMIT")
        Catch
            Execute(c,"ROLLBACK") : Throw
        End Try
    End Sub
    ''' <summary>
    ''' The stored CREATE text of LookupOptions is searched for the literal 'Shift template'. When
    ''' it is absent, or the table does not exist, the upgrade script runs once inside an immediate
    ''' transaction.
    ''' </summary>
    Private Shared Sub EnsureShiftTemplateLookup(c As SqliteConnection)
        Execute(c, "BEGIN IMMEDIATE")
        Try
            If Not Convert.ToString(Scalar(c, "SELECT sql FROM sqlite_master WHERE type='table' AND name='LookupOptions'"), Globalization.CultureInfo.InvariantCulture).Contains("'Shift template'", StringComparison.Ordinal) Then Execute(c, IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Data", "lookup-v4.sql")))
            Execute(c, "COMMIT")
        Catch : Execute(c, "ROLLBACK") : Throw : End Try
    End Sub

    ''' <summary>
    ''' The existence check is case-insensitive, so a column named pendingwelcome already counts as
    ''' PendingWelcome. Names are joined into the ALTER text because DDL cannot take parameters, so
    ''' callers pass fixed identifiers.
    ''' </summary>
    Private Shared Sub EnsureColumn(c As SqliteConnection, tableName As String, columnName As String, declaration As String)
        If CLng(Scalar(c, "SELECT COUNT(*) FROM pragma_table_info(@table) WHERE name = @column COLLATE NOCASE", "@table", tableName, "@column", columnName)) <= 0 Then
            ' SQLite requires a non-null default for an added NOT NULL column, which is why every
            ' NOT NULL declaration above has a DEFAULT. With foreign keys on, an added REFERENCES
            ' column must default to NULL.
            Execute(c, "ALTER TABLE " & tableName & " ADD COLUMN " & columnName & " " & declaration)
        End If
    End Sub

    ''' <summary>
    ''' Opens and releases its own scope, so it can be called without an existing connection.
    ''' </summary>
    Public Shared Function HasAnyUser() As Boolean
        Using scope As DatabaseScope = OpenScope() : Return Convert.ToInt32(Scalar(scope.Connection, "SELECT COUNT(*) FROM Users"), Globalization.CultureInfo.InvariantCulture) > 0 : End Using
    End Function

    ''' <summary>
    ''' Writes on the caller's connection, so the entry joins the caller's transaction. In
    ''' SeedWorkbook it commits or rolls back together with the import. A missing actor is stored as
    ''' NULL, and the timestamp comes from NowUtc.
    ''' </summary>
    Public Shared Sub Audit(c As SqliteConnection, actor As Long?, action As String, entity As String, id As String, description As String, Optional before As String = "", Optional after As String = "")
        Execute(c, "INSERT INTO AuditLog(ActorUserId,Action,EntityType,EntityId,Detail,BeforeValue,AfterValue,OccurredUtc) VALUES(@actor,@a,@t,@id,@d,@b,@after,@utc)",
            "@actor", If(actor.HasValue, CObj(actor.Value), DBNull.Value), "@a", action, "@t", entity, "@id", id, "@d", description, "@b", before, "@after", after, "@utc", NowUtc())
    End Sub
    Private Shared Function Prop(element As Text.Json.JsonElement, name As String) As Text.Json.JsonElement
        ' A missing property, or a parent that is not an object, returns a default element whose
        ' ValueKind is Undefined. Chained lookups such as Prop(Prop(x,"a"),"b") therefore never
        ' throw.
        Dim child As Text.Json.JsonElement : Return If(element.ValueKind = Text.Json.JsonValueKind.Object AndAlso element.TryGetProperty(name, child), child, New Text.Json.JsonElement())
    End Function
    Private Shared Function TextValue(element As Text.Json.JsonElement) As String
        ' NULL and missing become an empty string. Strings come back raw, numbers as their JSON
        ' text such as 7.5, and booleans as True or False.
        Return If(element.ValueKind = Text.Json.JsonValueKind.Null OrElse element.ValueKind = Text.Json.JsonValueKind.Undefined, "", element.ToString())
    End Function
    Private Shared Function NumberValue(element As Text.Json.JsonElement) As Double
        Dim value As Double
        ' A JSON number is used directly. A string is parsed with the invariant culture, so
        ' "1,200" gives 1200 and "7.5" gives 7.5. Anything else gives 0.
        If element.ValueKind = Text.Json.JsonValueKind.Number AndAlso element.TryGetDouble(value) Then
            Return value
        ElseIf Double.TryParse(TextValue(element), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, value) Then
            Return value
        End If
        Return 0
    End Function
    Private Shared Function OptionalNumber(element As Text.Json.JsonElement) As Object
        ' Unlike NumberValue, a NULL or missing value becomes DBNull instead of 0, so an absent
        ' number can be stored as NULL.
        Return If(element.ValueKind = Text.Json.JsonValueKind.Null OrElse element.ValueKind = Text.Json.JsonValueKind.Undefined, CObj(DBNull.Value), NumberValue(element))
    End Function

    ''' <summary>
    ''' Imports the bundled workbook JSON: one employee, its pay periods, timesheets and daily
    ''' entries, then opening leave balances. All of it runs in one immediate transaction with the
    ''' completion flag and the audit entry.
    ''' </summary>
    Private Shared Sub SeedWorkbook(c As SqliteConnection)
        Dim file = IO.Path.Combine(AppContext.BaseDirectory, "Data", "Imported2026.json")
        If Not IO.File.Exists(file) Then Throw New IO.FileNotFoundException("Excel import data missing.", file)
        ' The whole file is parsed in memory, and the document stays open until every element has
        ' been read.
        Using document = Text.Json.JsonDocument.Parse(IO.File.ReadAllText(file))
            Execute(c, "BEGIN IMMEDIATE")
            Try
                ' GetProperty throws when employee, periods, balances or days is missing. The
                ' transaction is then rolled back, so nothing is partly imported.
                Dim root = document.RootElement, employee = root.GetProperty("employee")
                ' INSERT OR IGNORE keeps an existing conflicting employee row instead of failing
                ' the import.
                Execute(c, "INSERT OR IGNORE INTO Employees(DSN,FirstName,LastName,Title,Division,HireDate,CreatedUtc,UpdatedUtc) VALUES(@dsn,@fn,@ln,@title,@division,@hire,@now,@now)",
                    "@dsn", TextValue(Prop(employee, "DSN")), "@fn", TextValue(Prop(employee, "FirstName")), "@ln", TextValue(Prop(employee, "LastName")), "@title", TextValue(Prop(employee, "Title")), "@division", TextValue(Prop(employee, "Division")), "@hire", TextValue(Prop(employee, "HireDate")), "@now", NowUtc())
                Dim employeeId = CLng(Scalar(c, "SELECT Id FROM Employees WHERE DSN=@dsn AND Active=1", "@dsn", "291")), openingSeed = New Dictionary(Of String, (AsOf As String, Hours As Double))()
                root = root.GetProperty("periods")
                ' PayPeriods, Timesheets and TimeEntries all use INSERT OR IGNORE, and each Id is
                ' read back with a SELECT, because an ignored insert would leave the last inserted
                ' row id unreliable.
                For Each period In root.EnumerateArray()
                    Dim startDate = TextValue(Prop(period, "start")), endDate = TextValue(Prop(period, "end"))
                    Execute(c, "INSERT OR IGNORE INTO PayPeriods(Name,StartDate,EndDate) VALUES(@n,@s,@e)", "@n", TextValue(Prop(period, "name")), "@s", startDate, "@e", endDate)
                    Dim periodId = CLng(Scalar(c, "SELECT Id FROM PayPeriods WHERE StartDate=@s AND EndDate=@e", "@s", startDate, "@e", endDate))
                    Execute(c, "INSERT OR IGNORE INTO Timesheets(EmployeeId,PeriodId,PositionTitle,ScheduledFirst,ScheduledSecond) VALUES(@e,@p,@t,@a,@b)",
                        "@e", employeeId, "@p", periodId, "@t", TextValue(Prop(period, "historicalTitle")), "@a", NumberValue(Prop(period, "scheduleFirst")), "@b", NumberValue(Prop(period, "scheduleSecond")))
                    Dim timesheetId = CLng(Scalar(c, "SELECT Id FROM Timesheets WHERE EmployeeId=@e AND PeriodId=@p", "@e", employeeId, "@p", periodId))
                    Dim balances = period.GetProperty("balances")
                    ' Each period overwrites the entry for any category it gives a value for. The
                    ' opening balance is therefore the last one in file order: Vacation 40 in one
                    ' period and 32 in a later one leaves 32.
                    For Each category In {"Vacation", "Holiday", "Sick"}
                        Dim balance = Prop(balances, category)
                        If balance.ValueKind <> Text.Json.JsonValueKind.Null AndAlso balance.ValueKind <> Text.Json.JsonValueKind.Undefined Then openingSeed(category) = (startDate, NumberValue(balance))
                    Next
                    For Each workbookDay In period.GetProperty("days").EnumerateArray()
                        ' off is compared with the text True, which is how TextValue renders a
                        ' JSON true. A string such as "true" does not match.
                        Dim day = New TimeEntryRecord() With {.WorkDate = Date.ParseExact(TextValue(Prop(workbookDay, "date")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture),
                            .IsOff = TextValue(Prop(workbookDay, "off")) = "True", .In1 = TextValue(Prop(workbookDay, "in1")), .Out1 = TextValue(Prop(workbookDay, "out1")),
                            .In2 = TextValue(Prop(workbookDay, "in2")), .Out2 = TextValue(Prop(workbookDay, "out2")), .Vacation = NumberValue(Prop(workbookDay, "vacation")),
                            .Holiday = NumberValue(Prop(workbookDay, "holiday")), .Sick = NumberValue(Prop(workbookDay, "sick")), .Personal = NumberValue(Prop(workbookDay, "personal")),
                            .Corps = NumberValue(Prop(workbookDay, "corps")), .Reason = TextValue(Prop(workbookDay, "reason")), .LegacyExtra = TextValue(Prop(workbookDay, "extra"))}
                        ' OFF in the first In column, in any case, marks the day as off and clears
                        ' that column, so it is never read as a time.
                        If day.In1.ToUpperInvariant() = "OFF" Then day.IsOff = True : day.In1 = ""
                        ' For example, an extra note of "2h ot" sets OTLogged.
                        day.OTLogged = day.LegacyExtra.ToUpperInvariant().Contains("OT")
                        Dim workbookTotal = Prop(workbookDay, "importedTotal")
                        If workbookTotal.ValueKind <> Text.Json.JsonValueKind.Null AndAlso workbookTotal.ValueKind <> Text.Json.JsonValueKind.Undefined Then day.SourceTotal = NumberValue(workbookTotal)
                        Dim computed As Decimal = Nothing
                        ' A Decimal declared as Nothing starts at 0. If TimeMath.Compute throws on
                        ' unreadable punch times, the day imports with 0 computed hours.
                        Try : computed = TimeMath.Compute(day, False) : Catch : End Try
                        If workbookTotal.ValueKind <> Text.Json.JsonValueKind.Null AndAlso workbookTotal.ValueKind <> Text.Json.JsonValueKind.Undefined Then
                            day.SourceTotal = NumberValue(workbookTotal)
                            ' An override is considered only on days with at least one punch time.
                            ' Leave-only days keep their computed total.
                            If day.In1 <> "" OrElse day.Out1 <> "" OrElse day.In2 <> "" OrElse day.Out2 <> "" Then
                                ' When the workbook total differs from computed hours plus leave
                                ' by more than 0.01, the workbook total is kept as a manual total.
                                ' Punches giving 8.0, no leave and a total of 8.5 store
                                ' ManualTotal 8.5, while a total of 8.005 does not.
                                If Math.Abs(day.SourceTotal.Value - (computed + day.Vacation + day.Holiday + day.Sick + day.Personal + day.Corps)) > 0.01D Then day.ManualTotal = day.SourceTotal.Value
                            End If
                        End If
                        ' WorkedHours takes the manual total when one was set, and the computed
                        ' hours otherwise.
                        day.WorkedHours = If(day.ManualTotal, computed)
                        Execute(c, "INSERT OR IGNORE INTO TimeEntries(TimesheetId,WorkDate,IsOff,In1,Out1,In2,Out2,ManualTotal,SourceTotal,WorkedHours,Vacation,Holiday,Sick,Personal,Corps,OTLogged,Reason,LegacyExtra) VALUES(@t,@d,@off,@i1,@o1,@i2,@o2,@manual,@sourceTotal,@work,@vac,@hol,@sick,@pers,@corps,@ot,@reason,@legacy)",
                            "@t", timesheetId, "@d", Iso(day.WorkDate), "@off", If(day.IsOff, 1, 0), "@i1", day.In1, "@o1", day.Out1, "@i2", day.In2, "@o2", day.Out2,
                            "@manual", If(day.ManualTotal.HasValue, CObj(day.ManualTotal.Value), DBNull.Value), "@sourceTotal", If(day.SourceTotal.HasValue, CObj(day.SourceTotal.Value), DBNull.Value),
                            "@work", day.WorkedHours, "@vac", day.Vacation,
                            "@hol", day.Holiday, "@sick", day.Sick, "@pers", day.Personal, "@corps", day.Corps, "@ot", If(day.OTLogged, 1, 0), "@reason", day.Reason, "@legacy", day.LegacyExtra)
                    Next
                Next
                ' Balances are written once, after all periods, and each note records the start of
                ' the period its snapshot came from.
                For Each opening In openingSeed
                    Execute(c, "INSERT OR IGNORE INTO LeaveOpening(EmployeeId,Category,AsOfDate,OpeningHours,Note) VALUES(@e,@c,@d,@h,@note)", "@e", employeeId, "@c", opening.Key, "@d", "2026-11-01", "@h", opening.Value.Hours, "@note", $"Latest known source workbook snapshot (period starting {opening.Value.AsOf}); verify with HR")
                Next
                ' A plain INSERT, so a flag that already exists makes the import fail and roll
                ' back instead of running twice.
                Execute(c, "INSERT INTO AppSettings(Key,Value) VALUES('WorkbookSeedImported',@v)", "@v", "2026 workbook / 14 periods")
                Audit(c, Nothing, "Import", "Workbook", "2026", "Initial built-in workbook import; balances imported as snapshots, no historical pay rates")
                Execute(c, "COMMIT")
            Catch
                Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
End Class
