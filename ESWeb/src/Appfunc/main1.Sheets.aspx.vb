' Builds a tabbed, spreadsheet-like view in ASP.NET controls from the XML document held in
' moTpRoot. newGrid gives each sheet a panel "Panel<n>" holding a table "Grid<n>" of empty cells,
' and newSheetsBtn adds that sheet's tab cells to a header row; both treat the sheet number as
' zero-based and compare it with txtCurSheet.Value to mark the current sheet. procTable then
' places content through insertObject and merges cell ranges, and hideRow hides flagged rows and
' columns. Both of those find grids by ID from the one-based "sh" attribute, so they only work
' after newGrid has created the grids. Merged-away cells stay in their rows, so a cell's index in
' a row is always its column number minus one.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports System.Math
Imports Microsoft.Web.UI.WebControls
Imports System.Xml
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.Page
Imports ESSvr
Imports ESWeb.Util
Imports ESWeb.Resources
Imports ESWeb.Server
Imports ESFile.FileClient

Namespace Appfunc
Partial Public Class main1
    Inherits System.Web.UI.Page

	''' <summary>
	''' Hides rows and columns flagged with hd='r' or hd='c', in four passes: rows from sts/t1/f1
	''' entries, rows from cs/c entries, then columns from each of the same two sources. The results
	''' are recorded in msHideRow and msHideCol as "sheet:index" entries.
	''' </summary>
	Sub hideRow()
        ' The leading comma lets every entry be matched as ",sheet:index,", so "1:2" is never
        ' found inside "1:12" or "11:2".
        msHideRow = ","
        msHideCol = ","
        Dim lngRow As Long
        Dim lngCol As Long
        Dim lngR1, lngC1, lngR2, lngC2 As Long
        Dim oFNode As System.Xml.XmlElement
        Dim vFNodes As System.Xml.XmlNodeList
        Dim vLNode As System.Xml.XmlElement
        Dim Table As Table
        Dim iSheet As Integer

        ' These entries hold no range themselves; each is joined to the ts/t/f element whose i
        ' attribute matches, and that element supplies r1, r2 and sh.
        vFNodes = moTpRoot.SelectNodes("sts/t1/f1[st1/@hd='r']")
        For Each vLNode In vFNodes
            oFNode = moTpRoot.SelectSingleNode("ts/t/f[@i='" & vLNode.GetAttribute("i") & "']")
            lngR1 = CLng(oFNode.GetAttribute("r1"))
            lngR2 = CLng(oFNode.GetAttribute("r2"))
            iSheet = CInt(oFNode.GetAttribute("sh"))
            ' sh is one-based while control IDs are zero-based, so sh=1 selects Panel0/Grid0.
            Table = PanelMain.FindControl("Panel" & (iSheet - 1).ToString()).FindControl("Grid" & (iSheet - 1).ToString())
            For lngRow = lngR1 To lngR2
                ' Rows already hidden are skipped, so a row covered by several ranges is recorded
                ' and styled once; e.g. ranges 2–4 and 3–5 on sheet 1 leave ",1:2,1:3,1:4,1:5,".
                If msHideRow.IndexOf("," & iSheet.ToString() & ":" & lngRow.ToString() & ",") < 0 Then
                    msHideRow = msHideRow & iSheet.ToString() & ":" & lngRow.ToString() & ","
                    ' Row numbers are one-based and the grid starts at row 1, so row r is Rows(r -
                    ' 1).
                    Dim Row As TableRow = Table.Rows(lngRow - 1)
                    Dim cell As TableCell
                    Dim Style As CssStyleCollection
                    For Each cell In Row.Cells
                        Style = cell.Style
                        ' Removing the key before adding it replaces any earlier display value
                        ' rather than leaving two.
                        Style.Remove("display")
                        Style.Add("display", "none")
                        Style = Nothing
                    Next
                End If
            Next
        Next
        ' cs/c entries carry r1, r2 and sh on the element itself, so no join is needed.
        vFNodes = moTpRoot.SelectNodes("cs/c[st/@hd='r']")
        For Each vLNode In vFNodes
            lngR1 = CLng(vLNode.GetAttribute("r1"))
            lngR2 = CLng(vLNode.GetAttribute("r2"))
            iSheet = CInt(vLNode.GetAttribute("sh"))
            Table = PanelMain.FindControl("Panel" & (iSheet - 1).ToString()).FindControl("Grid" & (iSheet - 1).ToString())
            For lngRow = lngR1 To lngR2
                If msHideRow.IndexOf("," & iSheet.ToString() & ":" & lngRow.ToString() & ",") < 0 Then
                    msHideRow = msHideRow & iSheet.ToString() & ":" & lngRow.ToString() & ","
                    Dim Row As TableRow = Table.Rows(lngRow - 1)
                    Dim cell As TableCell
                    Dim Style As CssStyleCollection
                    For Each cell In Row.Cells
                        Style = cell.Style
                        Style.Remove("display")
                        Style.Add("display", "none")
                        Style = Nothing
                    Next
                End If
            Next
        Next
        ' Column passes mirror the row passes, but hide one cell in every row of the grid rather
        ' than a whole row.
        vFNodes = moTpRoot.SelectNodes("sts/t1/f1[st1/@hd='c']")
        For Each vLNode In vFNodes
            oFNode = moTpRoot.SelectSingleNode("ts/t/f[@i='" & vLNode.GetAttribute("i") & "']")
            lngC1 = CLng(oFNode.GetAttribute("c1"))
            lngC2 = CLng(oFNode.GetAttribute("c2"))
            iSheet = CInt(oFNode.GetAttribute("sh"))
            Table = PanelMain.FindControl("Panel" & (iSheet - 1).ToString()).FindControl("Grid" & (iSheet - 1).ToString())
            For lngCol = lngC1 To lngC2
                If msHideCol.IndexOf("," & iSheet.ToString() & ":" & lngCol.ToString() & ",") < 0 Then
                    msHideCol = msHideCol & iSheet.ToString() & ":" & lngCol.ToString() & ","
                    Dim Row As TableRow
                    Dim cell As TableCell
                    For Each Row In Table.Rows
                        ' This index stays valid after procTable's merges because covered cells
                        ' are hidden, not removed.
                        cell = Row.Cells(lngCol - 1)
                        cell.Style("display") = "none"
                    Next
                End If
            Next
        Next
        ' As in the second row pass, the range and sheet come straight from the cs/c element.
        vFNodes = moTpRoot.SelectNodes("cs/c[st/@hd='c']")
        For Each vLNode In vFNodes
            lngC1 = CLng(vLNode.GetAttribute("c1"))
            lngC2 = CLng(vLNode.GetAttribute("c2"))
            iSheet = CInt(vLNode.GetAttribute("sh"))
            Table = PanelMain.FindControl("Panel" & (iSheet - 1).ToString()).FindControl("Grid" & (iSheet - 1).ToString())
            For lngCol = lngC1 To lngC2
                If msHideCol.IndexOf("," & iSheet.ToString() & ":" & lngCol.ToString() & ",") < 0 Then
                    msHideCol = msHideCol & iSheet.ToString() & ":" & lngCol.ToString() & ","
                    Dim Row As TableRow
                    Dim cell As TableCell
                    For Each Row In Table.Rows
                        cell = Row.Cells(lngCol - 1)
                        cell.Style("display") = "none"
                    Next
                End If
            Next
        Next


    End Sub

    ''' <summary>
    ''' Appends the cells for one sheet tab to tr. These are a left edge (first tab only), the name
    ''' cell, a right edge, and for the last tab two filler cells that close the strip. no is the
    ''' zero-based tab index and maxNo is the index of the last tab.
    ''' </summary>
    Public Sub newSheetsBtn(ByVal SNode As XmlElement, ByVal fontColor As String, ByRef tr As HtmlTableRow, ByVal no As Integer, ByVal maxNo As Integer)
        Dim tl As HtmlTableCell
        Dim sheetName As String = SNode.Attributes("n").Value.Trim()

        ' Only the first tab draws a left edge; every later tab relies on the right edge cell of
        ' the tab before it.
        If no = 0 Then
            tl = New HtmlTableCell
            With tl
                .Width = "8px"
                ' txtCurSheet.Value must hold a number, or the CDbl conversion throws. A white
                ' bottom border on the current tab keeps the tab open toward the sheet below.
                If no = CDbl(txtCurSheet.Value) Then
                    .InnerHtml = "<img src='../images/1.gif' border='0'>"
                    .Attributes.Add("style", "border-bottom-width: 1px;	border-bottom-style: solid;	border-bottom-color: white;")
                Else
                    .InnerHtml = "<img src='../images/5.gif' border='0'>"
                    .Attributes.Add("style", "border-bottom-width: 1px;	border-bottom-style: solid;	border-bottom-color: black;")
                End If
            End With
            tr.Cells.Add(tl)
        End If

        'Text Column
        tl = New HtmlTableCell
        With tl
            .Align = "Center"
            .NoWrap = "True"
            ' A sheet named "_workflow", in any letter case, gets a zero-width cell with no text
            ' and no click handler. Its edge cells are still added.
            If sheetName.ToLower <> "_workflow" Then
                .InnerText = SNode.Attributes("n").Value.Trim
                ' Width scales with the name length, e.g. "Sheet1" has 6 characters and gives
                ' 90px.
                .Width = .InnerText.Trim.Length * 15 & "px"
                tl.Attributes.Add("language", "JScript")
                ' Passes this tab's index and the last index to the client-side clkSheet function.
                tl.Attributes.Add("onclick", "jscript:clkSheet(" & CStr(no) & "," & CStr(maxNo) & ");")
                If no = CDbl(txtCurSheet.Value) Then
                    .BgColor = "white"
                    .Attributes.Add("style", "cursor:hand;border-bottom-width: 1px;	border-bottom-style: solid;	border-bottom-color: white;border-top-width: 1px;border-top-style: solid;border-top-color: black;")
                Else
                    .BgColor = "#E8F4FC"
                    .Attributes.Add("style", "cursor:hand;border-bottom-width: 1px;	border-bottom-style: solid;	border-bottom-color: black;border-top-width: 1px;border-top-style: solid;border-top-color: black;")
                End If
            Else
                .Width = "0pt"
            End If
        End With
        tr.Cells.Add(tl)

        tl = New HtmlTableCell
        With tl
            .Width = "8px"
            ' The right edge depends on this tab and its neighbour. With maxNo=2 and the current
            ' sheet 1, tab 0 gets 6.gif, tab 1 gets 2.gif and tab 2 gets 4.gif.
            If no <> maxNo Then
                If no = CDbl(txtCurSheet.Value) Then
                    .InnerHtml = "<img src='../images/2.gif' border='0'>"
                    .Attributes.Add("style", "border-bottom-width: 1px;	border-bottom-style: solid;	border-bottom-color: white;")
                ElseIf no + 1 = CDbl(txtCurSheet.Value) Then
                    .InnerHtml = "<img src='../images/6.gif' border='0'>"
                    .Attributes.Add("style", "border-bottom-width: 1px;	border-bottom-style: solid;	border-bottom-color: black;")
                Else
                    .InnerHtml = "<img src='../images/3.gif' border='0'>"
                    .Attributes.Add("style", "border-bottom-width: 1px;	border-bottom-style: solid;	border-bottom-color: black;")
                End If
            Else
                If no = CDbl(txtCurSheet.Value) Then
                    .InnerHtml = "<img src='../images/7.gif' border='0'>"
                    .Attributes.Add("style", "border-bottom-width: 1px;	border-bottom-style: solid;	border-bottom-color: white;")
                Else
                    .InnerHtml = "<img src='../images/4.gif' border='0'>"
                    .Attributes.Add("style", "border-bottom-width: 1px;	border-bottom-style: solid;	border-bottom-color: black;")
                End If
            End If
        End With
        tr.Cells.Add(tl)
        ' Only after the last tab: a 200px light-blue filler and a 1px cell carry the black bottom
        ' border past the tabs.
        If no = maxNo Then
            tl = New HtmlTableCell
            With tl
                .InnerHtml = "&nbsp;"
                .BgColor = "#E8F4FC"
                .Attributes.Add("style", "border-bottom-width: 1px;	border-bottom-style: solid;	border-bottom-color: black;width:200px;font-color:black;")
                .NoWrap = "True"
            End With
            tr.Cells.Add(tl)
            tl = New HtmlTableCell
            With tl
                .Attributes.Add("style", "border-bottom-width: 1px;	border-bottom-style: solid;	border-bottom-color: black;width:1px;font-color:black;")
                .NoWrap = "True"
            End With
            tr.Cells.Add(tl)
        End If

    End Sub

    ''' <summary>
    ''' Creates the panel and empty grid for sheet no (zero-based). Only the panel of the current
    ''' sheet is displayed; the others render with display none.
    ''' </summary>
    Public Sub newGrid(ByRef SNode As System.Xml.XmlElement, ByVal no As Integer)
        Dim SheetPnl As Panel = New Panel

        With SheetPnl
            .ID = "Panel" + no.ToString()
            .Style("DISPLAY") = " none"
            .Style("VISIBILITY") = "Visible"
            If no = CDbl(txtCurSheet.Value) Then
                .Style("DISPLAY") = "block"
            End If
            .Attributes.Add("ms_positioning", "FlowLayout")
        End With
        ' The panel is added before the size check, so a sheet with no cells still gets a panel
        ' but no grid.
        PanelMain.Controls.Add(SheetPnl)
        Dim ecLong As Long
        Dim erLong As Long

        ' These values are the last used column and row, not counts; the grid always starts at row
        ' 1 and column 1. E.g. r1=3, rn=4 gives erLong=6, so six rows are built and row r maps to
        ' Rows(r - 1).
        ecLong = CLng(SNode.GetAttribute("c1")) + CLng(SNode.GetAttribute("cn")) - 1
        erLong = CLng(SNode.GetAttribute("r1")) + CLng(SNode.GetAttribute("rn")) - 1
        ' A zero last row or column means no cells, so no grid is created.
        If erLong = 0 Or ecLong = 0 Then
            Exit Sub
        End If
        Dim oDataTable As DataTable = New DataTable()
        Dim oDataRow As TableRow
        Dim GridTable As Table = New Table()
        With GridTable
            .ID = "Grid" + no.ToString()
            .Visible = True
            .CellPadding = 1
            .CellSpacing = 0
            .BorderWidth = Unit.Pixel(0)
            .GridLines = GridLines.None
        End With
        SheetPnl.Controls.Add(GridTable)
        ' Every row gets the same number of cells, which later code depends on when it indexes
        ' cells by column.
        For e1r As Integer = 0 To erLong - 1
            oDataRow = New TableRow()
            GridTable.Rows.Add(oDataRow)
            For e1c As Integer = 0 To ecLong - 1
                Dim ListTableCell As TableCell = New TableCell()
                oDataRow.Cells.Add(ListTableCell)
            Next
        Next

    End Sub

    ''' <summary>
    ''' For every "t" element anywhere in the document, fills and merges the cell ranges of its
    ''' child elements in that sheet's grid. The attribute s selects the merge mode, and each child
    ''' supplies r1, c1, r2, c2 (one-based) and hm.
    ''' </summary>
    Sub procTable()
        Dim nList As XmlNodeList
        Dim iSheet As Integer
        Dim oTNode As System.Xml.XmlElement
        Dim iMergeBy As Integer
        Dim oTable As Web.UI.WebControls.Table
        Dim sTableName As String
        Dim lLeft As Integer
        Dim lTop As Integer

        Dim lTC1, lTR1, lTC2, lTR2 As Long
        Dim oTRow As Web.UI.WebControls.TableRow
        Dim oTCell As Web.UI.WebControls.TableCell

        Dim i As Integer
        Dim j As Integer
        Dim vI As Integer
        Dim vJ As Integer
        ' GetElementsByTagName matches at any depth, not only direct children of the root.
        nList = moTpRoot.GetElementsByTagName("t")

        For Each oTNode In nList
            iSheet = CInt(oTNode.GetAttribute("sh"))
            iMergeBy = CInt(oTNode.GetAttribute("s"))

            If Not PanelMain.FindControl("Panel" & (iSheet - 1).ToString()) Is Nothing Then
                oTable = PanelMain.FindControl("Panel" & (iSheet - 1).ToString()).FindControl("Grid" & (iSheet - 1).ToString())
            End If

            For Each oNode As XmlElement In oTNode.ChildNodes
                lTR1 = CLng(oNode.GetAttribute("r1"))
                lTC1 = CLng(oNode.GetAttribute("c1"))
                lTR2 = CLng(oNode.GetAttribute("r2"))
                lTC2 = CLng(oNode.GetAttribute("c2"))
                lLeft = CInt(oNode.GetAttribute("hm"))
                ' Mode 0 merges a whole block into one cell, mode 1 merges each row, and mode 2
                ' merges each column. Mode 3 picks among no merge, per-row and per-column by hm.
                ' Any other value leaves the range untouched.
                Select Case iMergeBy
                    Case 0
                        ' The top-left cell becomes the anchor: insertObject fills it, and the
                        ' spans stretch it over the block. E.g. r1=2, r2=4, c1=1, c2=3 gives
                        ' RowSpan 3 and ColumnSpan 3.
                        oTCell = oTable.Rows(lTR1 - 1).Cells(lTC1 - 1)
                        insertObject(oNode, oTCell, iSheet, lTR1, lTC1)
                        oTCell.RowSpan = lTR2 - lTR1 + 1
                        oTCell.ColumnSpan = lTC2 - lTC1 + 1
                        ' Every cell except the anchor at i=0, j=0 is hidden and given an ID from
                        ' getId. A hidden cell is not rendered, so the spanning anchor takes its
                        ' place, yet it stays in the row to keep later column indexing correct.
                        For i = 0 To lTR2 - lTR1
                            oTRow = oTable.Rows(CInt(lTR1 - 1 + i))
                            For j = 0 To lTC2 - lTC1
                                If i = 0 Then
                                    If j <> 0 And (lTC2 - lTC1) > 0 Then
                                        sTableName = getId(iSheet, lTR1 + i, lTC1 + j)
                                        With oTRow.Cells(CInt(lTC1 - 1 + j))
                                            .Visible = False
                                            .ID = sTableName
                                        End With
                                    End If
                                Else
                                    sTableName = getId(iSheet, lTR1 + i, lTC1 + j)
                                    With oTRow.Cells(CInt(lTC1 - 1 + j))
                                        .Visible = False
                                        .ID = sTableName
                                    End With
                                End If
                            Next
                        Next
                    ' Each row of the range gets its own anchor in column c1, spanning c2 - c1 + 1
                    ' columns; the remaining cells of that row are hidden.
                    Case 1
                        For i = 0 To lTR2 - lTR1
                            oTRow = oTable.Rows(CInt(lTR1 - 1 + i))
                            oTCell = oTRow.Cells(CInt(lTC1 - 1))
                            insertObject(oNode, oTCell, iSheet, lTR1 + i, lTC1)
                            oTCell.ColumnSpan = lTC2 - lTC1 + 1
                            For j = 1 To lTC2 - lTC1
                                sTableName = getId(iSheet, lTR1 + i, lTC1 + j)
                                oTCell = oTRow.Cells(CInt(lTC1 - 1 + j))
                                With oTCell
                                    .Visible = False
                                    .ID = sTableName
                                End With
                            Next
                        Next
                    ' Each column of the range gets its own anchor in row r1, spanning r2 - r1 + 1
                    ' rows; the cells below it are hidden.
                    Case 2
                        For j = 0 To lTC2 - lTC1
                            oTCell = oTable.Rows(CInt(lTR1 - 1)).Cells(CInt(lTC1 - 1 + j))
                            insertObject(oNode, oTCell, iSheet, lTR1, lTC1 + j)
                            oTCell.RowSpan = lTR2 - lTR1 + 1
                            For i = 1 To lTR2 - lTR1
                                oTRow = oTable.Rows(CInt(lTR1 - 1 + i))
                                sTableName = getId(iSheet, lTR1 + i, lTC1 + j)
                                oTCell = oTRow.Cells(CInt(lTC1 - 1 + j))
                                With oTCell
                                    .Visible = False
                                    .ID = sTableName
                                End With
                            Next
                        Next
                    Case 3
                        ' hm chooses the layout within mode 3, and any value other than 0, 1 or 2
                        ' changes nothing.
                        Select Case lLeft
                            ' No merge: insertObject runs on every cell of the range with that
                            ' cell's own row and column.
                            Case 0
                                For vI = 0 To lTR2 - lTR1
                                    For vJ = 0 To lTC2 - lTC1
                                        oTCell = oTable.Rows(CInt(lTR1 - 1 + vI)).Cells(CInt(lTC1 - 1 + vJ))
                                        insertObject(oNode, oTCell, iSheet, lTR1 + vI, lTC1 + vJ)
                                    Next
                                Next


                            ' Same per-row merge as mode 1.
                            Case 1
                                For vI = 0 To lTR2 - lTR1
                                    oTRow = oTable.Rows(CInt(lTR1 - 1 + vI))
                                    oTCell = oTRow.Cells(CInt(lTC1 - 1))
                                    insertObject(oNode, oTCell, iSheet, lTR1 + vI, lTC1)
                                    oTCell.ColumnSpan = lTC2 - lTC1 + 1
                                    For vJ = 1 To lTC2 - lTC1
                                        oTRow.Cells(CInt(lTC1 - 1 + vJ)).Visible = False
                                        sTableName = getId(iSheet, lTR1 + vI, lTC1 + vJ)
                                        oTCell = oTRow.Cells(CInt(lTC1 - 1 + vJ))
                                        With oTCell
                                            .Visible = False
                                            .ID = sTableName
                                        End With
                                    Next
                                Next
                            ' Same per-column merge as mode 2.
                            Case 2
                                For vJ = 0 To lTC2 - lTC1
                                    oTCell = oTable.Rows(CInt(lTR1 - 1)).Cells(CInt(lTC1 - 1 + vJ))
                                    insertObject(oNode, oTCell, iSheet, lTR1, lTC1 + vJ)
                                    oTCell.RowSpan = lTR2 - lTR1 + 1
                                    For vI = 1 To lTR2 - lTR1
                                        oTRow = oTable.Rows(CInt(lTR1 - 1 + vI))
                                        sTableName = getId(iSheet, lTR1 + vI, lTC1 + vJ)
                                        oTCell = oTRow.Cells(CInt(lTC1 - 1 + vJ))
                                        With oTCell
                                            .Visible = False
                                            .ID = sTableName
                                        End With
                                    Next
                                Next
                        End Select
                End Select

            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds a cell ID from sheet, row and column joined by hyphens, e.g. sheet 2, row 5, column 3
    ''' gives "2-5-3".
    ''' </summary>
    Public Function getId(ByVal sh As Integer, ByVal r As Long, ByVal c As Long) As String
        getId = CStr(sh) + "-" + CStr(r) + "-" + CStr(c)
    End Function

End Class

End Namespace
