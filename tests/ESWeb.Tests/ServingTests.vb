Imports Xunit

<Collection("site")>
Public Class ServingTests
    <Fact>
    Public Sub PagesNameTheirCharacterSet()
        Dim b As New Browser
        Assert.Contains("<h4>·<a href='Appfunc/notice1.aspx?id=1'", b.Get("index.aspx"))
        Assert.Equal("text/html; charset=utf-8", b.Headers("Content-Type"))
    End Sub
End Class
