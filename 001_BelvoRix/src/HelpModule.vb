''' <summary>
''' Read-only help page: a fixed block of reference text above a bottom toolbar whose only button
''' lets the signed-in user change their own password. The session passed to the constructor is used
''' only by that password handler.
''' </summary>
Public NotInheritable Class HelpPage
    Inherits UserControl

    ''' <summary>
    ''' Builds the whole page in the constructor. Nothing is refreshed later, so changes to the text
    ''' take effect only when a new HelpPage is created.
    ''' </summary>
    Public Sub New(session As UserSession)
        BackColor = UiKit.Background
        Dim heading = UiKit.FullHeading("Help, Security & Policies", "Quick reference to operational roles, time calculations and administrative setup")
        ' The box is read-only so users can scroll and select the text but not change it.
        ' DetectUrls is off, so path-like or link-like text stays plain text instead of becoming
        ' clickable.
        Dim textBox = New RichTextBox() With {.Dock = DockStyle.Fill, .ReadOnly = True, .BorderStyle = BorderStyle.None, .BackColor = Color.White, .ForeColor = UiKit.Ink, .Font = UiKit.F(10.5F), .ScrollBars = RichTextBoxScrollBars.Vertical, .DetectUrls = False, .Padding = New Padding(18)}

        ' Each array entry becomes one paragraph, with a blank line between entries from the
        ' doubled NewLine separator. To add or reorder a section, edit this array: its order is
        ' the display order, and no other code depends on the entries.
        textBox.Text = String.Join(Environment.NewLine & Environment.NewLine, {
            "TALRENO WORKFORCE  •  FIELD GUIDE",
            "NAVIGATION — Seven grouped sections (Home, Shifts, Timesheet, People & HR, Payroll, Settings and Help). Click Timesheet or Payroll to open directly; click multi-page groups to expand options inline. The small header toggle animates the sidebar between full and compact widths. In compact mode, groups show a flyout menu. The active group and page are highlighted. Scroll using the mouse wheel, keyboard or narrow draggable thumb; no up/down scroll arrows.",
            "SCHEDULE — Drag a template onto a day, or click + Shift. Drag an individual shift card to move; hold Ctrl to copy. Right-click for edit, copy/paste, next-day duplicate or delete. Dashed borders are drafts; shift colors represent work categories. Gray blocks approved leave. Pending requests stay in Time off → Request center. Daily staff counts include overnight carry and visible drafts; the optional target is a distinct-person count, not simultaneous staffing. Use the header toggle to collapse navigation and Assistant to hide the right panel. Admins can add templates under Lists & settings using Name|HHmm|HHmm. Publish applies to all drafts in the selected date range within your permitted scope.",
            "TIME OFF — Use Time off to view a month or submit a dated request. Pending requests stay in Request center; approved dates are green on the leave calendar and gray in the team schedule. An authorized reviewer must approve the request. Conflicting shifts must be moved or deleted first. All calendar days in the request, including weekends, are included; verify the appropriate hours and available balance. Cancel linked approved leave in Time off, not Benefits. After posting, HR must reconcile the actual record.",
            "PLAN TO ACTUAL — In a draft timesheet, click Use published plan to load planned first- and second-pay scheduled totals. It does not insert actual clock punches or worked hours. Review and save the timesheet.",
            "TIMESHEETS — Select employee DSN and pay period. The table follows the source workbook: four punches, worked hours, vacation, holiday, sick, personal, corps, explanation and overtime notation. Additional fields support bereavement and other hours. Enter military time (0600, 1800, 23:30). An OUT time earlier than IN is treated as an overnight shift. The manual override is for verified exceptions and legacy data.",
            "SAVE / APPROVE — Administrators, HR and Timekeepers edit unlocked dates. Administrators and assigned supervisors approve the first seven days of a biweekly timesheet, then the remaining seven days. Each date must be accounted for with work, OFF, leave or an explanation. Gray rows are locked. Command and Payroll review the fully approved sheet directly in Timesheet. Use Find pending reviews to locate records. Unapprove the second section first, then the first. Finalized or legacy approvals require an administrator and a reason. Import is disabled after the first approval; export and print remain available in the header.",
            "EMPLOYEE ACCOUNTS — Employee-role accounts must be linked to a specific employee. Employees can only VIEW their own timesheets. There is no timesheet edit, submit, or approval function for an employee account. Supervisors can view their own records and assigned direct reports. A supervisor must be assigned in the employee directory to approve a subordinate.",
            "HR / EMPLOYEES — HR manages employee identifiers (DSN), name, position, division, hire date, supervisor, email and active status. Avoid deleting employees to retain their records. Use inactive status when employment ends.",
            "LEAVE — The opening balances imported from the workbook are snapshots, not new credits. Under People & HR > Benefits, HR can create a verified opening balance, post dated positive or negative adjustments, or schedule a future credit or planned use for a specific date or a range. Scheduled use writes leave to the related timesheet row and deducts via the same ledger source (never twice). Future events are processed on application startup or by HR's Process due now button in Benefits.",
            "PAY HISTORY — HR records effective-dated hourly or annual salary rates. Old entries stay visible and cannot be edited or silently overwritten. No pay rates are invented from the uploaded timesheet; enter and verify official compensation records.",
            "SECURITY — Passwords use PBKDF2-SHA256 with a random salt; five failed attempts trigger a 15-minute lock. An administrator sets the initial password, can create and disable users, and can force a reset. Employee permission enforcement occurs in the data layer, not just by hiding buttons. No default administrator password is included.",
            "HOURS / OVERTIME — Worked time is calculated from punches. 'Excess vs scheduled' and 'OT-flagged shifts' are informational only. They are not a legally determined or payroll-approved overtime rate under any particular FLSA 7(k) or agency policy. HR/payroll should verify the correct policies before automated overtime or payments are used.",
            "DATA STORAGE — This sample stores an password-hashed SQLite application database under %LOCALAPPDATA%\\TALRENO\\Timekeeping. The database file itself is NOT encrypted at rest. It is suitable for a development workstation/pilot, not a shared network-folder multi-computer deployment. Deploy a central SQL Server database, secured permissions, backups, integrated identity/MFA, and a formal audit/retention policy before agency production use.",
            "DUTY ROSTER — Schedule > Print roster: select a 28-day start date or calendar month, printer and paper. Current employee filters are respected; published shifts are the default. The roster uses gray section headings, alternating peach weekly bands, black gridlines and compact 12-hour start codes (6a, 6p). Edit squad labels for the current print only; only shift starts are printed; R is automatic when no new listed shift begins, including carry-only days. Approved vacation is V (paid or unpaid); other approved leave remains OFF. Notes, totals and grayscale are optional. Totals allocate hours by calendar date. Dense rosters may need legal or tabloid paper.",
            "DIRECT ACTIONS — Publish, delete, save and approve actions run without confirmation or success dialogs. Results appear in the bottom status strip. Dirty editable timesheet drafts auto-save on switching sheets/workspaces or closing; required reasons and error messages remain.",
            "CREDIT / ABOUT — Software project: TALRENO Workforce. Prepared for the Example Agency internal evaluation. Creator / IT Administrator: Jordan Sample. Transparent department badge supplied by the user. Version 6.6.50.0 workforce pilot; validation and agency approval required before operational use."
        })
        ' The white surface with 15 pixels of padding gives the text box a margin, because the
        ' text box fills whatever space the panel leaves inside its padding.
        Dim panel = New WorkforceSurface() With {.Dock = DockStyle.Fill, .Padding = New Padding(15), .BackColor = Color.White}
        panel.Controls.Add(textBox)
        ' The toolbar docks to the bottom edge, so the button stays visible however far the text
        ' is scrolled.
        Dim toolbar = UiKit.Toolbar(DockStyle.Bottom)
        Dim changePassword = UiKit.Button("Change my password", True, 194)
        ' Each click builds a new dialog and its fields, so no password text is carried over
        ' between attempts. The Using block disposes the dialog once it closes.
        AddHandler changePassword.Click, Sub()
                                             Using dialog As New EditorDialog("Change your password")
                                                 Dim current = dialog.PasswordField("Current password")
                                                 ' The brackets are needed because New is a Visual
                                                 ' Basic keyword.
                                                 Dim [new] = dialog.PasswordField("New password (12+ characters)")
                                                 Dim repeat = dialog.PasswordField("Repeat new password")
                                                 ' The callback passed to Submit runs the check and
                                                 ' the store call. If the two new entries differ, it
                                                 ' throws before StoreAuth is reached, so a mismatch
                                                 ' never reaches the password store. The label only
                                                 ' states the 12-character rule; this callback itself
                                                 ' checks just that the two entries match.
                                                 dialog.Submit(Sub()
                                                                   If [new].Text <> repeat.Text Then Throw New ArgumentException("New passwords do not match.")
                                                                   ' Sends the session together with the current and
                                                                   ' new password texts. Whether the change succeeds
                                                                   ' depends entirely on what this call does with them.
                                                                   StoreAuth.ChangeOwnPassword(session, current.Text, [new].Text)
                                                               End Sub, "Update password")
                                                 ' The confirmation appears only when the dialog
                                                 ' returns OK. Cancelling, or an attempt that does
                                                 ' not end with OK, shows no message here.
                                                 If dialog.ShowDialog() = DialogResult.OK Then UiKit.Notify("Password changed successfully.")
                                             End Using
                                         End Sub
        toolbar.Controls.Add(changePassword)
        ' Add order matters for docking in Windows Forms: the last control added is laid out
        ' first. So the heading claims the top edge, the toolbar claims the bottom, and the Fill
        ' panel, added first, takes the space between them.
        Controls.Add(panel)
        Controls.Add(toolbar)
        Controls.Add(heading)
    End Sub
End Class

''' <summary>
''' Grid page listing audit records. A detail dialog shows one record's stored before and after
''' values side by side in tabs.
''' </summary>
Public NotInheritable Class AuditPage
    Inherits GridPage

    ''' <summary>
    ''' Registers two toolbar actions through the base class, then loads the grid at once so the
    ''' page is never empty when first shown.
    ''' </summary>
    Public Sub New(s As UserSession)
        MyBase.New(s, "Activity & Edit Audit", "Append-only action history records actor, time, change, affected entity and detail")
        AddAction("View before / after", AddressOf Detail, False, 166)
        AddAction("Refresh audit", AddressOf Refresh, False, 150)
        Refresh()
    End Sub

    ''' <summary>
    ''' Called when the user returns to this workspace. It re-queries the store, so actions logged
    ''' elsewhere in the meantime appear without pressing Refresh.
    ''' </summary>
    Friend Sub ResumeWorkspace()
        Refresh()
    End Sub

    Private Sub Refresh()
        ' Every load fetches all rows again through the session and rebinds the grid, replacing
        ' the previous contents.
        Bind(StoreHR.AuditRows(Session))
    End Sub

    ''' <summary>
    ''' Takes the "Id" column of the selected grid row, fetches that record's full detail, and shows
    ''' it in a modal window.
    ''' </summary>
    Private Sub Detail()
        Dim id = SelectedId("Id")
        Dim row = StoreHR.AuditDetail(Session, id)
        Using mono As New Font("Consolas", 10), panel As New WorkforceForm() With {.Text = "Audit change " & id, .Size = New Size(1000, 690), .StartPosition = FormStartPosition.CenterParent, .BackColor = UiKit.Background}
            ' The heading combines action and entity type as the title, with time and detail as
            ' the subtitle. Each of these columns must hold a value, because CStr of a DBNull
            ' field raises InvalidCastException.
            Dim heading = UiKit.FullHeading(CStr(row("Action")) & " • " & CStr(row("EntityType")), CStr(row("OccurredUtc")) & "   |   " & CStr(row("Detail")))
            Dim tabs = New WorkforceTabs() With {.Dock = DockStyle.Fill}
            ' Builds exactly two tabs in a fixed order, BEFORE first and then AFTER. The column
            ' name decides each tab's caption.
            For Each field In {"BeforeValue", "AfterValue"}
                Dim page = New TabPage(If(field = "BeforeValue", "BEFORE", "AFTER"))
                ' A monospaced font with word wrap off and both scroll bars keeps long stored
                ' values in their original line layout. Read-only means the audit text can be
                ' inspected and copied but not altered.
                page.Controls.Add(New TextBox() With {.Multiline = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Font = mono, .ReadOnly = True, .WordWrap = False, .Text = CStr(row(field))})
                tabs.TabPages.Add(page)
            Next
            ' The tabs are added before the heading, the same ordering as on the help page, so the
            ' heading is laid out first and the tabs fill the rest.
            panel.Controls.Add(tabs)
            panel.Controls.Add(heading)
            ' ShowDialog blocks until the window closes; the Using block then disposes the form
            ' and its tabs.
            panel.ShowDialog()
        End Using
    End Sub
End Class
