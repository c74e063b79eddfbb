Imports System.Globalization
Imports Microsoft.Data.Sqlite

''' <summary>
''' Stores and reads open shifts and dated notices in SQLite, and allows every write only to holders
''' of the "CoverageManage" right. Each read and write opens a database scope and calls
''' RolePolicies.AssertCurrent on that connection before touching data. Writes share one pattern:
''' validate input, take BEGIN IMMEDIATE, change rows, write an audit entry on the same connection,
''' then COMMIT, or ROLLBACK and rethrow on any failure. Open shifts move from Draft or Published to
''' Published, Cancelled or Assigned, and Assign copies one into WorkforceShifts for a single
''' employee.
''' </summary>
Public NotInheritable Class CoverageStore
    ''' <summary>
    ''' Every member is Shared, so the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function CanManage(ByVal s As UserSession) As Boolean
        Return Access.Can(s, "CoverageManage")
    End Function

    ''' <summary>
    ''' Runs before any scope is opened, so a caller without the right fails without touching the
    ''' database.
    ''' </summary>
    Private Shared Sub RequireManager(ByVal s As UserSession)
        If Not CanManage(s) Then Throw New UnauthorizedAccessException("Coverage management requires an authorized agency-wide scheduler.")
    End Sub

    ''' <summary>
    ''' Fixed-width, culture-invariant text makes string comparison in SQL match time order, so the
    ''' StartAt and EndAt range filters work on plain text; 7:05 AM becomes "...T07:05".
    ''' </summary>
    Private Shared Function Stamp(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-ddTHH:mm", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The check below shows NormalizeTime returns "" for unusable input; otherwise its first four
    ''' characters are read as hours and minutes, so a normalized "1845" yields the given day at
    ''' 18:45.
    ''' </summary>
    Private Shared Function AtTime(ByVal day As Date, ByVal value As String) As Date
        Dim normal = TimeMath.NormalizeTime(value)
        If normal = "" Then Throw New ArgumentException("Enter military start and end times.")
        Dim temp As Date = day.Date
        temp = temp.AddHours(Integer.Parse(normal.Substring(0, 2), CultureInfo.InvariantCulture))
        temp = temp.AddMinutes(Integer.Parse(normal.Substring(2, 2), CultureInfo.InvariantCulture))
        Return temp
    End Function

    ''' <summary>
    ''' Returns the shifts that overlap the inclusive day range from first to last. The upper bound
    ''' is midnight after last, so a shift running 22:00 to 06:00 into the first day still appears
    ''' because its EndAt is after that day's midnight.
    ''' </summary>
    Public Shared Function OpenShifts(ByVal s As UserSession, ByVal first As Date, ByVal last As Date, Optional ByVal history As Boolean = False) As DataTable
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            ' Managers see Draft and Published rows, or every status when history is True; all
            ' other users see only Published rows.
            Dim status As String = If(CanManage(s), If(history, "", "AND Status IN ('Draft','Published') "), "AND Status='Published' ")
            If s.DivisionScope <> "" Then
                ' The division match ignores case. The @division<>@none test returns no rows when
                ' the session's scope is the "[No linked division]" placeholder.
                status += "AND Division=@division COLLATE NOCASE AND @division<>@none "
            End If
            Dim sql = "SELECT Id,StartAt,EndAt,Label,Division,Status,Notes,ColorKey FROM WorkforceOpenShifts WHERE StartAt<@b AND EndAt>@a " & status & "ORDER BY StartAt,Id"
            Return Database.Table(c, sql, "@a", Stamp(first.Date), "@b", Stamp(last.Date.AddDays(1)), "@division", s.DivisionScope, "@none", "[No linked division]")
        End Using
    End Function

    ''' <summary>
    ''' Any session that passes AssertCurrent can read notices; there is no manager or division
    ''' filter. Cancelled notices are hidden, and BETWEEN includes both end days.
    ''' </summary>
    Public Shared Function Events(ByVal s As UserSession, ByVal first As Date, ByVal last As Date) As DataTable
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            Return Database.Table(c, "SELECT Id,Day,Title,Notes,ColorHex FROM WorkforceEvents WHERE Cancelled=0 AND Day BETWEEN @a AND @b ORDER BY Day,Title",
                                  "@a", Database.Iso(first), "@b", Database.Iso(last))
        End Using
    End Function

    Public Shared Sub AddOpen(ByVal s As UserSession, ByVal day As Date, ByVal aText As String, ByVal bText As String,
                              ByVal label As String, ByVal division As String, ByVal notes As String, ByVal colorKey As String)
        RequireManager(s)
        Dim shiftA As Date = AtTime(day, aText)
        Dim shiftB As Date = AtTime(day, bText)
        ' Equal start and end times are rejected, because after the overnight shift below they
        ' would describe a 24-hour or zero-length shift.
        If shiftB = shiftA OrElse String.IsNullOrWhiteSpace(label) OrElse label.Length > 80 OrElse
           notes.Length > 2000 OrElse Not WorkforceStore.ColorKeys.Contains(colorKey) Then
            Throw New ArgumentException("Enter a valid shift, distinct times, and a valid color.")
        End If
        ' An end time earlier than the start time means the shift crosses midnight: 2200 to 0600
        ' ends at 06:00 the next day, eight hours later.
        If shiftB < shiftA Then shiftB = shiftB.AddDays(1)
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            ' IMMEDIATE takes the write lock at the start, so the insert and its audit row are
            ' written together or not at all.
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Database.Execute(c, "INSERT INTO WorkforceOpenShifts(StartAt,EndAt,Label,Division,Notes,ColorKey,UpdatedBy,UpdatedUtc) VALUES(@a,@b,@l,@d,@n,@color,@u,@utc)",
                                 "@a", Stamp(shiftA), "@b", Stamp(shiftB), "@l", label.Trim(), "@d", division.Trim(), "@n", notes,
                                 "@color", colorKey, "@u", s.Id, "@utc", Database.NowUtc())
                ' last_insert_rowid on this same connection gives the new shift's Id, so the audit
                ' entry points at the row just created.
                Database.Audit(c, s.Id, "AddOpenShift", "OpenShift", CStr(Database.Scalar(c, "SELECT last_insert_rowid()")), label & " | " & Stamp(shiftA) & " – " & Stamp(shiftB), "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub

    Public Shared Sub ChangeOpen(ByVal s As UserSession, ByVal id As Long, ByVal status As String)
        RequireManager(s)
        ' Only these two targets are allowed; Assigned can be reached only through Assign.
        If Not {"Published", "Cancelled"}.Contains(status) Then Throw New ArgumentException("Invalid status.")
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' The status guard keeps Assigned or Cancelled shifts from changing. An affected
                ' count other than one means the row is missing or already final, and the throw
                ' rolls back the transaction. Published to Published passes.
                If Database.Execute(c, "UPDATE WorkforceOpenShifts SET Status=@s,UpdatedBy=@u,UpdatedUtc=@utc WHERE Id=@i AND Status IN ('Draft','Published')",
                                    "@s", status, "@i", id, "@u", s.Id, "@utc", Database.NowUtc()) <> 1 Then
                    Throw New InvalidOperationException("Open shift is no longer available.")
                End If
                ' The action name is built from the status, which gives "PublishedOpenShift" or
                ' "CancelledOpenShift".
                Database.Audit(c, s.Id, status & "OpenShift", "OpenShift", id.ToString(), "Coverage status changed", "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub

    Public Shared Sub Assign(ByVal s As UserSession, ByVal id As Long, ByVal emp As Long)
        RequireManager(s)
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' The shift is re-read inside the write transaction, so a cancel or assignment
                ' that committed first is seen here and the assignment is refused.
                Dim o = Database.Table(c, "SELECT * FROM WorkforceOpenShifts WHERE Id=@i AND Status IN ('Draft','Published')", "@i", id)
                If o.Rows.Count <> 1 Then Throw New InvalidOperationException("Open shift is no longer available.")
                Dim employee = Database.Table(c, "SELECT Active,Division FROM Employees WHERE Id=@e", "@e", emp)
                If employee.Rows.Count <> 1 OrElse CInt(employee.Rows(0)("Active")) <> 1 Then Throw New InvalidOperationException("Employee is inactive or missing.")
                Dim row = o.Rows(0)
                Dim openDivision = CStr(row("Division"))
                ' An empty division on the open shift lets any active employee take it; otherwise
                ' the names must match, ignoring case, as the NOCASE filter in OpenShifts does.
                If openDivision <> "" AndAlso Not String.Equals(openDivision, CStr(employee.Rows(0)("Division")), StringComparison.OrdinalIgnoreCase) Then
                    Throw New ArgumentException("The employee is outside the requested division.")
                End If
                ' The new Id is one above the larger maximum of WorkforceShifts and
                ' WorkforcePublishedShifts, so it is unused in both tables. With maxima 40 and 57
                ' it is 58, and with both tables empty it is 1.
                Database.Execute(c, "INSERT INTO WorkforceShifts(Id,EmployeeId,StartAt,EndAt,Label,Notes,ColorKey,UpdatedBy,UpdatedUtc) VALUES((SELECT MAX(COALESCE((SELECT MAX(Id) FROM WorkforceShifts),0),COALESCE((SELECT MAX(Id) FROM WorkforcePublishedShifts),0))+1),@e,@a,@b,@l,@n,@color,@u,@utc)",
                                 "@e", emp, "@a", CStr(row("StartAt")), "@b", CStr(row("EndAt")), "@l", CStr(row("Label")), "@n", CStr(row("Notes")),
                                 "@color", CStr(row("ColorKey")), "@u", s.Id, "@utc", Database.NowUtc())
                ' The Id was set explicitly, and last_insert_rowid returns that value for the link
                ' and the audit text.
                Dim shiftId = CLng(Database.Scalar(c, "SELECT last_insert_rowid()"))
                ' Marking the row Assigned removes it from the Draft/Published guards, so it
                ' cannot be assigned, published or cancelled again.
                Database.Execute(c, "UPDATE WorkforceOpenShifts SET Status='Assigned',AssignedShiftId=@shift,UpdatedBy=@u,UpdatedUtc=@utc WHERE Id=@i",
                                 "@shift", shiftId, "@u", s.Id, "@utc", Database.NowUtc(), "@i", id)
                Database.Audit(c, s.Id, "AssignOpenShift", "OpenShift", id.ToString(), $"Assigned employee {emp} to draft shift {shiftId}", "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' An eventId of 0 inserts a new notice; any other value edits an existing notice that is not
    ''' cancelled. The color must be "#" followed by six hex digits.
    ''' </summary>
    Public Shared Sub AddEvent(ByVal s As UserSession, ByVal day As Date, ByVal title As String, ByVal notes As String, Optional ByVal colorHex As String = "#EBDCF9", Optional ByVal eventId As Long = 0)
        RequireManager(s)
        If Not System.Text.RegularExpressions.Regex.IsMatch(colorHex, "^#[0-9A-Fa-f]{6}$") Then Throw New ArgumentException("Invalid notice color.")
        If String.IsNullOrWhiteSpace(title) OrElse title.Length > 100 OrElse notes.Length > 2000 Then Throw New ArgumentException("Event title is required, up to 100 characters.")
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                If eventId = 0 Then
                    Database.Execute(c, "INSERT INTO WorkforceEvents(Day,Title,Notes,ColorHex,UpdatedBy,UpdatedUtc) VALUES(@d,@t,@n,@color,@u,@utc)",
                                     "@d", Database.Iso(day), "@t", title.Trim(), "@n", notes, "@color", colorHex, "@u", s.Id, "@utc", Database.NowUtc())
                    ' The generated Id replaces 0, so the audit entry records the real notice Id.
                    eventId = CLng(Database.Scalar(c, "SELECT last_insert_rowid()"))
                ElseIf Database.Execute(c, "UPDATE WorkforceEvents SET Day=@d,Title=@t,Notes=@n,ColorHex=@color,UpdatedBy=@u,UpdatedUtc=@utc WHERE Id=@i AND Cancelled=0",
                                 "@d", Database.Iso(day), "@t", title.Trim(), "@n", notes, "@color", colorHex, "@u", s.Id, "@utc", Database.NowUtc(), "@i", eventId) <> 1 Then
                    Throw New InvalidOperationException("Notice no longer exists.")
                End If
                ' Inserts and edits are both logged as "SaveEvent", with the title, day and color
                ' in the detail text.
                Database.Audit(c, s.Id, "SaveEvent", "ScheduleEvent", eventId.ToString(), title & " | " & Database.Iso(day) & " | " & colorHex, "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub

    Public Shared Sub CancelEvent(ByVal s As UserSession, ByVal id As Long)
        RequireManager(s)
        Using scope = Database.OpenScope()
            Dim c = scope.Connection
            RolePolicies.AssertCurrent(c, s)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                ' Cancellation only sets the flag, which Events filters out. The Cancelled=0 guard
                ' makes a second cancel affect no rows and throw.
                If Database.Execute(c, "UPDATE WorkforceEvents SET Cancelled=1,UpdatedBy=@u,UpdatedUtc=@utc WHERE Id=@i AND Cancelled=0",
                                    "@i", id, "@u", s.Id, "@utc", Database.NowUtc()) <> 1 Then
                    Throw New InvalidOperationException("Event is no longer available.")
                End If
                Database.Audit(c, s.Id, "CancelEvent", "ScheduleEvent", id.ToString(), "Event cancelled", "", "")
                Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK")
                Throw
            End Try
        End Using
    End Sub

End Class
