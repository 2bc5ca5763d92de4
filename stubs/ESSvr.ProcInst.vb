' Stand-in for the application server's ESSvr library, the process instance part: the state of the
' process a work item belongs to, written from the project's own calls (ProcStateMain,
' ProcStateTree1) and working over the store's work items (Store.vb, data/workflow.xml).
Imports System.Data

Namespace ESSvr

    ''' <summary>A process instance: the work items of one case.</summary>
    Public Class procInst
        Inherits ServerObject

        ''' <summary>
        ''' The process of work item wiId as XML: a process element (case id and template name) with
        ''' one wi element per work item of the case, in the order of their steps. s is 0 to do, 1 open,
        ''' 2 handled, 3 taken back; a date not set is 1899-12-30.
        ''' </summary>
        Public Function getState(ByVal wiId As String, ByRef xml As String, Optional ByVal a As Integer = 0) As Boolean
            ClearErr()
            Dim wi As DataRow = FindOne("workitems", "id", wiId)
            If wi Is Nothing Then Return Fail(-41, "No work item " & wiId)
            Dim doc As New Xml.XmlDocument
            Dim root As Xml.XmlElement = doc.CreateElement("process")
            doc.AppendChild(root)
            root.SetAttribute("id", Txt(wi, "rcId"))
            Dim states() As String = {"To do", "Open", "Handled", "Taken back"}
            For Each r As DataRow In Find("workitems", "rcId", Txt(wi, "rcId")).OrderBy(Function(x) Num(x, "id"))
                Dim w As New workItem
                w.Load(r)
                Dim s As Integer = CInt(Num(r, "state"))
                If s = 0 AndAlso Txt(r, "openBy") <> "" Then s = 1
                Dim user As String = Txt(FindOne("users", "id", Txt(r, "userId")), "name")
                Dim e As Xml.XmlElement = doc.CreateElement("wi")
                e.SetAttribute("i", CStr(w.Id))
                e.SetAttribute("no", CStr(w.no))
                e.SetAttribute("name", w.taskName)
                e.SetAttribute("touser", user)
                e.SetAttribute("credate", w.sendTime.ToString("s"))
                e.SetAttribute("state", states(s))
                e.SetAttribute("comname", CStr(IIf(s = 2, user, "")))
                e.SetAttribute("comdate", CDate(IIf(IsDBNull(w.completeTime), #12/30/1899#, w.completeTime)).ToString("s"))
                e.SetAttribute("desc", w.description)
                e.SetAttribute("s", CStr(s))
                root.AppendChild(e)
                root.SetAttribute("name", Txt(FindOne("templates", "id", w.rtId), "name"))
            Next
            xml = doc.OuterXml
            Return True
        End Function
    End Class

    Public Class procInstClass
        Inherits procInst
    End Class
End Namespace
