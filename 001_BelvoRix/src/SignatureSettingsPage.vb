Imports System.Windows.Forms

Public NotInheritable Class SignatureSettingsPage
    Inherits UserControl

Public Sub New(s As UserSession)
' Any session whose Role is not Administrator cannot build the page, because the constructor
' throws before creating any control.
If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException()
Dock = DockStyle.Fill
BackColor = UiKit.Background
Dim body = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(14)}
body.Controls.Add(UiKit.Label("Electronic signature rules", 15, True))
body.Controls.Add(UiKit.Label("A rule filters actual recorded signers. It never signs for somebody else. Blank images remain blank.", 10, False, UiKit.Muted))
Dim current = SignatureStore.Rules(s)
' The choices are Actual signer, Blank, one Role entry per role name, and one Account entry per
' account, shaped like "Account: 12 | name".
Dim targets As New List(Of String) From {"Actual signer", "Blank"}
targets.AddRange(RolePolicies.RoleNames.Select(Function(r) "Role: " & r))
For Each row As DataRow In StoreAuth.AllAccounts(s).Rows
targets.Add("Account: " & CLng(row("Id")).ToString() & " | " & CStr(row("Username")))
Next
Dim rowsForRules As New Dictionary(Of String, ComboBox)(StringComparer.Ordinal)
For Each key In SignatureStore.Lines
body.Controls.Add(UiKit.Label(key.Replace(".", " / "), 10, True))
Dim combo = UiKit.Combo(450)
Dim items = New List(Of String)(targets)
' A saved rule that is not among the targets is added to this box alone, so it stays selected and
' saves unchanged.
If Not items.Contains(current(key)) Then items.Add(current(key))
combo.Items.AddRange(items.ToArray())
combo.SelectedItem = current(key)
rowsForRules.Add(key, combo)
body.Controls.Add(combo)
Next
Dim bar = UiKit.Toolbar(DockStyle.Bottom)
Dim save = UiKit.Button("Save signature rules", True, 185)
Dim reset = UiKit.Button("Reset all rules", False, 145)
AddHandler reset.Click, Sub()
' Reset only changes the boxes, and nothing is stored until Save is clicked.
For Each ruleBox In rowsForRules.Values
ruleBox.SelectedItem = "Actual signer"
Next
End Sub
AddHandler save.Click, Sub()
Try
' Builds one entry per signature line, mapping each ordinal key to its box's selected text.
SignatureStore.SaveRules(s, rowsForRules.ToDictionary(Function(pair) pair.Key, Function(pair) CStr(pair.Value.SelectedItem), StringComparer.Ordinal))
UiKit.Notify("Signature rules saved.")
Catch ex As Exception
UiKit.ErrorBox(ex)
End Try
End Sub
bar.Controls.AddRange(New Control() {save, reset})
' The bar is added last so docking places it at the bottom first, and the filled body then takes
' the space above it.
Controls.Add(body)
Controls.Add(bar)
End Sub
End Class
