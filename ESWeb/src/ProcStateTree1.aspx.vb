Imports System.Xml
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ESWeb.inc
Imports ESSvr

Public Class ProcStateTree1
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Connection details taken from the session in Page_Init; Page_Load uses its Server and DBName
    ''' to reach the process-instance store.
    ''' </summary>
    Private thisConn As connInfo

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '如果设计器需要，则将以下行之前的代码放入对 InitializeComponent 的修改
        '中。不要使用代码编辑器修改它。
        InitializeComponent()
        thisConn = Session("conn")
    End Sub

#End Region

    ''' <summary>
    ''' Writes the state of the work item named by the wiId query value as JSON. A missing id, a
    ''' failed getState or state text that is not well-formed XML all end with an empty body, while
    ''' only a failed connect reports through errWindow.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        Dim sWiId As String = Me.Request.QueryString.Item("wiId")
        If sWiId Is Nothing Then
            Response.Write("")
            Exit Sub
        End If
        Dim oPi As procInst = New procInstClass()
        Dim sStateXml As String = ""
        Dim oDom As XmlDocument
        Dim oRoot As XmlElement
        If Not oPi.connect(thisConn.Server, thisConn.DBName) Then
            ' Subtracting vbObjectError turns the COM-style error number back into the component's
            ' own code before errWindow shows it.
            errWindow.errDebug(Me, oPi.errNumber - vbObjectError, oPi.ErrDescription)
            oPi = Nothing
            Exit Sub
        End If
        If Not oPi.getState(sWiId, sStateXml) Then
            oPi = Nothing
            Response.Write("")
            Exit Sub
        End If
        oPi = Nothing
        oDom = New XmlDocument
        Try
            oDom.LoadXml(sStateXml)
        Catch ex As XmlException
            Response.Write("")
            Exit Sub
        End Try
        oRoot = oDom.DocumentElement
        ' The whole state document, starting at its root element, is converted to JSON text by
        ' publicCls.Xml2Json.
        Response.Write(publicCls.Xml2Json(oRoot))
    End Sub


End Class
