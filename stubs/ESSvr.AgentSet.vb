' Stand-in for the application server's ESSvr.AgentSet (deputies: who may act for whom), written
' from the project's own calls and working over the store (Store.vb, table agents, one row a
' deputy: clientId, the user acted for; agentId, the deputy; beginTime and dueTime, empty for open;
' style 0 open end, 1 fixed end; sphere 1 all the client's work, 0 only the templates tmpIds).
Imports System.Data

Namespace ESSvr

    Partial Public Class AgentSet
        Inherits ServerObject
        Public Id As Long
        Public ClientID As Long
        Public style As Integer
        Public BeginTime As String = ""
        Public DueTime As String = ""
        Public CreateTime As String = ""
        Public State As Integer
        ''' <summary>&lt;AgentUsers&gt;&lt;AgentUser AgentUserID AgentSphere TmpIDs/&gt;…</summary>
        Public AgentUsers As String = ""

        ''' <summary>Loads the deputies that userId has set; False when there are none.</summary>
        Public Function GetCurrent(ByVal userId As Long) As Boolean
            ClearErr()
            Dim rows() As DataRow = Find("agents", "clientId", userId)
            If rows.Length = 0 Then Return Fail(-40, "No deputies are set.")
            Dim x As New Xml.XmlDocument
            x.AppendChild(x.CreateElement("AgentUsers"))
            For Each r As DataRow In rows
                Dim a As Xml.XmlElement = CType(x.DocumentElement.AppendChild(x.CreateElement("AgentUser")), Xml.XmlElement)
                a.SetAttribute("AgentUserID", Txt(r, "agentId"))
                a.SetAttribute("AgentSphere", CStr(IIf(Txt(r, "sphere") = "", "1", Txt(r, "sphere"))))
                a.SetAttribute("TmpIDs", Txt(r, "tmpIds"))
            Next
            Id = userId
            ClientID = userId
            AgentUsers = x.OuterXml
            BeginTime = Txt(rows(0), "beginTime")
            DueTime = Txt(rows(0), "dueTime")
            style = CInt(IIf(DueTime = "", 0, 1))
            CreateTime = Txt(rows(0), "createTime")
            State = CInt(Num(rows(0), "state"))
            Return True
        End Function

        ''' <summary>The scope (sphere) and templates (comma list of ids) of the deputy agentId of userId.</summary>
        Public Function GetAllTmps(ByVal agentId As Long, ByVal userId As Long, ByRef sphere As Integer, ByRef tmps As String) As Boolean
            ClearErr()
            For Each r As DataRow In Find("agents", "clientId", userId)
                If Txt(r, "agentId") = CStr(agentId) Then
                    sphere = CInt(IIf(Txt(r, "sphere") = "", 1, Num(r, "sphere")))
                    tmps = Txt(r, "tmpIds")
                    Return True
                End If
            Next
            Return Fail(-41, "Not a deputy: " & agentId)
        End Function

        ''' <summary>Replaces ClientID's deputies by those of AgentUsers, from BeginTime to DueTime (open for style 0).</summary>
        Public Function Save() As Boolean
            ClearErr()
            Dim x As New Xml.XmlDocument
            Try
                x.LoadXml(AgentUsers)
                If Not IsDate(BeginTime) OrElse (style = 1 AndAlso Not IsDate(DueTime)) Then Return Fail(-42, "A date is not valid.")
            Catch ex As Xml.XmlException
                Return Fail(-43, "The deputies are not an AgentUsers list.")
            End Try
            SyncLock Store.Lock
                Revoke()
                For Each a As Xml.XmlElement In x.DocumentElement.SelectNodes("AgentUser")
                    Store.Add("agents", "clientId", ClientID, "agentId", a.GetAttribute("AgentUserID"), "sphere", a.GetAttribute("AgentSphere"),
                              "tmpIds", a.GetAttribute("TmpIDs"), "beginTime", BeginTime, "dueTime", IIf(style = 0, "", DueTime),
                              "createTime", CreateTime, "state", State)
                Next
            End SyncLock
            Return True
        End Function

        ''' <summary>Removes every deputy of ClientID.</summary>
        Public Function Revoke() As Boolean
            ClearErr()
            SyncLock Store.Lock
                For Each r As DataRow In Find("agents", "clientId", ClientID)
                    r.Delete()
                Next
                Store.Table("agents").AcceptChanges()
            End SyncLock
            Return True
        End Function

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
