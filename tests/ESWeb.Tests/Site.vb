Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The site, started once for all page tests with the README's start script (start.sh).</summary>
Public Class Site
    Implements IDisposable
    ''' <summary>TEST_PORT, or 8095.</summary>
    Public Shared ReadOnly Port As Integer = CInt(If(Environment.GetEnvironmentVariable("TEST_PORT"), "8095"))
    ''' <summary>
    ''' Starts the site once for every test class in the site collection and gives each test its own
    ''' browser session. Site's constructor runs start.sh with BUILD=0 and the port, then polls an
    ''' error page until it answers; Dispose stops that process. A Browser sends each request to
    ''' Root with its own cookie container, so a session lasts as long as its Browser. Root is built
    ''' from Port, which is declared above it and so is set first.
    ''' </summary>
    Public Shared ReadOnly Root As String = "http://127.0.0.1:" & Port & "/"
    Private ReadOnly mProc As Process

    Public Sub New()
        ' Five levels up from the test output folder is taken as the folder holding start.sh.
        Dim top As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
        ' The script path is quoted, so a folder name with spaces stays one argument to bash.
        Dim psi As New ProcessStartInfo("bash", """" & Path.Combine(top, "start.sh") & """")
        psi.UseShellExecute = False
        psi.EnvironmentVariables("BUILD") = "0"
        psi.EnvironmentVariables("PORT") = CStr(Port)
        mProc = Process.Start(psi)
        ' Each try waits a second first. A WebException after about 120 seconds is rethrown, so
        ' the fixture fails instead of waiting forever.
        Dim until As DateTime = Now.AddSeconds(120)
        Do
            Threading.Thread.Sleep(1000)
            Try
                Dim b As New Browser
                b.Get("main/showError.aspx?errNumber=0&errMessage=up")
                Exit Do
            Catch ex As WebException
                If Now > until Then Throw
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' kill -TERM goes to the bash process's id; the test run then waits up to 20 seconds for
        ' it to exit.
        Process.Start("kill", "-TERM " & mProc.Id).WaitForExit()
        mProc.WaitForExit(20000)
    End Sub
End Class

''' <summary>The page tests' way in: a new browser logged in at main/login.aspx.</summary>
Public Module Sessions
    ''' <summary>pwd: the sample users' name + 123 when not given.</summary>
    Public Function LogIn(ByVal user As String, Optional ByVal pwd As String = Nothing) As Browser
        Dim b As New Browser
        ' The login page's answer is dropped, so a failed login shows only in later requests.
        UserRegTests.LogIn(b, user, If(pwd, user & "123"))
        Return b
    End Function
End Module

''' <summary>
''' Every class marked Collection("site") shares one Site instance through this definition, and
''' xUnit runs those classes one after another.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class

''' <summary>A browser's side of the talk: cookies kept, forms posted back with their hidden fields.</summary>
Public Class Browser
    ''' <summary>
    ''' One container serves every request of this browser, which is what keeps its session.
    ''' </summary>
    Public ReadOnly Cookies As New CookieContainer
    ''' <summary>
    ''' LastUrl is the final URL of the last response, after any redirects that were followed.
    ''' </summary>
    Public LastUrl As String
    Public Referer As String
    ''' <summary>False: a redirect comes back as it is, its target in Location.</summary>
    Public FollowRedirects As Boolean = True
    Public Location As String
    ''' <summary>The last response's headers.</summary>
    Public Headers As WebHeaderCollection

    Public Function [Get](ByVal url As String) As String
        Return Send(url, Nothing)
    End Function

    ''' <summary>Posts the form fields of the last page (hidden ones and the given values) back to url.</summary>
    Public Function PostBack(ByVal page As String, ByVal url As String, ByVal ParamArray fields() As String) As String
        Dim data As New Dictionary(Of String, String)
        ' Every hidden input's name and HTML-decoded value is kept, so view state and event fields
        ' travel back; the given fields then overwrite them.
        For Each m As Match In Regex.Matches(page, "<input[^>]*type=""hidden""[^>]*>", RegexOptions.IgnoreCase)
            Dim n As Match = Regex.Match(m.Value, "name=""([^""]*)""")
            Dim v As Match = Regex.Match(m.Value, "value=""([^""]*)""")
            If n.Success Then data(n.Groups(1).Value) = WebUtility.HtmlDecode(If(v.Success, v.Groups(1).Value, ""))
        Next
        ' fields come in name, value pairs; an odd last entry is ignored.
        For i As Integer = 0 To fields.Length - 2 Step 2
            data(fields(i)) = fields(i + 1)
        Next
        Return Post(url, data)
    End Function

    Public Function Post(ByVal url As String, ByVal data As Dictionary(Of String, String)) As String
        ' Names and values are both percent-escaped for the form body.
        Dim body As String = String.Join("&", data.Select(Function(kv) Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(kv.Value)))
        Return Send(url, body)
    End Function

    Private Function Send(ByVal url As String, ByVal body As String) As String
        ' A relative url is resolved against Root.
        Dim req As HttpWebRequest = CType(WebRequest.Create(New Uri(New Uri(Site.Root), url)), HttpWebRequest)
        req.CookieContainer = Cookies
        req.Timeout = 120000
        req.AllowAutoRedirect = FollowRedirects
        If Referer IsNot Nothing Then req.Referer = Referer
        ' A body makes the request a form POST; Nothing leaves it a GET.
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(body)
            Using s As Stream = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
        End If
        ' GetResponse throws WebException on error statuses and refused connections, which Site's
        ' start-up loop relies on.
        Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
            LastUrl = resp.ResponseUri.ToString()
            Location = resp.Headers("Location")
            Headers = resp.Headers
            ' The body is always read as UTF-8, whatever the response declares.
            Using r As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                Return r.ReadToEnd()
            End Using
        End Using
    End Function
End Class
