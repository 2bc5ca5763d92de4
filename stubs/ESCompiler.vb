' Stand-in for the application server's ESCompiler library (rules over a template), written
' from the project's own calls.
Imports System.Xml

Namespace ESCompiler

    Partial Public Class Rule
        Inherits ServerObject
        Public Id As String = ""
        Public Name As String = ""
        ''' <summary>The rule's input variables, a comma list of name[bt.</summary>
        Public InputVars As String = ""

        ''' <summary>
        ''' Inserts insertRowNum rows (insertAt "r") or columns ("c") after row/column baseRc of
        ''' table pUID in the template sTp (baseRc 0: after the table's last one): the table's and
        ''' its fields' spans below that point move on by insertRowNum, and the table's end, and the
        ''' end of each span that reaches that point, grow by it.
        ''' </summary>
        Public Function ExpandTableForWeb(ByRef sTp As String, ByVal pUID As Integer, ByRef sLkAr As String, ByRef printProp As String,
                                          ByVal insertRowNum As Integer, ByVal insertAt As String, ByVal baseRc As Long,
                                          ByVal dataRowAdded As Boolean, ByVal sRuleData As String) As Boolean
            ClearErr()
            Dim doc As New XmlDocument
            doc.LoadXml(sTp)
            Dim t As XmlElement = doc.SelectSingleNode("//ts/t[@i=" & pUID & "]")
            If t Is Nothing Then Return Fail(-30, "No table " & pUID)
            If baseRc = 0 Then baseRc = CLng(t.GetAttribute(insertAt & "2"))
            For Each e As XmlElement In t.SelectNodes("descendant-or-self::*[@" & insertAt & "1]")
                For Each a As String In New String() {insertAt & "1", insertAt & "2"}
                    If e.HasAttribute(a) AndAlso IsNumeric(e.GetAttribute(a)) AndAlso (CLng(e.GetAttribute(a)) > baseRc OrElse (a.EndsWith("2") AndAlso (e Is t OrElse CLng(e.GetAttribute(a)) = baseRc))) Then
                        e.SetAttribute(a, CStr(CLng(e.GetAttribute(a)) + insertRowNum))
                    End If
                Next
            Next
            sTp = doc.OuterXml
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The rules of a template (store table rules: id, rtId, name, kinds (comma list of the kinds
    ''' of GetAll the rule is listed for), inputVars), counted from 1.
    ''' </summary>
    Public Class Rules
        Inherits ServerObject
        Private ReadOnly mItems As New List(Of Rule)

        ''' <summary>The rules of template rtId of that kind; kind "" gives all of them.</summary>
        Public Function GetAll(ByVal rtId As String, ByVal kind As String, ByVal wiId As String) As Boolean
            ClearErr()
            mItems.Clear()
            For Each r As System.Data.DataRow In Find("rules", "rtId", rtId)
                If kind = "" OrElse Split(Txt(r, "kinds"), ",").Contains(kind) Then
                    mItems.Add(New Rule With {.Id = Txt(r, "id"), .Name = Txt(r, "name"), .InputVars = Txt(r, "inputVars")})
                End If
            Next
            Return True
        End Function

        Public Function Count() As Integer
            Return mItems.Count
        End Function

        Public Function Item(ByVal index As Integer) As Rule
            Return mItems(index - 1)
        End Function
    End Class
End Namespace
