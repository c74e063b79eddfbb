''' <summary>
''' Keeps the agency's asset register in SQLite: reads items through one shared Query and filters
''' each row for the caller's role and division, then registers, edits, issues, returns, installs
''' items in vehicles, changes lifecycle and records 90-day audits. Every public or friend entry
''' point checks the session with Demand, and reads one asset with Find so the same scope rules
''' apply. Writes run inside BEGIN IMMEDIATE transactions. The *InTransaction methods expect the
''' caller to own that transaction and roll it back on any exception. Each change bumps the asset's
''' Revision, which callers pass back for optimistic concurrency, and writes a history row through
''' Log.
''' </summary>
Friend NotInheritable Class AssetStore
    Friend Const FieldPrefix As String = "@ASSET:"
    Public Shared ReadOnly DefaultCategories() As String = {"Body armor", "Firearms", "Radios", "Body cameras", "Uniforms",
                                                           "Duty equipment", "Vehicles", "IT equipment", "Detention equipment",
                                                           "Medical / safety equipment", "Keys / access devices", "Tools", "Other", "Ammunition",
                                                           "Less-lethal equipment", "Office equipment", "Evidence storage equipment",
                                                           "Communications accessories", "Vehicle accessories", "Training equipment",
                                                           "Safety supplies", "Facilities equipment"}

    ''' <summary>
    ''' Only active categories are returned. Each read opens its own database scope, so read it once
    ''' and keep the result rather than reading it in a loop.
    ''' </summary>
    Public Shared ReadOnly Property Categories As String()
        Get
            Using scope = Database.OpenScope()
                Return InventoryPolicy.CategoryRows(scope.Connection).
                    AsEnumerable().Where(Function(r) CInt(r("Active")) = 1).
                    Select(Function(r) CStr(r("Name"))).ToArray()
            End Using
        End Get
    End Property
    ''' <summary>
    ''' These names are real AgencyAssets columns: SaveExtras builds its UPDATE by concatenating
    ''' them, so only trusted column names may appear here. The array is index-aligned with
    ''' FleetLabels (21 entries each), so add or remove entries in both at the same position.
    ''' </summary>
    Public Shared ReadOnly FleetFields() As String = {"UnitNumber", "VIN", "VehicleYear", "TrimLevel", "VehicleColor", "PlateNumber",
                                                     "RegistrationNumber", "RegistrationExpires", "InsuranceCarrier", "PolicyNumber",
                                                     "InsuranceEffective", "InsuranceExpires", "InsuranceContact", "Deductible",
                                                     "Mileage", "FuelType", "Drivetrain", "LastService", "NextService",
                                                     "Vendor", "AccountingCode"}
    Public Shared ReadOnly FleetLabels() As String = {"Unit # (letter or number)", "VIN", "Model year", "Trim", "Color", "License plate",
                                                     "Registration number", "Registration expiration (YYYY-MM-DD)", "Insurance carrier",
                                                     "Policy number", "Insurance effective (YYYY-MM-DD)", "Insurance expiration (YYYY-MM-DD)",
                                                     "Insurance contact / phone", "Deductible ($)", "Mileage", "Fuel type", "Drivetrain",
                                                     "Last service (YYYY-MM-DD)", "Next service (YYYY-MM-DD)", "Purchase vendor", "Accounting code"}
    ''' <summary>
    ''' Shared SELECT for every asset read. Status is derived: a non-empty Lifecycle wins, then
    ''' 'Vehicle assigned' when VehicleAssetId is set, else the stored Status. The stored Status
    ''' never holds 'Vehicle assigned'. AuditDue is 90 days after the latest of the category's
    ''' AuditStart, the asset's creation day and its last Verified audit since AuditStart. Example:
    ''' created 10 days after AuditStart and verified 30 days later, it falls due 90 days after that
    ''' verification. AuditDue is blank when the category has no AuditStart or the stored Status is
    ''' Retired.
    ''' </summary>
    Private Const Query As String =
        "SELECT a.Id,a.AssetTag,a.ItemName,a.Category,lower(trim(a.Category)) AS GroupCategory,lower(trim(a.ItemName)) AS GroupName," &
        "CASE WHEN EXISTS(SELECT 1 FROM InventoryGroupPhotos p WHERE p.Category=trim(a.Category) COLLATE NOCASE AND p.ItemName=trim(a.ItemName) COLLATE NOCASE) THEN 1 ELSE 0 END AS HasGroupPhoto,a.Division," &
        "a.SerialNumber,a.Manufacturer,a.Model,a.Condition,a.Location,a.AcquiredDate,a.InspectionDue,a.Notes," &
        "CASE WHEN a.Lifecycle<>'' THEN a.Lifecycle WHEN a.VehicleAssetId IS NOT NULL THEN 'Vehicle assigned' ELSE a.Status END AS Status,a.Lifecycle," &
        "COALESCE(ic.AuditStart,'') AS AuditStart," &
        "COALESCE((SELECT MAX(ia.AuditDay) FROM InventoryAudits ia WHERE ia.AssetId=a.Id AND ia.Category=a.Category COLLATE NOCASE AND ia.Result='Verified' AND ia.AuditDay>=ic.AuditStart),'') AS LastAudit," &
        "CASE WHEN COALESCE(ic.AuditStart,'')='' OR a.Status='Retired' THEN '' " &
        "ELSE date(MAX(ic.AuditStart,COALESCE(date(a.CreatedUtc),ic.AuditStart),COALESCE((SELECT MAX(ia.AuditDay) FROM InventoryAudits ia WHERE ia.AssetId=a.Id AND ia.Category=a.Category COLLATE NOCASE AND ia.Result='Verified' AND ia.AuditDay>=ic.AuditStart),ic.AuditStart)),'+90 days') END AS AuditDue," &
        "COALESCE((SELECT ia.Result FROM InventoryAudits ia WHERE ia.AssetId=a.Id AND ia.Category=a.Category COLLATE NOCASE AND ia.AuditDay>=ic.AuditStart ORDER BY ia.Id DESC LIMIT 1),'') AS LastAuditResult," &
        "a.EmployeeId,a.Revision,a.CreatedUtc,a.UpdatedUtc,a.UnitNumber,a.VIN,a.VehicleYear,a.TrimLevel,a.VehicleColor,a.PlateNumber,a.RegistrationNumber,a.RegistrationExpires,a.InsuranceCarrier,a.PolicyNumber,a.InsuranceEffective,a.InsuranceExpires,a.InsuranceContact,a.Deductible,a.Mileage,a.FuelType,a.Drivetrain,a.LastService,a.NextService,a.Vendor,a.AccountingCode,a.PurchaseCost,a.CurrentValue,a.VehicleAssetId,v.EmployeeId AS VehicleEmployeeId," &
        "COALESCE(v.UnitNumber,'') AS AssignedUnit,CASE WHEN a.VehicleAssetId IS NOT NULL THEN 'Unit '||v.UnitNumber ELSE COALESCE(e.FirstName||' '||e.LastName||' ('||e.DSN||')','') END AS AssignedTo," &
        "COALESCE((SELECT group_concat(f.Label || ': ' || fv.Value,' • ') FROM InventoryFieldValues fv JOIN InventoryFields f ON f.Id=fv.FieldId WHERE fv.AssetId=a.Id AND f.Active=1 AND (f.Category=a.Category COLLATE NOCASE OR f.Category='*') AND lower(trim(f.Label)) IN ('size','quantity','hand orientation') AND trim(fv.Value)<>''),'') AS AssignmentAttributes " &
        "FROM AgencyAssets a LEFT JOIN Employees e ON e.Id=a.EmployeeId LEFT JOIN AgencyAssets v ON v.Id=a.VehicleAssetId LEFT JOIN InventoryCategories ic ON ic.Name=a.Category COLLATE NOCASE"
    ''' <summary>
    ''' All members are shared; the private constructor prevents instances.
    ''' </summary>
    Private Sub New() : End Sub
    ''' <summary>
    ''' True only for a List field whose Choices begin with the exact, case-sensitive asset prefix.
    ''' </summary>
    Friend Shared Function IsAssetField(kind As String, choices As String) As Boolean
        Return kind = "List" AndAlso choices.StartsWith(FieldPrefix, StringComparison.Ordinal)
    End Function
    ''' <summary>
    ''' Returns the category after the prefix, trimmed. "*" is kept as-is and means any category to
    ''' IssueInTransaction. Other names longer than 100 characters are rejected.
    ''' </summary>
    Friend Shared Function FieldCategory(choices As String) As String
        If Not choices.StartsWith(FieldPrefix, StringComparison.Ordinal) Then Throw New ArgumentException("Not an asset field.")
        Dim c = choices.Substring(FieldPrefix.Length).Trim()
        If c <> "*" AndAlso c.Length > 100 Then Throw New ArgumentException("Choose a valid asset category.")
        Return c
    End Function

    ''' <summary>
    ''' Uses the session-only Mode overload, without a connection, so it suits UI gating; Demand
    ''' repeats the check against the database before any write.
    ''' </summary>
    Public Shared Function CanManage(s As UserSession) As Boolean
        Return InventoryPolicy.Mode(s) = "Edit register" AndAlso Not s.DisabledPermissions.Contains("AssetsManage")
    End Function
    Public Shared Function CanView(s As UserSession) As Boolean
        Return InventoryPolicy.Mode(s) <> "None"
    End Function
    ''' <summary>
    ''' Central guard: the session must still be current and the mode not "None". When manage is
    ''' True, it also requires "Edit register" and that AssetsManage is not among the session's
    ''' disabled permissions. A stale session gets the same exception as a missing permission.
    ''' </summary>
    Private Shared Sub Demand(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession, Optional manage As Boolean = False)
        Dim mode = InventoryPolicy.Mode(c, s)
        If Not StoreAuth.SessionIsCurrent(c, s) OrElse mode = "None" OrElse (manage AndAlso (mode <> "Edit register" OrElse s.DisabledPermissions.Contains("AssetsManage"))) Then _
            Throw New UnauthorizedAccessException("Asset permission required. Sign in again if your permissions changed.")
    End Sub
    ''' <summary>
    ''' An empty DivisionScope means agency-wide access; otherwise the division must match, ignoring
    ''' case.
    ''' </summary>
    Private Shared Function DivisionAllowed(s As UserSession, division As String) As Boolean
        Return s.DivisionScope = "" OrElse String.Equals(s.DivisionScope, division, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Row-level visibility. Deleted items are hidden unless the user may delete. Register modes
    ''' see every row in their division. Any other mode sees only items issued to the session's own
    ''' employee, or installed in a vehicle issued to that employee, and sees nothing when the
    ''' session has no employee link.
    ''' </summary>
    Private Shared Function AllowedRow(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession, row As DataRow) As Boolean
        Dim mode = InventoryPolicy.Mode(c, s)
        If mode = "None" Then Return False
        If CStr(row("Lifecycle")) = "Deleted" AndAlso Not InventoryPolicy.CanDelete(c, s) Then Return False
        If {"Edit register", "View register"}.Contains(mode) Then Return DivisionAllowed(s, CStr(row("Division")))
        Return s.EmployeeId IsNot Nothing AndAlso ((Not row.IsNull("EmployeeId") AndAlso CLng(row("EmployeeId")) = s.EmployeeId.Value) OrElse
            (Not row.IsNull("VehicleEmployeeId") AndAlso CLng(row("VehicleEmployeeId")) = s.EmployeeId.Value))
    End Function
    ''' <summary>
    ''' Reads the whole register and filters in memory, because AllowedRow needs per-row policy
    ''' checks. Clone copies only the schema, and ImportRow copies each permitted row into it.
    ''' </summary>
    Public Shared Function List(s As UserSession) As DataTable
        Using scope = Database.OpenScope()
            Dim c = scope.Connection : Demand(c, s)
            Dim rows = Database.Table(c, Query & " ORDER BY a.Division,a.Category,a.ItemName,a.AssetTag") : Dim filtered = rows.Clone()
            For Each row As DataRow In rows.Rows
                If AllowedRow(c, s, row) Then filtered.ImportRow(row)
            Next
            Return filtered
        End Using
    End Function
    Friend Shared Function RememberedNames(s As UserSession) As DataTable
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s, True)
            Return Database.Table(c, "SELECT Category,ItemName FROM InventoryItemNames WHERE (@d='' OR Division=@d COLLATE NOCASE) GROUP BY Category COLLATE NOCASE,ItemName COLLATE NOCASE ORDER BY Category,ItemName", "@d", s.DivisionScope)
        End Using
    End Function
    ''' <summary>
    ''' Find runs first so an out-of-scope id throws before any photo is read. The photo is keyed by
    ''' the trimmed category and item name, ignoring case, so every asset in that group shares one
    ''' image. Returns Nothing when the group has no photo.
    ''' </summary>
    Friend Shared Function GroupPhoto(s As UserSession, id As Long) As Byte()
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s)
            Dim row = Find(c, s, id)
            Return TryCast(Database.Scalar(c, "SELECT Photo FROM InventoryGroupPhotos WHERE Category=@c COLLATE NOCASE AND ItemName=@n COLLATE NOCASE", "@c", CStr(row("Category")).Trim(), "@n", CStr(row("ItemName")).Trim()), Byte())
        End Using
    End Function
    ''' <summary>
    ''' Photo Nothing removes the shared photo. Otherwise it must be 1 to 1,048,576 bytes.
    ''' expectedCategory and expectedName must match the lower-cased, trimmed GroupCategory and
    ''' GroupName columns. expectedPhoto is the image the caller last saw, and it is compared
    ''' byte-for-byte before writing.
    ''' </summary>
    Friend Shared Sub SaveGroupPhoto(s As UserSession, id As Long, expectedCategory As String, expectedName As String, photo As Byte(), expectedPhoto As Byte())
        If photo IsNot Nothing AndAlso (photo.Length = 0 OrElse photo.Length > 1_048_576) Then Throw New ArgumentException("Photo must be a resized image under 1 MB.")
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            ' BEGIN IMMEDIATE takes the write lock before the checks, so the photo comparison and
            ' the write cannot interleave with another writer.
            Demand(c, s, True) : Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                InventoryRoleAccess.AssertAllowed(c, s, "InventoryEdit")
                Dim row = Find(c, s, id)
                Dim category = CStr(row("Category")).Trim(), item = CStr(row("ItemName")).Trim()
                ' Guards against the asset being renamed or recategorised after the caller opened
                ' it, which would move the edit to a different group.
                If CStr(row("GroupCategory")) <> expectedCategory OrElse CStr(row("GroupName")) <> expectedName Then Throw New InvalidOperationException("The item group changed. Refresh and reopen.")
                If CStr(row("Lifecycle")) = "Deleted" Then Throw New InvalidOperationException("Restore this item before changing its reference photo.")
                ' A division-scoped editor may change the photo only when no asset in the group,
                ' in any lifecycle, belongs to another division, because the photo is shared by
                ' every such asset.
                If s.DivisionScope <> "" AndAlso CLng(Database.Scalar(c, "SELECT COUNT(*) FROM AgencyAssets WHERE trim(Category)=@c COLLATE NOCASE AND trim(ItemName)=@n COLLATE NOCASE AND Division<>@d COLLATE NOCASE", "@c", category, "@n", item, "@d", s.DivisionScope)) > 0 Then _
                    Throw New UnauthorizedAccessException("An agency-wide inventory editor must change photos shared outside your division.")
                Dim currentPhoto = TryCast(Database.Scalar(c, "SELECT Photo FROM InventoryGroupPhotos WHERE Category=@c COLLATE NOCASE AND ItemName=@n COLLATE NOCASE", "@c", category, "@n", item), Byte())
                ' Optimistic check: absent on one side and present on the other, or present on
                ' both sides with different bytes, means someone else changed the photo.
                If (currentPhoto Is Nothing) <> (expectedPhoto Is Nothing) OrElse (currentPhoto IsNot Nothing AndAlso expectedPhoto IsNot Nothing AndAlso Not currentPhoto.SequenceEqual(expectedPhoto)) Then _
                    Throw New InvalidOperationException("The shared photo changed. Reopen and try again.")
                If photo Is Nothing Then
                    Database.Execute(c, "DELETE FROM InventoryGroupPhotos WHERE Category=@c COLLATE NOCASE AND ItemName=@n COLLATE NOCASE", "@c", category, "@n", item)
                Else
                    ' Upsert on the (Category, ItemName) conflict target, so a second save for the
                    ' same group replaces the photo instead of adding a row.
                    Database.Execute(c, "INSERT INTO InventoryGroupPhotos(Category,ItemName,Photo,UpdatedUtc,ActorId) VALUES(@c,@n,@p,@t,@a) ON CONFLICT(Category,ItemName) DO UPDATE SET Photo=excluded.Photo,UpdatedUtc=excluded.UpdatedUtc,ActorId=excluded.ActorId", "@c", category, "@n", item, "@p", photo, "@t", Database.NowUtc(), "@a", s.Id)
                End If
                ' The general audit log records only whether a photo existed before and after,
                ' never the image bytes.
                Database.Audit(c, s.Id, "Inventory reference photo", "Inventory group", category & " / " & item, If(photo Is Nothing, "Removed shared photo", "Saved shared photo"),
                               If(currentPhoto Is Nothing, "None", "Photo present"), If(photo Is Nothing, "None", "Photo present"))
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Lists active employees as issue targets. Division scope is applied in memory with the same
    ''' rule as DivisionAllowed.
    ''' </summary>
    Public Shared Function Assignees(s As UserSession) As DataTable
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s, True)
            Dim rows = Database.Table(c, "SELECT Id,Division,FirstName||' '||LastName||' ('||DSN||')' FullName FROM Employees WHERE Active=1 ORDER BY Division,LastName,FirstName")
            Dim filtered = rows.Clone()
            For Each row As DataRow In rows.Rows
                If DivisionAllowed(s, CStr(row("Division"))) Then filtered.ImportRow(row)
            Next
            Return filtered
        End Using
    End Function

    ''' <summary>
    ''' The three built-in divisions come first in the Concat, so their spelling wins when Distinct
    ''' drops case-insensitive duplicates from the employee and lookup lists. The result is then
    ''' scope-filtered and sorted.
    ''' </summary>
    Public Shared Function Divisions(s As UserSession) As String()
        Using scope = Database.OpenScope() : Demand(scope.Connection, s, True)
            Dim result = Database.Table(scope.Connection, "SELECT Division FROM Employees WHERE TRIM(Division)<>'' UNION SELECT Value FROM LookupOptions WHERE ListName='Division' AND Active=1")
            Dim clean = New String() {"Patrol", "Detention", "Agency"}
            Return clean.Concat(result.AsEnumerable().Select(Function(r) CStr(r(0)))).
                Distinct(StringComparer.OrdinalIgnoreCase).Where(Function(d) DivisionAllowed(s, d)).OrderBy(Function(d) d).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' A missing id and an out-of-scope id throw the same exception, so the caller cannot tell them
    ''' apart. Every single-asset operation goes through here.
    ''' </summary>
    Private Shared Function Find(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession, id As Long) As DataRow
        Dim rows = Database.Table(c, Query & " WHERE a.Id=@i", "@i", id)
        If rows.Rows.Count <> 1 OrElse Not AllowedRow(c, s, rows.Rows(0)) Then Throw New UnauthorizedAccessException("Asset unavailable or outside your scope.")
        Return rows.Rows(0)
    End Function
    ''' <summary>
    ''' Find runs first only for its scope check. Register modes see every history row. Other modes
    ''' see only entries recorded against their own employee; -1 is passed when the session has no
    ''' employee link.
    ''' </summary>
    Public Shared Function History(s As UserSession, id As Long) As DataTable
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s) : Find(c, s, id)
            ' Users is inner-joined, so a history row whose actor has no Users row is not
            ' returned.
            Return Database.Table(c, "SELECT h.OccurredUtc AS [Date UTC],h.Action,COALESCE(e.FirstName||' '||e.LastName||' ('||e.DSN||')','') Employee,u.DisplayName AS [Recorded by],h.Detail,h.ContextKind AS Source,h.ItemSnapshot AS Item FROM AgencyAssetHistory h JOIN Users u ON u.Id=h.ActorId LEFT JOIN Employees e ON e.Id=h.EmployeeId WHERE h.AssetId=@i AND (@manage=1 OR h.EmployeeId=@e) ORDER BY h.Id DESC", "@i", id, "@manage", If({"Edit register", "View register"}.Contains(InventoryPolicy.Mode(c, s)), 1, 0), "@e", If(s.EmployeeId.HasValue, s.EmployeeId.Value, -1L))
        End Using
    End Function
    ''' <summary>
    ''' Builds a one-line label. Unit and Serial parts are skipped when blank, and the maker/model
    ''' part is skipped when Model is blank, even if Manufacturer is set. Example: item "Portable
    ''' radio", tag "R12", no unit, serial "S5", manufacturer "M", model "X" gives "Portable radio |
    ''' Tag R12 | Serial S5 | M X".
    ''' </summary>
    Friend Shared Function Snapshot(row As DataRow) As String
        Return CStr(row("ItemName")) & " | Tag " & CStr(row("AssetTag")) & If(CStr(row("UnitNumber")) = "", "", " | Unit " & CStr(row("UnitNumber"))) &
            If(CStr(row("SerialNumber")) = "", "", " | Serial " & CStr(row("SerialNumber"))) &
            If(CStr(row("Model")) = "", "", " | " & CStr(row("Manufacturer")) & " " & CStr(row("Model")))
    End Function
    ''' <summary>
    ''' Writes one AgencyAssetHistory row and one general audit entry. It must run on the caller's
    ''' open transaction so the history commits or rolls back with the change it describes. A null
    ''' emp is stored as NULL.
    ''' </summary>
    Friend Shared Sub Log(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession, id As Long, emp As Long?, action As String, detail As String,
                          snapshotValue As String, Optional context As String = "", Optional contextId As String = "", Optional fieldId As String = "")
        Database.Execute(c, "INSERT INTO AgencyAssetHistory(AssetId,EmployeeId,ActorId,Action,OccurredUtc,Detail,ContextKind,ContextId,FieldId,ItemSnapshot) VALUES(@a,@e,@u,@x,@t,@d,@k,@i,@f,@s)",
                         "@a", id, "@e", If(emp Is Nothing, DBNull.Value, CType(emp.Value, Object)), "@u", s.Id, "@x", action, "@t", Database.NowUtc(), "@d", detail,
                         "@k", context, "@i", contextId, "@f", fieldId, "@s", snapshotValue)
        Database.Audit(c, s.Id, "Asset " & action, "AgencyAsset", id.ToString(Globalization.CultureInfo.InvariantCulture), detail, "", "")
    End Sub

    ''' <summary>
    ''' id 0 registers a new asset; any other id edits it, and revision must equal the stored
    ''' Revision. fleet is required for the Vehicles category and is changed in place by
    ''' ValidateFleet. custom holds form-field values keyed by field id. purchaseCost and
    ''' currentValue are stored as given, for example values from ParseMoney.
    ''' </summary>
    Public Shared Sub Save(s As UserSession, id As Long, revision As Integer, tag As String, item As String, category As String,
                           division As String, serial As String, manufacturer As String, model As String,
                           condition As String, location As String, acquired As String, inspection As String,
                           notes As String, status As String, purchaseCost As Object, currentValue As Object,
                           Optional fleet As Dictionary(Of String, String) = Nothing, Optional custom As Dictionary(Of Long, String) = Nothing)
        tag = tag.Trim() : item = item.Trim() : category = category.Trim() : division = division.Trim() : serial = serial.Trim()
        ' A blank tag falls back to the serial number, and if that is also blank, to the trimmed
        ' VIN, so a vehicle can be registered by VIN alone.
        If tag = "" Then tag = If(serial, "") : If tag = "" AndAlso fleet IsNot Nothing AndAlso fleet.ContainsKey("VIN") Then tag = fleet("VIN").Trim()
        ' Dates are normalised first, so every later check expects yyyy-MM-dd or blank.
        acquired = InventoryFormRules.IsoDate(acquired) : inspection = InventoryFormRules.IsoDate(inspection)
        If fleet IsNot Nothing Then
            For Each field In {"RegistrationExpires", "InsuranceEffective", "InsuranceExpires", "LastService", "NextService"}
                If fleet.ContainsKey(field) Then fleet(field) = InventoryFormRules.IsoDate(fleet(field))
            Next
        End If
        If tag = "" OrElse item = "" OrElse category = "" OrElse division = "" OrElse {tag, item, category, division, serial, manufacturer, model, condition, location}.Any(Function(v) v.Length > 160) OrElse notes.Length > 2000 Then _
             Throw New ArgumentException("Enter asset tag or serial number (VIN for a vehicle), item, category and division. Text fields max 160 characters; notes max 2000.")
        ' "Issued" and "Vehicle assigned" pass this check, but later rules only allow them to stay
        ' on an asset that already has that custody; they cannot be set through Save.
        If Not {"Available", "Maintenance", "Retired", "Issued", "Vehicle assigned"}.Contains(status) OrElse Not DivisionAllowed(s, division) Then Throw New UnauthorizedAccessException("Invalid status or division.")
        Dim d As Date
        For Each value In {acquired, inspection}
            If value <> "" AndAlso Not Date.TryParseExact(value, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then _
                Throw New ArgumentException("Enter dates as MM-DD-YYYY or leave blank.")
        Next
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s, True)
            ' The category test ignores case, so "vehicles" is treated the same as "Vehicles".
            Dim vehicleCategory = String.Equals(category, "Vehicles", StringComparison.OrdinalIgnoreCase)
            ' ValidateFleet runs before the transaction because it only checks and normalises the
            ' dictionary; it does not touch the database.
            If vehicleCategory Then ValidateFleet(fleet)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' New records need the register permission and edits need the edit permission; the
                ' role check runs inside the transaction.
                InventoryRoleAccess.AssertAllowed(c, s, If(id = 0, "InventoryRegister", "InventoryEdit"))
                InventoryPolicy.ValidateSerial(c, id, category, serial)
                If id = 0 Then
                    ' New records must use an existing active category, matched by exact Name.
                    If CLng(Database.Scalar(c, "SELECT COUNT(*) FROM InventoryCategories WHERE Name=@n AND Active=1", "@n", category)) <> 1 Then _
                        Throw New ArgumentException("Select an enabled category.")
                    If status = "Issued" OrElse status = "Vehicle assigned" Then Throw New ArgumentException("Register the item before issuing it.")
                    Database.Execute(c, "INSERT INTO AgencyAssets(AssetTag,ItemName,Category,Division,SerialNumber,Manufacturer,Model,Condition,Location,AcquiredDate,InspectionDue,Notes,Status,CreatedUtc,UpdatedUtc) VALUES(@tag,@name,@cat,@div,@serial,@make,@model,@condition,@loc,@acq,@due,@notes,@status,@t,@t)",
                        "@tag", tag, "@name", item, "@cat", category, "@div", division, "@serial", serial, "@make", manufacturer, "@model", model, "@condition", condition, "@loc", location, "@acq", acquired, "@due", inspection, "@notes", notes, "@status", status, "@t", Database.NowUtc())
                    ' last_insert_rowid belongs to this connection, so it returns the row just
                    ' inserted, even while other writers are active.
                    id = CLng(Database.Scalar(c, "SELECT last_insert_rowid()"))
                    ' Find re-reads the new row so the logged snapshot reflects the stored,
                    ' normalised values.
                    SaveExtras(c, id, purchaseCost, currentValue, fleet) : Log(c, s, id, Nothing, "Registered", "New asset", Snapshot(Find(c, s, id)))
                Else
                    Dim row = Find(c, s, id)
                    ' Changing status or condition is a lifecycle action and needs that extra
                    ' permission even on an ordinary edit.
                    If status <> CStr(row("Status")) OrElse condition <> CStr(row("Condition")) Then InventoryRoleAccess.AssertAllowed(c, s, "InventoryLifecycle")
                    ' Items in Damaged, Missing, Disposed or Deleted must first be moved back to
                    ' Available or Maintenance through ChangeLifecycle.
                    If CStr(row("Lifecycle")) <> "" Then Throw New InvalidOperationException("Change lifecycle to Available or Maintenance before editing.")
                    If CInt(row("Revision")) <> revision Then Throw New InvalidOperationException("Asset changed. Refresh and reopen.")
                    ' The category is checked again only when it changes, so an asset stays
                    ' editable if its own category was later disabled.
                    If Not String.Equals(CStr(row("Category")), category, StringComparison.OrdinalIgnoreCase) AndAlso
                       CLng(Database.Scalar(c, "SELECT COUNT(*) FROM InventoryCategories WHERE Name=@n AND Active=1", "@n", category)) <> 1 Then Throw New ArgumentException("Select an enabled category.")
                    ' Vehicles and non-vehicles store different fields, so switching category
                    ' across that line is refused in both directions.
                    If String.Equals(CStr(row("Category")), "Vehicles", StringComparison.OrdinalIgnoreCase) <> vehicleCategory Then Throw New ArgumentException("Vehicle records cannot be converted to or from other asset categories.")
                    ' row("Status") is the derived status from Query. Installed equipment must
                    ' keep the "Vehicle assigned" status and its division until
                    ' ReturnInTransaction clears VehicleAssetId.
                    If CStr(row("Status")) = "Vehicle assigned" AndAlso (status <> "Vehicle assigned" OrElse Not String.Equals(CStr(row("Division")), division, StringComparison.OrdinalIgnoreCase)) Then Throw New InvalidOperationException("Return this item from its vehicle before changing custody or division.")
                    If status = "Vehicle assigned" AndAlso row.IsNull("VehicleAssetId") Then Throw New ArgumentException("Use Assign to vehicle.")
                    ' fleet("UnitNumber") was already normalised by ValidateFleet, so "unit 12"
                    ' and "12" compare equal here. An issued vehicle keeps its unit number because
                    ' the unit is mirrored onto the employee's record.
                    If vehicleCategory AndAlso Not row.IsNull("EmployeeId") AndAlso CStr(row("UnitNumber")) <> "" AndAlso Not String.Equals(CStr(row("UnitNumber")), fleet("UnitNumber"), StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Return the vehicle before changing its unit number.")
                    ' Issued items keep their status and division until returned; "Issued" can
                    ' only be kept, never newly set, here.
                    If CStr(row("Status")) = "Issued" AndAlso (status <> "Issued" OrElse Not String.Equals(CStr(row("Division")), division, StringComparison.OrdinalIgnoreCase)) Then Throw New InvalidOperationException("Return this asset before changing its status or division.")
                    If status = "Issued" AndAlso row.IsNull("EmployeeId") Then Throw New InvalidOperationException("Use Issue to employee.")
                    ' "Vehicle assigned" is derived from VehicleAssetId, so the stored Status for
                    ' installed items is written as "Available".
                    Database.Execute(c, "UPDATE AgencyAssets SET AssetTag=@tag,ItemName=@name,Category=@cat,Division=@div,SerialNumber=@serial,Manufacturer=@make,Model=@model,Condition=@condition,Location=@loc,AcquiredDate=@acq,InspectionDue=@due,Notes=@notes,Status=@status,Revision=Revision+1,UpdatedUtc=@t WHERE Id=@i AND Revision=@r",
                        "@tag", tag, "@name", item, "@cat", category, "@div", division, "@serial", serial, "@make", manufacturer, "@model", model, "@condition", condition, "@loc", location, "@acq", acquired, "@due", inspection, "@notes", notes, "@status", If(status = "Vehicle assigned", "Available", status), "@t", Database.NowUtc(), "@i", id, "@r", revision)
                    SaveExtras(c, id, purchaseCost, currentValue, fleet)
                    ' Writes the vehicle's unit number back onto the holder's employee record, and
                    ' repeats the one-vehicle-per-employee and unit-uniqueness checks.
                    If vehicleCategory AndAlso Not row.IsNull("EmployeeId") Then SetEmployeeUnit(c, CLng(row("EmployeeId")), fleet("UnitNumber"), id)
                    ' The detail records the prior snapshot, status and division; the snapshot
                    ' column holds the row as it is after the update.
                    Log(c, s, id, If(row.IsNull("EmployeeId"), CType(Nothing, Long?), CType(CLng(row("EmployeeId")), Long?)), "Updated", "Prior: " & Snapshot(row) & " | Status " & CStr(row("Status")) & " | Division " & CStr(row("Division")), Snapshot(Find(c, s, id)))
                End If
                ' Custom values are saved after the main row in the same transaction, so a failure
                ' in them undoes the whole save.
                If custom IsNot Nothing Then InventoryFormRules.SaveValues(c, s, id, category, custom)
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Lists issuable stock for an employee: stored Status Available, no lifecycle, not installed
    ''' in a vehicle, and for vehicles a unit number set. It also requires the employee's division
    ''' or Agency. A category of "*" means any category. The employee must be active and within the
    ''' caller's scope.
    ''' </summary>
    Friend Shared Function AvailableFor(s As UserSession, emp As Long, category As String) As DataTable
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s, True) : Dim division = EmployeeDivision(c, s, emp)
            Dim rows = Database.Table(c, Query & " WHERE a.Status='Available' AND a.Lifecycle='' AND a.VehicleAssetId IS NULL AND (a.Category<>'Vehicles' COLLATE NOCASE OR a.UnitNumber<>'') AND (a.Division=@d COLLATE NOCASE OR a.Division='Agency' COLLATE NOCASE) AND (@cat='*' OR a.Category=@cat COLLATE NOCASE) ORDER BY a.Category,a.ItemName,a.AssetTag", "@d", division, "@cat", category)
            Dim filtered = rows.Clone()
            For Each row As DataRow In rows.Rows
                If AllowedRow(c, s, row) Then filtered.ImportRow(row)
            Next
            Return filtered
        End Using
    End Function

    ''' <summary>
    ''' Returns the division of an active employee within the caller's division scope; it throws for
    ''' an inactive, missing or out-of-scope employee.
    ''' </summary>
    Private Shared Function EmployeeDivision(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession, emp As Long) As String
        Dim rows = Database.Table(c, "SELECT Division FROM Employees WHERE Id=@i AND Active=1", "@i", emp)
        If rows.Rows.Count <> 1 OrElse Not DivisionAllowed(s, CStr(rows.Rows(0)("Division"))) Then _
            Throw New UnauthorizedAccessException("Employee is inactive or outside your asset scope.")
        Return CStr(rows.Rows(0)("Division"))
    End Function

    ''' <summary>
    ''' Issues an asset on the caller's transaction and returns the asset's snapshot. When context
    ''' is given, context, contextId and fieldId identify the form field requesting the issue, so
    ''' that field can issue only one item per employee.
    ''' </summary>
    Friend Shared Function IssueInTransaction(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession,
                                             id As Long, revision As Integer, emp As Long, category As String,
                                             note As String, Optional context As String = "", Optional contextId As String = "", Optional fieldId As String = "") As String
        Demand(c, s, True) : InventoryRoleAccess.AssertAllowed(c, s, "InventoryIssue")
        Dim row = Find(c, s, id), empDivision = EmployeeDivision(c, s, emp)
        ' The derived Status must be exactly Available, so items with a lifecycle or installed in
        ' a vehicle are refused here.
        If CInt(row("Revision")) <> revision OrElse CStr(row("Status")) <> "Available" Then Throw New InvalidOperationException("This asset is no longer available. Refresh the list.")
        ' Agency-owned assets may go to any division; others only to an employee of the same
        ' division.
        If Not String.Equals(CStr(row("Division")), empDivision, StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(CStr(row("Division")), "Agency", StringComparison.OrdinalIgnoreCase) Then _
            Throw New InvalidOperationException("Asset and employee divisions must match, or the asset must belong to Agency.")
        If category <> "*" AndAlso Not String.Equals(category, CStr(row("Category")), StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Asset category does not match the form field.")
        If note.Length > 1000 Then Throw New ArgumentException("Issue note is too long.")
        ' Duplicate guard uses the history table: a prior "Issued" entry for the same context,
        ' contextId, fieldId and employee blocks a second issue through that field.
        If context <> "" AndAlso CLng(Database.Scalar(c, "SELECT COUNT(*) FROM AgencyAssetHistory WHERE ContextKind=@k AND ContextId=@i AND FieldId=@f AND EmployeeId=@e AND Action='Issued'",
                                                     "@k", context, "@i", contextId, "@f", fieldId, "@e", emp)) > 0 Then _
            Throw New InvalidOperationException("An item has already been issued for this field. Use a new issuance form or field for another item.")
        ' The WHERE repeats the availability and revision tests, so a concurrent change leaves
        ' zero rows updated and the call fails.
        If Database.Execute(c, "UPDATE AgencyAssets SET EmployeeId=@e,Status='Issued',Revision=Revision+1,UpdatedUtc=@t WHERE Id=@i AND Status='Available' AND VehicleAssetId IS NULL AND Revision=@r", "@e", emp, "@t", Database.NowUtc(), "@i", id, "@r", revision) <> 1 Then _
            Throw New InvalidOperationException("Asset changed.")
        If String.Equals(CStr(row("Category")), "Vehicles", StringComparison.OrdinalIgnoreCase) Then
            ' This check runs after the UPDATE, so a throw here relies on the caller's rollback to
            ' undo the custody change.
            If CStr(row("UnitNumber")) = "" Then Throw New ArgumentException("Complete the vehicle record and unit number before issuing it.")
            SetEmployeeUnit(c, emp, CStr(row("UnitNumber")), id)
        End If
        ' The snapshot comes from the row read before the update; it holds no status, so it still
        ' describes the issued item.
        Dim detail = Snapshot(row)
        Log(c, s, id, emp, "Issued", note, detail, context, contextId, fieldId)
        ' The notification is written on the same connection and transaction, so it is rolled back
        ' if the issue fails.
        CommunicationStore.NotifyEmployee(c, emp, "Assets", "Equipment issued", detail & vbLf & "Review your assigned equipment in Inventory & Assets.")
        Return detail
    End Function
    ''' <summary>
    ''' Confirms that an asset is already issued to this employee in the given category and returns
    ''' its snapshot, without changing anything. Unlike IssueInTransaction, "*" is not treated as a
    ''' wildcard here.
    ''' </summary>
    Friend Shared Function LinkIssuedInTransaction(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession,
                                                   id As Long, revision As Integer, emp As Long, category As String) As String
        Demand(c, s, True) : InventoryRoleAccess.AssertAllowed(c, s, "InventoryIssue")
        Dim row = Find(c, s, id)
        ' Called only for its checks: the employee must be active and within the caller's scope.
        EmployeeDivision(c, s, emp)
        If CInt(row("Revision")) <> revision OrElse row.IsNull("EmployeeId") OrElse CLng(row("EmployeeId")) <> emp OrElse
           CStr(row("Status")) <> "Issued" OrElse Not String.Equals(CStr(row("Category")), category, StringComparison.OrdinalIgnoreCase) Then _
            Throw New InvalidOperationException("Item is no longer issued to this employee in the required category.")
        Return Snapshot(row)
    End Function
    ''' <summary>
    ''' Standalone issue with its own transaction. Category "*" and no form context mean any
    ''' category and no duplicate-field check.
    ''' </summary>
    Public Shared Sub Issue(s As UserSession, id As Long, revision As Integer, emp As Long, note As String)
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Database.Execute(c, "BEGIN IMMEDIATE")
            Try : IssueInTransaction(c, s, id, revision, emp, "*", note) : Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    Public Shared Sub ReturnItem(s As UserSession, id As Long, revision As Integer, condition As String, status As String, note As String)
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Database.Execute(c, "BEGIN IMMEDIATE")
            Try : ReturnInTransaction(c, s, id, revision, condition, status, note) : Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    ''' <summary>
    ''' Ends custody on the caller's transaction. status is where the item goes next (Available or
    ''' Maintenance). condition and note are required, up to 160 and 1000 characters.
    ''' </summary>
    Friend Shared Sub ReturnInTransaction(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession, id As Long, revision As Integer,
                                          condition As String, status As String, note As String)
        If Not {"Available", "Maintenance"}.Contains(status) OrElse condition.Trim() = "" OrElse condition.Length > 160 OrElse note.Trim() = "" OrElse note.Length > 1000 Then _
                Throw New ArgumentException("Enter return condition, destination and reason.")
            Demand(c, s, True) : InventoryRoleAccess.AssertAllowed(c, s, "InventoryReturn")
            Dim row = Find(c, s, id)
            ' Accepts either custody state, using the derived Status from Query.
            If CInt(row("Revision")) <> revision OrElse Not {"Issued", "Vehicle assigned"}.Contains(CStr(row("Status"))) Then Throw New InvalidOperationException("Asset changed or is not assigned.")
            ' Installed equipment is returned by clearing VehicleAssetId. History is logged on
            ' both the item and the vehicle, and the method returns early, so no employee is
            ' notified.
            If Not row.IsNull("VehicleAssetId") Then
                Database.Execute(c, "UPDATE AgencyAssets SET VehicleAssetId=NULL,Status=@s,Condition=@c,Revision=Revision+1,UpdatedUtc=@t WHERE Id=@i AND Revision=@r", "@s", status, "@c", condition, "@t", Database.NowUtc(), "@i", id, "@r", revision)
                Log(c, s, id, Nothing, "Returned from vehicle", "Unit " & CStr(row("AssignedUnit")) & " | " & condition & " | " & note, Snapshot(row))
                ' The vehicle row is read directly with Query rather than Find, only to build its
                ' snapshot.
                Dim vehicleRow = Database.Table(c, Query & " WHERE a.Id=@i", "@i", CLng(row("VehicleAssetId"))).Rows(0)
                Log(c, s, CLng(row("VehicleAssetId")), Nothing, "Equipment removed", Snapshot(row) & " | " & note, Snapshot(vehicleRow))
                OnboardingStore.ClearAssetLink(c, s, id) : Return
        End If
            Dim emp = CLng(row("EmployeeId"))
            ' When a vehicle comes back, the employee's unit number is cleared only if it still
            ' names this vehicle, written either bare or with the "Unit " prefix.
            If String.Equals(CStr(row("Category")), "Vehicles", StringComparison.OrdinalIgnoreCase) AndAlso CStr(row("UnitNumber")) <> "" Then _
                Database.Execute(c, "UPDATE Employees SET UnitNumber='',UpdatedUtc=@t WHERE Id=@e AND Active=1 AND (UnitNumber=@unit COLLATE NOCASE OR UnitNumber='Unit '||@unit COLLATE NOCASE)", "@t", Database.NowUtc(), "@e", emp, "@unit", CStr(row("UnitNumber")))
            Database.Execute(c, "UPDATE AgencyAssets SET EmployeeId=NULL,Status=@s,Condition=@c,Revision=Revision+1,UpdatedUtc=@t WHERE Id=@i AND Revision=@r", "@s", status, "@c", condition, "@t", Database.NowUtc(), "@i", id, "@r", revision)
            Log(c, s, id, emp, "Returned", condition & " | " & note, Snapshot(row))
            CommunicationStore.NotifyEmployee(c, emp, "Assets", "Equipment returned", Snapshot(row))
            OnboardingStore.ClearAssetLink(c, s, id)
    End Sub
    ''' <summary>
    ''' Returns items issued to the employee, plus equipment installed in a vehicle issued to that
    ''' employee, after an employee-access check and AllowedRow filtering.
    ''' </summary>
    Public Shared Function ForEmployee(s As UserSession, emp As Long) As DataTable
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            If Not StoreAuth.SessionIsCurrent(c, s) Then Throw New UnauthorizedAccessException()
            ' With no inventory access, the result is an empty table that still has Query's
            ' columns, so bound grids keep their layout.
            If InventoryPolicy.Mode(c, s) = "None" Then Return Database.Table(c, Query & " WHERE 1=0")
            StoreTime.AssertEmployeeAccess(c, s, emp)
            Dim rows = Database.Table(c, Query & " WHERE (a.EmployeeId=@e AND a.Status='Issued') OR (v.EmployeeId=@e AND v.Status='Issued') ORDER BY a.Category,a.ItemName", "@e", emp)
            Dim filtered = rows.Clone()
            For Each row As DataRow In rows.Rows
                If AllowedRow(c, s, row) Then filtered.ImportRow(row)
            Next
            Return filtered
        End Using
    End Function

    ''' <summary>
    ''' Example: " unit 12b " becomes "12B". Only a leading "Unit " followed by a space is stripped.
    ''' </summary>
    Friend Shared Function NormalizeUnit(value As String) As String
        Dim nominal = value.Trim() : If nominal.StartsWith("Unit ", StringComparison.OrdinalIgnoreCase) Then nominal = nominal.Substring(5).Trim()
        Return nominal.ToUpperInvariant()
    End Function
    ''' <summary>
    ''' Every key in FleetFields must be present, because the Dictionary indexer throws for a
    ''' missing key. Values are trimmed and normalised in place, and Save then stores the changed
    ''' dictionary.
    ''' </summary>
    Private Shared Sub ValidateFleet(fleet As Dictionary(Of String, String))
        If fleet Is Nothing Then Throw New ArgumentException("Use the vehicle editor.")
        Dim d As Date, number As Integer
        For Each key In FleetFields
            fleet(key) = fleet(key).Trim()
            If fleet(key).Length > 160 OrElse fleet(key).Any(AddressOf Char.IsControl) Then Throw New ArgumentException("Vehicle fields must be one line and no longer than 160 characters.")
        Next
        fleet("UnitNumber") = NormalizeUnit(fleet("UnitNumber"))
        If fleet("UnitNumber") = "" OrElse fleet("UnitNumber").Length > 30 Then Throw New ArgumentException("Enter a unit number of up to 30 characters.")
        fleet("VIN") = fleet("VIN").ToUpperInvariant()
        If fleet("VIN") <> "" Then
            ' Standard VIN alphabet: 17 characters of digits and letters, without I, O and Q. A
            ' blank VIN is allowed.
            If fleet("VIN").Length <> 17 OrElse fleet("VIN").Any(Function(ch) Not "ABCDEFGHJKLMNPRSTUVWXYZ0123456789".Contains(ch)) Then Throw New ArgumentException("VIN must be 17 valid VIN characters or blank if not known.")
        End If
        For Each field In {"RegistrationExpires", "InsuranceEffective", "InsuranceExpires", "LastService", "NextService"}
            If fleet(field) <> "" AndAlso Not Date.TryParseExact(fleet(field), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Throw New ArgumentException("Enter vehicle dates as MM-DD-YYYY or leave blank.")
        Next
        ' Both dates are already validated as yyyy-MM-dd, so an ordinal string comparison gives
        ' calendar order.
        If fleet("InsuranceEffective") <> "" AndAlso fleet("InsuranceExpires") <> "" AndAlso String.CompareOrdinal(fleet("InsuranceExpires"), fleet("InsuranceEffective")) < 0 Then Throw New ArgumentException("Insurance expiration cannot precede the effective date.")
        ' The upper bound moves with the clock: two years past the current year.
        If fleet("VehicleYear") <> "" AndAlso (Not Integer.TryParse(fleet("VehicleYear"), number) OrElse number < 1900 OrElse number > Date.Today.Year + 2) Then Throw New ArgumentException("Enter a valid model year.")
        If fleet("Mileage") <> "" AndAlso (Not Integer.TryParse(fleet("Mileage"), number) OrElse number < 0) Then Throw New ArgumentException("Mileage must be a nonnegative whole number.")
        ' Parsed only to validate; the Deductible text itself is stored as typed.
        If fleet("Deductible") <> "" Then ParseMoney(fleet("Deductible"))
    End Sub
    ''' <summary>
    ''' A blank value gives DBNull. Otherwise the amount is parsed in the current culture, allowing
    ''' a currency symbol, thousands separators and a sign, and must be between 0 and 100,000,000.
    ''' It is rounded to two places, away from zero, and returned as Double. Example: "$1,234.565"
    ''' in a culture using "$", "," and "." gives 1234.57.
    ''' </summary>
    Friend Shared Function ParseMoney(value As String) As Object
        If value.Trim() = "" Then Return DBNull.Value
        Dim amount As Decimal
        Dim styles = Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or
                     Globalization.NumberStyles.AllowTrailingSign Or Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowThousands Or
                     Globalization.NumberStyles.AllowCurrencySymbol
        If Not Decimal.TryParse(value, styles, Globalization.CultureInfo.CurrentCulture, amount) OrElse amount < 0 OrElse amount > 100000000D Then Throw New ArgumentException("Enter a nonnegative dollar amount, or leave blank if unknown.")
        Return Convert.ToDouble(Math.Round(amount, 2, MidpointRounding.AwayFromZero))
    End Function
    ''' <summary>
    ''' Costs are always written. Fleet columns are written one UPDATE per key, and only when fleet
    ''' is supplied; the column name comes from FleetFields, never from the caller.
    ''' </summary>
    Private Shared Sub SaveExtras(c As Microsoft.Data.Sqlite.SqliteConnection, id As Long, cost As Object, value As Object, fleet As Dictionary(Of String, String))
        Database.Execute(c, "UPDATE AgencyAssets SET PurchaseCost=@cost,CurrentValue=@value WHERE Id=@id", "@cost", cost, "@value", value, "@id", id)
        If fleet IsNot Nothing Then
            For Each key In FleetFields : Database.Execute(c, "UPDATE AgencyAssets SET " & key & "=@v WHERE Id=@id", "@v", fleet(key), "@id", id) : Next
        End If
    End Sub
    ''' <summary>
    ''' Keeps the employee record's UnitNumber in step with the vehicle issued to them. An employee
    ''' may hold only one vehicle, and no other active employee may already list the unit, bare or
    ''' with the "Unit " prefix.
    ''' </summary>
    Private Shared Sub SetEmployeeUnit(c As Microsoft.Data.Sqlite.SqliteConnection, emp As Long, unit As String, vehicleId As Long)
        If CLng(Database.Scalar(c, "SELECT COUNT(*) FROM AgencyAssets WHERE Category='Vehicles' COLLATE NOCASE AND EmployeeId=@e AND Id<>@id", "@e", emp, "@id", vehicleId)) > 0 Then Throw New InvalidOperationException("Return the employee's existing vehicle first.")
        If CLng(Database.Scalar(c, "SELECT COUNT(*) FROM Employees WHERE Active=1 AND Id<>@e AND (TRIM(UnitNumber)=@u COLLATE NOCASE OR TRIM(UnitNumber)='Unit '||@u COLLATE NOCASE)", "@e", emp, "@u", unit)) > 0 Then _
            Throw New InvalidOperationException("This unit is already listed on another active employee's personnel record. Resolve that assignment first.")
        ' The UPDATE touches only active employees, so an affected-row count other than 1 means
        ' the employee is inactive or missing.
        If Database.Execute(c, "UPDATE Employees SET UnitNumber=@u,UpdatedUtc=@t WHERE Id=@e AND Active=1", "@u", unit, "@t", Database.NowUtc(), "@e", emp) <> 1 Then _
            Throw New InvalidOperationException("The assigned employee is inactive; return the vehicle first.")
    End Sub
    ''' <summary>
    ''' Lets personnel edits change a unit number only when the employee holds no vehicle with a
    ''' unit, and the new unit does not belong to a registered, non-retired vehicle. Comparing
    ''' normalised values means "Unit 12" and "12" count as no change.
    ''' </summary>
    Friend Shared Sub ValidatePersonnelUnit(c As Microsoft.Data.Sqlite.SqliteConnection, emp As Long, oldUnit As String, newUnit As String)
        If Not String.Equals(NormalizeUnit(oldUnit), NormalizeUnit(newUnit), StringComparison.OrdinalIgnoreCase) Then
            If CLng(Database.Scalar(c, "SELECT COUNT(*) FROM AgencyAssets WHERE Category='Vehicles' COLLATE NOCASE AND EmployeeId=@e AND UnitNumber<>''", "@e", emp)) > 0 Then _
                Throw New InvalidOperationException("Return or reassign the vehicle in Inventory & Assets before changing this unit number.")
            If newUnit.Trim() <> "" AndAlso CLng(Database.Scalar(c, "SELECT COUNT(*) FROM AgencyAssets WHERE Category='Vehicles' COLLATE NOCASE AND UnitNumber=@u COLLATE NOCASE AND Status<>'Retired'", "@u", NormalizeUnit(newUnit))) > 0 Then _
                Throw New InvalidOperationException("Assign this registered vehicle through Inventory & Assets to update the personnel record and schedule.")
        End If
    End Sub
    ''' <summary>
    ''' Candidate vehicles come from List, so they are already scope-filtered. A vehicle qualifies
    ''' when it has a unit, a status of Available, Issued or Maintenance, and the same division as
    ''' the asset; any vehicle qualifies when the asset belongs to Agency.
    ''' </summary>
    Public Shared Function VehiclesFor(s As UserSession, asset As DataRow) As DataTable
        Dim rows = List(s), filtered = rows.Clone()
        For Each row As DataRow In rows.Rows
            If String.Equals(CStr(row("Category")), "Vehicles", StringComparison.OrdinalIgnoreCase) AndAlso CStr(row("UnitNumber")) <> "" AndAlso
               {"Available", "Issued", "Maintenance"}.Contains(CStr(row("Status"))) AndAlso (String.Equals(CStr(asset("Division")), CStr(row("Division")), StringComparison.OrdinalIgnoreCase) OrElse String.Equals(CStr(asset("Division")), "Agency", StringComparison.OrdinalIgnoreCase)) Then filtered.ImportRow(row)
        Next
        ' The added FullName column is a display label, for example "Unit 12 — Patrol car".
        filtered.Columns.Add("FullName", GetType(String))
        For Each row As DataRow In filtered.Rows : row("FullName") = "Unit " & CStr(row("UnitNumber")) & " — " & CStr(row("ItemName")) : Next
        Return filtered
    End Function
    ''' <summary>
    ''' Installs a non-vehicle asset into a vehicle. The asset must be Available at the given
    ''' revision. The vehicle must be registered with a unit and be Available, Issued or
    ''' Maintenance. Division rules match issuing.
    ''' </summary>
    Public Shared Sub AssignToVehicle(s As UserSession, id As Long, revision As Integer, vehicleId As Long, note As String)
        If note.Length > 1000 Then Throw New ArgumentException("Assignment note is too long.")
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s, True) : Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                InventoryRoleAccess.AssertAllowed(c, s, "InventoryVehicleAssign")
                Dim row = Find(c, s, id), vehicle = Find(c, s, vehicleId)
                ' An asset cannot be installed in itself, and vehicles cannot be installed in
                ' other vehicles.
                If id = vehicleId OrElse String.Equals(CStr(row("Category")), "Vehicles", StringComparison.OrdinalIgnoreCase) OrElse CStr(row("Status")) <> "Available" OrElse CInt(row("Revision")) <> revision Then Throw New InvalidOperationException("Select an available non-vehicle asset.")
                If Not String.Equals(CStr(vehicle("Category")), "Vehicles", StringComparison.OrdinalIgnoreCase) OrElse CStr(vehicle("UnitNumber")) = "" OrElse Not {"Available", "Issued", "Maintenance"}.Contains(CStr(vehicle("Status"))) Then Throw New InvalidOperationException("Select an active registered vehicle.")
                If Not String.Equals(CStr(row("Division")), CStr(vehicle("Division")), StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(CStr(row("Division")), "Agency", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("Asset and vehicle divisions must match, or the asset must belong to Agency.")
                ' Only VehicleAssetId is set; the stored Status stays Available, and Query then
                ' reports it as "Vehicle assigned".
                If Database.Execute(c, "UPDATE AgencyAssets SET VehicleAssetId=@v,Revision=Revision+1,UpdatedUtc=@t WHERE Id=@i AND Revision=@r AND VehicleAssetId IS NULL AND Status='Available'", "@v", vehicleId, "@t", Database.NowUtc(), "@i", id, "@r", revision) <> 1 Then Throw New InvalidOperationException("Asset changed.")
                ' Both sides get a history entry, so the item and the vehicle each show the
                ' installation.
                Log(c, s, id, Nothing, "Assigned to vehicle", "Unit " & CStr(vehicle("UnitNumber")) & " | " & note, Snapshot(row))
                Log(c, s, vehicleId, Nothing, "Equipment installed", Snapshot(row) & " | " & note, Snapshot(vehicle))
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    ''' <summary>
    ''' Find on the vehicle id applies the scope check. The result is the equipment installed in
    ''' that vehicle, filtered row by row.
    ''' </summary>
    Public Shared Function VehicleEquipment(s As UserSession, id As Long) As DataTable
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s) : Find(c, s, id)
            Dim rows = Database.Table(c, Query & " WHERE a.VehicleAssetId=@i ORDER BY a.Category,a.ItemName", "@i", id), filtered = rows.Clone()
            For Each row As DataRow In rows.Rows
                If AllowedRow(c, s, row) Then filtered.ImportRow(row)
            Next
            Return filtered
        End Using
    End Function
    ''' <summary>
    ''' Returns the snapshot of the latest item issued through this personnel field, or an empty
    ''' string when none exists. With no inventory access it returns an empty string before Demand
    ''' runs, so that case does not throw.
    ''' </summary>
    Friend Shared Function PersonnelIssueSnapshot(s As UserSession, emp As Long, fieldId As String) As String
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            If InventoryPolicy.Mode(c, s) = "None" Then Return ""
            Demand(c, s) : If Not PersonnelFiles.Allowed(s) Then Throw New UnauthorizedAccessException()
            StoreTime.AssertEmployeeAccess(c, s, emp)
            ' Convert.ToString turns a missing or NULL scalar into an empty string.
            Return FormIssue(c, "Personnel", emp.ToString(Globalization.CultureInfo.InvariantCulture), fieldId, emp)
        End Using
    End Function
    ''' <summary>
    ''' Issues an asset through a personnel-file field. The field must be one of the employee's
    ''' current template fields and be an asset field. Its category is taken from the field's
    ''' Choices, and the issue is recorded with context "Personnel" and the employee id, so each
    ''' field issues once.
    ''' </summary>
    Friend Shared Function IssuePersonnelField(s As UserSession, emp As Long, fieldId As String, assetId As Long, revision As Integer, note As String) As String
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s, True) : If Not PersonnelFiles.Allowed(s) Then Throw New UnauthorizedAccessException()
            StoreTime.AssertEmployeeAccess(c, s, emp)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' The template list is read before the issue so that only fields currently on this
                ' employee's form can issue.
                Dim field = PersonnelTemplates.List(s, emp).AsEnumerable().FirstOrDefault(Function(r) CStr(r("Id")) = fieldId)
                If field Is Nothing OrElse Not IsAssetField(CStr(field("FieldKind")), CStr(field("Choices"))) Then _
                    Throw New InvalidOperationException("This field is not an active asset issuance field.")
                Dim detail = IssueInTransaction(c, s, assetId, revision, emp, FieldCategory(CStr(field("Choices"))), note, "Personnel", emp.ToString(Globalization.CultureInfo.InvariantCulture), fieldId)
                Database.Execute(c, "COMMIT") : Return detail
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Function
    ''' <summary>
    ''' Looks up the snapshot of the latest "Issued" history row for a form field, matched by
    ''' context kind, context id, field id and employee.
    ''' </summary>
    Friend Shared Function FormIssue(c As Microsoft.Data.Sqlite.SqliteConnection, kind As String, contextId As String, fieldId As String, emp As Long) As String
        Return Convert.ToString(Database.Scalar(c, "SELECT ItemSnapshot FROM AgencyAssetHistory WHERE ContextKind=@k AND ContextId=@i AND FieldId=@f AND EmployeeId=@e AND Action='Issued' ORDER BY Id DESC LIMIT 1",
                                               "@k", kind, "@i", contextId, "@f", fieldId, "@e", emp))
    End Function
    ''' <summary>
    ''' target picks the lifecycle state. Available and Maintenance clear the lifecycle. Damaged,
    ''' Missing, Disposed and Deleted set it. A reason of 1 to 1000 characters is required.
    ''' </summary>
    Friend Shared Sub ChangeLifecycle(s As UserSession, id As Long, revision As Integer, target As String, reason As String)
        If Not {"Available", "Maintenance", "Damaged", "Missing", "Disposed", "Deleted"}.Contains(target) OrElse reason.Trim() = "" OrElse reason.Length > 1000 Then _
            Throw New ArgumentException("Select a status and enter a reason (1–1000 characters).")
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s, True) : Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                InventoryRoleAccess.AssertAllowed(c, s, "InventoryLifecycle")
                Dim row = Find(c, s, id), previous = CStr(row("Status"))
                ' Deleting, and moving an item out of Deleted, both need the delete right.
                If target = "Deleted" OrElse previous = "Deleted" Then If Not InventoryPolicy.CanDelete(c, s) Then Throw New UnauthorizedAccessException("Only a Sheriff or Major Command account can delete or restore assets.")
                If CInt(row("Revision")) <> revision Then Throw New InvalidOperationException("Asset changed; refresh first.")
                ' Assigned means issued to an employee or installed in a vehicle.
                Dim assigned = Not row.IsNull("EmployeeId") OrElse Not row.IsNull("VehicleAssetId")
                ' Assigned items may be marked Damaged, Missing or Available, but must be returned
                ' before Disposed, Deleted or Maintenance.
                If assigned AndAlso {"Disposed", "Deleted", "Maintenance"}.Contains(target) Then _
                    Throw New InvalidOperationException("Resolve any missing/damaged status and return the assigned asset before disposal, deletion or maintenance.")
                ' A vehicle with installed equipment cannot be disposed of or deleted.
                If {"Disposed", "Deleted"}.Contains(target) AndAlso CLng(Database.Scalar(c, "SELECT COUNT(*) FROM AgencyAssets WHERE VehicleAssetId=@i", "@i", id)) > 0 Then _
                    Throw New InvalidOperationException("Return installed equipment before disposing of or deleting the vehicle.")
                ' Stored status: assigned items keep Issued, or Available when installed in a
                ' vehicle. Otherwise Available/Maintenance store themselves, Disposed/Deleted
                ' store Retired, and Damaged/Missing store Maintenance. Example: unassigned,
                ' target Damaged gives Lifecycle "Damaged" and Status "Maintenance". An issued
                ' item marked Missing gives "Missing" and "Issued".
                Dim lifecycle = If({"Available", "Maintenance"}.Contains(target), "", target), lifecycleStatus = If(assigned, If(row.IsNull("EmployeeId"), "Available", "Issued"), If(lifecycle = "", target, If({"Disposed", "Deleted"}.Contains(lifecycle), "Retired", "Maintenance")))
                If Database.Execute(c, "UPDATE AgencyAssets SET Lifecycle=@l,Status=@s,Revision=Revision+1,UpdatedUtc=@t WHERE Id=@i AND Revision=@r", "@l", lifecycle, "@s", lifecycleStatus, "@t", Database.NowUtc(), "@i", id, "@r", revision) <> 1 Then Throw New InvalidOperationException("Asset changed.")
                ' previous is the derived Status, so the detail shows, for example, "Damaged →
                ' Available".
                Log(c, s, id, If(row.IsNull("EmployeeId"), CType(Nothing, Long?), CType(CLng(row("EmployeeId")), Long?)), "Lifecycle: " & target, previous & " → " & target & " | Custody: " & CStr(row("AssignedTo")) & " | " & reason.Trim(), Snapshot(row))
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    ''' <summary>
    ''' Lists active fields for the asset's category plus "*" fields, except that Vehicles do not
    ''' receive "*" fields. Fields without a stored value come back as an empty string.
    ''' </summary>
    Friend Shared Function CustomValues(s As UserSession, id As Long) As DataTable
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            Demand(c, s) : Dim row = Find(c, s, id)
            Return Database.Table(c, "SELECT f.Id,f.Label,f.Kind,COALESCE(v.Value,'') AS Value FROM InventoryFields f LEFT JOIN InventoryFieldValues v ON v.FieldId=f.Id AND v.AssetId=@i WHERE f.Active=1 AND (f.Category=@c COLLATE NOCASE OR (f.Category='*' AND @c<>'Vehicles' COLLATE NOCASE)) ORDER BY f.Category,f.Label", "@i", id, "@c", CStr(row("Category")))
        End Using
    End Function
    ''' <summary>
    ''' Saves form-field values at the given revision and bumps Revision, so other open editors must
    ''' refresh. Deleted assets are refused.
    ''' </summary>
    Friend Shared Sub SaveCustomValues(s As UserSession, id As Long, revision As Integer, values As Dictionary(Of Long, String))
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s, True) : Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                InventoryRoleAccess.AssertAllowed(c, s, "InventoryEdit")
                Dim row = Find(c, s, id)
                If CInt(row("Revision")) <> revision OrElse CStr(row("Lifecycle")) = "Deleted" Then Throw New InvalidOperationException("Asset changed or deleted.")
                InventoryFormRules.SaveValues(c, s, id, CStr(row("Category")), values)
                ' Revision is bumped even if no value changed, because the revision check already
                ' ran inside this transaction.
                Database.Execute(c, "UPDATE AgencyAssets SET Revision=Revision+1,UpdatedUtc=@t WHERE Id=@i", "@t", Database.NowUtc(), "@i", id)
                Database.Execute(c, "COMMIT")
            Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    ''' <summary>
    ''' Find runs first for the scope check; "Own assigned" users are then refused even for their
    ''' own items.
    ''' </summary>
    Friend Shared Function AuditHistory(s As UserSession, id As Long) As DataTable
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s) : Find(c, s, id)
            If InventoryPolicy.Mode(c, s) = "Own assigned" Then Throw New UnauthorizedAccessException("Register access is required for audit history.")
            Return Database.Table(c, "SELECT AuditDay AS [Audit date],ActorName AS [Auditor],ActorRank AS Rank,Category,Result,Notes,AssetSnapshot AS [Asset at audit],RecordedUtc AS [Recorded UTC] FROM InventoryAudits WHERE AssetId=@i ORDER BY Id DESC", "@i", id)
        End Using
    End Function
    ''' <summary>
    ''' Demand runs without manage rights; audit permission is checked by CanAudit inside the
    ''' transaction.
    ''' </summary>
    Friend Shared Sub RecordAudit(s As UserSession, id As Long, revision As Integer, result As String, notes As String)
        Using scope = Database.OpenScope() : Dim c = scope.Connection : Demand(c, s) : Database.Execute(c, "BEGIN IMMEDIATE")
            Try : RecordAuditInTransaction(c, s, id, revision, result, notes) : Database.Execute(c, "COMMIT") : Catch : Database.Execute(c, "ROLLBACK") : Throw : End Try
        End Using
    End Sub
    ''' <summary>
    ''' Records a Verified or Discrepancy finding with 1 to 1000 characters of notes, trimmed first,
    ''' on the caller's transaction.
    ''' </summary>
    Friend Shared Sub RecordAuditInTransaction(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession, id As Long,
                                               revision As Integer, result As String, notes As String)
        notes = notes.Trim()
        If Not {"Verified", "Discrepancy"}.Contains(result) OrElse notes.Length = 0 OrElse notes.Length > 1000 Then _
            Throw New ArgumentException("Enter audit result and findings (1–1000 characters).")
        If Not InventoryPolicy.CanAudit(c, s) Then _
            Throw New UnauthorizedAccessException("Your role does not permit inventory audits, or your active personnel link or register access is missing.")
        Dim row = Find(c, s, id)
        ' Only assets with an audit due date are audited, so the category must have an AuditStart
        ' and the asset must not be retired. The status tested is the derived one, so lifecycle
        ' values such as Deleted and Disposed are caught here.
        If CInt(row("Revision")) <> revision OrElse CStr(row("AuditDue")) = "" OrElse {"Deleted", "Disposed", "Retired"}.Contains(CStr(row("Status"))) Then Throw New InvalidOperationException("Asset changed or is not subject to a 90-day audit.")
        ' A missing item cannot be recorded as Verified; a Discrepancy is still allowed.
        If result = "Verified" AndAlso CStr(row("Status")) = "Missing" Then Throw New InvalidOperationException("Resolve the missing status before recording successful verification.")
        ' s.EmployeeId.Value assumes the session has an employee link. The asset snapshot also
        ' records status, condition, custody and location at audit time.
        Dim rank = Convert.ToString(Database.Scalar(c, "SELECT Title FROM Employees WHERE Id=@i", "@i", s.EmployeeId.Value)), assetSnapshot = Snapshot(row) & " | " & CStr(row("Status")) & " | " & CStr(row("Condition")) & " | " & CStr(row("AssignedTo")) & " | " & CStr(row("Location"))
        ' AuditDay uses the local date. A Verified row becomes the new LastAudit in Query, so the
        ' next AuditDue moves to 90 days after this day.
        Database.Execute(c, "INSERT INTO InventoryAudits(AssetId,Category,ActorId,ActorRank,ActorName,AuditDay,RecordedUtc,Result,Notes,AssetSnapshot,Revision) VALUES(@i,@c,@a,@r,@n,date('now','localtime'),@t,@x,@o,@s,@v)", "@i", id, "@c", CStr(row("Category")), "@a", s.Id, "@r", rank, "@n", s.DisplayName, "@t", Database.NowUtc(), "@x", result, "@o", notes, "@s", assetSnapshot, "@v", revision)
        Database.Execute(c, "UPDATE AgencyAssets SET Revision=Revision+1,UpdatedUtc=@t WHERE Id=@i AND Revision=@r", "@t", Database.NowUtc(), "@i", id, "@r", revision)
        Log(c, s, id, Nothing, "90-day audit: " & result, notes, assetSnapshot)
    End Sub
    ''' <summary>
    ''' category and item must already be lower-cased and trimmed to match Query's comparison. The
    ''' result lists the group's auditable assets in one division, visible to the caller and not
    ''' retired.
    ''' </summary>
    Friend Shared Function AuditGroupRows(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession, category As String, item As String, division As String) As DataTable
        Demand(c, s) : If Not InventoryPolicy.CanAudit(c, s) Then Throw New UnauthorizedAccessException("Audit permission required.")
        Dim rows = Database.Table(c, Query & " WHERE lower(trim(a.Category))=@c AND lower(trim(a.ItemName))=@n AND a.Division=@d COLLATE NOCASE ORDER BY a.AssetTag", "@c", category, "@n", item, "@d", division), filtered = rows.Clone()
        For Each row As DataRow In rows.Rows
            If AllowedRow(c, s, row) AndAlso CStr(row("AuditDue")) <> "" AndAlso Not {"Deleted", "Disposed", "Retired"}.Contains(CStr(row("Status"))) Then filtered.ImportRow(row)
        Next
        Return filtered
    End Function
End Class
