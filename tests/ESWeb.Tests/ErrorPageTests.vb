Imports Xunit

<Collection("site")>
Public Class ErrorPageTests
    <Fact>
    Public Sub ShowsNumberMessageParagraphsAndExplanation()
        ' errMessage arrives URL-decoded. Its <p> is kept as markup, while other tags are encoded,
        ' as the next test shows.
        Dim page As String = New Browser().Get("main/showError.aspx?errNumber=-32&errMessage=Disk%20full%3Cp%3Eretry")
        Assert.Contains(">-32<", page)
        Assert.Contains("Disk full<p>retry", page)
        Dim rm As New Resources.ResourceManager("ESWeb.res", GetType(ESWeb.Global).Assembly)
        Assert.Contains(rm.GetString("00070"), page)
        ' errNumber alone is enough to render the page.
        Assert.Contains(">5<", New Browser().Get("main/showError.aspx?errNumber=5"))
    End Sub

    <Fact>
    Public Sub ShowsTagsInTheMessageAsText()
        Dim page As String = New Browser().Get("main/showError.aspx?errNumber=7&errMessage=%3Cb%3Ex%3C/b%3E")
        ' The tags must come out HTML-encoded so they show as literal text.
        Assert.Contains("&lt;b&gt;x&lt;/b&gt;", page)
        Assert.DoesNotContain("<b>x</b>", page)
    End Sub
End Class
