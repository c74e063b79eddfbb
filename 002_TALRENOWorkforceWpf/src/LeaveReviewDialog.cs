/*
 * Shows a leave request with the scheduled shifts it overlaps and, when an action is given,
 * collects a reviewer's explanation and confirmation before returning. A null action gives a
 * read-only impact view with the decision area hidden. Approved and Rejected select the approve
 * and deny wording, and any other non-null action is treated as a cancellation. Only the submit
 * handler returns true, and only when both an explanation and the confirmation tick are present;
 * Back closes without a result.
 */
using System.Data; using System.Windows; using System.Windows.Controls; using System.Windows.Media; using BelvoRix;
namespace TALRENO.Workforce.Wpf;
public sealed partial class LeaveReviewDialog : ModernDialog
{
    public string Note=>note.Text.Trim();
    public LeaveReviewDialog(Window owner,DataRow request,DataTable shifts,string? action)
    {
        InitializeComponent();Owner=owner;
        Title=action==null?"Scheduled shift impact":action=="Approved"?"Review & approve time off":action=="Rejected"?"Review & deny time off":"Cancel time off";
        employeeText.Text=$"{request["Employee"]} • Request #{request["Id"]}";
        requestText.Text=$"{request["Reason"]} • {request["PayKind"]} • {request["StartDate"]} through {request["EndDate"]} • {request["HoursPerDay"]} h/day";
        explanation.Text="Explanation: "+request["Note"];
        // Rows with the same Id count once, since published and working copies of one shift may
        // both be listed.
        var rows=shifts.Rows.Cast<DataRow>().ToArray();int count=rows.Select(r=>Convert.ToInt64(r["Id"])).Distinct().Count();
        var summary=Row(count==0?"No overlapping shifts found.":$"{count} scheduled shift(s) affected. Published and working copies may both appear.",17,true);
        summary.Foreground=(Brush)FindResource(count==0?"Good":"Warning");impact.Children.Add(summary);
        foreach(var r in rows)impact.Children.Add(Row(Describe(r)));
        if(count>0)impact.Children.Add(Row("Approval removes the entire overlapping assignment, including any hours outside the requested dates on overnight shifts. Check the schedule for coverage. Denial leaves assignments unchanged. Cancellation does not automatically restore removed assignments."));
        decisionCard.Visibility=submit.Visibility=action==null?Visibility.Collapsed:Visibility.Visible;
        confirm.Content=action=="Approved"?"I reviewed coverage, leave balance and the listed shift removals.":"I confirm this decision.";
        back.Content=action==null?"Close":"Back";submit.Content=action=="Approved"?"Approve & update schedule":action=="Rejected"?"Deny request":"Cancel request";
        // The handler is attached only when a decision is being made, so view mode has no way to
        // return true.
        if(action!=null)submit.Click+=(_,_)=>{if(Note.Length==0||confirm.IsChecked!=true){error.Text="Enter the decision explanation and confirm your review.";return;}DialogResult=true;};
    }
    /// <summary>
    /// LeaveForm shares this formatter, so both dialogs describe affected shifts the same way, with
    /// weekday, month, day and 24-hour times.
    /// </summary>
    internal static string Describe(DataRow r)=>$"{WorkforceStore.ParseStamp(r["StartAt"]):ddd MMM d, HH:mm} – {WorkforceStore.ParseStamp(r["EndAt"]):ddd MMM d, HH:mm}  •  {r["Label"]}  ({r["Source"]})";
    internal static TextBlock Row(string value,double size=13,bool strong=false)=>new(){Text=value,FontSize=size,FontWeight=strong?FontWeights.SemiBold:FontWeights.Normal,TextWrapping=TextWrapping.Wrap,Margin=new(0,4,0,5)};
}
