' Checks for new messages for the user in the session connection and, when some have arrived,
' emits a client script that calls popmsg. Page_Init takes the resource manager from application
' state and the connection info from session. Page_Load fixes a polling interval on the first
' request. Once more seconds than that interval have passed since Session("lastTime"), Page_Load
' calls getMsgNum and then resets that timestamp. getMsgNum asks ESMgr for the count since the
' timestamp and escapes the returned text with JsString before embedding it in the script.
Imports ESSvr
Imports System.Resources
Imports System.Configuration
Imports System
Public Class currentMsg
    Inherits System.Web.UI.Page
    Public mRm As ResourceManager
    Private thisConn As inc.connInfo

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置用户代码以初始化页面
        '在 InitializeComponent() 调用前放置任何启动代码
        InitializeComponent()

        'Get the resources that have been set in Global.asax
        mRm = Application("RM")
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If

        ' When the session holds no connection, an empty connInfo is used so later member access
        ' does not hit Nothing; Page_Load still ends the response in that case.
        thisConn = If(Session("conn"), New inc.connInfo())

    End Sub

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without a session connection the response ends with nothing rendered, so getMsgNum is
        ' never reached.
        If Session("conn") Is Nothing Then
            Response.End()
            Exit Sub
        End If
        If Not Page.IsPostBack Then
            ' Seeding lastTime here means this load sees a difference of 0 seconds and queries
            ' nothing; the first check happens on a later load once the interval has passed.
            If Session("lastTime") Is Nothing Then
                Session("lastTime") = DateAndTime.Now
            End If
            ' The interval lives in ViewState, so it is computed on the first request and carried
            ' across postbacks; a numeric searchMsgTime setting overrides the default 60, then the
            ' value is clamped to 60..900 seconds, e.g. 30 becomes 60 and 1200 becomes 900.
            ViewState("SearchMsgTime") = 60
            If Not System.Configuration.ConfigurationSettings.AppSettings("searchMsgTime") Is Nothing AndAlso IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("searchMsgTime")) Then
                ViewState("SearchMsgTime") = System.Configuration.ConfigurationSettings.AppSettings("searchMsgTime")
            End If
            If ViewState("SearchMsgTime") < 60 Then ViewState("SearchMsgTime") = 60
            If ViewState("SearchMsgTime") > 900 Then ViewState("SearchMsgTime") = 900
        End If
        If Not mRm Is Nothing Then
            Page.DataBind()
        End If
        ' The test is strictly greater: with a 60-second interval, 61 seconds triggers a query but
        ' exactly 60 does not. getMsgNum runs before lastTime is reset because it reads the old
        ' timestamp as the start of the window.
        If DateDiff(DateInterval.Second, Session("lastTime"), DateAndTime.Now()) > ViewState("SearchMsgTime") Then
            getMsgNum()
            Session("lastTime") = DateAndTime.Now
        End If

    End Sub

    Public Sub getMsgNum()
        Dim intMsgSum As Integer = 0

        Dim oESMgr As ESSvr.ESMgr
        oESMgr = New ESSvr.ESMgr
        Dim errMsg As String = ""

        ' The count covers messages since the previous check time in Session("lastTime"); errMsg
        ' is passed in, and its value after the call is used as the popup body.
        oESMgr.connect(thisConn.Server, thisConn.DBName)
        intMsgSum = oESMgr.GetCurrentMsgNum(thisConn.UserId, Session("lastTime"), errMsg)
        ' Errors go to errDebug with vbObjectError subtracted from the error number, and no script
        ' is emitted.
        If oESMgr.errNumber <> 0 Then
            errDebug(Me, oESMgr.errNumber - vbObjectError, oESMgr.ErrDescription, True)
            oESMgr = Nothing
        Else
            oESMgr = Nothing
            errMsg = errMsg.Replace(vbCr, "<br>")

            If intMsgSum > 0 Then
                Dim showScript As String
                ' The first popmsg argument is resource 00311 formatted by rmFunc with the count;
                ' only errMsg passes through JsString.
                showScript = "popmsg(""" & rmFunc(mRm.GetString("00311"), intMsgSum.ToString()) & """,""" & JsString(errMsg) & """)"
                innerScript(Me, showScript, "JavaScript", "showMsgClientScript", False, 0)
            End If

        End If
    End Sub

    Private Shared Function JsString(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case "'"c
                    sb.Append("\'")
                Case """"c
                    sb.Append("\""")
                Case "<"c, ">"c, "&"c, ChrW(&H2028), ChrW(&H2029)
                    sb.AppendFormat("\u{0:x4}", AscW(c))
                Case Else
                    If AscW(c) < 32 Then
                        sb.AppendFormat("\u{0:x4}", AscW(c))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

End Class
