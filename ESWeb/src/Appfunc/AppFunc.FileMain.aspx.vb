' Evaluates spreadsheet formula cells for a page whose sheets are rendered as Panel/Grid web
' tables, driven by three XML trees: moFsRoot holds formulas and the ranges each one reads,
' moTpRoot holds follow cells and templates, and moRcRoot holds record data. calFsOnPageLoad seeds
' the mCellVal hashtable by calling calCell on the starting cells, then keeps recalculating every
' formula that reads a cached cell until a pass adds no new entries. calCell and Calculate each
' build an expression from the grid values, evaluate it with ESCalculator, tidy the result with
' clearDblMarks and write it back into the grid cell. calCell also caches its result in mCellVal,
' which lives only for one calFsOnPageLoad call.
Option Strict Off
Option Explicit On
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Xml

Imports System.Collections
Imports System.Security.Permissions


Imports ESSaveAsExcel
Imports ESSaveAsWord

Namespace Appfunc
Partial Public Class main1 : Inherits System.Web.UI.Page
    ''' <summary>
    ''' NewCase adds two extra seeding steps: formulas with no parameters, and formulas that read
    ''' cells filled by template records. Without NewCase, only the follow cells seed the cache.
    ''' </summary>
    Public Sub calFsOnPageLoad(Optional ByVal NewCase As Boolean = False)
        Dim lCol As Long
        Dim enumDictionary As System.Collections.IDictionaryEnumerator
        Dim iBefStr As Integer
        Dim iAftStr As Integer

        Dim lBefRow As Long
        Dim lBefCol As Long
        Dim lAftRow As Long
        Dim lAftCol As Long
        Dim iBefSh As Integer
        Dim iAftSh As Integer

        Dim nodeFs As XmlElement
        Dim nodeListFs As XmlNodeList
        Dim nodeTp As XmlElement
        Dim nodeListTp As XmlNodeList
        Dim nodeRc As XmlElement
        Dim nodeFsCell As XmlElement
        Dim nodeTpCell As XmlElement

        Dim lRow As Long
        Dim sKey As String
        Dim sSplit() As String
        Dim sFsKey As String
        Dim sTpKey As String

        Dim valuefstp As String
        Dim counter As Integer
        Dim lastcounter As Integer

        ' The cache is cleared on entry so that values left by an earlier call are not reused and
        ' block recalculation.
        mCellVal.Clear()
        '执行INF-FS,获取新发生数及跟随国的值

        nodeListTp = moTpRoot.SelectNodes("cs/c[@inf=0 and @fs=1]")
        ' Seeds the cache with every follow cell marked inf=0 and fs=1; calCell evaluates the
        ' formula at each cell's r1/c1 anchor.
        For Each nodeTp In nodeListTp
            With nodeTp
                iBefSh = CInt(.GetAttribute("sh"))
                lRow = CLng(.GetAttribute("r1"))
                lCol = CLng(.GetAttribute("c1"))
                calCell(iBefSh, lRow, lCol)
            End With
        Next nodeTp

        ' Only for a new case: formulas without pc children do not depend on any input, so the
        ' dependency loop below would never reach them.
        If NewCase Then
            nodeListFs = moFsRoot.SelectNodes("fm/rcs/rc[count(pc)=0]")
            For Each nodeFs In nodeListFs
                With nodeFs
                    iBefSh = CInt(.GetAttribute("sh"))
                    lRow = CLng(.GetAttribute("r1"))
                    lCol = CLng(.GetAttribute("c1"))
                    calCell(iBefSh, lRow, lCol)
                End With
            Next nodeFs
            ' Templates whose s attribute is 3 are skipped; the Select Case below handles only s
            ' values 0, 1 and 2.
            nodeListTp = moTpRoot.SelectNodes("ts/t[@s!=3]")
            For Each nodeTp In nodeListTp
                sTpKey = (nodeTp.GetAttribute("i"))
                iBefStr = CInt(nodeTp.GetAttribute("s"))
                ' Picks the record fields that have a non-empty value and belong to this template;
                ' template ids are spliced into the XPath unquoted, so they are compared as
                ' numbers.
                nodeListFs = moRcRoot.SelectNodes("d/t/r/f[../../@i=" & sTpKey & " and @v!='']")
                For Each nodeFs In nodeListFs
                    sFsKey = nodeFs.GetAttribute("i")
                    ' Looks up the template's field definition with the same i, which supplies the
                    ' sheet and the anchor position of the field.
                    nodeFsCell = nodeTp.SelectSingleNode("f[@i=" & sFsKey & "]")
                    iBefSh = CInt(nodeFsCell.GetAttribute("sh"))
                    lBefCol = CLng(nodeFsCell.GetAttribute("c1"))
                    lBefRow = CLng(nodeFsCell.GetAttribute("r1"))
                    ' Works out the cell that the record's value lands in. For example, with r1=5
                    ' and a parent record n of 3, s=1 gives row 5+3-1=7 and s=2 gives column c1+2.
                    ' Any other s value leaves lRow/lCol as they were from the previous pass.
                    Select Case iBefStr
                        Case 0 '=左固定
                            lRow = lBefRow
                            lCol = lBefCol
                        Case 1 '=下固定
                            lRow = lBefRow + CLng(nodeFs.ParentNode.Attributes("n").Value) - 1
                            lCol = lBefCol
                        Case 2 '=右固定
                            lRow = lBefRow
                            lCol = lBefCol + CLng(nodeFs.ParentNode.Attributes("n").Value) - 1
                    End Select
                    ' Finds every formula with a parameter range on this sheet that contains the
                    ' cell, so that those formulas get evaluated. For example, a pc with r1=2,
                    ' r2=10, c1=c2=3 matches cell (7,3). The result replaces nodeListFs, but the
                    ' enclosing For Each keeps enumerating the list it started with.
                    nodeListFs = moFsRoot.SelectNodes("fm/rcs/rc[pc[@sh='" & CStr(iBefSh) & "' and @r1<=" & lRow.ToString & " and @r2>=" & lRow.ToString & " and @c1<=" & lCol.ToString & " and @c2>=" & lCol.ToString & "]]")

                    For Each nodeFsCell In nodeListFs
                        iBefSh = CInt(nodeFsCell.GetAttribute("sh"))
                        lRow = CLng(nodeFsCell.GetAttribute("r1"))
                        lCol = CLng(nodeFsCell.GetAttribute("c1"))
                        calCell(iBefSh, lRow, lCol)
                    Next nodeFsCell
                Next nodeFs
            Next nodeTp
        End If
        '循环至队列中板无新的单元格创建为止
        lastcounter = 0
        ' Repeats until the cache stops growing. calCell returns cached keys at once, so only
        ' formulas not yet evaluated raise the count, and a pass that adds nothing ends the loop.
        counter = mCellVal.Count
        Dim moveHashTable As New Hashtable
        While (counter <> lastcounter)
            lastcounter = counter
            ' Iterates over a copy because calCell adds to mCellVal during the pass, and changing
            ' a Hashtable while it is being enumerated throws InvalidOperationException.
            moveHashTable = mCellVal.Clone()
            enumDictionary = moveHashTable.GetEnumerator

            While enumDictionary.MoveNext
                valuefstp = enumDictionary.Key
                ' Cache keys are parsed as sheet, row and column separated by hyphens, so the key
                ' format produced by getId has to keep that shape.
                iBefSh = CInt(Split(valuefstp, "-")(0))
                lRow = CLng(Split(valuefstp, "-")(1))
                lCol = CLng(Split(valuefstp, "-")(2))
                ' Same containment query as in the seeding step, here run for a cell that has
                ' already been computed, which propagates changes to the formulas that read it.
                nodeListFs = moFsRoot.SelectNodes("fm/rcs/rc[pc[@sh='" & CStr(iBefSh) & "' and @r1<=" & lRow.ToString & " and @r2>=" & lRow.ToString & " and @c1<=" & lCol.ToString & " and @c2>=" & lCol.ToString & "]]")
                For Each nodeFsCell In nodeListFs
                    iBefSh = CInt(nodeFsCell.GetAttribute("sh"))
                    lRow = CLng(nodeFsCell.GetAttribute("r1"))
                    lCol = CLng(nodeFsCell.GetAttribute("c1"))
                    calCell(iBefSh, lRow, lCol)
                Next nodeFsCell
            End While
            counter = mCellVal.Count
        End While
        ' The cache is cleared on exit, so later standalone calCell calls recompute everything
        ' from scratch.
        mCellVal.Clear()
        moveHashTable.Clear()
    End Sub
    ''' <summary>
    ''' Evaluates the formula for an rc node the caller already has, with no caching and no
    ''' recursion. Every input comes straight from the grid through getVal, so follow cells are read
    ''' as they are currently displayed. Sheet is a 1-based sheet number passed as text; r and c are
    ''' 1-based.
    ''' </summary>
    Public Function Calculate(ByVal RcNode As XmlElement, ByVal Sheet As String, ByVal r As Long, ByVal c As Long) As String
        Dim row As Long
        Dim col As Long
        Dim i As Integer
        Dim i1 As Long
        Dim i2 As Long
        Dim i3 As Long
        Dim i4 As Long
        Dim iShetN As Integer
        Dim oControl As Control
        Dim oCallCL As ESCalculator.Calculator
        Dim strExpr As String
        Dim oGrid As Web.UI.WebControls.Table
        Dim strVal As String
        Dim strDspVal As String
        Dim strStyleVal As String
        Dim TableName As String
        Dim nodePas As XmlElement
        Dim nodeParam As XmlElement
        Dim nodeVal As XmlElement
        Dim sTag As String
        Dim sVal1 As String
        Dim sVal2 As String
        Dim sVal3 As Double
        Dim oCell As XmlElement
        If Not moFsRoot Is Nothing Then
            i = 0
            '获取公式
            strExpr = RcNode.ParentNode.ParentNode.SelectSingleNode("txt1").InnerText
            '替换所有参数
            nodePas = RcNode.ParentNode.ParentNode.SelectSingleNode("pas")
            ' Each parameter tag in the formula text is replaced by the values of its pc range,
            ' joined with commas and read row by row. For example, range (1,1)-(2,2) gives
            ' "v11,v12,v21,v22".
            For Each nodeParam In nodePas.ChildNodes
                sTag = nodeParam.InnerText
                nodeVal = RcNode.SelectSingleNode("pc[@i=" & nodeParam.GetAttribute("i") & "]")
                With nodeVal
                    i1 = CLng(.GetAttribute("r1"))
                    i2 = CLng(.GetAttribute("c1"))
                    i3 = CLng(.GetAttribute("r2"))
                    i4 = CLng(.GetAttribute("c2"))
                    iShetN = CInt(.GetAttribute("sh"))
                End With
                ' A parameter on sheet 0 is skipped, so its tag stays in the expression unchanged.
                If iShetN <> 0 Then
                    sVal1 = ""
                    ' Sheet n is rendered as control Panel(n-1) containing Grid(n-1).
                    oGrid = PanelMain.FindControl("Panel" & (iShetN - 1).ToString).FindControl("Grid" & (iShetN - 1).ToString)
                    For row = i1 To i3
                        For col = i2 To i4
                            sVal2 = getVal(oGrid, row, col, False, 0)
                            i = (isString(iShetN, row, col))
                            ' isString picks how each value is written. Type 1 (numeric) keeps
                            ' numbers and turns any other non-empty text into 0. A negative number
                            ' is wrapped in parentheses, so "-3.50" becomes "(-3.5)".
                            If i = 1 Then
                                If IsNumeric(sVal2) Then
                                    sVal3 = CDbl(sVal2)
                                    sVal2 = sVal3.ToString
                                    If CDbl(sVal2) < 0 Then
                                        sVal2 = "(" & sVal2 & ")"
                                    End If
                                ElseIf sVal2 <> "" Then
                                    sVal2 = CStr(0)
                                End If
                            ElseIf i = 0 Then
                                ' For type 0 (text), a non-negative number is quoted here, for
                                ' example "5", which differs from calCell, where it stays bare.
                                If IsNumeric(sVal2) Then
                                    sVal3 = CDbl(sVal2)
                                    sVal2 = sVal3.ToString
                                    If CDbl(sVal2) < 0 Then
                                        sVal2 = "(" & sVal2 & ")"
                                    Else
                                        sVal2 = """" & sVal2 & """"
                                    End If
                                ElseIf sVal2 <> "" Then
                                    sVal2 = """" & sVal2 & """"
                                End If
                            ElseIf (i = 2 Or i = 3) Then
                                ' Types 2 and 3 quote any non-empty value as it stands. Empty
                                ' values stay empty for every type and leave gaps such as "a,,b".
                                If sVal2 <> "" Then
                                    sVal2 = """" & sVal2 & """"
                                End If
                            End If
                            sVal1 = sVal1 & "," & sVal2
                        Next
                    Next
                    ' Removes the leading comma. If the range is empty because r1>r2 or c1>c2,
                    ' nothing was added and the tag is replaced with an empty string.
                    If sVal1 <> "" Then sVal1 = sVal1.Substring(1)
                    strExpr = Replace(strExpr, sTag, sVal1)
                End If
            Next

            oCallCL = New ESCalculator.Calculator
            oCallCL.ServerName = Session("ServerName")
            oCallCL.DBName = Session("DBName")
            oCallCL.RcId = Session("nowRcId")
            oCallCL.SessionId = Session("connId")

            ' ROW() and COLUMN() become the target cell's position as quoted strings, in upper
            ' case and lower case only; mixed-case forms are left alone.
            strExpr = Replace(strExpr, "ROW()", """" & r & """")
            strExpr = Replace(strExpr, "COLUMN()", """" & c & """")
            strExpr = Replace(strExpr, "row()", """" & r & """")
            strExpr = Replace(strExpr, "column()", """" & c & """")
            ' The calculator gets its connection settings from session values; the raw result is
            ' then trimmed, unquoted and formatted by clearDblMarks before it is displayed.
            strVal = oCallCL.Calculate(strExpr, 0)
            strDspVal = clearDblMarks(strVal)
            getValByStyle(CInt(Sheet), r, c, strDspVal, strStyleVal)
            Calculate = strDspVal
            ' Uses the same Panel(n-1)/Grid(n-1) lookup as above. Rows and Cells are zero-based,
            ' hence r-1 and c-1.
            oGrid = PanelMain.FindControl("Panel" & (CDbl(Sheet) - 1).ToString).FindControl("Grid" & (CDbl(Sheet) - 1).ToString)
            Dim mcell As TableCell = oGrid.Rows(r - 1).Cells(c - 1)
            ' If the table cell itself carries the cell id, its text gets strStyleVal. Otherwise
            ' the input control with that id inside the cell gets the plain display value.
            If mcell.ID = getId(CInt(Sheet), r, c) Then
                mcell.Text = strStyleVal
            Else
                oControl = mcell.FindControl(getId(CInt(Sheet), r, c))
                If Not oControl Is Nothing Then
                    Dim mt As String = oControl.GetType.Name.ToLower
                    If mt = "textbox" Then
                        CType(oControl, TextBox).Text = strDspVal
                    ElseIf mt = "dropdownlist" Then
                        ' The item with the text is selected by its value, which clears the old
                        ' selection. FindByText returns Nothing when no item matches; the resulting
                        ' NullReferenceException is swallowed, which leaves the current selection
                        ' unchanged.
                        Try

                            CType(oControl, DropDownList).SelectedValue = CType(oControl, DropDownList).Items.FindByText(strDspVal).Value
                        Catch
                        End Try
                    End If
                End If

                ' A second child control, if it is a TextBox, also receives strStyleVal.
                If mcell.Controls.Count > 1 Then
                    oControl = mcell.Controls(1)
                    If oControl.GetType.Name.ToLower = "textbox" Then
                        CType(oControl, TextBox).Text = strStyleVal
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Normalises a calculator result for display.
    ''' </summary>
    Private Function clearDblMarks(ByVal result As String) As String
        result = Trim(result)
        If result = "" Then Return ""
        ' Strips one pair of surrounding quotes only when no quote lies inside. For example, "abc"
        ' in quotes becomes abc, while a value such as "a"b" keeps its quotes.
        If Left(result, 1) = """" And Right(result, 1) = """" Then
            If InStr(Mid(result, 2, Len(result) - 2), """") = 0 Then
                result = Mid(result, 2, Len(result) - 2)
            End If
        End If
        ' Adds a leading zero to bare decimals, so ".5" becomes "0.5".
        If IsNumeric(result) Then
            If Left(result, 1) = "." Then
                result = "0" & result
            End If
        End If

        ' When miIfHasComma is 1, numbers are grouped with the culture's separators and default
        ' decimal digits; for example, 1234567 becomes "1,234,567.00" under en-US.
        If miIfHasComma = 1 Then
            If IsNumeric(result) Then
                result = FormatNumber(CDbl(result), GroupDigits:=TriState.True)
            End If
        End If

        Return result
    End Function

    '单个单元格求值（初始化以及动态单元格数据字典维护）
    Public Function calCell(ByVal Sheet As Integer, ByVal r As Long, ByVal c As Long) As String
        Dim row As Long
        Dim col As Long
        Dim i As Integer
        Dim i1 As Long
        Dim i2 As Long
        Dim i3 As Long
        Dim i4 As Long
        Dim iShetN As Integer
        Dim oControl As Control
        Dim oCallCL As ESCalculator.Calculator
        Dim strExpr As String
        Dim oGrid As Web.UI.WebControls.Table
        Dim strVal As String
        Dim strDspVal As String
        Dim strStyleVal As String
        Dim TableName As String
        Dim xmlFsElement As XmlElement '-fs正文节点
        Dim xmlTpElement As XmlElement '-tp跟随节点
        Dim xmlFPNodeParam As XmlElement '-fs参数节点
        Dim xmlTPNodeParam As XmlElement '-tp参数节点
        Dim nodePas As XmlElement
        Dim nodeParam As XmlElement
        Dim nodeVal As XmlElement
        Dim sTag As String
        Dim sVal1 As String
        Dim sVal2 As String
        Dim sVal3 As Double
        Dim sKey As String
        Dim sCellKey As String
        Dim oCell As XmlElement
        ' With no formula tree loaded, the function returns Nothing and writes nothing.
        If Not moFsRoot Is Nothing Then
            sKey = getId(Sheet, r, c)
            i = 0
            ' Memoised: a key that is already cached returns at once. This is what lets
            ' calFsOnPageLoad call calCell again and again and still reach a stable count.
            If mCellVal.ContainsKey(sKey) Then
                calCell = CStr(mCellVal.Item(sKey))
                Return calCell
            End If
            '如果是数据单元,返回值,否则返回标记值
            xmlFsElement = moFsRoot.SelectSingleNode("fm/rcs/rc[@sh=" & Sheet.ToString & " and @r1=" & r.ToString & " and @c1=" & c.ToString & "]")
            If xmlFsElement Is Nothing Then
                calCell = ""
                mCellVal.Add(sKey, calCell)
                Return calCell
            End If

            '获取公式
            strExpr = xmlFsElement.ParentNode.ParentNode.SelectSingleNode("txt1").InnerText
            '替换所有参数
            nodePas = xmlFsElement.ParentNode.ParentNode.SelectSingleNode("pas")
            For Each nodeParam In nodePas.ChildNodes
                sTag = nodeParam.InnerText
                nodeVal = xmlFsElement.SelectSingleNode("pc[@i=" & nodeParam.GetAttribute("i") & "]")
                With nodeVal
                    i1 = CLng(.GetAttribute("r1"))
                    i2 = CLng(.GetAttribute("c1"))
                    i3 = CLng(.GetAttribute("r2"))
                    i4 = CLng(.GetAttribute("c2"))
                    iShetN = CInt(.GetAttribute("sh"))
                End With
                If iShetN <> 0 Then
                    sVal1 = ""
                    oGrid = PanelMain.FindControl("Panel" & (iShetN - 1).ToString).FindControl("Grid" & (iShetN - 1).ToString)
                    For row = i1 To i3
                        For col = i2 To i4
                            sCellKey = getId(iShetN, row, col)
                            ' An input that is itself a follow cell is evaluated through calCell
                            ' instead of being read from the grid, so it sees the freshly computed
                            ' value rather than what is currently displayed.
                            xmlTpElement = moTpRoot.SelectSingleNode("cs/c[@sh=" & iShetN.ToString & " and @r1=" & row.ToString & " and @c1=" & col.ToString & " and @inf=0 and @fs=1]")
                            If xmlTpElement Is Nothing Then
                                sVal2 = getVal(oGrid, row, col, False, 0)
                            Else
                                If mCellVal.ContainsKey(sCellKey) Then
                                    sVal2 = CStr(mCellVal.Item(sCellKey))
                                Else
                                    sVal2 = calCell(iShetN, row, col)
                                End If
                            End If
                            i = (isString(iShetN, row, col))
                            If i = 1 Then '数字
                                If IsNumeric(sVal2) Then
                                    sVal3 = CDbl(sVal2)
                                    sVal2 = sVal3.ToString
                                    If CDbl(sVal2) < 0 Then
                                        sVal2 = "(" & sVal2 & ")"
                                    End If
                                ElseIf sVal2 <> "" Then
                                    sVal2 = CStr(0)
                                End If
                            ElseIf i = 0 Then '文本类型
                                ' For text-type inputs, a number stays unquoted here unless it is
                                ' negative, in which case it is wrapped in parentheses.
                                If IsNumeric(sVal2) Then
                                    sVal3 = CDbl(sVal2)
                                    sVal2 = sVal3.ToString
                                    If CDbl(sVal2) < 0 Then
                                        sVal2 = "(" & sVal2 & ")"
                                    End If
                                ElseIf sVal2 <> "" Then
                                    sVal2 = """" & sVal2 & """"
                                End If
                            ElseIf (i = 2 Or i = 3) Then
                                If sVal2 <> "" Then
                                    sVal2 = """" & sVal2 & """"
                                End If
                            End If
                            sVal1 = sVal1 & "," & sVal2
                        Next
                    Next
                    If sVal1 <> "" Then sVal1 = sVal1.Substring(1)
                    strExpr = Replace(strExpr, sTag, sVal1)
                End If
            Next
            oCallCL = New ESCalculator.Calculator
            oCallCL.ServerName = Session("ServerName")
            oCallCL.DBName = Session("DBName")
            oCallCL.RcId = Session("nowRcId")
            oCallCL.SessionId = Session("connId")

            strExpr = Replace(strExpr, "ROW()", """" & r & """")
            strExpr = Replace(strExpr, "COLUMN()", """" & c & """")
            strExpr = Replace(strExpr, "row()", """" & r & """")
            strExpr = Replace(strExpr, "column()", """" & c & """")
            strVal = oCallCL.Calculate(strExpr, 0)
            strDspVal = clearDblMarks(strVal)
            getValByStyle(Sheet, r, c, strDspVal, strStyleVal)
            ' The value is cached before the grid is touched, so the calCell calls made while the
            ' cache is being filled get this result back immediately.
            mCellVal.Add(sKey, strDspVal)
            calCell = strDspVal
            ' The grid write-back matches Calculate: the cell's own text, or the TextBox or
            ' DropDownList with the cell id, then an optional second TextBox.
            oGrid = PanelMain.FindControl("Panel" & (Sheet - 1).ToString).FindControl("Grid" & (Sheet - 1).ToString)
            Dim mcell As TableCell = oGrid.Rows(r - 1).Cells(c - 1)
            If mcell.ID = getId(Sheet, r, c) Then
                mcell.Text = strStyleVal
            Else
                oControl = mcell.FindControl(getId(Sheet, r, c))
                If Not oControl Is Nothing Then
                    Dim mt As String = oControl.GetType.Name.ToLower
                    If mt = "textbox" Then
                        CType(oControl, TextBox).Text = strDspVal
                    ElseIf mt = "dropdownlist" Then
                        Try


                            CType(oControl, DropDownList).SelectedValue = CType(oControl, DropDownList).Items.FindByText(strDspVal).Value
                        Catch
                        End Try
                    End If
                End If

                ' Controls(1) is the second child of the cell. When it is a TextBox it shows
                ' strStyleVal, while the id-matched control shows the plain value.
                If mcell.Controls.Count > 1 Then
                    oControl = mcell.Controls(1)
                    If oControl.GetType.Name.ToLower = "textbox" Then
                        CType(oControl, TextBox).Text = strStyleVal
                    End If
                End If
            End If
        End If
    End Function

End Class
End Namespace
