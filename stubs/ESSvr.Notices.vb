' Stand-in for the application server's ESSvr.Notices and Notice (the notices shown at login),
' written from the project's own calls and working over the store (Store.vb, table notices: id,
' title, createTime, level).
Imports System.Data

Namespace ESSvr

    ''' <summary>The notices of one level (1 shown in a list, 2 in a pop-up), newest first.</summary>
    Partial Public Class Notices
        Inherits ServerObject
        Private mItems As New List(Of Notice)

        Public Function GetAll(ByVal level As Integer) As Boolean
            ClearErr()
            mItems = Find("notices", "level", level).Select(Function(r) New Notice With {.Id = Num(r, "id"), .Title = Txt(r, "title"), .CreateTime = CDate(Txt(r, "createTime"))}).OrderByDescending(Function(n) n.CreateTime).ToList()
            Return True
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        ''' <summary>The i-th notice, from 1.</summary>
        Public Function Item(ByVal i As Integer) As Notice
            Return mItems(i - 1)
        End Function
    End Class

    Public Class Notice
        Public Id As Long
        Public Title As String = ""
        Public CreateTime As Date
    End Class
End Namespace
