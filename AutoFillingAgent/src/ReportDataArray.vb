' Builds and fills an in-memory grid of cell text for a report from the XML trees held by a
' ReportToFill, with one entry per sheet holding rows of column strings. Clear sizes each sheet
' from its bounds and from the furthest row and column reached by template tables and pc elements,
' and fills every cell with an empty string. Update writes fixed cell values first and then record
' values, placing each record cell by its template field and block mode. UpdateByFieldList
' rewrites only the listed fields. Clear must run first, because the update methods index the grid
' directly and never grow it.
Option Strict Off
Option Explicit On 

Imports System.Xml


Public Class ReportDataArray

    ''' <summary>
    ''' Indexed as moArrV(sheet)(row)(column), with the sheet index zero-based and row and column
    ''' numbers used exactly as they appear in the XML attributes, so index 0 stays unused when
    ''' those numbers start at one.
    ''' </summary>
    Private moArrV As New ArrayList ' ArrayList is more dynamic than array, this array contains all data of report.
    Private moReport As ReportToFill

    ''' <summary>
    ''' Setting this replaces the grid that every method reads and writes, so a replacement must
    ''' keep the same three-level shape and at least the same sizes, or later updates index out of
    ''' range.
    ''' </summary>
    Public Property ArrV() As ArrayList
        Get
            Return moArrV
        End Get
        Set(ByVal Value As ArrayList)
            moArrV = Value
        End Set
    End Property

    ''' <summary>
    ''' Only keeps the reference; no grid rows exist until Clear runs, and before that any update
    ''' fails on its first index.
    ''' </summary>
    Public Sub New(ByRef Report As ReportToFill)
        moReport = Report
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from scratch, sizing each sheet to the largest row and column any sheet
    ''' bound, template table or pc element reaches, so that Update and UpdateByFieldList can write
    ''' without bounds checks.
    ''' </summary>
    Public Sub Clear()
        Dim liCount As Integer
        Dim rows, cols As Long
        Dim sheetElement As XmlElement
        Dim arrC, arrR As ArrayList
        Dim iR, iC As Object
        Dim liR, liC As Integer
        Dim oVNode As XmlElement
        Try

            moArrV.Clear()
            ' Sheets are looked up by i from 1 up to the number of children of moBkRoot, so each
            ' position needs a matching sh element; a missing one leaves sheetElement Nothing and
            ' the attribute reads fail.
            For liCount = 0 To moReport.moBkRoot.ChildNodes.Count - 1
                sheetElement = moReport.moBkRoot.SelectSingleNode("sh[@i=" & liCount + 1 & "]")
                ' Last used column: for example c1=3 and cn=5 give cols=7.
                cols = CType(sheetElement.GetAttribute("c1"), Long) + CType(sheetElement.GetAttribute("cn"), Long) - 1
                rows = CType(sheetElement.GetAttribute("r1"), Long) + CType(sheetElement.GetAttribute("rn"), Long) - 1

                ' A sheet with zero rows or columns gets an empty grid, so later sheets keep their
                ' indexes.
                If rows = 0 Or cols = 0 Then
                    moArrV.Add(New ArrayList)
                    Continue For
                End If

                ' One past the last row and column; the fill loops run 0 To iR inclusive, so r1=1
                ' and rn=10 give rows=10, iR=11 and row indexes 0 to 11.
                iR = rows + 1
                iC = cols + 1

                ' Selects a template table on this sheet whose r2 is not below any same-sheet
                ' sibling's r2, which is a table holding the largest r2; if that is 15 in the
                ' example above, Math.Max makes iR 15 and rows 0 to 15 are created.
                oVNode = moReport.moTsNode.SelectSingleNode( _
                    "t[@sh='" & (liCount + 1) & "' and not(@r2 < preceding-sibling::t[@sh='" & (liCount + 1) & "']/@r2) and not(@r2 < following-sibling::t[@sh='" & (liCount + 1) & "']/@r2)]")

                If Not oVNode Is Nothing Then
                    iR = Math.Max(iR, CType(oVNode.GetAttribute("r2"), Long))
                End If

                oVNode = moReport.moTsNode.SelectSingleNode( _
                    "t[@sh='" & (liCount + 1) & "' and not(@c2 < preceding-sibling::t[@sh='" & (liCount + 1) & "']/@c2) and not(@c2 < following-sibling::t[@sh='" & (liCount + 1) & "']/@c2)]")

                If Not oVNode Is Nothing Then
                    iC = Math.Max(iC, CType(oVNode.GetAttribute("c2"), Long))
                End If

                ' The pc elements may reach beyond the sheet as well; r2, c2, r2_n and c2_n are
                ' each compared only among pc nodes on this sheet with a value above zero, using
                ' the preceding and following axes, so nodes anywhere in the tree are compared,
                ' not just siblings.
                If Not moReport.moFsRoot Is Nothing Then
                    If moReport.moFsRoot.ChildNodes.Count > 0 Then
                        oVNode = moReport.moFsRoot.SelectSingleNode( _
                            ".//pc[@sh='" & (liCount + 1) & "' and @r2>0 and not(@r2 < preceding::pc[@sh='" & (liCount + 1) & "' and @r2>0]/@r2) and not (@r2 <following::pc[@sh='" & (liCount + 1) & "' and @r2>0]/@r2)]")

                        If Not oVNode Is Nothing Then
                            iR = Math.Max(iR, CType(oVNode.GetAttribute("r2"), Long))
                        End If

                        oVNode = moReport.moFsRoot.SelectSingleNode( _
                            ".//pc[@sh='" & (liCount + 1) & "' and @c2>0 and not(@c2 < preceding::pc[@sh='" & (liCount + 1) & "' and @c2>0]/@c2) and not (@c2 <following::pc[@sh='" & (liCount + 1) & "' and @c2>0]/@c2)]")
                        If Not oVNode Is Nothing Then
                            iC = Math.Max(iC, CType(oVNode.GetAttribute("c2"), Long))
                        End If

                        oVNode = moReport.moFsRoot.SelectSingleNode( _
                            ".//pc[@sh='" & (liCount + 1) & "' and @r2_n>0 and not(@r2_n < preceding::pc[@sh='" & (liCount + 1) & "' and @r2_n>0]/@r2_n) and not(@r2_n < following::pc[@sh='" & (liCount + 1) & "' and @r2_n>0]/@r2_n)]")
                        If Not oVNode Is Nothing Then
                            iR = Math.Max(iR, CType(oVNode.GetAttribute("r2_n"), Long))
                        End If

                        oVNode = moReport.moFsRoot.SelectSingleNode( _
                            ".//pc[@sh='" & (liCount + 1) & "' and @c2_n>0 and not(@c2_n < preceding::pc[@sh='" & (liCount + 1) & "' and @c2_n>0]/@c2_n) and not(@c2_n < following::pc[@sh='" & (liCount + 1) & "' and @c2_n>0]/@c2_n)]")
                        If Not oVNode Is Nothing Then
                            iC = Math.Max(iC, CType(oVNode.GetAttribute("c2_n"), Long))
                        End If
                    End If
                End If

                arrR = New ArrayList
                moArrV.Add(arrR)
                For liR = 0 To iR
                    arrC = New ArrayList
                    arrR.Add(arrC)
                    For liC = 0 To iC
                        arrC.Add("")
                    Next liC
                Next liR
            Next
        Catch oEx As XmlException
            Throw oEx
        End Try

    End Sub

    ''' <summary>
    ''' Fixed cells are written before record tables, so a record cell that is empty or "0" keeps a
    ''' fixed value already in the grid (see UpdateArrayElement).
    ''' </summary>
    Public Sub Update()
        Dim cols As Long
        Dim rows As Long
        Dim iSheet As Integer
        ' When there is no cs element, fixed cells are skipped and only record tables are applied.
        Dim valueTable As XmlElement = moReport.moTpRoot.SelectSingleNode("WebContent/cs")
        Dim fieldElement, fixedCellElement As XmlElement
        Dim sheetCellsElement, cell As XmlElement
        Dim processMode As Integer
        Dim templateTable As XmlElement
        Dim blockInstance As Integer
        Dim id, value As String
        Dim recordTables As XmlNodeList
        Dim removedCells As ArrayList

        If valueTable IsNot Nothing Then

        For Each sheetCellsElement In valueTable.ChildNodes
            ' The sheet's i attribute counts from one; subtracting one gives the grid's zero-based
            ' sheet index.
            iSheet = CInt(sheetCellsElement.GetAttribute("i") - 1)
            For Each fixedCellElement In sheetCellsElement.ChildNodes
                rows = CType(fixedCellElement.GetAttribute("r1"), Long)
                cols = CType(fixedCellElement.GetAttribute("c1"), Long)
                ' A fixed cell without a val child leaves its grid cell as it was.
                If fixedCellElement.SelectSingleNode("val") IsNot Nothing Then
                    value = CType(fixedCellElement.SelectSingleNode("val"), XmlElement).GetAttribute("v")
                    moArrV.Item(iSheet).Item(rows).Item(cols) = value
                End If
            Next

        Next
        End If

        ' GetElementsByTagName returns every t element at any depth, and each one is matched to
        ' its template table through the shared i attribute.
        recordTables = moReport.moRcRoot.GetElementsByTagName("t")
        For Each recordTable As XmlElement In recordTables
            id = recordTable.GetAttribute("i")

            templateTable =
                CType(moReport.moTsNode.SelectSingleNode("t[@i='" & id & "']"), XmlElement)
            iSheet = CInt(templateTable.GetAttribute("sh") - 1)
            processMode = CInt(templateTable.GetAttribute("s"))

            ' Cross tables place cells by the x and y of their records rather than by block
            ' number, so they take their own path.
            If processMode = ReportToFill.esStyleCross Then
                UpdateForCrossTable(recordTable, templateTable, iSheet,
                                    moReport.msRules)
                Continue For
            End If

            For Each blockInstanceElem As XmlElement In recordTable.ChildNodes
                blockInstance = CInt(blockInstanceElem.GetAttribute("n"))
                ' Cells whose id has no field in any template are collected and removed from the
                ' record XML only after the loop, because removing children while enumerating
                ' ChildNodes would disturb the enumeration.
                removedCells = New ArrayList

                For Each cell In blockInstanceElem.ChildNodes

                    id = cell.GetAttribute("i")
                    fieldElement = CType(moReport.moTsNode.SelectSingleNode("t/f[@i='" & id & "']"),
                                         XmlElement)
                    If fieldElement Is Nothing Then
                        removedCells.Add(cell)
                        Continue For
                    End If
                    rows = CType(fieldElement.GetAttribute("r1"), Long)
                    cols = CType(fieldElement.GetAttribute("c1"), Long)
                    Select Case processMode
                        Case ReportToFill.esStyleSimple ' set value 
                        Case ReportToFill.esStyleByRow
                            ' Block n is offset from the field's own position: a field at r1=5 in
                            ' block 3 lands on row 7, and block 1 stays on row 5.
                            rows += blockInstance - 1
                        Case ReportToFill.esStyleByCol
                            cols += blockInstance - 1
                        Case ReportToFill.esStyleCross

                    End Select
                    UpdateArrayElement(cell, iSheet, rows, cols, moReport.msRules)
                Next

                For Each removedCell As XmlElement In removedCells
                    blockInstanceElem.RemoveChild(removedCell)
                Next
            Next

        Next recordTable

    End Sub

    ''' <summary>
    ''' Writes one record cell into the grid. An empty or zero value yields to a non-empty grid
    ''' value, and the value is formatted by its bt type before storing.
    ''' </summary>
    Private Sub UpdateArrayElement(oVNode As XmlElement, sheetNo As Integer,
                                   r As Integer, c As Integer, ByRef rules As String)
        Dim blnUseOrigV As Boolean = False
        Dim ruleExists As Boolean
        Dim iBT As Integer
        Dim value As String, origV As String
        Dim id As String, ruleNode As XmlElement


        value = oVNode.GetAttribute("v")
        origV = value
        iBT = CInt(oVNode.GetAttribute("bt"))
        id = oVNode.GetAttribute("i")

        ruleExists = False
        ' Both branches test the same thing, so a field's rules are collected only when the value
        ' is neither empty nor "0", whatever its type.
        If iBT = ReportToFill.esTypeNum And value <> "0" And value <> "" Then
            ruleExists = True
        ElseIf value <> "" And value <> "0" Then
            ruleExists = True
        End If

        If ruleExists Then

            ruleNode = CType(moReport.moTsNode.SelectSingleNode("t/f[@i='" & id & "' and @rules!='']"),
                XmlElement)

            If ruleNode IsNot Nothing Then

                ' The rules are appended to moReport.msRules directly with a comma separator.
                Util.AppendItemToList(ruleNode.GetAttribute("rules"), moReport.msRules, ",")
            End If
        End If

        ' An empty or "0" record value does not wipe a real value already in the grid, such as a
        ' fixed cell; the grid value is kept and also written back into the record's v attribute
        ' so the XML matches the grid.
        If value = "" Or value = "0" Then

            If moArrV.Item(sheetNo).Item(CInt(r)).Item(CInt(c)) <> "" _
                And moArrV.Item(sheetNo).Item(CInt(r)).Item(CInt(c)) <> "0" Then

                value = CStr(moArrV.Item(sheetNo).Item(CInt(r)).Item(CInt(c)))

                oVNode.SetAttribute("v", value)
            End If
        End If

        If value <> "" And iBT <> ReportToFill.esTypeLink And
            iBT <> ReportToFill.esTypePic Then
            ' Links and pictures keep their raw text. Numeric dates go through Util.NumToDate, and
            ' numeric numbers are reformatted with an empty format string, which gives general
            ' formatting.
            If iBT = ReportToFill.esTypeDate And IsNumeric(value) Then
                value = Util.NumToDate(CType(value, Double))
            Else
                If iBT = ReportToFill.esTypeNum And IsNumeric(value) Then
                    value = Format(CType(value, Double), "")
                End If
            End If
        End If
        moArrV.Item(sheetNo).Item(r).Item(c) = value

    End Sub

    ''' <summary>
    ''' Places cross-table record cells. Titles with hm 1 or 2 use one coordinate from the template
    ''' and the other from the record row, and data cells with hm 0 use both x and y from the record
    ''' row.
    ''' </summary>
    Private Sub UpdateForCrossTable(oValTNode As XmlElement, oTNode As XmlElement, sheetNo As Integer,
                                      ByRef rules As String)
        Dim id As Integer, hm As Integer
        Dim rowValue, rowTitle As XmlElement
        Dim fTNode As XmlElement
        Dim ch As Long, cv As Long
        Dim rows, cols, r2, c2 As Long
        ' The data field (hm=0) anchors the titles: its r1 and c1 select which record rows belong
        ' to each title axis.
        fTNode = CType(oTNode.SelectSingleNode("f[@hm=0]"),
           XmlElement)
        rows = CType(fTNode.GetAttribute("r1"), Long)
        cols = CType(fTNode.GetAttribute("c1"), Long)
        Dim oValRows As XmlNodeList
        For Each rowTitle In oTNode
            hm = CInt(rowTitle.GetAttribute("hm"))
            id = CInt(rowTitle.GetAttribute("i"))
            ' A title with hm 1 is written in its own template column at the record's x row,
            ' taking only record rows whose y equals the data field's c1; for example, a title at
            ' c1=2 with the data field at c1=4 maps the record row x=7, y=4 to grid(7)(2).
            If hm = 1 Then
                c2 = CLng(rowTitle.GetAttribute("c1"))
                oValRows = oValTNode.SelectNodes("r/f[@i='" & id & "' and ../@y='" & cols & "']")
                For Each rowValue In oValRows
                    ch = CType(CType(rowValue.ParentNode, XmlElement).GetAttribute("x"), Long)
                    UpdateArrayElement(rowValue, sheetNo, ch, c2, rules)
                Next rowValue
            ElseIf hm = 2 Then
                ' A title with hm 2 is written in its own template row at the record's y column,
                ' taking only record rows whose x equals the data field's r1.
                ch = CType(rowTitle.GetAttribute("r1"), Long)
                oValRows = oValTNode.SelectNodes("r/f[@i='" & id & "' and ../@x='" & rows & "']")
                For Each rowValue In oValRows
                    c2 = CType(CType(rowValue.ParentNode, XmlElement).GetAttribute("y"), Long)
                    UpdateArrayElement(rowValue, sheetNo, ch, c2, rules)
                Next rowValue
            ElseIf hm = 0 Then
                oValRows = oValTNode.SelectNodes("r/f[@i='" & id & "']")
                For Each rowValue In oValRows
                    ch = CType(CType(rowValue.ParentNode, XmlElement).GetAttribute("x"), Long)
                    cv = CType(CType(rowValue.ParentNode, XmlElement).GetAttribute("y"), Long)
                    UpdateArrayElement(rowValue, sheetNo, ch, cv, rules)
                Next rowValue
            End If

        Next
    End Sub

    ''' <summary>
    ''' Rewrites the grid only for the listed field ids. Unlike Update, it does not append rules or
    ''' write back to the XML, and it lets empty values overwrite existing cells.
    ''' </summary>
    Public Sub UpdateByFieldList(fldLst As String, flds_ops As String)
        Dim row1, col1, row2, col2, r, r2, c, c2 As Integer
        Dim bt As Integer
        Dim idNodeSet As XmlNodeList
        Dim sheetNo As Integer
        Dim id As String
        Dim blockMode, hm As Integer
        Dim cN As XmlElement
        ' Wrapping both the list and the id in commas makes the match exact: the list "1,12"
        ' becomes ",1,12," and contains ",12," but not ",2,".
        idNodeSet = moReport.moTpRoot.SelectNodes(
            "ts/t/f[contains('," & fldLst & ",',concat(',',@i,','))]")
        Dim rowNodeSet1, rowNodeSet2 As XmlNodeList
        Dim blkN1, blkN2 As XmlElement
        Dim value As String
        For Each oFNode As XmlElement In idNodeSet

            id = oFNode.GetAttribute("i")
            blockMode = CInt(CType(oFNode.ParentNode, XmlElement).GetAttribute("s"))
            sheetNo = CInt(
                CType(oFNode.ParentNode, XmlElement).GetAttribute("sh") - 1)
            row1 = CInt(oFNode.GetAttribute("r1"))
            col1 = CInt(oFNode.GetAttribute("c1"))
            row2 = CInt(oFNode.GetAttribute("r2"))
            col2 = CInt(oFNode.GetAttribute("c2"))
            r = row1
            r2 = row2
            c = col1
            c2 = col2
            hm = CInt(oFNode.GetAttribute("hm"))

            ' The hm filters match UpdateForCrossTable: title fields take only record rows on the
            ' field's own column (hm 1) or row (hm 2).
            If hm = 1 Then
                rowNodeSet1 = moReport.moRcRoot.SelectNodes(
                                       "d/t/r/f[@i='" & id & "' and ../@y='" & col1 & "']")
            ElseIf hm = 2 Then
                rowNodeSet1 = moReport.moRcRoot.SelectNodes(
                                    "d/t/r/f[@i='" & id & "' and ../@x='" & r & "']")
            Else
                rowNodeSet1 = moReport.moRcRoot.SelectNodes(
                                    "d/t/r/f[@i='" & id & "']")
            End If
            blkN1 = Nothing
            blkN2 = Nothing

            For Each cN In rowNodeSet1
                blkN1 = CType(cN.ParentNode, XmlElement)

                ' In simple mode the field's whole r1..r2 by c1..c2 range is filled. The row and
                ' column modes narrow it to a single row or column, taken from the record's x or y
                ' or else from block n. Cross mode takes the position from x and y as hm allows.
                Select Case blockMode
                    Case ReportToFill.esStyleSimple
                    Case ReportToFill.esStyleByRow
                        If blkN1.Attributes.GetNamedItem("x") IsNot Nothing Then
                            r = CInt(blkN1.GetAttribute("x"))
                        Else
                            ' Without x, block n is offset from the field's first row: row1=5 and
                            ' n=3 give row 7.
                            r = CInt(row1 + CType(blkN1.GetAttribute("n"), Double) - 1)
                        End If
                        r2 = r
                    Case ReportToFill.esStyleByCol
                        If blkN1.Attributes.GetNamedItem("y") IsNot Nothing Then
                            c = CInt(blkN1.GetAttribute("y"))
                        Else
                            c = CInt(col1 + CType(blkN1.GetAttribute("n"), Double) - 1)
                        End If
                        c2 = c
                    Case ReportToFill.esStyleCross
                        If hm = 1 Then
                            r = CInt(blkN1.GetAttribute("x"))
                            r2 = r
                        ElseIf hm = 2 Then
                            c = CInt(blkN1.GetAttribute("y"))
                            c2 = c
                        Else
                            r = CInt(blkN1.GetAttribute("x"))
                            c = CInt(blkN1.GetAttribute("y"))
                            r2 = r
                            c2 = c
                        End If
                End Select


                value = cN.GetAttribute("v")
                bt = CInt(cN.GetAttribute("bt"))
                id = cN.GetAttribute("i")

                ' Uses the same formatting as UpdateArrayElement, so both paths store identical
                ' text for the same value.
                If value <> "" And bt <> ReportToFill.esTypeLink And
                    bt <> ReportToFill.esTypePic Then
                    If bt = ReportToFill.esTypeDate And IsNumeric(value) Then
                        value = Util.NumToDate(CType(value, Double))
                    Else
                        If bt = ReportToFill.esTypeNum And IsNumeric(value) Then
                            value = Format(CType(value, Double), "")
                        End If
                    End If
                End If

                Dim blNum As Boolean = False
                If bt = ReportToFill.esTypeNum Then
                    blNum = True
                End If
                ' A numeric field whose value is still not numeric, including an empty one, is
                ' stored as "0".
                If blNum AndAlso Not IsNumeric(value) Then
                    value = 0
                End If


                ' Both bounds are inclusive; when several record rows map to the same range, the
                ' last one processed wins.
                For ri As Integer = r To r2
                    For ci As Integer = c To c2
                        moArrV.Item(sheetNo).Item(ri).Item(ci) = value
                    Next
                Next
            Next
        Next
    End Sub

End Class
