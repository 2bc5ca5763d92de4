Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The chart of "Purchase request" (template 5): bars of the quantities (C2:C6) by article (B2:B6)
''' of sheet Lines, placed by inc/chartCLs.vb as img chartImg1_1 and drawn into chart/*.gif; redrawn
''' by requestCal after an edit, and by getChart with another type (18, a pie).
''' </summary>
<Collection("site")>
Public Class ChartTests

    Private Shared Function ChartSrc(ByVal page As String) As String
        Return Regex.Match(page, "<img id='chartImg1_1'  src='\.\./chart/([^']*)'").Groups(1).Value
    End Function

    ''' <summary>The picture's size and its pixels in bar blue (the legend's mark too) and in the pie's second (red) colour.</summary>
    Private Shared Function Pixels(ByVal file As String, ByRef blue As Integer, ByRef red As Integer) As Size
        Dim web As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../ESWeb/src/chart")
        blue = 0 : red = 0
        Using bmp As New Bitmap(Path.Combine(web, file))
            For x As Integer = 0 To bmp.Width - 1
                For y As Integer = 0 To bmp.Height - 1
                    Dim p As Color = bmp.GetPixel(x, y)
                    If CInt(p.B) - p.R > 60 Then blue += 1
                    If CInt(p.R) - p.B > 60 Then red += 1
                Next
            Next
            Return bmp.Size
        End Using
    End Function

    <Fact>
    Public Sub ChartIsDrawnAtRenderAndRedrawnAfterAnEdit()
        Dim b As Browser = LogIn("alice")
        Dim page As String = b.Get("Appfunc/main.aspx?repref=5&isReadOnly=0")
        Dim key As String = Regex.Match(page, "id=""hidCssFile"" type=""hidden"" value=""([^""]*)""").Groups(1).Value
        Dim file As String = ChartSrc(page)
        Dim blue, red As Integer
        Assert.Equal(New Size(320, 200), Pixels(file, blue, red))
        Dim legendOnly As Integer = blue
        Dim answer As String = FormCalcTests.Post(b, "RequestUrl/requestCal.aspx?k=" & key, "data", "[{""t"":1,""r"":2,""c"":2,""v"":""Pens""},{""t"":1,""r"":2,""c"":3,""v"":""5""}]",
                                                  "t", "1", "r", "2", "c", "3", "auto", "5")
        Assert.Contains("chartImg1_1", answer)
        Pixels(file, blue, red)
        Assert.True(blue > legendOnly + 1000)
    End Sub

    <Fact>
    Public Sub GetChartChangesTheTypeAndTheNextRenderKeepsIt()
        Dim b As Browser = LogIn("alice")
        Dim page As String = b.Get("Appfunc/main.aspx?repref=5&rcId=1&flag=R")
        Dim key As String = Regex.Match(page, "id=""hidCssFile"" type=""hidden"" value=""([^""]*)""").Groups(1).Value
        Dim blue, red As Integer
        Pixels(ChartSrc(page), blue, red)
        Assert.True(blue > 1000 AndAlso red = 0)
        Assert.Equal("{""isOk"":true}", FormCalcTests.Post(b, "Appfunc/getChart.aspx?k=" & key, "p", "../chart/" & ChartSrc(page), "t", "18", "data", "[]"))
        Pixels(ChartSrc(page), blue, red)
        Assert.True(red > 0)
        page = b.PostBack(page, "Appfunc/main.aspx?repref=5&rcId=1&flag=R", "txtCurSheet", "1")
        Pixels(ChartSrc(page), blue, red)
        Assert.True(red > 0)
        Assert.Contains("""isOk"":false", FormCalcTests.Post(b, "Appfunc/getChart.aspx?k=" & key, "p", "", "t", "18", "data", "[]"))
    End Sub
End Class
