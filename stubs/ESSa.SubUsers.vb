' Stand-in for the application server's ESSa library, a user's subordinates (the log section's
' list), written from the project's own call and working over the store (Store.vb, table
' subordinates: userId, subId; data/logs.xml).
Imports System.Data

Namespace ESSa

    Partial Public Class User

        ''' <summary>The user's subordinates, by name.</summary>
        Public Function getSubUsers() As Users
            ClearErr()
            Dim subs As New Users
            For Each r As DataRow In Find("subordinates", "userId", Id).OrderBy(Function(s) Txt(FindOne("users", "id", Txt(s, "subId")), "name"))
                Dim u As New User
                u.GetOne(1, Txt(r, "subId"))
                subs.mItems.Add(u)
            Next
            Return subs
        End Function
    End Class
End Namespace
