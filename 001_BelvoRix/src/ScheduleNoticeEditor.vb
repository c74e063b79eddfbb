Imports System.Globalization
Imports System.Windows.Forms

Friend NotInheritable Class ScheduleNoticeEditor
    Inherits WorkforceForm

    Private ReadOnly dateBox As DateTimePicker
    Private ReadOnly titleBox As TextBox
    Private ReadOnly detailsBox As TextBox
    ''' <summary>
    ''' Starts as the same colour DecodeColor returns for unreadable input, and is replaced by an
    ''' existing notice's colour or by the colour dialog.
    ''' </summary>
    Private chosenColor As Color = Color.FromArgb(235, 220, 249)

    ''' <summary>
    ''' Accepts only a hash followed by six hex digits, so "#336699" parses to 0x336699, giving R
    ''' 51, G 102, B 153. Null, a wrong length, a missing hash or non-hex digits all return the
    ''' default notice colour.
    ''' </summary>
    Public Shared Function DecodeColor(hex As String) As Color
        If hex IsNot Nothing AndAlso hex.Length = 7 AndAlso hex(0) = "#"c Then
            Dim n As Integer
            If Integer.TryParse(hex.Substring(1), NumberStyles.HexNumber, CultureInfo.InvariantCulture, n) Then _
             Return Color.FromArgb((n >> 16) And 255, (n >> 8) And 255, n And 255)
        End If
        Return Color.FromArgb(235, 220, 249)
    End Function

    ''' <summary>
    ''' Only the date part is returned, so any time held by the picker is dropped.
    ''' </summary>
    Public ReadOnly Property NoticeDay As Date
        Get
            Return dateBox.Value.Date
        End Get
    End Property

    Public ReadOnly Property NoticeTitle As String
        Get
            Return titleBox.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property NoticeText As String
        Get
            Return detailsBox.Text.Trim()
        End Get
    End Property

    ''' <summary>
    ''' Each channel is formatted as two zero-padded uppercase hex digits, so R 5, G 160, B 255
    ''' gives "#05A0FF", which DecodeColor reads back as the same colour.
    ''' </summary>
    Public ReadOnly Property ColorHex As String
        Get
            Return "#" & chosenColor.R.ToString("X2") & chosenColor.G.ToString("X2") & chosenColor.B.ToString("X2")
        End Get
    End Property

    ''' <summary>
    ''' Nothing is stored here: the Save button only closes the dialog with OK, and the entered
    ''' values are exposed through NoticeDay, NoticeTitle, NoticeText and ColorHex.
    ''' </summary>
    Public Sub New(day As Date, Optional existing As DataRow = Nothing)
        Text = "Schedule notice"
        ClientSize = New Size(530, 435)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White
        Font = UiKit.F(10)

        Dim head = UiKit.Label("Public schedule notice", 16, True)
        head.Location = New Point(22, 12)
        Dim body = UiKit.Label("Visible to all employees • not a private HR note", 9, False, UiKit.Muted)
        body.Location = New Point(22, 46)

        Dim dayLabel = UiKit.Label("DATE", 9, True)
        dayLabel.Location = New Point(22, 79)
        ' The picker opens on the day passed in and shows it as month-day-year.
        dateBox = New WorkforceDatePicker With {.Location = New Point(22, 99), .Width = 480, .Value = day, .Format = DateTimePickerFormat.Custom, .CustomFormat = "MM-dd-yyyy"}
        Dim titleLabel = UiKit.Label("TITLE", 9, True)
        titleLabel.Location = New Point(22, 135)
        titleBox = UiKit.Input("Training, briefing or schedule change", 480)
        titleBox.Location = New Point(22, 155)
        titleBox.MaxLength = 100
        Dim messageLabel = UiKit.Label("MESSAGE", 9, True)
        messageLabel.Location = New Point(22, 191)
        detailsBox = UiKit.Input("Instructions or announcements", 480)
        detailsBox.Location = New Point(22, 211)
        detailsBox.Multiline = True
        detailsBox.Height = 85
        detailsBox.MaxLength = 2000
        detailsBox.ScrollBars = ScrollBars.Vertical
        Dim colorButton = UiKit.Button("Choose any color", False, 155)
        colorButton.Location = New Point(22, 308)
        Dim preview = New Label With {.Location = New Point(190, 308), .Size = New Size(312, 35), .TextAlign = ContentAlignment.MiddleCenter, .Text = "Notice preview"}
        ' When editing, the row's Title, Notes and ColorHex columns fill the form before the
        ' preview is first synced.
        If existing IsNot Nothing Then
            titleBox.Text = CStr(existing("Title")) : detailsBox.Text = CStr(existing("Notes")) : chosenColor = DecodeColor(CStr(existing("ColorHex")))
        End If
        ' The colour button, title edits and the initial call all use this to set the preview to
        ' the chosen colour, a contrasting text colour, and either the trimmed title or the
        ' placeholder text.
        Dim syncPreview As Action = Sub()
                                        preview.BackColor = chosenColor
                                        preview.ForeColor = ModernPaint.ContrastInk(chosenColor)
                                        preview.Text = If(titleBox.Text.Trim() = "", "Notice preview", titleBox.Text.Trim())
                                    End Sub
        AddHandler colorButton.Click, Sub()
                                          Using dialog As New ColorDialog With {.FullOpen = True, .Color = chosenColor}
                                              ' Cancelling the colour dialog leaves chosenColor
                                              ' and the preview unchanged.
                                              If dialog.ShowDialog(Me) = DialogResult.OK Then chosenColor = dialog.Color : syncPreview()
                                          End Using
                                      End Sub
        Dim save = UiKit.Button("Save notice", True, 135)
        save.Location = New Point(365, 379)
        save.DialogResult = DialogResult.OK
        Dim cancel = UiKit.Button("Cancel", False, 100)
        cancel.Location = New Point(255, 379)
        cancel.DialogResult = DialogResult.Cancel
        ' Save stays disabled while the trimmed title is empty, so whitespace alone cannot be
        ' saved. The same check also runs once below for the initial or prefilled title.
        AddHandler titleBox.TextChanged, Sub()
                                             save.Enabled = NoticeTitle <> ""
                                             syncPreview()
                                         End Sub
        save.Enabled = NoticeTitle <> ""
        syncPreview()
        Controls.AddRange(New Control() {head, body, dayLabel, dateBox, titleLabel, titleBox, messageLabel, detailsBox, colorButton, preview, save, cancel})
        AcceptButton = save
        CancelButton = cancel
    End Sub
End Class
