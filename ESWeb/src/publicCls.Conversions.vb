Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Drawing.Color
Imports System.Security.Cryptography
Imports System.Math

Partial Public Class publicCls
    ''' <summary>
    ''' Deletes delNum rows or columns from the block in the "d/t" element whose i matches tNode,
    ''' starting at baseRC, then renumbers the rows after them. insertAt chooses the axis: "r" reads
    ''' r1, rn1 and x, and any other value reads c1, rn2 and y. It returns False when delNum is not
    ''' positive, when the start lies beyond the block's row count, or when no row matches and the
    ''' whole-block case does not apply.
    ''' </summary>
    Private Shared Function DelRow(ByRef RcRoot As XmlElement, ByRef tNode As XmlElement, ByVal insertAt As String, ByVal baseRC As Long, ByVal delNum As Integer) As Boolean
        If delNum <= 0 Then Return False

        Dim isSubTotal As Boolean = False

        Dim nRc, ri, rc As Long
        ' ri is the block's first absolute row or column, read from attribute r1 or c1; for s=3 it
        ' is read from the child f whose hm is 0 instead.
        ri = CLng(tNode.GetAttribute(insertAt & "1"))
        If CDbl(tNode.GetAttribute("s")) = 3 Then   '小计行
            Dim fnode As XmlElement
            fnode = tNode.SelectSingleNode("f[@hm=0]")
            ri = CLng(fnode.GetAttribute(insertAt & "1"))
            fnode = Nothing
        End If
        Dim tiNode As XmlElement = RcRoot.SelectSingleNode("d/t[@i='" & tNode.GetAttribute("i") & "']")
        Trace.Assert(Not tiNode Is Nothing)
        Dim rNodes As XmlNodeList
        Dim rTag As String = Nothing

        Dim ntype As Integer = CInt(tNode.GetAttribute("s"))
        ' For s=1 or 2, rows are numbered from 1 in attribute n, so the position is made relative
        ' and delNum is capped at the rows left. Example: ri=5, baseRC=7 gives rc=3; with rn=10 a
        ' delNum of 20 becomes 8.
        If ntype = 1 Or ntype = 2 Then
            rTag = "n"
            rc = baseRC - ri + 1
            nRc = CLng(tiNode.GetAttribute("rn"))
            If rc > nRc Then Return False
            If nRc - rc + 1 < delNum Then delNum = nRc - rc + 1
        ElseIf ntype = 3 Then
            rTag = IIf(insertAt = "r", "x", "y")
            rc = baseRC
            nRc = IIf(insertAt = "r", tiNode.GetAttribute("rn1"), tiNode.GetAttribute("rn2"))
        End If

        ' When deleting from the first row through the whole block, the first row is kept and
        ' skipped. isSubTotal makes the later steps blank its values instead of removing it.
        If baseRC = ri And delNum >= nRc Then
            isSubTotal = True
            rc += 1
            delNum -= 1
        End If


        Dim delTotal As Long = 0
        If delNum > 0 Then
            '删除行
            rNodes = tiNode.SelectNodes("r[@" & rTag & ">=" & rc & " and @" & rTag & "<=" & rc + delNum - 1 & "]")
            delTotal = rNodes.Count
            If delTotal = 0 And Not isSubTotal Then Return False
            Dim i As Long
            ' Walks the matches from last to first, so removing a node never changes the index of
            ' an item not yet visited.
            For i = rNodes.Count - 1 To 0 Step -1
                tiNode.RemoveChild(rNodes.Item(i))
            Next

            '修改后续行
            Dim rNode As XmlElement
            ' Rows after the deleted range move back by delNum. Example: with rc=3 and delNum=2, a
            ' row at 7 becomes 5.
            rNodes = tiNode.SelectNodes("r[@" & rTag & ">" & rc + delNum - 1 & "]")
            For Each rNode In rNodes
                rNode.SetAttribute(rTag, rNode.GetAttribute(rTag) - delNum)
            Next
        End If

        If tiNode Is Nothing Then Return False

        If CDbl(tNode.GetAttribute("s")) = 1 Or CDbl(tNode.GetAttribute("s")) = 2 Then   '基础表或明细表
            '修改序号
            tiNode.SetAttribute("rn", tiNode.GetAttribute("rn") - delTotal)
            If isSubTotal Then
                ' In the kept first row, cells of a row with n=1 and nu=0 get their value cleared,
                ' and that row is marked nu=1.
                rNodes = tiNode.SelectNodes("r/f[../@n=1 and ../@nu=0]")
                If rNodes.Count > 0 Then
                    DirectCast(rNodes.Item(0).ParentNode, XmlElement).SetAttribute("nu", 1)
                End If
                '清除序号内容
                Dim tNode1 As XmlElement
                For Each tNode1 In rNodes
                    tNode1.SetAttribute("v", "")
                Next
            End If
        ElseIf CDbl(tNode.GetAttribute("s")) = 3 Then   '小计行
            If isSubTotal Then
                Dim tNode1 As XmlElement
                ' For a subtotal block, every cell in the kept row at position ri loses its value.
                rNodes = tiNode.SelectNodes("r/f[../@" & rTag & "=" & ri & "]")
                For Each tNode1 In rNodes
                    tNode1.SetAttribute("v", "")
                Next
            End If


            '修改序号
            nRc = CLng(tiNode.GetAttribute("rn"))
            tiNode.SetAttribute("rn", nRc - delTotal)

            Dim ri1 As Long = CLng(tiNode.GetAttribute("rn1"))
            Dim rc1 As Long = CLng(tiNode.GetAttribute("rn2"))
            If insertAt = "r" Then
                ' rn1 or rn2 shrinks by delNum on the axis just edited, while rn shrinks by
                ' delTotal.
                tiNode.SetAttribute("rn1", tiNode.GetAttribute("rn1") - delNum)
            Else
                tiNode.SetAttribute("rn2", tiNode.GetAttribute("rn2") - delNum)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Turns the UTF-8 bytes of the text into DES ciphertext. The key and IV are both the ASCII
    ''' bytes of getKey(op). Decrypt reverses this only when given the same op.
    ''' </summary>
    Public Shared Function Encrypt(ByVal pToEncrypt As String, ByVal op As esSec_op) As Byte()
        Dim str As String = getKey(op)
        Dim DES As New DESCryptoServiceProvider
        Dim inputByteArray() As Byte = Text.Encoding.UTF8.GetBytes(pToEncrypt)
        DES.Key = ASCIIEncoding.ASCII.GetBytes(str)
        DES.IV = ASCIIEncoding.ASCII.GetBytes(str)
        Dim ms As New System.IO.MemoryStream
        Dim cs As New System.Security.Cryptography.CryptoStream(ms, DES.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
        cs.Write(inputByteArray, 0, inputByteArray.Length)
        cs.FlushFinalBlock()
        Return ms.ToArray()
    End Function
    ''' <summary>
    ''' Mirrors Encrypt: it decrypts with the key built from op and reads the plaintext bytes back
    ''' as UTF-8.
    ''' </summary>
    Public Shared Function Decrypt(ByVal pToDecrypt() As Byte, ByVal op As esSec_op) As String
        Dim str As String = getKey(op)
        Dim DES As New DESCryptoServiceProvider
        DES.Key = ASCIIEncoding.ASCII.GetBytes(str)
        DES.IV = ASCIIEncoding.ASCII.GetBytes(str)
        Dim ms As New System.IO.MemoryStream
        Dim cs As New System.Security.Cryptography.CryptoStream(ms, DES.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
        cs.Write(pToDecrypt, 0, pToDecrypt.Length)
        cs.FlushFinalBlock()
        Return Text.Encoding.UTF8.GetString(ms.ToArray())
    End Function
    ''' <summary>
    ''' Builds an eight-character string from the code table, rotated left by op. Example: op=2
    ''' takes indices 2 to 7 and then 0 to 1. An op below 0 becomes esSec_op.Tpxml, and an op above
    ''' 7 becomes 7. Eight ASCII characters give the 8-byte key and IV that DES needs.
    ''' </summary>
    Public Shared Function getKey(ByVal op As esSec_op) As String
        Dim k() As Integer = {75, 51, 113, 88, 55, 112, 76, 50}
        Dim str As String = ""
        Dim rk As Integer = UBound(k)
        If op < 0 Then op = esSec_op.Tpxml
        If op > rk Then op = rk
        Dim i As Integer
        For i = op To rk
            str &= Chr(k(i)).ToString
        Next
        For i = 0 To op - 1
            str &= Chr(k(i)).ToString
        Next
        Return str
    End Function
    ''' <summary>
    ''' Makes an A1-style address with the column letters first. Example: rn=12, cn=28 gives "AB12".
    ''' </summary>
    Public Shared Function CellCombiner(ByVal rn As Long, ByVal cn As Long) As String
        Return ColCombiner(cn) & rn
    End Function

    ''' <summary>
    ''' Makes at most two letters, so it covers columns 1 through 702.
    ''' </summary>
    Public Shared Function ColCombiner(ByVal Col As Long) As String
        '列地址生成
        Dim spreadBase = 65
        Dim s As String
        Dim m, n As Integer
        ' A column that is a multiple of 26 keeps its last letter as Z. Example: 52 gives m=26,
        ' n=1, so "AZ"; 28 gives m=2, n=1, so "AB"; 26 takes the single-letter branch and gives
        ' "Z".
        If Col > 26 Then
            m = Col Mod 26
            If m = 0 Then m = 26
            n = (Col - m) \ 26
        Else
            n = Col
            m = 0
        End If

        s = Chr(spreadBase + n - 1)
        If m > 0 Then s &= Chr(spreadBase + m - 1)
        Return s
    End Function

    ''' <summary>
    ''' Splits an address such as "$B12" into row 12 and column 2, ignoring any "$" anchors. It
    ''' returns False on an empty address, on a bad row part, or on a column that ColInterpreter
    ''' rejects.
    ''' </summary>
    Public Shared Function CellInterpreter(ByVal CellAddr As String, ByRef rn As Long, ByRef cn As Long) As Boolean
        '基本单元地址解释
        Dim i As Integer
        Dim charA As String
        Dim ca As String = CellAddr.Replace("$", "")
        Dim l As Integer = Len(ca)
        If l = 0 Then Return False

        Dim cs As String = ""
        Dim rs As String = ""
        ' Everything before the first digit becomes the column part, and the rest becomes the row
        ' part. In "A1B", the row part "1B" is not numeric, so the call fails.
        For i = 1 To l
            charA = Mid(ca, i, 1)
            If IsNumeric(charA) Then
                rs = Mid(ca, i)
                Exit For
            Else
                cs = cs & charA
            End If
        Next

        rn = 0
        If Trim(rs) = "" Then
            Return False
        ElseIf Not IsNumeric(rs) Then
            Return False
        ElseIf InStr(rs, ".") <> 0 Then ' 是小数
            Return False
        ElseIf CInt(rs) < 1 Or CInt(rs) > 65535 Then
            Return False
        Else
            rn = CLng(rs)
        End If

        '3.列地址
        cn = ColInterpreter(cs)
        If cn <= 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Returns 0 for an empty string and -1 for more than two letters. A purely numeric string is
    ''' returned as its number.
    ''' </summary>
    Private Shared Function ColInterpreter(ByVal ColA As String) As Long
        '列地址解释
        Dim charA As String
        Dim i, l As Integer

        Dim ca As String = UCase(Replace(ColA, "$", ""))
        If Trim(ca) = "" Then Return 0

        If IsNumeric(ca) Then
            Return CInt(ca)
        End If

        l = Len(ca)
        If l > 2 Then
            Return -1
        End If
        Dim cn As Long = 0
        For i = 1 To l
            charA = Mid(ca, i, 1)
            ' Reads the letters as base 26 with A=1. Example: "AB" gives 1*26+2 = 28.
            cn = cn * 26 + (Asc(charA) - 64)
        Next

        Return cn
    End Function

    ''' <summary>
    ''' Serialises ArrayList as a JSON array and Hashtable as an object, recursing into nested ones.
    ''' Any other value is returned through its ToString, without quotes. Keys follow the
    ''' Hashtable's enumeration order, not insertion order.
    ''' </summary>
    Public Shared Function toJson(ByVal arr As Object, Optional ByVal needESC As Boolean = True) As String
        '将ArrayList,Dictionary转成Json串
        Dim className As String = arr.GetType.Name
        Dim sb As New System.Text.StringBuilder
        Dim enums As IEnumerator = Nothing
        If className = "ArrayList" Or className = "Hashtable" Then
            enums = arr.GetEnumerator()
        Else
            Return arr.ToString
        End If

        If className = "ArrayList" Then
            sb.Append("[")
        Else
            sb.Append("{")
        End If

        Dim t As Long = 0
        Dim flagVal = True
        Dim key As String
        Dim va As Object
        While enums.MoveNext
            ' Writes a comma before every element except the first.
            If t = 1 Then sb.Append(",")
            t = 1
            va = enums.Current
            If className = "Hashtable" Then
                key = va.key
                va = va.value
                key = toJSON_toString(key, needESC)
                sb.Append(key & ":")
            End If
            If va.GetType.Name.ToLower = "arraylist" Or va.GetType.Name.ToLower = "hashtable" Then
                sb.Append(toJson(va, needESC))
            Else
                Dim str As String
                ' Booleans are written bare as true or false. Because flagVal never changes, every
                ' other value, numbers included, becomes a quoted string.
                If va.GetType.Name.ToLower = "boolean" Then
                    If CBool(va) Then
                        str = "true"
                    Else
                        str = "false"
                    End If
                Else
                    str = va.ToString
                    If flagVal Then
                        str = toJSON_toString(str, needESC)
                    End If
                End If
                sb.Append(str)
            End If
        End While

        If className = "ArrayList" Then
            sb.Append("]")
        Else
            sb.Append("}")
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' An element as JSON text for a single-quoted script string: an object of its attributes,
    ''' its text under "#text", and its child elements in an array under their name each.
    ''' </summary>
    Public Shared Function Xml2Json(ByVal node As XmlElement) As String
        Return toJson(Xml2Json_hash(node), False).Replace("\", "\\").Replace("'", "\'")
    End Function

    ''' <summary>
    ''' Maps each attribute to its value and each child element name to an ArrayList of child
    ''' tables. When there are several text or CDATA nodes, only the last one stays under "#text".
    ''' </summary>
    Private Shared Function Xml2Json_hash(ByVal node As XmlElement) As Hashtable
        Dim h As New Hashtable
        For Each a As XmlAttribute In node.Attributes
            h(a.Name) = a.Value
        Next
        For Each c As XmlNode In node.ChildNodes
            If TypeOf c Is XmlElement Then
                ' Repeated child elements with one name collect into one ArrayList, in document
                ' order.
                If Not h.ContainsKey(c.Name) Then h(c.Name) = New ArrayList
                CType(h(c.Name), ArrayList).Add(Xml2Json_hash(CType(c, XmlElement)))
            ElseIf c.NodeType = XmlNodeType.Text OrElse c.NodeType = XmlNodeType.CDATA Then
                h("#text") = c.Value
            End If
        Next
        Return h
    End Function

    ''' <summary>
    ''' With needESC, the escaping runs twice and the quotes are written as \" so the result can sit
    ''' inside another quoted string. Example: a"b becomes \"a\\\"b\" with needESC and "a\"b"
    ''' without it.
    ''' </summary>
    Private Shared Function toJSON_toString(ByVal s As String, ByVal needESC As Boolean) As String
        s = toJSON_execTranslate(s)
        If needESC Then
            s = toJSON_execTranslate(s)
            s = "\""" & s & "\"""
        Else
            s = """" & s & """"
        End If
        Return s
    End Function

    Private Shared Function toJSON_execTranslate(ByVal s As String) As String
        ' Backslashes are doubled first; otherwise the backslashes added by the later escapes
        ' would be doubled as well.
        s = s.Replace("\", "\\")
        s = s.Replace(vbCrLf, "\r" & "\n")
        s = s.Replace(vbLf, "\n")
        s = s.Replace(vbCr, "\r")
        s = s.Replace(Chr(8), "\b")
        s = s.Replace(vbTab, "\t")
        s = s.Replace("""", "\""")
        Return s
    End Function

    ''' <summary>
    ''' Parses text in the shape toJson writes without needESC back into ArrayList, Hashtable and
    ''' string values. getArgToken splits each level at its top-level commas, and each piece is
    ''' parsed by recursion.
    ''' </summary>
    Public Shared Function JSONto(ByVal source As String) As Object
        '从定格式的Json串取出值
        Dim isArr As Boolean = False
        Dim isDic As Boolean = False
        Dim arr As Object
        If source.StartsWith("[") Then
            isArr = True
            arr = New ArrayList
        ElseIf source.StartsWith("{") Then
            isDic = True
            arr = New Hashtable
        Else
            ' A scalar comes back as a String. Numeric text is returned as it stands; other text
            ' goes through clearDblMarks and then clearReg.
            If Not IsNumeric(source) Then
                source = calculator.calculator.clearDblMarks(source, "")
                source = clearReg(source)
            End If
            Return source
        End If
        ' Drops the first and last characters, which are the bracket pair, so "[]" and "{}" give
        ' empty collections.
        source = source.Remove(source.Length - 1, 1)
        source = source.Remove(0, 1)
        If source.Length = 0 Then Return arr

        Dim key As String
        Dim v As String
        Dim va
        Dim index As Integer
        While (Not source Is Nothing)

            Dim s As String = getArgToken(source)

            If isArr Then
                va = JSONto(s)
                arr.add(va)
            ElseIf isDic Then
                ' The key ends at the first colon. An element with no colon is stored under the
                ' key "".
                index = s.IndexOf(":")
                If index < 0 Then
                    key = ""
                    v = s
                Else
                    key = s.substring(0, index)
                    key = calculator.calculator.clearDblMarks(key, "")
                    v = s.substring(index + 1)
                End If
                va = JSONto(v)
                ' A repeated key keeps the last value parsed.
                If arr.ContainsKey(key) Then
                    arr.Item(key) = va
                Else
                    arr.add(key, va)
                End If

            End If
        End While

        Return arr
    End Function

    ''' <summary>
    ''' Undoes the escapes written by toJSON_execTranslate.
    ''' </summary>
    Public Shared Function clearReg(ByVal s As String) As String
        ' Escaped backslashes are parked as character 27 first, so that "\\n" comes back as
        ' backslash-n rather than as a newline.
        s = s.Replace("\\", Chr(27))
        s = s.Replace("\n", vbLf)
        s = s.Replace("\r", vbCr)
        s = s.Replace("\b", Chr(8))
        s = s.Replace("\t", vbTab)
        s = s.Replace("\""", """")
        s = s.Replace(Chr(27), "\")
        Return s
    End Function


    ''' <summary>
    ''' Returns the text before the first comma outside quotes and outside any {} or [] nesting, and
    ''' leaves the rest after that comma in s. s becomes Nothing when the text is used up, which
    ''' ends the loop in JSONto.
    ''' </summary>
    Private Shared Function getArgToken(ByRef s As String) As String
        If s.Length = 0 Then
            s = Nothing
            Return ""
        End If
        Dim i As Integer = 0
        Dim le As Integer = s.Length
        Dim c As String
        Dim flag As Boolean = False
        Dim blk As Integer = 0


        Dim marks As Integer = 0
        Dim mark As String = ""
        While Not flag And (i < le)
            c = s.substring(i, 1)
            i += 1
            ' A backslash skips the next character, so an escaped quote neither opens nor closes a
            ' string.
            If c = "\" Then i += 1 : Continue While

            If marks = 0 Then
                Select Case c
                    Case """" : marks = 1
                    Case "{", "[" : blk += 1
                    Case "]", "}" : blk -= 1
                    ' The counter steps back, so the token excludes the comma and the remainder
                    ' starts just after it.
                    Case "," : If blk = 0 Then flag = True : i -= 1
                End Select
            ElseIf marks = 1 AndAlso c = """" Then
                marks = 0
            End If
        End While

        Dim token As String = s.substring(0, i)
        ' When a comma is the last character, s becomes "". The next call then returns one empty
        ' token and sets s to Nothing.
        If i = le Then
            s = Nothing
        ElseIf i + 1 = le Then
            s = ""
        Else
            s = s.substring(i + 1)
        End If
        Return token
    End Function

    ''' <summary>
    ''' Parses "B3:A1" or a single cell into corners that are sorted, so r1&lt;=r2 and c1&lt;=c2.
    ''' Example: "B3:A1" gives r1=1, c1=1, r2=3, c2=2. Any failed part or runtime error returns
    ''' False.
    ''' </summary>
    Private Shared Function rngBound(ByVal rng As String, ByRef r1 As Long, ByRef c1 As Long, ByRef r2 As Long, ByRef c2 As Long) As Boolean
        '单元格区域解释
        Dim pos As Integer
        Dim posS, posE As String
        Dim i As Long

        On Error GoTo ErrHandle
        pos = InStr(rng, ":")
        If pos = 0 Then
            posS = rng
            posE = posS
        Else
            posS = Mid(rng, 1, pos - 1)
            posE = Mid(rng, pos + 1)
        End If

        If Not CellInterpreter(posS, r1, c1) Then Exit Function
        If Not CellInterpreter(posE, r2, c2) Then Exit Function
        If r1 > r2 Then
            i = r1 : r1 = r2 : r2 = i
        End If
        If c1 > c2 Then
            i = c1 : c1 = c2 : c2 = i
        End If
        Return True
ErrHandle:
        Return False
    End Function

    ''' <summary>
    ''' sTxt starts equal to sV and changes only when a style is found or the fallback applies.
    ''' </summary>
    Public Shared Sub getValByStyle(ByVal rm As System.Resources.ResourceManager, ByVal tpRoot As System.Xml.XmlElement, ByVal sFldId As String, ByRef sV As String, ByRef sTxt As String)
        '此方法用于公式等需要显示运算结果值情况,显示的内容按格式
        '根据要素查找相因格式节点,并取值
        Dim flag As Boolean = False
        sTxt = sV
        Dim vNode As XmlElement
        ' Wrapping the list and the id in commas matches whole entries only. Example: flds "3,12"
        ' matches id 12 but not id 1.
        vNode = tpRoot.SelectSingleNode("WebContent/sts/st[contains(concat(',',@flds,','),'," & sFldId & ",')]")
        If Not vNode Is Nothing Then
            getVal(rm, vNode, sV, sTxt)
            flag = True
        End If

        '自由设置的单元格格式的处理
        If Not flag Then
            ' With no style, a numeric value written with an uppercase E is rounded to 15 decimals
            ' and rewritten.
            If IsNumeric(sV) Then
                If sV.IndexOf("E") > 0 Then
                    sV = Round(CDbl(sV), 15).ToString
                    sTxt = sV
                End If
            End If
        End If
    End Sub

    Public Shared Sub getValByStyle(ByVal rm As System.Resources.ResourceManager, ByVal tpRoot As System.Xml.XmlElement, ByVal sh As Integer, ByVal r As Long, ByVal c As Long, ByRef sV As String, ByRef sTxt As String)
        '此方法用于公式等需要显示运算结果值情况,显示的内容按格式
        '根据单元格位置查找相因格式节点,并取值
        Dim flag As Boolean = False
        sTxt = sV
        Dim vNode, pNode As XmlElement
        Dim styn As String
        ' Finds the cell range on sheet sh whose r1 to r2 and c1 to c2 bounds contain the cell.
        ' That range's i is then looked up in the style lists like a field id.
        pNode = tpRoot.SelectSingleNode("ts/t/f[@sh='" & sh & "' and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]")
        If Not pNode Is Nothing Then
            styn = pNode.GetAttribute("i")
            vNode = tpRoot.SelectSingleNode("WebContent/sts/st[contains(concat(',',@flds,','),'," & styn & ",')]")
            If Not vNode Is Nothing Then
                getVal(rm, vNode, sV, sTxt)
                flag = True
            End If
        End If

        '自由设置的单元格格式的处理
        If Not flag Then
            If IsNumeric(sV) Then
                If sV.IndexOf("E") > 0 Then
                    sV = Round(CDbl(sV), 15).ToString
                    sTxt = sV
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Formats sV into sTxt by the style's t: 0 leaves it unchanged, 3 is a date, 1 is a number and
    ''' 2 is a percentage. Any other t also leaves sTxt unchanged.
    ''' </summary>
    Public Shared Sub getVal(ByVal rm As System.Resources.ResourceManager, ByVal oNode As System.Xml.XmlElement, ByRef sV As String, ByRef sTxt As String)
        Dim t As Integer
        Dim nf As String
        t = CInt(oNode.GetAttribute("t"))
        If t = 0 Then Exit Sub

        nf = oNode.GetAttribute("nfl")

        ' Dates are formatted from the style's s and nfl attributes. A value that is not a date
        ' shows as empty text.
        If t = 3 Then ' 日期
            If IsDate(sV) Then
                Dim s As String = oNode.GetAttribute("s")

                sTxt = myFormatDateTime(rm, s, nf, sV)
            Else
                sTxt = ""
            End If
        ElseIf t = 1 Then ' 数字
            If IsNumeric(sV) Then
                Try
                    ' Number formatting uses the nfl pattern through late binding. If any
                    ' exception is thrown, myFormatNumber is used instead.
                    Dim num As Object = New Number(sV)
                    num.numberFormat(nf)

                    sTxt = num.ToString
                Catch
                    sTxt = myFormatNumber(oNode, sV)
                End Try
            Else
                sTxt = sV
            End If
        ElseIf t = 2 Then ' 百分比
            If IsNumeric(sV) Then
                Dim d As Integer = 0
                If Not oNode.Attributes.GetNamedItem("d") Is Nothing Then
                    d = CInt(oNode.GetAttribute("d"))
                End If
                ' The "p" format multiplies by 100 and shows d decimals with the culture's percent
                ' sign. A non-numeric value keeps sTxt as it is.
                sTxt = CDbl(sV).ToString("p" & d)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds display text from the node's d (decimals), c (1 adds thousands separators) and m
    ''' (prefix). Example: 1234.567 with d=2 and c=1 shows 1,234.57 in the current culture, with m
    ''' in front.
    ''' </summary>
    Private Shared Function myFormatNumber(ByVal oNode As System.Xml.XmlElement, ByVal sV As String) As String
        ' 根据定义的格式得到显示的字符串
        Dim d As Integer
        Dim c As Integer
        Dim m As String
        If Not IsNumeric(sV) Then myFormatNumber = sV : Exit Function
        d = 0 : c = 0 : m = ""


        '根据属性构造格式串

        If Not oNode.Attributes.GetNamedItem("d") Is Nothing Then d = CInt(oNode.GetAttribute("d"))
        If Not oNode.Attributes.GetNamedItem("c") Is Nothing Then c = CInt(oNode.GetAttribute("c"))
        If Not oNode.Attributes.GetNamedItem("m") Is Nothing Then m = oNode.GetAttribute("m")
        ' Math.Round uses round-half-to-even, so 2.5 with d=0 gives 2 before formatting.
        sV = Round(CDbl(sV), d)
        Dim Ft As String
        If c = 1 Then
            '有千分符
            Ft = CDbl(sV).ToString("N" & d)
        Else
            Ft = CDbl(sV).ToString("F" & d)
        End If

        If m <> "" Then
            Ft = m & "" & Ft
        End If
        Return Ft
    End Function

End Class
