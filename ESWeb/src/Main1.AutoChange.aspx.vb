' Finds the sheet cells that must be flagged or recalculated when the workbook page loads, then
' writes the calculated results into the generated HTML grid. Three collectors (rules, chart data
' sources and format conditions) pass each affected cell to pushInHashTable, using the values 2, 4
' and 8 respectively. setTdAtt_AutoChg copies the entries of mhAutoPostbackCells into an auto
' attribute on the matching grid cells. calFomulasOnPageLoad first gathers formula cells into the
' shared mhFormulaCells through getFomulaCellsOnPageLoad and getFormulaCellsInRC. It then hands
' them to doCalculate, lets eValGrid render the results, and clears the set.
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail
Imports Microsoft.Web.UI.WebControls
Imports System.Xml

Imports System.Runtime.InteropServices

Partial Class Main1
    Inherits System.Web.UI.Page

    '放置需要计算的单元格
    Private mhFormulaCells As Hashtable
#Region "des"
    '获取通过规则修改的单元格
    Private Sub getAutoChgByRule()
        Dim col1, col2 As Long
        Dim row1, row2 As Long

        Dim col, row As Long

        Dim oNodes As XmlNodeList
        Dim oNode As XmlElement
        Dim iSh As Integer
        Dim strRules As String
        ' Each f element with a non-empty rules attribute under a t node of moTsNode describes a
        ' cell or a strip of cells, and every cell in it is passed to pushInHashTable with the
        ' value 2.
        oNodes = moTsNode.SelectNodes("t/f[@rules!='']")
        For Each oNode In oNodes
            iSh = CInt(oNode.GetAttribute("sh"))
            strRules = oNode.GetAttribute("rules")
            row1 = oNode.GetAttribute("r1")
            col1 = oNode.GetAttribute("c1")
            ' Start from a single cell. The parent t's s attribute, and for s=3 the field's hm
            ' attribute, decides whether r2 or c2 widens it.
            row2 = row1
            col2 = col1

            ' Example: with s=1, r1=3, r2=5 and c1=2 the loops below visit (3,2), (4,2) and (5,2),
            ' while s=0 leaves only (r1,c1). For s=3, hm values 0 and 2 widen the columns and hm=1
            ' widens the rows.
            Select Case CType(oNode.ParentNode, XmlElement).GetAttribute("s")
                Case 0
                Case 1
                    row2 = oNode.GetAttribute("r2")
                Case 2
                    col2 = oNode.GetAttribute("c2")
                Case 3
                    Select Case oNode.GetAttribute("hm")
                        Case 0
                            col2 = oNode.GetAttribute("c2")
                        Case 1
                            row2 = oNode.GetAttribute("r2")
                        Case 2
                            col2 = oNode.GetAttribute("c2")
                    End Select
            End Select

            ' The bounds come straight from the attributes, so an r2 below r1 yields no cells.
            For row = row1 To row2
                For col = col1 To col2
                    pushInHashTable(iSh, row, col, 2)
                Next
            Next
        Next
    End Sub
    '获取通过图表数据源，自动更新的单元格
    Private Sub getAutoChgByChart()
        Dim col1, col2 As Long
        Dim row1, row2 As Long

        Dim iSh As String
        Dim col, row As Long

        Dim oNodes As XmlNodeList
        Dim oNode As XmlElement
        ' There is nothing to collect without a chart root or with an empty one.
        If moChartsRoot Is Nothing OrElse moChartsRoot.ChildNodes.Count = 0 Then Exit Sub


        Try
            ' Series captions of type 0 are single cells. Their sheet attribute is zero-based, so
            ' 1 is added to get the one-based sheet number used elsewhere; for example, sheet="0"
            ' gives 1.
            oNodes = moChartsRoot.SelectNodes("chart/datasource/series/caption[@type=0]")
            For Each oNode In oNodes
                iSh = CDbl(oNode.Attributes("sheet").Value) + 1
                row = oNode.GetAttribute("r1")
                col = oNode.GetAttribute("c1")
                pushInHashTable(iSh, row, col, 4)
            Next
            ' Any item of type 0, at any depth, contributes its whole rectangle r1..r2 by c1..c2,
            ' each cell passed with 4.
            oNodes = moChartsRoot.SelectNodes(".//item[@type=0]")
            For Each oNode In oNodes
                iSh = CDbl(oNode.Attributes("sheet").Value) + 1
                row1 = oNode.GetAttribute("r1")
                col1 = oNode.GetAttribute("c1")
                row2 = oNode.GetAttribute("r2")
                col2 = oNode.GetAttribute("c2")
                For row = row1 To row2
                    For col = col1 To col2
                        pushInHashTable(iSh, row, col, 4)
                    Next
                Next
            Next
        Catch oE As XmlException
            ' An XML error is reported with its line number and any other error with a fixed code,
            ' both through errWindow.errDebug, instead of being thrown to the caller.
            errWindow.errDebug(Me, oE.LineNumber, oE.Message, True)
        Catch oEx As System.Exception
            errWindow.errDebug(Me, "-2558", oEx.Message, True)
        End Try
    End Sub
    '通过格式条件判断获取修改的单元格
    Private Sub getAutoChgByFmtCondition()
        Dim col1, col2 As Integer
        Dim row1, row2 As Integer

        Dim col, row As Integer
        Dim rowRng, colRng As Integer

        Dim oNodes As XmlNodeList
        Dim oNode, onode1 As XmlElement
        Dim iSh As String

        ' Format conditions are read from WebContent/fcsall of the template, and with none there
        ' is nothing to do.
        Dim oFcsRoot As XmlElement = moTpRoot.SelectSingleNode("WebContent/fcsall")
        If oFcsRoot Is Nothing OrElse oFcsRoot.ChildNodes.Count = 0 Then Exit Sub


        Try
            ' First pass: every cell of each range whose condition set contains an fc of type 1 is
            ' passed with 8.
            oNodes = oFcsRoot.SelectNodes("fcs/rng[../fc/@type=1]")
            '获取所有该规则作用的单元格
            For Each oNode In oNodes
                iSh = oNode.Attributes("sh").Value
                row1 = oNode.GetAttribute("r1")
                col1 = oNode.GetAttribute("c1")
                row2 = oNode.GetAttribute("r2")
                col2 = oNode.GetAttribute("c2")
                For row = row1 To row2
                    For col = col1 To col2
                        pushInHashTable(iSh, row, col, 8)
                    Next
                Next
            Next

            ' Second pass: every pc element anywhere under fcsall adds the cells that its
            ' condition refers to.
            oNodes = oFcsRoot.GetElementsByTagName("pc")
            '获取所有该规则符合条件的单元格
            For Each oNode In oNodes
                ' The range that owns this pc is the rng child of the pc's great-grandparent.
                onode1 = CType(oNode.ParentNode.ParentNode.ParentNode.SelectSingleNode("rng"), XmlElement)
                iSh = oNode.Attributes("sh").Value
                ' For a range covering more than one cell, getParamsRng works out the referenced
                ' area separately for each cell (rowRng, colRng) of the range, filling the four
                ' bounds. For example, a range of rows 2..4 in one column calls it three times. A
                ' single-cell range uses the pc's own r1..c2 directly.
                If CType(onode1.GetAttribute("r2"), Long) > CType(onode1.GetAttribute("r1"), Long) _
                   Or CType(onode1.GetAttribute("c2"), Long) > CType(onode1.GetAttribute("c1"), Long) Then
                    row1 = onode1.GetAttribute("r1")
                    col1 = onode1.GetAttribute("c1")
                    row2 = onode1.GetAttribute("r2")
                    col2 = onode1.GetAttribute("c2")
                    For rowRng = row1 To row2
                        For colRng = col1 To col2
                            Dim iR1CdtCol, iR1CdtRow, iR1CdtCol2, iR1CdtRow2 As Integer
                            Call calculator.calculator.getParamsRng(onode1, oNode, rowRng, colRng, _
                                                         iR1CdtRow, iR1CdtCol, _
                                                         iR1CdtRow2, iR1CdtCol2, False, False)
                            For row = iR1CdtRow To iR1CdtRow2
                                For col = iR1CdtCol To iR1CdtCol2
                                    pushInHashTable(iSh, row, col, 8)
                                Next
                            Next
                        Next
                    Next
                Else
                    row1 = oNode.GetAttribute("r1")
                    col1 = oNode.GetAttribute("c1")
                    row2 = oNode.GetAttribute("r2")
                    col2 = oNode.GetAttribute("c2")
                    For row = row1 To row2
                        For col = col1 To col2
                            pushInHashTable(iSh, row, col, 8)
                        Next
                    Next
                End If


            Next
        Catch oE As XmlException
            errWindow.errDebug(Me, oE.LineNumber, oE.Message, True)
        Catch oEx As System.Exception
            errWindow.errDebug(Me, "-2558", oEx.Message, True)
        End Try
    End Sub
    '设置自该动回传的标记自由隙
    Private Sub setTdAtt_AutoChg()
        '需要重新安装属性为auto的TD
        Dim iSh, row, col As Integer
        Dim it As IEnumerator
        Dim itm As Object
        ' There is nothing to update when no cell is registered.
        If mhAutoPostbackCells.Count = 0 Then Exit Sub

        'itm.value=val; itm.key=key
        it = mhAutoPostbackCells.GetEnumerator
        While it.MoveNext
            itm = it.Current
            ' Each key is split by parseId into sheet, row and column, and the entry's value
            ' becomes the auto attribute.
            calculator.calculator.parseId(itm.key, iSh, row, col)
            ' Any lookup that fails, such as a missing panel or an index beyond the grid's
            ' controls, is skipped, and the loop continues with the next entry.
            Try
                ' Sheet numbers are one-based while panel and grid ids are zero-based, so sheet 1
                ' maps to Panel0 and Grid0.
                Dim oPanel As Control = Me.PanelTotal.FindControl("Panel" & (iSh - 1).ToString)
                Dim oGrid As HtmlContainerControl = CType(oPanel.FindControl("Grid" & (iSh - 1).ToString), HtmlContainerControl)
                ' Row and column are positions among child controls: the row picks the grid's
                ' child, and the column picks that row's child.
                Dim otd As HtmlContainerControl = CType(oGrid.Controls(row).Controls(col), HtmlContainerControl)
                ' Removing the attribute first leaves exactly one auto attribute, holding the new
                ' value.
                otd.Attributes.Remove("auto")
                otd.Attributes.Add("auto", itm.value)
            Catch
            End Try
        End While
    End Sub
#End Region 'des
    ''' <summary>
    ''' mhFormulaCells must already exist before this runs. The calculation runs only when at least
    ''' one cell was gathered, and doCalculate returns its results in arrControlResult for eValGrid
    ''' to write.
    ''' </summary>
    Private Sub calFomulasOnPageLoad(ByVal NewCase As Boolean)
        getFomulaCellsOnPageLoad(NewCase)
        If mhFormulaCells.Count > 0 Then
            Dim arrControlResult As New ArrayList
            Call calculator.calculator.doCalculate(mhFormulaCells, Me, moTpRoot, moRcRoot.GetAttribute("i"), moFsRoot, mArrV, arrControlResult)
            '将计算结果写到页面上
            Call eValGrid(arrControlResult)
            ' Clearing the set afterwards lets the next calculation start empty.
            mhFormulaCells.Clear()
        End If

    End Sub
    ''' <summary>
    ''' Fills mhFormulaCells with cell id to formula entries; NewCase selects which sources are
    ''' scanned. Each Add is guarded by a ContainsKey check or follows one, because Hashtable.Add
    ''' throws on a duplicate key.
    ''' </summary>
    Private Sub getFomulaCellsOnPageLoad(ByVal NewCase As Boolean)

        Dim c, ci, ri As Long
        Dim iSh, t, s As Integer
        Dim r1, c1 As Long
        Dim itrNodes As XmlNodeList
        Dim oNode, oTNode As XmlElement
        Dim oRcNodes As XmlNodeList
        Dim oRNode, oVNode, oFNode As XmlElement

        Dim i As Long
        Dim sId As String
        Dim strTId As String
        Dim oTsNode As inc.Table
        Dim sVal As String
        ' Without formulas, nothing is gathered.
        If moFsRoot Is Nothing Then Exit Sub
        If moFsRoot.ChildNodes.Count = 0 Then Exit Sub

        ' Only template cells with fs=1 and no inf attribute are taken. The sheet number comes
        ' from the parent cssh element's i attribute.
        itrNodes = moTpRoot.SelectNodes("WebContent/cs/cssh/c[@fs=1 and not(@inf)]")
        Dim iIh As Integer
        For Each oNode In itrNodes
            iSh = CType(CType(oNode.ParentNode, XmlElement).GetAttribute("i"), Integer)
            r1 = oNode.GetAttribute("r1")
            c1 = oNode.GetAttribute("c1")
            sId = calculator.calculator.joinId(iSh, r1, c1)
            If Not mhFormulaCells.ContainsKey(sId) Then
                ' XPath compares these attributes as numbers, so the match is an rc on the same
                ' sheet whose rectangle contains the cell. For example, row 5, column 3 on sheet 2
                ' matches sh='2', r1=4, r2=6, c1=1, c2=3.
                oRNode = CType(moFsRoot.SelectSingleNode("fm/rcs/rc[@sh='" & iSh.ToString & "' and  @r1<=" & r1.ToString & " and @r2>=" & r1.ToString _
                 & " and @c1<=" & c1.ToString & " and @c2>=" & c1.ToString & "]"), XmlElement)
                If Not oRNode Is Nothing Then
                    mhFormulaCells.Add(sId, calculator.calculator.getFormulaDeep(r1, c1, oRNode))
                Else
                    s = 1
                End If
                ' When the case is not new, each such cell is also passed, together with the set,
                ' to getNeedCalCellsByParam.
                If Not NewCase Then
                    calculator.calculator.getNeedCalCellsByParam(iSh, r1, c1, moFsRoot, mhFormulaCells)

                End If
            End If
        Next
        If NewCase Then
            ' For a new case, rc elements without pc children are expanded cell by cell.
            oRcNodes = moFsRoot.SelectNodes("fm/rcs/rc[count(pc)=0]")
            For Each oRNode In oRcNodes
                getFormulaCellsInRC(oRNode)
            Next


            ' Next, for each table whose s is not 3, every recorded f in moRcRoot with a non-empty
            ' v is mapped back to its template field to find its sheet cell.
            itrNodes = moTsNode.SelectNodes("t[@s!=3]")
            For Each oTNode In itrNodes
                strTId = oTNode.GetAttribute("i")
                t = CInt(oTNode.GetAttribute("s"))
                oRcNodes = moRcRoot.SelectNodes("d/t/r/f[../../@i=" & strTId & " and @v!='']")
                For Each oVNode In oRcNodes
                    sId = oVNode.GetAttribute("i")
                    oFNode = CType(oTNode.SelectSingleNode("f[@i=" & sId & "]"), XmlElement)
                    iSh = CInt(oFNode.GetAttribute("sh"))
                    '行列是从1开始
                    r1 = CLng(oFNode.GetAttribute("r1"))
                    c1 = CLng(oFNode.GetAttribute("c1"))
                    ' For s=1 the record's n moves the row down, and for s=2 it moves the column
                    ' right; for example, r1=10 with n=3 gives row 12. s=0 keeps the template
                    ' position.
                    Select Case t
                        Case 0
                            '横向
                            '增行，只有公式changeValue相应地改，计算时要先计算公式才计算规则
                        Case 1
                            '纵向
                            r1 = r1 + CLng(CType(oVNode.ParentNode, XmlElement).Attributes("n").Value) - 1
                        Case 2
                            '斜向
                            c1 = c1 + CLng(CType(oVNode.ParentNode, XmlElement).Attributes("n").Value) - 1
                    End Select
                    calculator.calculator.getNeedCalCellsByParam(iSh, r1, c1, moFsRoot, mhFormulaCells)
                Next

            Next

            ' Finally, every template cell with a stored value that is neither empty nor "0" is
            ' passed on as well.
            itrNodes = moTpRoot.SelectNodes("WebContent/cs/cssh/c[not(@inf) and ./val[@v!='' and @v!='0']]")
            For Each oNode In itrNodes
                iSh = CType(CType(oNode.ParentNode, XmlElement).GetAttribute("i"), Integer)
                r1 = oNode.GetAttribute("r1")
                c1 = oNode.GetAttribute("c1")
                calculator.calculator.getNeedCalCellsByParam(iSh, r1, c1, moFsRoot, mhFormulaCells)

            Next
        Else
            ' When the case is not new, every rc is expanded, with or without pc.
            oRcNodes = moFsRoot.SelectNodes("fm/rcs/rc")

            For Each oRNode In oRcNodes
                getFormulaCellsInRC(oRNode)
            Next

            'getAutoChgByFmtCondition 时，应用的格式条件的单元格
            '加到hashFormulas中
            If Not (thisBookData.fldLstAtAppRules Is Nothing) AndAlso thisBookData.fldLstAtAppRules <> "" Then
                Rules.Rules.getFomulaCellsAfterApprules(thisBookData.fldLstAtAppRules, moTpRoot, mhFormulaCells)
                thisBookData.fldLstAtAppRules = Nothing
            End If
        End If
    End Sub
    '加载页面时填表，取没有到过rc中的一些公式
    Private Sub getFormulaCellsInRC(ByVal oRcNode As XmlElement)
        Dim iSh As Integer
        Dim r1, c1, r2, c2 As Long
        Dim row, col As Long
        Dim sId As String

        ' Walks the rc's rectangle r1..r2 by c1..c2 on sheet sh.
        With oRcNode
            iSh = CType(.GetAttribute("sh"), Integer)
            c1 = CLng(.GetAttribute("c1"))
            r1 = CLng(.GetAttribute("r1"))
            c2 = CLng(.GetAttribute("c2"))
            r2 = CLng(.GetAttribute("r2"))
            For row = r1 To r2
                For col = c1 To c2
                    sId = calculator.calculator.joinId(iSh, row, col)
                    ' A cell is added only if it is not already in the set and its current value
                    ' in mArrV (zero-based sheet, then row, then column) is empty or "0". Cells
                    ' that already hold a value therefore keep it.
                    If Not mhFormulaCells.ContainsKey(sId) AndAlso (mArrV(iSh - 1)(row)(col) = "" Or mArrV(iSh - 1)(row)(col) = "0") Then
                        mhFormulaCells.Add(sId, calculator.calculator.getFormulaDeep(row, col, oRcNode))
                        calculator.calculator.getNeedCalCellsByParam(iSh, row, col, moFsRoot, mhFormulaCells)
                    End If
                Next
            Next
        End With
    End Sub

    ''' <summary>
    ''' Each result is a Hashtable whose t, r and c give grid, row and column, bt the cell kind and
    ''' v the value, with optional txt, f, s, mia and sn.
    ''' </summary>
    Private Sub eValGrid(ByVal arrResult As ArrayList)
        Dim ht As Hashtable
        Dim iType As Integer
        Dim iStat As Integer
        Dim oGrid As HtmlGenericControl
        Dim otd As HtmlGenericControl
        Dim it As IEnumerator = arrResult.GetEnumerator
        Dim sTxt As String = ""
        Dim sFld As String
        While it.MoveNext
            ht = CType(it.Current, Hashtable)
            ' t is used unchanged as the panel and grid suffix.
            oGrid = CType(Me.PanelTotal.FindControl("Panel" & ht("t")).FindControl("Grid" & ht("t")), HtmlGenericControl)
            otd = CType(oGrid.Controls(ht("r")).Controls(ht("c")), HtmlGenericControl)

            ' Hidden cells, and cells whose s attribute is -3, are left as they are.
            If otd.Style.Item("display") = "none" Then Continue While
            If otd.Attributes.Item("s") = "-3" Then Continue While

            iType = CInt(ht("bt"))

            iStat = 0
            If ht.ContainsKey("s") Then iStat = CInt(ht("s"))
            '-------------处理表达式 ....）
            If iType = 6 Then
                ' Kind 6 inserts a picture and kind 7 a link; every other kind gets text.
                eval_insertPic(ht("v"), otd, oGrid, ht("t"), ht("r"), ht("c"), iStat)
            ElseIf iType = 7 Then
                eval_insertLink(ht("v"), otd, oGrid, ht("t"), ht("r"), ht("c"), iStat)
            Else
                If ht.ContainsKey("txt") Then
                    sTxt = ht("txt")
                    ' Empty text becomes one space, which is then rendered as &nbsp;, so the cell
                    ' is not left empty.
                    If sTxt.Length = 0 Then sTxt = " "

                    '为javascript(附于<td>中的)作界面有效信息判断之用
                    otd.InnerHtml = HttpUtility.HtmlEncode(sTxt).Replace(vbCrLf, "<br>").Replace(" ", "&nbsp;")
                    ' When the field is listed in LinkFlds, the text becomes a link to
                    ' openLink.aspx that carries the field and the URL-encoded value.
                    If ht.ContainsKey("f") Then
                        sFld = ht("f")
                        If Me.thisBook.LinkFlds <> "" Then
                            ' Wrapping both sides in commas matches whole names only. With
                            ' LinkFlds "a,bc", field "b" looks for ",b," in ",a,bc," and finds
                            ' nothing.
                            If InStr("," & Me.thisBook.LinkFlds & ",", "," & sFld & ",") > 0 Then
                                otd.InnerHtml = "<a href='../RequestUrl/openLink.aspx?fld=" & sFld & "&v=" & Server.UrlEncode(ht("v")) & "' target=_blank>" & HttpUtility.HtmlEncode(sTxt) & "</a>"
                            End If
                        End If
                    End If
                End If
            End If
            If ht.ContainsKey("s") Then
                iStat = ht("s")
                If iStat <> 0 Then
                    ' A nonzero status replaces the cell's s attribute unless the cell already
                    ' carries a negative s, which is kept.
                    If otd.Attributes("s") Is Nothing OrElse CType(otd.Attributes("s"), Double) >= 0 Then
                        'To avoid bug (this cell has a update flag)
                        otd.Attributes.Remove("s")
                        otd.Attributes.Add("s", iStat)
                        ' Statuses 1, 2 and 3 also copy mia, but only when it is "1".
                        If iStat = 1 Or iStat = 2 Or iStat = 3 Then
                            If ht.ContainsKey("mia") AndAlso ht("mia") = "1" Then   'Have macro policy run-result reference
                                otd.Attributes.Remove("mia")
                                otd.Attributes.Add("mia", ht("mia"))
                            End If
                        End If
                    End If

                End If
            End If

            ' sn is copied whenever it is present, whatever the status.
            If ht.ContainsKey("sn") Then
                otd.Attributes.Remove("sn")
                otd.Attributes.Add("sn", ht("sn"))
            End If

        End While
    End Sub

End Class
