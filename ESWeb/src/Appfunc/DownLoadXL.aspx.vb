' Localizes a download page and clears up chart output before it is shown. Page_Init takes the
' shared resource manager from application state and the connection from session state, and sets
' the label text. Page_Load then stops with an error if there is no session connection. On the
' first request only, it passes the chart folder's physical path to CleanUpGIF and binds the page.
Option Strict Off
Option Explicit On

Imports System.Resources
Imports System.Threading.Thread
Imports ESWeb.errWindow
Imports System.Web.UI.WebControls
Imports ESWeb.inc
Imports ESWeb.inc.chartCLs

Namespace Appfunc
Public Class downLoadXL
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page_Load also reads this, so it relies on Page_Init having run first for the same request.
    ''' </summary>
    Public mRm As ResourceManager
    Public mName As String
    Private thisConn As connInfo
    Protected WithEvents l1 As System.Web.UI.WebControls.Label


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        mRm = Application("RM")
        ' The culture name is lowercased, so "en-US" becomes "en-us".
        mName = CurrentThread.CurrentUICulture.Name.ToLower()
        If mRm Is Nothing Then
            errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        Else
            thisConn = Session("conn")

            l1.Text = mRm.GetString("00190")

        End If
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("conn") Is Nothing Then
            ' Binding and exiting here means the chart cleanup below is skipped when there is no
            ' connection.
            errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
            Me.Page.DataBind()
            Exit Sub
        End If
        If Not IsPostBack Then
            ' "../chart" is resolved from this page's folder, so it maps to the chart folder next
            ' to Appfunc.
            CleanUpGIF(Server.MapPath("../chart"))
            Me.Page.DataBind()
        End If
    End Sub


End Class
End Namespace
