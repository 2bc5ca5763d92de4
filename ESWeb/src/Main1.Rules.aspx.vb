' Lists the rules that apply to a spreadsheet-style web form in a grid, runs chosen rules against
' its cell values, and then redraws or recalculates the cells they affect. It also applies
' conditional CSS classes and lock areas to the rendered cells and sends page data to the browser
' as startup scripts. Cell values live in mArrV, a list of sheets, each a list of rows, each a
' list of cell strings. case_newArrV builds it from the rendered panels, and the rule, formula and
' format code read it. Cells are found by "Panel"/"Grid" plus a zero-based sheet index, then row
' and column control indexes. saveSession stores the XML roots, mArrV and print settings in
' session state.
Imports System
Imports System.Data
Imports System.Xml
Imports ESSA
Imports System.Web
Imports System.Web.UI
Imports ESWeb.inc

Partial Public Class Main1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Receives the rule input-variable XML built by bindAppRulesGrid, with angle brackets escaped,
    ''' so the client page can read which cells feed which rules.
    ''' </summary>
    Protected WithEvents hidInputVars As System.Web.UI.HtmlControls.HtmlInputHidden

    ''模板xml文档树
    ''数据文档Xml文档树

    ''不同用户的公式允许范围
    ''不同用户的状态
    ''锁定区域
    ''栏目节点
    ''规则引擎计算后，得到的符合规则的规则内的所有输入变量
    Private moRulesInputsRoot As XmlElement

    ''' <summary>
    ''' Writes text into a rendered cell only when the cell is visible; hidden cells keep whatever
    ''' content they already had.
    ''' </summary>
    Private Sub setTdTxt_byTdAtt(ByRef td As HtmlControls.HtmlGenericControl, ByVal txt As String)
        Dim sStyle As String = ""
        If Not td.Attributes("s") Is Nothing Then sStyle = td.Attributes("s")
        Dim _hidden As Boolean = False
        ' A missing "s" attribute leaves sStyle as "", so only the literal "-3" or an inline style
        ' that hides the cell counts as hidden.
        If sStyle = "-3" OrElse td.Style.Item("display") = "none" OrElse td.Style.Item("visibility") = "hidden" Then
            _hidden = True
        End If
        If Not _hidden Then
            ' Encoding comes first, so the <br> and &nbsp; added afterwards reach the browser
            ' as markup and are not escaped. Each space becomes &nbsp; so runs of spaces keep
            ' their width in the cell.
            td.InnerHtml = HttpUtility.HtmlEncode(txt).Replace(vbCrLf, "<br>").Replace(" ", cstEmpty)
        End If
    End Sub

    ''' <summary>
    ''' Evaluates every conditional-format node under WebContent/fcsall against the current cell
    ''' values. It then swaps the CSS class of each matching cell.
    ''' </summary>
    Private Sub calFormatConditions_All()
        Dim nodes As XmlElement = moTpRoot.SelectSingleNode("WebContent/fcsall")
        If nodes Is Nothing OrElse nodes.ChildNodes.Count = 0 Then Return
        Dim res As New ArrayList
        Dim n As XmlElement
        Dim rcid As String = moRcRoot.GetAttribute("i")
        For Each n In nodes
            ' Each call may append Hashtables to res. Each one holds a sheet index "t", row "r",
            ' column "c" and class name "xl" that the loop below consumes.
            ESWeb.calculator.calculator.calFormatConditions(n, res, mArrV, moTsNode, thisConn, rcid, 0, 0)
        Next
        If res.Count > 0 Then
            Dim c As Hashtable
            Dim dg As HtmlControls.HtmlGenericControl
            Dim td As HtmlControls.HtmlGenericControl
            Dim sXl As String = ""
            For Each c In res
                dg = PanelTotal.FindControl("Panel" & c("t")).FindControl("Grid" & c("t"))
                td = dg.Controls(c("r")).Controls(c("c"))
                ' Cells hidden by display:none or marked "-3" are left untouched. For the rest,
                ' the old class is always removed, so an empty "xl" clears the styling instead of
                ' keeping the previous class.
                If td.Style.Item("display") = "none" Then
                Else
                    If td.Attributes("s") = "-3" Then
                        Continue For
                    End If
                    td.Attributes.Remove("class")
                    If c("xl") <> "" Then td.Attributes.Add("class", c("xl"))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills sDoRule with a comma-separated list of rule ids chosen by the case state. It binds the
    ''' rule list to GridRules and, on first load only, builds the input-variable XML. Any failure
    ''' to connect or fetch reports through errWindow and exits, which skips every later step.
    ''' </summary>
    Public Sub bindAppRulesGrid(ByRef sDoRule As String)
        Dim i As Integer
        Dim j As Integer
        Dim oRules As ESCompiler.Rules
        Dim oRule As ESCompiler.Rule
        Dim sIds As String
        Dim sInpuVars As String
        Dim a
        Dim sR As String
        Dim sC As String


        ' Starts empty, so when RcId is empty on an existing case no branch below adds ids and the
        ' caller gets "".
        sDoRule = ""
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim dc As DataColumn

        dc = New DataColumn("Id")
        dt.Columns.Add(dc)
        dc = New DataColumn("Name")
        dt.Columns.Add(dc)

        ' The second GetAll argument selects the rule set: 2 for a new case, 3 or 6 for an
        ' editable existing case, 4 for a read-only one, and 0 for the grid list below.
        If thisBook.IsNewCase Then
            oRules = New ESCompiler.Rules
            If Not (oRules.Connect(thisConn.Server, thisConn.DBName)) Then
                ' Subtracting vbObjectError turns the COM error into the
                ' component's own number. For example, &H80040005 becomes 5.
                errWindow.errDebug(Me, CStr(oRules.errNumber - vbObjectError), oRules.errDescription, True)
                oRules = Nothing
                Exit Sub
            End If
            If Not (oRules.GetAll(thisBook.RtId, CStr(2), thisBook.WiId)) Then
                errWindow.errDebug(Me, CStr(oRules.errNumber - vbObjectError), oRules.errDescription, True)
                oRules = Nothing
                Exit Sub
            End If
            For i = 1 To oRules.Count()
                publicCls.f_appItemToList(oRules.Item(i).Id, sDoRule, ",")
            Next
        Else
            ''已经不是新案了，只有这个节点的处长审核的才显示出来

            If Not (thisBook.RcId = "") And Not thisBook.IsReadOnly Then
                Dim blBind As Boolean = True
                Dim nIsT As Integer = 3

                If Not (thisBook.WiId = "") And Not thisBook.IsReadOnly Then
                    ' For example, a case with a WiId, not read-only and wiState1 = 1 fetches set
                    ' 6; with any other wiState1 it keeps 3.
                    If thisBook.wiState1 = 1 Then
                        nIsT = 6
                    End If
                End If
                If blBind Then
                    oRules = New ESCompiler.Rules
                    If Not (oRules.Connect(thisConn.Server, thisConn.DBName)) Then
                        errWindow.errDebug(Me, CStr(oRules.errNumber - vbObjectError), oRules.errDescription, True)
                        oRules = Nothing
                        Exit Sub
                    End If
                    If Not (oRules.GetAll(thisBook.RtId, CStr(nIsT), thisBook.WiId)) Then
                        errWindow.errDebug(Me, CStr(oRules.errNumber - vbObjectError), oRules.errDescription, True)
                        oRules = Nothing
                        Exit Sub
                    End If
                    For i = 1 To oRules.Count()
                        publicCls.f_appItemToList(oRules.Item(i).Id, sDoRule, ",")
                    Next
                End If
            ElseIf Not thisBook.RcId = "" And thisBook.IsReadOnly Then
                oRules = New ESCompiler.Rules
                If Not (oRules.Connect(thisConn.Server, thisConn.DBName)) Then
                    errWindow.errDebug(Me, CStr(oRules.errNumber - vbObjectError), oRules.errDescription, True)
                    oRules = Nothing
                    Exit Sub
                End If
                If Not (oRules.GetAll(thisBook.RtId, CStr(4), thisBook.WiId)) Then
                    errWindow.errDebug(Me, CStr(oRules.errNumber - vbObjectError), oRules.errDescription, True)
                    oRules = Nothing
                    Exit Sub
                End If
                For i = 1 To oRules.Count()
                    publicCls.f_appItemToList(oRules.Item(i).Id, sDoRule, ",")
                Next
            End If
        End If

        ' This fetch is independent of the branch above and always runs; its rules become the
        ' Id/Name rows shown in GridRules.
        oRules = New ESCompiler.Rules
        If Not (oRules.Connect(thisConn.Server, thisConn.DBName)) Then
            errWindow.errDebug(Me, CStr(oRules.errNumber - vbObjectError), oRules.errDescription, True)
            oRules = Nothing
            Exit Sub
        End If
        If Not (oRules.GetAll(thisBook.RtId, CStr(0), thisBook.WiId)) Then
            errWindow.errDebug(Me, CStr(oRules.errNumber - vbObjectError), oRules.errDescription, True)
            oRules = Nothing
            Exit Sub
        End If

        If oRules.Count() <> 0 Then
            For i = 1 To oRules.Count()
                dr = dt.NewRow()
                oRule = oRules.Item(i)
                dr("Id") = oRule.Id
                dr("Name") = oRule.Name
                dt.Rows.Add(dr)
                oRule = Nothing
            Next

            Dim lstGrid As WebControls.DataGrid = GridRules
            lstGrid.HeaderStyle.BackColor = Drawing.Color.FromName(Application("thBgColor"))

            lstGrid.DataSource = dt
            Try
                lstGrid.DataBind()
                lstGrid.Attributes.Add("style",
                                       "margin-left:15px;border:1px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;width:96%;")
            Catch ex As HttpException
                errWindow.errDebug(Me, ex.ErrorCode, ex.Message, True)
                lstGrid.DataBind()
            End Try
            Dim aCheck As HtmlControls.HtmlAnchor
            ' Looks for the "aSelect" anchor inside the grid's first row, the header, and wires it
            ' to the client selectAll function for this grid.
            aCheck = lstGrid.Controls(0).Controls(0).FindControl("aSelect")
            If Not (aCheck Is Nothing) Then

                aCheck.Attributes.Add("onclick", "javascript:selectAll('" & GridRules.ID & "');return false;")
                aCheck.Attributes.Add("href", "#")
            End If


            lstGrid = Nothing
        End If


        oRules = Nothing
        ' The input-variable XML is built only on the first request; postbacks keep the hidden
        ' field value sent back by the browser.
        If (IsPostBack) Then Exit Sub

        Dim xml As New XmlDocument
        moRulesInputsRoot = xml.CreateElement("allInputVars")
        oRules = New ESCompiler.Rules
        If Not (oRules.Connect(thisConn.Server, thisConn.DBName)) Then
            errWindow.errDebug(Me, CStr(oRules.errNumber - vbObjectError), oRules.errDescription, True)
            oRules = Nothing
            Exit Sub
        End If
        '查找所有授权用户可编辑的、表达式包含输入变量函数的规则
        If Not (oRules.GetAll(thisBook.RtId, "", thisBook.WiId)) Then
            errWindow.errDebug(Me, CStr(oRules.errNumber - vbObjectError), oRules.errDescription, True)
            oRules = Nothing
            Exit Sub
        End If

        Dim oInputVar As XmlElement
        Dim oRuleNode As XmlElement
        For i = 1 To oRules.Count()
            oRule = oRules.Item(i)
            sIds = oRule.InputVars
            If Not (sIds = "") Then
                oRuleNode = xml.CreateElement("InputVars")
                moRulesInputsRoot.AppendChild(oRuleNode)

                oRuleNode.SetAttribute("id", oRule.Id)
                oRuleNode.SetAttribute("rulename", oRule.Name)


                a = Split(sIds, ",")
                For j = 0 To UBound(a)
                    oInputVar = xml.CreateElement("InputVar")
                    Dim k As Integer
                    k = InStr(1, a(j), "[")
                    ' With no "[", k is moved past the end so the whole entry becomes the name and
                    ' Mid returns an empty bt.
                    If k = 0 Then k = Len(a(j)) + 1

                    ' Each entry is a name, then "[", then one character. "X[3]" gives name
                    ' "X" and bt "3". Only one character after the bracket is kept, so "X[12]"
                    ' gives bt "1". An entry without "[" is all name, with an empty bt.
                    sR = Mid(a(j), 1, k - 1)
                    sC = Mid(a(j), k + 1, 1)
                    oInputVar.SetAttribute("name", sR)
                    oInputVar.SetAttribute("bt", sC)
                    oRuleNode.AppendChild(oInputVar)
                Next

            End If
            oRule = Nothing
        Next

        oRules = Nothing
        ' The hidden field is set only when at least one InputVar was produced; otherwise it keeps
        ' its earlier value.
        If moRulesInputsRoot.GetElementsByTagName("InputVar").Count > 0 Then
            hidInputVars.Value = moRulesInputsRoot.OuterXml
            hidInputVars.Value = Replace(Replace(hidInputVars.Value, "<", "&lt;"), ">", "&gt;")
        End If
    End Sub

    ''' <summary>
    ''' Runs the given rules at page load. It first copies the current cell values into the data
    ''' XML, so the rules see what is on screen, then redraws either the whole grid or only the
    ''' changed cells.
    ''' </summary>
    Private Sub AppRules(ByVal ruleIds As String)
        Dim i As Integer
        Dim raiseCaluate As Boolean
        raiseCaluate = False
        Dim arrV1 As New ArrayList
        Dim sFldIds As String
        Dim arrRowOrColIdx As Object
        Dim bReCal As Boolean, bReCalAll As Boolean

        ''1.先将输入变量值放到xml文档中
        Dim inputVarXml As XmlElement = moRcXml.CreateElement("allInputVars")

        ' mArrV is written into moRcRoot before rule_apply, which receives both and may change
        ' them.
        publicCls.makeRcXml(mArrV, moRcRoot, moTpRoot, False, False, bReCal, i, arrRowOrColIdx, False, -1, Nothing)
        ''2.执行规则
        sFldIds = ""
        ' rule_apply fills arrV1 with the changed cells and sFldIds with affected field ids, and
        ' sets bReCalAll when the whole form must be rebuilt.
        ESWeb.Rules.Rules.rule_apply("PageLoad", thisConn.User, ruleIds, inputVarXml, Me,
                                     hidCssFile.Value, moTpRoot, moRcRoot, moLockAreaRoot,
                                     msPrintProp, mArrV, arrV1, raiseCaluate, bReCalAll, sFldIds,
                                     False, 0, "", 0, 0, 0)

        ESBook_getModualRoot()
        ' A full rebuild recreates the window, re-evaluates every cell and then recalculates
        ' formulas that depend on sFldIds. Otherwise only the cells listed in arrV1 are redrawn.
        If (bReCalAll) Then
            createWindow(False)
            Dim str As String = ""
            eValGrid(str)
            calFomulasAfterApprules(sFldIds)
        Else
            eValGrid(arrV1)
        End If
    End Sub

    ''' <summary>
    ''' Collects the formula cells that depend on the given field ids into mhFormulaCells,
    ''' recalculates them into mArrV and redraws only the rows or columns doCalculate reports.
    ''' </summary>
    Private Sub calFomulasAfterApprules(ByVal fldIds As String)
        Rules.Rules.getFomulaCellsAfterApprules(fldIds, moTpRoot, mhFormulaCells)
        If mhFormulaCells.Count > 0 Then
            Dim lstRowOrCol As New ArrayList
            calculator.calculator.doCalculate(mhFormulaCells, Me, moTpRoot, moRcRoot.GetAttribute("i"), moFsRoot,
                                              mArrV, lstRowOrCol)
            If lstRowOrCol.Count() > 0 Then
                eValGrid(lstRowOrCol)
            End If
            ' Clearing after use means the next caller starts with an empty set instead of
            ' recalculating leftover cells.
            mhFormulaCells.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Sends server state to the browser as startup scripts: the cell values, cached properties,
    ''' the ops table and format specs.
    ''' </summary>
    Private Sub forClient_createClientCache()
        Dim script As String

        '2006.7.3
        script = "<script language=JavaScript> arrV=eval(""" & publicCls.toJson(mArrV, True) & """); "

        script = script & " <"
        script = script & "/script>"
        ' Each script uses its own registration key; registering a second script under the same
        ' key would be ignored.
        RegisterStartupScript("arrayScript", script)

        Dim cHash As Hashtable
        If oClientCacheHash.Count > 0 Then
            Dim k As Object
            Dim sBudr As New Text.StringBuilder()
            sBudr.Append("<SCRIPT LANGUAGE=javascript>")
            ' One addServerProperties call is emitted per cache key, with its value serialized as
            ' JSON.
            For Each k In oClientCacheHash.Keys
                sBudr.Append(
                    "addServerProperties(""" & k & """,""" &
                    publicCls.toJson(oClientCacheHash.Item(k), True) & """);")
            Next
            sBudr.Append("</SCRIPT>")

            RegisterStartupScript("clientcache_proctable", sBudr.ToString())
        End If

        'ops操作
        cHash = ESWeb.inc.mainfunc.getOpsHash(moRcRoot)

        If cHash.Count > 0 Then
            Dim sBudr As New Text.StringBuilder()
            sBudr.Append("<script language='javascript'>")
            sBudr.Append("ops=eval(""(" & publicCls.toJson(cHash, True) & ")"");")
            sBudr.Append("</script>")
            Me.Page.RegisterStartupScript("InitDataScript", sBudr.ToString())
        End If

        If Not (moStsRoot Is Nothing) Then
            Dim fs As Object = publicCls.Xml2Json(moStsRoot)

            Dim s As String = "<script language=""JavaScript"">"
            ' The format spec is placed inside single quotes, unlike the double-quoted JSON
            ' strings above.
            s = s & "addServerProperties(""formatSpec"", '" & fs & "');"
            s = s & "</script>"
            RegisterStartupScript("formatSpecScript", s)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds mArrV from the rendered panels in control order, so sheet, row and cell indexes
    ''' match the "Panel"/"Grid" control positions used elsewhere.
    ''' </summary>
    Private Sub case_newArrV()
        mArrV.Clear()
        Dim arrts As ArrayList
        Dim arrtr As ArrayList
        Dim td As HtmlControls.HtmlGenericControl
        Dim pnl As WebControls.Panel
        Dim theV As String
        Dim ts As HtmlControls.HtmlGenericControl
        Dim tr As HtmlControls.HtmlGenericControl

        For Each pnl In PanelTotal.Controls
            ts = pnl.Controls(0).Controls(0)
            arrts = New ArrayList
            mArrV.Add(arrts)
            For Each tr In ts.Controls
                arrtr = New ArrayList
                arrts.Add(arrtr)
                For Each td In tr.Controls
                    '公式单元格需要的是单元格的值，而不是公式字符串
                    If td.Attributes("v") Is Nothing Then
                        theV = td.InnerText
                        If theV = " " Then
                            theV = ""
                        End If
                    Else
                        theV = td.Attributes("v")
                    End If
                    arrtr.Add(theV)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Marks every cell inside each lock area as read-only by setting its "s" attribute to -1.
    ''' </summary>
    Private Sub case_setLockTD()
        Dim r As XmlElement
        If moLockAreaRoot Is Nothing Then Exit Sub
        If moLockAreaRoot.ChildNodes.Count = 0 Then Exit Sub

        Dim r1, c1, r2, c2, i, j As Long
        Dim ns As XmlElement
        Dim td As HtmlControls.HtmlGenericControl
        Dim tbl As HtmlControls.HtmlGenericControl
        Dim iSheet As Integer
        For Each ns In moLockAreaRoot.ChildNodes
            ' The "i" attribute is a one-based sheet number, while the controls use zero-based
            ' indexes. For example, i="2" selects Panel1/Grid1.
            iSheet = CDbl(ns.GetAttribute("i")) - 1
            tbl = PanelTotal.FindControl("Panel" & iSheet.ToString).FindControl("Grid" & iSheet.ToString)
            For Each r In ns.ChildNodes
                r1 = CLng(r.GetAttribute("r1"))
                c1 = CLng(r.GetAttribute("c1"))
                ' A missing r2 or c2 shrinks the range to one row or column. For example, r1=3,
                ' c1=1 and no r2 or c2 locks only row 3, column 1. Ranges include both ends.
                If r.Attributes.GetNamedItem("r2") Is Nothing Then
                    r2 = r1
                Else
                    r2 = CLng(r.GetAttribute("r2"))
                End If
                If r.Attributes.GetNamedItem("c2") Is Nothing Then
                    c2 = c1
                Else
                    c2 = CLng(r.GetAttribute("c2"))
                End If
                For i = r1 To r2
                    For j = c1 To c2
                        td = tbl.Controls(i).Controls(j)
                        If Not (td.Attributes("s") Is Nothing) Then
                            ' Only cells with a non-negative "s" change; cells with no "s" or an
                            ' already negative one keep their value.
                            If CInt(td.Attributes("s")) > -1 Then
                                td.Attributes.Remove("s")
                                td.Attributes.Add("s", -1)
                            End If
                        End If
                    Next
                Next
            Next
        Next
    End Sub

    ''保存数据到session
    Private Sub saveSession()
        '保存数据文件
        If Not thisBook.IsReadOnly Then
            ' Check-in bookkeeping is recorded only on the first request of an editable book, so
            ' postbacks don't reset it.
            If Not IsPostBack Then
                thisBookData.WiIdNeedCheckIn = ""
                If thisBook.WiId <> "" Then thisBookData.WiIdNeedCheckIn = thisBook.WiId

                thisBookData.RcIdNeedCheckIn = ""
                If Not moTpRoot Is Nothing Then
                    ' The record id needs check-in only when the template has fm = 1 and the case
                    ' already exists.
                    If CDbl(moTpRoot.GetAttribute("fm")) = 1 Then
                        '共享
                        If Not thisBook.IsNewCase Then
                            thisBookData.RcIdNeedCheckIn = thisBook.RcId
                        End If
                    End If
                End If

                ''2006.01.03
                ''如果此案是在本节点重新起的，就要把旧案的案号删除
                If thisBook.IsNewCase Then
                    ' For a new case whose template has hasai = 1, the data root's "i" is stored
                    ' as the id to clear.
                    If Not moTpRoot.Attributes.GetNamedItem("hasai") Is Nothing Then
                        If CDbl(moTpRoot.GetAttribute("hasai")) = 1 Then
                            thisBookData.RcIdNeedClearId = moRcRoot.GetAttribute("i")
                        End If
                    End If
                End If
                thisBookData.IsNewCase = thisBook.IsNewCase
            End If
        End If

        If Not moTpRoot Is Nothing Then
            thisBookData.tpXml = publicCls.Encrypt(moTpRoot.OuterXml, publicCls.esSec_op.Tpxml)
        End If

        ' For a new case on first load, the data XML is refreshed from mArrV here. That must
        ' happen before moRcRoot is serialized below, or the stored data would miss the cell
        ' values.
        If thisBook.IsNewCase And Not IsPostBack Then
            publicCls.makeRcXml(mArrV, moRcRoot, moTpRoot, False, False, False, -1, Nothing, False, -1, Nothing)
        End If

        If Not moRcRoot Is Nothing Then
            thisBookData.rcXml = publicCls.Encrypt(moRcRoot.OuterXml, publicCls.esSec_op.Rcxml)
        End If

        If Not moLockAreaRoot Is Nothing Then
            thisBookData.LockArea = publicCls.Encrypt(moLockAreaRoot.OuterXml, publicCls.esSec_op.LockAreaXml)
        End If


        If Not (moRulesInputsRoot Is Nothing) Then
            ' Unlike the other XML roots, the input-variable XML is stored unencrypted.
            thisBookData.inputVars = moRulesInputsRoot.OuterXml
        End If

        thisBookData.arrV = mArrV
        thisBookData.printProp = publicCls.Encrypt(msPrintProp, publicCls.esSec_op.PrintXml)

        Dim bookDatas As Hashtable
        If Session("bookDatas") Is Nothing Then
            bookDatas = New Hashtable
        Else
            bookDatas = Session("bookDatas")
        End If
        Dim sCss As String
        sCss = hidCssFile.Value
        ' The session keeps one book entry per CSS file value; saving again under the same value
        ' replaces the earlier entry.
        If bookDatas.ContainsKey(sCss) Then
            bookDatas(sCss) = thisBookData
        Else
            bookDatas.Add(sCss, thisBookData)
        End If
        Session("bookDatas") = bookDatas
    End Sub

End Class
