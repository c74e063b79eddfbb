''' <summary>
''' WPF-facing inventory boundary. WPF supplies an already-authenticated
''' UserSession; every read and write is re-proven below the presentation layer.
''' </summary>
Public NotInheritable Class WpfInventory
    ''' <summary>
    ''' Private constructor: all members are shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Checks that the session is still current, that the Inventory &amp; Assets navigation entry
    ''' is allowed and that the user may view assets. Any failure throws the same
    ''' UnauthorizedAccessException. Every public method calls this after opening its database
    ''' scope.
    ''' </summary>
    Private Shared Sub Demand(ByVal s As UserSession)
        If Not StoreAuth.SessionIsCurrent(s) OrElse
           Not NavigationPolicies.Allowed(s, "Inventory & Assets") OrElse
           Not AssetStore.CanView(s) Then
            Throw New UnauthorizedAccessException("Inventory access changed. Sign in again.")
        End If
    End Sub

    ''' <summary>
    ''' Returns two tables: Items, the asset list visible to the session, and Permissions, a single
    ''' row the front end reads to enable or hide actions.
    ''' </summary>
    Public Shared Function Snapshot(ByVal s As UserSession) As DataSet
        Using scope = Database.OpenScope()
            Demand(s)
            Dim result = New DataSet()
            Dim items = AssetStore.List(s)
            items.TableName = "Items"
            result.Tables.Add(items)
            Dim permissions = New DataTable("Permissions")
            permissions.Columns.Add("Manage", GetType(Boolean))
            permissions.Columns.Add("Audit", GetType(Boolean))
            permissions.Columns.Add("Mode", GetType(String))
            ' Adds one Boolean column per action name in InventoryRoleAccess.Actions before the
            ' row is created, so the row has a slot for each. Their values below are evaluated on
            ' the scope's connection.
            For Each action In InventoryRoleAccess.Actions
                permissions.Columns.Add(action, GetType(Boolean))
            Next
            Dim row = permissions.NewRow()
            row("Manage") = AssetStore.CanManage(s)
            row("Audit") = InventoryPolicy.CanAudit(s)
            row("Mode") = InventoryPolicy.Mode(s)
            For Each action In InventoryRoleAccess.Actions
                row(action) = InventoryRoleAccess.Allowed(scope.Connection, s, action)
            Next
            permissions.Rows.Add(row)
            result.Tables.Add(permissions)
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Bundles History, Fields and Equipment for one asset. Callers must test for the Audits table,
    ''' which exists only when the inventory mode is not "Own assigned".
    ''' </summary>
    Public Shared Function Details(ByVal s As UserSession, ByVal id As Long) As DataSet
        Using Database.OpenScope()
            Demand(s)
            Dim result = New DataSet()
            Dim history = AssetStore.History(s, id)
            history.TableName = "History"
            result.Tables.Add(history)
            Dim fields = AssetStore.CustomValues(s, id)
            fields.TableName = "Fields"
            result.Tables.Add(fields)
            Dim equipment = AssetStore.VehicleEquipment(s, id)
            equipment.TableName = "Equipment"
            result.Tables.Add(equipment)
            If InventoryPolicy.Mode(s) <> "Own assigned" Then
                Dim audits = AssetStore.AuditHistory(s, id)
                audits.TableName = "Audits"
                result.Tables.Add(audits)
            End If
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Read-only list of possible assignees, returned after the same access check as every other
    ''' call.
    ''' </summary>
    Public Shared Function Assignees(ByVal s As UserSession) As DataTable
        Using Database.OpenScope()
            Demand(s)
            Return AssetStore.Assignees(s)
        End Using
    End Function

    ''' <summary>
    ''' Requires manage rights on top of Demand. The asset is looked up in the session's own List
    ''' result, so an id outside that list is refused as unavailable rather than queried directly.
    ''' The matching row, not the id, is passed to VehiclesFor.
    ''' </summary>
    Public Shared Function Vehicles(ByVal s As UserSession, ByVal id As Long) As DataTable
        Using Database.OpenScope()
            Demand(s)
            If Not AssetStore.CanManage(s) Then Throw New UnauthorizedAccessException()
            Dim asset = AssetStore.List(s).AsEnumerable().
                FirstOrDefault(Function(r) CLng(r("Id")) = id)
            If asset Is Nothing Then Throw New UnauthorizedAccessException("Asset unavailable.")
            Return AssetStore.VehiclesFor(s, asset)
        End Using
    End Function

    ''' <summary>
    ''' Issues every selected asset to one employee in a single transaction, so either all issues
    ''' commit or none do. Revisions are matched to ids by index.
    ''' </summary>
    Public Shared Sub BatchIssue(ByVal s As UserSession,
                                 ByVal ids() As Long,
                                 ByVal revisions() As Integer,
                                 ByVal employee As Long,
                                 ByVal note As String)
        ' Arguments are validated before any scope is opened, so malformed input never touches the
        ' database.
        ValidateBatch(ids, revisions, note)
        Using scope = Database.OpenScope()
            Demand(s)
            Dim con = scope.Connection
            ' BEGIN IMMEDIATE takes SQLite's write lock at the start, so no other writer can
            ' commit between the per-asset steps of this batch.
            Database.Execute(con, "BEGIN IMMEDIATE")
            Try
                For i = 0 To ids.Length - 1
                    AssetStore.IssueInTransaction(con, s, ids(i), revisions(i),
                                                  employee, "*", note, "", "", "")
                Next
                Database.Execute(con, "COMMIT")
            Catch
                ' A failure on any item rolls back the whole batch, and the original exception is
                ' rethrown to the caller.
                Database.Execute(con, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Same all-or-nothing pattern as BatchIssue, applying one condition, status and note to every
    ''' returned asset.
    ''' </summary>
    Public Shared Sub BatchReturn(ByVal s As UserSession,
                                  ByVal ids() As Long,
                                  ByVal revisions() As Integer,
                                  ByVal condition As String,
                                  ByVal status As String,
                                  ByVal note As String)
        ValidateBatch(ids, revisions, note)
        Using scope = Database.OpenScope()
            Demand(s)
            Dim con = scope.Connection
            Database.Execute(con, "BEGIN IMMEDIATE")
            Try
                For i = 0 To ids.Length - 1
                    AssetStore.ReturnInTransaction(con, s, ids(i), revisions(i),
                                                   condition, status, note)
                Next
                Database.Execute(con, "COMMIT")
            Catch
                Database.Execute(con, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Accepts 1 to 100 ids with one revision each, no duplicates, and a non-blank note of at most
    ''' 1000 characters. For example, ids {4, 4} give Distinct().Count() of 1 against a length of 2
    ''' and are rejected.
    ''' </summary>
    Private Shared Sub ValidateBatch(ByVal ids() As Long,
                                     ByVal revisions() As Integer,
                                     ByVal note As String)
        If ids Is Nothing OrElse revisions Is Nothing OrElse
           ids.Length = 0 OrElse ids.Length > 100 OrElse ids.Length <> revisions.Length OrElse
           ids.Distinct().Count() <> ids.Length OrElse
           String.IsNullOrWhiteSpace(note) OrElse note.Length > 1000 Then
            Throw New ArgumentException("Select 1–100 distinct assets and enter a custody reason.")
        End If
    End Sub

    ''' <summary>
    ''' Single-asset write: no transaction is opened here, so the checks and the write are left to
    ''' AssetStore.AssignToVehicle inside the scope.
    ''' </summary>
    Public Shared Sub AssignVehicle(ByVal s As UserSession, ByVal id As Long,
                                    ByVal revision As Integer, ByVal vehicle As Long,
                                    ByVal note As String)
        Using Database.OpenScope()
            Demand(s)
            AssetStore.AssignToVehicle(s, id, revision, vehicle, note)
        End Using
    End Sub

    ''' <summary>
    ''' Records one audit result. Group audits go through CompleteGroupAudit instead, which wraps
    ''' many records and a summary in one transaction.
    ''' </summary>
    Public Shared Sub Audit(ByVal s As UserSession, ByVal id As Long,
                            ByVal revision As Integer, ByVal result As String,
                            ByVal note As String)
        Using Database.OpenScope()
            Demand(s)
            AssetStore.RecordAudit(s, id, revision, result, note)
        End Using
    End Sub

    ''' <summary>
    ''' Lists the rows a group audit must cover. CompleteGroupAudit rereads the same filter and
    ''' requires the caller to submit exactly these ids.
    ''' </summary>
    Public Shared Function GroupAuditSnapshot(ByVal s As UserSession,
                                              ByVal category As String,
                                              ByVal item As String,
                                              ByVal division As String) As DataTable
        Using scope = Database.OpenScope()
            Demand(s)
            Return AssetStore.AuditGroupRows(scope.Connection, s, category, item, division)
        End Using
    End Function

    Public Shared Sub CompleteGroupAudit(ByVal s As UserSession,
                                         ByVal category As String,
                                         ByVal item As String,
                                         ByVal division As String,
                                         ByVal ids() As Long,
                                         ByVal revisions() As Integer,
                                         ByVal results() As String,
                                         ByVal notes() As String)
        ' Every array must be parallel to ids, and the ids must be distinct. Unlike ValidateBatch,
        ' there is no upper count and the notes are not checked here.
        If ids Is Nothing OrElse revisions Is Nothing OrElse results Is Nothing OrElse
           notes Is Nothing OrElse ids.Length = 0 OrElse ids.Length <> revisions.Length OrElse
           ids.Length <> results.Length OrElse ids.Length <> notes.Length OrElse
           ids.Distinct().Count() <> ids.Length Then
            Throw New ArgumentException("Complete every distinct item in the group.")
        End If
        Using scope = Database.OpenScope()
            Demand(s)
            Dim con = scope.Connection
            Database.Execute(con, "BEGIN IMMEDIATE")
            Try
                ' Membership is reread inside the write transaction and compared as sorted id
                ' lists. Current {3, 7, 9} matches submitted {9, 3, 7}, but if an asset has joined
                ' or left the group since the snapshot, the sequences differ and the whole audit
                ' is rolled back.
                Dim current = AssetStore.AuditGroupRows(con, s, category, item, division).
                    AsEnumerable().Select(Function(row) CLng(row("Id"))).OrderBy(Function(id) id)
                If Not current.SequenceEqual(ids.OrderBy(Function(id) id)) Then
                    Throw New InvalidOperationException(
                        "Group membership changed. Reopen the group audit.")
                End If
                For i = 0 To ids.Length - 1
                    AssetStore.RecordAuditInTransaction(con, s, ids(i), revisions(i),
                                                        results(i), notes(i))
                Next
                ' One summary audit entry is written in the same transaction, for example "3
                ' records; 2 verified" when two of three results equal "Verified".
                Database.Audit(con, s.Id, "Complete group audit", "Inventory group",
                               category & " / " & item & " / " & division,
                               ids.Length.ToString() & " records; " &
                               results.Count(Function(x) x = "Verified").ToString() &
                               " verified", "", "")
                Database.Execute(con, "COMMIT")
            Catch
                Database.Execute(con, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Single-asset lifecycle change delegated to AssetStore.ChangeLifecycle; no transaction is
    ''' opened at this level.
    ''' </summary>
    Public Shared Sub ChangeStatus(ByVal s As UserSession, ByVal id As Long,
                                   ByVal revision As Integer, ByVal status As String,
                                   ByVal note As String)
        Using Database.OpenScope()
            Demand(s)
            AssetStore.ChangeLifecycle(s, id, revision, status, note)
        End Using
    End Sub
End Class
