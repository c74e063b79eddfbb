/*
 * User control showing one caption, which the title constructor sets.
 */
using System.Windows.Controls;
namespace TALRENO.Workforce.Wpf;
public partial class DialogHeader : UserControl
{
    public DialogHeader() => InitializeComponent();
    public DialogHeader(string title) : this() => Caption.Text = title;
}
