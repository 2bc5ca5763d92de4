Imports System.Resources
Imports Microsoft.Web.UI.WebControls
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32
Imports System.Net
Imports System.Web.UI.WebControls

Public Class index
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Native entry point from an unmanaged DLL, with every argument passed ByRef as a string.
    ''' submit treats a return of 0 as success and formats any other value into the error message.
    ''' The third argument receives the path of the site's bin folder.
    ''' </summary>
    Private Declare Function OtpAuth Lib "ESOtpAuth.dll" (ByRef uid As String, ByRef pwd As String, Optional ByRef cfgFillFullPath As String = "") As Short
    ''' <summary>
    ''' Shared resource manager read from application state in Page_Init. Every user-facing message
    ''' is looked up from it by key. If it is Nothing, the GetString calls in submit and doError
    ''' throw a NullReferenceException.
    ''' </summary>
    Public mRm As ResourceManager
    ''' <summary>
    ''' Lower-cased name of the current thread's UI culture, set in Page_Init before the resource
    ''' check.
    ''' </summary>
    Public mName As String

    Protected WithEvents txtUid As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPwd As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSubmit As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtServerName As System.Web.UI.WebControls.TextBox
    Protected WithEvents Requiredfieldvalidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents trChkDBName As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents chkDBName As System.Web.UI.WebControls.CheckBox
    Protected WithEvents rfvUid As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
    Protected WithEvents trDBServer As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trDBServer1 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblNotice As System.Web.UI.WebControls.Label
    Protected WithEvents upPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents allPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents downPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pList As System.Web.UI.WebControls.Panel
    Protected WithEvents pnlNoticeList As System.Web.UI.WebControls.Panel
    Protected WithEvents p As System.Web.UI.WebControls.Panel
    Protected WithEvents pnlVerifyCode As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Nothing in this class sets this to False, so doError always writes the message into
    ''' lblStatus rather than going through errWindow and history.back.
    ''' </summary>
    Private mbLocal As Boolean = True
    ''' <summary>
    ''' Connection info for the login attempt. On the first load it is taken from Session("conn") so
    ''' the earlier login can be logged out. In submit its Server and DBName are filled in, then it
    ''' is stored in Session("conn") on the password-change path and passed to publicCls.login.
    ''' </summary>
    Private thisConn As inc.connInfo
    '得到登陆后是否更换用户
    Protected WithEvents trchkWorkByReplacer As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents chkWorkByReplacer As System.Web.UI.WebControls.CheckBox
    Private thisstyle As inc.styleInfo = New inc.styleInfo

    Protected WithEvents pnlUseOtpAuth As System.Web.UI.WebControls.Panel
    Protected WithEvents txtOtpAuth As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkOtpAuth As System.Web.UI.WebControls.CheckBox

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs before Page_Load, so mRm and mName are ready for data binding and for the messages used
    ''' in every later step. mName is assigned even when the resources are missing.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器需要该方法调用
        '不要使用代码编辑器修改它。
        InitializeComponent()
        ' Application state is shared by all requests, so every page request reads the same
        ' resource manager instance.
        mRm = Application("RM")
        mName = Thread.CurrentThread.CurrentUICulture.Name.ToLower()
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Compared numerically with the first comma-separated field of the verifyCodeAtLogin setting:
    ''' nShow is 0 and yShow is 1. For example, "1,..." turns on the verification-code panel.
    ''' </summary>
    Enum vfshowList
        nShow
        yShow
    End Enum

    ''' <summary>
    ''' On a first request this ends any existing login and session, then builds the form from
    ''' AppSettings. It sets the OTP panel, the server and sample rows, and the server name from
    ''' config or the registry. It also handles the registration link, the remembered user id, the
    ''' client scripts for validation and verification code, the notices, the news and the replacer
    ''' option. A postback only keeps the OTP textbox in step with its checkbox.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            ' Binding expressions are evaluated only when the resources loaded, because a missing
            ' mRm was already reported in Page_Init.
            If Not mRm Is Nothing Then Page.DataBind()
            ' An existing connection in the session is restored and logged out before the session
            ' is abandoned, so opening the login page again ends a previous login.
            If Not Session("conn") Is Nothing Then
                thisConn = CType(Session("conn"), inc.connInfo)
                logout(Me, mRm)
            End If
            Session.Abandon()

            Dim dbserver As String = ""
            '设置是否使用OpgAuth 动态密码
            If Not System.Configuration.ConfigurationSettings.AppSettings("useOtpAuth") Is Nothing Then
                ' Only the exact value "1" turns on OTP. Any other value, or a missing key, hides
                ' the panel and unchecks the box.
                If System.Configuration.ConfigurationSettings.AppSettings("useOtpAuth") = "1" Then
                    pnlUseOtpAuth.Visible = True
                    ' With OTP on but no ESWeb cookie, the checkbox and textbox keep the state set
                    ' in the page markup.
                    If Not Request.Cookies("ESWeb") Is Nothing Then
                        ' The OtpAuth subkey is written at the end of submit, so the user's last
                        ' OTP choice is remembered between visits.
                        If Request.Cookies("ESWeb")("OtpAuth") <> Nothing AndAlso Request.Cookies("ESWeb")("OtpAuth") = "1" Then
                            chkOtpAuth.Checked = True
                            txtOtpAuth.Style("display") = ""
                        Else
                            chkOtpAuth.Checked = False
                            txtOtpAuth.Style("display") = "none"
                        End If
                    End If

                Else
                    pnlUseOtpAuth.Visible = False
                    chkOtpAuth.Checked = False
                    txtOtpAuth.Style("display") = "none"
                End If
            Else
                pnlUseOtpAuth.Visible = False
                chkOtpAuth.Checked = False
                txtOtpAuth.Style("display") = "none"
            End If


            '应用配置Server
            If Not System.Configuration.ConfigurationSettings.AppSettings("ShowDBServer") Is Nothing Then
                ' "0" or an empty value hides both DB server rows. A missing key leaves them
                ' shown.
                If System.Configuration.ConfigurationSettings.AppSettings("ShowDBServer") = "0" Or System.Configuration.ConfigurationSettings.AppSettings("ShowDBServer") = "" Then
                    trDBServer.Style.Clear()
                    trDBServer.Style.Add("display", "none")
                    trDBServer1.Style.Clear()
                    trDBServer1.Style.Add("display", "none")
                End If
            End If
            If Not System.Configuration.ConfigurationSettings.AppSettings("ShowSampleDB") Is Nothing Then
                If System.Configuration.ConfigurationSettings.AppSettings("ShowSampleDB") = "0" Or System.Configuration.ConfigurationSettings.AppSettings("ShowSampleDB") = "" Then
                    chkDBName.Visible = False
                End If
            End If
            ' The server name comes from the DBServer setting when it is non-empty. Otherwise it
            ' is the DBServer value under the registry key below.
            If Not System.Configuration.ConfigurationSettings.AppSettings("DBServer") Is Nothing Then
                If System.Configuration.ConfigurationSettings.AppSettings("DBServer") <> "" Then
                    dbserver = System.Configuration.ConfigurationSettings.AppSettings("DBServer")
                End If
            End If
            If dbserver = "" Then
                Dim rg As RegistryKey
                Try
                    rg = Registry.LocalMachine.OpenSubKey("SOFTWARE\Cynoren\Excel Server", False)
                    If Not rg Is Nothing Then
                        ' A missing registry value yields Nothing, which VB treats as equal to "".
                        ' In that case the textbox stays empty, and both the registration check
                        ' and initNoticeList are skipped.
                        dbserver = rg.GetValue("DBServer")
                        rg.Close()
                    End If
                    rg = Nothing
                Catch ex As Exception
                    errWindow.errDebug(Me, -121, ex.Message, True)
                End Try
            End If
            ' The textbox holds the bare server name. The port is appended separately wherever a
            ' connection is built, including in submit after postback.
            txtServerName.Text = dbserver

            '是否允许用户注册
            If dbserver <> "" Then
                If Not System.Configuration.ConfigurationSettings.AppSettings("Port") Is Nothing Then
                    If System.Configuration.ConfigurationSettings.AppSettings("Port") <> "" Then
                        ' For example, DBServer "db1" and Port "1500" give "db1,1500" before
                        ' getDbPwd is applied.
                        dbserver = dbserver & "," & System.Configuration.ConfigurationSettings.AppSettings("Port")
                    End If
                End If
                Try
                    ' This is the same getDbPwd step used in submit and initNoticeList, so all
                    ' three build the connect string the same way.
                    dbserver = getDbPwd(dbserver, mRm, Me)
                    Dim oRegHome As New ESSa.Home
                    oRegHome.connect(dbserver, "")
                    Dim allowReg As Boolean = oRegHome.allowRegUser
                    oRegHome = Nothing
                    Dim regScript As String = ""
                    ' The script toggles the element with id "re". Because the Catch below is
                    ' empty, any connect failure leaves that element at its markup default without
                    ' a message.
                    If allowReg Then
                        regScript = "document.all(""re"").style.display='inline'"
                    Else
                        regScript = "document.all(""re"").style.display='none'"
                    End If
                    innerScript(Me, regScript, "JavaScript", "showMsgClientScript", False, 1)
                Catch ex As Exception
                End Try
            End If

            '从cookie中读取用户id
            If System.Configuration.ConfigurationSettings.AppSettings("saveLogin") Is Nothing OrElse System.Configuration.ConfigurationSettings.AppSettings("saveLogin") = "1" Then
                If Not Request.Cookies("ESWeb") Is Nothing Then
                    If Request.Cookies("ESWeb")("userName") <> Nothing AndAlso Request.Cookies("ESWeb")("userName") <> "" Then
                        txtUid.Text = Server.UrlDecode(Request.Cookies("ESWeb")("userName"))
                    End If
                End If
            End If

            '要不要验证码
            Dim vfres As Integer = 0
            Try
                Dim vfrest As String = System.Configuration.ConfigurationSettings.AppSettings("verifyCodeAtLogin")
                ' A missing key makes vfrest Nothing, which equals both vbNullString and "", so
                ' the check is skipped. A non-numeric first field makes CInt throw, and the Catch
                ' falls back to nShow.
                If vfrest <> vbNullString Or vfrest <> "" Then
                    Dim words As String() = vfrest.Split(",")
                    If CInt(words(0)) = vfshowList.yShow Then
                        vfres = vfshowList.yShow
                    End If
                End If
            Catch ex As Exception
                vfres = vfshowList.nShow
            End Try
            If vfres = vfshowList.yShow Then
                pnlVerifyCode.Visible = True
                ' The button runs ASP.NET client validation when it exists, then hides itself so
                ' it cannot be clicked twice. Enter in either textbox validates and posts back as
                ' btnSubmit. This branch also requires the page's onCheckVfCode to return true.
                btnSubmit.Attributes.Add("onclick", "javascript:{if (typeof(Page_ClientValidate) != 'function' ||  Page_ClientValidate()) {if (!onCheckVfCode()){ return false;};this.style.visibility = 'hidden'}}")
                txtUid.Attributes.Add("onkeydown", "if(event.keyCode==13){if (typeof(Page_ClientValidate) != 'function' ||  Page_ClientValidate()){if (!onCheckVfCode()){ return false;}else{ __doPostBack('btnSubmit','');}}}")
                txtPwd.Attributes.Add("onkeydown", "if(event.keyCode==13){if (typeof(Page_ClientValidate) != 'function' ||  Page_ClientValidate()) {if (!onCheckVfCode()){ return false;}else{ __doPostBack('btnSubmit','');}}}")
            Else
                pnlVerifyCode.Visible = False
                btnSubmit.Attributes.Add("onclick", "javascript:{if (typeof(Page_ClientValidate) != 'function' ||  Page_ClientValidate()) {this.style.visibility = 'hidden'}} ")
                txtUid.Attributes.Add("onkeydown", "if(event.keyCode==13){if (typeof(Page_ClientValidate) != 'function' ||  Page_ClientValidate()) {__doPostBack('btnSubmit','')}}")
                txtPwd.Attributes.Add("onkeydown", "if(event.keyCode==13){if (typeof(Page_ClientValidate) != 'function' ||  Page_ClientValidate()) {__doPostBack('btnSubmit','')}}")
            End If
            ' The sample-DB row is removed only in this one combination. Otherwise it stays
            ' visible.
            If pnlVerifyCode.Visible = True And chkDBName.Visible = False Then
                trChkDBName.Visible = False
            End If
            '显示提示信息
            Dim showNewsFlag As Boolean = True
            ' initNoticeList reads txtServerName.Text, so it must run after the server name is
            ' filled in above.
            initNoticeList()
            If Not System.Configuration.ConfigurationSettings.AppSettings("showNews") Is Nothing Then
                If System.Configuration.ConfigurationSettings.AppSettings("showNews") = "0" Then
                    showNewsFlag = False
                End If
            End If
            If showNewsFlag Then
                ' News is shown unless showNews is exactly "0". The client function showMIndex
                ' runs after a 50 ms timeout.
                innerScript(Me, "setTimeout('showMIndex();',50)", "JavaScript", "showNews", False, 1)
            End If
            '代理人登陆
            trchkWorkByReplacer.Visible = False
            If Not System.Configuration.ConfigurationSettings.AppSettings("canWorkByReplacer") Is Nothing Then
                If System.Configuration.ConfigurationSettings.AppSettings("canWorkByReplacer") = "1" Then
                    trchkWorkByReplacer.Visible = True
                End If
            End If
        Else
            ' Re-derives the textbox's display from the posted checkbox state, so the two stay
            ' consistent after a round trip.
            If chkOtpAuth.Checked Then
                txtOtpAuth.Style("display") = ""
            Else
                txtOtpAuth.Style("display") = "none"
            End If

        End If
    End Sub

    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.ServerClick
        ' The server name passed here is the bare name from the textbox. submit adds the port
        ' itself.
        submit(txtUid.Text, txtPwd.Text, txtServerName.Text, txtOtpAuth.Text)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Runs the login in order: check the id, build the server string, choose the database,
    ''' connect, work out the client IP, authenticate, check for an expired password or a forced
    ''' password change, check OTP, choose the redirect, log in and write cookies. Each failure
    ''' calls doError and returns. Once loginAuth has opened a session, each later return before the
    ''' final login terminates that session first.
    ''' </summary>
    Public Sub submit(ByVal sUid As String, _
                ByVal sPwd As String, _
                Optional ByVal sDBServer As String = "", _
                Optional ByVal sOtpPwd As String = "")
        If sUid = "" Then
            doError(mRm.GetString("00023") & mRm.GetString("00022"))
            Exit Sub
        End If
        Dim strSession As String = ""
        thisConn.Server = sDBServer
        If Not System.Configuration.ConfigurationSettings.AppSettings("Port") Is Nothing Then
            If System.Configuration.ConfigurationSettings.AppSettings("Port") <> "" Then
                ' The port is appended exactly as in Page_Load, for example "db1,1500".
                thisConn.Server = sDBServer & "," & System.Configuration.ConfigurationSettings.AppSettings("Port")
            End If
        End If

        '---将原来的数据库密码与客户输入的密码匹配.增强密码安全性
        Try
            ' A getDbPwd exception is shown as the status message, and the login stops before any
            ' connection is made.
            thisConn.Server = getDbPwd(thisConn.Server, mRm, Me)
        Catch ex As Exception
            doError(ex.Message)
            Exit Sub
        End Try
        '---匹配 end 

        '应用配置DBName
        thisConn.DBName = ""
        ' The checkbox selects the fixed database name "ESSample". Otherwise an empty name is
        ' passed to connect.
        If chkDBName.Checked Then
            thisConn.DBName = "ESSample"
        End If
        Dim user As New ESSa.User
        If Not user.connect(thisConn.Server, thisConn.DBName) Then
            doError(mRm.GetString("00023") & user.errDescription)
            user = Nothing
            Exit Sub
        End If
        Dim userIp As String = Request.UserHostAddress
        ' For a loopback request, the IP string becomes every address of the server's host name
        ' joined by "|". For example, addresses A and B give "|A|B" in the loop, and Substring(1)
        ' turns that into "A|B".
        If userIp = "127.0.0.1" Then
            userIp = ""
            Dim ipEntry As IPHostEntry
            Dim IpAry() As IPAddress
            ipEntry = Dns.GetHostByName(Environment.MachineName)
            IpAry = Dns.Resolve(Environment.MachineName).AddressList
            Dim i As Integer
            For i = 0 To ipEntry.AddressList.Length - 1
                userIp &= "|" & ipEntry.AddressList(i).ToString
            Next
            userIp = userIp.Substring(1)
            IpAry = Nothing
        End If
        '---帐户验证
        Dim code As Short
        ' strSession and code are checked afterwards as results of this call.
        If Not user.loginAuth(sUid, sPwd, strSession, 0, 0, Nothing, code, False, False, userIp, Nothing, 0) Then
            doError(mRm.GetString("00023") & user.errDescription)
            user = Nothing
            Exit Sub
        End If
        '---
        '---判断是否第一次登陆或密码到期错误
        'code=1  密码到期(无论密码是否充许有效期内更改,均不处理,只能更改一次,即:设为"第一次登陆")
        If code = 1 Then
            If strSession <> "" Then
                Dim oSession As New ESSa.Sessions
                oSession.connect(thisConn.Server, "")
                oSession.Terminate(strSession)
                oSession = Nothing
                Session.Abandon()
            End If
            doError()
            user = Nothing
            Exit Sub
        End If
        '---
        '---检查密码失效期
        If user.validDay = 0 And user.uType = 0 Then
            publicCls.login(thisConn, user, strSession, False, Me, mRm, userIp)
            Dim oSession As New ESSa.Sessions
            oSession.connect(thisConn.Server, "")
            oSession.Terminate(strSession)
            oSession = Nothing
            txtPwd.Text = ""
            doError(mRm.GetString("00023") & mRm.GetString("00289"))
            Session("conn") = thisConn
            innerScript(Me, "window.open('sa/chgPwd.aspx?exp=1','resetpwd','toolbar=0,location=0,status=0,menubar=0,scrollbars=0,resizable=0,width=400,height=320');", "JavaScript", "chkpwd", False, 1)
            Exit Sub
        End If
        '---
        '进行动态密码认证OtpAuth
        Dim oHome As New ESSa.Home
        oHome.connect(thisConn.Server, thisConn.DBName)
        ' OTP is required only when both the Home object and the user have useOTPAuth set.
        If oHome.useOTPAuth And user.useOTPAuth Then
            Dim codeFile As String = Server.MapPath(".") & "\bin"
            ' When the box is unticked or the code is empty, the session is terminated and the box
            ' is ticked with the textbox shown, so the returned page asks for the code.
            If (Not chkOtpAuth.Checked) Or sOtpPwd = "" Then
                Dim oSession As New ESSa.Sessions
                oSession.connect(thisConn.Server, "")
                oSession.Terminate(strSession)
                oSession = Nothing
                doError(mRm.GetString("00023") & mRm.GetString("00636"))
                chkOtpAuth.Checked = True
                txtOtpAuth.Style("display") = ""
                Exit Sub
            End If
            ' code is reused for the OTP result. A non-zero value is inserted into message "00637"
            ' through rmFunc.
            code = OtpAuth(sUid, sOtpPwd, codeFile)

            If code <> 0 Then
                Dim oSession As New ESSa.Sessions
                oSession.connect(thisConn.Server, "")
                oSession.Terminate(strSession)
                oSession = Nothing
                doError(mRm.GetString("00023") & rmFunc(mRm.GetString("00637"), code))
                Exit Sub
            End If
        End If
        oHome = Nothing
        ' This is the default redirect. If the replacer box is ticked and GetClients returns any
        ' names, the redirect goes to selectReplacer.aspx instead and bSession becomes True, so
        ' publicCls.login receives False.
        Dim sScript As String = "window.top.location.href='main/frameset.aspx'"
        Dim bSession As Boolean = False
        '判断是不是代理人身份
        If chkWorkByReplacer.Checked Then
            '获取客户端
            Dim replacer As New ESSvr.AgentSet

            replacer.connect(thisConn.Server, thisConn.DBName)
            Dim names As String = ""
            replacer.GetClients(user.Id, names)
            If names.Length > 0 Then
                sScript = "window.top.location.href='main/selectReplacer.aspx'"
                bSession = True
            End If
        End If

        ' The redirect script is registered under the same key used for the registration script in
        ' Page_Load.
        innerScript(Me, sScript, "JavaScript", "showMsgClientScript", False, 0)

        publicCls.login(thisConn, user, strSession, Not bSession, Me, mRm, userIp)


        '在cookie中保存用户id
        If System.Configuration.ConfigurationSettings.AppSettings("saveLogin") Is Nothing OrElse System.Configuration.ConfigurationSettings.AppSettings("saveLogin") = "1" Then
            ' The cookie is rewritten only when it is missing or empty, or when its decoded name
            ' differs from sUid. Each write extends its expiry by one year.
            If Request.Cookies("ESWeb") Is Nothing OrElse Request.Cookies("ESWeb")("userName") = Nothing OrElse Request.Cookies("ESWeb")("userName") = "" Then
                Response.Cookies("ESWeb")("userName") = Server.UrlEncode(sUid)
                Response.Cookies("ESWeb").Expires = DateTime.Now.AddYears(1)
            Else
                If Not Server.UrlDecode(Request.Cookies("ESWeb")("userName")).Equals(sUid) Then
                    Response.Cookies("ESWeb")("userName") = Server.UrlEncode(sUid)
                    Response.Cookies("ESWeb").Expires = DateTime.Now.AddYears(1)
                End If
            End If
        End If
        ' Writing the OtpAuth subkey sends a new ESWeb cookie. If userName was not set in this
        ' response, the still-encoded request value is copied in so the saved id is kept.
        If System.Configuration.ConfigurationSettings.AppSettings("useOtpAuth") = "1" Then
            Dim sSavedUid As String = Nothing
            If Not Request.Cookies("ESWeb") Is Nothing Then sSavedUid = Request.Cookies("ESWeb")("userName")
            Response.Cookies("ESWeb")("OtpAuth") = IIf(chkOtpAuth.Checked, "1", "0")
            If Response.Cookies("ESWeb")("userName") = Nothing Then Response.Cookies("ESWeb")("userName") = sSavedUid
            Response.Cookies("ESWeb").Expires = DateTime.Now.AddYears(1)
        End If
    End Sub

    ''' <summary>
    ''' An empty message falls back to resource "00023".
    ''' </summary>
    Public Sub doError(Optional ByVal sError As String = "")
        If sError = "" Then
            sError = mRm.GetString("00023")
        End If
        If Not mbLocal Then
            errWindow.errDebug(Me, -1, sError, True)
            innerScript(Me, "window.history.back();", "JavaScript", "error", False, 1)
        Else

            lblStatus.Text = sError
        End If
    End Sub

    ''' <summary>
    ''' Builds a table of at most six level-1 notices into lblNotice and shows pList. It returns
    ''' quietly when there is no server name, when GetAll fails or when there are no notices,
    ''' leaving pList as it was. A getDbPwd failure goes to doError.
    ''' </summary>
    Private Sub initNoticeList()
        Dim dbserver As String = txtServerName.Text
        If dbserver = String.Empty Then
            Return
        End If
        If Not System.Configuration.ConfigurationSettings.AppSettings("Port") Is Nothing Then
            If System.Configuration.ConfigurationSettings.AppSettings("Port") <> "" Then
                dbserver = dbserver & "," & System.Configuration.ConfigurationSettings.AppSettings("Port")
            End If
        End If
        '---将原来的数据库密码与客户输入的密码匹配.增强密码安全性
        Try
            dbserver = getDbPwd(dbserver, mRm, Me)
        Catch ex As Exception
            doError(ex.Message)
            Exit Sub
        End Try
        '---匹配 end 
        Dim objNotices As New ESSvr.Notices
        Dim sb As New Text.StringBuilder
        objNotices.connect(dbserver, "")
        If Not objNotices.GetAll(1) Then Return '消息级别:1:视图,2:弹出窗
        Dim Count As Integer = objNotices.Count
        If Count = 0 Then Return
        Dim i As Integer
        sb.Append("<table>")
        Dim datestr As String
        ' Items are indexed from 1. Titles are HTML-encoded, and the date part of CreateTime is
        ' turned into a string in the current culture's format.
        For i = 1 To Count
            Dim objNotice As ESSvr.Notice = objNotices.Item(i)
            datestr = objNotice.CreateTime.Date
            sb.Append(String.Format("<tr><td  height='10' class='topiccontent'><h4>·<a href='Appfunc/notice1.aspx?id={0}' target=_blank>{1}</a>&nbsp;({2})</h4></td>", objNotice.Id, Server.HtmlEncode(objNotice.Title), datestr))
            If i >= 6 Then Exit For
        Next
        ' pnlNoticeList stays visible only when there are more notices than rows listed. For
        ' example, 8 notices give six rows with the panel shown, while 4 give four rows with it
        ' hidden.
        If Count <= 6 Then
            pnlNoticeList.Visible = False
        End If
        sb.Append("</table>")
        lblNotice.Text = sb.ToString
        pList.Visible = True
    End Sub
End Class
