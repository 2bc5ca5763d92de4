' Removes rows or columns from a target region of a worksheet stored as XML, and shifts the other
' XML structures that refer to positions on the same sheet so they stay consistent. delRC first
' clamps the reference position and the count to the target region. It then chooses a working
' start (bIdx) and count (num) that leave the region's first and last row or column in place. With
' those two values it shrinks the target, trims or shifts other regions and their f children, and
' hands lock-area cells, row heights or column widths, style entries, fs ranges and fcsall ranges
' to delRc_procNode in three bands: spans covering bIdx ("up"), spans starting inside the deleted
' block ("middle"), and spans starting after it ("down"). Print settings are edited through
' delRc_print, and DelRow is called last with the clamped reference and count.
Option Strict Off
Option Explicit On 
Imports ESCalculator
Imports System.Diagnostics.Debug
Imports System.Math
Imports ESSvr.ESSvrPublic
Imports System.Xml
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports ESCompiler
Imports System.Security.Cryptography


Partial Public Class publicCls


#Region "删除行列"


#Region " 删行列 "

    ''' <summary>
    '''     删行列
    ''' </summary>
    '''<param name="tpRoot">窗体根</param>
    '''      <param name="lockAreaRoot">锁定区根</param>
    '''      <param name="tNode">目标区域节点</param>
    '''      <param name="insertAt">行/列</param>
    '''      <param name="delNum">删除数量</param>
    '''      <param name="baseRc">参照行列</param>
    ''' <param name="rcRoot">行高/列宽根</param>
    '''      <param name="printProp">打印信息</param>
    Public Shared Sub delRC(ByRef tpRoot As XmlElement,
                            ByRef lockAreaRoot As XmlElement,
                            ByRef tNode As XmlElement,
                            ByVal insertAt As String,
                            ByRef delNum As Integer,
                            Optional ByRef baseRc As Long = 0,
                            Optional ByRef rcRoot As XmlElement = Nothing,
                            Optional ByRef printProp As String = "")

        ' hm is 2 for rows and 1 for columns. Children of the target whose hm equals this code are
        ' not trimmed below.
        Dim hm As Integer = 2
        If insertAt = "c" Then hm = 1

        Dim tsId As String = tNode.GetAttribute("sh") ' 工作表id
        ' Attribute names are built from insertAt, so "r" reads r1/r2 and "c" reads c1/c2. Every
        ' later XPath uses the same pattern.
        Dim tsRc1 As Long = CLng(tNode.GetAttribute(insertAt & "1"))
        Dim tsRc2 As Long = CLng(tNode.GetAttribute(insertAt & "2"))

        ' When s is 3, the bounds come from the child f with hm=0 instead of from the t node
        ' itself.
        If CType(tNode.GetAttribute("s"), Double) = 3 Then '合并原始
            Dim tf As XmlElement = tNode.SelectSingleNode("f[@hm=0]")
            tsRc1 = CLng(tf.GetAttribute(insertAt & "1"))
            tsRc2 = CLng(tf.GetAttribute(insertAt & "2"))
            tf = Nothing
        End If

        ' Both clamps write back through ByRef, so the caller and the final DelRow call see the
        ' adjusted values. For a region 5..10 with baseRc 8 and delNum 5, delNum becomes 3.
        If baseRc < tsRc1 Then baseRc = tsRc1 '防止参照行列在目标之前
        If (tsRc2 - baseRc + 1) < delNum Then delNum = tsRc2 - baseRc + 1 '防止删除行列大于删除源尺寸

        ' A region exactly two wide has no inner row or column to drop, so every XML edit is
        ' skipped. DelRow below still runs.
        If tsRc2 - tsRc1 + 1 = 2 Then
        Else
            Dim bIdx As Long = baseRc
            Dim num As Long = delNum
            ' A block starting on the region's first row or column is moved one inward so that the
            ' first is kept, and the count is clamped again to what remains.
            If baseRc = tsRc1 Then
                bIdx = bIdx + 1
                If (tsRc2 - bIdx + 1 < num) Then
                    num = tsRc2 - bIdx + 1
                End If
            End If

            ' If the block would reach the region's last row or column, either the count drops by
            ' one (when the start is just after the first) or the start moves back one. In both
            ' cases the last row or column is kept. Region 5..10, base 8, count 3: bIdx becomes 7,
            ' so 7..9 go. Base 5, count 6: bIdx 6, num 5 then 4, so 6..9 go.
            If tsRc2 - bIdx + 1 = num Then
                If bIdx = tsRc1 + 1 Then
                    num = num - 1
                Else
                    bIdx = bIdx - 1
                End If
            End If

            ' Nothing below runs when num is not positive. This happens, for example, when delNum
            ' arrives as 0 or when baseRc lies past the region's end, which makes the earlier
            ' clamp negative.
            If num > 0 Then

                Dim tNode_tmp As XmlElement

                ' The target keeps its start and loses num from its end. Its children are trimmed
                ' the same way, except those whose hm equals the axis code.
                tNode.SetAttribute(insertAt + "2", CType(tNode.GetAttribute(insertAt + "2"), Double) - num)
                For Each tNode_tmp In tNode.ChildNodes
                    If CType(tNode_tmp.GetAttribute("hm"), Double) <> hm Then
                        tNode_tmp.SetAttribute(insertAt + "2", CType(tNode_tmp.GetAttribute(insertAt + "2"), Double) - num)
                    End If
                Next

                Dim tmpNodelist As XmlNodeList
                Dim tId As String = tNode.GetAttribute("i")



                ' Other regions on this sheet that straddle bIdx (x1<=bIdx<x2) lose num from their
                ' end. A result narrower than 2 collapses to the single position x1. For example,
                ' 8..9 with num 3 first becomes 8..6 and is then reset to 8..8.
                tmpNodelist = tpRoot.SelectNodes("ts/t[@i!='" & tId & "' and @sh=" & tsId & " and (@" & insertAt & "1<=" & CStr(bIdx) & " and @" & insertAt & "2>" & CStr(bIdx) & ")]")
                For Each tNode_tmp In tmpNodelist
                    tNode_tmp.SetAttribute(insertAt + "2", CType(tNode_tmp.GetAttribute(insertAt + "2"), Double) - num) '若合并单元格删除后的合并单元格小于2个单元格，取消合并单元格
                    If CType(tNode_tmp.GetAttribute(insertAt + "2"), Double) - CType(tNode_tmp.GetAttribute(insertAt + "1"), Double) + 1 < 2 Then
                        tNode_tmp.SetAttribute(insertAt + "2", CType(tNode_tmp.GetAttribute(insertAt + "1"), Double))
                    End If
                Next

                ' Regions that start at or after bIdx+num slide back by num on both ends, so their
                ' size is unchanged.
                tmpNodelist = tpRoot.SelectNodes("ts/t[@i!='" & tId & "' and @sh=" & tsId & " and @" & insertAt & "1>=" & CStr(bIdx + num) & "]")
                For Each tNode_tmp In tmpNodelist
                    tNode_tmp.SetAttribute(insertAt + "1", CType(tNode_tmp.GetAttribute(insertAt + "1"), Double) - num)
                    tNode_tmp.SetAttribute(insertAt + "2", CType(tNode_tmp.GetAttribute(insertAt + "2"), Double) - num)
                Next

                'XML文件说明：
                '　　f节点
                '　　其他f节点不算父亲节点t,因为在合并单元格之前处理，在处理合并单元格之后删除空节点
                tmpNodelist = tpRoot.SelectNodes("ts/t/f[../@i!='" & tId & "' and @sh=" & tsId & " and (@" & insertAt & "1<=" & CStr(bIdx) & " and @" & insertAt & "2>" & CStr(bIdx) & ")]")
                ' f children of other regions get the same straddle trim and collapse as the
                ' regions. They are matched by their own sh and bounds, not by the parent's.
                For Each tNode_tmp In tmpNodelist
                    '合并单元格删除后的合并单元格小于2个单元格，取消合并单元格
                    tNode_tmp.SetAttribute(insertAt + "2", CType(tNode_tmp.GetAttribute(insertAt + "2"), Double) - num)

                    If CType(tNode_tmp.GetAttribute(insertAt + "2"), Double) - CType(tNode_tmp.GetAttribute(insertAt + "1"), Double) + 1 < 2 Then
                        tNode_tmp.SetAttribute(insertAt + "2", CType(tNode_tmp.GetAttribute(insertAt + "1"), Double))
                    End If
                Next
                ' f children that start at or after the deleted block slide back by num on both
                ' bounds.
                tmpNodelist = tpRoot.SelectNodes("ts/t/f[../@i!='" & tId & "' and @sh=" & tsId & " and @" & insertAt & "1>=" & CStr(bIdx + num) & "]")
                For Each tNode_tmp In tmpNodelist
                    tNode_tmp.SetAttribute(insertAt + "1", CType(tNode_tmp.GetAttribute(insertAt + "1"), Double) - num)
                    tNode_tmp.SetAttribute(insertAt + "2", CType(tNode_tmp.GetAttribute(insertAt + "2"), Double) - num)
                Next

                '30）修改锁定区 lockareaRoot	"sh/cell	""	_
                If Not IsNothing(lockAreaRoot) Then
                    ' Lock-area cells are tied to the sheet through the parent sh's i. Their
                    ' covering test uses x2>=bIdx, so a cell ending exactly at bIdx also counts,
                    ' unlike in the region test above.
                    tmpNodelist = lockAreaRoot.SelectNodes("sh/cell[../@i=" & tsId & " and @" & insertAt & "1<=" & CStr(bIdx) & " and @" & insertAt & "2>=" & CStr(bIdx) & "]")
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "up", True, False, False)

                    tmpNodelist = lockAreaRoot.SelectNodes("sh/cell[../@i=" & tsId & " and @" & insertAt & "1>" & CStr(bIdx) & " and @" & insertAt & "1<" & CStr(bIdx + num) & "]")
                    ' Lock cells that start strictly inside (bIdx, bIdx+num) form the "middle"
                    ' band.
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "middle", True, False, False)

                    tmpNodelist = lockAreaRoot.SelectNodes("sh/cell[../@i=" & tsId & " and @" & insertAt & "1>=" & CStr(bIdx + num) & "]")
                    ' Lock cells that start at or after bIdx+num form the "down" band.
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "down", True, False, False)
                End If
                ' The sheet's count attribute (rn or cn) drops by num. A bk/sh with this i must
                ' exist, because the result is used directly.
                Dim tNodeBook As XmlElement = tpRoot.SelectSingleNode("WebContent/bk/sh[@i='" & tsId & "']")
                tNodeBook.SetAttribute(insertAt + "n", CType(tNodeBook.GetAttribute(insertAt + "n"), Double) - num)
                '37.修改行高列宽
                If insertAt = "r" Then
                    ' Row-height entries go through the same three bands, with the flag after the
                    ' band name set to False, unlike the lock-area and style calls.
                    tmpNodelist = tNodeBook.SelectNodes("att/rows/rowheight/row[@r1<=" & CStr(bIdx) & " and @r2>=" & CStr(bIdx) & "]")
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "up", False, False, False)

                    tmpNodelist = tNodeBook.SelectNodes("att/rows/rowheight/row[@r1>" & CStr(bIdx) & " and @" & insertAt & "1<" & CStr(bIdx + num) & "]")
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "middle", False, False, False)

                    tmpNodelist = tNodeBook.SelectNodes("att/rows/rowheight/row[@r1>=" & CStr(bIdx + num) & "]")
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "down", False, False, False)
                End If
                If insertAt = "c" Then
                    ' Column-width entries mirror the row-height passes, keyed on c1/c2.
                    tmpNodelist = tNodeBook.SelectNodes("att/cols/colwidth/col[@c1<=" & CStr(bIdx) & " and @c2>=" & CStr(bIdx) & "]")
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "up", False, False, False)

                    tmpNodelist = tNodeBook.SelectNodes("att/cols/colwidth/col[@c1>" & CStr(bIdx) & " and @" & insertAt & "1<" & CStr(bIdx + num) & "]")
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "middle", False, False, False)

                    tmpNodelist = tNodeBook.SelectNodes("att/cols/colwidth/col[@c1>=" & CStr(bIdx + num) & "]")
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "down", False, False, False)
                End If
                '	tpCSRoot	cs	"c[@x1<=	"	up	_
                '	tpCSRoot	""	"c[@x1>	x1<	middle	_
                '	tpCSRoot	""	"c[@x1>=	"	down	_

                Dim tSheetCSSrootNode As XmlElement = CType(tpRoot.SelectSingleNode("WebContent/cs/cssh[@i=" & tsId & "]"), XmlElement)

                ' Style entries with no x2 cover one row or column. Those inside [bIdx, bIdx+num)
                ' are removed here, before the band passes, because the covering test below needs
                ' x2 and would not select them.
                tmpNodelist = tSheetCSSrootNode.SelectNodes("c[@" & insertAt + "1>=" & CStr(bIdx) & " and @" & insertAt & "1<" & CStr(bIdx + num) & " and not(@" & insertAt & "2)]")
                If tmpNodelist.Count > 0 Then
                    For Each tNode_tmp In tmpNodelist
                        tSheetCSSrootNode.RemoveChild(tNode_tmp)
                        '删除的操作在procNode中未处理，因为此节点无属性@x2,所以在处理时不容易被选中并处理
                    Next
                End If


                ' Style ranges covering bIdx form the "up" band.
                tmpNodelist = tSheetCSSrootNode.SelectNodes("c[@" & insertAt + "1<=" & CStr(bIdx) & " and @" & insertAt & "2>=" & CStr(bIdx) & "]")
                If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "up", True, False, False)

                ' In this style pass, the middle band also requires x2>=bIdx+num, so only ranges
                ' that start inside the block and extend past it are passed.
                tmpNodelist = tSheetCSSrootNode.SelectNodes("c[@" & insertAt & "1>" & CStr(bIdx) & "and @" & insertAt & "1<" & CStr(bIdx + num) & " and @" & insertAt & "2>=" & CStr(bIdx + num) & "]")
                If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "middle", True, False, False)

                tmpNodelist = tSheetCSSrootNode.SelectNodes("c[@" & insertAt & "1>=" & CStr(bIdx + num) & "]")
                ' Style ranges starting after the deleted block form the "down" band.
                If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "down", True, False, False)

                ' printProp is parsed into a new document with XmlResolver cleared, so external
                ' entities are not resolved. The reserialized root is written back through ByRef
                ' even when no matching Sheet exists.
                If Not IsNothing(printProp) AndAlso printProp.Length > 0 Then
                    Dim tXmlDoc As New XmlDocument
                    tXmlDoc.XmlResolver = Nothing
                    tXmlDoc.LoadXml(printProp)
                    Dim tRoot As XmlElement = tXmlDoc.DocumentElement
                    tNodeBook = CType(tRoot.SelectSingleNode("RT/Sheet[@sh=" & tsId & "]"), XmlElement)
                    If Not IsNothing(tNodeBook) Then delRc_print(tNodeBook, insertAt, tsId, bIdx, num)
                    printProp = tRoot.OuterXml
                End If
                '		""	fs	"fm/rcs/rc[@sh=	x1<=	up	_
                '		""	""	"fm/rcs/rc[@sh=	x1>	x1<	middle	_
                '		""	""	"fm/rcs/rc[@sh=	x1>=	down	_
                '		""	""	"fm/rcs/rc/pc[@sh=	x1<=	up	_
                '		""	""	"fm/rcs/rc/pc[@sh=	x1>	x1<	middle	_
                '		""	""	"fm/rcs/rc/pc[@sh=	x1>=	down	_
                Dim tFRRoot As XmlElement = CType(tpRoot.SelectSingleNode("WebContent/fs"), XmlElement)
                ' fs is optional. Its rc ranges and their nested pc entries each go through the
                ' three bands, and the last flag is True only for the pc passes.
                If Not IsNothing(tFRRoot) Then
                    tmpNodelist = tFRRoot.SelectNodes("fm/rcs/rc[@sh=" & tsId & " and @" & insertAt & "1<=" & CStr(bIdx) & " and @" & insertAt & "2>=" & CStr(bIdx) & "]")
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "up", True, True, False)

                    tmpNodelist = tFRRoot.SelectNodes("fm/rcs/rc[@sh=" & tsId & " and @" & insertAt & "1>" & CStr(bIdx) & " and @" & insertAt & "1<" & CStr(bIdx + num) & "]")
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "middle", True, True, False)

                    tmpNodelist = tFRRoot.SelectNodes("fm/rcs/rc[@sh=" & tsId & " and @" & insertAt & "1>=" & CStr(bIdx + num) & "]")
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "down", True, True, False)

                    tmpNodelist = tFRRoot.SelectNodes("fm/rcs/rc/pc[@sh=" & tsId & " and @" & insertAt & "1<=" & CStr(bIdx) & " and @" & insertAt & "2>=" & CStr(bIdx) & "]")
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "up", True, True, True)

                    tmpNodelist = tFRRoot.SelectNodes("fm/rcs/rc/pc[@sh=" & tsId & " and @" & insertAt & "1>" & CStr(bIdx) & " and @" & insertAt & "1<" & CStr(bIdx + num) & "]")
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "middle", True, True, True)

                    tmpNodelist = tFRRoot.SelectNodes("fm/rcs/rc/pc[@sh=" & tsId & " and @" & insertAt & "1>=" & CStr(bIdx + num) & "]")
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "down", True, True, True)

                End If
                '		"WebContent"	fcs	"fcs/rng[@sh=	x1<="	up	True	_
                '		"WebContent"	""	"fcs/rng[@sh=	x1>	x1<	middle	True	_
                '		"WebContent"	""	"fcs/rng[@sh=	x1>=	down	True	_
                '		"WebContent"	""	"fcs/fc/fm/pc[@sh=	x1<=	up	True	True	_
                '		"WebContent"	""	"fcs/fc/fm/pc[@sh=	x1>	x1<	middle	True	True	_
                '		"WebContent"	""	"fcs/fc/fm/pc[@sh=	x1>=	down	True	True	_
                Dim tFCSallRoot As Object
                ' fcsall is held as Object and bound late under Option Strict Off, so each
                ' SelectNodes result is cast to XmlNodeList.
                tFCSallRoot = tpRoot.SelectSingleNode("WebContent/fcsall")
                If Not tFCSallRoot Is Nothing Then

                    tmpNodelist = CType(tFCSallRoot.SelectNodes("fcs/rng[@sh=" & tsId & " and @" & insertAt & "1<=" & CStr(bIdx) & " and @" & insertAt & "2>=" & CStr(bIdx) & "]"), XmlNodeList)
                    ' rng ranges under fcs use the same three bands as the fs rc entries, with the
                    ' last flag False.
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "up", True, True, False)

                    tmpNodelist = CType(tFCSallRoot.SelectNodes("fcs/rng[@sh=" & tsId & " and @" & insertAt & "1>" & CStr(bIdx) & " and @" & insertAt & "1<" & CStr(bIdx + num) & "]"), XmlNodeList)
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "middle", True, True, False)

                    tmpNodelist = CType(tFCSallRoot.SelectNodes("fcs/rng[@sh=" & tsId & " and @" & insertAt & "1>=" & CStr(bIdx + num) & "]"), XmlNodeList)
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "down", True, True, False)

                    tmpNodelist = CType(tFCSallRoot.SelectNodes("fcs/fc/fm/pc[@sh=" & tsId & " and @" & insertAt & "1<=" & CStr(bIdx) & " and @" & insertAt & "2>=" & CStr(bIdx) & "]"), XmlNodeList)
                    ' pc entries under fcs/fc/fm are the nested case, so the last flag is True
                    ' here.
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "up", True, True, True)

                    tmpNodelist = CType(tFCSallRoot.SelectNodes("fcs/fc/fm/pc[@sh=" & tsId & " and @" & insertAt & "1>" & CStr(bIdx) & " and @" & insertAt & "1<" & CStr(bIdx + num) & "]"), XmlNodeList)
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "middle", True, True, True)

                    tmpNodelist = CType(tFCSallRoot.SelectNodes("fcs/fc/fm/pc[@sh=" & tsId & " and @" & insertAt & "1>=" & CStr(bIdx + num) & "]"), XmlNodeList)
                    If tmpNodelist.Count > 0 Then delRc_procNode(tmpNodelist, insertAt, bIdx, num, "down", True, True, True)

                End If

            End If

        End If

        ' DelRow receives the clamped baseRc and delNum, not bIdx and num. It runs on every path,
        ' including the two-wide case and the case where num is not positive.
        DelRow(rcRoot, tNode, insertAt, baseRc, delNum)


    End Sub

#End Region
#End Region

End Class
