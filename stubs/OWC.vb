' Stand-in for the Office Web Components chart (OWC), with only the members chartCLs calls: a
' plain chart of the given series (bars, lines or pie by type) with title and legend, drawn with
' System.Drawing into the GIF file that ExportPicture names.
Imports System.Collections.Generic
Imports System.Drawing

Namespace OWC

    Public Enum ChartDimensionsEnum
        chDimCategories = 1
        chDimValues = 2
    End Enum

    Public Enum ChartAxisTypeEnum
        chCategoryAxis = 0
        chValueAxis = 1
    End Enum

    Public Class OWCFont
        Public Name As String = "Sans"
        Public Size As Single = 9
        Public Bold As Boolean
        Public Italic As Boolean
        Public Underline As Boolean
        Public Color As String = "#000000"

        Friend Function ToFont() As Font
            Dim st As FontStyle = FontStyle.Regular
            If Bold Then st = st Or FontStyle.Bold
            If Italic Then st = st Or FontStyle.Italic
            If Underline Then st = st Or FontStyle.Underline
            Return New Font(Name, CSng(IIf(Size > 0, Size, 9)), st)
        End Function

        Friend Function Brush() As Brush
            Try
                Return New SolidBrush(ColorTranslator.FromHtml(Color))
            Catch ex As Exception
                Return New SolidBrush(Drawing.Color.Black)
            End Try
        End Function
    End Class

    Public Class WCTitle
        Public Caption As String = ""
        Public Font As New OWCFont
    End Class

    Public Class WCLegend
        Public Position As Integer
        Public Font As New OWCFont
    End Class

    ''' <summary>
    ''' HasValue is stored but never drawn here. In OWC, data labels with HasValue show each point's
    ''' value on the chart. Legend.Position is likewise ignored, and the legend always sits at the
    ''' right.
    ''' </summary>
    Public Class WCDataLabels
        Public HasValue As Boolean
    End Class

    Public Class WCDataLabelsCollection
        Friend Items As New List(Of WCDataLabels)
        Public Function Add() As WCDataLabels
            Dim d As New WCDataLabels
            Items.Add(d)
            Return d
        End Function
    End Class

    Public Class WCSeries
        Public Caption As String = ""
        Public DataLabelsCollection As New WCDataLabelsCollection
        Friend Categories As Object() = New Object() {}
        Friend Values As Object() = New Object() {}

        ''' <summary>
        ''' In OWC the index passed to SetData names the data source, and literal arrays use
        ''' chDataLiteral. This stub ignores the index and keeps the data argument as the series'
        ''' categories or values.
        ''' </summary>
        Public Sub SetData(ByVal dimension As ChartDimensionsEnum, ByVal dataSourceIndex As Integer, ByVal data As Object)
            If dimension = ChartDimensionsEnum.chDimCategories Then Categories = data Else Values = data
        End Sub

        Friend Function Value(ByVal i As Integer) As Double
            If i < Values.Length AndAlso IsNumeric(Values(i)) Then Return CDbl(Values(i))
            Return 0
        End Function
    End Class

    Public Class WCSeriesCollection
        Friend Items As New List(Of WCSeries)
        Public Function Add() As WCSeries
            Dim s As New WCSeries
            Items.Add(s)
            Return s
        End Function
    End Class

    ''' <summary>
    ''' OWC draws axis titles, gridlines and major and minor units from these settings. This stub
    ''' only stores them: Draw never reads an axis, so no axis title or gridline appears.
    ''' </summary>
    Public Class WCAxis
        Public Type As ChartAxisTypeEnum
        Public HasTitle As Boolean
        Public Title As New WCTitle
        Public HasAutoMajorUnit As Boolean
        Public HasAutoMinorUnit As Boolean
        Public HasMajorGridlines As Boolean
        Public HasMinorGridlines As Boolean
    End Class

    Public Class WCChart
        ''' <summary>The chart type: 6 to 11 draw lines, 18 to 19 a pie, any other bars.</summary>
        Public Type As Integer
        Public SeriesCollection As New WCSeriesCollection
        Public HasTitle As Boolean
        Public Title As New WCTitle
        Public Axes As New List(Of WCAxis) From {New WCAxis With {.Type = ChartAxisTypeEnum.chCategoryAxis}, New WCAxis With {.Type = ChartAxisTypeEnum.chValueAxis}}
        Public HasLegend As Boolean
        Public Legend As New WCLegend

        Friend Sub Draw(ByVal g As Graphics, ByVal w As Integer, ByVal h As Integer)
            Dim palette() As Color = {Color.SteelBlue, Color.IndianRed, Color.SeaGreen, Color.Goldenrod, Color.MediumPurple, Color.Gray}
            g.Clear(Color.White)
            Dim top As Single = 5, right As Single = w - 5
            If HasTitle Then
                Using f As Font = Title.Font.ToFont(), b As Brush = Title.Font.Brush()
                    Dim sz As SizeF = g.MeasureString(Title.Caption, f)
                    g.DrawString(Title.Caption, f, b, (w - sz.Width) / 2, top)
                    top += sz.Height + 4
                End Using
            End If
            Dim series As List(Of WCSeries) = SeriesCollection.Items
            If HasLegend Then
                Using f As Font = Legend.Font.ToFont(), b As Brush = Legend.Font.Brush()
                    Dim lw As Single = 0
                    For Each s As WCSeries In series
                        lw = Math.Max(lw, g.MeasureString(s.Caption, f).Width + 16)
                    Next
                    right -= lw
                    For i As Integer = 0 To series.Count - 1
                        Using pb As New SolidBrush(palette(i Mod palette.Length))
                            g.FillRectangle(pb, right + 4, top + i * (f.Height + 2), 8, 8)
                        End Using
                        g.DrawString(series(i).Caption, f, b, right + 14, top + i * (f.Height + 2) - 2)
                    Next
                End Using
            End If
            If series.Count = 0 Then Return
            Dim area As New RectangleF(30, top, Math.Max(10, right - 35), Math.Max(10, h - top - 20))
            If Type = 18 OrElse Type = 19 Then
                Dim s As WCSeries = series(0)
                Dim total As Double = 0
                For i As Integer = 0 To s.Values.Length - 1
                    total += Math.Abs(s.Value(i))
                Next
                Dim d As Single = Math.Min(area.Width, area.Height)
                Dim start As Single = -90
                For i As Integer = 0 To s.Values.Length - 1
                    If total = 0 Then Exit For
                    Dim sweep As Single = CSng(360 * Math.Abs(s.Value(i)) / total)
                    Using pb As New SolidBrush(palette(i Mod palette.Length))
                        g.FillPie(pb, area.X, area.Y, d, d, start, sweep)
                    End Using
                    start += sweep
                Next
                Return
            End If
            Dim n As Integer = 0
            Dim max As Double = 0, min As Double = 0
            For Each s As WCSeries In series
                n = Math.Max(n, s.Values.Length)
                For i As Integer = 0 To s.Values.Length - 1
                    max = Math.Max(max, s.Value(i))
                    min = Math.Min(min, s.Value(i))
                Next
            Next
            If n = 0 Then Return
            If max = min Then max = min + 1
            Dim y0 As Single = CSng(area.Bottom - (0 - min) / (max - min) * area.Height)
            g.DrawLine(Pens.Black, area.Left, area.Top, area.Left, area.Bottom)
            g.DrawLine(Pens.Black, area.Left, y0, area.Right, y0)
            Dim slot As Single = area.Width / n
            For k As Integer = 0 To series.Count - 1
                Dim s As WCSeries = series(k)
                Dim prev As PointF = PointF.Empty
                For i As Integer = 0 To s.Values.Length - 1
                    Dim y As Single = CSng(area.Bottom - (s.Value(i) - min) / (max - min) * area.Height)
                    Using pb As New SolidBrush(palette(k Mod palette.Length)), pn As New Pen(palette(k Mod palette.Length), 2)
                        If Type >= 6 AndAlso Type <= 11 Then
                            Dim p As New PointF(area.Left + slot * (i + 0.5F), y)
                            If i > 0 Then g.DrawLine(pn, prev, p)
                            prev = p
                        Else
                            Dim bw As Single = slot * 0.8F / series.Count
                            Dim x As Single = area.Left + slot * i + slot * 0.1F + bw * k
                            g.FillRectangle(pb, x, Math.Min(y, y0), bw, Math.Abs(y0 - y))
                        End If
                    End Using
                Next
            Next
        End Sub
    End Class

    Public Class WCCharts
        Friend Items As New List(Of WCChart)
        Public Function Add() As WCChart
            Dim c As New WCChart
            Items.Add(c)
            Return c
        End Function
    End Class

    Public Class ChartSpace
        Public Charts As New WCCharts

        ''' <summary>Draws the first chart into the file (backslashes are taken as path separators).</summary>
        Public Sub ExportPicture(ByVal fileName As String, ByVal filterName As String, ByVal width As Integer, ByVal height As Integer)
            ' OWC picks the image format from filterName. This stub ignores it and always writes a
            ' GIF. Only the first chart in Charts is drawn, and with no chart the file is a blank
            ' bitmap of the given size.
            Dim file As String = fileName.Replace("\"c, IO.Path.DirectorySeparatorChar)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
            Using bmp As New Bitmap(width, height), g As Graphics = Graphics.FromImage(bmp)
                If Charts.Items.Count > 0 Then Charts.Items(0).Draw(g, width, height)
                bmp.Save(file, Imaging.ImageFormat.Gif)
            End Using
        End Sub
    End Class
End Namespace
