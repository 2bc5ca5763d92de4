' Stand-in for the application server's ESData library, the saved data of a template's tables:
' the rows of a table for a user's work (getData_1) and of one case (getDataRC); written from the
' project's own calls and working over the store (Store.vb, data/workflow.xml: a table's fields
' are the columns F<field id> of the rows "tabledata").
Imports System.Data

Namespace ESData

    ''' <summary>The tables of a template, counted from 1.</summary>
    Public Class ESTables
        Private ReadOnly mItems As New List(Of ESTable)

        Friend Sub Add(ByVal t As ESTable)
            mItems.Add(t)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ESTable
            Get
                Return mItems(index - 1)
            End Get
        End Property
    End Class

    Partial Public Class ESTable
        Public Id As Integer
        Public Name As String = ""
        Public [alias] As String = ""

        ''' <summary>The table's rows (as the store keeps them) of case rcId, or of every case when rcId is "".</summary>
        Private Function Data(ByVal rcId As String) As DataRow()
            Return Find("tabledata", "tableId", Id).Where(Function(r) rcId = "" OrElse Txt(r, "rcId") = rcId).ToArray()
        End Function

        ''' <summary>
        ''' A table with a column per field (named as the field, a number for base type 1) of the
        ''' given rows; extra columns follow.
        ''' </summary>
        Friend Function FieldTable(ByVal rows As IEnumerable(Of DataRow), ByVal ParamArray extra() As String) As System.Data.DataTable
            Dim t As New System.Data.DataTable
            Dim flds() As DataRow = Find("fields", "tableId", Id)
            For Each f As DataRow In flds
                t.Columns.Add(Txt(f, "name"), CType(IIf(Num(f, "baseType") = ESDataType.esTypeInteger, GetType(Double), GetType(String)), Type))
            Next
            For Each c As String In extra
                t.Columns.Add(c)
            Next
            For Each r As DataRow In rows
                Dim row As DataRow = t.NewRow()
                For i As Integer = 0 To flds.Length - 1
                    Dim v As String = Txt(r, "F" & Txt(flds(i), "id"))
                    row(i) = IIf(v = "" OrElse Not IsNumeric(v) And t.Columns(i).DataType Is GetType(Double), DBNull.Value, v)
                Next
                t.Rows.Add(row)
            Next
            Return t
        End Function

        ''' <summary>
        ''' One page of the table's rows that pass filter (a &lt;conds&gt; XML, see Filtered). With
        ''' kind 0, the columns of the case follow (its id, filler's id, lock, and when any of the
        ''' cases has work items, its last work item and who handled it, 0 while it is not); with kind 1 or 2, only of cases with a work
        ''' item of task tid of the user to do (1) or handled (2), and then the work item's columns
        ''' follow. hiddenCols names those columns ("n|1|2|…": n is the count of the columns before
        ''' them) for the page to hide. A failure gives a closed recordset.
        ''' </summary>
        Public Function getData_1(ByVal tableId As Integer, ByVal filter As String, ByVal a As String, ByVal userId As Long, ByVal b As Integer,
                                  ByVal fld As String, ByVal dir As Integer, ByVal pageSize As Integer, ByVal page As Integer, ByRef recordNum As Long,
                                  ByVal kind As Integer, ByVal tid As Integer, ByVal c As Object, ByVal d As Object, ByRef hiddenCols As String,
                                  ByVal fromDate As Date, ByVal toDate As Date, ByVal e As String, ByVal f As Boolean, ByVal g As Integer) As ADODB.Recordset
            ClearErr()
            Dim rows() As DataRow = Filtered(filter)
            If rows Is Nothing Then Return New ADODB.Recordset
            Dim t As System.Data.DataTable
            If kind = 0 Then
                t = FieldTable(rows, "_rcId", "_lstFiller", "_lockstate", "_wiId", "_comby")
                hiddenCols = (t.Columns.Count - 5) & "|1|2|3|4|5"
                For i As Integer = 0 To rows.Length - 1
                    Dim rcId As String = Txt(rows(i), "rcId")
                    Dim cs As DataRow = FindOne("cases", "id", rcId)
                    Dim wi As DataRow = Find("workitems", "rcId", rcId).OrderBy(Function(w) Num(w, "id")).LastOrDefault()
                    t.Rows(i)("_rcId") = rcId
                    t.Rows(i)("_lstFiller") = Txt(cs, "filler")
                    t.Rows(i)("_lockstate") = Num(cs, "lockstate")
                    t.Rows(i)("_wiId") = Txt(wi, "id")
                    t.Rows(i)("_comby") = IIf(Txt(wi, "state") = "2", Num(wi, "userId"), 0)
                Next
                If Not rows.Any(Function(r) Find("workitems", "rcId", Txt(r, "rcId")).Length > 0) Then
                    t.Columns.Remove("_wiId")
                    t.Columns.Remove("_comby")
                    hiddenCols = (t.Columns.Count - 3) & "|1|2|3"
                End If
            Else
                t = FieldTable(New DataRow() {}, "_wiId", "_rcId", "rtUid", "_state1", "_wino")
                hiddenCols = (t.Columns.Count - 5) & "|1|2|3|4|5"
                For Each w As DataRow In ESSvr.workItems.Rows(userId, CInt(IIf(kind = 2, 2, 0)), CStr(tid))
                    For Each r As DataRow In rows.Where(Function(x) Txt(x, "rcId") = Txt(w, "rcId"))
                        Dim row As DataRow = t.Rows.Add(FieldTable(New DataRow() {r}).Rows(0).ItemArray)
                        row("_wiId") = Txt(w, "id")
                        row("_rcId") = Txt(w, "rcId")
                        row("rtUid") = Txt(FindOne("tasks", "id", tid), "rtId")
                        row("_state1") = Num(w, "state1")
                        row("_wino") = Num(FindOne("tasks", "id", tid), "no")
                    Next
                Next
            End If
            Dim wis As New ESSvr.workItems
            t = wis.Sorted(t, fld, dir)
            If t Is Nothing Then
                Fail(wis.errNumber, wis.errDescription)
                Return New ADODB.Recordset
            End If
            Return New ADODB.Recordset(ESSvr.workItems.Paged(t, pageSize, page, recordNum))
        End Function

        ''' <summary>The fields of template rtId whose values link to other cases (field column link = 1), a comma list.</summary>
        Public Function getLinkFld(ByVal rtId As String) As String
            ClearErr()
            Dim ids As New List(Of String)
            For Each t As DataRow In Find("tables", "rtId", rtId)
                ids.AddRange(Find("fields", "tableId", Txt(t, "id")).Where(Function(f) Flag(f, "link")).Select(Function(f) Txt(f, "id")))
            Next
            Return String.Join(",", ids)
        End Function

        ''' <summary>The table's rows of case rcId.</summary>
        Public Function getDataRC(ByVal rcId As String, ByVal a As Integer, ByVal tid As Integer, ByVal fld As String, ByVal dir As String, ByVal userId As Long) As ADODB.Recordset
            ClearErr()
            Return New ADODB.Recordset(FieldTable(Data(rcId)))
        End Function
    End Class
End Namespace
