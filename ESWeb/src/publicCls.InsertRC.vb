' Shifts every row- or column-indexed reference in a form template's XML after rows or columns are
' inserted into one table node. expandForm1 derives a threshold index from that node and widens
' the node and its children. It then moves or stretches, on the same sheet, the other tables and
' their f fields, lock-area cells, the sheet's size and row heights or column widths, cell styles,
' and the fs range definitions. Several later queries rely on attributes already rewritten by
' earlier loops, so the order of the steps matters. When asked, it passes the threshold and count
' on to AddRow.
Imports System.Xml
Imports PridaLio.clsESWmessenage

Partial Public Class publicCls

    ''' <summary>
    ''' insertAt is "r" or "c"; every attribute name is built from it by appending 1, 2, n, 1_n or
    ''' 2_n, so one body serves both axes. insertRowNum is the number of rows or columns added.
    ''' </summary>
    Public Shared Sub expandForm1(ByRef tpRoot As XmlElement, ByRef lockAreaRoot As XmlElement,
                                  ByRef tNode As XmlElement, insertAt As String, insertRowNum As Integer, _
                                  Optional baseRc As Long = 0, Optional expandRc As Boolean = False, Optional ByRef rcRoot As XmlElement = Nothing)
        Dim i As Integer
        Dim tAt = "c"
        Dim condHm = 2
        ' Children whose hm equals condHm are not stretched later: a row insert leaves hm=2
        ' children alone, and a column insert leaves hm=1 children alone.
        If insertAt = "c" Then tAt = "r" : condHm = 1
        Dim tRc As Long
        Dim ifv = tNode.GetAttribute("if")
        Dim tv As Long
        ' For s=3 the lower bound comes from the hm=0 f child rather than from the node itself,
        ' and that child must exist.
        If CDbl(tNode.GetAttribute("s")) = 3 Then
            tv = CLng(CType(tNode.SelectSingleNode("f[@hm=0]"), XmlElement).GetAttribute(insertAt & "1"))
        Else
            tv = CLng(tNode.GetAttribute(insertAt & "1"))
        End If
        ' The threshold is the index just before the insert: by default the node's last index
        ' minus one, or baseRc minus one when a position is given.
        If baseRc = 0 Then
            tRc = CLng(CDbl(tNode.GetAttribute(insertAt & "2")) - 1)
        Else
            tRc = baseRc - 1
        End If
        ' The result is clamped to the node's start. For example, r1=3 and r2=8 give tRc=7; a
        ' one-row node with r1=r2=3 gives 2, which is raised to 3.
        tRc = Math.Max(tRc, tv)

        Dim sh As String = tNode.GetAttribute("sh")
        Dim tc1 As Long = tNode.GetAttribute(tAt & "1")
        Dim tc2 As Long = tNode.GetAttribute(tAt & "2")
        Dim PTi = tNode.GetAttribute("i")
        ' tNode's end grows here. Every later table query excludes it by its i, so it is not
        ' widened twice.
        tNode.SetAttribute(insertAt & "2", CDbl(tNode.GetAttribute(insertAt & "2")) + insertRowNum)
        Dim tlist As XmlNodeList : Dim sEle As XmlElement
        Dim e As XmlElement
        For Each e In tNode.ChildNodes
            If CDbl(e.GetAttribute("hm")) <> condHm Then
                e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "2")) + insertRowNum)
            End If
        Next
        ' Tables on the same sheet that start past the threshold move down or right as a whole.
        ' With tRc=7 and n=2, r1=9 and r2=12 become 11 and 14.
        tlist = tpRoot.SelectNodes("ts/t[@i!='" & PTi & "' and @sh=" & sh & " and @" & insertAt & "1>" & tRc & "]")
        For Each e In tlist
            e.SetAttribute(insertAt & "1", CDbl(e.GetAttribute(insertAt & "1")) + insertRowNum)
            e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "2")) + insertRowNum)
        Next
        ' Tables that begin at or before the threshold and end after it only get a longer end.
        tlist = tpRoot.SelectNodes("ts/t[@i!='" & PTi & "' and @sh=" & sh & " and (@" & insertAt & "1<=" & tRc & " and @" & insertAt & "2>" & tRc & ")]")
        For Each e In tlist
            e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "2")) + insertRowNum)
        Next
        ' The same two rules are applied to the f fields of the other tables, which are filtered
        ' by their parent's i and their own sh.
        tlist = tpRoot.SelectNodes("ts/t/f[../@i!='" & PTi & "' and @sh=" & sh & " and @" & insertAt & "1>" & tRc & "]")
        For Each e In tlist
            e.SetAttribute(insertAt & "1", CDbl(e.GetAttribute(insertAt & "1")) + insertRowNum)
            e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "2")) + insertRowNum)
        Next
        tlist = tpRoot.SelectNodes("ts/t/f[../@i!='" & PTi & "' and @sh=" & sh & " and (@" & insertAt & "1<=" & tRc & " and @" & insertAt & "2>" & tRc & ")]")
        For Each e In tlist
            e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "2")) + insertRowNum)
        Next
        If Not IsNothing(lockAreaRoot) Then
            tlist = lockAreaRoot.SelectNodes("sh/cell[../@i=" & sh & " and @" & insertAt & "1>" & tRc & "]")
            For Each e In tlist
                e.SetAttribute(insertAt & "1", CDbl(e.GetAttribute(insertAt & "1")) + insertRowNum)
            Next
            ' Unlike the tables, lock cells that end exactly at tRc are also stretched.
            tlist = lockAreaRoot.SelectNodes("sh/cell[../@i=" & sh & " and @" & insertAt & "2>=" & tRc & "]")
            For Each e In tlist
                e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "2")) + insertRowNum)
            Next
            ' A single lock cell at the threshold becomes a range. For example, r1=5 with n=2
            ' gains r2=7.
            tlist = lockAreaRoot.SelectNodes("sh/cell[../@i=" & sh & " and @" & insertAt & "1=" & tRc & " and not(@" & insertAt & "2)]")
            For Each e In tlist
                e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "1")) + insertRowNum)
            Next
        End If
        ' The sheet element must exist. Its rn or cn count grows by the inserted amount.
        e = tpRoot.SelectSingleNode("WebContent/bk/sh[@i='" & sh & "']")
        e.SetAttribute(insertAt & "n", CDbl(e.GetAttribute(insertAt & "n")) + insertRowNum)
        If insertAt = "r" Then
            ' Row-height ranges shift their start and end separately, so a range that crosses the
            ' threshold ends up stretched.
            tlist = e.SelectNodes("att/rows/rowheight/row[@r1>" & tRc & "]")
            For Each sEle In tlist
                sEle.SetAttribute("r1", CDbl(sEle.GetAttribute("r1")) + insertRowNum)
            Next
            tlist = e.SelectNodes("att/rows/rowheight/row[@r2>" & tRc & "]")
            For Each sEle In tlist
                sEle.SetAttribute("r2", CDbl(sEle.GetAttribute("r2")) + insertRowNum)
            Next
        End If
        If insertAt = "c" Then
            tlist = e.SelectNodes("att/cols/colwidth/col[@c1>" & tRc & "]")
            For Each sEle In tlist
                sEle.SetAttribute("c1", CDbl(sEle.GetAttribute("c1")) + insertRowNum)
            Next
            tlist = e.SelectNodes("att/cols/colwidth/col[@c2>" & tRc & "]")
            For Each sEle In tlist
                sEle.SetAttribute("c2", CDbl(sEle.GetAttribute("c2")) + insertRowNum)
            Next
        End If

        ' The cssh for the sheet must exist. Style entries past the threshold shift both ends, and
        ' the end only when one is present.
        Dim cs As XmlElement = tpRoot.SelectSingleNode("WebContent/cs/cssh[@i=" & sh & "]")
        tlist = cs.SelectNodes("c[@" & insertAt & "1>" & tRc & "]")
        For Each e In tlist
            e.SetAttribute(insertAt & "1", CDbl(e.GetAttribute(insertAt & "1")) + insertRowNum)
            If Not (e.Attributes.GetNamedItem(insertAt & "2") Is Nothing) Then
                e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "2")) + insertRowNum)
            End If
        Next
        ' Each single-index style at the threshold is copied once per new index and appended to
        ' cssh. With tRc=5 and n=2, the copies get r1=6 and r1=7. The shift query above has
        ' already run, so the copies are not moved again.
        tlist = cs.SelectNodes("c[@" & insertAt & "1=" & tRc & " and not(@" & insertAt & "2)]")
        For Each e In tlist
            For i = 1 To insertRowNum
                sEle = e.CloneNode(True)
                cs.AppendChild(sEle)
                sEle.SetAttribute(insertAt & "1", CDbl(sEle.GetAttribute(insertAt & "1")) + i)
                If Not (sEle.Attributes.GetNamedItem(insertAt & "2") Is Nothing) Then
                    sEle.SetAttribute(insertAt & "2", CDbl(sEle.GetAttribute(insertAt & "2")) + i)
                End If
            Next
        Next
        ' Style ranges covering the threshold are stretched. Single-index entries, including the
        ' new copies, have no end or an equal end, so they are skipped.
        tlist = cs.SelectNodes("c[(@" & insertAt & "1<=" & tRc & " and @" & insertAt & "2>=" & tRc & ") and @" & insertAt & "1!=@" & insertAt & "2]")
        For Each e In tlist
            e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "2")) + insertRowNum)
        Next

        ' The fs ranges (rc) and their parts (pc) move their start and end independently. The pc
        ' _n copies move the same way.
        Dim rcRoot1 As XmlElement = tpRoot.SelectSingleNode("WebContent/fs")
        tlist = rcRoot1.SelectNodes("fm/rcs/rc[@sh=" & sh & " and @" & insertAt & "1>" & tRc & "]")
        For Each e In tlist
            e.SetAttribute(insertAt & "1", CDbl(e.GetAttribute(insertAt & "1")) + insertRowNum)
        Next
        tlist = rcRoot1.SelectNodes("fm/rcs/rc[@sh=" & sh & " and @" & insertAt & "2>" & tRc & "]")
        For Each e In tlist
            e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "2")) + insertRowNum)
        Next

        tlist = rcRoot1.SelectNodes("fm/rcs/rc/pc[@sh=" & sh & " and @" & insertAt & "1>" & tRc & "]")
        For Each e In tlist
            e.SetAttribute(insertAt & "1", CDbl(e.GetAttribute(insertAt & "1")) + insertRowNum)
        Next
        tlist = rcRoot1.SelectNodes("fm/rcs/rc/pc[@sh=" & sh & " and @" & insertAt & "2>" & tRc & "]")
        For Each e In tlist
            e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "2")) + insertRowNum)
        Next
        tlist = rcRoot1.SelectNodes("fm/rcs/rc/pc[@sh=" & sh & " and @" & insertAt & "1_n>" & tRc & "]")
        For Each e In tlist
            e.SetAttribute(insertAt & "1_n", CDbl(e.GetAttribute(insertAt & "1_n")) + insertRowNum)
        Next
        tlist = rcRoot1.SelectNodes("fm/rcs/rc/pc[@sh=" & sh & " and @" & insertAt & "2_n>" & tRc & "]")
        For Each e In tlist
            e.SetAttribute(insertAt & "2_n", CDbl(e.GetAttribute(insertAt & "2_n")) + insertRowNum)
        Next

        ' This catches a pc that ends exactly at the threshold, spans more than one index, and
        ' sits in an rc whose end, already shifted above, lies past the threshold.
        tlist = rcRoot1.SelectNodes("fm/rcs/rc/pc[@sh=" & sh & " and @" & insertAt & "2=" & tRc & " and @" & insertAt & "2>@" & insertAt & "1 and ../@" & insertAt & "2>" & tRc & "]")
        For Each e In tlist
            e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "2")) + insertRowNum)
            If Not (e.Attributes.GetNamedItem(insertAt & "2_n") Is Nothing) Then
                e.SetAttribute(insertAt & "2_n", CDbl(e.GetAttribute(insertAt & "2_n")) + insertRowNum)
            End If
        Next
        ' The query runs again after the loop above, so a pc extended there no longer ends at tRc
        ' and is not extended twice. The rest are extended unless their rc starts at the
        ' threshold.
        tlist = rcRoot1.SelectNodes("fm/rcs/rc/pc[@sh=" & sh & " and @" & insertAt & "2=" & tRc & " and @" & insertAt & "2>@" & insertAt & "1]")
        For Each e In tlist
            Dim tE2 As XmlElement : Dim varArr As String()
            Dim tEle As XmlElement = e.ParentNode
            If CDbl(tEle.GetAttribute(insertAt & "1")) <> tRc Then
                e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "2")) + insertRowNum)
                If Not (e.Attributes.GetNamedItem(insertAt & "2_n") Is Nothing) Then
                    e.SetAttribute(insertAt & "2_n", CDbl(e.GetAttribute(insertAt & "2_n")) + insertRowNum)
                End If
            End If
        Next
        ' An rc that ends exactly at the threshold is stretched. Its pc _n values are then rebuilt
        ' from the pas entries under the rc's grandparent.
        tlist = rcRoot1.SelectNodes("fm/rcs/rc[@sh=" & sh & " and @" & insertAt & "2=" & tRc & "]")
        Dim tPh As XmlElement, iCP As Integer
        For Each e In tlist
            e.SetAttribute(insertAt & "2", CDbl(e.GetAttribute(insertAt & "2")) + insertRowNum)
            tPh = e.ParentNode.ParentNode.SelectSingleNode("pas")
            For Each sEle In tPh.ChildNodes
                iCP = CInt(sEle.GetAttribute("i"))
                Dim sh1 = sEle.GetAttribute("sh")
                ' Mid drops the first character of the pas value. When the rest is "0" or starts
                ' with a sign, _n moves by n on every pass; otherwise _n is set only once, from
                ' the pc start plus n.
                Dim t1 As String = Mid(sEle.GetAttribute(insertAt & "1"), 2)
                Dim t2 As String = Mid(sEle.GetAttribute(insertAt & "2"), 2)

                ' Each pas i must have a matching pc in this rc, or rcELe is Nothing.
                Dim rcELe As XmlElement = e.SelectSingleNode("pc[@i=" & iCP & "]")
                If t1 = "0" Or Left(t1, 1) = "+" Or Left(t1, 1) = "-" Then
                    If rcELe.Attributes.GetNamedItem(insertAt & "1_n") Is Nothing Then
                        rcELe.SetAttribute(insertAt & "1_n", CDbl(rcELe.GetAttribute(insertAt & "1")) + insertRowNum)
                    Else
                        rcELe.SetAttribute(insertAt & "1_n", CDbl(rcELe.GetAttribute(insertAt & "1_n")) + insertRowNum)
                    End If
                Else
                    If rcELe.Attributes.GetNamedItem(insertAt & "1_n") Is Nothing Then
                        rcELe.SetAttribute(insertAt & "1_n", CDbl(rcELe.GetAttribute(insertAt & "1")) + insertRowNum)
                    End If
                End If

                ' A pas entry with no end makes the pc's end _n mirror its start _n, and the end
                ' handling is skipped.
                If sEle.GetAttribute(insertAt & "2") = "" Then
                    rcELe.SetAttribute(insertAt & "2_n", rcELe.GetAttribute(insertAt & "1_n"))
                    Continue For
                End If
                If t2 = "0" Or Left(t2, 1) = "+" Or Left(t2, 1) = "-" Then
                    If rcELe.Attributes.GetNamedItem(insertAt & "2_n") Is Nothing Then
                        rcELe.SetAttribute(insertAt & "2_n", CDbl(rcELe.GetAttribute(insertAt & "2")) + insertRowNum)
                    Else
                        rcELe.SetAttribute(insertAt & "2_n", CDbl(rcELe.GetAttribute(insertAt & "2_n")) + insertRowNum)
                    End If
                Else
                    ' Otherwise a multi-index pc ending at the threshold has its end stretched
                    ' first. A missing end _n is then built from that updated end plus n.
                    If CDbl(rcELe.GetAttribute(insertAt & "2")) = tRc And Val(rcELe.GetAttribute(insertAt & "2")) > Val(rcELe.GetAttribute(insertAt & "1")) Then
                        rcELe.SetAttribute(insertAt & "2", CDbl(rcELe.GetAttribute(insertAt & "2")) + insertRowNum)
                    End If
                    If rcELe.Attributes.GetNamedItem(insertAt & "2_n") Is Nothing Then
                        rcELe.SetAttribute(insertAt & "2_n", CDbl(rcELe.GetAttribute(insertAt & "2")) + insertRowNum)
                    End If
                End If
            Next
        Next

        ' AddRow receives the same threshold and count, along with the table's i.
        If expandRc Then AddRow(rcRoot, tNode, PTi, insertAt, tRc, insertRowNum)

    End Sub
End Class
