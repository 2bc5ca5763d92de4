' Builds the HTML view of a workbook held as XML: it writes a per-book stylesheet, then rebuilds
' the sheet tab strip and the per-sheet grids, and applies cell formats to them. createCssFile
' turns the "xl" style nodes into CSS classes and uses createCssFile_borders for border rules.
' Concurrent requests coordinate through an application-wide Hashtable stored under
' "WritingCssFiles". createWindow builds the scroll buttons, the tabs and a panel for every sheet
' before case_procTable formats cells, because case_procTable looks up the "Panel"/"Grid" controls
' by sheet index. The hidden fields txtCurSheet and txtCurBtn carry the selected sheet across
' postbacks.
Option Strict Off
Option Explicit On 

Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Security.Cryptography
Imports System.Drawing

Partial Public Class Main1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set by createCssFile: the name comes from the book's att/standard node, and the size is
    ''' always the fixed string "10".
    ''' </summary>
    Dim msFontName As String
    Dim msFontSize As String

    ''' <summary>
    ''' Book root. Its "sh" children carry a 1-based "i" attribute and an optional "hide" flag, and
    ''' its first child's att/standard node gives the default font.
    ''' </summary>
    Dim moBkRoot As XmlElement

    ''' <summary>
    ''' Emptied at the start of every createWindow call.
    ''' </summary>
    Dim mArrHeader As ArrayList

    ''' <summary>
    ''' Cleared at the start of each case_procTable run and passed to every procTable_setTdAttribute
    ''' call in that run, so entries persist only within one rebuild.
    ''' </summary>
    Dim oClientCacheHash As Hashtable

    ''' <summary>
    ''' Holds the grid index of the selected sheet. The sheet is the first visible one when the
    ''' field arrives empty.
    ''' </summary>
    Protected WithEvents txtCurSheet As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Holds the selected tab's position among visible tabs only. createWindow_newSheetsBtn parses
    ''' it with CInt, so it must be numeric by then.
    ''' </summary>
    Protected WithEvents txtCurBtn As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents trSheetsPos As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trSheets As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents PanelTotal As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Receives the bare stylesheet file name rather than the mapped path.
    ''' </summary>
    Protected WithEvents hidCssFile1 As System.Web.UI.HtmlControls.HtmlInputHidden
	
    '----------------------------------------------------------------------------------------------------

    Private Function createCssFile() As Boolean
        ' Called with the physical tmpStyles folder on every invocation, before the existence
        ' check below.
        deleteOldCssFile_(Server.MapPath("../tmpStyles"))
        Dim sFileName As String = thisBook.fn & ".css"
        ' Set even when the file already exists, so the page always names the stylesheet.
        hidCssFile1.Value = sFileName
        sFileName = Server.MapPath("../tmpStyles/" & sFileName)

        ' An existing file is reused without touching the lock table. Only the early exits return
        ' True; a completed write falls through with the Boolean default, False.
        If File.Exists(sFileName) Then
            Return True
        End If

        ' The first request to find no entry for this path claims it by adding the path with a
        ' timestamp. Later requests sleep one second per poll until the entry disappears. bLoop
        ' marks a waiter, which never adds the key and never writes. The Hashtable must already
        ' exist in Application state.
        Dim bLoop As Boolean = False
        While True
            Application.Lock()
            ' The check and the add happen under one Application.Lock, so two requests cannot both
            ' claim the same file.
            If Not CType(Application("WritingCssFiles"), Hashtable).ContainsKey(sFileName) Then
                If Not bLoop Then
                    CType(Application("WritingCssFiles"), Hashtable).Add(sFileName, Now)
                End If
                Application.UnLock()
                Exit While
            Else
                Application.UnLock()
                ' Sleeping after UnLock lets the writing request take the lock and remove its
                ' entry.
                Thread.Sleep(1000)
                bLoop = True
            End If
        End While

        ' A waiter returns True without re-checking the file, whether the writer succeeded or
        ' deleted its output.
        If bLoop Then
            '//等待了相当的时间，文件依然处于写保护，则不管啦
            Return True
        End If

        Dim oFileWriter As StreamWriter
        Try
            oFileWriter = File.CreateText(sFileName)
        Catch
            Application.Lock()
            CType(Application("WritingCssFiles"), Hashtable).Remove(sFileName)
            Application.UnLock()
            Throw
        End Try
        Dim bFailed As Boolean = False
        Try
            ' The default font comes from the first child of the book root. A missing att or
            ' standard node throws here, and the catch below handles it.
            Dim mainNode As XmlElement = moBkRoot.FirstChild.SelectSingleNode("att").SelectSingleNode("standard")
            msFontName = mainNode.GetAttribute("fontname")
            msFontSize = "10"
            ' Base rules are written before the moCssNode check, so even a book without style
            ' nodes gets a body font.
            oFileWriter.WriteLine("* {font-size:9pt;}")
            oFileWriter.WriteLine("body {")
            oFileWriter.WriteLine("margin: 0px;")
            oFileWriter.WriteLine("	padding: 0px;")
            oFileWriter.WriteLine("FONT-SIZE: " & msFontSize & "pt;")
            oFileWriter.WriteLine("font-family :" & msFontName & ";}")

            Dim bg As String = ""
            Dim bd As String = ""
            Dim fi As String = ""
            Dim fn As String = ""

            ' Exit Try still runs Finally. The file keeps only the base rules and is not deleted,
            ' because bFailed stays False.
            If moCssNode Is Nothing Then Exit Try

            Dim fontsNode As XmlElement = moCssNode.SelectSingleNode("fonts")
            Dim bordersNode As XmlElement = moCssNode.SelectSingleNode("borders")

            ' Each "xl" child becomes one class selector named by its id attribute, and children
            ' with other names are ignored. Every property is written only when its source
            ' attribute has a value.
            For Each oRNode As XmlElement In moCssNode.ChildNodes
                '--***2004.3.19写入打印文件的CSS时，一定要在有值的地方写，无值的地方一定不能写。其机理不清楚。
                If oRNode.Name = "xl" Then

                    oFileWriter.WriteLine("." & oRNode.GetAttribute("id") & " {")

                    '--颜色
                    bg = oRNode.GetAttribute("color")
                    ' The background colour is also the fallback border colour below.
                    If bg <> "" Then oFileWriter.WriteLine("background-color:" & bg & "!important;")

                    '--边框
                    bd = oRNode.GetAttribute("border")
                    ' A non-blank border attribute is delegated to the border helper. With no
                    ' border but a background, the top and left edges are drawn 0.5pt in the
                    ' background colour.
                    If bd.Trim <> "" Then
                        createCssFile_borders(oFileWriter, bd, bordersNode, bg)
                    ElseIf bg <> "" Then
                        oFileWriter.WriteLine("border-top:.5pt solid " & bg & "!important;")
                        oFileWriter.WriteLine("border-left:.5pt solid " & bg & "!important;")
                    End If

                    '--字体
                    fi = oRNode.GetAttribute("fontid")
                    ' The font is found by id under the fonts node. No match writes no font rules,
                    ' while a missing fonts node makes this call throw.
                    Dim fontNode As XmlElement = fontsNode.SelectSingleNode("font[@id='" & fi & "']")
                    If Not fontNode Is Nothing Then
                        fn = fontNode.GetAttribute("name")
                        If fn <> "" Then oFileWriter.WriteLine("font-family:" & fn & "!important;")

                        Dim fs As String = fontNode.GetAttribute("size")
                        If fs <> "" Then oFileWriter.WriteLine("font-size:" & fs & "!important;")

                        Dim fc As String = fontNode.GetAttribute("color")
                        If fc <> "" Then oFileWriter.WriteLine("color:" & fc & "!important;")

                        ' Substring tests, so "bold italic" emits both the weight and the style
                        ' rules.
                        Dim style As String = fontNode.GetAttribute("style")
                        If style <> "" Then
                            If style.IndexOf("bold") >= 0 Then
                                oFileWriter.WriteLine("font-weight:bold!important;")
                            End If
                            If style.IndexOf("italic") >= 0 Then
                                oFileWriter.WriteLine("font-style:italic!important;")
                            End If
                            If style.IndexOf("underline") >= 0 Then
                                oFileWriter.WriteLine("text-decoration:underline!important;")
                            End If
                        End If
                    End If
                    '--对齐
                    Dim sAlign As String
                    ' The align value has the form "horizontal,vertical,wrap". An absent attribute
                    ' becomes ",," so that all three indexes exist. A present attribute needs two
                    ' commas as well; otherwise towhichAlign(1) or towhichAlign(2) throws and the
                    ' file is deleted.
                    If Not oRNode.Attributes.GetNamedItem("align") Is Nothing Then
                        sAlign = oRNode.GetAttribute("align")
                    Else
                        sAlign = ",,"
                    End If

                    ' For example, "center,bottom,1" gives text-align:center,
                    ' vertical-align:text-bottom and vertical-ideographic layout.
                    Dim towhichAlign() As String = sAlign.Split(",")
                    sAlign = towhichAlign(0)
                    Dim VAlign As String = towhichAlign(1)
                    Dim WordWrap As String = towhichAlign(2)
                    If sAlign <> "" Then oFileWriter.WriteLine("text-align:" & sAlign & "!important;")
                    ' Maps spreadsheet-style vertical names onto CSS: bottom becomes text-bottom
                    ' and center becomes middle. Other values pass through unchanged.
                    If VAlign = "bottom" Then VAlign = "text-bottom"
                    If VAlign = "center" Then VAlign = "middle"
                    If VAlign <> "" Then oFileWriter.WriteLine("vertical-align:" & VAlign & "!important;")

                    If WordWrap = "1" Then
                        oFileWriter.WriteLine("layout-flow : vertical-ideographic!important;") 'writing-mode: tb-rl
                    End If

                    ' Only the presence of "aw" matters; its value is never read.
                    If Not oRNode.Attributes.GetNamedItem("aw") Is Nothing Then
                        oFileWriter.WriteLine("overflow : auto;")
                        oFileWriter.WriteLine("word-wrap : break-word;")
                    End If

                    oFileWriter.WriteLine("}")
                End If
            Next
        Catch ex As Exception
            ' The exception is not rethrown, so the caller sees a normal return.
            bFailed = True
        Finally
            ' Any exception is swallowed above. A file left incomplete by it is deleted, and
            ' the marker is always removed so waiting requests stop polling.
            oFileWriter.Flush()
            oFileWriter.Close()
            If bFailed Then File.Delete(sFileName)

            Application.Lock()
            CType(Application("WritingCssFiles"), Hashtable).Remove(sFileName)
            Application.UnLock()

        End Try

    End Function

    ''' <summary>
    ''' border holds space-separated border ids in the order top, bottom, left, right, with "0"
    ''' meaning none. For example, "3 0 3 0" with a background #FFF writes border-top and
    ''' border-left from border id 3 and nothing for the other two edges. More than four ids would
    ''' index past boNodes.
    ''' </summary>
    Private Sub createCssFile_borders(ByRef sw As StreamWriter, ByVal border As String, ByVal oBordersNode As XmlElement, ByVal bgColor As String)
        Dim borders() = border.Split(" ")
        Dim boNodes() = New String() {"border-top", "border-bottom", "border-left", "border-right"}
        Dim i As Integer
        For i = 0 To UBound(borders)
            Dim oBNode As XmlElement
            Dim color, weight, style As String
            If borders(i) <> "0" Then
                ' The id must exist under the borders node, since oBNode is dereferenced without a
                ' check.
                oBNode = oBordersNode.SelectSingleNode("border[@id='" & borders(i) & "']")
                ' A border without a colour attribute defaults to black.
                If oBNode.Attributes.GetNamedItem("color") Is Nothing Then
                    color = "black"
                Else
                    color = oBNode.GetAttribute("color")
                End If
                weight = oBNode.GetAttribute("weight")
                ' The weight must be numeric for CDbl. It is compared with Excel's XlBorderWeight:
                ' thin gives .5pt, medium 1.5pt and thick 2pt, and any other value, hairline
                ' included, gives .5pt.
                If CDbl(weight) = Excel.XlBorderWeight.xlThin Then
                    weight = ".5pt"
                ElseIf CDbl(weight) = Excel.XlBorderWeight.xlMedium Then
                    weight = "1.5pt"
                ElseIf CDbl(weight) = Excel.XlBorderWeight.xlThick Then
                    weight = "2pt"
                Else
                    weight = ".5pt"
                End If
                style = oBNode.GetAttribute("style")
                ' Excel line-style codes map to the nearest CSS style, and unknown codes fall back
                ' to solid.
                Select Case style
                    Case "1"  '实线
                        style = "solid"
                    Case "-4115", "4", "5", "13"  '虚点、点划线、虚线
                        style = "dashed"
                    Case "-4119"  '双实线
                        style = "double"
                    Case "-4118" '点
                        style = "dotted"
                    Case Else
                        style = "solid"
                End Select
                sw.WriteLine(boNodes(i) & ": " & weight & " " & style & " " & color & "!important;")
            Else
                ' Only top (i=0) and left (i=2) get the background-colour fallback, matching the
                ' no-border case in createCssFile.
                If bgColor <> "" AndAlso (i = 0 Or i = 2) Then
                    sw.WriteLine(boNodes(i) & ": .5pt solid " & bgColor & "!important;")
                End If
            End If
        Next i
    End Sub

    '********************************以下是创建打印向导需要的函数*****************************************************
    Sub createWindow(Optional ByVal atPageLoad As Boolean = False)
        '输入：树根
        '输出：连结表包括：SHEET表，SHEET按钮表
        '    ：SHEET的Panel第一个为空
        '    ：SHEET的Panel第一个为HTML元素

        If moTpRoot Is Nothing Then Exit Sub

        ' Both containers are emptied so that repeated calls rebuild the tabs and panels instead
        ' of appending to them.
        PanelTotal.Controls.Clear()
        trSheets.Controls.Clear()
        Dim oSNode As XmlElement   'SHEET节点

        Dim fontColor As String = ""
        mArrHeader.Clear()

        Dim i, j As Integer
        Try
            ' The index of the last visible tab. For example, five sheets with one hidden gives 3,
            ' which is passed as maxNo.
            Dim cShNos As Integer = moBkRoot.SelectNodes("sh[not(@hide) or @hide=0]").Count - 1
            createWindow_newSheetsPosBtn(trSheetsPos, cShNos)
            Dim no As Integer = -1
            ' Sheets are fetched by i = j+1, so the "i" attributes must run 1..N over the root's
            ' children. A gap leaves oSNode as Nothing and the next line throws.
            For j = 0 To moBkRoot.ChildNodes.Count - 1
                i = j
                '--由moTpRoot改为moBkRoot后，因为moBkRoot的结构与工作簿结构一致。
                oSNode = moBkRoot.SelectSingleNode("sh[@i=" & j + 1 & "]")
                '--如果没有隐藏
                If oSNode.Attributes.GetNamedItem("hide") Is Nothing OrElse CDbl(oSNode.GetAttribute("hide")) = 0 Then
                    ' no counts visible sheets only, while i counts all sheets. If sheet 1 is
                    ' hidden, sheet 2 has i=1 and no=0.
                    no += 1

                    ' With nothing posted back, the first visible sheet becomes current. Its tab
                    ' position is stored too, because the tab builder reads txtCurBtn.
                    If txtCurSheet.Value = "" Then
                        txtCurSheet.Value = i
                        txtCurBtn.Value = no
                    End If
                    createWindow_newSheetsBtn(oSNode, CType(Application("waBgColor"), String), trSheets, i, no, cShNos)
                End If
                ' A panel is built for hidden sheets as well, so panel indexes match i and the
                ' "sh" attribute minus one in case_procTable.
                createWindow_newSheet(oSNode, i, no)
            Next 'oSNode
            ' Formatting runs only after every sheet's grid exists. atPageLoad is passed only to
            ' case_procCell.
            case_procTable()
            case_newArrV()
            case_procCell(atPageLoad)
        Catch ex As XmlException
            errWindow.errDebug(Me, CStr(ex.LineNumber), ex.Message, True)
            Exit Sub
        End Try
    End Sub
    '建立工作表滚动条
    Private Sub createWindow_newSheetsPosBtn(ByRef tr As HtmlTableRow, ByVal maxNo As Integer)
        ' Rebuilds four scroll cells: begin, left, right and end. Only left and right pass maxNo
        ' to clkSheetPos. The row is then positioned absolutely at the top-left.
        tr.Cells.Clear()
        Dim oTd As HtmlTableCell = New HtmlTableCell
        With oTd
            .InnerHtml = "<img src='../images/sheet_left_begin.gif' style='width:15px; height:15px' border='0' onmouseover=javascript:this.src='../images/sheet_left_begin_blue.gif' onmouseout=javascript:this.src='../images/sheet_left_begin.gif' >"
            .Attributes.Add("style", "border-bottom: 1px solid black;cursor:hand;")
            .Attributes.Add("language", "JScript")
            .Attributes.Add("onclick", "jscript:clkSheetPos('begin');")
        End With
        tr.Cells.Add(oTd)

        oTd = New HtmlTableCell
        With oTd
            .InnerHtml = "<img src='../images/sheet_left.gif' style='width:15px; height:15px' border='0' onmouseover=javascript:this.src='../images/sheet_left_blue.gif' onmouseout=javascript:this.src='../images/sheet_left.gif' >"
            .Attributes.Add("style", "border-bottom: 1px solid black;cursor:hand;")
            .Attributes.Add("language", "JScript")
            .Attributes.Add("onclick", "jscript:clkSheetPos('left'," & maxNo & ");")
        End With
        tr.Cells.Add(oTd)

        oTd = New HtmlTableCell
        With oTd
            .InnerHtml = "<img src='../images/sheet_right.gif' style='width:15px; height:15px' border='0' onmouseover=javascript:this.src='../images/sheet_right_blue.gif' onmouseout=javascript:this.src='../images/sheet_right.gif' >"
            .Attributes.Add("style", "border-bottom: 1px solid black;cursor:hand;")
            .Attributes.Add("language", "JScript")
            .Attributes.Add("onclick", "jscript:clkSheetPos('right'," & maxNo & ");")
        End With
        tr.Cells.Add(oTd)

        oTd = New HtmlTableCell
        With oTd
            .InnerHtml = "<img src='../images/sheet_right_end.gif' style='width:15px; height:15px' border='0' onmouseover=javascript:this.src='../images/sheet_right_end_blue.gif' onmouseout=javascript:this.src='../images/sheet_right_end.gif' >"
            .Attributes.Add("style", "border-bottom: 1px solid black;cursor:hand;")
            .Attributes.Add("language", "JScript")
            .Attributes.Add("onclick", "jscript:clkSheetPos('end');")
        End With
        tr.Cells.Add(oTd)
        tr.Attributes.Add("style", " position:absolute;left:0px;top:0px;z-index:1;")
    End Sub
    '建立工作表Btn
    Private Sub createWindow_newSheetsBtn(ByVal SNode As XmlElement, ByVal fontColor As String, ByRef tr As HtmlTableRow, ByVal gridNo As Integer, ByVal no As Integer, ByVal maxNo As Integer)
        '//no为在菜单中的序号；gridNo为panelTotal中所有控件中的序号，因序号中含有不显示的部分，所以gridNo !=no
        Dim sName As String = SNode.Attributes("n").Value.Trim
        Dim oTd As HtmlTableCell
        Dim oCurBtn As Integer = CInt(txtCurBtn.Value)

        ' The leading edge image is added once, before the first visible tab. It is image 1 when
        ' that tab is current and image 5 otherwise.
        If tr.Controls.Count = 0 Then
            oTd = New HtmlTableCell
            oTd.Width = "8px"
            If no = oCurBtn Then
                oTd.InnerHtml = "<img src='../images/1.gif' border='0'>"
                oTd.Attributes.Add("style", "border-top: 1px solid white;")
            Else
                oTd.InnerHtml = "<img src='../images/5.gif' border='0'>"
                oTd.Attributes.Add("style", "border-top: 1px solid black;")
            End If
            tr.Cells.Add(oTd)
        End If

        oTd = New HtmlTableCell
        With oTd
            .Align = "Center"
            .NoWrap = True
            ' A "_workflow" sheet still occupies a cell and its separator, but the cell is hidden
            ' and gets no click handler.
            If sName.ToLower <> "_workflow" Then
                .InnerText = SNode.Attributes("n").Value.Trim
                ' Width is 15px per character, so "Sheet1" gets 90px.
                .Width = (.InnerText.Trim.Length * 15) & "px"

                .Attributes.Add("language", "JScript")
                ' The click passes gridNo, the panel index, rather than the tab position.
                .Attributes.Add("onclick", "jscript:clkSheet(" & gridNo & "," & maxNo & ");")

                If no = oCurBtn Then
                    .BgColor = "white"
                    .Attributes.Add("style", "cursor:hand;border-top: 1px solid white;border-bottom: 1px solid black;")
                Else
                    .BgColor = "#D4D0C8"
                    .Attributes.Add("style", "cursor:hand;border-top: 1px solid black;border-bottom: 1px solid black;")
                End If
            Else
                .Style.Add("display", "none")
            End If
        End With
        tr.Cells.Add(oTd)

        oTd = New HtmlTableCell
        oTd.Width = "8px"

        ' The separator depends on the tab's position and the current tab: 2 after the current
        ' tab, 6 just before it, and 3 elsewhere. After the last tab it is 7 if that tab is
        ' current and 4 otherwise. For example, with three tabs and tab 1 current, the separators
        ' are 6, 2, 4.
        If no <> maxNo Then
            If no = oCurBtn Then
                '//如果被选中
                oTd.InnerHtml = "<img src='../images/2.gif' border='0'>"
                oTd.Attributes.Add("style", "border-top: 1px solid white;")
            ElseIf no + 1 = oCurBtn Then
                oTd.InnerHtml = "<img src='../images/6.gif' border='0'>"
                oTd.Attributes.Add("style", "border-top: 1px solid black;")
            Else
                oTd.InnerHtml = "<img src='../images/3.gif' border='0'>"
                oTd.Attributes.Add("style", "border-top: 1px solid black;")
            End If
        Else
            If no = oCurBtn Then
                '//如果被选中
                oTd.InnerHtml = "<img src='../images/7.gif' border='0'>"
                oTd.Attributes.Add("style", "border-top: 1px solid white;")
            Else
                oTd.InnerHtml = "<img src='../images/4.gif' border='0'>"
                oTd.Attributes.Add("style", "border-top: 1px solid black;")
            End If
        End If

        tr.Cells.Add(oTd)

        ' A filler cell with class lastCell closes the strip after the last visible tab.
        If no = maxNo Then
            oTd = New HtmlTableCell
            oTd.InnerHtml = cstEmpty
            oTd.BgColor = "#D4D0C8"
            oTd.Attributes.Add("class", "lastCell")
            oTd.NoWrap = True
            tr.Cells.Add(oTd)
        End If
    End Sub
    '处理单元格
    Private Sub case_procTable()
        Dim c1 As Long, c2 As Long, r1 As Long, r2 As Long
        Dim hm As Integer
        Dim i, j, k As Integer
        Dim tNode As XmlElement
        Dim tNodes As XmlNodeList
        Dim sNode As XmlElement
        Dim ev, eh As String
        Dim evh As String = ""

        oClientCacheHash.Clear()
        ' Every "t" element is handled. Its "sh" attribute is 1-based, and "s" selects the scope:
        ' 0 cell, 1 rows, 2 columns, 3 block.
        tNodes = moTsNode.GetElementsByTagName("t")
        For Each tNode In tNodes
            Dim gridNo As Integer = CDbl(tNode.GetAttribute("sh")) - 1
            Dim oSType As Integer = CInt(tNode.GetAttribute("s"))
            ev = tNode.GetAttribute("ev")
            eh = tNode.GetAttribute("eh")
            ' This ev/eh pair is passed for row and column scopes, while single cells always
            ' receive "00".
            evh = ev & eh
            Dim gr As HtmlGenericControl
            ' The grid is reached through the controls named "Panel" and "Grid" plus the
            ' zero-based sheet index.
            If Not PanelTotal.FindControl("Panel" & gridNo.ToString) Is Nothing Then
                gr = CType(PanelTotal.FindControl("Panel" & gridNo.ToString).FindControl("Grid" & gridNo.ToString), HtmlGenericControl)
            End If
            
            ' r1, c1, r2 and c2 are used directly as zero-based indexes into the grid's rows and
            ' then their cells. hm matters only for block scope.
            For Each cellNode As XmlElement In tNode.ChildNodes
                r1 = CLng(cellNode.GetAttribute("r1"))
                c1 = CLng(cellNode.GetAttribute("c1"))
                r2 = CLng(cellNode.GetAttribute("r2"))
                c2 = CLng(cellNode.GetAttribute("c2"))
                hm = CInt(cellNode.GetAttribute("hm"))
                Select Case oSType
                    Case 0  '单元格
                        ' Only the top-left cell is formatted. The range is merged when it spans
                        ' more than one row or column.
                        Dim td As HtmlGenericControl = CType(gr.Controls(CInt(r1)).Controls(CInt(c1)), HtmlGenericControl)
                        procTable_setTdAttribute(td, cellNode, oClientCacheHash, "00")
                        If (r2 > r1 Or c2 > c1) Then
                            setMergeCell(gridNo, "", gr, r1, c1, r2, c2)
                        End If
                    Case 1  '行
                        Dim tr As HtmlGenericControl
                        Dim td As HtmlGenericControl
                        ' Formats the first cell of each row and merges each row across c1..c2.
                        ' For example, r1=2, r2=3, c1=1, c2=4 formats cells (2,1) and (3,1), each
                        ' merged across columns 1 to 4.
                        For i = r1 To r2
                            tr = CType(gr.Controls(i), HtmlGenericControl)
                            td = CType(tr.Controls(c1), HtmlGenericControl)
                            procTable_setTdAttribute(td, cellNode, oClientCacheHash, evh)
                            If (c2 > c1) Then
                                setMergeCell(gridNo, "", gr, i, c1, i, c2)
                            End If
                        Next
                    Case 2  '列
                        Dim td As HtmlGenericControl
                        ' Formats the top cell of each column and merges each column down to r2.
                        For j = c1 To c2
                            td = CType(gr.Controls(r1).Controls(j), HtmlGenericControl)
                            procTable_setTdAttribute(td, cellNode, oClientCacheHash, evh)
                            If (r2 > r1) Then
                                setMergeCell(gridNo, "", gr, r1, j, r2, j)
                            End If
                        Next
                    Case 3  '表格
                        Dim tr As HtmlGenericControl
                        Dim td As HtmlGenericControl
                        ' hm 0 formats every cell in the rectangle without merging, while 1 and 2
                        ' repeat the row and column forms with an adjusted key.
                        Select Case hm
                            Case 0  '表格
                                ' Reassigned here because an earlier hm 1 or 2 child of the same
                                ' "t" node leaves evh altered.
                                evh = ev & eh
                                For i = r1 To r2
                                    tr = CType(gr.Controls(i), HtmlGenericControl)
                                    For j = c1 To c2
                                        td = CType(tr.Controls(j), HtmlGenericControl)
                                        procTable_setTdAttribute(td, cellNode, oClientCacheHash, evh)
                                    Next
                                Next
                            Case 1  '行
                                ' Row-wise blocks keep ev and use "0" in place of eh. The column
                                ' case below does the reverse.
                                evh = ev & "0"
                                For i = r1 To r2
                                    tr = CType(gr.Controls(i), HtmlGenericControl)
                                    td = CType(tr.Controls(c1), HtmlGenericControl)
                                    procTable_setTdAttribute(td, cellNode, oClientCacheHash, evh)
                                    If (c2 > c1) Then
                                        setMergeCell(gridNo, "", gr, i, c1, i, c2)
                                    End If
                                Next
                            Case 2  '列
                                evh = "0" & eh
                                For j = c1 To c2
                                    td = CType(gr.Controls(r1).Controls(j), HtmlGenericControl)
                                    procTable_setTdAttribute(td, cellNode, oClientCacheHash, evh)
                                    If (r2 > r1) Then
                                        setMergeCell(gridNo, "", gr, r1, j, r2, j)
                                    End If
                                Next
                        End Select
                End Select
            Next
        Next
    End Sub

End Class
