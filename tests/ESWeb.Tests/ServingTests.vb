Imports System.IO
Imports Xunit

''' <summary>
''' Checks how the site serves responses. Pages must name UTF-8 in Content-Type. Spreadsheet files
''' written into the chart folder are refused without a referer from an application page, and served
''' as octet-stream bytes with one. HTML files there are served either way.
''' </summary>
<Collection("site")>
Public Class ServingTests
    <Fact>
    Public Sub PagesNameTheirCharacterSet()
        Dim b As New Browser
        Assert.Contains("<h4>·<a href='Appfunc/notice1.aspx?id=1'", b.Get("index.aspx"))
        Assert.Equal("text/html; charset=utf-8", b.Headers("Content-Type"))
    End Sub

    <Fact>
    Public Sub ExportedSpreadsheetsDownloadOnlyFromAPage()
        Dim chart As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../ESWeb/src/chart/")
        File.WriteAllText(chart & "0.5serving.xls", "a" & vbTab & "b")
        File.WriteAllText(chart & "0.5serving.htm", "<p>chart page</p>")
        Dim b As New Browser
        Assert.Contains("can only be downloaded from the application", b.Get("chart/0.5serving.xls"))
        Assert.Contains("chart page", b.Get("chart/0.5serving.htm"))
        b.Referer = Site.Root & "Appfunc/main.aspx"
        Assert.Equal("a" & vbTab & "b", b.Get("chart/0.5serving.xls"))
        Assert.Equal("application/octet-stream", b.Headers("Content-Type"))
    End Sub
End Class
