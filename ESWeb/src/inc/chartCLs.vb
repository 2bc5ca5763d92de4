' Places chart images on an ASP.NET page and renders them from an XML chart description using
' Office Web Components. setChartsObj numbers each chart element and, through setChartObj, adds an
' absolutely positioned panel holding an img tag to the sheet's main panel. It also writes the
' number and the physical GIF path back onto the element as "no" and "fileName" attributes.
' setCharts later passes each element to setChart, which builds series from literal text or from
' cell ranges in a sheet/row/column value array, applies title, axis and legend options, and
' exports the GIF to that stored path. For the exported file to match the img tag, placement has
' to run on the same elements first.
Imports System.Xml
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Resources

Namespace inc
Partial Public Class chartCLs

    ''' <summary>
    ''' Numbers charts from 1 in document order, so each chart gets a distinct id suffix within its
    ''' sheet; returns without doing anything when the element is missing or has no children.
    ''' </summary>
    Public Shared Function setChartsObj(ByRef page As System.Web.UI.Page, ByRef ChartsNode As XmlElement, ByVal bkNode As XmlElement, Optional ByRef handle As EventHandler = Nothing)
        Dim oNodeT As XmlElement
        Dim itemNo As Integer = 0
        If ChartsNode Is Nothing Then Exit Function
        If ChartsNode.ChildNodes.Count = 0 Then Exit Function
        For Each oNodeT In ChartsNode
            itemNo = itemNo + 1
            setChartObj(page, oNodeT, bkNode, handle, itemNo)
        Next
    End Function

    Private Shared Sub setChartObj(ByRef page As System.Web.UI.Page, ByRef ChartNode As XmlElement, ByVal bkNode As XmlElement, _
    ByRef handle As EventHandler, ByVal no As Integer)
        ' The sheet number picks the Panel/PanelMain container that receives the chart, and it is
        ' part of every control id built below.
        Dim sheet As Integer = CInt(ChartNode.Attributes("sheet").Value)
        Dim oRM As ResourceManager
        Dim oPanelS As Panel
        Dim oLabel As Label
        Dim oNodeC As XmlElement

        If ChartNode Is Nothing Then Exit Sub

        ' Records the number on the element so it carries the same index used in the chartBox,
        ' chartLbl and chartImg ids.
        ChartNode.SetAttribute("no", no)

        Dim chartPath As String

        ' The physical folder and the browser URL point at the same ../chart directory relative to
        ' the page, so a file written at chartPath is served at chartUri.
        Dim chartPath_Public As String = page.Server.MapPath("../chart")
        Dim chartURI_Public As String = "../chart"
        Randomize()
        ' A new GUID gives each placed chart its own file name without a shared counter.
        Dim chartFileName As String = Guid.NewGuid().ToString("N") & ".gif"
        chartPath = chartPath_Public & "\" & chartFileName
        Dim chartUri = chartURI_Public & "/" & chartFileName

        ' setChart reads this attribute as its export target, so the image it renders lands where
        ' the img tag points.
        ChartNode.SetAttribute("fileName", chartPath)

        'then, we need lay the chart
        Dim PanelMain As Panel
        ' Expects the control tree PanelTotal > Panel{sheet} > PanelMain{sheet}; each FindControl
        ' is called directly on the previous result.
        PanelMain = _
             page.FindControl("PanelTotal").FindControl("Panel" & sheet).FindControl("PanelMain" & sheet)

        ' Default position in points when no coordinates are stored; left and top are read
        ' together, so top is expected whenever left exists.
        Dim oX As Single = 100
        Dim oY As Single = 350
        If ChartNode.Attributes("left") IsNot Nothing Then
            oX = ChartNode.GetAttribute("left")
            oY = ChartNode.GetAttribute("top")
        End If

        ' An existing box with the same id is reused, so each chart has at most one box; a reused
        ' box keeps its earlier style and position.
        oPanelS = PanelMain.FindControl("chartBox" & sheet & "_" & no.ToString)
        If oPanelS Is Nothing Then
            oPanelS = New Panel
            oPanelS.ID = "chartBox" & sheet & "_" & no.ToString
            oPanelS.Attributes.Add("style", "left:" & oX & "pt;top:" & oY & "pt;position:absolute;z-index:4;cursor:move;")
            PanelMain.Controls.Add(oPanelS)
        End If

        ' The label is also created only once; if it already exists, its markup, including the
        ' earlier src, is left as it is.
        oLabel = oPanelS.FindControl("chartLbl" & sheet & "_" & no.ToString)
        If oLabel Is Nothing Then
            oLabel = New Label
            oLabel.ID = "chartLbl" & sheet & "_" & no.ToString

            ' The img sits inside the label's span inside the panel's div, so
            ' parentElement.parentElement hands the positioned chartBox to moveChart.
            oLabel.Text = "<img id='chartImg" & sheet & "_" & no.ToString _
                & "'  src='" & chartUri _
                & "' onmousedown='ES.chart.moveChart(this.parentElement.parentElement)' class='chart' " _
                & " onmouseenter=""if (window.createMenu) ES.chart.initChartMenu();""/><br/>"

            oPanelS.Controls.Add(oLabel)
        End If

        oRM = page.Application("RM")

        ' Pruning runs on every placement and removes files by age only, so this chart's image,
        ' which is not written yet, is not affected.
        CleanUpGIF(chartPath_Public)
    End Sub

    ''' <summary>
    ''' Renders each child chart element against the same value array; each element must already
    ''' carry the fileName set by setChartObj.
    ''' </summary>
    Public Shared Sub setCharts(ByVal ChartsNode As XmlElement, ByVal arrTotal As ArrayList)
        Dim oNodeT As XmlNode
        Dim oNodeC As XmlElement
        Dim oDoc As New XmlDocument

        If ChartsNode Is Nothing Then Exit Sub
        If ChartsNode.ChildNodes.Count = 0 Then Exit Sub

        For Each oNodeT In ChartsNode
            setChart(oNodeT, arrTotal)
        Next
    End Sub

    Public Shared Function setChart(ByVal ChartNode As XmlElement, ByVal mArrV As ArrayList) As Boolean
        Dim oNodeC As XmlElement, oRestoreNodeV As XmlElement, oNodeT As XmlElement
        Dim oNodeS As XmlElement
        Dim colC As XmlNodeList, colV As XmlNodeList
        Dim arrTotalR As New ArrayList 'r-axis
        Dim arrTotalC As New ArrayList 'values
        Dim arrV As ArrayList, arrC As ArrayList
        Dim dataLabel As OWC.WCDataLabels
        Dim oTitle As OWC.WCTitle
        Dim sheet As Integer
        Dim cx As Integer, cy As Integer
        ' One ChartSpace holds a single chart, and the chartType text is cast directly to the OWC
        ' chart type number.
        Dim oOWCChartSpace As New OWC.ChartSpace()
        Dim oOWCChart As OWC.WCChart = oOWCChartSpace.Charts.Add()
        oOWCChart.Type = CInt(ChartNode.SelectSingleNode("chartType").InnerText)

        Dim seriesNodes As XmlNodeList = ChartNode.SelectNodes("datasource/series")

        Dim seriesNode As XmlElement
        For Each seriesNode In seriesNodes
            Dim oSeriesCollection As OWC.WCSeries = oOWCChart.SeriesCollection.Add()

            oNodeC = DirectCast(seriesNode.SelectSingleNode("caption"), XmlElement)
            ' A caption type of 0 means a cell reference, read from mArrV(sheet)(r1)(c1); any
            ' other type, or no type, uses the element's text.
            If oNodeC.Attributes("type") IsNot Nothing Then
                If CDbl(oNodeC.Attributes("type").Value) = 0 Then
                    'use node attribute to avoid a return value of empty
                    '-which is caused by the cell return value is number
                    '-calculated in formula ='2'*3
                    Dim cSheet = oNodeC.Attributes("sheet").Value
                    Dim cR1 As Integer = CInt(oNodeC.GetAttribute("r1"))
                    Dim cC1 As Integer = CInt(oNodeC.GetAttribute("c1"))
                    ' Late-bound three-level index: sheet first, then row, then column.
                    Dim captionValue As String = mArrV.Item(cSheet)(cR1)(cC1)
                    oSeriesCollection.Caption = captionValue
                Else
                    oSeriesCollection.Caption = oNodeC.InnerText
                End If
            Else
                oSeriesCollection.Caption = oNodeC.InnerText
            End If

            '---catagory---'
            arrTotalR = New ArrayList
            ' Categories come from item elements or, failing that, from a comma-separated XValues
            ' attribute, e.g. "Q1,Q2,Q3" gives three categories; with neither, the category list
            ' is empty.
            oNodeC = DirectCast(seriesNode.SelectSingleNode("catagory/item"), XmlElement)
            If oNodeC IsNot Nothing Then
                getValues(oNodeC, mArrV, "catagory", arrTotalR, arrTotalC)
            Else
                oNodeC = DirectCast(seriesNode.SelectSingleNode("catagory[@XValues!='']"), XmlElement)
                If oNodeC IsNot Nothing Then
                    Dim XValues As String = oNodeC.GetAttribute("XValues")
                    arrTotalR = New ArrayList(XValues.Split(","c))
                End If
            End If

            '-----values-----'
            arrTotalC = New ArrayList
            ' Values are read after categories because getValues in value mode may drop a category
            ' whose label and value are both blank or zero, keeping the two lists aligned.
            oNodeC = DirectCast(seriesNode.SelectSingleNode("values/item"), XmlElement)
            If oNodeC IsNot Nothing Then
                getValues(oNodeC, mArrV, "value", arrTotalR, arrTotalC)
            End If

            ' A data source index of -1 tells OWC the data is a literal array rather than a bound
            ' source.
            oSeriesCollection.SetData(OWC.ChartDimensionsEnum.chDimCategories, -1, arrTotalR.ToArray)
            oSeriesCollection.SetData(OWC.ChartDimensionsEnum.chDimValues, -1, arrTotalC.ToArray)

            ' A value data label is added only when ifHas is exactly "1".
            If seriesNode.SelectSingleNode("dataLabel") IsNot Nothing Then
                If seriesNode.SelectSingleNode("dataLabel").Attributes("ifHas").Value = "1" Then
                    dataLabel = oSeriesCollection.DataLabelsCollection.Add()
                    dataLabel.HasValue = True
                End If
            End If
        Next

        ' The title stays off unless a title element has a non-empty caption; its first child, if
        ' any, is treated as the font element.
        oOWCChart.HasTitle = False
        oNodeC = DirectCast(ChartNode.SelectSingleNode("chartOption/title"), XmlElement)
        If Not oNodeC Is Nothing Then
            If oNodeC.Attributes("caption") IsNot Nothing Then
                If Not oNodeC.Attributes("caption").Value = "" Then
                    oOWCChart.HasTitle = True
                    oTitle = oOWCChart.Title
                    oTitle.Caption = oNodeC.Attributes("caption").Value

                    If oNodeC.ChildNodes.Count > 0 Then
                        Dim oFont As OWC.OWCFont = oTitle.Font
                        oNodeS = oNodeC.ChildNodes(0)
                        setFont(oFont, oNodeS)
                    End If
                End If
            End If
        End If

        '---------- charts axis' properties & titles ------
        Dim oAxis As OWC.WCAxis
        Dim sType As String
        Dim colAxis As XmlNodeList = ChartNode.SelectNodes("chartOption/axes")
        ' An axes element of type x targets the category axis, type y the value axis, and type z
        ' no axis.
        For Each oNodeC In colAxis
            sType = oNodeC.Attributes("type").Value.ToLower
            If sType = "x" Then
                For Each oAxis In oOWCChart.Axes
                    If oAxis.Type = OWC.ChartAxisTypeEnum.chCategoryAxis Then Exit For
                Next
            ElseIf sType = "y" Then
                For Each oAxis In oOWCChart.Axes
                    If oAxis.Type = OWC.ChartAxisTypeEnum.chValueAxis Then Exit For
                Next
            ElseIf sType = "z" Then
                oAxis = Nothing
            End If

            ' The axis title is left on only when a title element exists and has a caption
            ' attribute.
            If Not oAxis Is Nothing Then
                oAxis.HasTitle = False
                oNodeS = DirectCast(oNodeC.SelectSingleNode("title"), XmlElement)
                If Not oNodeS Is Nothing Then
                    oAxis.HasTitle = True
                    oTitle = oAxis.Title
                    If oNodeS.Attributes.GetNamedItem("caption") IsNot Nothing Then
                        oTitle.Caption = oNodeS.Attributes("caption").Value
                    Else
                        oAxis.HasTitle = False
                    End If

                    If oNodeS.ChildNodes.Count > 0 Then
                        Dim oFont As OWC.OWCFont = oTitle.Font
                        Dim oNodeZ As XmlElement = oNodeS.ChildNodes(0)
                        setFont(oFont, oNodeZ)
                    End If
                End If


                ' These flags are only switched on for the value 1; any other value leaves the OWC
                ' setting unchanged.
                If CDbl(oNodeC.Attributes("HasAutoMajorUnit").Value) = 1 Then oAxis.HasAutoMajorUnit = True
                If CDbl(oNodeC.Attributes("HasAutoMinorUnit").Value) = 1 Then oAxis.HasAutoMinorUnit = True
                If CDbl(oNodeC.Attributes("HasMajorGridlines").Value) = 1 Then oAxis.HasMajorGridlines = True
                If CDbl(oNodeC.Attributes("HasMinorGridlines").Value) = 1 Then oAxis.HasMinorGridlines = True
            End If
        Next

        ' The legend is enabled only when ifHas is 1; a position of "0", or no position, keeps the
        ' default, and any other value is cast to the OWC position number.
        oNodeC = DirectCast(ChartNode.SelectSingleNode("chartOption/legend"), XmlElement)
        If Not oNodeC Is Nothing Then
            If CDbl(oNodeC.Attributes("ifHas").Value) = 1 Then
                Dim oLegend As OWC.WCLegend
                oOWCChart.HasLegend = True
                oLegend = oOWCChart.Legend

                If Not oNodeC.Attributes("position") Is Nothing Then
                    If Not oNodeC.GetAttribute("position") = "0" Then
                        oLegend.Position = CInt(oNodeC.Attributes("position").Value)
                    End If
                End If

                If oNodeC.ChildNodes.Count > 0 Then
                    Dim oFont As OWC.OWCFont = oLegend.Font
                    oNodeS = oNodeC.ChildNodes(0)
                    setFont(oFont, oNodeS)
                End If
            End If
        End If

        ' Sizes of zero or less fall back to 100, e.g. width 0 and height 300 export a 100 by 300
        ' GIF.
        cx = CInt(ChartNode.Attributes("width").Value)
        cy = CInt(ChartNode.Attributes("height").Value)
        If cx <= 0 Then cx = 100
        If cy <= 0 Then cy = 100

        ' Writes to the path stored by setChartObj; True is returned whenever the export is
        ' reached.
        oOWCChartSpace.ExportPicture(ChartNode.GetAttribute("fileName"), "gif", CInt(cx), CInt(cy))
        Return True
    End Function

    ''' <summary>Sets a chart font from a font element's attributes name, size, bold, italic, underline and color.</summary>
    Private Shared Sub setFont(ByVal oFont As OWC.OWCFont, ByVal fontNode As XmlElement)
        ' Name and color are set only when non-empty, and size only when numeric, so missing
        ' attributes keep the current font; bold, italic and underline are always assigned, so any
        ' value other than "1", including an absent one, turns them off.
        If fontNode Is Nothing Then Exit Sub
        If fontNode.GetAttribute("name") <> "" Then oFont.Name = fontNode.GetAttribute("name")
        If IsNumeric(fontNode.GetAttribute("size")) Then oFont.Size = CSng(fontNode.GetAttribute("size"))
        If fontNode.GetAttribute("color") <> "" Then oFont.Color = fontNode.GetAttribute("color")
        oFont.Bold = fontNode.GetAttribute("bold") = "1"
        oFont.Italic = fontNode.GetAttribute("italic") = "1"
        oFont.Underline = fontNode.GetAttribute("underline") = "1"
    End Sub

    Private Shared Sub getValues(ByVal oNodeC As XmlElement, ByVal mArrV As ArrayList _
                                 , ByVal flag As String, ByRef arrCatagory As ArrayList, ByRef arrValues As ArrayList)
        Dim bIsUnion As Boolean
        Dim oNodeZ As XmlElement, colN As XmlNodeList
        Dim i As Long, j As Long
        Dim r1 As Long, r2 As Long, c1 As Long, c2 As Long
        Dim sheet As Integer
        Dim value As String

        ' Type 0 is a rectangular range r1..r2 by c1..c2 on one sheet, walked row by row; any
        ' other type adds the element's text as a single item.
        If CDbl(oNodeC.Attributes("type").Value) = 0 Then '---reference---'
            oNodeZ = oNodeC
            r1 = oNodeZ.GetAttribute("r1")
            r2 = oNodeZ.GetAttribute("r2")
            c1 = oNodeZ.GetAttribute("c1")
            c2 = oNodeZ.GetAttribute("c2")
            sheet = oNodeZ.Attributes("sheet").Value
            oNodeZ = Nothing
            For i = r1 To r2
                For j = c1 To c2
                    'use node attribute to avoid a return value of empty
                    '-which is caused by the cell return value is number
                    '-calculated in formula ='2'*3
                    value = mArrV.Item(sheet)(i)(j)
                    If flag = "catagory" Then
                        arrCatagory.Add(value)
                    ElseIf flag = "value" Then
                        bIsUnion = True
                        ' A blank or zero value is dropped together with the category at the same
                        ' index when that category is also blank or zero. For example, categories
                        ' A, "", C with values 5, "", 7 end as A, C and 5, 7.
                        If value = "" OrElse value = "0" Then
                            '-------ADD TAG ,IN ORDER TO DELETE CORRESP CATAGORY------'
                            If arrCatagory.Count > arrValues.Count Then
                                If arrCatagory.Item(arrValues.Count) = "" OrElse arrCatagory.Item(arrValues.Count) = "0" Then
                                    bIsUnion = False
                                    arrCatagory.RemoveAt(arrValues.Count)
                                End If
                            End If
                        End If
                        If bIsUnion = True Then
                            ' An empty value whose category is not blank is kept as "0", e.g.
                            ' category B with an empty cell plots 0.
                            If value.Length = 0 Then value = CStr(0)
                            arrValues.Add(value)
                        End If
                    End If
                Next
            Next
        Else
            value = oNodeC.InnerText
            If flag = "catagory" Then
                arrCatagory.Add(value)
            ElseIf flag = "value" Then
                arrValues.Add(value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes every file in the folder, whatever its extension, that DateDiff counts as last
    ''' written more than one day ago.
    ''' </summary>
    Public Shared Sub CleanUpGIF(ByVal GIFpath As String)
        Dim GIFdir As New IO.DirectoryInfo(GIFpath)
        Dim GIFfile As IO.FileInfo

        For Each GIFfile In GIFdir.GetFiles
            If DateDiff("d", GIFfile.LastWriteTime, Now) > 1 Then
                GIFfile.Delete()
            End If
        Next
    End Sub


End Class
End Namespace
