Imports System.IO
Imports System.Web
Imports Microsoft.VisualBasic
''' <summary>
''' Streams back the file named by the virtual path in query parameter "p", refusing files that
''' IsProtectedFile rejects.
''' </summary>
Public Class GetFile
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim sPath As String
        sPath = Request.QueryString("p")
        ' QueryString values arrive already decoded once, so this decodes them a second time. A
        ' missing or empty p produces no output.
        sPath = Server.UrlDecode(sPath)
        If Not sPath = "" Then DownFile(Server.MapPath(sPath))
    End Sub
    Private Sub DownFile(ByVal fileName As String)
        Dim dFile As New FileInfo(fileName)
        ' A missing or protected file leaves the response empty. Otherwise the file is written,
        ' flushed and the connection closed.
        If dFile.Exists AndAlso Not IsProtectedFile(dFile) Then
            Response.WriteFile(dFile.FullName)
            Response.Flush()
            Response.Close()
        End If
        dFile = Nothing
    End Sub
    Private Function IsProtectedFile(ByVal dFile As FileInfo) As Boolean
        ' Adds exactly one trailing separator so a root of "c:\site" yields "c:\site\", which does
        ' not prefix "c:\site2\x.txt". Both sides are lower-cased, so the comparison ignores case.
        Dim sRoot As String = Path.GetFullPath(Request.PhysicalApplicationPath).TrimEnd(Path.DirectorySeparatorChar).ToLower() & Path.DirectorySeparatorChar
        Dim sFull As String = dFile.FullName.ToLower()
        If Not sFull.StartsWith(sRoot) Then Return True
        ' Source, config, project, binary and database extensions are refused.
        Select Case dFile.Extension.ToLower()
            Case ".config", ".vb", ".cs", ".aspx", ".asax", ".ascx", ".asmx", ".ashx", ".resx", ".resources", _
                 ".vbproj", ".csproj", ".sln", ".suo", ".user", ".dll", ".pdb", ".licx", ".webinfo", ".mdb", ".mdf", ".ldf"
                Return True
        End Select
        ' Takes the first folder below the root; "c:\site\bin\x.txt" gives "bin", which is
        ' refused.
        Dim sTopDir As String = sFull.Substring(sRoot.Length).Split(Path.DirectorySeparatorChar)(0)
        Select Case sTopDir
            Case "bin", "app_code", "app_data", "app_globalresources", "app_localresources", "app_webreferences", "app_browsers"
                Return True
        End Select
        Return False
    End Function
End Class
