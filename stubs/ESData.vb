' Stand-in for the application server's ESData library (tables of saved data, ids handed out),
' written from the project's own calls and working over the store (Store.vb).
Imports System.Data

Namespace ESData

    ''' <summary>Numbers handed out to new cases; clearId gives back the ones a case held.</summary>
    Partial Public Class AutoId
        Inherits ServerObject

        Public Function clearId(ByVal idName As String, ByVal rcIds As String) As Boolean
            ClearErr()
            SyncLock Store.Lock
                For Each id As String In Split(rcIds, ",")
                    For Each r As DataRow In Find("autoids", "rcId", id.Trim())
                        If idName = "" OrElse Txt(r, "name") = idName Then r.Delete()
                    Next
                Next
                Store.Table("autoids").AcceptChanges()
            End SyncLock
            Return True
        End Function
    End Class

    Public Class AutoIdClass
        Inherits AutoId
    End Class

    ''' <summary>A table of a template's saved data.</summary>
    Partial Public Class ESTable
        Inherits ServerObject

        ''' <summary>Adds the condition "field fldId = value" to a filter (a &lt;conds&gt; XML, or "").</summary>
        Public Function getGrpFilter(ByVal fldId As Integer, ByVal value As String, ByVal filter As String) As String
            Dim x As New Xml.XmlDocument
            x.LoadXml(CStr(IIf(filter Is Nothing OrElse filter.Trim() = "", "<conds/>", filter)))
            Dim c As Xml.XmlElement = CType(x.DocumentElement.AppendChild(x.CreateElement("cond")), Xml.XmlElement)
            c.SetAttribute("id", CStr(fldId))
            c.SetAttribute("op", "=")
            c.SetAttribute("v1", value)
            Return x.OuterXml
        End Function
    End Class

    Public Class ESTableClass
        Inherits ESTable
    End Class
End Namespace
