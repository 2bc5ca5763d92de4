' Stand-in for the application server's ESCompiler library, its variables: the values a rule or a
' filter reads (GetVar) and their use in a text (Rule.Apply2); written from the project's own calls.
Imports System.Xml

Namespace ESCompiler

    Public Class RulePubFunc
        Inherits ServerObject

        ''' <summary>
        ''' The variables of a book as &lt;vars&gt;&lt;var n v/&gt;…: UserId, TaskName, each name=value of
        ''' bookVars (a comma list), and F&lt;field id&gt; of each field of data (&lt;d&gt;&lt;t&gt;&lt;r&gt;&lt;f i v/&gt;),
        ''' the values of a field in several rows joined by commas.
        ''' </summary>
        Public Function GetVar(ByVal userId As Long, ByVal bookVars As String, ByVal data As MSXML2.IXMLDOMElement, ByRef varXml As String, ByVal a As Object,
                               ByVal taskName As String, ByVal b As Integer, ByVal c As Integer, ByVal d As Integer, ByVal e As Object) As Boolean
            ClearErr()
            Dim doc As New XmlDocument
            Dim root As XmlElement = doc.AppendChild(doc.CreateElement("vars"))
            Dim vars As New Dictionary(Of String, String)
            vars("UserId") = CStr(userId)
            vars("TaskName") = taskName
            For Each pair As String In Split(If(bookVars, ""), ",")
                If pair.Contains("=") Then vars(pair.Split("="c)(0).Trim()) = pair.Substring(pair.IndexOf("="c) + 1)
            Next
            If data IsNot Nothing Then
                For Each f As XmlElement In data.Element.SelectNodes("t/r/f")
                    Dim n As String = "F" & f.GetAttribute("i")
                    vars(n) = If(vars.ContainsKey(n), vars(n) & ",", "") & f.GetAttribute("v")
                Next
            End If
            For Each kv As KeyValuePair(Of String, String) In vars
                Dim v As XmlElement = root.AppendChild(doc.CreateElement("var"))
                v.SetAttribute("n", kv.Key)
                v.SetAttribute("v", kv.Value)
            Next
            varXml = doc.OuterXml
            Return True
        End Function
    End Class

    Partial Public Class Rule

        ''' <summary>
        ''' Puts the variables of varXml (GetVar's) into text: each [name] becomes the value, its
        ''' single quotes doubled for kind 6 (a filter's text). An unknown [name] is an error.
        ''' </summary>
        Public Sub Apply2(ByVal varXml As String, ByRef text As String, ByVal bookVars As String, ByVal a As Object, ByVal kind As Integer)
            ClearErr()
            Dim doc As New XmlDocument
            doc.LoadXml(varXml)
            Dim vars As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each v As XmlElement In doc.DocumentElement.SelectNodes("var")
                vars(v.GetAttribute("n")) = v.GetAttribute("v")
            Next
            Dim failed As String = Nothing
            text = System.Text.RegularExpressions.Regex.Replace(If(text, ""), "\[([^\]]+)\]",
                Function(m)
                    If Not vars.ContainsKey(m.Groups(1).Value) Then failed = m.Groups(1).Value : Return m.Value
                    Return CStr(IIf(kind = 6, vars(m.Groups(1).Value).Replace("'", "''"), vars(m.Groups(1).Value)))
                End Function)
            If failed IsNot Nothing Then Fail(vbObjectError + 60, "No variable " & failed)
        End Sub
    End Class
End Namespace
