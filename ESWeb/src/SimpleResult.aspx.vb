' Builds spreadsheet-style HTML tables on the server for a result page, then sizes, merges and
' fills their cells from XML sheet descriptions. createWindow_createTable puts a table inside a
' new panel: the table's first child is a thead of lettered column headers, and each later child
' is a tr that starts with a row-number th. It then calls createWindow_setRowsHeight, which
' applies row heights, column widths and hidden ranges read from the sheet's att element.
' createWindow_createRuler must run after the table exists in the same panel, because it finds
' "Grid"+no and copies its header styles into separate top and left ruler tables. setMergeCell
' turns a rectangle of cells into one spanning cell and can write a value into mArrV. eValGrid
' matches the "t" entries under moRcRoot against moTsNode and passes each value to eval_CrossTable
' or evalCell on the grid of its sheet.
Imports System.Xml
Imports ESFormulation
Imports Microsoft.Web.UI.WebControls
Imports System.Web.UI.WebControls
Imports ESBASE

Partial Public Class Main1
    Inherits System.Web.UI.Page

#Region "常量"
    ''' <summary>
    ''' Height for the column-header row in the grid, and for the first lettered cell of the top
    ''' ruler.
    ''' </summary>
    Private Const cstHeaderHeight As String = "22px"
    ''' <summary>
    ''' Width of the row-number column in the grid and in the left ruler.
    ''' </summary>
    Private Const cstHeaderWidth As String = "38px"
    ''' <summary>
    ''' Class for a grid that shows gridlines; grids without gridlines get SimpleResultTable2 and
    ''' ruler tables get cstHeadClassName.
    ''' </summary>
    Private Const cstMainTableClassName As String = "SimpleResultTable"
    Private Const cstHeadClassName As String = "SimpleResultTableHead"
#End Region

    '生成表格部分
    Private Function createWindow_createTable(ByVal oPanel As System.Web.UI.WebControls.Panel, ByVal no As Integer, ByVal SNode As XmlElement)

        Dim oPaneM As New System.Web.UI.WebControls.Panel

        With oPaneM
            ' Ids carry the sheet number so that several sheets can share one page;
            ' createWindow_createRuler and eValGrid later find the grid by "Grid"+no.
            .ID = "PanelMain" & no.ToString
            .Attributes.Add("class", "mainPanel")
        End With

        oPanel.Controls.Add(oPaneM)

        Dim oRow As System.Web.UI.HtmlControls.HtmlGenericControl
        Dim oCell As System.Web.UI.HtmlControls.HtmlGenericControl

        Dim i As Long
        Dim j As Long

        '定义主表格
        Dim tG As System.Web.UI.HtmlControls.HtmlGenericControl

        Dim tHead As System.Web.UI.HtmlControls.HtmlGenericControl
        Dim cH As System.Xml.XmlElement

        '计算列宽
        Dim colWidth As String
        Dim rowHeight As String

        ' These defaults are used only when SNode has no children; otherwise the att/standard
        ' width and height replace them, e.g. width="60" gives "60pt".
        colWidth = "56pt"
        rowHeight = "18pt"

        Dim bGridLine As Boolean = True
        Dim bShowHead As Boolean = True

        If SNode.ChildNodes.Count > 0 Then
            ' When SNode has children it must contain att/standard, because cH is dereferenced on
            ' the next line without a check.
            cH = CType(SNode.SelectSingleNode("att").SelectSingleNode("standard"), System.Xml.XmlElement)
            '计算列宽
            colWidth = cH.GetAttribute("width") & "pt"
            rowHeight = cH.GetAttribute("height") & "pt"
        End If

        '定义主表格
        tG = New System.Web.UI.HtmlControls.HtmlGenericControl("table")
        With tG
            .EnableViewState = False
            .ID = "Grid" & no.ToString
            .Attributes.Add("CellSpacing", 0)
            .Attributes.Add("CellPadding", 0)
        End With

        '看是否设置为不显示网格线和不显示行列号
        If SNode.ChildNodes.Count > 0 Then
            ' Takes the first standard element anywhere under SNode; a value of "1" turns
            ' gridlines (and on the next line, headers) on, and any other number turns them off.
            bGridLine = (CType(SNode.GetElementsByTagName("standard").Item(0), System.Xml.XmlElement).GetAttribute("gridline") = 1)
            bShowHead = (CType(SNode.GetElementsByTagName("standard").Item(0), System.Xml.XmlElement).GetAttribute("header") = 1)
        End If

        '设置默认样式

        If bGridLine = True Then
            tG.Attributes.Add("class", cstMainTableClassName)
        Else
            tG.Attributes.Add("class", "SimpleResultTable2")
        End If

        tHead = New System.Web.UI.HtmlControls.HtmlGenericControl("thead")

        ' Index 0 builds the thead and indices 1 to mlRows build body rows, so sheet row r is
        ' tG.Controls(r) and sheet column c is the cell at index c. For example, mlRows=3 and
        ' mlCols=2 give a thead plus 3 tr elements, each holding 3 cells.
        For i = 0 To mlRows
            oRow = New System.Web.UI.HtmlControls.HtmlGenericControl("tr")
            ' For row 0 the tr made above is never attached, and the header cells go straight into
            ' tHead.
            If i = 0 Then
                tG.Controls.Add(tHead)
            Else
                tG.Controls.Add(oRow)
            End If

            For j = 0 To mlCols

                If i = 0 Then '第一行处理
                    oCell = New System.Web.UI.HtmlControls.HtmlGenericControl("th")
                    '计算列号
                    If j > 0 Then ''列名设置
                        ' The column label comes from publicCls.ColCombiner for index j; only
                        ' header cells set a width, and setRowsHeight later edits these widths.
                        oCell.InnerText = publicCls.ColCombiner(j)
                        oCell.Style.Add("width", colWidth)
                    Else
                        ' With headers turned off, the corner cell shrinks to zero size, so the
                        ' row-number column and the header row add no space.
                        If bShowHead = False Then
                            oCell.InnerText = ""
                            oCell.Style.Add("width", "0pt")
                            oCell.Style.Add("height", "0pt")
                        Else
                            oCell.Style.Add("width", cstHeaderWidth)
                            oCell.InnerText = " "
                            oCell.Style.Add("height", cstHeaderHeight)
                        End If

                    End If
                    oCell.Attributes.Add("name", "th")
                    ' Each cell records its row and column index as x and y attributes.
                    oCell.Attributes.Add("x", i)
                    oCell.Attributes.Add("y", j)
                    tHead.Controls.Add(oCell)
                ElseIf j = 0 Then

                    oCell = New System.Web.UI.HtmlControls.HtmlGenericControl("th")
                    ' The row-number cell takes the default or configured row height;
                    ' setRowsHeight may override it for listed rows.
                    oCell.InnerText = i
                    oCell.Attributes.Add("name", "th")
                    oCell.Style.Add("height", rowHeight)
                    oCell.Style.Add("width", cstHeaderWidth)

                    oCell.Attributes.Add("x", i)
                    oCell.Attributes.Add("y", j)
                    oRow.Controls.Add(oCell)
                Else

                    oCell = New System.Web.UI.HtmlControls.HtmlGenericControl("td")
                    oCell.InnerText = " "

                    oCell.Attributes.Add("x", i)
                    oCell.Attributes.Add("y", j)
                    oRow.Controls.Add(oCell)
                End If

            Next
        Next

        ' The grid is attached before setRowsHeight runs, and that method relies on the child
        ' order built above: thead at 0, then one tr per row.
        oPaneM.Controls.Add(tG)

        '设置行间距
        createWindow_setRowsHeight(SNode, tG)

    End Function

    '生成体尺寸
    Private Sub createWindow_createRuler(ByVal oPanel As System.Web.UI.WebControls.Panel, ByVal no As Integer)
        ' Requires createWindow_createTable to have run with the same panel and number;
        ' Controls(0) of the grid is its thead.
        Dim oTG As System.Web.UI.HtmlControls.HtmlGenericControl = CType(oPanel.FindControl("Grid" & no.ToString), System.Web.UI.HtmlControls.HtmlGenericControl)
        Dim oTH As System.Web.UI.HtmlControls.HtmlGenericControl = CType(oTG.Controls(0), System.Web.UI.HtmlControls.HtmlGenericControl)
        Dim oTR As System.Web.UI.HtmlControls.HtmlGenericControl
        Dim oTC As System.Web.UI.HtmlControls.HtmlGenericControl

        Dim oTC2 As System.Web.UI.HtmlControls.HtmlGenericControl

        Dim i As Long
        Dim sH As System.Web.UI.WebControls.Panel
        Dim tG As System.Web.UI.HtmlControls.HtmlGenericControl
        Dim tHEAD As System.Web.UI.HtmlControls.HtmlGenericControl
        Dim s As String = ""
        Dim y As Long

        '加入H尺子
        sH = New System.Web.UI.WebControls.Panel
        With sH
            .ID = "RulerPaneH" & no.ToString
            .Attributes.Add("class", "topPanel")
        End With
        oPanel.Controls.Add(sH)

        tG = New System.Web.UI.HtmlControls.HtmlGenericControl("table")
        sH.Controls.Add(tG)
        With tG
            .ID = "rulerTableH" & no.ToString
            .Attributes.Add("CellSpacing", 0)
            .Attributes.Add("CellPadding", 0)
            .Attributes.Add("class", cstHeadClassName)
        End With

        tHEAD = New System.Web.UI.HtmlControls.HtmlGenericControl("thead")

        tG.Controls.Add(tHEAD)

        ' One ruler cell per grid header cell. Copying each style carries over the widths set by
        ' setRowsHeight, including 0pt for hidden columns, so the ruler columns line up with the
        ' grid.
        y = oTH.Controls.Count - 1
        For i = 0 To y

            s = CType(oTH.Controls(i), System.Web.UI.HtmlControls.HtmlGenericControl).Attributes.Item("style")
            If IsNothing(s) Then s = ""

            oTC = New System.Web.UI.HtmlControls.HtmlGenericControl("th")
            If i > 0 Then
                oTC.InnerText = publicCls.ColCombiner(i)
            End If
            If s.Length > 0 Then
                oTC.Attributes.Add("style", s)
            End If
            ' The first lettered cell is forced to the header height, so the ruler row keeps a
            ' height even when the copied corner style is 0pt.
            If i = 1 Then
                oTC.Style.Remove("height")
                oTC.Style.Add("height", cstHeaderHeight)
            End If

            oTC.Attributes.Add("name", "th")
            oTC.Attributes.Add("x", 0)
            oTC.Attributes.Add("y", i)

            tHEAD.Controls.Add(oTC)
        Next

        Dim sV As System.Web.UI.WebControls.Panel
        sV = New System.Web.UI.WebControls.Panel
        With sV
            .ID = "RulerPaneV" & no.ToString
            .Attributes.Add("class", "leftPanel")
        End With

        oPanel.Controls.Add(sV)

        tG = New System.Web.UI.HtmlControls.HtmlGenericControl("table")
        sV.Controls.Add(tG)
        With tG
            .ID = "rulerTableV" & no.ToString
            .Attributes.Add("CellSpacing", 0)
            .Attributes.Add("CellPadding", 0)
            .Attributes.Add("style", oTG.Attributes.Item("style"))
            .Attributes.Add("class", cstHeadClassName)
        End With

        ' One ruler row per grid child, thead included, so ruler row i lines up with grid row i.
        y = oTG.Controls.Count - 1

        For i = 0 To y

            s = CType(oTG.Controls(i), System.Web.UI.HtmlControls.HtmlGenericControl).Attributes.Item("style")
            If IsNothing(s) Then s = ""

            oTR = New System.Web.UI.HtmlControls.HtmlGenericControl("tr")
            tG.Controls.Add(oTR)

            If s.Length > 0 Then
                oTR.Attributes.Add("style", s)
                ' The copied height and visibility stay, but any display value is dropped, so
                ' every ruler row keeps its place.
                oTR.Style.Remove("display")
            End If

            ' Reads the first cell of each grid row: the corner th for i=0, otherwise the
            ' row-number th.
            s = CType(oTG.Controls(i).Controls(0), System.Web.UI.HtmlControls.HtmlGenericControl).Attributes.Item("style")
            If IsNothing(s) Then s = ""

            oTC = New System.Web.UI.HtmlControls.HtmlGenericControl("th")
            If i > 0 Then
                oTC.InnerText = i
            End If

            If s.Length > 0 Then
                oTC.Attributes.Add("style", s)
                oTC.Style.Remove("display")
            End If
            ' Only the first numbered row gets the header width; the table's column takes its
            ' width from that cell.
            If i = 1 Then
                oTC.Style.Add("width", cstHeaderWidth)
            End If

            oTC.Attributes.Add("name", "th")
            oTC.Attributes.Add("x", i)
            oTC.Attributes.Add("y", 0)

            oTR.Controls.Add(oTC)
        Next
    End Sub

    '自适应行间距
    Private Sub createWindow_setRowsHeight(ByVal sNode As System.Xml.XmlElement, ByVal t As System.Web.UI.HtmlControls.HtmlGenericControl)
        ' Only the first rowheight element with height 0 is read; each of its children gives an
        ' inclusive r1 to r2 range of rows to hide.
        Dim rHiddens As System.Xml.XmlElement = CType(sNode.SelectSingleNode("att/rows/rowheight[@height='0']"), System.Xml.XmlElement)

        Dim rHCs As System.Xml.XmlNodeList = sNode.SelectNodes("att/rows/rowheight[@height>0]")

        Dim er As XmlElement, er1 As Long, er2 As Long
        Dim ec1 As Long, ec2 As Long
        Dim i As Long
        Dim oC As System.Web.UI.HtmlControls.HtmlGenericControl
        If Not (rHiddens Is Nothing) Then
            For Each er In rHiddens.ChildNodes

                er1 = CLng(er.GetAttribute("r1"))
                er2 = CLng(er.GetAttribute("r2"))

                ' r1 and r2 index t.Controls directly, and because thead sits at 0, sheet row
                ' numbers match. For example, r1=2 and r2=4 hide grid rows 2 to 4.
                For i = er1 To er2
                    'hidden
                    CType(t.Controls(i), System.Web.UI.HtmlControls.HtmlGenericControl).Style.Remove("visibility")
                    CType(t.Controls(i), System.Web.UI.HtmlControls.HtmlGenericControl).Style.Add("visibility", "hidden")

                    CType(t.Controls(i), System.Web.UI.HtmlControls.HtmlGenericControl).Style.Remove("height")
                    CType(t.Controls(i), System.Web.UI.HtmlControls.HtmlGenericControl).Style.Add("height", "0pt")

                    ' The row-number cell is zeroed as well, since its own height would otherwise
                    ' hold the row open.
                    CType(t.Controls(i).Controls(0), System.Web.UI.HtmlControls.HtmlGenericControl).Style.Remove("height")
                    CType(t.Controls(i).Controls(0), System.Web.UI.HtmlControls.HtmlGenericControl).Style.Add("height", "0pt")
                Next
            Next
        End If

        ' Runs after hiding, so a row listed both here and as hidden gets a positive height but
        ' stays invisible. For example, height="25" with r1=r2=5 sets row 5 and its number cell to
        ' 25pt.
        For Each rHiddens In rHCs
            For Each er In rHiddens.ChildNodes

                er1 = CLng(er.GetAttribute("r1"))
                er2 = CLng(er.GetAttribute("r2"))

                For i = er1 To er2
                    CType(t.Controls(i), System.Web.UI.HtmlControls.HtmlGenericControl).Style.Remove("height")
                    CType(t.Controls(i), System.Web.UI.HtmlControls.HtmlGenericControl).Style.Add("height", rHiddens.GetAttribute("height") & "pt")

                    CType(t.Controls(i).Controls(0), System.Web.UI.HtmlControls.HtmlGenericControl).Style.Remove("height")
                    CType(t.Controls(i).Controls(0), System.Web.UI.HtmlControls.HtmlGenericControl).Style.Add("height", rHiddens.GetAttribute("height") & "pt")
                Next
            Next
        Next

        'hidden的col
        Dim rWHIDDENs As System.Xml.XmlElement = CType(sNode.SelectSingleNode("att/cols/colwidth[@width='0']"), System.Xml.XmlElement)

        Dim rWCs As System.Xml.XmlNodeList = sNode.SelectNodes("att/cols/colwidth[@width>0]")

        Dim oT As System.Web.UI.HtmlControls.HtmlGenericControl

        Dim j As Long

        If Not (rWHIDDENs Is Nothing) Then
            For Each er In rWHIDDENs.ChildNodes
                ec1 = CLng(er.GetAttribute("c1"))
                ec2 = CLng(er.GetAttribute("c2"))

                ' A hidden column becomes invisible in every row, but its width is zeroed only in
                ' the thead (j=0), because the column width follows the header cells; index 0 is
                ' the row-number column.
                For j = 0 To t.Controls.Count - 1
                    For i = ec1 To ec2
                        oT = t.Controls(j).Controls(i)
                        If j = 0 Then
                            oT.Style.Remove("width")
                            oT.Style.Add("width", "0pt")
                        End If
                        oT.Style.Remove("visibility")
                        oT.Style.Add("visibility", "hidden")
                    Next
                Next

            Next
        End If

        For Each rWHIDDENs In rWCs
            For Each er In rWHIDDENs.ChildNodes
                ec1 = CLng(er.GetAttribute("c1"))
                ec2 = CLng(er.GetAttribute("c2"))

                For i = ec1 To ec2
                    oC = CType(t.Controls(0).Controls(i), System.Web.UI.HtmlControls.HtmlGenericControl)
                    oC.Style.Remove("width")
                    ' The width is set only on thead cells. CDbl then CStr rewrites the number,
                    ' e.g. "60" becomes "60pt".
                    oC.Style.Add("width", CStr(CDbl(rWHIDDENs.GetAttribute("width")) + 0) & "pt")
                Next
            Next
        Next

    End Sub

    '设置表格合并
    Private Sub setMergeCell(ByVal sheetNo As Integer, ByVal v As Object, ByVal t As System.Web.UI.HtmlControls.HtmlGenericControl, _
    ByVal r1 As Long, ByVal c1 As Long, ByVal r2 As Long, ByVal c2 As Long)

        Dim TR As System.Web.UI.HtmlControls.HtmlGenericControl

        Dim TD As System.Web.UI.HtmlControls.HtmlGenericControl
        Dim v1 As String

        '定位单元格
        TD = CType(t.Controls(r1).Controls(c1), System.Web.UI.HtmlControls.HtmlGenericControl)

        If TD.Controls.Count = 0 Then
            v1 = TD.InnerText '存储原始值
        End If
        '清除属性
        TD.Attributes.Remove("RowSpan")
        ' Existing spans are removed first, so repeated merges don't leave a stale span. For
        ' example, r1=2 and r2=4 give RowSpan 3, and a single row sets none.
        If r2 > r1 Then TD.Attributes.Add("RowSpan", r2 - r1 + 1)

        TD.Attributes.Remove("colspan")
        If c2 > c1 Then TD.Attributes.Add("colspan", c2 - c1 + 1)

        Dim i As Long
        Dim j As Long


        Dim bHidden As Boolean
        ' Every cell of the rectangle except its top-left one is set to display:none. For example,
        ' r1=2, c1=3, r2=3, c2=4 hides (2,4), (3,3) and (3,4).
        For i = 0 To r2 - r1
            TR = t.Controls(r1 + i)
            For j = 0 To c2 - c1

                bHidden = False
                '第一列
                If i > 0 Then
                    bHidden = True
                Else
                    If j > 0 And c2 - c1 > 0 Then
                        bHidden = True
                    End If
                End If

                If bHidden = True Then
                    TD = TR.Controls(c1 + j)
                    TD.Style.Remove("display")
                    TD.Style.Add("display", "none")

                    '修改数据源
                    If v <> "" Then
                        ' When v is non-empty, the hidden positions in this sheet's mArrV row
                        ' arrays get the merged value, so the data holds it at every covered cell.
                        mArrV(sheetNo)(r1 + i)(c1 + j) = v
                    End If

                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' rules is passed unchanged to eval_CrossTable and evalCell.
    ''' </summary>
    Public Sub eValGrid(ByRef rules As String)


        Dim i As Integer
        Dim l1 As Integer
        Dim lr As Long
        Dim lc As Long
        Dim layers As Integer

        Dim TR As System.Xml.XmlElement

        Dim no As String

        Dim moN As XmlElement '对应的节点

        Dim oTC As XmlElement

        Dim vols As XmlElement ' vol集合

        Dim oTG As System.Web.UI.HtmlControls.HtmlGenericControl

        Dim notValList As New ArrayList

        ' Nothing is evaluated until moRcRoot has been loaded.
        If moRcRoot Is Nothing Then
            Exit Sub
        End If

        Dim lvols As XmlNodeList
        Dim lvol As XmlElement

        lvols = moRcRoot.GetElementsByTagName("t")

        Dim sId As String
        For Each lvol In lvols
            sId = lvol.GetAttribute("i")
            ' Takes the definition in moTsNode whose i matches this entry; entries without a
            ' definition are skipped.
            TR = CType(moTsNode.SelectSingleNode("t[@i='" & sId & "']"), XmlElement)

            If TR Is Nothing Then
                '跳过
            Else
                ' The sh attribute is 1-based, while panel and grid ids are 0-based: sh="2" finds
                ' Panel1 and then Grid1 inside it.
                i = CDbl(TR.GetAttribute("sh")) - 1  ''sheet序号
                ' The s attribute picks the layout: 3 means a cross table, 0 anchors at the start
                ' row, 1 at the end row, and 2 at the end column.
                l1 = CInt(TR.GetAttribute("s"))


                If Not Me.PanelTotal.FindControl("Panel" & i.ToString) Is Nothing Then
                    oTG = Me.PanelTotal.FindControl("Panel" & i.ToString).FindControl("Grid" & i.ToString)
                Else
                    ' A sheet whose panel was never rendered is skipped.
                    Continue For
                End If

                If l1 = 3 Then

                    Me.eval_CrossTable(oTG, lvol, TR, i, rules)

                Else


                    For Each vols In lvol.ChildNodes

                        ' n is the layer count. In mode 1 the row moves to lr + n - 1, e.g. r1=5
                        ' and n=3 give row 7; mode 2 shifts the column the same way.
                        layers = CInt(vols.GetAttribute("n"))

                        For Each oTC In vols.ChildNodes
                            no = oTC.GetAttribute("i")


                            ' The field is looked up across every t under moTsNode, not just TR.
                            moN = CType(moTsNode.SelectSingleNode("t/f[@i='" & no & "']"), XmlElement)

                            If moN Is Nothing Then
                                ' Values without a field are collected and removed only after all
                                ' loops, so the XML is not changed while For Each is still walking
                                ' it.
                                notValList.Add(oTC)
                            Else


                                lr = CLng(moN.GetAttribute("r1"))
                                lc = CLng(moN.GetAttribute("c1"))



                                If l1 = 0 Then
                                    '按照起始行位置
                                ElseIf l1 = 1 Then
                                    '按照终止行位置
                                    lr = lr + layers - 1

                                ElseIf l1 = 2 Then
                                    '按照终止列位置
                                    lc = lc + layers - 1

                                End If

                                ' A target outside the grid writes the row index and ends the
                                ' whole response.
                                If lr >= oTG.Controls.Count Then
                                    Response.Write("lr=" & lr & "<br>")
                                    Response.End()
                                End If
                                If lc >= oTG.Controls(lr).Controls.Count Then
                                    Response.Write("lr=" & lr & "<br>")
                                    Response.End()
                                End If

                                Call evalCell(oTG, oTC, i, lr, lc, rules)
                            End If

                        Next

                    Next
                End If
            End If
        Next

        If notValList.Count > 0 Then
            Dim oTX As Object

            For Each oTX In notValList

                ' A late-bound call removes each unmatched element from its parent in the XML
                ' under moRcRoot.
                oTX.ParentNode.RemoveChild(oTX)

            Next

        End If


    End Sub
End Class
