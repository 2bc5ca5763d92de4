' Recalculates formula cells and evaluates conditional formats from XML definitions: a formula
' tree (fm/rcs/rc target ranges with pc parameter ranges), a type tree (ts/t/f ranges carrying a
' bt base type) and format-condition nodes (fcs holding rng, fc and fm). getNeedCalCellsByParam
' and getFmtConditionByParam start from one cell and collect the cells whose formula or condition
' reads it, with getResultRng narrowing sliding ranges. doCalculate then evaluates the formula
' cells in ascending depth through Calculate, which fills parameters from the shared arrV grid via
' getParamsRng, runs ESCalculator.Calculator and writes each result back into arrV for later
' cells. calFormatConditions picks the xl style for each cell the same way.
Imports System.Xml

Namespace calculator
Module calculator
    ''' <summary>
    ''' Carries the connection details that Calculate copies onto every ESCalculator.Calculator it
    ''' creates: server, database, the caller's rcId and the session's ConnId.
    ''' </summary>
    Public Structure op
        Public ServerName As String
        Public DBName As String
        Public RcId As String
        Public SessionId As String
    End Structure

    ''' <summary>
    ''' Evaluates every cell keyed in hCells in ascending order of its integer value, the
    ''' id-to-depth shape that getNeedCalCellsByParam builds. Each result is written into arrV by
    ''' Calculate and appended to arrResult as a Hashtable with t (zero-based sheet), r, c, v and
    ''' txt. An empty hCells gives zero-length arrays and adds nothing.
    ''' </summary>
    Public Sub doCalculate(ByVal hCells As Hashtable, ByVal page As Web.UI.Page, ByVal tpRoot As XmlElement, ByVal rcId As String, ByVal fsRoot As XmlElement _
    , ByRef arrV As ArrayList, ByRef arrResult As ArrayList)
        ' Both the ResourceManager and the connection info come from application and session
        ' state, so this must run inside a live page request with Session("conn") set.
        Dim rm As Resources.ResourceManager = page.Application("RM")

        Dim r As Integer, c As Integer, sheetNo As Integer, id As String
        Dim v As String, txt As String
        Dim thisConnInfo As ESWeb.inc.connInfo = page.Session("conn")
        Dim thisOp As New op
        With thisOp
            .ServerName = thisConnInfo.Server
            .DBName = thisConnInfo.DBName
            .RcId = rcId
            .SessionId = thisConnInfo.ConnId
        End With

        '对坐标排序
        Dim mArr(hCells.Count - 1) As Integer
        Dim sArr(hCells.Count - 1) As String
        ' The Hashtable yields its entries in no fixed order, so each DictionaryEntry is copied
        ' into parallel arrays: depths in mArr and ids in sArr, at the same index.
        Dim en As IEnumerator, i As Integer = 0
        en = hCells.GetEnumerator()
        While en.MoveNext()
            Dim pair As Object = en.Current
            mArr(i) = pair.value
            sArr(i) = pair.key
            i = i + 1
        End While
        ' Sorting with mArr as keys reorders sArr to match, so lower depths are calculated first.
        ' A cell therefore reads already-updated values of the cells it depends on, provided those
        ' were given smaller depths. Equal depths keep no guaranteed relative order.
        Array.Sort(mArr, sArr)

        ' Each id has the form "sheet-row-col" produced by joinId; parseId splits it back into a
        ' one-based sheet number, row and column.
        en = sArr.GetEnumerator
        Do While en.MoveNext
            id = en.Current
            parseId(id, sheetNo, r, c)
            Calculate(thisOp, sheetNo, r, c, tpRoot, fsRoot, rm, arrV, v, txt)
            Dim h As New Hashtable
            ' The sheet is stored zero-based here, matching the index Calculate uses into arrV,
            ' while Calculate itself receives the one-based number.
            h.Add("t", sheetNo - 1)
            h.Add("r", r)
            h.Add("c", c)
            h.Add("v", v)
            h.Add("txt", txt)
            arrResult.Add(h)
        Loop
    End Sub
    ''' <summary>
    ''' Collects into hResult, keyed by cell id, the fcs condition nodes that must be re-evaluated
    ''' when cell (sh, r, c) changes. Two sources are used: conditions whose own range covers the
    ''' cell, and conditions whose formula parameters read the cell. An id already present is never
    ''' replaced, so the first node found for a cell wins.
    ''' </summary>
    Public Sub getFmtConditionByParam(ByVal fcsAllNode As XmlElement, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByRef hResult As Hashtable)
        Dim fcsNode As XmlElement = fcsAllNode
        Dim col As Integer, row As Integer, lastCol As Integer, bottom As Integer, nSh As Integer
        Dim fNode As XmlElement, rngNode As XmlElement, pcNode As XmlElement
        Dim pCondition As String, id As String

        Dim fcNodes As XmlNodeList
        ' The predicates run relative to each fc, so ../rng is the range of the enclosing fcs;
        ' only type-1 (value comparison) conditions count here, and the whole fcs element is
        ' returned.
        fcNodes = fcsNode.SelectNodes("fcs[fc[@type=1 and ../rng/@sh=" & sh & " and ../rng/@r1<=" & r & " and ../rng/@r2>=" & r & " and ../rng/@c1<=" & c & " and ../rng/@c2>=" & c & "]]")
        For Each fNode In fcNodes
            ' Every match adds the same id, the changed cell itself, so with several matching fcs
            ' nodes only the first is kept.
            id = joinId(sh, r, c)
            If Not hResult.ContainsKey(id) Then hResult.Add(id, fNode)
        Next

        ' Matches parameter ranges on sheet sh that cover (r, c) either directly or once their
        ' bottom row is extended to r2_n or their right column to c2_n, the far edge a sliding
        ' parameter reaches across the formula's range.
        pCondition = "fcs/fc/fm/pc[@sh='" & sh & "' and ("
        pCondition = pCondition & "(@r1<=" & r.ToString & " and @r2>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & ")"
        pCondition = pCondition & " or (@r1<=" & r.ToString & " and @r2_n>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & ")"
        pCondition = pCondition & " or (@r1<=" & r.ToString & " and @r2>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2_n>=" & c.ToString & ")"
        pCondition = pCondition & ")]"
        fcNodes = fcsAllNode.SelectNodes(pCondition)
        For Each pcNode In fcNodes
            ' A pc sits under fm, fc and fcs, so three parents up is the fcs node whose rng
            ' defines which cells the condition applies to.
            fNode = pcNode.ParentNode.ParentNode.ParentNode
            rngNode = fNode.SelectSingleNode("rng")
            ' For a range wider than one cell, only the rows and columns whose shifted parameter
            ' window covers (r, c) are added, as worked out by getResultRng.
            If CLng(rngNode.GetAttribute("r2")) > CLng(rngNode.GetAttribute("r1")) Or CLng(rngNode.GetAttribute("c2")) > CLng(rngNode.GetAttribute("c1")) Then
                nSh = CInt(rngNode.GetAttribute("sh"))
                getResultRng(pcNode, rngNode, r, c, row, col, bottom, lastCol)
                For ii As Integer = row To bottom
                    For jj As Integer = col To lastCol
                        id = joinId(nSh, ii, jj)
                        If Not hResult.ContainsKey(id) Then hResult.Add(id, fNode)
                    Next
                Next
            Else
                ' A single-cell condition range is keyed straight from its rng attributes,
                ' whatever parameter matched.
                id = joinId(rngNode.GetAttribute("sh"), rngNode.GetAttribute("r1"), rngNode.GetAttribute("c1"))
                If Not hResult.ContainsKey(id) Then hResult.Add(id, fNode)
            End If
        Next

    End Sub


    ''' <summary>
    ''' Adds to hFormulaCells every formula cell that depends, directly or transitively, on cell
    ''' (sh, r, c), mapping its id to the depth from getFormulaDeep. The result is what doCalculate
    ''' takes to order recalculation.
    ''' </summary>
    Public Sub getNeedCalCellsByParam(ByVal sh As Integer, ByVal r As Int64, ByVal c As Int64, ByVal fsRoot As XmlElement, ByRef hFormulaCells As Hashtable)
        Dim col As Int64, row As Int64, lastCol As Int64, bottom As Int64, nSh As Integer
        Dim rcNodes As XmlNodeList, rcNode As XmlElement
        Dim pCondition As String = "", id As String

        ' Same covering test as in getFmtConditionByParam, but over formula parameters: a pc
        ' matches when its own range, or the range stretched to r2_n or c2_n, contains the cell.
        pCondition = "fm/rcs/rc/pc[@sh='" & sh & "' and ("
        pCondition = pCondition & "(@r1<=" & r.ToString & " and @r2>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & ")"
        pCondition = pCondition & " or (@r1<=" & r.ToString & " and @r2_n>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & ")"
        pCondition = pCondition & " or (@r1<=" & r.ToString & " and @r2>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2_n>=" & c.ToString & ")"
        pCondition = pCondition & ")]"

        rcNodes = fsRoot.SelectNodes(pCondition)
        For Each pNode As XmlElement In rcNodes
            ' The pc's parent rc is the formula's target range on its own sheet nSh, which can
            ' differ from sh.
            rcNode = pNode.ParentNode
            nSh = rcNode.GetAttribute("sh")
            If CLng(rcNode.GetAttribute("r2")) > CLng(rcNode.GetAttribute("r1")) Or CLng(rcNode.GetAttribute("c2")) > CLng(rcNode.GetAttribute("c1")) Then
                ' row, col, bottom and lastCol receive the first row, first column, last row and
                ' last column to visit.
                getResultRng(pNode, rcNode, r, c, row, col, bottom, lastCol)

                For ii As Int64 = row To bottom
                    For jj As Int64 = col To lastCol
                        id = joinId(nSh, ii, jj)
                        ' The ContainsKey guard both avoids duplicates and ends the recursion: a
                        ' cell is expanded only the first time it is seen, so circular references
                        ' stop instead of looping. Each newly added cell is then treated as a
                        ' changed cell in turn.
                        If Not hFormulaCells.ContainsKey(id) Then
                            hFormulaCells.Add(id, getFormulaDeep(ii, jj, rcNode))
                            getNeedCalCellsByParam(nSh, ii, jj, fsRoot, hFormulaCells)
                        End If
                    Next
                Next
            Else
                ' A single-cell target is taken directly from r1 and c1; no narrowing is needed.
                row = rcNode.GetAttribute("r1")
                col = rcNode.GetAttribute("c1")
                id = joinId(nSh, row, col)
                If Not hFormulaCells.ContainsKey(id) Then
                    hFormulaCells.Add(id, getFormulaDeep(row, col, rcNode))
                    getNeedCalCellsByParam(nSh, row, col, fsRoot, hFormulaCells)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Given a changed cell (r, c) and a parameter pc of formula range rcNode, returns in r1..r2
    ''' and c1..c2 the part of rcNode whose parameter window covers the cell. It starts from the
    ''' whole rcNode range and narrows a direction only when the range spans it and the pc slides
    ''' both its edges in that direction (r1 &lt; r1_n and r2 &lt; r2_n, or the c equivalents). It
    ''' is the inverse of getParamsRng.
    ''' </summary>
    Public Sub getResultRng(ByVal pcNode As XmlElement, ByVal rcNode As XmlElement, ByVal r As Int64, ByVal c As Int64, ByRef r1 As Int64, ByRef c1 As Int64, ByRef r2 As Int64, ByRef c2 As Int64)
        Dim firstR As Int64 = -1, secR As Int64 = -1
        Dim topr As Int64, leftc As Int64

        ' Default: every cell of the formula range depends on the changed cell, which holds for
        ' fixed (non-sliding) parameters.
        r1 = rcNode.GetAttribute("r1")
        r2 = rcNode.GetAttribute("r2")
        c1 = rcNode.GetAttribute("c1")
        c2 = rcNode.GetAttribute("c2")

        If CLng(rcNode.GetAttribute("r2")) > CLng(rcNode.GetAttribute("r1")) Then
            If Not pcNode.Attributes.GetNamedItem("r1_n") Is Nothing Then '横向合并
                ' Only a window whose top and bottom both move is handled here; a window with only
                ' one moving edge keeps the full row span.
                If CLng(pcNode.GetAttribute("r1")) < CLng(pcNode.GetAttribute("r1_n")) And CLng(pcNode.GetAttribute("r2")) < CLng(pcNode.GetAttribute("r2_n")) Then
                    firstR = -1 : secR = -1
                    ' Offset topr moves the window [pc.r1+topr, pc.r2+topr]; firstR is the first
                    ' offset containing r and secR the last consecutive one. Example: pc rows 1..2
                    ' with r1_n=6, rc starting at row 5, r=3: offset 0 gives 1..2 (no), 1 gives
                    ' 2..3 (yes), 2 gives 3..4 (yes), 3 gives 4..5 (no), so firstR=1, secR=2 and
                    ' the result is rows 6..7.
                    For topr = 0 To CDbl(pcNode.GetAttribute("r1_n")) - CDbl(pcNode.GetAttribute("r1"))
                        If (CDbl(pcNode.GetAttribute("r1")) + topr <= r And r <= CDbl(pcNode.GetAttribute("r2")) + topr) Then
                            If firstR = -1 Then
                                firstR = topr
                            End If
                        Else
                            If firstR <> -1 Then
                                secR = topr - 1
                                Exit For
                            End If
                        End If
                    Next
                    ' When the window still covers r at the last offset, the loop ends without
                    ' setting secR; the loop counter is then one past its bound, so topr - 1 is
                    ' the last offset.
                    If firstR <> -1 And secR = -1 Then 'secR == -1表示secR尚未赋值
                        secR = topr - 1
                    End If
                    ' If no offset contains r, both fall back to 0 and the result collapses to the
                    ' range's first row.
                    If firstR = -1 Then firstR = 0
                    If secR = -1 Then secR = 0
                    r1 = CDbl(rcNode.GetAttribute("r1")) + firstR
                    r2 = CDbl(rcNode.GetAttribute("r1")) + secR
                End If
            End If
        End If
        ' Columns are narrowed the same way using c1_n and c2_n; firstR and secR are reused as
        ' column offsets.
        If CLng(rcNode.GetAttribute("c2")) > CLng(rcNode.GetAttribute("c1")) Then
            If Not pcNode.Attributes.GetNamedItem("c1_n") Is Nothing Then '纵向合并
                If CLng(pcNode.GetAttribute("c1")) < CLng(pcNode.GetAttribute("c1_n")) And CLng(pcNode.GetAttribute("c2")) < CLng(pcNode.GetAttribute("c2_n")) Then
                    firstR = -1 : secR = -1
                    For leftc = 0 To CDbl(pcNode.GetAttribute("c1_n")) - CDbl(pcNode.GetAttribute("c1"))
                        If (CDbl(pcNode.GetAttribute("c1")) + leftc <= c And c <= CDbl(pcNode.GetAttribute("c2")) + leftc) Then
                            If firstR = -1 Then
                                firstR = leftc
                            End If
                        Else
                            If firstR <> -1 Then
                                secR = leftc - 1
                                Exit For
                            End If
                        End If
                    Next
                    If firstR <> -1 And secR = -1 Then 'secR == -1表示secR尚未赋值
                        secR = leftc - 1
                    End If
                    If firstR = -1 Then firstR = 0
                    If secR = -1 Then secR = 0
                    c1 = CDbl(rcNode.GetAttribute("c1")) + firstR
                    c2 = CDbl(rcNode.GetAttribute("c1")) + secR
                End If
            End If
        End If
        ' Guards against an inverted range so callers looping From/To always visit at least one
        ' row and column.
        If r2 < r1 Then r2 = r1
        If c2 < c1 Then c2 = c1
    End Sub

    ''' <summary>
    ''' For formula cell (r, c) inside range rcNode, returns the cells parameter pcNode reads. An
    ''' edge with an _n partner larger than itself moves with the cell's offset from rcNode's first
    ''' row or column; other edges stay fixed. The flags report whether any row or column edge
    ''' moved, so callers can fall back to the fixed range when the moved one leaves the data.
    ''' </summary>
    Public Sub getParamsRng(ByVal rcNode As XmlElement, ByVal pcNode As XmlElement, ByVal r As Int64, ByVal c As Int64, ByRef r1 As Int64, ByRef c1 As Int64, ByRef r2 As Int64, ByRef c2 As Int64, Optional ByRef formulaIsMergedR As Boolean = False, Optional ByRef formulaIsMergedC As Boolean = False)
        r1 = pcNode.GetAttribute("r1")
        c1 = pcNode.GetAttribute("c1")
        r2 = pcNode.GetAttribute("r2")
        c2 = pcNode.GetAttribute("c2")

        If CLng(rcNode.GetAttribute("r2")) > CLng(rcNode.GetAttribute("r1")) Then
            If Not pcNode.Attributes.GetNamedItem("r1_n") Is Nothing Then '横向合并
                ' Example: pc rows 1..2, r1_n=6, r2_n=7, rc from row 5; for r=7 both edges move by
                ' 2, giving rows 3..4, matching what getResultRng maps back from row 3.
                If CLng(pcNode.GetAttribute("r1")) < CLng(pcNode.GetAttribute("r1_n")) Then 'independent r1
                    r1 = CDbl(pcNode.GetAttribute("r1")) + r - CDbl(rcNode.GetAttribute("r1"))
                    formulaIsMergedR = True
                End If
                ' Moving only r2 with r1 fixed gives a growing window (rows 1..2, 1..3, ...);
                ' moving only r1 gives a shrinking one, clamped below.
                If CLng(pcNode.GetAttribute("r2")) < CLng(pcNode.GetAttribute("r2_n")) Then 'independent r2
                    r2 = CDbl(pcNode.GetAttribute("r2")) + r - CDbl(rcNode.GetAttribute("r1"))
                    formulaIsMergedR = True
                End If
            End If
        End If
        ' Columns follow the same rule, shifting by the cell's offset from rcNode's c1.
        If CLng(rcNode.GetAttribute("c2")) > CLng(rcNode.GetAttribute("c1")) Then
            If Not pcNode.Attributes.GetNamedItem("c1_n") Is Nothing Then '纵向合并
                If CLng(pcNode.GetAttribute("c1")) < CLng(pcNode.GetAttribute("c1_n")) Then 'independent c1
                    c1 = CDbl(pcNode.GetAttribute("c1")) + c - CDbl(rcNode.GetAttribute("c1"))
                    formulaIsMergedC = True
                End If
                If CLng(pcNode.GetAttribute("c2")) < CLng(pcNode.GetAttribute("c2_n")) Then 'independent c2
                    c2 = CDbl(pcNode.GetAttribute("c2")) + c - CDbl(rcNode.GetAttribute("c1"))
                    formulaIsMergedC = True
                End If
            End If
        End If

        If r2 < r1 Then r2 = r1
        If c2 < c1 Then c2 = c1
    End Sub

    ''' <summary>
    ''' Builds the "sheet-row-col" key used by every Hashtable in this module; parseId splits it
    ''' back.
    ''' </summary>
    Function joinId(ByVal sh As Integer, ByVal r As Int64, ByVal c As Int64) As String
        Return sh.ToString & "-" & r.ToString & "-" & c.ToString
    End Function

    ''' <summary>
    ''' Splits on "-" and converts each part with CInt, so the id must have exactly the joinId form
    ''' with integer parts. The function has no return value; results come only through the ByRef
    ''' arguments.
    ''' </summary>
    Function parseId(ByVal id As String, ByRef sheetNo As Integer, ByRef r As Integer, ByRef c As Integer)
        sheetNo = CInt(Split(id, "-")(0))
        r = CInt(Split(id, "-")(1))
        c = CInt(Split(id, "-")(2))
    End Function

    ''' <summary>
    ''' Depth is the rc's deep attribute plus, along each direction the range spans, the cell's
    ''' offset times step (0 when step is absent). Example: deep=2, step=1, rows 5..10, r=8 gives 2
    ''' + 3*1 = 5. A range spanning both rows and columns adds both offsets.
    ''' </summary>
    Public Function getFormulaDeep(ByVal r As Int64, ByVal c As Int64, ByVal rcNode As XmlElement) As Integer
        Dim deepRc As Integer = rcNode.GetAttribute("deep")
        Dim deepStepPa As Integer = 0
        If CLng(rcNode.GetAttribute("r2")) > CLng(rcNode.GetAttribute("r1")) Then
            If Not rcNode.Attributes.GetNamedItem("step") Is Nothing Then
                deepStepPa = rcNode.GetAttribute("step")
            Else
                deepStepPa = 0
            End If
            deepRc = deepRc + (r - CDbl(rcNode.GetAttribute("r1"))) * deepStepPa
        End If
        If CLng(rcNode.GetAttribute("c2")) > CLng(rcNode.GetAttribute("c1")) Then
            If Not rcNode.Attributes.GetNamedItem("step") Is Nothing Then
                deepStepPa = rcNode.GetAttribute("step")
            Else
                deepStepPa = 0
            End If
            deepRc = deepRc + (c - CDbl(rcNode.GetAttribute("c1"))) * deepStepPa
        End If
        Return deepRc
    End Function

    ''' <summary>
    ''' Computes one formula cell: finds its rc range, replaces each parameter placeholder in the
    ''' formula text with a comma-separated list of current values from arrV, evaluates the text
    ''' with ESCalculator.Calculator, and stores the result in arrV at the zero-based sheet index.
    ''' Sheet arrives one-based as text. v receives the cleaned result, txt the display text from
    ''' publicCls.getValByStyle. A cell with no formula gets empty v and txt and leaves arrV
    ''' unchanged.
    ''' </summary>
    Private Function Calculate(ByVal thisOp As op, ByVal Sheet As String, ByVal r As Int64, ByVal c As Int64, ByVal tpRoot As XmlElement, ByVal fsRoot As XmlElement _
    , ByVal rm As Resources.ResourceManager, ByRef arrV As ArrayList, ByRef v As String, ByRef txt As String) As String
        Dim isF As Integer = 0
        Dim curC As Int64, curr As Int64, max As Int64, r1 As Int64, r2 As Int64, c1 As Int64, c2 As Int64
        Dim calculator As ESCalculator.Calculator
        Dim rc As XmlElement, rcBaseType As Integer
        Dim formulaTxt As String, formulaCs As XmlElement, formulaSheet As Integer
        Dim tsRoot As XmlElement = tpRoot.SelectSingleNode("ts")
        Dim rcBaseTypeSheet As XmlElement, paramTxt As String, rRange As Boolean, cRange As Boolean, paCs As XmlElement, cpCs As XmlElement
        Dim paramValue As String, value As String

        rcBaseType = 0

        ' The cell's base type (bt) decides how the calculator interprets the result; it is 0 when
        ' no type range covers the cell.
        rcBaseTypeSheet = tsRoot.SelectSingleNode("t/f[@sh='" & Sheet & "' and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]")
        If Not rcBaseTypeSheet Is Nothing Then rcBaseType = CInt(rcBaseTypeSheet.GetAttribute("bt"))

        ' Only the first rc covering the cell is used if ranges overlap.
        rc = fsRoot.SelectSingleNode("fm/rcs/rc[@sh='" & Sheet.ToString & "' and @r1<=" & r.ToString & " and @r2>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & "]")
        If rc Is Nothing Then
            v = "" : txt = ""
            Return ""
        End If
        ' rc sits under rcs, which sits under the formula node holding txt1 (the formula text) and
        ' pas (its parameter list).
        formulaCs = rc.ParentNode.ParentNode
        formulaTxt = formulaCs.SelectSingleNode("txt1").InnerText

        With formulaCs.SelectSingleNode("pas")
            For Each paCs In .ChildNodes
                paramTxt = paCs.InnerText
                formulaSheet = paCs.GetAttribute("sh")
                ' A pa and its pc share the same i attribute; the pc holds this rc's coordinates
                ' for that parameter.
                cpCs = rc.SelectSingleNode("pc[@i=" & paCs.GetAttribute("i") & "]")
                rRange = False : cRange = False
                getParamsRng(rc, cpCs, r, c, r1, c1, r2, c2, rRange, cRange)
                If formulaSheet = 0 Then
                Else
                    If rRange Then
                        ' When a moving row range runs past the sheet's last row in arrV, the
                        ' parameter falls back to the pc's fixed rows; row count is the length of
                        ' the sheet's ArrayList.
                        max = CType(arrV(formulaSheet - 1), ArrayList).Count - 1
                        If r1 > max Or r2 > max Then
                            r1 = cpCs.GetAttribute("r1")
                            r2 = cpCs.GetAttribute("r2")
                        End If
                    End If
                    ' Column bounds are checked against row 0's length, so every row is assumed to
                    ' be at least as wide as the first.
                    If cRange Then
                        max = CType(arrV(formulaSheet - 1)(0), ArrayList).Count - 1
                        If c1 > max Or c2 > max Then
                            c1 = cpCs.GetAttribute("c1")
                            c2 = cpCs.GetAttribute("c2")
                        End If
                    End If
                    paramValue = ""
                    ' Each cell value is read from arrV, including values this run has already
                    ' written, and formatted according to the bt of the parameter cell, not of the
                    ' formula cell.
                    For curr = r1 To r2
                        For curC = c1 To c2
                            value = arrV(formulaSheet - 1)(curr)(curC)
                            isF = isString(formulaSheet, curr, curC, tsRoot)
                            ' With bt 1 numbers are normalised through CDbl, negatives are
                            ' parenthesised so they stay one operand (-2 becomes (-2)), and other
                            ' non-empty text becomes 0.
                            If isF = 1 Then '字符串类型
                                If IsNumeric(value) Then
                                    value = CDbl(value).ToString
                                    If CDbl(value) < 0 Then value = "(" & value & ")"
                                ElseIf value <> "" Then
                                    value = 0 'value为非数值类型
                                End If
                                ' An empty cell inside ISBLANK(param) turns the call into
                                ' ISBLANK(), so the calculator sees no argument rather than an
                                ' empty list element. The check runs per cell, so for ranges one
                                ' empty cell changes the whole call.
                                If InStr(formulaTxt, "ISBLANK(" & paramTxt & ")") > 0 Then
                                    If value = "" Then formulaTxt = Replace(formulaTxt, "ISBLANK(" & paramTxt & ")", "ISBLANK()")
                                End If
                                ' For a single-cell reference written as (param), an empty value
                                ' is replaced in the text by (0) so an expression such as
                                ' SUM(param) gets a number.
                                If InStr(formulaTxt, "(" & paramTxt & ")") > 0 And paramTxt.IndexOf(":") < 0 Then
                                    If value = "" Then formulaTxt = Replace(formulaTxt, "(" & paramTxt & ")", "(0)")
                                End If
                                ' In a comparison param=0 an empty cell is treated as 0 so it
                                ' compares equal.
                                If InStr(formulaTxt, paramTxt & "=0") > 0 Then
                                    If value = "" Then value = 0
                                End If
                                ' In a comparison with an empty string, a 0 becomes a quoted empty
                                ' string so the comparison holds.
                                If InStr(formulaTxt, paramTxt & "=""""") > 0 Then
                                    If value = "0" Then value = """"""
                                End If
                            ElseIf isF = 0 Then
                                ' With bt 0, numbers are normalised as above, dates become #...#
                                ' literals and other text is quoted with inner quotes doubled, so
                                ' He said "hi" becomes "He said ""hi""".
                                If IsNumeric(value) Then
                                    value = CDbl(value).ToString
                                    If CDbl(value) < 0 Then value = "(" & value & ")"
                                Else
                                    If IsDate(value) Then
                                        value = "#" & value & "#"
                                    ElseIf value <> "" Then
                                        value = """" & value.Replace("""", """""") & """"
                                    End If
                                End If
                            Else
                                ' For any other bt, dates become #...# literals and other text is
                                ' quoted after passing through publicCls.instead.
                                If IsDate(value) Then
                                    value = "#" & value & "#"
                                ElseIf value <> "" Then
                                    value = """" & publicCls.instead(value, 2) & """"
                                End If
                            End If

                            ' Values are joined with leading commas and the first comma is
                            ' dropped: cells 1, -2 and 3 give "1,(-2),3". An empty cell leaves an
                            ' empty slot, as in "1,,3".
                            paramValue = paramValue & "," & value
                        Next
                    Next
                    If paramValue <> "" Then paramValue = paramValue.Substring(1)
                    ' Every occurrence of the placeholder text is replaced, so the same parameter
                    ' used twice in the formula is filled in both places.
                    formulaTxt = Replace(formulaTxt, paramTxt, paramValue)
                End If
            Next
        End With

        calculator = New ESCalculator.Calculator
        With thisOp
            calculator.ServerName = .ServerName
            calculator.DBName = .DBName
            calculator.RcId = .RcId
            calculator.SessionId = .SessionId
        End With
        ' ROW() and COLUMN() are substituted as quoted numbers of this cell; only the all-upper
        ' and all-lower spellings are replaced.
        formulaTxt = Replace(formulaTxt, "ROW()", """" & r & """")
        formulaTxt = Replace(formulaTxt, "COLUMN()", """" & c & """")
        formulaTxt = Replace(formulaTxt, "row()", """" & r & """")
        formulaTxt = Replace(formulaTxt, "column()", """" & c & """")
        ' The third argument is passed as False here and in calFormatConditions_calformula alike.
        Dim result As String = calculator.Calculate(formulaTxt, rcBaseType, False)
        calculator = Nothing

        ' Quotes and date markers are removed before styling so the stored value is the bare
        ' result.
        v = clearDblMarks(result, "cal")
        publicCls.getValByStyle(rm, tpRoot, Sheet, r, c, v, txt)

        ' Sheet is converted to the zero-based index of arrV before the write-back; later cells in
        ' doCalculate's order read this value.
        Sheet = CStr(CDbl(Sheet) - 1)
        arrV(Sheet)(r)(c) = v
        Return v
    End Function

    ''' <summary>
    ''' Returns the bt base type of the first ts/t/f range on sheet index (one-based) that covers
    ''' (r, c), or 0 when none matches or tsNode is Nothing. Callers branch on 0, 1 and any other
    ''' value.
    ''' </summary>
    Public Function isString(ByVal index As Integer, ByVal r As Int64, ByVal c As Int64, ByVal tsNode As XmlElement) As Integer
        If tsNode Is Nothing Then Return 0
        Dim tRootSheet As XmlElement = tsNode.SelectSingleNode("t/f[@sh=" & index & " and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]")
        If Not tRootSheet Is Nothing Then
            Return CInt(tRootSheet.GetAttribute("bt"))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Normalises a calculator result: trims it, strips one enclosing pair of double quotes, and
    ''' with useBy "cal" also collapses doubled quotes and unwraps #...# date literals. Empty or
    ''' all-blank input returns "".
    ''' </summary>
    Public Function clearDblMarks(ByVal result As String, Optional ByVal useBy As String = "") As String
        result = Trim(result)
        If Len(result) = 0 Then Return ""
        ' Length above 1 is needed so a lone quote character is not taken as both the opening and
        ' the closing quote.
        If Len(result) > 1 And Left(result, 1) = """" And Right(result, 1) = """" Then
            result = Mid(result, 2, Len(result) - 2)
        End If
        If IsNumeric(result) Then
            ' Only a leading dot is padded: ".5" becomes "0.5", while "-.5" stays as it is.
            If Left(result, 1) = "." Then result = "0" & result
        Else
            If useBy = "cal" Then
                ' Undoes the quote doubling applied to text parameters, so a returned string shows
                ' single quotes again.
                result = result.Replace("""""", """") '这里日期也不要
            End If
        End If

        If result.Length > 2 Then
            ' A value of at least three characters wrapped in # with a parseable date inside loses
            ' the # markers.
            If useBy = "cal" And result.Substring(0, 1) = "#" And result.Substring(result.Length - 1, 1) = "#" And IsDate(result.Substring(1, result.Length - 2)) Then '日期，calculator里只支持yyyy,MM,dd
                result = result.Substring(1, result.Length - 2)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Decides which style (xl) applies to each cell of a format-condition node oFcsNode and
    ''' appends one Hashtable per cell (t, r, c, xl) to arrResult. With thisR above 0 only that
    ''' single cell is checked, otherwise the whole rng range. For each cell, the fc children are
    ''' tested in document order and the first whose condition holds supplies xl; if none holds, the
    ''' rng's default xl is kept. Cell values come from mArrV, indexed by zero-based sheet, then row
    ''' and column.
    ''' </summary>
    Public Sub calFormatConditions(ByVal oFcsNode As XmlElement, ByVal arrResult As ArrayList, ByVal mArrV As ArrayList, ByVal moTsNode As XmlElement _
                  , ByVal thisConn As ESWeb.inc.connInfo, ByVal rcId As String, Optional ByVal thisR As Integer = 0, Optional ByVal thisC As Integer = 0)
        Dim include As Object, sheetIndex As Integer, r As Integer, c As Integer, rng As XmlElement, h As Hashtable, defaultXl As String
        Dim r1 As Integer, r2 As Integer, c1 As Integer, c2 As Integer
        Dim ValueNum As Object, tempValueNum As Object, valueMid As Object
        Dim val2 As String, type2 As Integer, opType As Integer, baseTypeNode As XmlElement
        rng = oFcsNode.SelectSingleNode("rng")
        With rng
            ' rng's sh is one-based; sheetIndex is zero-based for mArrV and for the t key.
            sheetIndex = .GetAttribute("sh") - 1 : defaultXl = .GetAttribute("xl")
            ' thisR 0 means no single cell was requested, so the single-cell path cannot address
            ' row 0.
            If thisR > 0 Then
                r1 = thisR : r2 = thisR : c1 = thisC : c2 = thisC
            Else
                r1 = CInt(.GetAttribute("r1")) : c1 = CInt(.GetAttribute("c1"))
                r2 = r1 : c2 = c1
                ' A missing r2 or c2 defaults to r1 or c1 and is written back into the XML, so the
                ' node is changed by this call.
                If Not .Attributes.GetNamedItem("r2") Is Nothing Then
                    r2 = CInt(.GetAttribute("r2"))
                Else
                    .SetAttribute("r2", r2)
                End If
                If Not .Attributes.GetNamedItem("c2") Is Nothing Then
                    c2 = CInt(.GetAttribute("c2"))
                Else
                    .SetAttribute("c2", c2)
                End If
            End If
        End With
        For r = r1 To r2
            For c = c1 To c2
                h = New Hashtable
                ' The Hashtable is added before it is filled; the list holds the same object, so
                ' keys added afterwards, including xl, appear in arrResult.
                arrResult.Add(h)
                h.Add("t", sheetIndex) : h.Add("r", r) : h.Add("c", c) : val2 = defaultXl
                type2 = 0
                ' The cell's bt decides how both sides of a comparison are coerced: 3 to dates
                ' when parseable, 1 to doubles with non-numbers as 0, anything else left as
                ' strings.
                baseTypeNode = moTsNode.SelectSingleNode("t/f[@sh='" & sheetIndex + 1 & "' and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]")
                If Not baseTypeNode Is Nothing Then type2 = CInt(baseTypeNode.GetAttribute("bt"))
                For Each fcNode As XmlElement In oFcsNode.SelectNodes("fc") '先在父上查一遍，如果定义在子上，会覆盖父上的定义。
                    ' Type 1 compares the cell value with formula results; any other type
                    ' evaluates its formula as a true/false test.
                    If fcNode.GetAttribute("type") = 1 Then
                        ValueNum = mArrV(sheetIndex)(r)(c)
                        If type2 = 3 And IsDate(ValueNum) Then
                            ValueNum = CDate(ValueNum)
                        ElseIf type2 = 1 Then
                            If IsNumeric(ValueNum) Then
                                ValueNum = CDbl(ValueNum)
                            Else
                                ValueNum = 0
                            End If
                        End If

                        opType = CInt(fcNode.GetAttribute("op"))
                        ' The first bound comes from the fm with i=1, evaluated for this cell so
                        ' moving parameters shift with it.
                        tempValueNum = calFormatConditions_calformula(fcNode.SelectSingleNode("fm[@i=1]"), type2, r, c, mArrV, moTsNode, thisConn, rcId)
                        If type2 = 3 And IsDate(tempValueNum) Then
                            tempValueNum = CDate(tempValueNum)
                        ElseIf type2 = 1 Then
                            If IsNumeric(tempValueNum) Then
                                tempValueNum = CDbl(tempValueNum)
                            Else
                                tempValueNum = 0
                            End If
                        End If
                        ' Between (1) and not between (2) need a second bound from the fm with
                        ' i=2.
                        If opType = 1 Or opType = 2 Then
                            valueMid = calFormatConditions_calformula(fcNode.SelectSingleNode("fm[@i=2]"), type2, r, c, mArrV, moTsNode, thisConn, rcId)
                            If type2 = 3 And IsDate(valueMid) Then
                                valueMid = CDate(valueMid)
                            ElseIf type2 = 1 Then
                                If IsNumeric(valueMid) Then
                                    valueMid = CDbl(valueMid)
                                Else
                                    valueMid = 0
                                End If
                            End If
                        End If
                        ' If concatenating the two values gives "0", one side is empty and the
                        ' other is 0, so they are made equal. For example an empty cell tested
                        ' against a result of 0 then matches equals and greater-or-equal instead
                        ' of less-than.
                        If (ValueNum & tempValueNum) = "0" Then ValueNum = tempValueNum 'date类型，<为"0"的时候，ValueNum=排除掉<=跟条件1相等的类型
                        ' Operator codes: 1 between (inclusive), 2 outside, 3 equal, 4 not equal,
                        ' 5 greater, 6 less, 7 greater or equal, 8 less or equal. An unknown code
                        ' leaves include from the previous fc or cell, and Nothing before any was
                        ' set.
                        Select Case opType
                            Case 1
                                If (valueMid & tempValueNum) = "0" Then valueMid = tempValueNum 'date类型，<为"0"的时候，valueMid=排除掉<=跟条件1相等的类型
                                include = (ValueNum >= tempValueNum) And (ValueNum <= valueMid) '介于
                            Case 3
                                include = ValueNum = tempValueNum '等于
                            Case 5
                                include = ValueNum > tempValueNum '大于
                            Case 7
                                include = ValueNum >= tempValueNum '大于等于
                            Case 6
                                include = ValueNum < tempValueNum '小于
                            Case 8
                                include = ValueNum <= tempValueNum '小于等于
                            Case 2
                                If (valueMid & tempValueNum) = "0" Then valueMid = tempValueNum 'date类型，<为"0"的时候，valueMid=排除掉<=跟条件1相等的类型
                                include = (ValueNum < tempValueNum) Or (ValueNum > valueMid) '不在之间
                            Case 4
                                include = ValueNum <> tempValueNum  '不等于
                        End Select
                        ' Exit For makes the first matching fc win; later conditions for this cell
                        ' are not tested.
                        If CBool(include) Then
                            val2 = fcNode.GetAttribute("xl")
                            Exit For
                        End If
                    Else
                        ' The formula is evaluated with base type 4, and its returned string is
                        ' read as a truth value.
                        include = calFormatConditions_calformula(fcNode.SelectSingleNode("fm[@i=1]"), 4, r, c, mArrV, moTsNode, thisConn, rcId)
                        If TypeName(include) = "Boolean" Then
                            If CBool(include) Then
                                val2 = fcNode.GetAttribute("xl")
                                Exit For
                            End If
                        ElseIf TypeName(include) = "String" Then
                            ' A result of "true" in any letter case, or a numeric string above
                            ' zero, counts as a match; anything else, such as "false" or "0", does
                            ' not.
                            If include.tolower = "true" Then
                                val2 = fcNode.GetAttribute("xl")
                                Exit For
                            ElseIf IsNumeric(include) Then
                                If include > 0 Then
                                    val2 = fcNode.GetAttribute("xl")
                                    Exit For
                                End If
                            End If

                        End If
                    End If
                Next
                ' xl holds the matched condition's style, or the rng default when nothing matched.
                h.Add("xl", val2)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Evaluates one condition formula for cell (r, c) and returns the cleaned result as a string.
    ''' It follows Calculate's parameter substitution with fewer special cases: the formula text is
    ''' fm's txt1 attribute, pa and pc are children of fm, and the moving parameter ranges are
    ''' measured against the fcs node's rng. Nothing is written back into mArrV.
    ''' </summary>
    Private Function calFormatConditions_calformula(ByVal oFmNode As XmlElement, ByVal iRcBaseType As Integer, ByVal r As Integer, ByVal c As Integer, ByVal mArrV As ArrayList, ByVal moTsNode As XmlElement, ByVal thisConn As ESWeb.inc.connInfo, ByVal rcId As String)
        Dim formulaTxt As String = oFmNode.GetAttribute("txt1")
        Dim paArray As XmlNodeList = oFmNode.SelectNodes("pa")

        Dim r1 As Int64, c1 As Int64, r2 As Int64, c2 As Int64
        Dim paramSheet As Integer, paramTxt As String, paCs As XmlElement, cpCs As XmlElement
        Dim curC As Int64, curr As Int64, isF As Integer, value As String, rc As XmlElement
        Dim rRange As Boolean, cRange As Boolean, v As String, max As Int64

        Dim calculator As ESCalculator.Calculator

        ' fm sits under fc, which sits under fcs, so two parents up is the fcs whose rng gives the
        ' row and column offsets for getParamsRng.
        rc = oFmNode.ParentNode.ParentNode.SelectSingleNode("rng")
        isF = 0
        For Each paCs In paArray
            paramTxt = paCs.InnerText
            paramSheet = paCs.GetAttribute("sh")
            cpCs = oFmNode.SelectSingleNode("pc[@i=" & paCs.GetAttribute("i") & "]")
            rRange = False : cRange = False
            getParamsRng(rc, cpCs, r, c, r1, c1, r2, c2, rRange, cRange)

            If paramSheet = 0 Then
            Else
                ' As in Calculate, moving ranges past the last row or row 0's last column fall
                ' back to the pc's fixed coordinates.
                If rRange Then
                    max = CType(mArrV(paramSheet - 1), ArrayList).Count - 1
                    If r1 > max Or r2 > max Then
                        r1 = cpCs.GetAttribute("r1")
                        r2 = cpCs.GetAttribute("r2")
                    End If
                End If
                If cRange Then
                    max = CType(mArrV(paramSheet - 1)(0), ArrayList).Count - 1
                    If c1 > max Or c2 > max Then
                        c1 = cpCs.GetAttribute("c1")
                        c2 = cpCs.GetAttribute("c2")
                    End If
                End If
                v = ""
                For curr = r1 To r2
                    For curC = c1 To c2
                        value = mArrV(paramSheet - 1)(curr)(curC)
                        isF = isString(paramSheet, curr, curC, moTsNode)
                        ' With bt 1 numbers are normalised and other text becomes 0; the
                        ' empty-value rules cover only param=0 and param="", not ISBLANK or
                        ' (param).
                        If isF = 1 Then '字符串类型
                            If IsNumeric(value) Then
                                value = CDbl(value).ToString
                                If CDbl(value) < 0 Then value = "(" & value & ")"
                            ElseIf value <> "" Then
                                value = 0 'value为非数值类型
                            End If
                            If InStr(formulaTxt, paramTxt & "=0") > 0 Then
                                If value = "" Then value = 0
                            End If
                            If InStr(formulaTxt, paramTxt & "=""""") > 0 Then
                                If value = "0" Then value = """"""
                            End If
                        ElseIf isF = 0 Then
                            ' With bt 0, non-numeric text is always quoted; unlike Calculate,
                            ' dates are not turned into #...# literals here or in the other
                            ' branch.
                            If IsNumeric(value) Then
                                value = CDbl(value).ToString
                                If CDbl(value) < 0 Then
                                    value = "(" & value & ")"
                                End If
                            Else
                                If value <> "" Then value = """" & value.Replace("""", """""") & """"
                            End If
                        Else
                            If value <> "" Then value = """" & publicCls.instead(value, 2) & """"
                        End If

                        v = v & "," & value
                    Next
                Next
                If v <> "" Then v = v.Substring(1)
                ' Each placeholder is replaced by the comma-joined list, e.g. "1,(-2),3" for a
                ' three-cell range.
                formulaTxt = Replace(formulaTxt, paramTxt, v)
            End If
        Next
        ' The calculator gets its connection details straight from thisConn and rcId rather than
        ' through an op structure.
        calculator = New ESCalculator.Calculator
        With thisConn
            calculator.ServerName = .Server
            calculator.DBName = .DBName
            calculator.RcId = rcId
            calculator.SessionId = .ConnId
        End With
        formulaTxt = Replace(formulaTxt, "ROW()", """" & r & """")
        formulaTxt = Replace(formulaTxt, "COLUMN()", """" & c & """")
        formulaTxt = Replace(formulaTxt, "row()", """" & r & """")
        formulaTxt = Replace(formulaTxt, "column()", """" & c & """")
        Dim result As String = calculator.Calculate(formulaTxt, iRcBaseType, False)
        calculator = Nothing

        ' The quotes and # markers are stripped, so the comparisons in calFormatConditions see
        ' bare values.
        Return clearDblMarks(result, "cal")
    End Function

End Module
End Namespace
