''' <summary>
''' Returns, as JSON, the jobs and distinct roles that belong to the department IDs passed in
''' sSelDepID. Page_Init fetches the shared resource manager and the session's connection info.
''' Page_Load then checks the session and parameters, loads every job through ESSa.Jobs, keeps those
''' whose deptId matches, and writes the sorted lists as sDJobs and sDRoles. Each failure after the
''' parameter check is written through ToJson as an object with isOk false, and every written reply
''' is followed by Flush and Close.
''' </summary>
Public Class getDepartRjobs
    Inherits System.Web.UI.Page

    '用户自定义变量
    Public mRm As System.Resources.ResourceManager
    Public mName As String
    ''' <summary>
    ''' Connection settings from the session's "conn" entry, or a new inc.connInfo when the session
    ''' has none; Page_Load passes its Server and DBName to ESSa.Jobs.connect.
    ''' </summary>
    Private thisConn As inc.connInfo
    Private thisBookData As inc.bookData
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

        ' The resource manager is shared through application state under "RM"; Page_Load uses it
        ' for the localized message 00272 when the session has no connection.
        mRm = CType(Me.Application("RM"), System.Resources.ResourceManager)
        mName = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        Else
            ' The cast comes before the Is Nothing check, so a missing entry ends up as a fresh
            ' connInfo rather than Nothing.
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

        ' Without a "conn" session entry the caller gets isOk false, errNum -2 and the localized
        ' text 00272, and the response is closed before any request data is read.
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

        ' When either parameter is missing or blank, the page ends with an empty body, so the
        ' caller receives no JSON at all.
        If Request.Item("sSelDepID") Is Nothing OrElse Request.Item("sSelDepID").Trim = "" Then Exit Sub
        If Request.Item("sSelDepType") Is Nothing OrElse Request.Item("sSelDepType").Trim = "" Then Exit Sub

        Dim strSelDepID As String = Request.Item("sSelDepID").Trim
        Dim strSelDepType As String = Request.Item("sSelDepType").Trim

        Dim objJobs As ESSa.Jobs
        objJobs = New ESSa.Jobs
        If Not objJobs.connect(thisConn.Server, thisConn.DBName) Then
            objJobs = Nothing
            objRtn.Add("isOk", False)
            objRtn.Add("errNum", "-2")
            objRtn.Add("errMsg", "connect is fail")
            rtnStr = ToJson(objRtn, False)
            Response.Write(rtnStr)
            Response.Flush()
            Response.Close()
            Exit Sub
        End If
        Dim objJob As ESSa.Job
        ' GetAll loads every job and the filtering by department happens here in memory; a false
        ' return gives errNum -20080922.
        If objJobs.GetAll("", "", 0) Then
            objJob = New ESSa.Job
            Dim i, n As Integer
            Dim mStr As String
            Dim useJobs As ArrayList = New ArrayList
            Dim useRoles As ArrayList = New ArrayList
            mStr = ""
            Dim strAry As Array = strSelDepID.Split(",")
            ' A lone comma holds no department ID and is rejected with errNum -20080922.
            If strSelDepID.Trim.Equals(",") Then
                objJobs = Nothing
                objRtn.Add("isOk", False)
                objRtn.Add("errNum", "-20080922")
                objRtn.Add("errMsg", "send jobsprams is wrong!")
                rtnStr = ToJson(objRtn, False)
                Response.Write(rtnStr)
                Response.Flush()
                Response.Close()
                Exit Sub
            ElseIf strAry.GetUpperBound(0) < 1 Or strSelDepID.IndexOf(",") < 0 Then
                mStr = strSelDepID
                For i = 1 To objJobs.Count
                    objJob = objJobs.Item(i)
                    If objJob.deptId.Equals(mStr) Then
                        ' Each matching job becomes "name:id:roleId". Its role is added as
                        ' "roleName:roleId" only when that exact string is not already present, so
                        ' a role shared by several jobs appears once while jobs are not
                        ' deduplicated.
                        useJobs.Add(objJob.Name & ":" & objJob.Id & ":" & objJob.roleId)
                        If useRoles.IndexOf(objJob.roleName & ":" & objJob.roleId) < 0 Then
                            useRoles.Add(objJob.roleName & ":" & objJob.roleId)
                        End If
                    End If
                Next
            Else
                ' The loop starts at index 1, so the piece before the first comma is not matched.
                ' For ",3,5" the pieces are "", "3" and "5", and jobs of departments 3 and 5 are
                ' collected. An ID listed twice adds its jobs twice.
                For n = 1 To strAry.GetUpperBound(0)
                    mStr = strAry(n)
                    For i = 1 To objJobs.Count
                        objJob = objJobs.Item(i)
                        If objJob.deptId.Equals(mStr) Then
                            useJobs.Add(objJob.Name & ":" & objJob.Id & ":" & objJob.roleId)
                            If useRoles.IndexOf(objJob.roleName & ":" & objJob.roleId) < 0 Then
                                useRoles.Add(objJob.roleName & ":" & objJob.roleId)
                            End If
                        End If
                    Next
                Next
            End If
            objJobs = Nothing
            objJob = Nothing
            ' Both lists are sorted as whole strings, so jobs are ordered by name and roles by
            ' role name, ahead of the IDs.
            useJobs.Sort()
            useRoles.Sort()
            objRtn.Add("isOk", True)
            objRtn.Add("sDJobs", useJobs)
            objRtn.Add("sDRoles", useRoles)
            ' sSelDepType plays no part in the filtering; it is only echoed back unchanged in the
            ' reply.
            objRtn.Add("sSelDepType", strSelDepType)
            rtnStr = ToJson(objRtn, False)
            Response.Write(rtnStr)
            Response.Flush()
            Response.Close()
        Else
            objJobs = Nothing
            objRtn.Add("isOk", False)
            objRtn.Add("errNum", "-20080922")
            objRtn.Add("errMsg", "jobs class getall method is wrong!")
            rtnStr = ToJson(objRtn, False)
            Response.Write(rtnStr)
            Response.Flush()
            Response.Close()
        End If
    End Sub

End Class
