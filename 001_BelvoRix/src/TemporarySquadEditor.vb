''' <summary>
''' Shows a modal editor for one employee's temporary squad in a chosen pay period, and saves it as
''' a draft through TemporarySquads.Save. Open checks edit rights and that the employee is in the
''' session's visible list. It builds sorted period labels and squad options, then wires a load
''' routine that refills the squad, published placement and reason whenever the period changes. The
''' sentinel choice stands for clearing the temporary assignment and is stored as an empty squad.
''' </summary>
Friend NotInheritable Class TemporarySquadEditor
    Private Sub New()
    End Sub
    Public Shared Function Open(owner As IWin32Window, s As UserSession, emp As Long, day As Date) As Boolean
        If Not TemporarySquads.CanEdit(s) Then Throw New UnauthorizedAccessException
        Dim permanent = WorkforceStore.VisibleEmployees(s, "", False)
        Dim row = permanent.AsEnumerable.FirstOrDefault(Function(r) CLng(r("Id")) = emp)
        ' An employee outside the session's visible list is refused like a missing permission,
        ' before any dialog is built.
        If row Is Nothing Then Throw New UnauthorizedAccessException("Employee is not available within your scope.")
        Dim period = StoreTime.PeriodForDate(day)
        ' Sorting by the ISO StartDate text orders periods by date; the labels and selectedStart
        ' index this same array, so combo positions map straight to rows.
        Dim periods = period.Table.AsEnumerable.OrderBy(Function(r) CStr(r("StartDate"))).ToArray
        Dim periodLabels = periods.Select(Function(r) Date.ParseExact(CStr(r("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture).ToString("MM-dd-yyyy") & " – " & Date.ParseExact(CStr(r("EndDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture).ToString("MM-dd-yyyy")).ToArray
        Dim committed = SquadLabels.GroupFor(row)
        ' The sentinel stays first; the permanent squad and Unassigned are dropped, and names
        ' differing only in case collapse to one.
        Dim squadOptions = New String() {"(Use permanent squad / remove temporary assignment)"}.Concat(SquadLabels.Options(permanent)).Where(Function(v) Not String.Equals(v, committed, StringComparison.OrdinalIgnoreCase) AndAlso v <> "Unassigned").Distinct(StringComparer.OrdinalIgnoreCase).ToArray
        Using d As New EditorDialog("Temporary squad — " & CStr(row("FullName")))
            d.TextField("Permanent squad (will not change)", committed).ReadOnly = True
            Dim periodBox = d.ChoiceField("Temporary placement pay period", periodLabels, periodLabels(Array.FindIndex(periods, Function(r) CLng(r("Id")) = CLng(period("Id")))))
            Dim squadBox = d.ChoiceField("Temporary squad (select or type)", squadOptions, "(Use permanent squad / remove temporary assignment)") : squadBox.DropDownStyle = ComboBoxStyle.DropDown : squadBox.MaxLength = 100
            Dim published = d.TextField("Published placement (changes only on Publish)", committed) : published.ReadOnly = True
            Dim reason = d.MultilineField("Required reason / assignment notes", "", 500)
            Dim selectedStart = Function() Date.ParseExact(CStr(periods(periodBox.SelectedIndex)("StartDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            Dim load = Sub()
                           Dim rows = TemporarySquads.Rows(s, selectedStart())
                           Dim existing = rows.AsEnumerable.FirstOrDefault(Function(r) CLng(r("EmployeeId")) = emp)
                           squadBox.Text = If(existing Is Nothing OrElse CStr(existing("DraftSquad")) = "", "(Use permanent squad / remove temporary assignment)", CStr(existing("DraftSquad")))
                           published.Text = TemporarySquads.Effective(row, rows, True)
                           reason.Text = If(existing Is Nothing, "", CStr(existing("Reason")))
                       End Sub
            ' Only a user's choice raises SelectionChangeCommitted, so the explicit load below is
            ' still needed to fill the fields for the initial period.
            AddHandler periodBox.SelectionChangeCommitted, Sub() load()
            load()
            d.Submit(Sub() TemporarySquads.Save(s, emp, selectedStart(), If(squadBox.Text = "(Use permanent squad / remove temporary assignment)", "", squadBox.Text), reason.Text), "Save draft")
            ' True only when the dialog closes with OK, that is, after the draft was submitted.
            Return d.ShowDialog(owner) = DialogResult.OK
        End Using
    End Function
End Class
