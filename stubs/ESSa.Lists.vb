' Stand-in for the application server's ESSa library, its lists: all departments and all users
' (the report list's filters), and whether a user owns the system; written from the project's own
' calls and working over the store (Store.vb, tables departments and users).
Imports System.Data

Namespace ESSa

    ''' <summary>One department of the store.</summary>
    Partial Public Class Department
        Public Property Id As Long
        Public Property Name As String = ""
    End Class

    ''' <summary>Departments: GetAll fills the list, Item counts from 1.</summary>
    Partial Public Class Departments
        Inherits ServerObject
        Private ReadOnly mItems As New List(Of Department)

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Department
            Get
                Return mItems(index - 1)
            End Get
        End Property

        ''' <summary>Every department of the store, superiors first; the arguments narrow nothing here.</summary>
        Public Function GetAll(Optional ByVal a As Integer = -1, Optional ByVal b As String = "") As Boolean
            ClearErr()
            Return Fill(AllDepts())
        End Function
    End Class

    ''' <summary>Users: GetAll fills the list, Item counts from 1.</summary>
    Partial Public Class Users
        Inherits ServerObject
        Friend ReadOnly mItems As New List(Of User)

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As User
            Get
                Return mItems(index - 1)
            End Get
        End Property

        ''' <summary>Every user of the store, by name; the arguments narrow nothing here.</summary>
        Public Function GetAll(ByVal a As String, ByVal b As Integer, ByVal c As Boolean, ByVal d As Integer, ByVal e As Integer) As Boolean
            ClearErr()
            mItems.Clear()
            For Each r As DataRow In Store.Table("users", "id", "name").Select("", "name")
                Dim u As New User
                u.GetOne(1, Txt(r, "id"))
                mItems.Add(u)
            Next
            Return True
        End Function
    End Class

    Partial Public Class User
        ''' <summary>Whether the user owns the system (column isOwner of the store's users).</summary>
        Public ReadOnly Property isOwner As Boolean
            Get
                Return Flag(FindOne("users", "id", Id), "isOwner")
            End Get
        End Property
    End Class
End Namespace
