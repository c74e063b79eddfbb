Option Strict On
''' <summary>
''' Modal dialog in which the list in fields is the single source of truth. Edits change those
''' layout objects in place, and Rebuild then throws away and recreates the canvas, the cards and
''' the list entries from them. Cards are moved directly only during a live drag. The dialog closes
''' with OK only after a publish call returns without throwing.
''' </summary>
Friend NotInheritable Class PersonnelFormDesigner
    Inherits WorkforceForm
    ''' <summary>
    ''' operationMode picks the operations-template flavour or the personnel flavour. It decides
    ''' which scope items are offered, whether target is used at all, and which store PublishForm
    ''' calls.
    ''' </summary>
    Private ReadOnly session As UserSession, employeeId As Long, operationMode As Boolean
    ''' <summary>
    ''' Both values are passed unchanged to OperationsStore.PublishOperationsForm. A zero
    ''' operationFormId is also what allows LoadStarter to replace the draft.
    ''' </summary>
    Private ReadOnly operationFormId As Long, operationVersion As Long
    ''' <summary>
    ''' Grid step in pixels, from 4 to 32 in steps of 4. It drives both the painted guides and
    ''' SnapValue, so changing it affects snapping on the very next mouse move.
    ''' </summary>
    Private ReadOnly spacing As New NumericUpDown With {.Minimum = 4D, .Maximum = 32D, .Increment = 4D, .Value = 8D, .Width = 56}
    Private ReadOnly guides As New CheckBox With {.Text = "Grid guides", .Checked = True, .AutoSize = True}
    ''' <summary>
    ''' Snapshot of the form as loaded, taken before any edit. PublishForm uses oldName to identify
    ''' the existing personnel template and compares oldIds with the current fields to find removed
    ''' ones.
    ''' </summary>
    Private ReadOnly oldName As String, oldIds() As String
    ''' <summary>
    ''' The same list object is handed to the canvas, the preview and the print preview. Items are
    ''' mutated in place, so selected and the card keys keep pointing at live objects.
    ''' </summary>
    Private ReadOnly fields As List(Of PersonnelFieldLayout)
    Private ReadOnly formName As New TextBox With {.MaxLength = 80, .Dock = DockStyle.Fill}
    Private ReadOnly scopeBox As ComboBox = UiKit.Combo(170), target As ComboBox = UiKit.Combo(220)
    Private ReadOnly fieldList As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False, .DisplayMember = "Label"}
    Private ReadOnly inspector As New PropertyGrid With {.Dock = DockStyle.Fill, .ToolbarVisible = False, .HelpVisible = True, .PropertySort = PropertySort.Categorized}
    ''' <summary>
    ''' Scrolling host for the canvas; AutoScrollMinSize is reset whenever the canvas grows.
    ''' </summary>
    Private ReadOnly viewport As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = UiKit.Background}
    Private ReadOnly quickType As ComboBox = UiKit.Combo(140)
    Private ReadOnly snap As New CheckBox With {.Text = "Snap to grid", .AutoSize = True, .Checked = True, .Margin = New Padding(8, 12, 8, 4)}
    Private ReadOnly status As Label = UiKit.Label("", 9, False, UiKit.Muted)
    ''' <summary>
    ''' Maps each layout item to the card now showing it. It is cleared and refilled in Rebuild and
    ''' read by SelectField to recolour every heading.
    ''' </summary>
    Private ReadOnly cards As New Dictionary(Of PersonnelFieldLayout, PersonnelFieldCard)
    ''' <summary>
    ''' canvas is replaced on every Rebuild. While rebuilding is set, the list's selection handler
    ''' does nothing, so changes made by code don't loop back into SelectField.
    ''' </summary>
    Private canvas As Panel, selected As PersonnelFieldLayout, rebuilding As Boolean
    ''' <summary>
    ''' Drag state shared by all cards, so only one drag runs at a time. dragStart is the mouse
    ''' position in screen coordinates at MouseDown, and dragBounds holds the field's bounds at that
    ''' moment. Each move is computed as the original bounds plus the total offset, not by adding up
    ''' small steps.
    ''' </summary>
    Private dragStart As Point, dragBounds As Rectangle, dragging As Boolean
    Public ReadOnly Property PublishedName As String
        Get
            Return formName.Text.Trim
        End Get
    End Property
    ''' <summary>
    ''' existing holds the stored rows of an existing form, or Nothing for a new one. Row 0 supplies
    ''' the name and scope columns, and all rows go to ReadFields. position preselects the Position
    ''' target when it is in the lookup.
    ''' </summary>
    Public Sub New(s As UserSession, emp As Long, position As String, existing() As DataRow,
                   Optional isOperation As Boolean = False, Optional templateId As Long = 0, Optional versionId As Long = 0)
        session = s : employeeId = emp : operationMode = isOperation : operationFormId = templateId : operationVersion = versionId
        oldName = If(existing Is Nothing, "", CStr(existing(0)("FormName")))
        fields = PersonnelFieldLayout.ReadFields(existing)
        ' Taken right after loading, so fields added later are never in it and can never be
        ' reported as removed.
        oldIds = fields.Select(Function(f) f.Id).ToArray
        Text = If(operationMode, "Operations form studio | Edit mode", "Personnel form studio | Edit mode")
        Size = New Size(1320, 850) : MinimumSize = New Size(880, 650) : StartPosition = FormStartPosition.CenterParent
        BackColor = UiKit.Background : Font = UiKit.F(10, False)

        ' Five rows: title bar, name and scope inputs, toolbar, the three-panel body that takes
        ' all remaining height, and the footer.
        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .Padding = New Padding(12)}
        With root : .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) : .RowStyles.Add(New RowStyle(SizeType.Absolute, 66)) :
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 74)) : .RowStyles.Add(New RowStyle(SizeType.AutoSize)) : .RowStyles.Add(New RowStyle(SizeType.Percent, 100)) :
            .RowStyles.Add(New RowStyle(SizeType.AutoSize)) : End With
        Dim title As New Panel With {.Dock = DockStyle.Fill, .BackColor = UiKit.Dark, .Padding = New Padding(12)}
        Dim heading As Label = UiKit.Label(If(operationMode, "Operations form studio  •  EDIT MODE", "Personnel form studio  •  EDIT MODE"), 15, True, Color.White) : heading.Dock = DockStyle.Top
        Dim hint As Label = UiKit.Label("Drag the purple field header to move; drag the corner to resize. Publish to apply the layout.", 9, False, Color.White) : hint.Dock = DockStyle.Bottom
        title.Controls.Add(heading) : title.Controls.Add(hint)
        root.Controls.Add(title, 0, 0)
        ' Three columns at 40/25/35 percent, with a label row above an input row; the loop below
        ' fills it one column at a time.
        Dim indent As New TableLayoutPanel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .ColumnCount = 3, .RowCount = 2, .Padding = New Padding(8)}
        For Each columnWidth In {40.0F, 25.0F, 35.0F} : indent.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, columnWidth)) : Next
        indent.RowStyles.Add(New RowStyle(SizeType.Absolute, 25.0F)) : indent.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        formName.Text = oldName
        If operationMode Then
            ' Categories come from OperationsStore. target stays disabled because an operations
            ' template has no position or role target.
            scopeBox.Items.AddRange(OperationsStore.Categories.Cast(Of Object).ToArray)
            scopeBox.SelectedItem = If(existing Is Nothing, "General assignment", CStr(existing(0)("Category")))
            target.Enabled = False
        Else
            scopeBox.Items.AddRange({"Employee", "Position", "Account role", "All"})
            scopeBox.SelectedItem = If(existing Is Nothing, "Employee", CStr(existing(0)("ScopeKind")))
            ' Refills target for the current scope: positions from the "Rank / title" lookup, role
            ' names for an account role, nothing for Employee or All. The first entry is chosen by
            ' default, and the given position replaces it when present. The list can be edited
            ' only for a new form that has at least one choice, so an existing form's target stays
            ' fixed.
            Dim refreshTarget As Action =
                Sub()
                    target.Items.Clear()
                    If scopeBox.Text = "Position" Then target.Items.AddRange(LookupStore.Values("Rank / title"))
                    If scopeBox.Text = "Account role" Then target.Items.AddRange(RolePolicies.RoleNames)
                    If target.Items.Count > 0 Then target.SelectedIndex = 0
                    If scopeBox.Text = "Position" AndAlso target.Items.Contains(position) Then target.SelectedItem = position
                    target.Enabled = existing Is Nothing AndAlso target.Items.Count > 0
                End Sub
            AddHandler scopeBox.SelectedIndexChanged, Sub() refreshTarget()
            refreshTarget()
            ' For an existing form both scope and target are locked to the stored values. The
            ' stored target is added when missing, so a position or role no longer in the lookup
            ' can still be shown and republished.
            If existing IsNot Nothing Then
                scopeBox.Enabled = False
                Dim targetValue As String = CStr(existing(0)("ScopeValue"))
                If Not target.Items.Contains(targetValue) Then target.Items.Add(targetValue)
                target.SelectedItem = targetValue
            End If
        End If
        ' The same three inputs get different captions in each mode. Entry i puts labels(i) in row
        ' 0 and inputs(i) in row 1 of column i.
        Dim inputs() As Control = {formName, scopeBox, target}, labels() As String = If(operationMode,
                                                                                 {"Template name", "Assignment category", "Assigned when issuing task"},
                                                                                 {"Form tab name", "Publish to", "Position / account role"})
        For index = 0 To 2 : indent.Controls.Add(UiKit.Label(labels(index), 9, True, UiKit.Forest), index, 0) :
            inputs(index).Dock = DockStyle.Fill : indent.Controls.Add(inputs(index), index, 1) : Next
        root.Controls.Add(indent, 0, 1)
        Dim tools As FlowLayoutPanel = UiKit.Toolbar(DockStyle.Fill, Nothing)
        ' Items are the names of PersonnelInputKind values. AddField parses the chosen text back
        ' into the enum, so these items must stay exact enum names.
        quickType.Items.AddRange([Enum].GetNames(GetType(PersonnelInputKind))) : quickType.SelectedIndex = 0
        Dim addButton As Button = UiKit.Button("+ Add field", True, 115),
            copyButton As Button = UiKit.Button("Duplicate", False, 105),
            removeButton As Button = UiKit.Button("Remove field", False, 120),
            arrangeButton As Button = UiKit.Button("Auto arrange", False, 125),
            previewButton As Button = UiKit.Button("Preview form", False, 130),
            editOptionsButton As Button = UiKit.Button("Edit list options", False, 145),
            twoColumnsButton As Button = UiKit.Button("2 columns", False, 100),
            threeColumnsButton As Button = UiKit.Button("3 columns", False, 100),
            printPreviewButton As Button = UiKit.Button("Print preview", False, 120),
            matchSizeButton As Button = UiKit.Button("Match sizes", False, 110),
            fullWidthButton As Button = UiKit.Button("Full width", False, 105),
            leftAlignButton As Button = UiKit.Button("Align left", False, 100)
        tools.Controls.AddRange({quickType, addButton, copyButton, removeButton, arrangeButton, twoColumnsButton,
                                 threeColumnsButton, matchSizeButton, fullWidthButton, leftAlignButton,
                                 editOptionsButton, previewButton, printPreviewButton, snap, spacing, guides})
        root.Controls.Add(tools, 0, 2)
        ' The starter button exists only for a new operations form; LoadStarter still checks
        ' operationFormId and asks before clearing.
        If operationMode AndAlso existing Is Nothing Then
            Dim starterButton As Button = UiKit.Button("Starter checklist", False, 150)
            tools.Controls.Add(starterButton)
            AddHandler starterButton.Click, Sub() LoadStarter()
        End If
        ' Field list fixed at 160 px, canvas viewport filling the middle, property grid fixed at
        ' 260 px on the right.
        Dim body As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .Margin = New Padding(0, 8, 0, 8)}
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 160)) : body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) :
            body.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 260))
        Dim fieldsPanel As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(8), .BackColor = Color.White}
        Dim fieldsHeading As Label = UiKit.Label("FIELDS", 10, True, UiKit.Forest) : fieldsHeading.Dock = DockStyle.Top
        ' The Fill list is added before the Top heading so that the heading, added later, claims
        ' its edge first.
        fieldsPanel.Controls.Add(fieldList) : fieldsPanel.Controls.Add(fieldsHeading)
        Dim inspectorPanel As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(8), .BackColor = Color.White}
        Dim inspectorHeading As Label = UiKit.Label("FIELD PROPERTIES", 10, True, UiKit.Forest) : inspectorHeading.Dock = DockStyle.Top
        inspectorPanel.Controls.Add(inspector) : inspectorPanel.Controls.Add(inspectorHeading)
        body.Controls.Add(fieldsPanel, 0, 0) : body.Controls.Add(viewport, 1, 0) : body.Controls.Add(inspectorPanel, 2, 0)
        root.Controls.Add(body, 0, 3)
        Dim footer As FlowLayoutPanel = UiKit.Toolbar(DockStyle.Fill, Nothing),
            saveButton As Button = UiKit.Button("Publish form", True, 150),
            cancelButton As Button = UiKit.Button("Cancel", False, 100)
        footer.Controls.AddRange({saveButton, cancelButton, status}) : root.Controls.Add(footer, 0, 4) : Controls.Add(root)

        ' Ignored while rebuilding, so clearing and refilling the list, or SelectField setting its
        ' item, cannot recurse.
        AddHandler fieldList.SelectedIndexChanged, Sub() If Not rebuilding Then SelectField(TryCast(fieldList.SelectedItem, PersonnelFieldLayout))
        ' After any property grid edit, the selected field is clamped and the whole canvas is
        ' rebuilt with the same field still selected.
        AddHandler inspector.PropertyValueChanged, Sub() If selected IsNot Nothing Then selected.ClampBounds() : Rebuild(selected)
        AddHandler addButton.Click, Sub() AddField(False)
        AddHandler copyButton.Click, Sub() AddField(True)
        AddHandler removeButton.Click, Sub() RemoveField()
        ' One column keeps every width; 2 and 3 columns also reset the widths.
        AddHandler arrangeButton.Click, Sub() ArrangeFields(1)
        AddHandler twoColumnsButton.Click, Sub() ArrangeFields(2)
        AddHandler threeColumnsButton.Click, Sub() ArrangeFields(3)
        AddHandler printPreviewButton.Click,
            Sub()
                Try
                    ' Receives the live list under the current trimmed name. A failure is shown in
                    ' an error box and the designer stays open.
                    FormPrintPreview.Show(Me, PublishedName, fields, Nothing, Nothing, Nothing)
                Catch ex As Exception
                    UiKit.ErrorBox(ex)
                End Try
            End Sub
        ' Guides and spacing only change painting, so a repaint is enough. canvas is Nothing only
        ' until the first Rebuild.
        AddHandler guides.CheckedChanged, Sub() If canvas IsNot Nothing Then canvas.Invalidate()
        AddHandler spacing.ValueChanged, Sub() If canvas IsNot Nothing Then canvas.Invalidate()
        AddHandler matchSizeButton.Click,
            Sub()
                If selected Is Nothing Then Exit Sub
                ' Gives every field, the selected one included, the selected size and clamps it.
                ' Positions are kept, so larger sizes can create overlaps, which UpdateStatus then
                ' reports.
                For Each field In fields
                    field.Width = selected.Width : field.Height = selected.Height : field.ClampBounds()
                Next
                Rebuild(selected)
            End Sub
        AddHandler fullWidthButton.Click,
            Sub()
                If selected Is Nothing Then Exit Sub
                ' X 16 with width 1048 spans the same band the arranger fills: 16 + 1048 = 1064,
                ' which equals 16 + 2 × 520 + 8 for two columns and 16 + 3 × 344 + 2 × 8 for
                ' three.
                selected.X = 16 : selected.Width = 1048 : selected.ClampBounds() : Rebuild(selected)
            End Sub
        ' Only X changes here; unlike the other buttons, no ClampBounds call follows.
        AddHandler leftAlignButton.Click, Sub() If selected IsNot Nothing Then selected.X = 16 : Rebuild(selected)
        AddHandler previewButton.Click, Sub() ShowPreview()
        AddHandler editOptionsButton.Click, Sub() EditChoices()
        ' Closes the modal dialog with Cancel; nothing is sent to any store.
        AddHandler cancelButton.Click, Sub() DialogResult = DialogResult.Cancel
        AddHandler saveButton.Click, Sub() PublishForm()
        ' The designer always starts with at least one field, so Rebuild(fields(0)) has an item to
        ' select.
        If fields.Count = 0 Then fields.Add(New PersonnelFieldLayout)
        Rebuild(fields(0))
    End Sub

    ''' <summary>
    ''' Replaces every field with a fixed set for the chosen category. The Case labels must match
    ''' category text exactly; any other category gets the generic set. Answering No, or running
    ''' outside a new operations draft, changes nothing.
    ''' </summary>
    Private Sub LoadStarter()
        If operationMode AndAlso operationFormId = 0 AndAlso
           MessageBox.Show(Me, "Replace this unpublished draft with starter fields for the selected category?",
                           "Starter checklist", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            fields.Clear()
            Select Case scopeBox.Text
                Case "Vehicle inspection"
                    AddStarterField("Unit / vehicle number", PersonnelInputKind.Text, True)
                    AddStarterField("Mileage", PersonnelInputKind.Number, True)
                    AddStarterField("Inspection date", PersonnelInputKind.DateValue, True)
                    AddStarterField("Lights and emergency equipment operational?", PersonnelInputKind.YesNo, True)
                    AddStarterField("Tires and vehicle condition satisfactory?", PersonnelInputKind.YesNo, True)
                    AddStarterField("Defects / follow-up needed", PersonnelInputKind.Multiline, False)
                Case "Equipment inspection"
                    AddStarterField("Asset tag / serial number", PersonnelInputKind.Text, True)
                    AddStarterField("Inspection date", PersonnelInputKind.DateValue, True)
                    AddStarterField("Condition", PersonnelInputKind.Dropdown, True, "Good|Needs repair|Out of service")
                    AddStarterField("Equipment accounted for?", PersonnelInputKind.YesNo, True)
                    AddStarterField("Corrective actions / notes", PersonnelInputKind.Multiline, False)
                Case "Policy acknowledgment"
                    AddStarterField("Policy title and revision", PersonnelInputKind.Text, True)
                    AddStarterField("Review date", PersonnelInputKind.DateValue, True)
                    AddStarterField("Policy reviewed and understood?", PersonnelInputKind.YesNo, True)
                    AddStarterField("Questions / comments", PersonnelInputKind.Multiline, False)
                Case "Training follow-up", "FTO milestone"
                    AddStarterField("Course / milestone", PersonnelInputKind.Text, True)
                    AddStarterField("Completion date", PersonnelInputKind.DateValue, True)
                    AddStarterField("Hours completed", PersonnelInputKind.Number, True)
                    AddStarterField("Completed?", PersonnelInputKind.YesNo, True)
                    AddStarterField("Follow-up / notes", PersonnelInputKind.Multiline, False)
                Case Else
                    AddStarterField("Activity / reference", PersonnelInputKind.Text, True)
                    AddStarterField("Date completed", PersonnelInputKind.DateValue, True)
                    AddStarterField("Work completed?", PersonnelInputKind.YesNo, True)
                    AddStarterField("Outstanding issues / notes", PersonnelInputKind.Multiline, False)
            End Select
            ' Fills in only an empty name, so a name typed earlier is kept; for example, "Vehicle
            ' inspection" gives "Vehicle inspection checklist".
            If formName.Text.Trim = "" Then formName.Text = scopeBox.Text & " checklist"
            Rebuild(fields(0))
        End If
    End Sub

    ''' <summary>
    ''' Stacks the new field 8 px below the lowest bottom edge. For example, after a 96-high field
    ''' at Y 16 the next one goes to 16 + 96 + 8 = 120, and with no fields the default of 16 is
    ''' used. Starter fields get X 16 and width 640 and skip ClampBounds.
    ''' </summary>
    Private Sub AddStarterField(caption As String, kind As PersonnelInputKind, requiredValue As Boolean, Optional choices As String = "")
        Dim nextY As Integer = fields.Select(Function(f) f.Y + f.Height + 8).DefaultIfEmpty(16).Max
        fields.Add(New PersonnelFieldLayout With {.Label = caption, .InputKind = kind, .Required = requiredValue,
                                                  .Choices = choices, .X = 16, .Y = nextY, .Width = 640,
                                                  .Height = If(kind = PersonnelInputKind.Multiline, 144, 96)})
    End Sub

    ''' <summary>
    ''' Adds either a blank field of the quick type or a copy of the selected field, up to 100
    ''' fields; a copy needs a selection. Id and X are not copied, so they keep whatever a new
    ''' instance starts with.
    ''' </summary>
    Private Sub AddField(copy As Boolean)
        If fields.Count >= 100 OrElse (copy AndAlso selected Is Nothing) Then Exit Sub
        Dim field As New PersonnelFieldLayout
        If Not copy AndAlso quickType.SelectedItem IsNot Nothing Then field.InputKind = CType([Enum].Parse(GetType(PersonnelInputKind), quickType.Text), PersonnelInputKind)
        If copy Then
            field.Label = selected.Label & " (copy)"
            field.InputKind = selected.InputKind
            field.Choices = selected.Choices
            field.Required = selected.Required
            field.Placeholder = selected.Placeholder
            field.HelpText = selected.HelpText
            field.Width = selected.Width
            field.Height = selected.Height
        End If
        ' Same stacking rule as AddStarterField: 8 px below the lowest existing bottom edge.
        field.Y = fields.Select(Function(item) item.Y + item.Height + 8).DefaultIfEmpty(16).Max
        field.ClampBounds()
        fields.Add(field)
        Rebuild(field)
        ' AutoScrollPosition is set with positive values; this brings the new field near the
        ' top-left of the view.
        viewport.AutoScrollPosition = New Point(Math.Max(0, field.X - 16), Math.Max(0, field.Y - 16))
    End Sub

    ''' <summary>
    ''' A field with an Id came from the stored form and needs confirmation, while one added in this
    ''' session is removed at once. The first remaining field is then selected, or Nothing if none
    ''' remain. PublishForm finds the removed Id by comparing against oldIds.
    ''' </summary>
    Private Sub RemoveField()
        If selected Is Nothing OrElse (selected.Id <> "" AndAlso
            MessageBox.Show(Me, "Remove this field when the form is published? Existing employee answers are retained.",
                            "Remove field", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes) Then Exit Sub
        fields.Remove(selected) : Rebuild(fields.FirstOrDefault)
    End Sub

    ''' <summary>
    ''' Reflows all fields in reading order, top to bottom then left to right, into a grid starting
    ''' at 16,16 with 8 px gaps, each row as tall as its tallest field. With 2 columns, fields of
    ''' height 96 and 144 go to X 16 and 544 at Y 16, and the next row starts at 16 + 144 + 8 = 168.
    ''' With 1 column, column resets to 0 after every field, so X is always 16 and widths are kept.
    ''' </summary>
    Private Sub ArrangeFields(columns As Integer)
        If MessageBox.Show(Me, "Arrange all fields in " & columns.ToString & " column(s)? Multi-column arrangement changes widths.",
                           "Auto arrange", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Dim rowTop = 16, column = 0, rowHeight = 0
        ' ToArray fixes the order before any position changes.
        For Each field In fields.OrderBy(Function(item) item.Y).ThenBy(Function(item) item.X).ToArray
            If columns > 1 Then field.Width = If(columns = 2, 520, 344)
            field.X = 16 + column * (If(columns = 2, 520, 344) + 8)
            field.Y = rowTop : field.ClampBounds() : rowHeight = Math.Max(rowHeight, field.Height) : column += 1
            If column = columns Then rowTop += rowHeight + 8 : rowHeight = 0 : column = 0
        Next
        ' selected can be Nothing here, in which case nothing is selected after the rebuild.
        Rebuild(selected)
    End Sub

    ''' <summary>
    ''' Central selection point: updates the property grid, the list highlight and every card
    ''' heading's colours. The list is set with rebuilding raised so its handler does not call back
    ''' in. Passing Nothing clears the grid and leaves every heading unhighlighted.
    ''' </summary>
    Private Sub SelectField(f As PersonnelFieldLayout)
        selected = f : inspector.SelectedObject = f : rebuilding = True : Try : fieldList.SelectedItem = f : Finally : rebuilding = False : End Try
        For Each item In cards
            item.Value.Heading.BackColor = If(item.Key Is f, UiKit.Green, UiKit.Mint) : item.Value.Heading.ForeColor = If(item.Key Is f, Color.White, UiKit.Forest)
        Next
        UpdateStatus()
    End Sub

    ''' <summary>
    ''' Disposes the old canvas and cards, recreates them from fields, restores the scroll position
    ''' and selects f. Every structural change goes through here, so the cards cannot drift from the
    ''' layout objects.
    ''' </summary>
    Private Sub Rebuild(f As PersonnelFieldLayout)
        ' Reading AutoScrollPosition gives negative values; the last line negates them to restore
        ' the same view.
        Dim scrollPosition As Point = viewport.AutoScrollPosition : rebuilding = True : viewport.SuspendLayout()
        Try
            ' Disposing the canvas also disposes its child cards, along with the handlers wired to
            ' them.
            If canvas IsNot Nothing Then viewport.Controls.Remove(canvas) : canvas.Dispose()
            cards.Clear() : fieldList.Items.Clear() : canvas = PersonnelFieldCard.CreateCanvas(fields)
            ' Guides are drawn only inside the clip rectangle, starting at the first multiple of
            ' the spacing at or before its edge; with spacing 8 and a clip left of 21, lines start
            ' at 16.
            canvas.Location = Point.Empty : AddHandler canvas.Paint,
                Sub(s, e)
                    If guides.Checked Then
                        Dim s1 As Integer = CInt(spacing.Value)
                        Using gridPen As New Pen(Color.FromArgb(225, 219, 234))
                            With e.ClipRectangle
                                For x = (.Left \ s1) * s1 To .Right Step s1 : e.Graphics.DrawLine(gridPen, x, .Top, x, .Bottom) : Next
                                For y = (.Top \ s1) * s1 To .Bottom Step s1 : e.Graphics.DrawLine(gridPen, .Left, y, .Right, y) : Next
                            End With
                        End Using
                    End If
                End Sub
            ' The canvas is at least 1800 × 700 and 160 px taller than CreateCanvas made it, which
            ' leaves room to drag fields below the last one.
            canvas.Size = New Size(Math.Max(1800, canvas.Width), Math.Max(700, canvas.Height + 160)) : viewport.AutoScrollMinSize = canvas.Size
            For Each item In fields
                ' Cards are built in edit mode (True, where the preview uses False), and each one
                ' is wired for selection and dragging as soon as it is added.
                fieldList.Items.Add(item) : Dim card As New PersonnelFieldCard(item, "", True) : cards.Add(item, card) : canvas.Controls.Add(card) : WireDrag(item, card)
            Next
            viewport.Controls.Add(canvas)
        Finally
            viewport.ResumeLayout() : rebuilding = False
        End Try
        ' Selection comes after rebuilding is cleared, and SelectField guards its own list update.
        ' The inspector refresh shows values changed by clamping.
        viewport.AutoScrollPosition = New Point(-scrollPosition.X, -scrollPosition.Y) : SelectField(f) : inspector.Refresh()
    End Sub
    ''' <summary>
    ''' A click selects the card, the heading moves it and the grip resizes it. MouseDown captures
    ''' the mouse, so moves keep arriving after the pointer leaves the small handle.
    ''' </summary>
    Private Sub WireDrag(f As PersonnelFieldLayout, card As PersonnelFieldCard)
        AddHandler card.Click, Sub() SelectField(f)
        For Each handle As Control In New Control() {card.Heading, card.ResizeGrip}
            ' Per-iteration copies for the closures; whether a handle resizes is fixed when it is
            ' wired.
            Dim movingHandle As Control = handle, resizing As Boolean = movingHandle Is card.ResizeGrip
            AddHandler movingHandle.MouseDown,
                Sub(s, e)
                    If e.Button <> MouseButtons.Left Then Exit Sub
                    ' The start point is kept in screen coordinates, so the offset stays correct
                    ' while the card moves under the pointer.
                    SelectField(f) : dragStart = movingHandle.PointToScreen(e.Location) : dragBounds = f.Bounds() : dragging = True : movingHandle.Capture = True
                End Sub
            AddHandler movingHandle.MouseMove,
                Sub(s, e)
                    If Not dragging OrElse Not movingHandle.Capture Then Exit Sub
                    Dim p As Point = movingHandle.PointToScreen(e.Location), x = p.X - dragStart.X, y = p.Y - dragStart.Y
                    ' Resizing changes only width and height, and moving changes only X and Y.
                    ' Snapping applies to the resulting value, not to the offset: with spacing 8,
                    ' X 16 dragged 13 px right gives 29, which snaps to 32.
                    If resizing Then f.Width = SnapValue(dragBounds.Width + x) : f.Height = SnapValue(dragBounds.Height + y) Else f.X = SnapValue(dragBounds.X + x) : f.Y = SnapValue(dragBounds.Y + y)
                    ' During a drag only this card's bounds change, with no Rebuild. BringToFront
                    ' keeps it drawn above any card it crosses.
                    f.ClampBounds() : card.Bounds = f.Bounds() : card.BringToFront() : UpdateStatus()
                End Sub
            AddHandler movingHandle.MouseUp,
                Sub()
                    If Not dragging Then Exit Sub
                    dragging = False : movingHandle.Capture = False : inspector.Refresh() : UpdateStatus()
                    ' The canvas only grows, never shrinks, so the dropped field has 160 px below
                    ' it; the scroll range follows.
                    Dim newHeight = Math.Max(canvas.Height, f.Y + f.Height + 160) : canvas.Height = newHeight : viewport.AutoScrollMinSize = canvas.Size
                End Sub
            ' If capture is lost without a MouseUp, the drag ends here, but the canvas is not
            ' grown.
            AddHandler movingHandle.MouseCaptureChanged,
                Sub()
                    If Not movingHandle.Capture AndAlso dragging Then dragging = False : inspector.Refresh() : UpdateStatus()
                End Sub
        Next
    End Sub

    ''' <summary>
    ''' Rounds to the nearest multiple of the spacing when snapping is on. CInt rounds halves to
    ''' even, so with spacing 8 a value of 20 becomes 16 and 28 becomes 32. Callers clamp
    ''' afterwards.
    ''' </summary>
    Private Function SnapValue(value As Integer) As Integer
        Return If(snap.Checked, CInt(value / CDbl(spacing.Value)) * CInt(spacing.Value), value)
    End Function

    Private Sub UpdateStatus()
        ' Compares every pair of fields, so the cost grows with the square of the count, and it
        ' runs on every drag move. PublishForm itself does not check for overlap.
        Dim overlap As Boolean = fields.Any(Function(a) fields.Any(Function(b) b IsNot a AndAlso a.Bounds.IntersectsWith(b.Bounds)))
        status.ForeColor = If(overlap, Color.Firebrick, UiKit.Muted)
        status.Text = If(overlap, "Fields overlap — adjust before publishing",
                      If(selected Is Nothing, fields.Count.ToString & " fields",
                      fields.Count.ToString & " fields  •  " & selected.Width.ToString & " × " & selected.Height.ToString & " px  •  X " & selected.X.ToString & ", Y " & selected.Y.ToString))
    End Sub

    Private Sub EditChoices()
        If selected Is Nothing Then Exit Sub
        ' An asset-issue field keeps a single category, or "*" for any, in Choices instead of an
        ' option list. An empty Choices is offered as "*".
        If selected.InputKind = PersonnelInputKind.AssetIssue Then
            Using dialog As New EditorDialog("Asset issuance field")
                Dim category As ComboBox =
                    dialog.ChoiceField("Restrict the available items to a category",
                                       New String() {"*"}.Concat(AssetStore.Categories),
                                       If(selected.Choices = "", "*", selected.Choices))
                dialog.Submit(Sub() selected.Choices = category.Text, "Apply category")
                If dialog.ShowDialog(Me) = DialogResult.OK Then Rebuild(selected)
            End Using
            Exit Sub
        End If
        ' Any other kind opens an inline editor. Options are stored in Choices joined by "|" and
        ' shown here one per line.
        Using choicesDialog As New WorkforceForm With {.Text = "Dropdown list options", .Size = New Size(470, 480),
                                                       .MinimumSize = New Size(360, 320), .StartPosition = FormStartPosition.CenterParent,
                                                       .BackColor = UiKit.Background, .Padding = New Padding(12)}
            Dim help As Label = UiKit.Label("Enter one choice per line. At least two distinct choices are required.",
                                            10, True, UiKit.Forest)
            help.Dock = DockStyle.Top : help.AutoSize = False : help.Height = 48
            Dim editor As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill,
                                            .MaxLength = 4000, .Text = selected.Choices.Replace("|", vbCrLf)},
                buttons As FlowLayoutPanel = UiKit.Toolbar(DockStyle.Bottom, Nothing)
            Dim apply As Button = UiKit.Button("Apply options", True, 145), cancel As Button = UiKit.Button("Cancel", False, 100)
            buttons.Controls.AddRange({apply, cancel})
            AddHandler apply.Click,
                Sub()
                    ' Lines are trimmed, blanks dropped and exact duplicates removed. Distinct is
                    ' case-sensitive, so "Good", " good" and "Good" leave "Good" and "good".
                    Dim options = editor.Lines.Select(Function(v) v.Trim).Where(Function(v) v <> "").Distinct.ToArray()
                    ' A bar inside an option would clash with the "|" separator in Choices, so
                    ' such input is refused and the dialog stays open for correction.
                    If options.Length < 2 OrElse options.Any(Function(v) v.Contains("|")) Then _
                        UiKit.ErrorBox(New ArgumentException("Enter two or more distinct options, without vertical bars.")) : Exit Sub
                    ' Applying options also turns the field into a Dropdown, whatever its kind was
                    ' before.
                    selected.Choices = String.Join("|", options) : selected.InputKind = PersonnelInputKind.Dropdown
                    choicesDialog.DialogResult = DialogResult.OK
                End Sub
            AddHandler cancel.Click, Sub() choicesDialog.DialogResult = DialogResult.Cancel
            ' The Fill editor is added first, so the Bottom toolbar and Top label added after it
            ' claim their edges before it fills the rest.
            choicesDialog.Controls.Add(editor) : choicesDialog.Controls.Add(buttons) : choicesDialog.Controls.Add(help)
            If choicesDialog.ShowDialog(Me) = DialogResult.OK Then Rebuild(selected)
        End Using
    End Sub
    ''' <summary>
    ''' Read-only rendering of the current fields with non-edit cards, added in reading order;
    ''' sample answers go nowhere.
    ''' </summary>
    Private Sub ShowPreview()
        Using preview As New WorkforceForm With {.Text = "Published layout preview — sample answers are not saved",
                                                 .Size = New Size(1120, 730), .StartPosition = FormStartPosition.CenterParent,
                                                 .BackColor = UiKit.Background}
            Dim previewScroll As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True},
                host As Panel = PersonnelFieldCard.CreateCanvas(fields)
            For Each field In fields.OrderBy(Function(item) item.Y).ThenBy(Function(item) item.X)
                host.Controls.Add(New PersonnelFieldCard(field, "", False))
            Next
            ' The scroll range is exactly the size CreateCanvas gave, without the editor's extra
            ' margin.
            previewScroll.AutoScrollMinSize = host.Size : previewScroll.Controls.Add(host) : preview.Controls.Add(previewScroll) : preview.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' For personnel forms, ids present at load but now missing are sent as removed; operations
    ''' forms send only the submission with the stored form and version ids. Any exception is shown
    ''' and the dialog stays open, so the user can retry.
    ''' </summary>
    Private Sub PublishForm()
        Try
            Dim removedIds() As String = oldIds.Where(Function(id) id <> "" AndAlso Not fields.Any(Function(f) f.Id = id)).ToArray
            If operationMode Then
                OperationsStore.PublishOperationsForm(session, operationFormId, operationVersion, PublishedName,
                                                      scopeBox.Text, PersonnelFieldLayout.Submission(fields))
            Else
                PersonnelTemplates.Publish(session, employeeId, oldName, PublishedName, scopeBox.Text, target.Text,
                                           PersonnelFieldLayout.Submission(fields), removedIds)
            End If
            DialogResult = DialogResult.OK
        Catch ex As Exception
            UiKit.ErrorBox(ex)
        End Try
    End Sub
End Class
