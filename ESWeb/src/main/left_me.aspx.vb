' Builds the left-hand personal menu. Page_Init loads the shared resource manager and the session
' connection, and Page_Load hands a label/label/URL array to Menu.ShowTree. The menu is only drawn
' when a session connection exists and is not working by replacer. Users whose PwdNoChange flag is
' set get only the agent-settings entry; others get the change-password entry first and the
' agent-settings entry second.
Namespace main
Public Class left_me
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
    Private KeyNameStyle As ESWeb.inc.esKeyNameForGet
    ''' <summary>
    ''' AndAlso in the check below keeps workByReplacer, which is read late-bound off the session
    ''' object, from being touched when no connection is stored.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            If Not mRm Is Nothing Then Page.DataBind()
        End If
        '在此处放置用户代码以初始化页面

        '检查用户是否有效
        If Not (Not Session("conn") Is Nothing AndAlso Not Session("conn").workByReplacer) Then
        Else
            Session("target") = "main"
            Dim _user As ESSa.User = thisConn.User

            '6。管理本机
            If _user.PwdNoChange Then
                ' The first index picks the field (0 and 1 are labels from resource keys, 2 is the
                ' target page, 3 is left unset) and the second picks the entry, so m(3, 0) holds
                ' exactly one entry.
                Dim m(3, 0) As String
                Dim intIndex As Integer = -1

                intIndex = intIndex + 1
                m(0, intIndex) = mRm.GetString("00576")
                m(1, intIndex) = mRm.GetString("00576")
                m(2, intIndex) = "../Agent/AgentSet.aspx"

                Dim ObjLeft As New ESWeb.inc.Menu
                ObjLeft.ShowTree(Me, m, 0)
                ObjLeft = Nothing
            Else
                ' Room for two entries; intIndex starts at -1, so the first increment writes
                ' column 0 and the second writes column 1.
                Dim m(3, 1) As String
                Dim intIndex As Integer = -1

                intIndex = intIndex + 1
                m(0, intIndex) = mRm.GetString("00012")
                m(1, intIndex) = mRm.GetString("00044")
                m(2, intIndex) = "../sa/chgPwd.aspx"

                intIndex = intIndex + 1
                m(0, intIndex) = mRm.GetString("00576")
                m(1, intIndex) = mRm.GetString("00576")
                m(2, intIndex) = "../Agent/AgentSet.aspx"

                Dim ObjLeft As New ESWeb.inc.Menu
                ObjLeft.ShowTree(Me, m, 0)
                ObjLeft = Nothing
            End If
        End If
    End Sub

End Class
End Namespace
