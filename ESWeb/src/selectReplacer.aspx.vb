''' <summary>
''' Lets a signed-in user pick, from a dropdown, another user to work for, then sends them to
''' frameset.aspx. Page_Init takes the resource manager from Application("RM") and the connection
''' info from Session("conn"), or a fresh one; Page_Load sends a request without Session("conn") to
''' ../index.aspx. On first load AgentSet.GetClients returns a pipe-separated list of "id,name"
''' pairs, e.g. "12,X|15,Y" gives items X (value 12) and Y (value 15); an empty list redirects
''' straight to frameset.aspx. Picking an item sets workByReplacer, replacerId and replacerName on
''' the connection info and writes it back to the session before the redirect.
''' </summary>
Public Class selectReplacer
    Inherits System.Web.UI.Page

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents cboReplacer As System.Web.UI.WebControls.DropDownList
    Dim thisConn As inc.connInfo
    Public mRm As System.Resources.ResourceManager
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
        mRm = CType(Application("RM"), System.Resources.ResourceManager)
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If
        thisConn = CType(IIf(Session("conn") Is Nothing, New inc.connInfo, Session("conn")), inc.connInfo)
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("conn") Is Nothing Then
            Response.Redirect("../index.aspx")
        End If
        If Not IsPostBack Then
            Page.DataBind()
            Dim bHad As Boolean = False
            Dim lngId As Long
            Dim agSet As New ESSvr.AgentSet
            agSet.connect(thisConn.Server, thisConn.DBName)
            Dim sReplacer As String = ""
            agSet.GetClients(thisConn.UserId, sReplacer)
            If sReplacer.Length > 0 Then
                Dim s1 As String
                For i As Integer = 0 To UBound(sReplacer.Split("|"))
                    lngId = Split(sReplacer.Split("|")(i), ",")(0)
                    s1 = Split(sReplacer.Split("|")(i), ",")(1)
                    Me.cboReplacer.Items.Add(New System.Web.UI.WebControls.ListItem(s1, lngId))
                Next
                bHad = True
            End If
            If bHad = False Then
                Response.Redirect("frameset.aspx")
            End If
        End If

    End Sub

    ' The chosen user is the one this session now works for.
    Private Sub cboReplacer_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboReplacer.SelectedIndexChanged
        thisConn.workByReplacer = True
        thisConn.replacerId = CLng(cboReplacer.SelectedValue)
        thisConn.replacerName = cboReplacer.SelectedItem.Text
        Session("conn") = thisConn
        Response.Redirect("frameset.aspx")
    End Sub

End Class
