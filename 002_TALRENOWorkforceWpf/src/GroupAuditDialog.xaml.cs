/*
 * Turns each row of the supplied table into an editable audit entry, shows the entries in a grid
 * where each item gets a Verified or Discrepancy result and findings, and closes with a true
 * result only when every entry passes validation. On save, pending cell and row edits are
 * committed first so the last typing reaches the entries. The first failing entry is named and
 * scrolled into view. On success, notes are trimmed in place and the caller reads Entries.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
namespace TALRENO.Workforce.Wpf;
public sealed class GroupAuditEntry { public long Id { get; init; } public int Revision { get; init; } public string Tag { get; init; } = ""; public string Serial { get; init; } = ""; public string Custody { get; init; } = ""; public string Status { get; init; } = ""; public string Condition { get; init; } = ""; public string Due { get; init; } = ""; public string Result { get; set; } = ""; public string Notes { get; set; } = ""; }
public sealed partial class GroupAuditDialog : ModernDialog
{
 public GroupAuditEntry[] Entries { get; }
 public GroupAuditDialog(Window owner, string name, string division, System.Data.DataTable data){ InitializeComponent(); Owner=owner; Entries=[.. data.Rows.Cast<System.Data.DataRow>().Select(r=>new GroupAuditEntry{Id=Convert.ToInt64(r["Id"]),Revision=Convert.ToInt32(r["Revision"]),Tag=Convert.ToString(r["AssetTag"])??"",Serial=Convert.ToString(r["SerialNumber"])??"",Custody=Convert.ToString(r["AssignedTo"])??"",Status=Convert.ToString(r["Status"])??"",Condition=Convert.ToString(r["Condition"])??"",Due=Convert.ToString(r["AuditDue"])??""})];
 // Save starts disabled for an empty table, and the due date shown is always today plus 90 days
 // rather than a value from the data.
 headingName.Text=$"{name} • {division}"; headingCount.Text=$"{Entries.Length} audit-required items • next verified due date: {DateTime.Today.AddDays(90):MMM d, yyyy}"; grid.ItemsSource=Entries; save.IsEnabled=Entries.Length>0; resultColumn.ItemsSource=new[]{"Verified","Discrepancy"};
 save.Click += (_,_) => {
  // If either commit is refused, the click does nothing, so unfinished edits are never validated
  // or saved.
  if(!grid.CommitEdit(DataGridEditingUnit.Cell,true)||!grid.CommitEdit(DataGridEditingUnit.Row,true))return;
  // Notes are measured after trimming: whitespace-only findings fail, and a 1005-character note
  // with ten surrounding spaces (995 after trimming) passes. An item with Status "Missing" fails
  // when marked Verified, whatever its notes.
  var missing=Entries.FirstOrDefault(x=>!((x.Result is "Verified" or "Discrepancy") && !string.IsNullOrWhiteSpace(x.Notes) && x.Notes.Trim().Length<=1000 && !(x.Status=="Missing" && x.Result=="Verified")));
  if(missing!=null){feedback.Text=$"Review {missing.Tag}: select a valid result and add 1–1000 characters of findings. Missing items cannot be verified.";grid.ScrollIntoView(missing);return;}
  foreach(var x in Entries)x.Notes=x.Notes.Trim(); DialogResult=true; };
}
}
