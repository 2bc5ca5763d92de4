' Builds the left-hand system-settings menu for administrators. Page_Init loads the shared
' resource manager and the session connection, and Page_Load ends the response at once for anyone
' without a session connection or administrator rights. Otherwise, unless the connection works by
' replacer, it passes Menu.ShowTree a two-entry array pointing at the defined-URL list and the
' style design page.
Namespace main
Public Class left_sys
    Inherits System.Web.UI.Page
    Public mRm As System.Resources.ResourceManager
    Public mName As String 'name of the resource file eg. rootname.en-US
    Private thisConn As inc.connInfo

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        mRm = Application("RM")
        mName = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower

        If mRm Is Nothing Then
            ESWeb.errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        Else
            'Create an instance of (or renew) a connection object
            thisConn = If(Session("conn"), New ESWeb.inc.connInfo)
        End If
    End Sub

    ''' <summary>
    ''' OrElse stops isAdministrator from being read when no connection is in the session, and
    ''' Response.End stops all further processing of the page.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            If Not mRm Is Nothing Then Page.DataBind()
        End If


        '在此处放置用户代码以初始化页面
        If Session("conn") Is Nothing OrElse Not thisConn.User.isAdministrator Then Response.End()

        '检查用户是否有效
        If Not (Not Session("conn") Is Nothing AndAlso Not Session("conn").workByReplacer) Then
        Else
            Session("target") = "main"
            '1。系统设置
            Dim m(3, 1) As String
            ' m(3, 1) holds two entries, each with two resource-key labels in fields 0 and 1 and
            ' the target page in field 2.
            Dim intIndex As Integer = -1

            intIndex = intIndex + 1
            m(0, intIndex) = mRm.GetString("00488")
            m(1, intIndex) = mRm.GetString("00489")
            m(2, intIndex) = "../sys/DefinedUrlList.aspx"

            intIndex = intIndex + 1
            m(0, intIndex) = mRm.GetString("00512")
            m(1, intIndex) = mRm.GetString("00508")
            m(2, intIndex) = "../sa/styledesign.aspx"

            Dim ObjLeft As New ESWeb.inc.Menu
            ObjLeft.ShowTree(Me, m, 0)
            ObjLeft = Nothing
        End If
    End Sub

End Class
End Namespace
