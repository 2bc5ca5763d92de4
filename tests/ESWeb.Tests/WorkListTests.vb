Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The to-do, doing and have-done lists and the new-messages window, over the sample work items of
''' stubs/data/workflow.xml: alice's three to do and two handled (read only), bob's one to do (taken
''' back here) and one open, admin's two handled (each taken back by one test). Grid pages hold 2 rows.
''' </summary>
<Collection("site")>
Public Class WorkListTests

    ''' <summary>The postback target of the link with that text in the grid row holding rowText.</summary>
    Private Shared Function RowLink(ByVal page As String, ByVal rowText As String, ByVal linkText As String) As String
        ' Drives the work lists as the sample users. Label reads counts from the grid's spans, and
        ' RowLink fires grid links by the __doPostBack target found in a row. Each postback
        ' carries the hidden fields of the page passed in, so every step posts back the page just
        ' received. Some tests take items back and so change the shared sample data. One test
        ' waits more than a minute before asking the message window again.
        For Each row As Match In Regex.Matches(page, "<tr[^>]*>.*?</tr>", RegexOptions.Singleline)
            If row.Value.Contains(rowText) Then
                ' Only the first row holding rowText is searched. A row without that link gives an
                ' empty string, and no matching row gives Nothing.
                Return Regex.Match(row.Value, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)""[^>]*>" & linkText & "<").Groups(1).Value
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function Label(ByVal page As String, ByVal id As String) As String
        ' Empty when the page has no span with that id.
        Return Regex.Match(page, "<span id=""" & id & """[^>]*>([^<]*)<").Groups(1).Value
    End Function

    <Fact>
    Public Sub ToDoListShowsSortsPagesAndOpensTheUsersItems()
        Dim b As Browser = LogIn("alice", "alice123")
        Dim page As String = b.Get("main/todolist.aspx")
        Assert.Equal("3", Label(page, "lblRecordNum"))
        Assert.Equal("2", Label(page, "lblPageNum"))
        ' The sendTime header is clicked twice, after which page 1 must list the paper before the
        ' chairs.
        page = b.PostBack(page, "main/todolist.aspx", "__EVENTTARGET", RowLink(page, "dbGrid1", "sendTime"))
        page = b.PostBack(page, "main/todolist.aspx", "__EVENTTARGET", RowLink(page, "dbGrid1", "sendTime"))
        Assert.Matches("(?s)Printer paper.*Office chairs", page)
        Assert.DoesNotContain("Laptop for Bob", page)
        ' Page 99 is past the end, and the grid must show its last page, 2.
        page = b.PostBack(page, "main/todolist.aspx", "txtCurPage", "99", "btnGo", "Go")
        Assert.Equal("2", Label(page, "lblCurPage"))
        Assert.Contains("Laptop for Bob", page)
        ' Redirects are left unfollowed, so Process's target can be read from Location.
        b.FollowRedirects = False
        b.PostBack(page, "main/todolist.aspx", "__EVENTTARGET", RowLink(page, "Laptop for Bob", "Process"))
        Assert.Equal("/Appfunc/main.aspx?repref=5&rcId=1&wiId=1&aepUrl=../main/todolist.aspx&tid1=0&isReadOnly=0", b.Location)
    End Sub

    <Fact>
    Public Sub ToDoListShowsATasksSavedRowsWithTheSelectedRowsDetailsAndGoesToConditions()
        Dim b As Browser = LogIn("alice", "alice123")
        Dim page As String = b.Get("main/todolist.aspx?tid1=2&repref=5")
        ' tid1 and repref list the task's saved rows with amounts, and the lines of one row under
        ' them.
        Assert.Matches("(?s)Laptop for Bob</td><td>1200.*Office chairs</td><td>900.*\[ Request lines \].*Docking station", page)
        page = b.PostBack(page, "main/todolist.aspx", "__EVENTTARGET", RowLink(page, "Office chairs", "Details"))
        Assert.Matches("(?s)\[ Request lines \].*Chair</td><td>6", page)
        Assert.DoesNotContain("Docking station", page)
        b.FollowRedirects = False
        b.PostBack(page, "main/todolist.aspx", "__EVENTTARGET", "btnGotoCond")
        Assert.Equal("/Appfunc/dataCond.aspx?aepUrl=../main/todolist.aspx", b.Location)
    End Sub

    <Fact>
    Public Sub UndoTakesTheItemOffTheToDoList()
        Dim b As Browser = LogIn("bob", "bob123")
        Dim page As String = b.Get("main/todolist.aspx")
        Assert.Contains("Desk lamp", page)
        page = b.PostBack(page, "main/todolist.aspx", "__EVENTTARGET", RowLink(page, "Desk lamp", "Undo"))
        Assert.DoesNotContain("Desk lamp", page)
        Assert.Contains("The processing was undone.", page)
    End Sub

    <Fact>
    Public Sub ToDoListSendsAUserWithOpenItemsToDoingWhichListsThem()
        Dim b As Browser = LogIn("bob", "bob123")
        Dim page As String = b.Get("main/todolist.aspx")
        ' With an item in progress, the to-do list must alert and send the main frame to
        ' Doing.aspx.
        Assert.Contains("alert('You have [1] tasks in progress.');window.parent.main.location.href='../Appfunc/Doing.aspx'", page)
        page = b.Get("Appfunc/Doing.aspx")
        Assert.Equal("1", Label(page, "lblRecordNum"))
        Assert.Contains("<td>Pay</td><td>Alice Smith</td>", page)
        Assert.DoesNotContain("Desk lamp", page)
    End Sub

    <Fact>
    Public Sub HaveDoneListsTheHandledItemsAndOpensThemReadOnly()
        Dim b As Browser = LogIn("alice", "alice123")
        Dim page As String = b.Get("Appfunc/haveDone.aspx")
        Assert.Equal("2", Label(page, "lblRecordNum"))
        Assert.Matches("(?s)Projector.*Train tickets", page)
        Assert.Contains("href=""main.aspx?repref=5&amp;rcId=4&amp;wiId=4&amp;flag=&amp;aepUrl=rcFrame.aspx&amp;isReadOnly=1"" target=""_blank""", page)
        page = b.Get("Appfunc/haveDone.aspx?tid=2&repref=5")
        Assert.Contains("Projector</td><td>650", page)
        Assert.DoesNotContain("Train tickets", page)
    End Sub

    <Fact>
    Public Sub HaveDoneShowsTheErrorOfAFailedList()
        ' Sorted by a column of the task's data, the list fails once the data is gone (taken back).
        Dim b As Browser = LogIn("admin", "admin123")
        Dim page As String = b.Get("Appfunc/haveDone.aspx?tid=2&repref=5")
        ' The list is first sorted by the Subject header; taking Catering back then makes the list
        ' fail, and the error reaches showError.aspx.
        page = b.PostBack(page, "Appfunc/haveDone.aspx", "__EVENTTARGET", RowLink(page, "dbGrid1", "Subject"))
        page = b.PostBack(page, "Appfunc/haveDone.aspx", "__EVENTTARGET", RowLink(page, "Catering", "Undo"))
        Assert.Contains("showError.aspx?errMessage=No+column+Subject", page)
    End Sub

    <Fact>
    Public Sub NewMessagesWindowCountsTheWorkThatCameSinceTheLastLook()
        Dim b As Browser = LogIn("admin", "admin123")
        Dim msg As String = b.Get("main/currentMsg.aspx")
        ' Waits just over a second, so the undo comes after the window's last look.
        Threading.Thread.Sleep(1100)
        Dim page As String = b.Get("Appfunc/haveDone.aspx")
        b.PostBack(page, "Appfunc/haveDone.aspx", "__EVENTTARGET", RowLink(page, "Stationery", "Undo"))
        ' Waits 61 seconds before posting the window back.
        Threading.Thread.Sleep(61000)
        msg = b.PostBack(msg, "main/currentMsg.aspx")
        Assert.Matches("popmsg\(""You have \[1\] new messages."",""Pay - Alice Smith - [^""]* - Stationery""\)", msg)
    End Sub
End Class
