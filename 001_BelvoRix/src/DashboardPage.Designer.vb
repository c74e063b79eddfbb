Partial Public Class DashboardPage
    Inherits System.Windows.Forms.UserControl

    Private ReadOnly periodBox As ComboBox, cards As FlowLayoutPanel, tableGrid As DataGridView

End Class
