/*
 * Themed modal dialog whose XAML provides a message text block and a button panel.
 */
using System.Windows;
using System.Windows.Controls;

namespace TALRENO.Workforce.Wpf;

public partial class PromptWindow : ModernDialog
{
    public PromptWindow() => InitializeComponent();
}
