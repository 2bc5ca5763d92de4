Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The template frame, the data query, the report list and the views, over the saved cases of
''' Purchase request (template 5) in stubs/data/workflow.xml and stubs/data/query.xml.
''' </summary>
<Collection("site")>
Public Class QueryTests

    Private Shared Function LogIn(ByVal user As String, ByVal pwd As String) As Browser
        Dim b As New Browser
        UserRegTests.LogIn(b, user, pwd)
        Return b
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
End Class
