' Stand-in for the application server's ESSa library, its organisation part: departments (a tree
' through superId), roles, jobs (a job is a role in a department) and who holds them, and the
' folders of templates. Written from the project's own calls and working over the store
' (Store.vb, tables departments, roles, jobs, userjobs, folders; sample data in data/depts.xml).
Imports System.Data

Namespace ESSa

    Public Enum FIND_BY
        findByid = 1
    End Enum

    ''' <summary>What the organisation classes share: the department tree of the store.</summary>
    Friend Module Org
        Friend Function DeptRow(ByVal id As Object) As DataRow
            Return FindOne("departments", "id", id)
        End Function

        ''' <summary>The department and its superiors, top first.</summary>
        Friend Function DeptPath(ByVal id As Object) As List(Of DataRow)
            Dim l As New List(Of DataRow)
            Dim r As DataRow = DeptRow(id)
            While r IsNot Nothing AndAlso l.Count < 50
                l.Insert(0, r)
                r = If(Txt(r, "superId") = "", Nothing, DeptRow(Txt(r, "superId")))
            End While
            Return l
        End Function

        Friend Function FullName(ByVal id As Object) As String
            Return String.Join("/", DeptPath(id).Select(Function(r) Txt(r, "name")))
        End Function

        ''' <summary>The departments, superiors before the departments under them.</summary>
        Friend Function AllDepts() As List(Of DataRow)
            Return Store.Table("departments", "superId").Select().OrderBy(Function(r) DeptPath(Txt(r, "id")).Count).ThenBy(Function(r) Num(r, "id")).ToList()
        End Function

        Friend Function JobIdsOf(ByVal userId As Object) As List(Of String)
            Return Find("userjobs", "userId", userId).Select(Function(r) Txt(r, "jobId")).ToList()
        End Function

        Friend Function NewUser(ByVal r As DataRow) As User
            Dim u As New User
            u.GetOne(1, Txt(r, "id"))
            Return u
        End Function
    End Module

    ''' <summary>The interface of a user, as some pages cast it.</summary>
    Public Interface _User
        ReadOnly Property isAdministrator As Boolean
    End Interface

    Partial Public Class User
        Implements _User

        Private ReadOnly Property isAdministratorOf_User As Boolean Implements _User.isAdministrator
            Get
                Return isAdministrator
            End Get
        End Property

        Public ReadOnly Property deptId As Long
            Get
                Return Num(FindOne("users", "id", Id), "deptId")
            End Get
        End Property

        Public ReadOnly Property deptInnerId As Long
            Get
                Return deptId
            End Get
        End Property

        Public ReadOnly Property deptName As String
            Get
                Return Txt(DeptRow(deptId), "name")
            End Get
        End Property

        Public ReadOnly Property deptFullName As String
            Get
                Return FullName(deptId)
            End Get
        End Property

        ''' <summary>The organisation: the top department above the user's own.</summary>
        Public ReadOnly Property orgId As Long
            Get
                Dim p As List(Of DataRow) = DeptPath(deptId)
                Return If(p.Count = 0, 0, Num(p(0), "id"))
            End Get
        End Property
    End Class

    Partial Public Class Users

        Friend Function Fill(ByVal rows As IEnumerable(Of DataRow)) As Boolean
            mItems.Clear()
            mItems.AddRange(rows.OrderBy(Function(r) Num(r, "id")).Select(Function(r) NewUser(r)))
            Return True
        End Function

        Public Function GetAllOfTheDept(ByVal deptId As Long) As Boolean
            ClearErr()
            Return Fill(Find("users", "deptId", deptId))
        End Function

        ''' <summary>
        ''' The users one may pick: holders of the jobs (comma list, "" for any), in the picking
        ''' user's organisation (org 1), department (org 2) or anywhere (0).
        ''' </summary>
        Public Function getAllForSelUser(ByVal jobIds As String, ByVal userId As Long, ByVal org As Integer) As Boolean
            ClearErr()
            Dim me1 As User = NewUser(FindOne("users", "id", userId))
            Dim jobs() As String = Split(If(jobIds, ""), ",").Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToArray()
            Return Fill(Store.Table("users").Select().Where(Function(r)
                                                                Dim u As User = NewUser(r)
                                                                If jobs.Length > 0 AndAlso Not JobIdsOf(u.Id).Any(Function(j) jobs.Contains(j)) Then Return False
                                                                If org = 1 Then Return u.orgId = me1.orgId
                                                                If org = 2 Then Return u.deptId = me1.deptId
                                                                Return True
                                                            End Function))
        End Function
    End Class

    Partial Public Class Department
        Inherits ServerObject
        Public Property superInnerId As Long
        Public Property isOuter As Boolean

        Friend Sub Load(ByVal r As DataRow)
            Id = Num(r, "id")
            Name = Txt(r, "name")
            superInnerId = Num(r, "superId")
            isOuter = Flag(r, "isOuter")
        End Sub

        Public ReadOnly Property InnerId As Long
            Get
                Return Id
            End Get
        End Property

        ''' <summary>The superior's id, "" for a top department.</summary>
        Public ReadOnly Property Super As String
            Get
                Return If(superInnerId = 0, "", CStr(superInnerId))
            End Get
        End Property

        Public ReadOnly Property fullName As String
            Get
                Return Org.FullName(Id)
            End Get
        End Property

        ''' <summary>Loads the department found by key: 1 id, 2 name.</summary>
        Public Function GetOne(ByVal key As Integer, ByVal value As Object) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("departments", If(key = 1, "id", "name"), value)
            If r Is Nothing Then Return Fail(-30, "Department not found: " & CStr(value))
            Load(r)
            Return True
        End Function
    End Class

    ''' <summary>Lists of departments come superiors first.</summary>
    Partial Public Class Departments

        Friend Function Fill(ByVal rows As IEnumerable(Of DataRow)) As Boolean
            mItems.Clear()
            For Each r As DataRow In rows
                Dim d As New Department
                d.Load(r)
                mItems.Add(d)
            Next
            Return True
        End Function

        ''' <summary>Level 0: every department; 1: the outer ones (for an outer user).</summary>
        Public Function GetAllWithLevel(ByVal level As Integer) As Boolean
            ClearErr()
            Return Fill(AllDepts().Where(Function(r) level = 0 OrElse Flag(DeptPath(Txt(r, "id"))(0), "isOuter")))
        End Function

        ''' <summary>
        ''' The departments that hold the jobs (comma list, "" for any) with their superiors, within
        ''' the organisation (level 1) or the department (level 2) given by id, or anywhere (0).
        ''' </summary>
        Public Function getAllSuperWithLevel(ByVal jobIds As String, ByVal level As Integer, ByVal id As Object, ByVal a As Integer) As Boolean
            ClearErr()
            Dim jobs() As String = Split(If(jobIds, ""), ",").Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToArray()
            Dim keep As New HashSet(Of String)
            For Each r As DataRow In AllDepts()
                Dim path As List(Of DataRow) = DeptPath(Txt(r, "id"))
                If level > 0 AndAlso Not path.Any(Function(p) Txt(p, "id") = CStr(id)) Then Continue For
                If jobs.Length > 0 AndAlso Not jobs.Any(Function(j) Txt(FindOne("jobs", "id", j), "deptId") = Txt(r, "id")) Then Continue For
                For Each p As DataRow In path
                    keep.Add(Txt(p, "id"))
                Next
            Next
            Return Fill(AllDepts().Where(Function(r) keep.Contains(Txt(r, "id"))))
        End Function
    End Class

    ''' <summary>A job: a role held in a department.</summary>
    Partial Public Class Job
        Inherits ServerObject
        Public Id As Long
        Public Name As String = ""
        Public deptId As String = ""
        Public roleId As Long

        Friend Sub Load(ByVal r As DataRow)
            Id = Num(r, "id")
            Name = Txt(r, "name")
            deptId = Txt(r, "deptId")
            roleId = Num(r, "roleId")
        End Sub

        Public ReadOnly Property roleName As String
            Get
                Return Txt(FindOne("roles", "id", roleId), "name")
            End Get
        End Property

        Public ReadOnly Property deptName As String
            Get
                Return Txt(DeptRow(deptId), "name")
            End Get
        End Property

        Public ReadOnly Property deptFullName As String
            Get
                Return FullName(deptId)
            End Get
        End Property
    End Class

    ''' <summary>The jobs, indexed from 1 by position, or by id when the key is text.</summary>
    Partial Public Class Jobs
        Inherits ServerObject
        Private mItems As New List(Of Job)

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal key As Object) As Job
            Get
                If TypeOf key Is String Then Return mItems.FirstOrDefault(Function(j) CStr(j.Id) = CStr(key).Trim())
                Return mItems(CInt(key) - 1)
            End Get
        End Property

        Public Function GetAll(ByVal a As String, ByVal b As String, ByVal c As Integer) As Boolean
            ClearErr()
            mItems.Clear()
            For Each r As DataRow In Store.Table("jobs").Select().OrderBy(Function(x) Num(x, "id"))
                Dim j As New Job
                j.Load(r)
                mItems.Add(j)
            Next
            Return True
        End Function
    End Class

    Partial Public Class Role
        Inherits ServerObject
        Public Name As String = ""

        ''' <summary>Loads the role found by key: 1 id, 2 name.</summary>
        Public Function GetOne(ByVal key As Integer, ByVal value As Object) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("roles", If(key = 1, "id", "name"), value)
            If r Is Nothing Then Return Fail(-31, "Role not found: " & CStr(value))
            Name = Txt(r, "name")
            Return True
        End Function

        ''' <summary>The users who hold a job of the role of that name.</summary>
        Public Function GetUsersOfRole(ByVal a As String, ByVal roleName As String) As Users
            Dim role As DataRow = FindOne("roles", "name", roleName)
            If role Is Nothing Then Return Nothing
            Dim jobs As List(Of String) = Find("jobs", "roleId", Txt(role, "id")).Select(Function(r) Txt(r, "id")).ToList()
            Dim us As New Users
            us.Fill(Store.Table("users").Select().Where(Function(r) JobIdsOf(Txt(r, "id")).Any(Function(j) jobs.Contains(j))))
            Return us
        End Function
    End Class

    ''' <summary>The folders of templates.</summary>
    Partial Public Class Directory
        Inherits ServerObject

        ''' <summary>
        ''' Every folder (the store's folders, those the templates are in and the folders above them) as
        ''' &lt;dirs&gt;&lt;dir full="top,sub"/&gt;…, full being the folders from the top joined by commas.
        ''' </summary>
        Public Function GetAll(ByVal a As String) As String
            ClearErr()
            Dim names As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim all As IEnumerable(Of String) = Store.Table("folders", "full").Select().Select(Function(r) Txt(r, "full")).Concat(
                Store.Table("templates", "fullDirectory").Select().Select(Function(r) Txt(r, "fullDirectory")))
            For Each f As String In all.Where(Function(s) s <> "")
                Dim parts() As String = Split(f, ",")
                For i As Integer = 1 To parts.Length
                    names.Add(String.Join(",", parts, 0, i))
                Next
            Next
            Dim x As New Xml.XmlDocument
            x.AppendChild(x.CreateElement("dirs"))
            For Each n As String In names
                x.DocumentElement.AppendChild(x.CreateElement("dir")).Attributes.Append(x.CreateAttribute("full")).Value = n
            Next
            Return x.OuterXml
        End Function
    End Class
End Namespace
