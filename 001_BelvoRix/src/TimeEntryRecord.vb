Imports System.Globalization

''' <summary>One timesheet day: clock times, overtime, leave hours and the
''' explanation text for the day.</summary>
Public NotInheritable Class TimeEntryRecord
    ''' <summary>Primary key of the stored row.</summary>
    Public Property Id As Long
    ''' <summary>The calendar day this row covers.</summary>
    Public Property WorkDate As Date
    ''' <summary>True when the row is an explicit day off.</summary>
    Public Property IsOff As Boolean
    ''' <summary>Rest-shift mode for this day.</summary>
    Public Property RestMode As String = "Manual"
    ''' <summary>First shift's clock-in (empty when unknown).</summary>
    Public Property In1 As String = ""
    ''' <summary>
    ''' The first shift's clock-out and the second shift's pair also start as "", so a new row holds
    ''' no null clock strings.
    ''' </summary>
    Public Property Out1 As String = ""
    Public Property In2 As String = ""
    Public Property Out2 As String = ""
    ''' <summary>Manual hour total; normally null.</summary>
    Public Property ManualTotal As Decimal?
    ''' <summary>Stored historical total from an import; null on ordinary rows.</summary>
    Public Property SourceTotal As Decimal?
    ''' <summary>Actual shift hours for rest shifts; null on ordinary rows.</summary>
    Public Property ActualShiftHours As Decimal?
    ''' <summary>Overtime clock-in; "" when none.</summary>
    Public Property OTStart As String = ""
    ''' <summary>Overtime clock-out; "" when none.</summary>
    Public Property OTEnd As String = ""
    ''' <summary>Paid military leave hours.</summary>
    Public Property MilitaryLeave As Decimal

    ''' <summary>The assigned shift on the work date; not serialized.</summary>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property ScheduledShift As String = ""
    ''' <summary>True when the row carries rest-shift fields (actual hours or
    ''' overtime clocks).</summary>
    <System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property NewWorkFormat As Boolean
        Get
            ' Any one of the three fields is enough. An overtime clock-out entered without a
            ' clock-in still marks the row as rest-shift format.
            Return ActualShiftHours.HasValue OrElse OTStart <> "" OrElse OTEnd <> ""
        End Get
    End Property
    ''' <summary>Overtime hours between the overtime clocks, rounded to two places;
    ''' 0 when either clock is missing or invalid.</summary>
    <System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property OTTotal As Decimal
        Get
            ' Both clocks are required; a single overtime clock counts as no overtime rather than
            ' an error.
            If OTStart = "" OrElse OTEnd = "" Then Return 0D
            Try
                ' AwayFromZero rounds a span of 1.125 hours to 1.13, where the default banker's
                ' rounding would give 1.12. An ArgumentException from the span calculation is
                ' swallowed, so a malformed clock reads as 0.
                Return Decimal.Round(TimeMath.SpanHours(OTStart, OTEnd), 2, MidpointRounding.AwayFromZero)
            Catch ex As ArgumentException
                Return 0D
            End Try
        End Get
    End Property
    ''' <summary>Straight time worked.</summary>
    Public Property WorkedHours As Decimal
    ''' <summary>
    ''' These leave hours, like the fields around them, are summed into WorkPlusLeave.
    ''' </summary>
    Public Property Vacation As Decimal
    Public Property Holiday As Decimal
    Public Property Sick As Decimal
    Public Property Personal As Decimal
    Public Property Comp As Decimal
    ''' <summary>Corps leave hours.</summary>
    Public Property Corps As Decimal
    ''' <summary>Bereavement hours, shown as their own line.</summary>
    Public Property Bereavement As Decimal
    ''' <summary>"Other" absence hours.</summary>
    Public Property OtherHours As Decimal
    ''' <summary>The Other + Bereavement block. Setting the total keeps the
    ''' bereavement portion (capped at the new total) and puts the rest in Other.</summary>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property OtherEntryHours As Decimal
        Get
            Return OtherHours + Bereavement
        End Get
        Set(value As Decimal)
            ' The check runs before either field changes, so a rejected value leaves both fields
            ' as they were.
            If value < 0 Then Throw New ArgumentException("Other hours cannot be negative.")
            ' Example: with Bereavement at 3, setting 5 leaves Bereavement 3 and Other 2, while
            ' setting 1 cuts Bereavement to 1 and Other to 0. The old Other value never matters.
            Bereavement = Math.Min(Bereavement, value)
            OtherHours = value - Bereavement
        End Set
    End Property

    ''' <summary>True when the Other + Bereavement block has hours but no Reason.</summary>
    <System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property OtherExplanationMissing As Boolean
        Get
            ' The combined block is tested, so bereavement hours alone still require a reason. A
            ' reason made only of spaces counts as missing.
            Return OtherEntryHours > 0D AndAlso String.IsNullOrWhiteSpace(Reason)
        End Get
    End Property

    ''' <summary>A "Bereavement: ..." Other row is re-filed under bereavement.</summary>
    Public Sub ClassifyOther()
        ' A null Reason is treated as empty, leading spaces are ignored and case does not matter.
        ' Example: "  bereavement: uncle" with Other 4 and Bereavement 1 gives Bereavement 5 and
        ' Other 0, leaving OtherEntryHours at 5. A second call adds nothing because Other is
        ' already 0.
        If If(Reason, "").TrimStart().StartsWith("Bereavement:", StringComparison.OrdinalIgnoreCase) Then
            Bereavement += OtherHours
            OtherHours = 0D
        End If
    End Sub
    ''' <summary>The OT acknowledgment flag.</summary>
    Public Property OTLogged As Boolean
    ''' <summary>Explanation for Other and military-leave entries.</summary>
    Public Property Reason As String = ""
    ''' <summary>JSON blob of extra columns.</summary>
    Public Property LegacyExtra As String = ""
    ''' <summary>Straight time worked plus all leave types, military leave included.</summary>
    Public ReadOnly Property WorkPlusLeave As Decimal
        Get
            ' OTTotal is not included, so overtime between the overtime clocks never counts toward
            ' this total.
            Return WorkedHours + Vacation + Holiday + Sick + Personal +
                   Comp + Corps + Bereavement + OtherHours + MilitaryLeave
        End Get
    End Property
    ''' <summary>The grid row label — "Wed  11-05-2025" style day-of-week, date.</summary>
    Public ReadOnly Property DateLabel As String
        Get
            ' The invariant culture keeps English day abbreviations whatever the machine's locale;
            ' the two spaces are literal, giving "Wed  11-05-2025".
            Return WorkDate.ToString("ddd  MM-dd-yyyy", CultureInfo.InvariantCulture)
        End Get
    End Property
End Class
