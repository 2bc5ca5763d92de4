Imports Xunit

''' <summary>
''' Exercises self-registration on main/userreq.aspx and login at main/login.aspx. Each test uses a
''' fresh login from NewLogin, so repeated runs do not clash. Register first posts back the
''' inner-user radio button when needed, then fills and submits the form. A login counts as good
''' when its answer redirects to frameset.aspx. Results are matched against the site's resource
''' messages through Rm.
''' </summary>
<Collection("site")>
Public Class UserRegTests
    Private Shared ReadOnly Rm As New Resources.ResourceManager("ESWeb.res", GetType(ESWeb.Global).Assembly)

    ''' <summary>Fills main/userreq.aspx as a user would (inner users first switch the radio) and submits it.</summary>
    Friend Shared Function Register(ByVal b As Browser, ByVal login As String, ByVal pwd As String, ByVal outer As Boolean, Optional ByVal email As String = "x@example.test", Optional ByVal name As String = Nothing) As String
        Dim page As String = b.Get("main/userreq.aspx")
        ' The rdoInner postback redraws the form for inner users, and its hidden fields carry into
        ' the final post.
        If Not outer Then page = b.PostBack(page, "main/userreq.aspx", "__EVENTTARGET", "rdoInner", "userType", "rdoInner")
        Return b.PostBack(page, "main/userreq.aspx", "userType", If(outer, "rdoOuter", "rdoInner"), "txtName", If(name, login & " name"),
            "txtLogin", login, "txtPwd", pwd, "txtCompany", "Acme", "txtAddress", "1 Main St", "txtZipcode", "12345",
            "txtTelePhone", "555 0100", "txtDept", "Head Office", "txtMobile", "555 0101", "txtEmail", email,
            "txtattribute", "", "btnSubmit", "Submit")
    End Function

    ''' <summary>Logs in at main/login.aspx and returns the answer (it sends a good login to frameset.aspx).</summary>
    Friend Shared Function LogIn(ByVal b As Browser, ByVal uid As String, ByVal pwd As String) As String
        Dim page As String = b.Get("main/login.aspx")
        Return b.PostBack(page, "main/login.aspx", "txtUid", uid, "txtPwd", pwd, "btnSubmit", "Login")
    End Function

    Friend Shared Function NewLogin(ByVal prefix As String) As String
        ' The prefix plus the first 8 hex digits of a new GUID, e.g. "out" followed by 8
        ' characters.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Public Sub RegistersAnOuterUserWhoCanThenLogIn()
        Dim uid As String = NewLogin("out")
        Dim page As String = Register(New Browser(), uid, "pw1", True)
        Assert.Contains(Rm.GetString("00346") & "Your account can be used at once.", page)
        Assert.Contains("location.href='frameset.aspx'", LogIn(New Browser(), uid, "pw1"))
    End Sub

    <Fact>
    Public Sub RegistersAnInnerUserWithDepartmentAndNoEmail()
        Dim uid As String = NewLogin("in")
        Dim page As String = Register(New Browser(), uid, "pw1", False, "")
        Assert.DoesNotContain("id=""tCom""", page)
        Assert.Contains(Rm.GetString("00346"), page)
        Assert.Contains("location.href='frameset.aspx'", LogIn(New Browser(), uid, "pw1"))
    End Sub

    <Fact>
    Public Sub RefusesATakenNameOrLogin()
        Dim uid As String = NewLogin("dup")
        Register(New Browser(), uid, "pw1", True)
        ' The same login under another name must be refused with message 00345.
        Dim page As String = Register(New Browser(), uid, "pw2", True, name:="Other " & uid)
        Assert.Contains(Rm.GetString("00345"), page)
        Assert.DoesNotContain(Rm.GetString("00346"), page)
        ' A new login under a name already taken must be refused with message 00344.
        page = Register(New Browser(), uid & "b", "pw2", True, name:=uid & " name")
        Assert.Contains(Rm.GetString("00344"), page)
        Assert.DoesNotContain(Rm.GetString("00346"), page)
    End Sub

    <Fact>
    Public Sub StopsAnOuterUserWithoutEmail()
        Dim uid As String = NewLogin("noem")
        Dim page As String = Register(New Browser(), uid, "pw1", True, "")
        Assert.Contains("<li>" & Rm.GetString("00341") & "</li>", page)
        Assert.DoesNotContain(Rm.GetString("00346"), page)
        ' A refused registration must leave no account, so logging in must not reach
        ' frameset.aspx.
        Assert.DoesNotContain("frameset.aspx", LogIn(New Browser(), uid, "pw1"))
    End Sub
End Class
