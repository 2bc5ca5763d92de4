''' <summary>
''' Exports the report named by sTid to an .xls file in the chart folder and returns, as JSON, an
''' absolute link to it together with the bare file name. Along the way it stores sPath in the
''' ESWeb1 cookie. The link is derived from this page's own scheme, host, port and URL, so it
''' depends on where the page is served. Page_Init supplies the resource manager and connection, and
''' Page_Load then runs the checks, the cookie update, the naming and the export in that order.
''' </summary>
Public Class getExportUrl
    Inherits System.Web.UI.Page

    '用户自定义变量
    Public mRm As System.Resources.ResourceManager
    Public mName As String
    Private thisConn As inc.connInfo
    Private mhBookDatas As Hashtable

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '请勿删除或移动它。
    Private designerPlaceholderDeclaration As System.Object
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此方法调用
        '请勿使用代码编辑器修改它。
        InitializeComponent()

        mRm = CType(Me.Application("RM"), System.Resources.ResourceManager)
        mName = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        Else

            Me.thisConn = CType(Me.Session("conn"), inc.connInfo)
            If Me.Session("conn") Is Nothing Then
                Me.thisConn = New inc.connInfo
            End If
        End If

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim objRtn As New Hashtable
        Dim rtnStr As String = "{isOk:false,errNum:-2,errMsg:'error'}"
        If Session("conn") Is Nothing Then
            objRtn.Add("isOk", False)
            objRtn.Add("errNum", -2)
            objRtn.Add("errMsg", mRm.GetString("00272"))
            rtnStr = ToJson(objRtn, False)
            Response.Write(rtnStr)
            Response.Flush()
            Response.Close()
            Exit Sub
        End If
        If Request.Item("sTid") Is Nothing OrElse Request.Item("sTid").Trim = "" Then Exit Sub
        If Request.Item("sPath") Is Nothing OrElse Request.Item("sPath").Trim = "" Then Exit Sub

        Dim strPath As String = Request.Item("sPath").Trim
        ' userPath keeps the URL-encoded sPath for one year. VB treats a string equal to Nothing
        ' when it is empty, so a missing or empty value is written. A differing decoded value is
        ' also rewritten, while an unchanged path neither rewrites the value nor extends the
        ' expiry.
        If Request.Cookies("ESWeb1") Is Nothing OrElse Request.Cookies("ESWeb1")("userPath") = Nothing OrElse Request.Cookies("ESWeb1")("userPath") = "" Then
            Response.Cookies("ESWeb1")("userPath") = Server.UrlEncode(strPath)
            Response.Cookies("ESWeb1").Expires = DateTime.Now.AddYears(1)
        Else
            If Not Server.UrlDecode(Request.Cookies("ESWeb1")("userPath")).Equals(strPath) Then
                Response.Cookies("ESWeb1")("userPath") = Server.UrlEncode(strPath)
                Response.Cookies("ESWeb1").Expires = DateTime.Now.AddYears(1)
            End If
        End If
        Dim strExportFileName As String = ""

        Randomize()
        strExportFileName = Timer & Rnd() & ".xls"
        Dim strRtPath As String = ""
        Dim strRtPathEx As String = ""
        ' The scheme follows the connection type; its upper case does not matter because the whole
        ' URL is lower-cased below.
        Dim strScheme As String = "HTTP://"
        If Request.IsSecureConnection Then strScheme = "HTTPS://"

        ' Only port 80 is left out of the link; any other port, 443 on HTTPS included, is written
        ' as ":port".
        If Request.ServerVariables("SERVER_PORT") = "80" Then
            strRtPathEx = strScheme + Request.ServerVariables("SERVER_NAME") + Request.ServerVariables("URL")
        Else
            strRtPathEx = strScheme & Request.ServerVariables("SERVER_NAME") & ":" & Request.ServerVariables("SERVER_PORT") & Request.ServerVariables("URL")
        End If

        strRtPath = strRtPathEx.ToLower.Replace("requesturl/getexporturl.aspx", "chart/" & strExportFileName.ToLower)

        Dim m_ESObjMgr As ESSvr.ESMgr
        m_ESObjMgr = New ESSvr.ESMgr
        m_ESObjMgr.connect(thisConn.Server, thisConn.DBName, "")
        ' The file is written to ../chart next to this page's folder, the same folder the URL now
        ' names. On failure, errWindow.errDebug receives the error number with vbObjectError
        ' removed, and no JSON is written here.
        If (Not m_ESObjMgr.ExportRep(Request.Item("sTid").Trim, Server.MapPath("../chart") & "/" & strExportFileName)) Then
            errWindow.errDebug(Me, (m_ESObjMgr.errNumber - vbObjectError), m_ESObjMgr.ErrDescription, True)
            m_ESObjMgr = Nothing
            Exit Sub
        End If
        m_ESObjMgr = Nothing

        objRtn.Add("isOk", True)
        objRtn.Add("sRturl", strRtPath)
        ' sFileName gives the bare file name alongside the absolute link.
        objRtn.Add("sFileName", strExportFileName)
        rtnStr = ToJson(objRtn, False)
        Response.Write(rtnStr)
        Response.Flush()
        Response.Close()
    End Sub

End Class
