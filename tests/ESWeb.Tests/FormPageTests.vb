Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The form page (Appfunc/main.aspx) over the stand-in's workbook of "Purchase request" (template 5,
''' stubs/data/workbooks.xml and workflow.xml): cell C3 Amount, C4 the tax rate (20), C5 the
''' total (C3*(100+C4)/100, red over 1000), C8 the locked currency (EUR), sheet 2 the request's lines (a table of 3 rows, grown
''' for case 1's 4 lines).
''' </summary>
<Collection("site")>
Public Class FormPageTests

    ''' <summary>The text and attributes of the cell at row r, column c of sheet n.</summary>
    Friend Shared Function Cell(ByVal page As String, ByVal n As Integer, ByVal r As Integer, ByVal c As Integer) As String
        ' The non-greedy match stops at the sheet's own closing tag, so the cells of later grids
        ' are not taken in, and Singleline lets the dot cross line breaks. The closing quote after
        ' the number keeps Grid1 from matching Grid10.
        Dim grid As String = Regex.Match(page, "<table id=""Grid" & n & """.*?</table>", RegexOptions.Singleline).Value
        ' x carries the row and y the column. The match runs from the cell's opening tag through
        ' its text up to the next tag, so callers test attributes with Matches and the shown text
        ' with EndsWith. A missing cell gives "". For example, Cell(page, 0, 5, 3) is row 5,
        ' column 3 of Grid0, the total C5.
        Return Regex.Match(grid, "<td x=""" & r & """ y=""" & c & """[^>]*>[^<]*").Value
    End Function

    <Fact>
    Public Sub ProcessInTheToDoListOpensTheCaseAtItsTaskForEditing()
        Dim b As Browser = LogIn("alice")
        Dim page As String = b.Get("main/todolist.aspx")
        ' The case may sit on the to-do list's second page, so the page number is posted back with
        ' Go before the row is searched for.
        If Not page.Contains("Laptop for Bob") Then page = b.PostBack(page, "main/todolist.aspx", "txtCurPage", "2", "btnGo", "Go")
        ' First throws when no row names the case, so the test fails here rather than at a later
        ' assert.
        Dim row As String = Regex.Matches(page, "<tr[^>]*>.*?</tr>", RegexOptions.Singleline).Cast(Of Match).First(Function(m) m.Value.Contains("Laptop for Bob")).Value
        ' The Process link's postback target is HTML-encoded inside its href, with &#39; for the
        ' quotes; posting it as __EVENTTARGET acts as the click.
        page = b.PostBack(page, "main/todolist.aspx", "__EVENTTARGET", Regex.Match(row, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)""[^>]*>Process<").Groups(1).Value)
        Assert.Contains("ES.ActiveBook.readonly = false;", page)
        Assert.Contains("ES.ActiveBook.taskName = ""Approve"";", page)
        ' Input cells carry s="0" and locked ones s="-1", as the new-case test shows, so this
        ' checks that the description is editable at the Approve task.
        Assert.Matches("s=""0""[^>]*>Laptop&nbsp;for&nbsp;Bob$", Cell(page, 0, 2, 3))
        Assert.EndsWith(">1,200.00", Cell(page, 0, 3, 3))
        ' Worked example: 1,200.00 at a rate of 20 gives 1200*(100+20)/100 = 1,440.00, which is
        ' above 1000 and so gets the xlOver class.
        Assert.Matches("s=""-1""[^>]*class=""xlOver""[^>]*>1,440.00$", Cell(page, 0, 5, 3))
        Assert.EndsWith(">Laptop", Cell(page, 1, 2, 2))
        Assert.EndsWith(">Docking&nbsp;station", Cell(page, 1, 3, 2))
        ' Row 5 is the fourth line, past the three rows the table starts with, and it still has
        ' s="0".
        Assert.Matches("s=""0""[^>]*>Mouse$", Cell(page, 1, 5, 2))
        ' Opening the task lists it on the Doing page. After index.aspx is visited, a new login of
        ' the same user no longer shows it there.
        Assert.Contains("Approve", b.Get("Appfunc/Doing.aspx"))
        b.Get("index.aspx")
        Assert.DoesNotContain("Approve", LogIn("alice").Get("Appfunc/Doing.aspx"))
    End Sub

    <Fact>
    Public Sub NewCaseShowsBothSheetsWithFormatsLockAndTheFormulaComputed()
        Dim page As String = LogIn("alice").Get("Appfunc/main.aspx?repref=5&isReadOnly=0")
        Assert.Matches("(?s)onclick=""jscript:clkSheet\(0,1\);""[^>]*>Request<.*onclick=""jscript:clkSheet\(1,1\);""[^>]*>Lines<", page)
        ' On a new case, Amount holds a single space, and both input cells carry bt="1".
        Assert.Matches("class=""xlInput"" s=""0"" bt=""1""[^>]*> $", Cell(page, 0, 3, 3))
        Assert.Matches("class=""xlInput"" s=""0"" bt=""1""[^>]*>20$", Cell(page, 0, 4, 3))
        Assert.Matches("class=""xlLocked""[^>]*s=""-1""[^>]*>EUR$", Cell(page, 0, 8, 3))
        ' With Amount empty, the total still computes and shows 0.00.
        Assert.Matches("class=""xlTotal""[^>]*>0.00$", Cell(page, 0, 5, 3))
        ' Cell C7 names its option list, priority, whose values appear in the ops script below as
        ' escaped JSON; the supplier list is empty.
        Assert.Contains("sn=""priority""", Cell(page, 0, 7, 3))
        Assert.Contains("ops=eval(""({\""supplier\"":[],\""priority\"":[\""Low\"",\""Normal\"",\""High\""]})"");", page)
        Assert.Contains("ES.ActiveBook.readonly = false;", page)
        Assert.Contains("""hidCssFile1"" type=""hidden"" value=""5.1.css""", page)
    End Sub

    <Fact>
    Public Sub SavedCaseWithFlagRIsReadOnlyAndKeptOnPostBack()
        Dim b As Browser = LogIn("alice")
        ' flag=R opens saved case 2 read-only, even though isReadOnly=0 is also passed.
        Dim page As String = b.Get("Appfunc/main.aspx?repref=5&rcId=2&flag=R&isReadOnly=0")
        Assert.Contains("ES.ActiveBook.readonly = true;", page)
        Assert.Matches("s=""-1""[^>]*>Office&nbsp;chairs$", Cell(page, 0, 2, 3))
        ' In read-only mode no cell on the page carries s="0".
        Assert.DoesNotContain("s=""0""", page)
        ' The button-state script lists the save button as hidden.
        Assert.Contains("\""btnSave\"":\""hidden\""", page)
        ' Posting txtCurSheet=1 switches to the lines sheet. The same case stays loaded, as the
        ' Chair line shows, and the hidden field echoes the sheet number.
        page = b.PostBack(page, "Appfunc/main.aspx?repref=5&rcId=2&flag=R&isReadOnly=0", "txtCurSheet", "1", "txtCurBtn", "1")
        Assert.EndsWith(">Chair", Cell(page, 1, 2, 2))
        Assert.Contains("id=""txtCurSheet"" type=""hidden"" value=""1""", page)
    End Sub

    <Fact>
    Public Sub UnknownTemplateShowsTheErrorPage()
        ' An unknown template redirects to the error page, with the message URL-encoded so that
        ' spaces become +.
        Assert.Contains("showError.aspx?errMessage=No+template+99&errNumber=46", LogIn("alice").Get("Appfunc/main.aspx?repref=99"))
    End Sub

    <Fact>
    Public Sub ClientScriptHoldsWhatThePageCalls()
        Dim b As Browser = LogIn("alice")
        Dim page As String = b.Get("Appfunc/main.aspx?repref=5&isReadOnly=0")
        Dim script As String = b.Get("Appfunc/main.js")
        ' Function names are taken from jscript: handlers and from the first call right after a
        ' script tag opens; the HashSet drops repeats.
        Dim called As New HashSet(Of String)(Regex.Matches(page, "(?:jscript:|<script[^>]*>\s*)(\w+)\(", RegexOptions.IgnoreCase).Cast(Of Match).Select(Function(m) m.Groups(1).Value))
        ' The three expected names must be among those found, so a regex that matched nothing
        ' cannot pass the loop below unnoticed.
        Assert.Superset(New HashSet(Of String) From {"clkSheet", "clkSheetPos", "addServerProperties"}, called)
        For Each f As String In called
            ' Each function the page calls must be defined in main.js.
            Assert.Contains("function " & f & "(", script)
        Next
        ' [^;]* keeps the match inside the one statement that declares ES.
        Assert.Matches("var ES = \{[^;]*ActiveBook", script)
        Assert.Contains("var dirtyBuffer = {", script)
    End Sub
End Class
