' Stand-in for the application server's ESSvr.AgentSet (deputies: who may act for whom), written
' from the project's own calls and working over the store (Store.vb, table agents: clientId, the
' user acted for; agentId, the deputy; beginTime and dueTime, empty for open).
Imports System.Data

Namespace ESSvr

    Partial Public Class AgentSet
        Inherits ServerObject

        ''' <summary>The users that userId may act for today, as "id,name|id,name".</summary>
        Public Function GetClients(ByVal userId As Long, ByRef clients As String) As Boolean
            ClearErr()
            Dim l As New List(Of String)
            For Each r As DataRow In Find("agents", "agentId", userId)
                If (Txt(r, "beginTime") = "" OrElse CDate(Txt(r, "beginTime")) <= Now) AndAlso (Txt(r, "dueTime") = "" OrElse CDate(Txt(r, "dueTime")) >= Today) Then
                    l.Add(Txt(r, "clientId") & "," & Txt(FindOne("users", "id", Txt(r, "clientId")), "name"))
                End If
            Next
            clients = String.Join("|", l)
            Return True
        End Function
    End Class
End Namespace
