Imports System.Web.UI

Namespace RequestUrl
''' <summary>
''' Answers a login post with a JSON object and no page markup. If the session already holds a
''' connection whose login name matches the posted uLogin, it counts one more use and reports
''' success. Otherwise it logs the current user out, clears the session and runs a fresh login
''' through GetServer and submit.
''' </summary>
Public Class customLogin
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Taken from Application("RM") in Page_Init; every user-facing error text below is looked up
    ''' in it by key, such as "00023".
    ''' </summary>
    Public mRm As System.Resources.ResourceManager '資源檔物件 
    ''' <summary>
    ''' Connection record from Session("conn"); submit writes the server and database onto it before
    ''' handing it to publicCls.login.
    ''' </summary>
    Private thisConn As inc.connInfo
    ''' <summary>
    ''' Set only through doError; Page_Load reads it after GetServer and again after submit to
    ''' decide isOk.
    ''' </summary>
    Private mbHasError As Boolean = False
    ''' <summary>
    ''' Holds the text doError stores, which becomes errMsg in the reply.
    ''' </summary>
    Private msErrorDesc As String = ""
#Region " Windows 表單設計工具產生的程式碼 "

    '此為 Web Form 設計工具所需的呼叫。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 下列預留位置宣告是 Web Form 設計工具需要的項目。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '將使用者控制項安置在此使用以初始化網頁
        'CODEGEN: 此為 Web Form 設計工具所需的程式碼
        InitializeComponent()
        ' The resource manager is shared at application level, so every request reads the same
        ' instance.
        mRm = CType(Application("RM"), System.Resources.ResourceManager)
        If mRm Is Nothing Then
            ' Without resources none of the GetString calls below can work, so the failure is
            ' reported through errWindow.errDebug at init time.
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        Else

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Runs only on a first request, not a postback; each path through it writes one JSON object
    ''' and closes the response.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim iVerify As Integer
        Dim sR As String
        Dim sServer As String
        If Not IsPostBack Then
            Dim sRt As New System.Collections.Hashtable
            Dim sRtS As String = "{" & "isOk:false,errNum:-2,errMsg:'error'}"
            ' An existing session is either reused (same user) or torn down before the fresh login
            ' below.
            If Not Session("conn") Is Nothing Then
                '-1没有连接，-2会话丢失,请重新登入
                thisConn = CType(Session("conn"), inc.connInfo)
                If Not Request.Form("uLogin") Is Nothing Then
                    ' Compared in lower case, so a posted "Admin" matches a stored "admin".
                    If LCase(Request.Form("uLogin")) = LCase(thisConn.UserLoginName) Then
                        thisConn.connCount += 1
                        ' Stores the updated connection record back in Session after raising its
                        ' use count.
                        Session("conn") = thisConn
                        sRt.Add("isOk", True)
                        sRtS = publicCls.toJson(sRt, False)
                        Response.Write(sRtS)
                        Response.Flush()
                        ' Exit Sub follows, so a reused session never reaches the fresh login
                        ' below.
                        Response.Close()
                        Exit Sub
                    Else
                        ' A different name posted means the session belongs to someone else, so
                        ' that user is logged out first.
                        publicCls.logout(Me, mRm)
                    End If
                Else
                    publicCls.logout(Me, mRm)
                End If

                ' Removes every session item, including "conn", before the new login fills it
                ' again.
                Session.Clear()

            End If
            Dim sUID As String = ""
            Dim sPwd As String = ""
            Dim sDB As String = ""
            Dim sOP As String = ""
            ' Defaults to 1; only 0 and 1 survive the checks below.
            iVerify = 1
            If Not Request.Form("uLogin") Is Nothing Then
                sUID = Request.Form("uLogin")
            End If
            If Not Request.Form("uVerify") Is Nothing Then
                ' CInt rounds numeric text, so "0.4" becomes 0 and is kept, while "abc" fails
                ' IsNumeric and leaves the default 1.
                If IsNumeric(Request.Form("uVerify")) Then
                    iVerify = CInt(Request.Form("uVerify"))
                End If
            End If
            ' Any other number, for example 5, falls back to 1.
            If iVerify <> 0 And iVerify <> 1 Then
                iVerify = 1
            End If
            If Not Request.Form("uPwd") Is Nothing Then
                sPwd = Request.Form("uPwd")
            End If
            If Not Request.Form("uDB") Is Nothing Then
                sDB = Request.Form("uDB")
            End If
            If Not Request.Form("uOp") Is Nothing Then
                sOP = Request.Form("uOp")
            End If
            ' GetServer records its own failures through doError, so the check below skips submit
            ' when they occur.
            sServer = GetServer()
            If Not mbHasError Then
                submit(sUID, sPwd, iVerify, sServer, sDB, sOP)
            End If

            ' isOk is simply the opposite of the error flag that doError sets in GetServer or
            ' submit.
            sRt.Add("isOk", Not mbHasError) '-84 操作失败
            If mbHasError Then    '在这里赋错误信息,取得的错误信息在submit中自动调用dowerror子程序已赋值,如:用户名与密码不对
                ' Falls back to the generic resource message if no description is stored.
                If msErrorDesc Is Nothing Then msErrorDesc = mRm.GetString("00023")
                sRt.Add("errMsg", msErrorDesc)
            End If
            sRtS = publicCls.toJson(sRt, False)
            Response.Write(sRtS)
            Response.Flush()
            Response.Close()
        End If
    End Sub
    '<Summary>
    '取得服务器的信息
    '</Summary>
    Private Function GetServer() As String
        ' The server name comes from the DBServer app setting when it is non-empty, and otherwise
        ' from the DBServer value under the LocalMachine registry key. An optional Port setting is
        ' then appended, and the result is passed through publicCls.getDbPwd.
        Dim sServer As [String]
        sServer = String.Empty
        If Not System.Configuration.ConfigurationSettings.AppSettings("DBServer") Is Nothing Then
            If System.Configuration.ConfigurationSettings.AppSettings("DBServer") <> "" Then
                sServer = System.Configuration.ConfigurationSettings.AppSettings("DBServer")
            End If
        End If
        If sServer = "" Then
            Try
                Dim regKey As Microsoft.Win32.RegistryKey
                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Cynoren\Excel Server", False)
                If Not regKey Is Nothing Then
                    ' CType turns a missing registry value into Nothing, which the empty check
                    ' below treats as no server.
                    sServer = CType(regKey.GetValue("DBServer"), String)
                    regKey.Close()
                End If
                regKey = Nothing
            Catch ex As Exception
                ' A registry failure is recorded as an error and returns the still-empty server
                ' name.
                doError(ex.Message)
                Return sServer
            End Try
        End If
        ' 处理密码
        If sServer = String.Empty Then
            ' With no server found, the function returns Nothing without calling doError, so
            ' Page_Load still calls submit.
            Exit Function
        End If

        If Not System.Configuration.ConfigurationSettings.AppSettings("Port") Is Nothing Then
            If System.Configuration.ConfigurationSettings.AppSettings("Port") <> "" Then
                ' For example, DBServer "db1" with Port "1433" gives "db1,1433".
                sServer = sServer & "," & System.Configuration.ConfigurationSettings.AppSettings("Port")
            End If
        End If

        Try
            ' The value returned by getDbPwd replaces the server string that goes to submit.
            sServer = publicCls.getDbPwd(sServer, mRm, Me)
        Catch ex As Exception
            doError(ex.Message)
            Return sServer
        End Try

        Return (sServer)
    End Function 'GetServer

    ''' <summary>
    ''' Logs a user in. It checks for an empty name, connects a user object to the server and
    ''' database, loads the user by name, and collects the client IP. It then authenticates with the
    ''' chosen verify way. Any failure is recorded through doError and stops the sequence before
    ''' publicCls.login runs.
    ''' </summary>
    Private Sub submit(ByVal sUid As String, ByVal sPwd As String, ByVal iVerify As Integer, Optional ByVal sDBServer As String = "", Optional ByVal sDB As String = "", Optional ByVal sOP As String = "")


        If sUid = "" Then

            ' An empty login name is rejected with resource "00603" before any server contact.
            doError(mRm.GetString("00603"))

            Exit Sub
        End If

        Dim user As ESSa.User
        Dim userOnlineFlag, tempIp As String
        Dim i, iVerifyWay As Integer
        Dim IpHostInfo As System.Net.IPHostEntry
        Dim ipAddress() As System.Net.IPAddress
        Dim iRc As Short

        userOnlineFlag = ""
        ' Stored on thisConn so the same server and database reach publicCls.login at the end.
        thisConn.Server = sDBServer
        thisConn.DBName = sDB
        user = New ESSa.User
        If Not user.connect(thisConn.Server, thisConn.DBName) Then
            doError(mRm.GetString("00023") & user.errDescription)
            user = Nothing
            Exit Sub
        End If

        If Not user.GetOne(3, sUid, False, "", False, False) Then
            doError(mRm.GetString("00023") & user.errDescription)
            Exit Sub
        End If

        tempIp = Request.UserHostAddress
        If tempIp = "127.0.0.1" Then

            tempIp = ""
            IpHostInfo = System.Net.Dns.GetHostByName(System.Environment.MachineName)
            ipAddress = System.Net.Dns.Resolve(System.Environment.MachineName).AddressList

            For i = 0 To IpHostInfo.AddressList.Length - 1

                tempIp = tempIp & "|" & IpHostInfo.AddressList(i).ToString()

            Next

            tempIp = tempIp.Substring(1)
            ipAddress = Nothing

        End If

        ' Page_Load guarantees iVerify is 0 or 1: 0 selects verifyOffice, 1 selects
        ' verifyExcelServer.
        If iVerify = 0 Then iVerifyWay = ESSa.verifyUserWay.verifyOffice
        If iVerify = 1 Then iVerifyWay = ESSa.verifyUserWay.verifyExcelServer

        Try

            If Not user.loginAuth(sUid, sPwd, userOnlineFlag, 0, 0, Nothing, iRc, False, False, tempIp, Nothing, iVerifyWay) Then

                doError(mRm.GetString("00023") & user.errDescription)
                user = Nothing
                Exit Sub
            End If

            ' After loginAuth, an empty userOnlineFlag is treated as a failed login.
            If userOnlineFlag = "" Then

                doError(mRm.GetString("00023"))
                user = Nothing
                Exit Sub
            End If

        Catch ex As Exception

            ' Exceptions here go to errWindow.errDebug with code -229 rather than doError.
            errWindow.errDebug(Me, -229, ex.Message & ex.Source & ex.StackTrace, True)
            user = Nothing
            Exit Sub
        End Try

        ' When iRc is 1, the online session named by userOnlineFlag is terminated on the server.
        ' The ASP.NET session is then abandoned and the generic error is recorded.
        If iRc = 1 Then

            If userOnlineFlag <> "" Then

                Dim sessions As ESSa.SessionsClass
                sessions = New ESSa.SessionsClass
                sessions.connect(thisConn.Server, "")
                sessions.Terminate(userOnlineFlag)
                sessions = Nothing

                Session.Abandon()

            End If

            ' With no argument, doError stores resource "00023".
            doError()
            user = Nothing
            Exit Sub
        End If
        ' The bool passed on is true only when the posted uOp was exactly "login".
        publicCls.login(thisConn, user, userOnlineFlag, (sOP = "login"), Me, mRm, tempIp)

    End Sub

    ''' <summary>
    ''' Raises the error flag and keeps the given text, or resource "00023" when the text is empty.
    ''' </summary>
    Sub doError(Optional ByVal sError As String = "")
        mbHasError = True
        If sError = "" Then
            msErrorDesc = mRm.GetString("00023")
        Else
            msErrorDesc = sError
        End If
    End Sub

    ''' <summary>
    ''' Copies the tree (T…) and grid (C…) style values from a DataGridStyle into a new styleInfo.
    ''' The result is stored in Session("GridStyleStructure") only when both connect and ReturnValue
    ''' succeed; otherwise the session is left untouched.
    ''' </summary>
    Private Function loadGridStyle(ByVal sDBServer As String, ByVal sDB As String)
        Dim GridStyle As ESWCom.DataGridStyle
        Dim Tstyle As inc.styleInfo
        Dim thisConn As inc.connInfo

        Tstyle = New inc.styleInfo
        GridStyle = New ESWCom.DataGridStyleClass
        If GridStyle.connect(sDBServer, sDB) Then
            If GridStyle.ReturnValue Then
                'tree
                Tstyle.thBgColor = GridStyle.Tbcolor
                Tstyle.thbgFontColor = GridStyle.Tfcolor
                Tstyle.thbgFontName = GridStyle.Tfname
                Tstyle.thbgFontSize = GridStyle.Tfsize
                Tstyle.theight = GridStyle.TFheight
                Tstyle.setBold = GridStyle.TFbold
                Tstyle.setItalic = GridStyle.TFitalic
                Tstyle.setOverline = GridStyle.TFoverline
                Tstyle.setUnderline = GridStyle.TFunderline
                Tstyle.setStrikeout = GridStyle.TFstrikeout
                Tstyle.setClrj = GridStyle.TFclrj
                'Grid
                Tstyle.HbgColor = GridStyle.Cbcolor
                Tstyle.HbgFontColor = GridStyle.Cfcolor
                Tstyle.HbgFontName = GridStyle.Cfname
                Tstyle.HbgFontSize = GridStyle.Cfsize
                Tstyle.Htheight = GridStyle.CFheight
                Tstyle.setHBold = GridStyle.CFbold
                Tstyle.setHItalic = GridStyle.CFitalic
                Tstyle.setHOverline = GridStyle.CFoverline
                Tstyle.setHUnderline = GridStyle.CFunderline
                Tstyle.setHStrikeout = GridStyle.CFstrikeout
                Tstyle.setHClrj = GridStyle.CFclrj
                Tstyle.setHWeight = GridStyle.CFwidthFlag
                Tstyle.thselBgColor = GridStyle.CFselect
                Tstyle.thoverColor = GridStyle.CFover
                ' The mouse-out colour reuses the grid background Cbcolor, the same value given to
                ' HbgColor.
                Tstyle.thoutColor = GridStyle.Cbcolor
                Tstyle.turnColor1 = GridStyle.CFturnOne
                Tstyle.turnColor2 = GridStyle.CFturnTwo
                Tstyle.turnflag = GridStyle.CFstyleFlag
                Tstyle.pageSize = GridStyle.CFrownum
                Session.Item("GridStyleStructure") = Tstyle
            End If
        End If

    End Function

End Class
End Namespace
