''' <summary>
''' Checks military-format times and turns one day's time entry into worked hours. NormalizeTime
''' feeds SpanHours, and Compute uses both. Records in the new work format add actual shift hours to
''' overtime, while older records sum up to two IN/OUT pairs or take a manual total. Compute writes
''' the normalized times back into the record it receives.
''' </summary>
Public NotInheritable Class TimeMath
	Private Sub New()
	End Sub

	Public Shared Function NormalizeTime(value As String) As String
		If String.IsNullOrWhiteSpace(value) Then Return ""
		' Colons are dropped before the 3 to 4 digit check, so "18:00" becomes "1800" and "600" is
		' padded to "0600".
		Dim normalized = value.Trim().Replace(":", "")
		If normalized.Length > 4 OrElse normalized.Length < 3 OrElse Not normalized.All(AddressOf Char.IsDigit) Then Throw New ArgumentException("Times must use military time: 0600, 1800, or 18:00.")
		normalized = normalized.PadLeft(4, "0"c)
		Dim h = Integer.Parse(normalized.Substring(0, 2), Globalization.CultureInfo.InvariantCulture), m = Integer.Parse(normalized.Substring(2, 2), Globalization.CultureInfo.InvariantCulture)
		If h > 23 OrElse m > 59 Then Throw New ArgumentException("Invalid military time: " & value)
		Return normalized
	End Function

	Friend Shared Function SpanHours(timeIn As String, timeOut As String) As Decimal
		Dim i = NormalizeTime(timeIn), o = NormalizeTime(timeOut)
		Dim s = Integer.Parse(i.Substring(0, 2), Globalization.CultureInfo.InvariantCulture) * 60 + Integer.Parse(i.Substring(2, 2), Globalization.CultureInfo.InvariantCulture)
		Dim e = Integer.Parse(o.Substring(0, 2), Globalization.CultureInfo.InvariantCulture) * 60 + Integer.Parse(o.Substring(2, 2), Globalization.CultureInfo.InvariantCulture)
		' An OUT earlier than IN is taken as crossing midnight. For 2200 to 0600, 360 becomes 1800
		' against 1320, giving 480/60 = 8 hours; equal times give 0.
		If e < s Then e += 1440
		Return CDec(e - s) / 60D
	End Function

	Public Shared Function Compute(e As TimeEntryRecord, Optional allowIncompleteDraft As Boolean = False) As Decimal
		For Each hours In {e.Vacation, e.Holiday, e.Sick, e.Personal, e.Comp, e.Corps, e.Bereavement, e.OtherHours, e.MilitaryLeave}
			If hours < 0 OrElse hours > 24 Then Throw New ArgumentException("Leave and other hours must be from 0 to 24 per day.")
		Next
		If e.NewWorkFormat Then
			e.OTStart = NormalizeTime(e.OTStart)
			e.OTEnd = NormalizeTime(e.OTEnd)
			If Not allowIncompleteDraft AndAlso ((e.OTStart = "") <> (e.OTEnd = "")) Then Throw New ArgumentException("Both OT Start and OT End are required.")
			' Without explicit actual hours, any legacy punch or total, or worked hours with no OT
			' times, stops the change. A record with none of these goes on with actual as 0.
			If e.ActualShiftHours Is Nothing Then
				If e.In1 <> "" OrElse e.Out1 <> "" OrElse e.In2 <> "" OrElse e.Out2 <> "" OrElse e.ManualTotal IsNot Nothing OrElse e.SourceTotal IsNot Nothing OrElse (e.WorkedHours > 0 AndAlso e.OTStart = "" AndAlso e.OTEnd = "") Then Throw New ArgumentException("Enter actual shift hours explicitly before changing a legacy time record.")
			End If
			Dim actual = e.ActualShiftHours.GetValueOrDefault()
			If actual < 0 OrElse actual > 24 OrElse (e.IsOff AndAlso actual <> 0D) Then Throw New ArgumentException("Actual shift hours must be 0–24; OFF days may have OT only.")
			' For example, 8 actual hours plus 3.5 overtime returns 11.5; the sum may not exceed
			' 24.
			Dim withOvertime = actual + CDec(e.OTTotal)
			If withOvertime > 24 Then Throw New ArgumentException("Actual plus overtime exceeds 24 hours.")
			Return Math.Round(withOvertime, 2, MidpointRounding.AwayFromZero)
		End If
		e.In1 = NormalizeTime(e.In1)
		e.Out1 = NormalizeTime(e.Out1)
		e.In2 = NormalizeTime(e.In2)
		e.Out2 = NormalizeTime(e.Out2)
		Dim first = e.In1 <> "" OrElse e.Out1 <> "", second = e.In2 <> "" OrElse e.Out2 <> ""
		Dim total = 0D
		' When a source total exists and only In1 and Out2 are filled, the day counts as one span
		' across both pairs.
		If e.SourceTotal IsNot Nothing AndAlso e.In1 <> "" AndAlso e.Out1 = "" AndAlso e.In2 = "" AndAlso e.Out2 <> "" Then
			total = SpanHours(e.In1, e.Out2)
		Else
			If first Then
				If e.In1 = "" OrElse e.Out1 = "" Then
					' A draft may leave a pair half filled; that pair then adds nothing.
					If Not allowIncompleteDraft Then Throw New ArgumentException("First IN/OUT punches must both be filled.")
				Else
					total += SpanHours(e.In1, e.Out1)
				End If
			End If
			If second Then
				If e.In2 = "" OrElse e.Out2 = "" Then
					If Not allowIncompleteDraft Then Throw New ArgumentException("Second IN/OUT punches must both be filled.")
				Else
					total += SpanHours(e.In2, e.Out2)
				End If
			End If
		End If
		For Each hours In {e.Vacation, e.Holiday, e.Sick, e.Personal, e.Comp, e.Corps, e.Bereavement, e.OtherHours}
			If hours < 0 OrElse hours > 24 Then Throw New ArgumentException("Leave and other hours must be from 0 to 24 per day.")
		Next
		' A manual total replaces the punch sum entirely and allows up to 48 hours.
		If e.ManualTotal IsNot Nothing Then
			If e.ManualTotal.Value < 0 OrElse e.ManualTotal.Value > 48 Then Throw New ArgumentException("Manual worked hours must be from 0 to 48.")
			total = e.ManualTotal.Value
		End If
		Return Math.Round(total, 2, MidpointRounding.AwayFromZero)
	End Function
End Class
