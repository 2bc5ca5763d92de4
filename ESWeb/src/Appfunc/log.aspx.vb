Imports System.Web.UI

Namespace Appfunc

Partial Public Class log
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Resource set shared through Application("RM"); Page_Init reads it, and every localized label
    ''' and message on the page comes from it.
    ''' </summary>
    Public mRm As Resources.ResourceManager              '多國語系
    ''' <summary>
    ''' Connection details taken from Session("conn") in Page_Init; setDbGrid1 uses its Server and
    ''' DBName for each query.
    ''' </summary>
    Private thisConn As inc.connInfo
    Public mName As String                                  '語系
    ''' <summary>
    ''' Sort column and direction that getOrderInfo derives from txtSortField and that are passed to
    ''' GetLogList.
    ''' </summary>
    Private sOrdByFld As String = ""
    Private iOrdBy As Long = 0
    Private aepUrl As String
    ''' <summary>
    ''' Heading text for the chosen period, built once in Page_Load before DataBind so the markup
    ''' can show it.
    ''' </summary>
    Public msLogType As String = ""

#Region " Web Form 設計工具產生的程式碼 "

    '該呼叫為 Web Form 設計工具所為。
    '請勿使用程式碼編輯器來修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 此方法為 Web Form 設計工具所為。
        '請勿使用程式碼編輯器來修改。
        InitializeComponent()
        ' If the shared resource set is missing, an error is reported and the rest of
        ' initialisation is skipped.
        mRm = Application.Item("RM")
        mName = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If

        ' An empty session still gets a blank connInfo, but Page_Load stops before any query when
        ' Session("conn") is Nothing.
        thisConn = Session("conn")
        If Session("conn") Is Nothing Then
            thisConn = New inc.connInfo
        End If

    End Sub

#End Region
    Public Sub ShowButton()
        btnGo.Visible = True

        ' CurrentPageIndex is zero-based, so index 0 is shown as page 1.
        lblCurPage.Text = CStr(ViewState("CurrentPageIndex") + 1)
        lblPageNum.Text = CStr(ViewState("PageCount"))

        '第一頁時不顯示第一頁及上一頁的button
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
        '最後一頁時不顯示下一頁、最後一頁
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

    Public Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dbGrid1.SortCommand
        Dim sSort As String, sASC_DESC As String
        ' The condition is true when the stored sort text holds " desc" or " asc". Clicking the
        ' same column flips the direction, and any other column starts ascending. For example,
        ' with "logtime desc" a click on logtime gives "logtime asc", and a click on another
        ' column gives "<that column> asc".
        If (txtSortField.Value.ToLower.IndexOf(" desc") = -1 And txtSortField.Value.ToLower.IndexOf(" asc") = -1) = False Then
            sSort = txtSortField.Value.Substring(0, txtSortField.Value.IndexOf(" "))
            If sSort = e.SortExpression Then
                If txtSortField.Value.ToLower.IndexOf(" asc") = -1 Then
                    sASC_DESC = " asc"
                Else
                    sASC_DESC = " desc"
                End If
            Else
                sASC_DESC = " asc"
            End If
        Else
            sASC_DESC = " asc"
        End If
        txtSortField.Value = e.SortExpression + sASC_DESC
        ' The session copy keeps the chosen order when the page is opened again, because Page_Load
        ' reloads it from there.
        Session.Item("sort") = txtSortField.Value
        setDbGrid1()
    End Sub
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        ' Non-numeric input is treated as page 1. Values above PageCount are clamped to the last
        ' page and values below 1 to page 1, before conversion to the zero-based index.
        If IsNumeric(txtCurPage.Text) = False Then
            txtCurPage.Text = 1
        End If
        If txtCurPage.Text > ViewState.Item("PageCount") Then
            txtCurPage.Text = ViewState.Item("PageCount")
        ElseIf CDbl(txtCurPage.Text) < 1 Then
            txtCurPage.Text = 1
        End If
        ViewState.Item("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1
        setDbGrid1()
    End Sub
    Public Sub PageChange(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        ' lblCurPage holds the displayed one-based page, and VB converts the text for the
        ' arithmetic. The first and previous buttons are hidden on page 1 and next and last on the
        ' final page, so the result stays within 1..PageCount.
        Select Case e.CommandArgument
            Case "first"
                lblCurPage.Text = 1
            Case "pre"
                lblCurPage.Text -= 1
            Case "next"
                lblCurPage.Text += 1
            Case "last"
                lblCurPage.Text = ViewState.Item("PageCount")
        End Select
        ViewState.Item("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1
        setDbGrid1()

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        aepUrl = "../Appfunc/log.aspx"
        Dim enddate, startdate As String
        '檢查連結的資料庫是否為有效的使用者資料庫  thisConn.workByReplacer 為 false
        If Session.Item("conn") Is Nothing Then
            ' Without a session connection, only an error is shown. DataBind still runs so the
            ' localized markup renders.
            If Not mRm Is Nothing Then errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
            If Not mRm Is Nothing Then DataBind()
            Exit Sub
        End If

        ' Read late-bound on the session object; when the flag is set the response ends and
        ' nothing below runs.
        If Session.Item("conn") Is Nothing = False AndAlso Session.Item("conn").workByReplacer Then
            Response.End()      '真時才結束
        End If
        ' The period, operator, description and rtid are read from the query string only on first
        ' load and kept in ViewState. Postbacks for paging and sorting reuse them.
        If Not IsPostBack Then
            ViewState.Item("CurrentPageIndex") = 0
            Dim type As Object                          '1:今天  2:昨天   3:這周   4:這個月    5:自定義
            type = Request.QueryString("type") : ViewState.Item("type") = type
            ViewState.Item("operator") = Request.QueryString("operator")

            ' Without an operator argument, the log of the current user is listed.
            If ViewState.Item("operator") = "" Then
                ViewState.Item("operator") = thisConn.UserId
            End If
            ViewState.Item("desc") = Request.QueryString("desc")
            ViewState.Item("rtid") = Request.QueryString("rtid")

            ' The heading resource key is "0003" plus type minus 1, so type 3 reads key "00032".
            msLogType = mRm.GetString("0003" & (CInt(type) - 1).ToString)
            Dim nowToday As Date, nowYesterday As Date, nowThisWeekFirst As Date, nowThisWeekLast As Date, nowThisMonthFirst As Date, nowThisMonthLast As Date
            Select Case type
                Case "1"
                    nowToday = Today
                    enddate = nowToday.ToShortDateString
                    startdate = nowToday.ToShortDateString
                    msLogType = msLogType & " " & startdate
                Case "2"
                    nowToday = Today
                    nowYesterday = nowToday.AddDays(-1)
                    enddate = nowYesterday.ToShortDateString
                    nowYesterday = Today
                    nowToday = nowYesterday.AddDays(-1)
                    startdate = nowToday.ToShortDateString
                    msLogType = msLogType & " " & startdate
                Case "3"
                    nowToday = Today
                    ' The week runs Monday to Sunday, and Sunday counts as day 7. On a Wednesday
                    ' (DayOfWeek 3), AddDays(-2) gives Monday and AddDays(4) gives Sunday. On a
                    ' Sunday, AddDays(-6) gives that week's Monday and AddDays(0) gives the Sunday
                    ' itself.
                    nowThisWeekFirst = nowToday.AddDays(1 - IIf(nowToday.DayOfWeek = DayOfWeek.Sunday, 7, nowToday.DayOfWeek))
                    startdate = nowThisWeekFirst.ToShortDateString
                    nowToday = Today
                    nowThisWeekLast = nowToday.AddDays(7 - IIf(nowToday.DayOfWeek = DayOfWeek.Sunday, 7, nowToday.DayOfWeek))
                    enddate = nowThisWeekLast.ToShortDateString
                    msLogType = msLogType & " " & startdate & " " & mRm.GetString("00122") & " " & enddate
                Case "4"
                    nowToday = Today
                    ' On the 15th, AddDays(-14) gives the first of the month. That date plus one
                    ' month minus one day gives the last day, for example 31 for January.
                    nowThisMonthFirst = nowToday.AddDays(1 - Today.Day)
                    startdate = nowThisMonthFirst.ToShortDateString
                    nowToday = Today
                    nowThisMonthLast = nowToday.AddDays(1 - Today.Day).AddMonths(1).AddDays(-1)
                    enddate = nowThisMonthLast.ToShortDateString
                    msLogType = msLogType & " " & startdate & " " & mRm.GetString("00122") & " " & enddate
                Case "5"
                    startdate = Request.QueryString("startdate")
                    enddate = Request.QueryString("enddate")
            End Select
            If Not mRm Is Nothing Then DataBind()

            ' Missing, unparsable or earlier dates all fall back to 1899-12-30, so ViewState
            ' always holds a Date for the query.
            If IsDate(startdate) = False Then
                ViewState.Item("startdate") = New Date(1899, 12, 30)
            ElseIf CDate(startdate) < New Date(1899, 12, 30) Then
                ViewState.Item("startdate") = New Date(1899, 12, 30)
            Else
                ViewState.Item("startdate") = CDate(startdate)
            End If
            If IsDate(enddate) = False Then
                ViewState.Item("enddate") = New Date(1899, 12, 30)
            ElseIf CDate(enddate) < New Date(1899, 12, 30) Then
                ViewState.Item("enddate") = New Date(1899, 12, 30)
            Else
                ViewState.Item("enddate") = CDate(enddate)
            End If
            ' The default order is logtime descending, with newest entries first.
            If Session.Item("sort") Is Nothing Then     '儲存排序狀態
                Session.Item("sort") = "logtime desc"
            End If
            txtSortField.Value = Session.Item("sort")
            setDbGrid1()
        End If
    End Sub

    ''' <summary>
    ''' Fills dbGrid1 with the current page of the log entries of the operator, period, description
    ''' and template kept in ViewState, sorted as txtSortField says, then refreshes the pager.
    ''' </summary>
    Private Sub setDbGrid1()
        Dim oMgr As New ESSvr.ESMgr
        Dim rs As ADODB.Recordset
        Dim lRecordNum As Long = 0
        ' Page size comes from the grid style kept in Session("GridStyleStructure"). It also
        ' drives the page count below.
        Dim iPageSize As Integer = CInt(CType(Session("GridStyleStructure"), inc.styleInfo).pageSize)
        getOrderInfo(txtSortField.Value, sOrdByFld, iOrdBy)
        oMgr.connect(thisConn.Server, thisConn.DBName)
        ' The page number is passed one-based. lRecordNum is read afterwards as the total record
        ' count for the label and the page count.
        rs = oMgr.GetLogList(ViewState("operator"), ViewState("startdate"), ViewState("enddate"), ViewState("desc"), ViewState("rtid"), sOrdByFld, iOrdBy, iPageSize, ViewState("CurrentPageIndex") + 1, lRecordNum)
        If oMgr.errNumber <> 0 Then
            ' The error offset is removed from errNumber before the code is shown.
            errWindow.errDebug(Me, oMgr.errNumber - vbObjectError, oMgr.ErrDescription, True)
        End If
        Dim dt As New Data.DataTable
        Dim i As Integer
        ' The recordset is copied into a DataTable, columns by field name and then each row, so
        ' the grid can bind to it.
        For i = 0 To rs.Fields.Count - 1
            dt.Columns.Add(rs.Fields(i).Name)
        Next
        While Not rs.EOF
            Dim dr As Data.DataRow = dt.NewRow
            For i = 0 To rs.Fields.Count - 1
                dr(i) = rs.Fields(i).Value
            Next
            dt.Rows.Add(dr)
            rs.MoveNext()
        End While
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        lblRecordNum.Text = lRecordNum
        ' The page count is the record count divided by the page size, rounded up, with a minimum
        ' of 1. For example, 45 records at size 20 give 3 pages, and 0 records give 1 page, so the
        ' pager shows "1 / 1".
        ViewState("PageCount") = Math.Max(1, Math.Ceiling(lRecordNum / iPageSize))
        dbGrid1.DataSource = dt
        dbGrid1.DataBind()
        ' Header text is refreshed after binding so the active sort column can be marked from
        ' txtSortField.
        setGridHeaderText(dbGrid1, txtSortField.Value)
        ShowButton()
    End Sub

End Class
End Namespace
