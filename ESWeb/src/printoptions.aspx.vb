''' <summary>
''' Print options page whose code only obtains the shared localized ResourceManager from application
''' state during Init, reporting an error if it is absent, and data-binds on the first request when
''' resources are available; the page's content is driven by markup bindings.
''' </summary>
Public Class prePrintOptions
    Inherits System.Web.UI.Page
    Public mRm As Resources.ResourceManager

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面这行。
        InitializeComponent()
        mRm = CType(Application("RM"), Resources.ResourceManager)
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack AndAlso Not mRm Is Nothing Then
            Page.DataBind()
        End If
    End Sub

End Class
