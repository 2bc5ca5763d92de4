' Turns a date string into display text chosen by a format code, either by applying a .NET format
' pattern or by joining number text from getDbnum1 with resource strings read from rm. The single
' shared function checks that the value is a date, rewrites the caller's pattern so that month,
' minute, hour and AM/PM tokens match what Format expects, and then branches on the code. Codes d1
' to d3, t7 to t10 read resource keys, so rm must contain them.
Imports System.Resources
Imports Microsoft.VisualBasic

Partial Public Class publicCls


    Private Shared Function myFormatDateTime(ByVal rm As ResourceManager, ByVal s As String, ByVal sNfl As String, ByVal sV As String) As String
        ' Any value rejected by IsDate yields an empty string, so CDate below never sees text that
        ' is not a date.
        myFormatDateTime = ""
        If Not IsDate(sV) Then Exit Function

        ' Date codes turn every lowercase m into the month token M, for example "yyyy/mm/dd"
        ' becomes "yyyy/MM/dd". This also turns minutes into months, which the d10 to d13
        ' replacements reverse.
        If Left(s, 1) = "d" Then
            sNfl = Replace(sNfl, "m", "M")
        End If

        ' Any code not listed here gets the short date in Case Else.
        Select Case s
            Case "d1"
                'd1 輸出格式為：（"和九十二年"0"月"00"日"）
                myFormatDateTime = getDbnum1(rm, Year(CDate(sV)), False) + rm.GetString("00248") + getDbnum1(rm, Month(CDate(sV)), True) + rm.GetString("00249") + getDbnum1(rm, Day(CDate(sV)), True) + rm.GetString("00250")
            Case "d2"
                '和九十二年“00”月
                myFormatDateTime = getDbnum1(rm, Year(CDate(sV)), False) + rm.GetString("00248") + getDbnum1(rm, Month(CDate(sV)), True) + rm.GetString("00249")
            Case "d3"
                '輸出格式為：“00”月“00”日
                myFormatDateTime = getDbnum1(rm, Month(CDate(sV)), True) + rm.GetString("00249") + getDbnum1(rm, Day(CDate(sV)), True) + rm.GetString("00250")
            Case "d4"
                'yyyy/MM/dd
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d5"
                'yyyy/MM
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d6"
                'MM/dd
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d7" '星期幾
                ' Weekday returns 1 for Sunday through 7 for Saturday. The number is stored in the
                ' String result and converted back implicitly when it is passed to WeekdayName.
                myFormatDateTime = Weekday(CDate(sV), FirstDayOfWeek.Sunday)
                myFormatDateTime = WeekdayName(myFormatDateTime)
            Case "d8"
                myFormatDateTime = Weekday(CDate(sV), FirstDayOfWeek.Sunday)
                ' Right keeps only the last character of the abbreviated day name.
                myFormatDateTime = Right(WeekdayName(myFormatDateTime, True), 1)
            Case "d9" '＝格式九 yyyy年MM月dd日
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d10"
                ' Restores minutes and maps AM/PM to the .NET designator, so "h:MM AM/PM" becomes
                ' "h:mm tt".
                sNfl = Replace(sNfl, "h:MM AM/PM", "h:mm tt")
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d11"
                ' Switches to the 24-hour H and restores minutes, so "h:MM" becomes "H:mm".
                sNfl = Replace(sNfl, "h:MM", "H:mm")
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d12" '＝格式十二 HH:MM:SS
                ' The inner replace restores two-digit minutes and the outer one restores a single
                ' M after a colon, for example "HH:MM:SS" becomes "HH:mm:SS".
                sNfl = Replace(Replace(sNfl, ":MM", ":mm"), ":M", ":m")
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d13" '＝格式十三 xxxx年xx月xx日HH:MM
                sNfl = Replace(Replace(sNfl, ":MM", ":mm"), ":M", ":m")
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d14" '＝格式十四 yyyyy/MM/dd
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d15" '＝格式十五 yy/MM/dd
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d16"
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d17"
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d18"
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d19"
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d20"
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d21"
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "d22"
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "t1"
                ' Time codes skip the month rewrite. This branch turns the 12-hour h into the
                ' 24-hour H.
                sNfl = Replace(sNfl, "h", "H")
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "t2"
                sNfl = Replace(sNfl, "AM/PM", "tt")
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "t3"
                sNfl = Replace(sNfl, "h", "H")
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "t4"
                sNfl = Replace(sNfl, "AM/PM", "tt")
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "t5"
                sNfl = Replace(sNfl, "h", "H")
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "t6"
                sNfl = Replace(sNfl, "h", "H")
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "t7"
                ' Replaces the AM/PM marker text stored under resource 00269 with tt.
                sNfl = Replace(sNfl, rm.GetString("00269"), "tt")
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "t8"
                sNfl = Replace(sNfl, rm.GetString("00269"), "tt")
                myFormatDateTime = Format(CDate(sV), sNfl)
            Case "t9"
                myFormatDateTime = getDbnum1(rm, Hour(CDate(sV)), True) + rm.GetString("00251") + getDbnum1(rm, Minute(CDate(sV)), True) + rm.GetString("00252")
            Case "t10"
                ' The % makes "h" a custom single-token pattern, giving the 12-hour hour, so 15:05
                ' yields 3. The tt prefix adds the culture's AM/PM designator.
                myFormatDateTime = Format(CDate(sV), "tt") + getDbnum1(rm, CInt(Format(CDate(sV), "%h")), True) + rm.GetString("00251") + getDbnum1(rm, Minute(CDate(sV)), True) + rm.GetString("00252")
            Case Else
                myFormatDateTime = FormatDateTime(CDate(sV), DateFormat.ShortDate)
        End Select
    End Function
End Class
