' Sets up a page that gathers the current database connection and localized label text, then
' writes the connection details into hidden fields on the first request. Page_Init reads shared
' resources from Application state and the connection and book data from Session. Page_Load then
' copies that connection into the form.
Option Strict Off

Namespace Appfunc
Public Class saveByXl
    Inherits System.Web.UI.Page
    Public mRm As Resources.ResourceManager
    Public mName As String
    Dim thisConn As inc.connInfo
    Dim thisBookData As inc.bookData
    Dim mhBookDatas As Hashtable
    '*******************************************************
    '函数：Page_Init
    '用途：设置页面资源
    '参数：sender As System.Object, e As System.EventArgs
    '返回值：无
    '*******************************************************
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '此调用是 Web 窗体设计器所必需的
        InitializeComponent()
        ' The resource manager is shared application-wide; when it is absent an error page is
        ' shown and the session connection and labels are left unset.
        mRm = CType(Application("RM"), Resources.ResourceManager)
        ' Lower-cased so culture names compare consistently, e.g. "zh-CN" becomes "zh-cn".
        mName = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower
        If mRm Is Nothing Then
            Call errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True) 'MAG020000
        Else
            '设置联接
            thisConn = CType(Session("conn"), inc.connInfo)
            ' When the session has no book data, mhBookDatas stays Nothing.
            If Not Session("bookDatas") Is Nothing Then
                mhBookDatas = CType(Session("bookDatas"), Hashtable)
            End If
            '初始化标题
            l1.Text = mRm.GetString("00190")
            l2.Text = mRm.GetString("00191")
            l3.Text = mRm.GetString("00192")
            l4.Text = mRm.GetString("00193")
            l5.Text = mRm.GetString("00194")
        End If
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        If Not IsPostBack Then
            ' Only the session entry is checked here; thisConn was already taken from it in
            ' Page_Init.
            If Session("conn") Is Nothing Then
                Call errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                ' Binding still runs before leaving, so the error page renders its bound
                ' expressions.
                Me.DataBind()
                Exit Sub
            End If
            ' These hidden inputs render the user, connection, server and database names into the
            ' page, where client-side code and later postbacks can read them.
            txtUserId.Value = thisConn.UserId
            txtConnId.Value = thisConn.ConnId
            hidServerName.Value = thisConn.Server
            hidDbName.Value = thisConn.DBName
            DataBind()
        Else

        End If
    End Sub

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Protected WithEvents hidUrl1 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidNameXml As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidServerName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidDbName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents l1 As System.Web.UI.WebControls.Label
    Protected WithEvents l2 As System.Web.UI.WebControls.Label
    Protected WithEvents l3 As System.Web.UI.WebControls.Label
    Protected WithEvents l4 As System.Web.UI.WebControls.Label
    Protected WithEvents l5 As System.Web.UI.WebControls.Label
    Protected WithEvents txtUserId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtConnId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidK As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidBookXml As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidFsXml As System.Web.UI.HtmlControls.HtmlInputHidden

End Class
End Namespace
