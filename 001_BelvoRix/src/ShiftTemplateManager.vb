Imports System.Windows.Forms

Friend NotInheritable Class ShiftTemplateManager
    Inherits WorkforceForm

    ''' <summary>
    ''' The session is passed to every store call that changes templates, and the list holds
    ''' template strings read from the store.
    ''' </summary>
    Private ReadOnly session As UserSession, templates As ListBox
    Private ReadOnly nameBox As TextBox, startBox As TextBox, endBox As TextBox

    Public Sub New(s As UserSession)
        session = s
        Text = "Scheduling assistant • shift templates"
        ClientSize = New Size(570, 470)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White
        Font = UiKit.F(10)
        Dim head = UiKit.Label("Reusable shift templates", 16, True)
        head.Location = New Point(20, 12)
        Dim info = UiKit.Label("Removing a template never deletes assigned shifts.", 9, False, UiKit.Muted)
        info.Location = New Point(20, 48)
        templates = New ListBox With {.Location = New Point(20, 78), .Size = New Size(530, 180), .IntegralHeight = False}
        Dim remove = UiKit.Button("Remove selected", False, 155)
        remove.Location = New Point(395, 268)
        ' Does nothing when no item is selected. The selected string is passed whole to the store,
        ' and the list reloads only if removal succeeds; any exception is shown and the list is
        ' kept as it is.
        AddHandler remove.Click, Sub()
                                     If templates.SelectedItem IsNot Nothing Then
                                         Try
                                             LookupStore.RemoveShiftTemplate(session, CStr(templates.SelectedItem))
                                             ReloadList()
                                             UiKit.Notify("Template removed from assistant.")
                                         Catch ex As Exception
                                             UiKit.ErrorBox(ex)
                                         End Try
                                     End If
                                 End Sub
        Dim nameLabel = UiKit.Label("TEMPLATE NAME", 9, True)
        nameLabel.Location = New Point(20, 314)
        nameBox = UiKit.Input("Custom shift", 250)
        nameBox.Location = New Point(20, 337)
        nameBox.MaxLength = 80
        Dim startLabel = UiKit.Label("START", 9, True)
        startLabel.Location = New Point(282, 314)
        Dim endLabel = UiKit.Label("END", 9, True)
        endLabel.Location = New Point(418, 314)
        ' Start and end times are plain text boxes prefilled with 0600 and 1800, and their text is
        ' passed to the store without any parsing here.
        startBox = UiKit.Input("0600", 120)
        startBox.Location = New Point(282, 337)
        startBox.Text = "0600"
        endBox = UiKit.Input("1800", 120)
        endBox.Location = New Point(418, 337)
        endBox.Text = "1800"
        Dim save = UiKit.Button("Save / restore template", True, 205)
        save.Location = New Point(20, 393)
        Dim done = UiKit.Button("Done", False, 100)
        done.Location = New Point(450, 393)
        done.DialogResult = DialogResult.OK
        AddHandler save.Click, Sub()
                                   Try
                                       ' The raw box text goes to the store. If the call throws,
                                       ' the error is shown and the list is not reloaded, so the
                                       ' typed values stay in place for correction.
                                       LookupStore.SaveShiftTemplate(session, nameBox.Text, startBox.Text, endBox.Text)
                                       ReloadList()
                                       UiKit.Notify("Template saved.")
                                   Catch ex As Exception
                                       UiKit.ErrorBox(ex)
                                   End Try
                               End Sub
        ' Selecting a template copies it into the editor boxes so it can be changed and saved
        ' again.
        AddHandler templates.SelectedIndexChanged, Sub()
                                                       If templates.SelectedItem IsNot Nothing Then
                                                           ' Items are split as name|start|end, and an item
                                                           ' without exactly three parts leaves the boxes
                                                           ' untouched. The Nothing check matters because
                                                           ' clearing the list during a reload can raise this
                                                           ' event with no selection.
                                                           Dim parts = CStr(templates.SelectedItem).Split("|"c)
                                                           If parts.Length = 3 Then nameBox.Text = parts(0) : startBox.Text = parts(1) : endBox.Text = parts(2)
                                                       End If
                                                   End Sub
        Controls.AddRange(New Control() {head, info, templates, remove, nameLabel, nameBox, startLabel, startBox, endLabel, endBox, save, done})
        ReloadList()
    End Sub

    Private Sub ReloadList()
        ' Clearing first keeps the list an exact copy of the store's "Shift template" values
        ' instead of adding duplicates on each reload, and it also drops the current selection.
        templates.Items.Clear()
        templates.Items.AddRange(LookupStore.Values("Shift template").ToArray())
    End Sub
End Class
