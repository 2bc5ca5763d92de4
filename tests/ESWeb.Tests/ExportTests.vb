Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Exports and downloads: Appfunc/Export.aspx and RequestUrl/getExportUrl.aspx (a template's report
''' with its cases, for a user with the export right: alice, not bob), main/getDloadRtUrl.aspx (the
''' template tree's download), Appfunc/DownLoad.aspx with getFile.aspx, and Appfunc/DownLoadXL.aspx.
''' The files are SpreadsheetML written into chart/ and sent only to a request from a page.
''' </summary>
<Collection("site")>
Public Class ExportTests

    ''' <summary>
    ''' This is the folder the site serves as chart/. The tests write files there directly and check
    ''' what the pages leave behind.
    ''' </summary>
    Private Shared ReadOnly Chart As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../ESWeb/src/chart/")

    ''' <summary>
    ''' After logging in, rcFrame is opened for template 5 so the export and download pages work on
    ''' that template.
    ''' </summary>
    Private Shared Function LogIn(ByVal user As String) As Browser
        Dim b As Browser = Sessions.LogIn(user)
        b.Get("Appfunc/rcFrame.aspx?repref=5")
        Return b
    End Function

    <Fact>
    Public Sub ExportWritesTheCasesValuesForAUserWithTheRight()
        Dim b As Browser = LogIn("alice")
        Assert.Contains("Protect sheets", b.Get("Appfunc/Export.aspx?s=1"))
        ' getExportUrl writes the export into chart/ and answers its URL in sRturl. The sPath
        ' given here is shown again on Export.aspx afterwards.
        Dim answer As String = FormCalcTests.Post(b, "RequestUrl/getExportUrl.aspx", "sTid", "5", "sPath", "/home/alice/reports")
        Dim url As String = Regex.Match(answer, """sRturl"":""([^""]*)""").Groups(1).Value
        Assert.StartsWith(Site.Root & "chart/", url)
        ' The file is sent only with a Referer from a page of the site. Without one, the download
        ' gives a refusal message instead, as the next test shows.
        b.Referer = Site.Root & "Appfunc/Export.aspx"
        Dim file As String = b.Get(url)
        Assert.Contains("<Worksheet ss:Name=""Lines data"">", file)
        Assert.Matches("(?s)<Data ss:Type=""Number"">1</Data>.*?Docking station", file)
        Assert.Contains("/home/alice/reports", Uri.UnescapeDataString(b.Get("Appfunc/Export.aspx?s=1")))
        ' bob lacks the export right, so he gets only the plain refusal text.
        Assert.Equal("You do not have permission to export this report.", LogIn("bob").Get("Appfunc/Export.aspx?s=1"))
    End Sub

    <Fact>
    Public Sub TheTemplateTreeDownloadsATemplate()
        Dim b As Browser = LogIn("alice")
        Assert.Contains("getDloadRtUrl.aspx?sTid=", b.Get("main/left_begin.aspx"))
        Dim answer As String = b.Get("main/getDloadRtUrl.aspx?sTid=1")
        ' The URL is answered relative to main/, so the ../ is dropped to make it relative to the
        ' site root.
        Dim url As String = Regex.Match(answer, """sRturl"":""\.\./([^""]*)""").Groups(1).Value
        Assert.Contains("can only be downloaded from the application", b.Get(url))
        b.Referer = Site.Root & "main/left_begin.aspx"
        Assert.Matches("(?s)<Worksheet ss:Name=""Order"">.*Sales order.*<Worksheet ss:Name=""Order data"">", b.Get(url))
    End Sub

    <Fact>
    Public Sub DownLoadListsAFoldersFilesAndDownLoadXLClearsOldOnes()
        File.WriteAllText(Chart & "0.5download.txt", "listed")
        File.WriteAllText(Chart & "0.5old.txt", "old")
        ' This file is back-dated three days, so DownLoadXL deletes it while the fresh file stays.
        File.SetLastWriteTime(Chart & "0.5old.txt", Now.AddDays(-3))
        Dim b As Browser = LogIn("alice")
        ' The backslashes in localDir come back as forward slashes in the listed local paths.
        Dim page As String = b.Get("Appfunc/DownLoad.aspx?serverDir=../chart&localDir=" & Uri.EscapeDataString("c:\reports\"))
        Assert.Contains("""getFile.aspx?p=../chart/0.5download.txt""", page)
        Assert.Contains("""c:/reports/0.5download.txt""", page)
        Assert.Equal("listed", b.Get("Appfunc/getFile.aspx?p=../chart/0.5download.txt"))
        Assert.Contains("Processing, please wait...", b.Get("Appfunc/DownLoadXL.aspx"))
        Assert.False(File.Exists(Chart & "0.5old.txt"))
        Assert.True(File.Exists(Chart & "0.5download.txt"))
    End Sub
End Class
