Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The form page's dialogs over Purchase request (template 5, stubs/data/picks.xml): pictures and
''' links of cells (FileUpload, framed by insertPic; delFile), the pick list of the reference table
''' Suppliers (popupList), the category tree (Scratch), the link field that opens the request whose
''' subject it holds (RequestUrl/openLink) and the print options.
''' </summary>
<Collection("site")>
Public Class CellPickerTests
    ''' <summary>
    ''' Bytes uploaded as the picture in the first test and later compared whole with what chart/
    ''' serves, so the server must store them unchanged.
    ''' </summary>
    Private Shared ReadOnly Png() As Byte = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8BQDwAEhQGAhKmMIQAAAABJRU5ErkJggg==")

    ''' <summary>A new Purchase request opened for editing by user; k gets its book's key, saveUrl its save dialog's URL.</summary>
    Private Shared Function NewCase(ByVal user As String, ByRef k As String, Optional ByRef saveUrl As String = Nothing) As Browser
        Dim b As Browser = LogIn(user)
        Dim page As String = b.Get("Appfunc/main.aspx?repref=5&isReadOnly=0")
        ' The book's key comes from the hidden hidCssFile input. Every later dialog URL and the
        ' verify post pass it as k, so the server finds this case's book.
        k = Regex.Match(page, "id=""hidCssFile"" type=""hidden"" value=""([^""]*)""").Groups(1).Value
        saveUrl = Regex.Match(page, "ES.ActiveBook.saveUrl = ""\.\./([^""]*)""").Groups(1).Value.Replace("\u0026", "&")
        Return b
    End Function

    ''' <summary>The upload dialog's form posted back as the browser sends it (multipart), with a file or a web link; its script.</summary>
    Private Shared Function Upload(ByVal b As Browser, ByVal k As String, ByVal op As String, ByVal token As String, ByVal fileName As String, ByVal data() As Byte, Optional ByVal url As String = "") As String
        ' The same path serves the GET that yields the form and the POST that submits it. The
        ' token pairs an upload id with the cell, as in p1a2b3c4|0-12-3 for sheet 0, row 12,
        ' column 3.
        Dim path As String = "Appfunc/FileUpload.aspx?k=" & Uri.EscapeDataString(k) & "&op=" & op & "&p=" & Uri.EscapeDataString(token)
        Dim page As String = b.Get(path)
        ' A fresh 32-hex-digit boundary is used so it does not occur in the field values or the
        ' file bytes, and the parts split cleanly.
        Dim bound As String = Guid.NewGuid().ToString("N"), body As New MemoryStream
        ' __VIEWSTATE is copied from the GET so the postback is accepted. OpType and ExtraParas
        ' repeat the query's op and token, and hidUrl carries the web link, which is empty for
        ' file uploads.
        Dim fields As New Dictionary(Of String, String) From {{"__VIEWSTATE", Regex.Match(page, "id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value},
            {"OpType", op}, {"ExtraParas", token}, {"hidUrl", url}}
        For Each f As KeyValuePair(Of String, String) In fields
            ' Each plain field is a part of its own: the boundary line, a Content-Disposition
            ' header, a blank line, the value and a CRLF.
            Dim part() As Byte = Encoding.UTF8.GetBytes("--" & bound & vbCrLf & "Content-Disposition: form-data; name=""" & f.Key & """" & vbCrLf & vbCrLf & f.Value & vbCrLf)
            body.Write(part, 0, part.Length)
        Next
        ' The file part comes last, headed like a browser's file input named File1. For InsertLink
        ' the name and bytes are empty, but the part is still sent.
        Dim head() As Byte = Encoding.UTF8.GetBytes("--" & bound & vbCrLf & "Content-Disposition: form-data; name=""File1""; filename=""" & fileName & """" & vbCrLf &
                                                   "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
        body.Write(head, 0, head.Length)
        body.Write(data, 0, data.Length)
        ' The CRLF ends the file's bytes, and the boundary followed by -- closes the body.
        Dim tail() As Byte = Encoding.UTF8.GetBytes(vbCrLf & "--" & bound & "--" & vbCrLf)
        body.Write(tail, 0, tail.Length)
        ' The request is built by hand so the body and the multipart content type can be set.
        ' Sharing b.Cookies keeps it in the logged-in session that owns book k.
        Dim req As HttpWebRequest = CType(WebRequest.Create(New Uri(New Uri(Site.Root), path)), HttpWebRequest)
        req.CookieContainer = b.Cookies
        req.Method = "POST"
        req.ContentType = "multipart/form-data; boundary=" & bound
        Using s As Stream = req.GetRequestStream()
            body.WriteTo(s)
        End Using
        Using resp As WebResponse = req.GetResponse(), r As New StreamReader(resp.GetResponseStream())
            ' Only the first inline script of the reply is returned, and it is empty if there is
            ' none. The tests compare it with the feedback call that names the stored file.
            Return Regex.Match(r.ReadToEnd(), "<script language=""javascript"">(.*?)</script>").Groups(1).Value
        End Using
    End Function

    ''' <summary>The markup of the cell at row r, column 3 of the sheet Request.</summary>
    Private Shared Function Cell(ByVal page As String, ByVal r As Integer) As String
        ' The match is lazy up to the first closing td, and Singleline lets it cross line breaks.
        ' It gives an empty string when the row has no such cell, so the asserts on it then fail.
        Return Regex.Match(page, "<td x=""" & r & """ y=""3""[^>]*>.*?</td>", RegexOptions.Singleline).Value
    End Function

    <Fact>
    Public Sub PictureFileAndWebLinkStayWithTheSavedCaseAndTheDeletedPictureIsGone()
        ' The 8-character id makes this run's stored names and its searchable subject unique, so
        ' repeated runs don't collide in chart/ or in the case query.
        Dim k As String = Nothing, url As String = Nothing, b As Browser = NewCase("gary", k, url), id As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The stored name is the token's id, an underscore and the uploaded name, so p1a2b3c4 with
        ' dot.png gives p1a2b3c4_dot.png. A web link keeps just the id and echoes its URL.
        Assert.Equal("feedback("""", ""p" & id & "_dot.png"", ""InsertImage"",""dot.png"");", Upload(b, k, "InsertImage", "p" & id & "|0-12-3", "dot.png", Png))
        Assert.Equal("feedback("""", ""f" & id & "_notes.txt"", ""InsertFile"",""notes.txt"");", Upload(b, k, "InsertFile", "f" & id & "|0-13-3", "notes.txt", Encoding.UTF8.GetBytes("notes")))
        Assert.Equal("feedback("""", ""w" & id & """, ""InsertLink"", ""https://example.org/"");", Upload(b, k, "InsertLink", "w" & id & "|0-14-3", "", New Byte() {}, "https://example.org/"))
        ' Rows 12 to 14 of column 3 hold the upload ids, not the file names. Row 2 holds the
        ' subject that the query below searches for.
        Dim cells As String = "[{""t"":0,""r"":2,""c"":3,""v"":""Files " & id & """},{""t"":0,""r"":3,""c"":3,""v"":""8""},{""t"":0,""r"":12,""c"":3,""v"":""p" & id &
            """},{""t"":0,""r"":13,""c"":3,""v"":""f" & id & """},{""t"":0,""r"":14,""c"":3,""v"":""w" & id & """}]"
        ' verify must answer isOk true for book k before the save dialog is posted.
        Assert.Equal("{""isOk"":true}", b.Post("Appfunc/verify.aspx?k=" & Uri.EscapeDataString(k), New Dictionary(Of String, String) From {{"data", cells}}))
        url &= "&submit=btnSave"
        ' The save dialog posts back as its Save button with the user grid field set to 21. Its
        ' reply calls handleSaveResponse in the parent page.
        Assert.Contains("parent.handleSaveResponse(", b.PostBack(b.Get(url), url, "GridUser$ctl01$txtUser", "21", "btnSave", "Save"))
        b.Get("Appfunc/rcFrame.aspx?repref=5")
        ' The keyword is this run's unique subject, so the first rcId in the result page is the
        ' case just saved.
        Dim page As String = b.PostBack(b.Get("Appfunc/rptCond.aspx"), "Appfunc/rptCond.aspx", "cbofiller", "-1", "cbofillDept", "All", "txtrepName", "",
                                         "txtkeywords", "Files " & id, "txtfillTime1", "", "txtfillTime2", "", "btnQry", "Query")
        page = b.Get("Appfunc/main.aspx?repref=5&flag=R&rcId=" & Regex.Match(page, "rcId=(\d+)").Groups(1).Value)
        ' Uploads are served from chart/ under their stored names. The picture cell shows an img,
        ' the file cell a link titled with the original name, and the web link cell a link to the
        ' URL itself.
        Assert.Contains("src='../chart/p" & id & "_dot.png'", Cell(page, 12))
        Assert.Matches("href=""../chart/f" & id & "_notes.txt""[^>]*>notes.txt</a>", Cell(page, 13))
        Assert.Matches("href=""https://example.org/""[^>]*>https://example.org/</a>", Cell(page, 14))
        ' Fetched without the session's cookies, the picture must come back byte for byte.
        Assert.Equal(Png, New WebClient().DownloadData(Site.Root & "chart/p" & id & "_dot.png"))

        ' A second case re-uploads under the same id. DeleteImage then clears the cell and delFile
        ' removes the stored file, so the download fails and WebClient throws.
        b = NewCase("gary", k)
        Upload(b, k, "InsertImage", "p" & id & "|0-12-3", "dot.png", Png)
        Assert.Equal("{""isOk"":true}", b.Post("Appfunc/FileUpload.aspx?k=" & Uri.EscapeDataString(k), New Dictionary(Of String, String) From {{"OpType", "DeleteImage"}, {"ExtraParas", "p" & id & "|0-12-3"}}))
        Assert.Equal("{""isOk"":true,""bOk"":true}", b.Post("Appfunc/delFile.aspx", New Dictionary(Of String, String) From {{"sfN", "p" & id & "_dot.png"}}))
        Assert.Throws(Of WebException)(Function() New WebClient().DownloadData(Site.Root & "chart/p" & id & "_dot.png"))
    End Sub

    <Fact>
    Public Sub PickListHandsTwoCellsTheChosenRowAndItsSearchCanFindNothing()
        Dim k As String = Nothing, b As Browser = NewCase("alice", k)
        ' id=30 with name=supplier picks the reference list. t, r and c name the cell it was
        ' opened from: sheet 0, row 9, column 3.
        Dim url As String = "Appfunc/popupList.aspx?k=" & Uri.EscapeDataString(k) & "&id=30&paras=&taskname=&t=0&r=9&c=3&name=supplier"
        Dim page As String = b.Get(url)
        Assert.Matches("(?s)<td>Acme Office</td><td>555-0100</td>.*<td>Brightline Tech</td>.*<td>Coastal Paper</td>", page)
        ' In escaped JSON, the page lists the cells the chosen row fills: row 9 from column
        ' Supplier and row 10 from column Phone, both in column 3 of sheet 0.
        Assert.Contains("{\""txt\"":\""\"",\""c\"":\""3\"",\""t\"":\""0\"",\""r\"":\""9\"",\""v\"":\""Supplier\""},{\""txt\"":\""\"",\""c\"":\""3\"",\""t\"":\""0\"",\""r\"":\""10\"",\""v\"":\""Phone\""}", page)
        ' The search panel is opened by a postback naming btnShowSearch. Both searches below post
        ' back from this page.
        page = b.PostBack(page, url, "__EVENTTARGET", "btnShowSearch")
        ' s42_2 names the searched column. Only Brightline Tech contains york, so the record count
        ' is 1.
        Dim found As String = b.PostBack(page, url, "searchName0", "s42_2", "searchOp0", "Contains", "searchValue0", "york", "btnSearch", "Search")
        Assert.Contains("id=""lblRecordNum"">1<", found)
        Assert.Contains("<td>Brightline Tech</td>", found)
        ' This search starts again from the panel page, not from found. Nothing contains zzz, so
        ' the count is 0 and no row is listed.
        page = b.PostBack(page, url, "searchName0", "s40_2", "searchOp0", "Contains", "searchValue0", "zzz", "btnSearch", "Search")
        Assert.Contains("id=""lblRecordNum"">0<", page)
        Assert.DoesNotContain("<td>Acme Office</td>", page)
    End Sub

    <Fact>
    Public Sub TreePickerShowsTheTwoLevelTreeForLeavesOnly()
        Dim k As String = Nothing, b As Browser = NewCase("alice", k)
        ' The tree is opened for the cell at sheet 0, row 11, column 3, with an empty value, so
        ' nothing is preselected.
        Dim page As String = b.Get("Appfunc/Scratch.aspx?k=" & Uri.EscapeDataString(k) & "&id=32&paras=&taskname=&t=0&r=11&c=3&treename=category&value=")
        ' IT is a nonleaf node holding Laptops as a collapsed leaf. Stationery, with id 22, sits
        ' under a second branch.
        Assert.Contains("<a data-id=""1"" data-type=""nonleaf"" target="""">IT</a><ul><li class=""collapsed""><a data-id=""11"" data-type=""leaf"" target="""">Laptops</a>", page)
        Assert.Contains("<a data-id=""22"" data-type=""leaf"" target="""">Stationery</a>", page)
        Assert.Contains("initTree(true,false,0,0,0,'');", page)
    End Sub

    <Fact>
    Public Sub LinkFieldOpensTheRequestWhoseSubjectItHolds()
        Dim b As Browser = LogIn("alice")
        ' The request whose field 36 holds Monitors is opened: the cell at row 2, column 3 shows
        ' it, and the form posts back to case rcId 9 with flag B.
        Dim page As String = b.Get("RequestUrl/openLink.aspx?fld=36&v=Monitors")
        Assert.Matches("<td x=""2"" y=""3""[^>]*s=""0""[^>]*>Monitors</td>", page)
        Assert.Contains("action=""/Appfunc/main.aspx?repref=5&amp;rcId=9&amp;flag=B", page)
        ' An unmatched value and an unknown id both give only a script that closes the window.
        Assert.Equal("<script>window.opener=null;window.close()</script>", b.Get("RequestUrl/openLink.aspx?fld=36&v=Nobody"))
        Assert.Equal("<script>window.opener=null;window.close()</script>", b.Get("RequestUrl/openLink.aspx?id=99999"))
    End Sub

    <Fact>
    Public Sub PrintOptionsPrintTheFormWithTheChosenOptions()
        Dim b As Browser = LogIn("alice")
        ' The options page hands the chosen options to printBook in the window that opened it, and
        ' main.js defines that function.
        Dim page As String = b.Get("Appfunc/printoptions.aspx")
        Assert.Contains("<title>Print</title>", page)
        Assert.Contains("opener.printBook(", page)
        Assert.Contains("function printBook(opts)", b.Get("Appfunc/main.js"))
    End Sub
End Class
