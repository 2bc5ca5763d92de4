Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The template frame, the data query, the report list and the views, over the saved cases of
''' Purchase request (template 5) in stubs/data/workflow.xml and stubs/data/query.xml. Each test
''' that changes a case uses its own: bob deletes Paper clips and alice Monitors, admin locks
''' Whiteboard and Office chairs, carl takes back his step of Toner, admin deletes an Expense Claim
''' he saved.
''' </summary>
<Collection("site")>
Public Class QueryTests

    ''' <summary>A user in template 5's frame (flag B).</summary>
    Private Shared Function InFrame(ByVal user As String, ByVal pwd As String) As Browser
        Dim b As Browser = LogIn(user, pwd)
        ' The frame and head pages are loaded in order, as the frameset would load them. The list
        ' and query pages after them act on template 5 as chosen here.
        b.Get("Appfunc/rcFrame.aspx?repref=5&flag=B")
        b.Get("Appfunc/rcHead.aspx")
        Return b
    End Function

    ''' <summary>The grid row holding rowText, "" when there is none.</summary>
    Private Shared Function Row(ByVal page As String, ByVal rowText As String) As String
        For Each m As Match In Regex.Matches(page, "<tr[^>]*>.*?</tr>", RegexOptions.Singleline)
            ' Returns the first row that contains the text.
            If m.Value.Contains(rowText) Then Return m.Value
        Next
        ' A missing row gives "", so RowLink then finds no target and returns "".
        Return ""
    End Function

    ''' <summary>The postback target of the link with that text in the grid row holding rowText.</summary>
    Private Shared Function RowLink(ByVal page As String, ByVal rowText As String, ByVal linkText As String) As String
        ' linkText goes into the pattern unescaped, so it must be plain text.
        Return Regex.Match(Row(page, rowText), "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)""[^>]*>" & linkText & "<").Groups(1).Value
    End Function

    ''' <summary>The data query of the user's template after the conditions page got these fields.</summary>
    Private Shared Function Query(ByVal b As Browser, ByVal ParamArray fields() As String) As String
        Dim page As String = b.Get("Appfunc/dataQuery.aspx")
        ' btnGotoCond moves to the conditions page, whose aepUrl leads back to the query.
        page = b.PostBack(page, "Appfunc/dataQuery.aspx", "__EVENTTARGET", "btnGotoCond")
        Assert.EndsWith("/Appfunc/dataCond.aspx?aepUrl=../Appfunc/dataQuery.aspx", b.LastUrl)
        ' The conditions are posted with btnQry, which redirects to the query with ifHasCond=1.
        page = b.PostBack(page, b.LastUrl, fields.Concat(New String() {"btnQry", "Query"}).ToArray())
        Assert.EndsWith("/Appfunc/dataQuery.aspx?ifHasCond=1", b.LastUrl)
        Return page
    End Function

    Private Shared Function Count(ByVal page As String) As String
        ' The record count label's text; "" if the page has none.
        Return Regex.Match(page, "<span id=""lblRecordNum"">([^<]*)<").Groups(1).Value
    End Function

    <Fact>
    Public Sub TemplateFrameShowsTheNameTheRightsAndTheFirstTab()
        Dim b As Browser = LogIn("admin", "admin123")
        Assert.Contains("<frame name=""rcList""", b.Get("Appfunc/rcFrame.aspx?repref=5&flag=B"))
        Dim page As String = b.Get("Appfunc/rcHead.aspx")
        Assert.Contains("<b id=""rptName"">Purchase request</b>", page)
        Assert.Contains("id=""btnAdd""", page)
        ' Flag B shows the Add button and opens menu tab 4; flag Q opens tab 2; with no flag there
        ' is no Add button.
        Assert.Contains("clkMenu(4)", page)
        b.Get("Appfunc/rcFrame.aspx?repref=5&flag=Q")
        Assert.Contains("clkMenu(2)", b.Get("Appfunc/rcHead.aspx"))
        b.Get("Appfunc/rcFrame.aspx?repref=5")
        Assert.DoesNotContain("id=""btnAdd""", b.Get("Appfunc/rcHead.aspx"))
    End Sub

    <Fact>
    Public Sub ReportListShowsTheCasesOfOneFillerInATimeRangeWithLinksToTheFormPage()
        Dim b As Browser = InFrame("alice", "alice123")
        Dim page As String = b.Get("Appfunc/rptQuery.aspx")
        Assert.Contains("<a href=""main.aspx?repref=5&amp;rcId=10&amp;flag=B&amp;aepUrl=rcFrame.aspx&amp;isReadOnly=0"" target=""_parent"">Edit</a>", page)
        ' The Laptop for Bob row has no Edit link.
        Assert.DoesNotContain(">Edit<", Row(page, "Laptop for Bob"))
        page = b.Get("Appfunc/rptCond.aspx")
        ' Filler 3 and the date range pick Bob Jones's cases filled from May 1 to June 12.
        page = b.PostBack(page, "Appfunc/rptCond.aspx", "cbofiller", "3", "cbofillDept", "All", "txtrepName", "", "txtkeywords", "",
                          "txtfillTime1", "2024-05-01", "txtfillTime2", "2024-06-12", "btnQry", "Query")
        Assert.EndsWith("/Appfunc/rptQuery.aspx?ifHasCond=1", b.LastUrl)
        ' The first column is read from each row whose third column is Bob Jones.
        Assert.Equal(New String() {"Laptop for Bob", "Desk lamp", "Whiteboard"},
                     Regex.Matches(page, "<td>([^<]*)</td><td>[^<]*</td><td>Bob Jones</td>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray())
        Assert.Contains("<span id=""lblRecordNum"">3</span>", page)
    End Sub

    <Fact>
    Public Sub ReportListDeletesACaseWithoutLockingIt()
        Dim b As Browser = InFrame("bob", "bob123")
        Dim page As String = b.Get("Appfunc/rptQuery.aspx")
        page = b.PostBack(page, "Appfunc/rptQuery.aspx", "__EVENTTARGET", RowLink(page, "Paper clips", "Delete"))
        Assert.DoesNotContain("Paper clips", page)
        ' The delete goes through without landing on the error page.
        Assert.DoesNotContain("showError.aspx", page)
    End Sub

    <Fact>
    Public Sub ReportListDeletingItsOnlyCaseLeavesNoRow()
        Dim b As Browser = LogIn("admin", "admin123")
        ' A new template-2 case is filled with two cell edits, each given as sheet t, row r,
        ' column c and value v. It is then saved, so the report list has one case from today.
        Dim url As String = SaveTests.SaveUrl(b.Get("Appfunc/main.aspx?repref=2&isReadOnly=0"))
        SaveTests.Verify(b, url, "[{""t"":0,""r"":2,""c"":3,""v"":""Admin""},{""t"":0,""r"":3,""c"":3,""v"":""3""}]")
        SaveTests.PreSave(b, url, "btnSave")
        b.Get("Appfunc/rcFrame.aspx?repref=2&flag=B")
        b.Get("Appfunc/rcHead.aspx")
        Dim page As String = b.Get("Appfunc/rptCond.aspx")
        ' Today's date, in the form the condition page takes, so the range holds only the save
        ' above.
        Dim today As String = Now.ToString("yyyy-MM-dd")
        page = b.PostBack(page, "Appfunc/rptCond.aspx", "cbofiller", "1", "cbofillDept", "All", "txtrepName", "", "txtkeywords", "",
                          "txtfillTime1", today, "txtfillTime2", today, "btnQry", "Query")
        Assert.Equal("1", Count(page))
        page = b.PostBack(page, "Appfunc/rptQuery.aspx?ifHasCond=1", "__EVENTTARGET", RowLink(page, "Administrator", "Delete"))
        Assert.Equal("0", Count(page))
        ' With the only case gone, the count is 0 and no Delete link is left.
        Assert.DoesNotContain(">Delete<", page)
    End Sub

    <Fact>
    Public Sub ALockedCaseCanNoLongerBeChangedOrDeleted()
        Dim a As Browser = InFrame("admin", "admin123")
        Dim page As String = a.Get("Appfunc/rptQuery.aspx")
        page = a.PostBack(page, "Appfunc/rptQuery.aspx", "__EVENTTARGET", RowLink(page, "Whiteboard", "Lock"))
        ' The locking user now sees Unlock on the row.
        Assert.Contains(">Unlock<", Row(page, "Whiteboard"))
        page = InFrame("bob", "bob123").Get("Appfunc/rptQuery.aspx")
        Assert.Contains("<td>Locked</td>", Row(page, "Whiteboard"))
        ' Another user sees the case as Locked, with no Delete link.
        Assert.DoesNotContain(">Delete<", Row(page, "Whiteboard"))
    End Sub

    <Fact>
    Public Sub DataQueryKeepsTheRowsWhoseNumberIsAboveTenSortedByIt()
        Dim b As Browser = InFrame("alice", "alice123")
        ' Field 2 with > 10 keeps 7 rows.
        Dim page As String = Query(b, "chkAlias_2", "on", "cboop_2", ">", "txtv1_2", "10")
        Assert.Equal("7", Count(page))
        ' The header's sort postback orders by that field ascending, so Coffee beans at 25 comes
        ' before Toner at 40.
        page = b.PostBack(page, "Appfunc/dataQuery.aspx", "__EVENTTARGET", "dbGrid1$ctl00$ctl01")
        Assert.Matches("(?s)<td>Coffee beans</td><td>25</td>.*<td>Toner</td><td>40</td>", page)
        ' Reopening the conditions page keeps the earlier field ticked.
        Assert.Contains("checked=""checked""", b.Get("Appfunc/dataCond.aspx?aepUrl=../Appfunc/dataQuery.aspx"))
    End Sub

    <Fact>
    Public Sub DataQueryTakesADateRangeATextPatternAndMayMatchNothing()
        Dim b As Browser = InFrame("alice", "alice123")
        ' between takes both dates of field 3; two cases fall between June 25 and July 31.
        Dim page As String = Query(b, "chkAlias_3", "on", "cboop_3", "between", "txtv1_3", "2024-06-25", "txtv2_3", "2024-07-31", "txtv1_3_a", "1", "txtv2_3_a", "1")
        Assert.Equal("2", Count(page))
        Assert.Contains("<td>Whiteboard</td>", page)
        Assert.Contains("<td>Coffee beans</td>", page)
        ' The uppercase %CHAIR% pattern still matches Office chairs, so like ignores case.
        page = Query(b, "chkAlias_1", "on", "cboop_1", "like", "txtv1_1", "%CHAIR%")
        Assert.Equal("1", Count(page))
        Assert.Contains("<td>Office chairs</td>", page)
        page = Query(b, "chkAlias_2", "on", "cboop_2", ">", "txtv1_2", "100000")
        ' A condition nothing meets gives a count of 0 and no error.
        Assert.Equal("0", Count(page))
        Assert.DoesNotContain("showError.aspx", page)
        ' Text in the number condition keeps the conditions page, with nothing queried.
        Dim cond As String = "Appfunc/dataCond.aspx?aepUrl=../Appfunc/dataQuery.aspx"
        b.PostBack(b.Get(cond), cond, "chkAlias_2", "on", "cboop_2", ">", "txtv1_2", "abc", "btnQry", "Query")
        ' The page stays on the conditions page, with nothing queried.
        Assert.EndsWith("/" & cond, b.LastUrl)
    End Sub

    <Fact>
    Public Sub DataQueryOpensChangesAndDeletesTheUsersCases()
        Dim b As Browser = InFrame("alice", "alice123")
        Dim page As String = Query(b, "chkAlias_1", "on", "cboop_1", "=", "txtv1_1", "Monitors")
        Assert.Contains("<a href=""main.aspx?repref=5&amp;rcId=9&amp;flag=B&amp;aepUrl=rcFrame.aspx&amp;isReadOnly=1"" target=""_parent""", page)
        ' Each row links to the form page twice: once read-only (isReadOnly=1) and once editable
        ' (isReadOnly=0).
        Assert.Contains("<a href=""main.aspx?repref=5&amp;rcId=9&amp;flag=B&amp;aepUrl=rcFrame.aspx&amp;isReadOnly=0"" target=""_parent""", page)
        Assert.Contains("Monitor 27 inch", page)
        page = b.PostBack(page, "Appfunc/dataQuery.aspx", "__EVENTTARGET", RowLink(page, "Monitors", "Delete"))
        ' Deleting the only matching case leaves a count of 0.
        Assert.Equal("0", Count(page))
    End Sub

    <Fact>
    Public Sub DataQueryLocksACaseAndRedoesTheUsersLastStep()
        Dim a As Browser = InFrame("admin", "admin123")
        Dim page As String = Query(a, "chkAlias_1", "on", "cboop_1", "=", "txtv1_1", "Office chairs")
        page = a.PostBack(page, "Appfunc/dataQuery.aspx", "__EVENTTARGET", RowLink(page, "Office chairs", "Lock"))
        Assert.Contains(">Unlock<", Row(page, "Office chairs"))
        Dim c As Browser = InFrame("carl", "carl123")
        page = Query(c, "chkAlias_1", "on", "cboop_1", "=", "txtv1_1", "Toner")
        page = c.PostBack(page, "Appfunc/dataQuery.aspx", "__EVENTTARGET", RowLink(page, "Toner", "Redo"))
        ' Redo answers with a script that sends the parent to the form page of case 13 at work
        ' item 20.
        Assert.Contains("window.parent.location.href=""main.aspx?repref=5&rcId=13&wiId=20&aepUrl=../Appfunc/rcFrame.aspx&tid=0&flag=B""", page)
        ' The redone step shows up again in carl's to-do list.
        Assert.Contains("Toner", c.Get("main/todolist.aspx"))
    End Sub

    <Fact>
    Public Sub ViewShowsItsRowsThroughACondition()
        Dim b As Browser = LogIn("bob", "bob123")
        Dim page As String = b.Get("Appfunc/view.aspx?repref=1&name=Requests")
        Assert.Contains("<h3 id=""viewName"">Requests</h3>", page)
        ' The view name is read URL-decoded, so A%2BB shows as A+B.
        Assert.Contains("<h3 id=""viewName"">A+B</h3>", b.Get("Appfunc/view.aspx?repref=1&name=A%2BB"))
        page = b.PostBack(page, "Appfunc/view.aspx", "__EVENTTARGET", "btnGotoCond")
        Assert.EndsWith("/Appfunc/viewCond.aspx?repref=1&name=Requests", b.LastUrl)
        page = b.PostBack(page, b.LastUrl, "chkfldName_2", "on", "cboop_2", ">=", "txtv1_2", "300", "btnQry", "Query")
        ' The query returns to the view with ifHasCond=1, and the view's name and template are
        ' kept.
        Assert.EndsWith("/Appfunc/view.aspx?ifHasCond=1&repref=1&name=Requests", b.LastUrl)
        Assert.Equal("4", Count(page))
        ' Worked example: with the condition >= 300 on field 2, 1200 and 900 pass, among 4 rows in
        ' all.
        Assert.Matches("(?s)<td>Laptop for Bob</td><td>1200</td>.*<td>Office chairs</td><td>900</td>", page)
    End Sub

    <Fact>
    Public Sub TheFramesGroupFilterAndTheConditionsNarrowTheDataQueryTogether()
        Dim b As Browser = LogIn("alice", "alice123")
        ' fldId and fldV set a group filter on the frame, which the later data query keeps
        ' applying.
        b.Get("Appfunc/rcFrame.aspx?repref=5&flag=B&fldId=6_$&fldV=High_$")
        Dim page As String = b.Get("Appfunc/dataQuery.aspx")
        Assert.Equal("1", Count(page))
        Assert.Contains("<td>Laptop for Bob</td>", page)
        ' The conditions add to the group filter: Laptop for Bob's 1200 fails < 1000, so the count
        ' is 0.
        Assert.Equal("0", Count(Query(b, "chkAlias_2", "on", "cboop_2", "<", "txtv1_2", "1000")))
    End Sub

    <Fact>
    Public Sub ToDoListQueriesThroughTheSameConditionPage()
        Dim b As Browser = LogIn("alice", "alice123")
        Dim page As String = b.Get("main/todolist.aspx?tid1=2&repref=5")
        page = b.PostBack(page, "main/todolist.aspx", "__EVENTTARGET", "btnGotoCond")
        page = b.PostBack(page, b.LastUrl, "chkAlias_2", "on", "cboop_2", "<", "txtv1_2", "1000", "btnQry", "Query")
        ' The same conditions page sends the user back to the to-do list with ifHasCond=1.
        Assert.EndsWith("/main/todolist.aspx?ifHasCond=1", b.LastUrl)
        Assert.Equal("1", Count(page))
        ' Office chairs at 900 is the one to-do case of template 5 under 1000.
        Assert.Contains("<td>Office chairs</td>", page)
    End Sub
End Class
