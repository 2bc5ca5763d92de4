' Stand-in for the application server's ESCalculator library: evaluates a cell formula whose
' references the caller has already replaced by values, and seals the messages of the spreadsheet
' client.
Imports System.Data

Namespace ESCalculator

    Public Class Calculator
        Public ServerName As String
        Public DBName As String
        Public RcId As String
        Public SessionId As String

        ''' <summary>
        ''' The formula's value as text, quoted when it is text. Numbers, "text", #dates#, + - * / ( ),
        ''' &amp; (joins text) and comparisons are understood; a leading "=" is ignored.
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
                Dim v As Object = New DataTable().Compute(sb.ToString(), "")
                If TypeOf v Is String Then Return """" & CStr(v) & """"
                If IsDBNull(v) Then Return ""
                Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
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
    End Class
End Namespace
