<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class BenefitCreditDialog
    Inherits WorkforceForm

    Private titleLabel As Label
    Private subtitleLabel As Label
    Private header As Panel
    Private employeeLabel As Label
    Private dateCaption As Label
    Private dateBox As WorkforceDatePicker
    Private dateHint As Label
    Private creditScrollPanel As Panel
    Private creditGrid As TableLayoutPanel
    Private footer As TableLayoutPanel
    Private reason As CueTextBox
    Private apply As Button
    Private cancel As Button
    Private reset As Button
    Private totalLabel As Label

    Private Sub InitializeComponent()
        titleLabel = New Label()
        subtitleLabel = New Label()
        header = New Panel()
        employeeLabel = New Label()
        dateCaption = New Label()
        dateBox = New WorkforceDatePicker()
        dateHint = New Label()
        creditScrollPanel = New Panel()
        creditGrid = New TableLayoutPanel()
        footer = New TableLayoutPanel()
        reason = New CueTextBox()
        apply = New Button()
        cancel = New Button()
        reset = New Button()
        totalLabel = New Label()
        SuspendLayout()
        header.SuspendLayout()
        footer.SuspendLayout()
        creditGrid.SuspendLayout()
        ' 
        ' titleLabel
        ' 
        titleLabel.Font = New Font("Segoe UI", 21F, FontStyle.Bold)
        titleLabel.ForeColor = Color.White
        titleLabel.Location = New Point(20, 15)
        titleLabel.Size = New Size(660, 42)
        titleLabel.Text = "Credit benefit hours"
        ' 
        ' subtitleLabel
        ' 
        subtitleLabel.ForeColor = Color.FromArgb(CByte(232), CByte(209), CByte(155))
        subtitleLabel.Font = New Font("Segoe UI", 10F, FontStyle.Bold)
        subtitleLabel.Location = New Point(23, 58)
        subtitleLabel.Size = New Size(650, 25)
        subtitleLabel.Text = "BENEFITS / AUTHORIZED ADJUSTMENTS"
        ' 
        ' header
        ' 
        header.BackColor = Color.FromArgb(CByte(61), CByte(39), CByte(92))
        header.Controls.Add(titleLabel)
        header.Controls.Add(subtitleLabel)
        header.Controls.Add(employeeLabel)
        header.Controls.Add(dateCaption)
        header.Controls.Add(dateBox)
        header.Controls.Add(dateHint)
        header.Dock = DockStyle.Top
        header.Height = 178
        ' 
        ' employeeLabel
        ' 
        employeeLabel.Font = New Font("Segoe UI", 12F, FontStyle.Bold)
        employeeLabel.ForeColor = Color.White
        employeeLabel.Location = New Point(23, 99)
        employeeLabel.Size = New Size(395, 30)
        employeeLabel.Text = "Employee • selected record"
        ' 
        ' dateCaption
        ' 
        dateCaption.ForeColor = Color.White
        dateCaption.Location = New Point(425, 103)
        dateCaption.Size = New Size(115, 25)
        dateCaption.Text = "Effective date"
        ' 
        ' dateBox
        ' 
        dateBox.Format = DateTimePickerFormat.Custom
        dateBox.CustomFormat = "MM-dd-yyyy"
        dateBox.Location = New Point(545, 98)
        dateBox.Size = New Size(150, 30)
        ' 
        ' dateHint
        ' 
        dateHint.ForeColor = Color.White
        dateHint.Location = New Point(23, 139)
        dateHint.Size = New Size(650, 25)
        dateHint.Text = "Choose when the credits become effective."
        ' 
        ' creditScrollPanel
        ' 
        creditScrollPanel.AutoScroll = True
        creditScrollPanel.Controls.Add(creditGrid)
        creditScrollPanel.Dock = DockStyle.Fill
        creditScrollPanel.Padding = New Padding(12)
        ' 
        ' creditGrid
        ' 
        creditGrid.AutoSize = True
        creditGrid.AutoSizeMode = AutoSizeMode.GrowOnly
        creditGrid.BackColor = Color.White
        creditGrid.ColumnCount = 4
        creditGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34F))
        creditGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 22F))
        creditGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 22F))
        creditGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 22F))
        creditGrid.Controls.Add(New Label() With {.Text = "Benefit category", .AutoSize = True}, 0, 0)
        creditGrid.Controls.Add(New Label() With {.Text = "Available today", .AutoSize = True}, 1, 0)
        creditGrid.Controls.Add(New Label() With {.Text = "Hours to add", .AutoSize = True}, 2, 0)
        creditGrid.Controls.Add(New Label() With {.Text = "Today + credit", .AutoSize = True}, 3, 0)
        creditGrid.Dock = DockStyle.Top
        creditGrid.Padding = New Padding(14)
        creditGrid.RowCount = 1
        ' 
        ' footer
        ' 
        footer.BackColor = Color.White
        footer.ColumnCount = 4
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 115F))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170F))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100F))
        footer.Controls.Add(reason, 0, 0)
        footer.Controls.Add(totalLabel, 0, 1)
        footer.Controls.Add(reset, 1, 1)
        footer.Controls.Add(apply, 2, 1)
        footer.Controls.Add(cancel, 3, 1)
        footer.Dock = DockStyle.Bottom
        footer.Height = 124
        footer.Padding = New Padding(12)
        footer.RowCount = 2
        footer.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        footer.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        footer.SetColumnSpan(reason, 4)
        ' 
        ' reason
        ' 
        reason.Dock = DockStyle.Fill
        reason.Margin = New Padding(3, 8, 3, 3)
        reason.MaxLength = 1000
        reason.PlaceholderText = "Reason / authorization (required)"
        ' 
        ' totalLabel
        ' 
        totalLabel.Dock = DockStyle.Fill
        totalLabel.Font = New Font("Segoe UI", 14F, FontStyle.Bold)
        totalLabel.ForeColor = Color.FromArgb(CByte(83), CByte(48), CByte(135))
        totalLabel.Text = "0.00 h to credit"
        totalLabel.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' reset
        ' 
        reset.Dock = DockStyle.Fill
        reset.FlatStyle = FlatStyle.Flat
        reset.Text = "Clear all"
        ' 
        ' apply
        ' 
        apply.BackColor = Color.FromArgb(CByte(101), CByte(61), CByte(161))
        apply.Dock = DockStyle.Fill
        apply.FlatStyle = FlatStyle.Flat
        apply.ForeColor = Color.White
        apply.Text = "Add hours now"
        ' 
        ' cancel
        ' 
        cancel.Dock = DockStyle.Fill
        cancel.DialogResult = DialogResult.Cancel
        cancel.FlatStyle = FlatStyle.Flat
        cancel.Text = "Cancel"
        ' 
        ' BenefitCreditDialog
        ' 
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(245), CByte(242), CByte(249))
        CancelButton = cancel
        ClientSize = New Size(810, 710)
        Controls.Add(creditScrollPanel)
        Controls.Add(footer)
        Controls.Add(header)
        Font = New Font("Segoe UI", 10F)
        MinimumSize = New Size(750, 520)
        StartPosition = FormStartPosition.CenterParent
        Text = "Benefit credit center"
        creditGrid.ResumeLayout(False)
        creditGrid.PerformLayout()
        footer.ResumeLayout(False)
        footer.PerformLayout()
        header.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

End Class
