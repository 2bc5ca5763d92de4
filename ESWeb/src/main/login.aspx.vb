Namespace main
Public Class Login
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared resource manager taken from Application("RM") in Page_Init; every localized message
    ''' below is looked up through it by string key, and Page.DataBind is run only when it is set.
    ''' </summary>
    Public mRm As System.Resources.ResourceManager
    ''' <summary>
    ''' Lower-cased name of the current thread's UI culture, e.g. a culture of zh-CN is stored as
    ''' zh-cn.
    ''' </summary>
    Public mName As String

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '此调用是 Web 窗体设计器所必需的。
        InitializeComponent()
        '在此处放置初始化页的用户代码
        mRm = CType(Application("RM"), System.Resources.ResourceManager)
        mName = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower()
        ' When the application-level resource manager is missing, errDebug reports error -32 and
        ' initialization stops early.
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If
    End Sub

#End Region

    Protected WithEvents txtUid As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPwd As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
    Protected WithEvents txtServerName As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Connection details that submit fills in (server string, database name) and, on the
    ''' expired-password path, stores in Session("conn").
    ''' </summary>
    Dim thisConn As inc.connInfo
    ''' <summary>
    ''' Grid style values that loadGridStyle copies from the database and publishes in
    ''' Session("GridStyleStructure").
    ''' </summary>
    Dim thisstyle As inc.styleInfo = New inc.styleInfo
    Protected WithEvents Requiredfieldvalidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents chkDBName As System.Web.UI.WebControls.CheckBox
    Protected WithEvents rfvUid As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents p As System.Web.UI.WebControls.Panel
    Protected WithEvents trDBServer As System.Web.UI.HtmlControls.HtmlTableRow

    ''' <summary>
    ''' True when this page's own form is used; Page_Load sets it False for requests that arrive
    ''' with a referrer, which makes doError report through an error window and a history.back
    ''' script instead of lblStatus. Being a page field, it starts True on every request, btnSubmit
    ''' postbacks included.
    ''' </summary>
    Dim mbLocal As Boolean = True
    ''' <summary>
    ''' Passed to loginAuth as its LDAP flag; only the uid query string path sets it True.
    ''' </summary>
    Dim mbUseLDAP As Boolean = False

    '********************************************************************************
    '函数名称 : Page_Load 
    '********************************************************************************
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' All first-load work happens here: ending a previous session, choosing the database
        ' server and handling logins handed over from another page; postbacks only reach
        ' btnSubmit_Click.
        If Not Me.IsPostBack Then
            Dim reg As Microsoft.Win32.RegistryKey
            ' An existing Session("conn") means a session is still open: a log entry built from
            ' the Session("goOp") element is written, the server-side session with that ConnId is
            ' terminated and the entry cleared, so the new login starts from nothing.
            If Not Session("conn") Is Nothing Then
                thisConn = CType(IIf(Session("conn") Is Nothing, New inc.connInfo, Session("conn")), inc.connInfo)
                Dim ep As Xml.XmlElement = Session("goOp")
                Dim oMgr As New ESSvr.ESMgr
                If Not oMgr.addLog(ep.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") & " - " & mRm.GetString("00211"), mRm.GetString("00210")) Then
                End If
                oMgr = Nothing
                Dim SA2 As New ESSa.Sessions
                SA2.connect(thisConn.Server, "")
                SA2.Terminate(thisConn.ConnId)
                SA2 = Nothing
                thisConn.ConnId = Nothing
                Session("conn") = Nothing
            End If
            Dim sDbServer As String = ""
            If Not mRm Is Nothing Then
                ' Data binding is skipped when the resource manager failed to load.
                Page.DataBind()
            End If
            ' The database server row is hidden when ShowDBServer is "0" or empty; when the key is
            ' absent the row stays visible.
            If Not System.Configuration.ConfigurationSettings.AppSettings.Item("ShowDBServer") Is Nothing Then
                If System.Configuration.ConfigurationSettings.AppSettings.Item("ShowDBServer") = "0" Or System.Configuration.ConfigurationSettings.AppSettings.Item("ShowDBServer") = "" Then
                    trDBServer.Style.Clear()
                    trDBServer.Style.Add("display", "none")
                End If
            End If

            ' Server name precedence: the DBServer value under this registry key, then a non-empty
            ' DBServer app setting, then, for posts from another page, a non-empty trimmed
            ' txtServer field; e.g. registry "srvA" and setting "srvB" fill the box with "srvB".
            reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Cynoren\Excel Server", False)
            If Not reg Is Nothing Then
                sDbServer = CStr(reg.GetValue("DBServer"))
                reg.Close()
            End If
            reg = Nothing
            If Not System.Configuration.ConfigurationSettings.AppSettings.Item("DBServer") Is Nothing Then

                If System.Configuration.ConfigurationSettings.AppSettings.Item("DBServer") <> "" Then
                    sDbServer = System.Configuration.ConfigurationSettings.AppSettings.Item("DBServer")
                End If
            End If
            txtServerName.Text = sDbServer
            Dim sPrev As String = ""
            ' A referrer marks the request as coming from another page; without one the page
            ' simply shows its own form.
            If Not Request.UrlReferrer Is Nothing Then
                sPrev = Request.UrlReferrer.AbsoluteUri
            End If

            If sPrev <> "" Then
                mbLocal = False
                ' Hiding panel p keeps the local form out of view when the login is driven by the
                ' referring page.
                p.Visible = False
                If Not Request.QueryString("uid") Is Nothing Then
                    mbUseLDAP = True
                    Dim bFrom As Boolean = False
                    If sPrev.IndexOf("?") > 0 Then
                        sPrev = sPrev.Substring(0, sPrev.IndexOf("?"))
                    End If
                    If Not System.Configuration.ConfigurationSettings.AppSettings.Item("receivedUrl") Is Nothing Then
                        If System.Configuration.ConfigurationSettings.AppSettings.Item("receivedUrl").Length > 0 Then
                            Dim sUrl As String = System.Configuration.ConfigurationSettings.AppSettings.Item("receivedUrl")
                            For i As Integer = 0 To UBound(sUrl.Split("|"))
                                If sUrl.Split("|")(i).ToString.ToLower = sPrev.ToLower Then
                                    bFrom = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If


                    ' A referrer that matched no entry gets resource string 00023, a fixed text
                    ' and the referrer itself, and the login stops.
                    If bFrom = False Then
                        doError(mRm.GetString("00023") & "来源不正确。" & sPrev)
                        Exit Sub
                    End If

                    ' Empty password with mbUseLDAP True, against the server chosen from registry
                    ' and settings only.
                    submit(Request.QueryString("uid"), "", sDbServer)
                    Exit Sub
                End If
                ' Otherwise the referring page is expected to post txtUser, txtPwd and optionally
                ' txtServer. mbLocal is already False here, so the post is always submitted; a
                ' missing txtUser arrives as Nothing, which VB compares equal to "", so submit
                ' reports the empty-user error.
                If Not Request.Form("txtUser") Is Nothing Then
                    If Request.Form("txtUser") <> "" Then
                        mbLocal = False
                    End If
                End If
                If mbLocal = False Then
                    If Not Request.Form("txtServer") Is Nothing Then
                        If Request.Form("txtServer").Trim <> "" Then
                            sDbServer = Request.Form("txtServer").Trim
                        End If
                    End If
                    submit(Request.Form("txtUser"), Request.Form("txtPwd"), sDbServer)
                End If

            End If
        End If
    End Sub

    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        ' The local form's fields are passed as they are; on this postback mbLocal and mbUseLDAP
        ' keep their defaults (True, False), so errors land in lblStatus.
        submit(txtUid.Text, txtPwd.Text, txtServerName.Text)
    End Sub

    ''' <summary>
    ''' Authenticates sUid against sDBServer and, on success, registers a client script that moves
    ''' the top window on; each failure goes through doError or errDebug and leaves the method
    ''' early.
    ''' </summary>
    Public Sub submit(ByVal sUid As String, ByVal sPwd As String, Optional ByVal sDBServer As String = "")
        If sUid = "" Then
            doError(mRm.GetString("00023") & mRm.GetString("00022"))
            Exit Sub
        End If
        Dim sPort As String = ""
        ' A non-empty Port setting is appended after a comma, e.g. server db1 with Port 1433 gives
        ' db1,1433.
        thisConn.Server = sDBServer
        If Not System.Configuration.ConfigurationSettings.AppSettings.Item("Port") Is Nothing Then
            If System.Configuration.ConfigurationSettings.AppSettings.Item("Port") <> "" Then
                thisConn.Server = sDBServer & "," & System.Configuration.ConfigurationSettings.AppSettings.Item("Port")
            End If
        End If
        Try
            ' getDbPwd's result replaces the server string used by every later connect; any
            ' exception it throws is shown as the error message and stops the login.
            thisConn.Server = getDbPwd(thisConn.Server, mRm, Me)

        Catch ex As Exception
            doError(ex.Message)
            Exit Sub
        End Try

        ' DBName stays empty unless chkDBName is ticked, which selects ESSample.
        thisConn.DBName = ""
        If chkDBName.Checked = True Then
            thisConn.DBName = "ESSample"
        End If

        Dim oUser As New ESSa.User
        If oUser.connect(thisConn.Server, thisConn.DBName) = False Then
            doError(mRm.GetString("00023") + oUser.errDescription)
            oUser = Nothing
            Exit Sub
        End If
        Dim sUserClientAddr As String = Request.UserHostAddress
        If sUserClientAddr = "127.0.0.1" Then
            sUserClientAddr = ""
            Dim hostinfo As System.Net.IPHostEntry = System.Net.Dns.GetHostByName(System.Environment.MachineName) '获取主机信息
            Dim ipadaresses As System.Net.IPAddress() = System.Net.Dns.Resolve(System.Environment.MachineName).AddressList
            For iCount As Integer = 0 To hostinfo.AddressList.Length - 1
                sUserClientAddr = sUserClientAddr & "|" & hostinfo.AddressList(iCount).ToString()
            Next
            sUserClientAddr = sUserClientAddr.Substring(1)
            ipadaresses = Nothing
        End If
        Dim sSessionsID As String = ""
        ' Filled by loginAuth together with sSessionsID; the value 1 selects the branch that ends
        ' the new session.
        Dim iTimes As Short
        Try

            With oUser
                ' A false result shows loginAuth's errDescription after 00023; an exception is
                ' instead reported through errDebug as error -229 with its message, source and
                ' stack trace.
                If .loginAuth(sUid, sPwd, sSessionsID, 0, 0, Nothing, iTimes, False, mbUseLDAP, sUserClientAddr, Nothing, 0) = False Then
                    doError(mRm.GetString("00023") + oUser.errDescription)
                    oUser = Nothing
                    Exit Sub
                End If
            End With
        Catch exp As System.Exception
            errWindow.errDebug(Me, -229, exp.Message + exp.Source + exp.StackTrace, True)
            oUser = Nothing
            Exit Sub
        End Try

        ' With iTimes 1, the server session just created is terminated and the ASP.NET session
        ' abandoned when an id was returned, and only the generic message 00023 is shown.
        If iTimes = 1 Then
            If sSessionsID <> "" Then
                Dim SA As ESSa.Sessions
                SA = New ESSa.Sessions
                SA.connect(thisConn.Server, "")
                SA.Terminate(sSessionsID)
                SA = Nothing
                Session.Abandon()
            End If
            doError()
            oUser = Nothing
        Else
            ' With validDay and uType both 0, the login is completed, its server session ended at
            ' once, the connection stored in Session("conn") and a chgPwd.aspx?exp=1 window
            ' opened; the page itself does not move on.
            If oUser.validDay = 0 And oUser.uType = 0 Then
                publicCls.login(thisConn, oUser, sSessionsID, False, Me, mRm, sUserClientAddr)
                Dim SA As ESSa.Sessions
                SA = New ESSa.Sessions
                SA.connect(thisConn.Server, "")
                SA.Terminate(sSessionsID)
                SA = Nothing
                doError(mRm.GetString("00023") & mRm.GetString("00289"))
                Session("conn") = thisConn
                errWindow.innerScript(Me, "window.open('../sa/chgPwd.aspx?exp=1','resetpwd','toolbar=0,location=0,status=0,menubar=0,scrollbars=0,resizable=0,width=400,height=320');", "JavaScript", "chkpwd", False, 1)
                Exit Sub
            End If
            ' Default destination is frameset.aspx in the top window; selectReplacer.aspx replaces
            ' it when the posted chkWorkByReplacer box is "on" and AgentSet.GetClients returns a
            ' non-empty list for this user.
            Dim ScriptString As String = "window.top.location.href='frameset.aspx'"
            Dim bWorkByReplacer As Boolean = False
            If Not Request.Form("chkWorkByReplacer") Is Nothing Then
                If Request.Form("chkWorkByReplacer") = "on" Then
                    Dim agSet As New ESSvr.AgentSet
                    agSet.connect(thisConn.Server, thisConn.DBName)
                    Dim sReplacer As String = ""
                    agSet.GetClients(oUser.Id, sReplacer)
                    If Not sReplacer.Length = 0 Then
                        ScriptString = "window.top.location.href='selectReplacer.aspx'"
                        bWorkByReplacer = True
                    End If

                End If
            End If
            errWindow.innerScript(Me, ScriptString, "JavaScript", "showMsgClientScript", True, 0)
            ' The fourth argument is False only when selectReplacer.aspx is the next page.
            publicCls.login(thisConn, oUser, sSessionsID, Not bWorkByReplacer, Me, mRm, sUserClientAddr)
        End If
    End Sub

    ''' <summary>
    ''' Shows sError, or resource string 00023 when none is given: requests that came from another
    ''' page get an error window plus a script that steps the browser back, direct use of the form
    ''' gets the text in lblStatus.
    ''' </summary>
    Public Sub doError(Optional ByVal sError As String = "")
        If sError = "" Then
            sError = mRm.GetString("00023")
        End If
        If mbLocal = False Then
            errWindow.errDebug(Me, -1, sError, True)
            errWindow.innerScript(Me, "window.history.back();", "JavaScript", "error", False, 1)
        Else
            lblStatus.Text = sError
        End If
    End Sub

    ''' <summary>
    ''' Copies the database's grid style settings into thisstyle and stores it in
    ''' Session("GridStyleStructure"); a failed connect or a false ReturnValue leaves that session
    ''' entry untouched.
    ''' </summary>
    Private Function loadGridStyle()
        Dim gs As New ESWCom.DataGridStyle
        If Not gs.connect(thisConn.Server, thisConn.DBName) Then Exit Function
        If Not gs.ReturnValue Then Exit Function

        ' Values prefixed T fill the th and plain set fields, values prefixed C fill the H fields
        ' and the colour and paging fields below.
        thisstyle.thBgColor = gs.Tbcolor 'TD内的背景颜色
        thisstyle.thbgFontColor = gs.Tfcolor 'TD内的字体颜色
        thisstyle.thbgFontName = gs.Tfname '字体
        thisstyle.thbgFontSize = gs.Tfsize '字体大小
        thisstyle.theight = gs.TFheight  '表格高度

        thisstyle.setBold = gs.TFbold  '1=应用 0=不用
        thisstyle.setItalic = gs.TFitalic
        thisstyle.setOverline = gs.TFoverline
        thisstyle.setUnderline = gs.TFunderline
        thisstyle.setStrikeout = gs.TFstrikeout
        thisstyle.setClrj = gs.TFclrj

        thisstyle.HbgColor = gs.Cbcolor
        thisstyle.HbgFontColor = gs.Cfcolor
        thisstyle.HbgFontName = gs.Cfname
        thisstyle.HbgFontSize = gs.Cfsize
        thisstyle.Htheight = gs.CFheight


        thisstyle.setHBold = gs.CFbold
        thisstyle.setHItalic = gs.CFitalic
        thisstyle.setHOverline = gs.CFoverline
        thisstyle.setHUnderline = gs.CFunderline
        thisstyle.setHStrikeout = gs.CFstrikeout
        thisstyle.setHClrj = gs.CFclrj
        thisstyle.setHWeight = gs.CFwidthFlag

        thisstyle.thselBgColor = gs.CFselect
        thisstyle.thoverColor = gs.CFover
        ' The out colour is Cbcolor, the same value already given to HbgColor.
        thisstyle.thoutColor = gs.Cbcolor
        thisstyle.turnColor1 = gs.CFturnOne
        thisstyle.turnColor2 = gs.CFturnTwo
        thisstyle.turnflag = gs.CFstyleFlag

        thisstyle.pageSize = gs.CFrownum

        Session("GridStyleStructure") = thisstyle

    End Function

End Class
End Namespace
