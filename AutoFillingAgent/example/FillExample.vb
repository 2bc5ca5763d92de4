' The README's example of AutoFillingAgent: Fill opens, fills, calculates, applies the rules to
' and saves a new case of a template for alice (user 2); the example then reads the saved case
' back through the application server's stand-in (stubs/) and prints its values.
' Usage: mono FillExample.exe [template id, 5 (Purchase request) when not given]
Imports System.Xml

Module FillExample
    Function Main(ByVal args() As String) As Integer
        Dim rtId As String = If(args.Length > 0, args(0), "5")
        ' Purchase request, table Request: Amount (field 2) and Tax rate (field 7); Total (field 8)
        ' is the formula Amount * (100 + Tax rate) / 100.
        Dim initData As String = "<rc><t i=""1""><r n=""1""><f i=""2"" v=""1500"" bt=""1""/><f i=""7"" v=""10"" bt=""1""/></r></t></rc>"
        Dim ok As Boolean = New AutoFillingAgent.ComClass_AutoFillingAgent().Fill(rtId, "2", "(local)", "ES", initData)
        Console.WriteLine("Fill: " & ok)
        If Not ok Then Return 1

        Dim cases As New XmlDocument
        cases.LoadXml(New ESSvr.ESMgr().GetCases(2, rtId, "", "fillTime", 1))
        Dim rcId As String = CType(cases.DocumentElement.FirstChild, XmlElement).GetAttribute("id")
        Dim book As New Book.ESBook
        book.init(2, , "(local)", "ES")
        book.OpenCase(rcId, "", True, "", Nothing)
        Dim rc As New XmlDocument
        rc.LoadXml(book.rcSpec)
        Console.WriteLine("Case " & rcId)
        For Each f As XmlElement In rc.SelectNodes("rc/d/t/r/f")
            Console.WriteLine("  field " & f.GetAttribute("i") & " = " & f.GetAttribute("v"))
        Next
        Return 0
    End Function
End Module
