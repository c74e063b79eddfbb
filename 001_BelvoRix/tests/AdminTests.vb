''' <summary>Mail, notifications, IT Support and the administration tools, through the stores their pages call.</summary>
Public Class AdminTests
    ''' <summary>
    ''' Each test gets its own administrator and worker sessions. The worker is an Employee account
    ''' linked to employee 901.
    ''' </summary>
    Private ReadOnly admin As UserSession = TestDatabase.Administrator()
    Private ReadOnly worker As UserSession = TestDatabase.SignIn(admin, "jo.lane", "Employee", TestDatabase.AddEmployee(admin, "901", "Jo", "Lane"))

    <Fact>
    Public Sub MailIsDeliveredReadAndFiledPerUser()
        ' A 151-character subject is refused, and so is a message sent to oneself.
        Assert.Throws(Of ArgumentException)(Sub() CommunicationStore.Send(admin, worker.Id, New String("x"c, 151), "Body"))
        Assert.Throws(Of ArgumentException)(Sub() CommunicationStore.Send(admin, admin.Id, "Self", "Body"))
        CommunicationStore.Send(admin, worker.Id, "Shift swap", "Please confirm Friday.")
        ' The lowercase search "friday" finds the message whose body says "Friday", so the search
        ' covers the body and ignores case. With True, only unread mail is listed: after
        ' ReadMessage the same call returns nothing.
        Dim id = CLng(CommunicationStore.Mailbox(worker, "Inbox", "friday", True).AsEnumerable().Single()("Id"))
        Assert.Single(CommunicationStore.Notifications(worker, True, "Message").Rows)
        ' Reading the message clears it from the unread inbox and removes its notification. It
        ' also marks the sender's Sent copy "Read by recipient".
        CommunicationStore.ReadMessage(worker, id)
        Assert.Empty(CommunicationStore.Mailbox(worker, "Inbox", "", True).Rows)
        Assert.Empty(CommunicationStore.Notifications(worker, True, "Message").Rows)
        Assert.Equal("Read by recipient", CommunicationStore.Mailbox(admin, "Sent", "", False).AsEnumerable().Single()("Status"))
        ' Archiving is the reader's own: the sender's copy stays in Sent.
        CommunicationStore.SetMailState(worker, id, "Archive")
        Assert.Empty(CommunicationStore.Mailbox(worker, "Inbox", "", False).Rows)
        Assert.Single(CommunicationStore.Mailbox(worker, "Archive", "", False).Rows)
        Assert.Single(CommunicationStore.Mailbox(admin, "Sent", "", False).Rows)
    End Sub

    <Fact>
    Public Sub SupportTicketIsNumberedAndTakesOnlyAllowedAttachments()
        Dim id = SupportStore.Create(worker, "Timesheet", "Bug / error", "Normal", "Totals wrong", "Hours do not add up.", Nothing)
        ' Ticket numbers take the form IT-, two digits, a dash and six digits.
        Dim number = SupportStore.PublicNumber(worker, id)
        Assert.Matches("^IT-\d{2}-\d{6}$", number)
        ' ResolveNotice finds the ticket id from notice text that starts with the number and has
        ' more text after it.
        Assert.Equal(id, SupportStore.ResolveNotice(admin, number & " • Open Help > IT Support Center."))
        Dim file = Function(name As String) New List(Of KeyValuePair(Of String, Byte())) From {New KeyValuePair(Of String, Byte())(name, {1, 2, 3})}
        ' An .exe attachment is refused. A .log file is accepted even with an empty reply body.
        Assert.Throws(Of ArgumentException)(Sub() SupportStore.Reply(worker, id, "Tool", file("fix.exe")))
        SupportStore.Reply(worker, id, "", file("trace.log"))
        Assert.Equal("trace.log", SupportStore.Attachments(admin, id).AsEnumerable().Single()("FileName"))
        Dim other = TestDatabase.SignIn(admin, "sam.other", "Employee", TestDatabase.AddEmployee(admin, "902", "Sam", "Other"))
        ' An employee who is not the ticket's owner cannot read its number.
        Assert.Throws(Of UnauthorizedAccessException)(Function() SupportStore.PublicNumber(other, id))
    End Sub

    <Fact>
    Public Sub RoleChangeEndsOpenSessionsAndIsAuditedWithBeforeAndAfter()
        Dim hr = TestDatabase.SignIn(admin, "hr.one", "HR")
        ' Saving the HR policy with EditPay makes the open HR session stale. The audit row records
        ' the policy before and after the change.
        RolePolicies.Save(admin, "HR", RolePolicies.ExistingScope, {"EditPay"}, False)
        Using scope = Database.OpenScope()
            Assert.False(RolePolicies.IsCurrent(scope.Connection, hr))
            Dim audit = Database.Table(scope.Connection, "SELECT BeforeValue,AfterValue FROM AuditLog WHERE Action='UpdateRolePolicy'").Rows(0)
            Assert.DoesNotContain("EditPay", CStr(audit("BeforeValue")))
            Assert.Contains("EditPay", CStr(audit("AfterValue")))
        End Using
        ' The stale session is refused by WorkforceStore.Requests. A session signed in after the
        ' change is current.
        Assert.Throws(Of UnauthorizedAccessException)(Sub() WorkforceStore.Requests(hr, True))
        Dim fresh = TestDatabase.SignIn(admin, "hr.two", "HR")
        Using scope = Database.OpenScope()
            Assert.True(RolePolicies.IsCurrent(scope.Connection, fresh))
        End Using
    End Sub

    <Fact>
    Public Sub BackupAndResetKeepACopyAndNeverOverwriteTheLiveFile()
        ' A backup aimed at the live database file is refused.
        Assert.Throws(Of ArgumentException)(Sub() Diagnostics.Backup(admin, Database.DbFile))
        Dim copy = IO.Path.Combine(TestDatabase.NewFolder(), "manual.sqlite")
        Diagnostics.Backup(admin, copy)
        Assert.True(IO.File.Exists(copy))
        Assert.DoesNotContain("FAIL", Diagnostics.SelfTest(admin))
        CommunicationStore.Send(admin, worker.Id, "Before reset", "Kept in the backup")
        ' The reset needs a backup path that does not exist yet, so the existing copy gives
        ' IOException. The confirmation phrase must match exactly, and the lowercase version gives
        ' ArgumentException.
        Assert.Throws(Of IO.IOException)(Sub() DataReset.Apply(admin, {DataReset.Modules(3)}, copy, "RESET SELECTED DATA"))
        Assert.Throws(Of ArgumentException)(Sub() DataReset.Apply(admin, {DataReset.Modules(3)}, copy & ".2", "reset selected data"))
        ' The module at index 3 covers the mail sent above, since the worker's inbox is empty
        ' afterwards.
        DataReset.Apply(admin, {DataReset.Modules(3)}, copy & ".2", "RESET SELECTED DATA")
        Assert.Empty(CommunicationStore.Mailbox(worker, "Inbox", "", False).Rows)
        Assert.True(New IO.FileInfo(copy & ".2").Length > 0)
    End Sub

    <Fact>
    Public Sub ReopenedDraftKeepsItsRecipient()
        ' A second possible recipient is added, so the recipient is not kept simply because it is
        ' the only choice.
        StoreAuth.AddAccount(admin, "al.abel", "Temporary1234!", "Payroll", Nothing)
        CommunicationStore.SaveDraft(admin, worker.Id, "Friday", "Swap shifts?")
        Dim saves = 0
        ' Opening Drafts brings up the saved draft. Act presses "Save draft" once in that dialog.
        Using watch As New DialogWatch With {.Act = Sub(d) If DialogWatch.Click(d, "Save draft") Then saves += 1}, host As New Form, page As New CommunicationPage(admin, True)
            host.Controls.Add(page) : host.Show()
            DialogWatch.Click(page, "Drafts")
        End Using
        Assert.Equal(1, saves)
        Assert.Equal(worker.Id, CLng(CommunicationStore.Draft(admin).Rows(0)("RecipientId")))
    End Sub
End Class
