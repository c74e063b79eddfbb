/*
 * Loads prior preferences into the theme and start pickers, the option checkboxes and generated
 * pin checkboxes. Reset changes only the controls. Save builds a new preferences object from them
 * and closes the dialog with a true result.
 */
using Microsoft.Web.WebView2.Core;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Text.Json;
using System.Windows;
using System.Windows.Controls;

namespace TALRENO.Workforce.Wpf;

public sealed partial class PreferencesDialog : ModernDialog
{
    /// <summary>
    /// Holds the prior preferences until Save replaces it, so closing the dialog any other way
    /// returns the input unchanged.
    /// </summary>
    public WorkspacePreferences Result { get; private set; }
    public PreferencesDialog(Window owner, WorkspacePreferences prior, string[] pages)
    {
        InitializeComponent();
        Owner = owner;
        Result = prior;
        theme.ItemsSource = WorkspacePreferences.Themes;
        theme.SelectedItem = WorkspacePreferences.Themes.Contains(prior.Theme) ? prior.Theme : WorkspacePreferences.Themes[0];
        start.ItemsSource = pages;
        start.SelectedItem = pages.Contains(prior.StartPage) ? prior.StartPage : pages[0];
        compact.IsChecked = prior.CompactRail;
        tiles.IsChecked = prior.CompactTiles;
        motion.IsChecked = prior.Motion;
        dense.IsChecked = prior.DenseInventory;
        glass.IsChecked = prior.Glass;
        shadows.IsChecked = prior.Shadows;
        week.IsChecked = prior.ShowWeek;
        // There is one checkbox per page except Workspace home, checked if the page is already
        // pinned, and the array is kept so Reset and Save can reach them.
        var pins = pages.Where(x => x != "Workspace home").Select(x => new CheckBox { Content = x, IsChecked = prior.Pinned.Contains(x), Margin = new Thickness(0, 4, 8, 4) }).ToArray();
        foreach (var p in pins) { pinWrap.Children.Add(p); }
        reset.Click += (_, _) => { theme.SelectedIndex = 0; start.SelectedIndex = 0; compact.IsChecked = tiles.IsChecked = dense.IsChecked = false; motion.IsChecked = glass.IsChecked = shadows.IsChecked = week.IsChecked = true; foreach (var p in pins) { p.IsChecked = false; } };
        // IsChecked is nullable, so == true reads an unset box as false, and pinned pages keep the
        // order of the pages array.
        save.Click += (_, _) => { Result = new WorkspacePreferences { Theme = (string)theme.SelectedItem, StartPage = (string)start.SelectedItem, CompactRail = compact.IsChecked == true, CompactTiles = tiles.IsChecked == true, Motion = motion.IsChecked == true, DenseInventory = dense.IsChecked == true, Glass = glass.IsChecked == true, Shadows = shadows.IsChecked == true, ShowWeek = week.IsChecked == true, Pinned = pins.Where(x => x.IsChecked == true).Select(x => (string)x.Content).ToArray() }; DialogResult = true; };
    }
}
