' Stand-in for the application server's export of a template to a spreadsheet file (ESMgr.ExportRep),
' written from the project's own calls and working over the store (Store.vb). The callers name the
' file .xls; it is written as SpreadsheetML (the XML spreadsheet that spreadsheet programs open
' as an .xls): a worksheet per sheet of the template's workbook with its texts where they stand
' (workbooks content: bk/sh, cs/cssh/c/val), then a worksheet per table of the template with a row
' per saved row of its cases (tabledata: the case, then a column per field).
Imports System.Data
Imports System.Xml

Namespace ESSvr

    Partial Public Class ESMgr

        Private Const SpreadsheetNs As String = "urn:schemas-microsoft-com:office:spreadsheet"

        ''' <summary>Writes template id and the values of its cases to the file path.</summary>
        Public Function ExportRep(ByVal id As String, ByVal path As String) As Boolean
            ClearErr()
            Dim rt As DataRow = FindOne("templates", "id", id)
            If rt Is Nothing Then Return Fail(-46, "No template " & id)
            Dim doc As New XmlDocument
            doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
            doc.AppendChild(doc.CreateProcessingInstruction("mso-application", "progid=""Excel.Sheet"""))
            Dim book As XmlElement = doc.AppendChild(doc.CreateElement("Workbook", SpreadsheetNs))
            book.SetAttribute("xmlns:ss", SpreadsheetNs)
            Dim wb As DataRow = FindOne("workbooks", "rtId", id)
            If wb IsNot Nothing Then
                Dim content As New XmlDocument
                content.LoadXml(Txt(wb, "content"))
                For Each sh As XmlElement In content.SelectNodes("WebContent/bk/sh")
                    Dim rows As New SortedDictionary(Of Integer, SortedDictionary(Of Integer, String))
                    For Each c As XmlElement In content.SelectNodes("WebContent/cs/cssh[@i='" & sh.GetAttribute("i") & "']/c[val]")
                        Dim r As Integer = CInt(c.GetAttribute("r1"))
                        If Not rows.ContainsKey(r) Then rows(r) = New SortedDictionary(Of Integer, String)
                        rows(r)(CInt(c.GetAttribute("c1"))) = DirectCast(c.SelectSingleNode("val"), XmlElement).GetAttribute("v")
                    Next
                    Dim table As XmlElement = Worksheet(book, sh.GetAttribute("n"))
                    For Each r As Integer In rows.Keys
                        Dim row As XmlElement = AddRow(table, r)
                        For Each c As Integer In rows(r).Keys
                            AddCell(row, c, rows(r)(c), False)
                        Next
                    Next
                Next
            End If
            For Each t As DataRow In Find("tables", "rtId", id).OrderBy(Function(x) Num(x, "seq"))
                Dim flds() As DataRow = Find("fields", "tableId", Txt(t, "id"))
                Dim table As XmlElement = Worksheet(book, Txt(t, "name") & " data")
                Dim head As XmlElement = AddRow(table, 1)
                AddCell(head, 1, "Case", False)
                For i As Integer = 0 To flds.Length - 1
                    AddCell(head, i + 2, Txt(flds(i), "name"), False)
                Next
                Dim n As Integer = 1
                For Each d As DataRow In Find("tabledata", "tableId", Txt(t, "id")).OrderBy(Function(x) Num(x, "rcId"))
                    n += 1
                    Dim row As XmlElement = AddRow(table, n)
                    AddCell(row, 1, Txt(d, "rcId"), True)
                    For i As Integer = 0 To flds.Length - 1
                        AddCell(row, i + 2, Txt(d, "F" & Txt(flds(i), "id")), Txt(flds(i), "baseType") = "1")
                    Next
                Next
            Next
            Try
                doc.Save(path.Replace("\"c, IO.Path.DirectorySeparatorChar))
            Catch ex As Exception
                Return Fail(-60, ex.Message)
            End Try
            Return True
        End Function

        ''' <summary>A new worksheet of that name (31 characters at most) and its table.</summary>
        Private Shared Function Worksheet(ByVal book As XmlElement, ByVal name As String) As XmlElement
            Dim ws As XmlElement = book.AppendChild(book.OwnerDocument.CreateElement("Worksheet", SpreadsheetNs))
            ws.SetAttribute("Name", SpreadsheetNs, Left(name, 31))
            Return ws.AppendChild(book.OwnerDocument.CreateElement("Table", SpreadsheetNs))
        End Function

        Private Shared Function AddRow(ByVal table As XmlElement, ByVal index As Integer) As XmlElement
            Dim row As XmlElement = table.AppendChild(table.OwnerDocument.CreateElement("Row", SpreadsheetNs))
            row.SetAttribute("Index", SpreadsheetNs, CStr(index))
            Return row
        End Function

        ''' <summary>A cell at column index; a number where asked for and the text is one, else a string.</summary>
        Private Shared Sub AddCell(ByVal row As XmlElement, ByVal index As Integer, ByVal text As String, ByVal number As Boolean)
            If text = "" Then Return
            Dim cell As XmlElement = row.AppendChild(row.OwnerDocument.CreateElement("Cell", SpreadsheetNs))
            cell.SetAttribute("Index", SpreadsheetNs, CStr(index))
            Dim data As XmlElement = cell.AppendChild(row.OwnerDocument.CreateElement("Data", SpreadsheetNs))
            Dim isNumber As Boolean = number AndAlso Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Nothing)
            data.SetAttribute("Type", SpreadsheetNs, CStr(IIf(isNumber, "Number", "String")))
            data.InnerText = text
        End Sub
    End Class
End Namespace
