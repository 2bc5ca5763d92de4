' Updates the position attributes of XML layout and data nodes when rows or columns are deleted or
' inserted. For a deletion, delRc_print sorts the Prop elements under a node into groups by where
' their span falls relative to the deleted block. Each group goes to delRc_procNode, which clamps,
' shortens or shifts the start and end attributes. For an insertion, AddRow first moves the data
' rows that lie after the insertion point, then clones a template row or cells to fill the gap.
' insertAt is a prefix put before "1", "2", "1_n" and "2_n" to build attribute names, so the same
' code serves either axis.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Partial Public Class publicCls

#Region "删行"
    '列删除：
    Private Shared Sub delRc_print(ByVal propNode As System.Xml.XmlNode, ByVal insertAt As String, ByVal sh As String, ByVal lOldR2 As Long, ByVal insertRowNum As Long)
        ' A negative count is made positive so the range bounds below stay ordered; with a count
        ' of zero the ranges built from lOldR2 + insertRowNum are empty.
        insertRowNum = Math.Abs(insertRowNum)
        Dim nodeList As System.Xml.XmlNodeList
        Dim onode As System.Xml.XmlElement

        nodeList = propNode.SelectNodes("Prop[@" & insertAt & "1>=" & lOldR2 & " and @" & insertAt & "1<" & (lOldR2 + insertRowNum) & " and (not(@" & insertAt & "2) or @" & insertAt & "2>=" & lOldR2 & " and @" & insertAt & "2<" & (lOldR2 + insertRowNum) & " ) ]")
        If nodeList.Count > 0 Then

        End If


        ' Spans that begin before the deleted block and reach into it or past it; their end is
        ' clamped or shifted while their start stays put.
        nodeList = propNode.SelectNodes("Prop[@" & insertAt & "1<" & lOldR2 & " and @" & insertAt & "2>=" & lOldR2 & "]")
        If nodeList.Count > 0 Then
            delRc_procNode(nodeList, insertAt, lOldR2, insertRowNum, "up", True)
        End If

        ' Spans that begin inside the deleted block and end at or after its last row. Their start
        ' is moved and their end is shifted back by the count.
        nodeList = propNode.SelectNodes("Prop[@" & insertAt & "1>=" & lOldR2 & " and @" & insertAt & "1<" & (lOldR2 + insertRowNum) & " and @" & insertAt & "2>=" & (lOldR2 + insertRowNum) & "]")
        If nodeList.Count > 0 Then
            delRc_procNode(nodeList, insertAt, lOldR2, insertRowNum, "middle", True)
        End If

        ' Spans that begin wholly after the deleted block; every bound is moved back by the count,
        ' e.g. with lOldR2=5 and a count of 3, r1=9 and r2=11 become 6 and 8.
        nodeList = propNode.SelectNodes("Prop[@" & insertAt & "1>=" & (lOldR2 + insertRowNum) & "]")
        If nodeList.Count > 0 Then
            delRc_procNode(nodeList, insertAt, lOldR2, insertRowNum, "down", True)
        End If
    End Sub

    ''' <summary>
    ''' Rewrites each node in oNl according to flag. "up" trims the end, "middle" trims or drops the
    ''' start, and "down" shifts everything. removeAtt2 drops the end attribute when it collapses
    ''' onto the start. removeAtt_n also adjusts the "_n" attributes, either on the node itself
    ''' (isPara) or on the related pc elements.
    ''' </summary>
    Private Shared Sub delRc_procNode(ByRef oNl As System.Xml.XmlNodeList, ByVal insertAt As String, ByVal lOldR2 As Long, ByVal insertRowNum As Integer, ByVal flag As String, ByVal removeAtt2 As Boolean, Optional ByVal removeAtt_n As Boolean = False, Optional ByVal isPara As Boolean = False)
        Dim template As System.Xml.XmlElement
        Dim ProcPc As System.Xml.XmlElement
        Dim pcList As System.Xml.XmlNodeList
        Dim tPc As System.Xml.XmlElement
        Dim val As Long
        If oNl.Count < 0 Then
            Exit Sub
        End If
        If flag = "up" Then
            For Each ProcPc In oNl
                ' If the end reaches the last deleted row or beyond, the span keeps its length
                ' minus the count. With lOldR2=5 and a count of 3, r2=10 becomes 7.
                If CDbl(ProcPc.GetAttribute(insertAt & "2")) >= lOldR2 + insertRowNum - 1 Then
                    ' The end before the shift is kept in val, so the "_n" checks below compare
                    ' against the old end.
                    val = CLng(ProcPc.GetAttribute(insertAt & "2"))
                    ProcPc.SetAttribute(insertAt & "2", CStr(CDbl(ProcPc.GetAttribute(insertAt & "2")) - insertRowNum))
                    If removeAtt_n = True Then
                        If isPara = False Then
                            If ProcPc.Name = "rc" Then
                                ' For an rc node the pc elements are its own children; for an rng
                                ' node they are the fc/fm/pc elements under its parent.
                                pcList = ProcPc.ChildNodes
                            ElseIf ProcPc.Name = "rng" Then
                                pcList = ProcPc.ParentNode.SelectNodes("fc/fm/pc")
                            End If
                            For Each tPc In pcList
                                If tPc.Attributes.GetNamedItem(insertAt & "1_n") IsNot Nothing Then
                                    ' Only an "_n" value that lies beyond its own base attribute
                                    ' is moved; values that equal or precede the base are left as
                                    ' they are.
                                    If CLng(tPc.GetAttribute(insertAt & "1_n")) > CLng(tPc.GetAttribute(insertAt & "1")) Then
                                        tPc.SetAttribute(insertAt & "1_n", CStr(CDbl(tPc.GetAttribute(insertAt & "1_n")) - insertRowNum))
                                    End If
                                End If
                                If tPc.Attributes.GetNamedItem(insertAt & "2_n") IsNot Nothing Then
                                    If CLng(tPc.GetAttribute(insertAt & "2_n")) > CLng(tPc.GetAttribute(insertAt & "2")) Then
                                        tPc.SetAttribute(insertAt & "2_n", CStr(CDbl(tPc.GetAttribute(insertAt & "2_n")) - insertRowNum))
                                    End If
                                End If
                            Next
                        Else
                            If ProcPc.Attributes.GetNamedItem(insertAt & "2_n") IsNot Nothing Then
                                If CLng(ProcPc.GetAttribute(insertAt & "2_n")) > val Then
                                    ProcPc.SetAttribute(insertAt & "2_n", CStr(CDbl(ProcPc.GetAttribute(insertAt & "2_n")) - insertRowNum))
                                End If
                            End If
                        End If
                    End If
                Else
                    val = CLng(ProcPc.GetAttribute(insertAt & "2"))
                    ' The end lies inside the deleted block, so it is clamped to lOldR2. With
                    ' lOldR2=5 and a count of 3, r2=6 becomes 5.
                    ProcPc.SetAttribute(insertAt & "2", CStr(lOldR2))
                    If removeAtt2 = True Then
                        ' The two values are compared as strings, so the end is removed only when
                        ' the clamp makes it textually equal to the start.
                        If ProcPc.GetAttribute(insertAt & "2") = ProcPc.GetAttribute(insertAt & "1") Then
                            ProcPc.RemoveAttribute(insertAt & "2")
                            If removeAtt_n = True Then
                                If isPara = False Then
                                    If ProcPc.Name = "rc" Then
                                        pcList = ProcPc.ChildNodes
                                    ElseIf ProcPc.Name = "rng" Then
                                        pcList = ProcPc.ParentNode.SelectNodes("fc/fm/pc")
                                    End If
                                    For Each tPc In pcList
                                        ' Once a span is a single row, the pc elements lose both
                                        ' "_n" bounds rather than keeping offsets that no longer
                                        ' apply.
                                        tPc.RemoveAttribute(insertAt & "1_n")
                                        tPc.RemoveAttribute(insertAt & "2_n")
                                    Next
                                Else
                                    ProcPc.RemoveAttribute(insertAt & "2_n")
                                End If
                            End If
                        Else
                            If removeAtt_n = True Then
                                If isPara = False Then
                                    If ProcPc.Name = "rc" Then
                                        pcList = ProcPc.ChildNodes
                                    ElseIf ProcPc.Name = "rng" Then
                                        pcList = ProcPc.ParentNode.SelectNodes("fc/fm/pc")
                                    End If
                                    For Each tPc In pcList
                                        If tPc.Attributes.GetNamedItem(insertAt & "1_n") IsNot Nothing Then
                                            If CLng(tPc.GetAttribute(insertAt & "1_n")) > CLng(tPc.GetAttribute(insertAt & "1")) Then
                                                ' Here the end moved by val - lOldR2 rather than by
                                                ' the full count, so the "_n" values move by the
                                                ' same amount. With val=6 and lOldR2=5 they drop by
                                                ' 1.
                                                tPc.SetAttribute(insertAt & "1_n", CStr(CDbl(tPc.GetAttribute(insertAt & "1_n")) - val + lOldR2))
                                            End If
                                        End If
                                        If tPc.Attributes.GetNamedItem(insertAt & "2_n") IsNot Nothing Then
                                            If CLng(tPc.GetAttribute(insertAt & "2_n")) > CLng(tPc.GetAttribute(insertAt & "2")) Then
                                                tPc.SetAttribute(insertAt & "2_n", CStr(CDbl(tPc.GetAttribute(insertAt & "2_n")) - val + lOldR2))
                                            End If
                                        End If
                                    Next
                                Else
                                    If ProcPc.Attributes.GetNamedItem(insertAt & "2_n") IsNot Nothing Then
                                        If CLng(ProcPc.GetAttribute(insertAt & "2_n")) > val Then
                                            ProcPc.SetAttribute(insertAt & "2_n", CStr(CDbl(ProcPc.GetAttribute(insertAt & "2_n")) - val + lOldR2))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

        ElseIf flag = "middle" Then

            For Each ProcPc In oNl
                ' Covers a node with no end, or one whose end falls inside the deleted block, so
                ' the whole node lies in the removed rows.
                If ProcPc.Attributes.GetNamedItem(insertAt & "2") Is Nothing OrElse CDbl(ProcPc.GetAttribute(insertAt & "2")) < lOldR2 + insertRowNum Then
                    ' A pc element is kept and pinned to a single position at lOldR2, and it is
                    ' given an explicit end equal to its start. Any other element is detached from
                    ' its parent.
                    If ProcPc.LocalName = "pc" Then
                        ProcPc.SetAttribute(insertAt & "1", CStr(lOldR2))
                        If ProcPc.Attributes.GetNamedItem(insertAt & "2") Is Nothing Then
                            ProcPc.SetAttribute(insertAt & "2", ProcPc.GetAttribute(insertAt & "1"))
                        End If
                    Else
                        ProcPc.ParentNode.RemoveChild(ProcPc)
                    End If
                Else
                    ' val holds the old start so the "_n" corrections below can work out how far
                    ' the start moved.
                    val = CLng(ProcPc.GetAttribute(insertAt & "1"))
                    ' With lOldR2=5 and a count of 3, a node with r1=6 and r2=12 ends up with r1=6
                    ' and r2=9.
                    ProcPc.SetAttribute(insertAt & "1", CStr(lOldR2 + 1))
                    ProcPc.SetAttribute(insertAt & "2", CStr(CDbl(ProcPc.GetAttribute(insertAt & "2")) - insertRowNum))
                    If removeAtt2 = True Then
                        If ProcPc.GetAttribute(insertAt & "2") = ProcPc.GetAttribute(insertAt & "1") Then
                            ProcPc.RemoveAttribute(insertAt & "2")
                            If removeAtt_n = True Then
                                If isPara = False Then
                                    If ProcPc.Name = "rc" Then
                                        pcList = ProcPc.ChildNodes
                                    ElseIf ProcPc.Name = "rng" Then
                                        pcList = ProcPc.ParentNode.SelectNodes("fc/fm/pc")
                                    End If

                                    For Each tPc In pcList
                                        tPc.RemoveAttribute(insertAt & "1_n")
                                        tPc.RemoveAttribute(insertAt & "2_n")
                                    Next
                                Else
                                    ProcPc.RemoveAttribute(insertAt & "2_n")
                                End If
                            End If
                        Else
                            If removeAtt_n = True Then
                                If isPara = False Then
                                    If ProcPc.Name = "rc" Then
                                        pcList = ProcPc.ChildNodes
                                    ElseIf ProcPc.Name = "rng" Then
                                        pcList = ProcPc.ParentNode.SelectNodes("fc/fm/pc")
                                    End If
                                    For Each tPc In pcList
                                        If tPc.Attributes.GetNamedItem(insertAt & "1_n") IsNot Nothing Then
                                            If CLng(tPc.GetAttribute(insertAt & "1_n")) > CLng(tPc.GetAttribute(insertAt & "1")) Then
                                                ' The pc "_n" bounds move by the count less the part
                                                ' of the span that began after the new start (val -
                                                ' lOldR2 - 1).
                                                tPc.SetAttribute(insertAt & "1_n", CStr(CDbl(tPc.GetAttribute(insertAt & "1_n")) - insertRowNum + val - lOldR2 - 1))
                                            End If
                                        End If
                                        If tPc.Attributes.GetNamedItem(insertAt & "2_n") IsNot Nothing Then
                                            If CLng(tPc.GetAttribute(insertAt & "2_n")) > CLng(tPc.GetAttribute(insertAt & "2")) Then
                                                tPc.SetAttribute(insertAt & "2_n", CStr(CDbl(tPc.GetAttribute(insertAt & "2_n")) - insertRowNum + val - lOldR2 - 1))
                                            End If
                                        End If
                                    Next
                                Else
                                    If ProcPc.Attributes.GetNamedItem(insertAt & "1_n") IsNot Nothing Then
                                        If CLng(ProcPc.GetAttribute(insertAt & "1_n")) > val Then
                                            ProcPc.SetAttribute(insertAt & "1_n", CStr(CDbl(ProcPc.GetAttribute(insertAt & "1_n")) - val + lOldR2 + 1))
                                        End If
                                    End If

                                    If ProcPc.Attributes.GetNamedItem(insertAt & "2_n") IsNot Nothing Then
                                        ' Adding insertRowNum back gives the end as it was before
                                        ' the shift, so only an "_n" end beyond the old end is
                                        ' moved.
                                        If CLng(ProcPc.GetAttribute(insertAt & "2_n")) > CDbl(ProcPc.GetAttribute(insertAt & "2")) + insertRowNum Then
                                            ProcPc.SetAttribute(insertAt & "2_n", CStr(CDbl(ProcPc.GetAttribute(insertAt & "2_n")) - insertRowNum))
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
            Next
        ElseIf flag = "down" Then
            For Each ProcPc In oNl
                ' Both bounds and both "_n" bounds move back by the count; a missing attribute is
                ' skipped rather than created.
                ProcPc.SetAttribute(insertAt & "1", CStr(CDbl(ProcPc.GetAttribute(insertAt & "1")) - insertRowNum))
                If ProcPc.Attributes.GetNamedItem(insertAt & "2") IsNot Nothing Then
                    ProcPc.SetAttribute(insertAt & "2", CStr(CDbl(ProcPc.GetAttribute(insertAt & "2")) - insertRowNum))
                End If

                If ProcPc.Attributes.GetNamedItem(insertAt & "1_n") IsNot Nothing Then
                    ProcPc.SetAttribute(insertAt & "1_n", CStr(CDbl(ProcPc.GetAttribute(insertAt & "1_n")) - insertRowNum))
                End If
                If ProcPc.Attributes.GetNamedItem(insertAt & "2_n") IsNot Nothing Then
                    ProcPc.SetAttribute(insertAt & "2_n", CStr(CDbl(ProcPc.GetAttribute(insertAt & "2_n")) - insertRowNum))
                End If
            Next
        End If
    End Sub
#End Region


#Region "插行"
    ''' <summary>
    ''' Opens a gap of insertRowNum after position baseRC in the data of table tId, then fills it
    ''' with cleared copies of the row or cells at baseRC. Returns False if the table, template row
    ''' or anchor cell is not found. The shift of later rows has already been applied by then.
    ''' </summary>
    Public Shared Function AddRow(ByRef RcRoot As System.Xml.XmlElement, ByRef tNode As System.Xml.XmlElement, ByVal tId As String, ByVal insertAt As String, ByVal baseRC As Long, ByVal insertRowNum As Integer) As Boolean
        '添加行，遍历插行后的数据节点，整体向下平移insertRowNum行
        Dim i%, l&, j&, k&, rcr&, rc2&
        Dim prc As System.Xml.XmlElement
        Dim kNode As System.Xml.XmlElement
        Dim tRc2 As System.Xml.XmlElement
        Dim tNode4AddRow As System.Xml.XmlElement
        Dim toNodeList As System.Xml.XmlNodeList
        Dim toNode As System.Xml.XmlElement
        Dim oNodeOffset As String

        ' j is the first sheet position of the table on this axis; it converts baseRC into a
        ' table-relative row number for s values 1 and 2.
        j = CLng(tNode.GetAttribute(insertAt & "1"))
        Select Case CInt(tNode.GetAttribute("s"))
            Case 1, 2   '所在 行或列集合 n 大于插行前lOldRow - j + 1的 改为 大于 插行后 lOldRow + nCount - j + 1
                oNodeOffset = "n"
                ' Rows are matched by their relative index; with j=3 and baseRC=7, every r with n
                ' above 5 in the same t is moved.
                toNodeList = RcRoot.SelectNodes("d/t/r[@" & oNodeOffset & ">" & CStr(baseRC - j + 1) & " and ../@i=" & tNode.GetAttribute("i") & "]")
            Case 3  '所在 行或列集合 x 大于插行前 lOldRow 的 改为 大于 插行后 lOldRow + nCount - 1
                oNodeOffset = IIf(insertAt = "r", "x", "y")
                toNodeList = RcRoot.SelectNodes("d/t/r[@" & oNodeOffset & ">" & CStr(baseRC) & " and ../@i=" & tNode.GetAttribute("i") & "]")
        End Select

        For Each toNode In toNodeList
            ' Moving later rows first frees the numbers that the cloned rows take below.
            toNode.SetAttribute(oNodeOffset, CStr(CDbl(toNode.GetAttribute(oNodeOffset)) + insertRowNum))
        Next
        '以上修改数组节点

        l = 0
        i = 0

        ' tId selects the t element that receives the clones; it is looked up separately from the
        ' i attribute used in the shift query.
        prc = CType(RcRoot.SelectSingleNode("d/t[@i='" & tId & "']"), System.Xml.XmlElement)
        If prc Is Nothing Then
            Return False
        End If
        Dim k1&
        Dim kContent As System.Xml.XmlElement
        If CDbl(tNode.GetAttribute("s")) = 1 Or CDbl(tNode.GetAttribute("s")) = 2 Then
            ' The template is the row at the insertion point. Its n was not shifted because the
            ' shift query matched only n strictly greater.
            tRc2 = CType(prc.SelectSingleNode("r[@n=" & (baseRC - j + 1) & "]"), System.Xml.XmlElement)

            If tRc2 Is Nothing Then
                Return False
            End If
            ' Insertion is only allowed when the template has an f child with s=1 and a non-empty
            ' sn attribute.
            If tRc2.SelectNodes("f[@s=1 and @sn!='']").Count = 0 Then
                Return False
            End If

            ' Clones are appended at the end of the t element, not after the template. They are
            ' placed by n alone: with n=5 and two new rows, the clones get 6 and 7 while later
            ' rows were moved to 8 and up.
            For l = 1 To insertRowNum
                kNode = CType(tRc2.CloneNode(True), System.Xml.XmlElement)
                prc.AppendChild(kNode)
                kNode.SetAttribute("n", CStr(CDbl(kNode.GetAttribute("n")) + l))
                For Each kContent In kNode.ChildNodes
                    ' Each child keeps its attributes except v, which is blanked along with its
                    ' text, so the new rows carry structure but no values.
                    kContent.SetAttribute("v", "")
                    kContent.InnerText = ""
                Next
            Next
            ' rn counts the rows of the table and grows by the number inserted.
            prc.SetAttribute("rn", CStr(CDbl(prc.GetAttribute("rn")) + insertRowNum))
        ElseIf CDbl(tNode.GetAttribute("s")) = 3 Then

            Dim oldRn&, oldRn1&, oldRn2&
            Dim posNode As System.Xml.XmlElement
            Dim fid$
            oldRn = CLng(prc.GetAttribute("rn"))
            oldRn1 = CLng(prc.GetAttribute("rn1"))
            oldRn2 = CLng(prc.GetAttribute("rn2"))
            ' fid names the f element with hm=0; only that field is cleared in each cloned cell.
            fid = CType(tNode.SelectSingleNode("f[@hm=0]"), System.Xml.XmlElement).GetAttribute("i")
            If insertAt = "r" Then
                ' rn counts cells, so each new row adds rn2 cells. With rn2=4 and two rows
                ' inserted, rn grows by 8 and rn1 by 2.
                prc.SetAttribute("rn", CStr(oldRn + oldRn2 * insertRowNum))
                prc.SetAttribute("rn1", CStr(CDbl(prc.GetAttribute("rn1")) + insertRowNum))
                toNodeList = prc.SelectNodes("r[@x=" & baseRC & "]")
                ' After the shift, the row that followed baseRC has x = baseRC + insertRowNum + 1;
                ' clones go before its first cell. With no such row the function returns False,
                ' after rn and rn1 have already been changed.
                posNode = CType(prc.SelectSingleNode("r[@x=" & (baseRC + insertRowNum + 1) & "]"), System.Xml.XmlElement)
                If posNode Is Nothing Then
                    Return False
                End If
                For k1 = 1 To insertRowNum
                    For Each tRc2 In toNodeList
                        kNode = CType(tRc2.CloneNode(True), System.Xml.XmlElement)
                        prc.InsertBefore(kNode, posNode)
                        ' A cell n=10, x=3 with rn2=4 becomes n=14, x=4 for k1=1 and n=18, x=5 for
                        ' k1=2.
                        kNode.SetAttribute("n", CStr(CDbl(kNode.GetAttribute("n")) + oldRn2 * k1))
                        kNode.SetAttribute("x", CStr(CDbl(kNode.GetAttribute("x")) + k1))
                        kContent = CType(kNode.SelectSingleNode("f[@i='" & fid & "']"), System.Xml.XmlElement)
                        kContent.SetAttribute("v", "")
                        kContent.InnerText = ""
                    Next
                Next
            Else
                ' For columns each new column adds rn1 cells, and rn2 grows by the count.
                prc.SetAttribute("rn", CStr(oldRn + oldRn1 * insertRowNum))
                prc.SetAttribute("rn2", CStr(CDbl(prc.GetAttribute("rn2")) + insertRowNum))
                toNodeList = prc.SelectNodes("r[@y=" & baseRC & "]")
                ' Each clone is inserted directly after its template cell, so the loop runs from
                ' the highest offset down. For two columns, y+2 goes in first and y+1 is then
                ' placed before it.
                For k1 = insertRowNum To 1 Step -1
                    For Each tRc2 In toNodeList
                        kNode = CType(tRc2.CloneNode(True), System.Xml.XmlElement)
                        prc.InsertAfter(kNode, tRc2)
                        kNode.SetAttribute("y", CStr(CDbl(kNode.GetAttribute("y")) + k1))
                        kContent = CType(kNode.SelectSingleNode("f[@i='" & fid & "']"), System.Xml.XmlElement)
                        kContent.SetAttribute("v", "")
                        kContent.InnerText = ""
                    Next
                Next
            End If
        End If

        ' True means the later positions were shifted and the clones were added.
        Return True

    End Function

#End Region

End Class
