Option Strict On
Option Explicit On

Imports System.Globalization

Friend Class ShiftTile
    Public Property Id As Long
    Public Property Label As String = "Patrol"
    Public Property StartText As String = "0600"
    Public Property EndText As String = "1800"
    Public Property Status As String = "Draft"
    Public Property Notes As String = ""
    Public Property ColorKey As String = "Auto"

    ''' <summary>
    ''' Logical day the shift belongs to; the trailing overnight segment keeps this day while
    ''' DisplayDay moves later.
    ''' </summary>
    Public Property ShiftDay As Date ' LOGICAL — overnight trailing segments keep their raw day

    Public Property DisplayDay As Date ' CELL    — the day this segment renders on
    Public Property SegmentStart As Date ' VISUAL
    Public Property SegmentEnd As Date ' VISUAL

    Public Property DragDayOffset As Integer

    ''' <summary>
    ''' True only for the trailing segment of an overnight shift; .Date drops the time of day from
    ''' both sides.
    ''' </summary>
    Public ReadOnly Property IsCarry() As Boolean
        Get
            Return DisplayDay.Date > ShiftDay.Date
        End Get
    End Property

    Public ReadOnly Property DayOffset() As Integer
        Get
            Return If(IsCarry, 1, 0)
        End Get
    End Property

    Public ReadOnly Property Continues() As Boolean
        Get
            ' Four-digit texts sort like times, so start "2200" above end "0600" marks a midnight
            ' crossing; end "0000" is excluded because that shift stops exactly at midnight.
            Return (Not IsCarry) AndAlso
                String.CompareOrdinal(StartText, EndText) > 0 AndAlso
                EndText <> "0000"
        End Get
    End Property

    Public ReadOnly Property SegmentRange() As String
        Get
            Return $"{SegmentStart.ToString("HHmm", CultureInfo.InvariantCulture)}–{SegmentEnd.ToString("HHmm", CultureInfo.InvariantCulture)}"
        End Get
    End Property

    Public ReadOnly Property SegmentCaption() As String
        Get
            ' Hours come from the visual segment only, with up to two decimals: 0600 to 1330 gives
            ' "7.5h".
            Dim Hours As String = (SegmentEnd - SegmentStart).TotalHours.ToString("0.##", CultureInfo.InvariantCulture) & "h"
            If IsCarry Then Return "← prior day · " & Hours
            If Continues Then Return "→ next day · " & Hours
            ' Reached by a non-crossing segment whose end falls on the next day's midnight, such
            ' as 1800 to 0000.
            If SegmentEnd.Date > DisplayDay.Date Then Return "Ends midnight · " & Hours

            Return Hours
        End Get
    End Property

    Public ReadOnly Property FullDescription() As String
        Get
            ' For "2200" to "0600" the end date is printed one day after ShiftDay.
            Return $"{Label} | {ShiftDay.ToString("MM/dd", CultureInfo.InvariantCulture)} {StartText} → {ShiftDay.AddDays(If(String.CompareOrdinal(StartText, EndText) > 0, 1, 0)).ToString("MM/dd", CultureInfo.InvariantCulture)} {EndText} [{Status}]"
        End Get
    End Property
End Class
