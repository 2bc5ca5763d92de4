''' <summary>
''' Fills the lstUsers list box with users chosen by department or by role, driven by query-string
''' arguments and filters kept in Session. Page_Load reads "p" to pick the mode: "Dept" calls
''' showDeptGrid, and any other value calls showRoleGrid. Both grids keep only users whose
''' department full name appears in the comma-wrapped session list "m_deptNames". Session "a_me"
''' decides whether the current user is listed. The mode flag is written to Session during the
''' request and cleared again in Page_Unload.
''' </summary>
Public Class SelGrid
    Inherits System.Web.UI.Page
    Public mRm As Resources.ResourceManager
    Dim thisConn As ESWeb.inc.connInfo
    Dim a_jobId As String
    Dim a_org As Integer
    '*******************************************************
    '函数：Page_Init
    '用途：设置页面资源
    '参数：sender As System.Object, e As System.EventArgs
    '返回值：无
    '*******************************************************
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '此调用是 Web 窗体设计器所必需的
        InitializeComponent()
        mRm = CType(Application("RM"), Resources.ResourceManager)
        If mRm Is Nothing Then
            Call errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True) 'MAG020000
        Else
            '设置联接
            thisConn = CType(Session("conn"), inc.connInfo)
        End If
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        If Not IsPostBack Then
            ' Binding happens before the argument checks, so the page's bound expressions are
            ' evaluated even when a later check exits early.
            If Not mRm Is Nothing Then DataBind()
            Dim depts As String
            Dim roleIds As String
            Dim g, s_sDRflag, s_sRoleIds As String
            Dim i As Integer

            If Session("conn") Is Nothing Then
                Call errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Exit Sub
            End If

            ' In both modes "u" carries a comma-separated id list: department ids in Dept mode,
            ' role ids otherwise.
            If Request.QueryString.Item("u") Is Nothing Then
                roleIds = ""
            Else
                roleIds = Request.QueryString.Item("u")
            End If
            s_sDRflag = Request.QueryString.Item("p")
            ' Without a mode flag nothing is listed and the list box renders empty.
            If s_sDRflag Is Nothing Then Exit Sub
            Session("sDRflag") = s_sDRflag

            If Request.QueryString.Item("m") Is Nothing Then
                depts = ""
            Else
                depts = Request.QueryString.Item("m")
            End If
            If Request.QueryString.Item("n") = "" Then
                i = 0
            Else
                i = CInt(Request.QueryString.Item("n"))
            End If

            '判是部门还是角色标志
            If s_sDRflag = "Dept" Then
                '传部门号
                '建立一个Departments对象，该对象包含所有部门
                Dim objDepts As ESSa.Department
                objDepts = New ESSa.Department
                Call objDepts.connect(thisConn.Server, thisConn.DBName)
                ' Rejoins the split ids with single commas, e.g. "3,12" stays "3,12". When "u" is
                ' empty, g stays empty and showDeptGrid returns False at once.
                If roleIds <> "" Then
                    Dim aryDeptids() As String
                    Dim jj As Integer
                    aryDeptids = Split(roleIds, ",")
                    For jj = 0 To aryDeptids.Length - 1
                        If g = "" Then
                            g = aryDeptids(jj)
                        Else
                            g = g & "," & aryDeptids(jj)
                        End If
                    Next
                End If

                If showDeptGrid(g) = False Then Exit Sub
                objDepts = Nothing
            Else
                '传角色号
                If showRoleGrid(roleIds, depts) = False Then Exit Sub
            End If
        End If
    End Sub

    Private Function showDeptGrid(ByVal deptNos As String) As Boolean
        Dim myUser As ESSa.User
        '建立一个Department 对象的集合
        Dim MyUsersObj As ESSa.Users
        Dim allName As String
        showDeptGrid = False
        Dim blAll As Integer
        ' An empty department list means no users are loaded.
        If deptNos = "" Then Exit Function

        MyUsersObj = New ESSa.Users
        Call MyUsersObj.connect(thisConn.Server, thisConn.DBName)
        '取出记录集
        a_jobId = Session("a_jobId")
        a_org = Session("a_org")
        allName = Session("m_deptNames")
        If Not Session("a_me") Is Nothing Then
            ' A non-numeric "a_me" leaves blAll at 0, which hides the current user. A missing
            ' "a_me" defaults to 1, which includes them.
            If IsNumeric(Session("a_me")) Then blAll = CInt(Session("a_me"))
        Else
            blAll = 1
        End If
        If Not MyUsersObj.getAllForSelUser(a_jobId, thisConn.UserId, a_org) Then
            ' A failed lookup raises the library's error number and text, which propagates out of
            ' Page_Load.
            Err.Raise(MyUsersObj.errNumber, , MyUsersObj.errDescription)
        Else
            With MyUsersObj
                If .Count > 0 Then
                    Dim i As Integer
                    ' The Users collection is indexed from 1 to Count.
                    For i = 1 To .Count
                        '取下一个Department 对象
                        myUser = .Item(i)
                        If blAll = 1 Then
                            ' Both tests wrap values in commas so only whole entries match. For
                            ' deptNos "3,12", the search string ",3,12," contains ",12," but not
                            ' ",1,". allName must likewise carry commas around every name for its
                            ' first and last names to match.
                            If InStr(allName, "," & myUser.deptFullName & ",") > 0 And InStr("," & deptNos & ",", "," & myUser.deptId & ",") > 0 Then
                                ' Add(name) creates an item whose text and value are both the
                                ' name. The next two lines then set the value to the user id.
                                Me.lstUsers.Items.Add(myUser.Name)
                                Me.lstUsers.Items.Item(Me.lstUsers.Items.Count - 1).Text = myUser.Name
                                Me.lstUsers.Items.Item(Me.lstUsers.Items.Count - 1).Value = myUser.Id
                            End If
                        Else
                            ' Same filter as above, except the signed-in user is left out.
                            If myUser.Id <> thisConn.UserId Then
                                If InStr(allName, "," & myUser.deptFullName & ",") > 0 And InStr("," & deptNos & ",", "," & myUser.deptId & ",") > 0 Then
                                    Me.lstUsers.Items.Add(myUser.Name)
                                    Me.lstUsers.Items.Item(Me.lstUsers.Items.Count - 1).Text = myUser.Name
                                    Me.lstUsers.Items.Item(Me.lstUsers.Items.Count - 1).Value = myUser.Id
                                End If
                            End If
                        End If
                    Next
                End If
            End With
        End If
        showDeptGrid = True
        MyUsersObj = Nothing
        myUser = Nothing
    End Function
    Private Function showRoleGrid(ByVal roleIds As String, ByVal selDept As String) As Boolean
        Dim i As Integer
        Dim MyRoleCol As ESSa.Role
        Dim MyRoleObj As ESSa.Role
        Dim MyUSerObj As ESSa.Users
        Dim myUser As ESSa.User
        Dim sAllUser As String '存放所有用户的信息
        Dim strRoleIDs As Array '角色名字数组
        Dim mstrUserIDs As String '被选中用户姓名串
        Dim byAll As String '是否全单位
        Dim allName As String
        Dim strTmp As String

        showRoleGrid = False
        '建立一个Users对象，该对象包含所有人员
        MyUSerObj = New ESSa.Users
        Call MyUSerObj.connect(thisConn.Server, thisConn.DBName)
        MyRoleCol = New ESSa.Role
        Call MyRoleCol.connect(thisConn.Server, thisConn.DBName)
        '取出人员的编号
        strRoleIDs = Split(roleIds, ",")

        ' Starting with a comma lets every id be checked as ",id,". This removes duplicates when a
        ' user belongs to several selected roles, e.g. after user 7 is added the string is ",7,",
        ' and role 5's copy of user 7 is skipped.
        mstrUserIDs = ","
        '取出部门号
        allName = Session("m_deptNames")
        If Not Session("a_me") Is Nothing Then
            If IsNumeric(Session("a_me")) Then byAll = CStr(CInt(Session("a_me")))
        Else
            byAll = CStr(1)
        End If
        ' VB's Split returns one empty element for an empty string, so this branch is taken even
        ' when "u" is empty. The empty entry is skipped and the function still returns True.
        If strRoleIDs.Length > 0 Then
            Dim X As Integer
            For X = 0 To UBound(strRoleIDs)
                strRoleIDs(X) = strRoleIDs(X)
                If strRoleIDs(X) <> "" Then
                    ' Every role id reuses the same Role object, loaded fresh by GetOne for each
                    ' id.
                    MyRoleObj = MyRoleCol

                    ' CInt raises an error if a role id entry is not numeric.
                    Call MyRoleObj.GetOne(1, CInt(strRoleIDs(X)))

                    If Not MyRoleObj.GetUsersOfRole("", MyRoleObj.Name) Is Nothing Then
                        ' The users returned for the role's name are the ones iterated below.
                        MyUSerObj = MyRoleObj.GetUsersOfRole("", MyRoleObj.Name)
                        With MyUSerObj
                            If .Count > 0 Then
                                Dim j As Integer
                                For j = 1 To .Count
                                    '取下一个User 对象
                                    myUser = .Item(j)
                                    ' When "m" is given, only users whose department full name
                                    ' equals it exactly are kept.
                                    If selDept <> "" Then
                                        If myUser.deptFullName <> selDept Then
                                            Continue For
                                        End If
                                    End If
                                    ' Unlike showDeptGrid, a user already listed under an earlier
                                    ' role is not added again.
                                    If byAll = 1 Then
                                        If InStr(allName, "," & myUser.deptFullName & ",") > 0 Then
                                            If InStr(mstrUserIDs, "," & myUser.Id & ",") = 0 Then
                                                Me.lstUsers.Items.Add(myUser.Name)
                                                Me.lstUsers.Items.Item(Me.lstUsers.Items.Count - 1).Text = myUser.Name
                                                Me.lstUsers.Items.Item(Me.lstUsers.Items.Count - 1).Value = myUser.Id
                                                mstrUserIDs = mstrUserIDs & myUser.Id & ","
                                            End If
                                        End If
                                    Else
                                        If myUser.Id <> thisConn.UserId Then
                                            If InStr(allName, "," & myUser.deptFullName & ",") > 0 Then
                                                If InStr(mstrUserIDs, "," & myUser.Id & ",") = 0 Then
                                                    Me.lstUsers.Items.Add(myUser.Name)
                                                    Me.lstUsers.Items.Item(Me.lstUsers.Items.Count - 1).Text = myUser.Name
                                                    Me.lstUsers.Items.Item(Me.lstUsers.Items.Count - 1).Value = myUser.Id
                                                    mstrUserIDs = mstrUserIDs & myUser.Id & ","
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End With
                    End If
                End If
            Next
            showRoleGrid = True
        End If
        myUser = Nothing
        MyUSerObj = Nothing
        MyRoleCol = Nothing
    End Function

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        ' Runs after every request, including ones that exited early, so "sDRflag" only holds a
        ' value while the request that set it is running.
        Session("sDRflag") = Nothing
    End Sub

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents hiduserid As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidusername As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hiditem As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lstUsers As System.Web.UI.WebControls.ListBox
    Protected WithEvents lstIds As System.Web.UI.WebControls.ListBox

    Private designerPlaceholderDeclaration As System.Object

#End Region


End Class
