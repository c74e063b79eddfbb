/*
 * Offers named choices, a required reason and, when requested, a required return condition; the
 * dialog closes with true only when all required inputs are present, and callers read
 * SelectedValue, Note and Condition afterwards.
 */
using System.Windows;
using System.Windows.Controls;

namespace TALRENO.Workforce.Wpf;
public record Choice(string Name, object Value);
public sealed partial class InventoryActionDialog : TALRENO.Workforce.Wpf.ModernDialog
{
 /// <summary>
 /// Note is trimmed, so a reason of only spaces counts as empty.
 /// </summary>
 public object? SelectedValue => (choices.SelectedItem as Choice)?.Value; public string Note => note.Text.Trim(); public string Condition => condition.SelectedItem as string ?? "";
 /// <summary>
 /// The condition is required only when returnCondition is true, and Save stays disabled when no
 /// choices are given.
 /// </summary>
 public InventoryActionDialog(Window owner,string title,string label,Choice[] values,bool returnCondition=false){InitializeComponent();Owner=owner;Title=title;heading.Text=title;choiceLabel.Text=label;choices.ItemsSource=values;condition.ItemsSource=new[]{"New","Excellent","Good","Fair","Poor","Damaged","Unserviceable"};conditionPanel.Visibility=returnCondition?Visibility.Visible:Visibility.Collapsed;save.IsEnabled=values.Length>0;save.Click+=(_,_)=>{if(SelectedValue==null||Note.Length==0||(returnCondition&&Condition.Length==0)){TALRENO.Workforce.Wpf.ModernPrompt.Show(this,"Choose the required options and enter a reason.","Required information");return;}DialogResult=true;};}
}
