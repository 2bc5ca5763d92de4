Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The administrator's defined links (sys/) and grid style (sa/styledesign.aspx).</summary>
<Collection("site")>
Public Class AdminTests

    ''' <summary>
    ''' Fetches the blank add form, then posts it with Save, visible Yes and open No ahead of the
    ''' caller's name/value pairs. It returns the page that comes back after saving.
    ''' </summary>
    Private Shared Function AddLink(ByVal b As Browser, ByVal ParamArray fields() As String) As String
        Dim page As String = b.Get("sys/AddDefinedUrl.aspx?sType=AddRs")
        Return b.PostBack(page, "sys/AddDefinedUrl.aspx?sType=AddRs", {"btnSave", "Save", "cboIsView", "Yes", "cboIsOpen", "No"}.Concat(fields).ToArray())
    End Function

    ''' <summary>The rows of the link list: name, path, description, visible, open.</summary>
    Private Shared Function Rows(ByVal page As String) As String()
        Return Regex.Matches(page, "<td>([^<]*)</td><td>([^<]*)</td><td>([^<]*)</td><td>[^<]*</td><td>(Yes|No)</td><td>(Yes|No)</td>").Cast(Of Match)().
            Select(Function(m) String.Join("|", m.Groups.Cast(Of Group)().Skip(1).Select(Function(g) g.Value))).ToArray()
    End Function

    <Fact>
    Public Sub DefinedLinksAreAddedListedSortedEditedAndDeleted()
        Dim b As Browser = LogIn("admin", "admin123")
        ' Six hex characters of a fresh Guid make this run's link names distinct from any other
        ' rows the list shows.
        Dim key As String = Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim page As String = AddLink(b, "txtUrlName", "A reports " & key, "txtUrlPath", "http://reports.example/r.aspx", "txtUrlDes", "Monthly",
                                     "hidRtClass", "Finance,Claims", "hidReservedDRjobIDs", "1,3", "grd$ctl01$ctl00", "on", "grd$ctl01$ctl01", "user")
        Assert.Contains("alert('The record was saved. You can continue editing or close the window.')", page)
        Assert.Contains("IsAddNextRecord();", page)
        AddLink(b, "txtUrlName", "B wiki " & key, "txtUrlPath", "http://wiki.example/", "hidReservedDRjobIDs", "2")

        page = b.Get("sys/DefinedUrlList.aspx")
        Assert.Contains("A reports " & key & "|http://reports.example/r.aspx?user=admin|Monthly|Yes|No", Rows(page))
        Assert.Contains("B wiki " & key & "|http://wiki.example/|&nbsp;|Yes|No", Rows(page))
        ' Posting the first header cell's event sorts the list by name descending, which puts B
        ' before A. The edit link then carries the sort expression "name  desc", with two spaces,
        ' and the id regex below must match it exactly.
        page = b.PostBack(page, "sys/DefinedUrlList.aspx", "__EVENTTARGET", "dbGridDefinedUrl$ctl01$ctl00")
        Assert.Matches("(?s)B wiki " & key & ".*A reports " & key, page)
        ' Group 1 is the checkbox value in link A's row: its numeric id, used for the edit URL and
        ' later for the delete.
        Dim id As String = Regex.Match(page, "value=""(\d+)"" /><span[^>]*>\d+</span></td><td><a onclick=""javascript:PopShowDUrl\(&#39;EditRs&#39;,&#39;\d+&amp;sSendDgridCurPage=0&amp;sSendDgridSortExp=name  desc&#39;\)[^>]*>Edit</a></td><td>A reports " & key).Groups(1).Value

        Dim edit As String = "sys/AddDefinedUrl.aspx?sType=EditRs&sUrlID=" & id & "&sSendDgridCurPage=0&sSendDgridSortExp=name%20%20desc"
        page = b.Get(edit)
        ' The saved job ids 1,3 come back on the edit page together with their names, so the form
        ' shows what was stored.
        Assert.Contains("ShowDivDRjobs('3,4','1,3','Sales manager,Accountant');", page)
        Assert.Contains("value=""Finance,Claims"" readonly=""ReadOnly"" name=""txtRtClass""", page)
        Assert.Contains("value=""user"" name=""grd$ctl01$ctl01""", page)
        ' The sort expression from the edit URL is kept in a hidden field, so the list opens in
        ' the same order after saving.
        Assert.Contains("value=""name  desc""", Regex.Match(page, "<input[^>]*hidDridSortExp[^>]*>").Value)
        page = b.PostBack(page, edit, "btnSave", "Save", "txtUrlName", "A reports " & key, "txtUrlPath", "http://reports.example/r.aspx", "txtUrlDes", "Weekly",
                          "cboIsView", "No", "cboIsOpen", "Yes", "hidRtClass", "Finance,Claims", "hidReservedDRjobIDs", "1,3", "grd$ctl01$ctl00", "on", "grd$ctl01$ctl01", "who")
        Assert.Contains("GoDefinedUrlList();</SCRIPT>", page)
        page = b.Get("sys/DefinedUrlList.aspx?sSendDgridCurPage=0&sSendDgridSortExp=name%20%20desc")
        Assert.Contains("A reports " & key & "|http://reports.example/r.aspx?who=admin|Weekly|No|Yes", Rows(page))

        ' Deletion takes a comma-separated id list in hidDelOuterLinkIds. Here only A's id is
        ' sent, so B must still be listed.
        page = b.PostBack(page, "sys/DefinedUrlList.aspx", "btnDel", "Delete", "hidDelOuterLinkIds", id)
        Assert.Contains("alert('Deleted successfully.')", page)
        Assert.DoesNotContain("A reports " & key, page)
        Assert.Contains("B wiki " & key, page)
        ' Deleting every link left: the list counts 0 records on 1 page.
        page = b.PostBack(page, "sys/DefinedUrlList.aspx", "btnDel", "Delete", "hidDelOuterLinkIds",
                          String.Join(",", Regex.Matches(page, "value=""(\d+)"" /><span").Cast(Of Match)().Select(Function(m) m.Groups(1).Value)))
        Assert.Contains("id=""lblRecordNum"">0<", page)
        Assert.Contains("id=""lblPageNum"">1<", page)
    End Sub

    <Fact>
    Public Sub LinkPagesRefuseOrdinaryUsersAndAnUnknownMode()
        ' An ordinary user gets an empty response from both link pages. An administrator asking
        ' for any sType other than AddRs or EditRs is redirected to the error page with number
        ' 3859.
        Dim b As Browser = LogIn("alice", "alice123")
        Assert.Equal("", b.Get("sys/DefinedUrlList.aspx"))
        Assert.Equal("", b.Get("sys/AddDefinedUrl.aspx?sType=AddRs"))
        Dim admin As Browser = LogIn("admin", "admin123")
        Assert.Contains("showError.aspx?errMessage=Invalid+data&errNumber=3859", admin.Get("sys/AddDefinedUrl.aspx?sType=Other"))
    End Sub

    <Fact>
    Public Sub GridStyleIsPreviewedSavedUsedAtTheNextLoginAndRestored()
        Dim b As Browser = LogIn("admin", "admin123")
        Dim page As String = b.Get("sa/styledesign.aspx")
        Dim fields As New List(Of String)
        ' Every text input and every checked radio button is posted back with its current value,
        ' so the saved style keeps whatever this test does not override.
        For Each m As Match In Regex.Matches(page, "<input type=""text"" value=""([^""]*)"" name=""([^""]*)""")
            fields.AddRange({m.Groups(2).Value, m.Groups(1).Value})
        Next
        For Each m As Match In Regex.Matches(page, "<input value=""([^""]*)"" id=""[^""]*"" type=""radio"" name=""([^""]*)"" checked")
            fields.AddRange({m.Groups(2).Value, m.Groups(1).Value})
        Next
        ' These override fonts, the row colour and turn, and set txt_rowmax to 3, which lets the
        ' list below fit alice's three to-do items on one page.
        fields.AddRange({"cbo_fontname", "Arial", "cbo_fontsize", "12", "cbo_hfontname", "Arial", "cbo_hfontsize", "12",
                         "turn", "rdo_no", "txt_colbgcolor", "#ffeecc", "txt_rowmax", "3"})
        ' Preview draws the sample grid dbgrid1 in the new colour without storing it. The Save
        ' that follows posts the same fields.
        page = b.PostBack(page, "sa/styledesign.aspx", fields.Concat({"btn_ll", "Preview"}).ToArray())
        Assert.Matches("(?s)id=""dbgrid1"".*<td>Form Number</td>.*style=""background-color:#ffeecc;", page)
        page = b.PostBack(page, "sa/styledesign.aspx", fields.Concat({"btn_save", "Save"}).ToArray())
        Assert.Contains(">Saved successfully.<", page)

        ' A fresh login is needed because the stored style takes effect at the next login.
        Dim alice As Browser = LogIn("alice", "alice123")
        Dim list As String = alice.Get("main/todolist.aspx")
        Assert.Contains("<span id=""lblPageNum"">1</span>", list)
        ' All three on the one page, in the row colour but for the selected row.
        Assert.Equal(2, Regex.Matches(list, "<tr[^>]*style=""background-color:#ffeecc;").Count)
        ' Either order of the three items is accepted, since the test does not fix the list's
        ' sort.
        Assert.Matches("(?s)Laptop for Bob.*Office chairs.*Printer paper|(?s)Printer paper.*Office chairs.*Laptop for Bob", list)

        ' Default loads the default style into the form and Restore stores it. With the default's
        ' row limit, alice's list runs to a second page again.
        page = b.PostBack(b.Get("sa/styledesign.aspx"), "sa/styledesign.aspx", "btn_yuanshi", "Default")
        page = b.PostBack(page, "sa/styledesign.aspx", "btn_huifu", "Restore")
        Assert.Contains(">The default style was restored.<", page)
        Assert.Contains("<span id=""lblPageNum"">2</span>", LogIn("alice", "alice123").Get("main/todolist.aspx"))
    End Sub
End Class
