' Shows the current user's templates, as returned by GetUserRTs, in a folder tree. On the first
' request Page_Load copies sTid and sTname from the query string into the text boxes. TvDBind then
' connects through ACMgr using the session's connection info and passes each template to addMenu,
' which builds a detached XML menu tree of folders and leaves. MyshowTree turns that XML into
' TreeView nodes and puts the matching leaf's name in txtTname. Page_Init must first load the
' resource manager from application state and the connection from session.
Imports System.Data.OleDb
Imports Microsoft.Web.UI.WebControls
Imports System.Xml
Imports ESSvr
Imports ESWeb.inc

Public Class ShowRt
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Every menu element is created by this document. oMenuRoot is never appended to it, so all
    ''' XPath queries run relative to oMenuRoot.
    ''' </summary>
    Private oXml As New XmlDocument
    Private oMenuRoot As XmlElement
    ''' <summary>
    ''' Loaded from the application item "RM" in Page_Init; every message string on the page comes
    ''' from it.
    ''' </summary>
    Public mRm As System.Resources.ResourceManager
    Public mName As String

    Dim thisConn As connInfo
    Dim thisBookData As bookData
    Dim mhBookDatas As Hashtable

#Region " Web 窗体设计器生成的代码 "

    Protected WithEvents txtTname As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTid As System.Web.UI.WebControls.TextBox
    Protected WithEvents tvTreeView As Microsoft.Web.UI.WebControls.TreeView


    '此调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '使用 InitializeComponent() 调用是必需的
        InitializeComponent()
        ' If the resource manager is missing, the error is reported and the connection is never
        ' read from session.
        mRm = CType(Application.Item("RM"), System.Resources.ResourceManager)
        mName = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If
        thisConn = CType(Session.Item("conn"), connInfo)
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sScript As String
        ' Without a session connection the page only shows the error and never builds the tree.
        If Session.Item("conn") Is Nothing Then
            errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
            Page.DataBind()
            Exit Sub
        End If
        ' The tree is built only on the first request. The query values seed the text boxes, and
        ' txtTid later selects which leaf's name fills txtTname.
        If Not IsPostBack Then
            If Request.QueryString("sTid") <> "" Then txtTid.Text = Request.Item("sTid").ToString
            If Request.QueryString("sTname") <> "" Then txtTname.Text = Request.Item("sTname").ToString.Trim
            TvDBind(tvTreeView)
            sScript = ""
            sScript = "<SCRIPT LANGUAGE=javascript>"
            sScript += " initTree();"
            sScript += "</SCRIPT>"
            ' Registered after the tree is bound, so the client-side initTree runs once the
            ' rendered nodes exist.
            RegisterStartupScript("initScript", sScript)
            Page.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' tvTreeView is styled and cleared whatever control is passed. Only a control whose ID matches
    ''' "tvTreeView" in any case gets nodes; any other ID produces error 00108 naming that ID.
    ''' </summary>
    Public Sub TvDBind(ByRef Ctrv As Microsoft.Web.UI.WebControls.TreeView)
        Dim ParentNode As TreeNode
        Dim ChildNode As TreeNode

        With tvTreeView
            .SystemImagesPath = "../Tree/treeimages"
            .Target = "main"
            .ImageUrl = "../images/i03.gif"
            .ExpandedImageUrl = "../images/i03.gif"
            .BorderColor = System.Drawing.Color.Blue
            .Nodes.Clear()
        End With

        Dim sCaption As String = Ctrv.ID.ToLower
        Select Case sCaption
            Case "tvTreeView".ToLower
                Ctrv.Nodes.Clear()
                Dim oACMgr As ACMgr = New ACMgrClass
                ' If the connection fails, the error is reported and the tree stays empty.
                If Not oACMgr.connect(thisConn.Server, thisConn.DBName) Then
                    errWindow.errDebug(Me, oACMgr.errNumber, oACMgr.ErrDescription, True)
                    oACMgr = Nothing
                    Exit Sub
                End If
                Dim oRts As Templates = New TemplatesClass
                oRts = oACMgr.GetUserRTs(thisConn.UserId, -1, 1, 1, False, -1, "", 1, 0, Nothing)
                If oRts Is Nothing Then
                    errWindow.errDebug(Me, oACMgr.errNumber, oACMgr.ErrDescription, True)
                    oACMgr = Nothing
                    Exit Sub
                End If
                Dim sBUF As New Text.StringBuilder
                ParentNode = New TreeNode
                ChildNode = New TreeNode
                ' An empty result leaves the tree empty with no message, and oMenuRoot stays
                ' unset.
                If oRts.Count <= 0 Then
                Else
                    ' A fresh root is created for each bind. Every template is added as a report
                    ' leaf under its directory path.
                    oMenuRoot = oXml.CreateElement("menus")
                    For Each oRT As Template In oRts
                        addMenu(oRT.directory, oRT.fullDirectory, imgType.report, oRT.Name, oRT.Id)
                    Next
                    oACMgr = Nothing
                    oRts = Nothing

                    MyshowTree(tvTreeView.Nodes, oMenuRoot, txtTid.Text.Trim)
                End If

            Case Else
                errWindow.errDebug(Me, "-3000", publicCls.rmFunc(mRm.GetString("00108"), Ctrv.ID), True)
        End Select
    End Sub

    Sub addMenu(ByVal sMenu As String, ByVal sFullDirectory As String, ByVal img As imgType, ByVal menuName As String, ByVal menuID As String)
        ' An empty directory goes under a single top-level folder named by resource 00003.
        If sMenu = "" Then sMenu = mRm.GetString("00003") : sFullDirectory = sMenu
        ' Reuses the first folder at any depth whose text equals sMenu. When one is found, the
        ' full path is not rebuilt.
        Dim oJ As XmlElement = oMenuRoot.SelectSingleNode("descendant::menu[not(@Mid) and @text=" & Scratch.xpathLiteral(sMenu) & "]")
        If oJ Is Nothing Then
            ' A path without commas becomes one new top-level folder.
            If sFullDirectory.IndexOf(",") < 0 Then
                oJ = oXml.CreateElement("menu")
                oMenuRoot.AppendChild(oJ)
                oJ.SetAttribute("text", sMenu)
            Else
                ' A comma path such as "A,B,C" is walked one segment at a time. "A" is looked up
                ' among the root's direct children, and "B" and "C" among the current folder's
                ' children. Missing folders are created, and oJ ends at C.
                Dim oFuLN = sFullDirectory.Split(",")
                Dim k As Integer = UBound(oFuLN)
                For j As Integer = 0 To k
                    Dim sScmDB As String = oFuLN(j)
                    If j = 0 Then
                        Dim oScm As XmlElement = oMenuRoot.SelectSingleNode("menu[@text=" & Scratch.xpathLiteral(sScmDB) & "]")
                        If oScm Is Nothing Then
                            oScm = oXml.CreateElement("menu")
                            oMenuRoot.AppendChild(oScm)
                            oScm.SetAttribute("text", sScmDB)
                        End If
                        oJ = oScm
                    Else
                        Dim oScmDB As XmlElement = oJ.SelectSingleNode("menu[not(@Mid) and @text=" & Scratch.xpathLiteral(sScmDB) & "]")
                        If oScmDB Is Nothing Then
                            oScmDB = oXml.CreateElement("menu")
                            oJ.AppendChild(oScmDB)
                            oScmDB.SetAttribute("text", sScmDB)
                        End If
                        oJ = oScmDB
                    End If
                Next
            End If
        End If
        ' The leaf stores the enum's integer value, so report is written as "1".
        Dim oElementTemp As XmlElement
        oElementTemp = oXml.CreateElement("menu")
        oJ.AppendChild(oElementTemp)
        oElementTemp.SetAttribute("text", menuName)
        oElementTemp.SetAttribute("Mid", menuID)
        oElementTemp.SetAttribute("img", CInt(img).ToString)
    End Sub
    '==============================根据菜单文件显示菜单============================================
    Public Sub MyshowTree(ByVal nodes As TreeNodeCollection, ByVal oMenuRoot As XmlElement, ByVal sTid As String)
        ' An element with no children adds nothing, which also ends the recursion.
        If oMenuRoot.ChildNodes.Count = 0 Then Exit Sub
        Dim ParentNode As TreeNode
        Dim oScm As XmlElement
        Dim imgTypeValue As imgType
        imgTypeValue = imgType.folder
        For Each oScm In oMenuRoot.ChildNodes
            ParentNode = New TreeNode
            ParentNode.Text = oScm.GetAttribute("text")
            ' Only leaves have "img". Folders get -1, which leaves them without their own image.
            If oScm.Attributes.GetNamedItem("img") Is Nothing = False Then
                imgTypeValue = CInt(oScm.GetAttribute("img"))
            Else
                imgTypeValue = -1
            End If
            Dim strImg As String
            Select Case imgTypeValue
                Case -1
                    strImg = ""
                Case imgType.folder
                    strImg = "../images/i03.gif"
                Case imgType.report
                    strImg = "../images/template.ico"
                Case imgType.rptQueryonly
                    strImg = "../images/query_template.ico"
                Case imgType.rptReadonly
                    strImg = "../images/readonly_template.ico"
                Case imgType.view
                    strImg = "../images/workbench_query.ico"
                Case imgType.wiHavedone
                    strImg = "../images/done.ico"
                Case imgType.wiTodo
                    strImg = "../images/to-do.ico"
            End Select
            If strImg <> "" Then
                ParentNode.ImageUrl = strImg
                ParentNode.ExpandedImageUrl = strImg
            End If
            ' A leaf's node ID is its Mid. If it equals the trimmed sTid, its text replaces
            ' whatever txtTname held from the query string.
            If oScm.Attributes.GetNamedItem("Mid") Is Nothing = False Then
                ParentNode.ID = oScm.GetAttribute("Mid")
                ParentNode.Type = "leaf"
                If oScm.GetAttribute("Mid").Equals(sTid.Trim) Then
                    txtTname.Text = oScm.GetAttribute("text").Trim
                End If
            Else
                ParentNode.Type = "nonleaf"
            End If
            nodes.Add(ParentNode)
            ' Folders recurse into their children with the new node's collection, so the tree
            ' mirrors the XML nesting.
            If oScm.ChildNodes.Count > 0 Then MyshowTree(ParentNode.Nodes, oScm, sTid)
        Next
    End Sub

    Sub doCancel()
        ' Injects a client-side call to doCancel() through errWindow.innerScript.
        errWindow.innerScript(Me, "doCancel();", "JavaScript", "doCancel", False, 1)
    End Sub

    ''' <summary>
    ''' The members take the values 0 through 6 in this order. The "img" numbers stored by addMenu
    ''' and read back in MyshowTree depend on that order.
    ''' </summary>
    Enum imgType
        folder
        report
        rptReadonly
        rptQueryonly
        view
        wiTodo
        wiHavedone
    End Enum

End Class
