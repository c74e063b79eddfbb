Imports System.Text.Json

''' <summary>
''' Tabbed editor for one employee's training rows: it loads them from JSON, checks and saves them
''' back to JSON, recomputes renewal flags and yearly totals whenever a cell, the year or a target
''' changes, and sends the same rows and totals to a print preview.
''' </summary>
Friend NotInheritable Class PersonnelTrainingPanel
    Inherits Panel

    ''' <summary>
    ''' Names of the grid columns and also the keys of each JSON record; the headers and widths
    ''' arrays below follow this order, so all three must stay the same length and in step. The
    ''' computed Renewal column is not listed here, so it is never saved or loaded.
    ''' </summary>
    Private Shared ReadOnly Keys() As String = {
        "Course", "Provider", "Completed", "Expires", "Hours", "CLEE", "Approved",
        "Category", "LiveFirearms", "RacialProfiling", "ImplicitBias", "Deescalation", "Reference"}
    Private ReadOnly grid As DataGridView
    Private ReadOnly summary, detail As Label
    Private ReadOnly yearInput, totalInput, approvedInput As NumericUpDown
    Private ReadOnly addButton, removeButton As Button
    ''' <summary>
    ''' Set while LoadRecords fills the grid and targets so that RefreshTotals, fired by the
    ''' targets' ValueChanged handlers, skips the half-loaded state; LoadRecords runs it once at the
    ''' end.
    ''' </summary>
    Private loading As Boolean

    Public Sub New()
        Dock = DockStyle.Fill
        BackColor = UiKit.Background
        Padding = New Padding(12)

        Dim introduction As New Panel With {.Dock = DockStyle.Top, .Height = 134, .BackColor = Color.White, .Padding = New Padding(14)}
        Dim heading = UiKit.Label("Training & certification register", 18.0!, True, UiKit.Forest)
        heading.Dock = DockStyle.Top : heading.AutoSize = False : heading.Height = 34
        summary = UiKit.Label("", 13.0!, True, UiKit.Forest) : summary.Dock = DockStyle.Top : summary.AutoSize = False : summary.Height = 34
        detail = UiKit.Label("", 9.0!, False, UiKit.Muted) : detail.Dock = DockStyle.Fill : detail.AutoSize = False
        ' Docked controls are laid out in reverse order of adding, so adding detail first and
        ' heading last leaves the heading at the top, the summary under it and the detail filling
        ' the rest.
        introduction.Controls.Add(detail) : introduction.Controls.Add(summary) : introduction.Controls.Add(heading)
        Dim toolbarPanel = UiKit.Toolbar(DockStyle.Top, Nothing)
        yearInput = New NumericUpDown With {.Minimum = 2000, .Maximum = 2100, .Value = Date.Today.Year, .Width = 78}
        totalInput = New NumericUpDown With {.Minimum = 0, .Maximum = 200, .Value = 24, .Width = 65, .DecimalPlaces = 1}
        approvedInput = New NumericUpDown With {.Minimum = 0, .Maximum = 200, .Value = 8, .Width = 65, .DecimalPlaces = 1}
        addButton = UiKit.Button("+ Add course", True, 122) : removeButton = UiKit.Button("Remove row", False, 118)
        toolbarPanel.Controls.AddRange({UiKit.Label("Year", 10.0!, False, Nothing), yearInput, UiKit.Label("CLEE target", 10.0!, False, Nothing), totalInput, UiKit.Label("Approved target", 10.0!, False, Nothing), approvedInput, addButton, removeButton})
        Dim guidance = UiKit.Label("Enter dates as MM-DD-YYYY. Use provider Missouri Sheriffs' Association (MSA), CJIS, or another provider. Enter CLEE credits only for verified courses; special-topic hours are subsets, not extra credits. Scroll right for additional fields.",
                             9.0!, False, UiKit.Muted)
        guidance.Dock = DockStyle.Top : guidance.AutoSize = False : guidance.Height = 54 : guidance.Padding = New Padding(8)

        grid = UiKit.Table()
        ' The grid starts read-only; only SetEditable(True) opens it for editing.
        grid.ReadOnly = True : grid.ClipboardCopyMode = DataGridViewClipboardCopyMode.Disable
        Dim headers As String() = {
            "Course / certification", "Provider", "Completed", "Expiration", "Hours",
            "CLEE hours", "Approved hours", "Core area", "Live firearms", "Racial profiling",
            "Implicit bias", "De-escalation", "Certificate / reference"}
        Dim widths As Integer() = {220, 190, 105, 105, 75, 90, 105, 150, 105, 105, 100, 100, 175}
        For i = 0 To Keys.Length - 1
            grid.Columns.Add(New DataGridViewTextBoxColumn With {
                             .Name = Keys(i), .HeaderText = headers(i), .Width = widths(i), .SortMode = DataGridViewColumnSortMode.NotSortable})
        Next
        ' Renewal is filled by RefreshTotals from the expiration date and is read-only, so typed
        ' text cannot override the computed status.
        grid.Columns.Add(New DataGridViewTextBoxColumn With {
                         .Name = "Renewal", .HeaderText = "Renewal status", .Width = 130, .ReadOnly = True, .SortMode = DataGridViewColumnSortMode.NotSortable})

        Controls.Add(UiKit.TableCard(grid))
        Controls.Add(guidance)
        Controls.Add(toolbarPanel)
        ' Same reverse-order docking: the introduction ends up topmost, then the toolbar, then the
        ' guidance, with the table card added first.
        Controls.Add(introduction)
        ' Adds an empty row and opens its course cell for typing at once.
        AddHandler addButton.Click, Sub()
                                        Dim index = grid.Rows.Add()
                                        grid.CurrentCell = grid.Rows(index).Cells(0)
                                        grid.BeginEdit(True)
                                    End Sub
        AddHandler removeButton.Click, Sub()
                                           ' Removal only happens when a row is selected and the
                                           ' user confirms; totals are refreshed either way.
                                           If grid.CurrentRow IsNot Nothing AndAlso
                                               MessageBox.Show("Remove the selected course from this register? Save changes to confirm.", "Training record", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                                               grid.Rows.Remove(grid.CurrentRow)
                                           End If
                                           RefreshTotals()
                                       End Sub
        AddHandler grid.CellEndEdit, Sub() RefreshTotals()
        AddHandler yearInput.ValueChanged, Sub() RefreshTotals()
        AddHandler totalInput.ValueChanged, Sub() RefreshTotals()
        AddHandler approvedInput.ValueChanged, Sub() RefreshTotals()
        RefreshTotals()
    End Sub

    ''' <summary>
    ''' The year selector is left enabled so totals for other years can be viewed even when the
    ''' record is locked.
    ''' </summary>
    Public Sub SetEditable(enabled As Boolean)
        grid.ReadOnly = Not enabled
        ' Re-asserted after changing the grid flag so the computed Renewal column stays read-only
        ' in edit mode.
        grid.Columns("Renewal").ReadOnly = True
        addButton.Enabled = enabled : removeButton.Enabled = enabled
        totalInput.Enabled = enabled : approvedInput.Enabled = enabled
    End Sub

    ''' <summary>
    ''' Invariant culture keeps the decimal point fixed, so LoadRecords can parse the stored text
    ''' back regardless of the user's regional settings.
    ''' </summary>
    Public ReadOnly Property TotalTarget As String
        Get
            Return totalInput.Value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property
    Public ReadOnly Property ApprovedTarget As String
        Get
            Return approvedInput.Value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property

    ''' <summary>
    ''' Empty or Nothing cells become an empty string, so callers can compare with "" without null
    ''' checks.
    ''' </summary>
    Private Shared Function Cell(row As DataGridViewRow, key As String) As String
        Return Convert.ToString(row.Cells(key).Value, Globalization.CultureInfo.InvariantCulture).Trim()
    End Function
    ''' <summary>
    ''' Blank, unparsable or negative text counts as 0, so totals never fail on a bad cell;
    ''' SerializeRecords is where such values are rejected.
    ''' </summary>
    Private Shared Function Number(row As DataGridViewRow, key As String) As Decimal
        Dim value As Decimal
        Return If(Decimal.TryParse(Cell(row, key), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, value) AndAlso value >= 0, value, 0D)
    End Function
    ''' <summary>
    ''' Three formats are accepted; anything else, such as a two-digit year or day-first text,
    ''' returns False.
    ''' </summary>
    Private Shared Function ParseDate(value As String, ByRef result As Date) As Boolean
        Return Date.TryParseExact(value, {"yyyy-MM-dd", "MM-dd-yyyy", "MM/dd/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, result)
    End Function

    Public Sub LoadRecords(json As String, total As String, approved As String)
        loading = True
        Try
            grid.Rows.Clear()
            Dim value As Decimal
            ' Out-of-range stored targets are clamped to the spinner range 0–200 (for example
            ' "250" becomes 200) and unparsable text falls back to the defaults 24 and 8, so
            ' setting Value never throws.
            totalInput.Value = If(Decimal.TryParse(total, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, value), Math.Max(0, Math.Min(200, value)), 24)
            approvedInput.Value = If(Decimal.TryParse(approved, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, value), Math.Max(0, Math.Min(200, value)), 8)
            ' An empty string means no saved rows; only the targets are restored.
            If json <> "" Then
                For Each record In JsonSerializer.Deserialize(Of List(Of Dictionary(Of String, String)))(json)
                    Dim index = grid.Rows.Add()
                    For Each key In Keys
                        ' Keys missing from a record leave their cell empty, and unknown keys are
                        ' ignored; the date columns go through InventoryFormRules.DisplayDate
                        ' before display.
                        If record.ContainsKey(key) Then grid.Rows(index).Cells(key).Value = If(key = "Completed" OrElse key = "Expires", InventoryFormRules.DisplayDate(record(key)), record(key))
                    Next
                Next
            End If
        Finally
            loading = False
        End Try
        RefreshTotals()
    End Sub

    ''' <summary>
    ''' With validate False the raw trimmed cell text is written as-is, with no checks and no date
    ''' conversion; otherwise the first rule broken throws an ArgumentException carrying a message
    ''' for the user, and nothing is returned.
    ''' </summary>
    Public Function SerializeRecords(Optional validate As Boolean = True) As String
        ' Commits any cell still being edited so its text is included.
        grid.EndEdit()
        If Not validate Then
            Dim fromDatabase = New List(Of Dictionary(Of String, String))()
            For Each row As DataGridViewRow In grid.Rows
                If Not row.IsNewRow Then
                    fromDatabase.Add(Keys.ToDictionary(Function(key) key, Function(key) Cell(row, key)))
                End If
            Next
            Return JsonSerializer.Serialize(fromDatabase)
        End If

        If approvedInput.Value > totalInput.Value Then Throw New ArgumentException("Approved-provider target cannot exceed total CLEE target.")
        Dim records = New List(Of Dictionary(Of String, String))()
        If grid.Rows.Count > 1000 Then
            Throw New ArgumentException("Maximum 1000 training entries per employee.")
        End If
        For Each row As DataGridViewRow In grid.Rows
            If row.IsNewRow Then Continue For
            If Cell(row, "Course") = "" Then Throw New ArgumentException("Enter a course or certification name for every row.")
            For Each dateKey In {"Completed", "Expires"}
                ' Dates are optional, but any text entered must match one of the formats ParseDate
                ' accepts.
                If Cell(row, dateKey) <> "" AndAlso Not ParseDate(Cell(row, dateKey), Nothing) Then Throw New ArgumentException("Use MM-DD-YYYY for " & dateKey & ".")
            Next
            ' Each hour field may be blank; if filled it must parse in invariant culture and lie
            ' between 0 and 1000.
            For Each numberKey In {"Hours", "CLEE", "Approved", "LiveFirearms", "RacialProfiling", "ImplicitBias", "Deescalation"}
                Dim value As Decimal : If Cell(row, numberKey) <> "" AndAlso
                    (Not Decimal.TryParse(Cell(row, numberKey), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, value) OrElse value < 0 OrElse value > 1000) Then Throw New ArgumentException("Enter valid nonnegative hours for " & numberKey & ".")
            Next
            Dim clee = Number(row, "CLEE")
            ' Hours bound CLEE, and CLEE bounds each subset; for example Hours 8, CLEE 6, Approved
            ' 7 fails because 7 exceeds 6.
            If clee > Number(row, "Hours") OrElse {"Approved", "LiveFirearms", "RacialProfiling", "ImplicitBias", "Deescalation"}.Any(Function(key) Number(row, key) > clee) Then Throw New ArgumentException("CLEE and subset credits cannot exceed training hours.")
            ' CLEE credits are only counted in RefreshTotals when a completion date is present, so
            ' the date is required whenever credits are given.
            If clee > 0 AndAlso Cell(row, "Completed") = "" Then Throw New ArgumentException("Enter a completion date for CLEE credits.")
            Dim record = New Dictionary(Of String, String)()
            For Each key In Keys
                ' Date columns are saved through InventoryFormRules.IsoDate and every field is
                ' capped at 500 characters after trimming.
                record(key) = If(key = "Completed" OrElse key = "Expires", InventoryFormRules.IsoDate(Cell(row, key)), Cell(row, key))
                If record(key).Length > 500 Then Throw New ArgumentException("Training field exceeds 500 characters.")
            Next
            records.Add(record)
        Next
        Return JsonSerializer.Serialize(records)
    End Function

    Friend Sub PrintRegister(owner As IWin32Window, employee As String)
        Dim fields As New List(Of PersonnelFieldLayout), values As New Dictionary(Of String, String)
        fields.Add(New PersonnelFieldLayout With {.Id = "summary", .Label = "Training totals", .X = 12, .Y = 0, .Width = 730, .Height = 140})
        values("summary") = summary.Text & vbCrLf & detail.Text
        For Each row As DataGridViewRow In grid.Rows
            If row.IsNewRow Then Continue For
            ' The id is taken before the new field is added, so the first course gets "course1"
            ' and Y = 140 + (1 - 1) × 184 = 140, and the second gets Y = 324, stacking 178-high
            ' blocks with a 6-unit gap under the 140-high summary.
            Dim id = "course" & fields.Count.ToString()
            fields.Add(New PersonnelFieldLayout With {.Id = id, .Label = Cell(row, "Course"), .X = 12, .Y = 140 + (fields.Count - 1) * 184, .Width = 730, .Height = 178})
            ' Prints every key except Course, which already serves as the block label, as "Key:
            ' value" lines.
            values(id) = String.Join(vbCrLf, Keys.Where(Function(x) x <> "Course").Select(Function(x) x & ": " & Cell(row, x)))
        Next
        FormPrintPreview.Show(owner, employee & " — Training register", fields, values, Nothing, Nothing)
    End Sub

    Public Sub RefreshTotals()
        ' Returns early during LoadRecords and whenever the grid is not yet set.
        If loading OrElse grid Is Nothing Then Return
        Dim clee As Decimal, approved As Decimal, msa As Decimal, legal As Decimal, technical As Decimal, interpersonal As Decimal
        Dim firearms As Decimal, profiling As Decimal, bias As Decimal, deescalation As Decimal
        Dim expired As Integer, due As Integer
        For Each row As DataGridViewRow In grid.Rows
            Dim expiration As Date, completed As Date, status = "Not specified"
            ' Status rules: a past date means Expired; today through 60 days ahead means Due, so
            ' with today as Jan 1 an expiry of Feb 15 is due; later dates are Current. Text that
            ' does not parse gives Invalid date, and blank gives Not specified.
            If ParseDate(Cell(row, "Expires"), expiration) Then
                If expiration < Date.Today Then
                    expired += 1 : status = "Expired"
                ElseIf expiration <= Date.Today.AddDays(60) Then
                    due += 1 : status = "Due within 60 days"
                Else
                    status = "Current"
                End If
            ElseIf Cell(row, "Expires") <> "" Then
                status = "Invalid date"
            End If
            row.Cells("Renewal").Value = status
            row.Cells("Renewal").Style.ForeColor = If(status = "Expired", Color.Firebrick, If(status = "Due within 60 days", Color.DarkOrange, UiKit.Ink))
            ' Credits count only for rows completed in the selected year and not dated after
            ' today, so future-dated entries are left out of the totals.
            If ParseDate(Cell(row, "Completed"), completed) AndAlso completed.Year = Convert.ToInt32(yearInput.Value) AndAlso completed <= Date.Today Then
                Dim credit = Number(row, "CLEE") : clee += credit
                approved += Number(row, "Approved")
                ' Provider matching is a case-insensitive substring test on either of two markers,
                ' and the row's CLEE credit is added once even if both match.
                If Cell(row, "Provider").IndexOf("MSA", StringComparison.OrdinalIgnoreCase) >= 0 OrElse Cell(row, "Provider").IndexOf("Sheriffs", StringComparison.OrdinalIgnoreCase) >= 0 Then msa += credit
                ' Category matching ignores case and accepts a short and a long spelling per core
                ' area; other values add to no core total. The core totals use the CLEE credit,
                ' not the Hours field.
                Select Case Cell(row, "Category").ToLowerInvariant()
                    Case "legal", "legal studies" : legal += credit
                    Case "technical", "technical studies" : technical += credit
                    Case "interpersonal", "interpersonal perspectives" : interpersonal += credit
                End Select
                firearms += Number(row, "LiveFirearms") : profiling += Number(row, "RacialProfiling")
                bias += Number(row, "ImplicitBias") : deescalation += Number(row, "Deescalation")
            End If
        Next
        summary.Text = $"CLEE {clee:0.##} / {totalInput.Value:0.##} hrs  •  Approved {approved:0.##} / {approvedInput.Value:0.##}  •  MSA {msa:0.##}  •  Expired {expired}  •  Due soon {due}"
        ' The fixed denominators in this text are display targets only; nothing here checks them
        ' or flags a shortfall.
        detail.Text = $"Core credits: Legal {legal:0.##}/2 | Technical {technical:0.##}/2 | Interpersonal {interpersonal:0.##}/2 | " &
            $"Live firearms {firearms:0.##}/2 | Racial profiling {profiling:0.##}/1 | Implicit bias {bias:0.##}/1 | De-escalation {deescalation:0.##}/1" &
            Environment.NewLine & "2026 reference targets only; verify exemptions, carryover, reporting and official status with Missouri POST. " &
            "CJIS and other expiry dates are entered from actual certificates."
    End Sub
End Class
