/*
 * Shows Microsoft's web mailbox for the Outlook mail mode in a WebView2 browser. Each account keeps
 * its own local browser profile, so Microsoft handles the sign-in and MFA; nothing is exchanged with
 * TALRENO mail or the SMTP relay.
 */
using System;
using System.IO;
using System.Windows;
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;
using BelvoRix;

namespace TALRENO.Workforce.Wpf;

public class OutlookWindow : ModernDialog {
    private readonly WebView2 browser = new();

    public OutlookWindow(Window owner, UserSession session) {
        Owner = owner;
        Title = "Outlook";
        Width = 1200;
        Height = 820;
        browser.CreationProperties = new CoreWebView2CreationProperties {
            UserDataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TALRENO", "WorkforceWpf", "Outlook", session.Id.ToString())
        };
        browser.Source = new Uri("https://outlook.office.com/mail/");
        Content = browser;
        Closed += (_, _) => browser.Dispose();
    }
}
