Partial Public Class CoveragePage
    Inherits System.Windows.Forms.UserControl

    Private ReadOnly picker As DateTimePicker
    Private ReadOnly openGrid As DataGridView
    Private ReadOnly eventGrid As DataGridView

End Class
