Imports ESBasic
Imports System.Data.OleDb
Imports System.Xml
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ESWeb.inc
''' <summary>
''' Popup page that lists the rows of the data table linked to a clicked template cell, with
''' server-side paging, sorting, a dynamic search form and an optional multi-select column, and
''' hands the target cell positions to client script.
''' </summary>
Public Class popupList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Taken from application state in Page_Init; every localized label and both record-count
    ''' descriptions are read from it, and when it is missing Page_Init reports the error and stops
    ''' early.
    ''' </summary>
    Public mRm As System.Resources.ResourceManager
    ''' <summary>
    ''' Server, database, user and user id used by every data-service call; read from session in
    ''' Page_Init.
    ''' </summary>
    Dim thisConn As inc.connInfo
    ''' <summary>
    ''' Chosen by the "k" key kept in ViewState; supplies the encrypted template XML that initPara
    ''' and makeArrV decrypt and parse.
    ''' </summary>
    Dim thisBookData As inc.bookData
    ''' <summary>
    ''' Session hashtable of book data, looked up with the query-string key "k".
    ''' </summary>
    Dim mhBookDatas As Hashtable
    ''' <summary>
    ''' Passed to getData and to showGrid; dtGrid_ItemDataBound reads it as "base|col|col...", where
    ''' the first part is an offset added to each following column index.
    ''' </summary>
    Dim msHidden As String
    ''' <summary>
    ''' Passed to getData; makeArrV loads it as XML whose children carry "to" and "fm" attributes,
    ''' and an empty value makes makeArrV do nothing.
    ''' </summary>
    Dim msFlds As String
    ''' <summary>
    ''' Record count from the last successful grid fill, shown through msdesc.
    ''' </summary>
    Dim mlNum As Long = 0
    ''' <summary>
    ''' Public so page data-binding expressions can show it; built by rmFunc from resource "00419"
    ''' and the record count.
    ''' </summary>
    Public msdesc As String = ""
    Public msdesc1 As String = ""
    ''' <summary>
    ''' Query value "id"; used to load the source definition and, in getVS, to find the template
    ''' field whose "tpara" lists the parameters.
    ''' </summary>
    Dim msRtfId As String = ""
    ''' <summary>
    ''' Comma list of parameter values, matched by position to the ids in "tpara" inside getVS.
    ''' </summary>
    Dim msParas As String = ""
    Dim msTaskName As String = ""
    ''' <summary>
    ''' Parsed only in initPara, so on postbacks it stays empty; getVS relies on it being loaded
    ''' first.
    ''' </summary>
    Dim moTpXml As New XmlDocument
    Dim moTpRoot As xmlElement
    Dim msBookVars As String
    Protected WithEvents btnOk As System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents chkSearch As System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents tdSearch As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblRecordNum As System.Web.UI.WebControls.Label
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
    Protected WithEvents pSearch As System.Web.UI.WebControls.Panel
    Protected WithEvents txtPageSize As System.Web.UI.WebControls.TextBox

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    Protected WithEvents dtGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnShowSearch As System.Web.UI.HtmlControls.HtmlButton

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs before Page_Load, so resources and the connection are ready when Load and the control
    ''' events use them.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
        mRm = CType(Application.Item("RM"), System.Resources.ResourceManager)
        ' Exits before the session lookups, so thisConn and mhBookDatas stay unset on this path.
        If mRm Is Nothing Then errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True) : Exit Sub

        ' Falls back to an empty connInfo; Page_Load still checks Session("conn") itself and stops
        ' when it is missing.
        thisConn = CType(If(Session("conn"), New inc.connInfo), inc.connInfo)
        mhBookDatas = Session("bookDatas")

        btnShowSearch.InnerText = mRm.GetString("00349")
        btnSearch.Text = mRm.GetString("00349")
        chkSearch.Text = mRm.GetString("00507")
    End Sub

    ''' <summary>
    ''' Derives the shown page from the zero-based CurrentPageIndex plus one; on the first page
    ''' plain labels replace the First/Prev links, and on the last page labels replace Next/Last.
    ''' Example: index 0 of 3 pages shows "1", labels for First/Prev and links for Next/Last; with
    ''' one page both sides show labels.
    ''' </summary>
    Sub ShowButton() '控制分页按钮
        Me.btnGo.Visible = True
        Me.lblCurPage.Text = Me.ViewState.Item("CurrentPageIndex") + 1
        Me.lblPageNum.Text = Me.ViewState.Item("PageCount")
        If CDbl(Me.lblCurPage.Text) = 1 Then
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
        ' Compared as text, which matches because both labels were just set from the same
        ' ViewState values.
        If Me.lblCurPage.Text = Me.lblPageNum.Text Then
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
    ''' The sort for each grid is kept in ViewState under "sort" plus the grid id, as "field asc" or
    ''' "field desc". Clicking the sorted field toggles the direction; another field or an empty
    ''' sort starts ascending. Example: "Name asc" then Name gives "Name desc"; then Age gives "Age
    ''' asc". setdbgrid then requeries with the new order.
    ''' </summary>
    Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) 'DataGrid

        Dim sField As String, sDirection As String
        Dim sOldSort As String = ViewState("sort" & sender.id)
        If sOldSort.ToLower.IndexOf(" desc") <> -1 Or sOldSort.ToLower.IndexOf(" asc") <> -1 Then
            ' The field is the text before the first space of the stored sort.
            sField = sOldSort.Substring(0, sOldSort.IndexOf(" "))
            If sField = e.SortExpression Then
                If sOldSort.ToLower().IndexOf(" asc") = -1 Then '若是desc就改成asc，若是asc就改为desc
                    sDirection = " asc"
                Else
                    sDirection = " desc"
                End If
            Else
                sDirection = " asc"
            End If
        Else
            sDirection = " asc"
        End If
        ViewState("sort" & sender.id) = e.SortExpression & sDirection
        Call setdbgrid()
    End Sub
    ''' <summary>
    ''' Keeps the typed page number within 1..PageCount before turning it into the zero-based index:
    ''' non-numeric text becomes 1, a number past the end becomes the last page.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = 1
        End If
        If txtCurPage.Text > ViewState("PageCount") Then '跳转数大于最大页数
            txtCurPage.Text = ViewState("PageCount")
        ElseIf CDbl(txtCurPage.Text) < 1 Then '不足1，归为1
            txtCurPage.Text = 1
        End If
        Me.ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1
        Call setdbgrid()
    End Sub
    ''' <summary>
    ''' Moves the page label by the command argument and stores the zero-based index; ShowButton
    ''' hides Prev on page 1 and Next on the last page, which keeps "pre" and "next" inside the
    ''' range. Example: label "3" with "pre" becomes 2, index 1.
    ''' </summary>
    Public Sub PageChange(ByVal sender As Object, _
                    ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Dim iDirection As Object
        iDirection = e.CommandArgument
        Select Case iDirection
            Case "first"
                Me.lblCurPage.Text = 1
            Case "pre"
                lblCurPage.Text -= 1
            Case "next"
                lblCurPage.Text += 1
            Case "last"
                Me.lblCurPage.Text = Me.ViewState.Item("PageCount")
        End Select
        Me.ViewState.Item("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1
        Call setdbgrid()
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without a session connection the localized error is reported and the page is still
        ' data-bound so its expressions render, then loading stops.
        If Session("conn") Is Nothing Then
            If Not mRm Is Nothing Then errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"))
            If Not mRm Is Nothing Then
                Page.DataBind()
            End If
            Exit Sub
        End If
        If Not Page.IsPostBack Then
            ' The first request must carry "k"; it is kept in ViewState so every postback finds
            ' the same book data.
            If Request.QueryString("k") Is Nothing OrElse Request.QueryString("k") = "" Then
                If Not mRm Is Nothing Then errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"))
                If Not mRm Is Nothing Then
                    Page.DataBind()
                End If
                Exit Sub
            End If
            ViewState("thisBookKey") = Request.QueryString("k")
        End If
        ' A key missing from the hashtable yields an empty bookData.
        thisBookData = If(mhBookDatas(ViewState("thisBookKey")), New bookData)


        ' First-load order matters: initPara stores DtId, FldId, filter and vs that setdbgrid
        ' needs; makeArrV reads msFlds after the grid call has used it; setSearchDll needs DtId.
        If Page.IsPostBack = False Then
            ' An empty sort string makes the first header click sort ascending.
            ViewState("sort" & dtGrid.ID) = ""
            txtPageSize.Text = 2000

            Call initPara() '初始化参数
            Call setdbgrid()
            Call makeArrV()

            Call setSearchDll()

            Me.msdesc = rmFunc(mRm.GetString("00419"), mlNum.ToString)
            Me.msdesc1 = rmFunc(mRm.GetString("00424"), ViewState("TabNum").ToString)
            Me.Page.DataBind()
        Else

            ' Dynamic search controls are rebuilt with the same ids on every postback so their
            ' posted values and events reach the handlers.
            Call addSearch(ViewState("SearchNum"))
            ' Rows restored from view state lack the checkbox literals added during data binding,
            ' so they are added again.
            If CType(ViewState("isMultiSel"), Boolean) = True Then '若为多选，添加checkbox
                Dim dgi As DataGridItem
                For Each dgi In dtGrid.Items
                    If dgi.ItemIndex >= 0 Then
                        dgi.Cells(0).Controls.Add(New LiteralControl("<input type='checkbox' onclick='this.checked=!this.checked'/>"))
                    End If
                Next dgi

            End If
        End If
        ' The script built once by makeArrV is kept in ViewState and registered again on every
        ' request.
        RegisterStartupScript("initArrV", CStr(ViewState("arrV")))

    End Sub
    ''' <summary>
    ''' Locates the template field covering the clicked sheet, row and column, derives the popup
    ''' direction, multi-select flag and cell count from it, looks up the linked data table and
    ''' stores everything later requests need in ViewState.
    ''' </summary>
    Private Sub initPara()
        Dim lTabSheet As Integer, lTabRow As Integer, lTabCol As Integer
        Dim lDtId As Integer, lFldId As Integer, lTmp As Integer

        Dim sDtName As String

        sDtName = Request.QueryString("name") '通过这三个信息仅能定位数据列中

        lTabSheet = CType(Request.QueryString("t"), Integer)
        lTabRow = CType(Request.QueryString("r"), Integer)
        lTabCol = CType(Request.QueryString("c"), Integer)
        msRtfId = Request.QueryString("id")
        msParas = Request.QueryString("paras") '"a,b,c"

        ViewState("TaskName") = Request.QueryString("taskname")

        moTpXml.LoadXml(Decrypt(thisBookData.TpXml, esSec_op.Tpxml))
        moTpRoot = moTpXml.DocumentElement

        Dim xeTab As XmlElement
        Dim ePara As XmlElement
        ' Sheets are numbered from 1 in the template, hence t+1; the field matches when its r1..r2
        ' and c1..c2 ranges contain the clicked cell. Example: t=0, r=5, c=3 gives f[@sh=1 and
        ' @r1<=5 and @r2>=5 and @c1<=3 and @c2>=3].
        xeTab = moTpRoot.SelectSingleNode("ts/t/f[@sh=" & lTabSheet + 1 & " and @r1<=" & lTabRow & " and @r2>=" & lTabRow & " and @c1<=" & lTabCol & " and @c2>=" & lTabCol & "]")
        ' With no covering field nothing else is stored in ViewState.
        If xeTab Is Nothing Then Exit Sub
        ViewState("TabStyle") = xeTab.ParentNode.Attributes.GetNamedItem("s").Value   '弹出的方向
        ' Style 3 takes the field's saved direction from "hm"; an "hm" of 0 falls back to style 1.
        If ViewState("TabStyle") = 3 Then
            If CDbl(xeTab.GetAttribute("hm")) = 0 Then
                ViewState("TabStyle") = 1
            Else
                ViewState("TabStyle") = xeTab.GetAttribute("hm") '若是100%的块，用保存的弹出方向。1右，2下
            End If
        End If
        ' An explicit "MS" attribute wins; otherwise any style other than "0" is multi-select.
        If Not xeTab.Attributes.GetNamedItem("MS") Is Nothing Then '为了兼容模板
            ViewState("isMultiSel") = CDbl(xeTab.GetAttribute("MS")) = 1
        Else
            ViewState("isMultiSel") = ViewState("TabStyle") <> "0" '非空白则多选
        End If

        ' TabNum counts the cells from the clicked one to the end of the block. Example: style 1
        ' with r2=10 and r=5 gives 10-5+1=6; any other style gives 0.
        Select Case ViewState("TabStyle")
            Case 1 '右
                ViewState("TabNum") = CDbl(xeTab.GetAttribute("r2")) - lTabRow + 1
            Case 2 '下
                ViewState("TabNum") = CDbl(xeTab.GetAttribute("c2")) - lTabCol + 1
            Case Else
                ViewState("TabNum") = 0
        End Select


        lFldId = CInt(xeTab.GetAttribute("i"))
        Dim obj As New ESData.FillStandard
        obj.Connect(thisConn.Server, thisConn.DBName)
        obj.GetOne(2, sDtName, msRtfId)
        ' lDtId is passed to getRefTable and stored afterwards as DtId.
        obj.getRefTable(lDtId, lTmp, lTmp, lTmp, sDtName, lTmp)

        ' Kept in ViewState so later getData calls on postbacks need not repeat this lookup.
        ViewState("BookVars") = obj.bookVars
        ViewState("isDistinct") = obj.isDistinct
        obj = Nothing

        ViewState("DtId") = lDtId
        ViewState("FldId") = lFldId
        ' Two search rows are shown at first; an empty filter means no condition, and vs carries
        ' the template parameter values.
        ViewState("SearchNum") = 2
        ViewState("filter") = ""
        ViewState("vs") = getVS()
        tdSearch.Visible = False

    End Sub
    ''' <summary>
    ''' Central requery used by sorting, paging, Go, search and page-size changes. The sort string
    ''' becomes sOrdByFld and iOrdBy through getOrderInfo, and getData is asked for one page,
    ''' numbered from 1 as CurrentPageIndex plus one (an unset index counts as 0, so page 1).
    ''' </summary>
    Private Sub setdbgrid()
        Dim o As New ESData.View
        Dim rs As ADODB.Recordset

        Dim lRecordNum As Long
        Dim iPageSize As Integer

        Call getOrderInfo(CStr(ViewState("sort" & dtGrid.ID)), sOrdByFld, iOrdBy)

        o.Connect(thisConn.Server, thisConn.DBName)

        iPageSize = CInt(txtPageSize.Text)
        lRecordNum = 0

        '******************************
        '调用数据服务子对象
        rs = o.getData(ViewState("DtId"), iPageSize, ViewState("CurrentPageIndex") + 1, lRecordNum, sOrdByFld, iOrdBy, , , thisConn.User, ViewState("filter"), msHidden, ViewState("FldId"), msFlds, ViewState("BookVars"), ViewState("vs"), thisConn.UserId, ViewState("TaskName"), ViewState("isDistinct"))
        '*******************************
        If o.errNumber <> 0 Then
            errWindow.errDebug(Me, o.errNumber, o.errDescription)
            If Not rs Is Nothing AndAlso rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            rs = Nothing
            o = Nothing
            Exit Sub
        End If

        Call showGrid(dtGrid, rs, msHidden, lRecordNum)
        rs = Nothing
        o = Nothing 'finally释放资源
    End Sub
    ''' <summary>
    ''' Copies the recordset into a DataTable, works out the page count, clamps the page index,
    ''' binds the grid, then refreshes the paging buttons and record-count text.
    ''' </summary>
    Private Sub showGrid(ByVal g As System.Web.UI.WebControls.DataGrid, ByRef rs As ADODB.Recordset, ByVal hiddenCols As String, ByVal lRecordNum As Long) '显示分页列
        Dim da As New System.Data.OleDb.OleDbDataAdapter
        Dim dt As New System.Data.DataTable

        Try
            If Not rs Is Nothing Then
                ' The recordset is copied row by row, as the sibling pages' showGrid does (OleDbDataAdapter.Fill from a recordset is not implemented on Mono).
                Dim row As System.Data.DataRow, j As Integer
                For j = 0 To rs.Fields.Count - 1
                    dt.Columns.Add(rs.Fields.Item(j).Name)
                Next
                Do While Not (rs.EOF Or rs.BOF)
                    row = dt.NewRow
                    For j = 0 To rs.Fields.Count - 1
                        row(j) = rs.Fields.Item(j).Value
                    Next
                    dt.Rows.Add(row)
                    rs.MoveNext()
                Loop
                rs.Close()
            End If

            Dim iPageSize As Integer
            iPageSize = CInt(txtPageSize.Text)
            lblRecordNum.Text = lRecordNum
            ' PageCount is at least 1. Example: 4500 records at 2000 per page gives
            ' Ceiling(2.25)=3; 0 records gives 1.
            ViewState("PageCount") = System.Math.Max(1, System.Math.Ceiling(lblRecordNum.Text / iPageSize))
            ' Pulls the index back to the last page when the count shrinks, for example after a
            ' narrower search or a larger page size.
            If ViewState("CurrentPageIndex") + 1 > ViewState("PageCount") Then Me.ViewState.Item("CurrentPageIndex") = ViewState("PageCount") - 1

            Dim iColCount As Integer = 0 ' 是checkbox 还是0 看是否多选

            With g '' grid 的配置

                .HeaderStyle.BackColor = System.Drawing.Color.FromName(Application.Item("thBgColor"))
                .DataSource = dt

                .PageSize = iPageSize

                .DataBind()
                ' Headers are marked from the current sort string only when sorting is enabled.
                If .AllowSorting Then setGridHeaderText(g, ViewState("sort" & g.ID))


                .Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;width:96%;")

            End With


        Catch exp As XmlException
            errWindow.errDebug(Me, exp.LineNumber, exp.Message)
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        Catch e As Exception
            errWindow.errDebug(Me, -3001, e.Message)
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub

        End Try

        ShowButton()
        mlNum = lRecordNum
        msdesc = rmFunc(mRm.GetString("00419"), mlNum.ToString)


    End Sub
    ''' <summary>
    ''' Builds the parameter document sent as "vs": one "t" element per template table, each with
    ''' one "r" row holding an "f" for every parameter id listed in "tpara", carrying the field's
    ''' id, "s", "bt" and the value taken by position from msParas.
    ''' </summary>
    Private Function getVS() As String
        Dim xdRet As New XmlDocument
        Dim xeRoot As XmlElement = xdRet.CreateElement("d")
        Dim xeTable As XmlElement = findTpField(moTpRoot, msRtfId)
        ' A field without "tpara" gives an empty root element.
        If xeTable.Attributes.GetNamedItem("tpara") Is Nothing Then Return xeRoot.OuterXml '第二次进入，无tpara
        Dim sTPara As String = xeTable.GetAttribute("tpara")
        Dim lParaIndex As Object
        Dim vPara As Object
        If sTPara.Trim = "" Then Return xeRoot.OuterXml
        lParaIndex = Split(sTPara, ",")
        vPara = Split(msParas, ",")
        Dim xe1 As XmlElement, xe2 As XmlElement, xeF As XmlElement, sFIndex As String, sPIndex As String, sPara As String
        Dim xeRow As XmlElement, xeNewF As XmlElement
        Dim i As Integer
        For i = 0 To UBound(lParaIndex) '对每一个参数
            sPIndex = lParaIndex(i) '参数的节点id
            ' Parameters are grouped by the id of their parent template table, so two parameters
            ' in one table share one row.
            xeF = moTpRoot.SelectSingleNode("ts/t/f[@i='" & sPIndex & "']") '参数的field节点
            xe2 = xeF.ParentNode '参数的table节点
            sFIndex = xe2.GetAttribute("i")
            xe1 = xeRoot.SelectSingleNode("t[@i='" & sFIndex & "']")
            If xe1 Is Nothing Then '若table节点未建立
                xe1 = xdRet.CreateElement("t")
                xeRoot.AppendChild(xe1)
                xe1.SetAttribute("i", sFIndex)
                xe1.SetAttribute("rn", 1)
                xe1.SetAttribute("rn1", 1)
                xe1.SetAttribute("rn2", 1)
                xeRow = xdRet.CreateElement("r")
                xe1.AppendChild(xeRow)
                xeRow.SetAttribute("n", 1)
            Else
                xeRow = xe1.ChildNodes(0)
            End If
            xeNewF = xdRet.CreateElement("f")
            xeRow.AppendChild(xeNewF)
            With xeNewF
                .SetAttribute("i", xeF.GetAttribute("i"))
                ' An "s" of -1 is written as 0.
                .SetAttribute("s", IIf(CDbl(xeF.GetAttribute("s")) = -1, 0, xeF.GetAttribute("s")))
                .SetAttribute("bt", xeF.GetAttribute("bt"))
                ' Values are matched by position. Example: tpara "12,15" with paras "a" gives
                ' field 12 v="a" and field 15 v="".
                If IsArray(vPara) AndAlso i <= UBound(vPara) Then
                    sPara = vPara(i)  ' 默认值
                Else
                    sPara = ""
                End If
                .SetAttribute("v", sPara)
            End With
        Next
        Return xeRoot.OuterXml
    End Function
    ''' <summary>
    ''' Linear scan over every template field comparing "i" as text; returns Nothing when no field
    ''' matches.
    ''' </summary>
    Private Function findTpField(ByVal xeRoot As XmlElement, ByVal sId As String) As XmlElement
        Dim xn As XmlNode
        For Each xn In xeRoot.SelectNodes("ts/t/f")
            Dim xeF As XmlElement = CType(xn, XmlElement)
            If xeF.HasAttribute("i") AndAlso xeF.GetAttribute("i") = sId Then Return xeF
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' For each selected field in msFlds, finds its template field, works out the target sheet, row
    ''' and column relative to the clicked cell, and emits a script holding them as a JSON array
    ''' plus the popup style, cell count and multi-select flag.
    ''' </summary>
    Private Sub makeArrV() '由选择域生成表格读数信息
        Dim sScriptArrV As String
        Dim lRow As Integer, lCol As Integer
        Dim lRowStart As Integer, lColStart As Integer
        Dim xeSel As XmlElement, xeBook As XmlElement, xeField As XmlElement, xeTMP As XmlElement
        Dim xe As XmlElement
        Dim shValue As Hashtable
        Dim vArr As New ArrayList
        Dim xdTP As New XmlDocument
        Dim sS As String

        If msFlds = "" Then Exit Sub

        ' The clicked cell is the start point for whichever direction the rows spread in.
        lRowStart = CInt(Request.QueryString("r"))
        lColStart = CInt(Request.QueryString("c"))

        xdTP.LoadXml(Decrypt(thisBookData.TpXml, esSec_op.Tpxml))
        xeBook = xdTP.DocumentElement
        xdTP.LoadXml(msFlds)
        xeSel = xdTP.DocumentElement


        For Each xe In xeSel.ChildNodes
            ' "to" is the template field id, used unquoted in the XPath test.
            xeField = xeBook.SelectSingleNode("ts/t/f[@i=" & xe.GetAttribute("to") & "]")
            If Not xeField Is Nothing Then

                lRow = CInt(xeField.GetAttribute("r1"))
                lCol = CInt(xeField.GetAttribute("c1"))
                xeTMP = xeField.ParentNode
                sS = xeTMP.GetAttribute("s") '根据排列方式处理单元格
                ' Style 1 takes the row from the clicked cell and keeps the field's own column;
                ' style 2 does the reverse; style 3 follows "hm", and an "hm" other than 1 or 2
                ' takes both. Example: field r1=3, c1=7, style 1, clicked row 12 gives row 12,
                ' column 7.
                Select Case sS
                    Case 1
                        lRow = lRowStart
                    Case 2
                        lCol = lColStart
                    Case 3
                        If CDbl(xeField.GetAttribute("hm")) = 1 Then
                            lRow = lRowStart
                        ElseIf CDbl(xeField.GetAttribute("hm")) = 2 Then
                            lCol = lColStart
                        Else
                            lRow = lRowStart
                            lCol = lColStart
                        End If
                End Select

                shValue = New Hashtable
                ' The template sheet number is made zero-based again for the client.
                shValue.Add("t", CDbl(xeField.GetAttribute("sh")) - 1)
                shValue.Add("r", lRow)
                shValue.Add("c", lCol)
                shValue.Add("v", xe.GetAttribute("fm"))
                shValue.Add("txt", "")
                vArr.Add(shValue)
            End If
        Next

        ' Defines moArrV, miTabStyle and miTabNum and calls initDtGrid with the grid id, style and
        ' the multi-select flag as lowercase "true" or "false".
        sScriptArrV = "<script type='text/javaScript'>var moArrV=eval(""" & toJson(vArr, True) & """);var miTabStyle=" & ViewState("TabStyle") & ";var miTabNum=" & ViewState("TabNum") & ";initDtGrid('dtGrid'," & ViewState("TabStyle") & "," & ViewState("isMultiSel").ToString.ToLower & ");</script>"
        ViewState("arrV") = sScriptArrV

        shValue = Nothing
        vArr = Nothing
        xe = Nothing
        xeSel = Nothing
        xeField = Nothing
        xeBook = Nothing
        xeTMP = Nothing
        xdTP = Nothing
    End Sub

    '***********************************
    '查询部分 遵循2.0
    Private Sub addSearch(ByVal iNum As Integer, Optional ByVal iStart As Integer = 0) '创建控件，首次加载和刚展开才动，ID规定不要太大,默认iStart=0
        Dim i As Integer
        For i = iStart To iNum - 1
            Dim dwName As System.Web.UI.WebControls.DropDownList = New System.Web.UI.WebControls.DropDownList
            dwName.ID = "searchName" & i
            ' Posting back on a field change lets dropDownList_Click refill the operators for that
            ' field's type.
            dwName.AutoPostBack = True
            AddHandler dwName.SelectedIndexChanged, AddressOf dropDownList_Click
            moSName.Add(dwName)

            dwName = New System.Web.UI.WebControls.DropDownList
            dwName.ID = "searchOp" & i
            moSOp.Add(dwName)

            Dim dtxValue As System.Web.UI.WebControls.TextBox = New System.Web.UI.WebControls.TextBox
            dtxValue.ID = "searchValue" & i
            ' Value boxes after the first post back on change, so textBox_Changed can add another
            ' row.
            If i > 0 Then dtxValue.AutoPostBack = True
            AddHandler dtxValue.TextChanged, AddressOf textBox_Changed
            moSValue.Add(dtxValue)

            pSearch.Controls.Add(moSName(i))
            pSearch.Controls.Add(New LiteralControl("&nbsp;&nbsp;"))
            pSearch.Controls.Add(moSOp(i))
            pSearch.Controls.Add(moSValue(i))
            pSearch.Controls.Add(New LiteralControl("<br/><br/>"))
        Next

    End Sub
    ''' <summary>
    ''' Loads the fields of the linked data table, creates any search rows up to SearchNum that do
    ''' not exist yet and binds field and operator lists only on those new rows; it runs at first
    ''' load and again in PreRender, after textBox_Changed may have raised SearchNum.
    ''' </summary>
    Private Sub setSearchDll()
        Dim i As Integer
        Dim o1 As New ESData.DataTable
        Dim ofd As ESData.DataField
        Dim ht As New Hashtable
        Dim iOldIndex As Integer
        Dim iNewIndex As Integer
        Dim iSearchNum As Integer

        Call o1.Connect(thisConn.Server, thisConn.DBName)
        If o1.GetOne(1, ViewState("DtId")) Then
            With o1
                For Each ofd In .Fields
                    If ofd.BaseType = 2 Then
                        ' Keys carry a type prefix and the base type. Example: fldId 7 with base
                        ' type 2 gives "s7_2"; setOpDll reads the prefix and btnSearch_Click the
                        ' part after "_".
                        ht.Add("s" & ofd.fldId & "_" & ofd.BaseType, ofd.fldName)
                    Else
                        ht.Add("i" & ofd.fldId & "_" & ofd.BaseType, ofd.fldName)
                    End If
                Next
            End With
        Else
            o1 = Nothing
            Exit Sub
        End If
        o1 = Nothing
        ofd = Nothing

        ' On a postback Page_Load has already rebuilt the existing rows, so only rows beyond that
        ' count are created and bound here.
        iOldIndex = moSName.Count
        iSearchNum = ViewState("SearchNum")
        Call addSearch(iSearchNum, iOldIndex) '增加了更多查询
        iNewIndex = iOldIndex '新增加的查询的初始值

        For i = iNewIndex To iSearchNum - 1
            ' Binding a Hashtable lists its entries in hashtable order, text from each entry's
            ' Value and value from its Key.
            moSName(i).DataSource = ht
            moSName(i).DataTextField = "Value"
            moSName(i).DataValueField = "Key"
            moSName(i).DataBind()
            Call setOpDll(i)
        Next
        ht = Nothing
    End Sub
    ''' <summary>
    ''' Fields with the "s" prefix get the localized operator from resource "00073" and "="; all
    ''' others get "=", "&gt;", "&gt;=", "&lt;" and "&lt;=".
    ''' </summary>
    Private Sub setOpDll(ByVal iIndex As Integer) '新增加的所有查询
        Dim aryList As New ArrayList
        If moSName(iIndex).SelectedItem.Value.StartsWith("s") = True Then
            aryList.Add(mRm.GetString("00073"))
            aryList.Add("=")
        Else
            aryList.Add("=")
            aryList.Add(">")
            aryList.Add(">=")
            aryList.Add("<")
            aryList.Add("<=")
        End If
        moSOp(iIndex).DataSource = aryList
        moSOp(iIndex).DataBind()
        aryList = Nothing
    End Sub
    Private Sub dropDownList_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim iIndex As Object
        ' Takes the text after the 10-character "searchName" prefix. Example: "searchName3" gives
        ' "3", converted to row index 3.
        iIndex = Mid(CType(sender, System.Web.UI.WebControls.DropDownList).ID, 11) '11是规定的选择到的序号位置
        Call setOpDll(iIndex)
    End Sub

    ''' <summary>
    ''' Indexed by search row; all three lists grow together in addSearch.
    ''' </summary>
    Private moSName As New ArrayList, moSOp As New ArrayList, moSValue As New ArrayList
    ''' <summary>
    ''' Set from the stored sort string by getOrderInfo and passed on to getData.
    ''' </summary>
    Private sOrdByFld As String = ""
    Private iOrdBy As Long = 0
    ''' <summary>
    ''' Counts the blank value boxes and adds a search row when two or fewer are blank. Example:
    ''' three rows with one blank gives SearchNum 4; the handler runs for each changed box, so
    ''' several changes in one postback can add several rows.
    ''' </summary>
    Private Sub textBox_Changed(ByVal sender As Object, ByVal e As System.EventArgs) '只用了一个比较好
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim iNow As Integer = moSName.Count
        For j = 0 To iNow - 1
            If moSValue(j).Text = "" Then '当为空时
                i += 1
            End If
        Next

        If i <= 2 Then '最多三个是空白
            ViewState("SearchNum") += 1
        End If
    End Sub
    ''' <summary>
    ''' Runs after the control events, so rows added by textBox_Changed are created before
    ''' rendering.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Call setSearchDll()
    End Sub

    Private Sub dtGrid_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dtGrid.ItemDataBound


        ' The first cell is the selection column: hidden for single select; in multi-select the
        ' header gets the "chkAll" box and each data row a box whose onclick undoes a direct click
        ' on it.
        If Not ViewState("isMultiSel") Then
            e.Item.Cells(0).Attributes.Item("style") = "display:none;"
        Else

            If e.Item.ItemIndex = -1 Then '不是数据行
                '若是标题行
                e.Item.Cells(0).Controls.Clear()
                e.Item.Cells(0).Controls.Add(New LiteralControl("<input type='checkbox' id='chkAll'/>&nbsp;全选"))

            ElseIf e.Item.ItemIndex >= 0 Then '是数据行
                e.Item.Cells(0).Controls.Add(New LiteralControl("<input type='checkbox' onclick='this.checked=!this.checked'/>"))
            End If
        End If

        Dim i As Integer
        Dim cell As String
        For i = 0 To e.Item.Cells.Count - 1
            cell = e.Item.Cells(i).Text
            If Len(cell) > 0 Then

                ' HTML collapses leading spaces, so such cells keep their spacing with
                ' white-space:pre.
                If Left(cell, 1) = " " Then
                    e.Item.Cells(i).Attributes.Item("style") = "white-space:pre;"
                End If
            End If
        Next

        '隐藏多余列
        If msHidden <> "" Then
            ' Example: "1|2|4" hides cells 3 and 5 in the header and in every row.
            Dim sHiddenCols() As String = msHidden.Split("|")
            Dim iBase As Integer = CInt(sHiddenCols(0))
            Dim j As Integer
            For i = 1 To sHiddenCols.Length - 1
                j = CDbl(sHiddenCols(i)) + iBase
                e.Item.Cells(j).Attributes.Item("style") = "display:none;"
            Next
        End If
    End Sub
    ''' <summary>
    ''' Turns each search row with a value into a "cond" element inside "conds"; when chkSearch is
    ''' checked the new conditions are appended to the current filter, otherwise they replace it. No
    ''' conditions clears the filter, then the grid is requeried.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        Dim i As Integer
        Dim xeCond As XmlElement
        Dim xdControl As New XmlDocument

        Dim xeConds As XmlElement
        Dim sOldFilter As String = ""

        If chkSearch.Checked = True Then
            sOldFilter = ViewState("filter")
        End If

        If Not sOldFilter = "" Then
            xdControl.LoadXml(sOldFilter)
            xeConds = xdControl.DocumentElement

        Else
            xeConds = xdControl.CreateElement("conds")
        End If

        For i = 0 To moSName.Count - 1
            If moSValue(i).Text <> "" Then
                xeCond = xdControl.CreateElement("cond")
                ' The condition stores the field's display name rather than its key.
                xeCond.SetAttribute("fldName", moSName(i).SelectedItem.Text)
                xeCond.SetAttribute("op", moSOp(i).SelectedItem.Text)
                xeCond.SetAttribute("v1", moSValue(i).Text)
                xeCond.SetAttribute("v2", "")
                ' The base type is the part of the key after "_". Example: "s7_2" gives "2".
                xeCond.SetAttribute("baseType", moSName(i).SelectedItem.Value.Split("_")(1))
                xeConds.AppendChild(xeCond)
            End If
        Next

        If xeConds.ChildNodes.Count > 0 Then
            ViewState("filter") = xeConds.OuterXml
        Else
            ViewState("filter") = ""
        End If
        Call setdbgrid()
        xeCond = Nothing
        xeConds = Nothing
        xdControl = Nothing
        ' Data-binding again shows the msdesc text updated by the requery.
        Page.DataBind()
    End Sub

    ''' <summary>
    ''' Toggles the search cell; the header row restored from view state lacks the select-all box,
    ''' so it is rebuilt in the grid's inner table, row 0, cell 0.
    ''' </summary>
    Private Sub btnShowSearch_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnShowSearch.ServerClick
        tdSearch.Visible = Not tdSearch.Visible
        If ViewState("isMultiSel") = True Then '若为多选，添加checkbox
            CType(dtGrid.Controls(0), WebControls.Table).Rows(0).Cells(0).Controls.Clear()
            CType(dtGrid.Controls(0), WebControls.Table).Rows(0).Cells(0).Controls.Add(New LiteralControl("<input type='checkbox' id='chkAll'/>&nbsp;全选"))
        End If
    End Sub
    ''' <summary>
    ''' A non-numeric size falls back to 2000 and anything below 16 is raised to 16 before
    ''' requerying; showGrid then clamps the page index to the new page count.
    ''' </summary>
    Private Sub txtPageSize_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPageSize.TextChanged
        If Not IsNumeric(txtPageSize.Text) Then
            txtPageSize.Text = 2000
        End If
        If txtPageSize.Text < 16 Then txtPageSize.Text = 16 '16还好
        Call setdbgrid()
    End Sub
End Class
