Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The operation log (main/left_log.aspx, Appfunc/log.aspx) over the entries logins write and
''' alice's earlier ones in stubs/data/logs.xml (May 2024: login, save, logout), and the process state
''' of a case (main/procStateFrame.aspx and its frames) over the work items of stubs/data/workflow.xml.
''' Grid pages hold 2 rows.
''' </summary>
<Collection("site")>
Public Class LogTests

    ''' <summary>The grid's data rows, each as its cells' texts.</summary>
    Private Shared Function Rows(ByVal page As String) As List(Of String())
        ' Each data row becomes an array of its cells' inner HTML, in column order.
        Dim list As New List(Of String())
        ' A row counts only if it opens with a bare <td> whose content does not start with a link,
        ' so rows led by link cells are dropped.
        For Each row As Match In Regex.Matches(page, "<tr[^>]*>\s*<td>(?!<a ).*?</tr>", RegexOptions.Singleline)
            ' Only attribute-less <td> tags are read, so r(0) is the first plain cell.
            list.Add(Regex.Matches(row.Value, "<td>(.*?)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray())
        Next
        Return list
    End Function

    Private Shared Function Label(ByVal page As String, ByVal id As String) As String
        ' The label's text up to its first tag, or "" if the span is missing.
        Return Regex.Match(page, "<span id=""" & id & """[^>]*>([^<]*)<").Groups(1).Value
    End Function

    <Fact>
    Public Sub LogPaneOffersPeriodsTemplatesAndSubordinatesAndOpensTodaysLog()
        Dim b As Browser = LogIn("admin", "admin123")
        Assert.Contains("<a href=""left_log.aspx"">", b.Get("main/left_begin.aspx"))
        Dim page As String = b.Get("main/left_log.aspx")
        ' Periods are passed to clktd by number, from 1 for Today to 5 for Custom period.
        Assert.Matches("(?s)onclick=""clktd\('1'\)"">Today<.*onclick=""clktd\('5'\)"">Custom period<", page)
        Assert.Contains("<option value=""5"">Purchase request</option>", page)
        ' Subordinates appear in order, each with a clksubtd call whose arguments are
        ' HTML-encoded.
        Assert.Matches("(?s)id=""subtd1"" onclick=""javascript:clksubtd\(&#39;1&#39;,&#39;2&#39;\)""><a[^>]*>\s*Alice Smith.*id=""subtd2""[^>]*><a[^>]*>\s*Bob Jones", page)
        ' The page itself calls clktd('1'), so Today's log opens without a click.
        Assert.Contains("clktd('1')", page)
    End Sub

    <Fact>
    Public Sub TodaysLogShowsTheLoginsWithTheirTimesNewestFirst()
        ' Two logins ensure at least two entries today, so times(1) exists.
        LogIn("bob", "bob123")
        Dim b As Browser = LogIn("bob", "bob123")
        Dim page As String = b.Get("Appfunc/log.aspx?type=1&operator=&desc=&rtid=&startdate=&enddate=")
        ' Column 2 is the operation; with the newest entry first, row 0 is the latest login.
        Assert.Equal("Web - Login", Rows(page)(0)(2))
        ' Column 0 holds the entry's date and time, written in US form.
        Dim times As List(Of Date) = Rows(page).Select(Function(r) Date.Parse(r(0), New CultureInfo("en-US"))).ToList()
        Assert.Equal(Today, times(0).Date)
        ' Newest first means the first row is never older than the second.
        Assert.True(times(0) >= times(1))
    End Sub

    <Fact>
    Public Sub LogSortsByOperatorPagesAndFilters()
        Dim b As Browser = LogIn("alice", "alice123")
        ' type=5 is the custom period; the whole of May 2024 covers the three earlier entries.
        Dim page As String = b.Get("Appfunc/log.aspx?type=5&operator=&desc=&rtid=&startdate=5/1/2024&enddate=5/31/2024")
        ' The record count covers all 3 entries, although a page holds 2.
        Assert.Equal("3", Label(page, "lblRecordNum"))
        ' Newest first puts logout and then save on page one, which leaves the login for page two.
        Assert.Equal({"Web - Logout", "Web - Save"}, Rows(page).Select(Function(r) r(2)).ToArray())
        ' The target of the Operator header's sort link, taken from its encoded href.
        Dim sortOperator As String = Regex.Match(page, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">Operator<").Groups(1).Value
        page = b.PostBack(page, "Appfunc/log.aspx?type=5", "__EVENTTARGET", sortOperator)
        ' The sort expression is kept in a field as "operator asc", and the header is marked (A).
        Assert.Contains("value=""operator asc""", page)
        Assert.Contains("Operator(A)", page)
        page = b.PostBack(page, "Appfunc/log.aspx?type=5", "__EVENTTARGET", "btnNext")
        Assert.Equal("2", Label(page, "lblCurPage"))
        ' Page two holds the single entry left of the three.
        Assert.Single(Rows(page))
        ' The lowercase "laptop" still finds "Laptop for Bob", so the description filter ignores
        ' case.
        page = b.Get("Appfunc/log.aspx?type=5&operator=&desc=laptop&rtid=&startdate=5/1/2024&enddate=5/31/2024")
        Assert.Equal({"Laptop for Bob"}, Rows(page).Select(Function(r) r(3)).ToArray())
        ' rtid=5 keeps only entries on template 5, which here is the save.
        page = b.Get("Appfunc/log.aspx?type=5&operator=&desc=&rtid=5&startdate=5/1/2024&enddate=5/31/2024")
        Assert.Equal({"Web - Save"}, Rows(page).Select(Function(r) r(2)).ToArray())
        ' operator=3 keeps only that user's entries, shown as Bob Jones.
        page = b.Get("Appfunc/log.aspx?type=5&operator=3&desc=&rtid=&startdate=5/1/2024&enddate=5/31/2024")
        Assert.Equal({"Bob Jones"}, Rows(page).Select(Function(r) r(1)).ToArray())
    End Sub

    <Fact>
    Public Sub CustomPeriodWithNoEntriesShowsAnEmptyListAndNoSessionShowsTheError()
        Dim b As Browser = LogIn("alice", "alice123")
        Dim page As String = b.Get("Appfunc/log.aspx?type=5&operator=&desc=&rtid=&startdate=1/1/2020&enddate=1/31/2020")
        Assert.Equal("0", Label(page, "lblRecordNum"))
        ' An empty period gives a count of 0 and no rows, rather than an error.
        Assert.Empty(Rows(page))
        ' A browser with no login gets the expired-session text in the redirect URL, with spaces
        ' as +. The expected string is built the same way.
        Assert.Contains(Uri.EscapeDataString("Your session has expired.").Replace("%20", "+"), New Browser().Get("Appfunc/log.aspx?type=1"))
    End Sub

    <Fact>
    Public Sub ProcessStateShowsTheCasesTasksWithTheFirstDoneAndTheSecondPending()
        Dim b As Browser = LogIn("alice", "alice123")
        Assert.Contains("<frame name=""treeFrame"" src=""ProcStateTree.aspx?wi=5"" />", b.Get("main/procStateFrame.aspx?wi=5"))
        Assert.Contains("loadTree()", b.Get("main/ProcStateTree.aspx?wi=5"))
        Dim json As String = b.Get("main/ProcStateTree1.aspx?wiId=5")
        Assert.Contains("""name"":""Purchase request""", json)
        ' Fill in must come before Approve in the tree's JSON; [^{}]* keeps each name inside its
        ' own object.
        Assert.Matches("\{[^{}]*""name"":""Fill in""[^{}]*\}.*\{[^{}]*""name"":""Approve""[^{}]*\}", json)
        Dim page As String = b.Get("main/ProcStateMain.aspx?ids=6,5")
        ' The first row Rows returns is not a task, so it is skipped.
        Dim tasks As List(Of String()) = Rows(page).Skip(1).ToList()
        ' Task names are wrapped in markup, which is stripped before the compare.
        Assert.Equal({"Fill in", "Approve"}, tasks.Select(Function(r) Regex.Replace(r(0), "<[^>]*>", "")).ToArray())
        ' Column 3 gives each task's state.
        Assert.Equal({"Handled", "To do"}, tasks.Select(Function(r) r(3)).ToArray())
        ' The pending Approve row is the one with the LemonChiffon background.
        Assert.Matches("(?s)LemonChiffon;"">\s*<td><span[^>]*>Approve<", page)
        ' A second process window, for case 1, leaves the first window's tasks unknown: no row.
        b.Get("main/procStateFrame.aspx?wi=1")
        Assert.Empty(Rows(b.Get("main/ProcStateMain.aspx?ids=6,5")).Skip(1))
        Assert.Contains(Uri.EscapeDataString("Your session has expired.").Replace("%20", "+"), New Browser().Get("main/ProcStateMain.aspx?ids=5"))
    End Sub
End Class
