Imports System.Resources

Namespace inc
    ''' <summary>The report period of the save dialog (preSave): its week, and its range and text by the template's cycle.</summary>
    Public Module pubfunc

        ''' <summary>The Monday of the week of d.</summary>
        Public Function getMonday(ByVal d As Date) As Date
            Return d.Date.AddDays(-((Weekday(d, FirstDayOfWeek.Monday) - 1)))
        End Function

        ''' <summary>
        ''' The period chosen by yy, hy, qq, mm, hm, td, ww, dd, ws for cycle (0 none, 1 year, 2 half
        ''' year, 3 quarter, 4 month, 5 half month, 6 ten days, 7 week, 8 day, 9 day part): startDate and
        ''' endDate (short dates), timeInfo (the two as yyyy-MM-dd,yyyy-MM-dd) and timeDesc (its text).
        ''' Years, halves and quarters begin at the month monthBegin (1 when not given); the months of
        ''' cycles 1 to 4 begin on the day acctDay (the accounting day, 1 to 28; else the 1st).
        ''' </summary>
        Public Sub TimeCombiner(ByVal rm As ResourceManager, ByVal cycle As Integer, ByVal monthBegin As Integer, ByVal acctDay As Integer,
                                ByVal yy As Integer, ByVal hy As Integer, ByVal qq As Integer, ByVal mm As Integer, ByVal hm As Integer,
                                ByVal td As Integer, ByVal ww As Date, ByVal dd As Integer, ByVal ws As Integer,
                                ByRef startDate As String, ByRef endDate As String, ByRef timeInfo As String, ByRef timeDesc As String)
            If monthBegin < 1 Or monthBegin > 12 Then monthBegin = 1
            Dim b, e As Date
            Dim months As Integer = 0
            Select Case cycle
                Case 1
                    b = DateSerial(yy, monthBegin, 1) : months = 12
                    timeDesc = CStr(yy)
                Case 2
                    b = DateSerial(yy, monthBegin + (hy - 1) * 6, 1) : months = 6
                    timeDesc = yy & " " & rm.GetString(CStr(129 + hy).PadLeft(5, "0"c))
                Case 3
                    b = DateSerial(yy, monthBegin + (qq - 1) * 3, 1) : months = 3
                    timeDesc = yy & " " & rm.GetString(CStr(131 + qq).PadLeft(5, "0"c))
                Case 4
                    b = DateSerial(yy, mm, 1) : months = 1
                    timeDesc = yy & "-" & Format(mm, "00")
                Case 5
                    b = DateSerial(yy, mm, IIf(hm = 2, 16, 1))
                    e = IIf(hm = 2, DateSerial(yy, mm + 1, 0), DateSerial(yy, mm, 15))
                    timeDesc = yy & "-" & Format(mm, "00") & " " & rm.GetString(CStr(136 + hm).PadLeft(5, "0"c))
                Case 6
                    b = DateSerial(yy, mm, (td - 1) * 10 + 1)
                    e = IIf(td = 3, DateSerial(yy, mm + 1, 0), b.AddDays(9))
                    timeDesc = yy & "-" & Format(mm, "00") & " " & rm.GetString(CStr(138 + td).PadLeft(5, "0"c))
                Case 7
                    b = ww.Date : e = b.AddDays(6)
                    timeDesc = b.ToShortDateString & " - " & e.ToShortDateString
                Case 8, 9
                    b = DateSerial(yy, mm, dd) : e = b
                    timeDesc = b.ToShortDateString
                    If cycle = 9 Then timeDesc &= " " & rm.GetString(CStr(142 + ws).PadLeft(5, "0"c))
                Case Else
                    b = Today : e = b
                    timeDesc = b.ToShortDateString
            End Select
            If months > 0 Then
                If acctDay > 1 And acctDay <= 28 Then b = DateSerial(b.Year, b.Month, acctDay)
                e = b.AddMonths(months).AddDays(-1)
            End If
            startDate = b.ToShortDateString
            endDate = e.ToShortDateString
            timeInfo = b.ToString("yyyy-MM-dd") & "," & e.ToString("yyyy-MM-dd")
        End Sub
    End Module
End Namespace
