''' <summary>
''' Per-category form overrides are stored in InventoryFormRules. Labels and choice lists for
''' standard fields use the keys in CommonKeys, and custom fields use "custom:" followed by the
''' field Id.
''' </summary>
Friend Module InventoryFormRules
    Friend ReadOnly CommonKeys() As String = {"AssetTag", "ItemName", "Division", "SerialNumber", "Manufacturer", "Model", "Condition", "Location", "AcquiredDate", "InspectionDue", "Notes", "PurchaseCost", "CurrentValue", "Status"}
    Friend Function Read(s As UserSession, category As String) As DataTable
        Using scope = Database.OpenScope()
            ' Administrators bypass the inventory mode check. Any other user needs a mode other
            ' than "None" to read the form rules.
            If Not StoreAuth.SessionIsCurrent(scope.Connection, s) OrElse (s.Role <> "Administrator" AndAlso InventoryPolicy.Mode(scope.Connection, s) = "None") Then Throw New UnauthorizedAccessException
            Return Database.Table(scope.Connection, "SELECT FieldKey,Label,Choices FROM InventoryFormRules WHERE Category=@c ORDER BY FieldKey", "@c", category)
        End Using
    End Function
    ''' <summary>
    ''' Matches FieldKey exactly, case included. The caller's default label is used when no override
    ''' row exists.
    ''' </summary>
    Friend Function Caption(rules As DataTable, key As String, defaultLabel As String) As String
        Dim r = rules.AsEnumerable.FirstOrDefault(Function(x) CStr(x("FieldKey")) = key) : Return If(r Is Nothing, defaultLabel, CStr(r("Label")))
    End Function
    Friend Function Choices(rules As DataTable, key As String, Optional fallback As String = "") As String
        Dim r = rules.AsEnumerable.FirstOrDefault(Function(x) CStr(x("FieldKey")) = key) : Return If(r Is Nothing, fallback, CStr(r("Choices")))
    End Function
    ''' <summary>
    ''' A blank option string gives a free-text box. Otherwise the list is a blank entry, then the
    ''' trimmed non-empty options, then the current value. Distinct keeps the first copy of each, so
    ''' options "Good| Fair ||Good" with current "Poor" give "", "Good", "Fair", "Poor". This keeps
    ''' a stored value selectable after it is dropped from the list.
    ''' </summary>
    Friend Function Editor(d As EditorDialog, label As String, current As String, options As String) As Control
        If String.IsNullOrWhiteSpace(options) Then Return d.TextField(label, current)
        Dim choices = {""}.Concat(options.Split("|"c).Select(Function(x) x.Trim()).Where(Function(x) x <> "")).Concat({current}).Distinct(StringComparer.Ordinal).ToArray()
        Return d.ChoiceField(label, choices, current)
    End Function
    ''' <summary>
    ''' Any of the three accepted formats is shown month-first with dashes. Text that cannot be
    ''' parsed is returned unchanged rather than rejected.
    ''' </summary>
    Friend Function DisplayDate(value As String) As String
        Dim parsed As Date
        If Date.TryParseExact(value, {"yyyy-MM-dd", "MM-dd-yyyy", "MM/dd/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then Return parsed.ToString("MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture)
        Return value
    End Function
    ''' <summary>
    ''' Converts user input to the yyyy-MM-dd storage form. Blank input stays blank, and both slash
    ''' and dash month-first input are accepted.
    ''' </summary>
    Friend Function IsoDate(value As String) As String
        value = value.Trim() : If value = "" Then Return ""
        Dim parsed As Date
        If Not Date.TryParseExact(value, {"yyyy-MM-dd", "MM-dd-yyyy", "MM/dd/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then Throw New ArgumentException("Enter a valid date as MM-DD-YYYY.")
        Return parsed.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
    End Function
    Friend Function NewFields(s As UserSession, category As String) As DataTable
        Using scope = Database.OpenScope()
            ' Only users in "Edit register" mode may load blank custom fields for a new asset.
            If Not StoreAuth.SessionIsCurrent(scope.Connection, s) OrElse InventoryPolicy.Mode(scope.Connection, s) <> "Edit register" Then Throw New UnauthorizedAccessException
            ' The category match ignores case. Fields filed under '*' apply to every category
            ' except Vehicles. The constant empty Value column gives the form a slot to fill in.
            Return Database.Table(scope.Connection, "SELECT Id,Label,Kind,'' AS Value FROM InventoryFields WHERE Active=1 AND (Category=@c COLLATE NOCASE OR (Category='*' AND @c<>'Vehicles' COLLATE NOCASE)) ORDER BY Category,Label", "@c", category)
        End Using
    End Function
    Friend Sub SaveRule(s As UserSession, category As String, key As String, label As String, options As String, Optional remove As Boolean = False)
        label = label.Trim() : options = options.Trim()
        ' The key is not trimmed. A non-empty label is required even when removing a rule, because
        ' this check runs before the remove branch.
        If key.Length > 100 OrElse label.Length = 0 OrElse label.Length > 100 OrElse options.Length > 1500 Then Throw New ArgumentException("Enter a field label and valid options (separate choices with |).")
        Using scope = Database.OpenScope()
            Dim c = scope.Connection : InventoryPolicy.DemandAdmin(c, s)
            ' The category must match exactly one InventoryCategories row, so unknown names are
            ' rejected before any write.
            If CLng(Database.Scalar(c, "SELECT count(*) FROM InventoryCategories WHERE Name=@c", "@c", category)) <> 1 Then Throw New ArgumentException("Unknown category.")
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' Removing the row makes Caption and Choices fall back to the caller's defaults.
                ' Otherwise the rule is upserted on (Category, FieldKey).
                If remove Then
                    Database.Execute(c, "DELETE FROM InventoryFormRules WHERE Category=@c AND FieldKey=@k", "@c", category, "@k", key)
                Else
                    Database.Execute(c, "INSERT INTO InventoryFormRules(Category,FieldKey,Label,Choices) VALUES(@c,@k,@l,@o) ON CONFLICT(Category,FieldKey) DO UPDATE SET Label=excluded.Label,Choices=excluded.Choices", "@c", category, "@k", key, "@l", label, "@o", options)
                End If
                ' The audit entry records the key with the new label or a reset marker, and leaves
                ' its old and new value columns empty.
                Database.Audit(c, s.Id, "Inventory form configuration", "InventoryCategory", category, key & " | " & If(remove, "Reset / removed", label), "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Works on the caller's connection and opens no transaction of its own, so the caller decides
    ''' whether all values are saved together.
    ''' </summary>
    Friend Sub SaveValues(c As Microsoft.Data.Sqlite.SqliteConnection, s As UserSession, id As Long, category As String, values As Dictionary(Of Long, String))
        Dim fields = InventoryPolicy.Fields(c, category)
        For Each item In values
            ' Each Id must be an active field for this category. Otherwise the form is treated as
            ' stale and nothing further in the loop is saved.
            Dim field = fields.AsEnumerable.FirstOrDefault(Function(x) CLng(x("Id")) = item.Key AndAlso CInt(x("Active")) = 1)
            If field Is Nothing Then Throw New InvalidOperationException("Form changed; reopen the category form.")
            Dim value = item.Value.Trim(), kind = CStr(field("Kind"))
            ' Dates are normalised first, so the length and kind checks below test the stored
            ' form.
            If kind = "Date" Then value = IsoDate(value)
            Dim number As Decimal
            ' Empty values are always allowed. AndAlso binds tighter than OrElse, so the test
            ' rejects a Number that Decimal.TryParse cannot read, or a Yes / No value that is not
            ' exactly "Yes" or "No", case included.
            If value.Length > 500 OrElse (value <> "" AndAlso (kind = "Number" AndAlso Not Decimal.TryParse(value, number) OrElse kind = "Yes / No" AndAlso {"Yes", "No"}.Contains(value, StringComparer.Ordinal) = False)) Then
                Throw New ArgumentException("Invalid value for " & CStr(field("Label")))
            End If
            Dim old = Convert.ToString(Database.Scalar(c, "SELECT Value FROM InventoryFieldValues WHERE AssetId=@i AND FieldId=@f", "@i", id, "@f", item.Key))
            ' A choice list for a custom field is stored under the rule key "custom:" followed by
            ' the field Id.
            Dim allowedChoices = Convert.ToString(Database.Scalar(c, "SELECT Choices FROM InventoryFormRules WHERE Category=@c AND FieldKey=@k", "@c", category, "@k", "custom:" & item.Key.ToString()))
            ' The list is enforced only when the value changes, so an existing value that was
            ' later removed from the choices can still be saved again.
            If allowedChoices <> "" AndAlso value <> "" AndAlso value <> old AndAlso allowedChoices.Split("|"c).Select(Function(x) x.Trim()).Contains(value, StringComparer.Ordinal) = False Then Throw New ArgumentException("Select an allowed option for " & CStr(field("Label")))
            ' The value is upserted on every pass, but it is audited only when it differs from the
            ' old value. The audit entry records the field label, not the values.
            Database.Execute(c, "INSERT INTO InventoryFieldValues(AssetId,FieldId,Value) VALUES(@i,@f,@v) ON CONFLICT(AssetId,FieldId) DO UPDATE SET Value=excluded.Value", "@i", id, "@f", item.Key, "@v", value)
            If old <> value Then Database.Audit(c, s.Id, "Inventory custom field updated", "AgencyAsset", id.ToString(), CStr(field("Label")), "", "")
        Next
    End Sub
End Module
