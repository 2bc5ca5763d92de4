' Builds the left-hand log search panel. On the first request it fills the report dropdown from
' the user's report templates, sets both date boxes to today, and registers a client call to
' clktd('1'). On every request that has a session connection, it rebuilds the table of the user's
' subordinates inside divSub2. Page_Init must run first, because it loads the shared resource
' manager from application state and picks up the session connection that setRts and setTSub read
' through thisConn. Errors from the user and access-control objects are passed to
' errWindow.errDebug with vbObjectError subtracted from their number.
Imports ESSvr
Imports System.Web.UI.WebControls

Namespace main
Public Class left_log
    Inherits System.Web.UI.Page
    Public mRm As System.Resources.ResourceManager
    ''' <summary>
    ''' Lower-cased UI culture name of the current thread, so a culture named en-US is stored as
    ''' en-us.
    ''' </summary>
    Public mName As String 'name of the resource file eg. rootname.en-US
    ''' <summary>
    ''' Connection state taken from Session("conn") in Page_Init, or a new connInfo when the session
    ''' has none; it is only assigned when the resource manager was found.
    ''' </summary>
    Private thisConn As inc.connInfo

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        mRm = Application("RM")
        mName = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower

        ' Without resources none of the GetString labels can be produced, so the error window is
        ' raised and the connection is not picked up.
        If mRm Is Nothing Then
            ESWeb.errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        Else
            'Create an instance of (or renew) a connection object
            thisConn = If(Session("conn"), New ESWeb.inc.connInfo)
        End If
    End Sub
    Protected WithEvents tSub As System.Web.UI.WebControls.Table

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Filling the dropdown, setting default dates and registering the client script happen
        ' only on the first request, so a postback does not overwrite what the user entered or
        ' chose.
        If Not IsPostBack Then
            If Not mRm Is Nothing Then Page.DataBind()

            Session("target") = "main"
            '初始化时间
            txtStartDate.Text = Today.ToShortDateString
            txtEndDate.Text = Today.ToShortDateString
            '设置下属及相应的报表
            setRts()
            ' Registers the client-side call clktd('1') under the key showMsgClientScript; this
            ' only happens on the first request, not on postbacks.
            ESWeb.errWindow.innerScript(Me, "clktd('1')", "JavaScript", "showMsgClientScript", False, 1)
        End If

        '在此处放置用户代码以初始化页面
        If Session("conn") Is Nothing Then
        Else
            '设置下属        
            setTSub()
        End If
    End Sub

    '设置下属
    Public Sub setTSub()
        ' Controls added in code are not kept between requests, so Page_Load calls this on
        ' postbacks too; clearing first keeps a repeated call from stacking a second table.
        divSub2.Controls.Clear()
        Dim t As New Table
        Dim tr As New TableRow
        Dim tc As New TableCell
        tc.Text = "<img src='../images/icon_xiaji_click.gif' border='0'>" & mRm.GetString("00041")
        tc.Attributes.Add("style", "COLOR: black;cursor:hand")
        tc.Attributes.Add("onclick", "javascript:showdiv('divSub1','divSub2');")
        tc.Attributes.Add("background", "../images/search_bg.gif")
        tr.Cells.Add(tc)
        With t
            .ID = "tSub"
            .Rows.Add(tr)
            .Attributes.Add("style", "BORDER: #666 1px;  WIDTH: 161px;")
            .Attributes.Add("border", "1")
            .BorderColor = System.Drawing.Color.FromName("black")
            .CellPadding = "0"
            .CellSpacing = "0"
        End With

        divSub2.Controls.Add(t)

        ' The header cell is row 0, so subordinate i of the 1-based collection lands in row i.
        Dim thisUser As ESSa.User = thisConn.User
        '设置下属:
        Dim subUserArray_sa As ESSa.Users = New ESSa.Users
        subUserArray_sa = thisUser.getSubUsers()
        If thisUser.errNumber <> 0 Then
            ' On failure the table keeps only its header row.
            ESWeb.errWindow.errDebug(Me, thisUser.errNumber - vbObjectError, thisUser.errDescription, True)
            subUserArray_sa = Nothing
        Else
            Dim i As Integer
            ' For example, the third subordinate with Id 57 gets cell ID subtd3 and onclick
            ' clksubtd('3','57'). An empty collection leaves only the header row.
            For i = 1 To subUserArray_sa.Count
                Dim su As ESSa.User = subUserArray_sa.Item(i)
                tr = New TableRow
                tc = New TableCell
                Dim aTag As New System.Web.UI.HtmlControls.HtmlAnchor
                With aTag
                    .InnerText = Space(4) & su.Name & Space(4)
                    .Attributes.Add("style", "TEXT-DECORATION: none")
                End With
                With tc
                    .ID = "subtd" & i
                    .Controls.Add(aTag)
                    .Attributes.Add("onclick", "javascript:clksubtd('" & i & "','" & su.Id & "')")
                End With
                tr.Cells.Add(tc)
                t.Rows.Add(tr)
            Next
            subUserArray_sa = Nothing
        End If
    End Sub

    Protected WithEvents cboRptName As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtSpec As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtStartDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEndDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkRptName As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkSpec As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents txtDesc As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkDesc As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents divSub2 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents chkDate As System.Web.UI.HtmlControls.HtmlInputCheckBox

    '设置下属及相应的报表
    Public Sub setRts()
        Dim tmpACMgr As New ESSvr.ACMgr
        ' If connecting fails, the error is shown and the report dropdown stays empty.
        If Not tmpACMgr.connect(thisConn.Server, thisConn.DBName) Then
            ESWeb.errWindow.errDebug(Me, tmpACMgr.errNumber - vbObjectError, tmpACMgr.ErrDescription, True)

            tmpACMgr = Nothing
            Exit Sub
        End If
        Dim TemplateList As ESSvr.Templates = New ESSvr.Templates
        TemplateList = tmpACMgr.GetUserRTs(thisConn.UserId, -1, _
             CType(ESSvr.esTemplateType.esTT_REPORT, Short), ESSvr.esTemplateFlag.esTF_NONE, False, -1, "", -1, 0, Nothing)
        ' A Nothing result is treated as failure, and the error details are read back from the
        ' manager before it is released.
        If TemplateList Is Nothing Then
            ESWeb.errWindow.errDebug(Me, tmpACMgr.errNumber - vbObjectError, tmpACMgr.ErrDescription, True)
            tmpACMgr = Nothing
            Exit Sub
        End If
        tmpACMgr = Nothing

        Dim tmpTemplate As ESSvr.Template

        For Each tmpTemplate In TemplateList
            ' The template name is shown as the option text, and its Id becomes the value posted
            ' back.
            Dim item As New ListItem(tmpTemplate.Name, tmpTemplate.Id)
            cboRptName.Items.Add(item)
        Next
        TemplateList = Nothing
    End Sub

End Class
End Namespace
