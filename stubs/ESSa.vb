' Stand-in for the application server's ESSa library (users, registration, home settings and
' login sessions), written from the project's own calls and working over the store (Store.vb).
Imports System.Data

Namespace ESSa

    Public Enum verifyUserWay
        verifyOffice = 0
        verifyExcelServer = 1
    End Enum

    ''' <summary>One user of the store: GetOne loads it, Reg adds it, loginAuth checks it.</summary>
    Partial Public Class User
        Inherits ServerObject
        Public Id As Long
        Public Name As String = ""
        Public Login As String = ""
        Public Pwd As String = ""
        Public isAdministrator As Boolean
        Public PwdNoChange As Boolean
        Public useOTPAuth As Boolean
        Public validDay As Integer = -1
        Public uType As Integer
        Public isOuter As Boolean
        Public company As String = ""
        Public Address As String = ""
        Public telePhone As String = ""
        Public zipcode As String = ""
        Public MobilePhone As String = ""
        Public Email As String = ""

        Private Sub Load(ByVal r As DataRow)
            Id = Num(r, "id")
            Name = Txt(r, "name")
            Login = Txt(r, "login")
            Pwd = Txt(r, "pwd")
            isAdministrator = Flag(r, "isAdministrator")
            PwdNoChange = Flag(r, "PwdNoChange")
            useOTPAuth = Flag(r, "useOTPAuth")
            validDay = CInt(IIf(Txt(r, "validDay") = "", -1, Num(r, "validDay")))
            uType = CInt(Num(r, "uType"))
            isOuter = Flag(r, "isOuter")
            company = Txt(r, "company")
            Address = Txt(r, "Address")
            telePhone = Txt(r, "telePhone")
            zipcode = Txt(r, "zipcode")
            MobilePhone = Txt(r, "MobilePhone")
            Email = Txt(r, "Email")
        End Sub

        ''' <summary>Loads the user found by key: 1 id, 2 name, 3 login.</summary>
        Public Function GetOne(ByVal key As Integer, ByVal value As Object, Optional ByVal a As Boolean = False, Optional ByVal b As String = "", Optional ByVal c As Boolean = False, Optional ByVal d As Boolean = False) As Boolean
            ClearErr()
            Dim col As String = CStr(IIf(key = 1, "id", IIf(key = 2, "name", "login")))
            Dim r As DataRow = FindOne("users", col, value)
            If r Is Nothing Then Return Fail(-2, "User not found: " & CStr(value))
            Load(r)
            Return True
        End Function

        ''' <summary>Checks login and password and opens a server session (sessId); rc is 0.</summary>
        Public Function loginAuth(ByVal uid As String, ByVal pwd As String, ByRef sessId As String, ByVal a As Object, ByVal b As Object, ByVal c As Object, ByRef rc As Short, ByVal d As Boolean, ByVal useLDAP As Boolean, ByVal clientIps As String, ByVal e As Object, ByVal verifyWay As Integer) As Boolean
            ClearErr()
            rc = 0
            Dim r As DataRow = FindOne("users", "login", uid)
            If r Is Nothing OrElse uid = "" Then Return Fail(-3, "Unknown user or wrong password.")
            ' A directory login (useLDAP) was checked by the caller's directory, not by password.
            If Not useLDAP AndAlso Txt(r, "pwd") <> CStr(IIf(pwd Is Nothing, "", pwd)) Then Return Fail(-3, "Unknown user or wrong password.")
            Load(r)
            sessId = Guid.NewGuid().ToString("N")
            Store.Add("sessions", "id", sessId, "userId", Id, "start", Now.ToString("s"), "ip", clientIps)
            Return True
        End Function

        ''' <summary>Registers this user (Name, Login, Pwd and the rest) in department dept.</summary>
        Public Function Reg(ByVal dept As String, ByVal attr As String) As Boolean
            ClearErr()
            SyncLock Store.Lock
                If FindOne("users", "login", Login) IsNot Nothing Then Return Fail(-4, "The login is taken: " & Login)
                Dim d As DataRow = FindOne("departments", "id", dept)
                If d Is Nothing Then d = FindOne("departments", "name", dept)
                If d Is Nothing AndAlso isOuter Then d = FindOne("departments", "isOuter", "1")
                Dim r As DataRow = Store.Add("users", "name", Name, "login", Login, "pwd", Pwd, "deptId", IIf(d Is Nothing, "", Txt(d, "id")),
                    "attr", attr, "isOuter", IIf(isOuter, "1", "0"), "company", company, "Address", Address, "telePhone", telePhone,
                    "zipcode", zipcode, "MobilePhone", MobilePhone, "Email", Email, "uType", 0, "validDay", -1)
                Id = Num(r, "id")
            End SyncLock
            Return True
        End Function

        ''' <summary>Changes the password after checking the old one.</summary>
        Public Function chgPwd(ByVal oldPwd As String, ByVal newPwd As String) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("users", "id", Id)
            If r Is Nothing Then Return Fail(-2, "User not found.")
            If Txt(r, "pwd") <> CStr(IIf(oldPwd Is Nothing, "", oldPwd)) Then Return Fail(-5, "The old password is wrong.")
            SyncLock Store.Lock
                r("pwd") = newPwd
                r("validDay") = "-1"
            End SyncLock
            Pwd = newPwd
            validDay = -1
            Return True
        End Function
    End Class

    Public Class UserClass
        Inherits User
    End Class

    ''' <summary>The settings of the server's home: account day, workflow, registration.</summary>
    Partial Public Class Home
        Inherits ServerObject
        Public AcctDay As Integer
        Public hasWorkFlow As Boolean
        Public useOTPAuth As Boolean
        Public allowRegUser As Boolean
        Public allowOuter As Boolean
        Public regPrompt As String = ""
        Public emailContent As String = ""

        Public Overrides Function connect(ByVal server As String, ByVal db As String, Optional ByVal extra As String = "") As Boolean
            If Not MyBase.connect(server, db) Then Return False
            Dim t As DataTable = Store.Table("home")
            If t.Rows.Count = 0 Then Return True
            Dim r As DataRow = t.Rows(0)
            AcctDay = CInt(Num(r, "AcctDay"))
            hasWorkFlow = Flag(r, "hasWorkFlow")
            useOTPAuth = Flag(r, "useOTPAuth")
            allowRegUser = Flag(r, "allowRegUser")
            allowOuter = Flag(r, "allowOuter")
            regPrompt = Txt(r, "regPrompt")
            emailContent = Txt(r, "emailContent")
            Return True
        End Function
    End Class

    Public Class HomeClass
        Inherits Home
    End Class

    ''' <summary>The server's login sessions.</summary>
    Partial Public Class Sessions
        Inherits ServerObject

        Public Function Terminate(ByVal sessId As String) As Boolean
            SyncLock Store.Lock
                For Each r As DataRow In Find("sessions", "id", sessId)
                    r.Delete()
                Next
                Store.Table("sessions").AcceptChanges()
            End SyncLock
            Return True
        End Function
    End Class

    Public Class SessionsClass
        Inherits Sessions
    End Class
End Namespace
