Imports Microsoft.Data.Sqlite

''' <summary>Deputy Sheriff roster continuity across termination, vacancy, and backfill.</summary>
Public Module VacantRoster

    ''' <summary>
    ''' Runs inside the caller's transaction after the employee row has been marked terminated.
    ''' Rows(0) throws when the employee does not exist, so the caller checks for the employee
    ''' first.
    ''' </summary>
    Public Sub OpenForTermination(c As SqliteConnection, s As UserSession, employeeId As Long, effective As Date)
        Dim row = Database.Table(c, "SELECT Title,Division,Squad,UnitNumber FROM Employees WHERE Id=@id", "@id", employeeId).Rows(0)
        Dim title = CStr(row("Title")), unitNumber = CStr(row("UnitNumber"))
        ' An employee without a unit number leaves the assignment history untouched, because there
        ' is no unit to return to vacancy.
        If String.IsNullOrWhiteSpace(unitNumber) Then Return

        ' One unit has one current assignment. A leadership appointment ends in acting status
        ' without overwriting the pre-existing permanent assignment recorded for his vacancy.
        Database.Execute(c,
                         "UPDATE AssignmentHistory SET IsActing=0,EndedOn=@day,EndReason='Acting assignment superseded by termination' " &
                         "WHERE UnitNumber=@unit AND IsActing=1 AND " &
                         "CAST(Id AS INTEGER)=(SELECT MAX(CAST(Id AS INTEGER)) FROM AssignmentHistory WHERE UnitNumber=@unit AND EndedOn IS NULL)",
                         "@unit", unitNumber, "@day", Database.Iso(effective))
        Database.Execute(c,
                         "UPDATE AssignmentHistory SET EndedOn=@day,EndReason='Employment ended' WHERE UnitNumber=@unit AND EndedOn IS NULL",
                         "@unit", unitNumber, "@day", Database.Iso(effective))
        ' The new open row is the vacancy marker, and CloseForHire searches for its StartReason
        ' text. The row keeps the departing employee's title, division and normalized squad.
        Database.Execute(c,
                         "INSERT INTO AssignmentHistory(EmployeeId,Unit,Division,Squad,UnitNumber,IsActing,StartedOn,EndedOn,StartReason,EndReason,CreatedBy,CreatedUtc) VALUES(@e,@title,@div,@squad,@unit,0,@start,NULL,'Vacant unit returned for hiring','',@by,@now)",
                         "@e", employeeId, "@title", title, "@div", CStr(row("Division")), "@squad", SquadLabels.Normalize(CStr(row("Squad"))),
                         "@unit", unitNumber, "@start", Database.Iso(effective), "@by", s.Id, "@now", Database.NowUtc())

        StoreWorkforce.EnsureMandatoryPositions(c)
        Database.Audit(c, New Long?(s.Id), "ReturnVacantUnit", "Unit", unitNumber, "Unit returned to vacancy for hiring", title, "Vacant")
    End Sub

    ''' <summary>
    ''' Called on reactivation and after every SaveEmployee, inside the caller's transaction. The
    ''' first update closes the employee's own open rows only when their unit has an open vacancy
    ''' marker.
    ''' </summary>
    Public Sub CloseForHire(c As SqliteConnection, s As UserSession, employeeId As Long, effective As Date)
        ' Reactivation can open or correct the current roster row; it never restores an old unit.
        Database.Execute(c,
                         "UPDATE AssignmentHistory SET EndedOn=@day,EndReason='Unit vacated; superseded by new assignment' " &
                         "WHERE EmployeeId=@e AND EndedOn IS NULL AND EXISTS(SELECT 1 FROM AssignmentHistory v WHERE v.UnitNumber<>'' AND v.UnitNumber=AssignmentHistory.UnitNumber AND v.StartReason='Vacant unit returned for hiring' AND v.EndedOn IS NULL)",
                         "@e", employeeId, "@day", Database.Iso(effective))
        ' Relabels older open 'Assigned to' rows whose numeric Id is below the earliest open
        ' vacancy marker on the same unit. The rows stay open.
        Database.Execute(c,
                         "UPDATE AssignmentHistory SET EndReason='Unit vacated; superseded on current assignment record' " &
                         "WHERE EndedOn IS NULL AND EndReason LIKE 'Assigned to %%' AND CAST(Id AS INTEGER)<" &
                         "(SELECT MIN(CAST(v.Id AS INTEGER)) FROM AssignmentHistory v WHERE v.UnitNumber<>'' AND v.UnitNumber=AssignmentHistory.UnitNumber AND v.StartReason='Vacant unit returned for hiring' AND v.EndedOn IS NULL)")
        ' The unit number is read after the updates. With no unit number, no backfill row is
        ' written.
        Dim row = Database.Table(c, "SELECT UnitNumber FROM Employees WHERE Id=@id", "@id", employeeId).Rows(0)
        Dim unitNumber = CStr(row("UnitNumber"))
        If String.IsNullOrWhiteSpace(unitNumber) Then Return

        If Database.Table(c, "SELECT 1 FROM AssignmentHistory WHERE EmployeeId=@id AND UnitNumber=@unit AND EndedOn IS NULL", "@id", employeeId, "@unit", unitNumber).Rows.Count > 0 Then Return

        ' Copies the employee's current title, division, squad and unit into a new open row. This
        ' happens only when the employee has no open row on that unit.
        Database.Execute(c,
                         "INSERT INTO AssignmentHistory(EmployeeId,Unit,Division,Squad,UnitNumber,IsActing,StartedOn,EndedOn,StartReason,EndReason,CreatedBy,CreatedUtc) SELECT Id,Title,Division,Squad,UnitNumber,0,@start,NULL,'Filled vacant unit','',@by,@now FROM Employees WHERE Id=@id",
                         "@id", employeeId, "@start", Database.Iso(effective), "@by", s.Id, "@now", Database.NowUtc())
        Database.Audit(c, New Long?(s.Id), "BackfillUnit", "Unit", unitNumber, "Vacant unit backfilled", "Vacant", "")
    End Sub
End Module
