''' <summary>
''' Captures a moment, at construction or through Now, and formats it or a duration as text.
''' FormattedTime pads minutes and seconds to two digits but leaves hours unpadded.
''' FormattedTimeSpan shows only the units needed, pads a lower unit only when a higher one is
''' present, and appends the matching resource label. For example, 1h 2m 5s gives "1:02:05" and 2m
''' 5s gives "2:05".
''' </summary>
Public Class clTime

	Public time As Date 
	Public Sub New()
		Call Now()
	End Sub
	
	Public Sub Now()
		time = Date.Now
	End Sub
	
	Public Function FormattedDateTime() As String
		FormattedDateTime = Trim(Str(time.Year)) & "-" & Trim(Str(time.Month))& "-" & Trim(Str(time.Day))& " " & FormattedTime()
	End Function
	
	Public Function FormattedTime() As String
		Dim t as String = ""
		Dim s As String = Trim(Str(time.Hour))
		t = t & s & ":"
		s = Trim(Str(time.Minute))
		If s.Length< 2 then s =  "0"+s
		t = t & s & ":"
		s = Trim(Str(time.Second))
		If s.Length< 2 then s =  "0"+s
		t = t & s
		FormattedTime = t
	End Function
	
	Public Function FormattedTimeSpan(ByRef dt As System.TimeSpan) As String
		Dim dtSecs As String = ""
		Dim t As String = ""
		Dim s As String = Trim(Str(dt.Seconds))
		If (dt.Minutes > 0) Or (dt.Hours > 0) Then
			If s.Length <2 Then s = "0" & s
		End If
		t = t & s
		dtSecs = My.Resources.R2R_LogDTSecs	
		If (dt.Minutes > 0) Or (dt.Hours > 0) Then
			s = Trim(Str(dt.Minutes))
			If dt.Hours > 0 Then
				If s.Length <2 Then s = "0" & s
			end If
			t = s & ":" & t
			dtSecs = My.Resources.R2R_LogDTMinSecs
		End If
		If dt.Hours > 0 Then
			s = Trim(Str(dt.Hours))
			t =  s & ":" & t
			dtSecs = My.Resources.R2R_LogDTHourMinSecs
		End If
		t = t & " " & dtSecs
		FormattedTimeSpan =  t
	End Function

End Class
