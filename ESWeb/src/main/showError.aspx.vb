Namespace main
Public Class showError
    Inherits System.Web.UI.Page


#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblDesc As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumber As System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblError As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Resource manager from Application("RM"); Page_Load runs data binding only when it is
    ''' present.
    ''' </summary>
    Public mRm As System.Resources.ResourceManager

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '此调用是 Web 窗体设计器所必需的。
        InitializeComponent()
        '在此处放置初始化页的用户代码
        mRm = CType(Application("RM"), System.Resources.ResourceManager)
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Shows the error number and message passed in the query string; both are HTML-encoded, then
    ''' the encoded &lt;p&gt; tag is turned back into markup and each CRLF into two &lt;br&gt; tags,
    ''' so only those two pieces of formatting reach the page.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not mRm Is Nothing Then
            Page.DataBind()
        End If
        Me.lblNumber.Text = Server.HtmlEncode(Request.QueryString("errNumber"))
        ' Appending "" turns a missing errMessage into an empty string before encoding.
        Me.lblError.Text = Server.HtmlEncode(Request.QueryString("errMessage") & "").Replace("&lt;p&gt;", "<p>").Replace(vbCrLf, "<br><br>")
        Me.lblDesc.Text = mRm.GetString("00070")
    End Sub

End Class
End Namespace
