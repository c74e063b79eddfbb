Partial Friend NotInheritable Class BenefitCreditDialog
    Inherits WorkforceForm

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Builds one row per category from today's balances for the employee. It then wires every
    ''' handler so the projected totals, the grand total and the apply button's enabled state follow
    ''' the inputs.
    ''' </summary>
    Public Sub New(session As UserSession, employeeId As Long, employeeName As String)
        Me.New()
        employeeLabel.Text = employeeName
        dateBox.Value = Date.Today
        Dim inputs As New Dictionary(Of String, NumericUpDown)
        ' Balances are read as of today, not the chosen effective date, so "Available today" does
        ' not change when the date picker moves.
        Dim balances As DataTable = StoreHR.Balances(session, employeeId, Date.Today)
        Dim refreshTotal As Action = Sub()
                                         ' Sums every category's input. For example, 1.25 and 2.50
                                         ' show "3.75 h to credit".
                                         totalLabel.Text = $"{inputs.Values.Sum(Function(n) n.Value):0.00} h to credit"
                                     End Sub
        apply.Enabled = False
        Dim row As Integer = 1
        For Each r As DataRow In balances.Rows
            Dim category As String = CStr(r("Category"))
            Dim available As Decimal = CDec(r("Available"))
            ' Each amount is limited to 0–1000 hours in quarter-hour steps with two decimals.
            Dim input As New NumericUpDown With {.DecimalPlaces = 2, .Minimum = 0D, .Maximum = 1000D, .Increment = 0.25D, .Dock = DockStyle.Fill, .Margin = New Padding(6, 4, 8, 4)}
            ' The projected label starts equal to the available balance, because the input starts
            ' at zero.
            Dim projected As Label = UiKit.Label($"{available:0.00} h", 10, True, UiKit.Forest)
            creditGrid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            creditGrid.Controls.Add(UiKit.Label(category, 10, True), 0, row)
            creditGrid.Controls.Add(UiKit.Label($"{available:0.00} h", 10), 1, row)
            creditGrid.Controls.Add(input, 2, row)
            creditGrid.Controls.Add(projected, 3, row)
            ' Keyed by category name, so a duplicate category in the balances would make Add
            ' throw.
            inputs.Add(category, input)
            AddHandler input.ValueChanged, Sub()
                                               ' For example, 8.00 available plus a 2.25 input
                                               ' shows "10.25 h".
                                               projected.Text = $"{available + input.Value:0.00} h"
                                               refreshTotal()
                                               ' Apply needs at least one positive amount and a
                                               ' non-blank reason. The same test runs on reason
                                               ' edits, since either side can change it.
                                               apply.Enabled = inputs.Values.Any(Function(n) n.Value > 0D) AndAlso reason.Text.Trim() <> ""
                                           End Sub
            row += 1
        Next

        ' The note takes the row after the last category and spans all four columns. A zero
        ' maximum height lets it wrap within 620 pixels.
        Dim note As Label = UiKit.Label("*Illustration only: excludes other credits, usage and future adjustments. All values are hours.", 9, False, UiKit.Muted)
        note.MaximumSize = New Size(620, 0)
        creditGrid.Controls.Add(note, 0, row)
        creditGrid.SetColumnSpan(note, 4)

        Dim refreshDateMode As Action = Sub()
                                            ' Only the date part is compared, so any time on
                                            ' today's date still counts as immediate.
                                            Dim future As Boolean = dateBox.Value.Date > Date.Today
                                            apply.Text = If(future, "Schedule credits", "Add hours now")
                                            dateHint.Text = If(future, "Posts on or after the selected date", "Posts immediately with the selected effective date")
                                        End Sub
        AddHandler dateBox.ValueChanged, Sub() refreshDateMode()
        ' Runs once so the button text and hint match the initial date, which is today.
        refreshDateMode()
        refreshTotal()
        AddHandler reason.TextChanged, Sub() apply.Enabled = inputs.Values.Any(Function(n) n.Value > 0D) AndAlso reason.Text.Trim() <> ""
        AddHandler reset.Click, Sub()
                                    For Each input As NumericUpDown In inputs.Values
                                        ' Each reset raises ValueChanged, which refreshes the
                                        ' projections, the total and the apply button.
                                        input.Value = 0D
                                    Next
                                End Sub
        AddHandler cancel.Click, Sub() DialogResult = DialogResult.Cancel
        AddHandler apply.Click, Sub()
                                    Try
                                        ' Disabled while saving. Every exit path except success
                                        ' turns it back on.
                                        apply.Enabled = False
                                        ' Snapshots all categories, including those left at zero.
                                        Dim credits As Dictionary(Of String, Decimal) = inputs.ToDictionary(Function(k) k.Key, Function(k) k.Value.Value)
                                        If credits.Values.All(Function(n) n = 0D) OrElse reason.Text.Trim() = "" Then Throw New ArgumentException("Enter at least one credit amount and the authorization reason.")
                                        ' "No" is the default button, so pressing Enter does not
                                        ' confirm.
                                        If MessageBox.Show($"Credit {credits.Values.Sum():0.00} hours to {employeeName} effective {dateBox.Value:MM-dd-yyyy}?", "Confirm benefit credits", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                                            apply.Enabled = True
                                            Return
                                        End If
                                        StoreHR.CreditBenefits(session, employeeId, dateBox.Value.Date, credits, reason.Text)
                                        UiKit.Notify(If(dateBox.Value.Date > Date.Today, "Future benefit credits saved.", "Benefit hours added to the ledger."))
                                        DialogResult = DialogResult.OK
                                    Catch ex As Exception
                                        ' Validation failures thrown above also arrive here, so
                                        ' the user sees the message and can retry.
                                        UiKit.ErrorBox(ex)
                                        apply.Enabled = True
                                    End Try
                                End Sub
    End Sub

End Class
