Partial Public NotInheritable Class PlannerPage
    Inherits UserControl

    ''' <summary>
    ''' Maps a colour key to a light tile fill. Any key not listed, including "Auto", falls through
    ''' to ShiftColor with the tile's label and start and end text.
    ''' </summary>
    Friend Shared Function TileColor(tile As ShiftTile) As Color
          Select Case tile.ColorKey
                  Case "Blue" : Return Color.FromArgb(186, 220, 250)
                  Case "Coral" : Return Color.FromArgb(255, 173, 164)
                  Case "Mint" : Return Color.FromArgb(196, 239, 218)
                  Case "Purple" : Return Color.FromArgb(222, 204, 249)
                  Case "Gold" : Return Color.FromArgb(255, 226, 160)
                   Case "Teal" : Return Color.FromArgb(164, 228, 231)
                   Case "Pink" : Return Color.FromArgb(249, 202, 226)
              End Select
              Dim fallback = ShiftColor(tile.Label, tile.StartText, tile.EndText)
              Return fallback
      End Function

    Private Shared Function PublishedColor(tile As ShiftTile) As Color
        Dim key = tile.ColorKey
        ' "Auto" is resolved from label keywords in the order written, and the first match wins,
        ' so a label containing both "training" and "admin" becomes Pink.
        If key = "Auto" Then
            Dim caption = tile.Label.ToLowerInvariant()
            If caption.Contains("detention") Then
                ' Ordinal text comparison marks an overnight shift. Start "22:00" against end
                ' "06:00" gives a result above 0, so Purple is chosen, while "08:00" to "16:00"
                ' gives Gold.
                key = If(String.CompareOrdinal(tile.StartText, tile.EndText) > 0, "Purple", "Gold")
            ElseIf caption.Contains("training") OrElse caption.Contains("court") Then
                key = "Pink"
            ElseIf caption.Contains("dispatch") Then
                key = "Teal"
            ElseIf caption.Contains("admin") Then
                key = "Purple"
            ElseIf caption.Contains("detail") Then
                key = "Coral"
            ElseIf String.CompareOrdinal(tile.StartText, tile.EndText) > 0 OrElse caption.Contains("night") Then
                key = "Blue"
            Else
                key = "Mint"
            End If
        End If
        Select Case key
            Case "Blue" : Return Color.FromArgb(47, 109, 192)
            Case "Coral" : Return Color.FromArgb(255, 159, 150)
            Case "Mint" : Return Color.FromArgb(112, 209, 168)
            Case "Purple" : Return Color.FromArgb(119, 72, 184)
            Case "Gold" : Return Color.FromArgb(245, 197, 96)
            Case "Teal" : Return Color.FromArgb(37, 126, 137)
            Case "Pink" : Return Color.FromArgb(238, 160, 205)
            ' Unrecognised keys get the light fill from TileColor instead of a published shade.
            Case Else : Return TileColor(tile)
        End Select
    End Function

    Friend Sub ResumeWorkspace()
        ' The flag stays true only while the option lists are rebuilt, and Finally clears it even
        ' if that fails.
        loading = True
        Try
            ' Division names are collected distinct, non-empty and sorted, and "All divisions" is
            ' placed before them as the first entry.
            Dim divisions = WorkforceStore.VisibleEmployees(session, "", False).AsEnumerable() _
                .Select(Function(r) CStr(r("Division"))) _
                .Where(Function(v) v <> "") _
                .Distinct() _
                .OrderBy(Function(v) v)
            WorkspaceState.RefreshOptions(divisionBox, (New String() {"All divisions"}).Concat(divisions).ToArray())
            RefreshTemplates()
        Finally
            loading = False
        End Try

        ' Reload runs only after loading is false again.
        Reload()
    End Sub
End Class
