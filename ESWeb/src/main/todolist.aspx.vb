Imports System.Web.UI.WebControls

Namespace main

Partial Public Class todolist
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs before Page_Load and sets up the shared state that every later handler reads. The
    ''' resource manager comes from application state and the culture name is lower-cased. When the
    ''' resources are present, the connection info comes from the session, or a fresh inc.connInfo
    ''' is used when the session holds none. When the resources are missing, an error is reported
    ''' and thisConn is left unassigned.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        mRm = CType(Application("RM"), Resources.ResourceManager)
        mName = Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        Else
            thisConn = CType(IIf(Not (Session("conn") Is Nothing), Session("conn"), New inc.connInfo), inc.connInfo)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Set on each full load to this page's own relative path. It is passed to main.aspx and
    ''' dataCond.aspx as the page to come back to.
    ''' </summary>
    Private aepUrl As String

    Public mRm As Resources.ResourceManager
    Public mName As String
    Private thisConn As inc.connInfo

    ''' <summary>
    ''' msOrdByFld and miOrdBy are filled through publicCls.getOrderInfo from a stored sort string.
    ''' setDbGrid and newDetailTable both reuse them, so each call overwrites the previous grid's
    ''' ordering.
    ''' </summary>
    Private msOrdByFld As String = ""
    Private miOrdBy As Long = 0
    Private miFixCol As Integer = 5
    ''' <summary>
    ''' Copied from Session("tid1") in setDbGrid. Zero selects the plain work-item list; any other
    ''' value selects the report-table path.
    ''' </summary>
    Private miTid As Integer = 0
    ''' <summary>
    ''' Becomes True only when the HeaderStyleWrap setting is numeric and equal to 0.
    ''' </summary>
    Private mbStyleWrap As Boolean = False
    ''' <summary>
    ''' Defaults to 50 and is replaced by the dataMaxLen setting only when that setting is numeric.
    ''' </summary>
    Private mIMaxLen As Integer = 50
    ''' <summary>
    ''' Passed to publicCls.gridItemDataBound for every bound item. showGrid then takes its largest
    ''' numeric entry to size the main grid when a fixed 96% width is not requested.
    ''' </summary>
    Private varrayList As New ArrayList
    ''' <summary>
    ''' Grid style from Session("GridStyleStructure"), or default values when the session has none.
    ''' It supplies page size, colours, fonts and the stripe flag.
    ''' </summary>
    Private thisstyle As inc.styleInfo

    Protected WithEvents dbGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblRecordNum As System.Web.UI.WebControls.Label

    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label

    Protected WithEvents btnFirst As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblFirst As System.Web.UI.WebControls.Label
    Protected WithEvents btnPre As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblPre As System.Web.UI.WebControls.Label
    Protected WithEvents btnNext As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblNext As System.Web.UI.WebControls.Label
    Protected WithEvents btnLast As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblLast As System.Web.UI.WebControls.Label
    Protected WithEvents lblCurPage As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
    Protected WithEvents txtCurPage As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnGo As System.Web.UI.WebControls.Button
    Protected WithEvents panelMain As System.Web.UI.WebControls.Panel
    Protected WithEvents btnGotoCond As System.Web.UI.WebControls.LinkButton

#Region "gridPagingSorting"

    '-- for paging
    Public Sub ShowButton()
        Me.btnGo.Visible = True
        lblCurPage.Text = Me.ViewState("CurrentPageIndex") + 1
        lblPageNum.Text = Me.ViewState("PageCount")
        If CDbl(lblCurPage.Text) = 1 Then
            Me.lblFirst.Visible = True
            Me.lblPre.Visible = True
            Me.btnFirst.Visible = False
            Me.btnPre.Visible = False
        Else
            Me.lblFirst.Visible = False
            Me.lblPre.Visible = False
            Me.btnFirst.Visible = True
            Me.btnPre.Visible = True
        End If

        ' Compares the two label texts as strings. Both are written from numbers just above, so
        ' equal pages give equal text.
        If lblCurPage.Text = lblPageNum.Text Then
            Me.btnNext.Visible = False
            Me.btnLast.Visible = False
            Me.lblNext.Visible = True
            Me.lblLast.Visible = True
        Else
            Me.btnNext.Visible = True
            Me.btnLast.Visible = True
            Me.lblNext.Visible = False
            Me.lblLast.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Sort handler shared by the main grid and every detail grid. The current order is kept in
    ''' view state under "sort" plus the grid's ID, as "field asc" or "field desc". The stored value
    ''' must already be a string: Page_Load and newDetailTable set it to "" first, because ToLower
    ''' is called on it.
    ''' </summary>
    Public Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)

        Dim sort As String
        sort = Me.ViewState.Item("sort" & sender.id)
        Dim SortField, SortTag As String
        ' True when the stored value contains " desc" or " asc". An empty or unmarked value falls
        ' to the else branch and starts ascending.
        If Not (sort.ToLower.IndexOf(" desc") = -1 And sort.ToLower.IndexOf(" asc") = -1) Then
            ' The field name is everything before the first space, so "amount desc" gives
            ' "amount".
            SortField = sort.Substring(0, sort.IndexOf(" "))
            If SortField = e.SortExpression Then
                ' Clicking the same column toggles direction: "name asc" becomes "name desc" and
                ' "name desc" becomes "name asc". Clicking a different column always starts at "
                ' asc".
                If sort.ToLower.IndexOf(" asc") = -1 Then
                    SortTag = " asc"
                Else
                    SortTag = " desc"
                End If
            Else
                SortTag = " asc"
            End If
        Else
            SortTag = " asc"
        End If
        ' Stores the new order and rebuilds the grids. setDbGrid reads "sortdbGrid1", and
        ' newDetailTable reads its own per-table key.
        Me.ViewState.Item("sort" & sender.id) = e.SortExpression & SortTag
        Call setDbGrid()
    End Sub

    ''' <summary>
    ''' Jump-to-page handler. It clamps the typed page into 1..PageCount before converting it to the
    ''' 0-based index. Text that is not numeric becomes 1. Example: with PageCount 4, "9" becomes 4,
    ''' giving index 3, and "0" becomes 1, giving index 0.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = 1
        End If

        If txtCurPage.Text > Me.ViewState("PageCount") Then
            txtCurPage.Text = Me.ViewState("PageCount")
        Else

            If CDbl(txtCurPage.Text) < 1 Then
                txtCurPage.Text = 1
            End If
        End If
        Me.ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1

        Call setDbGrid()
    End Sub

    ''' <summary>
    ''' Handles the First/Prev/Next/Last links through their CommandArgument. It moves the displayed
    ''' page number and then converts it to a 0-based index. No clamping is done here; ShowButton
    ''' hides the links that would leave the range. Example: on page 2, "next" gives 3 and
    ''' CurrentPageIndex 2.
    ''' </summary>
    Public Sub PageChange(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Select Case e.CommandArgument
            Case "first"
                lblCurPage.Text = 1
            Case "pre"
                lblCurPage.Text = CDbl(lblCurPage.Text) - 1
            Case "next"
                lblCurPage.Text = CDbl(lblCurPage.Text) + 1
            Case "last"
                lblCurPage.Text = Me.ViewState("PageCount")
        End Select
        Me.ViewState("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1

        Call setDbGrid()
    End Sub

#End Region

    ''' <summary>
    ''' Builds the page on every request. Without a session connection it reports the problem, using
    ''' a resource string, and stops. On the first request it reads query-string state into the
    ''' session and view state, resets sort and paging, and builds the grid. It then checks for
    ''' pending work items and may redirect the main frame. On postback it only rebuilds the grid.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session.Item("conn") Is Nothing Then
            ' Both the message text and the data binding depend on the resource manager, so
            ' neither runs when mRm is missing.
            If Not mRm Is Nothing Then errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
            If Not mRm Is Nothing Then Page.DataBind()
            Exit Sub
        End If

        Dim l_obj_tmp As ESSvr.workItems
        Dim l_Str As String

        aepUrl = "../main/todolist.aspx"
        ' A value that is missing or not numeric leaves mIMaxLen at its default of 50.
        If Not System.Configuration.ConfigurationSettings.AppSettings("dataMaxLen") Is Nothing AndAlso IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("dataMaxLen")) Then
            mIMaxLen = System.Configuration.ConfigurationSettings.AppSettings("dataMaxLen")
        End If

        If Not System.Configuration.ConfigurationSettings.AppSettings("HeaderStyleWrap") Is Nothing AndAlso IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("HeaderStyleWrap")) Then
            ' "0" gives True and any other number gives False; a missing or non-numeric value
            ' leaves the default False.
            mbStyleWrap = (CDbl(System.Configuration.ConfigurationSettings.AppSettings("HeaderStyleWrap")) = 0)
        End If

        ' Loaded on every request, postbacks included, because showGrid, DataStyleSet and
        ' grid_itemDataBound all read it.
        thisstyle = CType(IIf(Not (Session("GridStyleStructure") Is Nothing), Session("GridStyleStructure"), New inc.styleInfo), inc.styleInfo)

        Session("lastTime") = Now
        If Not IsPostBack Then
            If Not mRm Is Nothing Then Page.DataBind()

            If Not Request.QueryString("ifHasCond") Is Nothing Then
                ViewState.Item("ifHasCond") = Request.QueryString("ifHasCond")
            Else
                ViewState.Item("ifHasCond") = ""
            End If

            ' When the page is reached with ifHasCond set, the session's tid1 and repref are kept
            ' from the earlier visit. Otherwise they are replaced from the query string, or reset
            ' to "0" and "" when absent.
            If (ViewState.Item("ifHasCond") = "") Then
                If Not Request.QueryString("tid1") Is Nothing Then
                    Session.Item("tid1") = Request.QueryString("tid1")
                Else
                    Session.Item("tid1") = "0"
                End If

                If Not Request.QueryString("repref") Is Nothing Then
                    Session.Item("repref") = Request.QueryString("repref")
                Else
                    Session.Item("repref") = ""
                End If
            End If

            ' The condition link is offered only when a report reference is known. setDbGrid hides
            ' it again when it falls back to the plain list.
            If Session.Item("repref") = "" Then
                btnGotoCond.Visible = False
            Else
                btnGotoCond.Visible = True
            End If

            If Not Request.UrlReferrer Is Nothing Then
                If Not Request.UrlReferrer.LocalPath Is Nothing Then
                    ' Arriving from left_begin.aspx clears any group filter. An fldId or fldV in
                    ' the query string can then set it again just below.
                    If Request.UrlReferrer.LocalPath.IndexOf("left_begin.aspx") > 0 Then
                        Session.Item("grpFldId") = ""
                        Session.Item("grpFldV") = ""
                    End If
                End If
            End If

            If Not Request.QueryString("fldId") Is Nothing Then
                Session.Item("grpFldId") = Request.QueryString("fldId")
            End If
            If Not Request.QueryString("fldV") Is Nothing Then
                Session.Item("grpFldV") = Request.QueryString("fldV")
            End If

            ' The stored data condition survives only when ifHasCond is "1", which is also the
            ' only case in which setDbGrid applies it.
            If ViewState.Item("ifHasCond") <> "1" Then
                Session.Item("DataCond") = ""
            End If

            ' This order matters. The sort key must hold a string before setDbGrid and
            ' dataGridSort read it. The column indexes must be reset to -1 before showGrid records
            ' the ones it finds.
            ViewState.Item("sortdbGrid1") = ""
            Me.ViewState("CurrentPageIndex") = 0
            Call initViewState()
            Call setDbGrid()

            ' A second work-item query with different arguments. When it returns any items, a
            ' script alerts their count, points the parent's main frame at Doing.aspx and selects
            ' a node in the left frame's tree.
            l_obj_tmp = New ESSvr.workItems
            l_obj_tmp.connect(thisConn.Server, thisConn.DBName)

            If l_obj_tmp.GetAll(thisConn.UserId, 1, "", 0, "", "*") Then
                If l_obj_tmp.Count > 0 Then
                    l_Str = "alert('" & publicCls.rmFunc(mRm.GetString("00308"), l_obj_tmp.Count) & "');"
                    l_Str = l_Str & "window.parent.main.location.href='../Appfunc/Doing.aspx';var tree=window.parent.leftFrame.document.getElementById(""tvTreeView"");tree.style.height=document.body.clientHeight;tree.selectedNodeIndex=""2"";"
                    errWindow.innerScript(Me, l_Str, "JavaScript", "gotoDoing", False, 1)
                End If
            End If
            l_obj_tmp = Nothing
        Else
            ' Each postback rebuilds the grid, including the detail grids added to panelMain.
            ' Dynamically added controls and their handlers must be recreated on every request for
            ' their sort events to reach dataGridSort.
            Call setDbGrid()
        End If
    End Sub

    ''' <summary>
    ''' Marks every tracked column as absent (-1). showGrid replaces each index whose field name it
    ''' finds in the record set.
    ''' </summary>
    Public Sub initViewState()
        Me.ViewState("RepRefColIndex") = -1
        Me.ViewState("RcIdColIndex") = -1
        Me.ViewState("WiIdColIndex") = -1
        Me.ViewState("lstFillerColIndex") = -1
        Me.ViewState("lockStateColIndex") = -1
        Me.ViewState("comByColIndex") = -1 '这两个控件会被隐藏，但影响未处理的彩色的区别
        Me.ViewState("state1ColIndex") = -1
        Me.ViewState("winoColIndex") = -1
        Me.ViewState("dldate") = -1
    End Sub

    ''' <summary>
    ''' Builds the main grid and any detail grids for the current page, sort and filters. When miTid
    ''' is 0, the user's work-item list is used. Otherwise the report's tables are loaded and the
    ''' count decides the path: zero tables, or data not yet saved, falls back to the list filtered
    ''' by miTid. One or more tables read the first table's data, and each further table adds a
    ''' detail grid. Every failure jumps to gridFailed.
    ''' </summary>
    Public Sub setDbGrid()
        Dim l_Rs_Taskdata As New ADODB.Recordset
        Dim l_Str_Tmp As String
        Dim l_Lng_RecordNum As Long
        Dim l_Int_Count As Integer
        Dim l_Estb_title As ESData.ESTable
        Dim l_Coll_TableDefine As New ESData.ESTables
        Dim tmpInt As Integer = 0
        Dim l_Int_RepId As Integer = 0
        Dim i As Integer

        Dim l_EP_EPR_Process As New ESSvr.Process
        Dim l_EP_EPR_TD As New ESSvr.Template
        Dim hasSaved As Boolean
        Dim l_lng_saveTime As Integer

        ' Starts at -1. It is passed to the data call and then to showGrid as the total record
        ' count used for the page count.
        l_Lng_RecordNum = -1
        Dim l_SortOrd As String
        l_SortOrd = ViewState.Item("sortdbGrid1")
        ' Turns the stored "field asc|desc" string into the ordering field and direction used by
        ' the list calls below.
        Call publicCls.getOrderInfo(l_SortOrd, msOrdByFld, miOrdBy)

        If Not Session("tid1") Is Nothing Then
            miTid = Session("tid1")
        End If
        Dim l_Obj_WiList As ESSvr.workItems
        l_Obj_WiList = New ESSvr.workItems
        l_Obj_WiList.connect(thisConn.Server, thisConn.DBName)

        ' Column 0 is shown again only when the report has more than one table.
        dbGrid1.Columns.Item(0).Visible = False '隐藏掉序号列，wiId应该一直有的才是

        l_Int_Count = thisstyle.pageSize '每页显示的条数

        If miTid = 0 Then
            ' Asks for one page: page size from the style and a 1-based page number, i.e.
            ' CurrentPageIndex + 1. The replacer flag is passed as 1 or 0.
            l_Rs_Taskdata = l_Obj_WiList.GetList(thisConn.UserId, 0, msOrdByFld, miOrdBy, "", "*", l_Int_Count, (Me.ViewState.Item("CurrentPageIndex")) + 1, l_Lng_RecordNum, IIf(thisConn.workByReplacer, 1, 0), thisConn.replacerId)
            If l_Obj_WiList.errNumber <> 0 Then
                ' Subtracting vbObjectError turns the component's COM error number back into its
                ' own error code, as every error report in this page does.
                errWindow.errDebug(Me, l_Obj_WiList.errNumber - vbObjectError, l_Obj_WiList.ErrDescription, True)
                GoTo gridFailed
            End If

            ' Hidden-column list in the form "offset|index|index|…"; setGridHiddenCols shows how
            ' it is applied.
            l_Str_Tmp = "5|1|2|3|4|5|6" '手工设置，当前处于一种特例情况，把所有列都显示．
        Else
            Dim lstrReportId As String = ""
            ' The report reference is cached in the session after the first lookup, so later
            ' requests skip getRtId.
            lstrReportId = Session.Item("repref")
            If lstrReportId = "" Then
                lstrReportId = l_Obj_WiList.getRtId(miTid)
                Session.Item("repref") = lstrReportId
            End If

            If Not l_EP_EPR_TD.connect(thisConn.Server, thisConn.DBName) Then
                errWindow.errDebug(Me, l_EP_EPR_TD.errNumber - vbObjectError, l_EP_EPR_TD.ErrDescription, True)
                GoTo gridFailed
            End If

            l_Coll_TableDefine = l_EP_EPR_TD.GetTables(lstrReportId, 1, -1, 0)

            If l_Coll_TableDefine Is Nothing Then
                errWindow.errDebug(Me, l_EP_EPR_TD.errNumber - vbObjectError, l_EP_EPR_TD.ErrDescription, True)
                GoTo gridFailed
            End If
            ' Despite the name, this holds the number of tables. It drives the rest of the method:
            ' 0 uses the plain list, 1 shows only the main grid, and more than 1 also adds detail
            ' grids and shows column 0.
            l_Int_RepId = l_Coll_TableDefine.Count

            hasSaved = False
            l_lng_saveTime = 0
            If l_Int_RepId > 0 Then
                l_EP_EPR_Process.connect(thisConn.Server, thisConn.DBName)
                ' Only the first table is checked for saved data. l_lng_saveTime is also passed to
                ' the call, and it is tested alongside hasSaved just below.
                hasSaved = l_EP_EPR_Process.dataSaved(miTid, 1, l_Coll_TableDefine.Item(1).Id, l_lng_saveTime, thisConn.UserId, Nothing)
                If l_EP_EPR_Process.errNumber <> 0 Then
                    errWindow.errDebug(Me, l_EP_EPR_Process.errNumber - vbObjectError, l_EP_EPR_Process.ErrDescription, True)
                    GoTo gridFailed
                End If
            End If

            ' Forces the fallback list when nothing has been saved or the save time is zero, even
            ' if tables exist.
            If Not hasSaved Or l_lng_saveTime = 0 Then l_Int_RepId = 0

            If l_Int_RepId = 0 Then
                btnGotoCond.Visible = False
                ' In this branch miTid is non-zero, so the IIf always passes miTid as the filter.
                l_Rs_Taskdata = l_Obj_WiList.GetList(thisConn.UserId, 0, msOrdByFld, miOrdBy, IIf(miTid = 0, "", miTid), _
                                                    "*", l_Int_Count, Me.ViewState.Item("CurrentPageIndex") + 1, l_Lng_RecordNum, IIf(thisConn.workByReplacer, 1, 0), thisConn.replacerId)

                If l_Obj_WiList.errNumber <> 0 Then
                    errWindow.errDebug(Me, l_Obj_WiList.errNumber - vbObjectError, l_Obj_WiList.ErrDescription, True)
                    GoTo gridFailed
                End If

                l_Str_Tmp = "5|1|2|3|4|5|6" '手工设置，当前处于一种特例情况，把所有列都显示．
            Else
                l_Estb_title = l_Coll_TableDefine.Item(1)
                tmpInt = 1

                Dim whereGrpStr As String = ""
                ' Builds the filter in two steps. It starts from the stored condition when
                ' ifHasCond is "1". publicCls.makeGrpFilter then combines that with the group
                ' field and value, but only when both are non-empty.
                If ViewState.Item("ifHasCond") = "1" Then
                    whereGrpStr = Session.Item("DataCond")
                End If
                If Not Session.Item("grpFldId") = "" And Not Session.Item("grpFldV") = "" Then
                    whereGrpStr = publicCls.makeGrpFilter(whereGrpStr, Session.Item("grpFldId"), Session.Item("grpFldV"), thisConn.Server, thisConn.DBName)
                End If

                ' Reads one page of the first table, filtered and ordered as above. l_Str_Tmp is
                ' passed in as well and later goes to setGridHiddenCols as the hidden-column list.
                l_Rs_Taskdata = l_Estb_title.getData_1(l_Estb_title.Id, whereGrpStr, "", thisConn.UserId, 0, msOrdByFld, miOrdBy, l_Int_Count, Me.ViewState.Item("CurrentPageIndex") + 1, l_Lng_RecordNum, 1, miTid, Nothing, Nothing, l_Str_Tmp, #1/1/1900#, #1/1/2200#, "", True, 2)
                If l_Estb_title.errNumber <> 0 Then
                    errWindow.errDebug(Me, l_Estb_title.errNumber - vbObjectError, l_Estb_title.errDescription, True)
                    GoTo gridFailed
                End If
            End If

            If l_Int_RepId > 1 Then dbGrid1.Columns.Item(0).Visible = True
        End If

        ' A missing recordset, a closed one or one with no rows all count as an empty result and
        ' go to gridFailed.
        If (Not l_Rs_Taskdata Is Nothing) Then
            If l_Rs_Taskdata.State = ADODB.ObjectStateEnum.adStateClosed Then
                GoTo gridFailed    'No records returned.
            Else
                If l_Rs_Taskdata.EOF Then GoTo gridFailed
            End If
        Else
            GoTo gridFailed
        End If
        '显示详表
        showGrid(dbGrid1, l_Rs_Taskdata, l_Str_Tmp, l_Lng_RecordNum)
        ' Must run after showGrid, because it reads the cells and column indexes that showGrid
        ' just produced.
        Me.adjustMenu()

        ' Clears detail grids from earlier in this request, for example when a sort or select
        ' handler calls setDbGrid after Page_Load already did.
        If panelMain.Controls.Count > 0 Then panelMain.Controls.Clear()

        If l_Int_RepId <= 1 Then GoTo bye
        If Not miTid = 0 And l_Coll_TableDefine.Count > 1 Then
            For i = 2 To l_Coll_TableDefine.Count
                l_Estb_title = l_Coll_TableDefine.Item(i)
                ' Each extra table gets a detail grid for the record in the selected row. The
                ' record id is read from cell RcIdColIndex + miFixCol. showGrid makes sure a row
                ' is selected whenever the grid has items.
                newDetailTable(l_Estb_title, dbGrid1.SelectedItem.Cells(Me.ViewState.Item("RcIdColIndex") + miFixCol).Text)
            Next i
        End If

' Common exit. It drops the component references and closes the recordset if it is still open;
' showGrid has already copied its rows.
bye:
        If Not (l_Coll_TableDefine Is Nothing) Then l_Coll_TableDefine = Nothing

        If Not (l_Obj_WiList Is Nothing) Then l_Obj_WiList = Nothing

        If Not l_EP_EPR_Process Is Nothing Then l_EP_EPR_Process = Nothing

        If Not (l_Rs_Taskdata Is Nothing) Then
            If l_Rs_Taskdata.State = ADODB.ObjectStateEnum.adStateOpen Then l_Rs_Taskdata.Close()
            l_Rs_Taskdata = Nothing
        End If
        Exit Sub

' Empty or failed result: the grid is hidden and paging is reset to page 1 of 1, so ShowButton
' shows all four navigation items as plain labels.
gridFailed:
        dbGrid1.Visible = False
        Me.lblRecordNum.Text = 0
        Me.ViewState.Item("PageCount") = 1
        Me.ViewState.Item("CurrentPageIndex") = 0
        Call ShowButton()
        If panelMain.Controls.Count > 0 Then panelMain.Controls.Clear()
        GoTo bye
    End Sub

    ''' <summary>
    ''' Copies the ADO recordset into a DataTable and records where the special fields sit. It then
    ''' works out the page count, binds the grid, and sizes and styles it. After binding it stripes
    ''' the rows, ensures a selected row, fixes miFixCol, marks returned and overdue items, and
    ''' hides configured columns. The steps after the Try block depend on the bound items, so they
    ''' are skipped on any exception.
    ''' </summary>
    Private Sub showGrid(ByVal g As System.Web.UI.WebControls.DataGrid, ByRef rs As ADODB.Recordset, ByVal hiddenCols As String, ByVal lRecordNum As Long)
        Dim l_Int_Per_Page_No As Integer
        Dim l_Str_Tmp As String
        Dim dtBook As System.Data.DataTable
        Dim m_DataView As DataView
        Dim i As Integer
        Dim l_Row As DataRow
        Dim k As Integer

        If rs.EOF Then Exit Sub
        Try
            dtBook = New System.Data.DataTable

            For k = 0 To rs.Fields.Count - 1
                l_Str_Tmp = rs.Fields(k).Name
                dtBook.Columns.Add(l_Str_Tmp)

                ' Field names are matched case-insensitively. The deadline field is found by
                ' comparing the name with a localized resource string, so its index depends on the
                ' current culture's resources.
                Select Case l_Str_Tmp.ToLower
                    Case "_rcid"
                        Me.ViewState.Item("RcIdColIndex") = k
                    Case "_wiid"
                        Me.ViewState.Item("WiIdColIndex") = k
                    Case "rtuid"
                        Me.ViewState.Item("RepRefColIndex") = k '本部要是出去的话，改了也没有关系
                    Case "_lstfiller"
                        Me.ViewState.Item("lstFillerColIndex") = k
                    Case "_lockstate"
                        Me.ViewState.Item("lockStateColIndex") = k
                    Case "_comby"
                        Me.ViewState.Item("comByColIndex") = k
                    Case "_state1"
                        Me.ViewState.Item("state1ColIndex") = k
                    Case "_wino"
                        Me.ViewState.Item("winoColIndex") = k
                    Case mRm.GetString("00052")
                        Me.ViewState.Item("dldate") = k
                End Select
                dtBook.Columns.Item(dtBook.Columns.Count - 1).AllowDBNull = True
                ' Date-type fields become DateTime columns so null dates can be stored; all other
                ' columns keep the DataTable default type.
                If rs.Fields(k).Type = ADODB.DataTypeEnum.adDate Or rs.Fields(k).Type = ADODB.DataTypeEnum.adDBDate Or rs.Fields(k).Type = ADODB.DataTypeEnum.adDBTime Or rs.Fields(k).Type = ADODB.DataTypeEnum.adDBTimeStamp Then
                    dtBook.Columns.Item(dtBook.Columns.Count - 1).DataType = Type.GetType("System.DateTime")
                    'datatable 不怕时间是空的，你可以把null 给表。
                    ' 而odbc不怕空串，不怕对它进行format，当然比如对数字格式化就非你不可了
                End If
            Next k

            ' When a _wiId field exists, the link column builds its URL from that field.
            If Not Me.ViewState.Item("WiIdColIndex") = -1 Then CType(g.Columns.Item(2), Web.UI.WebControls.HyperLinkColumn).DataNavigateUrlField = "_wiId"

            l_Int_Per_Page_No = CInt(thisstyle.pageSize)
            Me.lblRecordNum.Text = CStr(lRecordNum)
            ' PageCount is ceil(records / page size) but at least 1. For example, 23 records at 10
            ' per page give 3, and 0 records give 1. A stale index past the end is pulled back, so
            ' index 4 becomes 2 when there are 3 pages.
            Me.ViewState("PageCount") = Math.Max(1, Math.Ceiling(Me.lblRecordNum.Text / l_Int_Per_Page_No))
            If Me.ViewState("CurrentPageIndex") + 1 > Me.ViewState("PageCount") Then
                Me.ViewState("CurrentPageIndex") = Me.ViewState("PageCount") - 1
            End If

            i = 0
            ' Every remaining row is copied field by field in record-set order, so DataTable
            ' column k matches field k.
            While Not (rs.EOF Or rs.BOF)
                l_Row = dtBook.NewRow
                For k = 0 To rs.Fields.Count - 1
                    l_Row.Item(k) = rs.Fields(k).Value
                Next

                dtBook.Rows.Add(l_Row)
                rs.MoveNext()
                i = i + 1
            End While
            m_DataView = New System.Data.DataView(dtBook)

            With g
                ' Fixed column captions come from resources so they follow the UI culture.
                CType(.Columns(0), Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00086")
                CType(.Columns(1), Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00046")
                CType(.Columns(2), Web.UI.WebControls.HyperLinkColumn).Text = mRm.GetString("00274")
                CType(.Columns(colHeader.undo), Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00090")
                Call DataStyleSet(g)
                .DataSource = m_DataView
                .PageSize = l_Int_Per_Page_No
                ' The handler runs for each item during DataBind below and fills varrayList, which
                ' the width calculation reads next.
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound ' for multi-language
                .DataBind()
                ' A setHWeight of "1" gives a fixed 96% width. Otherwise the largest varrayList
                ' value is multiplied by (font size − 1) for both header and item fonts, and the
                ' larger result is used as the pixel width. Example: 40 with sizes 12 and 10 gives
                ' 440 against 360, so 440px.
                If thisstyle.setHWeight = "1" Then
                    .Width = System.Web.UI.WebControls.Unit.Parse("96%")
                Else
                    Dim tmpInt As Integer = 0
                    For i = 0 To Me.varrayList.Count - 1
                        If Val(Me.varrayList(i)) > tmpInt Then
                            tmpInt = Val(Me.varrayList(i))
                        End If
                    Next
                    Dim sint1 As Integer, sint2 As Integer
                    sint1 = tmpInt * (Val(thisstyle.thbgFontSize) - 1)
                    sint2 = tmpInt * (Val(thisstyle.HbgFontSize) - 1)
                    If sint1 > sint2 Then
                        .Width = System.Web.UI.WebControls.Unit.Parse(sint1.ToString)
                    Else
                        .Width = System.Web.UI.WebControls.Unit.Parse(sint2.ToString)
                    End If
                End If

                If .AllowSorting Then
                    Call publicCls.setGridHeaderText(g, Me.ViewState.Item("sortdbGrid1"))
                End If
                .Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid")
            End With
        Catch eXml As System.Xml.XmlException
            errWindow.errDebug(Me, eXml.LineNumber, eXml.Message, True)
            Me.lblRecordNum.Text = 0
            Me.ViewState.Item("PageCount") = 1
            Me.ViewState.Item("CurrentPageIndex") = 0
            Call ShowButton()
            Exit Sub
        Catch e As Exception
            errWindow.errDebug(Me, -491, e.Message, True)
            Me.lblRecordNum.Text = 0
            Me.ViewState.Item("PageCount") = 1
            Me.ViewState.Item("CurrentPageIndex") = 0
            Exit Sub
        End Try

        ' Stripes alternate from the first row: even rows get turnColor1 and odd rows get
        ' turnColor2, overriding the item style colour.
        If thisstyle.turnflag = "1" Then '斑马纹
            Dim j, count As Integer
            count = g.Items.Count
            For j = 0 To count - 1
                If j Mod 2 = 0 Then
                    g.Items(j).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
                Else
                    g.Items(j).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
                End If
            Next
        End If
        Call ShowButton()
        ' A selected row is needed because setDbGrid reads the record id for detail grids from it.
        ' Missing or out-of-range selections fall back to row 0.
        If g.SelectedIndex = -1 And g.Items.Count > 0 Then g.SelectedIndex = 0
        If g.SelectedIndex > (g.Items.Count - 1) Then g.SelectedIndex = 0

        ' From here on, cell lookups use the real number of declared columns. Both calls below
        ' depend on this value.
        miFixCol = g.Columns.Count
        Call maskWi_wait()
        Call setGridHiddenCols(g, hiddenCols)
    End Sub
    ''' <summary>
    ''' Index of the undo button column in the declared grid columns.
    ''' </summary>
    Public Enum colHeader
        undo = 3
    End Enum

    ''' <summary>
    ''' Keeps the undo button only in rows whose state1 cell is 1 or whose wino cell is 0, and
    ''' clears it from every other data row. The whole undo column is shown only if at least one row
    ''' kept its button.
    ''' </summary>
    Public Sub adjustMenu()
        Dim l_b_state2 As Boolean
        Dim dbItem As System.Web.UI.WebControls.TableRow
        If dbGrid1.Items.Count = 0 Then Exit Sub
        Dim l_b_hasData As Boolean = False
        '从菜单上把wi和对转换的记录的菜单项取掉。
        For Each dbItem In dbGrid1.Controls(0).Controls
            If CType(dbItem, Web.UI.WebControls.DataGridItem).ItemType = ListItemType.Item Or CType(dbItem, Web.UI.WebControls.DataGridItem).ItemType = ListItemType.AlternatingItem Or CType(dbItem, Web.UI.WebControls.DataGridItem).ItemType = ListItemType.SelectedItem Then
                l_b_state2 = False

                If dbItem.Cells(Me.ViewState.Item("state1ColIndex") + miFixCol).Text = 1 Or _
                   dbItem.Cells(Me.ViewState.Item("winoColIndex") + miFixCol).Text = 0 Then l_b_state2 = True
                If Not l_b_state2 Then
                    dbItem.Cells(colHeader.undo).Controls.Clear()
                Else
                    l_b_hasData = True
                End If
            End If
        Next dbItem
        dbGrid1.Columns(colHeader.undo).Visible = l_b_hasData
    End Sub

    ''' <summary>
    ''' Adds a status marker to the subject cell of each data row. A state1 value of "2" gets the
    ''' redo image. Otherwise a deadline that parses as a date earlier than now gets the delay
    ''' image. Each row gets at most one marker, because the jump skips to the next row.
    ''' </summary>
    Private Sub maskWi_wait()
        Dim l_Img_State As System.Web.UI.HtmlControls.HtmlImage
        Dim l_Str_subject As String
        Dim dbItem As System.Web.UI.WebControls.DataGridItem

        For Each dbItem In dbGrid1.Items
            '3， 是AlternatingItem这个类型可以被处理
            If dbItem.ItemType = ListItemType.Item Or dbItem.ItemType = ListItemType.AlternatingItem Or dbItem.ItemType = ListItemType.SelectedItem Then
                ' The subject text is captured first and re-added as a Label. Once a table cell
                ' has child controls, only those controls are rendered, not its Text.
                l_Str_subject = dbItem.Cells(2).Text
                If dbItem.Cells(Me.ViewState.Item("state1ColIndex") + miFixCol).Text = "2" Then
                    '被退的wi
                    Dim objlbl As New System.Web.UI.WebControls.Label
                    With objlbl
                        .Text = l_Str_subject
                    End With
                    dbItem.Cells(2).Controls.Add(objlbl)

                    l_Img_State = New System.Web.UI.HtmlControls.HtmlImage
                    With l_Img_State
                        .Height = 16
                        .Width = 16
                        .Src = "../images/redo_red.bmp"
                    End With
                    dbItem.Cells(2).Controls.Add(l_Img_State)
                    GoTo bye
                End If
                If IsDate(dbItem.Cells(Me.ViewState.Item("dldate") + miFixCol).Text) Then
                    '过期的wi
                    If CDate(dbItem.Cells(Me.ViewState.Item("dldate") + miFixCol).Text) < Now Then
                        Dim objlbl As New System.Web.UI.WebControls.Label
                        With objlbl
                            .Text = l_Str_subject
                        End With
                        dbItem.Cells(2).Controls.Add(objlbl)

                        l_Img_State = New System.Web.UI.HtmlControls.HtmlImage
                        With l_Img_State
                            .Height = 16
                            .Width = 16
                            .Src = "../images/DELAY.bmp"
                        End With
                        dbItem.Cells(2).Controls.Add(l_Img_State)
                        GoTo bye
                    End If
                End If
            End If
bye:
        Next dbItem
    End Sub

    ''' <summary>
    ''' Hides grid cells listed in a "offset|i|j|…" string. The number before the first bar is an
    ''' offset and the rest are column numbers. With no bar, or an empty string, nothing is hidden.
    ''' Header and item rows are both processed, so headers disappear with their data.
    ''' </summary>
    Private Sub setGridHiddenCols(ByVal g As System.Web.UI.WebControls.DataGrid, ByVal hiddenCols As String)
        Dim i, iSeq, k As Integer
        Dim l_Str_HiddenInView As String
        Dim colIndex As Integer '实际的列号，是大于index数组的下标的
        Dim dbItem As System.Web.UI.WebControls.TableRow

        If hiddenCols <> "" Then
            k = InStr(1, hiddenCols, "|")
            If k = 0 Then
                l_Str_HiddenInView = ""
            Else
                ' The list is wrapped in bars so that "|1|" matches only the number 1 and not 10
                ' or 11.
                iSeq = Mid(hiddenCols, 1, k - 1)
                l_Str_HiddenInView = "|" & Mid(hiddenCols, k + 1) & "|"
            End If
        Else
            l_Str_HiddenInView = ""
        End If
        For Each dbItem In g.Controls(0).Controls
            For i = miFixCol To dbItem.Cells.Count - 1
                colIndex = i + 1 - iSeq
                ' Cell i is hidden when i + 1 − offset − miFixCol is in the list; that is, field k
                ' = i − miFixCol is hidden when k + 1 − offset is listed. Example: with
                ' "5|1|2|3|4|5|6", fields 5 through 10 of the record set are hidden.
                If InStr(1, l_Str_HiddenInView, "|" & colIndex - miFixCol & "|") > 0 Then
                    dbItem.Cells(i).Visible = False
                End If
            Next i
        Next dbItem
    End Sub

    ''' <summary>
    ''' Adds one detail section to panelMain for a table: a bold heading with the alias, or the name
    ''' when the alias is empty, and an auto-column DataGrid of that table's rows for the given
    ''' record id. When no rows come back, the heading is removed again. On a component error other
    ''' than code 4220, the main grid is hidden and the panel cleared.
    ''' </summary>
    Public Sub newDetailTable(ByVal Tab As ESData.ESTable, ByVal rcId As String)
        Dim tmpInt As Integer
        Dim l_dt_Book As System.Data.DataTable
        Dim m_DataView As DataView
        Dim l_lbl_SheetName As New System.Web.UI.WebControls.Label
        With l_lbl_SheetName
            .ID = "lbl" + CStr(Tab.Id)
            .Text = "[ " & IIf(Tab.[alias] <> "", Tab.[alias], Tab.Name) & " ]"
            .Font.Bold = True
            .Attributes.Add("align", "left")
            .ForeColor = Drawing.Color.FromName("#FF9900")
            .Style.Add("margin-left", "40px")
        End With
        panelMain.Controls.Add(l_lbl_SheetName)

        Dim objDG As New System.Web.UI.WebControls.DataGrid
        Dim l_Rs_Taskdata As New ADODB.Recordset
        Dim l_Row As DataRow
        Dim ordItem As String
        ' Initialises this table's sort key so dataGridSort always finds a string when this grid
        ' is sorted.
        If (ViewState.Item("sortdbGrid" & Tab.Id) Is Nothing) Then
            ViewState.Item("sortdbGrid" & Tab.Id) = ""
        End If

        Call publicCls.getOrderInfo(ViewState.Item("sortdbGrid" & Tab.Id), msOrdByFld, miOrdBy)
        ordItem = ""
        l_Rs_Taskdata = Tab.getDataRC(rcId, -1, miTid, ordItem, ordItem, thisConn.UserId)

        ' Code 4220 from the component is not reported and is handled like an ordinary result.
        If Tab.errNumber <> 0 AndAlso Tab.errNumber - vbObjectError <> 4220 Then
            errWindow.errDebug(Me, Tab.errNumber - vbObjectError, Tab.errDescription, True)
            dbGrid1.Visible = False
            If panelMain.Controls.Count > 0 Then panelMain.Controls.Clear()
            If Not (l_Rs_Taskdata Is Nothing) Then
                If l_Rs_Taskdata.State = ADODB.ObjectStateEnum.adStateOpen Then l_Rs_Taskdata.Close()
                l_Rs_Taskdata = Nothing
            End If
            Exit Sub
        End If

        ' Only an open recordset that is not at EOF goes on to getData; Nothing, closed or empty
        ' results go to clearCollection.
        If l_Rs_Taskdata Is Nothing OrElse l_Rs_Taskdata.State = ADODB.ObjectStateEnum.adStateClosed Then
        Else
            If Not l_Rs_Taskdata.EOF Then GoTo getData
        End If
        GoTo clearCollection

getData:
        If l_Rs_Taskdata.BOF Then GoTo clearCollection

        l_dt_Book = New System.Data.DataTable

        For tmpInt = 0 To l_Rs_Taskdata.Fields.Count - 1
            l_dt_Book.Columns.Add(l_Rs_Taskdata.Fields(tmpInt).Name)
            l_dt_Book.Columns.Item(l_dt_Book.Columns.Count - 1).AllowDBNull = True
            If l_Rs_Taskdata.Fields(tmpInt).Type = ADODB.DataTypeEnum.adDate Or l_Rs_Taskdata.Fields(tmpInt).Type = ADODB.DataTypeEnum.adDBDate Or l_Rs_Taskdata.Fields(tmpInt).Type = ADODB.DataTypeEnum.adDBTime Or l_Rs_Taskdata.Fields(tmpInt).Type = ADODB.DataTypeEnum.adDBTimeStamp Then
                l_dt_Book.Columns.Item(l_dt_Book.Columns.Count - 1).DataType = Type.GetType("System.DateTime")
                'datatable 不怕时间是空的，你可以把null 给表。
                ' 而odbc不怕空串，不怕对它进行format，当然比如对数字格式化就非你不可了
            End If
        Next

        Do Until l_Rs_Taskdata.EOF Or l_Rs_Taskdata.BOF
            l_Row = l_dt_Book.NewRow
            For tmpInt = 0 To l_Rs_Taskdata.Fields.Count - 1
                If IsDBNull(l_Rs_Taskdata.Fields(tmpInt).Value) Then
                    l_Row.Item(tmpInt) = DBNull.Value
                Else
                    l_Row.Item(tmpInt) = l_Rs_Taskdata.Fields(tmpInt).Value
                End If
            Next
            l_dt_Book.Rows.Add(l_Row)
            l_Rs_Taskdata.MoveNext()
        Loop

        ' The recordset is closed here, before binding, so clearCollection is not reached on this
        ' path.
        l_Rs_Taskdata.Close() : l_Rs_Taskdata = Nothing 'close rs because it eats lots of memory
        m_DataView = New System.Data.DataView(l_dt_Book)
        If m_DataView.Count = 0 Then Exit Sub

        Try
            With objDG
                ' The ID "dbGrid" plus the table id makes dataGridSort's key "sort" plus the ID
                ' equal to the "sortdbGrid" key initialised above.
                .ID = "dbGrid" & Tab.Id
                .AllowPaging = False
                .AllowSorting = True
                .AutoGenerateColumns = True
                ' DataStyleSet below sets the header colour again from thisstyle, so this value is
                ' replaced.
                .HeaderStyle.BackColor = Drawing.Color.FromName(Application("thBgColor"))

                Call DataStyleSet(objDG)


                .CellPadding = 3
                .CellSpacing = 0
                .BorderWidth = Unit.Pixel(1)
                .Width = System.Web.UI.WebControls.Unit.Parse("96%")
                .DataSource = m_DataView
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                .DataBind()

                If .AllowSorting Then
                    Call publicCls.setGridHeaderText(objDG, ViewState.Item("sortdbGrid" & Tab.Id))
                End If
                ' Attached on every rebuild. Page_Load recreates these grids on each postback, so
                ' a header click finds this handler.
                AddHandler .SortCommand, AddressOf dataGridSort
                .Attributes.Add("style", "margin-top: 5px;margin-bottom: 10px;margin-left:20px;border:1px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
            End With
        Catch ex As Exception
            errWindow.errDebug(Me, -696, ex.Message, True)
        End Try
        panelMain.Controls.Add(objDG)


        Return
' Runs when there is no data: it closes what is open and removes the heading so the table leaves
' nothing on the page.
clearCollection:
        If Not (l_Rs_Taskdata Is Nothing) Then
            If l_Rs_Taskdata.State = ADODB.ObjectStateEnum.adStateOpen Then l_Rs_Taskdata.Close()
            l_Rs_Taskdata = Nothing
        End If
        panelMain.Controls.Remove(l_lbl_SheetName)
    End Sub

    ''' <summary>
    ''' Row commands of the main grid. The work-item id comes from cell WiIdColIndex + miFixCol, and
    ''' the command is ignored when that cell is empty. "dowi" opens the item in main.aspx. "undo"
    ''' sends the item back through ESMgr, refreshes the grid, writes a log entry and shows a client
    ''' message box.
    ''' </summary>
    Private Sub dbGrid_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid1.ItemCommand
        Dim item As DataGridItem = e.Item
        Dim l_Xmle_Op As System.Xml.XmlElement
        ' Only the undo branch uses this element. It must be an XmlElement in the session, and its
        ' attributes are changed on that same session object.
        l_Xmle_Op = Session("goOp")

        Dim l_Str_WiId As String = e.Item.Cells(Me.ViewState.Item("WiIdColIndex") + miFixCol).Text
        If l_Str_WiId = "" Then Exit Sub
        Select Case e.CommandName
            Case "dowi"
                ' The session report reference takes precedence; the row's rtuid cell is used only
                ' when the session value is empty.
                Dim l_Str_Url As String = "../Appfunc/main.aspx?repref=" & _
                                IIf(Session("repref") = "", e.Item.Cells(Me.ViewState.Item("RepRefColIndex") + miFixCol).Text, Session("repref")) & _
                                "&rcId=" & e.Item.Cells(Me.ViewState.Item("RcIdColIndex") + miFixCol).Text & _
                                "&wiId=" & l_Str_WiId & _
                                "&aepUrl=" & aepUrl & "&tid1=" & miTid & "&isReadOnly=0"
                Session.Item("dowi") = True
                Response.Redirect(l_Str_Url)


            Case "undo"
                l_Xmle_Op.SetAttribute("t", 35)
                l_Xmle_Op.SetAttribute("wi", l_Str_WiId)
                Dim l_Str_msg, l_Str_Cmd As String
                l_Str_msg = ""
                Dim l_Obj_Wi As ESSvr.workItem
                l_Obj_Wi = New ESSvr.workItem
                l_Obj_Wi.connect(thisConn.Server, thisConn.DBName)
                If Not l_Obj_Wi.GetOne(l_Str_WiId, Nothing) Then
                    errWindow.errDebug(Me, l_Obj_Wi.errNumber - vbObjectError, l_Obj_Wi.ErrDescription, True)
                    l_Obj_Wi = Nothing
                    GoTo bye
                End If
                ' Log text is "task - sender - time - description", and the sender part is left
                ' out when it is empty.
                l_Str_msg = l_Obj_Wi.taskName
                If l_Obj_Wi.sendBy <> "" Then l_Str_msg = l_Str_msg & " - " & l_Obj_Wi.sendBy
                l_Str_msg = l_Str_msg & " - " & l_Obj_Wi.sendTime & " - " & l_Obj_Wi.description
                l_Obj_Wi = Nothing
                Dim l_Obj_ESMgr As ESSvr.ESMgr
                l_Obj_ESMgr = New ESSvr.ESMgr
                l_Obj_ESMgr.connect(thisConn.Server, thisConn.DBName, "")
                ' The operation XML carries the values set on l_Xmle_Op at the start of this
                ' branch.
                If Not l_Obj_ESMgr.reDoWorkItem(l_Xmle_Op.OuterXml, True, False, False, "", "") Then
                    errWindow.errDebug(Me, l_Obj_ESMgr.errNumber - vbObjectError, l_Obj_ESMgr.ErrDescription, True)
                    l_Obj_ESMgr = Nothing
                    GoTo bye
                End If
                ' The grid is rebuilt right after the undo succeeds, before logging, so a later
                ' logging error does not leave the row displayed.
                Call setDbGrid()
                If Not l_Obj_ESMgr.addLog(l_Xmle_Op.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") & " - " & mRm.GetString("00292"), l_Str_msg) Then
                    errWindow.errDebug(Me, l_Obj_ESMgr.errNumber - vbObjectError, l_Obj_ESMgr.ErrDescription, True)
                    l_Obj_ESMgr = Nothing
                    GoTo bye
                End If
                l_Obj_ESMgr = Nothing

                ' Builds a client-side VBScript MsgBox with localized text and title, padded with
                ' spaces for width.
                l_Str_Cmd = "MsgBox space(5) & """ & mRm.GetString("00188") & """ & space(15), vbInformation+vbOKOnly," & """" & mRm.GetString("00147") & """" & vbCr
                errWindow.innerScript(Me, (l_Str_Cmd), "vbscript", "showMsgClientScript", True, 0)
        End Select
bye:
    End Sub

    ''' <summary>
    ''' Selecting a row rebuilds everything, so the detail grids follow the newly selected record.
    ''' </summary>
    Private Sub dbGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dbGrid1.SelectedIndexChanged

        Call setDbGrid()
    End Sub

    Private Sub btnGotoCond_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGotoCond.Click

        ' Opens the condition page with this page as the return address.
        Response.Redirect("../Appfunc/dataCond.aspx?aepUrl=" & (aepUrl))
    End Sub

    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        ' Passes the style colours, the stripe flag, the grid's selected index and varrayList to
        ' the shared per-item handler.
        publicCls.gridItemDataBound(e, thisstyle.turnflag = "1", thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor, sender.SelectedIndex, varrayList)
    End Sub

    ''' <summary>
    ''' Copies the style settings onto a grid's header and item styles; each flag counts as on only
    ''' when it equals 1. When header underline is off, the CssClass "delUnderline" is assigned
    ''' instead of clearing Font.Underline. Unit.Parse throws on a height string it cannot read;
    ''' both callers run this inside a Try block.
    ''' </summary>
    Public Sub DataStyleSet(ByVal g As System.Web.UI.WebControls.DataGrid)
        With g
            .SelectedItemStyle.BackColor = Drawing.Color.FromName(thisstyle.thselBgColor)

            .HeaderStyle.BackColor = Drawing.Color.FromName(thisstyle.thBgColor)
            .HeaderStyle.ForeColor = Drawing.Color.FromName(thisstyle.thbgFontColor) '字体的颜色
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
                .HeaderStyle.HorizontalAlign = HorizontalAlign.Center '对齐方式

            Else
                .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            End If

            '***************************************************** htmStyle
            .ItemStyle.BackColor = Drawing.Color.FromName(thisstyle.HbgColor) '背景颜色
            .ItemStyle.ForeColor = Drawing.Color.FromName(thisstyle.HbgFontColor) '字体的颜色
            .ItemStyle.Font.Name = thisstyle.HbgFontName
            If thisstyle.setHBold = 1 Then
                .ItemStyle.Font.Bold = True
            Else
                .ItemStyle.Font.Bold = False
            End If
            If thisstyle.setHItalic = 1 Then
                .ItemStyle.Font.Italic = True
            Else
                .ItemStyle.Font.Italic = False
            End If

            If thisstyle.setHOverline = 1 Then
                .ItemStyle.Font.Overline = True
            Else
                .ItemStyle.Font.Overline = False
            End If
            If thisstyle.setHUnderline = 1 Then
                .ItemStyle.Font.Underline = True
            Else
                .ItemStyle.Font.Underline = False
            End If
            If thisstyle.setHStrikeout = 1 Then
                .ItemStyle.Font.Strikeout = True
            Else
                .ItemStyle.Font.Strikeout = False
            End If
            If thisstyle.setHClrj = 1 Then
                .ItemStyle.HorizontalAlign = HorizontalAlign.Center '对齐方式

            Else
                .ItemStyle.HorizontalAlign = HorizontalAlign.Left
            End If
            .ItemStyle.Height = Unit.Parse(thisstyle.Htheight)
        End With
    End Sub

End Class
End Namespace
