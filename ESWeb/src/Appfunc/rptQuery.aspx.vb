Imports System.xml
Imports Xml = System.Xml
Imports System.Web.UI.WebControls
Imports System.Resources

Namespace Appfunc
Partial Public Class rptQuery
    Inherits System.Web.UI.Page

	''' <summary>
	''' Localized string source, taken from application state at Init. Every header, caption and
	''' message on this page is looked up from it by numeric key, and several handlers check it for
	''' Nothing before using it.
	''' </summary>
	Public mRm As Resources.ResourceManager
#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Holds the current sort as the field followed by " asc" or " desc". As a hidden input it
    ''' survives postbacks, and both dataGridSort and setDbGrid read it.
    ''' </summary>
    Protected WithEvents txtSortField As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblRecordNum As System.Web.UI.WebControls.Label
    Protected WithEvents btnGotoCond As System.Web.UI.WebControls.LinkButton

    ''' <summary>
    ''' Runs before Load, so mRm and thisConn are set before Page_Load and before any event handler.
    ''' When the resource manager is missing, an error is reported and the connection is not read,
    ''' which leaves thisConn as Nothing.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '将用户代码放在此处以初始化页面
        InitializeComponent()
        mRm = Application("RM")
        If (mRm Is Nothing) Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
		Else
			' The session's connection info supplies the server, database and user for every
			' service call below.
			thisConn = Session("conn")
        End If
	End Sub

#End Region
	''' <summary>
	''' Filled by publicCls.getOrderInfo from the sort text, then passed to GetCases as the ordering
	''' field and direction.
	''' </summary>
	Private sOrdByFld As String = ""
	Private iOrdBy As Long = 0
	''' <summary>
	''' Taken from the noCopy app setting; a value of 1 makes dbGrid_ItemDataBound open case links
	''' in a separate window.
	''' </summary>
	Private miNoCopy As Integer = 0
	''' <summary>
	''' True only when the HeaderStyleWrap setting is numeric and equals 0.
	''' </summary>
	Private mbStyleWrap As Boolean = False
	Private thisConn As inc.connInfo
	Protected WithEvents dbGrid As System.Web.UI.WebControls.DataGrid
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
	''' <summary>
	''' Syncs the pager with ViewState. It shows the one-based current page and the page count, and
	''' swaps each First/Previous/Next/Last link for its plain label when that link would lead
	''' nowhere. For example, on page 1 of 1 all four links are hidden and all four labels are
	''' shown.
	''' </summary>
	Sub ShowButton()
		btnGo.Visible = True
		lblCurPage.Text = ViewState("CurrentPageIndex") + 1
		lblPageNum.Text = ViewState("PageCount")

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

		' The comparison is done on text. On the last page both labels hold the same number, so
		' Next and Last are replaced by their labels.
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
	''' Toggles the sort. Clicking the column that is already sorted ascending switches it to
	''' descending. Any other click (a new column, a descending column, or no stored direction)
	''' sorts ascending. Example: "name asc" clicked on name gives "name desc", and clicking date
	''' next gives "date asc".
	''' </summary>
	Sub dataGridSort(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs) Handles dbGrid.SortCommand
		Dim sField As String
		Dim sOrd As String

		If (txtSortField.Value.ToLower.IndexOf(" desc") = -1) And (txtSortField.Value.ToLower.IndexOf(" asc") = -1) Then
			sOrd = " asc"
		Else
			Dim sNow As String
			' The stored field is the text up to the first space, and it is matched against the
			' clicked column's SortExpression.
			sNow = txtSortField.Value.Substring(0, txtSortField.Value.IndexOf(" "))
			If sNow = e.SortExpression Then
				If txtSortField.Value.ToLower.IndexOf(" asc") = -1 Then
					sOrd = " asc"
				Else
					sOrd = " desc"
				End If
			Else
				sOrd = " asc"
			End If
		End If

		' Saved with its direction suffix so the next click can toggle it; setDbGrid reads it
		' through getOrderInfo.
		txtSortField.Value = e.SortExpression & sOrd
		' Called without XML so the data is fetched again in the new order, because ordering is
		' applied by GetCases rather than in memory.
		Call setDbGrid()
	End Sub

	''' <summary>
	''' Clamps the typed page number to 1..PageCount before turning it into a zero-based index, and
	''' non-numeric text becomes page 1. With 4 pages, typing 9 shows page 4 and typing 0 shows page
	''' 1.
	''' </summary>
	Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
		If Not IsNumeric(txtCurPage.Text) Then
			txtCurPage.Text = 1
		End If

		If (txtCurPage.Text > ViewState("PageCount")) Then
			txtCurPage.Text = ViewState("PageCount")
		ElseIf CDbl(txtCurPage.Text) < 1 Then
			txtCurPage.Text = 1
		End If

		ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1

		' Paging reuses the XML cached in Session("Cases") by the last fetch, so no service call
		' is made; setDbGrid only slices out the chosen page.
		Call setDbGrid(Session("Cases"))

	End Sub

	''' <summary>
	''' Handles the pager link buttons by their CommandArgument, stepping from the number shown in
	''' lblCurPage. Nothing is clamped here; ShowButton hides First/Previous on page 1 and Next/Last
	''' on the last page.
	''' </summary>
	Sub PageChange(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
		Select Case e.CommandArgument
			Case "first"
				lblCurPage.Text = 1
			Case "pre"
				lblCurPage.Text = CDbl(lblCurPage.Text) - 1
			Case "next"
				lblCurPage.Text = CDbl(lblCurPage.Text) + 1
			Case "last"
				lblCurPage.Text = ViewState("PageCount")
		End Select

		' lblCurPage is one-based while CurrentPageIndex is zero-based, hence the minus one.
		ViewState("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1

		Call setDbGrid(Session("Cases"))
	End Sub

	''' <summary>
	''' Reads the config options on every request and stops with an error when the session has no
	''' connection. Only the first GET binds the page, resets paging and loads the list. Postbacks
	''' exit early so the event handlers drive setDbGrid using the state kept in ViewState.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		If Not System.Configuration.ConfigurationSettings.AppSettings("noCopy") Is Nothing Then
			miNoCopy = System.Configuration.ConfigurationSettings.AppSettings("noCopy")
		End If

		If Not System.Configuration.ConfigurationSettings.AppSettings("HeaderStyleWrap") Is Nothing Then
			If IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("HeaderStyleWrap")) Then
				mbStyleWrap = (CDbl(System.Configuration.ConfigurationSettings.AppSettings("HeaderStyleWrap")) = 0)
			End If
		End If

		If Session("conn") Is Nothing Then
			' Both the message and the binding depend on mRm, which is Nothing if Init found no
			' resources.
			If Not mRm Is Nothing Then errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
			If Not mRm Is Nothing Then Me.Page.DataBind()
			Exit Sub
		End If

		If IsPostBack Then Exit Sub
		If Not mRm Is Nothing Then Me.Page.DataBind()

		ViewState("CurrentPageIndex") = 0
		' A value of "1" makes setDbGrid pass Session("RptCond") as the filter; any other value
		' clears that condition.
		ViewState("ifHasCond") = Request.QueryString("ifHasCond")
		Call setDbGrid()
	End Sub

	''' <summary>
	''' Builds the visible page of the case list. With no argument it fetches all cases through
	''' ESMgr.GetCases in the stored sort order and caches them in Session("Cases"); otherwise it
	''' reuses the given XML. It copies only the current page's nodes into a DataTable, binds the
	''' grid and sets localized headers. Finally it strips the update or delete controls from each
	''' row the user may not change.
	''' </summary>
	Sub setDbGrid(Optional ByVal strXML As String = "")

		' A session flag of "W" leaves the grid untouched.
		If Session("flag") = "W" Then Exit Sub

		If strXML = "" Then
			Dim Mgr As New ESSvr.ESMgr
			If Not Mgr.connect(thisConn.Server, thisConn.DBName, "") Then
				errWindow.errDebug(Me, CStr(Mgr.errNumber - vbObjectError), Mgr.ErrDescription, True)
				Mgr = Nothing
				Exit Sub
			End If

			Call publicCls.getOrderInfo(txtSortField.Value, sOrdByFld, iOrdBy)

			If ViewState("ifHasCond") = "1" Then
				strXML = Mgr.GetCases(thisConn.UserId, Session("repref"), Session("RptCond"), sOrdByFld, iOrdBy)
			Else
				Session("RptCond") = ""
				strXML = Mgr.GetCases(thisConn.UserId, Session("repref"), "", sOrdByFld, iOrdBy)
			End If

			Mgr = Nothing

			Session("Cases") = strXML
		End If

		' For an empty result the pager is reset to one empty page, so ShowButton hides all
		' navigation links and the grid shows no rows.
		If strXML Is Nothing Or strXML = "" Then

			lblRecordNum.Text = 0
			ViewState("PageCount") = 1
			ViewState("CurrentPageIndex") = 0
			Call ShowButton()
			dbGrid.DataSource = Nothing
			dbGrid.DataBind()

			Exit Sub
		End If

		Dim xmlDoc As New Xml.XmlDocument

		Try
			Dim myTable As New Data.DataTable
			With myTable.Columns
				' These columns take the case node attributes by name. An attribute with no
				' matching column makes the DataRow indexer throw, which ends in the generic
				' catch.
				.Add("description", System.Type.GetType("System.String"))
				.Add("timeDesc", System.Type.GetType("System.String"))
				.Add("filler", System.Type.GetType("System.String"))
				.Add("fillDept", System.Type.GetType("System.String"))
				.Add("fillTime", System.Type.GetType("System.DateTime"))
				.Add("lockState", System.Type.GetType("System.String"))
				.Add("para1", System.Type.GetType("System.String"))
				.Add("para2", System.Type.GetType("System.String"))
				.Add("id", System.Type.GetType("System.String"))
			End With

			' Untyped column holding the caption for the lock button, derived below from
			' lockState.
			myTable.Columns.Add("lock")
			Dim myRow As Data.DataRow

			xmlDoc.loadXML(strXML)
			Dim root As Xml.XmlElement
			root = xmlDoc.documentElement
			Dim oneNode As Xml.XmlElement
			Dim i As Integer = 0 'i is used for inner attributes loop
			Dim j As Integer = 0 'j is used for node loop
			Dim k As Integer 'k is used for page size validity
			Dim sTmp As String = ""

			' The page size comes from application state and is used both for slicing and as the
			' grid's PageSize.
			k = Application("pageSize")

			lblRecordNum.Text = root.ChildNodes.Count()
			If lblRecordNum.Text = 0 Then
				lblRecordNum.Text = 0
				ViewState("PageCount") = 1
				ViewState("CurrentPageIndex") = 0
				Call ShowButton()
				dbGrid.DataSource = Nothing
				dbGrid.DataBind()
				Return
			End If

			' The page count is records divided by page size, rounded up, and at least 1. Example:
			' 23 records with a page size of 10 give 3 pages. A saved index of 5 is then pulled
			' back to 2, the last page.
			ViewState("PageCount") = Math.Max(1, Math.Ceiling(CDbl(lblRecordNum.Text) / k))
			If ViewState("CurrentPageIndex") + 1 > ViewState("PageCount") Then
				ViewState("CurrentPageIndex") = ViewState("PageCount") - 1
			End If

			sTmp = ""
			' Only the current page's slice is copied, at node index j plus CurrentPageIndex times
			' k. With page index 2 and k = 10, nodes 20..29 are read, stopping early at the end of
			' the list.
			For j = 0 To k - 1
				If j + (ViewState("CurrentPageIndex") * k) >= root.ChildNodes.Count Then
					Exit For
				End If
				oneNode = root.ChildNodes(j + (ViewState("CurrentPageIndex") * k))
				myRow = myTable.NewRow

				' Each attribute is copied into the column of the same name. The description, link
				' parameters and lock caption are set inside this loop, so a node without
				' attributes gets none of them. para1 and para2 differ only in isReadOnly being 1
				' or 0.
				For i = 0 To oneNode.Attributes.Count - 1
					myRow(oneNode.Attributes.Item(i).Name) = oneNode.Attributes.Item(i).Value
					myRow("description") = oneNode.InnerText
					myRow("para1") = "repref=" & _
						Session("repref") & "&rcId=" & oneNode.Attributes("id").Value & "&flag=" & Session("flag") & "&aepUrl=rcFrame.aspx&isReadOnly=1"
					myRow("para2") = "repref=" & _
						Session("repref") & "&rcId=" & oneNode.Attributes("id").Value & "&flag=" & Session("flag") & "&aepUrl=rcFrame.aspx&isReadOnly=0"
					sTmp = oneNode.GetAttribute("lockState")
					' Switch returns the value paired with the first true condition. An empty
					' lockState, or one matching the first resource string, gets one caption; a
					' match on the second gets the other; any other state yields Nothing.
					myRow("lock") = Microsoft.VisualBasic.Switch(sTmp = "" Or sTmp = mRm.GetString("00296"), mRm.GetString("00297"), _
							sTmp = mRm.GetString("00295"), mRm.GetString("00298"))
				Next
				myTable.Rows.Add(myRow)
			Next

			Dim myDataView As New DataView(myTable)

			With dbGrid
				' Headers are assigned by position, so this order must match the column order
				' declared in the page markup. The first two columns are cast to hyperlink columns
				' and the third to a button column, and each also gets its link text.
				Dim colCnt As Integer = -1
				colCnt += 1
				.Columns(colCnt).HeaderText = mRm.GetString("00047")
				CType(.Columns(colCnt), HyperLinkColumn).Text = mRm.GetString("00047")
				colCnt += 1
				.Columns(colCnt).HeaderText = mRm.GetString("00216")
				CType(.Columns(colCnt), HyperLinkColumn).Text = mRm.GetString("00216")
				colCnt += 1
                .Columns(colCnt).HeaderText = mRm.GetString("00087")
                CType(.Columns(colCnt), ButtonColumn).Text = mRm.GetString("00087")
                colCnt += 1
                .Columns(colCnt).HeaderText = mRm.GetString("00110")
                colCnt += 1
                .Columns(colCnt).HeaderText = mRm.GetString("00111")
                colCnt += 1
                .Columns(colCnt).HeaderText = mRm.GetString("00103")
				colCnt += 1
				.Columns(colCnt).HeaderText = mRm.GetString("00104")
				colCnt += 1
				.Columns(colCnt).HeaderText = mRm.GetString("00105")
                colCnt += 1
                .Columns(colCnt).HeaderText = mRm.GetString("00302")
                colCnt += 1
                .Columns(colCnt).HeaderText = mRm.GetString("00303")
                .HeaderStyle.BackColor = System.Drawing.Color.FromName(Application("thBgColor"))
                .DataSource = myDataView
                .PageSize = k
                .DataBind()

                ' When sorting is enabled, publicCls.setGridHeaderText adjusts the headers from
                ' the current sort text after binding.
                If .AllowSorting Then
                    Call publicCls.setGridHeaderText(dbGrid, txtSortField.Value)
                End If
                .Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;width:96%;")

            End With

        Catch myerr As System.Xml.XmlException
            ' For malformed XML the error's line number is reported as the code. Both handlers
            ' reset the pager to a single empty page.
            errWindow.errDebug(Me, myerr.LineNumber, myerr.Message, True)
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            Call ShowButton()
            Exit Sub
        Catch Excep As System.Exception
            errWindow.errDebug(Me, -3001, Excep.Message, True)
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            Call ShowButton()
            Exit Sub
        End Try

        Call ShowButton()

        ' Column 9 holds the lock button and is shown only to administrators and owners;
        ' dbGrid_ItemCommand reads this same cell.
        If thisConn.User.isAdministrator Or thisConn.User.isOwner Then
            dbGrid.Columns(9).Visible = True
        Else
            dbGrid.Columns(9).Visible = False
        End If

        ' Stays -1 when the flag is "R", because the template's multiUpd is fetched only
        ' otherwise.
        Dim multiUpd As Integer = -1

        If Session("flag") <> "R" Then

            Dim Tmp As New ESSvr.Template
            If Not (Tmp.connect(thisConn.Server, thisConn.DBName)) Then
				errWindow.errDebug(Me, Tmp.errNumber - vbObjectError, Tmp.ErrDescription, True)
				Tmp = Nothing
				dbGrid.Visible = False

				Exit Sub
			End If

			' The report template supplies multiUpd. A value of 0 allows changes only when
			' TmpCase.lstFiller equals the current user name; a value of 1 allows them for any
			' user holding the session right.
			If Not (Tmp.GetOne(1, Session("repref"))) Then
				errWindow.errDebug(Me, Tmp.errNumber - vbObjectError, Tmp.ErrDescription, True)
				Tmp = Nothing
				dbGrid.Visible = False

                Exit Sub
            End If

            multiUpd = Tmp.multiUpd

            Tmp = Nothing
        End If

        ' The remaining steps work on the rendered rows. dbGrid.Controls(0) is the grid's inner
        ' table, whose rows include the header and footer, so only rows containing an lblId label
        ' are treated as cases.
        If dbGrid Is Nothing Then Exit Sub
		If dbGrid.Controls.Count = 0 Then Exit Sub

		Dim myRowCtrl As TableRow
		Dim willUpdate As Boolean = False
		Dim willDel As Boolean = False
		If dbGrid.Controls(0) Is Nothing Then Exit Sub

		Dim TmpCase As New ESSvr.RepCase
		If Not (TmpCase.connect(thisConn.Server, thisConn.DBName)) Then
			errWindow.errDebug(Me, TmpCase.errNumber - vbObjectError, TmpCase.ErrDescription, True)
			TmpCase = Nothing

			Exit Sub
		End If

		For Each myRowCtrl In dbGrid.Controls(0).Controls
			If Not (myRowCtrl.FindControl("lblId") Is Nothing) Then
				willUpdate = False
				willDel = False
				If Session("flag") <> "R" Then
					If Not (TmpCase.GetOne(1, CType(myRowCtrl.FindControl("lblId"), Label).Text)) Then
					End If

                    ' Rights are granted only when the case's piId is empty; otherwise both flags
                    ' stay False. Session canUpd or canDel must equal 1, and multiUpd decides
                    ' whether authorship matters.
                    If TmpCase.piId = "" Then
                        If Not Session("canUpd") Is Nothing Then
                            If Session("canUpd") = 1 Then
                                Select Case multiUpd
                                    Case 0
                                        If TmpCase.lstFiller = thisConn.UserName Then
                                            willUpdate = True
                                        End If
                                    Case 1
                                        willUpdate = True
                                End Select
                            End If
                        End If
                        If Not Session("canDel") Is Nothing Then
                            If Session("canDel") = 1 Then
                                Select Case multiUpd
                                    Case 0
                                        If TmpCase.lstFiller = thisConn.UserName Then
                                            willDel = True
                                        End If
                                    Case 1
                                        willDel = True
                                End Select
                            End If
                        End If
                    End If

                    ' A lockstate of 1 or 2 overrides the checks above and removes both actions.
                    If TmpCase.lockstate = 1 Or TmpCase.lockstate = 2 Then
                        willUpdate = False
                        willDel = False
                    End If
                End If

                ' Cell 1 (the second hyperlink column) keeps its control only with update rights,
                ' and cell 2 (the button column) only with delete rights. In "R" mode both flags
                ' stay False, so both cells are emptied.
                If Not willUpdate Then myRowCtrl.Cells(1).Controls.Clear()
                If Not willDel Then myRowCtrl.Cells(2).Controls.Clear()
            End If
        Next

		TmpCase = Nothing

	End Sub

    Private Sub btnGotoCond_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGotoCond.Click
        Response.Redirect("rptCond.aspx")
    End Sub

	''' <summary>
	''' Deletes the row's case after two checks: caseLock must be False, and when lockStateTmp is 1
	''' the case must be open by the current user. The case name and description are read first for
	''' the log text. The list is reloaded before logging, so the grid reflects the deletion even if
	''' logging fails.
	''' </summary>
	Private Sub dbGrid_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid.DeleteCommand
        Dim strCaseId As String
        strCaseId = CType(e.Item.FindControl("lblId"), Label).Text

        Dim repCase As New ESSvr.RepCase
        Call repCase.connect(thisConn.Server, thisConn.DBName)

        Dim lockStateTmp As Integer
        Dim uidTmp As Integer
        Dim userTmp As String
        Dim caseLock As Boolean

        If Not repCase.GetOne(1, strCaseId) Then
            errWindow.errDebug(Me, repCase.errNumber - vbObjectError, repCase.ErrDescription, True)
            repCase = Nothing
            Exit Sub
        End If

        Dim strLog As String
        strLog = repCase.RepName & " - " & repCase.description

        If Not repCase.getOpenState(lockStateTmp, uidTmp, userTmp, caseLock, strCaseId) Then
            errWindow.errDebug(Me, repCase.errNumber - vbObjectError, repCase.ErrDescription, True)
            repCase = Nothing
            Exit Sub
        End If

        repCase = Nothing

		If caseLock Then
			errWindow.errDebug(Me, 817, mRm.GetString("00309"), True)
			Exit Sub
		End If

		If lockStateTmp = 1 And uidTmp <> thisConn.UserId Then
			errWindow.errDebug(Me, 600, publicCls.rmFunc(mRm.GetString("00233"), userTmp), True)
			Exit Sub
		End If

		Dim oneNode As Xml.XmlElement
		' Session("goOp") holds an XmlElement that is reused across operations. Its t and ci
		' attributes are overwritten here, and its XML text is then passed to deleteCase and
		' addLog.
		oneNode = Session("goOp")
		With oneNode
			.SetAttribute("t", CStr(33))
			.SetAttribute("ci", strCaseId)
		End With

		Dim Mgr As New ESSvr.ESMgr
        Call Mgr.connect(thisConn.Server, thisConn.DBName, "")

        If Not Mgr.deleteCase(oneNode.OuterXml, "", "", 0, Nothing, "", "", "") Then
            errWindow.errDebug(Me, Mgr.errNumber - vbObjectError, Mgr.ErrDescription, True)
            Mgr = Nothing
            Exit Sub
        End If

        ' Without an argument the list is refetched, which refreshes the Session("Cases") cache so
        ' later paging does not show the deleted case.
        Call setDbGrid()
        If Not Mgr.addLog(oneNode.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") + " - " + mRm.GetString("00183"), strLog) Then
            errWindow.errDebug(Me, Mgr.errNumber - vbObjectError, Mgr.ErrDescription, True)
            Mgr = Nothing
            Exit Sub
        End If

        Mgr = Nothing

    End Sub

    ' With noCopy set to 1, a case opens from the list in a window of its own, as from haveDone.
    Private Sub dbGrid_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dbGrid.ItemDataBound
        ' Header and footer items have a negative ItemIndex and are skipped. Cells 0 and 1 each
        ' hold a HyperLink as their first control. Its onclick opens the NavigateUrl in a window
        ' named answer and returns false, so normal navigation does not happen.
        If miNoCopy <> 1 OrElse e.Item.ItemIndex < 0 Then Exit Sub
        For Each ci As Integer In New Integer() {0, 1}
            With CType(e.Item.Cells(ci).Controls(0), HyperLink)
                .Attributes.Add("onclick", "javascript:window.open('" & .NavigateUrl & "', 'answer', 'scrollbars=1,directories=no,location=no,menubar=no,resizable=1,status=no,toolbar=no');return false;")
            End With
        Next
    End Sub

    ''' <summary>
    ''' Handles only the "lock" command from data rows. The log text depends on which of the two
    ''' captions chosen in setDbGrid the cell 9 button shows. openLock is called with -1 for the
    ''' case, then the grid is refetched and the action is logged.
    ''' </summary>
    Private Sub dbGrid_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid.ItemCommand
        If e.Item.ItemIndex = -1 OrElse e.CommandName <> "lock" Then Exit Sub

        Dim strCaseId As String

        strCaseId = CType(e.Item.FindControl("lblId"), Label).Text

        Dim strLogAdd As String
        strLogAdd = ""

        If CType(e.Item.Cells(9).Controls(0), LinkButton).Text = mRm.GetString("00297") Then
            strLogAdd = publicCls.rmFunc(mRm.GetString("00299"), strCaseId)
        ElseIf CType(e.Item.Cells(9).Controls(0), LinkButton).Text = mRm.GetString("00298") Then
            strLogAdd = publicCls.rmFunc(mRm.GetString("00300"), strCaseId)
        End If

        Dim oneNode As Xml.XmlElement
        oneNode = Session("goOp")
        oneNode.SetAttribute("ci", strCaseId)

        Dim Mgr As New ESSvr.ESMgr
        Mgr.connect(thisConn.Server, thisConn.DBName, "")

        If Not Mgr.openLock(strCaseId, -1) Then
            errWindow.errDebug(Me, Mgr.errNumber - vbObjectError, Mgr.ErrDescription, True)
            Mgr = Nothing
            Exit Sub
        End If

        Call setDbGrid()
        If Not Mgr.addLog(oneNode.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") + " - " + mRm.GetString("00301"), strLogAdd) Then
            errWindow.errDebug(Me, Mgr.errNumber - vbObjectError, Mgr.ErrDescription, True)
            Mgr = Nothing
            Exit Sub
        End If

        Mgr = Nothing
    End Sub
End Class
End Namespace
