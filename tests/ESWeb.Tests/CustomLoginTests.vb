Imports Xunit

<Collection("site")>
Public Class CustomLoginTests
    Friend Shared Function Login(ByVal b As Browser, ByVal uid As String, ByVal pwd As String) As String
        ' customLogin answers in JSON rather than a page, and uOp login selects the login action.
        Return b.Post("RequestUrl/customLogin.aspx", New Dictionary(Of String, String) From {{"uLogin", uid}, {"uPwd", pwd}, {"uOp", "login"}})
    End Function

    <Fact>
    Public Sub LogsInIntoTheSessionTheClientKeeps()
        Dim b As New Browser()
        ' A wrong password gives isOk false with a non-empty errMsg and nothing else. The same
        ' Browser then logs in, and its cookies carry the session into the frameset pages.
        Assert.Matches("^\{""isOk"":false,""errMsg"":""[^""]+""\}$", Login(b, "alice", "wrong"))
        Assert.Equal("{""isOk"":true}", Login(b, "alice", "alice123"))
        Assert.Contains("src=""left_me.aspx""", b.Get("main/frameset.aspx"))
        Assert.Contains("href=../sa/chgPwd.aspx ", b.Get("main/left_me.aspx"))
    End Sub

    <Fact>
    Public Sub AnotherUserReplacesTheEarlierLogin()
        Dim uid As String = UserRegTests.NewLogin("sw")
        UserRegTests.Register(New Browser(), uid, "pw1", True)
        Dim b As New Browser()
        Assert.Equal("{""isOk"":true}", Login(b, "bob", "bob123"))
        ' The second login in the same session takes over. The password form then accepts pw1,
        ' which belongs to the new user, not to bob.
        Assert.Equal("{""isOk"":true}", Login(b, uid, "pw1"))
        Dim page As String = b.Get("sa/chgPwd.aspx")
        page = b.PostBack(page, "sa/chgPwd.aspx", "txtOldPwd", "pw1", "txtNewPwd", "pw2", "txtNewPwd1", "pw2", "btnOk", "OK")
        Assert.Contains(">The password was changed.<", page)
    End Sub

    <Fact>
    Public Sub CountsUpTheSameUserWithoutAPasswordCheck()
        Dim b As New Browser()
        Assert.Equal("{""isOk"":true}", Login(b, "bob", "bob123"))
        ' Logging in again as the same user, in another case, succeeds even with any password.
        Assert.Equal("{""isOk"":true}", Login(b, "BOB", "not checked"))
    End Sub
End Class
