Imports System.Xml
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Runtime.InteropServices
Imports ESWeb.publicCls
Imports ESWeb.inc
Imports System.Web.Caching

Partial Public Class Main1
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Resource manager taken from application state on each request; Page_Load binds the page only
    ''' when it is present and passes it to code that needs localized text.
    ''' </summary>
    Public mRm As Resources.ResourceManager
    ''' <summary>
    ''' Connection settings from the session, or a fresh connInfo when the session has none;
    ''' ESBook_init uses its server and database names to read link fields.
    ''' </summary>
    Private thisConn As inc.connInfo
    ''' <summary>
    ''' Template document; ESBook_load fills it from the decrypted session copy on postbacks.
    ''' </summary>
    Private moTpXml As XmlDocument
    Private moTpRoot As XmlElement '主表树
    ''' <summary>
    ''' Record data document; noClear reloads it with the previous version, so moRcRoot may then
    ''' point at a tree no longer attached to it.
    ''' </summary>
    Private moRcXml As XmlDocument
    Private moRcRoot As XmlElement '记录区树
    Private moLockAreaXml As XmlDocument
    Private moLockAreaRoot As XmlElement '锁定区树
    ''' <summary>
    ''' Style node whose xl children list field ids in flds; setFldCss copies each xl id onto those
    ''' fields.
    ''' </summary>
    Private moCssNode As XmlElement  'css数据
    ''' <summary>
    ''' Node of the template that holds the t (table) and f (field) elements; appExpand, setFldCss
    ''' and noClear query it with XPath.
    ''' </summary>
    Private moTsNode As XmlElement '主表树获得结点
    ''' <summary>
    ''' Print properties text; starts empty each request and is set by ESBook_load only when the
    ''' decrypted value is non-empty.
    ''' </summary>
    Private msPrintProp As String '打印相关的属性
    Private thisBook As workBook
    Private thisBookData As inc.bookData
    Private mbLoadedBook As Boolean
    ''' <summary>
    ''' Maps toolbar button ids to "hidden", "show" or "disable"; filled by dealMenu and sent to the
    ''' client as JSON at the end of Page_Load.
    ''' </summary>
    Private maMenus As Hashtable
    Protected WithEvents GridRules As DataGrid
    Protected WithEvents hidSelRules As HtmlInputHidden
    Protected WithEvents hidCssFile As HtmlInputHidden

    ''' <summary>
    ''' The page's entry: opens the book on the first request (restores it from the session on a
    ''' postback), draws it, fills, locks and calculates it, places and draws its charts, applies the
    ''' rules at load, and hands it to the client and to the session.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        mRm = CType(Application("RM"), Resources.ResourceManager)
        ' IIf evaluates both branches, so a new connInfo is built even when the session already
        ' has one; only the session value is kept in that case.
        thisConn = CType(IIf(Session("conn") Is Nothing, New inc.connInfo, Session("conn")), inc.connInfo)
        moTpXml = New XmlDocument
        moRcXml = New XmlDocument
        moLockAreaXml = New XmlDocument
        msPrintProp = ""
        ' Collections are recreated on every request, so nothing from a previous request leaks in
        ' except what ESBook_load restores from ViewState and the session.
        mArrV = New ArrayList
        mArrHeader = New ArrayList
        oClientCacheHash = New Hashtable
        mhAutoPostbackCells = New Hashtable
        mhFormulaCells = New Hashtable
        maMenus = New Hashtable
        ' A postback restores the book from ViewState and the session; a first request reads the
        ' query string and creates the book, stopping early (no rendering, no saveSession) when
        ' ESBook_new fails.
        If IsPostBack Then
            ESBook_load()
        Else
            ESBook_init()
            If Not ESBook_new() Then Exit Sub
            ' ViewState keeps the workBook for later postbacks, where ESBook_load casts it back;
            ' the type must be serializable for this to work.
            ViewState("thisBook") = thisBook
        End If
        createWindow(Not IsPostBack)
        createCssFile()
        ' eValGrid collects rule ids into sRules as a comma list; they are merged with the bound
        ' rules below.
        Dim sRules As String = ""
        eValGrid(sRules)
        case_setLockTD()
        calFomulasOnPageLoad(thisBook.IsNewCase)
        calFormatConditions_All()
        getErrorFormula()
        case_getAutoPostbackCells()
        If Not moChartsRoot Is Nothing Then
            chartCLs.setChartsObj(Me, moChartsRoot, moBkRoot)
            chartCLs.setCharts(moChartsRoot, mArrV)
        End If
        Dim sDoRule As String = ""
        bindAppRulesGrid(sDoRule)
        ' Split can yield empty entries from leading, trailing or doubled commas; those are
        ' skipped so only real ids reach sDoRule.
        For Each sRule As String In sRules.Split(","c)
            If sRule <> "" Then publicCls.f_appItemToList(sRule, sDoRule, ",")
        Next
        ' Rules run at load only on the first request, so a postback does not apply them a second
        ' time.
        If Not IsPostBack And sDoRule <> "" Then AppRules(sDoRule)
        dealMenu()
        If thisBook.ForbidCopy Then forbidCopy()
        forClient_createClientCache()
        forClient_setClnActiveBookAtt()
        forClient_makeCellMap()
        ' dealMenu must have filled maMenus before this point, because the map is serialized here
        ' into the startup script that calls addServerProperties on the client.
        RegisterStartupScript("menus", "<script language=javascript>addServerProperties(""menus"",""" & publicCls.toJson(maMenus, True) & """);</script>")
        ' Runs last so the session holds the state left by every earlier step of this load.
        saveSession()
    End Sub

    Public Sub appExpand()
        Dim lCount, lLastRNum, lIdx, lTmpIdx As Long
        Dim lTmp As Integer
        Dim moRslist As XmlNodeList
        Dim moRNode, moPNode As XmlElement
        Dim moRslistA As XmlNodeList
        Dim moRNodeA As XmlElement
        Dim lNum As Long
        Dim moEptr As XmlElement
        Dim sDirection As String

        '应用规则扩展
        If Not moRcRoot Is Nothing Then
            ' Only tables whose s attribute differs from 0 expand; t elements without s do not
            ' match, because comparing a missing attribute yields false in XPath.
            moRslistA = moTsNode.SelectNodes("t[@s!=0]")
            For Each moRNodeA In moRslistA
                sDirection = moRNodeA.GetAttribute("s")
                ' For row expansion, rn holds the number of record rows; when it is absent, the
                ' child count is used and then written back, so later calls reuse the same value.
                If sDirection = "1" Then '行扩展
                    moPNode = moRcRoot.SelectSingleNode("d/t[@i='" & moRNodeA.GetAttribute("i") & "']")
                    If Not moPNode Is Nothing Then
                        If moPNode.Attributes("rn") Is Nothing Then
                            lLastRNum = moPNode.ChildNodes.Count
                            moPNode.SetAttribute("rn", lLastRNum)
                        Else
                            lLastRNum = CType(moPNode.GetAttribute("rn"), Long)
                        End If
                    Else
                        lLastRNum = 0
                    End If
                    ' Template rows of the table; e.g. r1=3, r2=5 gives 3 rows, and with rn=7 the
                    ' form grows by 4 rows. When records fit (lTmp <= 0), nothing changes.
                    lTmpIdx = (CType(moRNodeA.GetAttribute("r2"), Long) - CType(moRNodeA.GetAttribute("r1"), Long)) + 1
                    lTmp = lLastRNum - lTmpIdx
                    If lTmp > 0 Then
                        Call publicCls.expandForm(moTpRoot, moLockAreaRoot, moRNodeA, "r", lTmp, msPrintProp, 0, False, moRcRoot)
                        ' Expansion rewrites the template, so the cached roots are derived again
                        ' before the next table is read.
                        Call ESBook_getModualRoot()
                    End If
                ElseIf sDirection = "2" Then '列扩展
                    moPNode = moRcRoot.SelectSingleNode("d/t[@i='" & moRNodeA.GetAttribute("i") & "']")
                    If Not moPNode Is Nothing Then
                        If moPNode.Attributes("rn") Is Nothing Then
                            lLastRNum = moPNode.ChildNodes.Count
                            moPNode.SetAttribute("rn", lLastRNum)
                        Else
                            lLastRNum = CType(moPNode.GetAttribute("rn"), Long)
                        End If
                    Else
                        lLastRNum = 0
                    End If
                    ' Same rule for columns: c1=2, c2=4 gives 3 template columns, and rn=5 adds 2.
                    lTmpIdx = (CType(moRNodeA.GetAttribute("c2"), Long) - CType(moRNodeA.GetAttribute("c1"), Long)) + 1
                    lTmp = lLastRNum - lTmpIdx
                    If lTmp > 0 Then
                        Call publicCls.expandForm(moTpRoot, moLockAreaRoot, moRNodeA, "c", lTmp, msPrintProp, 0, False, moRcRoot)
                        Call ESBook_getModualRoot()
                    End If
                ElseIf sDirection = "3" Then '双向扩展
                    moPNode = moRcRoot.SelectSingleNode("d/t[@i='" & moRNodeA.GetAttribute("i") & "']")
                    If Not moPNode Is Nothing Then
                        With moPNode
                            ' Two-way tables keep row and column counts separately in rn1 and rn2;
                            ' when the table has no record node, both are 0 and nothing expands.
                            lLastRNum = CType(.GetAttribute("rn1"), Long)
                            lIdx = CType(.GetAttribute("rn2"), Long)
                        End With
                    Else
                        lLastRNum = 0
                        lIdx = 0
                    End If
                    ' Fields marked hm=2 are taken off the template row span. E.g. r1=2, r2=6 with
                    ' two such fields gives (6-2)-2+1 = 3 rows; rn1=5 then adds 2 rows.
                    lTmpIdx = (CType(moRNodeA.GetAttribute("r2"), Long) - CType(moRNodeA.GetAttribute("r1"), Long)) - moTsNode.SelectNodes("t/f[../@i='" & moRNodeA.GetAttribute("i") & "' and @hm=2]").Count + 1
                    lTmp = lLastRNum - lTmpIdx
                    If lTmp > 0 Then
                        Call publicCls.expandForm(moTpRoot, moLockAreaRoot, moRNodeA, "r", lTmp, msPrintProp, 0, False, moRcRoot)
                        Call ESBook_getModualRoot()
                    End If
                    ' Columns are computed after the row expansion and its refreshed roots, with
                    ' hm=1 fields taken off the column span and compared with rn2.
                    lTmpIdx = (CType(moRNodeA.GetAttribute("c2"), Long) - CType(moRNodeA.GetAttribute("c1"), Long)) - moTsNode.SelectNodes("t/f[../@i='" & moRNodeA.GetAttribute("i") & "' and @hm=1]").Count + 1
                    lTmp = lIdx - lTmpIdx
                    If lTmp > 0 Then
                        Call publicCls.expandForm(moTpRoot, moLockAreaRoot, moRNodeA, "c", lTmp, msPrintProp, 0, False, moRcRoot)
                        Call ESBook_getModualRoot()
                    End If
                End If
            Next
        End If


    End Sub


    Private Sub setFldCss()
        Dim sFlds As String = ""
        Dim oFlds
        Dim l, m As Long
        Dim sXl As String
        Dim oRs As XmlNodeList
        Dim oTmp As XmlElement

        If moCssNode Is Nothing Then
        Else
            ' Only xl entries with a non-empty flds list are used; each id in that comma list is
            ' looked up among the template fields.
            oRs = moCssNode.SelectNodes("xl[@flds!='']")
            For Each oTmp In oRs
                sXl = oTmp.Attributes("id").Value
                ' The xl id is read into sXl before oTmp is reused in the inner loop; For Each
                ' still takes its next item from the enumerator of oRs.
                sFlds = oTmp.GetAttribute("flds")
                oFlds = sFlds.Split(",")
                m = UBound(oFlds)
                For l = 0 To m
                    oTmp = moTsNode.SelectSingleNode("t/f[@i='" & oFlds(l) & "']")
                    ' Tags the field with its style id so later rendering can find the style by
                    ' field.
                    oTmp.SetAttribute("xl", sXl)
                Next
            Next
        End If

    End Sub

    '将初始化的操作放到单独的函数中，以便简化初始化的子程序
    Private Sub ESBook_init()
        ' Data binding runs only when the resource manager was found in application state.
        If Not mRm Is Nothing Then
            Page.DataBind()
        End If

        thisBook.RtId = IIf(Request.QueryString("repref") Is Nothing, "", Request.QueryString("repref"))
        thisBook.RcId = IIf(Request.QueryString("rcId") Is Nothing, "", Request.QueryString("rcId"))
        thisBook.WiId = IIf(Request.QueryString("wiId") Is Nothing, "", Request.QueryString("wiId"))
        thisBook.Flag = Request.QueryString("flag")
        thisBook.WiNo = ""
        thisBook.TaskName = ""
        thisBook.Para = Request.ServerVariables.Item("QUERY_STRING")
        thisBook.AepUrl = IIf(Request.QueryString("aepUrl") Is Nothing, "", Request.QueryString("aepUrl"))
        ' IsLink is true whenever the isLink parameter is present, whatever its value.
        thisBook.IsLink = IIf(Request.QueryString("isLink") Is Nothing, False, True)


        ' Branch order decides read-only mode: a non-linked request with the session flag dowi is
        ' editable; otherwise a work item id makes it read-only; flag R is read-only and flag Q
        ' editable; without isReadOnly it is read-only; else only isReadOnly=1 makes it read-only.
        ' E.g. wiId=5&isReadOnly=0 is read-only via the work-item branch.
        If Not thisBook.IsLink And Not Session.Item("dowi") Is Nothing Then
            thisBook.IsReadOnly = False
        ElseIf thisBook.WiId <> "" Then
            thisBook.IsReadOnly = True
        ElseIf Not thisBook.Flag Is Nothing AndAlso thisBook.Flag = "R" Then
            thisBook.IsReadOnly = True
        ElseIf Not thisBook.Flag Is Nothing AndAlso thisBook.Flag = "Q" Then
            thisBook.IsReadOnly = False
        ElseIf Request.QueryString("isReadOnly") Is Nothing Then
            thisBook.IsReadOnly = True
        Else
            thisBook.IsReadOnly = (Request.QueryString("isReadOnly") = 1)
        End If

        ' Work-item permissions, new-case state and copy lock start off; later code may turn them
        ' on.
        thisBook.CanSaveTempWi = False
        thisBook.CanUntreadWi = False
        thisBook.IsNewCase = False
        thisBook.IsWiStart = False
        thisBook.ForbidCopy = False

        ' The copy lock is on only when the noCopy app setting exists and equals 1.
        If System.Configuration.ConfigurationSettings.AppSettings("noCopy") Is Nothing = False AndAlso System.Configuration.ConfigurationSettings.AppSettings("noCopy") = 1 Then
            thisBook.ForbidCopy = True
        End If

        ' Tip delay defaults to 5000 and is replaced only by a numeric tipDelay app setting.
        thisBook.TipDelay = 5000
        If System.Configuration.ConfigurationSettings.AppSettings("tipDelay") Is Nothing = False AndAlso IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("tipDelay")) Then
            thisBook.TipDelay = CLng(System.Configuration.ConfigurationSettings.AppSettings("tipDelay"))
        End If

        ' Link fields of the template named by repref are read through a table object connected
        ' with the session connection info.
        Dim oTs As New ESData.ESTable
        oTs.Connect(thisConn.Server, thisConn.DBName)
        thisBook.LinkFlds = oTs.getLinkFld(thisBook.RtId)
        oTs = Nothing

        thisBook.QryOnly = False
        thisBook.PopupPresaveWindow = False
    End Sub

    Private Sub dealMenu()
        Dim gridItem As DataGridItem
        ' Read-only books hide every edit button; the print and schedule rules below still apply.
        If thisBook.IsReadOnly Then
            dealMenu_hideAllBtn()
        Else
            ' Query-only mode hides the edit buttons, then shows the query button again and
            ' preselects every rule in the grid.
            If thisBook.QryOnly Then
                dealMenu_hideAllBtn()
                If maMenus.ContainsKey("btnQry") = True Then
                    maMenus("btnQry") = "show"
                End If

                If GridRules.Items.Count > 0 Then
                    Dim stmp As String
                    stmp = ""
                    For Each gridItem In GridRules.Items
                        If Not CType(gridItem.FindControl("C"), HtmlInputCheckBox) Is Nothing Then
                            CType(gridItem.FindControl("C"), HtmlInputCheckBox).Checked = True
                            ' Each checked rule id is appended with a leading comma; Mid(stmp, 2)
                            ' drops the first one, so ",4,7" becomes "4,7".
                            stmp = stmp & "," & (CType(gridItem.FindControl("hidId"), HtmlInputHidden)).Value
                        End If
                    Next
                    hidSelRules.Value = Mid(stmp, 2)
                End If
            Else
                ' Hashtable.Add throws on a duplicate key, so this branch adds keys only on the
                ' path where dealMenu_hideAllBtn was not called.
                maMenus.Add("btnQry", "hidden")
                If thisBook.WiId <> "" Then
                    If Not thisBook.CanSaveTempWi Then
                        maMenus.Add("btnSaveTempWi", "hidden")
                    End If
                    If Not thisBook.CanUntreadWi Then
                        maMenus.Add("btnUntreadWi", "hidden")
                    End If
                Else
                    maMenus.Add("btnSaveTempWi", "hidden")
                    maMenus.Add("btnUntreadWi", "hidden")
                End If
            End If
            '分配规则
            If GridRules.Items.Count > 0 Then
                If maMenus.ContainsKey("btnAppRules") = True Then
                    maMenus("btnAppRules") = "show"
                End If
            Else
                If maMenus.ContainsKey("btnQry") = True Then
                    maMenus("btnAppRules") = "disable"
                Else
                    maMenus.Add("btnAppRules", "disable")
                End If
            End If
        End If

        ' Print buttons are disabled when printing is not allowed; the Item lookup returns Nothing
        ' for a missing key, choosing between Add and overwrite so Add never meets a duplicate.
        If thisBook.canPrintCase = False Then
            If maMenus.Item("tbtn_print") Is Nothing Then
                maMenus.Add("tbtn_print", "disable")
            Else
                maMenus.Item("tbtn_print") = "disable"
            End If
            If maMenus.Item("tbtn_print_preview") Is Nothing Then
                maMenus.Add("tbtn_print_preview", "disable")
            Else
                maMenus.Item("tbtn_print_preview") = "disable"
            End If
            If maMenus.Item("tbtn_print_custom") Is Nothing Then
                maMenus.Add("tbtn_print_custom", "disable")
            Else
                maMenus.Item("tbtn_print_custom") = "disable"
            End If
        End If
        ' The schedule button is hidden when the book is not opened for a work item.
        If thisBook.WiId = "" Then
            maMenus.Add("btnSchedule", "hidden")
        End If
    End Sub

    '将不是只读时的菜单隐藏部分隐藏
    Sub dealMenu_hideAllBtn()
        ' Uses Add, so it must run on a map that does not yet hold these five keys; dealMenu calls
        ' it first on the map Page_Load has just created.
        maMenus.Add("btnSave", "hidden")
        maMenus.Add("btnQry", "hidden")
        maMenus.Add("btnSaveTempWi", "hidden")
        maMenus.Add("btnUntreadWi", "hidden")
        maMenus.Add("btnAppRules", "disable")
    End Sub

    Public Sub forbidCopy()
        Dim oAttr As AttributeCollection

        ' Assumes the page's third control is the HtmlForm; the cast fails if the markup puts
        ' something else there.
        oAttr = CType(Controls.Item(2), HtmlForm).Attributes
        ' Form handlers cancel the context menu, selection, copy, cut and key presses through
        ' window.event, and move focus to the print toolbar button on selection and key presses.
        oAttr.Add("oncontextmenu", "window.event.returnValue=false")
        oAttr.Add("onselectstart", "toolbar1.items.get(""tbtn_print"").focus();window.event.returnValue = false")
        oAttr.Add("oncopy", "window.event.returnValue = false")
        oAttr.Add("oncut", "window.event.returnValue = false")
        oAttr.Add("onkeydown", "toolbar1.items.get(""tbtn_print"").focus();window.event.returnValue = false")
        oAttr = Nothing

        Dim sTmp As String
        sTmp = ""
        ' The same blocking is bound at document level using script blocks with FOR and EVENT
        ' attributes, a binding style used by older Internet Explorer.
        sTmp += "<SCRIPT LANGUAGE=javascript FOR=document EVENT=oncontextmenu>"
        sTmp += " document_oncontextmenu()"
        sTmp += "</SCRIPT>"
        sTmp += "<SCRIPT ID=clientEventHandlersJS LANGUAGE=javascript>"
        sTmp += "function document_oncontextmenu() {window.event.returnValue=false}"
        sTmp += "</SCRIPT>"
        sTmp += "<SCRIPT LANGUAGE=javascript FOR=document EVENT=onselectstart>"
        sTmp += " document_onselectstart()"
        sTmp += "</SCRIPT>"
        sTmp += "<SCRIPT ID=clientEventHandlersJS LANGUAGE=javascript>"
        sTmp += "function document_onselectstart() {toolbar1.items.get(""tbtn_print"").focus();window.event.returnValue = false}"
        sTmp += "</SCRIPT>"
        sTmp += "<SCRIPT LANGUAGE=javascript FOR=document EVENT=onkeydown>"
        sTmp += " document_onkeydown()"
        sTmp += "</SCRIPT>"
        sTmp += "<SCRIPT ID=clientEventHandlersJS LANGUAGE=javascript>"
        sTmp += "function document_onkeydown() {toolbar1.items.get(""tbtn_print"").focus();window.event.returnValue = false}"
        sTmp += "</SCRIPT>"
        RegisterStartupScript("nocopybody", sTmp)
    End Sub

    Private Function ESBook_load() As Boolean

        '取得 book 整体信息
        thisBook = CType(ViewState.Item("thisBook"), workBook)

        '获取数据
        Dim hstbook As Hashtable = CType(Session("bookDatas"), Hashtable)
        ' The book data is found in the session's bookDatas table under the value posted back in
        ' hidCssFile, so that hidden field must carry the same key that was used when the data was
        ' stored.
        thisBookData = CType(hstbook.Item(hidCssFile.Value), inc.bookData)
        ' Template and record XML are stored encrypted and each is decrypted with its own
        ' operation kind before parsing.
        moTpXml.LoadXml(Decrypt(thisBookData.TpXml, esSec_op.Tpxml))
        moTpRoot = moTpXml.DocumentElement
        moRcXml.LoadXml(Decrypt(thisBookData.RcXml, esSec_op.RcXml))
        moRcRoot = moRcXml.DocumentElement

        ' Lock area and print properties are optional; each is loaded only when present and
        ' non-empty after decryption.
        If Not thisBookData.LockArea Is Nothing Then
            Dim sLockAreaXML As String
            sLockAreaXML = Decrypt(thisBookData.LockArea, esSec_op.LockAreaXml)

            If sLockAreaXML.Length > 0 Then
                moLockAreaXml.LoadXml(sLockAreaXML)
                moLockAreaRoot = moLockAreaXml.DocumentElement
            End If
        End If

        If Not thisBookData.printProp Is Nothing Then
            Dim sPrintProp As String

            sPrintProp = Decrypt(thisBookData.printProp, esSec_op.printXml)
            If sPrintProp.Length > 0 Then
                msPrintProp = sPrintProp
            End If
        End If

        ' Derives the sub-roots (such as moTsNode) from the freshly loaded documents; code run
        ' later in Page_Load relies on them.
        Call ESBook_getModualRoot()

        mbLoadedBook = True

        ' Returns False in every case; Page_Load ignores the result.
        Return False
    End Function

    Public Function noClear() As Boolean
        Dim iRow As Short
        Dim iCol As Short
        Dim lFldId As Long
        Dim lTblId As Long
        Dim iTmp As Short
        Dim moEptr As XmlElement
        Dim moRslist As XmlNodeList
        Dim moRNode As XmlElement
        Dim moPNode, moFNode2, moRNodeM As XmlElement
        Dim moRslist2 As XmlNodeList
        Dim sTmp As String
        Dim moFNode3 As XmlElement
        Dim moFNode As XmlElement
        Dim moLastRoot As XmlElement
        Dim oTm As XmlElement

        '保留项
        '记录区=记录区+快照区
        '添加快照区
        If moRcRoot Is Nothing Or moTpRoot Is Nothing Then
        Else

            '读取上一版数据
            moRcXml.LoadXml(Decrypt(Session("lastRcXml"), esSec_op.RcXml))
            ' LoadXml replaces the content of moRcXml with the previous version from the session;
            ' moRcRoot still refers to the current record tree, which receives the copied values.
            moLastRoot = moRcXml.DocumentElement

            ' All copied tables go under a d element of the current record tree, created if
            ' missing.
            moPNode = moRcRoot.SelectSingleNode("d")
            If moPNode Is Nothing Then
                moPNode = moRcRoot.OwnerDocument.CreateElement("d")
                moRcRoot.AppendChild(moPNode)
            End If

            Try
                ' Each template field marked nc=1 keeps its value from the previous version; the
                ' handling depends on the expansion kind s of its table.
                moRslist = moTsNode.SelectNodes("t/f[@nc=1]")
                For Each moRNode In moRslist
                    moRNodeM = moRNode.ParentNode
                    lTblId = CType(moRNodeM.GetAttribute("i"), Long)
                    iTmp = CType(moRNodeM.GetAttribute("s"), Short)
                    If iTmp = 0 Then
                        lFldId = CType(moRNode.GetAttribute("i"), Long)
                        ' Fixed tables (s=0) have one row: the field is looked up by id in any
                        ' row, and copied only when its value is non-empty.
                        moFNode3 = moLastRoot.SelectSingleNode("d/t/r/f[@i=" & lFldId & "]")

                        If Not moFNode3 Is Nothing Then
                            sTmp = moFNode3.GetAttribute("v")
                            If sTmp <> "" Then
                                moEptr = moPNode.SelectSingleNode("t[@i='" & lTblId & "']")
                                If moEptr Is Nothing Then
                                    ' Missing table and row nodes are built as shallow clones of
                                    ' the previous version's nodes, keeping their attributes but
                                    ' no children.
                                    moEptr = CType(moFNode3.ParentNode.ParentNode.CloneNode(False), XmlElement)
                                    moPNode.AppendChild(moEptr)
                                End If
                                moFNode2 = moEptr.SelectSingleNode("r")
                                If moFNode2 Is Nothing Then
                                    moFNode2 = CType(moFNode3.ParentNode.CloneNode(False), XmlElement)
                                    moEptr.AppendChild(moFNode2)
                                End If

                                moFNode = moFNode2.SelectSingleNode("f[@i=" & lFldId & "]")
                                If moFNode Is Nothing Then
                                    moFNode = CType(moFNode3.CloneNode(False), XmlElement)
                                    moFNode2.AppendChild(moFNode)
                                Else
                                    ' An existing field is replaced by a deep copy of the previous
                                    ' field, so its value and children follow the previous
                                    ' version.
                                    moFNode2.ReplaceChild(moFNode3.Clone, moFNode)
                                End If
                            End If
                        End If
                    ElseIf iTmp = 1 Or iTmp = 2 Then
                        If iTmp = 1 Then
                            ' Row-expanding tables (s=1) are scanned over r1..r2 rows and
                            ' column-expanding ones (s=2) over c1..c2; e.g. c1=2, c2=4 checks rows
                            ' n=1 to 3.
                            iCol = CType((CType(moRNodeM.GetAttribute("r2"), Double) - CType(moRNodeM.GetAttribute("r1"), Double)) + 1, Short)
                        Else
                            iCol = CType((CType(moRNodeM.GetAttribute("c2"), Double) - CType(moRNodeM.GetAttribute("c1"), Double)) + 1, Short)
                        End If

                        For iRow = 1 To iCol
                            lFldId = CType(moRNode.GetAttribute("i"), Long)
                            moFNode3 = moLastRoot.SelectSingleNode("d/t/r/f[@i='" & lFldId & "' and ../@n='" & iRow & "']")
                            If Not moFNode3 Is Nothing Then
                                sTmp = moFNode3.GetAttribute("v")
                                If sTmp <> "" Then
                                    moEptr = moPNode.SelectSingleNode("t[@i='" & lTblId & "']")
                                    If moEptr Is Nothing Then
                                        moEptr = CType(moFNode3.ParentNode.ParentNode.CloneNode(False), XmlElement)
                                        moPNode.AppendChild(moEptr)
                                    End If

                                    moFNode2 = moEptr.SelectSingleNode("r[@n='" & iRow & "']")
                                    If moFNode2 Is Nothing Then
                                        moFNode2 = CType(moFNode3.ParentNode.CloneNode(False), XmlElement)
                                        moEptr.AppendChild(moFNode2)
                                    End If

                                    moFNode = moFNode2.SelectSingleNode("f[@i=" & lFldId & "]")
                                    If moFNode Is Nothing Then
                                        moFNode = CType(moFNode3.CloneNode(False), XmlElement)
                                        moFNode2.AppendChild(moFNode)
                                    Else
                                        moFNode2.ReplaceChild(moFNode3.Clone, moFNode)
                                    End If
                                End If
                            End If
                        Next
                    ElseIf iTmp = 3 Then
                        ' Two-way tables count every cell: rows times columns, e.g. r1=1, r2=2,
                        ' c1=1, c2=3 gives 6 numbered rows to check; empty values are copied too.
                        iCol = CType((CType(moRNodeM.GetAttribute("r2"), Double) - CType(moRNodeM.GetAttribute("r1"), Double) + 1) * (CType(moRNodeM.GetAttribute("c2"), Double) - CType(moRNodeM.GetAttribute("c1"), Double) + 1), Short)
                        For iRow = 1 To iCol
                            lFldId = CType(moRNode.GetAttribute("i"), Long)
                            moFNode3 = moLastRoot.SelectSingleNode("d/t/r/f[@i='" & lFldId & "' and ../@n='" & iRow & "']")
                            If Not moFNode3 Is Nothing Then
                                moEptr = moPNode.SelectSingleNode("t[@i='" & lTblId & "']")
                                If moEptr Is Nothing Then
                                    moEptr = CType(moFNode3.ParentNode.ParentNode.CloneNode(False), XmlElement)
                                    moPNode.AppendChild(moEptr)
                                End If

                                moFNode2 = moEptr.SelectSingleNode("r[@n='" & iRow & "']")
                                If moFNode2 Is Nothing Then
                                    ' A new row is a deep copy whose field values are all blanked,
                                    ' so only retained fields end up with values.
                                    moFNode2 = CType(moFNode3.ParentNode.CloneNode(True), XmlElement)
                                    moEptr.AppendChild(moFNode2)
                                    For Each moFNode In moFNode2
                                        moFNode.SetAttribute("v", "")
                                    Next
                                End If

                                moFNode = moFNode2.SelectSingleNode("f[@i=" & lFldId & "]")
                                If moFNode Is Nothing Then
                                    moFNode = CType(moFNode3.CloneNode(False), XmlElement)
                                    moFNode2.AppendChild(moFNode)
                                Else
                                    moFNode2.ReplaceChild(moFNode3.Clone, moFNode)
                                End If
                            End If
                        Next
                    End If
                Next

            Catch ex As COMException
                ' A COMException during copying is reported through errWindow instead of ending
                ' the request.
                errWindow.errDebug(Me, ex.ErrorCode, ex.Message & ex.TargetSite.Name, True)
            End Try

            ' True means the copy ran; when either root is missing the function returns its
            ' default, False.
            noClear = True

        End If
    End Function
End Class
