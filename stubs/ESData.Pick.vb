' Stand-in for the application server's ESData library, what the form page's pickers read: fill
' standards (a field filled from a row of a reference table), reference tables and their fields,
' trees, and the case a link field's value points to; written from the project's own calls and
' working over the store (Store.vb, data/picks.xml).
' - fillstandards: name, fldId (the field it fills from), dtId (the reference table: a view, see
'   ESData.View), map (column:field id, … : which column of the chosen row goes into which field),
'   bookVars, isDistinct.
' - trees: name, dsType (1: its nodes are those of treenodes that pass the row filter sql), sql,
'   filter (1: sql holds [variables], see ESCompiler.Rule.Apply2), inputAllowed, multiSelect,
'   leafOnly, bookVars; treenodes: tree, key, fkey (the parent's key, "" at the top), text.
' - a link field (fields: link 1) names in linkTo the field whose value finds the linked case.
Imports System.Data
Imports System.Xml

Namespace ESData

    Public Class FillStandard
        Inherits ServerObject
        Public bookVars As String = ""
        Public isDistinct As Boolean
        Private mRow As DataRow

        ''' <summary>Loads the fill standard of that name (key 2) for field fldId, or any of that name.</summary>
        Public Function GetOne(ByVal key As Integer, ByVal name As String, ByVal fldId As String) As Boolean
            ClearErr()
            Dim rows() As DataRow = Find("fillstandards", "name", name)
            mRow = If(rows.FirstOrDefault(Function(r) Txt(r, "fldId") = fldId), rows.FirstOrDefault())
            If mRow Is Nothing Then Return Fail(vbObjectError + 61, "No fill standard " & name)
            bookVars = Txt(mRow, "bookVars")
            isDistinct = Flag(mRow, "isDistinct")
            Return True
        End Function

        ''' <summary>The reference table (dtId) of the loaded fill standard, or of the one named.</summary>
        Public Function getRefTable(ByRef dtId As Integer, ByRef a As Integer, ByRef b As Integer, ByRef c As Integer, ByVal name As String, ByRef d As Integer) As Boolean
            If mRow Is Nothing AndAlso Not GetOne(2, name, "") Then Return False
            dtId = CInt(Num(mRow, "dtId"))
            Return True
        End Function

        ''' <summary>The map of the fill standard of field fldId as &lt;flds&gt;&lt;f fm="column" to="field id"/&gt;…; "" when it has none.</summary>
        Friend Shared Function FieldMap(ByVal fldId As Integer) As String
            Dim r As DataRow = FindOne("fillstandards", "fldId", fldId)
            If r Is Nothing Then Return ""
            Dim doc As New XmlDocument
            Dim root As XmlElement = doc.AppendChild(doc.CreateElement("flds"))
            For Each pair As String In Split(Txt(r, "map"), ",")
                Dim f As XmlElement = root.AppendChild(doc.CreateElement("f"))
                f.SetAttribute("fm", pair.Split(":"c)(0).Trim())
                f.SetAttribute("to", pair.Split(":"c)(1).Trim())
            Next
            Return doc.OuterXml
        End Function
    End Class

    ''' <summary>A field of a reference table.</summary>
    Public Class DataField
        Public fldId As Integer
        Public fldName As String = ""
        Public BaseType As Integer
    End Class

    ''' <summary>A reference table: a view (store table views) over a table's saved rows.</summary>
    Public Class DataTable
        Inherits ServerObject
        Public ReadOnly Fields As New List(Of DataField)

        ''' <summary>Loads the table whose id (key 1) is dtId, with its fields.</summary>
        Public Function GetOne(ByVal key As Integer, ByVal dtId As Object) As Boolean
            ClearErr()
            Fields.Clear()
            Dim v As DataRow = FindOne("views", "id", dtId)
            If v Is Nothing Then Return Fail(vbObjectError + 62, "No table " & CStr(dtId))
            For Each f As DataRow In Find("fields", "tableId", Txt(v, "tableId")).OrderBy(Function(x) Num(x, "id"))
                Fields.Add(New DataField With {.fldId = CInt(Num(f, "id")), .fldName = Txt(f, "name"), .BaseType = CInt(Num(f, "baseType"))})
            Next
            Return True
        End Function
    End Class

    Public Class ESTree
        Inherits ServerObject
        Public inputallowed As Boolean
        Public multiSelect As Boolean
        Public leafOnly As Boolean
        Public dsType As Integer
        Public mySql As String = ""
        Public hasFilter As Boolean
        Public bookVars As String = ""
        Private mName As String = ""

        ''' <summary>Loads the tree of that name (the field fldId that shows it is not needed here).</summary>
        Public Function GetOne(ByVal name As String, ByVal fldId As String) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("trees", "name", name)
            If r Is Nothing Then Return Fail(vbObjectError + 63, "No tree " & name)
            mName = Txt(r, "name")
            inputallowed = Flag(r, "inputAllowed")
            multiSelect = Flag(r, "multiSelect")
            leafOnly = Flag(r, "leafOnly")
            dsType = CInt(Num(r, "dsType"))
            mySql = Txt(r, "sql")
            hasFilter = Flag(r, "filter")
            bookVars = Txt(r, "bookVars")
            Return True
        End Function

        ''' <summary>
        ''' The loaded tree's nodes that pass the row filter sql (all when it is empty) as
        ''' &lt;tree&gt;&lt;n key fkey&gt;text&lt;/n&gt;…; "" when there are none.
        ''' </summary>
        Public Function GetTree(ByVal sql As String, ByRef xml As String) As Boolean
            ClearErr()
            Dim t As New System.Data.DataTable
            For Each c As String In New String() {"key", "fkey", "text"}
                t.Columns.Add(c)
            Next
            For Each r As DataRow In Find("treenodes", "tree", mName)
                t.Rows.Add(Txt(r, "key"), Txt(r, "fkey"), Txt(r, "text"))
            Next
            Dim rows() As DataRow
            Try
                rows = t.Select(If(sql, ""))
            Catch ex As Exception
                Return Fail(vbObjectError + 64, "The tree's condition is wrong: " & ex.Message)
            End Try
            xml = ""
            If rows.Length = 0 Then Return True
            Dim doc As New XmlDocument
            Dim root As XmlElement = doc.AppendChild(doc.CreateElement("tree"))
            For Each r As DataRow In rows
                Dim n As XmlElement = root.AppendChild(doc.CreateElement("n"))
                n.SetAttribute("key", CStr(r("key")))
                n.SetAttribute("fkey", CStr(r("fkey")))
                n.InnerText = CStr(r("text"))
            Next
            xml = doc.OuterXml
            Return True
        End Function
    End Class

    Partial Public Class ESTable

        ''' <summary>
        ''' The case that value v of link field fldId points to: the first saved case whose field
        ''' linkTo (of the link field) holds v; repref gets its template, flag 1 (the user's rights
        ''' on it decide whether it may be changed). "" when there is none.
        ''' </summary>
        Public Function getLinkRcId(ByVal fldId As Long, ByVal v As String, ByRef repref As String, ByRef flag As Integer) As String
            ClearErr()
            Dim target As DataRow = FindOne("fields", "id", Txt(FindOne("fields", "id", fldId), "linkTo"))
            If target Is Nothing Then Return ""
            Dim row As DataRow = Find("tabledata", "tableId", Txt(target, "tableId")).FirstOrDefault(Function(r) Txt(r, "F" & Txt(target, "id")) = v)
            If row Is Nothing Then Return ""
            repref = Txt(FindOne("tables", "id", Txt(target, "tableId")), "rtId")
            flag = 1
            Return Txt(row, "rcId")
        End Function
    End Class
End Namespace
