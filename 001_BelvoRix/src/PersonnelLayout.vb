Imports System.ComponentModel

Friend NotInheritable Class PersonnelFieldLayout
    ''' <summary>
    ''' Empty until it is read from a row's "Id" column, and written back unchanged by Submission.
    ''' </summary>
    <Browsable(False)> Public Property Id As String = ""
    <Category("1. Field"), DisplayName("Field label")> Public Property Label As String = "New field"
    <Category("1. Field"), DisplayName("Input type")> Public Property InputKind As PersonnelInputKind = PersonnelInputKind.[Text]
    <Category("1. Field"), Description("Separate dropdown choices with | (vertical bar).")> Public Property Choices As String = ""
    <Category("1. Field"), Description("A required answer must be filled before saving personnel information.")> Public Property Required As Boolean
    <Category("1. Field"), DisplayName("Placeholder")> Public Property Placeholder As String = ""
    <Category("1. Field"), DisplayName("Help / instructions")> Public Property HelpText As String = ""
    <Category("2. Layout"), DisplayName("Left (px)")> Public Property X As Integer = 16
    <Category("2. Layout"), DisplayName("Top (px)")> Public Property Y As Integer = 16
    <Category("2. Layout"), DisplayName("Width (px)")> Public Property Width As Integer = 320
    <Category("2. Layout"), DisplayName("Height (px)")> Public Property Height As Integer = 96

    ''' <summary>
    ''' Gives the string stored in the "FieldKind" column and checked by the card. FromRow maps the
    ''' same strings back to InputKind, and Submission writes AssetIssue out as "List".
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property Kind As String
        Get
            Select Case InputKind
                Case PersonnelInputKind.DateValue : Return "Date"
                Case PersonnelInputKind.YesNo : Return "Yes/No"
                Case PersonnelInputKind.Dropdown : Return "List"
                Case PersonnelInputKind.AssetIssue : Return "AssetIssue"
                Case Else : Return InputKind.ToString()
            End Select
        End Get
    End Property

    ''' <summary>
    ''' defaultY positions the field only when the row has no saved layout. Rows with a non-null
    ''' "LayoutX" take their position, size, required flag, placeholder and help text from the row.
    ''' A "FieldKind" outside the listed cases keeps the Text default.
    ''' </summary>
    Public Shared Function FromRow(row As DataRow, defaultY As Integer) As PersonnelFieldLayout
        Dim field As New PersonnelFieldLayout With {
            .Id = CStr(row("Id")), .Label = CStr(row("Label")),
            .Choices = CStr(row("Choices")).Replace(vbCrLf, "|").Replace(vbLf, "|")}
        Select Case CStr(row("FieldKind"))
            Case "Date" : field.InputKind = PersonnelInputKind.DateValue
            Case "Yes/No" : field.InputKind = PersonnelInputKind.YesNo
            ' A list that AssetStore.IsAssetField accepts becomes AssetIssue, and its Choices are
            ' replaced by the AssetStore.FieldCategory result. Any other list becomes a Dropdown.
            Case "List" : If AssetStore.IsAssetField("List", field.Choices) Then field.InputKind = PersonnelInputKind.AssetIssue : field.Choices = AssetStore.FieldCategory(field.Choices) Else field.InputKind = PersonnelInputKind.Dropdown
            Case "Number" : field.InputKind = PersonnelInputKind.Number
            Case "Multiline" : field.InputKind = PersonnelInputKind.Multiline
        End Select
        ' These defaults apply to fields without a saved layout: width 640, and height 144 for
        ' Multiline or 96 otherwise. The block below replaces them when layout columns are
        ' present.
        field.Y = defaultY : field.Width = 640 : field.Height = If(field.InputKind = PersonnelInputKind.Multiline, 144, 96)
        If row.Table.Columns.Contains("LayoutX") AndAlso Not row.IsNull("LayoutX") Then
            field.X = CInt(row("LayoutX")) : field.Y = CInt(row("LayoutY")) : field.Width = CInt(row("LayoutWidth")) : field.Height = CInt(row("LayoutHeight"))
            ' IsRequired is read only inside this block, so a row without layout data always loads
            ' as not required.
            field.Required = CInt(row("IsRequired")) <> 0
            field.Placeholder = CStr(row("Placeholder")) : field.HelpText = CStr(row("HelpText"))
        End If
        field.ClampBounds()
        Return field
    End Function
    ''' <summary>
    ''' Width is clamped before X because X's upper limit depends on it. For example, a width of
    ''' 2000 becomes 1600, so X can be at most 200. Because Width is at most 1600, the X range is
    ''' never empty.
    ''' </summary>
    Public Sub ClampBounds()
        Width = Math.Max(160, Math.Min(1600, Width))
        ' The minimum height is 112 for Multiline and 88 for every other kind. The maximum is 600
        ' for all kinds.
        Height = Math.Max(If(InputKind = PersonnelInputKind.Multiline, 112, 88), Math.Min(600, Height))
        X = Math.Max(0, Math.Min(1800 - Width, X))
        Y = Math.Max(0, Math.Min(60000 - Height, Y))
    End Sub
    ''' <summary>
    ''' Returns an empty list for a null array.
    ''' </summary>
    Public Shared Function ReadFields(rows As DataRow()) As List(Of PersonnelFieldLayout)
        Dim fields As New List(Of PersonnelFieldLayout)
        Dim nextY = 16
        If rows Is Nothing Then Return fields
        ' Positioned fields keep their saved X/Y order; older fields then continue down with a compatible default layout.
        For Each row In rows
            If row.Table.Columns.Contains("LayoutX") AndAlso Not row.IsNull("LayoutX") Then
                Dim field = FromRow(row, 16)
                fields.Add(field)
                ' nextY ends up 8 px below the lowest positioned field. For example, a field at
                ' Y=100 with Height=96 gives nextY=204.
                nextY = Math.Max(nextY, field.Y + field.Height + 8)
            End If
        Next
        For Each row In rows
            If Not row.Table.Columns.Contains("LayoutX") OrElse row.IsNull("LayoutX") Then
                ' Each unpositioned field is stacked at nextY with an 8 px gap. Continuing the
                ' example, a 96-high field is placed at 204 and moves nextY to 308.
                Dim field = FromRow(row, nextY)
                fields.Add(field)
                nextY += field.Height + 8
            End If
        Next
        ' Sorting by Y then X mixes both groups into top-to-bottom, left-to-right order.
        Return fields.OrderBy(Function(f) f.Y).ThenBy(Function(f) f.X).ToList()
    End Function
    Public Shared Function Submission(fields As IEnumerable(Of PersonnelFieldLayout)) As DataTable
        Dim t As New DataTable
        For Each p In {"Id", "Label", "FieldKind", "Choices", "Placeholder", "HelpText"} : t.Columns.Add(p, GetType(String)) : Next
        For Each p In {"LayoutX", "LayoutY", "LayoutWidth", "LayoutHeight", "IsRequired"} : t.Columns.Add(p, GetType(Integer)) : Next
        ' An AssetIssue field is stored as kind "List" with Choices "@ASSET:" plus its category,
        ' or "*" when the category is blank. Other fields store their "|"-separated choices as
        ' LF-separated lines.
        For Each f In fields : t.Rows.Add(f.Id, f.Label, If(f.Kind = "AssetIssue", "List", f.Kind), If(f.Kind = "AssetIssue", "@ASSET:" & If(f.Choices.Trim() = "", "*", f.Choices.Trim()), f.Choices.Replace("|", vbLf)), f.Placeholder, f.HelpText, f.X, f.Y, f.Width, f.Height, If(f.Required, 1, 0)) : Next
        Return t
    End Function
    Public Function Bounds() As Rectangle
        Return New Rectangle(X, Y, Width, Height)
    End Function
End Class

''' <summary>A field card on the personnel form canvas (answer box that is disabled while editing the form).</summary>
Friend NotInheritable Class PersonnelFieldCard
    Inherits Panel
    ''' <summary>
    ''' The answer box's type depends on the field kind: a read-only TextBox for AssetIssue, a combo
    ''' box for List and Yes/No, or a TextBox otherwise.
    ''' </summary>
    Public ReadOnly AnswerControl As Control
    Public ReadOnly Heading As Label
    Public ReadOnly ResizeGrip As Label
    ''' <summary>
    ''' Kept so that LayoutContents can read the field's kind and help text on every resize.
    ''' </summary>
    Private ReadOnly definition As PersonnelFieldLayout

    ''' <summary>
    ''' design disables the answer box, shows the resize grip and gives the heading a move cursor.
    ''' </summary>
    Public Sub New(f As PersonnelFieldLayout, value As String, design As Boolean)
        ' SetBounds here raises OnResize before Heading and the other read-only controls are
        ' assigned. This is why OnResize checks them for Nothing.
        definition = f : BackColor = Color.White : BorderStyle = BorderStyle.FixedSingle : SetBounds(f.X, f.Y, f.Width, f.Height)
        Heading = UiKit.Label(f.Label & If(f.Required, " *", ""), 10, True, UiKit.Forest) : Heading.AutoSize = False : Heading.AutoEllipsis = True : Heading.BackColor = UiKit.Mint : Heading.TextAlign = ContentAlignment.MiddleLeft : Controls.Add(Heading)
        If f.Kind = "AssetIssue" Then
            Dim box As New CueTextBox With {.Text = value, .ReadOnly = True, .PlaceholderText = "Click to issue asset (authorized users)", .Font = UiKit.F(10, False), .BackColor = Color.FromArgb(242, 233, 251), .Cursor = Cursors.Hand}
            AnswerControl = box
        ElseIf f.Kind = "List" OrElse f.Kind = "Yes/No" Then
            Dim box = UiKit.Combo(220)
            box.Items.Add("")
            ' Choices are split on "|", LF or CR, then trimmed, and empty or duplicate entries are
            ' dropped. The blank first item lets an empty answer match.
            For Each choice In If(f.Kind = "Yes/No", New String() {"Yes", "No"}, f.Choices.Split(New Char() {"|"c, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)).Select(Function(v) v.Trim()).Where(Function(v) v <> "").Distinct() : box.Items.Add(choice) : Next
            ' A saved value that is not among the choices is added, so SelectedItem can still show
            ' it.
            If Not box.Items.Contains(value) Then box.Items.Add(value)
            box.SelectedItem = value : AnswerControl = box
        Else
            Dim box As New CueTextBox With {.Text = value, .Multiline = (f.Kind = "Multiline"), .MaxLength = 4000, .Font = UiKit.F(10, False), .BorderStyle = BorderStyle.FixedSingle, .PlaceholderText = If(f.Placeholder <> "", f.Placeholder, If(f.Kind = "Date", "YYYY-MM-DD", "")), .ScrollBars = If(f.Kind = "Multiline", ScrollBars.Vertical, ScrollBars.None)}
            AnswerControl = box
        End If
        AnswerControl.Enabled = Not design : Controls.Add(AnswerControl)
        ' The name "FieldHelp" is how LayoutContents finds this label again.
        Dim help = UiKit.Label(f.HelpText, 8.5F, False, UiKit.Muted) : help.Name = "FieldHelp" : help.AutoSize = False : help.AutoEllipsis = True : Controls.Add(help)
        ResizeGrip = UiKit.Label("◢", 12, True, UiKit.Green) : ResizeGrip.AutoSize = False : ResizeGrip.Visible = design : ResizeGrip.Cursor = Cursors.SizeNWSE : Controls.Add(ResizeGrip)
        If design Then Heading.Cursor = Cursors.SizeAll
        LayoutContents()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e) : If Heading IsNot Nothing AndAlso AnswerControl IsNot Nothing AndAlso ResizeGrip IsNot Nothing Then LayoutContents()
    End Sub
    Private Sub LayoutContents()
        Heading.SetBounds(0, 0, ClientSize.Width, 27)
        Dim help = Controls("FieldHelp")
        ' Space reserved below a Multiline box: 24 px when there is help text, 10 px when there is
        ' not. For example, a client height of 142 with help text gives a box height of 142 − 34 −
        ' 24 = 84.
        Dim helpHeight = If(definition.HelpText = "", 10, 24)
        ' Only Multiline boxes stretch to fill the card. Other boxes keep their preferred height.
        AnswerControl.SetBounds(9, 34, Math.Max(20, ClientSize.Width - 18), If(definition.Kind = "Multiline", Math.Max(24, ClientSize.Height - 34 - helpHeight), AnswerControl.PreferredSize.Height))
        If help IsNot Nothing Then help.SetBounds(9, ClientSize.Height - 23, Math.Max(20, ClientSize.Width - 30), 20)
        ' BringToFront keeps the grip above the answer box when the two overlap.
        ResizeGrip.SetBounds(ClientSize.Width - 20, ClientSize.Height - 20, 19, 19) : ResizeGrip.BringToFront()
    End Sub

    Public Shared Function CreateCanvas(fields As IEnumerable(Of PersonnelFieldLayout)) As Panel
        Dim fieldArray = fields.ToArray()
        ' The canvas is at least 760 × 420 and grows to the right and bottom edges of the fields
        ' plus 16 px. DefaultIfEmpty avoids Max failing on an empty list. For example, a field at
        ' X=16 with Width=640 reaches 672, so the width stays 760.
        Return New Panel With {.BackColor = Color.FromArgb(247, 245, 250), .Size = New Size(Math.Max(760, fieldArray.Select(Function(x) x.X + x.Width + 16).DefaultIfEmpty(760).Max()), Math.Max(420, fieldArray.Select(Function(x) x.Y + x.Height + 16).DefaultIfEmpty(420).Max()))}
    End Function
End Class
