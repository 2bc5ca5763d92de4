' Serves an administrator form that creates or edits one external link record through
' ESData.OuterLink. Page_Init takes the resource manager from application state and the connection
' from session. Page_Load then checks access, fills the two yes/no lists and, for an EditRs
' request, loads the record and passes its department and job lists to client script. showGrd
' builds a one-row parameter grid whose checkbox and text box are added in code. SetSave reads the
' form and grid back, validates, saves and registers a follow-up script chosen by the hidden sType
' value, and colHeaderText gives the cell indices these methods share.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ESWeb.inc

Public Class DefinedUrl
    Inherits System.Web.UI.Page

    Protected WithEvents txtUrlName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtUrlPath As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtUrlDes As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSave As System.Web.UI.WebControls.Button
    Protected WithEvents btnClear As System.Web.UI.WebControls.Button
    Protected WithEvents cboIsView As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Server code only reads or clears the job and department fields. hidsType keeps the AddRs or
    ''' EditRs mode across postbacks, and hidLinkid keeps the record id, which is empty when adding.
    ''' </summary>
    Protected WithEvents hidReservedDRjobNames As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidReservedDRjobIDs As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidsType As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidLinkid As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidRservedDepartsID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidDridCurPage As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidDridSortExp As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents cboIsOpen As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtRtClass As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' May hold a comma-separated class path. SetSave keeps only the part after the last comma as
    ''' the class id.
    ''' </summary>
    Protected WithEvents hidRtClass As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents grd As System.Web.UI.WebControls.DataGrid
    Protected WithEvents divJobs As System.Web.UI.HtmlControls.HtmlGenericControl

#Region "  Web 窗体设计器生成的代码  "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '注意: 以下代码是 Web 窗体设计器所必需的。
        '不要使用代码编辑器修改它。
    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该调用。
        InitializeComponent()

        ' If the resource manager is missing, the error is shown and thisConn is left unset.
        mRm = Application.Item("RM")
        If mRm Is Nothing Then
            errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If

        ' Falls back to a new connInfo, so thisConn is not Nothing after this line. Page_Load
        ' still checks the session entry itself to detect an expired login.
        thisConn = CType(If(Session.Item("conn"), New connInfo), connInfo)
    End Sub

#End Region

    Public mRm As Resources.ResourceManager
    Public mName As String
    Private thisConn As connInfo
    Private thisBookData As bookData
    Dim mhBookDatas As Hashtable
    ''' <summary>
    ''' Set only on the first EditRs request, from the saved record. While it is empty, the
    ''' parameter row stays unticked.
    ''' </summary>
    Dim mPara As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '判断是否登陆已过期
        If Session.Item("conn") Is Nothing Then
            errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
            Page.DataBind()
            Exit Sub
        End If

        '判断是否具有平台管理员权限
        If Not (Session.Item("conn") Is Nothing) AndAlso thisConn.User.isAdministrator Then
        Else
            ' Only platform administrators get past this point. Response.End stops everyone else
            ' with an empty response.
            Response.End()
        End If

        ' The late-bound workByReplacer flag also ends the request when it is True.
        If Not ((Session.Item("conn") Is Nothing) = True) AndAlso Not (Session.Item("conn").workByReplacer) = True Then
        Else : Response.End()
        End If

        If Not (Page.IsPostBack) Then
            ' The client-side checkUrlData must return true, or the save postback is cancelled.
            Me.btnSave.Attributes.Add("onclick", "if (!checkUrlData()) return false;")
            ' Items are added by text only, so text and value are equal. SetSave and the edit
            ' loader treat 00491 as "yes" (stored 1) and 00492 as "no" (stored 0).
            Me.cboIsView.Items.Add(mRm.GetString("00491"))
            Me.cboIsView.Items.Add(mRm.GetString("00492"))

            Me.cboIsOpen.Items.Add(mRm.GetString("00491"))
            Me.cboIsOpen.Items.Add(mRm.GetString("00492"))

            ' Without sType nothing is loaded and hidsType stays empty. A later save then succeeds
            ' but still reports error 00062.
            If Trim(Request.QueryString("sType")) <> "" Then
                Me.hidsType.Value = Request.QueryString("sType").Trim
                If Me.hidsType.Value = "AddRs" Then
                    Me.hidLinkid.Value = ""
                    Me.hidDridCurPage.Value = ""
                    Me.hidDridSortExp.Value = ""
                ElseIf Me.hidsType.Value = "EditRs" Then
                    If Trim(Request.QueryString("sUrlID")) <> "" Then
                        Me.hidLinkid.Value = Request.QueryString("sUrlID").Trim
                    Else
                        errDebug(Me, 3859, mRm.GetString("00062"), True)
                        Page.DataBind()
                        Exit Sub
                    End If

                    If Trim(Request.QueryString("sSendDgridCurPage")) <> "" Then
                        ' The list page's paging and sort values are kept URL-decoded in hidden
                        ' fields so they survive postbacks.
                        Me.hidDridCurPage.Value = Server.UrlDecode(Request.QueryString("sSendDgridCurPage").Trim)
                    Else
                        Me.hidDridCurPage.Value = ""
                    End If
                    If Trim(Request.QueryString("sSendDgridSortExp")) <> "" Then
                        Me.hidDridSortExp.Value = Server.UrlDecode(Request.QueryString("sSendDgridSortExp").Trim)
                    Else
                        Me.hidDridSortExp.Value = ""
                    End If

                    Dim ObjDefinedUrl As ESData.OuterLink
                    Dim strFunction As String
                    ObjDefinedUrl = New ESData.OuterLinkClass
                    ' If the connection fails, the page stops here without running Page.DataBind.
                    If Not ObjDefinedUrl.Connect(thisConn.Server, thisConn.DBName) Then
                        errDebug(Me, ObjDefinedUrl.errNumber, ObjDefinedUrl.errDescription, True)
                        ObjDefinedUrl = Nothing
                        Exit Sub
                    End If

                    If ObjDefinedUrl.GetOne(1, Me.hidLinkid.Value) Then
                        Me.txtRtClass.Text = ObjDefinedUrl.fullclass.Trim
                        Me.hidRtClass.Value = ObjDefinedUrl.fullclass.Trim
                        Me.txtUrlName.Text = ObjDefinedUrl.Name.Trim
                        Me.txtUrlPath.Text = ObjDefinedUrl.path.Trim
                        Me.txtUrlDes.Text = ObjDefinedUrl.LinkDesc.Trim

                        ' An ifShow of 0 selects 00492. Any other value selects 00491, which
                        ' mirrors the mapping in SetSave.
                        Me.cboIsView.SelectedValue = IIf(ObjDefinedUrl.ifShow = 0, mRm.GetString("00492"), mRm.GetString("00491"))
                        Me.cboIsOpen.SelectedValue = IIf(ObjDefinedUrl.ifOpen = 0, mRm.GetString("00492"), mRm.GetString("00491"))

                        mPara = ObjDefinedUrl.Parameters

                        strFunction = ""
                        strFunction = "<SCRIPT LANGUAGE=javascript>"
                        ' Every value passes through JsString, so a quote inside an id or name
                        ' cannot close the script's string literal.
                        strFunction += "ShowDivDRjobs(" + "'" + JsString(ObjDefinedUrl.DeptIds) + "','" + JsString(ObjDefinedUrl.JobIds) + "','" + JsString(ObjDefinedUrl.JobNames) + "');"
                        strFunction += "</SCRIPT>"
                        Me.RegisterStartupScript("sJobScript", strFunction)
                    Else
                        errDebug(Me, ObjDefinedUrl.errNumber, ObjDefinedUrl.errDescription, True)
                        ObjDefinedUrl = Nothing
                        Page.DataBind()
                        Exit Sub
                    End If
                    ObjDefinedUrl = Nothing
                Else
                    errDebug(Me, 3859, mRm.GetString("00062"), True)
                    Page.DataBind()
                    Exit Sub
                End If
            End If

        End If
        Page.DataBind()

        showGrd()
        ' Row 0 receives only the first segment of the stored parameters. For "uid|UserId" the
        ' name box gets "uid", while the value cell keeps the text from resource 00630.
        If mPara <> "" Then
            Dim aPara() As String
            aPara = Split(mPara, "|")
            CType(Me.grd.Items(0).Cells(colHeaderText.colChecked).Controls(0), WebControls.CheckBox).Checked = True
            CType(Me.grd.Items(0).Cells(colHeaderText.paraName).Controls(0), WebControls.TextBox).Text = aPara(0)
        End If


    End Sub

    Private Function JsString(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length)
        Dim ch As Char
        For Each ch In value
            If AscW(ch) < 32 OrElse "\'""<>&/".IndexOf(ch) >= 0 OrElse ch = ChrW(&H2028) OrElse ch = ChrW(&H2029) Then
                sb.Append("\u")
                sb.Append(AscW(ch).ToString("x4"))
            Else
                sb.Append(ch)
            End If
        Next
        Return sb.ToString()
    End Function

    Private Sub showGrd()
        Dim ds As DataView
        Dim dt As DataTable
        dt = New DataTable
        ' Returns as soon as the grid already has rows, so it never binds twice.
        If Me.grd.Items.Count > 0 Then Exit Sub

        With dt
            ' The column order must match colHeaderText, because the cells are later addressed by
            ' those indices.
            .Columns.Add(New DataColumn(mRm.GetString("00426"), GetType(System.String)))
            .Columns.Add(New DataColumn(mRm.GetString("00631"), GetType(System.String)))
            .Columns.Add(New DataColumn(mRm.GetString("00632"), GetType(System.String)))
        End With

        Dim dr As DataRow

        dr = dt.NewRow
        ' Only the value column is filled. The checkbox and name cells stay empty so the controls
        ' below can be added to them.
        dr.Item(colHeaderText.paraVal) = mRm.GetString("00630")
        dt.Rows.Add(dr)

        ds = New DataView(dt)

        With Me.grd
            .DataSource = ds
            .CellPadding = 3
            .CellSpacing = 0
            .DataBind()
            ' Cell widths are set per item after binding, because the cells exist only once
            ' DataBind has run.
            .Items(0).Cells(colHeaderText.colChecked).Width = Unit.Parse("80")
            .Items(0).Cells(colHeaderText.paraName).Width = Unit.Parse("179")
            .Items(0).Cells(colHeaderText.paraVal).Width = Unit.Parse("179")
        End With

        ' Adding the controls after DataBind makes each one Controls(0) of its cell. Page_Load,
        ' SetSave and btnClear all cast that index.
        Dim chk As New WebControls.CheckBox
        Me.grd.Items(0).Cells(colHeaderText.colChecked).Controls.Add(chk)

        Dim txt As New WebControls.TextBox
        Me.grd.Items(0).Cells(colHeaderText.paraName).Controls.Add(txt)


    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        SetSave()
    End Sub

    Private Sub SetSave()
        Dim clsId As String
        Dim LinkName As String
        Dim LinkPath As String
        Dim LinkDesc As String
        Dim IsView As String
        Dim IsOpen As String
        Dim ObjDefinedUrl As ESData.OuterLink
        Dim strTemp As Array
        clsId = Me.hidRtClass.Value
        LinkName = Me.txtUrlName.Text.Trim
        LinkPath = Me.txtUrlPath.Text.Trim
        LinkDesc = Me.txtUrlDes.Text.Trim
        IsView = Me.cboIsView.SelectedValue.Trim
        IsOpen = Me.cboIsOpen.SelectedValue.Trim

        Dim paras As String = ""
        Dim j1 As Integer
        Dim CustomIndex As Integer
        ' Keeps only the last comma-separated part. For example, "3,7,12" becomes "12", while an
        ' id with no comma is used unchanged.
        If clsId <> "" Then
            If clsId.IndexOf(",") >= 0 Then
                strTemp = clsId.Split(",")
                j1 = UBound(strTemp)
                clsId = strTemp(j1)
            End If
        End If
        ' Name, visibility and at least one job id are required. Each failure reports its own
        ' resource message and nothing is saved.
        If LinkName.Equals("") Then
            errDebug(Me, 3859, mRm.GetString("00469"), True)
            Exit Sub
        End If
        If IsView.Equals("") Then
            errDebug(Me, 3859, mRm.GetString("00471"), True)
            Exit Sub
        End If
        If Me.hidReservedDRjobIDs.Value.Equals("") Then
            errDebug(Me, 3859, mRm.GetString("00472"), True)
            Exit Sub
        End If
        ' Ticked rows become "name|value" pairs joined by "||". For example, rows a/x and b/y give
        ' "a|x||b|y". A ticked row with an empty name stops the save.
        If Me.grd.Items.Count > 0 Then
            For CustomIndex = 0 To Me.grd.Items.Count - 1
                If CType(Me.grd.Items(CustomIndex).Cells(colHeaderText.colChecked).Controls(0), WebControls.CheckBox).Checked = True Then
                    If CType(Me.grd.Items(CustomIndex).Cells(colHeaderText.paraName).Controls(0), WebControls.TextBox).Text = "" Then
                        errDebug(Me, 3859, mRm.GetString("00638"), True)
                        Exit Sub
                    End If
                    Dim strpara As String
                    strpara = CType(Me.grd.Items(CustomIndex).Cells(colHeaderText.paraName).Controls(0), WebControls.TextBox).Text + "|" + Me.grd.Items(CustomIndex).Cells(colHeaderText.paraVal).Text.Trim
                    paras = IIf(paras = "", strpara, paras + "||" + strpara)

                End If
            Next
        End If

        ObjDefinedUrl = New ESData.OuterLinkClass
        If Not ObjDefinedUrl.Connect(thisConn.Server, thisConn.DBName) Then
            errDebug(Me, ObjDefinedUrl.errNumber, ObjDefinedUrl.errDescription, True)
            ObjDefinedUrl = Nothing
            Exit Sub
        End If

        ObjDefinedUrl.Name = LinkName
        ObjDefinedUrl.path = LinkPath
        ObjDefinedUrl.LinkDesc = LinkDesc
        ObjDefinedUrl.linkClass = clsId
        ' A selection of 00491 is stored as 1 and anything else as 0. The same rule applies to
        ' ifOpen below.
        ObjDefinedUrl.ifShow = CShort(IIf(IsView = mRm.GetString("00491"), 1, 0))
        ObjDefinedUrl.creUserId = thisConn.UserId
        ObjDefinedUrl.creUserName = thisConn.UserName

        ObjDefinedUrl.JobIds = Me.hidReservedDRjobIDs.Value.Trim
        ObjDefinedUrl.ifOpen = CShort(IIf(IsOpen = mRm.GetString("00491"), 1, 0))
        ObjDefinedUrl.Parameters = paras
        ' On the AddRs path hidLinkid is the empty string, while an EditRs request passes the
        ' loaded record's id.
        If ObjDefinedUrl.Save(Me.hidLinkid.Value) Then
            ' The alert is written directly into the response ahead of the page markup, so it runs
            ' before the registered startup script.
            Response.Write("<script>alert('" + mRm.GetString("00146") + "');</script>")
            ' After a successful save, AddRs runs IsAddNextRecord and EditRs runs
            ' GoDefinedUrlList. Any other mode reports 00062 even though the record is already
            ' saved.
            If hidsType.Value = "AddRs" Then
                Dim strFunction As String
                strFunction = ""
                strFunction = "<SCRIPT LANGUAGE=javascript>"
                strFunction += " IsAddNextRecord();"
                strFunction += "</SCRIPT>"
                Me.RegisterStartupScript("sScript", strFunction)
            ElseIf Me.hidsType.Value = "EditRs" Then
                Dim strFunction As String
                strFunction = ""
                strFunction = "<SCRIPT LANGUAGE=javascript>"
                strFunction += "GoDefinedUrlList();"
                strFunction += "</SCRIPT>"
                Me.RegisterStartupScript("sScript", strFunction)
            Else
                ObjDefinedUrl = Nothing
                errDebug(Me, 3859, mRm.GetString("00062"), True)
                Exit Sub
            End If
        Else ' Save information unsuccessful!
            errDebug(Me, ObjDefinedUrl.errNumber, ObjDefinedUrl.errDescription, True)
            ObjDefinedUrl = Nothing
            Exit Sub
        End If

        ObjDefinedUrl = Nothing
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        ' Resets the form to its first-load state, with both lists set back to 00491 and the job
        ' display and hidden job fields emptied.
        Me.txtRtClass.Text = ""
        Me.hidRtClass.Value = ""
        Me.txtUrlName.Text = ""
        Me.txtUrlPath.Text = ""
        Me.txtUrlDes.Text = ""
        Me.cboIsView.SelectedValue = mRm.GetString("00491")
        Me.cboIsOpen.SelectedValue = mRm.GetString("00491")
        Me.hidReservedDRjobIDs.Value = ""
        Me.hidRservedDepartsID.Value = ""
        divJobs.InnerHtml = ""
        Me.hidReservedDRjobIDs.Value = ""
        Me.hidRservedDepartsID.Value = ""
        Me.hidReservedDRjobNames.Value = ""
        'clear checkbox checked
        If Me.grd.Items.Count = 0 Then Exit Sub

        Dim RowIndex As Integer
        ' Unticks every parameter row and blanks its name box, relying on the controls that
        ' showGrd added to each row.
        For RowIndex = 0 To Me.grd.Items.Count - 1
            CType(Me.grd.Items(RowIndex).Cells(colHeaderText.colChecked).Controls(0), WebControls.CheckBox).Checked = False
            CType(Me.grd.Items(RowIndex).Cells(colHeaderText.paraName).Controls(0), WebControls.TextBox).Text = ""
        Next
    End Sub
    ''' <summary>
    ''' Cell indices of the parameter grid, in the order the columns are created in showGrd.
    ''' </summary>
    Enum colHeaderText
        colChecked = 0
        paraName = 1
        paraVal = 2
    End Enum
End Class
