' Shows a password change form for the user held in the session connection and, on submit, changes
' the password and writes a log entry to the server. Page_Init loads the resource manager, the
' connection and the label texts. Page_Load then decides which parts are shown, and btnOk_Click
' does the change using the thisConn set in Page_Init.
Namespace sa
Public Class chgPwd
    Inherits System.Web.UI.Page
    Public mName As String
    Public mRm As Resources.ResourceManager
    Dim thisConn As inc.connInfo
    Protected WithEvents txtOldPwd As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNewPwd As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNewPwd1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
    Protected WithEvents btnOk As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents lbl As System.Web.UI.WebControls.Label
    Protected WithEvents lblCannotchgPwd As System.Web.UI.WebControls.Label
    Protected WithEvents t As System.Web.UI.HtmlControls.HtmlTable

#Region " Web 窗体设计器生成的代码 "
    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 该方法调用是 Web 窗体设计器所必需的。
        '不要使用代码编辑器修改它。
        InitializeComponent()
        '当地语言处理
        mRm = Application("RM")
        mName = Threading.Thread.CurrentThread.CurrentUICulture.Name.toLower
        If mRm Is Nothing Then
            errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If
        ' With no session connection a new connInfo is used; Page_Load stops those requests before
        ' the form can be used.
        thisConn = IIf(Session("conn") Is Nothing, New inc.connInfo, Session("conn"))
        '载入翻译
        lbl.Text = mRm.GetString("00288")
        lblCannotchgPwd.Text = mRm.GetString("00294")
    End Sub
#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lbl.Visible = False
        lblCannotchgPwd.Visible = False
        ' Binding still runs so the page renders with the error, but the button is hidden so no
        ' change can be posted.
        If Session("conn") Is Nothing Then
            errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
            Me.DataBind()
            btnOk.Visible = False
            Exit Sub
        End If
        If Not IsPostBack Then
            If Not mRm Is Nothing Then
                DataBind()
            End If
        End If
        ' Sessions working by replacer see the form without the button.
        If Session("conn") Is Nothing OrElse Session("conn").workByReplacer Then
            btnOk.Visible = False
            Exit Sub
        End If
        ' Users of type 1 get the cannot-change message, and the whole form table is hidden.
        If Not (thisConn.User Is Nothing) AndAlso thisConn.User.uType = 1 Then
            lblCannotchgPwd.Visible = True
            t.Visible = False
            Exit Sub
        End If
        ' exp=1 shows the lbl text loaded from resource 00288.
        If Not Request.QueryString("exp") Is Nothing Then
            If CDbl(Request.QueryString("exp")) = 1 Then lbl.Visible = True
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.ServerClick
        ' The two new-password boxes must match before the user object is asked to change
        ' anything.
        If txtNewPwd.Text <> txtNewPwd1.Text Then
            lblStatus.Text = mRm.GetString("00059")
        Else
            Dim fuser As ESSa.User = thisConn.User
            If fuser.chgPwd(txtOldPwd.Text, txtNewPwd.Text) Then
                lblStatus.Text = mRm.GetString("00060")
                Dim goOp As Xml.XmlElement
                Dim gostr As String
                ' The logged operation text is the session goOp element's XML, or empty when there
                ' is none.
                If Session("goOp") Is Nothing Then
                    gostr = ""
                Else
                    goOp = Session("goOp")
                    gostr = goOp.OuterXml
                End If
                Dim mgr As New ESSvr.ESMgr
                mgr.connect(thisConn.Server, thisConn.DBName, "")
                If Not mgr.addLog(gostr, ESServerLogType.Normal, mRm.GetString("00290") & " - " & mRm.GetString("00044"), mRm.GetString("00044")) Then
                    ' Removes the vbObjectError offset from the manager's error number before
                    ' reporting.
                    errDebug(Me, mgr.errNumber - vbObjectError, mgr.errDescription, True)
                End If
                mgr = Nothing
            Else
                ' On failure the user object's own error text is shown.
                lblStatus.Text = fuser.errDescription
            End If
        End If
    End Sub
End Class
End Namespace
