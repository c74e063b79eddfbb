/*
 * Drives an employee calendar and time-off request screen over one DataSet snapshot per load.
 * Activate records the session and page and starts Reload, which fetches the snapshot on a worker
 * thread, reads the Request and Review rights from it and calls Render. Render fills the metrics
 * and day cards, then ApplyFilter rebuilds the request grid and UpdateSelection sets the inspector
 * and action buttons. Request, impact and review actions run the store call in the background,
 * then reload. The busy flag and the generation counter keep loads and actions from overlapping or
 * applying stale results.
 */
#pragma warning disable CA1416
using System;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Threading.Tasks;
using BelvoRix;

namespace TALRENO.Workforce.Wpf;

public partial class EmployeeView : UserControl
{
    /// <summary>
    /// Raised with the current page name when the classic view button is clicked while idle.
    /// </summary>
    public event Action<string>? OpenLegacy;
    public event Action<string>? Navigate;
    private UserSession? user;
    private DataSet? data;
    /// <summary>
    /// request and review come from the first Rights row of each snapshot, and are cleared on
    /// deactivation or a failed load.
    /// </summary>
    private bool active, busy, request, review;
    public bool IsBusy => busy;
    /// <summary>
    /// Incremented per load and on deactivation; a load whose captured value no longer matches
    /// discards its result.
    /// </summary>
    private int generation;
    private string page = "My Week";
    private DateTime first = DateTime.Today;
    /// <summary>
    /// Calendar length in days, only ever 14 or 28, following RangeBox.
    /// </summary>
    private int days = 14;

    public EmployeeView()
    {
        InitializeComponent();
        StatusBox.ItemsSource = new[] { "All statuses", "Pending", "Approved", "Rejected", "Cancelled" };
        StatusBox.SelectedIndex = 0;
        ScopeBox.ItemsSource = new[] { "My requests", "Authorized team" };
        ScopeBox.SelectedIndex = 0;
        RangeBox.SelectedIndex = 0;
        // Below 950 pixels of width the inspector column shrinks from 290 to 220.
        SizeChanged += (_, _) => InspectorColumn.Width = new GridLength(ActualWidth < 950 ? 220 : 290);
    }

    private static string S(DataRow r, string name)
    {
        // Returns the column value as invariant-culture text, falling back to an empty string when
        // the conversion gives null.
        return Convert.ToString(r[name], CultureInfo.InvariantCulture) ?? "";
    }

    private static DateTime Day(DataRow r, string key)
    {
        // Accepts only the exact yyyy-MM-dd form; any other text throws FormatException.
        return DateTime.ParseExact(S(r, key), "yyyy-MM-dd", CultureInfo.InvariantCulture);
    }

    private DataRow[] Rows(string key)
    {
        // Yields an empty array rather than null when there is no snapshot or no such table.
        return data?.Tables[key]?.Rows.Cast<DataRow>().ToArray() ?? Array.Empty<DataRow>();
    }

    private bool Own(DataRow r)
    {
        // False when there is no session or its EmployeeId is null, so such rows never count as
        // the user's own.
        long? id = user?.EmployeeId;
        return id.HasValue && id.Value == Convert.ToInt64(r["EmployeeId"]);
    }

    private Brush B(string key)
    {
        return (Brush)FindResource(key);
    }

    private DataRow? Selected => (RequestsGrid.SelectedItem as DataRowView)?.Row;

    public void Activate(UserSession s, string name)
    {
        user = s;
        page = name;
        active = true;
        // Only the exact name "My Week" selects the calendar title, subtitle and tab; every other
        // name gets the leave-center text.
        TitleText.Text = name == "My Week" ? "My employee workspace" : "Time off & leave center";
        SubtitleText.Text = name == "My Week"
            ? s.DisplayName + " • Your published schedule, benefits and request history"
            : "Request, track and review time off within your assigned permissions";
        Tabs.SelectedItem = name == "My Week" ? CalendarTab : RequestsTab;
        TimesheetShortcut.Visibility = NavigationPolicies.Allowed(s, "Timesheet") ? Visibility.Visible : Visibility.Collapsed;
        AssignmentsShortcut.Visibility = NavigationPolicies.Allowed(s, "Operations Center") ? Visibility.Visible : Visibility.Collapsed;
        // Team scope is the default on the Time off page; elsewhere the scope box is hidden and
        // ApplyFilter restricts to own rows regardless.
        ScopeBox.SelectedIndex = name == "Time off" ? 1 : 0;
        ScopeBox.Visibility = name == "Time off" ? Visibility.Visible : Visibility.Collapsed;
        first = DateTime.Today;
        // Re-reads the range box so a range chosen while inactive, when Range_Changed ignores
        // changes, still takes effect.
        days = RangeBox.SelectedIndex == 1 ? 28 : 14;
        _ = Reload();
    }

    public void Deactivate()
    {
        active = false;
        // Bumping the generation makes any load still in flight discard its snapshot when it
        // completes.
        generation++;
        data = null;
        request = review = false;
        RequestsGrid.ItemsSource = BalancesGrid.ItemsSource = null;
        CalendarDays.Children.Clear();
        NewButton.IsEnabled = false;
        UpdateSelection();
    }

    private void Busy(bool v)
    {
        busy = v;
        BusyBar.Visibility = v ? Visibility.Visible : Visibility.Collapsed;
        Tabs.IsEnabled = !v;
        // New requests also need at least one People row, since the request form is given that
        // list.
        NewButton.IsEnabled = !v && request && Rows("People").Length > 0;
        UpdateSelection();
    }

    private async Task Reload()
    {
        // A load while busy is dropped, not queued, so callers clear the busy flag before
        // reloading.
        if (!active || busy || user == null) return;
        int stamp = ++generation;
        UserSession u = user;
        string name = page;
        // The end date is inclusive: a 14-day range starting on the first shown day ends 13 days
        // later.
        DateTime start = first, end = first.AddDays(days - 1);
        Busy(true); Feedback.Text = "Loading authorized employee records…";
        try
        {
            // The worker gets copies of session, page and dates, so later navigation cannot change
            // this request's parameters.
            DataSet fresh = await Task.Run(() => WpfLeave.Snapshot(u, name, start, end));
            if (!active || stamp != generation) return;
            data = fresh;
            // An empty Rights table throws here and takes the catch path, which clears the screen
            // to dashes.
            DataRow access = Rows("Rights")[0];
            request = (bool)access["Request"];
            review = (bool)access["Review"];
            Render();
            Feedback.Text = "Updated " + DateTime.Now.ToString("HH:mm:ss") + " • only published shifts and approved leave appear on the calendar.";
        }
        catch (Exception ex)
        {
            if (active && stamp == generation)
            {
                data = null;
                request = review = false;
                RequestsGrid.ItemsSource = BalancesGrid.ItemsSource = null;
                CalendarDays.Children.Clear();
                HoursMetric.Text = PendingMetric.Text = ApprovedMetric.Text = BalanceMetric.Text = "—";
                Feedback.Text = ex.Message;
            }
        }
        finally { Busy(false); }
    }

    private void Render()
    {
        DataRow[] shifts = Rows("Shifts"), leave = Rows("Blocks"), requests = Rows("Requests"), balances = Rows("Balances");
        DateTime finish = first.AddDays(days);
        // Each shift is clipped to the half-open range from first to finish before its hours are
        // summed, and negative results count as zero. A shift from 22:00 the day before first to
        // 06:00 on first contributes 6 h.
        HoursMetric.Text = shifts.Sum(r => Math.Max(0, ((WorkforceStore.ParseStamp(r["EndAt"]) < finish ? WorkforceStore.ParseStamp(r["EndAt"]) : finish) - (WorkforceStore.ParseStamp(r["StartAt"]) > first ? WorkforceStore.ParseStamp(r["StartAt"]) : first)).TotalHours)).ToString("0.##") + " h";
        PendingMetric.Text = requests.Count(r => S(r, "Status") == "Pending").ToString();
        // Counts approved requests whose end date is today or later.
        ApprovedMetric.Text = requests.Count(r => S(r, "Status") == "Approved" && Day(r, "EndDate") >= DateTime.Today).ToString();
        DataRow? vacation = balances.FirstOrDefault(r => S(r, "Category") == "Vacation");
        // Uses the first Vacation balance row only; with none the metric shows a dash.
        BalanceMetric.Text = vacation == null ? "—" : Convert.ToDecimal(vacation["Available"]).ToString("0.##") + " h";
        BalancesGrid.ItemsSource = data?.Tables["Balances"]?.DefaultView;
        RangeText.Text = first.ToString("MMM d") + " – " + finish.AddDays(-1).ToString("MMM d, yyyy");
        CalendarDays.Children.Clear();
        for (int i = 0; i < days; i++)
        {
            DateTime day = first.AddDays(i);
            var stack = new StackPanel();
            stack.Children.Add(new TextBlock { Text = day.ToString("ddd, MMM d"), FontSize = 12, FontWeight = FontWeights.SemiBold, Foreground = B("PurpleDark"), TextWrapping = TextWrapping.Wrap });
            // A shift appears on every day it overlaps, so an overnight 22:00–06:00 shift is
            // listed on both days.
            DataRow[] sh = shifts.Where(r => WorkforceStore.ParseStamp(r["StartAt"]) < day.AddDays(1) && WorkforceStore.ParseStamp(r["EndAt"]) > day).ToArray();
            DataRow[] bl = leave.Where(r => Day(r, "Day") == day).ToArray();
            foreach (DataRow r in sh)
            {
                DateTime s0 = WorkforceStore.ParseStamp(r["StartAt"]), e0 = WorkforceStore.ParseStamp(r["EndAt"]);
                // Times are clamped to the card's day, so that overnight shift shows 22:00 – 24:00
                // on the first day and 00:00 – 06:00 on the next.
                stack.Children.Add(new TextBlock
                {
                    Text = (s0 < day ? "00:00" : s0.ToString("HH:mm")) + " – " + (e0 >= day.AddDays(1) ? "24:00" : e0.ToString("HH:mm")) + "\n" + S(r, "Label"),
                    TextWrapping = TextWrapping.Wrap,
                    Foreground = B("PurpleDark"),
                    Margin = new Thickness(0, 8, 0, 0),
                    ToolTip = S(r, "Notes")
                });
            }
            foreach (DataRow r in bl)
            {
                stack.Children.Add(new TextBlock { Text = S(r, "Category"), Foreground = B("Good"), TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 8, 0, 0) });
            }
            if (sh.Length + bl.Length == 0)
            {
                stack.Children.Add(new TextBlock { Text = "No published shift", Foreground = B("Muted"), FontSize = 11, TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 10, 0, 0) });
            }
            // Today's card gets the tint background and the accent border; the others use the
            // plain surface brushes.
            var card = new Border { Background = B(day == DateTime.Today ? "PurpleTint" : "Surface"), BorderBrush = B(day == DateTime.Today ? "Purple" : "Line"), BorderThickness = new Thickness(1), CornerRadius = new CornerRadius(10), MinHeight = 105, Padding = new Thickness(9), Margin = new Thickness(3), Child = stack };
            CalendarDays.Children.Add(card);
        }
        ApplyFilter();
    }

    private void ApplyFilter()
    {
        // The grid check covers filter events that fire during construction, before the named
        // controls exist.
        if (data == null || RequestsGrid == null) return;
        DataTable source = data.Tables["Requests"]!;
        // Clone copies only the schema; matching rows are then imported into the new table, so the
        // grid shows copies, newest Id first.
        DataTable target = source.Clone();
        string filter = StatusBox.SelectedItem as string ?? "All statuses";
        // The My Week page always limits the list to the user's own requests, whatever the scope
        // box says.
        bool own = page == "My Week" || ScopeBox.SelectedIndex == 0;
        string query = SearchBox.Text.Trim();
        foreach (DataRow r in source.Rows.Cast<DataRow>().Where(r =>
            (!own || Own(r)) &&
            (filter == "All statuses" || S(r, "Status") == filter) &&
            (query == "" || new[] { "Employee", "Reason", "Id", "Category" }.Any(k => S(r, k).Contains(query, StringComparison.OrdinalIgnoreCase)))).OrderByDescending(r => Convert.ToInt64(r["Id"])))
            target.ImportRow(r);
        RequestsGrid.ItemsSource = target.DefaultView;
        CountText.Text = target.Rows.Count + " requests";
        UpdateSelection();
    }

    private void UpdateSelection()
    {
        // Selection and filter events can arrive before every named control is created, so this
        // returns until all of them exist.
        if (ImpactButton == null || DetailTitle == null ||
            ApproveButton == null || RejectButton == null || CancelButton == null || DetailText == null) return;
        DataRow? r = Selected;
        DetailTitle.Text = r == null ? "Select a request" : S(r, "Employee") + " • #" + S(r, "Id");
        DetailStatus.Text = r == null ? "" : S(r, "Status");
        DetailStatus.Foreground = B(r == null ? "Muted" : S(r, "Status") == "Approved" ? "Good" : S(r, "Status") == "Pending" ? "Warning" : "Muted");
        // Calendar days count both ends inclusively: equal start and end dates give 1.
        DetailText.Text = r == null ? "Select a row to view dates, hours, review information and available actions." : $"{S(r, "Reason")} • {S(r, "PayKind")}\n{S(r, "StartDate")} – {S(r, "EndDate")}\n{Convert.ToDecimal(r["HoursPerDay"]):0.##} h/day • {(Day(r, "EndDate") - Day(r, "StartDate")).Days + 1} calendar days\n\nRequest explanation\n{S(r, "Note")}\n\nReviewer\n{S(r, "Reviewer")}\n\nReview note\n{S(r, "ReviewNote")}";
        ImpactButton.IsEnabled = !busy && r != null && S(r, "Status") == "Pending";
        // Approve and deny need the review right, a pending status and a request that is not the
        // user's own.
        bool action = !busy && review && r != null && !Own(r) && S(r, "Status") == "Pending";
        ApproveButton.Visibility = RejectButton.Visibility = action ? Visibility.Visible : Visibility.Collapsed;
        // Cancel visibility comes from the row's CanCancel flag, not from status or rights on this
        // screen.
        CancelButton.Visibility = !busy && r != null && (bool)r["CanCancel"] ? Visibility.Visible : Visibility.Collapsed;
    }

    private void Filter_Changed(object sender, RoutedEventArgs e) => ApplyFilter();
    private void Selection_Changed(object sender, SelectionChangedEventArgs e) => UpdateSelection();
    private void Refresh_Click(object sender, RoutedEventArgs e) => _ = Reload();
    /// <summary>
    /// Previous and next step by the whole visible range, 14 or 28 days.
    /// </summary>
    private void Previous_Click(object sender, RoutedEventArgs e) { if (!busy) { first = first.AddDays(-days); _ = Reload(); } }
    private void Next_Click(object sender, RoutedEventArgs e) { if (!busy) { first = first.AddDays(days); _ = Reload(); } }
    private void Today_Click(object sender, RoutedEventArgs e) { if (!busy) { first = DateTime.Today; _ = Reload(); } }
    /// <summary>
    /// The active check ignores the selection made in the constructor and any change made while the
    /// view is inactive.
    /// </summary>
    private void Range_Changed(object sender, SelectionChangedEventArgs e) { if (!busy && active) { days = RangeBox.SelectedIndex == 1 ? 28 : 14; _ = Reload(); } }
    private void Legacy_Click(object sender, RoutedEventArgs e) { if (!busy) OpenLegacy?.Invoke(page); }
    private void Shortcut_Click(object sender, RoutedEventArgs e) { if (!busy && sender is Button button && button.Tag is string target) Navigate?.Invoke(target); }

    private async void New_Click(object sender, RoutedEventArgs e)
    {
        if (busy || user == null || !request) return;
        var u = user;
        try
        {
            // The last argument is true only on the Time off page.
            var dialog = new LeaveForm(Window.GetWindow(this), u, Rows("People"), Rows("Balances"), page == "Time off");
            if (dialog.ShowDialog() != true) return;
            // Dialog results are copied into locals before the background task so it reads no
            // dialog state.
            long employee = dialog.Employee;
            string category = dialog.Category;
            DateTime start = dialog.First, end = dialog.Last;
            decimal hours = dialog.Hours;
            string note = dialog.Note;
            string pay = dialog.Pay;
            string reason = dialog.Reason;
            bool direct = dialog.Direct;
            string impactKey = dialog.ImpactKey;
            string workspace = page;
            Busy(true);
            // The workspace permission is rechecked inside the task against the page captured when
            // the click began.
            await Task.Run(() => { if (!NavigationPolicies.Allowed(u, workspace)) throw new UnauthorizedAccessException(); WorkforceStore.Request(u, employee, category, start, end, hours, note, pay, reason, direct, impactKey); });
            ModernPrompt.Show(Window.GetWindow(this), direct ? "Leave approved. If affected scheduled shifts were removed, review the schedule for coverage." : "Request submitted to an authorized reviewer. Scheduled shifts remain unchanged until approved.", "Time off");
        }
        catch (Exception ex) { ModernPrompt.Show(Window.GetWindow(this), ex.Message, "Time off", image: MessageBoxImage.Warning); }
        finally { Busy(false); if (active) await Reload(); }
    }

    private async void Impact_Click(object sender, RoutedEventArgs e)
    {
        DataRow? r = Selected; var u = user;
        if (busy || r == null || u == null) return;
        try
        {
            Busy(true);
            DataTable impact = await Task.Run(() => WorkforceStore.LeaveImpact(u, Convert.ToInt64(r["EmployeeId"]), Day(r, "StartDate"), Day(r, "EndDate")));
            // Passing null as the action opens the review dialog for viewing the impact only,
            // without an approve, deny or cancel choice.
            if (active) new LeaveReviewDialog(Window.GetWindow(this), r, impact, null).ShowDialog();
        }
        catch (Exception ex) { ModernPrompt.Show(Window.GetWindow(this), ex.Message, "Schedule impact"); }
        finally { Busy(false); }
    }

    private async void Review_Click(object sender, RoutedEventArgs e)
    {
        DataRow? r = Selected; if (busy || r == null || user == null || sender is not Button button || button.Tag is not string action) return;
        var u = user; long id = Convert.ToInt64(r["Id"]); string workspace = page;
        try
        {
            Busy(true);
            // Impact is fetched again on every review so the dialog shows the current schedule
            // effect.
            DataTable impact = await Task.Run(() => WorkforceStore.LeaveImpact(u, Convert.ToInt64(r["EmployeeId"]), Day(r, "StartDate"), Day(r, "EndDate")));
            if (!active) return;
            var dialog = new LeaveReviewDialog(Window.GetWindow(this), r, impact, action);
            if (dialog.ShowDialog() != true) return;
            string note = dialog.Note;
            // Both keys are taken from the impact table and request row the reviewer just saw; the
            // impact key is sent only with an approval.
            string key = WorkforceStore.LeaveImpactKey(impact);
            string requestKey = WorkforceStore.LeaveRequestKey(r);
            // The returned count is the number of shifts removed, and it is used only in the
            // approval message.
            int removed = await Task.Run(() => { if (!NavigationPolicies.Allowed(u, workspace)) throw new UnauthorizedAccessException(); return WorkforceStore.ReviewWithImpact(u, id, action, note, action == "Approved" ? key : null, requestKey); });
            string result = action == "Approved"
                ? (removed > 0 ? $"Leave approved. {removed} scheduled shift(s) removed. Review the schedule for coverage, including overnight assignments. Cancelling leave does not restore those shifts automatically." : "Leave approved. No scheduled shifts needed removal.")
                : action == "Rejected" ? "Request denied. The employee's schedule has not changed." : "Request cancelled. Any previously removed shifts must be restored manually if needed.";
            ModernPrompt.Show(Window.GetWindow(this), result, "Time off • " + action);
        }
        catch (Exception ex) { ModernPrompt.Show(Window.GetWindow(this), ex.Message, "Request action", image: MessageBoxImage.Warning); }
        finally { Busy(false); if (active) await Reload(); }
    }
}
#pragma warning restore CA1416
