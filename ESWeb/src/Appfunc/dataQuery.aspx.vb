Imports System.Web
Imports System.Web.Session
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports ESSvr

Imports System.Xml
Imports System.Xml.XPath
Imports ADODB
Imports System.Resources

Imports System.Configuration


Imports System.Drawing
Imports System.Text
Imports System.Security.Cryptography


Namespace Appfunc


''' <summary>
''' Page that lists the records of the module named by Session("repref") in dbGrid1, one page at a
''' time. It supports paging and sorting and adds per-row action buttons: open, update, redo, undo,
''' delete, lock or open, and delete process. When the template has more than one table, it adds a
''' read-only detail grid per extra table under panelMain for the selected row. Session supplies the
''' connection, grid style and mode flags. ViewState carries the page index, sort strings and the
''' positions of special recordset columns between postbacks.
''' </summary>
Public Class dataQuery
    Inherits System.Web.UI.Page

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Init runs before Load, so mRm and thisConn are in place before Page_Load and every event
    ''' handler use them. When the resource manager is missing, the error is reported and thisConn
    ''' is left unassigned.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 该方法调用是 Web 窗体设计器所必需的
        '不要使用代码编辑器修改它。
        InitializeComponent()

        ' The resource manager is shared application-wide and supplies every localized caption,
        ' message and log text on this page through numbered keys.
        mRm = CType(Application("RM"), Resources.ResourceManager)
        If mRm Is Nothing Then
            errWindow.errDebug(Me, -32, "Localized resources were not available." & "<p>" & "Please contact the administrator.", True)
            Exit Sub
        End If
        ' Page_Load checks Session("conn") for Nothing before any grid work. This field only
        ' caches the cast value for the rest of the request.
        thisConn = CType(Session("conn"), inc.connInfo)
    End Sub

#End Region

    'colHeader定义了对于哪些列作特别处理(添加一个新列时，可添加一个新的枚举值;对现有列的修改可参照代码作适当的修改)
    Public Enum colHeader
        ''' <summary>
        ''' Each value is the position of a declared column in dbGrid1, from chkbox at 0 to delete
        ''' at 8. They are used directly as indexes into Columns and into each row's Cells, so a new
        ''' value needs a declared grid column at the same position. The nine declared columns are
        ''' why miFixCol starts at 9.
        ''' </summary>
        chkbox
        rcId
        detail
        proc
        open
        redo
        undo
        update
        delete
    End Enum

    '定义一个资源管理器
    Public mRm As Resources.ResourceManager

    ''' <summary>
    ''' Page_Load fills neither of these. Before each fetch, the sort string from ViewState is
    ''' passed together with these two fields to publicCls.getOrderInfo, and the fields are then
    ''' handed to getData_1.
    ''' </summary>
    Private sOrdByFld As String = ""        'from dataCond session
    Private iOrdBy As Long = 0              'from dataCond session
    ''' <summary>
    ''' Set on every load and passed to dataCond.aspx as the aepUrl query value when the user opens
    ''' the condition page.
    ''' </summary>
    Private aepUrl As String

    ''' <summary>
    ''' Taken from the noCopy application setting when present. The value goes through CInt without
    ''' a numeric check.
    ''' </summary>
    Private miNoCopy As Integer = 0
    ''' <summary>
    ''' Default 50. It is replaced only when the dataMaxLen setting exists and is numeric.
    ''' </summary>
    Private mIMaxLen As Integer = 50

    ''' <summary>
    ''' True only when HeaderStyleWrap is numeric and equals 0. Any other number, or a missing
    ''' setting, leaves it False.
    ''' </summary>
    Private mbStyleWrap As Boolean = False

    ''' <summary>
    ''' Filled from the template's multiUpd only when Session("flag") is not "R". adjustMenu acts on
    ''' 0 and 1 only, so while it stays -1 no row gets the update or delete button.
    ''' </summary>
    Private miMultiUpd As Integer = -1 '-1表示未初始化，0表示第一次使用后不能用它处理，1表示可以多重处理

    Private miFixCol As Integer = 9

    ''' <summary>
    ''' Export stays off unless the exprotExlToLocal setting is a nonzero number. setdbgrid also
    ''' requires ACMgr permission.
    ''' </summary>
    Private mbCanExport As Boolean = False

    Private thisConn As inc.connInfo

    ''' <summary>
    ''' Copied from the session style on each load. DataStyleSet uses it as the selected-row
    ''' background.
    ''' </summary>
    Private selbgcolor As String = ""
    Private turnflag As String = ""
    ''' <summary>
    ''' Passed into publicCls.gridItemDataBound for every bound item. showGrid then reads its
    ''' largest numeric entry to size the master grid.
    ''' </summary>
    Private varrayList As New ArrayList
    ''' <summary>
    ''' Session grid style. Page_Load reads it on every request, and all styling and page-size
    ''' decisions depend on it.
    ''' </summary>
    Private thisstyle As inc.styleInfo

    '设置分页的实现函数
    Public Sub ShowButton()
        ' The pager shows a 1-based page number, so the zero-based CurrentPageIndex is shifted by
        ' one.
        btnGo.Visible = True
        lblCurPage.Text = ViewState("CurrentPageIndex") + 1
        lblPageNum.Text = ViewState("PageCount")

        ' The label text is compared with the number 1 through VB's late-bound string-to-number
        ' conversion. On page 1, First and Previous show as plain labels instead of buttons.
        If lblCurPage.Text = 1 Then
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

        ' Both sides are integer text written by this method, so string equality means last page.
        ' With a single page, both the first and last controls show as labels.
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

    '排序事件
    Public Sub dataGridSort(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs)
        ' The key is "sort" plus the grid ID. That gives "sortdbGrid1" for the master grid and
        ' "sortdbGrid" plus the table id for detail grids, matching the keys read in setdbgrid and
        ' newDetailTable.
        Dim strSort As String = CStr(ViewState("sort" & sender.id))
        Dim asc As String
        ' A stored string such as "Name asc" contains " asc" or " desc". An empty string contains
        ' neither, so the first click always sorts ascending.
        If (strSort.ToLower.IndexOf(" desc") = -1 And strSort.ToLower.IndexOf(" asc") = -1) = True Then
            ' No previous sort
            asc = " asc"
        Else
            ' The previous column is the text before the first space. For "Amount desc", that is
            ' "Amount".
            Dim strLastColumnSorted As String = strSort.Substring(0, strSort.IndexOf(" "))
            ' Clicking the same column toggles the direction: "Amount asc" becomes "Amount desc"
            ' and back. Clicking another column, such as Date, starts at "Date asc".
            If (strLastColumnSorted = e.SortExpression) = True Then
                ' Same column as being clicked, just opposite sort
                If strSort.ToLower.IndexOf(" asc") = -1 = True Then
                    ' Currently descending
                    asc = " asc"
                Else
                    asc = " desc"
                End If
            Else
                ' New column clicked
                asc = " asc"
            End If
        End If
        ' Only the string is stored here. The next setdbgrid rebuild turns it into order
        ' information for the master fetch, or into DataView.Sort for a detail grid.
        ViewState("sort" & sender.id) = e.SortExpression & asc
        '对dbgrid1进行排序
        setdbgrid(Session("repref"))
    End Sub

    ''' <summary>
    ''' Non-numeric input becomes 1. The value is then clamped to the range 1 to PageCount by
    ''' late-bound numeric comparison. For example, with 5 pages, typing 9 shows page 5 and stores
    ''' index 4.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        If IsNumeric(txtCurPage.Text) = False Then
            txtCurPage.Text = 1
        End If
        If txtCurPage.Text > ViewState("PageCount") Then
            txtCurPage.Text = ViewState("PageCount")
        ElseIf txtCurPage.Text < 1 Then
            txtCurPage.Text = 1
        End If
        ViewState("CurrentPageIndex") = txtCurPage.Text - 1
        '对dbgrid1进行分页
        setdbgrid(Session("repref"))
    End Sub

    ''' <summary>
    ''' Works from the page number that ShowButton last wrote into lblCurPage. The label keeps its
    ''' text across the postback, so "pre" and "next" are simple arithmetic on it. ShowButton hides
    ''' Previous on page 1 and Next on the last page, which keeps the result in range.
    ''' </summary>
    Public Sub PageChange(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Select Case e.CommandArgument
            Case "first"
                lblCurPage.Text = 1
            Case "pre"
                lblCurPage.Text -= 1
            Case "next"
                lblCurPage.Text += 1
            Case "last"
                lblCurPage.Text = ViewState("PageCount")
        End Select
        ' The page is stored back as a zero-based index. setdbgrid then fetches that page.
        ViewState("CurrentPageIndex") = lblCurPage.Text - 1
        '对dbgrid1进行翻页
        setdbgrid(Session("repref"))
    End Sub

    ''' <summary>
    ''' Reads configuration and session style on every request, then builds the grid. On postbacks
    ''' the grid is also rebuilt here, before control events run, so dynamically created lock
    ''' buttons and detail grids exist again with their handlers attached when their events fire.
    ''' Handlers that change paging, sorting or data then rebuild it a second time.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The condition page receives this URL so it can return to this page.
        aepUrl = "../Appfunc/dataQuery.aspx"

        ' The value goes straight through CInt, so this setting is expected to be an integer
        ' whenever it is present.
        If Not (ConfigurationSettings.AppSettings("noCopy") Is Nothing) Then
            miNoCopy = CInt(ConfigurationSettings.AppSettings("noCopy"))

        End If

        If Not (ConfigurationSettings.AppSettings("dataMaxLen") Is Nothing) Then
            If IsNumeric(ConfigurationSettings.AppSettings("dataMaxLen")) Then

                mIMaxLen = CInt(ConfigurationSettings.AppSettings("dataMaxLen"))
            End If
        End If

        If Not (ConfigurationSettings.AppSettings("HeaderStyleWrap") Is Nothing) Then
            If IsNumeric(ConfigurationSettings.AppSettings("HeaderStyleWrap")) Then

                ' Wrap is set only for a numeric value of exactly 0.
                mbStyleWrap = CDbl(ConfigurationSettings.AppSettings("HeaderStyleWrap")) = 0
            End If
        End If

        '根据配置文件设置，判断是否可能从本地导出Excel文档
        If Not (ConfigurationSettings.AppSettings("exprotExlToLocal") Is Nothing) Then
            If IsNumeric(ConfigurationSettings.AppSettings("exprotExlToLocal")) Then
                ' Any nonzero numeric value allows export. Non-numeric values leave the default
                ' False.
                mbCanExport = (CDbl(ConfigurationSettings.AppSettings("exprotExlToLocal")) <> 0)
            End If
        End If

        ' Alternating-row colours, selection colour and page size all come from this session
        ' object.
        thisstyle = CType(Session("GridStyleStructure"), inc.styleInfo)
        selbgcolor = thisstyle.thselBgColor
        turnflag = thisstyle.turnflag

        ' The first request resets paging, records how the page was reached and clears the sort.
        ' Data binding for the page's own expressions runs only when localized resources were
        ' loaded.
        If Not IsPostBack Then
            If Not (mRm Is Nothing) Then
                Page.DataBind()
            End If
            ViewState("CurrentPageIndex") = 0
            ' The caller passes ifHasCond. Only "1" keeps the filter that the condition page left
            ' in Session("DataCond").
            ViewState("ifHasCond") = Request.QueryString("ifHasCond") '从哪个页面跳到本页面
            ViewState("sortdbGrid1") = ""

            If ViewState("ifHasCond") <> "1" Then
                ' Entering the page any other way clears Session("DataCond"), so an earlier
                ' condition is not applied to this listing.
                Session("DataCond") = ""
            End If

            '没有connection
            If Session("conn") Is Nothing Then
                ' The error code comes from PridaLio.errCode and the message from the resource
                ' table. The request stops before any grid is built.
                errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Exit Sub
            End If

            '初始化
            initViewState()

            '首次显示
            setdbgrid(Session("repref"), True)

        Else
            ' Postbacks repeat the connection check, because the session may have lost its
            ' connection between requests.
            If Session("conn") Is Nothing Then
                '没有connection
                errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Exit Sub
            End If

            '更新
            setdbgrid(Session("repref"), False)

        End If

    End Sub

    ''' <summary>
    ''' Minus one means the column was not found. showGrid overwrites an entry only when the
    ''' recordset has a column with the matching name. Entries then persist in ViewState across
    ''' postbacks, because only the first request calls this reset.
    ''' </summary>
    Public Sub initViewState()
        ViewState("RepRefColIndex") = -1
        ViewState("RcIdColIndex") = -1
        ViewState("WiIdColIndex") = -1
        ViewState("lstFillerColIndex") = -1
        ViewState("lockStateColIndex") = -1
        ViewState("comByColIndex") = -1
    End Sub

    '显示实例数据
    Public Sub setdbgrid(ByVal repref As String, Optional ByVal bFirst As Boolean = False)
        ' Fetches one page of the master table and shows it in dbGrid1. It then applies
        ' permissions and row merging through adjustMenu and adds a detail grid for each further
        ' table. Every failure or empty result jumps to showTable, which presents an empty grid
        ' with one page, except the case where the template has no tables at all.
        Dim ti As Integer, ci As Integer

        Dim pi As Integer
        Dim i As Integer

        Dim lRecordNum As Long

        ' In mode "W", nothing is fetched and the empty state is shown at once.
        If Session("flag") = "W" Then
            GoTo showTable
        End If

        Dim tmpTemplate As ESSvr.Template

        tmpTemplate = New ESSvr.Template

        If Not tmpTemplate.connect(thisConn.Server, thisConn.DBName) Then
            ' Subtracting vbObjectError turns the component's COM-style error number back into its
            ' own code. For example, vbObjectError + 4220 becomes 4220.
            errWindow.errDebug(Me, tmpTemplate.errNumber - vbObjectError, tmpTemplate.ErrDescription, True)
            tmpTemplate = Nothing
            GoTo showTable
        End If
        ' Mode "R" skips loading the template. miMultiUpd then keeps its earlier value and the
        ' tables are still requested.
        If Session("flag") <> "R" Then
            If Not tmpTemplate.GetOne(1, repref) Then
                errWindow.errDebug(Me, tmpTemplate.errNumber - vbObjectError, tmpTemplate.ErrDescription, True)
                tmpTemplate = Nothing
                GoTo showTable
            End If
            ' This single value decides, in adjustMenu, whether any user, only the last filler or
            ' nobody may update or delete a row.
            miMultiUpd = tmpTemplate.multiUpd '一个资料只能由一个人锁定
        End If

        Dim Tabs As ESData.ESTables

        Tabs = New ESData.ESTables

        ' The object built on the previous line is replaced by the returned collection.
        Tabs = tmpTemplate.GetTables(repref, 1, -1, 0)

        If Tabs Is Nothing Then
            errWindow.errDebug(Me, tmpTemplate.errNumber - vbObjectError, tmpTemplate.ErrDescription, True)
            tmpTemplate = Nothing
            Tabs = Nothing
            GoTo showTable
        ElseIf Tabs.Count = 0 Then
            tmpTemplate = Nothing
            Tabs = Nothing
            Exit Sub
        End If

        ' With only the master table there are no detail grids to open, so the detail button
        ' column is hidden.
        If Tabs.Count = 1 Then
            dbGrid1.Columns(colHeader.detail).Visible = False
        End If

        Dim Tab As ESData.ESTable

        ci = 1

        ' The collection is indexed from 1. Item 1 is the master table shown in dbGrid1, and items
        ' 2 and up become detail grids.
        Tab = Tabs.Item(1)

        With lbl1
            ' The caption shows the table alias when it is non-empty, otherwise the table name.
            .Text = "[ " & IIf(Tab.alias <> "", Tab.alias, Tab.Name) & " ]"
            .Attributes.Add("align", "left")
            .ForeColor = System.Drawing.Color.FromName("#FF9900")
            .Style.Add("margin-left", "40px")
        End With

        Dim rstData As New ADODB.Recordset
        Dim tmpFilter As String = ""
        Call publicCls.getOrderInfo(ViewState("sortdbGrid1"), sOrdByFld, iOrdBy)
        Dim hiddenCols As String = ""
        lRecordNum = 0
        Dim aeCaption As String = ""
        '有条件
        If ViewState("ifHasCond") = 1 Then
            tmpFilter = Session("DataCond")
        End If
        ' When both group values are non-empty, publicCls.makeGrpFilter merges the group
        ' restriction into the filter, which may still be empty.
        If Session("grpFldId") <> "" And Session("grpFldV") <> "" Then
            tmpFilter = publicCls.makeGrpFilter(tmpFilter, Session("grpFldId"), Session("grpFldV"), thisConn.Server, thisConn.DBName)
        End If
        Dim r As Integer = thisstyle.pageSize
        ' Only one page is requested: page size r and the 1-based page number CurrentPageIndex +
        ' 1. lRecordNum goes in as 0 and is then handed to showGrid as the total record count.
        ' aeCaption is handed to showGrid as its hidden-column string.
        rstData = Tab.getData_1(Tab.Id, tmpFilter, "", thisConn.UserId, 0, sOrdByFld, iOrdBy, r, ViewState("CurrentPageIndex") + 1, lRecordNum, 0, 0 _
                             , Nothing, Nothing, _
                             aeCaption, #1/1/1900#, #1/1/2200#, "", True, 2)

        ' Errors from the table object are reported through its errNumber, using the same
        ' vbObjectError offset.
        If Tab.errNumber <> 0 Then
            errWindow.errDebug(Me, Tab.errNumber - vbObjectError, Tab.errDescription, True)
            tmpTemplate = Nothing
            Tabs = Nothing
            rstData = Nothing
            GoTo showTable
        End If

        '如果rst是关闭状态，使用rst.state=0测试是否关闭(在ADO中rst.state=0表示关闭)
        If rstData.State = ADODB.ObjectStateEnum.adStateClosed OrElse rstData.EOF OrElse rstData.BOF Then
            tmpTemplate = Nothing
            Tabs = Nothing
            If rstData.State = ADODB.ObjectStateEnum.adStateOpen Then '如果rst是打开状态，关闭它
                rstData.Close()
            End If
            rstData = Nothing
            GoTo showTable
        End If

        ' showGrid reads the recordset to its end. The recordset is closed right after, because
        ' nothing else reads it.
        showGrid(dbGrid1, rstData, aeCaption, lRecordNum)
        If rstData.State = ADODB.ObjectStateEnum.adStateOpen Then '如果rst是打开状态，关闭它
            rstData.Close()
        End If
        rstData = Nothing

        Dim oACMgr As New ESSvr.ACMgr

        oACMgr.connect(thisConn.Server, thisConn.DBName)

        '不允许导出
        If Not (mbCanExport AndAlso oACMgr.canExportRep(thisConn.UserId, Session("repref"))) Then
            dbGrid1.Columns(colHeader.chkbox).Visible = False
            export.Visible = False
        End If
        ' adjustMenu works on the rendered rows, so it must run after showGrid has bound dbGrid1.
        adjustMenu()

        '清空panelMain里的控件
        If panelMain.Controls.Count > 0 Then
            ' Detail grids are added fresh on every rebuild. Clearing first keeps them from
            ' stacking up across calls.
            panelMain.Controls.Clear()
        End If

        '不只一张表，添加详细信息
        If Tabs.Count > 1 Then
            ' Detail rows are looked up by the selected row's _rcid. Without that column, no
            ' detail grid is built.
            If CInt(ViewState("RcIdColIndex")) < 0 Then
                Exit Sub
            End If

            For ti = 2 To Tabs.Count
                Tab = Tabs.Item(ti)
                ' showGrid makes sure a row is selected whenever there are items. The record id is
                ' read from cell RcIdColIndex + miFixCol, for example cell 9 when _rcid is the
                ' first field.
                newDetailTable(Tab, dbGrid1.SelectedItem.Cells(ViewState("RcIdColIndex") + miFixCol).Text)

            Next ti
        End If

        tmpTemplate = Nothing
        Tabs = Nothing
        Exit Sub

' Shared empty state for every failure and no-data path: grid hidden, zero records, one page at
' index 0, no detail grids and no export. The condition button stays visible only when the user
' came through the condition page, so the filter can be changed.
showTable:
        dbGrid1.Visible = False

        lblRecordNum.Text = 0

        ViewState("PageCount") = 1
        ViewState("CurrentPageIndex") = 0
        ShowButton()

        If panelMain.Controls.Count > 0 Then
            panelMain.Controls.Clear()
        End If

        If ViewState("ifHasCond") <> 1 Then
            btnGotoCond.Visible = False
        End If
        export.Visible = False

    End Sub

    ''' <summary>
    ''' Copies the recordset into a DataTable, notes where the special columns are, works out the
    ''' page count and binds the grid. It then sizes, colours and selects the rows and hides
    ''' configured columns. hiddenCols receives the caption text that getData_1 returned to
    ''' setdbgrid.
    ''' </summary>
    Private Sub showGrid( _
        ByVal g As DataGrid, _
        ByRef rs As ADODB.Recordset, _
        ByVal hiddenCols As String, _
        ByVal lRecordNum As Long _
        )
        Dim ci As Integer, ri As Integer
        Dim colName As String
        Dim dt As System.Data.DataTable
        Dim dv As DataView
        Dim maxRowNum As Integer
        Dim recount As Integer

        ' setdbgrid has already rejected empty recordsets, so this only guards direct calls.
        If rs.EOF Then
            Exit Sub
        End If

        Try
            dt = New System.Data.DataTable
            'add columns
            For ci = 0 To rs.Fields.Count - 1
                colName = rs.Fields(ci).Name

                dt.Columns.Add(colName)
                ' Names match without regard to case. The stored value is the field position,
                ' which later code turns into a grid cell index by adding miFixCol.
                Select Case colName.ToLower

                    Case "_rcid"
                        ViewState("RcIdColIndex") = ci

                    Case "_wiid"
                        ViewState("WiIdColIndex") = ci

                    Case "rtuid"
                        ViewState("RepRefColIndex") = ci

                    Case "_lstfiller"
                        ViewState("lstFillerColIndex") = ci

                    Case "_lockstate"
                        ViewState("lockStateColIndex") = ci

                    Case "_comby"
                        ViewState("comByColIndex") = ci
                End Select
                ' The column just added is always the last one, so Count - 1 addresses it.
                dt.Columns(dt.Columns.Count - 1).AllowDBNull = True
                If rs.Fields(ci).Type = ADODB.DataTypeEnum.adDate Or rs.Fields(ci).Type = ADODB.DataTypeEnum.adDBDate Or rs.Fields(ci).Type = ADODB.DataTypeEnum.adDBTime Or rs.Fields(ci).Type = ADODB.DataTypeEnum.adDBTimeStamp Then
                    dt.Columns(dt.Columns.Count - 1).DataType = System.Type.GetType("System.DateTime")
                End If
            Next ci

            'add header
            If ViewState("WiIdColIndex") <> -1 Then
                CType(g.Columns(colHeader.proc), System.Web.UI.WebControls.HyperLinkColumn).DataNavigateUrlField = "_wiId"
                If thisConn.User.isProcAdmin Then dt.Columns.Add("delProc")
            End If
            ' The lock column is added after delProc, so it becomes the last grid cell and delProc
            ' the one before it. adjustMenu relies on this order when it picks the cells for its
            ' buttons.
            If thisConn.User.isAdministrator Or thisConn.User.isOwner Then dt.Columns.Add("lock")

            'add rows

            Dim pageSize As Integer = CInt(thisstyle.pageSize)
            '每页记录数
            lblRecordNum.Text = lRecordNum '总记录数
            ' PageCount is the total divided by the page size, rounded up, with a minimum of 1.
            ' For example, 45 records at 20 per page gives 3 pages, and 0 records still gives 1.
            ViewState("PageCount") = Math.Max(1.0, Math.Ceiling(lblRecordNum.Text / pageSize)) '根据总记录数和每页记录数计算所得的总页数

            ' When the total shrinks, such as after a deletion, the page index is pulled back to
            ' the last existing page. For example, index 3 with 3 pages becomes index 2.
            If (ViewState("CurrentPageIndex") + 1) > ViewState("PageCount") Then
                ViewState("CurrentPageIndex") = ViewState("PageCount") - 1
            End If
            ri = 0
            ' The recordset holds a single page, so each of its rows is copied. Columns added
            ' after the fields, such as lock or delProc, stay null.
            While Not (rs.EOF Or rs.BOF)
                Dim dr As System.Data.DataRow = dt.NewRow
                For ci = 0 To rs.Fields.Count - 1
                    dr.Item(ci) = rs.Fields.Item(ci).Value
                Next
                dt.Rows.Add(dr)
                rs.MoveNext()
                ri = ri + 1
            End While

            dv = New DataView(dt)

            ' The button columns take their localized captions on every bind.
            With g
                'Header--设置datagrid上按钮列的文字
                CType(.Columns(colHeader.detail), System.Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00086")
                CType(.Columns(colHeader.proc), System.Web.UI.WebControls.HyperLinkColumn).Text = mRm.GetString("00274")
                CType(.Columns(colHeader.open), System.Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00047")
                CType(.Columns(colHeader.redo), System.Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00089")
                CType(.Columns(colHeader.undo), System.Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00090")
                CType(.Columns(colHeader.update), System.Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00216")
                CType(.Columns(colHeader.delete), System.Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00087")
                DataStyleSet(g)


                .DataSource = dv
                .PageSize = pageSize

                '触发itemdatabound事件
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                .DataBind()

                ' Style flag "1" gives a fixed 96% width. Otherwise the width is the largest
                ' varrayList entry times one less than the font size, computed for header and item
                ' fonts, and the larger result wins. For example, with a maximum of 30, header
                ' font 12 and item font 10, the sizes are 330 and 270, so the width is 330 pixels.
                If thisstyle.setHWeight = "1" Then
                    .Width = System.Web.UI.WebControls.Unit.Parse("96%")
                Else
                    Dim iCMaxLen As Integer = 0
                    Dim theadlen As Integer
                    Dim iTitleWidth As Integer
                    Dim iDataGridWidth As Integer
                    For ri = 0 To varrayList.Count - 1
                        If Val(varrayList(ri)) > iCMaxLen Then
                            iCMaxLen = Val(varrayList(ri))
                        End If
                    Next

                    iTitleWidth = iCMaxLen * (Val(thisstyle.thbgFontSize) - 1)
                    iDataGridWidth = iCMaxLen * (Val(thisstyle.HbgFontSize) - 1)
                    If iTitleWidth > iDataGridWidth Then
                        .Width = System.Web.UI.WebControls.Unit.Parse(iTitleWidth.ToString)
                    Else
                        .Width = System.Web.UI.WebControls.Unit.Parse(iDataGridWidth.ToString)
                    End If
                End If
                ' When sorting is enabled, publicCls.setGridHeaderText receives the current sort
                ' string for the header text.
                If .AllowSorting Then
                    publicCls.setGridHeaderText(g, ViewState("sortdbGrid1"))
                End If
                .Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
            End With
        Catch ex As System.Xml.XmlException
            errWindow.errDebug(Me, ex.LineNumber, ex.Message, True) 'errNext
            lblRecordNum.Text = 0

            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()

            Exit Sub
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True) 'errNext
            lblRecordNum.Text = 0

            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        End Try

        '更改行的颜色
        If turnflag = "1" Then
            Dim anumbers As Integer = g.Items.Count
            Dim i As Integer
            For i = 0 To anumbers - 1
                If i Mod 2 = 0 Then
                    g.Items(i).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
                Else
                    g.Items(i).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
                End If
            Next
        End If

        ShowButton()

        ' The first row is selected when none is selected. A selection past the last row, for
        ' example row 15 on a page of 3 rows, also resets to 0. setdbgrid then reads the selected
        ' row's record id for the detail grids.
        If g.SelectedIndex = -1 And g.Items.Count > 0 Then g.SelectedIndex = 0
        If g.SelectedIndex > g.Items.Count - 1 Then g.SelectedIndex = 0

        Call setGridHiddenCols(g, hiddenCols)
    End Sub

    ''' <summary>
    ''' hiddenCols has the form "start|n|n...". The leading integer is an offset and the rest are
    ''' 1-based data column positions to hide. Without a "|", nothing is hidden.
    ''' </summary>
    Private Sub setGridHiddenCols( _
        ByVal g As DataGrid, _
        ByVal hiddenCols As String _
        )
        Dim i As Integer
        Dim j As Integer
        Dim startIndex As Integer = Nothing
        Dim items As String
        Dim pos As Integer
        Dim tRow As TableRow
        Dim tCell As TableCell

        ' The grid renders its table only after binding, so an unbound or failed grid has no rows
        ' to process.
        If g.Controls.Count = 0 Then
            Exit Sub
        End If

        If hiddenCols <> "" Then
            pos = InStr(1, hiddenCols, "|")
            If pos = 0 Then
                items = ""
            Else
                ' For "0|2|5", startIndex is 0 and items becomes "|2|5|". The surrounding bars let
                ' InStr match whole numbers only, so "|2|" does not match inside "|12|".
                startIndex = CInt(Mid(hiddenCols, 1, pos - 1))
                items = "|" & Mid(hiddenCols, pos + 1) & "|"
            End If
        Else
            items = ""
        End If

        miFixCol = g.Columns.Count

        ' Controls(0) is the grid's inner table. Walking all its rows hides the header cell and
        ' data cells of a column together.
        For Each tRow In g.Controls(0).Controls
            For i = miFixCol To tRow.Cells.Count - 1
                ' With miFixCol 9 and startIndex 0, cell 10 gives 10 + 1 - 0 - 9 = 2 and is hidden
                ' for "|2|". Cell 13 gives 5.
                If InStr(1, items, "|" & CStr(i + 1 - startIndex - miFixCol) & "|") > 0 Then
                    tCell = tRow.Cells(i)
                    tCell.Visible = False
                End If
            Next
        Next

    End Sub

    '设定三个菜单的可用性
    Public Sub adjustMenu()
        Dim canProcAdmin As Boolean '是否可以删除处理
        Dim canAppActUndo As Boolean '是否可撤消处理
        Dim canAppActUpd As Boolean '是否可修改文件
        Dim canAppActDel As Boolean '是否可删除文件（呈送人/签收人/管理员）
        Dim canOpen As Boolean '该行是否可打开
        Dim canUndo As Boolean '该行是否可撤消
        Dim wiCol As Boolean '是否显示处理列
        Dim openCol As Boolean '是否显示打开列(只有呈送人/签收人/管理员可打开)
        Dim uCol As Boolean '是否显示撤消列
        Dim uadCol As Boolean '是否显示修改列
        Dim delCol As Boolean '是否显示删除列
        Dim dataWiId As String
        Dim dataRcId As String
        Dim dataRcId0 As String
        Dim tRow As TableRow
        Dim tabItem As DataGridItem
        Dim delProcCi As Integer
        Dim lockTabCi As Integer
        Dim curRow As Integer
        Dim equRow As Integer
        Dim i As Integer
        Dim lockState As Integer
        Dim lstFiller As String

        If dbGrid1.Items.Count = 0 Then Exit Sub
        wiCol = False '是否有处理列，仅当工作数据且WiId列存在时，设为真


        ' The row has work item data only when showGrid found a _wiid column.
        wiCol = Not (ViewState("WiIdColIndex") = -1)

        ' This uses the same condition under which showGrid added the delProc column, so that
        ' column exists whenever this is true.
        canProcAdmin = (wiCol And thisConn.User.isProcAdmin)

        ' The lock links appear only in modes "B" and "R", and only for administrators or owners.
        ' showGrid adds the lock column for these users in any mode.
        canAppActUndo = ((Session("flag") = "B" Or Session("flag") = "R") And (thisConn.User.isAdministrator Or thisConn.User.isOwner))
        lstFiller = ""
        lockState = -1
        openCol = False '是否显示打开列(只有呈送人/签收人/管理员可打开)
        uCol = False '是否显示撤消列
        uadCol = False '是否显示修改列
        delCol = False '是否显示删除列
        '一个循环搞定全部的列!!
        For Each tRow In dbGrid1.Controls(0).Controls

            ' The header row comes first in the table, so the trailing cell indexes are fixed here
            ' before any data row uses them.
            If CType(tRow, DataGridItem).ItemType = ListItemType.Header Then
                If canAppActUndo Then
                    lockTabCi = tRow.Cells.Count - 1
                    With tRow.Cells(lockTabCi)
                        .Controls.Clear()
                        .Text = mRm.GetString("00303")
                    End With
                End If
                If canProcAdmin Then
                    ' The lock column is last whenever the user is an administrator or owner, so
                    ' delProc sits one cell before it. For example, with 20 cells, lock is at 19
                    ' and delProc at 18. Otherwise delProc is the last cell.
                    delProcCi = IIf(thisConn.User.isAdministrator Or thisConn.User.isOwner, tRow.Cells.Count - 2, tRow.Cells.Count - 1)
                    With tRow.Cells(delProcCi)
                        .Controls.Clear()
                        .Text = mRm.GetString("00307")
                    End With
                End If
            ElseIf CType(tRow, DataGridItem).ItemType = ListItemType.Item _
                Or CType(tRow, DataGridItem).ItemType = ListItemType.AlternatingItem Or CType(tRow, DataGridItem).ItemType = ListItemType.SelectedItem Then
                ' Permissions are recomputed from False for every row. A button allowed on one row
                ' does not carry over to the next.
                canAppActUpd = False
                canAppActDel = False
                canOpen = False
                canUndo = False

                ' The lock state is parsed from the _lockstate cell's text, so this column must be
                ' in the recordset.
                lockState = CType(tRow.Cells(ViewState("lockStateColIndex") + miFixCol).Text, Integer)
                ' In mode "R", rows never become updatable or deletable. Only the lock and work
                ' item checks below apply.
                If Session("flag") <> "R" Then
                    lstFiller = tRow.Cells(ViewState("lstFillerColIndex") + miFixCol).Text
                    '非工作数据
                    If Not wiCol Then
                        ' For rows without work items, update and delete need an unlocked state,
                        ' meaning neither 1 nor 2, and a session permission of 1. miMultiUpd 0
                        ' limits this to the user recorded as last filler, 1 allows anyone, and
                        ' any other value allows nobody.
                        If Not (lockState = 1 Or lockState = 2) Then
                            If Not (Session("canUpd") Is Nothing) Then
                                If Session("canUpd") = 1 Then
                                    Select Case miMultiUpd
                                        Case 0
                                            '一个资料只能由一个人锁定
                                            canAppActUpd = (lstFiller = thisConn.UserId)
                                        Case 1
                                            '可多人更新
                                            canAppActUpd = True
                                    End Select
                                End If
                            End If
                            If Not (Session("canDel") Is Nothing) Then
                                If Session("canDel") = 1 Then
                                    Select Case miMultiUpd
                                        Case 0
                                            '一个资料只能由一个人锁定
                                            canAppActDel = (lstFiller = thisConn.UserId)
                                        Case 1
                                            '可多人更新
                                            canAppActDel = True
                                    End Select
                                End If
                            End If

                        End If
                    End If '~~非工作数据
                End If

                '不是工作数据，该行不可编辑
                If wiCol Then
                    ' Redo and undo are offered only for lock states 0, 3 or 4, and only when the
                    ' _comby cell's number equals the current user id.
                    If (lockState = 0 Or lockState = 3 Or lockState = 4) _
                      And CDbl(tRow.Cells(ViewState("comByColIndex") + miFixCol).Text) = thisConn.UserId Then
                        canOpen = True
                        canUndo = True
                    End If

                End If

                ' States 0, 3 and 4 get the lock command and any other state gets the open
                ' command. The record id travels in CommandArgument. Because the link is rebuilt
                ' on every request, its Command event reaches lockApp on postback.
                If canAppActUndo Then
                    Dim lbtn As New LinkButton
                    With lbtn
                        .ForeColor = System.Drawing.Color.FromName(thisstyle.HbgFontColor)
                        If lockState = 0 Or lockState = 3 Or lockState = 4 Then
                            .Text = mRm.GetString("00297")
                            .CommandName = "lock"
                        Else
                            .Text = mRm.GetString("00298")
                            .CommandName = "open"
                        End If
                        .CommandArgument = tRow.Cells(ViewState("RcIdColIndex") + miFixCol).Text
                        With tRow.Cells.Item(lockTabCi).Controls
                            .Clear()
                            .Add(lbtn)
                        End With
                        AddHandler .Command, AddressOf lockApp
                    End With
                End If

                ' The delete-process link asks for confirmation in the browser. Its command is
                ' bubbled by the grid item up to dbGrid1_ItemCommand, which handles "delProc".
                If canProcAdmin Then
                    Dim lbtn As New LinkButton
                    With lbtn
                        .Text = mRm.GetString("00307")
                        .CommandName = "delProc"
                        .ForeColor = System.Drawing.Color.FromName(thisstyle.HbgFontColor)
                        .Attributes.Add("onclick", "javascript:return " & "confirm(""" & mRm.GetString("00306") & """)")
                        With tRow.Cells.Item(delProcCi).Controls
                            .Clear()
                            .Add(lbtn)
                        End With
                    End With
                End If

                ' Clearing a cell's controls removes only that row's button. Column visibility is
                ' decided after the loop.
                If Not wiCol Then tRow.Cells(colHeader.proc).Controls.Clear()

                If Not canOpen Then
                    tRow.Cells(colHeader.redo).Controls.Clear()
                Else
                    openCol = True
                End If
                If Not canUndo Then
                    tRow.Cells(colHeader.undo).Controls.Clear()
                Else
                    uCol = True
                End If
                If Not canAppActUpd Then
                    tRow.Cells(colHeader.update).Controls.Clear()
                Else
                    uadCol = True
                End If
                If Not canAppActDel Then
                    tRow.Cells(colHeader.delete).Controls.Clear()
                Else
                    delCol = True
                End If
            End If
        Next tRow

        ' A column stays visible when at least one row kept its button in it. This is why the
        ' flags were only ever set to True inside the loop.
        dbGrid1.Columns(colHeader.proc).Visible = wiCol
        dbGrid1.Columns(colHeader.redo).Visible = openCol
        dbGrid1.Columns(colHeader.undo).Visible = uCol
        dbGrid1.Columns(colHeader.update).Visible = uadCol
        dbGrid1.Columns(colHeader.delete).Visible = delCol

        dataRcId0 = ""
        dataWiId = ""
        curRow = 0
        equRow = 0
        ' A row whose record id equals the one above hides its cells in the declared columns. The
        ' first row of the run grows its RowSpan instead. For ids A, A, A, B, rows 1 and 2 are
        ' hidden and row 0's RowSpan goes 0 → 2 → 3. Math.Max covers the unset span of 0. Data
        ' cells are not merged.
        For Each tabItem In dbGrid1.Items
            dataRcId = tabItem.Cells(ViewState("RcIdColIndex") + miFixCol).Text
            If dataRcId = dataRcId0 And dataRcId <> "" Then
                For i = 0 To dbGrid1.Columns.Count - 1
                    tabItem.Cells(i).Visible = False
                    dbGrid1.Items(equRow).Cells(i).RowSpan = Math.Max(1, dbGrid1.Items(equRow).Cells(i).RowSpan) + 1
                Next
                ' The trailing lock and delete-process cells are merged the same way, because they
                ' lie outside the declared columns.
                If canAppActUndo Then
                    tabItem.Cells(lockTabCi).Visible = False
                    dbGrid1.Items(equRow).Cells(lockTabCi).RowSpan = Math.Max(1, dbGrid1.Items(equRow).Cells(lockTabCi).RowSpan) + 1
                End If
                If canProcAdmin Then
                    tabItem.Cells(delProcCi).Visible = False
                    dbGrid1.Items(equRow).Cells(delProcCi).RowSpan = Math.Max(1, dbGrid1.Items(equRow).Cells(delProcCi).RowSpan) + 1
                End If
            Else
                dataRcId0 = dataRcId
                equRow = curRow
            End If
            curRow = curRow + 1
        Next
    End Sub

    '一对多，添加详细信息
    Public Sub newDetailTable(ByVal Tab As ESData.ESTable, ByVal rcId As String)

        Dim lbl As New System.Web.UI.WebControls.Label
        With lbl
            .ID = "lbl" & Tab.Id
            .Text = "[ " & IIf(Tab.alias <> "", Tab.alias, Tab.Name) & " ]"
            .Font.Bold = True
            .Attributes.Add("align", "left")
            .ForeColor = System.Drawing.Color.FromName("#FF9900")
            .Style.Add("margin-left", "40px")
        End With
        panelMain.Controls.Add(lbl)

        Dim ci As Integer

        Dim dt As System.Data.DataTable
        Dim dr As System.Data.DataRow
        Dim dv As System.Data.DataView

        Dim rs As New ADODB.Recordset

        Dim g As DataGrid = New DataGrid

        ' Each detail table keeps its own sort string, keyed by its id. It starts empty, which
        ' means no sort.
        If ViewState("sortdbGrid" & Tab.Id) Is Nothing Then ViewState("sortdbGrid" & Tab.Id) = ""
        Call publicCls.getOrderInfo(ViewState("sortdbGrid" & Tab.Id), sOrdByFld, iOrdBy)
        rs = Tab.getDataRC(rcId, -1, -1, "", "", thisConn.UserId)

        ' After removing the vbObjectError offset, error 4220 is not treated as a failure and
        ' falls through to the empty-result check. Any other error hides the master grid and
        ' clears all detail blocks.
        If (Tab.errNumber <> 0) AndAlso (Tab.errNumber - vbObjectError <> 4220) Then
            errWindow.errDebug(Me, Tab.errNumber - vbObjectError, Tab.errDescription, True)
            dbGrid1.Visible = False

            If panelMain.Controls.Count > 0 Then
                panelMain.Controls.Clear()
            End If
            If Not rs Is Nothing AndAlso rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs.Close()
            End If
            rs = Nothing
            Exit Sub
        End If

        ' When there are no rows, the label added above is removed again, so the table leaves no
        ' trace on the page.
        If rs Is Nothing OrElse rs.State = ADODB.ObjectStateEnum.adStateClosed OrElse rs.EOF OrElse rs.BOF Then
            If Not rs Is Nothing AndAlso rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs.Close()
            End If
            rs = Nothing
            panelMain.Controls.Remove(lbl)
            Exit Sub
        End If

        dt = New System.Data.DataTable

        For ci = 0 To rs.Fields.Count - 1
            dt.Columns.Add(rs.Fields(ci).Name)
            dt.Columns(dt.Columns.Count - 1).AllowDBNull = True
            If rs.Fields(ci).Type = ADODB.DataTypeEnum.adDate Or rs.Fields(ci).Type = ADODB.DataTypeEnum.adDBDate Or rs.Fields(ci).Type = ADODB.DataTypeEnum.adDBTime Or rs.Fields(ci).Type = ADODB.DataTypeEnum.adDBTimeStamp Then
                dt.Columns(dt.Columns.Count - 1).DataType = System.Type.GetType("System.DateTime")
            ElseIf rs.Fields(ci).Type = 20 Or rs.Fields(ci).Type = 14 Or rs.Fields(ci).Type = 5 Or rs.Fields(ci).Type = 3 Or rs.Fields(ci).Type = 2 Then
                dt.Columns(dt.Columns.Count - 1).DataType = System.Type.GetType("System.Double")
            End If
        Next ci

        Do While Not (rs.EOF Or rs.BOF)
            dr = dt.NewRow
            For ci = 0 To rs.Fields.Count - 1
                If IsDBNull(rs.Fields(ci).Value) Then
                    dr.Item(ci) = DBNull.Value
                Else
                    ' Values are stored as text and converted by the DataTable to the column's
                    ' type. Nulls stay DBNull, because the columns allow them.
                    dr.Item(ci) = rs.Fields(ci).Value.ToString
                End If
            Next
            dt.Rows.Add(dr)
            rs.MoveNext()
        Loop
        rs.Close()
        rs = Nothing

        dv = New DataView(dt)
        ' The sort string has the "column asc" or "column desc" form that dataGridSort writes,
        ' which DataView.Sort accepts.
        dv.Sort = ViewState("sortdbGrid" & Tab.Id)
        If dv.Count = 0 Then Exit Sub
        Try
            With g
                ' This ID gives a sort key of "sort" plus "dbGrid" plus the id in dataGridSort,
                ' the same key read above.
                .ID = "dbGrid" & Tab.Id

                .AllowPaging = False
                .AllowSorting = True
                .AutoGenerateColumns = True
                .CellPadding = 3
                .CellSpacing = 0
                .BorderWidth = Unit.Pixel(1)

                DataStyleSet(g)

                .DataSource = dv

                '触发itemdatabound事件
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                .DataBind()

                If .AllowSorting Then
                    publicCls.setGridHeaderText(g, ViewState("sortdbGrid" & Tab.Id))
                End If

                '为dbGrid1的sortcommand事件创建一个处理函数
                AddHandler .SortCommand, AddressOf dataGridSort

                .Attributes.Add("style", "margin-top: 5px;margin-bottom: 10px;margin-left:20px;border:1px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
            End With
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True) 'errNext
        End Try

        ' The grid is added even when styling or binding threw an error. Such an error has already
        ' been reported above.
        panelMain.Controls.Add(g)
    End Sub

    ''' <summary>
    ''' Selecting another row rebuilds the page so the detail grids show that row's record.
    ''' </summary>
    Private Sub dbgrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dbGrid1.SelectedIndexChanged
        setdbgrid(Session("repref"))
    End Sub

    '进入条件页面
    Private Sub btnGotoCond_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGotoCond.Click
        Response.Redirect("dataCond.aspx?aepUrl=" & aepUrl)

    End Sub

    ''' <summary>
    ''' Deletes the record shown in the row. It first loads the record and its open state: a locked
    ''' record, or one opened by another user, is refused with a message naming that user. Only then
    ''' is the delete sent. The grid is refreshed before logging, so the list reflects the deletion
    ''' even if the log call fails.
    ''' </summary>
    Private Sub dbgrid1_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid1.DeleteCommand


        '删除资料  第一：删除工作 第二：刷新该模块的数据
        '构建表单根元素
        Dim subNode As XmlElement
        '获取目标资料的ID
        Dim aeRcId As String = e.Item.Cells(ViewState("RcIdColIndex") + miFixCol).Text
        ' A row with no record id has nothing to delete.
        If aeRcId = "" Then Exit Sub
        '创建Rep（模块）对象的实体
        Dim repCase As New ESSvr.RepCase
        '连接ESSvr
        repCase.connect(thisConn.Server, thisConn.DBName)
        '状态类型
        Dim openState As Integer
        '表单所处状态
        Dim orignSender As Integer
        '表单所处状态的任意用户
        Dim orignSenderName As String
        '资料是否被锁定
        Dim caseLock As Boolean
        '变量用来获取Rep的名称
        Dim repName As String

        '获取documents(case)的信息
        If Not repCase.GetOne(1, aeRcId) Then
            errWindow.errDebug(Me, repCase.errNumber - vbObjectError, repCase.ErrDescription, True)
            repCase = Nothing
            Exit Sub
        End If
        ' The log entry identifies the record by its module name and description.
        repName = repCase.RepName & " - " & repCase.description
        '获取documents的状态
        '该接口的作用其实就是获取单个case的状态信息，入参aeRcId主键id，出参：orignSender, orignSenderName, lockState,
        If Not repCase.getOpenState(openState, orignSender, orignSenderName, caseLock, aeRcId) Then
            errWindow.errDebug(Me, repCase.errNumber - vbObjectError, repCase.ErrDescription, True)
            repCase = Nothing
            Exit Sub
        End If

        repCase = Nothing

        If caseLock Then
            errWindow.errDebug(Me, 817, mRm.GetString("00309"), True)
            Exit Sub
        ElseIf openState = 1 And orignSender <> thisConn.UserId Then
            errWindow.errDebug(Me, 823, _
                publicCls.rmFunc(mRm.GetString("00233"), New String() {orignSenderName}), _
                True)
            Exit Sub
        End If


        ' The session's goOp element is the request payload. Here it is marked with operation 33
        ' and the record id before its XML goes to deleteCase and addLog.
        subNode = Session("goOp")
        subNode.SetAttribute("t", 33)
        subNode.SetAttribute("ci", aeRcId)

        Dim essMgr As ESSvr.ESMgr

        essMgr = New ESSvr.ESMgr
        essMgr.connect(thisConn.Server, thisConn.DBName, "")
        If Not essMgr.deleteCase(subNode.OuterXml, "", "", 0, Nothing, "", "", "") Then
            errWindow.errDebug(Me, essMgr.errNumber - vbObjectError, essMgr.ErrDescription, True)
            essMgr = Nothing
            Exit Sub
        End If
        '更新表单列表
        Call setdbgrid(Session("repref"))

        If Not essMgr.addLog(subNode.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") & " - " & mRm.GetString("00183"), repName) Then
            errWindow.errDebug(Me, essMgr.errNumber - vbObjectError, essMgr.ErrDescription, True)
            essMgr = Nothing
            Exit Sub
        End If
        essMgr = Nothing

    End Sub

    ''' <summary>
    ''' Handles the lock and open links that adjustMenu creates. Both commands make the same
    ''' openLock call with the record id and -1, and the command name only selects the log text. The
    ''' grid is refreshed before logging.
    ''' </summary>
    Private Sub lockApp(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        '动态改变资料的锁定状态  第一：动态锁定和动态打开 第二：刷新该模块的数据
        '构建表单根元素
        Dim subNode As XmlElement
        '获取目标资料的ID
        Dim aeRcId As String = ""
        Dim logContent As String = ""

        Dim ESSDoc As XmlDocument = New XmlDocument

        '获取列表中选中条目的ID
        aeRcId = CStr(e.CommandArgument)
        If e.CommandName = "lock" Then
            logContent = publicCls.rmFunc(mRm.GetString("00299"), New String() {aeRcId})
        ElseIf e.CommandName = "open" Then
            logContent = publicCls.rmFunc(mRm.GetString("00300"), New String() {aeRcId})
        End If

        '构建表单根元素
        subNode = Session("goOp")
        ' Only the record id is set on the shared goOp element before it is logged.
        subNode.SetAttribute("ci", aeRcId)

        '创建ESSvr.ESMgr的实体
        Dim essMgr As ESSvr.ESMgr

        essMgr = New ESSvr.ESMgr
        essMgr.connect(thisConn.Server, thisConn.DBName, "")
        '第一个入参存放目标id\\第二个入参表示动作类型
        If Not essMgr.openLock(aeRcId, -1) Then
            errWindow.errDebug(Me, essMgr.errNumber - vbObjectError, essMgr.ErrDescription, True)
            essMgr = Nothing
            Exit Sub
        End If

        setdbgrid(Session("repref"))

        If Not essMgr.addLog(subNode.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") & " - " & mRm.GetString("00301"), logContent) Then

            errWindow.errDebug(Me, essMgr.errNumber - vbObjectError, essMgr.ErrDescription, True)

            essMgr = Nothing

            Exit Sub
        End If

        essMgr = Nothing

    End Sub

    '添加新功能:添加"重做/打开，撤消，删除处理(仅管理员可对于自己的处理删除)"

    Private Sub dbGrid1_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid1.ItemCommand
        ' Handles redo, undo and delete-process for data rows that carry a work item id. Each path
        ' calls ESMgr and then logs with a name built as task name, optional sender, send time and
        ' description. Redo moves the parent frame to the form page. Undo and delete-process
        ' refresh the grid and show a client message.
        Dim tab As DataGridItem = e.Item
        '构建表单根元素
        Dim subNode As XmlElement
        '状态类型
        Dim openState As Integer
        '表单所处状态的任意用户
        Dim orignSender As Integer
        '表单所处状态的任意用户
        Dim orignSenderName As String
        '工作名称
        Dim Rcid As String
        Dim sURL As String
        Dim sScript As String
        Dim sScript1 As String
        Dim sScript2 As String

        ' Header, footer and pager commands carry no row data, so only item rows are handled.
        If (e.Item.ItemType <> ListItemType.Item) And _
            (e.Item.ItemType <> ListItemType.AlternatingItem) And _
            (e.Item.ItemType <> ListItemType.SelectedItem) Then
            Exit Sub
        End If

        '获取目标表单的key
        Dim aeWiid As String = e.Item.Cells(ViewState("WiIdColIndex") + miFixCol).Text
        ' The grid renders an empty cell as "&nbsp;", so both that and "" mean the row has no work
        ' item.
        If aeWiid = "" Or aeWiid = "&nbsp;" Then Exit Sub

        '构建表单根元素
        subNode = Session("goOp")

        Dim wiName As String = ""
        Dim caseLock As Boolean

        Dim wi As ESSvr.workItem = New ESSvr.workItem
        wi.connect(thisConn.Server, thisConn.DBName)
        If Not wi.GetOne(aeWiid, Nothing) Then
            errWindow.errDebug(Me, wi.errNumber - vbObjectError, wi.ErrDescription, True)
            wi = Nothing
            Exit Sub
        End If
        wiName = wi.taskName
        If wi.sendBy <> "" Then wiName = wiName & " - " & wi.sendBy
        wiName = wiName & " - " & wi.sendTime & " - " & wi.description
        wi = Nothing
        '创建ESSvr.ESMgr对象
        Dim essmgr As ESSvr.ESMgr
        essmgr = New ESSvr.ESMgr

        essmgr.connect(thisConn.Server, thisConn.DBName, "")

        Select Case e.CommandName
            Case "redo"
                ' Redo and undo send the same payload, operation 35 with the work item id. They
                ' differ only in reDoWorkItem's first flag: False for redo, True for undo.
                subNode.SetAttribute("t", 35)
                subNode.SetAttribute("wi", aeWiid)
                '第一个入参
                If Not essmgr.reDoWorkItem(subNode.OuterXml, False, False, False, "", "") Then
                    errWindow.errDebug(Me, essmgr.errNumber - vbObjectError, essmgr.ErrDescription, True)
                    essmgr = Nothing
                    Exit Sub
                End If

                If Not essmgr.addLog(subNode.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") & " - " & mRm.GetString("00291"), wiName) Then
                    errWindow.errDebug(Me, essmgr.errNumber - vbObjectError, essmgr.ErrDescription, True)
                    essmgr = Nothing
                    Exit Sub
                End If

                essmgr = Nothing

                '转到main.aspx

                sURL = "main.aspx?repref=" & Session("repref") & "&rcId=" & e.Item.Cells(ViewState("RcIdColIndex") + miFixCol).Text & "&wiId=" & aeWiid & _
                "&aepUrl=../Appfunc/rcFrame.aspx&tid=0&flag=" & Session("flag")

                Session("dowi") = True

                sScript = "window.parent.location.href=""" & sURL & """"
                errWindow.innerScript(Me, sScript, "JavaScript", "showMsgClientScript", False, 1)

            Case "undo"
                subNode.SetAttribute("t", 35)
                subNode.SetAttribute("wi", aeWiid)

                If Not essmgr.reDoWorkItem(subNode.OuterXml, True, False, False, "", "") Then
                    errWindow.errDebug(Me, essmgr.errNumber - vbObjectError, essmgr.ErrDescription, True)
                    essmgr = Nothing
                    Exit Sub
                End If

                Call setdbgrid(Session("repref"))

                If Not essmgr.addLog(subNode.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") & " - " & mRm.GetString("00292"), wiName) Then
                    errWindow.errDebug(Me, essmgr.errNumber - vbObjectError, essmgr.ErrDescription, True)
                    essmgr = Nothing
                    Exit Sub
                End If
                essmgr = Nothing
                sScript1 = "MsgBox space(5) & """ & mRm.GetString("00188") & """ & space(15), vbInformation+vbOKOnly,""" & mRm.GetString("00147") & """" & vbCr
                errWindow.innerScript(Me, sScript1, "vbscript", "showMsgClientScript", True, 0)
                '如果是删除处理
            Case "delProc"
                ' Deleting a process sets only the work item id on the payload. deleProc itself is
                ' called with the id alone.
                subNode.SetAttribute("wi", aeWiid)

                '这里传入的aeWiId是主键
                '删除处理id是一致的\\\\往往需要更新工作本身
                If Not essmgr.deleProc(aeWiid, "", 0, Nothing) Then
                    errWindow.errDebug(Me, essmgr.errNumber - vbObjectError, essmgr.ErrDescription, True)
                    essmgr = Nothing
                    Exit Sub
                End If

                Call setdbgrid(Session("repref"))
                If Not essmgr.addLog(subNode.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") & " - " & mRm.GetString("00347"), wiName) Then
                    errWindow.errDebug(Me, essmgr.errNumber - vbObjectError, essmgr.ErrDescription, True)
                    essmgr = Nothing
                    Exit Sub
                End If
                essmgr = Nothing
                sScript2 = "MsgBox space(5) & """ & mRm.GetString("00348") & """ & space(15), vbInformation+vbOKOnly,""" & mRm.GetString("00147") & """" & vbCr
                errWindow.innerScript(Me, sScript2, "vbscript", "showMsgClientScript", True, 0)

        End Select

    End Sub

    ''' <summary>
    ''' Copies the session style onto a grid's header and item styles. The master grid and every
    ''' detail grid call this, so all of them look the same. Header flags are compared with 1
    ''' directly, while item flags go through CDbl first.
    ''' </summary>
    Public Sub DataStyleSet(ByVal g As DataGrid)
        With g
            '设置选中行的颜色
            .SelectedItemStyle.BackColor = System.Drawing.Color.FromName(selbgcolor)
            '设置表头底色
            .HeaderStyle.BackColor = System.Drawing.Color.FromName(thisstyle.thBgColor)
            .HeaderStyle.ForeColor = System.Drawing.Color.FromName(thisstyle.thbgFontColor)
            '设置表头字体
            .HeaderStyle.Font.Name = thisstyle.thbgFontName
            '设置表头字体样式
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
                ' Turning header underline off does not clear Font.Underline. It assigns the
                ' delUnderline CSS class.
                .HeaderStyle.CssClass = "delUnderline"
            End If

            If thisstyle.setStrikeout = 1 Then
                .HeaderStyle.Font.Strikeout = True
            Else
                .HeaderStyle.Font.Strikeout = False
            End If
            '设置表头行高
            .HeaderStyle.Height = Unit.Parse(thisstyle.theight)
            '设置表头排列
            If thisstyle.setClrj = 1 Then
                .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            Else
                .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            End If

            '设置Item列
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
    ' The open and update buttons of a row open its case in the form page, read only or not.
    Private Sub dbGrid1_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dbGrid1.ItemDataBound
        ' This runs during DataBind, before adjustMenu clears buttons the user may not use. The
        ' record id cell is already filled when it runs, because RcIdColIndex is set before
        ' binding. Each of the two ButtonColumn cells holds its button as Controls(0).
        If e.Item.ItemType <> ListItemType.Item And e.Item.ItemType <> ListItemType.AlternatingItem And e.Item.ItemType <> ListItemType.SelectedItem Then Exit Sub
        Dim sHref As String = "main.aspx?repref=" & Session("repref") & "&rcId=" & e.Item.Cells(ViewState("RcIdColIndex") + miFixCol).Text & "&flag=" & Session("flag") & "&aepUrl=rcFrame.aspx&isReadOnly="
        For Each ci As Integer In New Integer() {colHeader.open, colHeader.update}
            With CType(e.Item.Cells(ci).Controls(0), WebControl).Attributes
                ' The link differs only in isReadOnly: 1 for open and 0 for update.
                .Add("href", sHref & IIf(ci = colHeader.open, 1, 0))
                .Add("target", "_parent")
            End With
        Next
    End Sub

    ''' <summary>
    ''' Shared by the master grid and every detail grid. The sender's own SelectedIndex is passed,
    ''' so each grid highlights its own selected row. The shared varrayList later feeds the master
    ''' grid's width calculation.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        publicCls.gridItemDataBound(e, thisstyle.turnflag = "1", thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor, sender.SelectedIndex, varrayList)
    End Sub
End Class
End Namespace
