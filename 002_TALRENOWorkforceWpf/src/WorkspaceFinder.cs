/*
 * Lets the user pick one page from a list they can filter. Typing narrows the list by a
 * case-insensitive name match, and Down moves focus into the list. The Open button or a
 * double-click stores the chosen item's Value in SelectedPage and closes the dialog with
 * DialogResult true.
 */
using System.CodeDom.Compiler;
using System.Net.Mime;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace TALRENO.Workforce.Wpf;

/// <summary>
/// Search every available page without cluttering the main workspace.
/// </summary>
public sealed partial class WorkspaceFinder : ModernDialog
{
    public string SelectedPage { get; private set; }

    public WorkspaceFinder(System.Windows.Window owner, Choice[] pages)
    {
        InitializeComponent();
        Owner = owner;
        list.ItemsSource = pages;
        list.SelectedIndex = 0;
        void Accept()
        {
            // With nothing selected, such as after a search that matches no page, Accept does
            // nothing and the dialog stays open.
            if (list.SelectedItem is Choice c)
            {
                SelectedPage = (string)c.Value;
                DialogResult = true;
            }
        }
        button.Click += (_, _) => Accept();
        list.MouseDoubleClick += (_, _) => Accept();
        search.TextChanged += (_, _) =>
        {
            // Filtering always starts again from the full pages array, so deleting characters
            // widens the list. Selecting index 0 keeps the top match ready for Open.
            list.ItemsSource = pages.Where(c => c.Name.Contains(search.Text, StringComparison.OrdinalIgnoreCase)).ToArray();
            list.SelectedIndex = 0;
        };
        search.PreviewKeyDown += (_, e) =>
        {
            if (e.Key == Key.Down && list.Items.Count > 0)
            {
                list.Focus();
                e.Handled = true;
            }
        };
        Loaded += (_, _) => search.Focus();
    }
}
