Imports Xunit

<Collection("site")>
Public Class ChgPwdTests
    ''' <summary>
    ''' Expected messages come from the site's own resources, so the asserts follow its wording
    ''' whatever text the keys hold.
    ''' </summary>
    Private Shared ReadOnly Rm As New Resources.ResourceManager("ESWeb.res", GetType(ESWeb.Global).Assembly)

    ''' <summary>
    ''' The form is loaded first so the postback starts from its page. Old, new and confirmation are
    ''' then posted with OK, and the reply page is returned.
    ''' </summary>
    Private Shared Function Change(ByVal b As Browser, ByVal url As String, ByVal oldPwd As String, ByVal newPwd As String, ByVal newPwd1 As String) As String
        Dim page As String = b.Get(url)
        Return b.PostBack(page, url, "txtOldPwd", oldPwd, "txtNewPwd", newPwd, "txtNewPwd1", newPwd1, "btnOk", "OK")
    End Function

    <Fact>
    Public Sub ChangesThePasswordSoOnlyTheNewOneLogsIn()
        ' Each test uses a fresh login, so changing its password touches no user another test
        ' relies on.
        Dim uid As String = UserRegTests.NewLogin("cp")
        UserRegTests.Register(New Browser(), uid, "old1", True)
        Dim b As New Browser()
        UserRegTests.LogIn(b, uid, "old1")
        Assert.Contains("src=""left_me.aspx""", b.Get("main/frameset.aspx"))
        Assert.Contains("href=../sa/chgPwd.aspx ", b.Get("main/left_me.aspx"))
        ' After the change, a fresh session gets into frameset with new1, while old1 no longer
        ' does.
        Assert.Contains(">" & Rm.GetString("00060") & "<", Change(b, "sa/chgPwd.aspx", "old1", "new1", "new1"))
        Assert.Contains("location.href='frameset.aspx'", UserRegTests.LogIn(New Browser(), uid, "new1"))
        Assert.DoesNotContain("frameset.aspx", UserRegTests.LogIn(New Browser(), uid, "old1"))
    End Sub

    <Fact>
    Public Sub RefusesAWrongOldPasswordAndAMismatchedConfirmation()
        Dim uid As String = UserRegTests.NewLogin("cpw")
        UserRegTests.Register(New Browser(), uid, "old1", True)
        Dim b As New Browser()
        UserRegTests.LogIn(b, uid, "old1")
        ' The wrong old password and the mismatched confirmation are each refused. old1 still logs
        ' in afterwards, so neither attempt changed anything.
        Assert.Contains(">The old password is wrong.<", Change(b, "sa/chgPwd.aspx", "bad", "new1", "new1"))
        Assert.Contains(">" & Rm.GetString("00059") & "<", Change(b, "sa/chgPwd.aspx", "old1", "new1", "new2"))
        Assert.Contains("location.href='frameset.aspx'", UserRegTests.LogIn(New Browser(), uid, "old1"))
    End Sub

    <Fact>
    Public Sub AUserWhoMayNotChangeThePasswordGetsNoMenuEntry()
        ' carl (stubs/data/chgpwd.xml, PwdNoChange) is read by this test only.
        Dim b As New Browser()
        UserRegTests.LogIn(b, "carl", "carl123")
        Dim menu As String = b.Get("main/left_me.aspx")
        ' The menu is still built, with its agent entry; only the change-password link is left
        ' out.
        Assert.Contains("../Agent/AgentSet.aspx", menu)
        Assert.DoesNotContain("chgPwd", menu)
    End Sub

    <Fact>
    Public Sub AnExpiredPasswordOpensTheFormAtLoginAndIsChangedThere()
        ' eve (stubs/data/chgpwd.xml) is read by this test only.
        Dim b As New Browser()
        Dim page As String = UserRegTests.LogIn(b, "eve", "eve123")
        ' An expired password makes the login page open chgPwd with exp=1 in a new window instead
        ' of going to frameset.
        Assert.Contains("window.open('../sa/chgPwd.aspx?exp=1'", page)
        Assert.Contains(">" & Rm.GetString("00288") & "<", b.Get("sa/chgPwd.aspx?exp=1"))
        Assert.Contains(">" & Rm.GetString("00060") & "<", Change(b, "sa/chgPwd.aspx?exp=1", "eve123", "eve456", "eve456"))
        ' The login is repeated from that same login page with the new password, which now goes
        ' through to frameset.
        page = b.PostBack(page, "main/login.aspx", "txtUid", "eve", "txtPwd", "eve456", "btnSubmit", "Login")
        Assert.Contains("location.href='frameset.aspx'", page)
    End Sub
End Class
