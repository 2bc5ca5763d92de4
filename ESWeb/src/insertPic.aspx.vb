Imports System.Web.UI

Public Class insertPic
    Inherits System.Web.UI.Page
    Public mRm As Resources.ResourceManager              '多國語系

#Region " Web Form 設計工具產生的程式碼 "

    '該呼叫為 Web Form 設計工具所為。
    '請勿使用程式碼編輯器來修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 此方法為 Web Form 設計工具所為。
        '請勿使用程式碼編輯器來修改。
        InitializeComponent()
        ' The localized resources are shared at application level; if they are missing, an error
        ' is reported and initialisation stops.
        mRm = Application.Item("RM")
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            ' Binding runs only when the resources exist, because the markup reads them through
            ' mRm.
            If Not mRm Is Nothing Then DataBind()
            '檢查連結的資料庫是否為有效的使用者資料庫

            If Session.Item("conn") Is Nothing Then
                ' Opening the page without a session connection shows the localized "connection
                ' not found" error.
                errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
            End If

        End If
    End Sub

End Class
