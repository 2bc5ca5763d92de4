Imports System.Text
Imports System.Web.UI.WebControls

Partial Public Class publicCls
    ''' <summary>
    ''' The grids' ItemDataBound (styledesign, todolist, Doing, haveDone): runs once per bound item,
    ''' header and footer included, during DataBind. Hover scripts (over: overColor, out: outColor)
    ''' are added only when alternating colours are off (turnOn False); selColor is the selected
    ''' row's colour and selectedIndex the grid's. Each row's width in bytes goes to varrayList.
    ''' </summary>
    Public Shared Sub gridItemDataBound(ByVal e As DataGridItemEventArgs, ByVal turnOn As Boolean, ByVal selColor As String, ByVal overColor As String,
                                        ByVal outColor As String, ByVal selectedIndex As Integer, ByVal varrayList As ArrayList)
        If turnOn = True Then

        Else
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
                ' When the selection and hover colours differ, the scripts compare the row's
                ' current colour with the lowercased selection colour and leave a row showing the
                ' selection colour alone.
                If selColor.Trim.ToLower <> overColor.Trim.ToLower Then
                    e.Item.Attributes.Add("onmouseover", "if('" & JsString(selColor.Trim.ToLower) & "'!=this.style.backgroundColor){this.style.backgroundColor='" & JsString(overColor.Trim) & "'}")
                    e.Item.Attributes.Add("onmouseout", "if('" & JsString(selColor.Trim.ToLower) & "'!=this.style.backgroundColor){this.style.backgroundColor='" & JsString(outColor.Trim) & "'}")
                Else
                    ' With equal colours that comparison cannot tell the selected row apart, so
                    ' the selected row instead gets no onmouseout and keeps its colour after the
                    ' pointer leaves.
                    e.Item.Attributes.Add("onmouseover", "this.style.backgroundColor='" & JsString(overColor.Trim) & "'")
                    ' selectedIndex here is the value from before this bind, because the callers
                    ' clamp it after DataBind.
                    If selectedIndex <> e.Item.ItemIndex Then
                        e.Item.Attributes.Add("onmouseout", "this.style.backgroundColor='" & JsString(outColor.Trim) & "'")
                    End If

                End If
            End If
        End If

        ' Sums the byte length of every cell's text under Encoding.Default, the system ANSI code
        ' page. Under a double-byte code page a CJK character counts 2 and an ASCII character 1,
        ' so "Admin" plus two CJK characters gives 9.
        Dim tb As Integer = 0
        Dim beishu As Integer = e.Item.Cells.Count
        Dim k As Integer
        For k = 0 To beishu - 1
            tb = tb + Encoding.Default.GetByteCount(e.Item.Cells(k).Text)
        Next
        ' Stored as text; the callers' width code reads it back with Val to find the widest row.
        varrayList.Add(tb.ToString)

    End Sub
    Private Shared Function JsString(ByVal value As String) As String
        Dim sb As New StringBuilder
        Dim ch As Char
        For Each ch In value
            If ch = "\"c Then
                sb.Append("\\")
            ElseIf ch = "'"c Or ch = """"c Or ch = "<"c Or ch = ">"c Or ch = "&"c Or AscW(ch) < 32 Then
                sb.Append("\u" & AscW(ch).ToString("x4"))
            Else
                sb.Append(ch)
            End If
        Next
        Return sb.ToString()
    End Function
End Class
