Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The template frame, the data query, the report list and the views, over the saved cases of
''' Purchase request (template 5) in stubs/data/workflow.xml and stubs/data/query.xml. Each test
''' that changes a case uses its own: bob deletes Paper clips, admin locks Whiteboard.
''' </summary>
<Collection("site")>
Public Class QueryTests

    Private Shared Function LogIn(ByVal user As String, ByVal pwd As String) As Browser
        Dim b As New Browser
        UserRegTests.LogIn(b, user, pwd)
        Return b
    End Function

    ''' <summary>A user in template 5's frame (flag B).</summary>
    Private Shared Function InFrame(ByVal user As String, ByVal pwd As String) As Browser
        Dim b As Browser = LogIn(user, pwd)
        b.Get("Appfunc/rcFrame.aspx?repref=5&flag=B")
        b.Get("Appfunc/rcHead.aspx")
        Return b
    End Function

    ''' <summary>The grid row holding rowText, "" when there is none.</summary>
    Private Shared Function Row(ByVal page As String, ByVal rowText As String) As String
        For Each m As Match In Regex.Matches(page, "<tr[^>]*>.*?</tr>", RegexOptions.Singleline)
            If m.Value.Contains(rowText) Then Return m.Value
        Next
        Return ""
    End Function

    ''' <summary>The postback target of the link with that text in the grid row holding rowText.</summary>
    Private Shared Function RowLink(ByVal page As String, ByVal rowText As String, ByVal linkText As String) As String
        Return Regex.Match(Row(page, rowText), "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)""[^>]*>" & linkText & "<").Groups(1).Value
    End Function

    <Fact>
    Public Sub TemplateFrameShowsTheNameTheRightsAndTheFirstTab()
        Dim b As Browser = LogIn("admin", "admin123")
        Assert.Contains("<frame name=""rcList""", b.Get("Appfunc/rcFrame.aspx?repref=5&flag=B"))
        Dim page As String = b.Get("Appfunc/rcHead.aspx")
        Assert.Contains("<b id=""rptName"">Purchase request</b>", page)
        Assert.Contains("id=""btnAdd""", page)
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
        Assert.Contains("<a href=""main.aspx?repref=5&amp;rcId=9&amp;flag=B&amp;aepUrl=rcFrame.aspx&amp;isReadOnly=0"" target=""_parent"">Edit</a>", page)
        Assert.DoesNotContain(">Edit<", Row(page, "Laptop for Bob"))
        page = b.Get("Appfunc/rptCond.aspx")
        page = b.PostBack(page, "Appfunc/rptCond.aspx", "cbofiller", "3", "cbofillDept", "All", "txtrepName", "", "txtkeywords", "",
                          "txtfillTime1", "2024-05-01", "txtfillTime2", "2024-06-12", "btnQry", "Query")
        Assert.EndsWith("/Appfunc/rptQuery.aspx?ifHasCond=1", b.LastUrl)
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
        Assert.DoesNotContain("alert(", page)
    End Sub

    <Fact>
    Public Sub ALockedCaseCanNoLongerBeChangedOrDeleted()
        Dim a As Browser = InFrame("admin", "admin123")
        Dim page As String = a.Get("Appfunc/rptQuery.aspx")
        page = a.PostBack(page, "Appfunc/rptQuery.aspx", "__EVENTTARGET", RowLink(page, "Whiteboard", "Lock"))
        Assert.Contains(">Unlock<", Row(page, "Whiteboard"))
        page = InFrame("bob", "bob123").Get("Appfunc/rptQuery.aspx")
        Assert.Contains("<td>Locked</td>", Row(page, "Whiteboard"))
        Assert.DoesNotContain(">Delete<", Row(page, "Whiteboard"))
    End Sub
End Class
