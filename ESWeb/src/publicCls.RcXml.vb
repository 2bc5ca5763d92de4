' Builds or refreshes an XML record tree from sheet cell data by walking a template of sheet
' specs, one pass per spec element. For each spec, makeRcXml finds or creates a matching t element
' under the record root's d element, then fills r records with f field elements whose values come
' from getVal. Each spec style has its own layout: style 0 is a single record, styles 1 and 2 lay
' records along rows or columns, and style 3 is a row-by-column grid. Existing records and fields
' are reused in document order, so a repeat call over the same record tree updates values in place
' instead of adding duplicates. When needChkNull is set, empty required fields are collected into
' errSpec, and hasError and errSheetNo are set on the first one; with useForPrint, display text is
' stored per field and print_cutSheet and makeRcXml_getCellNotInFld run at the end.
Option Strict Off
Option Explicit On 

Imports VB = Microsoft.VisualBasic
Imports System
Imports adodb
Imports System.Web
Imports System.Web.UI
Imports Microsoft.Web.UI.WebControls
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Collections
Imports System.Resources
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

Partial Public Class publicCls

    '資料行列結構:根據記錄檔與規格檔對應關係
    ' r:
    '   r:第幾筆
    '   nu:是否資料空白行(PS.目前用於是否被空白行隱藏，但實資料空白行仍要顯示)
    '   f: 
    '       i:欄位編號
    '       id:欄位ID
    '       s:枯葉樣式
    '       bt:欄位型態
    '       v:欄位值
    '
    '資料行列結構:根據規格檔
    ' r:
    '   r:第幾筆
    '   nu:是否資料空白行(PS.目前用於是否被空白行隱藏，但實資料空白行仍要顯示)
    '   x:第幾行
    '   y:第幾列
    '   f: 
    '       i:欄位編號
    '       id:欄位ID
    '       s:枯葉樣式
    '       bt:欄位型態
    '       v:欄位值


    '======================================================o
    'Function:make ert data xml
    'parameter：rc(file for user edit data) length>1(約定:任意檔編號列入)
    '                                        第一個為主要的記錄檔編號
    'return:file data handle result
    '======================================================o
    Public Shared Function makeRcXml(ByVal arrV As ArrayList, _
                                    ByRef moRcRoot As XmlElement, _
                                    ByRef moTpRoot As XmlElement, _
                                    Optional ByVal needChkNull As Boolean = False, _
                                    Optional ByVal needChkDataType As Boolean = False, _
                                    Optional ByRef hasError As Boolean = False, _
                                    Optional ByRef errSheetNo As Integer = -1, _
                                    Optional ByRef errSpec As ArrayList = Nothing, _
                                    Optional ByRef useForPrint As Boolean = False, _
                                    Optional ByRef sh As Integer = -1, _
                                    Optional ByVal mRm As ResourceManager = Nothing _
                                    ) As Boolean
        ' Returns False without touching anything when either root is missing; otherwise the
        ' normal end is Return True, so problems are reported through hasError and errSpec rather
        ' than through the return value.
        If moTpRoot Is Nothing Then Exit Function
        If moRcRoot Is Nothing Then Exit Function
        Dim xmlNewNode As XmlElement
        Dim xmlRecnum As XmlElement
        Dim xmlTemp As XmlElement
        Dim xeSpec As XmlElement
        Dim xmlField As XmlElement
        Dim xnlSheets As XmlNodeList
        Dim xmlDoc As XmlDocument
        Dim blnNew As Boolean
        Dim xeSpecDetail As XmlElement
        Dim strRnpvID, strRepv, sstrRepv, strRepv2 As String
        Dim specRows, rcRows As Long
        Dim specCols, rcCols As Long
        Dim rowCount, colCount As Long
        Dim m, i, j, k, kLmt As Long
        Dim isEmptyRow, blnCanEdit, pf As Boolean
        Dim intSheetNo As Integer
        Dim byteBt As Integer
        Dim strValue, strFieldID As String
        Dim strTemp As String
        Dim strHideMode As String
        Dim htErrSpec, htErrSpec2, htErrSpec3 As Hashtable
        Dim arrPos, arrPos2 As Object
        Dim xeSpecParent As XmlElement
        Dim intStyleNo As Integer

        blnNew = False
        ' strRepv queues "|row:col:pp" entries for one record, and strRepv2 gathers them across a
        ' whole style 3 grid; isEmptyRow and blnCanEdit are reset per record further down.
        strRepv = "" : strRepv2 = "" : isEmptyRow = True : blnCanEdit = True
        xmlDoc = moRcRoot.OwnerDocument
        strTemp = ""
        '----------------------------------------------------------------o
        'check exists,not exist create node rn
        xmlRecnum = moRcRoot.SelectSingleNode("d")
        ' With useForPrint off and no sheet number, every t element anywhere under the template
        ' root is processed; otherwise only ts/t elements whose sh equals sh are taken, so
        ' useForPrint with sh = -1 matches only specs carrying sh=-1.
        If Not useForPrint And sh = -1 Then
            xnlSheets = moTpRoot.GetElementsByTagName("t")
        Else
            xnlSheets = moTpRoot.SelectNodes("ts/t[@sh=" & sh & "]")
        End If
        ' The d element holds one t element per spec id; it is created on the first call and
        ' reused afterwards.
        If xmlRecnum Is Nothing Then
            xmlRecnum = xmlDoc.CreateElement("d")
            moRcRoot.AppendChild(xmlRecnum)
            blnNew = True
        End If
        For Each xeSpec In xnlSheets        '檔規格
            ' The template numbers sheets from 1, while arrV and the error entries use a
            ' zero-based index, e.g. sh=2 becomes sheet 1.
            intSheetNo = xeSpec.GetAttribute("sh") - 1
            intStyleNo = xeSpec.GetAttribute("s")
            strRnpvID = xeSpec.GetAttribute("i")  '檔案編號

            ' Matching is by the spec's i attribute, so a record tree built earlier keeps its
            ' records and only has its values overwritten.
            xeSpecParent = xmlRecnum.SelectSingleNode("t[@i='" & strRnpvID & "']")
            If xeSpecParent Is Nothing Then
                blnNew = True
            Else
                blnNew = False
                ' Grid record counts are recomputed on every call from the header fields: the hm=1
                ' field spans rows r1..r2 and the hm=2 field spans columns c1..c2, e.g. r1=5,
                ' r2=14 gives rn1 = 10. The style 3 branch reads rn1 and rn2 back from these
                ' attributes, so they must be set first.
                If intStyleNo = 3 Then
                    xeSpecDetail = xeSpec.SelectSingleNode("f[@hm=1]")
                    '行
                    xeSpecParent.SetAttribute("rn1", CStr(CLng(xeSpecDetail.GetAttribute("r2")) - CLng(xeSpecDetail.GetAttribute("r1")) + 1))
                    '列
                    xeSpecDetail = xeSpec.SelectSingleNode("f[@hm=2]")
                    xeSpecParent.SetAttribute("rn2", CStr(CLng(xeSpecDetail.GetAttribute("c2")) - CLng(xeSpecDetail.GetAttribute("c1")) + 1))
                End If
            End If
            If blnNew Then
                xeSpecParent = xmlDoc.CreateElement("t")
                xmlRecnum.AppendChild(xeSpecParent)
                xeSpecParent.SetAttribute("i", strRnpvID)
                If intStyleNo = 3 Then
                    xeSpecDetail = xeSpec.SelectSingleNode("f[@hm=1]")
                    '行
                    xeSpecParent.SetAttribute("rn1", CStr(CLng(xeSpecDetail.GetAttribute("r2")) - CLng(xeSpecDetail.GetAttribute("r1")) + 1))
                    '列
                    xeSpecDetail = xeSpec.SelectSingleNode("f[@hm=2]")
                    xeSpecParent.SetAttribute("rn2", CStr(CLng(xeSpecDetail.GetAttribute("c2")) - CLng(xeSpecDetail.GetAttribute("c1")) + 1))
                End If
            End If

            ' Style 0 is a form layout: each field sits at its own fixed r1, c1 cell, and all
            ' fields go into a single record with n=1, reusing the first existing record on later
            ' calls.
            If intStyleNo = 0 Then
                'only one row
                If Not blnNew And xeSpecParent.ChildNodes.Count > 0 Then
                    xmlNewNode = xeSpecParent.FirstChild
                Else
                    blnNew = True
                    xmlNewNode = xmlDoc.CreateElement("r")
                    xmlNewNode.SetAttribute("n", 1)
                    xeSpecParent.AppendChild(xmlNewNode)
                End If

                '資料行
                For Each xmlField In xeSpec.ChildNodes
                    strFieldID = xmlField.GetAttribute("i")
                    rcRows = CLng(xmlField.GetAttribute("r1"))
                    rcCols = CLng(xmlField.GetAttribute("c1"))
                    byteBt = CInt(xmlField.GetAttribute("bt"))
                    strValue = getVal(arrV, intSheetNo, rcRows, rcCols, hasError, errSheetNo, errSpec, needChkDataType, byteBt)

                    ' A value counts as filled when it is not empty, except that for bt 1 the
                    ' string "0" is also treated as empty; And binds tighter than Or, so this
                    ' reads (bt<>1 and non-empty) or (bt=1 and neither "0" nor empty).
                    If byteBt <> 1 And strValue <> "" Or byteBt = 1 And strValue <> "0" And strValue <> "" Then
                        isEmptyRow = False
                    ElseIf needChkNull = True And _
                        CDbl(xmlField.GetAttribute("nn")) = 1 Then
                        strRepv = strRepv & "|" & rcRows.ToString & ":" & rcCols.ToString
                    End If
                    '檢核是否必填
                    If needChkNull = True And CDbl(xmlField.GetAttribute("nn")) = 1 And _
                        Not (byteBt <> 1 And strValue <> "" Or byteBt = 1 And strValue <> "0" And strValue <> "") Then
                        ' Only the first failing sheet goes into errSheetNo. In style 0 each empty
                        ' required field is reported at once as a Hashtable holding sheet index t,
                        ' row r, column c, err "*", and pp when the spec has one.
                        If hasError = False Then
                            hasError = True
                            errSheetNo = intSheetNo
                        End If
                        htErrSpec = New Hashtable()
                        htErrSpec.Add("t", intSheetNo)
                        htErrSpec.Add("r", rcRows)
                        htErrSpec.Add("c", rcCols)
                        htErrSpec.Add("err", "*")
                        If xmlField.GetAttribute("pp") <> "" Then htErrSpec.Add("pp", xmlField.GetAttribute("pp"))
                        errSpec.Add(htErrSpec)
                    End If

                    ' Field elements are looked up by id and created only when missing; an
                    ' existing field keeps its s and bt and only gets new txt and v values.
                    xmlTemp = xmlNewNode.SelectSingleNode("f[@i='" & strFieldID & "']")
                    If xmlTemp Is Nothing Then      '資料欄位不存在則建立
                        xmlTemp = xmlDoc.CreateElement("f")
                        xmlNewNode.AppendChild(xmlTemp)
                        With xmlTemp
                            .SetAttribute("i", xmlField.GetAttribute("i"))
                            ' Spec styles -1 and -3 are stored as 0 in the record, while the
                            ' spec's own s is still checked for -3 when txt is written.
                            .SetAttribute("s", IIf(CDbl(xmlField.GetAttribute("s")) = -1 Or CDbl(xmlField.GetAttribute("s")) = -3, 0, xmlField.GetAttribute("s")))
                            .SetAttribute("bt", CStr(byteBt))
                        End With
                    End If

                    '依圖檔樣式
                    If useForPrint Then
                        ' strTemp, passed to getValByStyle, is what gets written as txt; for spec
                        ' style -3 the txt attribute is written empty instead.
                        getValByStyle(mRm, moTpRoot, strFieldID, strValue, strTemp)
                        If xmlField.GetAttribute("s") = "-3" Then
                            xmlTemp.SetAttribute("txt", "")
                        Else
                            xmlTemp.SetAttribute("txt", strTemp)
                        End If
                    End If
                    '文字資料被判斷為日期時轉成數字儲存(配合前端顯示)
                    If byteBt = 3 And IsDate(strValue) Then
                        '日期轉數字
                        strValue = dateToNum(strValue)
                        ' For bt 3, a value that parses as a date is stored as the number from
                        ' dateToNum; if that result is not numeric, v is left as it was rather
                        ' than overwritten.
                        If IsNumeric(strValue) Then xmlTemp.SetAttribute("v", strValue)
                    Else
                        xmlTemp.SetAttribute("v", strValue)
                    End If
                Next
                ' rn is always 1 for this style, and strRepv is cleared because style 0 reports
                ' its errors per field rather than per record.
                xeSpecParent.SetAttribute("rn", 1)
                strRepv = ""
            ElseIf intStyleNo = 1 Or intStyleNo = 2 Then
                ' Style 1 lists records down rows r1..r2, with each field in its own column c1;
                ' style 2 lists records across columns c1..c2, with each field in its own row r1.
                ' kLmt is the span minus one, e.g. r1=10, r2=12 gives kLmt=2 and rows 10, 11, 12.
                specRows = CLng(xeSpec.GetAttribute("r1")) '詳細資料起始行
                specCols = CLng(xeSpec.GetAttribute("c1")) '詳細資料起始列
                k = 0 : isEmptyRow = True
                If intStyleNo = 1 Then
                    kLmt = CDbl(xeSpec.GetAttribute("r2")) - specRows
                Else
                    kLmt = CDbl(xeSpec.GetAttribute("c2")) - specCols
                End If
                For m = 0 To kLmt
                    isEmptyRow = True   '判斷是否為空白行(橫列or直列)
                    '判斷資料次數筆數用
                    If k > xeSpecParent.ChildNodes.Count - 1 Then
                        blnNew = True
                        xmlNewNode = xmlDoc.CreateElement("r")
                        xeSpecParent.AppendChild(xmlNewNode)
                        xmlNewNode.SetAttribute("n", m + 1)
                    Else
                        blnNew = False
                        xmlNewNode = xeSpecParent.ChildNodes.Item(k)
                        xmlNewNode.SetAttribute("n", m + 1)
                    End If
                    k = k + 1   '判斷資料次數筆數用

                    If intStyleNo = 1 Then
                        rcRows = specRows + m
                    Else
                        rcCols = specCols + m
                    End If

                    For Each xmlField In xeSpec.ChildNodes
                        strFieldID = xmlField.GetAttribute("i")
                        If intStyleNo = 1 Then
                            rcCols = CLng(xmlField.GetAttribute("c1"))
                        Else
                            rcRows = CLng(xmlField.GetAttribute("r1"))
                        End If
                        byteBt = CInt(xmlField.GetAttribute("bt"))
                        strValue = getVal(arrV, intSheetNo, rcRows, rcCols, hasError, errSheetNo, errSpec, needChkDataType, byteBt)
                        If byteBt <> 1 And strValue <> "" Or byteBt = 1 And strValue <> "0" And strValue <> "" Then
                            isEmptyRow = False
                        ElseIf needChkNull = True And _
                            CDbl(xmlField.GetAttribute("nn")) = 1 Then
                            ' An empty required field is queued as "|row:col:" plus pp, and it is
                            ' reported only if some other field in the same record is filled.
                            strRepv = strRepv & "|" & rcRows.ToString & ":" & rcCols.ToString
                            strRepv = strRepv & ":"
                            If xmlField.GetAttribute("pp") <> "" Then strRepv = strRepv & xmlField.GetAttribute("pp")
                        End If
                        ' A new record has no fields yet, so the lookup is skipped and a field is
                        ' always created; blnNew also stops the previous field's xmlTemp from
                        ' being reused.
                        If Not blnNew Then xmlTemp = xmlNewNode.SelectSingleNode("f[@i='" & strFieldID & "']")
                        If xmlTemp Is Nothing Or blnNew = True Then '資料欄位不存在則建立
                            xmlTemp = xmlDoc.CreateElement("f")
                            xmlNewNode.AppendChild(xmlTemp)
                            With xmlTemp
                                .SetAttribute("i", xmlField.GetAttribute("i"))
                                .SetAttribute("s", IIf(CDbl(xmlField.GetAttribute("s")) = -1 Or CDbl(xmlField.GetAttribute("s")) = -3, 0, xmlField.GetAttribute("s")))
                                .SetAttribute("bt", CStr(byteBt))
                            End With
                        End If

                        '依圖檔樣式
                        If useForPrint Then
                            getValByStyle(mRm, moTpRoot, strFieldID, strValue, strTemp)
                            If xmlField.GetAttribute("s") = "-3" Then
                                xmlTemp.SetAttribute("txt", "")
                            Else
                                xmlTemp.SetAttribute("txt", strTemp)
                            End If
                        End If
                        '文字資料被判斷為日期時轉成數字儲存(配合前端顯示)
                        If byteBt = 3 And IsDate(strValue) Then
                            '日期轉數字
                            strValue = dateToNum(strValue)
                            If IsNumeric(strValue) Then xmlTemp.SetAttribute("v", strValue)
                        Else
                            xmlTemp.SetAttribute("v", strValue)
                        End If

                    Next

                    ' nu=1 marks a record whose fields are all empty by the filled rule above.
                    If isEmptyRow = True Then       '空白
                        xmlNewNode.SetAttribute("nu", 1)
                    Else
                        xmlNewNode.SetAttribute("nu", 0)
                    End If
                    '清除空資料行
                    If isEmptyRow = True And blnNew = True Then
                        xeSpecParent.RemoveChild(xmlNewNode)
                        k = k - 1
                    End If
                    '每筆資料最後一欄位時判斷欄位必填檢核
                    If needChkNull = True And isEmptyRow = False And strRepv <> "" Then
                        If hasError = False Then
                            hasError = True
                            errSheetNo = intSheetNo
                        End If
                        strRepv = strRepv.Substring(1)
                        arrPos = strRepv.Split("|")
                        For j = 0 To UBound(arrPos)
                            htErrSpec2 = New Hashtable()
                            htErrSpec2.Add("t", intSheetNo)
                            htErrSpec2.Add("r", Split(arrPos(j), ":")(0))
                            htErrSpec2.Add("c", Split(arrPos(j), ":")(1))
                            htErrSpec2.Add("err", "*")
                            If Split(arrPos(j), ":")(2) <> "" Then htErrSpec2.Add("pp", Split(arrPos(j), ":")(2))
                            errSpec.Add(htErrSpec2)
                        Next
                    End If

                    strRepv = ""
                Next
                ' k is now the number of records kept from the visited slots. When it is 0, every
                ' slot was blank and xmlNewNode is the last detached blank record; it is
                ' re-attached with n=1 so the sheet still shows one row, while rn=0 says no data.
                If k = 0 Then
                    '無資料時增加一行空白行
                    xmlNewNode.SetAttribute("n", 1)
                    If Not xmlNewNode Is Nothing Then xeSpecParent.AppendChild(xmlNewNode)
                    xeSpecParent.SetAttribute("rn", 0)
                Else
                    ' rn counts only kept slots; existing r elements past index kLmt are not
                    ' visited and not counted.
                    xeSpecParent.SetAttribute("rn", k)
                End If
            ElseIf intStyleNo = 3 Then
                ' Style 3 is a cross table: the hm=0 field gives the top-left data cell, and one
                ' record is built for each pair of row m and column i, so rn1=3 and rn2=4 give 12
                ' records.
                xmlField = xeSpec.SelectSingleNode("f[@hm=0]")
                rowCount = CLng(xeSpecParent.GetAttribute("rn1"))
                colCount = CLng(xeSpecParent.GetAttribute("rn2"))
                specRows = CLng(xmlField.GetAttribute("r1"))
                specCols = CLng(xmlField.GetAttribute("c1"))
                k = 0
                pf = False
                For m = 0 To rowCount - 1
                    For i = 0 To colCount - 1
                        isEmptyRow = True
                        blnCanEdit = True
                        '判斷資料次數筆數用
                        If k > xeSpecParent.ChildNodes.Count - 1 Then
                            blnNew = True
                            xmlNewNode = xmlDoc.CreateElement("r")
                            xeSpecParent.AppendChild(xmlNewNode)
                            xmlNewNode.SetAttribute("n", k + 1)
                        Else
                            blnNew = False
                            xmlNewNode = xeSpecParent.ChildNodes.Item(k)
                            xmlNewNode.SetAttribute("n", k + 1)
                        End If
                        k = k + 1   '判斷資料次數筆數用

                        '記錄x,y軸座標
                        xmlNewNode.SetAttribute("x", m + specRows)
                        xmlNewNode.SetAttribute("y", i + specCols)

                        For Each xmlField In xeSpec.ChildNodes
                            strFieldID = xmlField.GetAttribute("i")
                            byteBt = CInt(xmlField.GetAttribute("bt"))
                            strHideMode = xmlField.GetAttribute("hm")
                            '尋找欄位座標
                            Select Case strHideMode
                                Case 0
                                    rcRows = specRows + m
                                    rcCols = specCols + i
                                Case 1
                                    rcRows = specRows + m
                                    rcCols = CLng(xmlField.GetAttribute("c1"))
                                Case 2
                                    rcRows = CLng(xmlField.GetAttribute("r1"))
                                    rcCols = specCols + i
                            End Select
                            strValue = getVal(arrV, intSheetNo, rcRows, rcCols, hasError, errSheetNo, errSpec, needChkDataType, byteBt)
                            ' isEmptyRow looks only at hm=0 data cells, while blnCanEdit is
                            ' cleared by any filled field, headers included.
                            If (byteBt <> 1 And strValue <> "" Or byteBt = 1 And strValue <> "0" And strValue <> "") And _
                                CDbl(xmlField.GetAttribute("hm")) = 0 Then isEmptyRow = False
                            If byteBt <> 1 And strValue <> "" Or byteBt = 1 And strValue <> "0" And strValue <> "" Then
                                blnCanEdit = False
                            ElseIf needChkNull = True And CDbl(xmlField.GetAttribute("nn")) = 1 Then
                                ' Header cells repeat across records, so a position already in
                                ' strRepv2 is skipped. Wrapping in "|" and matching "|row:col:"
                                ' keeps 7:2 from matching 17:23; e.g. strRepv2 "|7:2:" becomes
                                ' "||7:2:|", which contains "|7:2:".
                                sstrRepv = rcRows.ToString & ":" & rcCols.ToString
                                If ("|" & strRepv2 & "|").IndexOf("|" & sstrRepv & ":") < 0 Then strRepv = strRepv & "|" & sstrRepv & ":" & xmlField.GetAttribute("pp")
                                ' pf turns True once an empty required field is a data cell, and
                                ' it is not reset for the rest of this spec's grid.
                                If CDbl(xmlField.GetAttribute("hm")) = 0 Then pf = True
                            End If
                            If Not blnNew Then xmlTemp = xmlNewNode.SelectSingleNode("f[@i='" & strFieldID & "']")
                            If blnNew Or xmlTemp Is Nothing Then     '資料欄位不存在則建立 
                                xmlTemp = xmlDoc.CreateElement("f")
                                xmlNewNode.AppendChild(xmlTemp)
                                With xmlTemp
                                    .SetAttribute("i", xmlField.GetAttribute("i"))
                                    .SetAttribute("s", IIf(CDbl(xmlField.GetAttribute("s")) = -1 Or CDbl(xmlField.GetAttribute("s")) = -3, 0, xmlField.GetAttribute("s")))
                                    .SetAttribute("bt", CStr(byteBt))
                                End With
                            End If

                            '依圖檔樣式
                            If useForPrint Then
                                getValByStyle(mRm, moTpRoot, strFieldID, strValue, strTemp)
                                If xmlField.GetAttribute("s") = "-3" Then
                                    xmlTemp.SetAttribute("txt", "")
                                Else
                                    xmlTemp.SetAttribute("txt", strTemp)
                                End If
                            End If
                            '文字資料被判斷為日期時轉成數字儲存(配合前端顯示)
                            If byteBt = 3 And IsDate(strValue) Then
                                '日期轉數字
                                strValue = dateToNum(strValue)
                                If IsNumeric(strValue) Then xmlTemp.SetAttribute("v", strValue)
                            Else
                                xmlTemp.SetAttribute("v", strValue)
                            End If
                        Next

                        ' Here nu=1 means every field of the record, header cells included, is
                        ' empty.
                        If blnCanEdit = True Then     '可編輯
                            xmlNewNode.SetAttribute("nu", 1)
                        Else
                            xmlNewNode.SetAttribute("nu", 0)
                        End If
                        '每筆資料最後一欄位時判斷欄位必填檢核
                        If needChkNull = True And (isEmptyRow = False Or pf = True) And strRepv <> "" Then strRepv2 = strRepv2 & strRepv
                        strRepv = ""
                    Next
                Next

                ' All grid errors of the spec are reported at once after both loops, split the
                ' same way as in styles 1 and 2, and strRepv2 is then cleared for the next spec.
                If strRepv2 <> "" Then
                    If hasError = False Then
                        hasError = True
                        errSheetNo = intSheetNo
                    End If
                    strRepv2 = strRepv2.Substring(1)
                    arrPos2 = strRepv2.Split("|")
                    For j = 0 To UBound(arrPos2)
                        htErrSpec3 = New Hashtable()
                        htErrSpec3.Add("t", intSheetNo)
                        htErrSpec3.Add("r", Split(arrPos2(j), ":")(0))
                        htErrSpec3.Add("c", Split(arrPos2(j), ":")(1))
                        htErrSpec3.Add("err", "*")
                        If Split(arrPos2(j), ":")(2) <> "" Then htErrSpec3.Add("pp", Split(arrPos2(j), ":")(2))
                        errSpec.Add(htErrSpec3)
                    Next
                    strRepv2 = ""
                End If

                xeSpecParent.SetAttribute("rn", k)
            End If
        Next
        ' These calls run after every spec is filled and receive the same sh filter that chose the
        ' specs.
        If useForPrint Then
            print_cutSheet(moTpRoot, moRcRoot, sh)
            makeRcXml_getCellNotInFld(moTpRoot, arrV, sh)
        End If
        Return True
    End Function

End Class
