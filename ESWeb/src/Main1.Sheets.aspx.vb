' Builds the server-side HTML for a multi-sheet workbook page from XML templates.
' createWindow_newSheet registers each sheet's name and number with the browser and adds a panel
' per sheet. It sizes the sheet's grid from the largest row and column found in the sheet
' definition and several template node sets, then builds the table, an optional ruler and a scroll
' panel. procTable_setTdAttribute copies a field node's display and edit attributes onto a cell
' and records tree references in a client hash, while case_procCell fills grid cells with stored
' values, classes and merges. Grid sizes pass between methods through mlRows and mlCols, and raw
' values are kept per sheet in mArrV.
Imports System
Imports System.Xml
Imports System.Collections
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports ESWeb.inc.DateNum
Imports ESCalculatorCls
Imports ESSaCls
Imports OWC
Imports ESData.std

Partial Public Class Main1
    Inherits System.Web.UI.Page


#Region "變數宣告"

    ''' <summary>
    ''' Row and column counts for the sheet being built; createWindow_newSheet overwrites them for
    ''' each sheet, so they hold that sheet's sizes when createWindow_createTable is called.
    ''' </summary>
    Dim mlRows, mlCols As Long

    ''' <summary>
    ''' Raw cell values indexed as mArrV(sheet)(row)(col) with a zero-based sheet index, accessed
    ''' late-bound; case_procCell writes each template value's v attribute here.
    ''' </summary>
    Private mArrV As ArrayList


    ''' <summary>
    ''' Each copy removes the attribute first, so the node's value replaces whatever the cell
    ''' already carried. Read-only books get only class, s, bt, st and link; writable books also get
    ''' e, sn, mia and tree references.
    ''' </summary>
    Private Sub procTable_setTdAttribute(ByRef td As System.Web.UI.HtmlControls.HtmlGenericControl, ByVal FNode As System.Xml.XmlElement, ByVal clientHash As Hashtable, Optional ByVal expandRC As String = "00")
        Dim f As inc.Field
        ' Stays -1 when the node has no s attribute or an empty one, which also keeps the mia
        ' check below from applying.
        Dim lStyle As Integer = -1 '檢查儲存格格式 2012/9/26 for 帳表不用權限控管
        If Not FNode.Attributes.GetNamedItem("xl") Is Nothing Then
            td.Attributes.Add("class", FNode.GetAttribute("xl"))
        End If

        If Not FNode.Attributes.GetNamedItem("s") Is Nothing Then
            If FNode.GetAttribute("s") <> "" Then
                lStyle = CInt(FNode.GetAttribute("s"))
                ' In a read-only book every non-negative style is forced to -1, so s="2" is
                ' written to the cell as "-1".
                If thisBook.IsReadOnly And lStyle > -1 Then
                    '2012/9/26 for 帳表不用權限控管，故無寫入權限則統一為唯讀
                    lStyle = -1
                End If
                td.Attributes.Remove("s")
                td.Attributes.Add("s", CStr(lStyle))
            End If
        End If
        If thisBook.IsReadOnly Then
            '無寫入權限,則不加之 2012/9/26 for 帳表不用權限控管
        Else
            '有寫入權限,則加入動態RC屬性與百格式屬性 2018/5/18 for 帳表設定不能寫入儲存格
            If expandRC <> "00" Then
                ' "00" is the default, so e is only added when the caller passes any other value.
                td.Attributes.Remove("e")
                td.Attributes.Add("e", expandRC)
            End If
            If Not (FNode.Attributes.GetNamedItem("sn") Is Nothing) Then
                If FNode.GetAttribute("sn") <> "" Then
                    td.Attributes.Remove("sn")
                    td.Attributes.Add("sn", FNode.GetAttribute("sn"))
                End If
            End If
            '顯示單位動態選項為萬份(t2) 千份(t3) 百分比(t1)  2009/11/13
            If (lStyle = 1) Or (lStyle = 2) Or (lStyle = 3) Then
                ' mia is copied only for styles 1 to 3, and only when it equals "1".
                If Not (FNode.Attributes.GetNamedItem("mia") Is Nothing) Then
                    If FNode.GetAttribute("mia") = "1" Then
                        td.Attributes.Remove("mia")
                        td.Attributes.Add("mia", FNode.GetAttribute("mia"))
                    End If
                End If
            End If
            '由fld帶出fld的tree節點值(提供在kpisub.xml模式下,啟用獨立參考(treeSpec)功能 2012/9/27
            f = New inc.Field(FNode)
            ' A field with a tree reference has its sn replaced by "tree,fieldId", overriding any
            ' sn copied above; the same string keys its entry in the treeSpec table inside
            ' clientHash.
            If Not f.tree Is Nothing Then
                td.Attributes.Remove("sn")
                td.Attributes.Add("sn", f.tree & "," & f.fieldId)
                ' treeSpec is created on the first tree-bound field, so clientHash lacks it when
                ' no cell uses a tree.
                If Not clientHash.ContainsKey("treeSpec") Then
                    clientHash.Add("treeSpec", New Hashtable)
                End If
                Dim sHash As Hashtable = CType(clientHash.Item("treeSpec"), Hashtable)
                ' Each key is registered once; later cells with the same tree and field reuse the
                ' first entry and skip recomputing coordinates.
                If Not sHash.ContainsKey(f.tree & "," & f.fieldId) Then
                    Dim tmpStr, tmpAry As String
                    Dim fAry As ArrayList
                    tmpStr = f.tpara
                    tmpAry = ""
                    ' tpara is a comma list of field ids; each is resolved against moTpRoot and
                    ' its coordinates relative to this field's tab are joined with commas. With no
                    ' tpara the coordinate string stays empty.
                    If Not tmpStr Is Nothing Then
                        Dim vItemValue() As String = tmpStr.Split(","c)
                        For Each vItem As String In vItemValue
                            Dim sf As New inc.Field(moTpRoot, vItem)
                            If tmpAry.Length > 0 Then tmpAry &= ","
                            tmpAry &= sf.coordinatesEx(f.tabId)
                        Next
                    End If
                    ' Entry layout is [fieldId, coordinate list].
                    fAry = New ArrayList(2)
                    fAry.Add(f.fieldId)
                    fAry.Add(tmpAry)
                    sHash.Add(f.tree & "," & f.fieldId, fAry)
                    ' sHash is the object already stored under treeSpec, so this reassignment
                    ' keeps the same table in place.
                    clientHash.Item("treeSpec") = sHash
                End If
            End If

        End If

        ' bt and st are copied regardless of write access; case_procCell later reads bt from the
        ' cell to decide whether non-numeric values become "0".
        If Not FNode.Attributes.GetNamedItem("bt") Is Nothing Then
            If FNode.GetAttribute("bt") <> "" Then
                td.Attributes.Remove("bt")
                td.Attributes.Add("bt", FNode.GetAttribute("bt"))
            End If
        End If

        If Not FNode.Attributes.GetNamedItem("st") Is Nothing Then
            If FNode.GetAttribute("st") <> "" Then
                td.Attributes.Remove("st")
                td.Attributes.Add("st", FNode.GetAttribute("st"))
            End If
        End If
        ' Both sides are wrapped in commas so only whole ids match; with LinkFlds "A1,B2" and i
        ' "A", ",A," is not found in ",A1,B2," and no link is added.
        If thisBook.LinkFlds <> "" Then
            If InStr("," & thisBook.LinkFlds & ",", "," & FNode.GetAttribute("i") & ",") > 0 Then
                td.Attributes.Add("link", FNode.GetAttribute("i"))
            End If
        End If

    End Sub


    '讀入萬用表(內容):based on thisBook
    Private Sub case_procCell(Optional ByVal atPageLoad As Boolean = False)
        Dim col1, col2 As Long
        Dim row1, row2 As Long
        Dim csNode, csNode1 As XmlElement
        Dim tmpD As String
        Dim tmpS As String
        Dim tmpInt As Integer

        Dim td1 As HtmlControls.HtmlGenericControl
        Dim td As HtmlControls.HtmlGenericControl

        Dim tmpBool As Boolean


        csNode = moTpRoot.SelectSingleNode("WebContent/cs")
        ' Without a cs section there are no values to place and the grids stay as built.
        If csNode Is Nothing Then
            Exit Sub '無回應格式
        End If

        For Each csNode1 In csNode.ChildNodes
            ' Converts the 1-based sheet number to the 0-based index used in the Panel/Grid ids
            ' and in mArrV; i="2" targets Panel1/Grid1.
            tmpInt = CDbl(csNode1.GetAttribute("i")) - 1
            For Each csNode2 As XmlElement In csNode1.ChildNodes
                row1 = CLng(csNode2.GetAttribute("r1"))
                col1 = CLng(csNode2.GetAttribute("c1"))

                ' A missing end row or column collapses the range to the start cell, so no merge
                ' is applied on that axis.
                If Not csNode2.Attributes.GetNamedItem("r2") Is Nothing Then
                    row2 = CLng(csNode2.GetAttribute("r2"))
                Else
                    row2 = row1
                End If

                If Not csNode2.Attributes.GetNamedItem("c2") Is Nothing Then
                    col2 = CLng(csNode2.GetAttribute("c2"))
                Else
                    col2 = col1
                End If


                ' Finds the sheet's grid through its panel by the ids given when the sheet was
                ' created.
                td1 = CType(Me.PanelTotal.FindControl("Panel" & tmpInt.ToString).FindControl("Grid" & tmpInt.ToString), HtmlControls.HtmlGenericControl)

                '檢查是否屬"隱藏欄"
                If Me.IsPostBack Or (Not atPageLoad) Then
                    ' On postback, or on any call outside page load, a cell whose inf is not "0"
                    ' only gets its merge, with an empty value, and its content is left untouched.
                    If Not csNode2.Attributes.GetNamedItem("inf") Is Nothing Then
                        If csNode2.GetAttribute("inf") <> "0" Then
                            '合併儲存格
                            If row2 > row1 Or col2 > col1 Then setMergeCell(tmpInt, "", td1, row1, col1, row2, col2)

                            Continue For
                        End If
                    End If
                End If

                ' Row and column numbers index the grid's child controls directly, so r1=3, c1=2
                ' is the fourth row control and its third cell.
                td = CType(td1.Controls.Item(CInt(row1)).Controls.Item(CInt(col1)), HtmlControls.HtmlGenericControl)
                If Not csNode2.SelectSingleNode("val") Is Nothing Then
                    ' tmpD is the stored value from v; tmpS is the shown text, falling back to
                    ' tmpD and then to a single space when both are empty.
                    tmpD = CType(csNode2.SelectSingleNode("val"), XmlElement).GetAttribute("v")
                    tmpS = csNode2.SelectSingleNode("val").InnerText
                    If tmpS = "" Then tmpS = tmpD

                    If tmpS = "" Then tmpS = " "
                    '2010/9/1  考慮報表模板百格式在科目模板規範時,
                    '依科目來控制以下的百格式修改之處理
                    If Not td.Attributes("bt") Is Nothing Then
                        ' When the cell's bt is 1, a non-numeric v is stored as "0", while tmpS
                        ' keeps the original display text.
                        tmpBool = CDbl(td.Attributes("bt")) = 1
                    Else
                        tmpBool = False
                    End If

                    If tmpBool Then
                        '如果科目為百格式,但數值為文字
                        If Not IsNumeric(tmpD) Then tmpD = "0"
                    End If

                    ' The raw value goes to the same sheet, row and column used to find the cell.
                    mArrV(tmpInt)(row1)(col1) = tmpD
                    setTdTxt_byTdAtt(td, tmpS)
                Else
                    ' Without a val child nothing is written to mArrV or the cell text, and the
                    ' merge below receives an empty value.
                    tmpD = ""
                    tmpS = " "
                End If

                If Not csNode2.Attributes.GetNamedItem("xl") Is Nothing Then
                    td.Attributes.Add("class", csNode2.GetAttribute("xl"))
                End If

                ' Ranges taller or wider than one cell are merged with tmpD; r1=2, r2=4 merges
                ' three rows.
                If row2 > row1 Or col2 > col1 Then setMergeCell(tmpInt, tmpD, td1, row1, col1, row2, col2)

            Next

        Next
    End Sub

    '創建分頁視窗
    Private Sub createWindow_newSheet(ByRef SNode As XmlElement, ByVal no As Integer, ByVal sheetBtnNo As Integer)
        Dim row2, col2 As Long
        Dim oPanel As Web.UI.WebControls.Panel
        Dim csNode As XmlElement
        Dim sTr As XmlElement
        Dim blnAddHeader As Boolean
        Dim sb As New StringBuilder
        Dim hash As New Hashtable

        hash.Add("sheetName", SNode.Attributes("n").Value.Trim)
        hash.Add("sheetNo", no)

        sb.Append("<SCRIPT LANGUAGE=javascript>")
        sb.Append("addServerProperties(""sheetInfo"",""" & publicCls.toJson(hash, True) & """, true);")
        sb.Append("</SCRIPT>")

        ' The key includes the sheet number, so each sheet registers its own script block carrying
        ' its name and number as JSON.
        Me.RegisterStartupScript("clientcache_sheetinfo" & CStr(no), sb.ToString)

        oPanel = New Web.UI.WebControls.Panel

        With oPanel
            .ID = "Panel" & no.ToString
            .Style.Item("DISPLAY") = "block"
            .Style.Item("VISIBILITY") = "Visible"
            .Attributes.Add("ms_positioning", "FlowLayout")
            .Attributes.Add("btn", CStr(sheetBtnNo))
        End With
        ' The panel is added before the size check, so a sheet with an empty range still has an
        ' empty panel.
        Me.PanelTotal.Controls.Add(oPanel)

        ' Last row and column of the sheet range; r1=1, rn=20 gives row2=20.
        col2 = CLng(SNode.GetAttribute("c1")) + CLng(SNode.GetAttribute("cn")) - 1
        row2 = CLng(SNode.GetAttribute("r1")) + CLng(SNode.GetAttribute("rn")) - 1

        ' A zero end row or column stops here, before the table, ruler, header flag and scroll
        ' panel are added.
        If row2 = 0 Or col2 = 0 Then
            Exit Sub
        End If

        ' Counts are one past the last index so that index row2 is in range; row2=20 gives
        ' mlRows=21.
        mlRows = Math.Max(row2 + 1, 0)
        mlCols = Math.Max(col2 + 1, 0)

        ' Picks the t node for this sheet (sh is 1-based, hence no+1) whose r2 is not smaller than
        ' any sibling's for the same sheet, which is the maximum r2; ties resolve to the first in
        ' document order.
        csNode = moTsNode.SelectSingleNode("t[@sh='" & CStr(no + 1) & "' and not(@r2 < preceding-sibling::t[@sh='" & CStr(no + 1) & "']/@r2) and not(@r2 < following-sibling::t[@sh='" & CStr(no + 1) & "']/@r2)]")
        If Not (csNode Is Nothing) Then
            mlRows = Math.Max(mlRows, CLng(csNode.GetAttribute("r2")))
        End If

        ' Same maximum search on c2, widening mlCols.
        csNode = moTsNode.SelectSingleNode("t[@sh='" & CStr(no + 1) & "' and not(@c2 < preceding-sibling::t[@sh='" & CStr(no + 1) & "']/@c2) and not(@c2 < following-sibling::t[@sh='" & CStr(no + 1) & "']/@c2)]")
        If Not (csNode Is Nothing) Then
            mlCols = Math.Max(mlCols, CLng(csNode.GetAttribute("c2")))
        End If

        ' Here the preceding and following axes search the whole document rather than siblings,
        ' and only pc nodes with a positive value take part; r2, c2, r2_n and c2_n can each grow
        ' the grid.
        If Not moFsRoot Is Nothing Then
            If moFsRoot.ChildNodes.Count > 0 Then
                csNode = moFsRoot.SelectSingleNode(".//pc[@sh='" & CStr(no + 1) & "' and @r2>0 and not(@r2 < preceding::pc[@sh='" & CStr(no + 1) & "' and @r2>0]/@r2) and not (@r2 <following::pc[@sh='" & CStr(no + 1) & "' and @r2>0]/@r2)]")
                If Not csNode Is Nothing Then
                    mlRows = Math.Max(mlRows, CLng(csNode.GetAttribute("r2")))
                End If

                csNode = moFsRoot.SelectSingleNode(".//pc[@sh='" & CStr(no + 1) & "' and @c2>0 and not(@c2 < preceding::pc[@sh='" & CStr(no + 1) & "' and @c2>0]/@c2) and not (@c2 <following::pc[@sh='" & CStr(no + 1) & "' and @c2>0]/@c2)]")
                If Not csNode Is Nothing Then
                    mlCols = Math.Max(mlCols, CLng(csNode.GetAttribute("c2")))
                End If

                csNode = moFsRoot.SelectSingleNode(".//pc[@sh='" & CStr(no + 1) & "' and @r2_n>0 and not(@r2_n < preceding::pc[@sh='" & CStr(no + 1) & "' and @r2_n>0]/@r2_n) and not(@r2_n < following::pc[@sh='" & CStr(no + 1) & "' and @r2_n>0]/@r2_n)]")
                If Not csNode Is Nothing Then
                    mlRows = Math.Max(mlRows, CLng(csNode.GetAttribute("r2_n")))
                End If

                csNode = moFsRoot.SelectSingleNode(".//pc[@sh='" & CStr(no + 1) & "' and @c2_n>0 and not(@c2_n < preceding::pc[@sh='" & CStr(no + 1) & "' and @c2_n>0]/@c2_n) and not(@c2_n < following::pc[@sh='" & CStr(no + 1) & "' and @c2_n>0]/@c2_n)]")
                If Not csNode Is Nothing Then
                    mlCols = Math.Max(mlCols, CLng(csNode.GetAttribute("c2_n")))
                End If
            End If
        End If

        ' The fcsall section repeats the same four maximum searches, so the grid covers every
        ' range any of these sources refers to.
        sTr = moTpRoot.SelectSingleNode("WebContent/fcsall")
        If Not sTr Is Nothing Then
            csNode = sTr.SelectSingleNode(".//pc[@sh='" & CStr(no + 1) & "' and @r2>0 and not(@r2 < preceding::pc[@sh='" & CStr(no + 1) & "' and @r2>0]/@r2) and not (@r2 <following::pc[@sh='" & CStr(no + 1) & "' and @r2>0]/@r2)]")
            If Not csNode Is Nothing Then
                mlRows = Math.Max(mlRows, CLng(csNode.GetAttribute("r2")))
            End If

            csNode = sTr.SelectSingleNode(".//pc[@sh='" & CStr(no + 1) & "' and @c2>0 and not(@c2 < preceding::pc[@sh='" & CStr(no + 1) & "' and @c2>0]/@c2) and not (@c2 <following::pc[@sh='" & CStr(no + 1) & "' and @c2>0]/@c2)]")
            If Not csNode Is Nothing Then
                mlCols = Math.Max(mlCols, CLng(csNode.GetAttribute("c2")))
            End If

            csNode = sTr.SelectSingleNode(".//pc[@sh='" & CStr(no + 1) & "' and @r2_n>0 and not(@r2_n < preceding::pc[@sh='" & CStr(no + 1) & "' and @r2_n>0]/@r2_n) and not(@r2_n < following::pc[@sh='" & CStr(no + 1) & "' and @r2_n>0]/@r2_n)]")
            If Not csNode Is Nothing Then
                mlRows = Math.Max(mlRows, CLng(csNode.GetAttribute("r2_n")))
            End If

            csNode = sTr.SelectSingleNode(".//pc[@sh='" & CStr(no + 1) & "' and @c2_n>0 and not(@c2_n < preceding::pc[@sh='" & CStr(no + 1) & "' and @c2_n>0]/@c2_n) and not(@c2_n < following::pc[@sh='" & CStr(no + 1) & "' and @c2_n>0]/@c2_n)]")
            If Not csNode Is Nothing Then
                mlCols = Math.Max(mlCols, CLng(csNode.GetAttribute("c2_n")))
            End If
        End If

        ' mlRows and mlCols now hold the largest extent from all sources.
        createWindow_createTable(oPanel, no, SNode)

        ' The header defaults to on; a sheet node with children takes it from its first standard
        ' element, where header=1 adds the ruler.
        blnAddHeader = True

        If SNode.ChildNodes.Count > 0 Then
            blnAddHeader = CDbl(CType(SNode.GetElementsByTagName("standard").Item(0), XmlElement).GetAttribute("header")) = 1
        End If

        If blnAddHeader Then createWindow_createRuler(oPanel, no)

        ' mArrHeader gets one flag per sheet that reaches this point, in creation order.
        mArrHeader.Add(blnAddHeader)

        createWindow_createScroll(oPanel, no)

    End Sub

    ''' <summary>
    ''' Adds an empty scrollPanel container with a per-sheet id as the panel's last child, after the
    ''' table and optional ruler.
    ''' </summary>
    Private Function createWindow_createScroll(ByVal oPanel As Web.UI.WebControls.Panel, ByVal no As Integer)
        Dim pnl As Web.UI.WebControls.Panel


        pnl = New Web.UI.WebControls.Panel

        With pnl
            .ID = "pnlScrollPanel" & no.ToString
            .Attributes.Add("class", "scrollPanel")
        End With

        oPanel.Controls.Add(pnl)

    End Function

    ''' <summary>
    ''' Builds an editor bar: a per-sheet panel holding a full-width single-row table whose one cell
    ''' contains an input with class editor; ids carry the sheet number so each sheet's bar is
    ''' distinct.
    ''' </summary>
    Private Function createEditorBar(ByVal oPanel As Web.UI.WebControls.Panel, ByVal no As Integer)
        Dim tb, tr2 As HtmlControls.HtmlGenericControl
        Dim inputText As HtmlControls.HtmlGenericControl
        Dim tdtext As HtmlControls.HtmlGenericControl
        Dim pnl As Web.UI.WebControls.Panel

        pnl = New Web.UI.WebControls.Panel

        With pnl
            .ID = "pnlEditorBarPanel" & no.ToString
            .Attributes.Add("class", "editorBar")
        End With

        oPanel.Controls.Add(pnl)

        tb = New HtmlControls.HtmlGenericControl("table")

        With tb
            .ID = "tbEditorBarContainerTable" & no.ToString
            .Attributes.Add("CellSpacing", 0)
            .Attributes.Add("CellPadding", 0)
            .Style.Add("width", "100%")
        End With

        tr2 = New HtmlControls.HtmlGenericControl("tr")
        inputText = New HtmlControls.HtmlGenericControl("input")
        inputText.Attributes.Add("class", "editor")


        tdtext = New HtmlControls.HtmlGenericControl("td")
        tdtext.Controls.Add(inputText)
        tr2.Controls.Add(tdtext)

        tb.Controls.Add(tr2)

        pnl.Controls.Add(tb)
    End Function


#End Region

End Class
