Imports System.Drawing
Imports System.Windows.Forms

Friend NotInheritable Class FormDeleteConfirmation

    Public Sub New()
    End Sub

    ''' <summary>
    ''' This returns True only when the dialog closes with OK and the acknowledgement is ticked.
    ''' Cancel, Escape and the title-bar close button all give False.
    ''' </summary>
    Public Shared Function Ask(ByVal owner As IWin32Window, ByVal formTitle As String) As Boolean
        Using dialog As New WorkforceForm() With {
            .Text = "Delete published form",
            .ClientSize = New Size(540, 275),
            .StartPosition = FormStartPosition.CenterParent,
            .BackColor = UiKit.Background,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False,
            .MinimizeBox = False
        }
            Dim deleteButton As Button = Nothing
            Dim acknowledgement As CheckBox = Nothing
            ' The rows are a fixed 48-pixel title row, a detail row that takes all remaining
            ' height, and two auto-sized rows for the checkbox and the buttons.
            Dim content As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(18), .ColumnCount = 1, .RowCount = 4}
            With content
                .RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
                .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                .RowStyles.Add(New RowStyle())
                .RowStyles.Add(New RowStyle())
            End With
            Dim title = UiKit.Label("Remove published form?", 16, True, Color.Firebrick)
            Dim detail As New Label() With {
                .Dock = DockStyle.Fill,
                .Text = formTitle & vbCrLf & "This removes the form from future use. Existing answers and issued assignment versions are retained.",
                .Font = UiKit.F(10, False)
            }
            acknowledgement = New CheckBox() With {.Text = "I understand and want to delete this form.", .AutoSize = True, .Font = UiKit.F(10, True)}
            Dim footer = UiKit.Toolbar(DockStyle.Fill)
            deleteButton = UiKit.Button("Yes, delete", True, 130)
            Dim cancelButton = UiKit.Button("Cancel", False, 100)
            deleteButton.BackColor = Color.Firebrick
            ' The delete button starts disabled. The CheckedChanged handler enables it only while
            ' the acknowledgement box is ticked.
            deleteButton.Enabled = False
            ' On a modal form, a button with a DialogResult closes the dialog and returns that
            ' result.
            deleteButton.DialogResult = System.Windows.Forms.DialogResult.OK
            cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
            AddHandler acknowledgement.CheckedChanged, Sub() deleteButton.Enabled = acknowledgement.Checked
            footer.Controls.AddRange(New Control() {cancelButton, deleteButton})
            content.Controls.Add(title, 0, 0) : content.Controls.Add(detail, 0, 1) : content.Controls.Add(acknowledgement, 0, 2) : content.Controls.Add(footer, 0, 3)
            ' Setting CancelButton lets the Escape key close the dialog with Cancel.
            dialog.Controls.Add(content) : dialog.CancelButton = cancelButton
            ' The acknowledgement is read after ShowDialog returns but before Using disposes the
            ' dialog. This is a second check on top of the OK result.
            Return dialog.ShowDialog(owner) = System.Windows.Forms.DialogResult.OK AndAlso acknowledgement.Checked
        End Using
    End Function
End Class
