' Stand-in for the application server's ESSvr library, the saved cases of a template: the report
' list (ESMgr.GetCases), deleting and locking a case, and one case's settings (RepCase.GetOne);
' written from the project's own calls and working over the store (Store.vb, table cases: id,
' rtId, description, filler (user id), fillTime, timeDesc, piId (the process, empty for a case
' filled outside the workflow), lockstate (0 open, 1 locked), openBy).
Imports System.Data

Namespace ESSvr

    Partial Public Class ESMgr

        ''' <summary>The case named by the op element's ci.</summary>
        Private Function OpCase(ByVal op As String) As DataRow
            Dim x As New Xml.XmlDocument
            x.LoadXml(op)
            Dim r As DataRow = FindOne("cases", "id", x.DocumentElement.GetAttribute("ci"))
            If r Is Nothing Then Fail(-20, "No case " & x.DocumentElement.GetAttribute("ci"))
            Return r
        End Function

        ''' <summary>
        ''' The cases of template rtId that pass cond (&lt;Cond&gt; with repName, filler and fillDept
        ''' ids (-1 or no id: all), fillTime start/end, keywords), sorted by fld (dir 1 descending), as
        ''' &lt;cases&gt;&lt;case id timeDesc filler fillDept fillTime lockState&gt;description&lt;/case&gt;…
        ''' </summary>
        Public Function GetCases(ByVal userId As Long, ByVal rtId As String, ByVal cond As String, ByVal fld As String, ByVal dir As Integer) As String
            ClearErr()
            Dim c As Xml.XmlElement = Nothing
            If cond IsNot Nothing AndAlso cond.Trim() <> "" Then
                Dim x As New Xml.XmlDocument
                x.LoadXml(cond)
                c = x.DocumentElement
            End If
            Dim t As New DataTable
            For Each col As String In New String() {"id", "timeDesc", "filler", "fillDept", "fillTime", "lockState", "description", "rtName"}
                t.Columns.Add(col, CType(IIf(col = "fillTime", GetType(Date), GetType(String)), Type))
            Next
            Dim rtName As String = Txt(FindOne("templates", "id", rtId), "name")
            For Each r As DataRow In Find("cases", "rtId", rtId)
                Dim u As DataRow = FindOne("users", "id", Txt(r, "filler"))
                t.Rows.Add(Txt(r, "id"), Txt(r, "timeDesc"), Txt(u, "name"), Txt(FindOne("departments", "id", Txt(u, "deptId")), "name"),
                    workItems.DateOrNull(Txt(r, "fillTime")), IIf(Num(r, "lockstate") = 0, "Unlocked", "Locked"), Txt(r, "description"), rtName)
                If c IsNot Nothing AndAlso Not Passes(c, r, u, t.Rows(t.Rows.Count - 1)) Then t.Rows.RemoveAt(t.Rows.Count - 1)
            Next
            t = New workItems().Sorted(t, fld, dir)
            If t Is Nothing Then Return Fail(-40, "No column " & fld).ToString()
            Dim doc As New Xml.XmlDocument
            doc.AppendChild(doc.CreateElement("cases"))
            For Each row As DataRow In t.Rows
                Dim e As Xml.XmlElement = doc.CreateElement("case")
                For Each col As String In New String() {"id", "timeDesc", "filler", "fillDept", "lockState"}
                    e.SetAttribute(col, CStr(row(col)))
                Next
                e.SetAttribute("fillTime", CStr(IIf(IsDBNull(row("fillTime")), "", Format(row("fillTime"), "yyyy-MM-dd HH:mm:ss"))))
                e.InnerText = CStr(row("description"))
                doc.DocumentElement.AppendChild(e)
            Next
            Return doc.OuterXml
        End Function

        ''' <summary>Whether a case (r, its filler u, its list row) passes the report conditions c.</summary>
        Private Shared Function Passes(ByVal c As Xml.XmlElement, ByVal r As DataRow, ByVal u As DataRow, ByVal row As DataRow) As Boolean
            For Each n As Xml.XmlElement In c.ChildNodes
                Dim v As String = n.InnerText.Trim()
                Select Case n.Name
                    Case "repName"
                        If v <> "" AndAlso CStr(row("rtName")).IndexOf(v, StringComparison.OrdinalIgnoreCase) < 0 Then Return False
                    Case "keywords"
                        If v <> "" AndAlso CStr(row("description")).IndexOf(v, StringComparison.OrdinalIgnoreCase) < 0 Then Return False
                    Case "filler"
                        If IsNumeric(v) AndAlso CLng(v) <> -1 AndAlso Txt(r, "filler") <> v Then Return False
                    Case "fillDept"
                        If IsNumeric(v) AndAlso Txt(u, "deptId") <> v Then Return False
                    Case "fillTime"
                        Dim d As Object = row("fillTime")
                        Dim s As String = n.GetAttribute("start"), e As String = n.GetAttribute("end")
                        If IsDate(s) AndAlso (IsDBNull(d) OrElse CDate(d) < CDate(s)) Then Return False
                        If IsDate(e) AndAlso (IsDBNull(d) OrElse CDate(d) >= CDate(e).Date.AddDays(1)) Then Return False
                End Select
            Next
            Return True
        End Function

        ''' <summary>Deletes the case named by op's ci with its saved rows and work items.</summary>
        Public Function deleteCase(ByVal op As String, ByVal a As String, ByVal b As String, ByVal c As Integer, ByVal d As Object, ByVal e As String, ByVal f As String, ByVal g As String) As Boolean
            ClearErr()
            SyncLock Store.Lock
                Dim r As DataRow = OpCase(op)
                If r Is Nothing Then Return False
                Dim id As String = Txt(r, "id")
                For Each name As String In New String() {"tabledata", "workitems"}
                    For Each row As DataRow In Find(name, "rcId", id)
                        row.Delete()
                    Next
                    Store.Table(name).AcceptChanges()
                Next
                r.Delete()
                Store.Table("cases").AcceptChanges()
            End SyncLock
            Return True
        End Function

        ''' <summary>Locks (1) or unlocks (0) case rcId; -1 turns its lock over.</summary>
        Public Function openLock(ByVal rcId As String, ByVal state As Integer) As Boolean
            ClearErr()
            SyncLock Store.Lock
                Dim r As DataRow = FindOne("cases", "id", rcId)
                If r Is Nothing Then Return Fail(-20, "No case " & rcId)
                Store.Table("cases", "lockstate")
                r("lockstate") = CStr(IIf(state = -1, IIf(Num(r, "lockstate") = 0, 1, 0), state))
            End SyncLock
            Return True
        End Function
    End Class

    Partial Public Class RepCase
        Public RepName As String = ""
        Public description As String = ""
        Public piId As String = ""
        ''' <summary>The name of the user who filled the case last.</summary>
        Public lstFiller As String = ""
        Public lockstate As Integer
        Public rtId As String = ""

        ''' <summary>Loads the case whose id (key 1) is value.</summary>
        Public Function GetOne(ByVal key As Integer, ByVal value As Object) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("cases", "id", value)
            If r Is Nothing Then Return Fail(-20, "No case " & CStr(value))
            mRow = r
            rtId = Txt(r, "rtId")
            RepName = Txt(FindOne("templates", "id", rtId), "name")
            description = Txt(r, "description")
            piId = Txt(r, "piId")
            lstFiller = Txt(FindOne("users", "id", Txt(r, "filler")), "name")
            lockstate = CInt(Num(r, "lockstate"))
            Return True
        End Function
    End Class
End Namespace
