Imports System.Text.RegularExpressions

''' <summary>Vertical station / squad assignment used inside an existing division.</summary>
Public Module SquadLabels
    Public Const Field As String = "Field"
    Public Const Traffic As String = "Traffic"
    Public Const Unassigned As String = "Unassigned"
    ''' <summary>
    ''' This lists only the assignable squads; Unassigned is not in it, although Normalize accepts
    ''' it.
    ''' </summary>
    Public ReadOnly Squads As String() = {Field, Traffic}
    Private ReadOnly SquadPrefix As New Regex("^\s*squad\s+", RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Returns the canonical squad text for storage. Null or blank input becomes Unassigned, and
    ''' any value other than Field or Traffic throws.
    ''' </summary>
    Public Function Normalize(squad As String) As String
        Dim text = If(squad, "").Trim()
        ' Repeated leading prefixes are all stripped, so "Squad squad Traffic" becomes "Traffic".
        Do While SquadPrefix.IsMatch(text)
            text = SquadPrefix.Replace(text, "").Trim()
        Loop
        Select Case text
            Case "", Unassigned : Return Unassigned
            Case Field, Traffic : Return text
            Case Else : Throw New ArgumentException("Select Field, Traffic, or Unassigned for squad.")
        End Select
    End Function
End Module
