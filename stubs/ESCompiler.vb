' Stand-in for the application server's ESCompiler library (rules over a template), written
' from the project's own calls.
Imports System.Xml

Namespace ESCompiler

    Partial Public Class Rule
        Inherits ServerObject

        ''' <summary>
        ''' Inserts insertRowNum rows (insertAt "r") or columns ("c") after row/column baseRc of
        ''' table pUID in the template sTp: the table's and its fields' spans below that point
        ''' move on by insertRowNum, and the table's end grows by it.
        ''' </summary>
        Public Function ExpandTableForWeb(ByRef sTp As String, ByVal pUID As Integer, ByRef sLkAr As String, ByRef printProp As String,
                                          ByVal insertRowNum As Integer, ByVal insertAt As String, ByVal baseRc As Long,
                                          ByVal dataRowAdded As Boolean, ByVal sRuleData As String) As Boolean
            ClearErr()
            Dim doc As New XmlDocument
            doc.LoadXml(sTp)
            Dim t As XmlElement = doc.SelectSingleNode("//ts/t[@i=" & pUID & "]")
            If t Is Nothing Then Return Fail(-30, "No table " & pUID)
            For Each e As XmlElement In t.SelectNodes("descendant-or-self::*[@" & insertAt & "1]")
                For Each a As String In New String() {insertAt & "1", insertAt & "2"}
                    If e.HasAttribute(a) AndAlso IsNumeric(e.GetAttribute(a)) AndAlso (CLng(e.GetAttribute(a)) > baseRc OrElse (e Is t And a.EndsWith("2"))) Then
                        e.SetAttribute(a, CStr(CLng(e.GetAttribute(a)) + insertRowNum))
                    End If
                Next
            Next
            sTp = doc.OuterXml
            Return True
        End Function
    End Class
End Namespace
