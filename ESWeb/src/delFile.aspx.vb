Imports System.Web.UI
Imports System.IO

''' <summary>
''' Deletes one named file from the chart folder and replies with JSON.
''' </summary>
Public Class delFile
    Inherits System.Web.UI.Page
    Public mRm As System.Resources.ResourceManager '资源文件对象
    ''' <summary>
    ''' Filled in Page_Init from the UI culture in lower case, for example "zh-CN" becomes "zh-cn".
    ''' </summary>
    Public mName As String 'RFC 1766 standard name of the current user's culture.
    Private thisConn As inc.connInfo
    Private mhBookDatas As Hashtable
#Region " Windows 表单设计工具产生的程式码 "

    '此为 Web Form 设计工具所需的呼叫。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 下列预留位置声明是 Web Form 设计工具需要的项目。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '将使用者控制项安置在此使用以初始化网页
        'CODEGEN: 此为 Web Form 设计工具所需的程式码
        InitializeComponent()
        mRm = CType(Application("RM"), System.Resources.ResourceManager)
        mName = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        Else

            ' Read only when resources loaded; Page_Load checks the session again on its own.
            thisConn = CType(Session("conn"), inc.connInfo)

        End If
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sRt As New System.Collections.Hashtable
        Dim sR As String = "{" & "isOk:false,errNum:-2,errMsg:'error'}"
        ' Without a session connection the reply is errNum -2 with resource "00272".
        If Session("conn") Is Nothing Then
            sRt.Add("isOk", False)
            sRt.Add("errNum", -2)
            sRt.Add("errMsg", mRm.GetString("00272"))   '-2 会话丢失,请重新登入
            sR = publicCls.toJson(sRt, False)
            Response.Write(sR)
            Response.Flush()
            Response.Close()
            Exit Sub
        End If

        ' An empty sfN ends the request without writing any reply.
        If Request("sfN").Trim = "" Then Exit Sub
        Dim strFilePath As String = Request("sfN").Trim
        ' Everything up to the last "\" or "/" is removed, so "a/b\c.png" becomes "c.png". A name
        ' with no separator gives index -1 + 1 = 0 and stays whole.
        strFilePath = strFilePath.Substring(strFilePath.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        strFilePath = Server.MapPath("../chart") & "\" & strFilePath
        ' A missing file is not an error; the reply reports success either way.
        If File.Exists(strFilePath) Then
            File.Delete(strFilePath)
        End If

        sRt.Add("isOk", True)
        ' Both isOk and bOk are sent as true.
        sRt.Add("bOk", True)
        sR = publicCls.toJson(sRt, False)
        Response.Write(sR)
        Response.Flush()
        Response.Close()
    End Sub

End Class
