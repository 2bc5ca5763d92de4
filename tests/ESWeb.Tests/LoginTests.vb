Imports System.Net
Imports Xunit

''' <summary>
''' Each test builds its own Browser instead of using LogIn, because the login steps themselves are
''' what is checked.
''' </summary>
<Collection("site")>
Public Class LoginTests

    ''' <summary>Logs in from the home page and returns the page that comes back.</summary>
    Private Shared Function HomeLogin(ByVal b As Browser, ByVal user As String, ByVal pwd As String, ByVal ParamArray more() As String) As String
        ' Fields are name/value pairs. __EVENTTARGET set to btnSubmit fires the login as the
        ' button's postback would.
        Dim fields As New List(Of String) From {"__EVENTTARGET", "btnSubmit", "txtUid", user, "txtPwd", pwd, "txtServerName", "(local)"}
        ' Extra pairs, such as the deputy checkbox, ride along with the login fields.
        fields.AddRange(more)
        ' index.aspx is fetched first, so the postback carries that page's form state.
        Return b.PostBack(b.Get("index.aspx"), "index.aspx", fields.ToArray())
    End Function

    <Fact>
    Public Sub HomePageLogsInToTheFrameset()
        Dim b As New Browser
        Dim page As String = HomeLogin(b, "alice", "wrong")
        ' A wrong password keeps the home page with a message and no redirect.
        Assert.Contains("Login failed. Unknown user or wrong password.", page)
        Assert.DoesNotContain("frameset.aspx", page)
        page = HomeLogin(b, "alice", "alice123")
        ' A successful login answers with a script that sends the top window to the frameset.
        Assert.Contains("window.top.location.href='main/frameset.aspx'", page)
        page = b.Get("main/frameset.aspx")
        Assert.Contains("name=""leftFrame"" src=""left_begin.aspx""", page)
        Assert.Contains("name=""main"" src=""todolist.aspx""", page)
        page = b.Get("main/left_begin.aspx")
        Assert.Contains(">Sales Order</a>", page)
        ' Template links in the left pane open rcFrame with flag B and the template id read from
        ' data-id.
        Assert.Contains("rcFrame.aspx?repref="" + a[i].getAttribute(""data-id"") + ""&flag=B""", page)
        ' After a login, the home page fills in the last user name.
        Assert.Contains("value=""alice"" name=""txtUid""", b.Get("index.aspx"))
    End Sub

    <Fact>
    Public Sub HomePageNoticeOpensItsPage()
        Dim b As New Browser
        Assert.Contains("<a href='Appfunc/notice1.aspx?id=1' target=_blank>Welcome to the forms site</a>", b.Get("index.aspx"))
        Assert.Contains("Log in with your user name and password", b.Get("Appfunc/notice1.aspx?id=1"))
    End Sub

    <Fact>
    Public Sub LoginPageLogsInAndOutWhenOpenedAgain()
        Dim b As New Browser
        Dim page As String = b.Get("main/login.aspx")
        ' Here the login button is posted by name and value, not through __EVENTTARGET.
        page = b.PostBack(page, "main/login.aspx", "btnSubmit", "Login", "txtUid", "bob", "txtPwd", "bob123", "txtServerName", "(local)")
        Assert.Contains("window.top.location.href='frameset.aspx'", page)
        Assert.Contains("Change Password", b.Get("main/left_me.aspx"))
        ' Opening login.aspx again shows the form and ends the session, as the next line checks.
        Assert.Contains("name=""txtUid""", b.Get("main/login.aspx"))
        Assert.DoesNotContain("Change Password", b.Get("main/left_me.aspx"))
    End Sub

    <Fact>
    Public Sub LoginPageRefusesUidFromAnUnlistedReferrer()
        Dim b As New Browser With {.Referer = "http://elsewhere.example/portal.html"}
        Dim page As String = b.Get("main/login.aspx?uid=alice")
        ' A uid login from this referrer is refused through the error page and opens no frameset.
        Assert.Contains("showError.aspx?errMessage=Login+failed.", page)
        Assert.DoesNotContain("frameset.aspx", page)
        b.Referer = "http://127.0.0.1:8080/trusted.html?from=portal"
        ' With the second referrer, the same uid-only request logs in.
        Assert.Contains("window.top.location.href='frameset.aspx'", b.Get("main/login.aspx?uid=alice"))
    End Sub

    <Fact>
    Public Sub ExpiredPasswordOpensChangePasswordWithAFullSession()
        Dim b As New Browser
        Dim page As String = b.Get("main/login.aspx")
        page = b.PostBack(page, "main/login.aspx", "btnSubmit", "Login", "txtUid", "erin", "txtPwd", "erin123", "txtServerName", "(local)")
        Assert.Contains("Your password has expired.", page)
        ' An expired password still logs in fully; it opens the change-password page with exp=1.
        Assert.Contains("window.open('../sa/chgPwd.aspx?exp=1'", page)
        Assert.Contains("Change Password", b.Get("main/left_me.aspx"))
        Assert.Contains("name=""txtUid""", b.Get("main/login.aspx"))
    End Sub

    <Fact>
    Public Sub DeputyChoosesWhomToWorkFor()
        Dim b As New Browser
        ' With the deputy box ticked, login goes to selectReplacer instead of the frameset.
        Dim page As String = HomeLogin(b, "alice", "alice123", "chkWorkByReplacer", "on")
        Assert.Contains("window.top.location.href='main/selectReplacer.aspx'", page)
        page = b.Get("main/selectReplacer.aspx")
        Assert.Contains("<option value=""3"">Bob Jones</option>", page)
        ' cboReplacer posts back on change; choosing user 3 lands on the frameset.
        b.PostBack(page, "main/selectReplacer.aspx", "__EVENTTARGET", "cboReplacer", "cboReplacer", "3")
        Assert.EndsWith("/main/frameset.aspx", b.LastUrl)
        ' Working for someone else leaves Change Password out of the personal menu.
        Assert.DoesNotContain("Change Password", b.Get("main/left_me.aspx"))
    End Sub

    <Fact>
    Public Sub OnlyTheAdministratorSeesTheSystemMenu()
        Dim admin As New Browser, user As New Browser
        HomeLogin(admin, "admin", "admin123")
        HomeLogin(user, "bob", "bob123")
        ' The system menu and the Budget Plan template are shown to admin but not to an ordinary
        ' user.
        Assert.Contains("<a href=../sys/DefinedUrlList.aspx target=main>", admin.Get("main/left_sys.aspx"))
        Assert.DoesNotContain("DefinedUrlList", user.Get("main/left_sys.aspx"))
        Assert.Contains(">Budget Plan</a>", admin.Get("main/left_begin.aspx"))
        Assert.DoesNotContain("Budget Plan", user.Get("main/left_begin.aspx"))
    End Sub

    <Fact>
    Public Sub VerifyCodeImageIsDrawnAndChecked()
        Dim b As New Browser
        Dim answer As String = b.Get("main/getImgCode.aspx?sType=0&sWidth=0&sHeight=0")
        ' The answer is JSON whose oImg field is the image path, relative to the site root.
        Dim img As String = Text.RegularExpressions.Regex.Match(answer, """oImg"":""([^""]+)""").Groups(1).Value
        Dim gif() As Byte = New WebClient().DownloadData(Site.Root & img)
        ' A GIF of four characters, 12 pixels each.
        Assert.Equal("GIF", Text.Encoding.ASCII.GetString(gif, 0, 3))
        ' Bytes 6 and 7 of a GIF hold the width, low byte first: 48 + 256*0 = 48.
        Assert.Equal(48, gif(6) + 256 * gif(7))
        ' sType=1 checks a sent code, and "x" is not the drawn one.
        Assert.Contains("The verification code is incorrect.", b.Get("main/getImgCode.aspx?sType=1&sSendVfCode=x"))
    End Sub
End Class
