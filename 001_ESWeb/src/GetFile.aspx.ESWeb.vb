Imports System.IO
Imports System.Web
Imports Microsoft.VisualBasic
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
        sPath = Server.UrlDecode(sPath)
        If Not sPath = "" Then DownFile(Server.MapPath(sPath))
    End Sub
    Private Sub DownFile(ByVal fileName As String)
        Dim dFile As New FileInfo(fileName)
        If dFile.Exists Then
            Response.WriteFile(dFile.FullName)
            Response.Flush()
            Response.Close()
        End If
        dFile = Nothing
    End Sub
End Class
