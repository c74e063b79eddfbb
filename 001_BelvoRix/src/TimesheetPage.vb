Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Globalization

Partial Public NotInheritable Class TimesheetPage
    Inherits UserControl

    Private ReadOnly session As UserSession
    Private ReadOnly employee As ComboBox
    Private ReadOnly period As ComboBox
    Private ReadOnly status As Label
    Private ReadOnly summaryLine As Label
    Private ReadOnly metadata As Label
    Private ReadOnly viewBox As ComboBox
    Private scheduledFirst As Decimal
    Private scheduledSecond As Decimal
    ''' <summary>
    ''' Each tick runs AutoSaveTick every 450 ms while the timer is enabled. The constructor only
    ''' attaches the handler and never starts the timer.
    ''' </summary>
    Private ReadOnly autoSaveTimer As New Timer With {.Interval = 450}
    Private ReadOnly autoSaveLabel As Label
    Private saving As Boolean

    Private ReadOnly cardStrip As FlowLayoutPanel
    Private benefitPreview As DataTable
    Private ReadOnly benefitTips As New ToolTip()
    Private rebuildingCards As Boolean
    Private lastCardWidth As Integer
    Private lastCardText As String = ""
    ''' <summary>
    ''' Layout constants for the summary strip: seven cards, each 52 pixels tall, with a 4-pixel
    ''' margin and at least 145 pixels wide. RebuildCards uses them whenever the strip is resized.
    ''' </summary>
    Private Const SummaryCardCount As Integer = 7
    Private Const SummaryCardHeight As Integer = 52
    Private Const SummaryCardMargin As Integer = 4
    Private Const SummaryMinimumCardWidth As Integer = 145

    Private sectionScroller As Panel
    Private sectionStack As Panel
    Private firstCard As Panel
    Private secondCard As Panel
    Private lastGrid As DataGridView
    Private rememberedScroll As Point
    Private rememberedDay As Date?
    Private rememberedColumn As String = ""
    Private fittingSections As Boolean

    Private ReadOnly reopen As Button
    Private ReadOnly majorSign As Button
    Private ReadOnly stageApprove As Button
    Private ReadOnly stageReject As Button
    Private ReadOnly importButton As Button
    Private ReadOnly exportButton As Button
    Private ReadOnly printButton As Button
    Private ReadOnly topApprove As Button
    Private ReadOnly bottomApprove As Button
    Private ReadOnly topGrid As DataGridView
    Private ReadOnly bottomGrid As DataGridView
    Private ReadOnly topTitle As Label
    Private ReadOnly bottomTitle As Label
    Private ReadOnly picks As New ContextMenuStrip()

    ''' <summary>
    ''' The full set of entry rows for the loaded sheet, with separate lists for the top and bottom
    ''' biweekly grids.
    ''' </summary>
    Private rowsSource As BindingList(Of TimeEntryRecord)
    Private topRows As BindingList(Of TimeEntryRecord)
    Private bottomRows As BindingList(Of TimeEntryRecord)
    Private waitingForFirst As Boolean = True
    Private approvedThrough As String = ""
    ''' <summary>
    ''' While True, selection changes on the employee and period combos are ignored, so setting
    ''' their data source or index from code does not trigger SwitchSelection.
    ''' </summary>
    Private refreshing As Boolean

    Private currentSheet As Long
    Private currentRevision As Integer
    Private currentStatus As String = "Draft"
    Private currentInfo As DataRow
    Private savedFingerprint As String = ""
    Private loadedEmployee, loadedPeriod As Long
    Private NotePresets() As String
    Private HourPresets() As String

    ''' <summary>
    ''' Column name sets used to treat groups of grid columns alike. The four benefit columns are a
    ''' subset of the hour columns, which add MilitaryLeave and OtherEntryHours.
    ''' </summary>
    Private Shared ReadOnly ClockColumns() As String = {"OTStart", "OTEnd"}
    Private Shared ReadOnly BenefitColumns() As String = {"Vacation", "Holiday", "Sick", "Personal"}
    Private Shared ReadOnly HourColumns() As String = {"Vacation", "Holiday", "Sick", "Personal", "MilitaryLeave", "OtherEntryHours"}

    ''' <summary>
    ''' Builds the whole page in code, wires every handler, binds the employee and pay-period lists,
    ''' and loads the first sheet only after binding is finished. The data loads come last because
    ''' their selection events must be muted until both lists are ready.
    ''' </summary>
    Public Sub New(s As UserSession)
        session = s
        DoubleBuffered = True
        ' Double buffering on the control and its painting cuts flicker while the many nested
        ' panels redraw during resizing.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        UiKit.StyleMenu(picks)
        ' The context menu and tooltip are components rather than child controls, so they are not
        ' disposed along with Controls. They are disposed here when the page goes away.
        AddHandler Me.Disposed, Sub(sender, args) picks.Dispose()
        AddHandler Me.Disposed, Sub(sender, args) benefitTips.Dispose()
        ' Note and leave-hour presets are read once, when the page is built. Lookup values added
        ' later appear only on a new page instance.
        NotePresets = LookupStore.Values("Timesheet note")
        HourPresets = LookupStore.Values("Leave hours")
        BackColor = UiKit.Background
        Padding = New Padding(14, 10, 14, 14)

        employee = UiKit.Combo(250)
        period = UiKit.Combo(255)
        viewBox = UiKit.Combo(150)
        viewBox.Items.AddRange(New Object() {"All entries", "Punches only", "Leave only", "Source / audit"})
        ' The index is set before the handler below is attached, so ApplyColumnView does not run
        ' during construction.
        viewBox.SelectedIndex = 0
        AddHandler viewBox.SelectedIndexChanged, Sub(sender, args) ApplyColumnView()

        Dim refreshButton As Button = UiKit.Button("Refresh", False, 110)
        exportButton = UiKit.Button("Export Excel", False, 118)
        printButton = UiKit.Button("Print / preview", False, 130)
        importButton = UiKit.Button("Import Excel", False, 118)
        ' Import is shown only to sessions with the Import permission. Import, export and print
        ' all start disabled, and nothing in this constructor enables them.
        importButton.Visible = Access.Can(session, "Import")
        importButton.Enabled = False
        exportButton.Enabled = False
        printButton.Enabled = False
        AddHandler refreshButton.Click, AddressOf RefreshClicked
        AddHandler exportButton.Click, AddressOf ExportClicked
        AddHandler printButton.Click, AddressOf PrintClicked
        AddHandler importButton.Click, AddressOf ImportClicked

        status = UiKit.Label("DRAFT", 10.0F, True, UiKit.Forest)
        status.AutoSize = False
        status.TextAlign = ContentAlignment.MiddleCenter
        status.Padding = New Padding(14, 0, 14, 0)
        status.Margin = New Padding(0)
        status.Size = New Size(290, 36)
        status.BackColor = Color.FromArgb(243, 235, 253)

        metadata = UiKit.Label("", 9.4F, True, UiKit.Forest)
        metadata.AutoSize = False
        metadata.Dock = DockStyle.Fill
        metadata.TextAlign = ContentAlignment.MiddleLeft
        metadata.Margin = New Padding(0)

        summaryLine = UiKit.Label("", 9.0F, False, UiKit.Muted)
        summaryLine.AutoSize = False
        summaryLine.Dock = DockStyle.Fill
        summaryLine.TextAlign = ContentAlignment.MiddleLeft
        summaryLine.Margin = New Padding(0)

        ' This loop covers only the metadata label. The later loop over the same array sets
        ' AutoEllipsis back to True, so that final value is the one that holds.
        For Each infoLabel As Label In New Label() {metadata}
            infoLabel.AutoEllipsis = False
            infoLabel.UseMnemonic = False
            infoLabel.BackColor = Color.Transparent
        Next

        Dim headerCard As New WorkforceSurface With {.Dock = DockStyle.None, .Height = 238, .BackColor = Color.White, .Padding = New Padding(14, 8, 14, 8), .Margin = New Padding(0)}

        Dim filterRow As New FlowLayoutPanel With {.Dock = DockStyle.None, .WrapContents = True, .BackColor = Color.Transparent, .Margin = New Padding(0), .Padding = New Padding(0)}
        filterRow.Controls.Add(UiKit.Label("Employee", 9.0F, True, UiKit.Muted))
        filterRow.Controls.Add(employee)
        filterRow.Controls.Add(UiKit.Label("Pay period", 9.0F, True, UiKit.Muted))
        filterRow.Controls.Add(period)
        filterRow.Controls.Add(UiKit.Label("View", 9.0F, True, UiKit.Muted))
        filterRow.Controls.Add(viewBox)
        filterRow.Controls.Add(refreshButton)

        Dim actionRow As New FlowLayoutPanel With {.Dock = DockStyle.None, .WrapContents = True, .FlowDirection = FlowDirection.RightToLeft, .BackColor = Color.Transparent, .Margin = New Padding(0)}
        actionRow.Controls.Add(printButton)
        Dim filloutButton As Button = UiKit.Button("Employee Fillout", True, 164)
        actionRow.Controls.Add(filloutButton)
        actionRow.Controls.AddRange(New Control() {exportButton, importButton})
        AddHandler filloutButton.Click,
            Sub(sender, args)
                Try
                    ' The fillout form opens on today if today falls inside the loaded period,
                    ' inclusive at both ends. Otherwise it opens on the period's start date. For
                    ' example, viewing an older period opens the fillout at that period's first
                    ' day.
                    Dim day As Date = Date.Today
                    If currentInfo IsNot Nothing Then
                        ' ParseExact needs the stored dates to be exactly yyyy-MM-dd. Any other
                        ' format throws, and the Catch below shows it in an error box.
                        Dim startDay As Date = Date.ParseExact(CStr(currentInfo("StartDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                        Dim endDay As Date = Date.ParseExact(CStr(currentInfo("EndDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                        If day < startDay OrElse day > endDay Then
                            day = startDay
                        End If
                    End If
                    EmployeeFilloutPrint.Open(Me, session, day)
                Catch ex As Exception
                    UiKit.ErrorBox(ex)
                End Try
            End Sub

        ' The status label sits inside this host. The settings after it override the padding, back
        ' colour and sizing given when the label was created, so the host's colour shows through.
        Dim statusHost As New WorkforceSurface With {.Size = New Size(320, 34), .BackColor = Color.FromArgb(243, 235, 253), .Padding = New Padding(8, 4, 8, 4), .Margin = New Padding(4)}
        statusHost.Controls.Add(status)
        status.Dock = DockStyle.Fill
        status.BackColor = Color.Transparent
        status.AutoEllipsis = True
        status.Padding = New Padding(4, 0, 4, 0)

        autoSaveLabel = UiKit.Label("Autosave ready", 9.0F, True, UiKit.Muted)
        autoSaveLabel.AutoSize = False
        autoSaveLabel.Size = New Size(230, 32)
        autoSaveLabel.TextAlign = ContentAlignment.MiddleLeft
        autoSaveLabel.Margin = New Padding(8, 4, 4, 4)
        AddHandler autoSaveTimer.Tick, AddressOf AutoSaveTick
        AddHandler Me.Disposed, Sub(sender, args) autoSaveTimer.Dispose()

        Dim statusRow As New FlowLayoutPanel With {.Dock = DockStyle.None, .WrapContents = True, .BackColor = Color.Transparent, .Margin = New Padding(0), .Padding = New Padding(0)}
        statusRow.Controls.Add(statusHost)
        statusRow.Controls.Add(autoSaveLabel)

        For Each infoLabel As Label In New Label() {metadata}
            infoLabel.Dock = DockStyle.None
            infoLabel.AutoEllipsis = True
        Next
        headerCard.Controls.AddRange(New Control() {filterRow, actionRow, statusRow, metadata})

        Dim root As New Panel With {.Dock = DockStyle.Fill, .Margin = New Padding(0), .Padding = New Padding(0), .BackColor = UiKit.Background}
        Dim summaryHost As New WorkforceSurface With {.Dock = DockStyle.None, .Height = 100, .BackColor = Color.White, .Padding = New Padding(6), .Margin = New Padding(0)}

        cardStrip = New BufferedSummaryPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(0), .WrapContents = True, .AutoScroll = False, .BackColor = Color.Transparent, .Margin = New Padding(0)}
        summaryHost.Controls.Add(cardStrip)
        AddHandler cardStrip.SizeChanged, Sub(sender, args) RebuildCards(cardStrip)

        topGrid = BuildTimesheetGrid()
        bottomGrid = BuildTimesheetGrid()
        topTitle = UiKit.Label("Top biweekly section", 10.5F, True, UiKit.Forest)
        bottomTitle = UiKit.Label("Bottom biweekly section", 10.5F, True, UiKit.Forest)
        topApprove = UiKit.Button("Approve top section", True, 170)
        bottomApprove = UiKit.Button("Approve bottom section", True, 182)
        AddHandler topApprove.Click, AddressOf ApproveSectionTop
        AddHandler bottomApprove.Click, AddressOf ApproveSectionBottom
        firstCard = BuildSectionCard(topTitle, topApprove, topGrid)
        secondCard = BuildSectionCard(bottomTitle, bottomApprove, bottomGrid)

        reopen = UiKit.Button("Unapprove sheet", False, 155)
        majorSign = UiKit.Button("Apply Major signature", True, 185)
        ' The signature button appears only for the Command role when the session also has
        ' CommandApprove. It starts disabled.
        majorSign.Visible = session.Role = "Command" AndAlso Access.Can(session, "CommandApprove")
        majorSign.Enabled = False
        AddHandler majorSign.Click,
            Sub(sender, args)
                Try
                    ' Nothing is signed when no sheet is loaded or when pending edits could not be
                    ' saved. Saving first means the signature covers what is on screen.
                    If currentInfo Is Nothing OrElse Not SavePendingOnLeave() Then
                        Return
                    End If
                    If MessageBox.Show("Apply your signature to the approved dates?", "Major signature", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                        Return
                    End If
                    ' The revision held from the last load goes along with the signature. Reload
                    ' then refreshes the sheet so the buttons and status reflect the new state.
                    StoreTime.MajorSign(session, EmployeeId(), PeriodId(), currentRevision)
                    Reload()
                    UiKit.Notify("Major signature recorded.")
                Catch ex As Exception
                    UiKit.ErrorBox(ex)
                End Try
            End Sub

        stageApprove = UiKit.Button("Approve review", True, 178)
        stageReject = UiKit.Button("Return for correction", False, 185)
        stageApprove.Visible = False
        stageReject.Visible = False
        AddHandler stageApprove.Click, AddressOf StageApproveClicked
        AddHandler stageReject.Click, AddressOf StageRejectClicked
        AddHandler reopen.Click, AddressOf ReopenClicked
        reopen.Visible = False
        topApprove.Enabled = False
        bottomApprove.Enabled = False
        statusRow.Controls.Add(reopen)
        statusRow.Controls.Add(majorSign)
        statusRow.Controls.Add(stageApprove)
        statusRow.Controls.Add(stageReject)

        ' Gives the header and section buttons a uniform 4-pixel margin in their flow and table
        ' layouts.
        For Each actionButton As Button In New Button() {refreshButton, reopen, exportButton, printButton, importButton, topApprove, bottomApprove}
            actionButton.Margin = New Padding(4)
        Next

        ' The scroller holds one undocked stack panel at the origin, and both section cards are
        ' undocked inside it. FitSections does all of their sizing, and the scroller supplies
        ' scroll bars when the stack outgrows it.
        sectionScroller = New Panel With {.Dock = DockStyle.None, .AutoScroll = True, .BackColor = UiKit.Background, .Margin = New Padding(0)}
        sectionStack = New Panel With {.Location = New Point(0, 0), .BackColor = UiKit.Background, .Margin = New Padding(0), .Padding = New Padding(0)}
        firstCard.Dock = DockStyle.None
        secondCard.Dock = DockStyle.None
        sectionStack.Controls.Add(firstCard)
        sectionStack.Controls.Add(secondCard)
        sectionScroller.Controls.Add(sectionStack)
        AddHandler sectionScroller.SizeChanged, Sub(sender, args) FitSections()

        For Each sectionGrid As DataGridView In AllGrids()
            AddHandler sectionGrid.ColumnWidthChanged,
                Sub(sender, args)
                    ' Fill-mode columns change width whenever the grid's own width changes. Only
                    ' changes to the other columns trigger a refit, so FitSections does not react
                    ' to widths that its own resizing produced.
                    If args.Column.AutoSizeMode <> DataGridViewAutoSizeColumnMode.Fill Then
                        FitSections()
                    End If
                End Sub
            ' Any change to column visibility, row count, row height or header height changes the
            ' height a grid needs, so each one refits the section stack.
            AddHandler sectionGrid.ColumnStateChanged, Sub(sender, args) FitSections()
            AddHandler sectionGrid.RowsAdded, Sub(sender, args) FitSections()
            AddHandler sectionGrid.RowsRemoved, Sub(sender, args) FitSections()
            AddHandler sectionGrid.RowHeightChanged, Sub(sender, args) FitSections()
            AddHandler sectionGrid.ColumnHeadersHeightChanged, Sub(sender, args) FitSections()
        Next

        root.Controls.AddRange(New Control() {headerCard, summaryHost, sectionScroller})
        Controls.Add(root)
        ' The header rows wrap with the page width, so every layout pass of the page or of a row
        ' places the header, summary and sections again.
        Dim headerRows As FlowLayoutPanel() = {filterRow, actionRow, statusRow}
        For Each laidOut As Control In New Control() {root, filterRow, actionRow, statusRow}
            AddHandler laidOut.Layout, Sub(sender, args) ArrangePage(root, headerCard, headerRows, summaryHost)
        Next

        AddHandler employee.SelectedIndexChanged,
            Sub(sender, args)
                ' SwitchSelection runs only for changes made outside the constructor's binding
                ' block, which holds refreshing True.
                If Not refreshing Then
                    SwitchSelection()
                End If
            End Sub
        AddHandler period.SelectedIndexChanged,
            Sub(sender, args)
                If Not refreshing Then
                    SwitchSelection()
                End If
            End Sub

        ' Binding the data sources and choosing a period raise SelectedIndexChanged. Holding
        ' refreshing True here means the only load is the single Reload call after the block.
        refreshing = True
        Dim employees As DataTable = StoreTime.EmployeesFor(session, "")
        ' A computed DataTable column gives each combo entry a display text of DSN, a separator,
        ' and the full name. The Id column stays as the value.
        employees.Columns.Add("Display", GetType(String), "DSN + '  |  ' + FullName")
        employee.DataSource = employees
        employee.DisplayMember = "Display"
        employee.ValueMember = "Id"
        Dim periods As DataTable = StoreTime.PayPeriods(Nothing)
        period.DataSource = periods
        period.DisplayMember = "Name"
        period.ValueMember = "Id"
        ' Period dates are compared as yyyy-MM-dd text with ordinal comparison. That order matches
        ' calendar order, so the first period with StartDate <= today <= EndDate, bounds
        ' inclusive, is selected. If none matches, the combo keeps the index that data binding
        ' gave it.
        Dim todayText As String = Database.Iso(Date.Today)
        For index As Integer = 0 To periods.Rows.Count - 1
            If String.Compare(CStr(periods.Rows(index)("StartDate")), todayText, StringComparison.Ordinal) <= 0 AndAlso String.Compare(CStr(periods.Rows(index)("EndDate")), todayText, StringComparison.Ordinal) >= 0 Then
                period.SelectedIndex = index
                Exit For
            End If
        Next
        refreshing = False
        ' A sheet is loaded only when there is at least one employee and one period. With either
        ' list empty, the page stays empty, and only the summary cards and section layout are
        ' built.
        If employee.Items.Count > 0 AndAlso period.Items.Count > 0 Then
            Reload()
        End If
        RebuildCards(cardStrip)
        FitSections()
    End Sub

    ''' <summary>
    ''' Builds one section card. A fixed 56-pixel header row holds the title, which stretches, and
    ''' the approve button, which sizes to its content. The grid fills the remaining height. The
    ''' card is created docked to fill, but the constructor undocks both cards so that FitSections
    ''' can size them.
    ''' </summary>
    Private Function BuildSectionCard(titleLabel As Label, actionButton As Button, grid As DataGridView) As Panel
        Dim card As New WorkforceSurface With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(12), .Margin = New Padding(0, 0, 0, 10)}
        Dim body As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = Color.Transparent, .Margin = New Padding(0), .Padding = New Padding(0)}
        body.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0F))
        body.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        Dim header As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .BackColor = Color.Transparent, .Margin = New Padding(0), .Padding = New Padding(0)}
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' The AutoSize column keeps the approve button at its natural width. The title takes
        ' whatever space is left.
        header.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        header.Tag = "SectionHeader"
        titleLabel.AutoSize = False
        titleLabel.Dock = DockStyle.Fill
        titleLabel.TextAlign = ContentAlignment.MiddleLeft
        titleLabel.Margin = New Padding(2, 1, 2, 1)
        header.Controls.Add(titleLabel, 0, 0)
        header.Controls.Add(actionButton, 1, 0)
        grid.Dock = DockStyle.Fill
        body.Controls.Add(header, 0, 0)
        body.Controls.Add(grid, 0, 1)
        card.Controls.Add(body)
        Return card
    End Function

End Class
