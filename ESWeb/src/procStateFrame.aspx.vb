Imports System.Resources

Public Class procStateFrame
    Inherits System.Web.UI.Page
    Public mRm As ResourceManager

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        mRm = CType(Application.Item("RM"), ResourceManager)
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Return
        End If

    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'check the session var exist
        If Session.Item("conn") Is Nothing Then
            If Not mRm Is Nothing Then
                errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Page.DataBind()
            End If
            Return
        End If


        If Not IsPostBack Then

            '-----------------------------------------
            'wi in this html
            '-----------------------------------------
            If Not Request.QueryString.Item("wi") Is Nothing Then
                Session.Item("wiId") = Request.QueryString.Item("wi")
            End If

            If Not mRm Is Nothing Then
                Page.DataBind()
            End If
            Return

        End If
    End Sub
End Class
