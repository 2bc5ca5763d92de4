' Shows the signed-in user's list from ESSvr.workItems in a paged, sortable DataGrid and lets the
' user undo (check in) a row. Page_Init takes the resource manager from Application state and the
' connection info from Session. On the first request Page_Load sets the page index to 0 and calls
' setDbGrid. After that, the sort, pager and Go handlers change either the hidden sort field or
' ViewState("CurrentPageIndex") and call setDbGrid again. setDbGrid fetches every item, copies one
' page into a DataTable, binds and styles the grid, and ends with ShowButton. ViewState keeps
' CurrentPageIndex (0-based) and PageCount between postbacks, and txtSortField keeps the sort as
' "field asc" or "field desc".
Option Strict Off
Option Explicit On 

Imports ESWeb.publicCls
Imports ESWeb.errWindow
Imports System.Resources
Imports System.Threading
Imports System.Web.UI.WebControls
Imports ESWeb.inc
Imports ESWeb.inc.connInfo
Imports ESWeb.inc.styleInfo
Imports ESSvr.Enviroment
Imports ESSvr.workItem
Imports ESSvr.workItems
Namespace Appfunc
Partial Public Class Doing
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents btnLast As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblRecordNum As System.Web.UI.WebControls.Label
    Protected WithEvents btnFirst As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblFirst As System.Web.UI.WebControls.Label
    Protected WithEvents lblPre As System.Web.UI.WebControls.Label
    Protected WithEvents btnGo As System.Web.UI.WebControls.Button
    Protected WithEvents lblNext As System.Web.UI.WebControls.Label

    Private aepUrl As String
    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' mName is the lower-cased UI culture name. When the resource manager is missing, the error
    ''' window is shown and thisConn is left unset.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        mRm = Application("RM")
        mName = Thread.CurrentThread.CurrentUICulture.Name.ToLower()
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        Else
            thisConn = Session("conn")
        End If
    End Sub
#End Region
#Region "public page variable"
    Public mRm As ResourceManager 'declare public resouce manager 
    Public mName As String        'get current language
#End Region
    ''' <summary>
    ''' getOrderInfo fills these from txtSortField on each setDbGrid call, just before GetAll, so
    ''' they never carry a value over from an earlier request.
    ''' </summary>
    Private sOrdByFld As String = ""
    Private iOrdBy As Long = 0
    Private thisConn As connInfo '数据库连接信息
    ''' <summary>
    ''' Filled by publicCls.gridItemDataBound while the grid binds. setDbGrid reads its entries as
    ''' numbers with Val and uses the largest one to size the grid.
    ''' </summary>
    Private varrayList As New ArrayList
    Private thisstyle As styleInfo
    Protected WithEvents btnPre As System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' Shows the 1-based page number (index + 1) and makes the navigation buttons and their
    ''' plain-label twins mutually exclusive. On page 1, First and Previous are shown as labels.
    ''' When the current-page text equals the page-count text, Next and Last are shown as labels.
    ''' Example: with PageCount 3 and index 2, both labels read "3", so only First and Previous stay
    ''' clickable. With a single page, all four are labels.
    ''' </summary>
    Public Sub ShowButton() '设置按钮的显示
        btnGo.Visible = True
        lblCurPage.Text = Me.ViewState("CurrentPageIndex") + 1
        lblPageNum.Text = Me.ViewState("PageCount")
        If CDbl(lblCurPage.Text) = 1 Then '已经是第一页的情况
            lblFirst.Visible = True
            lblPre.Visible = True
            btnFirst.Visible = False
            btnPre.Visible = False
        Else '非第一页的情况
            lblFirst.Visible = False
            lblPre.Visible = False
            btnFirst.Visible = True
            btnPre.Visible = True
        End If
        If lblCurPage.Text = lblPageNum.Text Then '已经是最后一页的情况
            btnNext.Visible = False
            btnLast.Visible = False
            lblNext.Visible = True
            lblLast.Visible = True
        Else '非最后一页的情况
            btnNext.Visible = True
            btnLast.Visible = True
            lblNext.Visible = False
            lblLast.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Toggles the direction when the same column is clicked again and starts at ascending for a
    ''' new column or an empty field. Example: with "taskName asc" stored, clicking taskName stores
    ''' "taskName desc"; clicking sendTime instead stores "sendTime asc". The field name is the text
    ''' before the first space.
    ''' </summary>
    Public Sub dataGridSort(ByVal sender As [Object], ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dbGrid.SortCommand
        Dim strCol As String
        If txtSortField.Value.ToLower.IndexOf(" desc") = -1 And txtSortField.Value.ToLower.IndexOf(" asc") = -1 Then
            strCol = " asc"
        Else
            strCol = txtSortField.Value.Substring(0, txtSortField.Value.IndexOf(" "))
            If strCol = e.SortExpression Then
                If txtSortField.Value.ToLower.IndexOf(" asc") = -1 Then
                    strCol = " asc"
                Else
                    strCol = " desc"
                End If
            Else
                strCol = " asc"
            End If
        End If
        txtSortField.Value = e.SortExpression + strCol
        setDbGrid()
    End Sub
    Protected WithEvents lblLast As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Clamps the typed page into the range 1..PageCount; non-numeric input becomes 1. Example:
    ''' typing 9 when PageCount is 4 gives page 4, which is index 3.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGo.Click
        If Not IsNumeric(txtCurPage.Text) Then txtCurPage.Text = 1
        If (txtCurPage.Text > Me.ViewState("PageCount")) Then
            txtCurPage.Text = Me.ViewState("PageCount")
        ElseIf CDbl(txtCurPage.Text) < 1 Then
            txtCurPage.Text = 1
        End If
        Me.ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1
        setDbGrid()
    End Sub

    ''' <summary>
    ''' Works from lblCurPage, which still holds the 1-based page shown by the last ShowButton. With
    ''' Option Strict Off, the label text is converted to a number for the arithmetic. Example: on
    ''' page 3, "pre" gives 2 and index 1. An index past the end is pulled back by setDbGrid.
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
                lblCurPage.Text = Me.ViewState("PageCount")
        End Select
        Me.ViewState("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1
        setDbGrid()
    End Sub
    ''' <summary>
    ''' Without a session connection it shows the error and stops, so setDbGrid is never reached
    ''' without thisConn. The grid style is reloaded on every request because postback handlers also
    ''' call setDbGrid. Only the first request binds here; postbacks bind from their event handlers.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        aepUrl = "../Appfunc/Doing.aspx"
        If (Session("conn") Is Nothing) Then
            If Not mRm Is Nothing Then
                errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Me.Page.DataBind()
            End If
            Exit Sub
        End If
        thisstyle = Session("GridStyleStructure")
        If Not IsPostBack Then
            If Not mRm Is Nothing Then
                Me.Page.DataBind()
            End If
            Me.ViewState("CurrentPageIndex") = 0
            setDbGrid()
        End If
    End Sub
    Protected WithEvents txtCurPage As System.Web.UI.WebControls.TextBox

    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label

    Protected WithEvents lblCurPage As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Rebuilds the visible page from scratch each time it is called. All items are fetched, only
    ''' the current page's slice is copied into a DataTable, and that table is bound to dbGrid. It
    ''' then applies styles and width, colours alternate rows and refreshes the pager.
    ''' </summary>
    Public Sub setDbGrid()
        Dim objWfs As ESSvr.workItems
        Dim objWf As ESSvr.workItem
        Dim dt As Data.DataTable
        Dim dvDoing As Data.DataView
        Dim iCol, iRow, iPageSize, iMaxWord, iTitleWidth, iDataGridWidth As Integer
        Dim dr As Data.DataRow
        Dim dg As DataGrid
        objWfs = New ESSvr.workItems
        objWfs.connect(thisConn.Server, thisConn.DBName)
        getOrderInfo(txtSortField.Value, sOrdByFld, iOrdBy)
        ' On failure the error window is shown and the grid, record count and pager keep their
        ' previous values.
        If Not objWfs.GetAll(thisConn.UserId, 1, sOrdByFld, iOrdBy, "", "*") Then
            errWindow.errDebug(Me, objWfs.errNumber - vbObjectError, objWfs.ErrDescription, True)
            objWfs = Nothing
            Exit Sub
        End If
        ' The "repref" column is filled from the item's rtId, not from a field of the same name.
        dt = New DataTable
        With dt.Columns
            .Add("taskName", Type.GetType("System.String"))
            .Add("sendBy", Type.GetType("System.String"))
            .Add("sendTime", Type.GetType("System.DateTime"))
            .Add("completeTime", Type.GetType("System.DateTime"))
            .Add("description", Type.GetType("System.String"))
            .Add("id", Type.GetType("System.String"))
            .Add("no", Type.GetType("System.String"))
            .Add("rcId", Type.GetType("System.String"))
            .Add("repref", Type.GetType("System.String"))
        End With
        iRow = 0
        iPageSize = (thisstyle.pageSize)

        lblRecordNum.Text = objWfs.Count

        ' For example, 23 items with a page size of 10 give 3 pages; 0 items still give 1 page, so
        ' the pager always shows at least "1 / 1".
        Me.ViewState("PageCount") = Math.Max(1, Math.Ceiling(CDbl(lblRecordNum.Text) / (iPageSize)))
        ' Pulls the index back when the list has shrunk, for example after undoing the only item
        ' on the last page.
        If Me.ViewState("CurrentPageIndex") + 1 > Me.ViewState("PageCount") Then
            Me.ViewState("CurrentPageIndex") = Me.ViewState("PageCount") - 1
        End If
        ' Items are addressed 1-based: with index 2 and page size 10 this reads items 21 to 30.
        ' The loop stops early at objWfs.Count.
        For iRow = 1 To iPageSize
            If iRow + (Me.ViewState("CurrentPageIndex") * (iPageSize)) > objWfs.Count Then Exit For
            dr = dt.NewRow
            objWf = objWfs.Item(iRow + (Me.ViewState("CurrentPageIndex") * (iPageSize)))
            dr("taskName") = objWf.taskName
            dr("sendBy") = objWf.sendBy
            dr("sendTime") = objWf.sendTime
            dr("completeTime") = objWf.completeTime
            dr("description") = objWf.description
            dr("id") = objWf.Id
            dr("no") = objWf.no
            dr("rcId") = objWf.rcId
            dr("repref") = objWf.rtId
            objWf = Nothing
            dt.Rows.Add(dr)
        Next
        objWfs = Nothing
        dvDoing = New Data.DataView(dt)
        Try
            dg = dbGrid
            With dg
                iCol = 1
                ' Columns are addressed as offsets from iCol = 1, so positions 3 to 8 get
                ' localized text. Position 3 must be a ButtonColumn, or the CType cast throws and
                ' the Catch below runs.
                CType(.Columns(iCol + 2), System.Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00186")
                .Columns(iCol + 3).HeaderText = mRm.GetString("00048")
                .Columns(iCol + 4).HeaderText = mRm.GetString("00050")
                .Columns(iCol + 5).HeaderText = mRm.GetString("00051")
                .Columns(iCol + 6).HeaderText = mRm.GetString("00091")
                .Columns(iCol + 7).HeaderText = mRm.GetString("00092")
                DataStyleSet(Me.dbGrid)
                .DataSource = dvDoing
                .PageSize = iPageSize
                ' The handler is attached before DataBind so that varrayList is filled while the
                ' rows bind, ready for the width calculation below.
                AddHandler .ItemDataBound, AddressOf Me.grid_itemDataBound

                .DataBind()

                ' A flag of "1" uses a fixed 96% width. Otherwise the largest varrayList value is
                ' multiplied by (font size − 1) for the header font and for the item font, and the
                ' larger result is used. Example: a maximum of 12 with header size 10 and item
                ' size 9 gives 108 versus 96, so the width is 108 (a plain number parses as
                ' pixels).
                If thisstyle.setHWeight = "1" Then '宽度按照表格宽度显示
                    dg.Width = System.Web.UI.WebControls.Unit.Parse("96%")
                Else
                    iMaxWord = 0
                    For iRow = 0 To varrayList.Count - 1
                        If Val(varrayList(iRow)) > iMaxWord Then
                            iMaxWord = Val(varrayList(iRow))
                        End If
                    Next
                    iTitleWidth = iMaxWord * (Val(thisstyle.thbgFontSize) - 1)
                    iDataGridWidth = iMaxWord * (Val(thisstyle.HbgFontSize) - 1)
                    If iTitleWidth > iDataGridWidth Then     '取最合适的宽度
                        dg.Width = System.Web.UI.WebControls.Unit.Parse(iTitleWidth.ToString)
                    Else
                        dg.Width = System.Web.UI.WebControls.Unit.Parse(iDataGridWidth.ToString)
                    End If
                End If
                If .AllowSorting Then
                    setGridHeaderText(dbGrid, txtSortField.Value)
                End If
                dg.Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
            End With
            dg = Nothing
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
        End Try
        ' Runs after binding so it sets the final background of each row: even indexes get
        ' turnColor1 and odd indexes get turnColor2.
        If thisstyle.turnflag = "1" Then
            Dim i As Integer = dbGrid.Items.Count
            Dim j As Integer
            For j = 0 To i - 1
                If j Mod 2 = 0 Then
                    dbGrid.Items(j).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
                Else
                    dbGrid.Items(j).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
                End If
            Next

        End If
        ' Called last so the pager reflects the PageCount and index that may have been clamped
        ' above.
        ShowButton()
    End Sub

    Protected WithEvents dbGrid As System.Web.UI.WebControls.DataGrid

    ''' <summary>
    ''' "undo" reads the item id from the row's hidden lblWiId label and calls checkIn(sID, False).
    ''' It rebinds the grid only when that succeeds, then sends a localized client-side VBScript
    ''' message box. An empty id does nothing.
    ''' </summary>
    Private Sub dbGrid_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid.ItemCommand
        Dim dItem As System.Web.UI.WebControls.DataGridItem = e.Item()
        Dim sID As String
        Select Case e.CommandName
            Case "undo"
                Dim wf As ESSvr.workItem
                Dim script As String
                sID = CType(dItem.FindControl("lblWiId"), Label).Text
                If sID = "" Then Exit Sub
                wf = New ESSvr.workItem
                wf.connect(thisConn.Server, thisConn.DBName)
                If Not wf.checkIn(sID, False) Then
                    errWindow.errDebug(Me, wf.errNumber - vbObjectError, wf.ErrDescription, True)
                    wf = Nothing
                    Exit Sub
                End If
                wf = Nothing
                setDbGrid()
                script = "MsgBox space(5) & """ + mRm.GetString("00187") + """ & space(15), vbInformation+vbOKOnly,""" + mRm.GetString("00147") + """" + vbCr
                errWindow.innerScript(Me, script, "vbscript", "showMsgClientScript", True, 0)
        End Select
    End Sub

    ''' <summary>
    ''' Forwards each bound item to publicCls.gridItemDataBound, along with whether alternating
    ''' colours are on, the selection and hover colours, the grid's current SelectedIndex and
    ''' varrayList to fill.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        publicCls.gridItemDataBound(e, thisstyle.turnflag = "1", thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor, sender.SelectedIndex, varrayList)
    End Sub

    ''' <summary>
    ''' Copies the style settings onto the header and item styles, treating the value 1 as "on".
    ''' Item flags go through CDbl, so a non-numeric value throws. That error reaches the Catch in
    ''' setDbGrid, which is the only caller shown. When header underline is off, the header gets the
    ''' CSS class "delUnderline" rather than having Font.Underline cleared.
    ''' </summary>
    Public Sub DataStyleSet(ByVal g As DataGrid)
        Dim dg As DataGrid
        dg = g
        dg.SelectedItemStyle.BackColor = System.Drawing.Color.FromName(thisstyle.thselBgColor)
        dg.HeaderStyle.BackColor = System.Drawing.Color.FromName(thisstyle.thBgColor)
        dg.HeaderStyle.ForeColor = System.Drawing.Color.FromName(thisstyle.thbgFontColor)
        dg.HeaderStyle.Font.Name = thisstyle.thbgFontName
        If thisstyle.setBold = 1 Then
            dg.HeaderStyle.Font.Bold = True
        Else
            dg.HeaderStyle.Font.Bold = False
        End If
        If thisstyle.setItalic = 1 Then
            dg.HeaderStyle.Font.Italic = True
        Else
            dg.HeaderStyle.Font.Italic = False
        End If
        If thisstyle.setOverline = 1 Then
            dg.HeaderStyle.Font.Overline = True
        Else
            dg.HeaderStyle.Font.Overline = False
        End If
        If thisstyle.setUnderline = 1 Then
            dg.HeaderStyle.Font.Underline = True
        Else
            dg.HeaderStyle.CssClass = "delUnderline"
        End If
        If thisstyle.setStrikeout = 1 Then
            dg.HeaderStyle.Font.Strikeout = True
        Else
            dg.HeaderStyle.Font.Strikeout = False
        End If
        ' The height string is parsed with Unit.Parse, so a value like "25px" or "25" is expected;
        ' an empty or malformed value throws.
        dg.HeaderStyle.Height = System.Web.UI.WebControls.Unit.Parse(thisstyle.theight)
        If thisstyle.setClrj = 1 Then
            dg.HeaderStyle.HorizontalAlign = HorizontalAlign.Center
        Else
            dg.HeaderStyle.HorizontalAlign = HorizontalAlign.Left
        End If
        dg.ItemStyle.BackColor = System.Drawing.Color.FromName(thisstyle.HbgColor)
        dg.ItemStyle.ForeColor = System.Drawing.Color.FromName(thisstyle.HbgFontColor)
        dg.ItemStyle.Font.Name = thisstyle.HbgFontName
        If CDbl(thisstyle.setHBold) = 1 Then
            dg.ItemStyle.Font.Bold = True
        Else
            dg.ItemStyle.Font.Bold = False
        End If
        If CDbl(thisstyle.setHItalic) = 1 Then
            dg.ItemStyle.Font.Italic = True
        Else
            dg.ItemStyle.Font.Italic = False
        End If
        If CDbl(thisstyle.setHOverline) = 1 Then
            dg.ItemStyle.Font.Overline = True
        Else
            dg.ItemStyle.Font.Overline = False
        End If
        If CDbl(thisstyle.setHUnderline) = 1 Then
            dg.ItemStyle.Font.Underline = True
        Else
            dg.ItemStyle.Font.Underline = False
        End If
        If CDbl(thisstyle.setHStrikeout) = 1 Then
            dg.ItemStyle.Font.Strikeout = True
        Else
            dg.ItemStyle.Font.Strikeout = False
        End If
        If CDbl(thisstyle.setHClrj) = 1 Then
            dg.ItemStyle.HorizontalAlign = HorizontalAlign.Center
        Else
            dg.ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End If
        dg.ItemStyle.Height = System.Web.UI.WebControls.Unit.Parse(thisstyle.Htheight)
        dg = Nothing
    End Sub
    Protected WithEvents txtSortField As System.Web.UI.HtmlControls.HtmlInputHidden


    Protected WithEvents btnNext As System.Web.UI.WebControls.LinkButton

End Class
End Namespace
