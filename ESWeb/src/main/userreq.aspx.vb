Imports Microsoft.Win32
Imports System.Configuration
Namespace main
''' <summary>
''' Self-registration page: the first load works out a database server string and decides which
''' fields to show, and a submit postback registers the user against that same server. ViewState
''' carries the server string and the return URL between the two, because the postback skips all of
''' the first-load setup.
''' </summary>
Public Class userreq
    Inherits System.Web.UI.Page
    Protected WithEvents txtfuncNameOld As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents btnBack As System.Web.UI.WebControls.Button
    Protected WithEvents txtattribute As System.Web.UI.WebControls.TextBox
    Protected WithEvents rdoOuter As System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdoInner As System.Web.UI.WebControls.RadioButton
    ''' <summary>
    ''' These table rows hold the outer-user fields (company, address, zip, telephone) and the
    ''' department field, and showOuter switches them on or off.
    ''' </summary>
    Protected WithEvents tCom As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents tAddr As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents tZipCode As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents tTele As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents tDept As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtLogin As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPwd As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCompany As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAddress As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtZipcode As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTelePhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDept As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMobile As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblInfo As System.Web.UI.WebControls.Label
    Protected WithEvents sumInfo As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents btnReset As System.Web.UI.WebControls.Button
    Protected WithEvents rquName As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents rquLogin As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents rquCom As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents rquAddr As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents rquTele As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents rquDept As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents rquEmail As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents rguEmail As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents panInfo As System.Web.UI.WebControls.Panel

    '-------------------------------------------------------------------------------
    '
    ' Change Control
    ' ---------------
    ' 03.10.2004    在btnSubmit_Click中，在用户登陆名重复的情况下弹出方法。
    ' 02.06.2005    修正点击“提交”按钮时，没有判断必须输入的corp, tele, addr
    ' 02.07.2005    修正点击“重置”按钮时，没有清空txtattribute里的值
    ' 03.18.2005    增加对txtServerName的判断
    '--------------------------------------------------------------------------------
    Public mRm As System.Resources.ResourceManager

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意:    下列占位符声明是 Web 窗体设计器所必需的。
    '请不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Init runs on every request, postbacks included, so the button captions, radio labels and
    ''' validator messages are set again each time from the resource manager.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 该方法调用是 Web 窗体设计器所必需的
        '不要使用代码编辑器修改它。
        InitializeComponent()
        ' Application("RM") is shared by all sessions. When it is missing, errWindow.errDebug is
        ' called and no control gets localized text, and Page_Load then skips DataBind as well.
        mRm = Application("RM")
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        Else
            rdoOuter.Text = mRm.GetString("00319")
            rdoInner.Text = mRm.GetString("00320")
            rquName.ErrorMessage = mRm.GetString("00335")
            rquLogin.ErrorMessage = mRm.GetString("00336")
            rquCom.ErrorMessage = mRm.GetString("00337")
            rquAddr.ErrorMessage = mRm.GetString("00338")
            rquTele.ErrorMessage = mRm.GetString("00339")
            rquDept.ErrorMessage = mRm.GetString("00340")
            rquEmail.ErrorMessage = mRm.GetString("00341")
            rguEmail.ErrorMessage = mRm.GetString("00342")
            sumInfo.HeaderText = mRm.GetString("00343")
            btnSubmit.Text = mRm.GetString("00332")
            btnReset.Text = mRm.GetString("00333")
            btnBack.Text = mRm.GetString("00334")
        End If
    End Sub
#End Region
    ''' <summary>
    ''' A new page object is built for each request, so this field only matters during the first
    ''' load. Postbacks read the server string from ViewState("dbServer") instead.
    ''' </summary>
    Private sDBServer As String = ""
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        If Not IsPostBack Then
            If Not mRm Is Nothing Then
                Page.DataBind()
            End If

            Dim home As ESSa.Home
            Dim referUrl As String = ""
            sDBServer = ""
            ' UrlReferrer is Nothing when the browser sends no Referer header. In that case
            ' referUrl stays empty and the else branch sets a fixed return URL.
            If Not Request.UrlReferrer Is Nothing Then
                referUrl = Request.UrlReferrer.AbsoluteUri
            End If
            If referUrl <> "" Then
                ViewState.Add("AepUrl", referUrl)
                Dim arrKeys As Object
                arrKeys = Split(referUrl, "/")
                If LCase(arrKeys(UBound(arrKeys))) = "index.aspx" Then
                    If Not Request.Form("txtServerName") Is Nothing Then
                        If Request.Form("txtServerName").Trim <> "" Then
                            sDBServer = Request.Form("txtServerName").Trim
                        End If
                    End If
                Else
                    If Not Request.Form("txtServer") Is Nothing Then
                        If Request.Form("txtServer").Trim <> "" Then
                            sDBServer = Request.Form("txtServer").Trim
                        End If
                    End If
                End If
            Else
                ViewState.Add("AepUrl", "../index.aspx")
            End If

            ' The server is taken from the first source that is not empty, in this order: the
            ' posted form field, then AppSettings("DBServer"), then the registry value.
            If sDBServer = "" Then

                If Not ConfigurationSettings.AppSettings("DBServer") Is Nothing Then
                    If ConfigurationSettings.AppSettings("DBServer") <> "" Then
                        sDBServer = ConfigurationSettings.AppSettings("DBServer")
                    End If
                End If

            End If
            If sDBServer = "" Then
                ' The key is opened read-only. If the value is absent, GetValue returns Nothing,
                ' and the & concatenation below treats that as an empty string.
                Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Cynoren\Excel Server", False)
                If Not key Is Nothing Then
                    sDBServer = key.GetValue("DBServer")
                    key.Close()
                End If
                key = Nothing
            End If
            ' The port is appended after a comma whichever source gave the server. For example,
            ' "dbhost" with Port "5000" becomes "dbhost,5000".
            If Not ConfigurationSettings.AppSettings("Port") Is Nothing Then
                If ConfigurationSettings.AppSettings("Port") <> "" Then
                    sDBServer = sDBServer & "," & ConfigurationSettings.AppSettings("Port")
                End If
            End If
            Try
                ' The result of getDbPwd replaces sDBServer, and that result is the string both
                ' connect calls use. If it throws, an alert is written and setup stops before
                ' "dbServer" is put in ViewState.
                sDBServer = publicCls.getDbPwd(sDBServer, mRm, Me)
            Catch ex As Exception
                doError(ex.Message)
                Exit Sub
            End Try
            ' This must be kept in ViewState because btnSubmit_Click runs on a postback, where
            ' this block does not run.
            ViewState.Add("dbServer", sDBServer)

            home = New ESSa.HomeClass
            If Not home.connect(sDBServer, "") Then
                doError(home.errDescription)
                home = Nothing
                Exit Sub
            End If

            lblInfo.Text = home.regPrompt
            ' There are three outcomes. If registration is not allowed, the whole panel is hidden.
            ' If it is allowed but outer users are not, the form is inner-only and the radio
            ' buttons are hidden. Otherwise the outer fields are shown.
            If home.allowRegUser Then
                If home.allowOuter Then
                    showOuter(True)
                Else
                    showOuter(False)
                    rdoOuter.Visible = False
                    rdoInner.Visible = False
                End If
            Else
                panInfo.Visible = False
            End If
            home = Nothing
        End If
    End Sub

    Private Sub rdoOuter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoOuter.CheckedChanged
        showOuter(True)
    End Sub

    Private Sub rdoInner_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoInner.CheckedChanged
        showOuter(False)
    End Sub

    ''' <summary>
    ''' Outer mode shows the company, address, zip and telephone rows and turns on the
    ''' required-email validator. The department row is shown only in inner mode.
    ''' </summary>
    Private Sub showOuter(ByVal outer As Boolean)
        tCom.Visible = outer
        tAddr.Visible = outer
        tZipCode.Visible = outer
        tTele.Visible = outer
        tDept.Visible = Not outer
        rquEmail.Visible = outer
    End Sub

    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        Dim isOut As Boolean

        ' isOut is True only when the radio buttons are visible and the outer one is checked. On
        ' the inner-only form the radios are hidden, so submissions are always treated as inner.
        isOut = rdoOuter.Visible And rdoOuter.Checked
        Dim home As ESSa.Home
        Dim user As ESSa.User
        Dim loginname As String
        Dim pwd As String
        Dim corp As String
        Dim addr As String
        Dim zipcode As String
        Dim tele As String
        Dim dept As String
        Dim mobile As String
        Dim email As String
        Dim attr As String
        Dim name As String
        name = txtName.Text
        loginname = txtLogin.Text
        pwd = txtPwd.Text
        corp = txtCompany.Text
        addr = txtAddress.Text
        zipcode = txtZipcode.Text
        tele = txtTelePhone.Text
        dept = txtDept.Text
        mobile = txtMobile.Text
        email = txtEmail.Text
        attr = txtattribute.Text

        user = New ESSa.UserClass
        ' The connection uses the server string saved in ViewState on the first load, not the form
        ' fields.
        If Not user.connect(ViewState.Item("dbServer"), "") Then
            doError(user.errDescription)
            user = Nothing
            Exit Sub
        End If
        ' The name and login are checked again on the server with the same messages the validators
        ' use, so an empty value stops here even if client validation did not run.
        If name = "" Then
            doError(mRm.GetString("00335"))
            user = Nothing
            Exit Sub
        End If
        If loginname = "" Then
            doError(mRm.GetString("00336"))
            user = Nothing
            Exit Sub
        End If

        '用户名是否唯一的验证
        If user.GetOne(2, name, False, "", False, False) Then
            ' As the comment above says, this check is for uniqueness. A True result from GetOne
            ' on the name aborts with message 00344, and the next check does the same for the
            ' login with 00345.
            doError(mRm.GetString("00344"))
            user = Nothing
            Exit Sub
        End If
        If user.GetOne(3, loginname, False, "", False, False) Then
            doError(mRm.GetString("00345"))
            user = Nothing
            Exit Sub
        End If

        If isOut Then
            ' In outer mode, if company, address, telephone or email is empty, the handler returns
            ' without writing any alert.
            If corp = "" Or addr = "" Or tele = "" Or email = "" Then
                user = Nothing
                Exit Sub
            End If
            user.company = corp
            user.Address = addr
            user.telePhone = tele
            ' Optional values are assigned only when they are not empty; otherwise the user object
            ' keeps whatever it already holds.
            If zipcode <> "" Then
                user.zipcode = zipcode
            End If
            user.isOuter = True
        Else
            user.isOuter = False
        End If
        user.Name = name
        user.Login = loginname
        If pwd <> "" Then
            user.Pwd = pwd
        End If
        If mobile <> "" Then
            user.MobilePhone = mobile
        End If
        If email <> "" Then
            user.Email = email
        End If
        ' Department and attribute go to Reg as arguments. In outer mode the department row is
        ' hidden, but txtDept.Text is passed anyway.
        If Not user.Reg(dept, attr) Then
            doError(user.errDescription)
            user = Nothing
            Exit Sub
        End If
        user = Nothing

        home = New ESSa.HomeClass
        ' After a successful Reg, a fresh Home connection supplies emailContent, which is appended
        ' to the success message.
        home.connect(ViewState.Item("dbServer"), "")
        doError(mRm.GetString("00346") & home.emailContent)
        home = Nothing
    End Sub

    Private Sub sendEmail(ByVal name As String, ByVal email As String)

    End Sub

    Private Sub doError(ByVal errMsg As String)
        ' JavaScriptStringEncode escapes quotes and control characters, so the message can sit
        ' inside the single-quoted alert literal. Response.Write puts the script into the output
        ' ahead of the rendered page.
        Response.Write("<script language='javaScript'>alert('" + HttpUtility.JavaScriptStringEncode(errMsg) + "');</script>")
    End Sub

    Private Sub btnReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReset.Click
        clearAll()
    End Sub

    ''' <summary>
    ''' Every text box is cleared, txtattribute included. The radio selection and row visibility are
    ''' left as they are.
    ''' </summary>
    Private Sub clearAll()
        txtName.Text = ""
        txtLogin.Text = ""
        txtPwd.Text = ""
        txtCompany.Text = ""
        txtAddress.Text = ""
        txtZipcode.Text = ""
        txtTelePhone.Text = ""
        txtDept.Text = ""
        txtMobile.Text = ""
        txtEmail.Text = ""
        txtattribute.Text = ""
    End Sub

    Private Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        ' AepUrl was stored on the first load as either the referrer or "../index.aspx", and
        ' ViewState keeps it across postbacks.
        Response.Redirect(ViewState.Item("AepUrl"))
    End Sub
End Class
End Namespace
