Partial Public NotInheritable Class PlannerPage
    Inherits UserControl

    ''' <summary>
    ''' Stepping by CardPitch rather than CardHeight leaves 42 - 37 = 5 units between consecutive
    ''' cards of this height.
    ''' </summary>
    Private Const CardHeight As Integer = 37
    Private Const CardPitch As Integer = 42

    ''' <summary>
    ''' A ReadOnly field can be assigned only in its declaration or a constructor, so the session
    ''' and each ReadOnly control keep the same object for the page's whole lifetime.
    ''' </summary>
    Private ReadOnly session As UserSession
    Private ReadOnly grid As DataGridView
    Private ReadOnly picker As DateTimePicker
    Private ReadOnly summary As Label
    Private ReadOnly selectionContext As Label
    Private ReadOnly periodBox As ComboBox
    Private ReadOnly assistant As Label
    Private ReadOnly palette As FlowLayoutPanel
    Private ReadOnly divisionBox As ComboBox
    Private ReadOnly squadBox As ComboBox
    Private ReadOnly metrics As Label
    Private ReadOnly publish As Button
    Private ReadOnly assist As WorkforceSurface
    Private Shadows ReadOnly layout As TableLayoutPanel
    Private noticeButton As WorkforceButton
    Private ReadOnly pasteBanner As FlowLayoutPanel
    Private ReadOnly pasteMessage As Label
    Private pasteMode As Boolean
    Private suppressClick As Boolean
    ''' <summary>
    ''' Like noticeButton, this table is not ReadOnly and can be swapped for a new instance at any
    ''' time after construction.
    ''' </summary>
    Private rosterAssignments As DataTable
    Private ReadOnly addMenu As ToolStripItem
    Private ReadOnly editMenu As ToolStripItem
    Private ReadOnly copyMenu As ToolStripItem
    Private ReadOnly pasteMenu As ToolStripItem
    Private ReadOnly duplicateMenu As ToolStripItem
    Private ReadOnly statusMenu As ToolStripItem
    Private ReadOnly deleteMenu As ToolStripItem
    Private copiedTile As ShiftTile
    Private menuRow As Integer
    Private menuCol As Integer
    Private selectedTile As ShiftTile
    Private ReadOnly targetBox As NumericUpDown
    Private startDrag As Point
    Private dragTile As ShiftTile
    Private first As Date
    Private selectedDate As Date
    Private hasLoaded As Boolean
    ''' <summary>
    ''' Because this is ReadOnly, the edit permission is fixed once the constructor finishes and
    ''' cannot change while the page stays open.
    ''' </summary>
    Private ReadOnly canEdit As Boolean

    ''' <summary>Shows or hides the assistant column beside the grid, at the panel's 270 pixels.</summary>
    Private Sub ShowAssistant(sender As Object, e As EventArgs)
        assist.Visible = Not assist.Visible
        layout.ColumnStyles(1).Width = If(assist.Visible, 270 + assist.Margin.Horizontal, 0)
    End Sub
End Class
