' Fills the page's HTML grid cells from XML value nodes and collects the cells that must trigger
' an automatic postback. eval_CrossTable maps each value node to a grid row and column, and
' evalCell writes the value and editing attributes into the matching td. evalCell hands picture
' and link values to eval_insertPic and eval_insertLink, which also write the sheet and cell
' address back into the picture or link XML. State shared across calls includes the per-sheet
' value cache mArrV, thisBook's flags, the picture, link and formula XML roots, and
' mhAutoPostbackCells. case_getAutoPostbackCells clears that table, refills it from several
' sources, then marks the tds.
Imports CKWT = ESWeb
Imports System.Web
Imports ESWeb.publicCls
Imports ESWeb.errWindow
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Threading.Thread
Imports Microsoft.VisualBasic.Compatibility
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Resources
Imports Microsoft.Win32
Imports System.Math
Imports System.Data
Imports Microsoft.VisualBasic.CompareMethod
Imports ESWeb.calculator.calculator
Imports ESWeb.PublicCls_EdialogDLL
Imports ESWeb.DialogCls
Imports ESWeb.SysCls
Imports ESWeb.WorkbookCls
Imports ESWeb.WorksheetCls
Imports ESWeb.RangeCls
Imports AutoFillingAgent.AscendantClass
Imports ESWeb.Publics

Partial Public Class Main1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Replaces every ordinary space in displayed text, so runs of spaces and single-space
    ''' placeholders stay visible in HTML.
    ''' </summary>
    Private Const cstEmpty As String = "&nbsp;"

    '用于保存自动刷新的单元格ID集合
    Private mhAutoPostbackCells As Hashtable

    '用于保存更新后的cell的值数组

    Private Sub eval_CrossTable(ByVal oGrid As HtmlGenericControl, ByVal oValTNode As XmlElement, ByVal oTNode As XmlElement, ByVal sheetNo As Integer, ByRef rules As String)
        Dim nextAvCType As Integer
        Dim iFldId As Integer
        Dim lForI As Long
        Dim nextAvLForJ As Long
        Dim nextAvRForJ As Long
        Dim nextAvCForI As Long
        Dim oFNode As XmlElement
        Dim oFNodeList As XmlNodeList

        Dim iR1 As Long, iC1 As Long
        Dim fWNode As XmlElement
        ' Precondition: oTNode needs an f child with hm=0; otherwise fWNode is Nothing and reading
        ' r1/c1 throws. Its r1 and c1 are the anchor row and column that the hm=1 and hm=2 filters
        ' below match against.
        fWNode = oTNode.SelectSingleNode("f[@hm=0]")
        iR1 = CType(fWNode.GetAttribute("r1"), Long)
        iC1 = CType(fWNode.GetAttribute("c1"), Long)
        ' The hm flag decides which coordinates come from the template field and which come from
        ' the value row's x (row) and y (column) attributes.
        For Each oFNode In oTNode
            '行列ｆlag
            nextAvCType = CType(oFNode.GetAttribute("hm"), Integer)
            '关键字
            iFldId = CType(oFNode.GetAttribute("i"), Integer)
            ' hm=1 keeps the template column. It takes only values whose row element has y equal
            ' to the anchor column. For example, with field i=5, c1=3 and iC1=2, each r/f[@i='5']
            ' under an r with y=2 lands in grid row x, column 3.
            If nextAvCType = 1 Then
                nextAvCForI = CType(oFNode.GetAttribute("c1"), Long)
                oFNodeList = oValTNode.SelectNodes("r/f[@i='" & CType(iFldId, String) & "' and ../@y='" & CType(iC1, String) & "']")
                For Each fNode As XmlElement In oFNodeList
                    '实际值
                    nextAvLForJ = CType(CType(fNode.ParentNode, XmlElement).GetAttribute("x"), Long)
                    '表行数累加 nextAvL为行，nextAvr为列
                    evalCell(oGrid, fNode, sheetNo, nextAvLForJ, nextAvCForI, rules)
                Next

            ElseIf nextAvCType = 2 Then
                ' hm=2 is the transpose: the row is fixed at the template r1, only values whose
                ' parent x equals the anchor row iR1 are taken, and the column comes from the
                ' parent's y.
                nextAvLForJ = CType(oFNode.GetAttribute("r1"), Long)
                oFNodeList = oValTNode.SelectNodes("r/f[@i='" & CType(iFldId, String) & "' and ../@x='" & CType(iR1, String) & "']")

                For Each fNode As XmlElement In oFNodeList
                    '实际值
                    nextAvCForI = CType(CType(fNode.ParentNode, XmlElement).GetAttribute("y"), Long)
                    evalCell(oGrid, fNode, sheetNo, nextAvLForJ, nextAvCForI, rules)
                Next

            ElseIf nextAvCType = 0 Then
                ' hm=0 takes every value of the field and places it wholly by the parent's x and
                ' y.
                oFNodeList = oValTNode.SelectNodes("r/f[@i='" & CType(iFldId, String) & "']")
                For Each fNode As XmlElement In oFNodeList
                    '实际值
                    nextAvLForJ = CType(CType(fNode.ParentNode, XmlElement).GetAttribute("x"), Long)
                    nextAvCForI = CType(CType(fNode.ParentNode, XmlElement).GetAttribute("y"), Long)
                    Call evalCell(oGrid, fNode, sheetNo, nextAvLForJ, nextAvCForI, rules)
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes one value node into the td at grid row r, column c. It updates edit-style attributes
    ''' unless the cell is hidden or has s=-1, fills empty values on a new case's first load from
    ''' mArrV, converts dates and numbers, records the converted value in mArrV, then renders text,
    ''' a picture or a link. On a new case's first load it also appends the field's template rules
    ''' to the ByRef rules list.
    ''' </summary>
    Private Sub evalCell(ByVal oGrid As HtmlGenericControl, ByVal oVNode As XmlElement, ByVal sheetNo As Integer, ByVal r As Integer, ByVal c As Integer, ByRef rules As String)
        '按实际行列生成节点
        Dim td As HtmlGenericControl
        Dim dateType As Boolean
        Dim isHidden As Boolean
        Dim editStyle As Integer
        Dim sFId As String
        Dim sRules As String

        ' Row r is the r-th child control of the grid and column c is the c-th child of that row,
        ' so r and c must be valid control indexes.
        td = CType(oGrid.Controls(r).Controls(c), HtmlGenericControl)
        editStyle = -1
        Dim sArea As String = ""
        If Not td.Attributes("s") Is Nothing Then
            sArea = td.Attributes("s")
        End If

        isHidden = False
        ' A cell counts as hidden when its area attribute s is -3, or its style has display none
        ' or visibility hidden. All three cases reach isHidden = True; any other cell jumps past
        ' it.
        If sArea = "-3" OrElse td.Style("display") = "none" Then
        ElseIf td.Style("visibility") = "hidden" Then
        Else
            GoTo ContinueCon
        End If
        isHidden = True
ContinueCon:
        If isHidden Then
        Else
            ' Cells with area -1 keep their current s, mia and sn attributes and go straight to
            ' value handling.
            If sArea = "-1" Then
                GoTo m1
            End If
            If Not oVNode.Attributes.GetNamedItem("s") Is Nothing Then
                editStyle = CType(oVNode.GetAttribute("s"), Integer)
                ' A read-only book forces every non-negative edit style down to -1, so such cells
                ' are written as not editable.
                If thisBook.IsReadOnly And editStyle > -1 Then editStyle = -1

                ' An edit style of 0 leaves the td's existing s attribute unchanged. Any other
                ' value replaces it, and Remove before Add keeps a single s attribute.
                If editStyle <> 0 Then
                    td.Attributes.Remove("s")
                    td.Attributes.Add("s", CType(editStyle, String))
                    '只有可编辑的修改才更新
                    If editStyle = 1 Or editStyle = 2 Or editStyle = 3 Then
                        ' The mia attribute is copied only for edit styles 1, 2 and 3, and only
                        ' when its value is exactly "1".
                        If Not oVNode.Attributes.GetNamedItem("mia") Is Nothing Then
                            If oVNode.GetAttribute("mia") = "1" Then
                                td.Attributes.Remove("mia")
                                td.Attributes.Add("mia", oVNode.GetAttribute("mia"))
                            End If
                        End If
                    End If
                End If
            End If
            '将服务器值写入td (在td未写前,取值td只有runat属性在其他属性会影响加入时重复 IE显示crosstable的bug=错误信息:500内部错误重复的属性
            If Not oVNode.Attributes.GetNamedItem("sn") Is Nothing Then
                Dim sn As String = oVNode.GetAttribute("sn")
                If sn <> "" Then
                    td.Attributes.Remove("sn")
                    td.Attributes.Add("sn", sn)
                End If
            End If
        End If

m1:
        dateType = False
        Dim sOrgV As String
        Dim sValueTrans As String
        Dim bType As Integer
        sOrgV = oVNode.GetAttribute("v")
        sValueTrans = sOrgV
        bType = CType(oVNode.GetAttribute("bt"), Integer)
        sFId = oVNode.GetAttribute("i")
        ' Only on the first load of a new case: any value other than "" and "0" pulls in the
        ' template field's rules. In the XPath, @rules!='' skips fields whose rules attribute is
        ' empty.
        If thisBook.IsNewCase And Not IsPostBack Then
            Dim isFitRule As Boolean = False
            '清零
            If bType = 1 And Not sOrgV = "0" And Not sOrgV = "" Then
                isFitRule = True
            ElseIf Not sOrgV = "" And Not sOrgV = "0" Then
                isFitRule = True
            End If
            If isFitRule Then
                Dim oTNode As XmlElement
                oTNode = CType(moTsNode.SelectSingleNode("t/f[@i='" & sFId & "' and @rules!='']"), XmlElement)
                If Not oTNode Is Nothing Then
                    sRules = oTNode.GetAttribute("rules")
                    ' The rules are joined to the ByRef rules string with a comma separator, so
                    ' every cell processed adds to one list for the caller.
                    f_appItemToList(sRules, rules, ",")
                End If
            End If
        End If

        ' On a new case's first load, an empty or "0" value is taken from the mArrV cache when the
        ' cache has something else. It is also written into the node's v, so later reads of the
        ' XML see the same value.
        If thisBook.IsNewCase And Not IsPostBack Then
            If sOrgV = "" Or sOrgV = "0" Then
                If mArrV(sheetNo)(r)(c) <> "" And mArrV(sheetNo)(r)(c) <> "0" Then
                    sOrgV = mArrV(sheetNo)(r)(c)
                    sValueTrans = sOrgV
                    oVNode.SetAttribute("v", sOrgV)  '直接修改单元格的V属性以此加载
                End If
            End If
        End If

        '添加值转换 文本不转换
        If Not sOrgV = "" And Not (bType = 7) And Not (bType = 6) Then
            ' A date type holding a number is turned into a date string through numToDate, and a
            ' numeric type is reformatted with an empty format string. Non-numeric text of either
            ' type passes through unchanged.
            If bType = 3 And IsNumeric(sOrgV) Then   '日期值转换
                '格式化日期值
                sOrgV = numToDate(CType(sOrgV, Double))
            ElseIf bType = 1 And IsNumeric(sOrgV) Then   '数值转换
                '数值类 按单元格style格式取得值
                sOrgV = Microsoft.VisualBasic.Strings.Format(CType(sOrgV, Double), "")
            End If

            '按style属性值格式化数据值v不是字符串时
            getValByStyle(mRm, moTpRoot, sFId, sOrgV, sValueTrans)
        End If

        If sValueTrans = "" Then
            ' An empty value becomes one space, which turns into &nbsp; so the cell keeps its
            ' height.
            sValueTrans = " "
        End If
        ' The cache keeps sOrgV, the converted value, not the display text. So a cell left blank
        ' is stored as "" and not as the single-space placeholder.
        mArrV(sheetNo)(r)(c) = sOrgV

        ' Hidden cells get no visible content. Picture (bType 6) and link (bType 7) values are
        ' names looked up in the picture and link XML, not text.
        If isHidden Then
        ElseIf bType = 6 Then
            eval_insertPic(sOrgV, td, oGrid, sheetNo, r, c, editStyle)
        ElseIf bType = 7 Then
            eval_insertLink(sOrgV, td, oGrid, sheetNo, r, c, editStyle)
        Else
            '处理显示问题
            td.InnerHtml = HttpUtility.HtmlEncode(sValueTrans).Replace(vbNewLine, "<br>").Replace(" ", cstEmpty)

            If thisBook.LinkFlds <> "" Then
                ' Both the list and the id are wrapped in commas so only whole ids match. With
                ' LinkFlds "3,12", field 1 searches ",1," in ",3,12," and gets no link, while
                ' field 12 does.
                If InStr("," & thisBook.LinkFlds & ",", "," & sFId & ",") > 0 Then
                    td.InnerHtml = "<a href='../RequestUrl/openLink.aspx?fld=" & sFId & "&v=" & Server.UrlEncode(sOrgV) & "' target=_blank>" & td.InnerHtml & "</a>"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the picture named v in the td as an img tag sized from the grid. It then records the
    ''' sheet (1-based), the cell address and state 1 on the picture's XML node. Names not found in
    ''' moPicRoot leave the td untouched.
    ''' </summary>
    Private Sub eval_insertPic(ByVal v As String, ByVal td As HtmlGenericControl, ByVal t As HtmlGenericControl, ByVal sheetNo As Integer, ByVal r As Long, ByVal c As Long, Optional ByVal editStyle As Integer = -1)
        Dim iForJ As Long
        Dim nextAvRForJ As Long
        Dim nextAvLForJ As Long
        Dim nextAvCForI As Long

        Dim h As Double
        Dim w As Double

        Dim nPic As XmlElement = CType(moPicRoot.SelectSingleNode("pic[@name=" & Scratch.xpathLiteral(v) & "]"), XmlElement)
        If nPic IsNot Nothing Then
            td.Controls.Clear()
            Dim iNowR As Long
            Dim iNowB As Long
            Dim sStyleH As String
            Dim sStyleW As String
            Dim nowA As HtmlAnchor = New HtmlAnchor
            Dim ID As String
            Dim sHRef As String
            Dim sSrc As String = nPic.GetAttribute("path")
            ' Only the file name after the last backslash is kept; the picture is served from the
            ' ../chart/ folder.
            sSrc = Mid(sSrc, InStrRev(sSrc, "\") + 1)
            sHRef = ""

            Dim lR As Object = ""
            ' Editable cells (editStyle 0 or more) also get onmouseenter, which opens context menu
            ' 1.
            If editStyle > -1 Then
                sHRef = "<img class='contextmenu1' style='cursor:hand;' title='" & mRm.GetString("00273") & "' onclick='if (window.clickImage) clickImage();' onmouseenter='if (window.createMenu) createMenu(1);' src='../chart/" & sSrc + "'"
            Else
                sHRef = "<img class='contextmenu1' style='cursor:hand;' title='" & mRm.GetString("00273") & "' onclick='if (window.clickImage) clickImage();' src='../chart/" & sSrc + "'"
            End If
            lR = "style='border:0;"
            '获取td的height和width给td内的图片赋值
            sStyleW = ""
            ' For a merged cell, the width is the sum of the widths of the spanned columns in the
            ' first grid row, less 10. Each width loses its last two characters, a unit such as
            ' pt. For example, colspan 2 with 40pt and 60pt gives 100, so the width is 90pt. If
            ' the sum is 0, the width is 100%.
            If Not td.Attributes("colspan") Is Nothing Then
                iNowR = c
                iNowB = c + CType(td.Attributes("colspan"), Long) - 1
                w = 0
                For iForJ = iNowR To iNowB
                    sStyleW = CType(t.Controls(0).Controls(iForJ), HtmlControl).Style("width")
                    If Not IsNothing(sStyleW) Then
                        w += sStyleW.Substring(0, sStyleW.Length - 2)
                    End If
                Next
                If w > 0 Then
                    sStyleW = (w - 10).ToString() + "pt"
                Else
                    sStyleW = "100%"
                End If
            Else
                ' A cell that is not merged uses the width of its own column in the first row, or
                ' 100% when that width is not set.
                sStyleW = CType(t.Controls(0).Controls(c), HtmlControl).Style("width")
                If IsNothing(sStyleW) Then
                    sStyleW = "100%"
                End If
            End If
            If sStyleW.Length > 0 Then
                lR = lR & "width:" & sStyleW & ";"
            End If
            sStyleH = ""
            ' Heights are summed over the spanned rows, less 6. Each row's own height is used, or
            ' else the height of its first cell. For example, rowspan 3 at 20pt each gives 54pt.
            If Not td.Attributes("rowspan") Is Nothing Then
                iNowR = r
                iNowB = r + CType(td.Attributes("rowspan"), Long) - 1
                h = 0
                For iForJ = iNowR To iNowB
                    sStyleH = CType(t.Controls(iForJ), HtmlControl).Style("height")
                    If sStyleH Is Nothing Then
                        sStyleH = CType(t.Controls(iForJ).Controls(0), HtmlControl).Style("height")
                    End If
                    If Not IsNothing(sStyleH) Then
                        h += sStyleH.Substring(0, sStyleH.Length - 2)
                    End If
                Next
                If h > 0 Then
                    sStyleH = (h - 6).ToString() + "pt"
                Else
                    sStyleH = "100%"
                End If
            Else
                ' A cell without rowspan takes its row's height directly, falling back to 100%.
                sStyleH = CType(t.Controls(r), HtmlControl).Style("height")
                If IsNothing(sStyleH) Then
                    sStyleH = "100%"
                End If
            End If
            If sStyleH.Length > 0 Then
                lR = lR & "height:" & sStyleH & ";"
            End If

            sHRef &= lR & "'></img>"
            With nowA
                .ID = v
                If thisBook.ForbidCopy Then
                    .HRef = "#"
                Else
                    .HRef = "../chart/" & sSrc
                    .Target = "_blank"
                    .Title = mRm.GetString("00273") '"点击查看和另存为"
                End If
                .InnerHtml = sHRef
            End With
            td.InnerHtml = sHRef

            ' The address is the column label from ColCombiner followed by the row number. sh is
            ' stored as sheetNo + 1.
            ID = ColCombiner(c) + r.ToString()
            nPic.SetAttribute("sh", CType(sheetNo + 1, String))
            nPic.SetAttribute("rng", ID)
            nPic.SetAttribute("state", CType(1, String))
        End If
        '过滤出v对应的rng
        '插入
    End Sub

    ''' <summary>
    ''' Puts an anchor for the link named v into the td and records the sheet (1-based) and cell
    ''' address on the link's XML node. Names not found in moLinkRoot leave the td unchanged.
    ''' </summary>
    Private Sub eval_insertLink(ByVal v As String, ByVal td As HtmlGenericControl, ByVal t As HtmlGenericControl, ByVal sheetNo As Integer, ByVal r As Long, ByVal c As Long, Optional ByVal editStyle As Integer = -1)
        Dim linkNode As XmlElement
        linkNode = CType(moLinkRoot.SelectSingleNode("link[@name=" & Scratch.xpathLiteral(v) & "]"), XmlElement)
        If linkNode IsNot Nothing Then
            ' Only the second child control is removed, so a td holding one control keeps it and
            ' the new anchor is added after it.
            If td.Controls.Count > 1 Then
                td.Controls.Remove(td.Controls(1))
            End If
            Dim nowA As HtmlAnchor = New HtmlAnchor
            Dim ID As String
            Dim sHRef As String = linkNode.GetAttribute("path")
            With nowA
                ' Any path that contains "http:" (any letter case), or whose type is @URL, is used
                ' as the href as it is. Other paths become a file name under ../chart/.
                If InStr(sHRef.ToLower, "http:") > 0 Then
                    .HRef = sHRef
                ElseIf linkNode.GetAttribute("type") = "@URL" Then
                    .HRef = sHRef
                Else
                    sHRef = Mid(sHRef, InStrRev(sHRef, "\") + 1)
                    ' The file name is path-encoded when the LinkURLEncode app setting is missing
                    ' or equals "1"; any other value keeps it raw.
                    If System.Configuration.ConfigurationSettings.AppSettings("LinkURLEncode") Is Nothing OrElse System.Configuration.ConfigurationSettings.AppSettings("LinkURLEncode") = "1" Then
                        .HRef = "../chart/" & Server.UrlPathEncode(sHRef)
                    Else
                        .HRef = "../chart/" & sHRef
                    End If
                End If
                .ID = v
                .Target = "_blank"
                ' The link text is the display attribute, or the href or file name when display is
                ' empty.
                .InnerText = IIf(linkNode.GetAttribute("display") = "", sHRef, linkNode.GetAttribute("display")) '"点击查看和另存为"
            End With

            nowA.Attributes.Add("class", "contextmenu0")
            nowA.Attributes.Add("onclick", "if (window.clickImage) clickImage();")
            ' Editable cells also get onmouseenter, which opens context menu 0; read-only ones
            ' only respond to clicks.
            If editStyle > -1 Then
                nowA.Attributes.Add("onmouseenter", "if (window.createMenu) createMenu(0);")
            End If
            td.Controls.Add(nowA)
            ID = ColCombiner(c) + r.ToString()
            linkNode.SetAttribute("sh", CType(sheetNo + 1, String))
            linkNode.SetAttribute("rng", ID)
        End If
        '过滤出v对应的rng
        '插入
    End Sub

    ''' <summary>
    ''' Rebuilds the auto-postback cell table from scratch on each call. The table is filled from
    ''' formulas, rules, charts and format conditions, in that order. The tds are marked only when
    ''' at least one cell was collected.
    ''' </summary>
    Private Sub case_getAutoPostbackCells()
        Me.mhAutoPostbackCells.Clear()
        getAutoChgByFormulors()
        getAutoChgByRule()
        getAutoChgByChart()
        getAutoChgByFmtCondition()
        If Me.mhAutoPostbackCells.Count > 0 Then
            setTdAtt_AutoChg()
        End If
    End Sub

    '.处理单元格的常规公式关系元素
    '.计算自动刷新的单元格公式组
    Private Sub getAutoChgByFormulors()
        '必须按行、列 前→后 的顺序查找公式关系
        Dim sSheet As String
        Dim i1 As Long, j1 As Long, i2 As Long, j2 As Long, si As Long, sj As Long '进行中的行列
        Dim fsetNodes As XmlNodeList, fsetNode As XmlElement, formNode As XmlElement, rcItemNode As XmlElement
        Dim formulorItems As XmlElement
        Dim r1 As Long, c1 As Long, r2 As Long, c2 As Long
        Dim sOutputs As String
        Dim uR1 As Long, uC1 As Long, uR2 As Long, uC2 As Long

        ' Without a formula document there is nothing to add, and the table keeps whatever other
        ' sources put in it.
        If Me.moFsRoot Is Nothing Then
            Exit Sub
        End If
        Try
            ' Each pc element is one parameter of the formula given by its rc parent, and that
            ' parent's r1..r2 and c1..c2 span the cells the formula fills.
            fsetNodes = Me.moFsRoot.SelectNodes("fm/rcs/rc/pc")
            For Each fsetNode In fsetNodes
                formNode = CType(fsetNode.ParentNode, XmlElement)
                ' A formula spanning several rows or columns can use a different parameter area
                ' for each output cell. So calculator.getParamsRng is called for every output
                ' position si,sj, and every cell of the area it returns is pushed.
                If CType(formNode.GetAttribute("r2"), Long) > CType(formNode.GetAttribute("r1"), Long) _
                    Or CType(formNode.GetAttribute("c2"), Long) > CType(formNode.GetAttribute("c1"), Long) Then
                    '跨行列公式
                    '得到最后一项分组公式的UNION，以先判断是否要刷新本公式
                    rcItemNode = CType(formNode.ParentNode.ParentNode.SelectSingleNode("pas/pa[@i='" & fsetNode.GetAttribute("i") & "']"), XmlElement)
                    With formNode
                        r1 = .GetAttribute("r1") : c1 = .GetAttribute("c1")
                        r2 = .GetAttribute("r2") : c2 = .GetAttribute("c2")
                    End With

                    sSheet = fsetNode.GetAttribute("sh")
                    '轮循方式：查找RNG中小块中公式是否已更新
                    For si = r1 To r2
                        For sj = c1 To c2
                            calculator.getParamsRng(formNode, fsetNode, si, sj, uR1, uC1, uR2, uC2, False, False) '得到计算区域
                            '将f-DB分解后的rng再拆成一个个single cell推入autoPostback表
                            For i1 = uR1 To uR2
                                For j1 = uC1 To uC2
                                    '在更新列表中添加一个CELL
                                    pushInHashTable(sSheet, i1, j1)
                                Next
                            Next
                        Next
                    Next
                Else
                    '单行单列的公式
                    formulorItems = fsetNode
                    ' A formula on a single cell uses the parameter's own range and sheet, and
                    ' each cell of that range is pushed.
                    uR1 = formulorItems.GetAttribute("r1") : uC1 = formulorItems.GetAttribute("c1")
                    uR2 = formulorItems.GetAttribute("r2") : uC2 = formulorItems.GetAttribute("c2")
                    sSheet = formulorItems.GetAttribute("sh")
                    '将单行列公式中的cell推入autoPostback表
                    formulorItems = Nothing
                    For i1 = uR1 To uR2
                        For j1 = uC1 To uC2
                            '在更新列表中添加一个CELL
                            pushInHashTable(sSheet, i1, j1)
                        Next
                    Next
                End If
            Next
        Catch ex As System.Xml.XmlException
            ' Any failure is reported through errDebug: XML errors with their line number, other
            ' errors with code -2429. Cells already pushed stay in the table.
            errDebug(Me, ex.LineNumber, ex.Message, True)
        Catch ex As Exception
            errDebug(Me, "-2429", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Marks every formula rc that has no deep attribute as an error and reports those cells in one
    ''' message.
    ''' </summary>
    Private Sub getErrorFormula()
        '处理由于相交参数问题，导致拆分计算范围时造成的平行参数；而不能分组计算公式
        Dim fsetNodes As XmlNodeList
        Dim fsetNode As XmlElement
        Dim sID As String
        If Me.moFsRoot Is Nothing Then
            Exit Sub
        End If
        sID = ""
        fsetNodes = Me.moFsRoot.SelectNodes("fm/rcs/rc[not(@deep)]")
        For Each fsetNode In fsetNodes
            ' Setting deep means the not(@deep) selection no longer finds these nodes, so a second
            ' call reports only newly unmarked formulas.
            fsetNode.SetAttribute("deep", 8)
            fsetNode.SetAttribute("step", 1)
            ' Ids are gathered with a leading comma that Substring(1) drops later. For example,
            ' two formulas give ",A1,B2", which becomes "A1,B2" when the message is built.
            sID = sID & "," & CellCombiner(CType(fsetNode.GetAttribute("r1"), Long), CType(fsetNode.GetAttribute("c1"), Long))
        Next
        If fsetNodes.Count > 0 Then
            ' The message is built only when at least one node was marked, so Substring(1) always
            ' has a leading comma to drop.
            sID = rmFunc(mRm.GetString("00418"), sID.Substring(1)) '公式过于复杂
            errDebug(Me, -2068, sID, True)
        End If
    End Sub

    ''' <summary>
    ''' Adds one cell to mhAutoPostbackCells under the joinId key of sheet, row and column, with a
    ''' bit flag that defaults to 1.
    ''' </summary>
    Private Sub pushInHashTable(ByVal sSheet As String, ByVal r As Long, ByVal c As Long, Optional ByVal boundType As Integer = 1)
        Dim sKey As String
        Dim mode As Integer
        sKey = joinId(CType(sSheet, Integer), r, c)
        mode = 0
        ' A cell that is already present keeps its entry when pushed again with flag 1, so flag 1
        ' never adds its bit to an entry made with 2 or 4.
        If Me.mhAutoPostbackCells.ContainsKey(sKey) Then
            If boundType = 1 Then
                Exit Sub
            Else
                '合并X、C、R三种方式 1、2、4
                mode = Me.mhAutoPostbackCells.Item(sKey) Or boundType
                ' Other flags are ORed into the stored value; for example, 2 then 4 gives 6, and 6
                ' then 2 stays 6.
                Me.mhAutoPostbackCells.Item(sKey) = mode
            End If
        Else
            ' A new cell is stored with the flag it came with, so the first push of any kind
            ' creates the entry.
            Me.mhAutoPostbackCells.Add(sKey, boundType)
        End If
    End Sub

End Class
