Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ESWeb.inc
Imports ESSvr

Public Class openLink
	Inherits System.Web.UI.Page

    Public mRm As System.Resources.ResourceManager

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '如果设计器需要，则将以下行之前的代码放入对 InitializeComponent 的修改
        '中。不要使用代码编辑器修改它。
        InitializeComponent()
        mRm = CType(Application("RM"), System.Resources.ResourceManager)
        If mRm Is Nothing Then
            errWindow.errDebug(Me, -32, "Localized resources were not available.<p>Please contact the administrator.")
        Else
            ' Connection details are read only when the string table exists.
            thisConn = Session("conn")
        End If

    End Sub

#End Region
    Private thisConn As connInfo
    ''' <summary>
    ''' Resolves a link to a report case and moves to the main page. The target comes from an id
    ''' starting with wi (a work item), any other id (a report case), or from fld plus v (a field
    ''' value lookup). Every path that cannot resolve writes a script that closes the window.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' fld is converted to Long, so a missing fld gives 0 and leads to the close branch below
        ' unless an id is given.
        Dim fldId As Long = Request.QueryString("fld"), val As String = Server.UrlDecode(Request.QueryString("v"))
        '只做了报表的
        Dim oACmgr As ESSvr.ACMgr, oTable As ESData.ESTable, sRepref As String, sRcid As String, sFlag1 As String
        Dim outputfileUrl As String, ifReadOnly As Int32, flag1 As Integer, flag2 As Integer, flag3 As Integer, flag4 As Integer

        oTable = New ESData.ESTable()
        oACmgr = New ESSvr.ACMgr
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"))
            oACmgr = Nothing
            oTable = Nothing
            Response.Write("<script>window.opener=null;window.close()</script>")
            Exit Sub
        End If

        If Not Request.QueryString("id") Is Nothing Then
            Dim sId As String, oWiMgr As ESSvr.workItem, oRcCase As ESSvr.RepCase
            sId = Request.QueryString("id")
            ' The prefix test ignores case, so WI12 also opens as a work item.
            If sId.ToLower.StartsWith("wi") Then
                oWiMgr = New ESSvr.workItem()
                oWiMgr.connect(thisConn.Server, thisConn.DBName)
                oWiMgr.GetOne(sId)
                sRepref = oWiMgr.rtId
                sRcid = oWiMgr.rcId
                Session("dowi") = True
                ' Work items always open editable: flag B and isReadOnly 0.
                outputfileUrl = String.Format("../Appfunc/main.aspx?repref={0}&wiId={1}&flag={2}&aepUrl=rcFrame.aspx&isReadOnly={3}&rcid={4}", _
                                           sRepref, sId, "B", 0, sRcid)
            Else
                oRcCase = New ESSvr.RepCase
                oRcCase.connect(thisConn.Server, thisConn.DBName)
                ' A case that is not found closes the window instead of transferring.
                If oRcCase.GetOne(1, sId) Then
                    sRepref = oRcCase.rtId
                    outputfileUrl = String.Format("../Appfunc/main.aspx?repref={0}&rcId={1}&flag={2}&aepUrl=rcFrame.aspx&isReadOnly={3}&isLink=1", _
                            sRepref, sId, "B", 0)
                Else
                    Response.Write("<script>window.opener=null;window.close()</script>")
                    Exit Sub
                End If
                oRcCase = Nothing
            End If
        Else
            If fldId > 0 And val <> String.Empty Then
                oTable.connect(thisConn.Server, thisConn.DBName)
                ' getLinkRcId returns the case id and also fills sRepref and flag1.
                sRcid = oTable.getLinkRcId(fldId, val, sRepref, flag1)

                If sRcid = String.Empty Or sRepref = String.Empty Then
                    Response.Write("<script>window.opener=null;window.close()</script>")
                    Exit Sub
                End If
                '含权限：
                If flag1 = 1 Then
                    oACmgr.connect(thisConn.Server, thisConn.DBName)
                    If oACmgr.GetUserAclAdv(sRepref, thisConn.UserId, flag2, flag3, flag4) Then '有权限
                        If flag3 <> 1 Then
                            flag1 = 0
                        End If
                    Else
                        Response.Write("<script>window.opener=null;window.close()</script>")
                        Exit Sub
                    End If
                End If
                If flag1 = 1 Then
                    sFlag1 = "B"
                    ifReadOnly = 0
                Else
                    sFlag1 = "R"
                    ifReadOnly = 1
                End If
                '这里没有 直接进入 流程节点
                outputfileUrl = String.Format("../Appfunc/main.aspx?repref={0}&rcId={1}&flag={2}&aepUrl=rcFrame.aspx&isReadOnly={3}&isLink=1", _
                                           sRepref, sRcid, sFlag1, ifReadOnly)
            Else
                Response.Write("<script>window.opener=null;window.close()</script>")
                Exit Sub
            End If
        End If
        oACmgr = Nothing
        oTable = Nothing
        ' Server.Transfer runs main.aspx within the same request, so the browser's address does
        ' not change.
        Server.Transfer(outputfileUrl)
    End Sub

End Class
