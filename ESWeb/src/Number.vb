Option Strict Off

Imports System.Text.RegularExpressions

''' --begin--   これはExcelの関数 TEXT と同等の機能を果たす。
''' Number.FormatNumber(value,format)
''' 
''' Unlike Microsoft's FormatNumber, the rules for formatting follow those used by
''' Excel's TEXT function and the custom number format of a cell.
''' 
''' e.g.:
''' Dim cleanValue As String
''' Dim myNumber As new Number(value)
''' 
''' myNumber.numberFormat("+0.000E+00")
''' cleanValue = myNumber.ToString
''' 
''' Mimics Excel functionality
''' without regard for cultural settings, # digits, Colors, or Conditionals.
''' --end--   これはExcelの関数 TEXT と同等の機能を果たす。



Public Class Number
    Dim m_V As String
    Dim m_sTxt As String = ""
    Dim r As New Regex("")

    Public Sub New(ByVal v As String)
        m_V = v
    End Sub

    Public Overrides Function ToString() As String
        ' Until a format produces text, and also when it produces "", ToString returns the raw
        ' value.
        If m_sTxt.Length = 0 Then m_sTxt = m_V

        Return m_sTxt
    End Function

    Public Sub numberFormat(ByVal sNfl As String)
        ' Non-numeric input leaves the value unformatted.
        If Not IsNumeric(m_V) Then
            Exit Sub
        End If

        Dim arrNfl As String()
        Dim m As Match
        ' Keeps only the text before the first ';' when that text is not empty, e.g. "0.0;(0.0)"
        ' becomes "0.0".
        m = System.Text.RegularExpressions.Regex.Match(sNfl, "^([^;]+);")
        If m.Success Then sNfl = m.Groups(1).ToString()

        ' Removes Excel's "_x" space-width codes and "*" fill codes, which have no meaning in
        ' plain text.
        sNfl = System.Text.RegularExpressions.Regex.Replace(sNfl, "(_.?)|(\*.?)", "")
        sNfl = System.Text.RegularExpressions.Regex.Replace(sNfl, "^\s+|\s+$", "")

        arrNfl = sNfl.Split(";")

        If arrNfl.Length = 1 Then      ''if there is one pattern, it applies to all values
            m_sTxt = createTerminalFormat(sNfl)
        ElseIf arrNfl.Length = 2 Then  ''if there are two patterns, the first is for positive and zero, the second for negative values
            If CDbl(m_V) < 0 Then
                Call numberFormat(arrNfl(1))
            Else
                Call numberFormat(arrNfl(0))
            End If
        ElseIf arrNfl.Length = 3 Then  ''if three patterns then positive, then negative, then zero
            If CDbl(m_V) < 0 Then
                Call numberFormat(arrNfl(1))
            ElseIf CDbl(m_V) = 0 Then
                Call numberFormat(arrNfl(2))
            Else
                Call numberFormat(arrNfl(0))
            End If
        End If
    End Sub
    ''be sure to call numberFormat
    ''to STRip the pattern into conditional patterns first
    Private Function createTerminalFormat(ByVal format As String) As String
        ' A non-empty format with no 0, # or ? yields "".
        If format.Length > 0 And Not Regex.IsMatch(format, "[0#?]") Then
            Return ""
        End If

        Dim ldigits As Integer
        Dim rdigits As Integer
        Dim scidigits As Integer
        Dim v As sci
        Dim pieces As String()

        Dim keepVal As String = m_V
        Dim needsep As Boolean = False
        Dim lformat As String = format
        Dim rformat As String = ""
        Dim expFormat As String = ""
        Dim sciSign As String = ""
        Dim m As Match

        'set significant digits for left and right of radix and scientific notation in pattern
        m = Regex.Match(format, "\..*(e|E)([+-]?)(0+)")
        If m.Success Then
            expFormat = m.Groups(1).ToString()
            sciSign = m.Groups(2).ToString()
            scidigits = m.Groups(3).Length
            format = Regex.Replace(format, "(e|E)([+-]?)(0+)", "")
        End If

        m = Regex.Match(format, "^([^.]*)\.(.*)$")
        If m.Success Then
            lformat = Regex.Replace(m.Groups(1).ToString(), "\.", "")
            rformat = Regex.Replace(m.Groups(2).ToString(), "\.", "")
        End If

        'excel percents work sanely.
        'passing a numeric string through string format should be multiplied by a hundred
        If format.IndexOf("%") >= 0 Then
            ' Example: 0.125 becomes 12.5, and the "%" stays in the format as a literal.
            keepVal = CStr(CDbl(keepVal) * 100)
        End If


        'Prepare lformat for convfersion first
        'by comma removal, positions and prep.
        m = Regex.Match(lformat, "(,+)(?:$|[^0#?,])")
        ' Each trailing comma run divides by 1000 per comma: with "#,##0," 1234567 becomes
        ' 1234.567.
        If m.Success = True Then
            keepVal = CStr(CDbl(keepVal) / (1000 ^ (m.Groups(1).Length)))
        End If

        ' A comma between placeholders switches on thousands grouping; commas are then removed
        ' from the pattern.
        If Regex.IsMatch(lformat, "[0#?],[0#?]") Then
            needsep = True
        End If
        If m.Success = True Or needsep = True Then
            lformat = Regex.Replace(lformat, ",", "")
        End If

        ' Prepare lformat for conversion
        m = Regex.Match(lformat, "0[0#?]*")
        ' ldigits counts from the first "0", so "###0" pads to 1 digit and "00#" to 3.
        If m.Success Then
            ldigits = m.Groups(0).Length
        End If
        ' Prepare rformat for conversion
        m = Regex.Match(rformat, "[0#?]*")
        ' The match is anchored at the start, so rdigits counts only leading placeholders: "00%"
        ' gives 2.
        If m.Success Then
            rdigits = m.Groups(0).Length
        End If

        If scidigits > 0 Then
            'return value is key to getting decimals right in both int and dec portions
            v = toScientific(keepVal, ldigits, rdigits, scidigits, (sciSign = "+"))
            'split out into whole and decimal
            'for processing the rest of the format
            ' Inject into lformat
            pieces = New String(1) {}

            pieces(0) = v.l
            pieces(1) = v.r
        Else
            pieces = Math.Round(CDbl(keepVal), rdigits).ToString("F" & rdigits).Split(".")
            ' Pads the magnitude, not the sign: -5 with ldigits 3 becomes "-005".
            pieces(0) = IIf(CDbl(keepVal) < 0, "-", "") & IIf(CDbl(keepVal) < 0, pieces(0).Substring(1), pieces(0)).padleft(ldigits, "0") 'zero padding
        End If

        'separators
        If needsep = True Then
            ' Grouping runs before the pattern is applied, so its commas count as characters of
            ' the value.
            pieces(0) = addSeparators(pieces(0))
        End If
        'lformat adjustments

        pieces(0) = StrReverse(injectIntoFormat(StrReverse(pieces(0)), StrReverse(lformat), True))


        'rformat adjustments
        If rdigits > 0 Then
            pieces(1) = injectIntoFormat(pieces(1), rformat, False)
        End If
        If scidigits > 0 Then
            pieces(1) = Regex.Replace(pieces(1), "(\d{" & rdigits & "})", "$1" & expFormat & v.s)
        End If

        Return Join(pieces, ".")
    End Function

    ''' <summary>
    ''' Fills placeholders with value characters and copies literals in between. The integer side is
    ''' applied to reversed strings so digits fill from the units end and extra leading digits are
    ''' appended (stuffExtras); a trailing "-" is the reversed sign.
    ''' </summary>
    Private Function injectIntoFormat(ByVal val As String, ByVal format As String, ByVal stuffExtras As Boolean)
        Dim fpos As Integer = 0
        Dim cpos As Integer = 0
        Dim r As New Regex("")
        Dim newval As String = ""
        Dim isneg As Boolean = CStr(val.Chars(val.Length - 1)) = "-"

        If isneg Then
            val = val.Substring(0, val.Length - 1)   ' remove negative extension
        End If
        'let's be careful here to ensure that EVERY value actually gets used and formatted
        While (fpos < format.Length) And (cpos < val.Length) And Regex.IsMatch(format.Substring(fpos), "[0#?]")
            If Regex.IsMatch(CStr(format.Chars(fpos)), "[0#?]") Then
                If CStr(val.Chars(cpos)) <> "-" Then
                    newval &= CType(val.Chars(cpos), String)
                Else
                    newval &= "0"
                End If
                cpos += 1
            Else
                ' define separators from val (goofy but not disallowed /I think/
                newval &= CType(format.Chars(fpos), String)
            End If
            fpos += 1
        End While
        If (isneg And cpos = val.Length) Then
            newval &= "-"
        End If

        If cpos < val.Length Then
            If stuffExtras Then
                newval &= val.Substring(cpos)
            End If
            If isneg Then
                newval &= "-"
            End If
        End If
        If fpos < format.Length Then
            newval &= format.Substring(fpos)
        End If

        ' Unfilled "#" disappear and unfilled "?" become spaces.
        Return Regex.Replace( _
                    Regex.Replace(newval, "#", ""), "\?", " " _
                              )
    End Function

    Private Function addSeparators(ByVal val As String) As String
        ' Groups from the right: "1234567" becomes "1,234,567".
        val = StrReverse(val)
        Dim r As New Regex("")

        val = Regex.Replace(val, "(\d{3})", "$1,")
        val = StrReverse(val)
        ' Drops the comma left in front when the digit count is a multiple of 3, keeping a minus:
        ' "-,123,456" becomes "-123,456".
        val = Regex.Replace(val, "^(-)?,", "$1")

        Return val
    End Function
    Structure sci
        Dim l As String
        Dim r As String
        Dim s As String
    End Structure

    Private Function toScientific(ByVal val, ByVal ldigits, ByVal rdigits, ByVal scidigits, ByVal showsign) As sci
        Dim t As sci
        t.l = ""
        t.r = ""
        t.s = ""
        Dim factor As Integer

        Dim f As String
        Dim tval As String
        Dim tf As String
        Dim sign As String = ""

        ' Example for 1234.5 with ldigits 1 and rdigits 2: tval "1234.5", tf "123.45", f "1.23",
        ' factor 3, giving "1", "23" and "+03".
        tval = Math.Abs(CDbl(val)).ToString("F" & ldigits + rdigits + 1).trim("0")
        tf = Regex.Replace(tval.Replace(".", ""), "(\d{" & ldigits + rdigits & "})(.*)", "$1.$2")
        ''if removing any place values, need to round the whole {ldigits+rdigits+1}
        ''and trim the zeros.
        ' f is our rounded, unscientificized, padded number
        f = Math.Round(Microsoft.VisualBasic.Val(tf), 0).ToString("F0").PadRight(ldigits + rdigits, "0")
        Dim carry As Integer = 0
        If f.Length > ldigits + rdigits Then carry = 1 : f = f.Substring(0, ldigits + rdigits)

        If f.Length >= ldigits Then
            f = f.Substring(0, ldigits) & "." & f.Substring(ldigits)
        Else
            f &= "."
        End If

        ' factor adjusts if f after rounding gets bigger than before
        factor = (tval.IndexOf(".") - tval.IndexOfAny("123456789".ToCharArray)) - (f.IndexOf(".")) + carry

        If factor < 0 Then factor += 1 'tval = "0.x"

        t.l = CStr(IIf(val < 0, "-", "")) & _
            f.Substring(0, f.IndexOf(".")).PadLeft(ldigits, "0")


        t.r = f.Substring(f.IndexOf(".") + 1)

        If factor < 0 Then sign = "-" _
        Else If showsign Then sign = "+"
        t.s = sign & Math.Abs(factor).ToString("F0").PadLeft(scidigits, "0")

        Return t
    End Function

End Class
