/*
 * Modal picker that lists audit groups in a read-only grid, filters them as the user types, and
 * returns the chosen group through Selected.
 */
using System.Windows;
using System.Windows.Controls;
namespace TALRENO.Workforce.Wpf;
public sealed record AuditGroupChoice(string Category, string Item, string Division, string Name, int Count, string Due);
public sealed partial class AuditGroupPicker : ModernDialog
{
    public AuditGroupChoice? Selected { get; private set; }
    /// <summary>
    /// Each filter starts from the full array, matching the trimmed text case-insensitively against
    /// name, category and division. Empty text shows every group, and Begin works only with a row
    /// selected.
    /// </summary>
    public AuditGroupPicker(Window owner, AuditGroupChoice[] groups)
    { InitializeComponent(); Owner = owner; grid.ItemsSource = groups; grid.SelectionChanged += (_, _) => begin.IsEnabled = grid.SelectedItem is AuditGroupChoice; search.TextChanged += (_, _) => grid.ItemsSource = groups.Where(g => ($"{g.Name} {g.Category} {g.Division}").Contains(search.Text.Trim(), StringComparison.OrdinalIgnoreCase)).ToArray(); begin.Click += (_, _) => { if (grid.SelectedItem is AuditGroupChoice choice) { Selected = choice; DialogResult = true; } }; }
}
