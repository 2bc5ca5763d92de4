' Shows the export options for a report and decides whether the current user may export at all.
' Page_Init localizes the checkbox captions on every request and takes the connection from the
' session. On the first request, Page_Load checks that a session connection exists. It then
' combines an application setting with an ACMgr permission check for the report held in
' Session("repref"), and ends the response with a localized message if either check fails.
' Otherwise it keeps the "s" query-string value, puts the report reference in a hidden field,
' pre-fills the path from a cookie and binds the page.
Option Strict Off
Option Explicit On

Imports ESSvr
Imports ESWeb.errWindow
Imports System.Threading.Thread
Imports System.Resources
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports ESWeb.inc
Imports System.Web.UI.HtmlControls

Public Class Export

    Inherits System.Web.UI.Page

    Public mRm As ResourceManager
    Public mName, mRcIds As String
    Private thisConn As connInfo
    ''' <summary>
    ''' This stays False unless the app setting is present, numeric and non-zero. Because of that, a
    ''' missing or non-numeric setting blocks export.
    ''' </summary>
    Private mbCanExport As Boolean = False
    Protected WithEvents txtPath As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents chkProtect As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkName As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkDate As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkFiller As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkNo As System.Web.UI.WebControls.CheckBox
    Protected WithEvents selDir As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents tdOk As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents message As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents hidRtId As System.Web.UI.HtmlControls.HtmlInputHidden

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.


    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        mRm = Application("RM")
        mName = CurrentThread.CurrentUICulture.Name.ToLower()
        If mRm Is Nothing Then
            errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        Else
            thisConn = Session("conn")

            ' The captions are set in Init rather than inside the IsPostBack check, so they are in
            ' place on postbacks too.
            chkName.Text = mRm.GetString("00353")
            chkDate.Text = mRm.GetString("00354")
            chkFiller.Text = mRm.GetString("00355")
            chkNo.Text = mRm.GetString("00356")
            chkProtect.Text = mRm.GetString("00357")
        End If

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        If Not IsPostBack Then
            If Session("conn") Is Nothing Then
                errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Exit Sub
            End If

            If Not (ConfigurationSettings.AppSettings("exprotExlToLocal") Is Nothing) Then
                If IsNumeric(ConfigurationSettings.AppSettings("exprotExlToLocal")) Then
                    ' "1" or "2.5" gives True and "0" gives False. A value like "abc" fails
                    ' IsNumeric and leaves the default False.
                    mbCanExport = Not (CDbl(ConfigurationSettings.AppSettings("exprotExlToLocal")) = 0)
                End If
            End If
            ' The manager is connected with the server and database from the connInfo held in
            ' Session("conn").
            Dim naccmgr As ACMgr = New ACMgrClass
            naccmgr.connect(thisConn.Server, thisConn.DBName)
            ' AndAlso short-circuits, so when the setting disables export, canExportRep is never
            ' called. Response.End stops the rest of this handler from running.
            If Not (mbCanExport AndAlso naccmgr.canExportRep(CInt(thisConn.UserId), Session("repref"))) Then
                Response.Write(mRm.GetString("00360"))
                Response.End()
            End If
            'get rc ids from query string
            If Not (Request.QueryString("s") Is Nothing) Then mRcIds = Request.QueryString("s")

            ' The report reference is copied into a hidden field so the client side of the page
            ' can send it back.
            hidRtId.Value = Session("repref")

            If Not (Request.Cookies("ESWeb1") Is Nothing) Then
                If Not Request.Cookies("ESWeb1")("userPath") = Nothing Then
                    If Not Request.Cookies("ESWeb1")("userPath") = "" Then
                        ' The stored path is URL-decoded for display, so "C%3A%5Cexports" shows as
                        ' "C:\exports".
                        txtPath.Value = Server.UrlDecode(Request.Cookies("ESWeb1")("userPath"))
                    End If
                End If
            End If
            ' Binding happens only on the first request, after every field above has been set.
            Me.DataBind()

        End If


    End Sub


    ''' <summary>
    ''' This declares the Win32 function that returns the ID of the thread that created a window and
    ''' writes the owning process ID to lpdwProcessId.
    ''' </summary>
    Private Declare Function GetWindowThreadProcessId Lib "user32" _
       (ByVal hWnd As Integer, ByRef lpdwProcessId As IntPtr) As IntPtr

End Class
