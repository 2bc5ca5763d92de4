Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Saving the form page: verify.aspx writes the typed cells into the book and checks them, the save
''' dialog preSave.aspx saves the case with the next task's work items, a draft, or sends a work item
''' back, and RequestUrl/preSaveByXl.aspx takes the spreadsheet client's record. Gary fills Purchase
''' requests (template 5: Subject required and the case's description, Amount a number) and sends
''' them to Fiona (user 21), so the lists of the sample users stay as the other tests know them.
''' </summary>
<Collection("site")>
Public Class SaveTests
    ''' <summary>
    ''' Drives the saving of the form page over HTTP. Each test logs in and opens a new form through
    ''' Appfunc/main.aspx. SaveUrl takes the save dialog URL out of that page, Verify posts typed
    ''' cells under the URL's k value, and PreSave opens the dialog for one button. Every later step
    ''' depends on that URL, since its k and wiId query values are read back out of it. Find and
    ''' Process page through the to-do and have-done grids to reach a case again by its subject. Rm
    ''' reads the site's own message resources, so assertions follow its text.
    ''' </summary>
    Private Shared ReadOnly Rm As New Resources.ResourceManager("ESWeb.res", GetType(ESWeb.Global).Assembly)

    ''' <summary>The form page's save dialog URL (ES.ActiveBook.saveUrl), from the site's root.</summary>
    Friend Shared Function SaveUrl(ByVal page As String) As String
        Return Regex.Match(page, "ES.ActiveBook.saveUrl = ""\.\./([^""]*)""").Groups(1).Value.Replace("\u0026", "&")
    End Function

    ''' <summary>A new Purchase request with Subject subject typed in and checked; its save dialog URL.</summary>
    Private Shared Function NewCase(ByVal b As Browser, ByVal subject As String, Optional ByVal nullCheck As Boolean = True) As String
        ' The typed cells are Subject at t 0, row 2, column 3; Amount 8 at t 0, row 3, column 3;
        ' and one Lines row of Pens and 3 at t 1. Verify must answer isOk true before the URL is
        ' returned, so every caller starts from a book that passed its checks.
        Dim url As String = SaveUrl(b.Get("Appfunc/main.aspx?repref=5&isReadOnly=0"))
        Assert.Equal("{""isOk"":true}", Verify(b, url, "[{""t"":0,""r"":2,""c"":3,""v"":""" & subject & """},{""t"":0,""r"":3,""c"":3,""v"":""8""},{""t"":1,""r"":2,""c"":2,""v"":""Pens""},{""t"":1,""r"":2,""c"":3,""v"":""3""}]", nullCheck))
        Return url
    End Function

    ''' <summary>Posts typed cells ({t, r, c, v} as the client's dirty buffer) of the book to verify.aspx.</summary>
    Friend Shared Function Verify(ByVal b As Browser, ByVal saveUrl As String, ByVal cells As String, Optional ByVal nullCheck As Boolean = True) As String
        Dim data As New Dictionary(Of String, String) From {{"data", cells}}
        ' Only a False nullCheck adds the verifynull field; the default posts the data alone.
        If Not nullCheck Then data("verifynull") = "false"
        ' verify.aspx is addressed by the same k value as the save dialog, read from its query
        ' string; if there is no k, an empty k is sent.
        Return b.Post("Appfunc/verify.aspx?k=" & Regex.Match(saveUrl, "[?&]k=([^&]*)").Groups(1).Value, data)
    End Function

    ''' <summary>The save dialog for that button; with a participant, its Save clicked with him chosen.</summary>
    Friend Shared Function PreSave(ByVal b As Browser, ByVal saveUrl As String, ByVal submit As String, Optional ByVal participant As String = Nothing) As String
        ' submit names the dialog button the action is for: btnSave, btnSaveTempWi or btnUntreadWi
        ' in these tests.
        Dim url As String = saveUrl & "&submit=" & submit
        Dim page As String = b.Get(url)
        ' An empty-string participant still posts Save back, which is how the first test gets the
        ' dialog's refusal; Nothing only opens the dialog.
        If participant IsNot Nothing Then page = b.PostBack(page, url, "GridUser$ctl01$txtUser", participant, "btnSave", "Save")
        Return page
    End Function

    ''' <summary>The page of a list (to-do, have-done) that shows text, "" when no page does.</summary>
    Private Shared Function Find(ByVal b As Browser, ByVal url As String, ByVal text As String) As String
        Dim page As String = b.Get(url)
        ' Starts at 2 because the first Get already shows page 1, so at most 49 further pages are
        ' tried.
        For i As Integer = 2 To 50
            If page.Contains(text) Then Return page
            Dim cur As String = Regex.Match(page, "id=""lblCurPage"">(\d+)<").Groups(1).Value
            page = b.PostBack(page, url, "txtCurPage", CStr(i), "btnGo", "Go")
            ' The grid keeps a too-large page number at its last page (the work-list test sees 99
            ' shown as 2), so an unchanged lblCurPage means the end was reached.
            If Regex.Match(page, "id=""lblCurPage"">(\d+)<").Groups(1).Value = cur Then Exit For
        Next
        ' Checked once more, because the loop can end on a page it has just posted back without
        ' testing it.
        Return If(page.Contains(text), page, "")
    End Function

    ''' <summary>
    ''' Gives the first grid row holding text, tags included. Singleline lets .*? span line breaks,
    ''' and First throws when no row holds the text.
    ''' </summary>
    Private Shared Function Row(ByVal page As String, ByVal text As String) As String
        Return Regex.Matches(page, "<tr[^>]*>.*?</tr>", RegexOptions.Singleline).Cast(Of Match).First(Function(m) m.Value.Contains(text)).Value
    End Function

    ''' <summary>Process on the to-do list's row of text: the form page at the work item.</summary>
    Private Shared Function Process(ByVal b As Browser, ByVal text As String) As String
        Dim page As String = Find(b, "main/todolist.aspx", text)
        ' The Process link's __doPostBack target is posted as __EVENTTARGET, as the link's script
        ' would submit the form.
        Return b.PostBack(page, "main/todolist.aspx", "__EVENTTARGET", Regex.Match(Row(page, text), "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)""[^>]*>Process<").Groups(1).Value)
    End Function

    ''' <summary>
    ''' Spaces become &amp;nbsp; as on the rendered pages, so Contains can match the message.
    ''' </summary>
    Private Shared Function Msg(ByVal key As String) As String
        Return Rm.GetString(key).Replace(" ", "&nbsp;")
    End Function

    <Fact>
    Public Sub SavedCaseIsFoundInTheReportListAndReopensWithItsValues()
        Dim b As Browser = LogIn("gary")
        Dim subject As String = "Saved " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim url As String = NewCase(b, subject)
        ' With an empty participant, the dialog must name the Approve task and refuse without
        ' answering its parent frame; only with user 21 chosen does handleSaveResponse appear.
        Dim page As String = PreSave(b, url, "btnSave", "")
        Assert.Contains(">Approve</span>", page)
        Assert.Contains("showError.aspx?errMessage=Choose+the+participants+of+Approve.", page)
        Assert.DoesNotContain("parent.handleSaveResponse(", page)
        Assert.Contains("parent.handleSaveResponse(", PreSave(b, url, "btnSave", "21"))
        ' The log is filtered by the subject as description, so only this run's save row can
        ' match.
        Assert.Contains("<td>Web - Save</td><td>" & subject & "</td>", b.Get("Appfunc/log.aspx?type=1&operator=&desc=" & Uri.EscapeDataString(subject) & "&rtid=5&startdate=&enddate="))
        b.Get("Appfunc/rcFrame.aspx?repref=5")
        page = b.Get("Appfunc/rptCond.aspx")
        ' The condition form is queried by keyword with filler -1 and All departments; the rcId in
        ' the matching row then reopens the case with flag R.
        page = b.PostBack(page, "Appfunc/rptCond.aspx", "cbofiller", "-1", "cbofillDept", "All", "txtrepName", "", "txtkeywords", subject,
                          "txtfillTime1", "", "txtfillTime2", "", "btnQry", "Query")
        Dim rcId As String = Regex.Match(Row(page, subject), "rcId=(\d+)").Groups(1).Value
        page = b.Get("Appfunc/main.aspx?repref=5&rcId=" & rcId & "&flag=R")
        ' Values come back rendered: spaces become &nbsp;, and the amount 8 typed earlier shows as
        ' 8.00.
        Assert.EndsWith(">" & subject.Replace(" ", "&nbsp;"), FormPageTests.Cell(page, 0, 2, 3))
        Assert.EndsWith(">8.00", FormPageTests.Cell(page, 0, 3, 3))
        Assert.EndsWith(">Pens", FormPageTests.Cell(page, 1, 2, 2))
        Assert.EndsWith(">3", FormPageTests.Cell(page, 1, 2, 3))
    End Sub

    <Fact>
    Public Sub EmptyRequiredCellAndTextInANumberCellAreRefusedWithTheirCells()
        Dim b As Browser = LogIn("gary")
        Dim url As String = SaveUrl(b.Get("Appfunc/main.aspx?repref=5&isReadOnly=0"))
        ' Only Amount is typed, as text, so two cells must be refused: the empty Subject in row 2
        ' and the text in row 3.
        Dim reply As String = Verify(b, url, "[{""t"":0,""r"":3,""c"":3,""v"":""abc""}]")
        Assert.Contains("""isOk"":false", reply)
        ' Each {...} object of the reply becomes its string fields as sorted key=value pairs, so
        ' field order does not matter, e.g. {"t":"0","r":"3","c":"3","err":"#"} becomes "c=3 err=#
        ' r=3 t=0".
        Dim errs As String() = Regex.Matches(reply, "\{[^{}]*\}").Cast(Of Match).Select(Function(m) String.Join(" ",
            Regex.Matches(m.Value, """(\w+)"":""([^""]*)""").Cast(Of Match).Select(Function(x) x.Groups(1).Value & "=" & x.Groups(2).Value).OrderBy(Function(s) s))).ToArray()
        ' * goes with the empty required Subject and # with the text in the number cell; both
        ' lists are sorted, so reply order does not matter either.
        Assert.Equal(New String() {"c=3 err=# r=3 t=0", "c=3 err=* r=2 t=0"}, errs.OrderBy(Function(s) s).ToArray())
        Assert.Contains("C2&nbsp;" & Msg("00415"), reply)
        Assert.Contains("C3&nbsp;" & Msg("00416"), reply)
        ' With nullCheck off, an empty buffer is still refused, while a single number in Amount
        ' passes on the same dialog URL.
        Assert.Contains("""isOk"":false", Verify(b, url, "[]", False))
        Assert.Equal("{""isOk"":true}", Verify(b, url, "[{""t"":0,""r"":3,""c"":3,""v"":""5""}]", False))
        ' A Lines row typed beside an empty Subject: Subject is still the one cell refused.
        reply = Verify(b, SaveUrl(b.Get("Appfunc/main.aspx?repref=5&isReadOnly=0")), "[{""t"":1,""r"":2,""c"":2,""v"":""Pens""}]")
        Assert.Contains("C2&nbsp;" & Msg("00415"), reply)
    End Sub

    <Fact>
    Public Sub SubmittedCaseReachesTheParticipantWhoSendsItBack()
        Dim gary As Browser = LogIn("gary")
        Dim subject As String = "Submitted " & Guid.NewGuid().ToString("N").Substring(0, 6)
        PreSave(gary, NewCase(gary, subject), "btnSave", "21")
        Dim fiona As Browser = LogIn("fiona")
        ' Process finds the item on the participant's to-do list, so the earlier save must have
        ' sent it there.
        Dim page As String = Process(fiona, subject)
        Assert.Contains("ES.ActiveBook.taskName = ""Approve"";", page)
        ' The dialog settings sit as escaped JSON inside script, hence the \" in the pattern; the
        ' send-back button must not be hidden for this task.
        Assert.DoesNotContain("btnUntreadWi\"":\""hidden", page)
        Dim url As String = SaveUrl(page)
        ' Amount is changed to 9 before the item is sent back; the filler's reopened form must
        ' show it as 9.00.
        Assert.Equal("{""isOk"":true}", Verify(fiona, url, "[{""t"":0,""r"":3,""c"":3,""v"":""9""}]", False))
        Assert.Contains(Msg("00317"), PreSave(fiona, url, "btnUntreadWi"))
        ' After the send-back, the case is at Fill in on the filler's list, is gone from the
        ' participant's, and shows as Approve in the participant's have-done list.
        Assert.Contains("<td>Fill in</td>", Row(Find(gary, "main/todolist.aspx", subject), subject))
        Assert.Equal("", Find(fiona, "main/todolist.aspx", subject))
        Assert.Contains("<td>Approve</td>", Row(Find(fiona, "Appfunc/haveDone.aspx", subject), subject))
        Assert.EndsWith(">9.00", FormPageTests.Cell(Process(gary, subject), 0, 3, 3))
    End Sub

    <Fact>
    Public Sub DraftKeepsTheWorkItemInTheFillersToDoList()
        Dim b As Browser = LogIn("gary")
        Dim subject As String = "Draft " & Guid.NewGuid().ToString("N").Substring(0, 6)
        ' The draft is saved with the null check off, and the dialog must show resource message
        ' 00316.
        Assert.Contains(Msg("00316"), PreSave(b, NewCase(b, subject, False), "btnSaveTempWi"))
        Assert.Contains("<td>Fill in</td>", Row(Find(b, "main/todolist.aspx", subject), subject))
        ' The draft is reopened through Process and saved as a draft again; the work item must
        ' still be at Fill in.
        Dim url As String = SaveUrl(Process(b, subject))
        Assert.Contains(Msg("00316"), PreSave(b, url, "btnSaveTempWi"))
        Assert.Contains("<td>Fill in</td>", Row(Find(b, "main/todolist.aspx", subject), subject))
    End Sub

    <Fact>
    Public Sub SpreadsheetClientsRecordBecomesTheBooksAndIsSaved()
        Dim b As Browser = LogIn("gary")
        Dim subject As String = "Sheet " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim url As String = SaveUrl(b.Get("Appfunc/main.aspx?repref=5&isReadOnly=0"))
        ' The record gives the template (ti 5), the new work item's wiId taken from the dialog URL
        ' and an empty i; field 1 holds the subject and field 2 the amount 7.
        Dim rc As String = "<rc i="""" ti=""5"" wi=""" & Regex.Match(url, "wiId=(\d+)").Groups(1).Value & """ tki=""1""><d><t i=""1""><r n=""1"">" &
            "<f i=""1"" v=""" & subject & """ bt=""0""/><f i=""2"" v=""7"" bt=""1""/></r></t></d></rc>"
        ' The record travels encrypted by the calculator library's EncryptMessage as the data form
        ' field.
        Dim data As New Dictionary(Of String, String) From {{"data", New ESCalculator.Calculator().EncryptMessage(rc, "CHANGEME")}}
        ' The reply is JSON inside script, so its quotes arrive escaped.
        Assert.Contains("isOk\"":true", b.Post("RequestUrl/preSaveByXl.aspx?k=" & Regex.Match(url, "[?&]k=([^&]*)").Groups(1).Value, data))
        ' With aepUrl=saveByXl.aspx, the dialog's response must point to that page; the draft
        ' button leaves the item on the to-do list, so Process can reopen it.
        Assert.Contains("parent.handleSaveResponse(""saveByXl.aspx?", PreSave(b, url & "&aepUrl=saveByXl.aspx", "btnSaveTempWi"))
        Assert.EndsWith(">7.00", FormPageTests.Cell(Process(b, subject), 0, 3, 3))
    End Sub

    <Fact>
    Public Sub TemplateWithoutWorkflowSavesAtOnceWithThePeriodOfItsCycle()
        Dim b As Browser = LogIn("gary")
        ' Template 2 has no workflow, so a plain Save with no participant is answered at once.
        Dim url As String = SaveUrl(b.Get("Appfunc/main.aspx?repref=2&isReadOnly=0"))
        Assert.Equal("{""isOk"":true}", Verify(b, url, "[{""t"":0,""r"":2,""c"":3,""v"":""Gary""},{""t"":0,""r"":3,""c"":3,""v"":""3""}]"))
        Assert.Contains("parent.handleSaveResponse(", PreSave(b, url, "btnSave"))
        b.Get("Appfunc/rcFrame.aspx?repref=2")
        ' The period column must show the current year and month, so the expected text depends on
        ' the day of the run.
        Assert.Matches("<td>" & Today.ToString("yyyy-MM") & "</td><td>Gary Hall</td>", b.Get("Appfunc/rptQuery.aspx"))
    End Sub

    <Fact>
    Public Sub PeriodFollowsTheCycleFromTheFirstMonthAndTheAccountingDay()
        ' b, e, info and desc are filled by each call; only info (begin,end) and desc are read
        ' back.
        Dim b, e, info, desc As String
        ' Each call's period is compared with fixed dates; this one must give 2026-07-01 to
        ' 2026-09-30 and a description of the year plus resource 00133.
        ESWeb.inc.pubfunc.TimeCombiner(Rm, 3, 4, 1, 2026, 1, 2, 5, 1, 1, Nothing, 1, 0, b, e, info, desc)
        Assert.Equal("2026-07-01,2026-09-30", info)
        Assert.Equal("2026 " & Rm.GetString("00133"), desc)
        ESWeb.inc.pubfunc.TimeCombiner(Rm, 4, 1, 26, 2026, 1, 1, 3, 1, 1, Nothing, 1, 0, b, e, info, desc)
        Assert.Equal("2026-03-26,2026-04-25", info)
        ESWeb.inc.pubfunc.TimeCombiner(Rm, 6, 1, 1, 2026, 1, 1, 2, 1, 3, Nothing, 1, 0, b, e, info, desc)
        Assert.Equal("2026-02-21,2026-02-28", info)
        ' This call also passes the week's Monday from getMonday, and the period must run from
        ' that Monday to the given day.
        ESWeb.inc.pubfunc.TimeCombiner(Rm, 7, 1, 1, 2026, 1, 1, 12, 1, 1, ESWeb.inc.pubfunc.getMonday(#12/20/2026#), 1, 0, b, e, info, desc)
        Assert.Equal("2026-12-14,2026-12-20", info)
    End Sub
End Class
