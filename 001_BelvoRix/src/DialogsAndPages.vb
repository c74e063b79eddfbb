''' <summary>
''' Base for record list pages. A derived page passes its data to Bind, adds toolbar buttons with
''' AddAction and row menu items with InstallRowActions, and reads the chosen row with SelectedId.
''' The search box, the count label and the grid all work from the one table held in sourceData.
''' </summary>
Public MustInherit Class GridPage : Inherits UserControl
    Protected ReadOnly Session As UserSession
    Protected ReadOnly Actions As FlowLayoutPanel
    Protected ReadOnly Grid As DataGridView
    Protected ReadOnly Filters As FlowLayoutPanel
    Private ReadOnly recordSearch As TextBox
    Private ReadOnly recordCount As Label
    ''' <summary>
    ''' The full, unfiltered table from the last Bind call. It stays Nothing until the first Bind,
    ''' and FilterRecords does nothing while it is Nothing.
    ''' </summary>
    Private sourceData As DataTable
    Protected Sub New(s As UserSession, title As String, description As String)
        Session = s
        BackColor = UiKit.Background
        Dim heading = UiKit.FullHeading(title, description)
        Actions = UiKit.Toolbar(DockStyle.Bottom)
        Actions.Controls.Add(UiKit.Label("RECORD ACTIONS", 9S, True, UiKit.Muted))
        Grid = UiKit.Table()
        Grid.AutoGenerateColumns = True
        Grid.ReadOnly = True
        Grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Filters = UiKit.Toolbar(DockStyle.Top)
        recordSearch = UiKit.Input("Search records...", 270)
        recordCount = UiKit.Label("", 9S, True, UiKit.Muted)
        Dim export = UiKit.Button("Export visible records", False, 175)
        ' Errors from the export go to ErrorBox, so a failed export leaves the page open and
        ' usable.
        AddHandler export.Click, Sub()
                                     Try
                                         UiKit.ExportVisibleTable(Grid, "Records")
                                     Catch ex As Exception
                                         UiKit.ErrorBox(ex)
                                     End Try
                                 End Sub
        Filters.Controls.AddRange({UiKit.Label("FILTER RECORDS", 9S, True, UiKit.Muted), recordSearch, recordCount, export})
        ' Each keystroke in the search box rebuilds the grid from sourceData, so the count and the
        ' filter always match the current text.
        AddHandler recordSearch.TextChanged, Sub() FilterRecords()
        ' WinForms lays out docked controls starting from the last one added. The heading and the
        ' two toolbars therefore take their edges first, and the table card, added first, is laid
        ' out last.
        Controls.Add(UiKit.TableCard(Grid))
        Controls.Add(Filters)
        Controls.Add(Actions)
        Controls.Add(heading)
    End Sub
    ''' <summary>
    ''' Adds a button to the bottom toolbar. Any exception from its action is shown in ErrorBox, so
    ''' a derived page can throw, for example SelectedId's "Select a row first.", to report a
    ''' problem to the user.
    ''' </summary>
    Protected Function AddAction(caption As String, action As Action, Optional accent As Boolean = True,
                                 Optional width As Integer = 150) As Button
        Dim b = UiKit.Button(caption, accent, width)
        Actions.Controls.Add(b)
        ' The button's Tag holds the same delegate it runs on click.
        b.Tag = action
        AddHandler b.Click, Sub()
                                Try
                                    action()
                                Catch ex As Exception
                                    UiKit.ErrorBox(ex)
                                End Try
                            End Sub
        Return b
    End Function
    ''' <summary>
    ''' Installs a right-click menu with one item per key/value pair, plus double-click to open a
    ''' row. Every action runs through guardedOpen, so its exceptions are shown instead of being
    ''' raised to the caller.
    ''' </summary>
    Protected Sub InstallRowActions(openAction As Action, actions As IEnumerable(Of KeyValuePair(Of String, Action)))
        Dim menu As New ContextMenuStrip()
        Dim guardedOpen As Action(Of Action) = Sub(operation)
                                                   Try
                                                       operation()
                                                   Catch ex As Exception
                                                       UiKit.ErrorBox(ex)
                                                   End Try
                                               End Sub
        For Each item In actions
            ' The local copy ties each menu item to its own action.
            Dim operation = item.Value
            menu.Items.Add(item.Key, Nothing, Sub() guardedOpen(operation))
        Next
        Grid.ContextMenuStrip = menu
        ' A right-click on a data cell first makes that cell current. The menu then acts on the
        ' row under the pointer, not on the row that was selected before.
        AddHandler Grid.CellMouseDown, Sub(sender, args)
                                           If args.Button = MouseButtons.Right AndAlso args.RowIndex >= 0 AndAlso args.ColumnIndex >= 0 Then
                                               Grid.CurrentCell = Grid.Rows(args.RowIndex).Cells(args.ColumnIndex)
                                           End If
                                       End Sub
        ' The menu does not open when no row is current, for example on an empty grid.
        AddHandler menu.Opening, Sub(sender, args) args.Cancel = Grid.CurrentRow Is Nothing
        AddHandler Grid.CellDoubleClick, Sub(sender, args)
                                             ' Header double-clicks report RowIndex -1 and are
                                             ' ignored.
                                             If args.RowIndex >= 0 Then guardedOpen(openAction)
                                         End Sub
        ' The menu is not in the page's Controls collection, so it is disposed here together with
        ' the page.
        AddHandler Disposed, Sub() menu.Dispose()
    End Sub
    ''' <summary>
    ''' Reads the chosen row's key column as Long. With no current row it throws ArgumentException,
    ''' which the guarded handlers show as a message.
    ''' </summary>
    Protected Function SelectedId(Optional columnName As String = "Id") As Long
        If Grid.CurrentRow Is Nothing Then Throw New ArgumentException("Select a row first.")
        Return Convert.ToInt64(Grid.CurrentRow.Cells(columnName).Value, Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Replaces the source table and applies the current search text at once, so a reload keeps the
    ''' user's filter.
    ''' </summary>
    Protected Sub Bind(data As DataTable)
        sourceData = data
        FilterRecords()
    End Sub
    Protected Sub ClearRecordSearch()
        recordSearch.Clear()
    End Sub
    ''' <summary>
    ''' Shows only the rows where some column's text contains the search text, ignoring case. A
    ''' blank search shows every row. For example, "ann" matches a row holding "Joanne".
    ''' </summary>
    Private Sub FilterRecords()
        If sourceData Is Nothing Then Return
        Dim search = recordSearch.Text.Trim()
        ' Clone copies only the columns. ImportRow then adds the matching rows, so sourceData
        ' itself is never filtered.
        Dim filtered = sourceData.Clone()
        For Each row As DataRow In sourceData.Rows
            If search <> "" AndAlso Not row.ItemArray.Any(Function(v) Convert.ToString(v, Globalization.CultureInfo.CurrentCulture).IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0) Then Continue For
            filtered.ImportRow(row)
        Next
        ' The current row's Id is saved before the DataSource is replaced, because rebinding
        ' resets the current cell.
        Dim selectedIdValue As Object = Nothing
        If Grid.CurrentRow IsNot Nothing AndAlso Grid.Columns.Contains("Id") Then selectedIdValue = Grid.CurrentRow.Cells("Id").Value
        Grid.DataSource = filtered
        ' If the saved Id is still visible after filtering, selection returns to that row's first
        ' visible cell. Otherwise the grid keeps whatever selection the rebinding produced.
        If selectedIdValue IsNot Nothing AndAlso Grid.Columns.Contains("Id") Then
            For Each gridRow As DataGridViewRow In Grid.Rows
                If Object.Equals(gridRow.Cells("Id").Value, selectedIdValue) Then
                    Dim firstVisibleCell = gridRow.Cells.Cast(Of DataGridViewCell)().FirstOrDefault(Function(c) c.Visible)
                    If firstVisibleCell IsNot Nothing Then Grid.CurrentCell = firstVisibleCell
                    Exit For
                End If
            Next
        End If
        UiKit.FitTableColumns(Grid)
        ' Example: 3 matches out of 10 loaded rows reads "3 of 10 records".
        recordCount.Text = $"{filtered.Rows.Count} of {sourceData.Rows.Count} records"
    End Sub
End Class

''' <summary>
''' Modal edit form. Each field method adds a caption and an input under the last one and returns
''' the control, so the caller reads values from it inside the Submit action.
''' </summary>
Public NotInheritable Class EditorDialog : Inherits WorkforceForm
    Private ReadOnly body As Panel
    ''' <summary>
    ''' The y position for the next field. It starts just below the 72-pixel header, and each field
    ''' method moves it down by the height that field takes.
    ''' </summary>
    Private nextTop As Integer = 78
    Public Sub New(title As String)
        Text = title
        Size = New Size(560, 675)
        StartPosition = FormStartPosition.CenterParent
        BackColor = UiKit.Background
        Font = UiKit.F(10S)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        body = New Panel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.FromArgb(248, 245, 252)
        }
        Dim headingLabel = UiKit.Label(title, 16S, True, Color.White)
        headingLabel.AutoSize = False : headingLabel.AutoEllipsis = True
        headingLabel.Location = New Point(23, 18) : headingLabel.Size = New Size(475, 32)
        Dim hint = UiKit.Label("Complete the fields below, then save your changes.", 9S, False, Color.White)
        hint.Location = New Point(23, 51)
        Dim header = New Panel With {
            .Location = Point.Empty,
            .Size = New Size(530, 72),
            .BackColor = UiKit.Dark,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        header.Controls.AddRange({headingLabel, hint})
        body.Controls.Add(header)
        ' The body is added before the footer, so the bottom-docked footer is laid out first and
        ' the filling body stops above it.
        Controls.Add(body)
        Dim footer = New Panel With {.Height = 62, .Dock = DockStyle.Bottom, .BackColor = Color.White}
        Dim cancel = UiKit.Button("Cancel", False, 100)
        cancel.Location = New Point(305, 12)
        ' Setting DialogResult closes a dialog shown with ShowDialog and reports Cancel.
        AddHandler cancel.Click, Sub() DialogResult = DialogResult.Cancel
        footer.Controls.Add(cancel)
        Controls.Add(footer)
    End Sub
    ''' <summary>
    ''' A caption takes 27 pixels, so its input starts just below it. For example, the first caption
    ''' is at 78 and its text box at 105.
    ''' </summary>
    Private Sub AddFieldCaption(text As String)
        Dim caption = UiKit.FieldLabel(text, nextTop)
        caption.Location = New Point(23, nextTop)
        body.Controls.Add(caption)
        nextTop += 27
    End Sub
    Public Function TextField(caption As String, Optional current As String = "") As TextBox
        AddFieldCaption(caption)
        Dim c = UiKit.Input("", 473)
        c.Location = New Point(25, nextTop) : c.Text = current
        body.Controls.Add(c)
        ' A single-line field takes 50 pixels, so the next caption starts at 155 in the example
        ' above.
        nextTop += 50
        Return c
    End Function
    Public Function MultilineField(caption As String, Optional current As String = "", Optional limit As Integer = 4000) As TextBox
        AddFieldCaption(caption)
        Dim c = UiKit.Input("", 473)
        ' The box is 105 pixels tall, and 120 pixels are reserved for it below its caption.
        ' MaxLength caps typed or pasted text at limit characters.
        c.Multiline = True : c.Height = 105 : c.ScrollBars = ScrollBars.Vertical : c.MaxLength = limit
        c.Location = New Point(25, nextTop) : c.Text = current
        body.Controls.Add(c)
        nextTop += 120
        Return c
    End Function
    ''' <summary>
    ''' Built on TextField, so it has the same caption, width and spacing.
    ''' </summary>
    Public Function PasswordField(caption As String) As TextBox
        Dim c = TextField(caption)
        c.UseSystemPasswordChar = True
        Return c
    End Function
    Public Function DateField(caption As String, Optional dateValue As Date = Nothing) As DateTimePicker
        AddFieldCaption(caption)
        Dim c As New WorkforceDatePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy", .Width = 473,
                              .Location = New Point(25, nextTop), .Value = If(dateValue = Nothing, Date.Today, dateValue)}
        body.Controls.Add(c)
        nextTop += 50
        Return c
    End Function
    Public Function NumberField(caption As String, Optional value As Decimal = 0D, Optional allowNegative As Boolean = False) As NumericUpDown
        AddFieldCaption(caption)
        Dim c As New NumericUpDown With {
            .DecimalPlaces = 2, .Maximum = 10000000D, .Minimum = If(allowNegative, -10000000D, 0D),
            .Width = 473, .Location = New Point(25, nextTop), .Value = value, .Increment = 0.25D}
        body.Controls.Add(c)
        nextTop += 50
        Return c
    End Function
    ''' <summary>
    ''' Has no separate caption, because the check box shows its own text, so it takes only 40
    ''' pixels.
    ''' </summary>
    Public Function CheckField(caption As String, Optional checked As Boolean = False) As CheckBox
        Dim c As New CheckBox With {.Text = caption, .Checked = checked, .Location = New Point(25, nextTop), .Width = 460,
                                    .Height = 33, .Font = UiKit.F(10S)}
        body.Controls.Add(c)
        nextTop += 40
        Return c
    End Function
    Public Function ChoiceField(caption As String, options As IEnumerable(Of String), Optional selected As String = "") As ComboBox
        AddFieldCaption(caption)
        Dim c = UiKit.Combo(473)
        c.Location = New Point(25, nextTop)
        c.Items.AddRange(options.Cast(Of Object)().ToArray())
        ' The wanted option is selected only if it is in the list. Otherwise the first option is
        ' selected, and an empty list leaves nothing selected.
        If selected <> "" AndAlso c.Items.Contains(selected) Then
            c.SelectedItem = selected
        ElseIf c.Items.Count > 0 Then
            c.SelectedIndex = 0
        End If
        body.Controls.Add(c)
        nextTop += 50
        Return c
    End Function
    ''' <summary>
    ''' Builds an Id and FullName table for the combo box. With allowNone, a first row with Id 0
    ''' stands for no employee.
    ''' </summary>
    Public Function EmployeeField(caption As String, employees As DataTable, Optional selected As Long? = Nothing,
                                  Optional allowNone As Boolean = True) As ComboBox
        AddFieldCaption(caption)
        Dim c = UiKit.Combo(473)
        c.Location = New Point(25, nextTop)
        Dim data As New DataTable()
        data.Columns.Add("Id", GetType(Long))
        data.Columns.Add("FullName", GetType(String))
        If allowNone Then data.Rows.Add(0L, "(None / Unassigned)")
        For Each row As DataRow In employees.Rows
            ' Uses FullName when the source has that column. Otherwise it joins FirstName and
            ' LastName with a space.
            Dim nameText = If(employees.Columns.Contains("FullName"),
                              Convert.ToString(row("FullName"), Globalization.CultureInfo.InvariantCulture),
                              Convert.ToString(row("FirstName"), Globalization.CultureInfo.InvariantCulture) & " " &
                              Convert.ToString(row("LastName"), Globalization.CultureInfo.InvariantCulture))
            data.Rows.Add(Convert.ToInt64(row("Id"), Globalization.CultureInfo.InvariantCulture), nameText)
        Next
        c.DisplayMember = "FullName" : c.ValueMember = "Id" : c.DataSource = data
        ' SelectedValue is set after DataSource, because the value can only be matched once the
        ' rows are bound.
        If selected.HasValue Then c.SelectedValue = selected.Value
        body.Controls.Add(c)
        nextTop += 50
        Return c
    End Function
    ''' <summary>
    ''' Adds the default save button to the footer made in the constructor. If the action throws,
    ''' the error is shown and the dialog stays open with its inputs kept. DialogResult becomes OK
    ''' only after the action succeeds.
    ''' </summary>
    Public Sub Submit(action As Action, Optional caption As String = "Save")
        Dim footer = Controls.OfType(Of Panel)().First(Function(p) p.Dock = DockStyle.Bottom)
        Dim save = UiKit.Button(caption, True, 138)
        save.Location = New Point(145, 12)
        AddHandler save.Click, Sub()
                                   Try
                                       action()
                                       DialogResult = DialogResult.OK
                                   Catch ex As Exception
                                       UiKit.ErrorBox(ex)
                                   End Try
                               End Sub
        footer.Controls.Add(save)
        ' Pressing Enter in the dialog clicks this button.
        AcceptButton = save
    End Sub
End Class
