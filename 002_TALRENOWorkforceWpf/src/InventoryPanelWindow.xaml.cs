using System.Windows;

namespace TALRENO.Workforce.Wpf;
public partial class InventoryPanelWindow : ModernDialog { public InventoryPanelWindow() => InitializeComponent(); }
