Option Strict On
Option Explicit On

Friend NotInheritable Class PlannerCellInfo
    ''' <summary>
    ''' Readonly fixes only the list instance; its contents can still change.
    ''' </summary>
    Public ReadOnly Tiles As New List(Of ShiftTile)
    Public Property DayStatus As String = ""
    Public Property Blocked As Boolean
End Class
