' Refreshes ASP.NET tables on the page from XML data. moRcRoot carries the values, and moTpRoot is
' the template that maps each field to a section, cell range, layout mode and style. moPicRoot and
' moLinkRoot describe pictures and file links. eValGrid walks the values period by period, works
' out the table cell each field occupies, and then writes the value into the control already there
' or rebuilds the control when the field's state changed. Picture and link cells get anchors, and
' their names and cell positions are written back into the XML, with naming counters kept in
' ViewState. The tables and their controls must already exist under PanelMain, named the way getId
' and the Panel/Grid suffixes expect, before this runs.
Imports System
Imports System.Xml
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.data
Imports System.Resources
Imports System.Math

Imports Microsoft.VisualBasic

Namespace Appfunc
    Partial Public Class main1
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Walks every field value in moRcRoot, finds its template field in moTpRoot and computes
        ''' the 1-based row and column it occupies. It then runs up to two passes on that cell. With
        ''' eval, it pushes the value into the existing control. With reRender, it rebuilds controls
        ''' whose state changed and always rebuilds picture (type 6) and link (type 7) cells. When
        ''' eval is False and reRender is False, no cell is touched. The method returns at once when
        ''' moRcRoot is Nothing.
        ''' </summary>
        Public Sub eValGrid(Optional ByVal eval As Boolean = False, Optional ByVal reRender As Boolean = True, Optional ByVal initData As Boolean = False)
            '依 moRcRoot 欄位值 評估傳回欄位值到前端
            If moRcRoot Is Nothing Then Exit Sub
            Dim oFldNode As XmlElement
            Dim sName As String
            Dim oDocGrid As Table
            Dim oCELL As TableCell
            Dim oTx As TextBox
            Dim oSpanTx As TextBox

            Dim oTpFld As XmlElement
            Dim oRawStyle As XmlElement
            Dim lRC1 As Long
            Dim lRC2 As Long
            Dim lRg1 As Long
            Dim lRg2 As Long
            Dim iWidth As Integer
            Dim iCtlModify As Integer

            Dim lRow1 As Long
            Dim lCol1 As Long
            Dim lCol2 As Long '---- Right column on a range
            Dim lRow2 As Long '---- Bottom row on a range

            Dim objValNode As XmlElement
            Dim objFld As XmlElement
            Dim sValue As String
            Dim sImg As String
            Dim sRngName As String
            Dim sSpanNo As String
            Dim iSectionId As Integer
            Dim fgModify As Boolean

            Dim eventName As String
            Dim sTypeName As String
            '特別圖片動態新增
            Dim fgNewPic As Boolean

            Dim showType As Integer
            Dim flag As Boolean

            Dim controlType As Integer

            Dim oListItem As ListItem
            Dim fgSpan As Boolean
            Dim i As Integer
            Dim j As Integer
            Dim objDD As DropDownList
            Dim oItem As ListItem
            Dim FieldId As String
            Dim sPeriodId As String
            Dim sListValue As String

            Dim oldOnchange As String
            Dim onchangeCode As String

            Dim oChild As XmlElement
            Dim cellIndex As Integer
            Dim sValue2 As String
            Dim oCtrl As Object
            Dim onfocusScript As String
            Dim objDDNode As XmlElement
            Dim objDDOpt As XmlNode

            Dim spanNode As XmlElement

            '
            ' *****************************************************************************
            ' 1. 刷新某一期間(或一行多列)之資料(eval=True, reRender=True, initData=False)
            ' 2. 資料不含超連結/圖形之刷新數據(eval=True, reRender=False, initData=False)
            ' 3. 初始資料(eval=True, reRender=True, initData=True)
            ' 4. 刷新某一期間(或一行多列)之資料/條件(eval=False, reRender=True, initData=False)
            ' *****************************************************************************
            fgModify = False
            ' flag is reset again at the start of each rerender step; only branches that replace
            ' or lock controls set it to True.
            flag = False

            ' Each t element is one period block of values. Its i attribute ties it to a ts/t
            ' period in the template, which gives the section number (sh) and the layout mode (s)
            ' used for every field below.
            For Each objValNode In moRcRoot.GetElementsByTagName("t")

                '-- Set period display Node
                sPeriodId = objValNode.GetAttribute("i")
                ' Every period id in the values must exist in the template's ts list; otherwise
                ' spanNode is Nothing and the GetAttribute calls that follow throw.
                spanNode = moTpRoot.SelectSingleNode("ts/t[@i='" & sPeriodId & "']")
                iSectionId = CInt(spanNode.GetAttribute("sh"))
                showType = CInt(spanNode.GetAttribute("s"))

                ' Sections map to controls by a zero-based suffix, so sh=2 looks for Panel1 inside
                ' PanelMain and Grid1 inside that. When the panel is not found, oDocGrid keeps the
                ' table of the previous period (or Nothing on the first), and the cell lookups
                ' below use that table.
                If Not Me.PanelMain.FindControl("Panel" & (iSectionId - 1).ToString()) Is Nothing Then
                    oDocGrid = CType(Me.PanelMain.FindControl("Panel" & (iSectionId - 1).ToString()).FindControl("Grid" & (iSectionId - 1).ToString), Table)
                End If

                ' rn1 and rn2 are read only when present. When they are missing, lRC2 and lRg2
                ' keep the values from the preceding t element. lRg2 is the wrap width used by
                ' layout mode 3, so it must be present and non-zero for periods that use that
                ' mode.
                If Not objValNode.Attributes("rn1") Is Nothing Then
                    lRC2 = CLng(objValNode.GetAttribute("rn1"))
                End If

                If Not objValNode.Attributes("rn2") Is Nothing Then
                    lRg2 = CLng(objValNode.GetAttribute("rn2"))
                End If

                '從t節點(行), 拆分出fd(列), f(欄) 數個節點
                For Each objFld In objValNode.ChildNodes
                    cellIndex = CInt(objFld.GetAttribute("n"))

                    For Each oChild In objFld.ChildNodes
                        FieldId = oChild.GetAttribute("i")
                        '可能value node不是只存欄,中間有新增或刪除行
                        iCtlModify = CInt(oChild.GetAttribute("s"))

                        ' Template fields are looked up across all periods by id alone, so field
                        ' ids must be unique within ts/t/f. The template's s is compared with the
                        ' value's s to decide whether the control kind must change.
                        oTpFld = moTpRoot.SelectSingleNode("ts/t/f[@i='" & FieldId & "']")
                        controlType = CInt(oChild.GetAttribute("bt"))

                        ' Because And binds tighter than Or, this reads: (states differ, value
                        ' state is -1 or 1, and template state is above -1) or (value state 0 and
                        ' template state 1). So value -1 over template 0 is modified and value 0
                        ' over template 1 is modified. Value 1 over template -1 is not modified,
                        ' and neither is any equal pair.
                        If Not (iCtlModify = CDbl(oTpFld.GetAttribute("s"))) And ((iCtlModify = -1 Or iCtlModify = 1) And CDbl(oTpFld.GetAttribute("s")) > -1) Or iCtlModify = 0 And CDbl(oTpFld.GetAttribute("s")) = 1 Then
                            fgModify = True
                        Else
                            fgModify = False
                        End If
                        '即使空白的, 接下來組成單元格和超連結/圖片URL, 也要覆蓋舊的連結
                        If Not (Not eval And Not (reRender And (fgModify Or controlType = 6 Or controlType = 7))) Then
                            ' r1/c1 is the top-left anchor of the field's area and r2 its bottom
                            ' row, all 1-based table positions. hm is read into iWidth and, in
                            ' layout mode 3, chooses the fill direction.
                            lRow1 = CLng(oTpFld.GetAttribute("r1"))
                            lRow2 = CLng(oTpFld.GetAttribute("r2"))
                            lCol1 = CLng(oTpFld.GetAttribute("c1"))
                            lCol2 = CLng(oTpFld.GetAttribute("c2"))

                            iWidth = CInt(oTpFld.GetAttribute("hm"))
                            If Not oChild.Attributes("sn") Is Nothing Then
                                sTypeName = oChild.GetAttribute("sn")
                            Else
                                sTypeName = ""
                            End If


                            ' sValue becomes the value placed in the control and sValue2 the text
                            ' shown to the reader. Both start equal and can diverge only through
                            ' the conversions and the getValByStyle call below.
                            sValue = oChild.GetAttribute("v")
                            sValue2 = sValue


                            ' Empty values skip every conversion. For control type 3, a numeric
                            ' value goes through PublicCls.numToDate. For type 1, Format with an
                            ' empty format string gives general number text, so "007" becomes "7".
                            ' getValByStyle then receives the field id and both copies.
                            If sValue <> "" Then
                                If controlType = 3 And IsNumeric(sValue) Then
                                    sValue = PublicCls.numToDate(CDbl(sValue))
                                ElseIf controlType = 1 And IsNumeric(sValue) Then
                                    sValue = Format(CDbl(sValue), "")
                                End If
                                getValByStyle(FieldId, sValue, sValue2)
                            End If


                            ' Layout modes place repeated values. Mode 0 keeps every value at
                            ' (r1,c1), mode 1 moves down one row per cellIndex, mode 2 moves right
                            ' one column per cellIndex, and mode 3 fills a block that wraps every
                            ' lRg2 items. For example, mode 1 with r1=4 puts cellIndex 3 on row 6.
                            If showType = 0 Then
                                lRg1 = lRow1
                                lRC1 = lCol1
                            ElseIf showType = 1 Then
                                lRg1 = lRow1 + cellIndex - 1
                                lRC1 = lCol1
                            ElseIf showType = 2 Then
                                lRg1 = lRow1
                                lRC1 = lCol1 + cellIndex - 1
                            ElseIf showType = 3 Then
                                ' Down-right example with lRg2=3 and anchor (r1,c1)=(2,5):
                                ' cellIndex 5 gives Ceiling(5/3)=2 and 5 Mod 3=2, so row 3, column
                                ' 6. cellIndex 6 gives row 3 and a remainder of 0, which is turned
                                ' into 3, so column 7.
                                If iWidth = 0 Then
                                    '--- down-right
                                    lRg1 = CLng(Ceiling(cellIndex / lRg2)) '--- Y = X / Range of row
                                    lRC1 = cellIndex Mod lRg2
                                    If lRC1 = 0 Then lRC1 = lRg2
                                    lRg1 = lRow1 + lRg1 - 1
                                    lRC1 = lCol1 + lRC1 - 1
                                ElseIf iWidth = 1 Then
                                    '--- down
                                    lRg1 = CLng(Ceiling(cellIndex / lRg2))
                                    ' Down mode keeps the anchor column and advances one row every
                                    ' lRg2 items. With lRg2=3, cellIndex 1 to 3 share row r1 and
                                    ' cellIndex 4 starts row r1+1.
                                    lRg1 = lRow1 + lRg1 - 1
                                    lRC1 = lCol1
                                ElseIf iWidth = 2 Then
                                    '--- right
                                    lRg1 = lRow2
                                    ' Right mode stays on the bottom row r2 and cycles the column.
                                    ' With lRg2=4, cellIndex 5 maps back to column c1 because 5
                                    ' Mod 4 is 1.
                                    lRC1 = cellIndex Mod lRg2
                                    If lRC1 = 0 Then lRC1 = lRg2
                                    lRC1 = lCol1 + lRC1 - 1
                                End If
                            End If

                            ' Guard before indexing: if the computed row lies beyond the table,
                            ' the row number is written out and the response ends, so no later
                            ' field is processed in this request.
                            If lRg1 > oDocGrid.Rows.Count Then
                                Response.Write("lr=" & lRg1 & "<br>")
                                Response.End()
                            End If

                            ' The same stop applies when the column lies past the last cell of
                            ' that row; the output still shows the row number.
                            If lRC1 > oDocGrid.Rows(lRg1 - 1).Cells.Count Then
                                Response.Write("lr=" & lRg1 & "<br>")
                                Response.End()
                            End If

                            ' Positions are 1-based throughout while Rows and Cells are 0-based,
                            ' hence the -1 on both indexes.
                            oCELL = oDocGrid.Rows(lRg1 - 1).Cells(lRC1 - 1) '---- index begin with 0

                            ' sRngName is the control ID that getId gives for this section and
                            ' cell. The rerender step finds the existing control by it, and every
                            ' replacement control reuses it, with "_a" appended for the companion
                            ' display textbox.
                            sRngName = getId(iSectionId, lRg1, lRC1)
                            ' Eval pass: writes the value into whatever the cell already holds,
                            ' without changing the kind of control.
                            If eval Then
                                '---- Xml to get Values from Internal
                                'Text, Picture, Link, Checkbox, Textbox, Textbox and Dropdownlist

                                If oCELL.ID <> "" Then
                                    ' A cell that carries its own ID holds plain text, so the
                                    ' display copy is HTML-encoded straight into it.
                                    oCELL.Text = Server.HtmlEncode(sValue2)
                                ElseIf oCELL.Controls.Count > 0 Then
                                    ' Only the first control decides how the value is written. A
                                    ' cell with no ID and no controls falls to the Continue For at
                                    ' the end of this chain.
                                    oCtrl = oCELL.Controls(0)

                                    ' Continue For here moves on to the next field value, not to
                                    ' the next row group or period.
                                    If oCtrl Is Nothing Then Continue For
                                    ' The branch below uses the lower-cased runtime type name and
                                    ' handles "textbox" and "dropdownlist"; other control types
                                    ' get nothing in this pass.
                                    sName = oCtrl.GetType.Name.ToLower

                                    If sName = "textbox" Then
                                        ' Picture cells keep a TextBox holding the picture name as
                                        ' control 0 and, once a picture is shown, an anchor as
                                        ' control 1.
                                        If controlType = 6 Then '圖片
                                            ' An empty value brings the textbox back and removes
                                            ' the anchor at index 1, so a cleared picture
                                            ' disappears.
                                            If sValue = "" Then
                                                CType(oCtrl, TextBox).Visible = True
                                                If oCELL.Controls.Count > 1 Then
                                                    oCELL.Controls.Remove(oCELL.Controls(1))
                                                End If
                                            ElseIf sValue <> "" Then
                                                CType(oCtrl, TextBox).Visible = False
                                                ' Picture data is found by name in moPicRoot. A name
                                                ' without a pic entry leaves the textbox hidden and
                                                ' adds no anchor.
                                                oFldNode = moPicRoot.SelectSingleNode("pic[@name='" & sValue & "']")
                                                If Not oFldNode Is Nothing Then
                                                    If oCELL.Controls.Count > 1 Then oCELL.Controls.Remove(oCELL.Controls(1))
                                                    '基本一定要指定名字不然沒辦法更新refdoc.xml的定位
                                                    ViewState("picNo") += 1
                                                    ' ViewState("picNo") is a counter kept across
                                                    ' postbacks and is incremented for every picture
                                                    ' shown, whether or not a new name is taken. A name
                                                    ' not starting with "picture" is replaced by
                                                    ' "picture" plus the counter, such as "picture4",
                                                    ' and fgNewPic records that the XML must be renamed.
                                                    If Left(sValue, 7) <> "picture" Then
                                                        eventName = "picture" & ViewState("picNo")
                                                        fgNewPic = True
                                                    Else
                                                        eventName = sValue
                                                        fgNewPic = False
                                                    End If

                                                    Dim HL As New HtmlAnchor
                                                    ' Only the file name after the last backslash is
                                                    ' kept and served from ../chart/. A path with no
                                                    ' backslash is used whole, because InStrRev returns
                                                    ' 0 and Mid then starts at 1.
                                                    sImg = oFldNode.GetAttribute("path")
                                                    sImg = Mid(sImg, InStrRev(sImg, "\") + 1)

                                                    '加上圖片並寬高
                                                    Dim ImgName As String = ""
                                                    Dim ImgStyle As Object = ""
                                                    ' The image is sized from the hidden textbox's
                                                    ' inline width and height styles, read through late
                                                    ' binding on oCtrl, and an empty width or height is
                                                    ' left out. The file name is HTML-encoded inside
                                                    ' src.
                                                    ImgName = "<img src='../chart/" & Server.HtmlEncode(sImg) & "'"
                                                    ImgStyle = "style='border:0;"
                                                    If CType(oCtrl, Object).style.item("width").ToString() <> "" Then
                                                        ImgStyle &= "width:" & CType(oCtrl, Object).style.item("width").ToString() & ";"
                                                    End If
                                                    If CType(oCtrl, Object).style.item("height").ToString() <> "" Then
                                                        ImgStyle &= "height:" & CType(oCtrl, Object).style.item("height").ToString() & ";"
                                                    End If

                                                    ImgName &= ImgStyle & "'></img>"

                                                    ' The anchor takes the picture name as its ID and
                                                    ' opens the same file under ../chart/ in a new
                                                    ' window. Its tooltip is read from the mRm
                                                    ' resources.
                                                    With HL
                                                        .ID = eventName
                                                        .HRef = "../chart/" & sImg
                                                        .Target = "_blank"
                                                        .InnerHtml = ImgName
                                                        .Title = mRm.GetString("00273") '有附加檔案/文件
                                                    End With

                                                    oCELL.Controls.Add(HL)


                                                    ' When the textbox is editable and has an onfocus
                                                    ' script, that script becomes the onclick of both
                                                    ' the anchor and the cell. The textbox is no longer
                                                    ' rendered, so clicking the picture is the only way
                                                    ' to reach that script.
                                                    If CType(CType(oCELL.Controls(0), TextBox).Attributes("onfocus"), String) <> "" And CType(oCELL.Controls(0), TextBox).ReadOnly = False Then
                                                        HL.Attributes.Add("onclick", CType(oCELL.Controls(0), TextBox).Attributes("onfocus"))
                                                        oCELL.Attributes.Remove("onclick")
                                                        oCELL.Attributes.Add("onclick", CType(oCELL.Controls(0), TextBox).Attributes("onfocus"))
                                                    End If

                                                    '萬一改變了名字,跟改一下名字及RefDoc資料結構及時反應到Excel上面
                                                    If fgNewPic = True Then
                                                        ' The new name is written to both the pic entry and
                                                        ' the value node's v, so both documents agree. A
                                                        ' rerender step later in this call then finds
                                                        ' "pictureN", keeps it, and does not rename again.
                                                        oFldNode.SetAttribute("name", eventName)
                                                        oChild.SetAttribute("v", eventName)
                                                    End If
                                                    '依格式代入
                                                    sSpanNo = PublicCls.ColCombiner(lRC1) + lRg1.ToString
                                                    ' The pic entry records where it is shown. sh is the
                                                    ' section, rng is PublicCls.ColCombiner of the
                                                    ' column followed by the row number, and state is
                                                    ' set to 1.
                                                    oFldNode.SetAttribute("sh", CStr(iSectionId))
                                                    oFldNode.SetAttribute("rng", sSpanNo)
                                                    oFldNode.SetAttribute("state", CStr(1)) '沒有資訊是array把他設成1

                                                    ' The textbox text, sValue and sValue2 all become
                                                    ' the final name, so the rerender step and any style
                                                    ' lookup work with it instead of the old value.
                                                    CType(oCELL.Controls(0), TextBox).Text = eventName '把存在的Obj 為新的值
                                                    '設定準備秀出的值
                                                    sValue = eventName
                                                    sValue2 = eventName

                                                    CType(oCELL.Controls(0), Control).Visible = False '秀出新的文字後把原來的SPAN隱藏


                                                End If

                                            End If
                                        ElseIf controlType = 7 Then '檔案連結
                                            ' File link cells follow the picture pattern: an empty
                                            ' value shows the textbox again and removes any anchor
                                            ' at index 1.
                                            If sValue = "" Then
                                                CType(oCtrl, TextBox).Visible = True
                                                If oCELL.Controls.Count > 1 Then
                                                    oCELL.Controls.Remove(oCELL.Controls(1))
                                                End If
                                            ElseIf sValue <> "" Then
                                                CType(oCtrl, TextBox).Visible = False

                                                ' Link data comes from moLinkRoot. A missing entry
                                                ' leaves the textbox hidden with no anchor.
                                                oFldNode = moLinkRoot.SelectSingleNode("link[@name='" & sValue & "']")
                                                If Not oFldNode Is Nothing Then
                                                    If oCELL.Controls.Count > 1 Then oCELL.Controls.Remove(oCELL.Controls(1))
                                                    '基本一定要指定名字不然沒辦法更新refdoc.xml的定位
                                                    ViewState("linkNo") += 1
                                                    ' The ViewState counter "linkNo" and the prefix
                                                    ' "link" work like the picture counter. For example,
                                                    ' "report" becomes "link2" when the counter reaches
                                                    ' 2, while "link2" is kept as it is.
                                                    If Left(sValue, 4) <> "link" Then
                                                        eventName = "link" & ViewState("linkNo")
                                                        fgNewPic = True
                                                    Else
                                                        eventName = sValue
                                                        fgNewPic = False
                                                    End If

                                                    Dim HL As New HtmlControls.HtmlAnchor
                                                    sImg = oFldNode.GetAttribute("path")
                                                    With HL
                                                        ' Only paths containing "http:" or "https:" in any case are
                                                        ' linked as given. Any other path is reduced to its
                                                        ' file name and served from ../chart/.
                                                        If InStr(sImg.ToLower, "http:") > 0 Or InStr(sImg.ToLower, "https:") > 0 Then
                                                            .HRef = sImg
                                                        Else
                                                            sImg = Mid(sImg, InStrRev(sImg, "\") + 1)
                                                            .HRef = "../chart/" & sImg
                                                        End If

                                                        .ID = eventName
                                                        .Target = "_blank"
                                                        ' The link text falls back to sImg: the file name
                                                        ' for local paths, or the whole URL for http: or https: paths.
                                                        .InnerText = IIf(oFldNode.GetAttribute("display") = "", sImg, oFldNode.GetAttribute("display"))
                                                    End With
                                                    ' The anchor lands at index 1 after the textbox,
                                                    ' because any earlier anchor was removed just above.
                                                    oCELL.Controls.Add(HL)

                                                    If CType(CType(oCELL.Controls(0), TextBox).Attributes("onfocus"), String) <> "" And CType(oCELL.Controls(0), TextBox).ReadOnly = False Then
                                                        HL.Attributes.Add("onclick", CType(oCELL.Controls(0), TextBox).Attributes("onfocus"))
                                                        oCELL.Attributes.Remove("onclick")
                                                        oCELL.Attributes.Add("onclick", CType(oCELL.Controls(0), TextBox).Attributes("onfocus"))
                                                    End If

                                                    '萬一改變了名字,跟改一下名字及RefDoc資料結構及時反應到Excel上面
                                                    If fgNewPic = True Then
                                                        oFldNode.SetAttribute("name", eventName)
                                                        oChild.SetAttribute("v", eventName)
                                                    End If
                                                    '依格式代入
                                                    sSpanNo = PublicCls.ColCombiner(lRC1) + lRg1.ToString
                                                    oFldNode.SetAttribute("sh", CStr(iSectionId))
                                                    oFldNode.SetAttribute("rng", sSpanNo)

                                                    ' As with pictures, the final name replaces the
                                                    ' textbox text and both value copies.
                                                    CType(oCELL.Controls(0), TextBox).Text = eventName '把存在的Obj 為新的值
                                                    '設定準備秀出的值
                                                    sValue = eventName
                                                    sValue2 = eventName

                                                    CType(oCELL.Controls(0), Control).Visible = False '秀出新的文字後把原來的SPAN隱藏

                                                End If

                                            End If
                                        Else
                                            '---- Normal of TextBox Type
                                            CType(oCELL.Controls(0), TextBox).Text = sValue
                                            ' Plain textbox cells take the value in control 0. A
                                            ' second textbox, when present, is the display
                                            ' companion and gets sValue2.
                                            If oCELL.Controls.Count > 1 Then
                                                oCtrl = oCELL.Controls(1)
                                                If "textbox" = oCtrl.GetType.Name.ToLower Then
                                                    CType(oCtrl, TextBox).Text = sValue2
                                                End If
                                            End If
                                        End If


                                    ElseIf sName = "dropdownlist" Then
                                        ' With initData, an empty XML value is filled from the
                                        ' item the list currently selects and written back to v,
                                        ' so the XML matches what the page showed.
                                        If initData = True Then
                                            '---- Init Xml Value and Dropdownlist Items from XML
                                            sListValue = CType(oCtrl, DropDownList).SelectedItem.Value
                                            If sValue = "" And sListValue <> "" Then
                                                sValue = sListValue
                                                oChild.SetAttribute("v", sValue)
                                            End If
                                        End If
                                        '---- Refresh Dropdownlist Items from XML
                                        CType(oCtrl, DropDownList).Items.Clear()
                                        ' The items are always rebuilt from scratch, with a blank
                                        ' item first at index 0 and the options after it.
                                        oListItem = New ListItem()
                                        oListItem.Value = ""
                                        oListItem.Text = ""
                                        CType(oCtrl, DropDownList).Items.Add(oListItem)

                                        ' Options come from d/ops in the values document, matched
                                        ' on the field's sn attribute.
                                        objDDNode = moRcRoot.SelectSingleNode("d/ops[@sn='" & sTypeName & "']")

                                        ' With no option list, or an empty one, a non-empty value
                                        ' becomes the only real item and is selected.
                                        ' SelectedIndex = -1 clears the previous selection first,
                                        ' because a DropDownList cannot hold two selected items.
                                        If objDDNode Is Nothing And Not sValue = "" Then
                                            oListItem = New ListItem()
                                            oListItem.Value = sValue
                                            oListItem.Text = sValue
                                            With CType(oCtrl, DropDownList)
                                                .Items.Add(oListItem)
                                                .SelectedIndex = -1
                                                oListItem.Selected = True
                                            End With
                                        ElseIf Not objDDNode Is Nothing Then
                                            '---- Refresh Dropdownlist Items from XML
                                            If objDDNode.ChildNodes.Count = 0 And Not sValue = "" Then
                                                oListItem = New ListItem()
                                                oListItem.Value = sValue
                                                oListItem.Text = sValue
                                                With CType(oCtrl, DropDownList)
                                                    .Items.Add(oListItem)
                                                    .SelectedIndex = -1
                                                    oListItem.Selected = True
                                                End With
                                            Else
                                                ' i counts only non-blank options, so it equals each
                                                ' item's index after the leading blank item. For
                                                ' example, options "A", " ", "B" with value "B" get
                                                ' indexes 1 and 2, and index 2 is selected. A value
                                                ' not among the options leaves the first item
                                                ' selected.
                                                i = 0
                                                For j = 0 To objDDNode.ChildNodes.Count - 1
                                                    objDDOpt = objDDNode.ChildNodes(j)
                                                    If Not objDDOpt.InnerText.Trim = "" Then
                                                        i += 1
                                                        oListItem = New ListItem()
                                                        oListItem.Value = objDDOpt.InnerText
                                                        oListItem.Text = objDDOpt.InnerText
                                                        CType(oCtrl, DropDownList).Items.Add(oListItem)
                                                        If oListItem.Value = sValue Then CType(oCtrl, DropDownList).SelectedIndex = i
                                                    End If
                                                    objDDOpt = Nothing
                                                Next
                                            End If
                                        End If

                                    End If


                                Else
                                    ' A cell without an ID and without controls is skipped for
                                    ' this field, including the rerender step.
                                    Continue For
                                End If
                            End If

                            ' Rerender pass: runs only when reRender is set and the state changed
                            ' or the cell holds a picture or link. flag marks the branches that
                            ' replaced or locked controls and so need the cell style reapplied.
                            If reRender And (fgModify Or controlType = 6 Or controlType = 7) Then
                                '---- Produce Grid HTML and Control 
                                flag = False
                                If controlType = 6 Then '圖片
                                    ' The textbox is found by its getId name, and sValue may
                                    ' already be the name set by the eval pass. A state of -1
                                    ' makes the textbox read-only, which also stops its onfocus
                                    ' script being copied to the anchor below.
                                    oCtrl = oCELL.FindControl(sRngName)
                                    If sValue <> "" Then
                                        CType(oCtrl, TextBox).Visible = False
                                    Else
                                        CType(oCtrl, TextBox).Visible = True
                                    End If
                                    If iCtlModify = -1 Then
                                        CType(oCtrl, TextBox).ReadOnly = True
                                    End If
                                    ' The anchor build below repeats the eval pass, including the
                                    ' counter increment and the write-back of sh, rng and state,
                                    ' but leaves sValue2 unchanged.
                                    If sValue <> "" Then
                                        oFldNode = moPicRoot.SelectSingleNode("pic[@name='" & sValue & "']")
                                        If Not oFldNode Is Nothing Then
                                            If oCELL.Controls.Count > 1 Then oCELL.Controls.Remove(oCELL.Controls(1))
                                            '基本一定要指定名字不然沒辦法更新refdoc.xml的定位
                                            ViewState("picNo") += 1
                                            If Left(sValue, 7) <> "picture" Then
                                                eventName = "picture" & ViewState("picNo")
                                                fgNewPic = True
                                            Else
                                                eventName = sValue
                                                fgNewPic = False
                                            End If

                                            Dim HL As New HtmlAnchor
                                            sImg = oFldNode.GetAttribute("path")
                                            sImg = Mid(sImg, InStrRev(sImg, "\") + 1)

                                            '加上圖片並寬高
                                            Dim ImgName As String = ""
                                            Dim ImgStyle As Object = ""
                                            ImgName = "<img src='../chart/" & Server.HtmlEncode(sImg) & "'"
                                            ImgStyle = "style='border:0;"
                                            If CType(oCtrl, Object).style.item("width").ToString() <> "" Then
                                                ImgStyle &= "width:" & CType(oCtrl, Object).style.item("width").ToString() & ";"
                                            End If
                                            If CType(oCtrl, Object).style.item("height").ToString() <> "" Then
                                                ImgStyle &= "height:" & CType(oCtrl, Object).style.item("height").ToString() & ";"
                                            End If

                                            ImgName &= ImgStyle & "'></img>"

                                            With HL
                                                .ID = eventName
                                                .HRef = "../chart/" & sImg
                                                .Target = "_blank"
                                                .InnerHtml = ImgName
                                                .Title = mRm.GetString("00273") '有附加檔案/文件
                                            End With

                                            oCELL.Controls.Add(HL)


                                            If CType(CType(oCELL.Controls(0), TextBox).Attributes("onfocus"), String) <> "" And CType(oCELL.Controls(0), TextBox).ReadOnly = False Then
                                                HL.Attributes.Add("onclick", CType(oCELL.Controls(0), TextBox).Attributes("onfocus"))
                                                oCELL.Attributes.Remove("onclick")
                                                oCELL.Attributes.Add("onclick", CType(oCELL.Controls(0), TextBox).Attributes("onfocus"))
                                            End If

                                            '萬一改變了名字,跟改一下名字及RefDoc資料結構及時反應到Excel上面
                                            If fgNewPic = True Then
                                                oFldNode.SetAttribute("name", eventName)
                                                oChild.SetAttribute("v", eventName)
                                            End If
                                            '依格式代入
                                            sSpanNo = PublicCls.ColCombiner(lRC1) + lRg1.ToString
                                            oFldNode.SetAttribute("sh", CStr(iSectionId))
                                            oFldNode.SetAttribute("rng", sSpanNo)
                                            oFldNode.SetAttribute("state", CStr(1)) '沒有資訊是array把他設成1

                                            CType(oCELL.Controls(0), TextBox).Text = eventName '把存在的Obj 為新的值
                                            '設定準備秀出的值
                                            sValue = eventName

                                        End If

                                    End If

                                ElseIf controlType = 7 Then '檔案連結
                                    ' The same steps apply to file links, using moLinkRoot and the
                                    ' "link" counter, again without a state attribute.
                                    oCtrl = oCELL.FindControl(sRngName)
                                    If sValue <> "" Then
                                        CType(oCtrl, TextBox).Visible = False
                                    Else
                                        CType(oCtrl, TextBox).Visible = True
                                    End If
                                    If iCtlModify = -1 Then
                                        CType(oCtrl, TextBox).ReadOnly = True
                                    End If
                                    If sValue <> "" Then
                                        oFldNode = moLinkRoot.SelectSingleNode("link[@name='" & sValue & "']")
                                        If Not oFldNode Is Nothing Then
                                            If oCELL.Controls.Count > 1 Then oCELL.Controls.Remove(oCELL.Controls(1))
                                            '基本一定要指定名字不然沒辦法更新refdoc.xml的定位
                                            ViewState("linkNo") += 1
                                            If Left(sValue, 4) <> "link" Then
                                                eventName = "link" & ViewState("linkNo")
                                                fgNewPic = True
                                            Else
                                                eventName = sValue
                                                fgNewPic = False
                                            End If

                                            Dim HL As New HtmlControls.HtmlAnchor
                                            sImg = oFldNode.GetAttribute("path")
                                            With HL
                                                If InStr(sImg.ToLower, "http:") > 0 Or InStr(sImg.ToLower, "https:") > 0 Then
                                                    .HRef = sImg
                                                Else
                                                    sImg = Mid(sImg, InStrRev(sImg, "\") + 1)
                                                    .HRef = "../chart/" & sImg
                                                End If

                                                .ID = eventName
                                                .Target = "_blank"
                                                .InnerText = IIf(oFldNode.GetAttribute("display") = "", sImg, oFldNode.GetAttribute("display"))
                                            End With
                                            oCELL.Controls.Add(HL)

                                            If CType(CType(oCELL.Controls(0), TextBox).Attributes("onfocus"), String) <> "" And CType(oCELL.Controls(0), TextBox).ReadOnly = False Then
                                                HL.Attributes.Add("onclick", CType(oCELL.Controls(0), TextBox).Attributes("onfocus"))
                                                oCELL.Attributes.Remove("onclick")
                                                oCELL.Attributes.Add("onclick", CType(oCELL.Controls(0), TextBox).Attributes("onfocus"))
                                            End If

                                            '萬一改變了名字,跟改一下名字及RefDoc資料結構及時反應到Excel上面
                                            If fgNewPic = True Then
                                                oFldNode.SetAttribute("name", eventName)
                                                oChild.SetAttribute("v", eventName)
                                            End If
                                            '依格式代入
                                            sSpanNo = PublicCls.ColCombiner(lRC1) + lRg1.ToString
                                            oFldNode.SetAttribute("sh", CStr(iSectionId))
                                            oFldNode.SetAttribute("rng", sSpanNo)

                                            CType(oCELL.Controls(0), TextBox).Text = eventName '把存在的Obj 為新的值
                                            '設定準備秀出的值
                                            sValue = eventName

                                        End If

                                    End If

                                ElseIf iCtlModify = -1 Then '唯讀
                                    ' Read-only state: textboxes are locked in place, while a
                                    ' dropdown is swapped for a read-only textbox with the same ID
                                    ' so lookups by that ID still find an element.
                                    oCtrl = oCELL.FindControl(sRngName)
                                    sName = oCtrl.GetType.Name.ToLower()
                                    If sName = "textbox" Then
                                        oTx = CType(oCtrl, TextBox)
                                        With oTx
                                            .ReadOnly = True
                                        End With
                                        ' A cell can hold the edit textbox, a second control and a
                                        ' third added control. The third is removed and the first
                                        ' loses its border.
                                        If oCELL.Controls.Count > 1 Then
                                            If oCELL.Controls.Count = 3 Then
                                                oCELL.Controls.RemoveAt(2)                      '新加的(第三個物件)移除
                                                CType(oCELL.Controls(0), TextBox).BorderStyle = BorderStyle.None '還原原本的設定
                                            End If
                                            ' A second textbox is the display companion and is
                                            ' locked and made borderless like the first. Any other
                                            ' second control is removed instead.
                                            oCtrl = oCELL.Controls(1)                       '取得第二個物件
                                            If "textbox" = oCtrl.GetType.Name.ToLower() Then '如果是文字物件，
                                                CType(oCtrl, TextBox).ReadOnly = True       '則把它設成唯獨
                                                CType(oCtrl, TextBox).BorderStyle = BorderStyle.None
                                            Else
                                                oCELL.Controls.RemoveAt(1)                  '如果不是文字物件，則移除
                                                '---- 如果可鈕與文字不同則再加上文字
                                                If sValue <> sValue2 Then
                                                    ' When the display text differs from the value, a
                                                    ' read-only "_a" textbox shows sValue2 and the edit
                                                    ' textbox is hidden by CSS display:none. The edit
                                                    ' textbox is still rendered and keeps its value.
                                                    oSpanTx = New TextBox()
                                                    With oSpanTx
                                                        .ID = sRngName & "_a"
                                                        .BorderStyle = BorderStyle.None
                                                        .ReadOnly = True
                                                    End With
                                                    oSpanTx.Text = sValue2
                                                    oCELL.Controls.Add(oSpanTx)
                                                    CType(oTx, WebControl).Style.Add("display", "none")
                                                    CType(oSpanTx, WebControl).Style.Add("display", "inline")
                                                End If
                                            End If
                                        End If
                                    ElseIf sName = "dropdownlist" Then
                                        With CType(oCtrl, DropDownList)
                                            oTx = New TextBox()
                                            With oTx
                                                .ID = sRngName
                                                .BorderStyle = BorderStyle.None
                                                .ReadOnly = True
                                                .Text = sValue
                                            End With
                                            ' Clear removes the dropdown and everything else in
                                            ' the cell before the read-only textbox goes in. The
                                            ' box shows sValue, with sValue2 in a companion
                                            ' textbox when they differ.
                                            oCELL.Controls.Clear()
                                            oCELL.Controls.Add(oTx)
                                            If sValue <> sValue2 Then
                                                oSpanTx = New TextBox()
                                                With oSpanTx
                                                    .ID = sRngName & "_a"
                                                    .BorderStyle = BorderStyle.None
                                                    .ReadOnly = True
                                                    .Text = sValue2
                                                End With
                                                oCELL.Controls.Add(oSpanTx)
                                                CType(oTx, WebControl).Style.Add("display", "none")
                                                CType(oSpanTx, WebControl).Style.Add("display", "inline")
                                            End If
                                        End With
                                    End If
                                    ' Setting flag makes the style step at the end apply to this
                                    ' cell.
                                    flag = True
                                Else
                                    ' Remaining case: an editable state that changed. A textbox
                                    ' becomes a dropdown only for state 1 and a dropdown becomes a
                                    ' textbox only for state 0; any other combination skips this
                                    ' field.
                                    oCtrl = oCELL.FindControl(sRngName)
                                    sName = oCtrl.GetType.Name.ToLower()
                                    If sName = "textbox" Then
                                        If iCtlModify <> 1 Then Continue For
                                        ' What the textbox currently holds, not the XML value,
                                        ' becomes the value to select, so the text in place
                                        ' survives the conversion.
                                        sValue = CType(oCtrl, TextBox).Text
                                        oCtrl = oCELL.FindControl(sRngName)

                                        '---- convert TextBox to DropDownList, set Same ID for Javascript function and ListItems
                                        objDD = New DropDownList()
                                        oItem = New ListItem()
                                        oItem.Value = ""
                                        oItem.Text = ""
                                        With objDD
                                            .ID = sRngName
                                            .Items.Add(oItem)
                                        End With
                                        ' The option list is built exactly as in the eval pass: a
                                        ' leading blank item, then either the single value or the
                                        ' non-blank options, with i tracking the index to select.
                                        objDDNode = moRcRoot.SelectSingleNode("d/ops[@sn='" & oChild.GetAttribute("sn") & "']")

                                        If objDDNode Is Nothing And Not sValue = "" Then
                                            oItem = New ListItem()
                                            oItem.Value = sValue
                                            oItem.Text = sValue
                                            objDD.Items.Add(oItem)
                                            objDD.SelectedIndex = -1
                                            oItem.Selected = True
                                        ElseIf Not objDDNode Is Nothing Then
                                            If objDDNode.ChildNodes.Count = 0 And Not sValue = "" Then
                                                oItem = New ListItem()
                                                oItem.Value = sValue
                                                oItem.Text = sValue
                                                objDD.Items.Add(oItem)
                                                objDD.SelectedIndex = -1
                                                oItem.Selected = True
                                            Else
                                                i = 0
                                                For j = 0 To objDDNode.ChildNodes.Count - 1
                                                    objDDOpt = objDDNode.ChildNodes(j)
                                                    If Not objDDOpt.InnerText.Trim = "" Then
                                                        i += 1
                                                        oItem = New ListItem()
                                                        oItem.Value = objDDOpt.InnerText
                                                        oItem.Text = objDDOpt.InnerText
                                                        objDD.Items.Add(oItem)
                                                        If oItem.Value = sValue Then objDD.SelectedIndex = i
                                                    End If
                                                    objDDOpt = Nothing
                                                Next
                                            End If
                                        End If

                                        ' Events move over from the old textbox. With only one
                                        ' control, onchange and onfocus are copied only if the
                                        ' textbox was editable. An onchange that contains
                                        ' __doPostBack also hooks SelectedIndexChanged to refresh.
                                        If oCELL.Controls.Count = 1 Then '----Only Textbox
                                            With CType(oCtrl, TextBox)
                                                If Not .ReadOnly Then
                                                    If .Attributes("onchange") <> "" Then
                                                        objDD.Attributes.Add("onchange", .Attributes("onchange"))
                                                        If InStr(.Attributes("onchange"), "__doPostBack") > 0 Then
                                                            AddHandler objDD.SelectedIndexChanged, AddressOf refresh
                                                        End If
                                                    End If
                                                    If .Attributes("onfocus") <> "" Then
                                                        objDD.Attributes.Add("onfocus", .Attributes("onfocus"))
                                                    End If
                                                End If
                                            End With
                                        ElseIf oCELL.Controls.Count > 1 Then
                                            ' With a companion textbox in control 1, editability
                                            ' is judged on the companion, onchange is taken from
                                            ' control 0 and onfocus from control 1.
                                            If oCELL.Controls(1).GetType.Name.ToLower = "textbox" Then
                                                If CType(oCELL.Controls(1), TextBox).ReadOnly = False Then
                                                    onfocusScript = CType(oCELL.Controls(1), TextBox).Attributes("onfocus")
                                                    onchangeCode = CType(oCELL.Controls(0), TextBox).Attributes("onchange")
                                                    If Not onchangeCode = "" Then
                                                        objDD.Attributes.Add("onchange", onchangeCode)
                                                        If InStr(onchangeCode, "__doPostBack") > 0 Then
                                                            AddHandler objDD.SelectedIndexChanged, AddressOf refresh
                                                        End If
                                                    End If
                                                    If Not onfocusScript = "" Then
                                                        ' If "obj_a_onfocus" appears after the first
                                                        ' character, everything before it is dropped, so
                                                        ' "a();obj_a_onfocus(x)" keeps only
                                                        ' "obj_a_onfocus(x)". Mid is 1-based, so the match
                                                        ' itself is kept.
                                                        If InStr(onfocusScript, "obj_a_onfocus") > 1 Then
                                                            onfocusScript = Mid(onfocusScript, InStr(onfocusScript, "obj_a_onfocus"))
                                                        End If
                                                        objDD.Attributes.Add("onfocus", onfocusScript)
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' All old controls go, and the dropdown is left alone in
                                        ' the cell under the same ID.
                                        oCELL.Controls.Clear()
                                        oCELL.Controls.Add(objDD)

                                        flag = True
                                    ElseIf sName = "dropdownlist" Then
                                        ' Only state 0 turns a dropdown into a textbox.
                                        If iCtlModify <> 0 Then Continue For

                                        ' The scripts are read before Clear below drops the
                                        ' dropdown that holds them.
                                        onfocusScript = CType(oCtrl, DropDownList).Attributes("onfocus")
                                        onchangeCode = CType(oCtrl, DropDownList).Attributes("onchange")

                                        '---- convert DropDownList to TextBox
                                        oTx = New TextBox()
                                        With oTx
                                            .ID = sRngName
                                            .BorderStyle = BorderStyle.None
                                            .ReadOnly = False
                                            .Text = sValue
                                        End With
                                        oCELL.Controls.Clear()
                                        oCELL.Controls.Add(oTx)

                                        fgSpan = False

                                        ' A companion display textbox is added only when the
                                        ' template has a st2 style under sts/ss/t2/f2 for this
                                        ' field with t other than '0'. FieldId is placed in the
                                        ' XPath unquoted, so the id is compared as a number.
                                        If moTpRoot.SelectNodes("sts/ss/t2/f2/st2[../@i=" & FieldId & " and @t!='0']").Count > 0 Then
                                            fgSpan = True
                                            oSpanTx = New TextBox()

                                            With oSpanTx
                                                .ID = sRngName & "_a"
                                                .BorderStyle = BorderStyle.None
                                                .ReadOnly = False
                                                .Text = sValue2
                                            End With
                                        End If

                                        ' The onchange moves to the textbox. An onchange that
                                        ' contains __doPostBack also hooks TextChanged to refresh.
                                        If Not onchangeCode = "" Then
                                            CType(oTx, WebControl).Attributes.Add("onchange", onchangeCode)
                                            If InStr(onchangeCode, "__doPostBack") > 0 Then '---- In Cascade when DropDownList change, Enable Postback event, Rerender
                                                AddHandler oTx.TextChanged, AddressOf refresh
                                            End If
                                        End If


                                        If Not onfocusScript = "" Then
                                            CType(oTx, WebControl).Attributes.Add("onfocus", onfocusScript)
                                        End If

                                        If fgSpan Then
                                            ' When no onchange was carried over, a field with a
                                            ' display style gets a vbscript call to setvalbystyle
                                            ' with the field id and control ID.
                                            If onchangeCode = "" Then
                                                '---- Add Textbox Attribute, onchange, for rerendered TextBox
                                                CType(oTx, WebControl).Attributes.Add("onchange", "vbscript:call setvalbystyle(" & FieldId & ",'" & sRngName & "')")
                                            End If
                                            oldOnchange = ""
                                            '---- Add Textbox Attribute, onfocusout, for rerendered TextBox
                                            CType(oTx, WebControl).Attributes.Add("onfocusout", "javascript:document.all('" & sRngName & "_a').style.display='inline';document.all('" & sRngName & "').style.display='none';")
                                            If InStr(onfocusScript, "obj_onfocus") > 0 Then
                                                oldOnchange = Replace(Mid(onfocusScript, InStr(onfocusScript, "obj_onfocus")), "obj_onfocus", "obj_a_onfocus")
                                            End If
                                            '---- Add Textbox Attribute, onfocus, for rerendered TextBox
                                            oldOnchange = "javascript:document.all('" & sRngName & "_a').style.display='none';document.all('" & sRngName & "').style.display='inline';document.all('" & sRngName & "').focus();" & oldOnchange
                                            CType(oSpanTx, WebControl).Attributes.Add("onfocus", oldOnchange)

                                            ' The companion follows the edit box in the cell and
                                            ' starts visible, while the edit box starts hidden.
                                            oCELL.Controls.Add(oSpanTx)
                                            CType(oTx, WebControl).Style.Add("display", "none")
                                            CType(oSpanTx, WebControl).Style.Add("display", "inline")
                                        End If

                                        flag = True
                                    End If
                                End If

                                '---- Grid Style
                                If flag Then
                                    ' Style lookup first wants a cs/c entry whose section, r1 and
                                    ' c1 match this cell exactly. Otherwise it uses the field's
                                    ' shared st1 style under sts/t1/f1. With neither, the cell
                                    ' keeps its current style; otherwise procStyle applies the one
                                    ' found.
                                    oRawStyle = moTpRoot.SelectSingleNode("cs/c/st[../@sh=" & iSectionId.ToString & " and ../@r1=" & lRg1.ToString & " and ../@c1=" & lRC1.ToString & "]")
                                    If oRawStyle Is Nothing Then '若沒有CELL 的ROWSPAN 的則選取 headerstyle 共用
                                        oRawStyle = moTpRoot.SelectSingleNode("sts/t1/f1/st1[../@i=" & FieldId & "]")
                                    End If
                                    If Not oRawStyle Is Nothing Then procStyle(oCELL, oRawStyle)
                                End If

                            End If
                        End If
                    Next
                Next
            Next
        End Sub


    End Class

End Namespace
