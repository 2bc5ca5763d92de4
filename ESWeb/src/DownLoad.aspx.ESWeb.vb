Imports System
Imports System.IO
Imports System.Threading
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Resources

Imports Microsoft.Web.UI.WebControls

''' <summary>
''' Lists the files in a server download folder as two parallel comma-separated strings of quoted
''' entries, one of links and one of local paths. It fills them on the first request and then
''' data-binds the page.
''' </summary>
Public Class DownLoad
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds entries of the form "getFile.aspx?p=&lt;serverDir&gt;/&lt;url-encoded name&gt;", each
    ''' in double quotes and separated by commas.
    ''' </summary>
    Public msServerPath As String
    ''' <summary>
    ''' Holds the matching entries "&lt;localDir&gt;/&lt;name&gt;" in the same order, with every
    ''' backslash turned into a forward slash.
    ''' </summary>
    Public msLocalPath As String
    Public mRm As ResourceManager
    Public mName As String

    ''' <summary>
    ''' Physical path of the server folder, with forward slashes and URL-decoded.
    ''' </summary>
    Public msTempDir As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        ' The resource manager is shared through Application state. mName is the lower-cased
        ' current UI culture name.
        mRm = Application("RM")
        mName = Thread.CurrentThread.CurrentUICulture.Name.ToLower
        If mRm Is Nothing Then
            errDebug(Me, "-32", "Localized resources were not available." + _
                                     "<p>Please contact the administrator.", True)
            Exit Sub
        End If
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        If IsPostBack = False Then
            Dim sDirFile As String = ""
            If Not Request.QueryString("localDir") Is Nothing Then
                sDirFile = Server.UrlDecode(Request.QueryString("localDir"))
            Else
                sDirFile = "c:\"   ' 文件服务器目录
            End If
            ' A trailing backslash is removed so that getPath's localDir + "\" + name is not
            ' doubled. For example, "c:\" becomes "c:", which yields "c:\a.txt" and then
            ' "c:/a.txt".
            If sDirFile.Length > 0 Then
                If Microsoft.VisualBasic.Right(sDirFile, 1) = "\" Then
                    sDirFile = Microsoft.VisualBasic.Left(sDirFile, sDirFile.Length - 1)
                End If
            End If
            Dim sWebDir As String = ""
            ' Unlike localDir, this value is not URL-decoded. It is used both for MapPath and as
            ' the link prefix.
            If Not Request.QueryString("serverDir") Is Nothing Then
                sWebDir = Request.QueryString("serverDir")
            Else
                sWebDir = "../download" '下载临时目录
            End If
            ' getPath's Boolean result is ignored; only the ByRef fields matter.
            getPath(Server.MapPath(sWebDir), "getFile.aspx?p=" & sWebDir, sDirFile, msServerPath, msLocalPath)
            msTempDir = Server.UrlDecode(Server.MapPath(sWebDir).Replace("\", "/"))
            Me.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' A folder that is missing leaves the outputs untouched and returns False. An empty folder is
    ''' deleted and also returns False. Otherwise every file is appended; for files "a.txt" and "b
    ''' c.txt" under "../download", serverPath gets
    ''' "getFile.aspx?p=../download/a.txt","getFile.aspx?p=../download/b+c.txt".
    ''' </summary>
    Private Function getPath(ByVal filePath As String, ByVal serverDir As String, ByVal localDir As String, ByRef serverPath As String, ByRef localPath As String) As Boolean
        Dim dirInfo As New DirectoryInfo(filePath) ' 检测临时目录中是否有文件
        On Error GoTo err_Renamed
        Dim _File As FileInfo
        If dirInfo.Exists Then
            If dirInfo.GetFiles.Length = 0 Then
                dirInfo.Delete()
            Else
                For Each _File In dirInfo.GetFiles
                    ' The fields start as Nothing, which VB treats as equal to "", so the first
                    ' entry gets no leading comma.
                    If serverPath = "" Then
                        serverPath = """" + serverDir + "/" + Server.UrlEncode(_File.Name) + """"
                    Else
                        serverPath = serverPath + ",""" + serverDir + "/" + Server.UrlEncode(_File.Name) + """"
                    End If
                    If localPath = "" Then
                        localPath = """" + localDir + "\" + _File.Name + """"
                    Else
                        localPath = localPath + ",""" + localDir + "\" + _File.Name + """"
                    End If
                Next
                ' The replacement runs after the loop, so it converts the separators inside
                ' localDir as well as the joining backslash.
                localPath = localPath.Replace("\", "/")
                getPath = True
            End If
        End If
exit_Renamed:
        dirInfo = Nothing
        _File = Nothing
        Exit Function
' Any error clears both lists, writes a message into the response and resumes at the cleanup
' label.
err_Renamed:
        serverPath = ""
        localPath = ""
        getPath = False
        Response.Write("The file list could not be read.")
        Resume exit_Renamed
    End Function

End Class
