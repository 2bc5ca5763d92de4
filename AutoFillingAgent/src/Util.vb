' Shared string helpers that escape quotes, strip surrounding double quotes, add unique items to a
' delimited list, split a dash-separated id into three integers, and convert between date strings
' and serial numbers. DateToNum and NumToDate share one base, 1900-01-01 counted as day 2, so for
' later dates NumToDate turns DateToNum's output back into a date, with time to the second.
Option Strict Off
Option Explicit On 
Public Class Util
	Public Shared Function Instead(ByVal s As String, ByVal k As Short) As String
		Dim temp As String
		temp = s
		' Blank or whitespace-only input is returned exactly as given, without trimming.
		If Trim(s) = "" Then
			Instead = temp
			Exit Function
		End If
		temp = RTrim(temp)
		' k=1 doubles single quotes, k=2 doubles double quotes, and any other k doubles both. For
		' example, "it's " with k=1 becomes "it''s".
		If k = 1 Then
			temp = Replace(temp, "'", "''")
		ElseIf k = 2 Then 
			temp = Replace(temp, Chr(34), Chr(34) & Chr(34))
		Else
			temp = Replace(temp, "'", "''")
			temp = Replace(temp, Chr(34), Chr(34) & Chr(34))
		End If
		Instead = temp
	End Function
	'====================================================================
	'name:ClearDblMarks
	'trace:useby =cal
	'====================================================================
	Public Shared Function ClearDblMarks(ByVal result As String, Optional ByVal useBy As String = "") As String
		result = Trim(result)
		If Len(result) = 0 Then
			Return ""
		End If
		' Quotes are stripped only when both ends carry one, so "12" in quotes becomes 12, but a
		' lone quote character is kept.
		If Len(result) > 1 And Left(result, 1) = Chr(34) And Right(result, 1) = Chr(34) Then
			result = Mid(result, 2, Len(result) - 2)
		End If
		If IsNumeric(result) Then
			' A numeric value with a leading dot gets a zero in front: ".5" becomes "0.5".
			If Left(result, 1) = "." Then
				result = "0" & result
			End If
		Else
			If useBy = "cal" Then
				result = result.Replace(Chr(34) & Chr(34), Chr(34))
			End If
		End If
		Return result
	End Function
	'====================================================================
	'name: AppendItemToList
	'====================================================================
	Public Shared Function AppendItemToList(ByVal ItemName As String, ByRef ItemList As String, Optional ByVal Delimiter As String = ",")
		Dim i As Integer
		If ItemList = "" Then
			ItemList = ItemName
		Else
			' Wrapping both sides in delimiters matches whole items only. With list "ab,c", item
			' "b" searches ",b," in ",ab,c,", finds nothing, and is appended.
			i = InStr(1, Delimiter & ItemList & Delimiter, Delimiter & ItemName & Delimiter)
			If i = 0 Then
				ItemList = ItemList & Delimiter & ItemName
			End If
		End If
	End Function
	Public Shared Function ParseId(ByVal id As String, ByRef sheetNo As Integer, ByRef r As Integer, ByRef c As Integer)
		' "1-2-3" gives sheetNo 1, r 2, c 3. Fewer than three parts makes the index fail.
		sheetNo = CInt(Split(id, "-")(0))
		r = CInt(Split(id, "-")(1))
		c = CInt(Split(id, "-")(2))
	End Function
	Public Shared Function DateToNum(ByVal s As String) As Double
		Dim msPerSecond As Long
		Dim msPerMinute As Long
		Dim msPerHour As Long
		Dim msPerDay As Long
		Dim r As Double
		Dim h As Integer
		Dim m As Integer
		Dim s2 As Integer
		msPerSecond = 1000
		msPerMinute = 60 * msPerSecond
		msPerHour = 60 * msPerMinute
		msPerDay = 24 * msPerHour
		If Not IsDate(s) Then
			Return 0
		End If
		Dim tempDate As Date = CDate(s)
		' 1900-01-01 gives 2 and 1900-01-02 gives 3. Earlier dates are clamped to 2.
		r = DateDiff("d", New Date(1900, 1, 1), tempDate) + 2
		If r < 2 Then
			r = 2
		End If
		h = tempDate.Hour
		m = tempDate.Minute
		s2 = tempDate.Second
		If h = 0 And m = 0 And s2 = 0 Then
		Else
			' The time becomes a day fraction rounded to ten decimals. For example, 12:00:00 adds
			' 43200000/86400000 = 0.5.
			r = r + CDbl(Format(((((h * msPerHour) + (m * msPerMinute) + (s2 * msPerSecond)) / msPerDay)), "0.0000000000"))
		End If
		Return r
	End Function
	Public Shared Function NumToDate(ByVal x As Double) As String
		Dim msPerSecond As Long
		Dim msPerMinute As Long
		Dim msPerHour As Long
		Dim msPerDay As Long
		
		Dim c As Integer
		Dim s As Double
		Dim p As Integer
		Dim dayNum As Integer
		
		Dim d As String
		Dim t As String
		Dim tt As Integer
		
		d = ""
		t = ""
		msPerSecond = 1000
		msPerMinute = 60 * msPerSecond
		msPerHour = 60 * msPerMinute
		msPerDay = 24 * msPerHour
		
		If Not IsNumeric(x) Then
			Return ""
		End If
		
		dayNum = CInt(Int(x))
		s = x - dayNum
		' Numbers up to 2 yield no date part, only a time when one is present.
		If dayNum <= 2 Then
			d = ""
		Else
			Dim t1 As Date = New Date(1900, 1, 1)
			d = DateAdd("d", dayNum - 2, t1.Date).ToShortDateString()
		End If
		
		' This splits the fraction into hours, minutes and seconds, so 0.5 gives 12, 0 and 0.
		c = CInt((s * msPerDay) \ msPerHour)
		p = CInt((s * msPerDay - c * msPerHour) \ msPerMinute)
		tt = CInt((s * msPerDay - c * msPerHour - p * msPerMinute) \ msPerSecond)
		' At exact midnight no time is appended.
		If c = 0 And p = 0 And tt = 0 Then
		Else
			t = CStr(TimeSerial(c, p, tt))
			d = d & " " & t
		End If
		Return d
	End Function
End Class
