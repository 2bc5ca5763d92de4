Imports ESWeb.inc
Imports WF.Common
Imports WF.RPT
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xml = System.Xml
Imports ESCal

Namespace Appfunc
	Partial Public Class view
		Inherits System.Web.UI.Page

		''' <summary>
		''' Resource manager taken from Application("RM") in Page_Init; Page_Load uses it for the
		''' missing-connection message and only data-binds the page when it is present.
		''' </summary>
		Public mRm As Resources.ResourceManager
		''' <summary>
		''' Filled from the "name" query parameter, and only on the first request, so on a postback
		''' it keeps its empty default.
		''' </summary>
		Public msRptName As String = ""
		''' <summary>
		''' Ends up True only when the HeaderStyleWrap setting is numeric and equal to 0; any other
		''' value leaves it False.
		''' </summary>
		Private mbStyleWrap As Boolean = False
		''' <summary>
		''' Together with iOrdBy, this is rebuilt by publicCls.getOrderInfo from
		''' ViewState("sortdbGrid1") on every setdbgrid call and then handed to getData.
		''' </summary>
		Private sOrdByFld As String = ""
		Private iOrdBy As Long = 0
		''' <summary>
		''' Defaults to 50 and is replaced by the dataMaxLen app setting only when that setting is
		''' numeric.
		''' </summary>
		Private mIMaxLen As Integer = 50
		Private miFixCol As Integer = 0
		Private aepUrl As String
		''' <summary>
		''' Supplies the server, database name and user for every data fetch; it stays Nothing when
		''' the session has no "conn" entry.
		''' </summary>
		Dim thisConn As connInfo
		''' <summary>
		''' Filled while rows are bound through grid_itemDataBound; showGrid then reads its largest
		''' numeric entry to size the table.
		''' </summary>
		Dim varrayList As ArrayList = New ArrayList()	'用来存储每列的最大长度
		''' <summary>
		''' Reloaded from Session("GridStyleStructure") on each request; it supplies the page size,
		''' colours, fonts and width flags.
		''' </summary>
		Private thisstyle As inc.styleInfo

		'!教务系统
#Region " Web 窗体设计器生成的代码 "

		'该调用是 Web 窗体设计器所必需的。
		<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

		End Sub

		'注意: 以下占位符声明是 Web 窗体设计器所必需的。
		'不要删除或移动它。
		Private designerPlaceholderDeclaration As System.Object

		''' <summary>
		''' Runs before Page_Load; if the resource manager is missing it reports the error and
		''' returns before thisConn is set.
		''' </summary>
		Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
			'CODEGEN: Web 窗体设计器要求此调用。
			'不要使用代码编辑器修改它。
			InitializeComponent()

			mRm = Application("RM")
			If mRm Is Nothing Then
				errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.")
				Exit Sub
			End If

			thisConn = CType(Session("conn"), connInfo)

		End Sub

#End Region

		''' <summary>
		''' Shows the pager state kept in ViewState; on the first page the First/Previous buttons
		''' are swapped for labels, and on the last page Next/Last are swapped too; with one page
		''' both pairs show as labels.
		''' </summary>
		Public Sub ShowButton()
			btnGo.Visible = True
			' CurrentPageIndex is zero-based, so index 0 is shown as page 1.
			lblCurPage.Text = ViewState("CurrentPageIndex") + 1
			lblPageNum.Text = ViewState("PageCount")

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

			' Both sides are label text set from numbers, so equal page numbers compare equal as
			' strings.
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

		''' <summary>
		''' Toggles the sort for the clicked column: a stored "name asc" with "name" clicked again
		''' becomes "name desc", clicking another column gives "other asc", and an empty stored
		''' value gives asc.
		''' </summary>
		Sub dataGridSort(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs)
			Dim strsort As String = ViewState("sort" & sender.id)

			Dim strClieckField As String
			Dim upOrden As String
			If Not (strsort.ToLower.IndexOf(" desc") = -1 And strsort.ToLower.IndexOf(" asc") = -1) Then
				' The column is taken as the text before the first space, so this only matches
				' sort expressions with no spaces.
				strClieckField = strsort.Substring(0, strsort.IndexOf(" "))
				If strClieckField = e.SortExpression Then
					If strsort.ToLower.IndexOf(" asc") = -1 Then
						upOrden = " asc"
					Else
						upOrden = " desc"
					End If
				Else
					upOrden = " asc"
				End If
			Else
				upOrden = " asc"
			End If

			' Keyed by the sending grid's id, so for dbGrid1 this is "sortdbGrid1", the key
			' setdbgrid reads.
			ViewState("sort" & sender.id) = e.SortExpression & upOrden

			setdbgrid(Session("viewId"))
		End Sub

		''' <summary>
		''' Clamps the typed page number: with 5 pages, "9" becomes 5 (index 4), while "abc" or "0"
		''' becomes 1 (index 0).
		''' </summary>
		Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGo.Click
			If Not IsNumeric(txtCurPage.Text) Then
				txtCurPage.Text = 1
			End If
			If txtCurPage.Text > ViewState("PageCount") Then
				txtCurPage.Text = ViewState("PageCount")
			ElseIf CDbl(txtCurPage.Text) < 1 Then
				txtCurPage.Text = 1
			End If
			ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1
			setdbgrid(Session("viewId"))
		End Sub

		''' <summary>
		''' Moves from the page number shown in the label; ShowButton hides Previous on page 1 and
		''' Next on the last page, and showGrid also pulls an index past the last page back in.
		''' </summary>
		Sub PageChange(ByVal sender As Object, ByVal e As CommandEventArgs)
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
			ViewState("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1
			setdbgrid(Session("viewId"))
		End Sub

		''' <summary>
		''' The config settings and style are read on every request; the query-string state is set
		''' up only on the first request, and postbacks then rebind through the pager and sort
		''' handlers.
		''' </summary>
		Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
			aepUrl = "../Appfunc/view.aspx"
			If Not System.Configuration.ConfigurationSettings.AppSettings("dataMaxLen") Is Nothing Then
				If IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("dataMaxLen")) Then
					mIMaxLen = System.Configuration.ConfigurationSettings.AppSettings("dataMaxLen")
				End If
			End If
			If Not System.Configuration.ConfigurationSettings.AppSettings("HeaderStyleWrap") Is Nothing Then
				If IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("HeaderStyleWrap")) Then
					mbStyleWrap = (System.Configuration.ConfigurationSettings.AppSettings("HeaderStyleWrap") = 0)
				End If
			End If
			thisstyle = CType(Session("GridStyleStructure"), inc.styleInfo)
			If Not Page.IsPostBack Then
				If Not Request.QueryString("name") Is Nothing Then
					msRptName = Request.QueryString("name")
				End If

				If Not mRm Is Nothing Then
					Page.DataBind()
				End If
				If Session("conn") Is Nothing Then
					errWindow.errDebug(Me, 44, mRm.GetString("00272"))
					Me.DataBind()
					Exit Sub
				End If
				' "1" means the stored Session("DataCond") is used as the where clause; any other
				' value clears it.
				ViewState("ifHasCond") = Request.QueryString("ifHasCond")
				ViewState("sortdbGrid1") = ""

				If ViewState("ifHasCond") <> "1" Then
					Session("DataCond") = ""
				End If

				' The raw query string is kept so btnGotoCond can rebuild the URL for the
				' condition page.
				ViewState("para") = Request.ServerVariables("QUERY_STRING")
				If Not Request.QueryString("repref") Is Nothing Then
					' The view to show comes from "repref", falling back to 0.
					Session("viewId") = Request.QueryString("repref")
				Else
					Session("viewId") = 0
				End If

				setdbgrid(Session("viewId"))	'添加数据
			Else
				If Session("conn") Is Nothing Then
					errWindow.errDebug(Me, 44, mRm.GetString("00272"))
					Me.DataBind()
				Else
				End If
			End If

		End Sub

		''' <summary>
		''' Fetches one page of view data and either binds it through showGrid or resets the pager
		''' to an empty single page.
		''' </summary>
		Sub setdbgrid(ByVal viewId As Integer)
			Dim i As Integer
			Dim lcount As Long
			Dim objView As ESData.View
			Dim rs As New ADODB.Recordset
			Dim fieldList As String = ""
			publicCls.getOrderInfo(ViewState("sortdbGrid1"), sOrdByFld, iOrdBy)
			Dim hiddenCols As String = ""
			lcount = 0
			Dim sqlWhere As String = ""
			' The where clause is used only when the page was opened with a condition.
			If ViewState("ifHasCond") = 1 Then
				sqlWhere = Session("DataCond")
			End If

			Dim mIPageSize As Integer = thisstyle.pageSize
			objView = New ESData.View
			objView.Connect(thisConn.Server, thisConn.DBName)

			' The page number passed is one-based; on the first request CurrentPageIndex is unset,
			' which counts as 0 here, so page 1 is asked for; lcount starts at 0 and is then
			' passed to showGrid as the record total.
			rs = objView.getData(viewId, _
				mIPageSize, _
				ViewState("CurrentPageIndex") + 1, _
				lcount, _
				sOrdByFld, _
				iOrdBy, _
				Nothing, _
				Nothing, _
				thisConn.User, _
				sqlWhere, _
				"", _
				0, Nothing, "", "", 0, "", False)

			If objView.errNumber <> 0 Then
				' vbObjectError is subtracted so the reported code is the component's own error
				' number.
				errWindow.errDebug(Me, _
					objView.errNumber - vbObjectError, _
					objView.errDescription)
			Else
				' A missing, closed or empty recordset takes the reset path below.
				If (rs Is Nothing) OrElse (rs.State = ADODB.ObjectStateEnum.adStateClosed) OrElse _
					(rs.EOF = True) OrElse (rs.BOF = True) Then
				Else
					showGrid(dbGrid1, rs, hiddenCols, lcount)
					objView = Nothing
					If (rs.State = ADODB.ObjectStateEnum.adStateOpen) Then
						rs.Close()
					End If
					rs = Nothing
					' Exits early so the reset steps below do not undo the grid just bound.
					Exit Sub
				End If
			End If
			objView = Nothing
			If (Not rs Is Nothing) AndAlso (rs.State = ADODB.ObjectStateEnum.adStateOpen) Then
				rs.Close()
			End If
			rs = Nothing
			' Reset path: the grid is hidden and the pager shows zero records on one page.
			dbGrid1.Visible = False
			lblRecordNum.Text = 0
			ViewState("PageCount") = 1
			ViewState("CurrentPageIndex") = 0
			ShowButton()
			If ViewState("ifHasCond") <> 1 Then
				btnGotoCond.Visible = False
			End If
		End Sub

#Region "Other Functions"

		''' <summary>
		''' Copies the recordset into a DataTable, turning the four ADO date/time types into
		''' DateTime columns and leaving all others untyped, then binds it with styling and works
		''' out the page count.
		''' </summary>
		Private Sub showGrid(ByVal g As WebControls.DataGrid, ByRef rs As ADODB.Recordset, ByVal hiddenCols As String, ByVal lRecordNum As Long)
			Dim i, j As Integer
			Dim name As String

			If rs.EOF Then Exit Sub
			Try
				Dim dt As DataTable
				dt = New DataTable()
				For i = 0 To rs.Fields.Count - 1
					name = rs.Fields.Item(i).Name
					dt.Columns.Add(name)
					dt.Columns.Item(dt.Columns.Count - 1).AllowDBNull = True
					If rs.Fields.Item(i).Type = ADODB.DataTypeEnum.adDate Or rs.Fields.Item(i).Type = ADODB.DataTypeEnum.adDBDate Or rs.Fields.Item(i).Type = ADODB.DataTypeEnum.adDBTime Or rs.Fields.Item(i).Type = ADODB.DataTypeEnum.adDBTimeStamp Then
						dt.Columns.Item(dt.Columns.Count - 1).DataType = Type.GetType("System.DateTime")
					End If

				Next
				Dim mIPageSize As Integer
				mIPageSize = thisstyle.pageSize
				lblRecordNum.Text = lRecordNum
				' For example, 45 records with a page size of 20 give 3 pages, and 0 records still
				' give 1.
				ViewState("PageCount") = System.Math.Max(1, System.Math.Ceiling(CDbl(lblRecordNum.Text) / mIPageSize))
				' Keeps the current index inside the new page range after the record count
				' changes.
				If ViewState("CurrentPageIndex") + 1 > ViewState("PageCount") Then
					ViewState("CurrentPageIndex") = ViewState("PageCount") - 1
				End If

				Dim row As DataRow
				i = 0
				' Copies every row left in the recordset and advances with MoveNext.
				Do While Not (rs.EOF Or rs.BOF)
					row = dt.NewRow
					For j = 0 To rs.Fields.Count - 1
						row(j) = rs.Fields.Item(j).Value
					Next
					dt.Rows.Add(row)
					rs.MoveNext()
					i = i + 1
				Loop
				Dim source As New DataView(dt)
				With g
					'!教务系统
					DataStyleSet(g)
					.DataSource = source
					.PageSize = mIPageSize
					' The handler must be attached before DataBind, because the width calculation
					' below reads the varrayList it fills.
					AddHandler g.ItemDataBound, AddressOf grid_itemDataBound
					.DataBind()
					' "1" gives a fixed 96% width; otherwise the width is the longest varrayList
					' entry times (font size − 1), and the larger of header and item wins, e.g. 30
					' with sizes 12 and 10 gives 330.
					If thisstyle.setHWeight = "1" Then
						.Width = WebControls.Unit.Parse("96%")
					Else
						Dim tableWidth, thcellWidth, hcellWidth As Integer
						tableWidth = 0
						For i = 0 To varrayList.Count - 1
							If Val(varrayList(i)) > tableWidth Then
								tableWidth = Val(varrayList(i))
							End If
						Next
						thcellWidth = tableWidth * (Val(thisstyle.thbgFontSize) - 1)
						hcellWidth = tableWidth * (Val(thisstyle.HbgFontSize) - 1)
						If thcellWidth > hcellWidth Then
							.Width = WebControls.Unit.Parse(thcellWidth.ToString)
						Else
							.Width = WebControls.Unit.Parse(hcellWidth.ToString)
						End If
					End If
					If .AllowSorting Then
						publicCls.setGridHeaderText(g, ViewState("sortdbGrid1"))
					End If
					.Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;") '!教务系统
				End With
			Catch e As Xml.XmlException
				' Both failure branches reset the pager and return, so the row colouring below is
				' skipped.
				errWindow.errDebug(Me, e.LineNumber(), e.Message)
				lblRecordNum.Text = 0
				ViewState("PageCount") = 1
				ViewState("CurrentPageIndex") = 0
				ShowButton()
				Return
			Catch e As Exception
				errWindow.errDebug(Me, -3001, e.Message)
				lblRecordNum.Text = 0
				ViewState("PageCount") = 1
				ViewState("CurrentPageIndex") = 0
				ShowButton()
				Return
			End Try
			'!教务系统
			If thisstyle.turnflag = "1" Then
				' Runs only after a successful bind: even rows get turnColor1 and odd rows get
				' turnColor2.
				Dim rowcount As Integer = g.Items.Count
				For i = 0 To rowcount - 1
					If i Mod 2 = 0 Then
						g.Items(i).BackColor = Drawing.Color.FromName(thisstyle.turnColor1)
					Else
						g.Items(i).BackColor = Drawing.Color.FromName(thisstyle.turnColor2)
					End If
				Next
			End If
			ShowButton()

		End Sub
		''' <summary>
		''' Removes the ifHasCond parameter, but only where it is followed by "&amp;", before
		''' sending the saved query string on to the condition page.
		''' </summary>
		Private Sub btnGotoCond_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGotoCond.Click
			Dim strURL As String = ViewState("para")

			strURL = strURL.Replace("ifHasCond=0&", "")
			strURL = strURL.Replace("ifHasCond=1&", "")
			Response.Redirect("viewCond.aspx?" + strURL)
		End Sub

		'!教务系统

		Sub DataStyleSet(ByVal g As WebControls.DataGrid)
			' The header flags are compared with 1 as they are, while the item flags below are
			' first converted with CDbl; any value other than 1 turns the font effect off.
			With g
				.SelectedItemStyle.BackColor = Drawing.Color.FromName(thisstyle.thselBgColor)
				Dim style As TableItemStyle = .HeaderStyle
				style.BackColor = Drawing.Color.FromName(thisstyle.thBgColor)
				style.ForeColor = Drawing.Color.FromName(thisstyle.thbgFontColor)
				style.Font.Name = thisstyle.thbgFontName
				If thisstyle.setBold = 1 Then
					style.Font.Bold = True
				Else
					style.Font.Bold = False
				End If
				If thisstyle.setItalic = 1 Then
					style.Font.Italic = True
				Else
					style.Font.Italic = False
				End If
				If thisstyle.setOverline = 1 Then
					style.Font.Overline = True
				Else
					style.Font.Overline = False
				End If
				If thisstyle.setUnderline = 1 Then
					style.Font.Underline = True
				Else
					style.Font.Underline = False
				End If
				If thisstyle.setStrikeout = 1 Then
					style.Font.Strikeout = True
				Else
					style.Font.Strikeout = False
				End If
				' The heights are parsed as Unit strings, so the style values must be valid unit
				' text.
				style.Height = WebControls.Unit.Parse(thisstyle.theight)
				If thisstyle.setClrj = 1 Then
					.HeaderStyle.HorizontalAlign = HorizontalAlign.Center
				Else
					.HeaderStyle.HorizontalAlign = HorizontalAlign.Left
				End If
				Dim itemstyle As TableItemStyle = .ItemStyle
				itemstyle.BackColor = Drawing.Color.FromName(thisstyle.HbgColor)
				itemstyle.ForeColor = Drawing.Color.FromName(thisstyle.HbgFontColor)
				itemstyle.Font.Name = thisstyle.HbgFontName
				If CDbl(thisstyle.setHBold) = 1 Then
					itemstyle.Font.Bold = True
				Else
					itemstyle.Font.Bold = False
				End If
				If CDbl(thisstyle.setHItalic) = 1 Then
					itemstyle.Font.Italic = True
				Else
					itemstyle.Font.Italic = False
				End If
				If CDbl(thisstyle.setHOverline) = 1 Then
					itemstyle.Font.Overline = True
				Else
					itemstyle.Font.Overline = False
				End If
				If CDbl(thisstyle.setHUnderline) = 1 Then
					itemstyle.Font.Underline = True
				Else
					itemstyle.Font.Underline = False
				End If
				If CDbl(thisstyle.setHStrikeout) = 1 Then
					itemstyle.Font.Strikeout = True
				Else
					itemstyle.Font.Strikeout = False
				End If
				If CDbl(thisstyle.setHClrj) = 1 Then
					.ItemStyle.HorizontalAlign = HorizontalAlign.Center
				Else
					.ItemStyle.HorizontalAlign = HorizontalAlign.Left
				End If
				itemstyle.Height = WebControls.Unit.Parse(thisstyle.Htheight)

			End With

		End Sub
		''' <summary>
		''' Hands each bound item to the shared helper with the alternate-row flag, the highlight
		''' colours, the selected index and varrayList.
		''' </summary>
		Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
			publicCls.gridItemDataBound(e, thisstyle.turnflag = "1", thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor, sender.SelectedIndex, varrayList)
		End Sub
#End Region

	End Class
End Namespace
