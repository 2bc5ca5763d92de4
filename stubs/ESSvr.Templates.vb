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

        ''' <summary>
        ''' The rights of userId on template rtId, each 1 or 0: read (may fill new cases), upd and
        ''' del (may change and delete its cases). An administrator has all; another user has those
        ''' of the store's acl row (rtId, userId, read, upd, del), else read when the template is his.
        ''' </summary>
        Public Function GetUserAclAdv(ByVal rtId As String, ByVal userId As Long, ByRef read As Integer, ByRef upd As Integer, ByRef del As Integer) As Boolean
            ClearErr()
            Dim t As DataRow = FindOne("templates", "id", rtId)
            If t Is Nothing Then Return Fail(-46, "No template " & rtId)
            read = 0 : upd = 0 : del = 0
            If Flag(FindOne("users", "id", userId), "isAdministrator") Then
                read = 1 : upd = 1 : del = 1
                Return True
            End If
            Dim acl As DataRow = Find("acl", "rtId", rtId).FirstOrDefault(Function(r) Num(r, "userId") = userId)
            If acl IsNot Nothing Then
                read = CInt(Num(acl, "read")) : upd = CInt(Num(acl, "upd")) : del = CInt(Num(acl, "del"))
            ElseIf Txt(t, "users") = "" OrElse Split(Txt(t, "users"), ",").Contains(CStr(userId)) Then
                read = 1
            End If
            Return True
        End Function

        ''' <summary>Whether userId may export the cases of template rtId: the administrator, or by the acl row's export.</summary>
        Public Function canExportRep(ByVal userId As Long, ByVal rtId As String) As Boolean
            ClearErr()
            If Flag(FindOne("users", "id", userId), "isAdministrator") Then Return True
            Return Flag(Find("acl", "rtId", rtId).FirstOrDefault(Function(r) Num(r, "userId") = userId), "export")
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
        ''' <summary>1: any user with the right may change a case; 0: only its last filler.</summary>
        Public multiUpd As Integer
        ''' <summary>1: a case open for another user may not be opened for editing.</summary>
        Public fillMode As Integer

        ''' <summary>Loads the template found by key: 1 id, 5 name.</summary>
        Public Function GetOne(ByVal key As Integer, ByVal value As Object) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("templates", CStr(IIf(key = 5, "name", "id")), value)
            If r Is Nothing Then Return Fail(-46, "No template " & CStr(value))
            Id = Num(r, "id")
            Name = Txt(r, "name")
            directory = Txt(r, "directory")
            fullDirectory = Txt(r, "fullDirectory")
            multiUpd = CInt(Num(r, "multiUpd"))
            fillMode = CInt(Num(r, "fillMode"))
            Return True
        End Function
    End Class
End Namespace
