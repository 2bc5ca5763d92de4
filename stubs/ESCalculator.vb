' Stand-in for the application server's ESCalculator library: evaluates a cell formula whose
' references the caller has already replaced by values, and seals the messages of the spreadsheet
' client.
Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace ESCalculator

    Public Class Calculator
        Public ServerName As String
        Public DBName As String
        Public RcId As String
        Public SessionId As String

        Private Shared ReadOnly FunctionStart As New Regex("\b(SUM|AVERAGE|MIN|MAX|COUNT|IF|ROUND|ABS|ISBLANK)\s*\(", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' The formula's value as text, quoted when it is text. Numbers, "text", #dates#, + - * / ( ),
        ''' &amp; (joins text), comparisons and the functions SUM, AVERAGE, MIN, MAX, COUNT (blank
        ''' arguments left out), IF, ROUND, ABS and ISBLANK are understood; a leading "=" is ignored.
        ''' </summary>
        Public Function Calculate(ByVal text As String, ByVal baseType As Integer, ByVal a As Boolean) As String
            Dim expr As String = CStr(IIf(text Is Nothing, "", text)).Trim()
            If expr.StartsWith("=") Then expr = expr.Substring(1)
            If expr = "" Then Return ""
            ' Text in double quotes becomes DataTable text in single quotes; & joins text.
            Dim sb As New System.Text.StringBuilder
            Dim inStr As Boolean = False
            Dim i As Integer = 0
            While i < expr.Length
                Dim ch As Char = expr(i)
                If ch = """"c Then
                    If inStr AndAlso i + 1 < expr.Length AndAlso expr(i + 1) = """"c Then
                        sb.Append(""""c)
                        i += 1
                    Else
                        inStr = Not inStr
                        sb.Append("'"c)
                    End If
                ElseIf inStr AndAlso ch = "'"c Then
                    sb.Append("''")
                ElseIf Not inStr AndAlso ch = "&"c Then
                    sb.Append(" + '' + ")
                Else
                    sb.Append(ch)
                End If
                i += 1
            End While
            Try
                Dim v As Object = Evaluate(sb.ToString())
                If TypeOf v Is String Then Return """" & CStr(v) & """"
                If v Is Nothing OrElse IsDBNull(v) Then Return ""
                Return Convert.ToString(v, CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return "#VALUE!"
            End Try
        End Function

        ''' <summary>
        ''' Encrypts a message (such as a record the spreadsheet client sends) with a key: AES over the
        ''' key's SHA-256, a random IV before the cipher text, all in Base64.
        ''' </summary>
        Public Function EncryptMessage(ByVal msg As String, ByVal key As String) As String
            Using aes As Security.Cryptography.Aes = MessageCipher(key)
                aes.GenerateIV()
                Dim plain() As Byte = Text.Encoding.UTF8.GetBytes(msg)
                Dim sealed() As Byte = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
                Return Convert.ToBase64String(aes.IV.Concat(sealed).ToArray())
            End Using
        End Function

        ''' <summary>The message EncryptMessage sealed with the same key.</summary>
        Public Function DecryptMessage(ByVal msg As String, ByVal key As String) As String
            Dim all() As Byte = Convert.FromBase64String(msg)
            Using aes As Security.Cryptography.Aes = MessageCipher(key)
                aes.IV = all.Take(16).ToArray()
                Return Text.Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(all, 16, all.Length - 16))
            End Using
        End Function

        Private Shared Function MessageCipher(ByVal key As String) As Security.Cryptography.Aes
            Dim aes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
            aes.Key = Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(key))
            Return aes
        End Function

        ''' <summary>
        ''' Evaluates an expression in DataTable syntax: each function call, innermost first, is
        ''' worked out here and replaced by its value, the rest by DataTable.Compute.
        ''' </summary>
        Private Shared Function Evaluate(ByVal expr As String) As Object
            Do
                Dim m As Match = Nothing
                For Each x As Match In FunctionStart.Matches(expr)
                    If Not InQuotes(expr, x.Index) Then m = x
                Next
                If m Is Nothing Then Exit Do
                Dim args As New List(Of String)
                Dim depth As Integer = 0, quoted As Boolean = False, start As Integer = m.Index + m.Length, i As Integer = start
                Do
                    If i >= expr.Length Then Throw New FormatException("Unclosed " & m.Value)
                    Dim ch As Char = expr(i)
                    If ch = "'"c Then
                        quoted = Not quoted
                    ElseIf Not quoted AndAlso ch = "("c Then
                        depth += 1
                    ElseIf Not quoted AndAlso (ch = ","c OrElse ch = ")"c) AndAlso depth = 0 Then
                        args.Add(expr.Substring(start, i - start).Trim())
                        start = i + 1
                        If ch = ")"c Then Exit Do
                    ElseIf Not quoted AndAlso ch = ")"c Then
                        depth -= 1
                    End If
                    i += 1
                Loop
                Dim v As Object = CallFunction(m.Groups(1).Value.ToUpperInvariant(), args)
                expr = expr.Substring(0, m.Index) & Literal(v) & expr.Substring(i + 1)
            Loop
            Return New DataTable().Compute(expr, "")
        End Function

        Private Shared Function InQuotes(ByVal expr As String, ByVal index As Integer) As Boolean
            Return expr.Substring(0, index).Count(Function(ch) ch = "'"c) Mod 2 = 1
        End Function

        Private Shared Function CallFunction(ByVal name As String, ByVal args As List(Of String)) As Object
            If name = "ISBLANK" Then Return args.All(Function(x) x = "" OrElse x = "''")
            Dim vals As New List(Of Object)
            For Each x As String In args
                vals.Add(If(x = "", Nothing, Evaluate(x)))
            Next
            If name = "IF" Then
                If Convert.ToBoolean(vals(0)) Then Return If(vals.Count > 1, vals(1), True)
                Return If(vals.Count > 2, vals(2), False)
            End If
            Dim nums As List(Of Double) = vals.Where(Function(x) x IsNot Nothing AndAlso Not IsDBNull(x) AndAlso IsNumeric(x)).Select(Function(x) Convert.ToDouble(x, CultureInfo.InvariantCulture)).ToList()
            Select Case name
                Case "SUM" : Return nums.Sum()
                Case "COUNT" : Return CDbl(nums.Count)
                Case "AVERAGE" : Return If(nums.Count = 0, 0.0, nums.Average())
                Case "MIN" : Return If(nums.Count = 0, 0.0, nums.Min())
                Case "MAX" : Return If(nums.Count = 0, 0.0, nums.Max())
                Case "ABS" : Return Math.Abs(nums(0))
                Case Else : Return Math.Round(nums(0), CInt(If(nums.Count > 1, nums(1), 0)), MidpointRounding.AwayFromZero)
            End Select
        End Function

        ''' <summary>A value written back into a DataTable expression.</summary>
        Private Shared Function Literal(ByVal v As Object) As String
            If TypeOf v Is Boolean Then Return CStr(IIf(CBool(v), "true", "false"))
            If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
            If TypeOf v Is DateTime Then Return "#" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "#"
            If v Is Nothing OrElse IsDBNull(v) Then Return "''"
            Return "(" & Convert.ToString(v, CultureInfo.InvariantCulture) & ")"
        End Function
    End Class
End Namespace
