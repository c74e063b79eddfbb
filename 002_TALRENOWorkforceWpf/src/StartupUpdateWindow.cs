/*
 * Shows update progress in a window the user cannot close. Report copies the stage, the detail and
 * an optional percentage into the controls, and Finish sets the flag that OnClosing checks, so
 * that its own Close call is allowed through.
 */
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace TALRENO.Workforce.Wpf;

/// <summary>
/// Professional update presentation that appears before the main workspace.
/// </summary>
public partial class StartupUpdateWindow : Window
{
    private bool finished;

    public StartupUpdateWindow()
    {
        InitializeComponent();
        VersionText.Text = "Installed version " + StartupUpdater.CurrentVersion;
    }

    internal void Report(UpdateProgress value)
    {
        StageText.Text = value.Stage;
        DetailText.Text = value.Detail;
        // A null Percent makes the bar indeterminate and blanks the text. Otherwise the bar value
        // is clamped to 0–100, so 42.6 fills the bar to 42.6 and reads "43%".
        Progress.IsIndeterminate = value.Percent == null;
        if (value.Percent != null) Progress.Value = Math.Min(Math.Max(value.Percent.Value, 0), 100);
        PercentText.Text = value.Percent == null ? "" : $"{value.Percent.Value:0}%";
    }

    internal void Finish()
    {
        finished = true;
        Close();
    }

    protected override void OnClosing(CancelEventArgs e)
    {
        // Every close attempt, including from the title bar, is cancelled until Finish has set
        // finished.
        if (!finished)
            e.Cancel = true;
        base.OnClosing(e);
    }
}
