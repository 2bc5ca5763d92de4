Option Explicit On 

Imports ESBasic
Imports System.Resources
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports ESWeb.inc

Namespace Appfunc
Partial Public Class haveDone
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the detail-table label and grid pairs that newDetailTable adds below the main grid;
    ''' setDbGrid clears it before rebuilding them, so only the current selection's details remain.
    ''' </summary>
    Protected WithEvents panelMain As System.Web.UI.WebControls.Panel
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents btnGo As System.Web.UI.WebControls.Button
    Protected WithEvents dbGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnGotoCond As System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtCurPage As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblRecordNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblCurPage As System.Web.UI.WebControls.Label
    Protected WithEvents lblLast As System.Web.UI.WebControls.Label
    Protected WithEvents btnFirst As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnLast As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNext As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblNext As System.Web.UI.WebControls.Label
    Protected WithEvents btnPre As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblPre As System.Web.UI.WebControls.Label
    Protected WithEvents lblFirst As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Set on every Page_Load to this page's relative path and passed as the aepUrl query value in
    ''' the redirects built by dbGrid1_ItemCommand and btnGotoCond_Click.
    ''' </summary>
    Dim aepUrl As String
    Public mRm As ResourceManager
    Dim thisConn As connInfo
    Public mName As String '语言
    ''' <summary>
    ''' msOrdByFld and miOrdBy are filled by publicCls.getOrderInfo from a stored sort string. They
    ''' are shared by the main grid and every detail grid, so each call of setDbGrid or
    ''' newDetailTable overwrites them before querying.
    ''' </summary>
    Dim msOrdByFld As String = ""     '排序字段
    Dim miOrdBy As Long = 0   '1: 升序    2: 降序 
    ''' <summary>
    ''' Read from the noCopy app setting; when it is 1, dbGrid1_ItemDataBound opens the view link
    ''' through window.open instead of a plain href with a blank target.
    ''' </summary>
    Dim miNoCopy As Integer = 0
    Dim mIMaxLen As Int32 = 50
    ''' <summary>
    ''' Becomes True only when the HeaderStyleWrap setting is numeric and equals 0; non-numeric or
    ''' missing values leave it False.
    ''' </summary>
    Dim mbStyleWrap As Boolean = False
    Dim miFixCol As Integer = 5
    ''' <summary>
    ''' Taken from Session("tid") in setDbGrid; 0 selects the plain work-item list, and any other
    ''' value selects the template-table path.
    ''' </summary>
    Dim miTid As Integer = 0 'tid

    ''' <summary>
    ''' Passed to publicCls.gridItemDataBound for every bound row; showGrid then reads its largest
    ''' numeric entry to size dbGrid1 when the style does not fix the width.
    ''' </summary>
    Private varrayList As New ArrayList '保存列宽
    ''' <summary>
    ''' Loaded from Session("GridStyleStructure") in Page_Load; showGrid, DataStyleSet and
    ''' grid_itemDataBound all read it, so it must be set before setDbGrid runs.
    ''' </summary>
    Dim thisstyle As styleInfo

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    ''' <summary>
    ''' Runs before Page_Load: it loads the shared ResourceManager and the UI culture name. When
    ''' resources are missing it reports the error and returns before reading the session
    ''' connection, so thisConn stays Nothing.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 该调用是 ASP.NET Web 窗体设计器所必需的。
        '不要删除或移动它。
        InitializeComponent()

        mRm = CType(Application("RM"), System.Resources.ResourceManager)
        mName = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower()
        '进行null的判断
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available." & "<p>" & "Please contact the administrator.", True)
            Exit Sub
        End If

        ' May be Nothing when the session has no connection; Page_Load checks Session("conn")
        ' itself before calling setDbGrid.
        thisConn = CType(Session("conn"), connInfo)
    End Sub
    '显示页面按钮
    Public Sub ShowButton()
        ' Derives the pager from ViewState. On the first page, the First and Previous links are
        ' swapped for plain labels; on the last page, Next and Last are swapped likewise. Example:
        ' PageCount 3 and CurrentPageIndex 0 give "1" of "3", with First/Previous as labels and
        ' Next/Last as links. With a single page, all four show as labels.
        btnGo.Visible = True
        lblCurPage.Text = CType(ViewState("CurrentPageIndex") + 1, String)

        lblPageNum.Text = CType(ViewState("PageCount"), String)
        If CDbl(lblCurPage.Text) = 1 Then
            lblFirst.Visible = True
            lblPre.Visible = True
            btnFirst.Visible = False
            btnPre.Visible = False
        Else
            lblFirst.Visible = False
            lblPre.Visible = False
            btnFirst.Visible = True
            btnPre.Visible = True
        End If
        ' Both sides are numbers converted to text, so a plain string comparison decides the last
        ' page, e.g. "3" = "3".
        If lblCurPage.Text = lblPageNum.Text Then
            btnNext.Visible = False
            btnLast.Visible = False
            lblNext.Visible = True
            lblLast.Visible = True
        Else
            btnNext.Visible = True
            btnLast.Visible = True

            lblNext.Visible = False
            lblLast.Visible = False
        End If
    End Sub
    '单击标题排序
    Sub dataGridSort(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
        ' Toggles the sort of the clicked grid. The state is kept in ViewState under "sort" plus
        ' the grid's ID in the form "<field> asc" or "<field> desc". Detail grids are named
        ' "dbGrid" plus the table ID, which matches the key newDetailTable reads. Example: stored
        ' "name asc" and a click on name gives "name desc"; a click on another field, or an empty
        ' state, gives "<field> asc".
        Dim sOrderBy, sOrderByFld, sPreOrderByFld, strsort As String

        '得到原来排序的信息
        sOrderBy = CStr(ViewState("sort" & sender.id))

        ' With neither " asc" nor " desc" present, the state counts as unsorted. Otherwise it is
        ' split at the first space, e.g. "name desc" gives "name" and " desc", so field names are
        ' taken to contain no spaces.
        If (sOrderBy.ToLower.IndexOf(" desc") = -1) And (sOrderBy.ToLower.IndexOf(" asc") = -1) Then
            sOrderByFld = ""
            sPreOrderByFld = ""
        Else
            '获取排序信息
            sPreOrderByFld = sOrderBy.Substring(0, sOrderBy.IndexOf(" "))
            sOrderByFld = sOrderBy.Substring(sOrderBy.IndexOf(" "))
        End If

        '获取本次点击的排序信息
        If sPreOrderByFld = e.SortExpression Then
            ' Same field clicked again: a previous non-ascending order turns ascending, and
            ' ascending turns descending.
            If sOrderByFld.ToLower.IndexOf(" asc") = -1 Then
                strsort = " asc"
            Else
                strsort = " desc"
            End If
        Else
            strsort = " asc"
        End If
        ' The new state is stored before rebinding because setDbGrid and newDetailTable read the
        ' sort only from ViewState.
        ViewState("sort" & sender.id) = e.SortExpression & strsort
        '重新显示表格中数据
        setDbGrid()
    End Sub

    '跳至输入的页码的信息
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        ' Clamps the typed page into 1..PageCount; non-numeric text becomes 1. Example: PageCount
        ' 4 and input "9" give "4", so CurrentPageIndex becomes 3.
        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = CStr(1)
        End If
        If txtCurPage.Text > ViewState("PageCount") Then
            txtCurPage.Text = CStr(ViewState("PageCount"))
        ElseIf CDbl(txtCurPage.Text) < 1 Then
            txtCurPage.Text = CStr(1)
        End If
        ' The pager shows 1-based numbers while ViewState keeps a zero-based index; setDbGrid adds
        ' 1 back when querying.
        ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1
        '进行页面的跳转
        setDbGrid()
    End Sub
    '跳转至第一页、下一页、最后一页
    Sub PageChange(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        ' Moves relative to the displayed page number. ShowButton hides Previous on page 1 and
        ' Next on the last page, so the links keep within range, and showGrid clamps an index
        ' beyond the last page. Example: lblCurPage "3" with "next" gives "4" and index 3.
        Dim label As Label
        Select Case e.CommandArgument
            Case "first"
                lblCurPage.Text = CType(1, String)
            Case "pre"
                label = lblCurPage
                label.Text = CStr(CDbl(label.Text) - 1)
            Case "next"
                label = lblCurPage
                label.Text = CStr(CDbl(label.Text) + 1)
            Case "last"
                lblCurPage.Text = CStr(ViewState("PageCount"))
        End Select
        ViewState("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1
        '进行页面的跳转
        setDbGrid()
    End Sub
    ''' <summary>
    ''' Reads the display settings on every request. On a first request it sets session and
    ''' ViewState state from the query string; postbacks only rebuild the grid. The detail grids are
    ''' created in code, so they must be recreated on every request for their events to fire.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        aepUrl = "../Appfunc/haveDone.aspx"

        If Session("conn") Is Nothing Then
            ' Without a session connection, nothing is queried; an error is shown only when
            ' resources are available.
            If Not mRm Is Nothing Then errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)          '未成功连接到系统,不能进行操作.
            If Not mRm Is Nothing Then Page.DataBind()
        Else
            If System.Configuration.ConfigurationSettings.AppSettings("noCopy") IsNot Nothing Then
                miNoCopy = CType(System.Configuration.ConfigurationSettings.AppSettings("noCopy"), Integer)
            End If

            If Not (System.Configuration.ConfigurationSettings.AppSettings("dataMaxLen") Is Nothing) Then
                If IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("dataMaxLen")) Then
                    mIMaxLen = CType(System.Configuration.ConfigurationSettings.AppSettings("dataMaxLen"), Integer)
                End If
            End If

            If Not (System.Configuration.ConfigurationSettings.AppSettings("HeaderStyleWrap") Is Nothing) Then
                If IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("HeaderStyleWrap")) Then
                    ' Example: HeaderStyleWrap "0" gives True, and "2" gives False.
                    mbStyleWrap = CType(System.Configuration.ConfigurationSettings.AppSettings("HeaderStyleWrap"), Double) = 0
                End If
            End If
            thisstyle = CType(Session("GridStyleStructure"), styleInfo)

            If Not IsPostBack Then
                If Not mRm Is Nothing Then Page.DataBind()
                ViewState("CurrentPageIndex") = 0
                ' An empty ifHasCond means a fresh entry, so tid and repref are reset from the
                ' query string, defaulting to "0" and "". Otherwise the session values from the
                ' earlier visit are kept.
                ViewState("ifHasCond") = Request.QueryString("ifHasCond")
                If (ViewState("ifHasCond") = "") Then
                    If Not Request.QueryString("tid") Is Nothing Then
                        Session("tid") = Request.QueryString("tid")
                    Else
                        Session("tid") = "0"
                    End If
                    If Not Request.QueryString("repref") Is Nothing Then
                        Session("repref") = Request.QueryString("repref")
                    Else
                        Session("repref") = ""
                    End If
                End If
                If Session("repref") = "" Then
                    ' The condition link needs a template reference, so it is hidden when none is
                    ' known.
                    btnGotoCond.Visible = False
                Else
                    btnGotoCond.Visible = True
                End If

                '在重新生成Url时,去除前一步骤分配界面中保存的Filter
                If Not Request.UrlReferrer Is Nothing Then
                    ' Arriving from left_begin.aspx clears any group filter saved earlier. IndexOf
                    ' must be above 0, which holds for a local path that starts with "/". Query
                    ' values read just below still set a new filter.
                    If Not Request.UrlReferrer.LocalPath Is Nothing Then
                        If Request.UrlReferrer.LocalPath.IndexOf("left_begin.aspx") > 0 Then
                            '重新生成Url
                            Session("grpFldId") = ""
                            Session("grpFldV") = ""
                        End If
                    End If
                End If
                '获取分组字段Id和分组字段值
                If Not Request.QueryString("fldId") Is Nothing Then
                    ' A group filter needs both fldId and fldV; setDbGrid applies it only when
                    ' both session values are non-empty.
                    Session("grpFldId") = Request.QueryString("fldId")
                End If
                If Not Request.QueryString("fldV") Is Nothing Then
                    Session("grpFldV") = Request.QueryString("fldV")
                End If

                ' A saved data condition survives only when the page is entered with ifHasCond =
                ' "1".
                If ViewState("ifHasCond") <> "1" Then
                    Session("DataCond") = ""
                End If

                ' The key matches "sort" plus "dbGrid1" as built by dataGridSort, so the main grid
                ' starts unsorted on each fresh entry.
                ViewState("sortdbGrid1") = ""
                '初始化ViewState项
                initViewState()
                setDbGrid()
            Else
                ' Postback event handlers such as paging, sorting and row commands run after Load
                ' and call setDbGrid again, so one postback can bind the grid twice.
                setDbGrid()
            End If
        End If
    End Sub
    ''' <summary>
    ''' -1 marks a special column as not found; showGrid sets each index by field name when the
    ''' recordset contains it.
    ''' </summary>
    Public Sub initViewState()
        '待办事宜的项目中的相应的列的位置
        ViewState("RepRefColIndex") = -1
        ViewState("RcIdColIndex") = -1
        ViewState("WiIdColIndex") = -1
        ViewState("lstFillerColIndex") = -1
        ViewState("lockStateColIndex") = -1
        ViewState("comByColIndex") = -1
    End Sub
    ''' <summary>
    ''' 单表的待办事宜（实际的表为已办事宜表）
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub setDbGrid()
        ' Queries one page of rows and binds dbGrid1. With tid 0 it lists work items. Otherwise it
        ' uses the template's first table when its data is saved, and falls back to the work-item
        ' list filtered by tid when it is not. With more than one table, each further table is
        ' shown as a detail grid for the selected row's record. Failures and empty results jump to
        ' errHandle, which hides the grid and resets the pager; both exits release the objects at
        ' exitHandle.
        Dim iTab1, i As Integer
        Dim sTempColNames, CondStr As String
        Dim rs As New ADODB.Recordset
        Dim lRecordNum As Long = -1
        Dim tmpTabs As New ESData.ESTables
        Dim tmpTab As New ESData.ESTable

        Dim iNoTab As Integer = 0
        Dim iNull As Integer = 0
        Dim iTn As Integer

        Dim pss As New ESSvr.Process
        Dim oTemplate As New ESSvr.Template
        Dim ifSaved As Boolean

        Dim mStatus As Integer '模板第一个对象保存标志
        Dim sTemplRef As String = "" '模板号
        Dim wss As ESSvr.workItems '待办视图中待办事宜不需要进行提交，直接拥有数据权限的用户，静态列表

        '获得排序规则及排序字段
        publicCls.getOrderInfo(CStr(ViewState("sortdbGrid1")), msOrdByFld, miOrdBy)

        If Not Session("tid") Is Nothing Then
            miTid = CType(Session("tid"), Integer)
        End If

        ' Overwrites the shared sort fields from the main grid's stored sort before any query uses
        ' them.
        wss = New ESSvr.workItems
        wss.connect(thisConn.Server, thisConn.DBName)

        dbGrid1.Columns(0).Visible = False
        ' Page size from the list style; it is passed to every query and reused by showGrid to
        ' compute PageCount.
        iTn = CType(thisstyle.pageSize, Integer)
        If miTid = 0 Then '临时工作项
            rs = wss.GetList(thisConn.UserId, 2, msOrdByFld, miOrdBy, "", "*", iTn, CInt(ViewState("CurrentPageIndex") + 1), lRecordNum, CType(IIf(thisConn.workByReplacer, 1, 0), Short), thisConn.replacerId)
            If wss.errNumber <> 0 Then
                errWindow.errDebug(Me, wss.errNumber - vbObjectError, wss.ErrDescription, True)
                GoTo errHandle
            End If
            '含待办事宜中存在临时工作项
            sTempColNames = "6|1|2|3|4"
        Else
            ' An empty session repref is resolved from tid and cached, so later requests and the
            ' row links reuse it.
            sTemplRef = CType(Session("repref"), String)

            If sTemplRef = "" Then
                sTemplRef = wss.getRtId(CShort(miTid))
                Session("repref") = sTemplRef
            End If

            'connect
            If Not oTemplate.connect(thisConn.Server, thisConn.DBName) Then
                ' A failed connect or a Nothing table list both report the template's error and
                ' end in errHandle.
                errWindow.errDebug(Me, oTemplate.errNumber - vbObjectError, oTemplate.ErrDescription, True)
                GoTo errHandle
            End If

            tmpTabs = oTemplate.GetTables(sTemplRef, 1, -1, CType(0, Short))
            If tmpTabs Is Nothing Then
                errWindow.errDebug(Me, oTemplate.errNumber - vbObjectError, oTemplate.ErrDescription, True)
                GoTo errHandle
            End If

            ' iNull starts as the table count and is forced to 0 below when the first table has no
            ' saved data; from then on, values above 1 mean detail tables exist.
            iNull = tmpTabs.Count

            'null的情况,在数据空间表中创建数据
            If iNull > 0 Then
                ' mStatus is cleared before the call; iNull drops to 0 when dataSaved returns
                ' False or mStatus is still 0 afterwards.
                mStatus = 0
                pss.connect(thisConn.Server, thisConn.DBName)
                ifSaved = pss.dataSaved(miTid, 2, tmpTabs.Item(1).Id, mStatus, thisConn.UserId, Nothing)
                If pss.errNumber <> 0 Then
                    errWindow.errDebug(Me, pss.errNumber - vbObjectError, pss.ErrDescription, True)
                    GoTo errHandle
                Else
                    If Not ifSaved Or mStatus = 0 Then
                        iNull = 0
                    End If
                End If
            End If
            '只有一个表时，取数据程序中包括取数据循环。
            If iNull = 0 Then  'Null
                ' Fallback branch: no saved table data, so the condition link is hidden. miTid is
                ' never 0 here, so the IIf always passes the tid as text.
                btnGotoCond.Visible = False
                '指定card之后显示所过程数据	
                tmpTab.Connect(thisConn.Server, thisConn.DBName)
                rs = wss.GetList(thisConn.UserId, 2, msOrdByFld, miOrdBy, CType(IIf(miTid = 0, "", miTid), String), "*", iTn, CInt(ViewState("CurrentPageIndex") + 1), lRecordNum, CType(IIf(thisConn.workByReplacer, 1, 0), Short), thisConn.replacerId)
                If wss.errNumber <> 0 Then
                    errWindow.errDebug(Me, wss.errNumber - vbObjectError, wss.ErrDescription, True)
                    GoTo errHandle
                End If
                '待办视图中，当取第一个表的数据时不会存在待办事宜中不显示的内容
                sTempColNames = "6|1|2|3|4"
            Else
                iNoTab = 1

                tmpTab = tmpTabs.Item(1)

                '根据ifHasCond获取条件
                CondStr = ""
                ' The data condition applies only when the page came back with ifHasCond 1; the
                ' group filter is then merged into it by publicCls.makeGrpFilter.
                If ViewState("ifHasCond") = 1 Then
                    CondStr = CStr(Session("DataCond"))
                End If
                '有分组条件时加入分组过滤
                If (Not Session("grpFldId") = "") And (Not Session("grpFldV") = "") Then
                    CondStr = publicCls.makeGrpFilter(CondStr, CStr(Session("grpFldId")), CStr(Session("grpFldV")), thisConn.Server, thisConn.DBName)
                End If

                rs = tmpTab.getData_1(tmpTab.Id, CondStr, "", thisConn.UserId, 0, msOrdByFld, CType(miOrdBy, Short), iTn, CInt(ViewState("CurrentPageIndex") + 1), lRecordNum, 2, miTid, Nothing, Nothing, sTempColNames, #1/1/1900#, #1/1/2200#, "", True, 2)

                If tmpTab.errNumber <> 0 Then
                    errWindow.errDebug(Me, tmpTab.errNumber - vbObjectError, tmpTab.errDescription, True)
                    GoTo errHandle
                End If
            End If

            If iNull > 1 Then
                ' Column 0 is the select button column; it shows only when detail tables exist,
                ' letting the user pick the master row whose details appear below.
                dbGrid1.Columns(0).Visible = True
            End If
        End If

        ' A closed or empty recordset takes the error path, which hides the grid and shows 0
        ' records without reporting an error itself.
        If rs.State = ADODB.ObjectStateEnum.adStateClosed OrElse rs.EOF Then
            GoTo errHandle
        End If

        showGrid(dbGrid1, rs, sTempColNames, lRecordNum)
        '如果Panelcontrols中不为空则清空(最终形成结果是只有dbGrid1)
        If Me.panelMain.Controls.Count > 0 Then
            ' Clearing here keeps the detail grids from piling up when setDbGrid runs more than
            ' once in a request.
            Me.panelMain.Controls.Clear()
        End If

        If iNull <= 1 Then '单个表
            GoTo exitHandle
        End If
        '只有在指定Card的情况下才显示主表的相应的数据

        If (miTid <> 0) And (tmpTabs.Count > 1) Then
            ' Each further table gets a detail grid keyed by the rcId cell of the selected row.
            ' The cell is the field index plus miFixCol, which setGridHiddenCols has just updated
            ' to dbGrid1's declared column count.
            For iTab1 = 2 To tmpTabs.Count
                tmpTab = tmpTabs.Item(iTab1)
                newDetailTable(tmpTab, dbGrid1.SelectedItem.Cells(ViewState("RcIdColIndex") + miFixCol).Text)
            Next
        End If
        '主表界面已经形成,现在只需显示数据
exitHandle:
        ' Both the normal exit and errHandle end here, so the recordset is closed and the service
        ' objects are released on every path.
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        rs = Nothing
        oTemplate = Nothing
        tmpTabs = Nothing
        tmpTab = Nothing
        pss = Nothing
        wss = Nothing
        Exit Sub
errHandle:
        ' Resets the pager to one empty page and clears any detail grids; control then goes back
        ' to exitHandle for cleanup.
        dbGrid1.Visible = False
        lblRecordNum.Text = CStr(0)
        ViewState("PageCount") = 1
        ViewState("CurrentPageIndex") = 0
        ShowButton()
        If Me.panelMain.Controls.Count > 0 Then
            Me.panelMain.Controls.Clear()
        End If
        GoTo exitHandle
    End Sub

    ''' <summary>
    ''' Copies the recordset page into a DataTable and records the positions of the special columns.
    ''' It computes the page count, labels the fixed button columns, binds, sizes the grid, stripes
    ''' the rows, fixes the selection and hides columns. Date fields keep a DateTime type; other
    ''' columns default to text.
    ''' </summary>
    Private Sub showGrid(ByVal g As System.Web.UI.WebControls.DataGrid, ByRef rs As ADODB.Recordset, ByVal hiddenCols As String, ByVal lRecordNum As Long)
        Dim i, k As Integer

        If rs.EOF Then Exit Sub
        Try
            Dim cols As String
            Dim dt As New DataTable
            Dim dv As DataView

            For i = 0 To rs.Fields.Count - 1
                cols = rs.Fields(i).Name
                dt.Columns.Add(cols)

                ' The stored index is the field position; row handlers add miFixCol to reach the
                ' matching cell.
                Select Case cols.ToLower
                    Case "_rcid"
                        ViewState("RcIdColIndex") = i
                    Case "_wiid"
                        ViewState("WiIdColIndex") = i
                    Case "rtuid"
                        ViewState("RepRefColIndex") = i
                    Case "_lstfiller"
                        ViewState("lstFillerColIndex") = i
                    Case "_lockstate"
                        ViewState("lockStateColIndex") = i
                    Case "_comby"
                        ViewState("comByColIndex") = i
                End Select

                dt.Columns(dt.Columns.Count - 1).AllowDBNull = True
                If rs.Fields(i).Type = ADODB.DataTypeEnum.adDate Or rs.Fields(i).Type = ADODB.DataTypeEnum.adDBDate Or rs.Fields(i).Type = ADODB.DataTypeEnum.adDBTime Or rs.Fields(i).Type = ADODB.DataTypeEnum.adDBTimeStamp Then
                    dt.Columns(dt.Columns.Count - 1).DataType = Type.GetType("System.DateTime")
                End If
            Next
            '此时hyperLinkColumn中的值为函数的返回值，该列中值与隐藏列wiId相同。
            If Not ViewState("WiIdColIndex") = -1 Then
                CType(g.Columns(1), System.Web.UI.WebControls.HyperLinkColumn).DataNavigateUrlField = "_wiId"
                If thisConn.User.isProcAdmin Then dt.Columns.Add("delProc")
            End If

            k = CType(thisstyle.pageSize, Integer)

            lblRecordNum.Text = CType(lRecordNum, String)
            ' Example: 23 records with a page size of 10 give Ceiling(2.3) = 3 pages. 0 records
            ' still give 1 page, so the pager never shows page 1 of 0.
            ViewState("PageCount") = Math.Max(1, Math.Ceiling(CDbl(lblRecordNum.Text) / k)) '保证页数最少为1 
            ' When the record count shrinks, for instance after an undo or delete on the last
            ' page, the index is pulled back to the last existing page.
            If ViewState("CurrentPageIndex") + 1 > ViewState("PageCount") Then
                ViewState("CurrentPageIndex") = ViewState("PageCount") - 1
            End If

            i = 0
            Dim mdr As DataRow
            ' Only the fields from the recordset are copied, so an added delProc column stays
            ' empty in every row.
            While rs.EOF = False And rs.BOF = False
                mdr = dt.NewRow
                For c As Integer = 0 To rs.Fields.Count - 1
                    mdr(c) = rs.Fields(c).Value
                Next
                dt.Rows.Add(mdr)
                rs.MoveNext()
                i += 1
            End While

            dv = New DataView(dt)


            ' Fixed layout of dbGrid1's declared columns: 0 is the select button, 1 is the view
            ' hyperlink, and 2 to 4 are button columns. dbGrid1_ItemDataBound later rewrites cell
            ' 2's link and puts confirm prompts on cells 3 and 4.
            Dim btnColIdx As Integer = 2
            With g
                CType(.Columns(btnColIdx - 2), System.Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00086")
                CType(.Columns(btnColIdx - 1), System.Web.UI.WebControls.HyperLinkColumn).Text = mRm.GetString("00274")
                CType(.Columns(btnColIdx), System.Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00047")
                CType(.Columns(btnColIdx + 1), System.Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00089")
                CType(.Columns(btnColIdx + 2), System.Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00090")

                DataStyleSet(g)  ''适应数据的格式
                .DataSource = dv
                .PageSize = k
                ' grid_itemDataBound styles each row and fills varrayList during DataBind, so
                ' binding must come before the width calculation below.
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                .DataBind()

                ' A style value of "1" fixes the width at 96%. Otherwise the width is the longest
                ' column entry times (font size - 1), using the larger of the header and item
                ' fonts. Example: longest entry 40, header font 12 and item font 10 give 440
                ' against 360, so the grid is 440 pixels wide.
                If (thisstyle.setHWeight = "1") Then
                    .Width = Unit.Parse("96%")
                Else
                    Dim imax As Integer = 0
                    For i = 0 To varrayList.Count - 1
                        If Val(varrayList(i)) > imax Then
                            imax = CInt(Val(varrayList(i)))
                        End If
                    Next
                    Dim lintH As Integer = CInt((imax * (Val(thisstyle.thbgFontSize) - 1)))
                    Dim lintT As Integer = CInt((imax * (Val(thisstyle.HbgFontSize) - 1)))

                    If lintH > lintT Then
                        .Width = Unit.Parse(lintH.ToString)
                    Else
                        .Width = Unit.Parse(lintT.ToString)
                    End If
                End If

                If .AllowSorting Then
                    '显示Grid
                    publicCls.setGridHeaderText(g, CStr(ViewState("sortdbGrid1")))
                End If
                .Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
            End With
        Catch xmlExp As System.Xml.XmlException
            errWindow.errDebug(Me, xmlExp.LineNumber, xmlExp.Message, True)
            ' Both catch blocks reset the pager to one empty page and return before striping,
            ' selection and column hiding.
            lblRecordNum.Text = CStr(0)
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        Catch exp As Exception

            errWindow.errDebug(Me, -3001, exp.Message, True)
            lblRecordNum.Text = CStr(0)
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        End Try

        ' Striping is applied after binding, by item position: even rows get turnColor1 and odd
        ' rows get turnColor2.
        If thisstyle.turnflag = "1" Then
            Dim controlnum As Integer = g.Items.Count
            For i = 0 To controlnum - 1
                If i Mod 2 = 0 Then
                    g.Items(i).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
                Else
                    g.Items(i).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
                End If
            Next
        End If

        ShowButton()
        ' The first row is selected by default, and a selection past the last row is reset to 0.
        ' setDbGrid reads SelectedItem right after this to load the detail tables.
        If g.SelectedIndex = -1 And g.Items.Count > 0 Then g.SelectedIndex = 0
        If g.SelectedIndex > g.Items.Count - 1 Then g.SelectedIndex = 0

        ' Runs after binding because cells exist only then; it also updates miFixCol, which later
        ' cell lookups rely on.
        setGridHiddenCols(g, hiddenCols)

    End Sub

    '''-----------------------------------------------------------------------
    '''이름:            setGridHiddenCols
    '''설명:            处理主表和子表的隐藏列
    ''' <summary>
    ''' 处理主表和子表的隐藏列
    ''' </summary>
    ''' <param name="g">grid name，主表或子表</param>
    ''' <param name="hiddenCols">隐藏信息串</param>
    ''' <remarks></remarks>
    '''-----------------------------------------------------------------------
    Private Sub setGridHiddenCols(ByVal g As System.Web.UI.WebControls.DataGrid, ByVal hiddenCols As String)
        ' Parses "<start>|n1|n2|..." into a start offset and a "|n1|n2|" lookup string. An empty
        ' string, or one without "|", hides nothing.
        Dim i, iStartPos, iPos As Integer
        Dim moreStr As String

        If hiddenCols <> "" Then
            iPos = InStr(1, hiddenCols, "|")
            If iPos = 0 Then
                moreStr = ""
            Else
                iStartPos = CInt(Mid(hiddenCols, 1, iPos - 1))
                moreStr = "|" & Mid(hiddenCols, iPos + 1) & "|"
            End If
        Else
            moreStr = ""
        End If

        miFixCol = g.Columns.Count

        Dim r As TableRow
        ' Controls(0) is the rendered table, so header and data rows are hidden alike. Cell i is
        ' hidden when i+1-start-miFixCol is in the list. Example: with 5 declared columns and
        ' start 6, cells 11 to 14 are hidden, and those hold fields 6 to 9.
        For Each r In g.Controls(0).Controls
            For i = miFixCol To r.Cells.Count - 1
                If InStr(1, moreStr, "|" & i + 1 - iStartPos - miFixCol & "|") > 0 Then
                    r.Cells(i).Visible = False
                End If
            Next
        Next
    End Sub

    '当NULL大于1时  定义子表的相关设置
    Public Sub newDetailTable(ByVal Tab As ESData.ESTable, ByVal rcId As String)
        ' Adds a titled, auto-column, unpaged grid showing the given table's rows for record rcId
        ' to panelMain. The label is added first and removed again when no data comes back. Any
        ' other error clears the whole panel and hides dbGrid1.
        Dim errstr As String
        Dim dt As System.Data.DataTable
        Dim dv As System.Data.DataView
        Dim k As Integer
        Dim labelView As System.Web.UI.WebControls.Label = New System.Web.UI.WebControls.Label
        Dim mDataRow As System.Data.DataRow
        With labelView
            ' IDs are derived from the table ID, so the label and the grid stay unique per table,
            ' and the grid's sort key "sortdbGrid" plus the ID matches the key that dataGridSort
            ' writes.
            .ID = "lbl" & CStr(Tab.Id)
            .Text = "[ " & CStr(IIf(Tab.alias <> "", Tab.alias, Tab.Name)) & " ]"
            .Font.Bold = True
            .Attributes.Add("align", "left")
            .ForeColor = System.Drawing.Color.FromName("#FF9900")
            .Style.Add("margin-left", "40px")
        End With
        panelMain.Controls.Add(labelView)

        Dim g As System.Web.UI.WebControls.DataGrid = New System.Web.UI.WebControls.DataGrid   '定义生成grid的属性
        Dim rs As New ADODB.Recordset
        If ViewState("sortdbGrid" & CStr(Tab.Id)) Is Nothing Then
            ViewState("sortdbGrid" & CStr(Tab.Id)) = ""
        End If

        '获得排序规则及排序字段
        publicCls.getOrderInfo(CStr(ViewState("sortdbGrid" & CStr(Tab.Id))), msOrdByFld, miOrdBy)

        errstr = ""  '以检测记录集是否为空
        rs = Tab.getDataRC(rcId, -1, miTid, errstr, errstr, CInt(thisConn.UserId))
        ' An error number of 4220 after subtracting vbObjectError is not reported; it falls
        ' through to the empty-recordset check instead.
        If Tab.errNumber <> 0 AndAlso Tab.errNumber - vbObjectError <> 4220 Then
            errWindow.errDebug(Me, Tab.errNumber - vbObjectError, Tab.errDescription, True)
            dbGrid1.Visible = False

            '如果Panelcontrols中不为空则清空
            If Me.panelMain.Controls.Count > 0 Then
                Me.panelMain.Controls.Clear()
            End If
            If Not rs Is Nothing AndAlso rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            rs = Nothing
            Exit Sub
        End If


        ' A missing, closed or empty result leaves no trace: the recordset is released and the
        ' title label removed.
        If rs Is Nothing OrElse rs.State = ADODB.ObjectStateEnum.adStateClosed OrElse rs.EOF OrElse rs.BOF Then
            If Not rs Is Nothing AndAlso rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            rs = Nothing
            panelMain.Controls.Remove(labelView)
            Exit Sub
        End If

        dt = New System.Data.DataTable

        For k = 0 To rs.Fields.Count - 1
            dt.Columns.Add(rs.Fields(k).Name)
            dt.Columns(dt.Columns.Count - 1).AllowDBNull = True
            If rs.Fields(k).Type = ADODB.DataTypeEnum.adDate Or rs.Fields(k).Type = ADODB.DataTypeEnum.adDBDate Or rs.Fields(k).Type = ADODB.DataTypeEnum.adDBTime Or rs.Fields(k).Type = ADODB.DataTypeEnum.adDBTimeStamp Then
                dt.Columns(dt.Columns.Count - 1).DataType = Type.GetType("System.DateTime")
            End If
        Next


        While rs.EOF = False And rs.BOF = False
            mDataRow = dt.NewRow
            For k = 0 To rs.Fields.Count - 1
                ' Null field values are stored as DBNull, which the AllowDBNull setting above
                ' permits.
                If IsDBNull(rs.Fields(k).Value) Then
                    mDataRow(k) = System.DBNull.Value
                Else
                    mDataRow(k) = rs.Fields(k).Value
                End If
            Next
            dt.Rows.Add(mDataRow)

            rs.MoveNext()
        End While

        rs.Close()
        rs = Nothing

        dv = New DataView(dt)

        '无数据时不显示
        If dv.Count = 0 Then
            Exit Sub
        End If

        Try
            With g
                ' The grid is recreated with the same ID on each request through setDbGrid, which
                ' lets its sort postbacks reach dataGridSort.
                .ID = "dbGrid" & CStr(Tab.Id)

                .AllowPaging = False
                .AllowSorting = True
                .AutoGenerateColumns = True
                DataStyleSet(g)
                .CellPadding = 3
                .CellSpacing = 0
                .BorderWidth = Unit.Pixel(1)
                .Width = Unit.Parse("96%")

                .DataSource = dv
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                .DataBind()

                If .AllowSorting Then
                    '显示Grid
                    publicCls.setGridHeaderText(g, CStr(ViewState("sortdbGrid" & CStr(Tab.Id))))
                End If
                ' Header clicks on this grid go to dataGridSort, which stores the new order and
                ' rebuilds everything through setDbGrid.
                AddHandler .SortCommand, New DataGridSortCommandEventHandler(AddressOf dataGridSort)
                .Attributes.Add("style", "margin-top: 5px;margin-bottom: 10px;margin-left:20px;border:1px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
            End With
        Catch exp As Exception
            errWindow.errDebug(Me, -3001, exp.Message, True)
        End Try
      
        ' The grid is added after the try block, so it is still added even when setup raised an
        ' error.
        panelMain.Controls.Add(g)

    End Sub

    ''' <summary>
    ''' Finds the work item from the clicked row's _wiId cell and loads it to build a log
    ''' description. It then runs the chosen action: redo, undo, or delProc, which deletes the
    ''' process. Each action is logged through ESMgr, and any failure reports the error and stops.
    ''' </summary>
    Private Sub dbGrid1_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid1.ItemCommand
        Dim row As DataGridItem
        Dim wiId As String
        Dim rootElm As XmlElement

        Dim sWrite As String
        Dim oESMgr As ESSvr.ESMgr

        row = e.Item
        ' The cell index is the field position plus miFixCol; an empty cell ends the handler
        ' without action.
        wiId = e.Item.Cells(CInt(ViewState("WiIdColIndex")) + miFixCol).Text

        If wiId = "" Then Exit Sub
        rootElm = CType(Session("goOp"), XmlElement)

        Dim strDescription As String = ""
        Dim ws As ESSvr.workItem
        ws = New ESSvr.workItem
        ws.connect(thisConn.Server, thisConn.DBName)
        ' If the work item cannot be loaded, the handler stops before any action or log entry.
        If Not ws.GetOne(wiId, Nothing) Then
            errWindow.errDebug(Me, ws.errNumber - vbObjectError, ws.ErrDescription, True)
            ws = Nothing
            Exit Sub
        Else
            strDescription = ws.taskName
            If ws.sendBy <> "" Then
                strDescription = strDescription & " - " & ws.sendBy
            End If
            ' Description format: task name, then the sender when present, then the send time and
            ' the item description, joined by " - ".
            strDescription = strDescription & " - " & CStr(CDate(ws.sendTime)) & " - " & ws.description
        End If

        ws = Nothing
        oESMgr = New ESSvr.ESMgr
        oESMgr.connect(thisConn.Server, thisConn.DBName, "")
        Select Case e.CommandName
            Case "redo"

                ' Attributes t and wi are set on the session-held element, and its OuterXml is
                ' passed to both the action and the log call.
                With rootElm
                    .SetAttribute("t", CStr(35))
                    .SetAttribute("wi", wiId)
                End With

                '取消处理
                If Not oESMgr.reDoWorkItem(rootElm.OuterXml, False, False, False, "", "") Then
                    errWindow.errDebug(Me, oESMgr.errNumber - vbObjectError, oESMgr.ErrDescription, True)
                    oESMgr = Nothing
                    Exit Sub
                End If
                If Not oESMgr.addLog(rootElm.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") & " - " & mRm.GetString("00291"), strDescription) Then
                    errWindow.errDebug(Me, oESMgr.errNumber - vbObjectError, oESMgr.ErrDescription, True)
                    oESMgr = Nothing
                    Exit Sub
                End If

                oESMgr = Nothing

                ' The template reference falls back to the row's rtuid column when the session has
                ' none. After logging, the user is sent to main.aspx for this record and work
                ' item.
                sWrite = "main.aspx?repref=" & IIf(CStr(Session("repref")) = "", row.Cells(CInt(ViewState("RepRefColIndex")) + miFixCol).Text, CStr(Session("repref"))) & "&rcId=" & row.Cells(CInt(ViewState("RcIdColIndex")) + miFixCol).Text & "&wiId=" & row.Cells(CInt(ViewState("WiIdColIndex")) + miFixCol).Text & "&aepUrl=" & aepUrl & "&tid=" & Session("tid")
                '将跳转失败的状态写入session中
                '主要是用弹出窗口(完成)失败后的处理而言
                Session("dowi") = True
                Response.Redirect(sWrite)
            Case "undo"
                ' Undo calls reDoWorkItem with its first flag set to True where redo passes False.
                ' The grid is rebuilt before logging, so it shows the change even when the log
                ' call fails.
                With rootElm
                    .SetAttribute("t", CStr(35))
                    .SetAttribute("wi", wiId)
                End With

                '取消处理
                If Not oESMgr.reDoWorkItem(rootElm.OuterXml, True, False, False, "", "") Then
                    errWindow.errDebug(Me, oESMgr.errNumber - vbObjectError, oESMgr.ErrDescription, True)
                    oESMgr = Nothing
                    Exit Sub
                End If
                setDbGrid()

                If Not oESMgr.addLog(rootElm.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") & " - " & mRm.GetString("00292"), strDescription) Then
                    errWindow.errDebug(Me, oESMgr.errNumber - vbObjectError, oESMgr.ErrDescription, True)
                    oESMgr = Nothing
                    Exit Sub
                End If

                oESMgr = Nothing
                ' Builds a VBScript MsgBox call with the localized text inside double quotes, then
                ' registers it as client script to confirm the result.
                Dim sb As String = "MsgBox space(5) & """ & mRm.GetString("00188") & """ & " & "space(15), vbInformation+vbOKOnly,""" & mRm.GetString("00147") & """" & vbCr
                errWindow.innerScript(Me, sb, "vbscript", "showMsgClientScript", True, 0)
            Case "delProc"
                With rootElm
                    ' The delete command comes only from the link that dbGrid1_ItemDataBound adds
                    ' for process administrators.
                    .SetAttribute("wi", wiId)
                End With
                If Not oESMgr.deleProc(wiId, "", 0, Nothing) Then
                    errWindow.errDebug(Me, oESMgr.errNumber - vbObjectError, oESMgr.ErrDescription, True)
                    oESMgr = Nothing
                    Exit Sub
                End If
                setDbGrid()
                If Not oESMgr.addLog(rootElm.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") & " - " & mRm.GetString("00347"), strDescription) Then
                    errWindow.errDebug(Me, oESMgr.errNumber - vbObjectError, oESMgr.ErrDescription, True)
                    oESMgr = Nothing
                    Exit Sub
                End If
                oESMgr = Nothing
                Dim sb As String = "MsgBox space(5) & """ & mRm.GetString("00348") & """ & " & "space(15), vbInformation+vbOKOnly,""" & mRm.GetString("00147") & """" & vbCr
                errWindow.innerScript(Me, sb, "vbscript", "showMsgClientScript", True, 0)
        End Select
    End Sub

    Private Sub dbgrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dbGrid1.SelectedIndexChanged
        ' Rebuilding picks up the new SelectedItem, so the detail grids switch to the newly
        ' selected record.
        setDbGrid()
    End Sub

    Private Sub dbGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dbGrid1.ItemDataBound
        ' For administrators, the header of the last column (the delProc column added in showGrid)
        ' gets the delete caption instead of its default content.
        If e.Item.ItemType = ListItemType.Header Then
            If thisConn.User.isProcAdmin Then
                e.Item.Cells(e.Item.Cells.Count - 1).Controls.Clear()
                e.Item.Cells(e.Item.Cells.Count - 1).Text = mRm.GetString("00307")
            End If
            Exit Sub
        End If
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' Cells 3 and 4 hold the button columns labelled in showGrid; their links ask for
            ' confirmation before posting back.
            CType(e.Item.Cells(3).Controls(0), LinkButton).Attributes.Add("onclick", "javascript:return confirm(""" & mRm.GetString("00304") & """)")
            CType(e.Item.Cells(4).Controls(0), LinkButton).Attributes.Add("onclick", "javascript:return confirm(""" & mRm.GetString("00305") & """)")
            If thisConn.User.isProcAdmin Then
                Dim lbtnDelProc As LinkButton = New LinkButton
                lbtnDelProc.Text = mRm.GetString("00307")
                lbtnDelProc.CommandName = "delProc"
                lbtnDelProc.Attributes.Add("onclick", "javascript:return confirm(""" & mRm.GetString("00306") & """)")
                Dim ctls As ControlCollection = e.Item.Cells(e.Item.Cells.Count - 1).Controls
                ctls.Clear()
                ctls.Add(lbtnDelProc)
            End If
            Dim iTempPos As Integer = 2
            ' Builds a read-only main.aspx link for the row. The repref falls back to the row's
            ' rtuid column, and the record and work-item IDs are read at field index plus
            ' miFixCol.
            Dim lstrHref As String = "main.aspx?repref=" & IIf(CStr(Session("repref")) = "", e.Item.Cells(CInt(ViewState("RepRefColIndex")) + miFixCol).Text, CStr(Session("repref"))) & "&rcId=" & e.Item.Cells(CInt(ViewState("RcIdColIndex")) + miFixCol).Text & "&wiId=" & e.Item.Cells(CInt(ViewState("WiIdColIndex")) + miFixCol).Text & "&flag=" & Session("flag") & "&aepUrl=rcFrame.aspx&isReadOnly=1"
            ' With noCopy 1, the link stays on "#" and opens the record in a named popup window;
            ' otherwise it is a plain link with a blank target.
            If miNoCopy = 1 Then
                With CType(e.Item.Cells(iTempPos).Controls(0), LinkButton).Attributes
                    .Remove("href")
                    .Add("href", "#")
                    .Remove("target")
                    .Add("target", "_self")
                    .Remove("onclick")
                    .Add("onclick", "javascript:window.open('" & lstrHref & "', 'answer', 'scrollbars=1,directories=no,location=no,menubar=no,resizable=1,status=no,toolbar=no');")
                End With
            Else
                With CType(e.Item.Cells(iTempPos).Controls(0), LinkButton).Attributes
                    .Remove("href")
                    .Add("href", lstrHref)
                    .Remove("target")
                    .Add("target", "_blank")
                End With
            End If
            Exit Sub
        End If
    End Sub
    Private Sub btnGotoCond_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGotoCond.Click
        ' The condition page receives this page's path as aepUrl.
        Response.Redirect("dataCond.aspx?aepUrl=" & aepUrl)
    End Sub

    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        ' Shared by the main grid and the detail grids. It passes the striping flag, the selection
        ' and hover colors, the sending grid's selected index and varrayList, which collects the
        ' column widths that showGrid uses.
        publicCls.gridItemDataBound(e, thisstyle.turnflag = "1", thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor, sender.SelectedIndex, varrayList)
    End Sub

    ''' <summary>
    ''' 根据列表风格设置类初始化DataGrid
    ''' </summary>
    ''' <param name="g">DataGrid</param>
    ''' <remarks></remarks>
    Public Sub DataStyleSet(ByVal g As System.Web.UI.WebControls.DataGrid)
        ' Copies the list style onto a grid. Header flags are compared with 1 directly, while item
        ' flags go through CDbl, so text values such as "1" also count. Header underline off adds
        ' the delUnderline CSS class rather than clearing the flag. The heights go through
        ' Unit.Parse, which needs valid unit text.
        With g

            .SelectedItemStyle.BackColor = System.Drawing.Color.FromName(thisstyle.thselBgColor)
            .HeaderStyle.BackColor = System.Drawing.Color.FromName(thisstyle.thBgColor)

            .HeaderStyle.ForeColor = System.Drawing.Color.FromName(thisstyle.thbgFontColor)
            .HeaderStyle.Font.Name = thisstyle.thbgFontName
            If thisstyle.setBold = 1 Then
                .HeaderStyle.Font.Bold = True
            Else
                .HeaderStyle.Font.Bold = False
            End If
            If thisstyle.setItalic = 1 Then
                .HeaderStyle.Font.Italic = True
            Else
                .HeaderStyle.Font.Italic = False
            End If
            If thisstyle.setOverline = 1 Then
                .HeaderStyle.Font.Overline = True
            Else
                .HeaderStyle.Font.Overline = False
            End If
            If thisstyle.setUnderline = 1 Then
                .HeaderStyle.Font.Underline = True
            Else
                .HeaderStyle.CssClass = "delUnderline"
            End If

            If thisstyle.setStrikeout = 1 Then
                .HeaderStyle.Font.Strikeout = True
            Else
                .HeaderStyle.Font.Strikeout = False
            End If
            .HeaderStyle.Height = Unit.Parse(thisstyle.theight)
            If thisstyle.setClrj = 1 Then
                .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            Else
                .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            End If

            .ItemStyle.BackColor = System.Drawing.Color.FromName(thisstyle.HbgColor)
            .ItemStyle.ForeColor = System.Drawing.Color.FromName(thisstyle.HbgFontColor)
            .ItemStyle.Font.Name = thisstyle.HbgFontName
            If CDbl(thisstyle.setHBold) = 1 Then
                .ItemStyle.Font.Bold = True
            Else
                .ItemStyle.Font.Bold = False
            End If
            If CDbl(thisstyle.setHItalic) = 1 Then
                .ItemStyle.Font.Italic = True
            Else
                .ItemStyle.Font.Italic = False
            End If
            If CDbl(thisstyle.setHOverline) = 1 Then
                .ItemStyle.Font.Overline = True
            Else
                .ItemStyle.Font.Overline = False
            End If
            If CDbl(thisstyle.setHUnderline) = 1 Then
                .ItemStyle.Font.Underline = True
            Else
                .ItemStyle.Font.Underline = False
            End If
            If CDbl(thisstyle.setHStrikeout) = 1 Then
                .ItemStyle.Font.Strikeout = True
            Else
                .ItemStyle.Font.Strikeout = False
            End If
            If CDbl(thisstyle.setHClrj) = 1 Then
                .ItemStyle.HorizontalAlign = HorizontalAlign.Center
            Else
                .ItemStyle.HorizontalAlign = HorizontalAlign.Left
            End If
            .ItemStyle.Height = Unit.Parse(thisstyle.Htheight)

        End With
    End Sub

End Class
End Namespace
