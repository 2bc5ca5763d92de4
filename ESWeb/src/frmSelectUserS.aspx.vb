' Popup for picking users: a tree of departments drives a grid of that department's users, and
' ticking grid checkboxes maintains a comma-separated name list in tb_name. On the first request
' Page_Load fills the grid through count, AryItem and creatData, builds the tree with showTree
' from CreateDataSource, turns values from the aname query string into names, and lets checkbox
' mark rows already listed. Selecting a tree node rebinds the grid the same way, and chk_click
' adds or removes one name. bt_Save_Click resolves the names to users and departments, passes them
' to the opener window's set_value, triggers the opener's postback and closes the popup.
Imports System.Resources
Imports System.Web.UI.WebControls
Public Class frmSelectUserS
    Inherits System.Web.UI.Page
    Protected WithEvents tb_name As System.Web.UI.WebControls.TextBox
    Protected WithEvents bt_Save As System.Web.UI.WebControls.Button
    Private thisConn As inc.connInfo
    Public mRm As ResourceManager
    Dim bIsLeafOnly As Boolean = True
    Dim Agentset As ESSvr.AgentSet = New ESSvr.AgentSet
    ''' <summary>
    ''' Uuser is shared by Page_Load, which calls GetOne with 1 on values from aname, and
    ''' bt_Save_Click, which calls GetOne with 2 on names from tb_name; each method connects it
    ''' first.
    ''' </summary>
    Dim Uuser As ESSa.User = New ESSa.User
    ''' <summary>
    ''' Dept is reused by count and AryItem, each of which reconnects it and reloads the
    ''' department's members.
    ''' </summary>
    Dim Dept As ESSa.Users = New ESSa.Users
    Dim depart As ESSa.Department = New ESSa.Department
    Dim keyStyle As inc.esKeyNameForGet
    Dim deptNameId As String
    ''' <summary>
    ''' Comma-separated values from the aname query string, resolved to display names in Page_Load.
    ''' </summary>
    Dim agentNameId As String
#Region " Web 窗体设计器生成的代码 "
    Protected WithEvents ListBox1 As System.Web.UI.WebControls.ListBox

    Protected WithEvents Button2 As System.Web.UI.WebControls.Button
    Dim thisstyle As inc.styleInfo
    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object
    Protected WithEvents tvTreeView As Microsoft.Web.UI.WebControls.TreeView
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置用户代码以初始化页面
        '在 InitializeComponent() 调用前放置任何启动代码
        InitializeComponent()

        'Get the resources that have been set in Global.asax
        mRm = Application("RM")
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If

        thisConn = If(Session("conn"), New inc.connInfo())

    End Sub
    Protected WithEvents dbGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents td_selUser As System.Web.UI.HtmlControls.HtmlTableCell
#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim temstrname As String = ""

        Dim stemp() As String

        If Not IsPostBack Then
            If Not mRm Is Nothing Then
                Page.DataBind()
            End If

            ' thisConn was already defaulted in Page_Init; this check stops the page when the
            ' session itself has no connection.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Exit Sub
            End If

            If Not Server.UrlDecode(Request.QueryString("dname")) Is Nothing Then
                deptNameId = Server.UrlDecode(Request.QueryString("dname"))
            Else
                deptNameId = ""
            End If

            If Not Server.UrlDecode(Request.QueryString("aname")) Is Nothing Then
                agentNameId = Server.UrlDecode(Request.QueryString("aname"))
            Else
                agentNameId = ""
            End If
            Dim deptId As Integer
            ' deptId stays 0 when the tree has no nodes at this point; the tree is filled by
            ' showTree afterwards.
            If tvTreeView.Nodes.Count > 0 Then
                deptId = Val(tvTreeView.Nodes(0).ID)
            End If
            dbGrid1.HeaderStyle.BackColor = System.Drawing.Color.FromName("#c9d7e4")

            ' count and AryItem query the same department with the same filter, so the row count
            ' handed to creatData matches the list length.
            dbGrid1.DataSource = creatData(count(deptId), AryItem(deptId))


            dbGrid1.DataBind()
            showTree(tvTreeView.Nodes, 0)
            ' If Uuser cannot connect, the method returns before tb_name is filled and before
            ' checkbox runs.
            If Not Uuser.connect(thisConn.Server, thisConn.DBName) Then
                Exit Sub
            End If
            If agentNameId = "" Then
                tb_name.Text = ""
            Else

                ' Each value is looked up and its name appended; a comma follows a found name
                ' unless it came from the last position, so "3,7" with both found gives "A,B",
                ' while an unresolved 7 leaves "A,".
                stemp = Split(agentNameId, ",")

                For i As Long = 0 To stemp.Length - 1
                    If Uuser.GetOne(1, stemp(i), False) Then
                        temstrname = temstrname & Uuser.Name.ToString
                        If i < stemp.Length - 1 Then temstrname += ","
                    End If
                Next

                tb_name.Text = temstrname

            End If

            ' Runs after the grid is bound and tb_name is filled, so the listed names show as
            ' checked.
            checkbox()
        Else
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Exit Sub
            End If

        End If
    End Sub

    ''' <summary>
    ''' Checks and disables the chk_sel box in every grid row whose cell 1 text equals one of the
    ''' comma-separated names in tb_name, so already chosen names cannot be toggled from the grid;
    ''' it needs the grid already bound.
    ''' </summary>
    Sub checkbox()
        Dim stemp() As String
        Dim i As Integer, j As Integer
        Dim chk As New System.Web.UI.WebControls.CheckBox

        stemp = Split(tb_name.Text.Trim, ",")
        For i = 0 To dbGrid1.Items.Count - 1
            For j = 0 To stemp.Length - 1
                If dbGrid1.Items(i).Cells(1).Text.Trim = stemp(j) Then

                    chk = dbGrid1.Items(i).Cells(0).FindControl("chk_sel")
                    chk.Checked = True
                    chk.Enabled = False
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns how many members of the department are not the current user; a failed connect
    ''' returns 0, and a failed GetAllOfTheDept leaves the count at 0. Dept items are indexed from
    ''' 1.
    ''' </summary>
    Function count(ByVal deptId As Integer) As Integer
        If Not Dept.connect(thisConn.Server, thisConn.DBName) Then
            Exit Function
        End If
        Dim i As Integer
        Dim cnt As Integer = 0

        If Dept.GetAllOfTheDept(deptId) Then
            For i = 1 To Dept.Count
                If Dept.Item(i).Id <> thisConn.UserId Then
                    cnt = cnt + 1
                End If
            Next
        End If
        count = cnt
    End Function
    ''' <summary>
    ''' Collects the names of the same members count counts, in Dept order; it returns Nothing when
    ''' the connection fails.
    ''' </summary>
    Function AryItem(ByVal deptId As Integer) As ArrayList
        If Not Dept.connect(thisConn.Server, thisConn.DBName) Then
            Exit Function
        End If
        Dim i As Integer
        Dim ar As ArrayList = New ArrayList
        If Dept.GetAllOfTheDept(deptId) Then
            For i = 1 To Dept.Count
                If Dept.Item(i).Id <> thisConn.UserId Then
                    ar.Add(Dept.Item(i).Name)
                End If
            Next
        End If
        AryItem = ar

    End Function
    ''' <summary>
    ''' Builds a one-column table titled by resource 00017 from the first count entries of ary and
    ''' returns it as a DataView; count must not exceed ary's length, and 0 gives an empty grid.
    ''' </summary>
    Function creatData(ByVal count As Integer, ByVal ary As ArrayList) As ICollection
        Dim dt As New DataTable
        Dim dc As DataColumn
        Dim dr As DataRow
        dt.Columns.Add(New DataColumn(mRm.GetString("00017"), GetType(String)))

        Dim i As Integer

        For i = 0 To count - 1
            dr = dt.NewRow()
            dr(0) = ary(i)
            dt.Rows.Add(dr)
        Next i

        Dim dv As DataView = New DataView(dt)
        Return dv
    End Function

    ''' <summary>
    ''' Loads every department into a table for showTree; a failed connect or GetAll raises the
    ''' component's error. Id is the 1-based load position, deptId and supperId hold the inner ids,
    ''' and allowOuter is the flag showTree filters on.
    ''' </summary>
    Function CreateDataSource() As ICollection
        Dim dp As New ESSa.Departments
        Dim hm As New ESSa.Home
        Dim names As New ArrayList()
        Dim i As Long
        If Not dp.connect(thisConn.Server, thisConn.DBName) Then
            Err.Raise(dp.errNumber, , dp.errDescription)
        End If
        If Not dp.GetAll() Then
            Err.Raise(dp.errNumber, , dp.errDescription)
        End If

        Dim dt As DataTable
        Dim dr As DataRow
        dt = New DataTable
        dt.Columns.Add(New DataColumn("Id", GetType(Integer)))
        dt.Columns.Add(New DataColumn("deptId", GetType(Integer)))
        dt.Columns.Add(New DataColumn("deptName", GetType(String)))
        dt.Columns.Add(New DataColumn("supperId", GetType(Integer)))
        dt.Columns.Add(New DataColumn("allowOuter", GetType(Integer)))

        For i = 1 To dp.Count
            dr = dt.NewRow()
            dr(0) = i
            dr(1) = CInt(dp.Item(i).InnerId)
            dr(2) = CStr(dp.Item(i).Name)
            dr(3) = CInt(dp.Item(i).superInnerId)
            ' allowOuter is 1 only for a top-level department (superInnerId 0) marked isOuter
            ' while Home.allowOuter is false; showTree then drops it and, because recursion only
            ' descends from added nodes, its whole subtree too.
            If dp.Item(i).superInnerId = 0 Then
                If dp.Item(i).isOuter Then
                    hm.connect(thisConn.Server, thisConn.DBName)

                    If hm.allowOuter Then
                        dr(4) = 0
                    Else
                        dr(4) = 1
                    End If
                Else
                    dr(4) = 0
                End If
            Else
                dr(4) = 0
            End If
            dt.Rows.Add(dr)

        Next

        Dim dv As DataView = New DataView(dt)

        Return dv
    End Function

    ''' <summary>
    ''' Adds to Nds the departments whose supperId equals parentId and whose allowOuter is 0, then
    ''' recurses into each new node with its deptId; each call reloads the full department list
    ''' through CreateDataSource. Node IDs hold the deptId, which the selection handler reads back.
    ''' </summary>
    Public Sub showTree(ByRef Nds As Microsoft.Web.UI.WebControls.TreeNodeCollection, ByVal parentId As Integer)

        Dim dv As New DataView
        dv = CType(CreateDataSource(), DataView)
        dv.RowFilter = "supperId='" & parentId & "' and allowOuter='0'"
        For Each drv As DataRowView In dv
            Dim newV As New Microsoft.Web.UI.WebControls.TreeNode
            Dim TreeId As Integer = drv("deptId")
            newV.ID = CStr(TreeId)
            newV.Text = drv("deptName").ToString
            newV.Expanded = True

            Nds.Add(newV)
            ' drv.DataView is the filtered view being iterated, so its count is nonzero inside the
            ' loop and every node recurses; recursion ends where the child filter matches no rows.
            If drv.DataView.Count > 0 Then
                showTree(Nds(Nds.Count - 1).Nodes, TreeId)
            End If
        Next
    End Sub

    ''' <summary>
    ''' SelectedNodeIndex is a dot-separated path of child positions, e.g. "0.2" moves to
    ''' Nodes(0).Nodes and then takes item 2; that node's ID, a deptId set by showTree, rebinds the
    ''' grid and checkbox is reapplied.
    ''' </summary>
    Private Sub tvTreeView_SelectedIndexChange(ByVal sender As Object, ByVal e As Microsoft.Web.UI.WebControls.TreeViewSelectEventArgs) Handles tvTreeView.SelectedIndexChange
        Dim stemp() As String
        stemp = Split(tvTreeView.SelectedNodeIndex, ".")
        Dim i As Integer
        ' s is Static, so it is initialized from tvTreeView.Nodes once for this page instance and
        ' then reassigned as the path is walked.
        Static s As Microsoft.Web.UI.WebControls.TreeNodeCollection = tvTreeView.Nodes
        Dim tn As Microsoft.Web.UI.WebControls.TreeNode = New Microsoft.Web.UI.WebControls.TreeNode
        For i = 0 To stemp.Length - 1
            If i = stemp.Length - 1 Then
                tn = s(CInt(stemp(i)))

                Exit For
            Else
                s = s(CInt(stemp(i))).Nodes
            End If
        Next

        dbGrid1.DataSource = creatData(count(CInt(tn.ID)), AryItem(CInt(tn.ID)))
        dbGrid1.DataBind()
        checkbox()

    End Sub
    ''' <summary>
    ''' Called with a grid checkbox as sender; the box sits in a cell inside a DataGridItem, hence
    ''' Parent.Parent, and cell 1 of that row holds the user name.
    ''' </summary>
    Protected Sub chk_click(ByVal sender As Object, ByVal e As EventArgs)

        Dim chk As CheckBox
        chk = sender
        Dim DItem As DataGridItem = chk.Parent.Parent
        Dim i As Integer

        If chk.Checked Then

            ' Checking appends the row's name, with a comma only when the list is not empty.
            If tb_name.Text = "" Then


                tb_name.Text = DItem.Cells(1).Text.Trim

            Else

                tb_name.Text = tb_name.Text.Trim + "," + DItem.Cells(1).Text.Trim
            End If
        ElseIf chk.Checked = False Then
            ' Unchecking removes every list entry equal to the name, since Remove runs once per
            ' matching entry: "A,B,A" minus A gives "B"; the remaining entries are rejoined with
            ' commas.
            Dim srcname() As String
            Dim aReplySet As ArrayList
            srcname = Split(tb_name.Text.Trim, ",")
            aReplySet = New ArrayList(srcname)

            For i = 0 To srcname.Length - 1
                If DItem.Cells(1).Text.Trim = srcname(i) Then
                    aReplySet.Remove(srcname(i))
                End If
            Next
            tb_name.Text = ""
            For i = 0 To aReplySet.Count - 1
                tb_name.Text += aReplySet(i)
                If i < aReplySet.Count - 1 Then
                    tb_name.Text = tb_name.Text.Trim + ","
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Resolves each name in tb_name to a user and builds four aligned comma lists (department
    ''' names, user ids, user names, department ids). It hands them to the opener's set_value,
    ''' triggers the opener's postback for btnAddUser and closes the popup. A failed connect of
    ''' Uuser or depart exits with no script written.
    ''' </summary>
    Private Sub bt_Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bt_Save.Click

        Dim tempid As String
        Dim stemp() As String
        Dim list As New ArrayList


        Dim tempname, deptNameId As String
        Dim tempuser As String = ""
        If Not Uuser.connect(thisConn.Server, thisConn.DBName) Then
            Exit Sub
        End If

        If Not depart.connect(thisConn.Server, thisConn.DBName) Then
            Exit Sub
        End If
        stemp = Split(tb_name.Text.Trim, ",")

        If stemp.Length > 0 Then
            ' Names with no matching user are skipped; the separator goes before every found entry
            ' after the first, so tempname, tempid and tempuser stay aligned. If none is found,
            ' tempname and tempid stay Nothing, which JsString turns into empty strings.
            For i As Integer = 0 To stemp.Length - 1

                If Uuser.GetOne(2, stemp(i).Trim, False) Then
                    If list.Count > 0 Then

                        tempname = tempname + ","
                        tempid = tempid + ","
                        tempuser = tempuser + ","
                    End If
                    tempname = tempname + Uuser.deptName
                    list.Add(Uuser.deptName)
                    tempid = tempid & Uuser.Id.ToString
                    tempuser = tempuser + stemp(i).Trim
                End If
            Next
            ' Each collected department name is looked up with GetOne(2, …) for its id; commas go
            ' between all positions even when a lookup fails, so two users in departments with ids
            ' 2 and 4 give "2,4" alongside the matching name list.
            For i As Integer = 0 To list.Count - 1
                If depart.GetOne(2, CStr(list(i))) Then
                    deptNameId = deptNameId & depart.Id
                End If
                If i < list.Count - 1 Then
                    deptNameId = deptNameId & ","
                End If
            Next
        Else
            deptNameId = ""
        End If
        ' Every value goes through JsString because it lands inside a single-quoted literal in a
        ' script block; a name such as O'Hara becomes O\'Hara.
        Response.Write("<script language=javascript>opener.set_value('" & JsString(tempname) & "','" & JsString(tempuser) & "','" & JsString(tempid) & "','" & JsString(deptNameId) & "');opener.__doPostBack('btnAddUser','');</script>")

        Response.Write("<script language=javascript>window.close();</script>")
    End Sub

    Private Shared Function JsString(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case "'"c
                    sb.Append("\'")
                Case """"c
                    sb.Append("\""")
                Case "<"c, ">"c, "&"c, ChrW(&H2028), ChrW(&H2029)
                    sb.AppendFormat("\u{0:x4}", AscW(c))
                Case Else
                    If AscW(c) < 32 Then
                        sb.AppendFormat("\u{0:x4}", AscW(c))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Closes the popup without calling set_value, so no values are sent to the opener.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Response.Write("<script>window.close()</script>")
    End Sub

End Class
