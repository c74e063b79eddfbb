''' <summary>Inventory & Assets as the asset page drives the store, and the custody rules it rests on.</summary>
Public Class InventoryTests
    ''' <summary>
    ''' Registers an asset through the same Save call the asset page makes, with 0 for both the id
    ''' and the revision of a new record, then looks up its id by tag. Without fleet data, the name
    ''' is the category plus the tag. With fleet data, the name is "Patrol car" and the dictionary
    ''' goes in as the last argument. Single throws unless the tag appears exactly once, so every
    ''' test needs distinct tags.
    ''' </summary>
    Private Shared Function Register(admin As UserSession, tag As String, category As String, serial As String, Optional fleet As Dictionary(Of String, String) = Nothing) As Long
        AssetStore.Save(admin, 0, 0, tag, If(fleet Is Nothing, category & " " & tag, "Patrol car"), category, "Patrol", serial, "", "", "Good", "Armory", "", "", "", "Available", Nothing, Nothing, fleet)
        Return CLng(AssetStore.List(admin).AsEnumerable().Single(Function(r) CStr(r("AssetTag")) = tag)("Id"))
    End Function

    ''' <summary>
    ''' Every changing store call takes the asset's current revision, and each accepted change moves
    ''' it on. So the tests reread it right before each call.
    ''' </summary>
    Private Shared Function Revision(admin As UserSession, id As Long) As Integer
        Return CInt(AssetStore.List(admin).AsEnumerable().Single(Function(r) CLng(r("Id")) = id)("Revision"))
    End Function

    <Fact>
    Public Sub AssetIsRegisteredIssuedAndReturnedUnderItsSerialRules()
        Dim admin = TestDatabase.Administrator()
        Dim emp = TestDatabase.AddEmployee(admin, "701", "Cole", "Tran")
        ' Firearms need a serial number that no other firearm holds, in any letter case.
        Assert.Throws(Of ArgumentException)(Sub() Register(admin, "F-1", "Firearms", ""))
        ' "AB12" is accepted here, and "ab12" on the next line is refused. This shows that firearm
        ' serial uniqueness ignores letter case.
        Dim gun = Register(admin, "F-1", "Firearms", "AB12")
        Assert.Throws(Of ArgumentException)(Sub() Register(admin, "F-2", "Firearms", "ab12"))
        AssetStore.Issue(admin, gun, Revision(admin, gun), emp, "Duty weapon")
        Assert.Equal("Issued", AssetStore.ForEmployee(admin, emp).AsEnumerable().Single()("Status"))
        ' An issued item keeps its custody until it is returned.
        Assert.Throws(Of InvalidOperationException)(Sub() AssetStore.ChangeLifecycle(admin, gun, Revision(admin, gun), "Maintenance", "Sight repair"))
        ' One less than the current revision stands for a window opened before the last change.
        ' The store refuses it instead of applying it over the newer state.
        Assert.Throws(Of InvalidOperationException)(Sub() AssetStore.Issue(admin, gun, Revision(admin, gun) - 1, emp, "Stale"))
        AssetStore.ReturnItem(admin, gun, Revision(admin, gun), "Good", "Available", "Back in armory")
        Assert.Empty(AssetStore.ForEmployee(admin, emp).Rows)
        ' Only the Registered and Returned entries are checked, so the history may hold further
        ' actions, such as the issue itself.
        Dim actions = AssetStore.History(admin, gun).AsEnumerable().Select(Function(r) CStr(r("Action"))).ToArray()
        Assert.Contains("Registered", actions)
        Assert.Contains("Returned", actions)
    End Sub

    <Fact>
    Public Sub VehicleWithInstalledEquipmentIsNotDisposed()
        Dim admin = TestDatabase.Administrator()
        ' Every field named in FleetFields starts empty, so only the unit number (and the bad VIN
        ' in the copy below) carries a value.
        Dim fleet = AssetStore.FleetFields.ToDictionary(Function(k) k, Function(k) "")
        fleet("UnitNumber") = "12"
        ' The VIN "123" goes into a copy of fleet, so fleet itself stays without a VIN for the car
        ' registered next.
        Assert.Throws(Of ArgumentException)(Sub() Register(admin, "BAD-VIN", "Vehicles", "", New Dictionary(Of String, String)(fleet) From {{"VIN", "123"}}))
        Dim car = Register(admin, "V-12", "Vehicles", "", fleet)
        Dim radio = Register(admin, "R-1", "Radios", "RX-1")
        ' Assigning the radio to the car gives the radio the status "Vehicle assigned". While it
        ' is installed, the car cannot be disposed. Returning the radio lifts that block.
        AssetStore.AssignToVehicle(admin, radio, Revision(admin, radio), car, "Dash radio")
        Assert.Equal("Vehicle assigned", AssetStore.List(admin).AsEnumerable().Single(Function(r) CLng(r("Id")) = radio)("Status"))
        Assert.Throws(Of InvalidOperationException)(Sub() AssetStore.ChangeLifecycle(admin, car, Revision(admin, car), "Disposed", "Totalled"))
        AssetStore.ReturnItem(admin, radio, Revision(admin, radio), "Good", "Available", "Removed")
        AssetStore.ChangeLifecycle(admin, car, Revision(admin, car), "Disposed", "Totalled")
        Assert.Equal("Disposed", AssetStore.List(admin).AsEnumerable().Single(Function(r) CLng(r("Id")) = car)("Status"))
    End Sub

    <Fact>
    Public Sub InventorySummaryShowsMoneyAsCurrency()
        Dim admin = TestDatabase.Administrator()
        ' The known cost of 1200.5 is the argument after "Available". The summary dialog must show
        ' it formatted as money.
        AssetStore.Save(admin, 0, 0, "R-9", "Radio", "Radios", "Patrol", "RX-9", "", "", "Good", "Armory", "", "", "", "Available", 1200.5D, Nothing)
        Dim shown = ""
        ' DialogWatch hands this action the summary dialog through BeginInvoke. The action reads
        ' the formatted cell before closing the dialog, so the text is captured while the grid
        ' still exists.
        Dim read = Sub(d As Form)
                       Dim grid = DialogWatch.Find(Of DataGridView)(d)
                       shown = CStr(grid.Rows(0).Cells("Known cost").FormattedValue)
                       d.Close()
                   End Sub
        ' The watch is created first so it is already polling when the action opens the dialog.
        ' The page sits in a shown form so its controls have handles.
        Using watch As New DialogWatch With {.Act = read}, host As New Form, page As New AssetPage(admin)
            host.Controls.Add(page) : host.Show()
            ' The action sits in the page's "More actions" menu, which runs the hidden button's action.
            CType(DialogWatch.Find(Of Button)(page, Function(b) b.Text = "Inventory summary").Tag, Action).Invoke()
        End Using
        ' The expected text uses the same current culture as the grid, so the test holds in any
        ' culture. Under en-US, for example, it is "$1,200.50".
        Assert.Equal(String.Format("{0:C2}", 1200.5D), shown)
    End Sub
End Class
