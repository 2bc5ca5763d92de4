Imports Xunit

<Collection("site")>
Public Class ChgPwdTests
    Private Shared ReadOnly Rm As New Resources.ResourceManager("ESWeb.res", GetType(ESWeb.Global).Assembly)

    Private Shared Function Change(ByVal b As Browser, ByVal oldPwd As String, ByVal newPwd As String, ByVal newPwd1 As String) As String
        Dim page As String = b.Get("sa/chgPwd.aspx")
        Return b.PostBack(page, "sa/chgPwd.aspx", "txtOldPwd", oldPwd, "txtNewPwd", newPwd, "txtNewPwd1", newPwd1, "btnOk", "OK")
    End Function

    <Fact>
    Public Sub ChangesThePasswordSoOnlyTheNewOneLogsIn()
        Dim login As String = UserRegTests.NewLogin("cp")
        UserRegTests.Register(New Browser(), login, "old1", True)
        Dim b As New Browser()
        CustomLoginTests.Login(b, login, "old1")
        Assert.Contains(">" & Rm.GetString("00060") & "<", Change(b, "old1", "new1", "new1"))
        Assert.Equal("{""isOk"":true}", CustomLoginTests.Login(New Browser(), login, "new1"))
        Assert.Contains("""isOk"":false", CustomLoginTests.Login(New Browser(), login, "old1"))
    End Sub

    <Fact>
    Public Sub RefusesAWrongOldPasswordAndAMismatchedConfirmation()
        Dim login As String = UserRegTests.NewLogin("cpw")
        UserRegTests.Register(New Browser(), login, "old1", True)
        Dim b As New Browser()
        CustomLoginTests.Login(b, login, "old1")
        Assert.Contains(">The old password is wrong.<", Change(b, "bad", "new1", "new1"))
        Assert.Contains(">" & Rm.GetString("00059") & "<", Change(b, "old1", "new1", "new2"))
        Assert.Equal("{""isOk"":true}", CustomLoginTests.Login(New Browser(), login, "old1"))
    End Sub
End Class
