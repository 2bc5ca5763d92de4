' Shows administrators a paged, sortable grid of outer-link records and lets them delete selected
' ones. Page_Init reads the resource manager from Application and the connection from Session.
' Page_Load stops the request for non-administrators and replacer sessions, then restores the page
' index and sort expression passed back in the request. ShowDGrid fetches the records as XML,
' appends each record's query parameters to its path, binds the grid through a DataView and then
' calls ShowButton. The sort, paging and delete handlers each update ViewState keys
' (CurrentPageIndex, PageCount, sDgridSortExp, sSortExp, sSortExpType) and rebind through
' ShowDGrid.
Option Strict Off
Option Explicit On

Imports ESWeb.inc
Imports System.IO
Imports System.Xml
Imports System.Drawing.Color
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpApplication
Imports PridaLio.modMain


Public Class DefinedUrlList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set in Page_Init from Application("RM") and used for every header, message and the parameter
    ''' placeholder that GetParas compares against.
    ''' </summary>
    Public mRm As System.Resources.ResourceManager
    Dim sOrdByFld As String = ""
    Dim iOrdBy As Long = 0
    Dim aepUrl As String
    Dim miNoCopy As Integer = 0
    Dim mIMaxLen As Integer = 50
    Dim mbStyleWrap As Boolean = False
    Dim miMultiUpd As Integer = -1
    Dim miFixCol As Integer = 9
    Dim mbCanDownLoad As Boolean = False
    Dim thisConn As connInfo
    ''' <summary>
    ''' Reused by ShowDGrid: each call reloads this document from the XML string, and oMenuRoot
    ''' holds its root element.
    ''' </summary>
    Dim oXml As XmlDocument = New XmlDocument
    Dim oMenuRoot As XmlElement

    Protected WithEvents lbl1 As Label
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
    Protected WithEvents panelMain As System.Web.UI.WebControls.Panel
    Protected WithEvents dbGridDefinedUrl As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnDel As System.Web.UI.WebControls.Button
    Protected WithEvents hidDelOuterLinkIds As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnAdd As HtmlInputButton

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ' If the resources are missing, the error is shown and Page_Init returns before thisConn
        ' is read.
        mRm = Application("RM")
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available." & "<p>" & "Please contact the administrator.", True)
            Exit Sub
        End If

        ' Server, DBName, User and UserLoginName of this connection are used by ShowDGrid,
        ' btnDel_Click, GetParas and the access checks in Page_Load.
        thisConn = Session("conn")
    End Sub

#End Region

    Enum colEdit
        chkbox = 0
        EditRs = 1
        RsID = 2
    End Enum

    Enum colHeaderText
        allChecked = 0
        linkEditRs = 1
        linkRtClass = 2
        linkName = 3
        linkPath = 4
        linkDesc = 5
        linkIfshow = 6
        linkIfopen = 7
    End Enum

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("conn") Is Nothing Then errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True) : Exit Sub

        ' Response.End stops the request here, so no grid is ever built for a user who is not an
        ' administrator.
        If (Session("conn") Is Nothing OrElse CType(thisConn.User, ESSa._User).isAdministrator = False) Then
            Response.End()
        End If

        If (Session("conn") Is Nothing _
            OrElse Session("conn").workByReplacer) Then
            Response.End()
        End If

        If Not IsPostBack Then

            ' The browser function IsSeledItem runs first; if it returns false, the delete
            ' postback is cancelled.
            btnDel.Attributes.Add("onclick", "javascript:if(!IsSeledItem('dbGridDefinedUrl')) return false;")

            ' The edit popup sends the page index and sort back in the request, so the list
            ' reopens where it was. The literal "undefined" coming from client script is treated
            ' like an empty value.
            If Request("sSendDgridCurPage") <> "" And Request("sSendDgridCurPage") <> "undefined" Then
                ViewState("CurrentPageIndex") = Request("sSendDgridCurPage").Trim
            Else
                ViewState("CurrentPageIndex") = 0
            End If
            If Request("sSendDgridSortExp") <> "" And Request("sSendDgridSortExp") <> "undefined" Then
                ViewState("sDgridSortExp") = Request("sSendDgridSortExp").Trim
            Else
                ViewState("sDgridSortExp") = ""
            End If

            ShowDGrid(dbGridDefinedUrl, ViewState("CurrentPageIndex"), ViewState("sDgridSortExp"))

            ' Page.DataBind evaluates the page's binding expressions and runs only when resources
            ' were loaded.
            If Not mRm Is Nothing Then
                Page.DataBind()
            End If
        End If
    End Sub

    Private Sub dbGridDefinedUrl_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dbGridDefinedUrl.ItemDataBound

        ' Header, footer and pager rows are skipped, and only data rows get the popup handler.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            If e.Item.Cells(1).Controls.Count > 0 Then
                Dim lbLink As New Label
                lbLink = e.Item.FindControl("lbLinkId")
                Dim sLinkId As String = lbLink.Text.Trim
                ' For example, id 12 on page 0 sorted by "name  desc" gives
                ' "12&sSendDgridCurPage=0&sSendDgridSortExp=name  desc", so the popup can return
                ' the list to the same page and sort.
                Dim sEditArg As String = sLinkId & "&sSendDgridCurPage=" & ViewState("CurrentPageIndex") & "&sSendDgridSortExp=" & ViewState("sDgridSortExp")
                ' JavaScriptStringEncode keeps quotes in the argument from ending the script
                ' string early. "return false" stops the LinkButton from posting back.
                CType(e.Item.Cells(1).Controls(0), LinkButton).Attributes.Add("onclick", "javascript:PopShowDUrl('EditRs','" & System.Web.HttpUtility.JavaScriptStringEncode(sEditArg) & "');return false;")
            End If
        End If

    End Sub

    Private Sub btnDel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDel.Click
        ' Client script fills this hidden field with the ids of the checked rows. If it is empty,
        ' an error is shown and nothing is deleted.
        If hidDelOuterLinkIds.Value = "" Then
            errWindow.errDebug(Me, 3859, mRm.GetString("00062"), True) : Exit Sub
        End If
        Dim olnk As ESData.OuterLink = New ESData.OuterLinkClass

        If Not olnk.Connect(thisConn.Server, thisConn.DBName) Then
            errWindow.errDebug(Me, olnk.errNumber, olnk.errDescription, True)
            olnk = Nothing : Exit Sub
        End If

        ' All ids go to Delete as one trimmed string. On success an alert is written, and the grid
        ' is rebound with the current page and sort.
        If olnk.Delete(hidDelOuterLinkIds.Value.Trim) Then
            Response.Write("<script>alert('" & mRm.GetString("00401") & "');</script>")
        Else
            errWindow.errDebug(Me, olnk.errNumber, olnk.errDescription, True)
            olnk = Nothing : Exit Sub
        End If

        olnk = Nothing
        ' If the deletion empties the last page, ShowDGrid moves the page index back to the new
        ' last page.
        ShowDGrid(dbGridDefinedUrl, ViewState("CurrentPageIndex"), ViewState("sDgridSortExp"))

    End Sub

    Public Sub Sort_Grid(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)

        ' Clicking the same column again switches between desc and asc, and a new column always
        ' starts at desc. For example, "name" gives "name  desc", then "name  asc".
        If ((ViewState("sSortExpType") <> "") And (ViewState("sSortExp") = e.SortExpression)) Then
            If ViewState("sSortExpType") = "desc" Then
                ViewState("sSortExpType") = "asc"
            ElseIf ViewState("sSortExpType") = "asc" Then
                ViewState("sSortExpType") = "desc"
            End If
        Else
            ViewState("sSortExpType") = "desc"
        End If

        ViewState("sSortExp") = e.SortExpression
        Dim sSorExp As String = e.SortExpression & "  " & ViewState("sSortExpType")
        ViewState("sDgridSortExp") = sSorExp

        ShowDGrid(dbGridDefinedUrl, ViewState("CurrentPageIndex"), ViewState("sDgridSortExp"))

    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the database on every call. On any failure it resets the grid to one
    ''' empty page and refreshes the navigation controls.
    ''' </summary>
    Public Sub ShowDGrid(ByVal dbGrid As DataGrid, ByVal sCurPage As String, ByVal sSorExp As String)
        Dim olnk As ESData.OuterLink = New ESData.OuterLinkClass
        Dim dsXls As DataSet
        Dim dtXls As DataTable
        Dim dvXls As DataView
        Dim lRsCount As Long


        If Not olnk.Connect(thisConn.Server, thisConn.DBName) Then
            errWindow.errDebug(Me, olnk.errNumber, olnk.errDescription, True)
            olnk = Nothing : Exit Sub
        End If

        Dim sRs As String


        ' An empty result means either no records or a failure, and errNumber tells them apart. In
        ' both cases the grid is bound with no data and set to one page.
        sRs = olnk.GetAll
        If sRs.Trim.Equals("") Then
            If olnk.errNumber <> 0 Then
                errWindow.errDebug(Me, olnk.errNumber, olnk.errDescription, True)
            End If
            olnk = Nothing
            dbGridDefinedUrl.DataBind()
            Me.lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        End If

        olnk = Nothing

        Try
            ' With no resolver, external DTDs and entities in the returned XML are not fetched.
            oXml.XmlResolver = Nothing
            oXml.LoadXml(sRs)
        Catch exe As XmlException
            ' If the XML does not parse, the method returns without binding, so the grid and
            ' navigation keep their previous state.
            Exit Sub
        End Try
        oMenuRoot = oXml.DocumentElement

        If oMenuRoot.ChildNodes.Count > 0 Then
            For Each oMenuItem As XmlElement In oMenuRoot
                If oMenuItem.GetAttribute("Parameters") <> "" Then
                    ' The path keeps its original text, and GetParas supplies the "?", "&" or
                    ' nothing to put between the path and the new pairs.
                    oMenuItem.SetAttribute("path", oMenuItem.GetAttribute("path") & GetParas(oMenuItem.GetAttribute("path"), oMenuItem.GetAttribute("Parameters")))
                End If
            Next
        End If

        Dim mRowValues As StringReader
        dsXls = New DataSet
        dtXls = New DataTable
        mRowValues = New StringReader(oMenuRoot.OuterXml)
        ' In XmlReadMode.Auto the DataSet infers its schema, so the repeated child elements of the
        ' root become the rows of Tables(0).
        dsXls.ReadXml(mRowValues, XmlReadMode.Auto)
        lRsCount = dsXls.Tables(0).Rows.Count

        Me.lblRecordNum.Text = lRsCount

        dvXls = New DataView(dsXls.Tables(0))
        Dim iPageSize As Integer
        Try
            iPageSize = Application("pageSize")
            ' For example, 23 records with a page size of 10 gives Ceiling(2.3) = 3 pages. Zero
            ' records still gives 1 page because of Math.Max.
            ViewState("PageCount") = Math.Max(1, Math.Ceiling(Me.lblRecordNum.Text / iPageSize))
            ' An index past the end, such as 3 when there are now 3 pages, is clamped to the last
            ' page, 2.
            If ViewState("CurrentPageIndex") >= ViewState("PageCount") Then
                ViewState("CurrentPageIndex") = ViewState("PageCount") - 1
            End If
            ' sCurPage is clamped separately because it, and not ViewState, sets the grid's
            ' CurrentPageIndex.
            If sCurPage >= ViewState("PageCount") Then sCurPage = ViewState("PageCount") - 1

            With dbGrid
                .Columns(0).HeaderText = mRm.GetString("00129")
                CType(.Columns(1), System.Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00216")    'edit
                .Columns(2).HeaderText = mRm.GetString("00493")
                .Columns(3).HeaderText = mRm.GetString("00494")
                .Columns(4).HeaderText = mRm.GetString("00495")
                .Columns(5).HeaderText = mRm.GetString("00496")
                .Columns(6).HeaderText = mRm.GetString("00497")
                .Columns(7).HeaderText = mRm.GetString("00498")
                .HeaderStyle.BackColor = System.Drawing.Color.FromName(Application("thBgColor"))
                .PageSize = iPageSize
                .CurrentPageIndex = sCurPage
                .DataSource = dvXls
                ' The sort is applied only when the grid allows sorting. An empty expression keeps
                ' the XML order.
                If .AllowSorting = True Then
                    dvXls.Sort = sSorExp
                End If
                .DataBind()
                .Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;width:96%;")
            End With

        Catch exe As XmlException
            errWindow.errDebug(Me, exe.LineNumber, exe.Message, True)
            Me.lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        Catch ex As System.Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Me.lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        End Try
        ShowButton()
        ' Keeps the selected row inside the rows bound on this page.
        If (dbGrid.SelectedIndex = -1) And (dbGrid.Items.Count > 0) Then dbGrid.SelectedIndex = 0
        If (dbGrid.SelectedIndex > (dbGrid.Items.Count - 1)) Then dbGrid.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' sPara holds pairs in the form "name|value||name|value". A value equal to resource string
    ''' 00630 is replaced by the user's login name.
    ''' </summary>
    Private Function GetParas(ByVal sPath As String, ByVal sPara As String) As String
        If sPara = "" Then
            GetParas = ""
            Exit Function
        End If
        Dim aryRs() As String
        aryRs = Split(sPara, "||")
        Dim aryItem() As String
        Dim sItem As String
        Dim i As Integer
        For i = 0 To aryRs.Length - 1
            ' Every pair must contain a "|"; otherwise aryItem(1) is out of range.
            aryItem = Split(aryRs(i), "|")
            If aryItem(1) = mRm.GetString("00630") Then
                aryItem(1) = thisConn.UserLoginName
            End If
            sItem = aryItem(0) & "=" & aryItem(1)
            ' The function's own return value is the accumulator. It starts as Nothing, which
            ' compares equal to "" in Visual Basic.
            GetParas = IIf(GetParas = "", sItem, GetParas & "&" & sItem)
        Next
        ' For example, pairs "x|1||y|2" give "?x=1&y=2" for "a.aspx", "x=1&y=2" for "a.aspx?" and
        ' "&x=1&y=2" for "a.aspx?k=v".
        If InStr(1, sPath, "?") > 0 Then
            If sPath.IndexOf("?") = Len(sPath) - 1 Then
                GetParas = IIf(GetParas = "", "", GetParas)
            Else
                GetParas = IIf(GetParas = "", "", "&" & GetParas)
            End If
        Else
            GetParas = IIf(GetParas = "", "", "?" & GetParas)
        End If
    End Function

    ''' <summary>
    ''' Shows the one-based page number, and swaps each navigation link for a plain label when that
    ''' direction is not available.
    ''' </summary>
    Public Sub ShowButton()
        Me.btnGo.Visible = True
        Me.lblCurPage.Text = ViewState("CurrentPageIndex") + 1
        Me.lblPageNum.Text = ViewState("PageCount")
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

        ' Both values are compared as text. With a single page, all four links are hidden and
        ' their labels shown.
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

    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        ' Non-numeric input becomes page 1, and the number is then clamped to the range 1 to
        ' PageCount. For example, 7 with 3 pages becomes 3, which is index 2.
        If Not IsNumeric(Me.txtCurPage.Text) Then
            Me.txtCurPage.Text = 1
        End If
        If Me.txtCurPage.Text > ViewState("PageCount") Then
            Me.txtCurPage.Text = ViewState("PageCount")
        ElseIf CDbl(Me.txtCurPage.Text) < 1 Then
            Me.txtCurPage.Text = 1
        End If
        ViewState("CurrentPageIndex") = CDbl(Me.txtCurPage.Text) - 1
        ShowDGrid(dbGridDefinedUrl, ViewState("CurrentPageIndex"), ViewState("sDgridSortExp"))
    End Sub

    Public Sub PageChange(ByVal sender As Object, ByVal e As CommandEventArgs)
        ' The command names match the CommandArgument of the first, pre, next and last buttons.
        ' The new page is worked out from the label's current one-based value.
        Select Case e.CommandArgument
            Case "first"
                Me.lblCurPage.Text = 1
            Case "pre"
                Me.lblCurPage.Text = CDbl(Me.lblCurPage.Text) - 1
            Case "next"
                Me.lblCurPage.Text = CDbl(Me.lblCurPage.Text) + 1
            Case "last"
                Me.lblCurPage.Text = ViewState("PageCount")
        End Select
        ' No lower bound is checked here, because ShowButton hides first and pre on page 1.
        ' ShowDGrid clamps the upper end.
        ViewState("CurrentPageIndex") = CDbl(Me.lblCurPage.Text) - 1
        ShowDGrid(dbGridDefinedUrl, ViewState("CurrentPageIndex"), ViewState("sDgridSortExp"))
    End Sub

End Class
