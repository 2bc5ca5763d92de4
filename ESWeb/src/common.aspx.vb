Imports System.Web.UI
Imports _User = ESSa._User
Imports ESSvr
Imports ESWeb.inc

''' <summary>
''' JSON endpoint for an open book identified by query key "k", dispatching on the posted opType.
''' </summary>
Public Class common
    Inherits System.Web.UI.Page

    Public mRm As System.Resources.ResourceManager '資源檔物件 
#Region " Windows 表單設計工具產生的程式碼 "

    '此為 Web Form 設計工具所需的呼叫。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 下列預留位置宣告是 Web Form 設計工具需要的項目。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '將使用者控制項安置在此使用以初始化網頁
        'CODEGEN: 此為 Web Form 設計工具所需的程式碼
        InitializeComponent()
        mRm = CType(Application("RM"), System.Resources.ResourceManager)
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        End If
    End Sub

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sKey, sOp As String
        ' A missing session connection or an empty key gets errNum 60 with resource "00272" before
        ' any operation runs.
        If Session("conn") Is Nothing OrElse Request.QueryString("k") Is Nothing OrElse Request.QueryString("k") = "" Then
            Dim errRtn As New System.Collections.Hashtable
            errRtn.Add("isOk", False)
            errRtn.Add("errNum", 60)   '60-会话丢失
            errRtn.Add("errMsg", mRm.GetString("00272"))
            Response.Write(publicCls.toJson(errRtn, False))
            Response.Flush()
            Response.Close()
            Exit Sub
        End If

        sKey = Request.QueryString("k")
        sOp = Request.Form("opType")
        ' Returns the client settings built by getClientConfig under "clientConfig".
        If sOp = "getClientConfig" Then
            Dim rtn As New System.Collections.Hashtable
            rtn.Add("isOk", True)
            rtn.Add("clientConfig", getClientConfig())
            Response.Write(publicCls.toJson(rtn, False))
            Response.Flush()
            Response.Close()
        ElseIf sOp = "setClientConfig" Then
            Response.Write("Not implemented yet.")
            Exit Sub
        ElseIf sOp = "flush" Then
            Dim rnt As System.Collections.Hashtable
            Dim data As Object = Request.Form("data")

            rnt = New System.Collections.Hashtable
            Try
                inc.mainfunc.joinParamsToArrV(CStr(data), Me.Page, sKey)
            Catch ex As Exception
                rnt.Add("isOk", False)
                rnt.Add("errNum", 71)
                ' Any exception from joinParamsToArrV is reported as errNum 71 with its message.
                rnt.Add("errMsg", ex.Message)
                Response.Write(publicCls.toJson(rnt, False))
                Response.Flush()
                Response.Close()
                Exit Sub
            End Try
            rnt.Add("isOk", True)
            Response.Write(publicCls.toJson(rnt, False))
            Response.Flush()
            ' Any other opType, including a missing one, writes nothing at all.
            Response.Close()
        End If
    End Sub

    Private Function getClientConfig() As System.Collections.Hashtable
        Dim rtn As New System.Collections.Hashtable
        ' Used when the BufferSize app setting is absent; a present but non-numeric setting makes
        ' CInt throw.
        Dim bufferSize As Integer = 50 'this is the default value
        If Not System.Configuration.ConfigurationSettings.AppSettings("BufferSize") Is Nothing Then
            bufferSize = CInt(System.Configuration.ConfigurationSettings.AppSettings("BufferSize"))
        End If
        rtn.Add("bufferSize", bufferSize)
        Return rtn
    End Function
End Class
