' Lets a user edit a data grid's header and row styles, preview them on sample rows, and either
' save them or restore a stored default. Page_Init reads the shared ResourceManager from
' Application("RM") and the connection from Session("conn"). On the first request, Page_Load
' copies the style in Session("GridStyleStructure") into the controls through Data_itemload and
' opens the header tab. On every postback, Page_Load first reapplies the tab named in
' Session("tab") and rebuilds the preview with grid_itemData, and only then do the click handlers
' run. The ItemDataBound handler is the only code given varrayList, and grid_itemData reads its
' numbers afterwards to size a fixed-width grid.
Imports System.Resources
Imports System.Text
Imports System.Threading
Imports System.Web.UI.WebControls
Imports ESWeb.inc
Public Class styledesign
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set in Page_Init to the lowercased UI culture name, for example "zh-cn" for a Chinese UI
    ''' culture.
    ''' </summary>
    Public mName As String
    ''' <summary>
    ''' Every user-facing string on this page is fetched from this manager by a numeric key. It is
    ''' taken from Application("RM") in Page_Init, so it is shared by all requests.
    ''' </summary>
    Public mRm As ResourceManager
    ''' <summary>
    ''' Read from Session("conn") in Page_Init only when the resources exist. Its Server and DBName
    ''' are passed to DataGridStyle.connect by both the save and the restore handler.
    ''' </summary>
    Dim thisConn As inc.connInfo
    Dim mbLocal As Boolean = True
    Dim styleset As inc.styleInfo
    ''' <summary>
    ''' A new, empty list is created for each request. It is handed to publicCls.gridItemDataBound
    ''' for each bound item, and grid_itemData then takes its largest numeric entry to compute a
    ''' fixed grid width.
    ''' </summary>
    Dim varrayList As New ArrayList
    Dim v As Integer


#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()


    End Sub
    Protected WithEvents Button4 As System.Web.UI.WebControls.Button
    Protected WithEvents Button5 As System.Web.UI.WebControls.Button
    Protected WithEvents Button7 As System.Web.UI.WebControls.Button
    Protected WithEvents Textbox7 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_bgset As System.Web.UI.WebControls.TextBox
    Protected WithEvents btn_tbtitlestyle As System.Web.UI.WebControls.Button
    Protected WithEvents btn_tbclunstyle As System.Web.UI.WebControls.Button
    Protected WithEvents Button6 As System.Web.UI.WebControls.Button
    Protected WithEvents td_db As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents dbgrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents txt_titbgcolor As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_bgcolor As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_titfontcolor As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_fontcolor As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_colbgcolor As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_hbgcolor As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_colfontcolor As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_hfontcolor As System.Web.UI.WebControls.TextBox
    Protected WithEvents Textbox1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents btn_save As System.Web.UI.WebControls.Button
    Protected WithEvents btn_ll As System.Web.UI.WebControls.Button
    Protected WithEvents cbo_fontname As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cbo_fontsize As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cbo_hfontname As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txt_rowmax As System.Web.UI.WebControls.TextBox
    Protected WithEvents panelMain As System.Web.UI.WebControls.Panel
    Protected WithEvents rdo_boldYes As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_boldNo As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_ItalicYes As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_ItalicNo As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_OverlineYes As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_OverlineNo As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_UnderlineYes As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_UnderlineNo As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_StrikeoutYes As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_StrikeoutNo As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents txt_height As System.Web.UI.WebControls.TextBox
    Protected WithEvents rdo_Center As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_Left As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_Right As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_Justify As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_HBoldYes As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_HBoldNo As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_HItalicYes As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_HItalicNo As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_HOverlineYes As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_HOverlineNo As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_HUnderlineYes As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_HUnderlineNo As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_HStrikeoutYes As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_HStrikeoutNo As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents txt_Hheight As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tabs0 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Tabs1 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Tabs2 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents rdo_tbzh As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_tbgd As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_HCenter As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo_HLeft As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents btn_huifu As System.Web.UI.WebControls.Button
    Protected WithEvents pnl_turn As System.Web.UI.WebControls.Panel
    Protected WithEvents txt_jx1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_jxtb1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents pnl_turn3 As System.Web.UI.WebControls.Panel
    Protected WithEvents pnl_turn2 As System.Web.UI.WebControls.Panel
    Protected WithEvents txt_jx2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_jxtb2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents pnl_turn4 As System.Web.UI.WebControls.Panel
    Protected WithEvents pnl_sel As System.Web.UI.WebControls.Panel
    Protected WithEvents txt_sel1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents Textbox2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents pnl_sel3 As System.Web.UI.WebControls.Panel
    Protected WithEvents pnl_sel2 As System.Web.UI.WebControls.Panel
    Protected WithEvents txt_sel2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents Textbox3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents pnl_sel4 As System.Web.UI.WebControls.Panel
    Protected WithEvents rdo_yes As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents txt_txtwidth As System.Web.UI.WebControls.TextBox
    Protected WithEvents lb_width As System.Web.UI.WebControls.Label
    Protected WithEvents cbo_hfontsize As System.Web.UI.WebControls.DropDownList
    Protected WithEvents aa As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents tb_left As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents btn_title As System.Web.UI.WebControls.Button
    Protected WithEvents tbn_clumn As System.Web.UI.WebControls.Button
    Protected WithEvents btn_yuanshi As System.Web.UI.WebControls.Button
    Protected WithEvents TabTitle0 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents TabTitle1 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents TabTitle2 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents message As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents td_save As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents td_ll As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents td_huifu As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents rdo_no As System.Web.UI.HtmlControls.HtmlInputRadioButton

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs before Page_Load. When the resource manager is missing, it reports error "-32" with a
    ''' fixed English text, because no localized text is available, and returns without loading
    ''' thisConn.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求使用该调用。
        '请不要使用代码编辑器修改它。
        InitializeComponent()
        ' The cast yields Nothing when the application entry is absent, which leads to the error
        ' branch below.
        mRm = CType(Application("RM"), ResourceManager)
        mName = Thread.CurrentThread.CurrentUICulture.Name.ToLower
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        Else
            thisConn = CType(Session("conn"), inc.connInfo)
        End If

    End Sub

#End Region
    ''' <summary>
    ''' Reassigned from Session("GridStyleStructure") at the start of each Page_Load. Only
    ''' Data_itemload reads its fields, so the session entry matters only on the first request.
    ''' </summary>
    Dim thisstyle As inc.styleInfo
    ''' <summary>
    ''' Page_Load always runs before the button Click handlers in the same request. Because of that
    ''' order, the tab methods called here clear message.InnerHtml before a handler writes its
    ''' result into it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        thisstyle = Session("GridStyleStructure")
        ' First request: fill the form from the stored style and open the header tab, with the
        ' preview panel hidden until the preview button is pressed.
        If Not IsPostBack Then
            ' Binding expressions in the markup are evaluated only when resources exist, since
            ' they may read mRm.
            If Not (mRm Is Nothing) Then Page.DataBind()
            ' Without a session connection, neither saving nor restoring could work, so the page
            ' stops with the connection-not-found error.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Exit Sub
            End If
            DBTitle()
            panelMain.Visible = False
            ' Empties any controls left in the preview panel so that the first render starts from
            ' a blank panel.
            If panelMain.Controls.Count > 0 Then
                panelMain.Controls.Clear()

            End If
            ' Fills both font lists before copying stored values, because assigning SelectedValue
            ' needs the matching item to exist already.
            Call Data_itemload()
        Else
            ' Postback path: the same connection check is repeated, because the session can expire
            ' between requests.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Exit Sub
            Else
                ' Session("tab") remembers the active tab across requests. When a tab button is
                ' clicked, the previous tab is reapplied here first, and the click handler then
                ' switches tabs and updates the key for the next request.
                If Session("tab") = "tabs0" Then
                    DBTitle()
                ElseIf Session("tab") = "tabs1" Then
                    DBClumn()
                ElseIf Session("tab") = "tabs2" Then
                    DBYuanshi()
                End If
                ' Rebuilds the preview grid from the values posted in the form on every postback,
                ' so each style change is shown without a separate apply step. Whether it is
                ' visible depends on panelMain.
                Call grid_itemData()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds sample rows for the preview. The eight columns get localized header names. The loop
    ''' from 0 to 10 adds 11 identical rows, and the third column is typed as Date, so the text put
    ''' into it must convert to a date. The table is returned wrapped in a DataView, which satisfies
    ''' ICollection for DataGrid.DataSource.
    ''' </summary>
    Public Function CreateDataSource() As ICollection
        Dim dt As New DataTable()
        Dim dr As DataRow
        dt.Columns.Add(New DataColumn(mRm.GetString("00543"), GetType(String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("00544"), GetType(String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("00545"), GetType(Date)))
        dt.Columns.Add(New DataColumn(mRm.GetString("00546"), GetType(String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("00547"), GetType(String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("00548"), GetType(String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("00549"), GetType(String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("00550"), GetType(String)))

        Dim i As Int32
        For i = 0 To 10
            dr = dt.NewRow
            dr(0) = mRm.GetString("00553")
            dr(1) = "080409001"
            dr(2) = "2008-4-9"
            dr(3) = "Admin"
            dr(4) = mRm.GetString("00551")
            dr(5) = "KH001"
            dr(6) = mRm.GetString("00552")
            dr(7) = "-"
            dt.Rows.Add(dr)
        Next i
        Dim dv As DataView = New DataView(dt)
        Return dv
    End Function
    ''' <summary>
    ''' Not wired with Handles. grid_itemData attaches it just before DataBind, so it runs once for
    ''' each grid item during binding. It passes the alternation choice, the selected and hover
    ''' colors, the item background, the selected index and varrayList to the shared helper.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        publicCls.gridItemDataBound(e, rdo_yes.Checked, txt_sel1.Text, txt_sel2.Text, txt_colbgcolor.Text, dbgrid1.SelectedIndex, varrayList)
    End Sub
    ''' <summary>
    ''' Makes the preview panel visible and then rebuilds the grid a second time in this request,
    ''' after the rebuild already done in Page_Load.
    ''' </summary>
    Private Sub btn_ll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_ll.Click
        panelMain.Visible = True
        Call grid_itemData()
    End Sub
    ''' <summary>
    ''' Restore: saves a DataGridStyle with Id 2 and no style fields set here. DBYuanshi hid the
    ''' message cell on this tab, so each outcome here sets its display back to "". A failed
    ''' connection and a failed save show the same failure text.
    ''' </summary>
    Private Sub btn_huifu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_huifu.Click
        Dim dgstyle As New ESWCom.DataGridStyle
        dgstyle.Id = 2
        If dgstyle.connect(thisConn.Server, thisConn.DBName) Then
            If dgstyle.Save Then
                message.InnerHtml = mRm.GetString("00556")
                message.Style("display") = ""
            Else
                message.InnerHtml = mRm.GetString("00557")
                message.Style("display") = ""
                '显示失败
            End If
        Else
            message.InnerHtml = mRm.GetString("00557")
            message.Style("display") = ""
            '显示失败
        End If
    End Sub
    ''' <summary>
    ''' Applies the form values to dbgrid1 in a fixed order: header style, item style, selection or
    ''' alternation mode, page size, then binding. Width and per-row alternating colors come after
    ''' DataBind, because they need the bound items and the values the item handler collected.
    ''' </summary>
    Private Sub grid_itemData()
        Dim dbgrid As System.Web.UI.WebControls.DataGrid = dbgrid1


        ' A fresh sample source is built on every call, so the grid never depends on earlier
        ' binding.
        dbgrid.DataSource = CreateDataSource()
        dbgrid.CellPadding = 3
        dbgrid.CellSpacing = 0

#Region "标题样式设置"
        ' An empty field falls back to the same default that Data_itemload puts in the box on the
        ' first request. Otherwise the trimmed text is passed to Color.FromName unchanged.
        If txt_titbgcolor.Text = "" Then
            dbgrid.HeaderStyle.BackColor = Drawing.Color.FromName("#c9d7e4")
        Else
            dbgrid.HeaderStyle.BackColor = Drawing.Color.FromName(txt_titbgcolor.Text.Trim)
        End If
        If txt_titfontcolor.Text = "" Then
            dbgrid.HeaderStyle.ForeColor = Drawing.Color.FromName("#000000")
        Else
            dbgrid.HeaderStyle.ForeColor = Drawing.Color.FromName(txt_titfontcolor.Text.Trim)
        End If

        ' SelectedValue must match an item in the list, which holds for the font names added in
        ' Data_itemload.
        dbgrid.HeaderStyle.Font.Name = cbo_fontname.SelectedValue.Trim
        ' The trimmed dropdown value gets "px" appended before parsing, so a value of "12" becomes
        ' a 12-pixel font. FontUnit.Parse throws on text it cannot read.
        dbgrid.HeaderStyle.Font.Size = FontUnit.Parse(cbo_fontsize.SelectedValue.Trim & "px")
        ' Unit.Parse reads a bare number as pixels, so "24" gives a 24px header row. Text that is
        ' neither empty nor a valid unit throws.
        If txt_height.Text = "" Then
            dbgrid.HeaderStyle.Height = Unit.Parse("24")
        Else
            dbgrid.HeaderStyle.Height = Unit.Parse(txt_height.Text.Trim)
        End If

        ' Each radio pair is reduced to its Yes button: checked gives True, and anything else,
        ' including neither button checked, gives False.
        If rdo_boldYes.Checked = True Then
            dbgrid.HeaderStyle.Font.Bold = True
        Else
            dbgrid.HeaderStyle.Font.Bold = False
        End If
        If rdo_ItalicYes.Checked = True Then
            dbgrid.HeaderStyle.Font.Italic = True
        Else
            dbgrid.HeaderStyle.Font.Italic = False
        End If
        If rdo_OverlineYes.Checked = True Then
            dbgrid.HeaderStyle.Font.Overline = True
        Else
            dbgrid.HeaderStyle.Font.Overline = False
        End If
        If rdo_UnderlineYes.Checked = True Then
            dbgrid.HeaderStyle.Font.Underline = True
        Else
            dbgrid.HeaderStyle.Font.Underline = False
        End If
        If rdo_StrikeoutYes.Checked = True Then
            dbgrid.HeaderStyle.Font.Strikeout = True
        Else
            dbgrid.HeaderStyle.Font.Strikeout = False
        End If
        ' Only Center is tested, so any other checked alignment, Right or Justify included,
        ' results in Left.
        If rdo_Center.Checked = True Then
            dbgrid.HeaderStyle.HorizontalAlign = HorizontalAlign.Center
        Else
            dbgrid.HeaderStyle.HorizontalAlign = HorizontalAlign.Left
        End If
#End Region
        
#Region "数据项样式设置"

        ' Item-row defaults are white with black text, matching the defaults in Data_itemload.
        If txt_colbgcolor.Text = "" Then
            dbgrid.ItemStyle.BackColor = Drawing.Color.FromName("#ffffff")
        Else
            dbgrid.ItemStyle.BackColor = Drawing.Color.FromName(txt_colbgcolor.Text.Trim)
        End If
        If txt_colfontcolor.Text = "" Then
            dbgrid.ItemStyle.ForeColor = Drawing.Color.FromName("#000000")
        Else
            dbgrid.ItemStyle.ForeColor = Drawing.Color.FromName(txt_colfontcolor.Text.Trim)
        End If
        ' Same "px" rule as the header size, but it reads the item size list.
        dbgrid.ItemStyle.Font.Size = FontUnit.Parse(cbo_hfontsize.SelectedValue.Trim & "px")
        dbgrid.ItemStyle.Font.Name = cbo_hfontname.SelectedValue.Trim
        If txt_Hheight.Text = "" Then
            dbgrid.ItemStyle.Height = Unit.Parse("24")
        Else
            dbgrid.ItemStyle.Height = Unit.Parse(txt_Hheight.Text.Trim)
        End If

        If rdo_HBoldYes.Checked = True Then
            dbgrid.ItemStyle.Font.Bold = True
        Else
            dbgrid.ItemStyle.Font.Bold = False
        End If
        If rdo_HItalicYes.Checked = True Then
            dbgrid.ItemStyle.Font.Italic = True
        Else
            dbgrid.ItemStyle.Font.Italic = False
        End If
        If rdo_HOverlineYes.Checked = True Then
            dbgrid.ItemStyle.Font.Overline = True
        Else
            dbgrid.ItemStyle.Font.Overline = False
        End If
        If rdo_HUnderlineYes.Checked = True Then
            dbgrid.ItemStyle.Font.Underline = True
        Else
            dbgrid.ItemStyle.Font.Underline = False
        End If
        If rdo_HStrikeoutYes.Checked = True Then
            dbgrid.ItemStyle.Font.Strikeout = True
        Else
            dbgrid.ItemStyle.Font.Strikeout = False
        End If
        ' As with the header, only Center is tested and everything else becomes Left.
        If rdo_HCenter.Checked = True Then
            dbgrid.ItemStyle.HorizontalAlign = HorizontalAlign.Center
        Else
            dbgrid.ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End If


        ' Selection mode: the selection and hover color panels are shown and the alternation
        ' panels hidden. The lowercased txt_sel1 text becomes the selected row's back color.
        ' rdo_yes is cleared so the two modes cannot both be active.
        If rdo_no.Checked = True Then
            rdo_yes.Checked = False
            pnl_sel.Style("display") = ""
            pnl_sel2.Style("display") = ""
            pnl_sel3.Style("display") = ""
            pnl_sel4.Style("display") = ""
            pnl_turn.Style("display") = "none"
            pnl_turn2.Style("display") = "none"
            pnl_turn3.Style("display") = "none"
            pnl_turn4.Style("display") = "none"
            dbgrid.SelectedItemStyle.BackColor = Drawing.Color.FromName(txt_sel1.Text.Trim.ToLower)
        
        End If
#End Region
        ' An empty box gives 10 rows. Otherwise Val reads the leading number, so "15" gives 15,
        ' "20 rows" gives 20 and "abc" gives 0.
        If txt_rowmax.Text = "" Then
            dbgrid.PageSize = 10
        Else
            dbgrid.PageSize = Val(txt_rowmax.Text.Trim)
        End If
        ' The handler has to be attached before DataBind, because ItemDataBound fires only during
        ' binding. That is also the only moment varrayList can receive entries.
        AddHandler dbgrid.ItemDataBound, AddressOf grid_itemDataBound
        dbgrid.DataBind()
        ' rdo_tbzh stretches the grid to 100%. Otherwise the width in pixels is the largest number
        ' in varrayList times the font size minus one, taking the larger of the header and item
        ' results.
        If rdo_tbzh.Checked = True Then
            dbgrid.Width = Unit.Parse("100%")
        Else
            Dim maxbeishu As Integer = 0
            Dim c, d, a As Integer
            For c = 0 To varrayList.Count - 1
                If Val(varrayList(c)) > maxbeishu Then
                    maxbeishu = Val(varrayList(c))
                End If
            Next
            ' Worked example: with a largest list value of 20, a header size of "12" gives 20 × 11
            ' = 220 and an item size of "14" gives 20 × 13 = 260, so the width is 260. Val reads
            ' only the leading digits, so "12px" also gives 12. An empty list makes both results
            ' 0.
            d = maxbeishu * (Val(cbo_fontsize.SelectedValue) - 1)
            a = maxbeishu * (Val(cbo_hfontsize.SelectedValue) - 1)
            If d > a Then
                dbgrid.Width = Unit.Parse(d.ToString)
            Else
                dbgrid.Width = Unit.Parse(a.ToString)
            End If
        End If
        ' Clears only the local alias. The code below keeps working on dbgrid1 through the field.
        dbgrid = Nothing
        ' Alternation mode: after binding, each item's BackColor is set directly. Items at even
        ' positions (0, 2, 4…) get txt_jx1 and odd positions get txt_jx2, so with 11 items, six
        ' get the first color and five the second. The panel toggles mirror the selection-mode
        ' branch above.
        If rdo_yes.Checked = True Then
            rdo_no.Checked = False
            pnl_sel.Style("display") = "none"
            pnl_sel2.Style("display") = "none"
            pnl_sel3.Style("display") = "none"
            pnl_sel4.Style("display") = "none"
            pnl_turn.Style("display") = ""
            pnl_turn2.Style("display") = ""
            pnl_turn3.Style("display") = ""
            pnl_turn4.Style("display") = ""
            Dim j, k As Integer
            j = dbgrid1.Items.Count
            For k = 0 To j - 1
                If k Mod 2 = 0 Then
                    dbgrid1.Items(k).BackColor = Drawing.Color.FromName(txt_jx1.Text.Trim)
                Else
                    dbgrid1.Items(k).BackColor = Drawing.Color.FromName(txt_jx2.Text.Trim)
                End If
            Next

        End If
        ' Keeps one row selected for the preview. If no row is selected and rows exist, the first
        ' row is chosen, and an index past the last item is also reset to 0. The selection is set
        ' after binding, so it first shows on the next rebuild.
        If dbgrid1.SelectedIndex = -1 And dbgrid1.Items.Count > 0 Then
            dbgrid1.SelectedIndex = 0
        End If
        If dbgrid1.SelectedIndex > dbgrid1.Items.Count - 1 Then
            dbgrid1.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' Called once, on the first request. It adds up to 16 localized font names (keys 00560 to
    ''' 00575) to both font lists, skipping any key whose text is empty. It then copies each stored
    ''' style field into its control, substituting a default when the field is empty. It is declared
    ''' as a Function but returns nothing, and callers ignore the result.
    ''' </summary>
    Function Data_itemload()
        If mRm.GetString("00560") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00560"))
            cbo_hfontname.Items.Add(mRm.GetString("00560"))
        End If
        If mRm.GetString("00561") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00561"))
            cbo_hfontname.Items.Add(mRm.GetString("00561"))
        End If
        If mRm.GetString("00562") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00562"))
            cbo_hfontname.Items.Add(mRm.GetString("00562"))
        End If
        If mRm.GetString("00563") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00563"))
            cbo_hfontname.Items.Add(mRm.GetString("00563"))
        End If
        If mRm.GetString("00564") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00564"))
            cbo_hfontname.Items.Add(mRm.GetString("00564"))
        End If
        If mRm.GetString("00565") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00565"))
            cbo_hfontname.Items.Add(mRm.GetString("00565"))
        End If
        If mRm.GetString("00566") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00566"))
            cbo_hfontname.Items.Add(mRm.GetString("00566"))
        End If
        If mRm.GetString("00567") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00567"))
            cbo_hfontname.Items.Add(mRm.GetString("00567"))
        End If
        If mRm.GetString("00568") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00568"))
            cbo_hfontname.Items.Add(mRm.GetString("00568"))
        End If
        If mRm.GetString("00569") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00569"))
            cbo_hfontname.Items.Add(mRm.GetString("00569"))
        End If
        If mRm.GetString("00570") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00570"))
            cbo_hfontname.Items.Add(mRm.GetString("00570"))
        End If
        If mRm.GetString("00571") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00571"))
            cbo_hfontname.Items.Add(mRm.GetString("00571"))
        End If
        If mRm.GetString("00572") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00572"))
            cbo_hfontname.Items.Add(mRm.GetString("00572"))
        End If
        If mRm.GetString("00573") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00573"))
            cbo_hfontname.Items.Add(mRm.GetString("00573"))
        End If
        If mRm.GetString("00574") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00574"))
            cbo_hfontname.Items.Add(mRm.GetString("00574"))
        End If
        If mRm.GetString("00575") <> "" Then
            cbo_fontname.Items.Add(mRm.GetString("00575"))
            cbo_hfontname.Items.Add(mRm.GetString("00575"))
        End If

        ' The defaults here match the fallbacks in grid_itemData, so a blank box and the initial
        ' value give the same preview.
        If thisstyle.thBgColor = "" Then
            txt_titbgcolor.Text = "#c9d7e4"
        Else
            txt_titbgcolor.Text = thisstyle.thBgColor
        End If
        If thisstyle.thbgFontColor = "" Then
            txt_titfontcolor.Text = "#000000"
        Else
            txt_titfontcolor.Text = thisstyle.thbgFontColor

        End If
        ' A stored font name that is not one of the added entries cannot be selected, because
        ' ListControl rejects a SelectedValue it cannot find.
        If thisstyle.thbgFontName.Trim = "" Then
            cbo_fontname.SelectedValue = "Arial"
        Else
            cbo_fontname.SelectedValue = thisstyle.thbgFontName
        End If
        ' Here the default is "12px", while grid_itemData appends "px" to the selected value, so
        ' the values in the size list decide what text reaches FontUnit.Parse.
        If thisstyle.thbgFontSize.Trim = "" Then
            cbo_fontsize.SelectedValue = "12px"
        Else
            cbo_fontsize.SelectedValue = thisstyle.thbgFontSize
        End If
        ' A stored flag of 1 checks Yes, and any other value checks No. Both buttons in each pair
        ' are set explicitly, so exactly one of them ends up checked.
        If thisstyle.setBold = 1 Then
            rdo_boldYes.Checked = True
            rdo_boldNo.Checked = False
        Else
            rdo_boldNo.Checked = True
            rdo_boldYes.Checked = False
        End If
        If thisstyle.setItalic = 1 Then
            rdo_ItalicYes.Checked = True
            rdo_ItalicNo.Checked = False
        Else
            rdo_ItalicNo.Checked = True
            rdo_ItalicYes.Checked = False
        End If
        If thisstyle.setOverline = 1 Then
            rdo_OverlineYes.Checked = True
            rdo_OverlineNo.Checked = False
        Else
            rdo_OverlineNo.Checked = True
            rdo_OverlineYes.Checked = False
        End If
        If thisstyle.setUnderline = 1 Then
            rdo_UnderlineYes.Checked = True
            rdo_UnderlineNo.Checked = False
        Else
            rdo_UnderlineNo.Checked = True
            rdo_UnderlineYes.Checked = False
        End If
        If thisstyle.setStrikeout = 1 Then
            rdo_StrikeoutYes.Checked = True
            rdo_StrikeoutNo.Checked = False
        Else
            rdo_StrikeoutNo.Checked = True
            rdo_StrikeoutYes.Checked = False
        End If
        If thisstyle.theight = "" Then
            txt_height.Text = "24"
        Else
            txt_height.Text = thisstyle.theight
        End If

        ' The stored alignment flag chooses only between Center (1) and Left (anything else),
        ' which matches the two outcomes grid_itemData can produce.
        If thisstyle.setClrj = 1 Then
            rdo_Center.Checked = True
            rdo_Left.Checked = False
        Else
            rdo_Left.Checked = True
            rdo_Center.Checked = False
        End If
        If thisstyle.HbgColor = "" Then
            txt_colbgcolor.Text = "#ffffff"
        Else
            txt_colbgcolor.Text = thisstyle.HbgColor
        End If
        If thisstyle.HbgFontColor = "" Then
            txt_colfontcolor.Text = "#000000"
        Else
            txt_colfontcolor.Text = thisstyle.HbgFontColor
        End If
        If thisstyle.HbgFontName = "" Then
            cbo_hfontname.SelectedValue = "Arial"
        Else
            cbo_hfontname.SelectedValue = thisstyle.HbgFontName
        End If
        If thisstyle.HbgFontSize = "" Then
            cbo_hfontsize.SelectedValue = "12px"
        Else
            cbo_hfontsize.SelectedValue = thisstyle.HbgFontSize
        End If
        If thisstyle.setHBold = 1 Then
            rdo_HBoldYes.Checked = True
            rdo_HBoldNo.Checked = False
        Else
            rdo_HBoldNo.Checked = True
            rdo_HBoldYes.Checked = False
        End If
        If thisstyle.setHItalic = 1 Then
            rdo_HItalicYes.Checked = True
            rdo_HItalicNo.Checked = False
        Else
            rdo_HItalicNo.Checked = True
            rdo_HItalicYes.Checked = False
        End If
        If thisstyle.setHOverline = 1 Then
            rdo_HOverlineYes.Checked = True
            rdo_HOverlineNo.Checked = False
        Else
            rdo_HOverlineNo.Checked = True
            rdo_HOverlineYes.Checked = False
        End If
        If thisstyle.setHUnderline = 1 Then
            rdo_HUnderlineYes.Checked = True
            rdo_HUnderlineNo.Checked = False
        Else
            rdo_HUnderlineNo.Checked = True
            rdo_HUnderlineYes.Checked = False
        End If
        If thisstyle.setHStrikeout = 1 Then
            rdo_HStrikeoutYes.Checked = True
            rdo_HStrikeoutNo.Checked = False
        Else
            rdo_HStrikeoutNo.Checked = True
            rdo_HStrikeoutYes.Checked = False
        End If
        If thisstyle.setHClrj = 1 Then
            rdo_HCenter.Checked = True
            rdo_HLeft.Checked = False
        Else
            rdo_HLeft.Checked = True
            rdo_HCenter.Checked = False
        End If
        ' 1 selects the 100% width button. Any other value selects the computed fixed width.
        If thisstyle.setHWeight = 1 Then
            rdo_tbzh.Checked = True
            rdo_tbgd.Checked = False
        Else
            rdo_tbgd.Checked = True
            rdo_tbzh.Checked = False
        End If
        ' turnflag 1 opens alternation mode, and any other value opens selection mode. The panels
        ' are toggled exactly as grid_itemData toggles them, so the form matches the mode on the
        ' first render.
        If thisstyle.turnflag = 1 Then
            rdo_yes.Checked = True
            rdo_no.Checked = False
            pnl_sel.Style("display") = "none"
            pnl_sel2.Style("display") = "none"
            pnl_sel3.Style("display") = "none"
            pnl_sel4.Style("display") = "none"
            pnl_turn.Style("display") = ""
            pnl_turn2.Style("display") = ""
            pnl_turn3.Style("display") = ""
            pnl_turn4.Style("display") = ""
        Else
            rdo_no.Checked = True
            rdo_yes.Checked = False
            pnl_sel.Style("display") = ""
            pnl_sel2.Style("display") = ""
            pnl_sel3.Style("display") = ""
            pnl_sel4.Style("display") = ""
            pnl_turn.Style("display") = "none"
            pnl_turn2.Style("display") = "none"
            pnl_turn3.Style("display") = "none"
            pnl_turn4.Style("display") = "none"
        End If
        ' Default alternating colors, used only when the stored values are empty.
        If thisstyle.turnColor1 = "" Then
            txt_jx1.Text = "white"
        Else
            txt_jx1.Text = thisstyle.turnColor1
        End If
        If thisstyle.turnColor2 = "" Then
            txt_jx2.Text = "#E1E8EF"
        Else
            txt_jx2.Text = thisstyle.turnColor2
        End If

        If thisstyle.thselBgColor = "" Then
            txt_sel1.Text = "#fff5d7"
        Else
            txt_sel1.Text = thisstyle.thselBgColor
        End If
        If thisstyle.thoverColor = "" Then
            txt_sel2.Text = "#E1E8EF"
        Else
            txt_sel2.Text = thisstyle.thoverColor
        End If
        If thisstyle.Htheight = "" Then
            txt_Hheight.Text = "24"
        Else
            txt_Hheight.Text = thisstyle.Htheight
        End If
        ' On the first request an empty stored page size becomes "15". An empty box on a later
        ' postback gives 10 in grid_itemData.
        If thisstyle.pageSize = "" Then
            txt_rowmax.Text = "15"
        Else
            txt_rowmax.Text = thisstyle.pageSize
        End If

    End Function
    ''' <summary>
    ''' Page_Load has already reapplied the previous tab, so this call switches the view and records
    ''' "tabs0" for the next request. The two handlers below work the same way.
    ''' </summary>
    Private Sub btn_title_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_title.Click
        Call DBTitle()
    End Sub
    Private Sub tbn_clumn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbn_clumn.Click
        Call DBClumn()
    End Sub
    Private Sub btn_yuanshi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_yuanshi.Click
        Call DBYuanshi()
    End Sub
    ''' <summary>
    ''' Header tab: stores "tabs0", shows only Tabs0, shows the save and preview cells and the
    ''' message cell, and hides restore. It highlights both the tab button and its title cell, then
    ''' clears any old message.
    ''' </summary>
    Private Sub DBTitle()
        message.InnerHtml = ""
        Session("tab") = "tabs0"
        Tabs0.Style("display") = ""
        Tabs1.Style("display") = "none"
        Tabs2.Style("display") = "none"
        td_save.Style("display") = ""
        td_ll.Style("display") = ""
        message.Style("display") = ""
        td_huifu.Style("display") = "none"
        btn_title.CssClass = "titlemouseover"
        tbn_clumn.CssClass = "tabtitle"
        btn_yuanshi.CssClass = "tabtitle"
        TabTitle0.Attributes("class") = "titlemouseover"
        TabTitle1.Attributes("class") = "tabtitle"
        TabTitle2.Attributes("class") = "tabtitle"
    End Sub
    ''' <summary>
    ''' Row tab: the same layout as the header tab, but it stores "tabs1" and shows only Tabs1.
    ''' </summary>
    Private Sub DBClumn()
        message.InnerHtml = ""
        Session("tab") = "tabs1"
        Tabs0.Style("display") = "none"
        Tabs1.Style("display") = ""
        Tabs2.Style("display") = "none"
        td_save.Style("display") = ""
        td_ll.Style("display") = ""
        message.Style("display") = ""
        td_huifu.Style("display") = "none"
        btn_title.CssClass = "tabtitle"
        tbn_clumn.CssClass = "titlemouseover"
        btn_yuanshi.CssClass = "tabtitle"
        TabTitle0.Attributes("class") = "tabtitle"
        TabTitle1.Attributes("class") = "titlemouseover"
        TabTitle2.Attributes("class") = "tabtitle"
    End Sub
    ''' <summary>
    ''' Restore tab: stores "tabs2", shows only Tabs2, hides the save and preview cells and the
    ''' message cell, and shows only the restore cell. The restore handler makes the message visible
    ''' again when it reports a result.
    ''' </summary>
    Private Sub DBYuanshi()
        message.InnerHtml = ""
        Session("tab") = "tabs2"
        Tabs0.Style("display") = "none"
        Tabs1.Style("display") = "none"
        Tabs2.Style("display") = ""
        td_save.Style("display") = "none"
        td_ll.Style("display") = "none"
        message.Style("display") = "none"
        td_huifu.Style("display") = ""
        btn_title.CssClass = "tabtitle"
        tbn_clumn.CssClass = "tabtitle"
        btn_yuanshi.CssClass = "titlemouseover"
        TabTitle0.Attributes("class") = "tabtitle"
        TabTitle1.Attributes("class") = "tabtitle"
        TabTitle2.Attributes("class") = "titlemouseover"
    End Sub
    ''' <summary>
    ''' Copies every form value into a DataGridStyle with Id 1, connects using the session
    ''' connection, and saves it. Text values are only trimmed, with no validation. Radio pairs
    ''' become 1 when the Yes, Center, alternation or 100% button is checked, and 0 otherwise. The
    ''' message cell's display is left unchanged because it is already visible on the two tabs that
    ''' show the save cell.
    ''' </summary>
    Private Sub btn_save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_save.Click
        Dim dgstyle As New ESWCom.DataGridStyle
        dgstyle.Tbcolor = txt_titbgcolor.Text.Trim
        dgstyle.Tfcolor = txt_titfontcolor.Text.Trim
        dgstyle.Tfname = cbo_fontname.SelectedValue.Trim
        dgstyle.Tfsize = cbo_fontsize.SelectedValue.Trim
        dgstyle.TFheight = txt_height.Text.Trim
        If rdo_boldYes.Checked = True Then
            dgstyle.TFbold = 1
        Else
            dgstyle.TFbold = 0
        End If
        If rdo_ItalicYes.Checked = True Then
            dgstyle.TFitalic = 1
        Else
            dgstyle.TFitalic = 0
        End If
        If rdo_OverlineYes.Checked = True Then
            dgstyle.TFoverline = 1
        Else
            dgstyle.TFoverline = 0
        End If
        If rdo_UnderlineYes.Checked = True Then
            dgstyle.TFunderline = 1
        Else
            dgstyle.TFunderline = 0
        End If
        If rdo_StrikeoutYes.Checked = True Then
            dgstyle.TFstrikeout = 1
        Else
            dgstyle.TFstrikeout = 0
        End If
        If rdo_Center.Checked = True Then
            dgstyle.TFclrj = 1
        Else
            dgstyle.TFclrj = 0
        End If
        dgstyle.Cbcolor = txt_colbgcolor.Text.Trim
        dgstyle.Cfcolor = txt_colfontcolor.Text.Trim
        dgstyle.Cfname = cbo_hfontname.SelectedValue.Trim
        dgstyle.Cfsize = cbo_hfontsize.SelectedValue.Trim
        dgstyle.CFheight = txt_Hheight.Text.Trim
        ' The page size is stored as the raw trimmed text, while the preview reads only its
        ' leading number through Val.
        dgstyle.CFrownum = txt_rowmax.Text.Trim
        dgstyle.CFturnOne = txt_jx1.Text.Trim
        dgstyle.CFturnTwo = txt_jx2.Text.Trim
        dgstyle.CFselect = txt_sel1.Text.Trim
        dgstyle.CFover = txt_sel2.Text.Trim
        If rdo_HBoldYes.Checked = True Then
            dgstyle.CFbold = 1
        Else
            dgstyle.CFbold = 0
        End If
        If rdo_HItalicYes.Checked = True Then
            dgstyle.CFitalic = 1
        Else
            dgstyle.CFitalic = 0
        End If
        If rdo_HOverlineYes.Checked = True Then
            dgstyle.CFoverline = 1
        Else
            dgstyle.CFoverline = 0
        End If
        If rdo_HUnderlineYes.Checked = True Then
            dgstyle.CFunderline = 1
        Else
            dgstyle.CFunderline = 0
        End If
        If rdo_HStrikeoutYes.Checked = True Then
            dgstyle.CFstrikeout = 1
        Else
            dgstyle.CFstrikeout = 0
        End If
        If rdo_HCenter.Checked = True Then
            dgstyle.CFclrj = 1
        Else
            dgstyle.CFclrj = 0
        End If
        ' The mode flag follows rdo_yes, so 1 means alternating colors and 0 means selection and
        ' hover colors.
        If rdo_yes.Checked = True Then
            dgstyle.CFstyleFlag = 1
        Else
            dgstyle.CFstyleFlag = 0
        End If
        If rdo_tbzh.Checked = True Then
            dgstyle.CFwidthFlag = 1
        Else
            dgstyle.CFwidthFlag = 0
        End If

        dgstyle.Id = 1
        ' A failed connection and a failed save both produce the same failure message, so the user
        ' cannot tell which step failed.
        If dgstyle.connect(thisConn.Server, thisConn.DBName) Then
            If dgstyle.Save Then
                message.InnerHtml = mRm.GetString("00554")
            Else
                message.InnerHtml = mRm.GetString("00555")
            End If
        Else
            message.InnerHtml = mRm.GetString("00555")
        End If

    End Sub
 
End Class
