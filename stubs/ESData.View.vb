' Stand-in for the application server's ESData.View, a stored view: its name and fields, and its
' rows filtered by the <conds> XML of viewCond, sorted and paged; written from the project's own
' calls and working over the store (Store.vb, table views: id, name, tableId, the table of a
' template whose saved rows the view shows).
Imports System.Data

Namespace ESData

    Public Class View
        Inherits ServerObject
        Public Name As String = ""
        ''' <summary>The view's fields: &lt;fields&gt;&lt;field name type/&gt;…, type being the field's base type.</summary>
        Public Fields As String = ""

        ''' <summary>Loads the view whose id (key 1) is value.</summary>
        Public Function GetOne(ByVal key As Integer, ByVal value As Object) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("views", "id", value)
            If r Is Nothing Then Return Fail(-49, "No view " & CStr(value))
            Name = Txt(r, "name")
            Dim x As New Xml.XmlDocument
            x.AppendChild(x.CreateElement("fields"))
            For Each f As DataRow In Find("fields", "tableId", Txt(r, "tableId")).OrderBy(Function(t) Num(t, "id"))
                Dim e As Xml.XmlElement = CType(x.DocumentElement.AppendChild(x.CreateElement("field")), Xml.XmlElement)
                e.SetAttribute("name", Txt(f, "name"))
                e.SetAttribute("type", CStr(Num(f, "baseType")))
            Next
            Fields = x.OuterXml
            Return True
        End Function

        ''' <summary>
        ''' One page (from 1) of the view's rows that pass where (a &lt;conds&gt; XML or ""), sorted by
        ''' fld (dir 1 descending), without repeated rows when distinct; count gets the number of all.
        ''' For a pick list, fldId names the field filled from the view: flds gets its fill standard's
        ''' map (ESData.FillStandard) and hidden "" (no column hidden). A failure gives a closed recordset.
        ''' </summary>
        Public Function getData(ByVal viewId As Integer, ByVal pageSize As Integer, ByVal page As Integer, ByRef count As Long, ByVal fld As String, ByVal dir As Integer,
                                Optional ByVal a As Object = Nothing, Optional ByVal b As Object = Nothing, Optional ByVal user As Object = Nothing, Optional ByVal where As String = "",
                                Optional ByRef hidden As String = "", Optional ByVal fldId As Integer = 0, Optional ByRef flds As Object = Nothing, Optional ByVal f As String = "",
                                Optional ByVal g As String = "", Optional ByVal h As Integer = 0, Optional ByVal i As String = "", Optional ByVal distinct As Boolean = False) As ADODB.Recordset
            ClearErr()
            Dim r As DataRow = FindOne("views", "id", viewId)
            If r Is Nothing Then
                Fail(-49, "No view " & viewId)
                Return New ADODB.Recordset
            End If
            Dim tab As New ESTable With {.Id = CInt(Num(r, "tableId"))}
            Dim rows() As DataRow = tab.Filtered(where)
            If rows Is Nothing Then
                Fail(tab.errNumber, tab.errDescription)
                Return New ADODB.Recordset
            End If
            If fldId > 0 Then
                flds = FillStandard.FieldMap(fldId)
                hidden = ""
            End If
            Dim wis As New ESSvr.workItems
            Dim t As System.Data.DataTable = tab.FieldTable(rows)
            If distinct Then t = t.DefaultView.ToTable(True)
            t = wis.Sorted(t, fld, dir)
            If t Is Nothing Then
                Fail(wis.errNumber, wis.errDescription)
                Return New ADODB.Recordset
            End If
            Return New ADODB.Recordset(ESSvr.workItems.Paged(t, pageSize, page, count))
        End Function
    End Class
End Namespace
