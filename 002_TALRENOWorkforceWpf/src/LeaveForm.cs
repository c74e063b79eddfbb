/*
 * Collects a time-off request for one employee, checks it on every edit and looks up which
 * scheduled shifts the chosen dates overlap before it can be submitted. Field edits call Update,
 * which refreshes the checklist, the hours preview and the balance estimate. Employee and date
 * changes go through QueueImpact, which clears the last shift result and restarts a short timer
 * whose tick runs LoadImpact off the UI thread. A generation counter, shared with the Closed
 * handler, drops any lookup that finishes after a newer change or after the window closes. Submit
 * needs an empty checklist and a loaded shift table, then sets Direct and ImpactKey and closes
 * with a true DialogResult so the caller can read the public properties.
 */
using System.Data; using System.Globalization; using System.Windows; using System.Windows.Controls; using System.Windows.Media; using BelvoRix;
namespace TALRENO.Workforce.Wpf;
public sealed partial class LeaveForm : ModernDialog
{
    readonly UserSession session; readonly DataRow[] balances; readonly bool team;
    /// <summary>
    /// Debounces schedule lookups: each QueueImpact restarts it, so a burst of date edits leads to
    /// a single lookup 250 ms after the last edit.
    /// </summary>
    readonly System.Windows.Threading.DispatcherTimer timer=new() { Interval=TimeSpan.FromMilliseconds(250) };
    /// <summary>
    /// shifts stays null until the current employee and dates have been checked; generation
    /// identifies the newest lookup request.
    /// </summary>
    DataTable? shifts; int generation; bool closed;
    public long Employee=>Convert.ToInt64(((Choice)person.SelectedItem).Value);
    public string Pay=>(string)pay.SelectedItem;
    public string Reason=>(string)reason.SelectedItem;
    /// <summary>
    /// Reasons outside PaidReasons, which only the unpaid list offers, count as Personal when a
    /// balance row is matched.
    /// </summary>
    public string Category=>PaidReasons.Contains(Reason)?Reason:"Personal";
    public DateTime First=>start.SelectedDate!.Value.Date; public DateTime Last=>end.SelectedDate!.Value.Date;
    public decimal Hours=>decimal.Parse(hours.Text,CultureInfo.CurrentCulture); public string Note=>note.Text.Trim();
    public bool Direct { get; private set; } public string? ImpactKey { get; private set; }
    static readonly string[] PaidReasons={ "Vacation","Sick","Holiday","Personal","Comp","Corps","Bereavement" };
    public LeaveForm(Window owner,UserSession user,DataRow[] people,DataRow[] balanceRows,bool teamMode)
    {
        session=user; balances=balanceRows; team=teamMode; InitializeComponent(); Owner=owner;
        person.ItemsSource=people.Select(r=>new Choice($"{r["FullName"]} • {r["DSN"]}",Convert.ToInt64(r["Id"]))).ToArray();
        // Preselects the signed-in user's own record when it is in the list, otherwise the first
        // entry; an empty list leaves nothing selected, and Missing then reports it.
        person.SelectedItem=person.Items.Cast<Choice>().FirstOrDefault(c=>user.EmployeeId==Convert.ToInt64(c.Value));
        if(person.SelectedIndex<0&&person.Items.Count>0)person.SelectedIndex=0;
        pay.ItemsSource=new[]{"Paid","Unpaid"};pay.SelectedIndex=0;
        reason.ItemsSource=PaidReasons;reason.SelectedIndex=0;
        start.DisplayDateStart=end.DisplayDateStart=DateTime.Today;
        start.SelectedDate=end.SelectedDate=DateTime.Today;
        // Tags are read as invariant integers but written in the current culture, so Hours and the
        // TryParse checks can read them back.
        foreach(var b in presets.Children.OfType<Button>())b.Click+=(_,_)=>hours.Text=Convert.ToInt32(b.Tag,CultureInfo.InvariantCulture).ToString(CultureInfo.CurrentCulture);
        // Unpaid adds extra reasons; resetting to the first item keeps a reason selected whenever
        // the list is swapped.
        refresh.Click+=(_,_)=>QueueImpact(); pay.SelectionChanged+=(_,_)=>{reason.ItemsSource=Pay=="Unpaid"?PaidReasons.Concat(new[]{ "Jury duty","Personal medical emergency","Family medical emergency","Other" }).ToArray():PaidReasons;reason.SelectedIndex=0;Update();};
        reason.SelectionChanged+=(_,_)=>Update();hours.TextChanged+=(_,_)=>Update();note.TextChanged+=(_,_)=>Update();approve.Checked+=(_,_)=>Update();approve.Unchecked+=(_,_)=>Update();
        person.SelectionChanged+=(_,_)=>{SetDirect();QueueImpact();};
        // Moves the last day forward when the first day passes it; that change fires end's own
        // handler, which queues the lookup again.
        start.SelectedDateChanged+=(_,_)=>{if(start.SelectedDate is DateTime first&&end.SelectedDate is DateTime last&&last<first)end.SelectedDate=first;QueueImpact();};
        end.SelectedDateChanged+=(_,_)=>QueueImpact();
        timer.Tick+=async(_,_)=>{timer.Stop();await LoadImpact();};
        // Bumping generation on close makes any lookup still running drop its result.
        Closed+=(_,_)=>{closed=true;generation++;timer.Stop();};
        send.Click+=(_,_)=>Submit();
        SetDirect();QueueImpact();
    }
    /// <summary>
    /// Because the limit is a 90-day difference, up to 91 calendar days are allowed, counting both
    /// ends: a last day 90 days after the first passes, and 91 days after fails.
    /// </summary>
    bool DateValid(){return person.SelectedItem is Choice&&start.SelectedDate!=null&&end.SelectedDate!=null&&First>=DateTime.Today&&Last>=First&&(Last-First).Days<=90;}
    List<string> Missing()
    {
        var result=new List<string>();
        if(person.SelectedItem is not Choice)result.Add("Select an employee.");
        if(pay.SelectedItem is not string)result.Add("Select paid or unpaid leave.");
        if(reason.SelectedItem is not string)result.Add("Select a leave category.");
        if(start.SelectedDate==null)result.Add("Enter a valid first day.");else if(First<DateTime.Today)result.Add("First day cannot be before today.");
        if(end.SelectedDate==null)result.Add("Enter a valid last day.");else if(start.SelectedDate!=null&&Last<First)result.Add("Last day must be on or after first day.");
        else if(start.SelectedDate!=null&&(Last-First).Days>90)result.Add("Select no more than 91 calendar days.");
        if(!decimal.TryParse(hours.Text,NumberStyles.Number,CultureInfo.CurrentCulture,out var h)||h<=0||h>24)result.Add("Enter hours greater than zero and no more than 24 per day.");
        if(Note.Length==0)result.Add("Enter the reason or explanation.");
        return result;
    }
    void SetDirect()
    {
        approve.IsChecked=false;
        approve.Visibility=team&&person.SelectedItem is Choice&&WorkforceStore.CanEnterApprovedLeave(session,Employee)?Visibility.Visible:Visibility.Collapsed;
    }
    void QueueImpact()
    {
        // Clearing shifts keeps Submit from using a result computed for an earlier employee or
        // earlier dates.
        generation++;shifts=null;timer.Stop();
        impact.Text=DateValid()?"Checking scheduled shifts…":"Select valid employee and dates to see scheduled shifts.";
        if(DateValid())timer.Start();Update();
    }
    async Task LoadImpact()
    {
        if(!DateValid()||closed)return;
        // Takes the stamp and inputs on the UI thread, because the background call must not read
        // controls and later edits must not leak into this request.
        int stamp=generation;long id=Employee;var a=First;var z=Last;
        // On failure shifts stays null, so submitting stays blocked until Check schedule succeeds;
        // finally refreshes the checklist only if this lookup is still the newest.
        try
        {
            var next=await Task.Run(()=>WorkforceStore.LeaveImpact(session,id,a,z));
            if(closed||stamp!=generation)return;
            // Counts distinct shift Ids, so several rows for one assignment count once.
            shifts=next;var rows=next.Rows.Cast<DataRow>().ToArray();int count=rows.Select(r=>Convert.ToInt64(r["Id"])).Distinct().Count();
            impact.Text=count==0?"No overlapping scheduled shifts found.":$"{count} scheduled shift(s) affected.\n\n{string.Join("\n\n",rows.Select(LeaveReviewDialog.Describe))}\n\nPending requests keep the shift. Approval removes the entire assignment, including any overnight portion outside these dates. Check coverage.";
        }
        catch(Exception ex){ if(!closed&&stamp==generation)impact.Text="Unable to check schedule: "+ex.Message+"\nUse Check schedule again.";return;}
        finally{ if(!closed&&stamp==generation)Update();}
    }
    void Update()
    {
        var problems=Missing();
        validation.Text=problems.Count>0?"To complete this request:\n• "+string.Join("\n• ",problems):shifts==null?"Wait for the schedule check or select Check schedule again.":"Ready for review.";
        validation.Foreground=(Brush)FindResource(problems.Count==0&&shifts!=null?"Good":"Warning");
        send.Content=approve.IsChecked==true?"Review & approve now":"Submit for approval";
        // Uses TryParse instead of Hours, which would throw on text that is not a number.
        if(DateValid()&&decimal.TryParse(hours.Text,NumberStyles.Number,CultureInfo.CurrentCulture,out var h4)&&h4>0&&h4<=24&&pay.SelectedItem is string p&&reason.SelectedItem is string r)
        {
            // Both ends count: a first and last day two days apart at 8 h gives 3 days and 24
            // hours.
            int days=(Last-First).Days+1;decimal total=days*h4;preview.Text=$"{total:0.##} hours • {days} day(s)";
            // The balance appears only for the signed-in user's own request, since the lookup
            // matches balances on category alone.
            var row=session.EmployeeId==Employee?balances.FirstOrDefault(SameCategory):null;
            // With 40 h available and 24 h requested the estimate reads 16 h; a larger request
            // shows a negative figure.
            balance.Text=Pay=="Unpaid"?"Unpaid • no paid leave balance deduction":row==null?"Balance not available in this view.":$"Available today: {Convert.ToDecimal(row["Available"]):0.##} h\nEstimated remaining: {Convert.ToDecimal(row["Available"])-total:0.##} h";
        }
        else{ preview.Text="Complete request details";balance.Text="";}
    }
    void Submit()
    {
        // A finished schedule check is required in addition to the field checks, because ImpactKey
        // and the affected count come from shifts.
        var problems=Missing();if(shifts==null)problems.Add("Complete the schedule check.");
        if(problems.Count>0){ModernPrompt.Show(this,string.Join("\n",problems),"Complete time-off request");return;}
        try
        {
            // Checks the permission again at submit time instead of relying on the checkbox having
            // been visible.
            Direct=approve.IsChecked==true&&team&&WorkforceStore.CanEnterApprovedLeave(session,Employee);
            // ImpactKey is only produced for direct entries and comes from the same shift table
            // the user has just seen.
            ImpactKey=Direct?WorkforceStore.LeaveImpactKey(shifts!):null;
            int affected=shifts!.Rows.Cast<DataRow>().Select(r=>Convert.ToInt64(r["Id"])).Distinct().Count();
            string message=Direct
                ? $"Approve {preview.Text}? {affected} overlapping assignment(s) will be removed in full. Review coverage and leave balance before confirming."
                : $"Submit {preview.Text} for review? Your schedule will remain unchanged until approved.";
            // No is the default answer; only Yes closes the dialog with a true result.
            if(ModernPrompt.Show(this,message,"Confirm time off",MessageBoxButton.YesNo,MessageBoxImage.Question,MessageBoxResult.No)==MessageBoxResult.Yes)DialogResult=true;
        }
        catch(Exception ex){ModernPrompt.Show(this,ex.Message,"Leave request");}
    }
    bool SameCategory(DataRow r)=>Convert.ToString(r["Category"])==Category;
}
