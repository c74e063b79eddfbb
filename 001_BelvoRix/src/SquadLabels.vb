Public NotInheritable Class SquadLabels
    Public Shared ReadOnly Defaults() As String = {"Patrol - Alpha Squad", "Patrol - Bravo Squad", "Patrol - Charlie Squad", "Patrol - Delta Squad", "C.I.U. - Criminal Investigations Unit", "Court Services", "Corps Deputy"}
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Null counts as empty. Text over 100 characters or containing control characters, newlines
    ''' included, is rejected. "Unassigned" in any case is stored as "".
    ''' </summary>
    Public Shared Function Normalize(value As String) As String
        Dim clean = If(value, "").Trim()
        If clean.Length > 100 OrElse clean.Any(Function(ch) Char.IsControl(ch)) Then Throw New ArgumentException("Squad must be 100 characters or fewer, on one line.")
        Return If(String.Equals(clean, "Unassigned", StringComparison.OrdinalIgnoreCase), "", clean)
    End Function
    ''' <summary>
    ''' A squad wins over a division. A Patrol division with no squad groups as "Patrol -
    ''' Unassigned", and neither field set gives "Unassigned".
    ''' </summary>
    Public Shared Function GroupFor(person As DataRow) As String
        Dim squad = Convert.ToString(person("Squad")).Trim()
        If squad <> "" Then Return squad
        Dim division = Convert.ToString(person("Division")).Trim()
        If division = "" Then Return "Unassigned"
        Return If(String.Equals(division, "Patrol", StringComparison.OrdinalIgnoreCase), "Patrol - Unassigned", division)
    End Function
    Public Shared Function Options(people As DataTable) As String()
        ' "Unassigned" comes first, then the defaults, then squads in use. The case-insensitive
        ' Distinct keeps the first spelling seen, so a stored "patrol - alpha squad" merges into
        ' the default.
        Return {"Unassigned"}.Concat(Defaults).Concat(people.AsEnumerable().Select(Function(r) Convert.ToString(r("Squad"))).Where(Function(v) v <> "")).Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
    End Function
    ''' <summary>
    ''' Matching uses lowercase substrings, checked in order. Example: "Patrol - Unassigned" gets 4,
    ''' anything unrecognised gets 8, and only an exact "unassigned" sorts last at 9.
    ''' </summary>
    Public Shared Function SortOrder(label As String) As Integer
        Dim x = label.ToLowerInvariant()
        If x.Contains("patrol") AndAlso x.Contains("alpha") Then Return 0
        If x.Contains("patrol") AndAlso x.Contains("bravo") Then Return 1
        If x.Contains("patrol") AndAlso x.Contains("charlie") Then Return 2
        If x.Contains("patrol") AndAlso x.Contains("delta") Then Return 3
        If x.Contains("patrol") Then Return 4
        If x.Contains("c.i.u") OrElse x.Contains("ciu") OrElse x.Contains("investigation") Then Return 5
        If x.Contains("court") Then Return 6
        If x.Contains("corps") Then Return 7
        If x = "unassigned" Then Return 9
        Return 8
    End Function
End Class
