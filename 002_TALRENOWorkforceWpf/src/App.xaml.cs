/*
 * Runs the whole session from startup to exit. It sets a culture whose short and long date
 * patterns are both month-day-year, then shows an update window while the updater runs. Next it
 * initializes the runtime and loops through sign-in, an optional forced password change and the
 * workspace until the user stops. Cleanup runs only if initialization was reached, and the
 * application always shuts down at the end.
 */
using BelvoRix;
using System.Windows;

namespace TALRENO.Workforce.Wpf;

public partial class App : Application
{
    protected override async void OnStartup(StartupEventArgs e)
    {
        base.OnStartup(e);
        // GetCultureInfo returns a read-only culture, so the clone is needed before the date
        // patterns can be changed.
        var culture = (System.Globalization.CultureInfo)System.Globalization.CultureInfo.GetCultureInfo("en-US").Clone();
        culture.DateTimeFormat.ShortDatePattern = "MM-dd-yyyy";
        culture.DateTimeFormat.LongDatePattern = "MM-dd-yyyy";
        System.Globalization.CultureInfo.DefaultThreadCurrentCulture = culture;
        System.Windows.Forms.Application.EnableVisualStyles();
        System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(false);
        // This is set only once the updater lets startup continue, so the finally block calls
        // Cleanup only when Initialize may have run.
        var initialized = false;
        try
        {
            WpfRuntime.WpfUpdateCheck = StartupUpdater.CheckOnlyAsync;
            var update = new StartupUpdateWindow();
            MainWindow = update;
            update.Show();
            var shouldClose = false;
            // Finish runs even if the updater throws. A true result stops startup, and the finally
            // block then shuts the app down.
            try { shouldClose = await StartupUpdater.RunAsync(new Progress<UpdateProgress>(update.Report)); }
            finally { update.Finish(); }
            WpfRuntime.WpfUpdateStatus = StartupUpdater.LastStatus;
            if (shouldClose) return;
            initialized = true;
            WpfRuntime.Initialize();
            // With no users yet, the setup dialog must succeed or the app exits. After it
            // succeeds, the normal sign-in loop follows.
            if (!Database.HasAnyUser()) { var setup = new LoginWindow(AuthMode.Setup, null); if (setup.ShowDialog() != true) return; }
            while (true)
            {
                var login = new LoginWindow(AuthMode.SignIn, null);
                MainWindow = login;
                // Cancelling the dialog or getting no session ends the loop, and so the app.
                if (login.ShowDialog() != true || login.Session is null) break;
                if (login.Session.MustChangePassword)
                {
                    var mustChange = new LoginWindow(AuthMode.ChangePassword, login.Session);
                    MainWindow = mustChange;
                    // Declining the password change returns to a fresh sign-in instead of opening
                    // the workspace.
                    if (mustChange.ShowDialog() != true) continue;
                }
                var app = new WorkspaceWindow(login.Session);
                MainWindow = app;
                app.ShowDialog();
                // Only a sign-out goes back to sign-in. Closing the workspace any other way exits.
                if (!app.SignOutRequested) break;
            }
        }
        catch (OperationCanceledException) { }
        catch (Exception ex) { System.Windows.MessageBox.Show("TALRENO Workforce could not start:\n" + ex.Message, "Startup error", MessageBoxButton.OK, MessageBoxImage.Error); }
        finally { try { if (initialized) WpfRuntime.Cleanup(); } catch (Exception cleanupEx) { System.Windows.MessageBox.Show(cleanupEx.Message, "Storage shutdown", MessageBoxButton.OK, MessageBoxImage.Warning); } Shutdown(); }
    }
}
