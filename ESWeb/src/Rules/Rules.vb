' Applies rules to a report's template and record XML through an ESSvr.ESMgr and turns the result
' into cell values and edit options for the web page. rule_apply connects with the session's
' connection info and hands the template, record and lock-area XML strings to AppRules1. It then
' reloads those strings into their owner documents. If rows or columns were expanded it stops
' there; otherwise it fills arrV and arrResult through fillArrvByFlds and evalCell and reruns
' dependent formulas. Outside page load, the resulting XML, print properties and arrV are
' encrypted and cached in the session's bookDatas table under bookKey.
Imports System.Reflection
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Xml
Imports ESSvr

Namespace Rules
Module Rules
    ''' <summary>
    ''' Module fields are kept per thread, and thisOp and mRm are set at the start
    ''' of each call.
    ''' </summary>
    Private Structure op
        Dim ServerName As String
        Dim DBName As String
        Dim RcId As String
        Dim SessionId As String
        Dim UserId As Integer
    End Structure
    <ThreadStatic()> Private thisOp As op
    ' ''*****添加应用页面***************
    <ThreadStatic()> Private mRm As System.Resources.ResourceManager
    ''' <summary>
    ''' Returns False with errNum and errDesc set when the connection fails, or when AppRules1 fails
    ''' outside page load. tpRoot, rcRoot and lockAreaRoot are replaced by the new document
    ''' elements, so callers must use the returned references.
    ''' </summary>
    Public Function rule_apply(ByVal useBy As String, ByVal user As ESSa.User, ByVal rules As String, ByVal inputRoot As XmlElement, ByVal page As Web.UI.Page, ByVal bookKey As String, ByRef tpRoot As XmlElement, ByRef rcRoot As XmlElement, ByRef lockAreaRoot As XmlElement, ByRef printProp As String, ByRef arrV As ArrayList, ByRef arrResult As ArrayList, ByRef hasOps As Boolean, ByRef expanded As Boolean, ByRef fldLst As String, Optional ByVal expandThenReturn As Boolean = False, Optional ByRef errNum As Long = 0, Optional ByRef errDesc As String = "", Optional ByVal curSh As Long = 0, Optional ByVal curR As Long = 0, Optional ByVal curC As Long = 0) As Boolean
        Dim connInfo As ESWeb.inc.connInfo
        ' The session must already hold a connInfo under "conn", because its fields are read
        ' straight away without a Nothing check.
        connInfo = page.Session("conn")
        thisOp.ServerName = connInfo.Server
        thisOp.DBName = connInfo.DBName
        thisOp.RcId = rcRoot.GetAttribute("i")
        thisOp.SessionId = connInfo.ConnId
        thisOp.UserId = connInfo.UserId
        mRm = page.Application.Item("RM")
        Dim rootEle As XmlDocument
        Dim expandedFieldDesc As String, newXML As String, newRcXML As String, newLockArea As String
        Dim m_report As ESSvr.ESMgr
        m_report = New ESSvr.ESMgr
        ' The manager is opened per call and dropped on each exit path, so no connection outlives
        ' this method.
        If Not m_report.connect(thisOp.ServerName, thisOp.DBName, "") Then
            errNum = m_report.errNumber
            errDesc = m_report.ErrDescription
            m_report = Nothing
            Return False
        End If
        newXML = tpRoot.OuterXml
        newRcXML = rcRoot.OuterXml
        ' An empty string stands for "no lock area" here and also decides later whether the lock
        ' area is reloaded.
        newLockArea = ""
        If Not lockAreaRoot Is Nothing Then newLockArea = lockAreaRoot.OuterXml
        expandedFieldDesc = ""
        ' The chart folder passed here is the server folder that evalCell later maps to the
        ' relative "../chart/" URLs.
        If Not m_report.AppRules1(thisOp.UserId, rules, newXML, newRcXML, newLockArea, printProp, inputRoot.OuterXml, 1, 1, expanded, fldLst, page.Server.MapPath("..") & "\chart", expandedFieldDesc, expandThenReturn, curSh, curR, curC) Then
            ' On page load a nonzero error is only reported through errDebug, and processing
            ' continues with the XML strings as they stand. A zero error number on page load still
            ' falls through to the failure return.
            If useBy.ToLower = "pageload" And m_report.errNumber <> 0 Then
                errWindow.errDebug(page, CStr(m_report.errNumber), m_report.ErrDescription, True)
            Else
                errNum = m_report.errNumber
                errDesc = m_report.ErrDescription
                m_report = Nothing
                Return False
            End If
        End If
        m_report = Nothing
        ' A non-empty field description means AppRules1 reported fields that need dropdowns;
        ' fillArrvByFlds treats the fields in that list as single cells.
        hasOps = Len(expandedFieldDesc) > 0
        ' Loading into the existing owner documents keeps the caller's XmlDocument objects while
        ' replacing all of their content, so old element references are no longer valid.
        rootEle = tpRoot.OwnerDocument
        rootEle.LoadXml(newXML)
        tpRoot = rootEle.DocumentElement
        rootEle = rcRoot.OwnerDocument
        rootEle.LoadXml(newRcXML)
        rcRoot = rootEle.DocumentElement
        If newLockArea.Length > 0 Then
            rootEle = lockAreaRoot.OwnerDocument
            rootEle.LoadXml(newLockArea)
            lockAreaRoot = rootEle.DocumentElement
        End If

        Dim bookDatas As Hashtable, aBookData As New inc.bookData
        ' After an expansion the grid shape has changed, so arrV is not filled here; only the new
        ' XML and the field list are cached.
        If expanded Then
            If useBy.ToLower <> "pageload" Then
                ' A new table gets the fresh bookData added at once; an existing entry under
                ' bookKey is reused so that fields set elsewhere are kept.
                If page.Session("bookDatas") Is Nothing Then
                    bookDatas = New Hashtable
                    bookDatas.Add(bookKey, aBookData)
                Else
                    bookDatas = page.Session("bookDatas")
                    If bookDatas.ContainsKey(bookKey) Then
                        aBookData = bookDatas.Item(bookKey)
                    Else
                        bookDatas.Add(bookKey, aBookData)
                    End If
                End If
                aBookData.TpXml = publicCls.Encrypt(newXML, publicCls.esSec_op.Tpxml)
                aBookData.RcXml = publicCls.Encrypt(newRcXML, publicCls.esSec_op.RcXml)
                aBookData.LockArea = publicCls.Encrypt(newLockArea, publicCls.esSec_op.LockAreaXml)
                aBookData.ArrV = arrV
                aBookData.fldLstAtAppRules = fldLst
                aBookData.printProp = publicCls.Encrypt(printProp, publicCls.esSec_op.printXml)
                ' Writing the entry back keeps the table current even if bookData is a value type,
                ' whose retrieved copy would otherwise be lost.
                bookDatas.Item(bookKey) = aBookData
                page.Session("bookDatas") = bookDatas
            End If
            Return True
        Else
            '要把数据想办法处理好，防止cells
            '这里要重新整理XML,删掉dropp 改变dropdown sum count
            fillArrvByFlds(tpRoot, rcRoot, fldLst, expandedFieldDesc, arrV, arrResult)
            Dim hFormulaCells As New Hashtable
            ' doCalculate runs only when at least one formula depends on a cell in the applied
            ' fields.
            getFomulaCellsAfterApprules(fldLst, tpRoot, hFormulaCells)
            If hFormulaCells.Count > 0 Then calculator.calculator.doCalculate(hFormulaCells, page, tpRoot, rcRoot.GetAttribute("i"), tpRoot.SelectSingleNode("WebContent/fs"), arrV, arrResult)
            If useBy.ToLower <> "pageload" Then
                If page.Session("bookDatas") Is Nothing Then
                    bookDatas = New Hashtable
                    bookDatas.Add(bookKey, aBookData)
                Else
                    bookDatas = page.Session("bookDatas")
                    If bookDatas.ContainsKey(bookKey) Then
                        aBookData = bookDatas.Item(bookKey)
                    Else
                        bookDatas.Add(bookKey, aBookData)
                    End If
                End If
                ' The template and record XML are serialized again here, after evalCell has added
                ' sheet and range attributes to picture and link nodes in rcRoot.
                aBookData.TpXml = publicCls.Encrypt(tpRoot.OuterXml, publicCls.esSec_op.Tpxml)
                aBookData.RcXml = publicCls.Encrypt(rcRoot.OuterXml, publicCls.esSec_op.RcXml)
                aBookData.LockArea = publicCls.Encrypt(newLockArea, publicCls.esSec_op.LockAreaXml)
                aBookData.printProp = publicCls.Encrypt(printProp, publicCls.esSec_op.printXml)

                aBookData.ArrV = arrV
                bookDatas.Item(bookKey) = aBookData
                page.Session("bookDatas") = bookDatas
            End If
            Return True
        End If
    End Function
    ''' <summary>
    ''' For each field listed in fldLst, places every matching record value into arrV through
    ''' evalCell. Field ids listed in flds_ops are passed on as dropdown cells.
    ''' </summary>
    Private Sub fillArrvByFlds(ByVal tpRoot As XmlElement, ByVal rcRoot As XmlElement, ByVal fldLst As String, ByVal flds_ops As String, ByRef arrV As ArrayList, ByRef arrResult As ArrayList)
        Dim flds As XmlNodeList, fld As XmlElement, rvs As XmlNodeList, rv As XmlElement
        Dim rowOffsetid As Integer, colOffsetid As Integer
        Dim repleatBaseRow As Integer, repleatBaseCol As Integer, repleatDim As Integer, hmForGroup As Integer
        Dim fldId As String, rngChartName As String, cellHm As Integer, rng As Integer, singleCell As Boolean
        Dim fmtId As String = CStr(0)
        Dim shifteR As Integer, shifteC As Integer
        Dim tn As Integer
        Dim rowOffset As Integer, colOffset As Integer, sheetNo As Integer, baseCell_C As Integer
        ' Both sides are wrapped in commas so that ids match whole. For example, fldLst "3,12"
        ' gives ",3,12,", which contains ",12," but not ",1,".
        flds = tpRoot.SelectNodes("ts/t/f[contains('," & fldLst & ",',concat(',',@i,','))]")
        Dim tnForCnt As XmlElement '用于groupby类型中重复行的显示
        For Each fld In flds
            fldId = fld.GetAttribute("i")
            singleCell = ("," & flds_ops & ",").IndexOf("," & fldId & ",") >= 0
            ' The parent table's "s" attribute picks the layout: 0 is fixed, 1 grows down, 2 grows
            ' right, and 3 uses both x and y. Its "sh" attribute is one-based, so sheetNo is
            ' shifted to a zero-based arrV index.
            tn = CType(fld.ParentNode, XmlElement).GetAttribute("s")
            sheetNo = CType(fld.ParentNode, XmlElement).GetAttribute("sh") - 1
            repleatBaseRow = fld.GetAttribute("r1")
            repleatBaseCol = fld.GetAttribute("c1")
            rowOffset = repleatBaseRow
            colOffset = repleatBaseCol
            rowOffsetid = rowOffset
            colOffsetid = colOffset
            repleatDim = fld.GetAttribute("hm")
            fmtId = fld.GetAttribute("s") '用于取对应格式搬迁到EDIT上
            ' For table type 3, the row and column used to filter record rows come from the
            ' table's field with hm=0, not from the current field.
            If tn = 3 Then
                tnForCnt = CType(fld.ParentNode, XmlElement).SelectSingleNode("f[@hm=0]")
                rowOffsetid = tnForCnt.GetAttribute("r1")
                colOffsetid = tnForCnt.GetAttribute("c1")
            End If
            ' hm selects which record rows belong to this field. With 1, rows are matched on
            ' column y; with 2, on row x; otherwise every row holding the field is used.
            If repleatDim = 1 Then
                rvs = rcRoot.SelectNodes("d/t/r/f[@i='" & fldId & "' and ../@y='" & colOffsetid & "']")
            ElseIf repleatDim = 2 Then
                rvs = rcRoot.SelectNodes("d/t/r/f[@i='" & fldId & "' and ../@x='" & rowOffsetid & "']")
            Else
                rvs = rcRoot.SelectNodes("d/t/r/f[@i='" & fldId & "']")
            End If
            shifteR = 0
            shifteC = 0
            For Each rv In rvs
                Dim pv As XmlElement
                pv = rv.ParentNode
                Select Case tn
                    Case 0
                    Case 1
                        '处理行
                        If Not pv.Attributes.GetNamedItem("x") Is Nothing Then
                            rowOffset = pv.GetAttribute("x")
                        Else
                            ' Without an explicit x, the row follows the record sequence. For
                            ' example, r1=5 and n=3 give row 7.
                            rowOffset = repleatBaseRow + pv.GetAttribute("n") - 1
                        End If
                        '!!!!!!!!!!!!!!!-----响应区###<--没有区分左右的。
                    Case 2
                        '处理列
                        If Not pv.Attributes.GetNamedItem("y") Is Nothing Then
                            colOffset = pv.GetAttribute("y")
                        Else
                            colOffset = repleatBaseCol + pv.GetAttribute("n") - 1
                        End If
                    ' For type 3, only the axis named by hm is taken from the record row; the
                    ' other keeps the field's base position or the previous iteration's value.
                    Case 3
                        If repleatDim = 1 Then
                            rowOffset = pv.GetAttribute("x")
                        ElseIf repleatDim = 2 Then
                            colOffset = pv.GetAttribute("y")
                        Else
                            rowOffset = pv.GetAttribute("x")
                            colOffset = pv.GetAttribute("y")
                        End If
                End Select
                Call evalCell(tpRoot, arrV, arrResult, CInt(fmtId), rv, sheetNo, rowOffset, colOffset, singleCell, rcRoot)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Writes one value into arrV at (sheetNo, r1, c1) and appends a matching edit option table to
    ''' arrResult. It relies on mRm having been set by rule_apply on the same thread.
    ''' </summary>
    Private Sub evalCell(ByVal tpRoot As XmlElement, ByRef arrV As ArrayList, ByRef arrResult As ArrayList, ByVal fldEditStyle As Integer, ByVal oVFNode As XmlElement, ByVal sheetNo As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal createDropdown As Boolean, ByVal rcRoot As XmlElement)
        Dim isNum As Boolean = False, newR As Integer, editOption As Hashtable, newC As Integer, rng As Integer
        Dim cv As XmlElement, path As String, panelId As Integer

        Dim txt As String = oVFNode.GetAttribute("v")
        Dim v As String = txt
        Dim bt As Integer = oVFNode.GetAttribute("bt"), fldId As String = oVFNode.GetAttribute("i")
        Dim displayText As String = ""
        Dim miaYear As Integer = 0 '这里没提供mia_quarter
        If Not oVFNode.Attributes.GetNamedItem("mia") Is Nothing Then miaYear = oVFNode.GetAttribute("mia")
        Dim fmt As String = oVFNode.GetAttribute("s")
        Dim tr As String = oVFNode.GetAttribute("sn")
        ' Empty values and picture (6) or link (7) cells are left unformatted; their text is a
        ' name that is looked up in rcRoot below.
        If txt = "" Or bt = 7 Or bt = 6 Then
        Else

            If bt = 3 And IsNumeric(txt) Then
                txt = publicCls.numToDate(CDbl(txt))
            ElseIf bt = 1 And IsNumeric(txt) Then
                ' An empty format string gives general number formatting, which the existing
                ' comment ties to values longer than seven digits.
                txt = Format(CDbl(txt), "") '2007-9-8超过7位显示成科学计数法问题
            End If
            publicCls.getValByStyle(mRm, tpRoot, fldId, txt, v)
        End If
        ' A single space stands in for empty display text, and for edit style -3 the display text
        ' is always blank.
        If (v = "" Or fldEditStyle = -3) Then v = " "
        isNum = bt = 1
        ' Numeric cells always carry a number in arrV, so non-numeric text becomes "0".
        If isNum AndAlso Not IsNumeric(txt) Then txt = CStr(0)

        newR = r1
        newC = c1
        ' arrV must already have this sheet, row and column, because it is indexed directly
        ' without bounds handling.
        arrV(sheetNo)(newR)(newC) = txt
        editOption = New Hashtable
        editOption.Add("t", sheetNo)
        editOption.Add("r", newR)
        editOption.Add("c", newC)
        editOption.Add("bt", bt)
        editOption.Add("f", fldId)
        ' Dropdown cells carry the raw value, display text, format, "sn" and the "mia" year. Other
        ' cells only carry the format when it is -1.
        If createDropdown Then
            editOption.Add("v", txt)
            editOption.Add("txt", v)
            editOption.Add("s", fmt)
            editOption.Add("sn", tr)
            editOption.Add("mia", miaYear)
        Else
            '不出dropdown时，格式可以从ts中取，但如果有刷新格式时却不能刷新到HTML
            If CDbl(fmt) = -1 Then
                editOption.Add("s", fmt)
            End If
            editOption.Add("v", txt)
            editOption.Add("txt", v)
        End If
        path = ""
        '判断单元格内容中文件中是否有图列，i是链接cell所在的画片ID，如“1”，txt是文件中的名称如runsheet，link类型是运行某份表
        If bt = 6 Then
            ' xpathLiteral quotes the name so that names containing quotes still form a valid
            ' XPath.
            cv = rcRoot.SelectSingleNode("pics/pic[@name=" & Scratch.xpathLiteral(txt) & "]")
        ElseIf bt = 7 Then
            cv = rcRoot.SelectSingleNode("links/link[@name=" & Scratch.xpathLiteral(txt) & "]")
        End If
        If (bt = 6 Or bt = 7) AndAlso (cv IsNot Nothing) Then
            displayText = ""
            path = cv.GetAttribute("path")
            If Not cv.Attributes.GetNamedItem("display") Is Nothing Then
                displayText = cv.GetAttribute("display")
            End If
            ' URL targets keep their path unchanged. File paths are cut to the name after the last
            ' backslash and served from the chart folder; for example, "C:\out\chart\a.png"
            ' becomes "../chart/a.png".
            If cv.GetAttribute("type") = "@URL" Then
            Else
                If path <> "" Then
                    path = Mid(path, InStrRev(path, "\") + 1)
                    path = "../chart/" & path
                End If
            End If
            ' The picture or link node records where it was placed: a one-based sheet number, and
            ' a range built from the column and row.
            cv.SetAttribute("sh", CStr(sheetNo + 1))
            cv.SetAttribute("rng", publicCls.ColCombiner(newC) & newR.ToString)
        Else
            path = ""
        End If
        If path.Length > 0 Then
            editOption.Add("src", path)
            If displayText.Length > 0 Then
                editOption.Remove("txt")
                editOption.Add("txt", displayText)
            End If
        End If
        ' An entry is appended for every cell, so arrResult grows in the same order in which
        ' fillArrvByFlds visits the record values.
        arrResult.Add(editOption)
    End Sub
    ''' <summary>
    ''' insertedRow is a comma list of colon-separated entries: r or c, one-based sheet, position,
    ''' count, match flag and table id. For example, "r:1:4:2:1:7" inserts two rows at index 4 of
    ''' sheet 1 and adds table 7's fields.
    ''' </summary>
    Private Sub expandArrV(ByRef arrV As ArrayList, ByVal insertedRow As String, ByVal tpRoot As XmlElement, ByVal rcRoot As XmlElement, ByRef fldLst As String)
        Dim inserts As Object
        inserts = insertedRow.Split(",")
        Dim i As Integer, insertAt As String, baseRC As Integer, match As Boolean, insertNum As Integer, sheetNo As Integer
        Dim er As Object
        For i = 0 To UBound(inserts)
            er = inserts(i).split(":")
            insertAt = er(0)
            sheetNo = er(1)
            baseRC = er(2)
            insertNum = er(3)
            match = er(4) = 1
            expandArrV0(arrV, insertAt, sheetNo, baseRC, insertNum, match, tpRoot, er(5), fldLst)
        Next
    End Sub
    ''' <summary>
    ''' Inserts blank rows or columns into one sheet of arrV. When match is set, it appends to
    ''' fldLst the ids of table tId's fields that are not already listed.
    ''' </summary>
    Private Sub expandArrV0(ByRef arrV As ArrayList, ByVal insertAt As String, ByVal sheetNo As Integer, ByVal baseRC As Integer, ByVal insertNum As Integer, ByVal match As Boolean, ByVal tpRoot As XmlElement, ByVal tId As Integer, ByRef fldLst As String)
        Dim list As ArrayList
        list = arrV(sheetNo - 1)
        Dim newItem As ArrayList, i As Integer
        Dim colsInsert As String = ""
        ' A string of n-1 commas splits into n empty strings, so each new row gets as many cells
        ' as the first row. For example, 5 columns give ",,,," and five blanks.
        colsInsert = colsInsert.PadLeft(Math.Max(list(0).Count - 1, 0), ",")
        If insertAt.ToLower = "r" Then
            For i = 1 To insertNum
                newItem = New ArrayList
                newItem.AddRange(Split(colsInsert, ","))
                ' Every new row is inserted at the same index, so the inserted rows stack above
                ' the row that was at baseRC.
                list.Insert(baseRC, newItem)
            Next
        Else
            ' Each existing row gets insertNum empty cells at baseRC, which keeps all rows the
            ' same width.
            colsInsert = "".PadLeft(Math.Max(insertNum - 1, 0), ",")
            'for every row
            For Each newItem In list
                newItem.InsertRange(baseRC, Split(colsInsert, ","))
            Next
        End If
        If match Then
            Dim ts As XmlElement, fld As XmlElement, flds As XmlNodeList
            flds = tpRoot.SelectNodes("ts/t/f[../@i='" & tId & "' and not(contains('," & fldLst & ",',concat(',',@i,',')))]")
            For Each fld In flds
                fldLst &= "," & fld.GetAttribute("i")
            Next
        End If
    End Sub
    ''' <summary>
    ''' Collects into hFormulaCells, through the calculator, the formula cells that depend on any
    ''' cell covered by the listed fields. It scans each field's full r1..r2 by c1..c2 rectangle.
    ''' </summary>
    Public Sub getFomulaCellsAfterApprules(ByVal fldIds As String, ByVal tpRoot As XmlElement, ByRef hFormulaCells As Hashtable)
        Dim flds As XmlNodeList, fld As XmlElement
        Dim sheetNo As Integer, r1, c1, row_cnt, col_cnt As Long
        Dim ts, fs As XmlElement
        ts = tpRoot.SelectSingleNode("ts")
        fs = tpRoot.SelectSingleNode("WebContent/fs")
        flds = ts.SelectNodes("t/f[contains('," & fldIds & ",',concat(',',@i,','))]")
        For Each fld In flds
            ' Unlike fillArrvByFlds, this reads the field's own "sh" attribute and passes it
            ' unshifted.
            sheetNo = CInt(fld.GetAttribute("sh"))
            r1 = CLng(fld.GetAttribute("r1"))
            c1 = CLng(fld.GetAttribute("c1"))
            Dim r2, c2 As Long
            r2 = CLng(fld.GetAttribute("r2"))
            c2 = CLng(fld.GetAttribute("c2"))
            For row_cnt = r1 To r2
                For col_cnt = c1 To c2
                    Call calculator.calculator.getNeedCalCellsByParam(sheetNo, row_cnt, col_cnt, fs, hFormulaCells)
                Next
            Next
        Next
    End Sub
End Module
End Namespace
