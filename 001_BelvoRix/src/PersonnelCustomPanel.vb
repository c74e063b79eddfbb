Imports System.Text.Json

''' <summary>
''' Holds one employee's equipment register grid and builds a tab for each published custom form in
''' a host TabControl. All form tabs share the `answers` dictionary. `AttachTabs` must run before
''' `LoadData`, or no form tabs are built. Callers then read the results back as JSON through
''' `SerializeAnswers` and `SerializeGear`.
''' </summary>
Friend NotInheritable Class PersonnelCustomPanel
    Inherits Panel

    ''' <summary>
    ''' This order sets the grid's column order, the field order in the assignment dialog and the
    ''' JSON keys. `EditGear` copies values into cells by position, so that copy relies on the grid
    ''' columns following this same order.
    ''' </summary>
    Private Shared ReadOnly GearKeys() As String = {"Asset tag", "Equipment", "Category", "Serial number", "Issued date", "Condition", "Status", "Return date", "Notes"}

    Private ReadOnly session As UserSession
    Private ReadOnly emp As Long
    Private ReadOnly position As String
    Private ReadOnly gear As DataGridView
    Private ReadOnly createAction As Button
    Private ReadOnly addGear As Button
    Private ReadOnly updateGear As Button
    Private ReadOnly returnGear As Button
    Private tabs As TabControl
    Private ReadOnly generated As New List(Of TabPage)
    Private ReadOnly editActions As New List(Of Button)
    ''' <summary>
    ''' Maps each form field Id to its answer control across all generated tabs. `CaptureAnswers`
    ''' and `SetEditable` read it, and `BuildPublishedTabs` refills it. If the same Id appears in
    ''' two published forms, `Dictionary.Add` throws while the tabs are being built.
    ''' </summary>
    Private ReadOnly inputsById As New Dictionary(Of String, Control)(StringComparer.Ordinal)
    ''' <summary>
    ''' Ids of "AssetIssue" fields, whose controls stay enabled even when the panel is read-only.
    ''' </summary>
    Private ReadOnly assetFields As New HashSet(Of String)(StringComparer.Ordinal)
    Private definitions As New DataTable
    ''' <summary>
    ''' Field Id to answer text. It is loaded from JSON, overwritten by `CaptureAnswers` and by
    ''' asset snapshots, and serialized by `SerializeAnswers`.
    ''' </summary>
    Private answers As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Set only through `SetEditable`. It gates every edit path: the grid double-click, `EditGear`,
    ''' `RecordReturn`, `DesignForm`, `DeleteForm`, and required-field checks.
    ''' </summary>
    Private editable As Boolean

    Public Sub New(s As UserSession, employeeId As Long, employeePosition As String)
        session = s : emp = employeeId : position = employeePosition : Dock = DockStyle.Fill : BackColor = UiKit.Background : Padding = New Padding(10)
        gear = UiKit.Table() : gear.ReadOnly = True : gear.ClipboardCopyMode = DataGridViewClipboardCopyMode.Disable
        ' Equipment and Notes get 220-pixel columns, and every other key gets 125. Sorting is
        ' disabled, so rows keep their stored order.
        For Each key In GearKeys : gear.Columns.Add(New DataGridViewTextBoxColumn With {.Name = key, .HeaderText = key, .Width = If(key = "Equipment" OrElse key = "Notes", 220, 125), .SortMode = DataGridViewColumnSortMode.NotSortable}) : Next
        Dim gearBar = UiKit.Toolbar() : createAction = UiKit.Button("+ Create an additional form", True, 230) : addGear = UiKit.Button("+ Assign equipment", True, 175) : updateGear = UiKit.Button("Edit assignment", False, 145) : returnGear = UiKit.Button("Record return", False, 145) : Dim central = UiKit.Button("Central assets", True, 150) : gearBar.Controls.AddRange({createAction, central, addGear, updateGear, returnGear})
        AddHandler central.Click, Sub() Guard(AddressOf ShowCentralAssets)
        Dim note = UiKit.Label("Equipment register | Published custom forms appear as separate personnel tabs.", 10, False, UiKit.Muted) : note.Dock = DockStyle.Top : note.AutoSize = False : note.Height = 45
        ' Docking is laid out from the last-added control backwards, so the note claims the top
        ' edge before the table card takes the remaining space.
        Controls.Add(UiKit.TableCard(gear)) : Controls.Add(gearBar) : Controls.Add(note)
        AddHandler createAction.Click, Sub(sender As Object, e As EventArgs)
                                           Guard(Sub() DesignForm(Nothing))
                                       End Sub
        AddHandler addGear.Click, Sub(sender As Object, e As EventArgs)
                                      Guard(Sub() EditGear(False))
                                  End Sub
        AddHandler updateGear.Click, Sub(sender As Object, e As EventArgs)
                                         Guard(Sub() EditGear(True))
                                     End Sub
        AddHandler returnGear.Click, Sub(sender As Object, e As EventArgs)
                                         Guard(AddressOf RecordReturn)
                                     End Sub
        AddHandler gear.CellDoubleClick, Sub(sender As Object, e As DataGridViewCellEventArgs)
                                             ' `RowIndex` is -1 for the column header, so
                                             ' double-clicking the header opens nothing.
                                             If editable AndAlso e.RowIndex >= 0 Then Guard(Sub() EditGear(True))
                                         End Sub
    End Sub

    ''' <summary>
    ''' Must be called before `LoadData`, because `BuildPublishedTabs` returns immediately while
    ''' `tabs` is Nothing.
    ''' </summary>
    Public Sub AttachTabs(host As TabControl)
        tabs = host
    End Sub

    ''' <summary>
    ''' Every button handler runs through this method, so any exception, including validation
    ''' messages, is shown in an error box instead of escaping the event.
    ''' </summary>
    Private Sub Guard(action As Action)
        Try
            action()
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub
    Public Sub SetEditable(value As Boolean)
        ' Only administrators see the create button, and it is enabled only in edit mode.
        editable = value : createAction.Visible = session.Role = "Administrator" : createAction.Enabled = value
        addGear.Enabled = value : updateGear.Enabled = value : returnGear.Enabled = value
        For Each item In inputsById
            ' Asset fields stay enabled in read-only mode because clicking them, not typing, opens
            ' the asset picker.
            item.Value.Enabled = value OrElse assetFields.Contains(item.Key)
        Next
        For Each action In editActions
            ' Per-form Edit and Delete buttons need both edit mode and the Administrator role.
            action.Enabled = value AndAlso session.Role = "Administrator"
        Next
    End Sub
    Public Sub LoadData(customJson As String, gearJson As String, unlocked As Boolean)
        ' A null or blank string yields an empty dictionary, so later lookups never hit Nothing.
        answers = If(String.IsNullOrWhiteSpace(customJson), New Dictionary(Of String, String)(StringComparer.Ordinal), JsonSerializer.Deserialize(Of Dictionary(Of String, String))(customJson))
        ' When the record is locked, `definitions` becomes a DataTable with no columns. The
        ' rebuild then removes the old form tabs and creates none, and the grid stays empty.
        gear.Rows.Clear() : definitions = If(unlocked, PersonnelTemplates.List(session, emp), New DataTable)
        BuildPublishedTabs()
        If unlocked AndAlso gearJson <> "" Then
            For Each item In JsonSerializer.Deserialize(Of List(Of Dictionary(Of String, String)))(gearJson)
                ' A key missing from a stored item becomes an empty cell, and keys not in
                ' `GearKeys` are dropped.
                gear.Rows.Add((From key In GearKeys Select CObj(If(item.ContainsKey(key), item(key), ""))).ToArray)
            Next
        End If
    End Sub

    Private Sub CaptureAnswers()
        For Each item In inputsById
            ' Copies trimmed control text into `answers`. Callers run this before anything that
            ' prints, rebuilds tabs or serializes, so typed but unsaved values survive when the
            ' controls are disposed.
            answers(item.Key) = item.Value.Text.Trim()
        Next
    End Sub

    Private Sub BuildPublishedTabs()
        If tabs Is Nothing Then Return
        ' Remembers the selected tab's title so the same form can be reselected after its page is
        ' recreated.
        Dim selectedName = If(tabs.SelectedTab Is Nothing, "", tabs.SelectedTab.Text)
        ' Only pages this panel generated are removed and disposed; other tabs in the host are
        ' untouched.
        For Each page In generated : tabs.TabPages.Remove(page) : page.Dispose() : Next
        generated.Clear() : inputsById.Clear() : assetFields.Clear() : editActions.Clear()
        If definitions.Columns.Count = 0 Then Return
        ' Rows sharing form name, scope kind and scope value make up one form and one tab. For
        ' example, three rows with FormName "Uniform" and the same scope produce one tab with
        ' three fields.
        For Each formGroup In definitions.AsEnumerable().GroupBy(Function(r) New With {Key .Name = CStr(r("FormName")), Key .Scope = CStr(r("ScopeKind")), Key .Value = CStr(r("ScopeValue"))})
            Dim rows = formGroup.ToArray(), title = formGroup.Key.Name
            ' If any existing tab already has this name, the scope kind is appended, e.g.
            ' "Uniform" becomes "Uniform (Position)".
            If tabs.TabPages.Cast(Of TabPage)().Any(Function(t) t.Text = title) Then title &= " (" & formGroup.Key.Scope & ")"
            Dim page As New TabPage(title) With {.BackColor = UiKit.Background, .Padding = New Padding(14)}
            Dim bar = UiKit.Toolbar() : bar.Controls.Add(UiKit.Label("Published mode  |  " & formGroup.Key.Scope, 12, True, UiKit.Forest))

            If session.Role = "Administrator" Then
                Dim editForm = UiKit.Button("Edit form", False, 120) : editActions.Add(editForm) : bar.Controls.Add(editForm)
                ' Each handler captures this group's own `rows` array, so each Edit or Delete acts
                ' on its own form.
                AddHandler editForm.Click, Sub() Guard(Sub() DesignForm(rows))
                Dim deleteForm = UiKit.Button("Delete form", False, 120) : editActions.Add(deleteForm) : bar.Controls.Add(deleteForm)
                AddHandler deleteForm.Click, Sub() Guard(Sub() Me.DeleteForm(rows))
            End If

            Dim scrollHost As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = UiKit.Background}
            Dim layoutFields = PersonnelFieldLayout.ReadFields(rows), canvas = PersonnelFieldCard.CreateCanvas(layoutFields)

            For Each fieldDefinition In layoutFields
                Dim fieldDefinitionValue As PersonnelFieldLayout = fieldDefinition

                Dim savedAnswer = If(answers.ContainsKey(fieldDefinitionValue.Id), answers(fieldDefinitionValue.Id), "")
                If fieldDefinitionValue.Kind = "AssetIssue" Then
                    assetFields.Add(fieldDefinitionValue.Id)
                    ' For asset fields, the asset store's current issue snapshot replaces whatever
                    ' the JSON held.
                    savedAnswer = AssetStore.PersonnelIssueSnapshot(session, emp, fieldDefinitionValue.Id)
                    answers(fieldDefinitionValue.Id) = savedAnswer
                End If
                Dim card As New PersonnelFieldCard(fieldDefinitionValue, savedAnswer, False)
                ' Mirrors `SetEditable`'s rule for controls created after it last ran.
                card.AnswerControl.Enabled = editable OrElse fieldDefinitionValue.Kind = "AssetIssue"
                inputsById.Add(fieldDefinitionValue.Id, card.AnswerControl)
                If fieldDefinitionValue.Kind = "AssetIssue" AndAlso AssetStore.CanManage(session) Then
                    Dim fieldId = fieldDefinitionValue.Id
                    Dim choices = fieldDefinitionValue.Choices
                    AddHandler card.AnswerControl.Click, Sub(o, a)
                                                             Guard(Sub()
                                                                       ' Only one issue is allowed per field: once the
                                                                       ' store reports a snapshot, clicking again is
                                                                       ' refused.
                                                                       If AssetStore.PersonnelIssueSnapshot(session, emp, fieldId) <> "" Then Throw New InvalidOperationException("An asset has already been issued for this field. Its history is preserved; use a new field for a replacement.")
                                                                       ' The picker records the issue through the supplied
                                                                       ' callback and returns the display text of the
                                                                       ' choice, or "" when nothing was chosen.
                                                                       Dim selected = AssetIssuePicker.Open(Me, session, emp, choices, Function(assetId As Long, revision As Integer, note As String) AssetStore.IssuePersonnelField(session, emp, fieldId, assetId, revision, note), Nothing)
                                                                       If selected <> "" Then card.AnswerControl.Text = selected : answers(fieldId) = selected
                                                                   End Sub)
                                                         End Sub
                End If
                canvas.Controls.Add(card)
            Next

            Dim printForm = UiKit.Button("Print form", False, 120)
            AddHandler printForm.Click, Sub()
                                            Guard(Sub()
                                                      CaptureAnswers()
                                                      ' Answers are captured first so the preview shows
                                                      ' what is on screen, not the last loaded values.
                                                      FormPrintPreview.Show(Me, title, layoutFields, answers, Nothing, Nothing)
                                                  End Sub)
                                        End Sub
            bar.Controls.Add(printForm)
            ' Setting `AutoScrollMinSize` to the canvas size lets the host scroll across the whole
            ' canvas.
            scrollHost.AutoScrollMinSize = canvas.Size : scrollHost.Controls.Add(canvas) : page.Controls.Add(scrollHost) : page.Controls.Add(bar)

            generated.Add(page)
            ' Inserts before the host's last tab, or at 0 when there are none, so whatever tab is
            ' last keeps its place at the end.
            tabs.TabPages.Insert(Math.Max(0, tabs.TabPages.Count - 1), page)
            If page.Text = selectedName Then tabs.SelectedTab = page
        Next
        ' Reapplies the current mode to the inputs and buttons just created.
        SetEditable(editable)
    End Sub
    Private Sub DeleteForm(rows() As DataRow)
        ' Returns silently when not in edit mode or not an administrator.
        If Not editable OrElse session.Role <> "Administrator" Then Return
        If Not FormDeleteConfirmation.Ask(Me, CStr(rows(0)("FormName"))) Then Return
        ' Answers are captured because the rebuild below disposes every input control.
        CaptureAnswers()
        ' The first row's name and scope identify the whole group, since every row in the group
        ' shares them.
        PersonnelTemplates.DeleteForm(session, emp, CStr(rows(0)("FormName")), CStr(rows(0)("ScopeKind")), CStr(rows(0)("ScopeValue")))
        definitions = PersonnelTemplates.List(session, emp) : BuildPublishedTabs()
    End Sub

    Private Sub DesignForm(existing() As DataRow)
        If Not editable OrElse session.Role <> "Administrator" Then Return
        CaptureAnswers()
        Using deriver As New PersonnelFormDesigner(session, emp, position, existing, False, 0, 0)
            If deriver.ShowDialog(Me) <> DialogResult.OK Then Return
                ' Definitions are reloaded and tabs rebuilt only when the designer closes with OK.
                definitions = PersonnelTemplates.List(session, emp) : BuildPublishedTabs()
                ' Selects the tab whose text equals the designer's published name, if one exists.
                Dim savedTab = generated.FirstOrDefault(Function(t) t.Text = deriver.PublishedName)
                If savedTab IsNot Nothing Then tabs.SelectedTab = savedTab
        End Using
    End Sub
    Private Shared Sub AddLine(layout As TableLayoutPanel, label As String, input As Control, height As Integer)
        ' Appends a fixed-height row, with the label in column 0 and the input in column 1.
        Dim row = layout.RowCount : layout.RowCount += 1 : layout.RowStyles.Add(New RowStyle(SizeType.Absolute, height))
        Dim labelControl = UiKit.Label(label, 10, True, UiKit.Ink) : labelControl.AutoSize = False : labelControl.Dock = DockStyle.Fill
        input.Dock = DockStyle.Fill : layout.Controls.Add(labelControl, 0, row) : layout.Controls.Add(input, 1, row)
    End Sub
    Private Sub EditGear(existing As Boolean)
        ' Editing needs a selected row; assigning new equipment does not.
        If Not editable OrElse (existing AndAlso gear.CurrentRow Is Nothing) Then Return
        Dim currentRow = If(existing, gear.CurrentRow, Nothing)
        Using dialog As New WorkforceForm With {.Text = If(existing, "Edit equipment assignment", "Assign equipment"), .Size = New Size(620, 640), .StartPosition = FormStartPosition.CenterParent, .BackColor = Color.White, .Font = UiKit.F(10, False)}
            Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(20), .AutoScroll = True}
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145)) : layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            Dim inputs As New Dictionary(Of String, TextBox)
            For Each key In GearKeys
                ' New assignments default to today's ISO date as the issued date and "Assigned" as
                ' the status. Edits start from the current cell values.
                Dim inputBox As New TextBox With {.Text = If(existing, Convert.ToString(currentRow.Cells(key).Value), If(key = "Issued date", Database.Iso(Date.Today), If(key = "Status", "Assigned", "")))}
                inputBox.MaxLength = 1000 : AddLine(layout, key, inputBox, 44) : inputs(key) = inputBox
            Next
            Dim save = UiKit.Button("Save assignment", True, 160) : AddLine(layout, "", save, 52)
            AddHandler save.Click, Sub(sender As Object, e As EventArgs)
                                       Try
                                           ' Asset tag and equipment name are required, and
                                           ' whitespace alone counts as empty.
                                           If inputs("Asset tag").Text.Trim() = "" OrElse inputs("Equipment").Text.Trim() = "" Then Throw New ArgumentException("Enter an asset tag and equipment name.")
                                           For Each dateKey In {"Issued date", "Return date"}
                                               Dim parsedDate As Date
                                               ' Dates may be blank; otherwise they must match
                                               ' yyyy-MM-dd exactly, so a one-digit month such as 3
                                               ' instead of 03 is rejected.
                                               If inputs(dateKey).Text <> "" AndAlso Not Date.TryParseExact(inputs(dateKey).Text, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsedDate) Then Throw New ArgumentException("Use YYYY-MM-DD for dates.")
                                           Next
                                           ' Status is checked before trimming and is
                                           ' case-sensitive, so "assigned" or a trailing space
                                           ' fails.
                                           If Not {"Assigned", "Returned", "Lost", "Damaged", "Maintenance"}.Contains(inputs("Status").Text) Then Throw New ArgumentException("Status must be Assigned, Returned, Lost, Damaged or Maintenance.")
                                           Dim values = GearKeys.Select(Function(k) CObj(inputs(k).Text.Trim())).ToArray
                                           If existing Then
                                               ' Cells are set by index, which matches `values`
                                               ' because both follow `GearKeys`.
                                               For index = 0 To values.Length - 1 : currentRow.Cells(index).Value = values(index) : Next
                                           Else
                                               gear.Rows.Add(values)
                                           End If
                                           ' Setting `DialogResult` closes the modal dialog; on a
                                           ' validation error it stays open.
                                           dialog.DialogResult = DialogResult.OK
                                       Catch ex As Exception
                                           UiKit.ErrorBox(ex)
                                       End Try
                                   End Sub
            ' Changes live only in the grid; `SerializeGear` is what reads them back out.
            dialog.Controls.Add(layout) : dialog.ShowDialog(Me)
        End Using
    End Sub
    Private Sub ShowCentralAssets()
        ' `ToTable(False, ...)` keeps only these columns, in this order, and does not remove
        ' duplicate rows.
        Dim issues = AssetStore.ForEmployee(session, emp).DefaultView.ToTable(False, {"AssetTag", "ItemName", "Category", "Division", "SerialNumber", "UnitNumber", "AssignedUnit", "PurchaseCost", "CurrentValue", "Condition", "Status", "InspectionDue"})
        Using dialog As New WorkforceForm With {.Text = "Central assets • current employee", .Size = New Size(950, 550), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
            ' "C2" formats the two money columns as currency with two decimals in the current
            ' culture.
            Dim grid = UiKit.Table() : UiKit.ConfigureAutoTable(grid, issues) : grid.Columns("PurchaseCost").DefaultCellStyle.Format = "C2" : grid.Columns("CurrentValue").DefaultCellStyle.Format = "C2"
            dialog.Controls.Add(UiKit.TableCard(grid)) : dialog.Controls.Add(UiKit.FullHeading("Issued agency assets", "Central register • direct issues and assigned vehicle equipment; manual history retained separately")) : dialog.ShowDialog(Me)
        End Using

    End Sub
    Private Sub RecordReturn()
        If Not editable OrElse gear.CurrentRow Is Nothing Then Return
        ' Marks the selected row returned with today's date, without a dialog or confirmation.
        gear.CurrentRow.Cells("Status").Value = "Returned" : gear.CurrentRow.Cells("Return date").Value = Database.Iso(Date.Today)
    End Sub


    ''' <summary>
    ''' With `validate` False, no checks run and answers are written sorted by key. The validated
    ''' path writes the dictionary in its own order.
    ''' </summary>
    Public Function SerializeAnswers(Optional validate As Boolean = True) As String
        CaptureAnswers()
        If Not validate Then Return JsonSerializer.Serialize(answers.OrderBy(Function(pair) pair.Key).ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value))
        For Each field As DataRow In definitions.Rows
            Dim id = CStr(field("Id")), answer = If(answers.ContainsKey(id), answers(id), "")
            Dim kind = CStr(field("FieldKind"))
            ' Asset fields are refreshed from the store so the saved value matches the issued
            ' asset.
            If AssetStore.IsAssetField(kind, CStr(field("Choices"))) Then answer = AssetStore.PersonnelIssueSnapshot(session, emp, id) : answers(id) = answer
            ' Required fields are enforced only in edit mode, where `IsRequired` is 1; a null
            ' `IsRequired` counts as optional.
            If editable AndAlso Not field.IsNull("IsRequired") AndAlso CInt(field("IsRequired")) = 1 AndAlso String.IsNullOrWhiteSpace(answer) Then Throw New ArgumentException("Enter a value for required field: " & CStr(field("Label")))
            ' An answer of 4001 characters fails here, even for optional fields.
            If answer.Length > 4000 Then Throw New ArgumentException("Custom field answer exceeds 4000 characters.")
            Dim parsedNumber As Decimal, parsedDate As Date
            ' `Decimal.TryParse` uses the current culture, so decimal separators follow the user's
            ' regional settings.
            If answer <> "" AndAlso kind = "Number" AndAlso Not Decimal.TryParse(answer, parsedNumber) Then Throw New ArgumentException("Enter a number for " & CStr(field("Label")))
            If answer <> "" AndAlso kind = "Date" AndAlso Not Date.TryParseExact(answer, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsedDate) Then Throw New ArgumentException("Use YYYY-MM-DD for " & CStr(field("Label")))
        Next
        Return JsonSerializer.Serialize(answers)
    End Function
    Public Function SerializeGear() As String
        ' `EndEdit` commits any pending cell edit before the rows are read.
        gear.EndEdit() : Dim rows As New List(Of Dictionary(Of String, String))
        For Each row As DataGridViewRow In gear.Rows : Dim value As New Dictionary(Of String, String)
            ' A Nothing cell becomes "" through `Convert.ToString`, so every row has all keys as
            ' strings.
            For Each key In GearKeys : value(key) = Convert.ToString(row.Cells(key).Value) : Next : rows.Add(value)
        Next
        Return JsonSerializer.Serialize(rows)
    End Function

End Class
