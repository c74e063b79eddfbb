/*
 * Drives the inventory register screen. Activate stores the session and starts Reload, which
 * fetches a snapshot off the UI thread, reads the permission flags, fills the filter lists and
 * counters, and then calls ApplyFilters to build the visible table. Filter changes, queue buttons
 * and debounced search text all rerun ApplyFilters against the cached items table, and every
 * selection change runs UpdateSelection to refresh the details card and action buttons. Each
 * custody, status or audit action opens a dialog, sends the change through Mutate with the
 * selected rows' ids and revisions, and then reloads. The busy flag and the generation counter
 * keep one operation at a time and drop results that arrive too late.
 */
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using BelvoRix;
using Microsoft.Win32;

namespace TALRENO.Workforce.Wpf;

public partial class InventoryView : UserControl
{
    /// <summary>
    /// Queue names shown in QueueBox; the first seven are handled by name in Match, and every other
    /// entry is compared against the row's Status text.
    /// </summary>
    private static readonly string[] Queues =
    {
        "All records","Available","Assigned","Attention","Fleet","Audit due","Inspection due","Fleet deadlines",
        "Maintenance","Missing","Damaged","Disposed","Retired","Deleted"
    };
    /// <summary>
    /// Columns searched by the free-text box; a term matches a row if any one of these columns
    /// contains it.
    /// </summary>
    private static readonly string[] SearchFields =
    {
        "AssetTag","ItemName","Category","Division","SerialNumber","VIN","UnitNumber","AssignedUnit","AssignedTo",
        "Location","Manufacturer","Model","Condition","Status","AssignmentAttributes"
    };

    private UserSession session;
    private DataTable items;
    /// <summary>
    /// The updating flag suppresses ApplyFilters while combo boxes are being repopulated or reset,
    /// so a batch of selection changes yields a single filter pass.
    /// </summary>
    private bool manage, audit, updating, busy, active;
    /// <summary>
    /// Permission flags from the last snapshot; each action button needs manage plus its own flag
    /// before it is even shown.
    /// </summary>
    private bool issue, returnItem, vehicle, lifecycle;
    /// <summary>
    /// Bumped by every Reload and by Deactivate; a load compares its own stamp with this value when
    /// it finishes, so an older or abandoned load never overwrites newer state.
    /// </summary>
    private int generation;
    /// <summary>
    /// Debounces typing: each keystroke restarts the timer, so typing five characters quickly gives
    /// one filter pass 180 ms after the last key.
    /// </summary>
    private readonly DispatcherTimer searchTimer = new() { Interval = TimeSpan.FromMilliseconds(180) };

    public bool IsBusy => busy;

    /// <summary>
    /// Switches grid rows between 28 and 38 device-independent pixels.
    /// </summary>
    public void ApplyDensity(bool compact) =>
        Register.RowHeight = compact ? 28 : 38;

    public event Action OpenLegacy;

    public InventoryView()
    {
        InitializeComponent();
        // The tick stops the timer first so it fires only once per burst of typing.
        searchTimer.Tick += (_, _) => { searchTimer.Stop(); ApplyFilters(); };
        QueueBox.ItemsSource = Queues;
        QueueBox.SelectedIndex = 0;
        UpdateSelection();
        // Narrows the details column to 245 when the control is under 950 wide, otherwise 310.
        SizeChanged += (_, _) => DetailColumn.Width =
            new GridLength(ActualWidth < 950 ? 245 : 310);
    }

    /// <summary>
    /// Must be called before anything loads; until then active is false and Reload, actions and
    /// search all return early.
    /// </summary>
    public void Activate(UserSession user)
    {
        session = user;
        active = true;
        // The returned task is discarded; Reload reports its own errors in Feedback.
        _ = Reload();
    }

    /// <summary>
    /// Clears cached data and permissions; the generation bump makes any load still running discard
    /// its result.
    /// </summary>
    public void Deactivate()
    {
        active = false;
        generation++;
        searchTimer.Stop();
        items = null;
        Register.ItemsSource = null;
        manage = audit = false;
        UpdateSelection();
    }

    /// <summary>
    /// Reads a column as text in the current culture, giving an empty string for DBNull.
    /// </summary>
    private static string S(DataRow row, string key) =>
        Convert.ToString(row[key], System.Globalization.CultureInfo.CurrentCulture) ?? "";
    private static long Id(DataRow row) => Convert.ToInt64(row["Id"]);
    private static int Rev(DataRow row) => Convert.ToInt32(row["Revision"]);
    private static bool Eq(string a, string b) =>
        string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
    /// <summary>
    /// A row counts as assigned if it is tied to an employee or to a vehicle, whatever its status
    /// text says.
    /// </summary>
    private static bool Assigned(DataRow r) => !r.IsNull("EmployeeId") || !r.IsNull("VehicleAssetId");
    /// <summary>
    /// Rows with status Deleted, Disposed or Retired are excluded from every deadline and attention
    /// check.
    /// </summary>
    private static bool Live(DataRow r) => !new[] { "Deleted", "Disposed", "Retired" }.Contains(S(r, "Status"));
    /// <summary>
    /// True for a live row whose date in the given column parses with invariant culture and falls
    /// today or up to 30 days ahead, or lies in the past; a date 29 days out counts, one 31 days
    /// out does not, and blank or unparsable text never counts.
    /// </summary>
    private static bool Due(DataRow r, string key)
    {
        return Live(r) && DateTime.TryParse(S(r, key),
            System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.None, out var date) && date.Date <= DateTime.Today.AddDays(30);
    }
    private static bool Fleet(DataRow r) => Eq(S(r, "Category"), "Vehicles");
    /// <summary>
    /// A vehicle row is flagged if any of its registration, insurance or service dates is due.
    /// </summary>
    private static bool FleetDue(DataRow r) => Fleet(r) && new[] { "RegistrationExpires", "InsuranceExpires", "NextService" }.Any(k => Due(r, k));
    /// <summary>
    /// Attention covers live rows with a problem status or any audit, inspection or fleet deadline
    /// within the 30-day window.
    /// </summary>
    private static bool Attention(DataRow r) =>
        Live(r) && (new[] { "Missing", "Damaged", "Maintenance" }.Contains(S(r, "Status"))
            || Due(r, "AuditDue") || Due(r, "InspectionDue") || FleetDue(r));
    /// <summary>
    /// Null stays null so totals can tell an unknown value apart from zero.
    /// </summary>
    private static decimal? Money(DataRow r, string key) => r.IsNull(key) ? null :
        Convert.ToDecimal(r[key], System.Globalization.CultureInfo.InvariantCulture);
    private static string Cash(DataRow r, string key) =>
        Money(r, key)?.ToString("C2") ?? "Not recorded";

    /// <summary>
    /// Rows selected in the grid; these belong to the filtered copy, not to the cached items table.
    /// </summary>
    private DataRow[] Selected() =>
        Register.SelectedItems.OfType<DataRowView>().Select(v => v.Row).ToArray();
    /// <summary>
    /// Rows in the grid's current filtered and sorted order, used by the summary and the export.
    /// </summary>
    private DataRow[] VisibleRows() =>
        Register.Items.OfType<DataRowView>().Select(v => v.Row).ToArray();

    /// <summary>
    /// Disables refresh, audit and the grid while work runs, then recomputes the action buttons
    /// because they all depend on busy.
    /// </summary>
    private void SetBusy(bool value)
    {
        busy = value;
        BusyBar.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
        RefreshButton.IsEnabled = !value;
        ConductAuditButton.IsEnabled = !value;
        Register.IsEnabled = !value;
        UpdateSelection();
    }

    /// <summary>
    /// Loads a fresh snapshot and rebuilds the whole screen; a call is ignored while inactive, busy
    /// or without a session.
    /// </summary>
    private async Task Reload()
    {
        if (!active || busy || session == null) return;
        int stamp = ++generation;
        var user = session;
        // Remembers selected ids so the same records can be selected again after the rebuild.
        var keep = Selected().Select(Id).ToHashSet();
        SetBusy(true);
        Feedback.Text = "Loading authorized inventory…";
        try
        {
            var loaded = await Task.Run(() => WpfInventory.Snapshot(user));
            // Bail out if the view was deactivated or a newer load started while this one was
            // running.
            if (!active || stamp != generation) return;
            items = loaded.Tables["Items"];
            // The Permissions table is read as a single row of boolean flags plus a Mode label.
            var permissions = loaded.Tables["Permissions"].Rows[0];
            manage = (bool)permissions["Manage"];
            audit = (bool)permissions["Audit"];
            issue = (bool)permissions["InventoryIssue"];
            returnItem = (bool)permissions["InventoryReturn"];
            vehicle = (bool)permissions["InventoryVehicleAssign"];
            lifecycle = (bool)permissions["InventoryLifecycle"];
            ScopeText.Text = $"{permissions["Mode"]} • {(string.IsNullOrWhiteSpace(user.DivisionScope) ? "Authorized divisions" : user.DivisionScope)} • deadlines within 30 days";
            // Refilling the combo boxes raises SelectionChanged; the flag keeps those events from
            // filtering against half-updated lists.
            updating = true;
            try
            {
                Fill(CategoryBox, "Category");
                Fill(DivisionBox, "Division");
                Fill(ConditionBox, "Condition");
            }
            finally { updating = false; }
            // Counters are computed over every loaded row and do not change with the active
            // filters.
            var values = items.Rows.Cast<DataRow>().ToArray();
            TotalText.Text = values.Length.ToString("N0");
            AvailableText.Text = values.Count(r => S(r, "Status") == "Available").ToString("N0");
            AssignedText.Text = values.Count(Assigned).ToString("N0");
            AttentionText.Text = values.Count(Attention).ToString("N0");
            FleetText.Text = values.Count(Fleet).ToString("N0");
            ApplyFilters();
            // Adds back any earlier selection that ApplyFilters did not restore, skipping rows
            // already selected so none is added twice.
            foreach (var view in Register.Items.OfType<DataRowView>())
                if (keep.Contains(Id(view.Row)) && !Register.SelectedItems.Contains(view))
                    Register.SelectedItems.Add(view);
            Feedback.Text = "Refreshed at " + DateTime.Now.ToString("HH:mm:ss") + " • Ctrl / Shift selects multiple records.";
        }
        catch (Exception ex)
        {
            // Only the current load may clear the screen; a stale failure is ignored.
            if (active && stamp == generation)
            {
                items = null;
                Register.ItemsSource = null;
                manage = audit = false;
                TotalText.Text = AvailableText.Text = AssignedText.Text =
                    AttentionText.Text = FleetText.Text = "—";
                ResultText.Text = "No register available";
                Feedback.Text = ex.Message;
            }
        }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// Rebuilds a filter list as "All" followed by the distinct non-empty values of a column,
    /// compared case-insensitively and sorted; the previous choice stays selected if it still
    /// exists, otherwise the list falls back to "All".
    /// </summary>
    private void Fill(ComboBox box, string key)
    {
        var current = box.SelectedItem as string;
        var values = new[] { "All" }.Concat(items.Rows.Cast<DataRow>().Select(r => S(r, key))
            .Where(v => v.Length > 0).Distinct(StringComparer.OrdinalIgnoreCase)
            .OrderBy(v => v)).ToArray();
        box.ItemsSource = values;
        box.SelectedItem = values.Contains(current) ? current : "All";
    }

    /// <summary>
    /// Decides whether a row belongs to the chosen queue; names without their own case, such as
    /// "Missing", match rows whose Status equals them ignoring case.
    /// </summary>
    private bool Match(DataRow r, string queue)
    {
        return queue switch
        {
            "All records" => true,
            "Assigned" => Assigned(r),
            "Attention" => Attention(r),
            "Fleet" => Fleet(r),
            "Audit due" => Due(r, "AuditDue"),
            "Inspection due" => Due(r, "InspectionDue"),
            "Fleet deadlines" => FleetDue(r),
            _ => Eq(S(r, "Status"), queue)
        };
    }

    /// <summary>
    /// Builds a new table holding only the rows that pass every filter, binds the grid to it and
    /// updates the result line with its count and money totals.
    /// </summary>
    private void ApplyFilters()
    {
        // Does nothing during bulk updates or before the first load.
        if (updating || items == null || Register == null) return;
        // Ids are captured before rebinding because the new table holds new row objects.
        var selection = Selected().Select(Id).ToHashSet();
        string category = CategoryBox.SelectedItem as string ?? "All";
        string division = DivisionBox.SelectedItem as string ?? "All";
        string condition = ConditionBox.SelectedItem as string ?? "All";
        string queue = QueueBox.SelectedItem as string ?? "All records";
        // Search text is split on spaces; every term must match somewhere, so "radio 12" keeps a
        // row whose ItemName contains "radio" and whose AssetTag contains "12".
        string[] terms = SearchBox.Text.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
        // Clone copies only the schema; ImportRow then copies each matching row, so the cached
        // items table is never changed.
        var result = items.Clone();
        foreach (DataRow row in items.Rows)
        {
            if (category != "All" && !Eq(S(row, "Category"), category)) continue;
            if (division != "All" && !Eq(S(row, "Division"), division)) continue;
            if (condition != "All" && !Eq(S(row, "Condition"), condition)) continue;
            if (!Match(row, queue)) continue;
            if (!terms.All(t => SearchFields.Any(k => S(row, k).Contains(t, StringComparison.OrdinalIgnoreCase)))) continue;
            result.ImportRow(row);
        }
        Register.ItemsSource = result.DefaultView;
        foreach (var view in Register.Items.OfType<DataRowView>())
            if (selection.Contains(Id(view.Row))) Register.SelectedItems.Add(view);
        var visible = result.Rows.Cast<DataRow>().ToArray();
        // Missing costs and values add zero to the sums and are counted separately as unknown.
        ResultText.Text = $"{visible.Length:N0} matching  •  Recorded cost " +
            $"{visible.Sum(r => Money(r, "PurchaseCost") ?? 0):C2}  •  Value " +
            $"{visible.Sum(r => Money(r, "CurrentValue") ?? 0):C2}  •  " +
            $"{visible.Count(r => Money(r, "CurrentValue") == null)} values unknown";
        UpdateSelection();
    }

    private void Search_Changed(object sender, TextChangedEventArgs e)
    {
        // Typing before activation is ignored, and the timer only starts once the control is
        // initialized.
        if (!IsInitialized || !active) return;
        searchTimer.Stop();
        searchTimer.Start();
    }
    private void Filter_Changed(object sender, SelectionChangedEventArgs e) => ApplyFilters();
    /// <summary>
    /// Each counter button's Tag holds a queue name; selecting it in QueueBox raises
    /// Filter_Changed, which refilters.
    /// </summary>
    private void Queue_Click(object sender, RoutedEventArgs e) { QueueBox.SelectedItem = ((Button)sender).Tag; }
    /// <summary>
    /// All four lists change under the updating flag, followed by one filter pass.
    /// </summary>
    private void Reset_Click(object sender, RoutedEventArgs e)
    {
        updating = true;
        SearchBox.Clear();
        CategoryBox.SelectedIndex = DivisionBox.SelectedIndex = ConditionBox.SelectedIndex = QueueBox.SelectedIndex = 0;
        updating = false;
        ApplyFilters();
    }
    /// <summary>
    /// Refresh is ignored while an operation is already running.
    /// </summary>
    private async void Refresh_Click(object sender, RoutedEventArgs e) => await Reload();
    /// <summary>
    /// The legacy view only opens when nothing is in progress.
    /// </summary>
    private void Legacy_Click(object sender, RoutedEventArgs e) { if (!busy) OpenLegacy?.Invoke(); }
    private void Register_SelectionChanged(object sender, SelectionChangedEventArgs e) => UpdateSelection();

    /// <summary>
    /// Refreshes the details card and each action button from the current selection, the permission
    /// flags and the busy state.
    /// </summary>
    private void UpdateSelection()
    {
        // Returns early while any of these named elements has not been created yet.
        if (Register == null || DetailButton == null || AuditButton == null || GroupAuditButton == null ||
            DetailName == null || DetailText == null)
            return;
        var rows = Selected();
        var row = rows.Length == 1 ? rows[0] : null;
        bool ready = active && !busy;
        DetailButton.IsEnabled = ready && row != null;
        // Buttons the user has no permission for are hidden; the rest are only disabled when the
        // selection does not fit.
        IssueButton.Visibility = manage && issue ? Visibility.Visible : Visibility.Collapsed;
        VehicleButton.Visibility = manage && vehicle ? Visibility.Visible : Visibility.Collapsed;
        ReturnButton.Visibility = manage && returnItem ? Visibility.Visible : Visibility.Collapsed;
        StatusButton.Visibility = manage && lifecycle ? Visibility.Visible : Visibility.Collapsed;
        GroupAuditButton.Visibility = AuditButton.Visibility = audit ? Visibility.Visible : Visibility.Collapsed;
        // Issuing takes one to 100 rows, all with status Available.
        IssueButton.IsEnabled = ready && manage && issue && rows.Length is > 0 and <= 100 &&
            rows.All(r => S(r, "Status") == "Available");
        // Installing in a vehicle takes exactly one available row that is not itself a vehicle.
        VehicleButton.IsEnabled = ready && manage && vehicle && row != null &&
            !Fleet(row) && S(row, "Status") == "Available";
        // Returning takes one to 100 rows, each either Issued or Vehicle assigned.
        ReturnButton.IsEnabled = ready && manage && returnItem && rows.Length is > 0 and <= 100 && rows.All(r =>
            new[] { "Issued", "Vehicle assigned" }.Contains(S(r, "Status")));
        StatusButton.IsEnabled = ready && manage && lifecycle && row != null && S(row, "Status") != "Deleted";
        // Both audit buttons need one live row that has an audit due date.
        GroupAuditButton.IsEnabled = AuditButton.IsEnabled = ready && audit && row != null && Live(row) &&
            S(row, "AuditDue") != "";
        DetailName.Text = row != null ? S(row, "ItemName") :
            rows.Length > 1 ? $"{rows.Length} selected" : "Select equipment";
        DetailStatus.Text = row != null ? S(row, "Status") :
            rows.Length > 1 ? "Batch custody actions" : "";
        DetailText.Text = row == null ?
            "Select a record to inspect its custody, condition and financial information." :
            string.Join("\n", new[]
            {
                "Tag: " + S(row, "AssetTag"),
                "Category: " + S(row, "Category"),
                "Division: " + S(row, "Division"),
                "Assigned to: " + S(row, "AssignedTo"),
                "Condition: " + S(row, "Condition"),
                "Location: " + S(row, "Location"),
                "Serial: " + S(row, "SerialNumber"),
                "Cost: " + Cash(row, "PurchaseCost"),
                "Value: " + Cash(row, "CurrentValue"),
                "Audit due: " + S(row, "AuditDue"),
                "Inspection: " + S(row, "InspectionDue"),
                "Attributes: " + S(row, "AssignmentAttributes")
            });
    }

    private Window OwnerWindow => Window.GetWindow(this);
    /// <summary>
    /// Shows an operation's failure message to the user instead of letting it escape an event
    /// handler.
    /// </summary>
    private void Warn(Exception ex) =>
        ModernPrompt.Show(OwnerWindow, ex.Message, "Inventory", MessageBoxButton.OK, MessageBoxImage.Warning);

    /// <summary>
    /// Runs a write on a worker thread and reports success; a failure shows a warning, and either
    /// way the screen reloads.
    /// </summary>
    private async Task Mutate(Action action)
    {
        if (!active || busy) return;
        SetBusy(true);
        try
        {
            await Task.Run(action);
            Feedback.Text = "Transaction committed.";
        }
        catch (Exception ex) { Warn(ex); }
        finally { SetBusy(false); await Reload(); }
    }

    /// <summary>
    /// Runs a read on a worker thread; it returns null when the view is inactive or busy, or when
    /// the read fails, and callers treat null as cancel.
    /// </summary>
    private async Task<T> Read<T>(Func<T> read) where T : class
    {
        if (!active || busy) return null;
        SetBusy(true);
        try { return await Task.Run(read); }
        catch (Exception ex) { Warn(ex); return null; }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// Issues the selected rows to one employee, passing ids with their matching revisions in the
    /// same order.
    /// </summary>
    private async void Issue_Click(object sender, RoutedEventArgs e)
    {
        var rows = Selected();
        var user = session;
        // The enabled check guards calls that do not come from a button click.
        if (!IssueButton.IsEnabled) return;
        var table = await Read(() => WpfInventory.Assignees(user));
        if (table == null || !active) return;
        // An employee is offered only if every selected row is in that employee's division or
        // belongs to Agency; a selection mixing two divisions with no Agency rows leaves the list
        // empty.
        var people = table.Rows.Cast<DataRow>().Where(p => rows.All(r =>
            Eq(S(r, "Division"), S(p, "Division")) ||
            Eq(S(r, "Division"), "Agency"))).Select(p => new Choice(S(p, "FullName"), Id(p))).ToArray();
        var dialog = new InventoryActionDialog(OwnerWindow, $"Issue {rows.Length} asset(s)", "Employee", people);
        if (dialog.ShowDialog() != true) return;
        // Selection and note are read after the dialog closes and captured for the worker thread.
        long employee = (long)dialog.SelectedValue;
        string note = dialog.Note;
        await Mutate(() => WpfInventory.BatchIssue(user, rows.Select(Id).ToArray(), rows.Select(Rev).ToArray(), employee, note));
    }

    /// <summary>
    /// Installs the single selected row in a vehicle picked from a list loaded for that item.
    /// </summary>
    private async void Vehicle_Click(object sender, RoutedEventArgs e)
    {
        if (!VehicleButton.IsEnabled) return;
        var row = Selected()[0];
        var user = session;
        var table = await Read(() => WpfInventory.Vehicles(user, Id(row)));
        if (table == null || !active) return;
        var vehicles = table.Rows.Cast<DataRow>().Select(v => new Choice(S(v, "FullName"), Id(v))).ToArray();
        var dialog = new InventoryActionDialog(OwnerWindow, "Install equipment in vehicle", "Vehicle", vehicles);
        if (dialog.ShowDialog() != true) return;
        long vehicle = (long)dialog.SelectedValue;
        string note = dialog.Note;
        await Mutate(() => WpfInventory.AssignVehicle(user, Id(row), Rev(row), vehicle, note));
    }

    /// <summary>
    /// Returns the selected rows with a condition and a destination status of Available or
    /// Maintenance.
    /// </summary>
    private async void Return_Click(object sender, RoutedEventArgs e)
    {
        if (!ReturnButton.IsEnabled) return;
        var rows = Selected();
        var user = session;
        // The final true argument makes the dialog ask for a condition, which is read from its
        // Condition property.
        var dialog = new InventoryActionDialog(OwnerWindow, $"Return {rows.Length} asset(s)", "Destination",
            new[] { new Choice("Available", "Available"), new Choice("Maintenance", "Maintenance") }, true);
        if (dialog.ShowDialog() != true) return;
        string condition = dialog.Condition;
        string status = (string)dialog.SelectedValue;
        string note = dialog.Note;
        await Mutate(() => WpfInventory.BatchReturn(user, rows.Select(Id).ToArray(), rows.Select(Rev).ToArray(), condition, status, note));
    }

    /// <summary>
    /// Moves one row to a new lifecycle status chosen from a fixed list.
    /// </summary>
    private async void Status_Click(object sender, RoutedEventArgs e)
    {
        if (!StatusButton.IsEnabled) return;
        var row = Selected()[0];
        var user = session;
        var dialog = new InventoryActionDialog(OwnerWindow, "Change lifecycle status", "New status",
            new[] { "Available", "Maintenance", "Damaged", "Missing", "Disposed" }.Select(s => new Choice(s, s)).ToArray());
        if (dialog.ShowDialog() != true) return;
        string status = (string)dialog.SelectedValue;
        string note = dialog.Note;
        await Mutate(() => WpfInventory.ChangeStatus(user, Id(row), Rev(row), status, note));
    }

    /// <summary>
    /// Records a Verified or Discrepancy result against one row.
    /// </summary>
    private async void Audit_Click(object sender, RoutedEventArgs e)
    {
        if (!AuditButton.IsEnabled) return;
        var row = Selected()[0];
        var user = session;
        var dialog = new InventoryActionDialog(OwnerWindow, "Record inventory verification", "Result",
            new[] { new Choice("Verified", "Verified"), new Choice("Discrepancy", "Discrepancy") });
        if (dialog.ShowDialog() != true) return;
        string result = (string)dialog.SelectedValue;
        string note = dialog.Note;
        await Mutate(() => WpfInventory.Audit(user, Id(row), Rev(row), result, note));
    }

    /// <summary>
    /// Starts a group audit from a list of groups, not from the grid selection.
    /// </summary>
    private async void ConductAudit_Click(object sender, RoutedEventArgs e)
    {
        if (!active || busy || session == null) return;
        // Without audit permission the user sees a message naming what is required and nothing
        // else happens.
        if (!audit)
        {
            ModernPrompt.Show(OwnerWindow,
                "Your account does not have physical audit permission. An active linked employee record, register access and an allowed inventory-audit role permission are required. Ask the Sheriff, Major or administrator to review Roles → Inventory permissions.",
                "Conduct audit", MessageBoxButton.OK, MessageBoxImage.None);
            return;
        }
        var user = session;
        // A fresh snapshot is read here, so the group list does not depend on the current filters.
        var snapshot = await Read(() => WpfInventory.Snapshot(user));
        if (snapshot == null || !active) return;
        // Groups live rows that have an audit due date by group category, group name and division,
        // labels each group with its first row's ItemName, counts its rows and takes the smallest
        // AuditDue text.
        var groups = snapshot.Tables["Items"].Rows.Cast<DataRow>()
            .Where(r => Live(r) && S(r, "AuditDue") != "")
            .GroupBy(r => (Category: S(r, "GroupCategory"), Name: S(r, "GroupName"), Division: S(r, "Division")))
            .Select(g => new AuditGroupChoice(g.Key.Category, g.Key.Name, g.Key.Division, S(g.First(), "ItemName"),
                g.Count(), g.Min(r => S(r, "AuditDue")) ?? ""))
            .OrderBy(g => g.Name).ThenBy(g => g.Division)
            .ToArray();
        if (groups.Length == 0)
        {
            ModernPrompt.Show(OwnerWindow,
                "No eligible inventory groups are available. In Feature settings → Inventory settings → Categories & audits, enable the 90-day audit policy for the appropriate categories. The groups must also contain active assets in your authorized division.",
                "Conduct audit", MessageBoxButton.OK, MessageBoxImage.None);
            return;
        }
        // A cancelled picker or an empty pick ends the audit without any change.
        var picker = new AuditGroupPicker(OwnerWindow, groups);
        if (picker.ShowDialog() != true || picker.Selected == null) return;
        await OpenGroupAudit(user, picker.Selected.Category, picker.Selected.Item, picker.Selected.Division, picker.Selected.Name);
    }

    /// <summary>
    /// Opens a group audit for the group of the one selected row.
    /// </summary>
    private async void GroupAudit_Click(object sender, RoutedEventArgs e)
    {
        if (!GroupAuditButton.IsEnabled || session == null) return;
        var row = Selected()[0];
        await OpenGroupAudit(session, S(row, "GroupCategory"), S(row, "GroupName"), S(row, "Division"), S(row, "ItemName"));
    }

    /// <summary>
    /// Loads the assets in a group and, once the dialog is confirmed, submits one result per asset
    /// with its id, revision and notes in matching order.
    /// </summary>
    private async Task OpenGroupAudit(UserSession user, string category, string item, string division, string name)
    {
        var table = await Read(() => WpfInventory.GroupAuditSnapshot(user, category, item, division));
        if (table == null || !active) return;
        // An empty group means its assets changed since the list was built.
        if (table.Rows.Count == 0)
        {
            ModernPrompt.Show(OwnerWindow, "This group no longer has eligible assets. Refresh and select a group again.",
                "Conduct audit", MessageBoxButton.OK, MessageBoxImage.None);
            return;
        }
        var dialog = new GroupAuditDialog(OwnerWindow, name, division, table);
        if (dialog.ShowDialog() != true) return;
        var entries = dialog.Entries;
        await Mutate(() => WpfInventory.CompleteGroupAudit(user, category, item, division,
            entries.Select(x => x.Id).ToArray(), entries.Select(x => x.Revision).ToArray(),
            entries.Select(x => x.Result).ToArray(), entries.Select(x => x.Notes).ToArray()));
    }

    /// <summary>
    /// Only a double-click on a data row opens details; clicks on headers or blank space are
    /// ignored.
    /// </summary>
    private void Register_DoubleClick(object sender, MouseButtonEventArgs e)
    {
        if (DetailButton.IsEnabled &&
            e.OriginalSource is DependencyObject source &&
            ItemsControl.ContainerFromElement(Register, source) is DataGridRow)
            Details_Click(sender, e);
    }

    /// <summary>
    /// Shows a window with an overview tab built from the grid row and one tab per table in the
    /// details set.
    /// </summary>
    private async void Details_Click(object sender, RoutedEventArgs e)
    {
        if (!DetailButton.IsEnabled) return;
        var row = Selected()[0];
        var user = session;
        var dataSet = await Read(() => WpfInventory.Details(user, Id(row)));
        if (dataSet == null || !active) return;
        var tabs = new TabControl();
        var overview = new StackPanel { Margin = new Thickness(16) };
        foreach (string column in new[] { "AssetTag", "ItemName", "Category", "Division", "Status", "SerialNumber", "Manufacturer",
            "Model", "Condition", "Location", "AssignedTo", "AcquiredDate", "InspectionDue", "AuditDue", "PurchaseCost", "CurrentValue",
            "UnitNumber", "VIN", "RegistrationExpires", "InsuranceExpires", "Mileage", "NextService", "Notes" })
            overview.Children.Add(new TextBlock { Text = column + ":  " + S(row, column), TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 3, 0, 3) });
        tabs.Items.Add(new TabItem { Header = "Overview", Content = new ScrollViewer { Content = overview } });
        foreach (DataTable table in dataSet.Tables)
        {
            // The Equipment table is shown only for vehicle rows.
            if (table.TableName == "Equipment" && !Fleet(row)) continue;
            tabs.Items.Add(new TabItem { Header = table.TableName, Content = TableGrid(table) });
        }
        ShowPanel(S(row, "ItemName"), tabs, 980, 620);
    }

    /// <summary>
    /// Builds a read-only grid that generates a column for each table column.
    /// </summary>
    private static DataGrid TableGrid(DataTable t) => new()
    {
        ItemsSource = t.DefaultView,
        IsReadOnly = true,
        AutoGenerateColumns = true,
        CanUserAddRows = false,
        EnableRowVirtualization = true,
        EnableColumnVirtualization = true
    };

    /// <summary>
    /// Opens a modal window owned by this view's window, holding the given content.
    /// </summary>
    private void ShowPanel(string title, UIElement content, double width, double height)
    {
        var window = new InventoryPanelWindow { Title = title, Owner = OwnerWindow, Width = width, Height = height };
        window.PanelContent.Content = content;
        window.ShowDialog();
    }

    /// <summary>
    /// Groups the currently visible rows by category, item name and division, counting status,
    /// custody and attention rows and summing known current values.
    /// </summary>
    private void Summary_Click(object sender, RoutedEventArgs e)
    {
        if (busy || !active || items == null) return;
        var grouped = new DataTable();
        grouped.Columns.Add("Category"); grouped.Columns.Add("Item"); grouped.Columns.Add("Division");
        grouped.Columns.Add("Count", typeof(int)); grouped.Columns.Add("Available", typeof(int));
        grouped.Columns.Add("In custody", typeof(int)); grouped.Columns.Add("Attention", typeof(int));
        grouped.Columns.Add("Recorded value", typeof(decimal));
        foreach (var group in VisibleRows().GroupBy(r => (S(r, "Category"), S(r, "ItemName"), S(r, "Division")))
            .OrderBy(g => g.Key))
            grouped.Rows.Add(group.Key.Item1, group.Key.Item2, group.Key.Item3, group.Count(),
                group.Count(r => S(r, "Status") == "Available"), group.Count(Assigned), group.Count(Attention),
                group.Sum(r => Money(r, "CurrentValue") ?? 0));
        ShowPanel("Grouped inventory summary — current view", TableGrid(grouped), 1000, 600);
    }

    /// <summary>
    /// Lists every grid column with a checkbox; ticking or unticking changes that column's
    /// visibility at once.
    /// </summary>
    private void Columns_Click(object sender, RoutedEventArgs e)
    {
        var panel = new StackPanel { Margin = new Thickness(12) };
        foreach (var column in Register.Columns)
        {
            var check = new CheckBox { Content = column.Header, IsChecked = column.Visibility == Visibility.Visible, Margin = new Thickness(0, 5, 0, 5) };
            check.Checked += (_, _) => column.Visibility = Visibility.Visible;
            check.Unchecked += (_, _) => column.Visibility = Visibility.Collapsed;
            panel.Children.Add(check);
        }
        ShowPanel("Customize inventory columns", new ScrollViewer { Content = panel }, 420, 560);
    }

    /// <summary>
    /// Writes the visible rows, in grid order, to a CSV file with a fixed set of columns.
    /// </summary>
    private void Export_Click(object sender, RoutedEventArgs e)
    {
        // Export also needs the navigation policy to allow this screen for the session.
        if (busy || !active || items == null || session == null ||
            !NavigationPolicies.Allowed(session, "Inventory & Assets")) return;
        ModernPrompt.Show(OwnerWindow, "Inventory records may contain sensitive agency information. Export only to approved storage.",
            "Export notice", MessageBoxButton.OK, MessageBoxImage.Information);
        // The proposed file name carries today's date in year-month-day form.
        var dialog = new SaveFileDialog { Filter = "CSV file (*.csv)|*.csv", FileName = "TALRENO-inventory-" + DateTime.Today.ToString("yyyy-MM-dd") + ".csv" };
        if (dialog.ShowDialog(OwnerWindow) != true) return;
        try
        {
            string[] columns = { "AssetTag", "ItemName", "Category", "Division", "Status", "AssignedTo", "Condition", "Location", "UnitNumber", "AuditDue", "InspectionDue", "PurchaseCost", "CurrentValue" };
            var csv = new System.Text.StringBuilder();
            csv.AppendLine(string.Join(",", columns));
            foreach (var r in VisibleRows()) csv.AppendLine(string.Join(",", columns.Select(k => Csv(S(r, k)))));
            // UTF8Encoding(true) writes a byte order mark at the start of the file.
            System.IO.File.WriteAllText(dialog.FileName, csv.ToString(), new System.Text.UTF8Encoding(true));
            Feedback.Text = "Filtered register exported.";
        }
        catch (Exception ex) { Warn(ex); }
    }
    /// <summary>
    /// Prefixes an apostrophe to text that, after leading spaces, starts with =, +, - or @, or that
    /// starts with a tab, carriage return or line feed; it then doubles every quote and wraps the
    /// field in quotes, so -5 is written as "'-5" and a"b as "a""b".
    /// </summary>
    private static string Csv(string s)
    {
        if (s.TrimStart().StartsWith("=") || s.TrimStart().StartsWith("+") || s.TrimStart().StartsWith("-") ||
            s.TrimStart().StartsWith("@") || s.StartsWith("\t") || s.StartsWith("\r") || s.StartsWith("\n"))
            s = "'" + s;
        return "\"" + s.Replace("\"", "\"\"") + "\"";
    }
}
