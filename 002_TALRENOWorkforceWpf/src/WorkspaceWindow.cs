/*
 * Hosts the signed-in user's workspace: a navigation rail built from the pages the embedded
 * Windows Forms MainForm reports, a home dashboard, and three content areas (the hosted form, the
 * inventory view and the employee view), only one of which is shown at a time. OnLoaded creates
 * and starts the hosted form once. After that, a one-second timer runs RefreshShell, which copies
 * the form's status, counts, page list and current page into the WPF shell. Every view switch
 * first asks the form whether it may leave (WpfMayLeave) and records _active and _lastLegacy, so
 * the timer does not mistake the switch for a page change made inside the form. Mail requests from
 * the form come back through TryRouteMail, which uses the account's mail mode to choose internal
 * mail or a separate external window.
 */
using BelvoRix;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using WinForms = System.Windows.Forms;
namespace TALRENO.Workforce.Wpf;

public partial class WorkspaceWindow : Window
{
    /// <summary>
    /// Page name for the WPF dashboard; Allowed always admits it, even though the hosted form's
    /// page list may not contain it.
    /// </summary>
    private const string Home = "Workspace home";
    private const string InventoryPage = "Inventory & Assets";
    /// <summary>
    /// Rail sections in display order. A page appears only if Allowed, and a section whose pages
    /// are all disallowed is dropped along with its heading. Every name listed here must also be a
    /// key of Info, because RebuildNavigation indexes Info without checking.
    /// </summary>
    private static readonly (string Heading, string[] Pages)[] Groups =
    {
        ("WORKSPACE", new[] { Home, "Overview", "My Week", "Operations Center" }),
        ("SCHEDULING", new[] { "Schedule", "Open shifts & events", "Time off" }),
        ("TIME & PAYROLL", new[] { "Timesheet", "Time Clock", "Payroll", "Benefits" }),
        ("PEOPLE & EQUIPMENT", new[] { "Employees", "Inventory & Assets", "Roles" }),
        ("ADMINISTRATION", new[] { "Feature settings", "User accounts", "Lists & settings", "Pay periods", "Backup & tools", "Activity log" }),
        ("ASSISTANCE", new[] { "Help", "IT Support Center" })
    };
    /// <summary>
    /// Icon glyph and description per page name, used by rail buttons and quick-link tiles. The
    /// ordinal comparer means keys must match the hosted form's page names exactly, including case
    /// and ampersands. The notification and internal mail entries belong to no group, so they can
    /// only appear as pinned quick links.
    /// </summary>
    private static readonly Dictionary<string, (string Glyph, string Description)> Info = new(StringComparer.Ordinal)
    {
        [Home] = ("\uE80F", "Your personalized agency workspace"),
        ["Overview"] = ("\uE9D9", "Agency activity and management overview"),
        ["My Week"] = ("\uE787", "Your schedule and assignments"),
        ["Operations Center"] = ("\uE8FD", "Assignments, forms and operational tasks"),
        ["Schedule"] = ("\uE163", "Roster, shifts and published schedules"),
        ["Open shifts & events"] = ("\uE8D4", "Coverage, open shifts and events"),
        ["Time off"] = ("\uE823", "Leave requests and approvals"),
        ["Timesheet"] = ("\uE8A5", "Pay-period hours and overtime"),
        ["Time Clock"] = ("\uE917", "Clock punches and correction history"),
        ["Employees"] = ("\uE716", "Personnel records and onboarding"),
        ["Payroll"] = ("\uE8C7", "Payroll review and processing"),
        ["Benefits"] = ("\uE8D7", "Accruals and benefit balances"),
        [InventoryPage] = ("\uE7B8", "Inventory, vehicles and equipment custody"),
        ["Roles"] = ("\uE72E", "Role configuration and access"),
        ["Feature settings"] = ("\uE713", "Agency workspace and feature permissions"),
        ["User accounts"] = ("\uE77B", "Account administration"),
        ["Lists & settings"] = ("\uE8EF", "Agency configuration and lists"),
        ["Pay periods"] = ("\uE787", "Pay-period administration"),
        ["Backup & tools"] = ("\uE74E", "Storage, maintenance and administration"),
        ["Activity log"] = ("\uE9D9", "Audited activity"),
        ["Help"] = ("\uE897", "Documentation and account tools"),
        ["IT Support Center"] = ("\uE7E8", "Technical assistance and tickets"),
        ["Notifications"] = ("\uEA8F", "Agency notifications"),
        ["TALRENO Mail"] = ("\uE715", "Internal mail")
    };
    private readonly UserSession _session;
    /// <summary>
    /// Runs on the UI thread; each tick calls RefreshShell, so everything that method reads is
    /// polled once a second.
    /// </summary>
    private readonly DispatcherTimer _timer = new() { Interval = TimeSpan.FromSeconds(1) };
    /// <summary>
    /// Rail buttons keyed by page name; replaced whenever the rail is rebuilt and read by Highlight
    /// to mark the active page.
    /// </summary>
    private readonly Dictionary<string, Button> _navButtons = new(StringComparer.Ordinal);
    /// <summary>
    /// Null until OnLoaded succeeds and again after OnClosed; nearly every handler returns early
    /// while it is null.
    /// </summary>
    private BelvoRix.MainForm? _legacy;
    private WinForms.Panel? _container;
    private WorkspacePreferences _prefs = new();
    /// <summary>
    /// Pages the hosted form currently permits. It is empty until load, so until then Allowed
    /// admits only Home.
    /// </summary>
    private string[] _pages = Array.Empty<string>();
    /// <summary>
    /// Page name shown in the header and highlighted in the rail; it can be a WPF view, the
    /// dashboard or a hosted-form page.
    /// </summary>
    private string _active = Home;
    /// <summary>
    /// Last page seen from the hosted form; RefreshShell compares it each tick to detect navigation
    /// done inside the form.
    /// </summary>
    private string _lastLegacy = "";
    /// <summary>
    /// Holds "Internal", "Outlook" or "Unknown"; any value other than the first two is displayed as
    /// unconfirmed.
    /// </summary>
    private string _mailMode = "Unknown";
    /// <summary>
    /// Local clock-in time of the open punch; null when clocked out, and the elapsed counter runs
    /// only while it has a value.
    /// </summary>
    private DateTime? _clockStarted;
    /// <summary>
    /// Earliest UTC time for the next background mail-mode check; MinValue lets the first check run
    /// at once.
    /// </summary>
    private DateTime _nextMailMode = DateTime.MinValue;
    private bool _compact;
    private bool _loaded;
    private bool _closing;
    private bool _clockedIn;
    private bool _welcomeBusy;
    private DateTime _nextWelcome = DateTime.MinValue;
    /// <summary>
    /// True while the modal external mail window is open; it blocks a second window and pauses
    /// background mode checks.
    /// </summary>
    private bool _outlookOpen;
    private bool _mailModeBusy;
    /// <summary>
    /// Incremented on every synchronous mail-mode read in TryRouteMail; a background read that
    /// finishes under an older revision is discarded so it cannot overwrite the newer answer.
    /// </summary>
    private int _mailModeRevision;
    /// <summary>
    /// Set by Sign out just before closing and cleared whenever the close is cancelled, so after
    /// the window is gone the caller can tell a sign-out from a plain close.
    /// </summary>
    public bool SignOutRequested { get; private set; }

    public WorkspaceWindow(UserSession session)
    {
        InitializeComponent();
        _session = session;
        // Preferences are loaded per user id and training flag and applied here, before first
        // render, so the theme and inventory density are already in place when the window appears.
        _prefs = WorkspacePreferences.Load(session.Id, WpfRuntime.IsTraining); _prefs.ApplyTheme(); Inventory.ApplyDensity(_prefs.DenseInventory);
        // The inventory and employee views raise these events to hand work back to the hosted form
        // or to the shell's own navigation.
        Inventory.OpenLegacy += OpenFullRegister;
        Employee.OpenLegacy += OpenEmployeeLegacy;
        Employee.Navigate += Navigate;
        SizeChanged += (_, _) => AdaptLayout();
        RailName.Text = session.DisplayName;
        RailRole.Text = string.IsNullOrWhiteSpace(session.RoleDisplayName) ? session.Role : session.RoleDisplayName;
        WelcomeText.Text = "Welcome, " + session.DisplayName;
        var logo = Path.Combine(AppContext.BaseDirectory, "Assets", "talreno-logo.png");
        // When the logo file is absent, both images are simply left empty.
        if (File.Exists(logo))
        {
            BadgeImage.Source = HeroBadge.Source = new BitmapImage(new Uri(logo));
        }

        // The hosted form is created in OnLoaded rather than here, once the window and its
        // WindowsFormsHost exist.
        Loaded += OnLoaded;
        Closing += OnClosing;
        Closed += OnClosed;
        // Subscribed now but started only at the end of a successful OnLoaded, so RefreshShell
        // never runs before the form exists.
        _timer.Tick += (_, _) => RefreshShell();
    }

    private void OnLoaded(object sender, RoutedEventArgs e)
    {
        // Keeps setup to a single run even if Loaded is raised again.
        if (_loaded)
            return;
        _loaded = true;
        try
        {
            // The panel wraps the form so that it fills the WindowsFormsHost.
            _container = new WinForms.Panel
            {
                Dock = WinForms.DockStyle.Fill,
                Margin = new WinForms.Padding(0)
            };
            _legacy = new BelvoRix.MainForm(_session, true)
            {
                Dock = WinForms.DockStyle.Fill
            };
            // The router is attached before services start, so any mail request the form makes is
            // already routed through this window.
            _legacy.WpfMailRouter = TryRouteMail;
            _container.Controls.Add(_legacy);
            LegacyHost.Child = _container;
            LegacyHost.Visibility = Visibility.Visible;
            // The form is shown before its services start; its page list and current page are read
            // only after both steps.
            _legacy.Show();
            _legacy.StartWorkforceServices(this, EventArgs.Empty);
            _lastLegacy = _legacy.WpfCurrentPage();
            // _pages must be filled before RebuildNavigation and the start-page choice, because
            // both rely on Allowed.
            _pages = _legacy.WpfPages();
            RebuildNavigation();
            SetCompact(_prefs.CompactRail); AdaptLayout();
            // Start page choice. A saved "My Week" goes straight to the employee view, and any
            // other saved page that is still allowed opens that page. Otherwise, including a start
            // page whose permission was removed, the dashboard opens with initial set, so the form
            // is not asked whether it may leave.
            if (_prefs.StartPage == "My Week" && Allowed("My Week")) ShowWorkspace("My Week"); else if (_prefs.StartPage != Home && Allowed(_prefs.StartPage)) ShowWorkspace(_prefs.StartPage); else ShowHome(true);
            // One immediate refresh fills the header and status bar without waiting a second for
            // the first tick.
            RefreshShell();
            _timer.Start();
        }
        catch (Exception ex)
        {
            // Any failure during setup shows the error and closes the window; OnClosing still
            // consults the form if it was created.
            ModernPrompt.Show(this, "Unable to open the workspace:\n" + ex.Message, "TALRENO Workforce", MessageBoxButton.OK, MessageBoxImage.Error);
            Close();
        }
    }

    private bool Allowed(string name) => name == Home || _pages.Contains(name, StringComparer.Ordinal);
    private Brush BrushOf(string key) => (Brush)FindResource(key);
    /// <summary>
    /// Builds an icon text block; its width is size plus 5, so a 17-point icon takes 22 units and
    /// icons line up in a column.
    /// </summary>
    private TextBlock Symbol(string glyph, Brush brush, double size = 17) => new()
    {
        Text = glyph,
        FontFamily = new System.Windows.Media.FontFamily("Segoe MDL2 Assets"),
        FontSize = size,
        Foreground = brush,
        VerticalAlignment = VerticalAlignment.Center,
        Width = size + 5,
        TextAlignment = TextAlignment.Center,
    };

    /// <summary>
    /// Rebuilds rail buttons, quick-link tiles and dashboard card visibility from _pages, _compact
    /// and _prefs. It runs at load, from SetCompact and whenever the form's page list changes.
    /// </summary>
    private void RebuildNavigation()
    {
        NavigationPanel.Children.Clear();
        QuickLinks.Children.Clear();
        _navButtons.Clear();
        foreach (var group in Groups)
        {
            var pages = group.Pages.Where(Allowed).ToArray();
            if (pages.Length == 0)
                continue;
            // In compact mode headings and text labels are omitted, leaving icons with tooltips.
            if (!_compact)
            {
                NavigationPanel.Children.Add(new TextBlock
                {
                    Text = group.Heading,
                    Foreground = new SolidColorBrush(System.Windows.Media.Color.FromRgb(183, 164, 201)),
                    FontSize = 10,
                    FontWeight = FontWeights.SemiBold,
                    Margin = new Thickness(10, 13, 0, 4)
                });
            }
            foreach (var name in pages)
            {
                var label = Info[name].Glyph;
                var inner = new StackPanel { Orientation = System.Windows.Controls.Orientation.Horizontal };
                inner.Children.Add(Symbol(label, new SolidColorBrush(System.Windows.Media.Color.FromRgb(221, 204, 239)), 17));
                if (!_compact)
                {
                    inner.Children.Add(new TextBlock
                    {
                        Text = name,
                        VerticalAlignment = VerticalAlignment.Center,
                        Margin = new Thickness(10, 0, 0, 0)
                    });
                }

                var button = new Button { Style = (Style)FindResource("RailButton"), Content = inner, ToolTip = name, Tag = name };
                AutomationProperties.SetName(button, name);
                // foreach gives each iteration its own name variable, so every button navigates to
                // its own page.
                button.Click += (_, _) => Navigate(name);
                _navButtons[name] = button;
                NavigationPanel.Children.Add(button);
            }
        }

        // With no pins saved, the fixed default list is used. Pins are filtered by Allowed and
        // Distinct, so a duplicate pin yields one tile, and a page without permission is hidden
        // but stays in the saved preferences.
        foreach (var name in (_prefs.Pinned.Length == 0 ? new[] { "My Week", "Schedule", "Timesheet", "Time Clock", "Operations Center", "Time off", "Employees", InventoryPage, "Payroll", "IT Support Center" } : _prefs.Pinned).Where(Allowed).Distinct())
        {
            // Pinned names come from preferences and may not be in Info; such names are skipped
            // instead of failing the lookup.
            if (!Info.ContainsKey(name))
                continue;
            var inner = new StackPanel { Orientation = System.Windows.Controls.Orientation.Horizontal };
            var iconHost = new Border { Background = BrushOf("PurpleTint"), CornerRadius = new CornerRadius(10), Width = 45, Height = 45, VerticalAlignment = VerticalAlignment.Center, Child = Symbol(Info[name].Glyph, BrushOf("Purple"), 20) };
            inner.Children.Add(iconHost);
            var text = new StackPanel { Margin = new Thickness(12, 0, 0, 0), VerticalAlignment = VerticalAlignment.Center };
            text.Children.Add(new TextBlock { Text = name, FontSize = 14, FontWeight = FontWeights.SemiBold, Foreground = BrushOf("Ink") });
            text.Children.Add(new TextBlock { Text = Info[name].Description, FontSize = 11, Foreground = BrushOf("Muted"), TextWrapping = TextWrapping.Wrap });
            inner.Children.Add(text);
            var tile = new Button { Style = (Style)FindResource("SecondaryButton"), Content = inner, HorizontalContentAlignment = HorizontalAlignment.Left, Margin = new Thickness(0, 0, 8, 8), Padding = new Thickness(14), MinHeight = 77 };
            tile.SetResourceReference(EffectProperty, "CardShadow");
            tile.Click += (_, _) => Navigate(name);
            QuickLinks.Children.Add(tile);
        }

        NoticeButton.Visibility = Allowed("Notifications") ? Visibility.Visible : Visibility.Collapsed;
        MailButton.Visibility = Allowed("TALRENO Mail") ? Visibility.Visible : Visibility.Collapsed;
        // Counts every page the form reports, including pages with no rail entry.
        WorkspaceMetric.Text = _pages.Length.ToString();
        // The shift and clock cards need a linked employee record. The week card also respects the
        // ShowWeek preference and accepts either the Schedule or My Week permission.
        ShiftCard.Visibility = _session.EmployeeId.HasValue && Allowed("Schedule") ? Visibility.Visible : Visibility.Collapsed;
        WeekCard.Visibility = _prefs.ShowWeek && _session.EmployeeId.HasValue && (Allowed("Schedule") || Allowed("My Week")) ? Visibility.Visible : Visibility.Collapsed;
        NoticeTile.IsEnabled = Allowed("Notifications");
        MailTile.IsEnabled = Allowed("TALRENO Mail");
        ClockCard.Visibility = _session.EmployeeId.HasValue && Allowed("Time Clock") ? Visibility.Visible : Visibility.Collapsed;
        // The buttons were just recreated, so the active highlight has to be applied again.
        Highlight();
    }

    /// <summary>
    /// If _active has no rail button, for example notifications, only the header changes and no
    /// button is highlighted.
    /// </summary>
    private void Highlight()
    {
        HeaderTitle.Text = _active;
        foreach (var (name, button) in _navButtons.Select(pair => (pair.Key, pair.Value)))
        {
            button.Background = name == _active ? BrushOf("Purple") : Brushes.Transparent;
            button.BorderBrush = name == _active ? BrushOf("Gold") : Brushes.Transparent;
        }
    }

    /// <summary>
    /// Single entry point for rail buttons, tiles and header buttons. The request is ignored while
    /// a WPF view is busy, a form dialog is open, the session has stopped or the page is not
    /// permitted.
    /// </summary>
    private void Navigate(string name)
    {
        if (_legacy is null || _closing || Inventory.IsBusy || Employee.IsBusy || _legacy.WpfModalOpen() || _legacy.WpfSessionStopped || !Allowed(name))
            return;
        try
        {
            if (name == Home) ShowHome(); else ShowWorkspace(name);
        }
        catch (Exception ex)
        {
            ModernPrompt.Show(this, ex.Message, "Workspace unavailable", MessageBoxButton.OK, MessageBoxImage.Warning);
        }
    }

    private void ShowHome(bool initial = false)
    {
        // On the initial call nothing is being left, so the form is not asked; later calls stop if
        // the form refuses to leave.
        if (_legacy is null || (!initial && !_legacy.WpfMayLeave())) return;
        _active = Home;
        HideInventory();
        HideEmployee();
        LegacyHost.Visibility = Visibility.Collapsed;
        HomeView.Visibility = Visibility.Visible;
        Highlight();
        AnimateView(HomeView);
        // Dashboard data is reloaded on every visit instead of being cached.
        LoadShift();
        LoadClock();
    }

    /// <summary>
    /// The inventory page and the two employee pages go to WPF views. Every other page is handed to
    /// the form, and if the form refuses, nothing in the shell changes.
    /// </summary>
    private void ShowWorkspace(string name)
    {
        if (_legacy is null)
            return;
        if (name == InventoryPage)
        {
            ShowInventory();
            return;
        }
        if (name == "My Week" || name == "Time off")
        {
            ShowEmployee(name);
            return;
        }
        if (!_legacy.WpfNavigate(name))
            return;
        HideInventory();
        HideEmployee();
        // Uses the page the form reports rather than the requested name, so the header follows
        // what the form actually shows.
        _active = _lastLegacy = _legacy.WpfCurrentPage();
        HomeView.Visibility = Visibility.Collapsed;
        LegacyHost.Visibility = Visibility.Visible;
        Highlight();
    }

    /// <summary>
    /// Returns false only to let the form open its internal mail page; true means the request was
    /// handled or blocked here. The mode is read synchronously on each request, and any answer
    /// other than Internal opens the external window.
    /// </summary>
    private bool TryRouteMail()
    {
        // When mail is unavailable, true is returned, so the form opens nothing.
        if (_legacy is null || _closing || _legacy.WpfSessionStopped || !Allowed("TALRENO Mail")) return true;
        try
        {
            _mailModeRevision++; _mailMode = AccountProvisioning.MailMode(_session); UpdateMailDisplay();
            if (_mailMode == "Internal") return false;
            // A window already open, or a form that refuses to leave, ends the request without
            // opening anything.
            if (_outlookOpen || !_legacy.WpfMayLeave()) return true;
            _outlookOpen = true;
            // finally clears the flag even if the dialog throws, so later requests are not
            // blocked.
            try { new OutlookWindow(this, _session).ShowDialog(); } finally { _outlookOpen = false; }
        }
        catch (Exception ex)
        {
            // After a failure the mode reverts to unconfirmed and true is returned, so the
            // internal page is not opened instead.
            _mailMode = "Unknown";
            UpdateMailDisplay();
            ModernPrompt.Show(this, "Unable to open the configured mail service. No fallback to internal mail was made.\n" + ex.Message,
                "Mail unavailable", MessageBoxButton.OK, MessageBoxImage.Warning);
        }
        return true;
    }

    private void UpdateMailDisplay()
    {
        bool external = _mailMode == "Outlook", internalMail = _mailMode == "Internal";
        // -1 when there is no hosted form, which keeps the count out of the labels. For example,
        // Internal with 3 unread shows a button suffix " (3)" and a metric of 3, Outlook shows
        // "Open", and a user without mail permission sees "—".
        int unread = _legacy?.WpfMailCount ?? -1;
        MailButton.Content = external ? "Outlook" : internalMail ? "TALRENO Mail" + (unread > 0 ? $" ({unread})" : "") : "Mail";
        MailCaption.Text = external ? "MICROSOFT OUTLOOK" : internalMail ? "UNREAD INTERNAL MAIL" : "AGENCY MAIL";
        MailMetric.Text = !Allowed("TALRENO Mail") ? "—" : external ? "Open" : internalMail && unread >= 0 ? unread.ToString() : "—";
        MailDetail.Text = external ? "Open your Microsoft 365 mailbox" : internalMail ? "Internal correspondence" : "Mail mode not yet confirmed";
    }

    /// <summary>
    /// Runs on every tick but is throttled to one read every 10 seconds, and skipped while a read
    /// is running or the external window is open. The read runs off the UI thread, and the await
    /// resumes on it.
    /// </summary>
    private async void RefreshMailMode()
    {
        if (_mailModeBusy || _outlookOpen || !Allowed("TALRENO Mail") || DateTime.UtcNow < _nextMailMode) return;
        _mailModeBusy = true; _nextMailMode = DateTime.UtcNow.AddSeconds(10);
        int revision = _mailModeRevision;
        try
        {
            string mode = await Task.Run(() => AccountProvisioning.MailMode(_session));
            // The result is applied only if the window is not closing, no synchronous read
            // happened meanwhile, and mail is still permitted.
            if (!_closing && revision == _mailModeRevision && Allowed("TALRENO Mail"))
            {
                _mailMode = mode; UpdateMailDisplay();
                // If the mode changed to Outlook while the internal mail page is showing, the
                // shell returns to the dashboard; ShowHome still asks the form first.
                if (mode == "Outlook" && _active == "TALRENO Mail" && !_outlookOpen && _legacy?.WpfModalOpen() == false) ShowHome();
            }
        }
        catch
        {
            if (!_closing && revision == _mailModeRevision) { _mailMode = "Unknown"; UpdateMailDisplay(); }
        }
        finally { _mailModeBusy = false; }
    }

    /// <summary>
    /// Records the form's current page as _lastLegacy so the next tick does not read it as a new
    /// page and pull the shell back to the form.
    /// </summary>
    private void ShowInventory()
    {
        if (_legacy is null || Inventory.IsBusy || Employee.IsBusy || !_legacy.WpfMayLeave() || !Allowed(InventoryPage))
            return;
        _lastLegacy = _legacy.WpfCurrentPage();
        _active = InventoryPage;
        HideEmployee();
        LegacyHost.Visibility = HomeView.Visibility = Visibility.Collapsed;
        Inventory.Visibility = Visibility.Visible;
        // The view is made visible before Activate receives the session.
        Inventory.Activate(_session);
        Highlight();
        AnimateView(Inventory);
    }

    private void HideInventory()
    {
        // Deactivates only a visible view, so callers can hide unconditionally and repeat calls do
        // nothing.
        if (Inventory.Visibility == Visibility.Visible)
        {
            Inventory.Deactivate();
            Inventory.Visibility = Visibility.Collapsed;
        }
    }

    private void HideEmployee()
    {
        if (Employee.Visibility == Visibility.Visible)
        {
            Employee.Deactivate();
            Employee.Visibility = Visibility.Collapsed;
        }
    }

    private void ShowEmployee(string page)
    {
        if (_legacy is null || Employee.IsBusy || !Allowed(page) || !_legacy.WpfMayLeave())
            return;
        HideInventory();
        // The employee view is also hidden, so switching between My Week and Time off deactivates
        // it before reactivating it with the new page.
        HideEmployee();
        _lastLegacy = _legacy.WpfCurrentPage();
        _active = page;
        LegacyHost.Visibility = HomeView.Visibility = Visibility.Collapsed;
        Employee.Visibility = Visibility.Visible;
        Employee.Activate(_session, page);
        Highlight();
        AnimateView(Employee);
    }

    /// <summary>
    /// Called by the employee view to open a page in the hosted form. HomeView and the inventory
    /// view are left as they are, because ShowEmployee collapsed them when the employee view
    /// opened.
    /// </summary>
    private void OpenEmployeeLegacy(string page)
    {
        if (_legacy is null || Employee.IsBusy || !Allowed(page) || !_legacy.WpfNavigate(page))
            return;
        HideEmployee();
        _active = _lastLegacy = _legacy.WpfCurrentPage();
        LegacyHost.Visibility = Visibility.Visible;
        Highlight();
    }

    private void MyWeek_Click(object sender, RoutedEventArgs e) => Navigate("My Week");

    /// <summary>
    /// Called by the inventory view to show the form's own page of the same name.
    /// </summary>
    private void OpenFullRegister()
    {
        if (_legacy is null || Inventory.IsBusy || Employee.IsBusy || !Allowed(InventoryPage) || !_legacy.WpfNavigate(InventoryPage))
            return;
        HideInventory();
        HideEmployee();
        _lastLegacy = _active = _legacy.WpfCurrentPage();
        HomeView.Visibility = Visibility.Collapsed;
        LegacyHost.Visibility = Visibility.Visible;
        Highlight();
    }

    private void AnimateView(UIElement view)
    {
        if (!_prefs.Motion) return;
        // A 180 ms fade from 0.55 to full opacity, skipped when the Motion preference is off.
        view.BeginAnimation(OpacityProperty, new DoubleAnimation(0.55, 1, TimeSpan.FromMilliseconds(180)));
    }

    private void AdaptLayout()
    {
        if (QuickLinks is null)
            return;
        // For example, a width of 1100 gives 2 columns, 1300 gives 3 only with CompactTiles, and
        // 1600 gives 3. Below 1250 the week uses 4 columns, so its seven days wrap onto two rows.
        QuickLinks.Columns = ActualWidth < 1150 ? 2 : _prefs.CompactTiles || ActualWidth >= 1550 ? 3 : 2;
        if (WeekTimeline is not null)
            WeekTimeline.Columns = ActualWidth < 1250 ? 4 : 7;
    }

    private void Finder_Click(object sender, RoutedEventArgs e)
    {
        if (_legacy is null || _closing || _legacy.WpfModalOpen()) return;
        var finder = new WorkspaceFinder(this, new[] { Home }.Concat(_pages).Where(Allowed).Distinct().Select(page => new Choice(page, page)).ToArray());
        if (finder.ShowDialog() == true) Navigate(finder.SelectedPage);
    }

    private void Preferences_Click(object sender, RoutedEventArgs e)
    {
        if (_legacy is null || _closing || Inventory.IsBusy || Employee.IsBusy || _legacy.WpfModalOpen()) return;
        // The dialog offers Home plus every permitted page as possible start pages.
        var dialog = new PreferencesDialog(this, _prefs, new[] { Home }.Concat(_pages).Where(Allowed).Distinct().ToArray());
        if (dialog.ShowDialog() != true) return;
        // New preferences take effect before saving; SetCompact also rebuilds the rail, which
        // updates the week card for a changed ShowWeek.
        _prefs = dialog.Result; _prefs.ApplyTheme(); Inventory.ApplyDensity(_prefs.DenseInventory); SetCompact(_prefs.CompactRail); AdaptLayout();
        if (_active == Home) LoadShift();
        // If saving fails, the preferences stay in effect for this session only.
        try { _prefs.Save(_session.Id, WpfRuntime.IsTraining); }
        catch (Exception ex) { ModernPrompt.Show(this, "Preferences applied for this session, but could not be saved: " + ex.Message, "TALRENO Workforce"); }
    }

    private void LoadShift()
    {
        // Skips the query when both cards are hidden, for example when there is no linked employee
        // record.
        if (ShiftCard.Visibility != Visibility.Visible && WeekCard.Visibility != Visibility.Visible)
            return;
        try
        {
            var rows = WpfRuntime.OwnPublishedShifts(_session, DateTime.Today); LoadWeek();
            // Each line shows start and end as month, day and hours:minutes, then the shift label;
            // any failure clears the week and shows a hint instead.
            ShiftText.Text = rows.Rows.Count == 0 ? "No published shifts for today." :
                string.Join("\n", rows.Rows.Cast<DataRow>().Select(r => $"{WorkforceStore.ParseStamp(r["StartAt"]):MMM d, HH:mm} – {WorkforceStore.ParseStamp(r["EndAt"]):MMM d, HH:mm}  {r["Label"]}"));
        }
        catch { WeekTimeline.Children.Clear(); ShiftText.Text = "Schedule unavailable. Open Schedule or try refresh."; }
    }

    private void LoadWeek()
    {
        WeekTimeline.Children.Clear();
        // Clears first, so a hidden card or a missing employee leaves the timeline empty.
        if (WeekCard.Visibility != Visibility.Visible || !_session.EmployeeId.HasValue) return;
        var start = DateTime.Today;
        var shifts = WorkforceStore.Shifts(_session, _session.EmployeeId.Value, start, start.AddDays(6), true).Rows.Cast<DataRow>().ToArray();
        for (int i = 0; i < 7; i++)
        {
            var day = start.AddDays(i);
            var panel = new StackPanel();
            panel.Children.Add(new TextBlock { Text = day.ToString("ddd dd"), FontWeight = FontWeights.SemiBold, Foreground = BrushOf("PurpleDark"), TextWrapping = TextWrapping.Wrap });
            // A shift belongs to a day if it starts before the next midnight and ends after this
            // one. A 22:00–06:00 shift therefore shows as 22:00–24:00 on its first day and
            // 00:00–06:00 on the next.
            var todays = shifts.Where(r => WorkforceStore.ParseStamp(r["StartAt"]) < day.AddDays(1) && WorkforceStore.ParseStamp(r["EndAt"]) > day).ToArray();
            foreach (var r in todays)
            {
                var begin = WorkforceStore.ParseStamp(r["StartAt"]); var end = WorkforceStore.ParseStamp(r["EndAt"]);
                panel.Children.Add(new TextBlock { Text = (begin < day ? "00:00" : begin.ToString("HH:mm")) + "–" + (end >= day.AddDays(1) ? "24:00" : end.ToString("HH:mm")) + "\n" + r["Label"], FontSize = 12, TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 6, 0, 0) });
            }
            if (todays.Length == 0)
                panel.Children.Add(new TextBlock { Text = "No shift", FontSize = 11, Foreground = BrushOf("Muted"), Margin = new Thickness(0, 6, 0, 0) });
            // Today's tile, the first one, gets the tinted background.
            WeekTimeline.Children.Add(new Border { Child = panel, Background = BrushOf(i == 0 ? "PurpleTint" : "Surface"), BorderBrush = BrushOf("Line"), BorderThickness = new Thickness(1), CornerRadius = new CornerRadius(11), Padding = new Thickness(8), Margin = new Thickness(3), MinHeight = 78 });
        }
    }

    private void LoadClock()
    {
        // Resets first, so every early return leaves the punch button disabled and the elapsed
        // counter stopped.
        PunchButton.IsEnabled = false;
        _clockStarted = null;
        ElapsedText.Text = "";
        if (ClockCard.Visibility != Visibility.Visible)
            return;
        try
        {
            if (!NavigationPolicies.Allowed(_session, "Time Clock") || !EmployeeClock.IsEnabled(_session))
            {
                ClockState.Text = "Clock access is disabled.";
                return;
            }
            // The open punch is the first history row with no OutUtc; if there is none, the user
            // is clocked out.
            var open = EmployeeClock.History(_session).Rows.Cast<DataRow>().FirstOrDefault(r => r.IsNull("OutUtc"));
            _clockedIn = open is not null; _clockStarted = open is null ? null : EmployeeClock.ParseUtc(open["InUtc"]).ToLocalTime(); ClockState.Text = open is null ? "Clocked out" : "Clocked in since " + EmployeeClock.ParseUtc(open["InUtc"]).ToLocalTime().ToString("MMM d, HH:mm");
            PunchButton.Content = _clockedIn ? "Clock out" : "Clock in"; PunchButton.IsEnabled = true;
        }
        catch { ClockState.Text = "Clock status unavailable. Open the full time clock."; }
    }

    private void Punch_Click(object sender, RoutedEventArgs e)
    {
        if (_legacy is null || !_legacy.WpfMayLeave() || !Allowed("Time Clock")) return;
        try
        {
            if (!NavigationPolicies.Allowed(_session, "Time Clock") || !EmployeeClock.IsEnabled(_session))
                throw new UnauthorizedAccessException("Time clock access is disabled.");
            // The direction comes from the state LoadClock last read, so the button always offers
            // the opposite of that state.
            bool punchIn = !_clockedIn; string action = punchIn ? "Clock in" : "Clock out";
            if (EmployeeClock.RequiresReason(_session, punchIn) && string.IsNullOrWhiteSpace(ClockReason.Text))
                throw new ArgumentException("Enter a reason for a punch outside the published schedule.");
            // The confirmation defaults to No, so dismissing it records nothing.
            if (ModernPrompt.Show(this, action + " now? This records an audited punch.", "Confirm time punch",
                MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) != MessageBoxResult.Yes) return;
            EmployeeClock.Punch(_session, punchIn, ClockReason.Text); ClockReason.Clear(); _legacy.ShowStatus(action + " recorded.");
        }
        catch (Exception ex) { ModernPrompt.Show(this, ex.Message, "Time clock", MessageBoxButton.OK, MessageBoxImage.Warning); }
        finally { LoadClock(); }
    }
    private void FullClock_Click(object sender, RoutedEventArgs e) => Navigate("Time Clock");

    private void RefreshShell()
    {
        if (_legacy is null || _legacy.IsDisposed || _closing) return;
        // While a WPF view is busy, only the header clock is updated.
        if (Inventory.IsBusy || Employee.IsBusy)
        {
            HeaderClock.Text = DateTime.Now.ToString("MMM d  •  HH:mm");
            return;
        }
        HeaderClock.Text = DateTime.Now.ToString("MMM d  •  HH:mm");
        if (_clockStarted.HasValue)
        {
            var elapsed = DateTime.Now - _clockStarted.Value;
            // For example, 1 h 5 min 9 s shows 01:05:09, hours continue past 24, and a clock-in
            // later than now shows zeros.
            ElapsedText.Text = $"{Math.Max(0, (int)elapsed.TotalHours):00}:{Math.Max(0, elapsed.Minutes):00}:{Math.Max(0, elapsed.Seconds):00}";
        }
        TodayDate.Text = DateTime.Today.ToString("dddd, MMMM d, yyyy");
        StatusText.Text = _legacy.WpfStatus;
        ConnectionText.Text = _legacy.WpfConnection;
        StatusText.ToolTip = StatusText.Text;
        ConnectionText.ToolTip = ConnectionText.Text;
        // With a form dialog open, page list and navigation changes wait for a later tick.
        if (_legacy.WpfModalOpen()) return;

        var currentPages = _legacy.WpfPages();
        // The rail is rebuilt only when the permitted page list actually changes.
        if (!_pages.SequenceEqual(currentPages))
        {
            _pages = currentPages;
            RebuildNavigation();
        }
        // If permission for the visible WPF view is removed, the shell falls back to the
        // dashboard.
        if (Inventory.Visibility == Visibility.Visible && !Allowed(InventoryPage))
        {
            HideInventory(); HideEmployee(); _active = Home;
            HomeView.Visibility = Visibility.Visible; Highlight();
        }
        if (Employee.Visibility == Visibility.Visible && !Allowed(_active)) { HideEmployee(); _active = Home; HomeView.Visibility = Visibility.Visible; Highlight(); }
        // A stopped session freezes the shell: views are hidden, actions are disabled, and the
        // tick ends before mail and welcome work.
        if (_legacy.WpfSessionStopped)
        {
            HideInventory(); HideEmployee();
            LegacyHost.Visibility = Visibility.Collapsed;
            HomeView.Visibility = Visibility.Visible;
            ShiftText.Text = "Session expired. Sign out and sign in again.";
            WeekTimeline.Children.Clear();
            ClockState.Text = "Session expired";
            _clockStarted = null;
            ElapsedText.Text = "";
            PunchButton.IsEnabled = false;
            NoticeTile.IsEnabled = MailTile.IsEnabled = false;
            QuickLinks.IsEnabled = false;
            NavigationPanel.IsEnabled = false;
            NoticeMetric.Text = MailMetric.Text = "—";
            StatusText.Text = "Account changed. Sign out and sign in again.";
            return;
        }
        ProcessWelcomeQueue();
        NoticeMetric.Text = !Allowed("Notifications") || _legacy.WpfNoticeCount < 0 ? "—" : _legacy.WpfNoticeCount.ToString();
        NoticeButton.Content = "Notifications" + (_legacy.WpfNoticeCount > 0 ? $" ({_legacy.WpfNoticeCount})" : "");
        UpdateMailDisplay(); RefreshMailMode();
        string page = _legacy.WpfCurrentPage();
        // Detects navigation made inside the form itself and brings the hosted form to the front
        // under that page name.
        if (page != _lastLegacy && !string.IsNullOrEmpty(page))
        {
            _active = _lastLegacy = page;
            HideInventory();
            HideEmployee();
            HomeView.Visibility = Visibility.Collapsed;
            LegacyHost.Visibility = Visibility.Visible;
            Highlight();
        }
    }

    /// <summary>
    /// Runs only for administrators outside training, at most one attempt per minute, with one
    /// delivery running at a time.
    /// </summary>
    private async void ProcessWelcomeQueue()
    {
        if (_closing || _welcomeBusy || WpfRuntime.IsTraining || _session.Role != "Administrator" || DateTime.UtcNow < _nextWelcome) return;
        _welcomeBusy = true;
        _nextWelcome = DateTime.UtcNow.AddMinutes(1); // successful or failed queue evidence prevents retry loops
        try { await Task.Run(() => AccountProvisioning.DeliverNext(_session)); }
        catch { /* welcome delivery must not interrupt normal work */ }
        finally { _welcomeBusy = false; }
    }

    private void ToggleRail_Click(object sender, RoutedEventArgs e)
    {
        if (_legacy?.WpfModalOpen() ?? false) return;
        if (Inventory.IsBusy || Employee.IsBusy) return;
        SetCompact(!_compact);
        _prefs.CompactRail = _compact;
        // Save failures are ignored here; the new rail state still applies for this session.
        try { _prefs.Save(_session.Id, WpfRuntime.IsTraining); } catch { }
    }

    private void SetCompact(bool compact)
    {
        _compact = compact;
        // The rail is 76 units wide when compact and 252 when expanded; the rail is rebuilt
        // because headings and labels depend on _compact.
        RailColumn.Width = new GridLength(_compact ? 76 : 252);
        BadgeImage.Height = _compact ? 49 : 110;
        BrandTitle.Visibility = BrandSubtitle.Visibility = RailAccount.Visibility = _compact ? Visibility.Collapsed : Visibility.Visible;
        SignOutButton.Content = _compact ? "↪" : "Sign out";
        RebuildNavigation();
    }

    private void RefreshShift_Click(object sender, RoutedEventArgs e) => LoadShift();
    private void Notice_Click(object sender, RoutedEventArgs e) => Navigate("Notifications");
    private void Mail_Click(object sender, RoutedEventArgs e) => Navigate("TALRENO Mail");

    private void SignOut_Click(object sender, RoutedEventArgs e)
    {
        // The flag is set before Close; OnClosing clears it again if the close is refused.
        SignOutRequested = true;
        Close();
    }

    private void OnClosing(object? sender, CancelEventArgs e)
    {
        // Closing is refused while background work or a WPF view is busy, and also when the form
        // will not let the user leave.
        if (_welcomeBusy || _mailModeBusy || Inventory.IsBusy || Employee.IsBusy) { e.Cancel = true; SignOutRequested = false; return; }
        try
        {
            if (_legacy is not null && !_legacy.IsDisposed && !_legacy.WpfMayLeave())
            {
                e.Cancel = true;
                SignOutRequested = false;
                return;
            }
        }
        catch (Exception ex)
        {
            e.Cancel = true;
            SignOutRequested = false;
            ModernPrompt.Show(this, ex.Message, "Unable to close", MessageBoxButton.OK, MessageBoxImage.Warning);
            return;
        }
        // Only a close that passed every check marks the window as closing and stops the timer.
        _closing = true;
        _timer.Stop();
    }

    private void OnClosed(object? sender, EventArgs e)
    {
        _timer.Stop();
        HideInventory();
        HideEmployee();
        // The form is detached from the host and its mail router cleared before disposal, so it
        // cannot call back into this window; the form, panel and host are then disposed in that
        // order.
        LegacyHost.Child = null;
        if (_legacy is not null)
            _legacy.WpfMailRouter = null;
        _legacy?.Dispose();
        _container?.Dispose();
        LegacyHost.Dispose();
        _legacy = null;
        _container = null;
    }
}
