' Handles the web session lifecycle: login copies the signed-in user into the connection object,
' builds an "op" XML element describing the session, optionally writes a server log, and stores
' both in Session, with the grid style loaded last. logout reads the same Session keys "conn" and
' "goOp", checks in any booked data, logs if the login asked for it and terminates the server
' session. getDbPwd builds the server string for a database connection, choosing between a local
' registry value and a socket query to the remote host. It caches the result in Application state
' under a lock.
Imports Microsoft.VisualBasic

Partial Public Class publicCls
    Public Shared Sub login(ByRef thisConn As inc.connInfo, ByRef oUser As ESSa.User, ByVal sSessId As String, ByVal addLog As Boolean, ByRef page As System.Web.UI.Page, ByRef mRm As Resources.ResourceManager, ByVal sIps As String)
        '将该用户信息保存到session中；
        thisConn.UserId = oUser.Id
        thisConn.UserName = oUser.Name
        thisConn.ConnId = sSessId
        thisConn.User = oUser
        thisConn.UserLoginName = oUser.Login
        thisConn.connCount = 1
        thisConn.addLogOnLogout = addLog
        oUser = Nothing

        Dim oHome As New ESSa.Home
        ' AcctDay and HasWorkFlow are set only when the connect succeeds; otherwise they keep
        ' whatever values thisConn already held.
        If oHome.connect(thisConn.Server, thisConn.DBName) Then
            thisConn.AcctDay = oHome.AcctDay
            thisConn.HasWorkFlow = oHome.hasWorkFlow
        End If
        oHome = Nothing

        Dim xmldoc As New Xml.XmlDocument

        Dim oOp As Xml.XmlElement
        oOp = xmldoc.CreateElement("op")
        With oOp
            .SetAttribute("t", 0) '是否调试标志;
            .SetAttribute("host", "") '操作的机器名;
            ' The IP text is cut to its first 50 characters before it is stored, e.g. a
            ' 70-character list keeps characters 1 to 50.
            If sIps.Length > 50 Then sIps = sIps.Substring(0, 50)
            .SetAttribute("ip", sIps) 'IP地址;
            .SetAttribute("svr", thisConn.Server)
            .SetAttribute("db", thisConn.DBName)
            .SetAttribute("ver", 2)
            .SetAttribute("ui", thisConn.UserId)
            .SetAttribute("si", thisConn.ConnId)
            .SetAttribute("ri", 0)
            .SetAttribute("ti", "")
            .SetAttribute("ci", "")
            .SetAttribute("wi", "")
            .SetAttribute("app", 2)
            .SetAttribute("desc", "")
        End With
        ' logout reads this element back from Session and logs its OuterXml, so it must be stored
        ' before any logout can run.
        page.Session("goOp") = oOp

        Dim oMgr As ESSvr.ESMgr
        If addLog Then
            '写服务器日志；
            oMgr = New ESSvr.ESMgr
            If Not oMgr.addLog(oOp.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") + " - " + mRm.GetString("00020"), mRm.GetString("00020")) Then
                '写日志失败；
            End If
            oMgr = Nothing
        End If


        ' The connection is stored only after every other field is filled, and loadGridStyle runs
        ' after it, so the grid style is loaded for the same server and database.
        page.Session("conn") = thisConn
        loadGridStyle(thisConn.Server, thisConn.DBName, page, mRm)
    End Sub

    Public Shared Sub logout(ByRef page As System.Web.UI.Page, ByRef mRm As Resources.ResourceManager)
        ' Without a stored connection there is nothing to release, so logout does nothing.
        If page.Session("conn") Is Nothing Then
            Return
        End If
        Dim thisConn As inc.connInfo = CType(page.Session("conn"), inc.connInfo)
        Dim oOp As Xml.XmlElement = CType(page.Session("goOp"), Xml.XmlElement)

        '删除排斥锁定
        If Not page.Session("bookDatas") Is Nothing Then
            Dim ht As Hashtable
            ht = page.Session("bookDatas")
            ' Each Hashtable entry's value is checked in through checkInBook, using the session's
            ' connection.
            If ht.Count > 0 Then
                Dim ik As IEnumerator = ht.GetEnumerator
                While ik.MoveNext
                    checkInBook(thisConn, CType(ik.Current.value, inc.bookData))
                End While
            End If
        End If
        ' This flag holds the addLog value given at login, so a session logs its logout only if it
        ' logged its login.
        If thisConn.addLogOnLogout Then '写服务器日志；
            Dim oMgr As ESSvr.ESMgr
            oMgr = New ESSvr.ESMgr
            If Not oMgr.addLog(oOp.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") + " - " + mRm.GetString("00211"), mRm.GetString("00210")) Then
                '写日志失败；
            End If
            oMgr = Nothing
        End If
        ' The Sessions object connects with an empty database name and ends the session by the
        ' ConnId that login stored from sSessId.
        Dim oSess As New ESSa.Sessions
        oSess.connect(thisConn.Server, "")
        oSess.Terminate(thisConn.ConnId)
        oSess = Nothing
    End Sub

    Private Shared Sub loadGridStyle(ByVal server As String, ByVal dbName As String, ByRef page As System.Web.UI.Page, ByRef mRm As Resources.ResourceManager)

        Dim structStyle As New inc.styleInfo()

        Dim oDataGridStyle As New ESWCom.DataGridStyle

        ' Session("GridStyleStructure") is written only when both the connect and ReturnValue
        ' succeed; otherwise any earlier value stays in Session.
        If oDataGridStyle.connect(server, dbName) Then

            If oDataGridStyle.ReturnValue = True Then

                ' For string properties, "= Nothing" is also true for an empty string, so an empty
                ' colour falls back to the default, e.g. "" gives "#c9d7e4". IIf evaluates both
                ' branches before choosing.
                structStyle.thBgColor = IIf(oDataGridStyle.Tbcolor = Nothing, "#c9d7e4", oDataGridStyle.Tbcolor) '表头的背景颜色;
                structStyle.thbgFontColor = IIf(oDataGridStyle.Tfcolor = Nothing, "#000000", oDataGridStyle.Tfcolor) '表头的字体颜色;
                structStyle.thbgFontName = IIf(oDataGridStyle.Tfname = Nothing, mRm.GetString("00572"), oDataGridStyle.Tfname) '表头的字体;
                structStyle.thbgFontSize = IIf(oDataGridStyle.Tfsize = Nothing, "12", oDataGridStyle.Tfsize) '表头的字体大小;
                structStyle.theight = IIf(oDataGridStyle.TFheight = Nothing, "24", oDataGridStyle.TFheight) '表头的行高;
                ' These checks give 0 whether the flag is 0 or not, so the flag is always copied
                ' unchanged.
                structStyle.setBold = IIf(oDataGridStyle.TFbold = 0, 0, oDataGridStyle.TFbold) '表头的粗体;

                structStyle.setItalic = IIf(oDataGridStyle.TFitalic = 0, 0, oDataGridStyle.TFitalic) '表头的斜体;
                structStyle.setOverline = IIf(oDataGridStyle.TFoverline = 0, 0, oDataGridStyle.TFoverline) '表头的上框线
                structStyle.setUnderline = IIf(oDataGridStyle.TFunderline = 0, 0, oDataGridStyle.TFunderline) '表头的下框线
                structStyle.setStrikeout = IIf(oDataGridStyle.TFstrikeout = 0, 0, oDataGridStyle.TFstrikeout) '表头的删除线
                structStyle.setClrj = oDataGridStyle.TFclrj

                structStyle.HbgColor = IIf(oDataGridStyle.Cbcolor = Nothing, "#ffffff", oDataGridStyle.Cbcolor) '行的背景颜色;
                structStyle.HbgFontColor = IIf(oDataGridStyle.Cfcolor = Nothing, "#000000", oDataGridStyle.Cfcolor) '行的背景字体的颜色;
                structStyle.HbgFontName = IIf(oDataGridStyle.Cfname = Nothing, mRm.GetString("00572"), oDataGridStyle.Cfname) '行内容的字体;
                structStyle.HbgFontSize = IIf(oDataGridStyle.Cfsize = Nothing, "12", oDataGridStyle.Cfsize) '行内容的字体大小;
                structStyle.Htheight = IIf(oDataGridStyle.CFheight = Nothing, "24", oDataGridStyle.CFheight) '行内容的行高;
                ' Unlike the header flags, the row flags store the string "0" when the value is 0.
                structStyle.setHBold = IIf(oDataGridStyle.CFbold = 0, "0", oDataGridStyle.CFbold) '行内容是否粗体;

                structStyle.setHItalic = IIf(oDataGridStyle.CFitalic = 0, "0", oDataGridStyle.CFitalic) '行内容是否是斜体;
                structStyle.setHOverline = IIf(oDataGridStyle.CFoverline = 0, "0", oDataGridStyle.CFoverline) '行内容是否是上框架;
                structStyle.setHUnderline = IIf(oDataGridStyle.CFunderline = 0, "0", oDataGridStyle.CFunderline) '行内容是否是下框架;
                structStyle.setHStrikeout = IIf(oDataGridStyle.CFstrikeout = 0, "0", oDataGridStyle.CFstrikeout) '行内容是否是通线;
                structStyle.setHClrj = IIf(oDataGridStyle.CFclrj = 0, "0", oDataGridStyle.CFclrj) '行内容是否是调节行距;

                structStyle.setHWeight = oDataGridStyle.CFwidthFlag '行高自适应;
                structStyle.thselBgColor = IIf(oDataGridStyle.CFselect = Nothing, "#c9d7e4", oDataGridStyle.CFselect) '当前行的背景颜色;
                structStyle.thoverColor = IIf(oDataGridStyle.CFover = Nothing, "#E1E8EF", oDataGridStyle.CFover) '鼠标经过的行的背景颜色;
                ' The mouse-out colour comes from the row background Cbcolor, but its fallback is
                ' "#FFF5D7", not the "#ffffff" used for HbgColor.
                structStyle.thoutColor = IIf(oDataGridStyle.Cbcolor = Nothing, "#FFF5D7", oDataGridStyle.Cbcolor) '鼠标离开行的背景颜色;
                structStyle.turnColor1 = IIf(oDataGridStyle.CFturnOne = Nothing, "white", oDataGridStyle.CFturnOne) '翻转背景颜色一;
                structStyle.turnColor2 = IIf(oDataGridStyle.CFturnTwo = Nothing, "#E1E8EF", oDataGridStyle.CFturnTwo) '翻转背景颜色二;
                structStyle.turnflag = IIf(oDataGridStyle.CFstyleFlag = 0, "0", oDataGridStyle.CFstyleFlag) '是否交替上色;
                structStyle.pageSize = IIf(oDataGridStyle.CFrownum = Nothing, "20", oDataGridStyle.CFrownum) '每页的行数;
                page.Session("GridStyleStructure") = structStyle

            End If
        End If

    End Sub

    Private Shared Function getLocalDBServer() As String
        ' Any runtime error jumps to Err_, and the function then returns Nothing.
        On Error GoTo Err_
        Dim i As Integer
        Dim j As Integer
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim szTest1 As String
        Dim szTest2 As String
        Dim str1 As String
        Dim ret() As String
        Dim ret1 As String

        szTest2 = System.Environment.MachineName

        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Microsoft SQL Server", False)
        If Not regKey Is Nothing Then
            ret = regKey.GetValue("InstalledInstances")
            regKey.Close()
        End If
        regKey = Nothing
        ' With no InstalledInstances value, the function returns Nothing.
        If ret Is Nothing Then Exit Function

        str1 = ""
        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\MSSQLSERVER\Cluster", False)
        If Not regKey Is Nothing Then
            szTest1 = regKey.GetValue("ClusterName")
            ' The registry value is cut at its first Chr(0), when it has one.
            If InStr(szTest1, Chr(0)) > 0 Then szTest1 = Left(szTest1, InStr(szTest1, Chr(0)) - 1)
            str1 = szTest1
            regKey.Close()
        End If
        regKey = Nothing
        j = UBound(ret)
        ' Each instance becomes one comma-separated entry. The default instance MSSQLSERVER takes
        ' the cluster name when one was read, else the machine name. A named instance becomes
        ' machine\instance, so on PC1 with MSSQLSERVER and DEV the result is "PC1,PC1\DEV".
        For i = 0 To j
            '再下面是获取本地服务器上的SQL Server服务器名
            If UCase(ret(i)) = "MSSQLSERVER" Then
                If str1 <> "" Then
                    szTest1 = str1
                Else
                    szTest1 = szTest2
                End If
            Else
                szTest1 = szTest2 & "\" & ret(i)
            End If
            If ret1 = "" Then
                ret1 = szTest1
            Else
                ret1 = ret1 & "," & szTest1
            End If
        Next

        Return ret1

Err_:
    End Function

    Private Shared Sub MultiStringToStringArray(ByVal s As String, ByVal s2() As String)
        Dim i As Integer, Count As Integer, j As Integer

        ' Every Chr(0) is counted, then one is taken off for the final terminator, so "a\0b\0\0"
        ' has 3 separators, Count 2, and splits into "a" and "b".
        j = InStr(s, Chr(0))
        Do While j > 0
            Count = Count + 1
            j = InStr(j + 1, s, Chr(0))
        Loop
        Count = Count - 1

        ReDim s2(Count - 1)
        j = 1

        Dim tt As Integer
        For i = 0 To Count - 1
            tt = InStr(j, s, Chr(0))
            s2(i) = Mid(s, j, tt - j)
            j = tt + 1
        Next i
    End Sub

    Private Shared Function getIPAddress() As String
        Dim _IPHost As System.Net.IPHostEntry

        Dim test As String = ""
        Dim _Count As Integer

        _IPHost = System.Net.Dns.GetHostByName(System.Environment.MachineName)

        Dim _IPAddress() As System.Net.IPAddress
        _IPAddress = System.Net.Dns.Resolve(System.Environment.MachineName).AddressList

        ' Each address is added with a leading comma, and Substring(1) removes the first one. With
        ' no addresses the string is empty, and Substring(1) throws.
        For _Count = 0 To _IPHost.AddressList.Length - 1
            test += "," + _IPHost.AddressList(_Count).ToString
        Next
        test = test.Substring(1)
        _IPAddress = Nothing

        Return test
    End Function


    Private Shared Function runAtServer(ByVal server As String) As Boolean
        Dim i As Integer
        Dim ts As String

        ' Only the text before the first comma is compared, so "HOST\SQL,1433" is tested as
        ' "HOST\SQL".
        i = InStr(1, server, ",")
        If i > 0 Then
            ts = Mid(server, 1, i - 1)
        Else
            ts = server
        End If
        If UCase(ts) = "(LOCAL)" Then
            Return True
        ElseIf ts = "." Then
            Return True
        ElseIf InStr("," & UCase(getLocalDBServer) & ",", "," & UCase(ts) & ",") > 0 Then
            Return True
        ElseIf InStr("," & UCase(getIPAddress) & ",", "," & UCase(ts) & ",") > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Shared Function getReg_dbp() As String
        Dim regKey As Microsoft.Win32.RegistryKey
        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Cynoren\Excel Server", False)
        Dim s As String
        If Not regKey Is Nothing Then
            s = regKey.GetValue("dbp")
            regKey.Close()
        End If
        regKey = Nothing
        ' A missing key or value gives an empty result; otherwise the value follows a "|"
        ' separator so it can be appended straight to the server name.
        If s = "" Then
            Return ""
        Else
            Return "|" & s
        End If
    End Function

    Public Shared Function getDbPwd(ByVal Server As String, ByRef mRm As Resources.ResourceManager, ByRef page As System.Web.UI.Page) As String
        Dim newStr1 As String
        newStr1 = Server
        Try
            ' The lock is held across the whole lookup, including the socket call, and Finally
            ' releases it even on the early Return.
            page.Application.Lock()
            If Not page.Application("DBServer") Is Nothing Then
                If page.Application("DBServer").ToString.ToUpper.Trim = Server.ToUpper.Trim Then
                    If Not page.Application("DBSvrAndPwd") Is Nothing Then
                        ' The cached string is reused only for the same server, compared trimmed
                        ' and case-insensitively, and only while SessionCount is above 1.
                        If page.Application("SessionCount") > 1 Then
                            newStr1 = page.Application("DBSvrAndPwd")
                            Return newStr1
                        End If
                    End If
                End If
            End If


            If runAtServer(Server) Then
                newStr1 = Server & getReg_dbp()
            Else
                Dim i As Integer, ts As String
                ts = Server
                ' The instance part after "\" and then the port after "," are cut off, so
                ' "SRV\INST,1433" is queried as "SRV".
                i = InStr(ts, "\")
                If i > 0 Then ts = Left(ts, i - 1)
                i = InStr(ts, ",")
                If i > 0 Then ts = Left(ts, i - 1)
                Dim ret As String, s As String = Nothing
                ret = mySocket.socketSendReceive(ts, 60180, s)
                If ret.Length > 0 Then
                    ' The reply is read as follows: "-1" is an error, with s as its message when s
                    ' is given. "0" means nothing is appended. A reply starting with "1" becomes
                    ' "|" plus the rest, and any other reply is appended as it is.
                    If ret = "-1" Then
                        If s Is Nothing OrElse s.Length = 0 Then
                            ' These exceptions are caught by the Catch below, so the cache is not
                            ' updated and the caller gets the value newStr1 holds at that point.
                            Throw New Exception(mRm.GetString("00597"))
                        Else
                            Throw New Exception(s)
                        End If
                    ElseIf ret = "0" Then
                        ret = ""
                    ElseIf ret.Substring(0, 1) = "1" Then
                        ret = "|" & ret.Substring(1)
                    End If
                    newStr1 = Server & ret
                End If
            End If
            ' The cache is refreshed on every path that reaches here, including an empty socket
            ' reply, which leaves newStr1 equal to Server.
            page.Application("DBServer") = Server
            page.Application("DBSvrAndPwd") = newStr1
        Catch ex As Exception
        Finally
            page.Application.UnLock()
        End Try
        Return newStr1
    End Function

End Class
