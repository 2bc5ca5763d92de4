' Stand-in for the application server's ESSvr.ACMgr (access control) and its template list
' (Templates, Template), written from the project's own calls and working over the store
' (Store.vb, table templates: id, name, directory, fullDirectory (folders joined by commas), users
' (comma list of the user ids that may use it, empty for everyone)).
Imports System.Data

Namespace ESSvr

    Partial Public Class ACMgr
        Inherits ServerObject

        ''' <summary>The templates userId may use, by name; the other filters of the server are not kept.</summary>
        Public Function GetUserRTs(ByVal userId As Long, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer, ByVal d As Boolean, ByVal e As Integer,
                                   ByVal f As String, ByVal g As Integer, ByVal h As Integer, ByVal i As Object) As Templates
            ClearErr()
            Dim rts As New Templates
            For Each r As DataRow In Store.Table("templates", "users", "name").Select("", "name")
                If Txt(r, "users") = "" OrElse Split(Txt(r, "users"), ",").Contains(CStr(userId)) Then
                    rts.Add(New Template With {.Id = Num(r, "id"), .Name = Txt(r, "name"), .directory = Txt(r, "directory"), .fullDirectory = Txt(r, "fullDirectory")})
                End If
            Next
            Return rts
        End Function
    End Class

    Public Class ACMgrClass
        Inherits ACMgr
    End Class

    Partial Public Class Templates
        Inherits System.Collections.ObjectModel.Collection(Of Template)
    End Class

    Public Class TemplatesClass
        Inherits Templates
    End Class

    Partial Public Class Template
        Inherits ServerObject
        Public Id As Long
        Public Name As String = ""
        Public directory As String = ""
        Public fullDirectory As String = ""

        ''' <summary>Loads the template found by key: 1 id, 5 name.</summary>
        Public Function GetOne(ByVal key As Integer, ByVal value As Object) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("templates", CStr(IIf(key = 5, "name", "id")), value)
            If r Is Nothing Then Return Fail(-50, "Template not found: " & CStr(value))
            Id = Num(r, "id")
            Name = Txt(r, "name")
            directory = Txt(r, "directory")
            fullDirectory = Txt(r, "fullDirectory")
            Return True
        End Function
    End Class
End Namespace
