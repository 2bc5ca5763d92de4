' Serves a user-picker page that shows either a department tree or a role tree with checkboxes,
' from which browser script picks users. On first load, Page_Load reads the query string, saves
' the job list, org mode and a_me to Session, fills the two drop-downs and builds the department
' tree through SelDept. Later postbacks read those settings back from Session, because the page
' fields start empty on each request. Both tree builders feed rows into buildTree, which links
' keyed nodeValue entries in a Hashtable, and then pass the root keys to showTree, which renders
' them recursively. SelDept also stores a comma-wrapped list of department full names in Session,
' and SelRole uses it to filter roles.
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections
Imports System.Resources
Imports System.Web
Imports PridaLio


Public Class selUser1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Connection details are read from Session in Page_Init, and SelDept and SelRole use its
    ''' server, database name and user id.
    ''' </summary>
    Private thisConn As inc.connInfo
    Public mRm As ResourceManager

    ''' <summary>
    ''' Comma-separated job ids from query key m; an empty string means no job restriction.
    ''' </summary>
    Private a_jobId As String
    ''' <summary>
    ''' Department scope from query key n: 1 and 2 limit the tree by the user's organisation id or
    ''' department inner id, and any other value falls back to the job list or to all departments.
    ''' </summary>
    Private a_org As Integer
    ''' <summary>
    ''' Department full names wrapped in commas, such as ",Sales,Sales East,", so that InStr can
    ''' match a whole name.
    ''' </summary>
    Private m_deptNames As String
    Private a_me As Integer

    Private sSelFlag As String
    ''' <summary>
    ''' One tree entry holds a parent key, child keys in insertion order and display text. It is a
    ''' value type, so a copy read from the Hashtable must be written back after it changes.
    ''' </summary>
    Structure nodeValue
        Dim parent As String
        Dim children() As String
        Dim text As String
    End Structure

#Region " Windows 窗体设计器生成的代码 "

    '该调用是 ASP.NET Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents TextBox1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents DropDownList1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboUR As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboDept As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstUsers As System.Web.UI.WebControls.ListBox
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents cboDR As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstSelUsers As System.Web.UI.WebControls.ListBox
    Protected WithEvents btnOK As System.Web.UI.WebControls.Button
    Protected WithEvents btnRight As System.Web.UI.WebControls.Button
    Protected WithEvents igrid As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hidselUser As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidselusers As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidnm As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidid As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidUsers As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hisIds As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidselIds As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidDeptIds As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidRoleIds As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidIds As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents tvTreeView As Microsoft.Web.UI.WebControls.TreeView

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Protected WithEvents PnlDeptOrRole As System.Web.UI.WebControls.Panel

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()

        ' The resource manager is shared through Application state. Without it the error page is
        ' shown and the connection is never read.
        mRm = Application("RM")
        If mRm Is Nothing Then
            errWindow.errDebug(Me.Page, -32, "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If

        thisConn = Session("conn")
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim myScript As String
        If Not Page.IsPostBack Then
            '第一次调入页面
            If Not mRm Is Nothing Then Me.Page.DataBind()

            ' Without a stored connection the page reports the error instead of building any list.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me.Page, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Exit Sub
            End If

            If Request.QueryString("m") Is Nothing Then
                Me.a_jobId = ""
            Else
                Me.a_jobId = Request.QueryString("m")
            End If
            If Request.QueryString("n") Is Nothing Or Request.QueryString("n") = "" Then
                Me.a_org = 0
            Else
                ' The query text is converted to Integer implicitly, so a non-numeric value raises
                ' a cast exception.
                Me.a_org = Request.QueryString("n")
            End If
            If Request.QueryString("k") Is Nothing Or Request.QueryString("k") = "" Then
                Me.a_me = 1
            Else
                Me.a_me = Request.QueryString("k")
            End If
            ' These go to Session because SelDept and SelRole read them from there, including on
            ' postbacks where these fields are empty again.
            Session("a_jobId") = Me.a_jobId
            Session("a_org") = Me.a_org
            Session("a_me") = Me.a_me
            ' The order matters: initCboDR adds the default department entry first, and SelDept
            ' must run before any role tree so that Session holds m_deptNames.
            Call initCboDR()
            Call SelDept()
            '初始显示选择用户
            Dim a_uid As String = Nothing
            Dim a_uname As String = Nothing
            If Request.QueryString("uid") Is Nothing = False Then
                a_uid = Request.QueryString("uid")
            End If
            If Request.QueryString("unm") Is Nothing = False Then
                a_uname = Server.UrlDecode(Request.QueryString("unm"))
            End If
            ' Preselected names and ids are escaped for single-quoted script literals. A missing
            ' value adds nothing, because concatenating Nothing yields an empty string.
            myScript = "showUsersToList('" & jsString(a_uname) & "','" & jsString(a_uid) & "');"
            errWindow.innerScript(Me.Page, myScript, "JavaScript", "showMsgClientScript", True, 1)
        Else
            '页面回传，从缓存中调入设置
            If Session("conn") Is Nothing Then
                ' On postback nothing is rebuilt here; only cboDR_SelectedIndexChanged rebuilds
                ' the tree.
                errWindow.errDebug(Me.Page, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
            Else
            End If
        End If
    End Sub
    ''' <summary>
    ''' Escapes text for a single-quoted JavaScript string. Backslashes are doubled first so that
    ''' the backslashes added by later replacements are not doubled again, and "&lt;/" is split so
    ''' the text cannot close an enclosing script block. For example, O'Neil\x becomes O\'Neil\\x.
    ''' Nothing is returned unchanged.
    ''' </summary>
    Private Function jsString(ByVal s As String) As String
        If s Is Nothing Then Return s
        Return s.Replace("\", "\\").Replace("'", "\'").Replace("</", "<\/").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function
    ''' <summary>
    ''' Fills the mode list with the department and role choices, whose values are Dept and Role,
    ''' and gives the department filter its default entry with an empty value.
    ''' </summary>
    Private Sub initCboDR()
        With cboDR
            .Items.Add(mRm.GetString("00604"))
            .Items(0).Value = "Dept"
            .Items.Add(mRm.GetString("00605"))
            .Items(1).Value = "Role"
        End With
        With cboDept
            .Items.Add(mRm.GetString("00606"))
            .Items.FindByText(mRm.GetString("00606")).Value = ""
        End With
    End Sub
    ''' <summary>
    ''' Builds the department tree for the current user, with the query chosen by the a_org scope
    ''' from Session. Scopes 1 and 2 fetch departments above the job list within the user's
    ''' organisation or department. Other values use the job list alone or, when it is empty, all
    ''' departments, picked for inner or outer users by isOuter.
    ''' </summary>
    Private Sub SelDept(Optional ByVal flag As Boolean = False)
        Dim i As Integer
        Dim Depts As ESSa.Departments
        Dim oHash As New Hashtable

        Dim oUser As New ESSa.User
        ' Connection and lookup failures are raised as errors carrying the object's own number and
        ' description.
        If Not (oUser.connect(thisConn.Server, thisConn.DBName)) Then
            Err.Raise(oUser.errNumber, , oUser.errDescription)
        End If
        If Not (oUser.GetOne(ESSa.FIND_BY.findByid, thisConn.UserId.ToString, False, "", False, False)) Then
            Err.Raise(oUser.errNumber, , oUser.errDescription)
        End If
        Depts = New ESSa.Departments

        Depts.connect(thisConn.Server, thisConn.DBName)
        a_jobId = Session("a_jobId")
        If Session("a_org") Is Nothing = False Then
            a_org = Session("a_org")
        Else
            a_org = 0
        End If
        If a_org = 1 Then
            Depts.getAllSuperWithLevel(Me.a_jobId, 1, oUser.orgId, -1)
        ElseIf a_org = 2 Then
            Depts.getAllSuperWithLevel(Me.a_jobId, 2, oUser.deptInnerId, -1)
        Else
            If Me.a_jobId <> "" Then
                Depts.getAllSuperWithLevel(Me.a_jobId, 0, "", -1)
            Else
                '没有从Session中取到，则从业务数据库中取
                Depts.GetAllWithLevel(IIf(oUser.isOuter, 1, 0))

            End If
        End If

        Dim oDept As ESSa.Department

        Dim [sTop] As String
        Dim sInnerId As String
        Dim sAllDeptIds As String
        Dim aValue As nodeValue

        sAllDeptIds = ""
        m_deptNames = ","
        ' With no departments the stored names are cleared, so a later SelRole call matches no
        ' names, and the hidden id list stays empty.
        If Depts.Count() <= 0 Then
            Session("m_deptNames") = Nothing
            hidDeptIds.Value = sAllDeptIds
            Exit Sub
        End If

        With Depts

            For i = 1 To .Count()

                oDept = .Item(i)
                ' The first row's parent key is taken as the top, and its children become the
                ' visible roots, so the rows must begin with a top-level department.
                If i = 1 Then [sTop] = "T_" & oDept.superInnerId

                ' Keys get a T_ prefix. A row whose key and parent key both already exist is
                ' skipped, so a department first added as another row's parent keeps empty text
                ' unless its own parent key is still new; listing parents before children avoids
                ' this.
                Call buildTree(oHash, "T_" & oDept.InnerId, "T_" & oDept.superInnerId, oDept.Name)
                ' Builds a comma list of inner ids, for example 3 and then 3,7, which is written
                ' to hidDeptIds for the client.
                sAllDeptIds = IIf(sAllDeptIds = "", oDept.InnerId, sAllDeptIds & "," & oDept.InnerId)
                ' Each full name is added only once, and the surrounding commas stop Sales from
                ' matching inside Sales East.
                If InStr(m_deptNames, "," & oDept.fullName & ",") = 0 Then m_deptNames = m_deptNames & oDept.fullName & ","
                oDept = Nothing
            Next
            aValue = CType(oHash.Item([sTop]), nodeValue)
            For Each sInnerId In aValue.children
                showTree(tvTreeView.Nodes, oHash, sInnerId)
            Next


            Session("m_deptNames") = m_deptNames
        End With
        hidDeptIds.Value = sAllDeptIds
        Depts = Nothing
        oUser = Nothing
    End Sub
    ''' <summary>
    ''' Builds a flat role tree in which every role hangs off the empty key. Each distinct
    ''' department name of an included role goes into cboDept, with the full name as its value.
    ''' Without a job list all jobs are shown; with one, only listed jobs whose department full name
    ''' appears in the Session names from SelDept.
    ''' </summary>
    Private Sub SelRole()
        Dim i As Integer
        Dim oHash As New Hashtable
        Dim oJobs As New ESSa.Jobs

        If oJobs.connect(thisConn.Server, thisConn.DBName) = False Then
            Err.Raise(oJobs.errNumber, , oJobs.errDescription)
        End If
        If oJobs.GetAll("", "", 0) = False Then
            Err.Raise(oJobs.errNumber, , oJobs.errDescription)

        End If
        Dim oJob As New ESSa.Job

        Dim sListedDeptNames As String
        Dim deptNames As String
        Dim tmp1 As String
        Dim aJobId As Array
        Dim sAllRoleIds As String
        Dim aValue As nodeValue
        sListedDeptNames = ","

        deptNames = Session("m_deptNames")
        '如果没有部门，则角色就无
        a_jobId = Session("a_jobId")
        sAllRoleIds = ""

        If a_jobId = "" Then
            '不指定，选出所有有岗的角色
            If oJobs.Count() = 0 Then
                ' With no jobs, the tree and hidRoleIds are left untouched.
                Exit Sub
            End If
            With oJobs
                For i = 1 To .Count()
                    oJob = .Item(i)
                    Call buildTree(oHash, "T_" & oJob.roleId, "", oJob.roleName)
                    sAllRoleIds = IIf(sAllRoleIds = "", oJob.roleId, sAllRoleIds & "," & oJob.roleId)
                    ' Each department name enters the filter list once, tracked in a comma-wrapped
                    ' string.
                    If InStr(sListedDeptNames, "," & oJob.deptName & ",") = 0 Then
                        sListedDeptNames = sListedDeptNames & oJob.deptName & ","
                        Me.cboDept.Items.Add(oJob.deptName)
                        Me.cboDept.Items.FindByText(oJob.deptName).Value = oJob.deptFullName
                    End If
                Next
            End With

        Else
            ' a_jobId is non-empty in this branch, so Split returns at least one element.
            aJobId = Split(a_jobId, ",")
            If aJobId.Length = 0 Then
                Exit Sub
            End If

            For i = 0 To UBound(aJobId)
                oJob = oJobs.Item(aJobId(i))
                ' If no names are stored, InStr finds nothing and no role is added.
                If InStr(deptNames, "," & oJob.deptFullName & ",") > 0 Then
                    Call buildTree(oHash, "T_" & oJob.roleId, "", oJob.roleName)
                    sAllRoleIds = IIf(sAllRoleIds = "", oJob.roleId, sAllRoleIds & "," & oJob.roleId)
                    If InStr(sListedDeptNames, "," & oJob.deptName & ",") = 0 Then
                        sListedDeptNames = sListedDeptNames & oJob.deptName & ","
                        Me.cboDept.Items.Add(oJob.deptName)
                        Me.cboDept.Items.FindByText(oJob.deptName).Value = oJob.deptFullName
                    End If
                End If
            Next
        End If

        ' If no role was added, the empty key is absent, so Item returns Nothing and the cast
        ' gives a default entry with no children; hence the check.
        aValue = CType(oHash.Item(""), nodeValue)
        If Not aValue.children Is Nothing Then
            For Each tmp1 In aValue.children
                showTree(tvTreeView.Nodes, oHash, tmp1)
            Next
        End If

        hidRoleIds.Value = sAllRoleIds
        oJobs = Nothing
        oJob = Nothing
    End Sub
    ''' <summary>
    ''' Adds a child key under a parent key, first storing any missing key as an empty entry.
    ''' Example: on an empty table, (T_5, T_1, Sales) stores both keys, sets T_5's parent and text,
    ''' and gives T_1 the children {T_5}. A later (T_6, T_1, HR) grows that to {T_5, T_6}. When both
    ''' keys already exist nothing changes, which also keeps duplicate rows out.
    ''' </summary>
    Private Sub buildTree(ByRef oHash As Hashtable, ByVal sKey As String, ByVal sFKey As String, ByVal sText As String)
        Dim Res1 As Boolean
        Dim Res2 As Boolean
        Res1 = True
        Res2 = True
        Dim oNode As nodeValue
        If oHash.ContainsKey(sKey) = False Then
            oHash.Add(sKey, oNode)
            Res1 = False
        End If
        If oHash.ContainsKey(sFKey) = False Then
            oHash.Add(sFKey, oNode)
            Res2 = False
        End If
        If Res1 And Res2 Then Exit Sub
        '下面的过程不可能出错了

        Dim oFatherNode As nodeValue
        Dim oChildNode As nodeValue
        oChildNode = CType(oHash.Item(sKey), nodeValue)

        oChildNode.parent = sFKey
        oChildNode.text = sText
        oFatherNode = CType(oHash.Item(sFKey), nodeValue)
        If oFatherNode.children Is Nothing Then
            ' The child array grows by one element per call and keeps insertion order, which
            ' showTree uses as the display order.
            ReDim oFatherNode.children(0)
        Else
            ReDim Preserve oFatherNode.children(UBound(oFatherNode.children) + 1)
        End If
        oFatherNode.children(UBound(oFatherNode.children)) = sKey
        ' Both entries were changed as copies, so both are written back.
        oHash.Item(sKey) = oChildNode
        oHash.Item(sFKey) = oFatherNode
    End Sub
    ''' <summary>
    ''' Recursively turns the entry at oRootKey into an expanded checkbox node whose ID is the key.
    ''' The node is added to the collection before its children go beneath it. Keys missing from the
    ''' table are skipped, and entries without children are typed leaf.
    ''' </summary>
    Sub showTree(ByVal nodes As Microsoft.Web.UI.WebControls.TreeNodeCollection, ByRef oNodes As Hashtable, ByVal oRootKey As String)
        If oNodes.ContainsKey(oRootKey) = False Then
            Exit Sub
        End If
        Dim oNode As New Microsoft.Web.UI.WebControls.TreeNode
        Dim oChildren As nodeValue
        Dim Child As String

        oChildren = oNodes.Item(oRootKey)
        With oNode
            .Text = oChildren.text
            .ID = oRootKey
            .CheckBox = True
            .Expanded = True
            nodes.Add(oNode)

            If oChildren.children Is Nothing Then
                .Type = "leaf"
            Else
                .Type = "nonLeaf"
                For Each Child In oChildren.children
                    showTree(.Nodes, oNodes, Child)
                Next
            End If

        End With
    End Sub


    ''' <summary>
    ''' Switching mode rebuilds everything. The chosen list is refilled from the hidUsers texts and
    ''' hidIds values, paired by position, so hidIds needs at least as many comma entries as
    ''' hidUsers.
    ''' </summary>
    Private Sub cboDR_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDR.SelectedIndexChanged

        '如果选择发生变化，则已选择用户全清
        Me.lstSelUsers.Items.Clear()

        If hidUsers.Value <> "" Then

            Dim tmp As String = Trim(hidUsers.Value)
            Dim i As Integer
            Dim arrUserText As String()
            Dim arrUser As String()

            arrUserText = tmp.Split(CChar(",")) '得文本
            tmp = Trim(Me.hidIds.Value)
            arrUser = tmp.Split(CChar(",")) '得值

            For i = 0 To arrUserText.Length - 1
                Me.lstSelUsers.Items.Add(arrUserText(i))
                Me.lstSelUsers.Items(lstSelUsers.Items.Count - 1).Text = arrUserText(i)
                Me.lstSelUsers.Items(lstSelUsers.Items.Count - 1).Value = arrUser(i)
            Next
        End If

        '按部门直选选择人员 部门下拉列表赋初值
        Me.cboDept.Items.Clear()
        With cboDept
            .Items.Add(mRm.GetString("00606"))
            .Items.FindByText(mRm.GetString("00606")).Value = ""
        End With

        Me.tvTreeView.Nodes.Clear()
        ' Index 0 shows departments with the filter disabled, and index 1 shows roles with the
        ' filter enabled.
        If Me.cboDR.SelectedIndex = 0 Then
            Me.cboDept.Enabled = False
            Call SelDept(True)
        ElseIf Me.cboDR.SelectedIndex = 1 Then
            Me.cboDept.Enabled = True
            Call SelRole()
        Else
            Me.cboDept.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Adds an onclick attribute calling initTree to the department list whenever its selection
    ''' changes on a postback.
    ''' </summary>
    Private Sub cboDept_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDept.SelectedIndexChanged

        Me.cboDept.Attributes.Add("onclick", "initTree")
    End Sub
End Class
