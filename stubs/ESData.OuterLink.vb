' Stand-in for the application server's ESData.OuterLink (the links an administrator defines for
' the users of some jobs), written from the project's own calls and working over the store
' (Store.vb, table outerlinks: id, name, path, linkDesc, linkClass (a template folder), ifShow,
' ifOpen, parameters ("name|value" joined by "||"), jobIds, creUserId, creUserName).
Imports System.Data

Namespace ESData

    Partial Public Class OuterLink
        Inherits ServerObject
        Public Name As String = ""
        Public path As String = ""
        Public LinkDesc As String = ""
        Public linkClass As String = ""
        Public ifShow As Short
        Public ifOpen As Short
        Public Parameters As String = ""
        Public JobIds As String = ""
        Public creUserId As Long
        Public creUserName As String = ""

        Private Shared Function Jobs(ByVal ids As String) As IEnumerable(Of DataRow)
            Return Split(ids, ",").Select(Function(j) FindOne("jobs", "id", j.Trim())).Where(Function(r) r IsNot Nothing)
        End Function

        ''' <summary>The folder of the link from the top, folders joined by commas.</summary>
        Public ReadOnly Property fullclass As String
            Get
                If linkClass = "" Then Return ""
                Dim x As New Xml.XmlDocument
                x.LoadXml(New ESSa.Directory().GetAll(""))
                For Each d As Xml.XmlElement In x.DocumentElement.ChildNodes
                    Dim full As String = d.GetAttribute("full")
                    If full = linkClass OrElse full.EndsWith("," & linkClass) Then Return full
                Next
                Return linkClass
            End Get
        End Property

        ''' <summary>The departments of the link's jobs.</summary>
        Public ReadOnly Property DeptIds As String
            Get
                Return String.Join(",", Jobs(JobIds).Select(Function(r) Txt(r, "deptId")).Distinct())
            End Get
        End Property

        Public ReadOnly Property JobNames As String
            Get
                Return String.Join(",", Jobs(JobIds).Select(Function(r) Txt(r, "name")))
            End Get
        End Property

        ''' <summary>Loads the link whose id (key 1) is value.</summary>
        Public Function GetOne(ByVal key As Integer, ByVal value As Object) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("outerlinks", "id", value)
            If r Is Nothing Then Return Fail(-60, "No link " & CStr(value))
            Name = Txt(r, "name")
            path = Txt(r, "path")
            LinkDesc = Txt(r, "linkDesc")
            linkClass = Txt(r, "linkClass")
            ifShow = CShort(Num(r, "ifShow"))
            ifOpen = CShort(Num(r, "ifOpen"))
            Parameters = Txt(r, "parameters")
            JobIds = Txt(r, "jobIds")
            creUserId = Num(r, "creUserId")
            creUserName = Txt(r, "creUserName")
            Return True
        End Function

        ''' <summary>Every link as &lt;links&gt;&lt;link id name path desc class ifShow ifOpen Parameters/&gt;…, "" when there is none.</summary>
        Public Function GetAll() As String
            ClearErr()
            Dim rows() As DataRow = Store.Table("outerlinks", "id").Select().OrderBy(Function(r) Num(r, "id")).ToArray()
            If rows.Length = 0 Then Return ""
            Dim x As New Xml.XmlDocument
            x.AppendChild(x.CreateElement("links"))
            For Each r As DataRow In rows
                Dim e As Xml.XmlElement = CType(x.DocumentElement.AppendChild(x.CreateElement("link")), Xml.XmlElement)
                e.SetAttribute("id", Txt(r, "id"))
                e.SetAttribute("name", Txt(r, "name"))
                e.SetAttribute("path", Txt(r, "path"))
                e.SetAttribute("desc", Txt(r, "linkDesc"))
                e.SetAttribute("class", Txt(r, "linkClass"))
                e.SetAttribute("ifShow", Txt(r, "ifShow"))
                e.SetAttribute("ifOpen", Txt(r, "ifOpen"))
                e.SetAttribute("Parameters", Txt(r, "parameters"))
            Next
            Return x.OuterXml
        End Function

        ''' <summary>Stores the link under id, or as a new link when id is "".</summary>
        Public Function Save(ByVal id As String) As Boolean
            ClearErr()
            SyncLock Store.Lock
                Dim r As DataRow
                If id Is Nothing OrElse id.Trim() = "" Then
                    r = Store.Add("outerlinks")
                Else
                    r = FindOne("outerlinks", "id", id.Trim())
                    If r Is Nothing Then Return Fail(-60, "No link " & id)
                End If
                Store.Table("outerlinks", "name", "path", "linkDesc", "linkClass", "ifShow", "ifOpen", "parameters", "jobIds", "creUserId", "creUserName")
                r("name") = Name
                r("path") = path
                r("linkDesc") = LinkDesc
                r("linkClass") = linkClass
                r("ifShow") = CStr(ifShow)
                r("ifOpen") = CStr(ifOpen)
                r("parameters") = Parameters
                r("jobIds") = JobIds
                r("creUserId") = CStr(creUserId)
                r("creUserName") = creUserName
            End SyncLock
            Return True
        End Function

        ''' <summary>Deletes the links of a comma list of ids.</summary>
        Public Function Delete(ByVal ids As String) As Boolean
            ClearErr()
            SyncLock Store.Lock
                For Each id As String In Split(ids, ",")
                    For Each r As DataRow In Find("outerlinks", "id", id.Trim())
                        r.Delete()
                    Next
                Next
                Store.Table("outerlinks").AcceptChanges()
            End SyncLock
            Return True
        End Function
    End Class

    Public Class OuterLinkClass
        Inherits OuterLink
    End Class
End Namespace
