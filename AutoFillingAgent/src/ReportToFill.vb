' Fills one report automatically. The constructor opens a case through ESBook.NewOne, parses its
' template and content XML and caches sub-elements of the template. FillMe then runs the fill in a
' fixed order: rule lookup, rebuilding the ReportDataArray, computing on-load formulas into its
' ArrV, writing ArrV into the content's d element, running the rules on the ESMgr server,
' recalculating the formulas the rules touched, and saving through ESBook.SaveCase. moTpRoot,
' moRcRoot, moFsRoot and ArrV are shared by every step, and SplitXMLRoots must run again whenever
' the template document is reloaded.
Option Explicit On

Imports System.Xml
Imports ESSvr
Imports ESCompiler
Imports ESCalculator
Imports ESSa
Imports ESData
Imports Book

Public Class ReportToFill
    ''' <summary>
    ''' Template id given to the constructor; it is passed to ESBook.NewOne, Template.GetOne and
    ''' Rules.GetAll.
    ''' </summary>
    Private msRtId As String
    ''' <summary>
    ''' Template document; AppRules reloads this same object with the XML returned by the rules
    ''' server, so moTpRoot and the elements cached from it must be refreshed afterwards.
    ''' </summary>
    Friend moTpXml As New XmlDocument
    Friend moTpRoot As XmlElement
    ''' <summary>
    ''' Content document; it stays empty, and moRcRoot stays Nothing, when the case has no content
    ''' spec and no initData is given.
    ''' </summary>
    Friend moRcXml As New XmlDocument
    Friend moRcRoot As XmlElement
    ''' <summary>
    ''' fs element under the template's WebContent; Calculate looks up formula definitions
    ''' (fm/rcs/rc) below it.
    ''' </summary>
    Friend moFsRoot As XmlElement
    ''' <summary>
    ''' These, with moTsNode, are set by SplitXMLRoots and belong to whichever template tree was
    ''' loaded last; bk comes from WebContent or, failing that, from the template root.
    ''' </summary>
    Friend moStsRoot As XmlElement
    Friend moBkRoot As XmlElement
    Friend moTsNode As XmlElement
    Private moConn As ConnInfo
    ''' <summary>
    ''' Work item id read from ESBook after NewOne; it is passed to Rules.GetAll, and when it is
    ''' empty GetRcSpec does not ask for a next task.
    ''' </summary>
    Private msWiId As String
    ''' <summary>
    ''' Rule ids added one by one through Util.AppendItemToList with a comma separator; Nothing
    ''' until GetRules loads them, after which GetRules returns this value without querying again.
    ''' </summary>
    Friend msRules As String = Nothing
    ''' <summary>
    ''' Built from this instance in the constructor; throughout this class its ArrV is indexed as
    ''' ArrV(zero-based sheet)(row)(column).
    ''' </summary>
    Private moReportDataArray As ReportDataArray
    ''' <summary>
    ''' Supplies FormulasOnLoad and FormulasAfterAppRules, each a Hashtable from cell id to sort tag
    ''' in the form CalculateFormulas consumes.
    ''' </summary>
    Private moReportFormula As ReportFormula
    ''' <summary>
    ''' Template record loaded lazily by GetOne and reused afterwards; GetTmpIndex reads it directly
    ''' only after calling GetOne.
    ''' </summary>
    Private moTmp As Template = Nothing

#Region "Constants"
    ''' <summary>
    ''' Of these, only esWhenNew is used in this class: GetRules passes it as the string "2" to
    ''' Rules.GetAll.
    ''' </summary>
    Public Const esManual = 0
    Public Const esAuto = 1
    Public Const esWhenNew = 2
    Public Const esWhenOpen = 3
    Public Const esWhenRead = 4
    Public Const esBeforeSave = 5

    ''' <summary>
    ''' bt attributes use these numbers.
    ''' </summary>
    Public Const esTypeNum = 1
    Public Const esTypeString = 2
    Public Const esTypeDate = 3
    Public Const esTypeLogic = 4
    Public Const esTypeVar = 5
    ''' <summary>
    ''' Also the value GetCellBt returns when no template cell covers a position; Calculate formats
    ''' such cells differently from typed text cells.
    ''' </summary>
    Public Const esTypeNone = 0
    Public Const esTypePic = 6
    Public Const esTypeLink = 7

    ''' <summary>
    ''' The s attribute of template tables uses these.
    ''' </summary>
    Public Const esStyleSimple = 0
    Public Const esStyleByRow = 1
    Public Const esStyleByCol = 2
    ''' <summary>
    ''' A cross table is described by three kinds of template cells read by MakeRcXml: hm=0 cells
    ''' vary with both grid row and column, hm=1 cells with the grid row only and hm=2 cells with
    ''' the grid column only.
    ''' </summary>
    Public Const esStyleCross = 3

#End Region

    ''' <summary>
    ''' Leaves the connection, documents and helpers unset; the other constructor is needed before
    ''' FillMe can be used.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Prepares every structure FillMe needs; initData, when given, is XML whose root holds t
    ''' elements, and it is merged into the content spec before that spec is parsed.
    ''' </summary>
    Public Sub New(ByVal RtId As String, ByVal Conn As ConnInfo, Optional ByVal initData As String = "")
        msRtId = RtId
        moConn = Conn
        ' No resolver is set on either document, so external references in loaded XML are not
        ' fetched.
        moTpXml.XmlResolver = Nothing
        moRcXml.XmlResolver = Nothing

        Dim oTmp As New Book.ESBook
        oTmp.init(CType(moConn.UserId, Integer), , moConn.Server, moConn.DBName)
        ' A failure here throws, with ESBook's error description appended, so no half-initialised
        ' instance is returned.
        If Not oTmp.NewOne(RtId, "C") Then
            Throw New AutoFillingException("Error occurred when initializing ESBook." + oTmp.ErrDescription)
        End If
        msWiId = oTmp.wiId

        ' The template spec must be well-formed XML; LoadXml throws otherwise.
        moTpXml.LoadXml(oTmp.tpSpec)
        moTpRoot = moTpXml.DocumentElement

        Dim rc As String = oTmp.rcSpec
        ' Merging works on the raw string, so a case whose content spec is empty simply takes
        ' initData as its content.
        If initData.Length > 0 Then
            f_mergeD(rc, initData)
        End If
        ' With an empty result moRcRoot is left Nothing.
        If rc.Length > 0 Then
            moRcXml.LoadXml(rc)
            moRcRoot = moRcXml.DocumentElement
        End If

        ' Needs moTpRoot set, and throws if the template root has no WebContent child.
        SplitXMLRoots()

        ' Created only after the roots are in place, since both helpers are handed this instance.
        moReportDataArray = New ReportDataArray(Me)
        moReportFormula = New ReportFormula(Me)

        oTmp = Nothing
    End Sub

    ''' <summary>
    ''' Exposes the same array that FillMe rebuilds and AppRules updates.
    ''' </summary>
    Public ReadOnly Property DataArray() As ReportDataArray
        Get
            Return moReportDataArray
        End Get
    End Property

    ''' <summary>
    ''' Returns True whenever it completes; every failure in the steps surfaces as an exception
    ''' rather than a False result.
    ''' </summary>
    Public Function FillMe() As Boolean
        '1.	get report template spec
        '2.	get report content spec
        '3.	get rules
        '4.	build report data array
        '5.	build formulae hashtable for each sheet
        '6.	apply rules
        '7.	write report content spec back

        GetRules()

        ' Rules are loaded first because ApplyRules passes msRules on; the data array is then
        ' emptied and refilled so values from an earlier pass are not reused.
        moReportDataArray.Clear()
        moReportDataArray.Update()

        ' On-load formulas are computed straight into ArrV by Calculate, so their results reach
        ' the content XML when ApplyRules calls MakeRcXml; arrResult itself is discarded here.
        If moReportFormula.FormulasOnLoad.Count > 0 Then
            'If there are formula to calculate, set data in moReportDataArray before calculation
            Dim arrResult As New ArrayList
            'also add formula calculation results into data array
            CalculateFormulas(moReportFormula.FormulasOnLoad, moTpRoot, moRcRoot.GetAttribute("i"), moFsRoot, moReportDataArray.ArrV, arrResult)

            moReportFormula.Clear()
        End If

        ' ApplyRules writes ArrV into the content spec first and then runs the rules on it.
        ApplyRules()

        ' Saving comes last so the saved content reflects both formula and rule results.
        Save()
        Return True

    End Function

    ''' <summary>
    ''' Rebuilds the content's i element before saving; GetRcSpec may also reload the content
    ''' document with the next task. SaveCase receives the template and content roots as XML text,
    ''' and a failed save throws with ESBook's error number and description joined.
    ''' </summary>
    Private Sub Save()
        SetRcSpec(GetRcSpec())

        Dim oTmp As New Book.ESBook
        oTmp.init(CType(moConn.UserId, Integer), , moConn.Server, moConn.DBName)
        If Not oTmp.SaveCase(moTpRoot.OuterXml, moRcRoot.OuterXml) Then
            Throw New AutoFillingException(oTmp.ErrNumber.ToString + oTmp.ErrDescription)
        End If
    End Sub

    ''' <summary>
    ''' Merges initData into rc at table, row and cell level: tables match on i, rows on n, cells on
    ''' i. Matching cells take initData's v, and unmatched elements are copied in; rc is changed in
    ''' place through ByRef. For example, rc table i=1 with row n=1 holding cell i=5 v=2, merged
    ''' with table i=1 holding row n=1 (cell i=5 v=7) and row n=2, leaves cell 5 at v=7, appends row
    ''' 2 and sets rn=2.
    ''' </summary>
    Private Sub f_mergeD(ByRef rc As String, ByVal initData As String)
        ' Empty initData leaves rc untouched; an empty rc is replaced by initData as it stands.
        If initData.Length = 0 Then
        ElseIf rc.Length = 0 Then
            rc = initData
        Else
            Dim doc1 As New XmlDocument, doc2 As New XmlDocument
            doc1.XmlResolver = Nothing
            doc1.LoadXml(rc)
            ' Only the d element of rc is kept; it stays reachable after doc1 is reloaded below.
            Dim dataNode1 As XmlElement = DirectCast(doc1.DocumentElement.SelectSingleNode("d"), XmlElement)
            ' doc1 is reused to parse initData. dataNode1 and its original parent are detached by
            ' this reload but stay intact, which is why the result is later read from
            ' dataNode1.ParentNode.
            doc1.LoadXml(initData)
            Dim temp1 As XmlElement, temp2 As XmlElement, temp4 As XmlElement, temp5 As XmlElement, temp6 As XmlElement, temp7 As XmlElement
            Dim root2 As XmlElement = doc1.DocumentElement
            ' The children of initData's root are taken as t elements, so that root plays the role
            ' of rc's d element; each child must be an element.
            For Each temp1 In root2.ChildNodes
                ' Ids are inserted unquoted, so the XPath compares them as numbers.
                temp2 = DirectCast(dataNode1.SelectSingleNode("t[@i=" & temp1.GetAttribute("i") & "]"), XmlElement)
                If temp2 Is Nothing Then
                    ' rn on a newly added table is set to its row count before it is cloned in.
                    temp1.SetAttribute("rn", CStr(temp1.ChildNodes.Count))
                    dataNode1.AppendChild(temp1.CloneNode(True))
                Else
                    For Each temp4 In temp1.ChildNodes
                        temp5 = DirectCast(temp2.SelectSingleNode("r[@n=" & temp4.GetAttribute("n") & "]"), XmlElement)
                        If temp5 Is Nothing Then
                            temp2.AppendChild(temp4.CloneNode(True))
                        Else
                            For Each temp6 In temp4.ChildNodes
                                temp7 = DirectCast(temp5.SelectSingleNode("f[@i=" & temp6.GetAttribute("i") & "]"), XmlElement)
                                If temp7 Is Nothing Then
                                    temp5.AppendChild(temp6.CloneNode(True))
                                Else
                                    temp7.SetAttribute("v", temp6.GetAttribute("v"))
                                End If
                            Next
                        End If
                    Next
                    ' rn is recounted after new rows were appended.
                    temp2.SetAttribute("rn", CStr(temp2.ChildNodes.Count))
                End If
            Next
            ' Serialises rc's original root, which now holds the merged d element.
            rc = dataNode1.ParentNode.OuterXml
        End If

    End Sub

    ''' <summary>
    ''' Places the freshly built i element in the content root. Before that, an idx list of field
    ''' ids (t=2) is turned into the values of those fields. Always returns True.
    ''' </summary>
    Private Function SetRcSpec(ByVal oInfo As XmlElement) As Boolean
        Dim idxNode As XmlElement
        Dim idxText As String
        Dim idxF As String = ""
        idxNode = DirectCast(oInfo.SelectSingleNode("idx"), XmlElement)
        If Not idxNode Is Nothing Then
            ' Only index type 2 holds field ids; other types keep the text GetTmpIndex produced.
            If CDbl(idxNode.GetAttribute("t")) = 2 Then
                idxText = idxNode.InnerText
                If idxText <> "" Then
                    Dim arr As Object
                    Dim curf As String
                    Dim i As Integer, j As Integer
                    ' Each comma-separated id is looked up as the first f with that i anywhere
                    ' under d/t/r. Ids with no matching cell are skipped, so the output can hold
                    ' fewer entries than the input: ids "11,12" where only f i=11 exists, with v
                    ' "A", yield "A".
                    arr = Split(idxText, ",")
                    j = UBound(arr)
                    For i = 0 To j
                        curf = "d/t/r/f[./@i=" & arr(i) & "]"
                        Dim curNode As XmlElement = DirectCast(moRcRoot.SelectSingleNode(curf), XmlElement)
                        If Not curNode Is Nothing Then
                            Dim tmpV As Object = curNode.GetAttribute("v")
                            ' Date-type cells holding a number are turned back into a date through
                            ' Util.NumToDate before joining.
                            If CDbl(curNode.GetAttribute("bt")) = esTypeDate And IsNumeric(tmpV) Then tmpV = Util.NumToDate(CDbl(tmpV))
                            idxF = idxF & "," & tmpV
                        End If
                    Next
                End If
                If idxF <> "" Then
                    ' Drops the leading comma that each append adds.
                    idxF = Mid(idxF, 2)
                End If
                idxNode.InnerText = idxF
            End If
        End If

        ' The first existing i child is replaced in place; otherwise the new one is appended.
        Dim oNode As XmlElement = DirectCast(moRcRoot.SelectSingleNode("i"), XmlElement)
        If oNode Is Nothing Then
            moRcRoot.AppendChild(oInfo)
        Else
            moRcRoot.ReplaceChild(oInfo, oNode)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a new i element in the content document describing the filler, a time block, the
    ''' report index text and, unless saveTemp is True, the work item's next task. The element is
    ''' returned unattached; SetRcSpec places it.
    ''' </summary>
    Private Function GetRcSpec(Optional ByVal saveTemp As Boolean = False) As XmlElement
        Dim indexValueStr As String = ""
        Dim retInfo As XmlElement
        retInfo = moRcXml.CreateElement("i")
        Dim oUser As New User
        With oUser
            .connect(moConn.Server, moConn.DBName)
            ' The filler's user record must exist; otherwise an exception carries the User error
            ' number and description.
            If Not .GetOne(1, CStr(moConn.UserId)) Then
                Throw New AutoFillingException(.errNumber.ToString + .errDescription)
            End If

            retInfo.SetAttribute("fu", CType(moConn.UserId, String))

            retInfo.SetAttribute("fun", .Name)

            retInfo.SetAttribute("fd", .deptId)
            retInfo.SetAttribute("fn", "")

        End With

        Dim oStr As XmlElement
        ' Every period counter is written as 0, and the three date values as today's date in the
        ' current culture's short date format.
        oStr = moRcXml.CreateElement("tm")
        retInfo.AppendChild(oStr)
        With oStr
            .SetAttribute("yy", "0")
            .SetAttribute("hy", "0")
            .SetAttribute("qq", "0")
            .SetAttribute("mm", "0")
            .SetAttribute("hm", "0")
            .SetAttribute("td", "0")
            .SetAttribute("ww", "0")
            .SetAttribute("dd", "0")
            .SetAttribute("ws", "0")
            .SetAttribute("starttime", Now.ToShortDateString)
            .SetAttribute("endtime", Now.ToShortDateString)
            .InnerText = Now.ToShortDateString
        End With

        Dim idxType As Short

        Try
            ' GetTmpIndex sets idxType through its ByRef parameter; that value becomes the t
            ' attribute SetRcSpec tests for 2.
            indexValueStr = GetTmpIndex(oUser, idxType)
        Catch ex As Exception
            Throw ex
        End Try

        oStr = moRcXml.CreateElement("idx")
        oStr.SetAttribute("t", CStr(idxType))
        retInfo.AppendChild(oStr)
        oStr.InnerText = indexValueStr

        ' Save uses the default False, so the next-task step runs when saving.
        If saveTemp Then
            Return retInfo
        End If

        Dim tempstr As String = ""
        ' A next task is requested only for a case with a work item id; an empty answer adds
        ' nothing.
        If msWiId <> "" Then
            tempstr = GetNextTask()
            If tempstr <> "" Then
                ' The next-task XML is parsed into the content document itself, replacing that
                ' document's children, and the root of that XML is then moved under the i element.
                Dim tDoc As XmlDocument = moRcRoot.OwnerDocument
                Try
                    tDoc.LoadXml(tempstr)
                Catch exp As XmlException
                    Throw exp
                End Try
                Dim ts As XmlElement = tDoc.DocumentElement
                If Not ts Is Nothing Then
                    retInfo.AppendChild(ts)
                End If
            End If
        End If

        Return retInfo
    End Function

    ''' <summary>
    ''' Writes the values of arrV into the content root's d element, one t per template table (every
    ''' t element anywhere under the template root), creating tables, rows and cells as needed. It
    ''' returns False with no change when either root is Nothing, and True otherwise. Both callers
    ''' here leave needChkNull and needChkDataType off, so errSpec is never touched. A caller that
    ''' turns a check on must pass an ArrayList; each problem is then added as a Hashtable with t,
    ''' r, c, err and optionally pp, and hasError and errSheetNo record the first failing sheet.
    ''' </summary>
    Private Function MakeRcXml(ByVal arrV As ArrayList, ByRef moRcRoot As XmlElement, ByRef moTpRoot As XmlElement, Optional ByVal needChkNull As Boolean = False, Optional ByVal needChkDataType As Boolean = False, Optional ByRef hasError As Boolean = False, Optional ByRef errSheetNo As Integer = -1, Optional ByRef errSpec As ArrayList = Nothing) As Boolean
        If moTpRoot Is Nothing Then
            Exit Function
        End If
        If moRcRoot Is Nothing Then
            Exit Function
        End If
        Dim isNewNode As Boolean = False
        Dim bt As Integer

        Dim J1 As Long, J2 As Long, J3 As Long, J4 As Long
        Dim J5 As Long, J6 As Long, J7 As Long

        Dim isNull As Boolean = True
        Dim isNull_1 As Boolean = True
        Dim rcDoc As XmlDocument
        Dim dataNode As XmlElement
        Dim row As Long, col As Long

        Dim _val As String = ""
        Dim pConR As String = ""
        Dim pConRAll As String = ""
        Dim cellPos As String

        Dim colNode As XmlElement
        Dim sheetNo As Integer

        Dim hm As String

        rcDoc = moRcRoot.OwnerDocument
        pConR = ""
        ' A missing d element is created, and every table and cell below it is then built from
        ' scratch.
        dataNode = DirectCast(moRcRoot.SelectSingleNode("d"), XmlElement)
        Dim tblList As XmlNodeList
        tblList = moTpRoot.GetElementsByTagName("t")
        If dataNode Is Nothing Then
            'Create dataNode
            dataNode = rcDoc.CreateElement("d")
            moRcRoot.AppendChild(dataNode)
            'data node has been created 
            'Thus all pColln have been created to add cells
            isNewNode = True
        End If
        'Has to check both table type and cell data type and so on
        Dim tblNode As XmlElement
        Dim tblData1 As XmlElement, rowData As XmlElement, cellNode As XmlElement
        For Each tblNode In tblList
            ' sh is one-based in the template and arrV is indexed from zero, so sh=2 reads
            ' arrV(1).
            sheetNo = CInt(CDbl(tblNode.GetAttribute("sh")) - 1)
            Dim tblType As Integer = CInt(tblNode.GetAttribute("s"))
            _val = tblNode.GetAttribute("i")
            ' The table id is quoted here, so it matches as text.
            tblData1 = DirectCast(dataNode.SelectSingleNode("t[@i='" + _val + "']"), XmlElement)
            If tblData1 Is Nothing Then
                isNewNode = True
            Else
                isNewNode = False
                ' rn1 and rn2 are recomputed even for an existing table, so the grid follows the
                ' current template. An hm=1 cell spanning r1=3 to r2=7 gives rn1=5, and an hm=2
                ' cell spanning c1=2 to c2=4 gives rn2=3.
                If tblType = esStyleCross Then
                    cellNode = DirectCast(tblNode.SelectSingleNode("f[@hm=1]"), XmlElement)
                    tblData1.SetAttribute("rn1", CStr(CLng(cellNode.GetAttribute("r2")) - CLng(cellNode.GetAttribute("r1")) + 1))
                    cellNode = DirectCast(tblNode.SelectSingleNode("f[@hm=2]"), XmlElement)
                    tblData1.SetAttribute("rn2", CStr(CLng(cellNode.GetAttribute("c2")) - CLng(cellNode.GetAttribute("c1")) + 1))
                End If
            End If
            If isNewNode Then
                tblData1 = rcDoc.CreateElement("t")
                dataNode.AppendChild(tblData1)
                tblData1.SetAttribute("i", _val)
                If tblType = esStyleCross Then
                    cellNode = DirectCast(tblNode.SelectSingleNode("f[@hm=1]"), XmlElement)
                    tblData1.SetAttribute("rn1", CStr(CLng(cellNode.GetAttribute("r2")) - CLng(cellNode.GetAttribute("r1")) + 1))
                    cellNode = DirectCast(tblNode.SelectSingleNode("f[@hm=2]"), XmlElement)
                    tblData1.SetAttribute("rn2", CStr(CLng(cellNode.GetAttribute("c2")) - CLng(cellNode.GetAttribute("c1")) + 1))
                End If
            End If

            ' A simple table has exactly one data row, n=1, whose cells read arrV at each template
            ' cell's own r1 and c1; an existing table reuses its first child as that row.
            If tblType = esStyleSimple Then
                If Not isNewNode And tblData1.ChildNodes.Count > 0 Then
                    'there maybe problems because the empty rows may contain some data
                    rowData = DirectCast(tblData1.FirstChild, XmlElement)
                Else
                    isNewNode = True
                    rowData = rcDoc.CreateElement("r")
                    rowData.SetAttribute("n", CStr(1))
                    tblData1.AppendChild(rowData)
                End If
                For Each cellNode In tblNode.ChildNodes
                    _val = cellNode.GetAttribute("i")
                    J4 = CLng(cellNode.GetAttribute("r1"))
                    J3 = CLng(cellNode.GetAttribute("c1"))
                    bt = CInt(cellNode.GetAttribute("bt"))
                    Dim vTemp1 As String = GetVal(arrV, sheetNo, J4, J3, hasError, errSheetNo, errSpec, needChkDataType, bt)
                    ' A value counts as filled when it is non-blank for non-numeric types, or
                    ' non-blank and not "0" for numeric cells; the same test decides nu and the
                    ' required-cell checks in the other table styles.
                    If (Not bt = esTypeNum) And (Not vTemp1 = "") _
                        Or (bt = esTypeNum) And (Not vTemp1 = "0") And (Not vTemp1 = "") Then
                        isNull = False
                    ElseIf needChkNull And CDbl(cellNode.GetAttribute("nn")) = 1 Then
                        pConR = pConR + "," + J4.ToString + ":" + J3.ToString
                    End If
                    ' A required cell (nn=1) that is not filled adds a * error at its row and
                    ' column, carrying the template cell's pp attribute when present.
                    If needChkNull And CDbl(cellNode.GetAttribute("nn")) = 1 _
                        And Not ((Not bt = esTypeNum And Not vTemp1 = "") _
                        Or (bt = esTypeNum And Not vTemp1 = "0" And Not vTemp1 = "")) Then
                        If Not hasError Then
                            hasError = True
                            errSheetNo = sheetNo
                        End If
                        Dim tempTbl As New Hashtable
                        tempTbl.Add("t", sheetNo)
                        tempTbl.Add("r", J4)
                        tempTbl.Add("c", J3)
                        tempTbl.Add("err", "*")
                        If cellNode.GetAttribute("pp") <> "" Then
                            tempTbl.Add("pp", cellNode.GetAttribute("pp"))
                        End If
                        errSpec.Add(tempTbl)
                    End If
                    ' Existing cells are matched by id. A new one copies i and bt from the
                    ' template and takes s, with -1 mapped to 0.
                    colNode = DirectCast(rowData.SelectSingleNode("f[@i='" + _val + "']"), XmlElement)
                    If colNode Is Nothing Then
                        colNode = rcDoc.CreateElement("f")
                        rowData.AppendChild(colNode)
                        With colNode
                            .SetAttribute("i", cellNode.GetAttribute("i"))
                            .SetAttribute("s", CStr(IIf(CDbl(cellNode.GetAttribute("s")) = -1, 0, cellNode.GetAttribute("s"))))
                            .SetAttribute("bt", CStr(bt))
                        End With
                    End If
                    ' A valid date in a date-type cell is stored only if Util.DateToNum yields a
                    ' number; if it does not, the cell keeps whatever v it had. Any other value,
                    ' including an invalid date, is stored as given.
                    If bt = esTypeDate And IsDate(vTemp1) Then
                        vTemp1 = CStr(Util.DateToNum(vTemp1))
                        If IsNumeric(vTemp1) Then
                            colNode.SetAttribute("v", vTemp1)
                        End If
                    Else
                        colNode.SetAttribute("v", vTemp1)
                    End If
                Next
                ' rn is always 1 for simple tables.
                tblData1.SetAttribute("rn", CStr(1))
                pConR = ""
            ElseIf tblType = esStyleByRow _
                Or tblType = esStyleByCol Then
                ' Row- and column-oriented tables repeat one record per row, or per column, of the
                ' table's range, and J7 is the last offset. For example, r1=5 and r2=7 on a row
                ' table give three records at rows 5, 6 and 7, each reading its cells at the
                ' cell's own c1.
                J6 = CLng(tblNode.GetAttribute("r1"))
                J5 = CLng(tblNode.GetAttribute("c1"))
                J2 = 0
                isNull = True
                If tblType = esStyleByRow Then
                    J7 = CLng(CDbl(tblNode.GetAttribute("r2")) - J6)
                Else
                    J7 = CLng(CDbl(tblNode.GetAttribute("c2")) - J5)
                End If
                For J1 = 0 To J7
                    'Check add new row
                    isNull = True
                    ' J2 counts the rows kept so far and indexes the existing children, so
                    ' existing rows are reused in order and new ones are appended. n is set from
                    ' the record offset J1, not from J2, so numbers can skip when empty new rows
                    ' are dropped.
                    If J2 > tblData1.ChildNodes.Count - 1 Then
                        isNewNode = True
                        rowData = rcDoc.CreateElement("r")
                        tblData1.AppendChild(rowData)
                        rowData.SetAttribute("n", CStr(J1 + 1))
                    Else
                        isNewNode = False
                        rowData = DirectCast(tblData1.ChildNodes(CInt(J2)), XmlElement)
                        rowData.SetAttribute("n", CStr(J1 + 1))
                    End If
                    J2 = J2 + 1
                    If tblType = esStyleByRow Then
                        row = J6 + J1
                    Else
                        col = J5 + J1
                    End If
                    For Each cellNode In tblNode.ChildNodes
                        _val = cellNode.GetAttribute("i")
                        If tblType = esStyleByRow Then
                            col = CLng(cellNode.GetAttribute("c1"))
                        Else
                            row = CLng(cellNode.GetAttribute("r1"))
                        End If
                        bt = CInt(cellNode.GetAttribute("bt"))
                        Dim vTemp1 As String = GetVal(arrV, sheetNo, row, col, hasError, errSheetNo, errSpec, needChkDataType, bt)
                        If (Not bt = esTypeNum) And (Not vTemp1 = "") _
                            Or (bt = esTypeNum) And (Not vTemp1 = "0") And (Not vTemp1 = "") Then
                            isNull = False
                        ElseIf needChkNull And CDbl(cellNode.GetAttribute("nn")) = 1 Then
                            pConR = pConR + "," + row.ToString + ":" + col.ToString + ":" + _val
                        End If
                        ' In a newly created row every cell is created without a lookup.
                        If Not isNewNode Then
                            colNode = DirectCast(rowData.SelectSingleNode("f[@i='" + _val + "']"), XmlElement)
                        End If
                        If colNode Is Nothing Or isNewNode Then
                            colNode = rcDoc.CreateElement("f")
                            rowData.AppendChild(colNode)
                            With colNode
                                .SetAttribute("i", cellNode.GetAttribute("i"))
                                .SetAttribute("s", CStr(IIf(CDbl(cellNode.GetAttribute("s")) = -1, 0, cellNode.GetAttribute("s"))))
                                .SetAttribute("bt", CStr(bt))
                            End With
                        End If
                        If bt = esTypeDate And IsDate(vTemp1) Then
                            vTemp1 = CStr(Util.DateToNum(vTemp1))
                            If IsNumeric(vTemp1) Then
                                colNode.SetAttribute("v", vTemp1)
                            End If
                        Else
                            colNode.SetAttribute("v", vTemp1)
                        End If
                    Next
                    ' nu marks a row with no filled cell.
                    If isNull Then
                        rowData.SetAttribute("nu", CStr(1))
                    Else
                        rowData.SetAttribute("nu", CStr(0))
                    End If
                    ' An empty row that was just created is removed again and its slot reused, so
                    ' with record 0 empty and record 1 filled the table ends with one row whose n
                    ' is 2. Empty rows that already existed are kept, flagged with nu=1.
                    If isNull And isNewNode Then
                        tblData1.RemoveChild(rowData)
                        J2 = J2 - 1
                    End If
                    ' Missing required cells are reported only for rows that hold some data, so a
                    ' wholly empty record raises no error. Each entry has the form row:col:id, and
                    ' the id finds the template cell whose pp is copied into the error.
                    If needChkNull And Not isNull And Not pConR = "" Then
                        If Not hasError Then
                            hasError = True
                            errSheetNo = sheetNo
                        End If
                        pConR = pConR.Substring(1)
                        Dim arrTemp As Object
                        arrTemp = pConR.Split(CType(",", Char))
                        For J3 = 0 To UBound(arrTemp)
                            Dim tempTbl As New Hashtable
                            tempTbl.Add("t", sheetNo)
                            tempTbl.Add("r", Split(CStr(arrTemp(J3)), ":")(0))
                            tempTbl.Add("c", Split(CStr(arrTemp(J3)), ":")(1))
                            tempTbl.Add("err", "*")
                            Dim errCell As XmlElement = DirectCast(tblNode.SelectSingleNode("f[@i='" + Split(CStr(arrTemp(J3)), ":")(2) + "']"), XmlElement)
                            If Not errCell.GetAttribute("pp") = "" Then
                                tempTbl.Add("pp", errCell.GetAttribute("pp"))
                            End If
                            errSpec.Add(tempTbl)
                        Next
                    End If
                    pConR = ""
                Next J1

                ' When no row was kept, the last removed row is attached again as n=1 so the table
                ' still has one row, and rn records 0. Otherwise rn is the number of rows visited;
                ' older children past that position are left in place.
                If J2 = 0 Then
                    rowData.SetAttribute("n", CStr(1))
                    If rowData IsNot Nothing Then
                        tblData1.AppendChild(rowData)
                    End If
                    tblData1.SetAttribute("rn", CStr(0))
                Else
                    tblData1.SetAttribute("rn", CStr(J2))
                End If
            ElseIf tblType = esStyleCross Then
                ' The hm=0 cell gives the grid's origin. The grid has rn1 rows and rn2 columns,
                ' and each grid point becomes one r element numbered 1, 2, 3 and so on, with x and
                ' y holding its sheet row and column; rn1=2 and rn2=3 give six r elements.
                cellNode = DirectCast(tblNode.SelectSingleNode("f[@hm=0]"), XmlElement)
                J3 = CLng(tblData1.GetAttribute("rn1"))
                J4 = CLng(tblData1.GetAttribute("rn2"))

                J6 = CLng(cellNode.GetAttribute("r1"))
                J5 = CLng(cellNode.GetAttribute("c1"))
                J2 = 0
                Dim pConRTemp As Boolean = False
                For J1 = 0 To J3 - 1
                    For J7 = 0 To J4 - 1
                        isNull = True
                        isNull_1 = True
                        If J2 > tblData1.ChildNodes.Count - 1 Then
                            isNewNode = True
                            rowData = rcDoc.CreateElement("r")
                            tblData1.AppendChild(rowData)
                            rowData.SetAttribute("n", CStr(J2 + 1))
                        Else
                            isNewNode = False
                            rowData = DirectCast(tblData1.ChildNodes(CInt(J2)), XmlElement)
                            rowData.SetAttribute("n", CStr(J2 + 1))
                        End If
                        J2 = J2 + 1
                        rowData.SetAttribute("x", CStr(J1 + J6))
                        rowData.SetAttribute("y", CStr(J7 + J5))
                        ' hm=0 cells are read at the grid point, hm=1 cells at the grid row and
                        ' their own c1, and hm=2 cells at their own r1 and the grid column.
                        For Each cellNode In tblNode.ChildNodes
                            _val = cellNode.GetAttribute("i")
                            bt = CInt(cellNode.GetAttribute("bt"))
                            hm = cellNode.GetAttribute("hm")
                            If hm = CStr(0) Then
                                row = J6 + J1
                                col = J5 + J7
                            ElseIf hm = CStr(1) Then
                                row = J6 + J1
                                col = CLng(cellNode.GetAttribute("c1"))
                            ElseIf hm = CStr(2) Then
                                row = CLng(cellNode.GetAttribute("r1"))
                                col = J5 + J7
                            End If
                            Dim vTemp1 As String = GetVal(arrV, sheetNo, row, col, hasError, errSheetNo, errSpec, needChkDataType, bt)
                            ' isNull looks only at hm=0 cells and decides whether required errors
                            ' count; isNull_1 looks at every cell and sets nu.
                            If ((Not bt = esTypeNum) And (Not vTemp1 = "") Or (bt = esTypeNum) And (Not vTemp1 = "0") And (Not vTemp1 = "")) _
                                And CDbl(cellNode.GetAttribute("hm")) = 0 Then
                                isNull = False
                            End If
                            If (Not bt = esTypeNum) And (Not vTemp1 = "") Or ((bt = esTypeNum) And (Not vTemp1 = "0") And (Not vTemp1 = "")) Then
                                isNull_1 = False
                            ElseIf needChkNull And CDbl(cellNode.GetAttribute("nn")) = 1 Then
                                cellPos = row.ToString + ":" + col.ToString + ":" + _val
                                ' Header cells are read again at every grid point, so a position
                                ' already recorded in pConRAll is not added twice.
                                If ("," + pConRAll + ",").IndexOf("," + cellPos + ",") < 0 Then
                                    pConR = pConR + "," + cellPos
                                End If
                                If CDbl(cellNode.GetAttribute("hm")) = 0 Then
                                    pConRTemp = True
                                End If
                            End If
                            If Not isNewNode Then
                                colNode = DirectCast(rowData.SelectSingleNode("f[@i='" + _val + "']"), XmlElement)
                            End If
                            If (isNewNode) Or (colNode Is Nothing) Then
                                colNode = rcDoc.CreateElement("f")
                                rowData.AppendChild(colNode)
                                With colNode
                                    .SetAttribute("i", cellNode.GetAttribute("i"))
                                    .SetAttribute("s", CStr(IIf(CDbl(cellNode.GetAttribute("s")) = -1, 0, cellNode.GetAttribute("s"))))
                                    .SetAttribute("bt", CStr(bt))
                                End With
                            End If
                            If bt = esTypeDate And IsDate(vTemp1) Then
                                vTemp1 = CStr(Util.DateToNum(vTemp1))
                                If IsNumeric(vTemp1) Then
                                    colNode.SetAttribute("v", vTemp1)
                                End If
                            Else
                                colNode.SetAttribute("v", vTemp1)
                            End If
                        Next
                        If isNull_1 Then
                            rowData.SetAttribute("nu", CStr(1))
                        Else
                            rowData.SetAttribute("nu", CStr(0))
                        End If
                        ' Missing required cells from this grid point are kept when its hm=0 data
                        ' is filled, or when a required hm=0 cell has been found empty in this
                        ' table.
                        If needChkNull And (Not isNull Or pConRTemp) _
                            And Not pConR = "" Then
                            pConRAll = pConRAll + pConR
                        End If
                        pConR = ""
                    Next J7
                Next J1
                ' All positions collected for the table are turned into * errors at once, each
                ' with the template cell's pp when present.
                If Not pConRAll = "" Then
                    If Not hasError Then
                        hasError = True
                        errSheetNo = sheetNo
                    End If
                    pConRAll = pConRAll.Substring(1)
                    Dim arrTemp As Object
                    arrTemp = pConRAll.Split(CType(",", Char))
                    For J3 = 0 To UBound(arrTemp)
                        Dim tempTbl As New Hashtable
                        tempTbl.Add("t", sheetNo)
                        tempTbl.Add("r", Split(CStr(arrTemp(J3)), ":")(0))
                        tempTbl.Add("c", Split(CStr(arrTemp(J3)), ":")(1))
                        tempTbl.Add("err", "*")
                        Dim errCell As XmlElement = DirectCast(tblNode.SelectSingleNode("f[@i='" + Split(CStr(arrTemp(J3)), ":")(2) + "']"), XmlElement)
                        If Not errCell.GetAttribute("pp") = "" Then
                            tempTbl.Add("pp", errCell.GetAttribute("pp"))
                        End If
                        errSpec.Add(tempTbl)
                    Next
                    pConRAll = ""
                End If
                ' Cross tables never drop rows, so rn ends as rn1 times rn2.
                tblData1.SetAttribute("rn", CStr(J2))
            End If
        Next tblNode
        Return True
    End Function


#Region " Retrieves the specified cell value from the data array "
    ''' <summary>
    ''' Reads arrV(sheetNo)(r)(c) through late binding and returns it as text. With needChkDataType
    ''' on, it also records a # error for a non-numeric value in a numeric cell, or a d error for a
    ''' non-date value in a date cell. Blank values are never checked, and the value is returned
    ''' whether or not it passes.
    ''' </summary>
    Private Function GetVal(ByVal arrV As ArrayList, ByVal sheetNo As Integer, ByVal r As Long, ByVal c As Long, _
    ByRef hasError As Boolean, ByRef errSheetno As Integer, ByRef errSpec As ArrayList, Optional ByVal needChkDataType As Boolean = False, Optional ByVal bt As Integer = 0) As String
        Dim val As String = CType(CType(arrV(sheetNo), Object)(r)(c), String)

        ' Numeric text strictly between 0 and 1 is rewritten through Format with an empty style;
        ' other numbers and all non-numeric text pass through unchanged.
        If bt = esTypeNum AndAlso IsNumeric(val) Then
            If CDbl(val) > 0 And CDbl(val) < 1 Then
                val = Format(CDbl(val), "")
            End If
        End If

        If needChkDataType Then
            Dim err As String = ""
            If Not val.Trim = "" Then
                Select Case bt
                    Case esTypeNum
                        If Not IsNumeric(val) Then
                            err = "#"
                        End If
                    Case esTypeDate
                        If Not IsDate(val) Then
                            err = "d"
                        End If
                End Select
                If Not err = "" Then
                    If Not hasError Then
                        hasError = True
                        errSheetno = sheetNo
                    End If
                    Dim tempTbl As New Hashtable
                    tempTbl.Add("t", sheetNo)
                    tempTbl.Add("r", r)
                    tempTbl.Add("c", c)
                    tempTbl.Add("err", err)
                    errSpec.Add(tempTbl)
                End If
            End If
        End If

        Return val
    End Function
#End Region

    ''' <summary>
    ''' Must run after moTpRoot is set, and again after any reload of the template, since the cached
    ''' elements belong to the loaded tree. The template root must have a WebContent child; a
    ''' missing fs or sts leaves that field Nothing.
    ''' </summary>
    Private Sub SplitXMLRoots()
        'Splits the template xml object into a few new xml dom objects
        '1.contains template xml document, template root.
        '2.contains rules
        '3.contains web content folder job bag toolbars

        Dim tempeNode As XmlNode
        moTsNode = DirectCast(moTpRoot.SelectSingleNode("ts"), XmlElement)

        tempeNode = moTpRoot.SelectSingleNode("WebContent")
        moFsRoot = DirectCast(tempeNode.SelectSingleNode("fs"), XmlElement)
        moStsRoot = DirectCast(tempeNode.SelectSingleNode("sts"), XmlElement)
        moBkRoot = DirectCast(tempeNode.SelectSingleNode("bk"), XmlElement)
        ' bk is taken from WebContent when present, else from the template root.
        If moBkRoot Is Nothing Then
            moBkRoot = DirectCast(moTpRoot.SelectSingleNode("bk"), XmlElement)
        End If
        tempeNode = Nothing
    End Sub

    ''' <summary>
    ''' Loads the template record on first use and caches it in moTmp, so later calls return the
    ''' same object; a failed load throws with the Template error number and description.
    ''' </summary>
    Private Function GetOne() As Template
        If moTmp Is Nothing Then
            moTmp = New Template
            moTmp.connect(moConn.Server, moConn.DBName)

            If Not moTmp.GetOne(1, msRtId) Then
                Throw New AutoFillingException(moTmp.errNumber.ToString + moTmp.ErrDescription)
            End If
        End If
        Return moTmp
    End Function

    ''' <summary>
    ''' Loads the ids of this template's rules for the work item, filtered by esWhenNew, and caches
    ''' them in msRules so later calls reuse the list. Rule items are numbered from 1.
    ''' </summary>
    Private Function GetRules() As String
        If msRules Is Nothing Then
            Dim i As Integer
            Dim oTmp As ESCompiler.Rules
            oTmp = New ESCompiler.Rules
            If Not oTmp.Connect(moConn.Server, moConn.DBName) Then
                Throw New AutoFillingException(oTmp.errNumber.ToString + oTmp.errDescription)
            End If

            If Not oTmp.GetAll(msRtId, CStr(esWhenNew), msWiId) Then
                Throw New AutoFillingException(oTmp.errNumber.ToString + oTmp.errDescription)
            End If

            For i = 1 To oTmp.Count
                Util.AppendItemToList(CStr(CType(oTmp.Item(i), Rule).Id), msRules, ",")
            Next
        End If
        Return msRules
    End Function

    ''' <summary>
    ''' Carries connection and case details into Calculate, which copies ServerName, DBName, RcId
    ''' and SessionId onto the Calculator; CalculateFormulas fills ServerName, DBName and RcId.
    ''' </summary>
    Public Structure OP
        'Operational Factors for Calculate
        Public ServerName As String
        Public DBName As String
        Public RcId As String
        Public SessionId As String
        Public UserId As Integer
    End Structure

    'Calculates the formula that covers the specified cell, assigns this value to the data array.
    '(c,r) represents the column and row index of the Data to which the formula is applied
    Private Function Calculate(ByVal thisOp As OP, ByVal Sheet As String, _
    ByVal r As Long, ByVal c As Long, ByVal tpRoot As XmlElement, ByVal fsRoot As XmlElement, _
    ByRef arrV As ArrayList, ByRef v As String, ByRef txt As String) As String

        'values returned by the function
        Dim sId As Integer

        ' bt, the type of the template cell covering (r,c), is handed to the Calculator as the
        ' result type and stays esTypeNone when no template cell covers the position. Sheet is a
        ' one-based sheet number as text.
        Dim cellBt As Integer = esTypeNone
        Dim bt As Integer = esTypeNone

        Dim i As Long, j As Long
        Dim value As String
        Dim cReplaced, sFomula As String
        Dim dblV As Double
        Dim Temp As Object

        Dim c2 As Long, r2 As Long, c1 As Long, r1 As Long

        Dim oCal As Calculator
        Dim queryCTpCell As String
        Dim paTypeNode As XmlElement, pTypeNode As XmlElement
        Dim tpField As XmlElement, formulaDef As XmlElement, formulaNode As XmlElement

        'get cell type
        queryCTpCell = "ts/t/f[@sh='" & Sheet & "' and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]"
        ' The numeric XPath comparisons pick the first template cell on that sheet whose r1..r2
        ' and c1..c2 ranges contain the target cell.
        tpField = DirectCast(tpRoot.SelectSingleNode(queryCTpCell), XmlElement)

        If Not tpField Is Nothing Then
            bt = CInt(tpField.GetAttribute("bt"))
        End If

        'get formula and parameters
        formulaDef = DirectCast(fsRoot.SelectSingleNode("fm/rcs/rc[@sh='" & Sheet.ToString & "' and @r1<=" & r.ToString & " and @r2>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & "]"), XmlElement)
        ' The target cell must be covered by an rc range under fm/rcs; that rc's grandparent is
        ' the formula holding the text txt1 and the parameter list pas.
        formulaNode = CType(formulaDef.ParentNode.ParentNode, XmlElement)
        sFomula = formulaNode.SelectSingleNode("txt1").InnerText
        paTypeNode = DirectCast(formulaNode.SelectSingleNode("pas"), XmlElement)

        'resolve parameters in order
        For Each pTypeNode In paTypeNode.ChildNodes
            Dim param As XmlElement
            ' Each pas child gives, as inner text, the placeholder to replace, in sh the one-based
            ' sheet of its source cells, and in i the id of the pc element under rc that holds its
            ' range.
            value = pTypeNode.InnerText
            sId = CInt(pTypeNode.GetAttribute("sh"))
            param = DirectCast(formulaDef.SelectSingleNode("pc[@i=" & pTypeNode.GetAttribute("i") & "]"), XmlElement)

            ' GetParamsRng returns the source range, shifted to the target row or column when the
            ' formula spans several cells.
            GetParamsRng(formulaDef, param, pTypeNode, r, c, r1, c1, r2, c2)
            'what if param is not a ConstValue????
            If sId = 0 Then
            Else
                ' A parameter with sh=0 leaves its placeholder in the formula unchanged. Otherwise
                ' every cell of the range, rows outer and columns inner, is formatted by its own
                ' type and joined with commas.
                Dim temp1 As String
                cReplaced = ""
                For j = r1 To r2
                    For i = c1 To c2
                        temp1 = CType(CType(arrV(sId - 1), Object)(j)(i), String)
                        cellBt = GetCellBt(sId, j, i, tpRoot)
                        ' For numeric cells, numbers are normalised through Double.ToString and
                        ' negatives are wrapped in parentheses, so -3 becomes (-3); non-numeric
                        ' text becomes 0 and blanks stay blank.
                        If cellBt = esTypeNum Then
                            If IsNumeric(temp1) Then
                                dblV = CDbl(temp1)
                                temp1 = dblV.ToString
                                If CDbl(temp1) < 0 Then
                                    temp1 = "(" + temp1 + ")"
                                End If
                            Else
                                If temp1 <> "" Then
                                    temp1 = CStr(0)
                                End If
                            End If
                            '处理If中的=...=
                            If InStr(sFomula, value + "=0") > 0 Then
                                If temp1 = "" Then
                                    temp1 = CType(0, String)
                                End If
                            End If
                            If InStr(sFomula, value + "=""""") > 0 Then
                                If temp1 = "0" Then
                                    temp1 = """"""
                                End If
                            End If
                        Else
                            ' cellBt 0 means no template cell covers the position: numbers are
                            ' handled as for numeric cells, and other text is quoted.
                            If cellBt = esTypeNone Then
                                If IsNumeric(temp1) Then
                                    dblV = CDbl(temp1)
                                    temp1 = dblV.ToString
                                    If CDbl(temp1) < 0 Then
                                        temp1 = "(" + temp1 + ")"
                                    Else
                                    End If
                                Else
                                    If temp1 <> "" Then
                                        ' Embedded quotes are doubled, so ab"c becomes "ab""c".
                                        temp1 = """" + temp1.Replace("""", """""") + """"
                                    End If
                                End If
                            Else
                                ' For other typed cells, dates are wrapped in # marks, and other
                                ' non-blank text is quoted after passing through Util.Instead.
                                If IsDate(temp1) Then
                                    temp1 = "#" + temp1 + "#"
                                Else
                                    If temp1 <> "" Then
                                        temp1 = """" + Util.Instead(temp1, 2) + """"
                                    End If
                                End If
                            End If
                        End If

                        ' Blank cells still add an entry, so values 4, blank and -1 in a numeric
                        ' range produce 4,,(-1).
                        cReplaced = cReplaced + "," + temp1

                    Next
                Next
                If Not cReplaced = "" Then
                    cReplaced = cReplaced.Substring(1)
                End If
                ' Every occurrence of the placeholder text in the formula is replaced by the
                ' joined list.
                sFomula = Replace(sFomula, value, cReplaced)
            End If
        Next

        oCal = New Calculator
        oCal.ServerName = thisOp.ServerName
        oCal.DBName = thisOp.DBName
        oCal.RcId = thisOp.RcId
        oCal.SessionId = thisOp.SessionId

        ' ROW() and COLUMN(), in all-upper or all-lower case only, become the target's row and
        ' column as quoted text, so row 12 gives "12".
        sFomula = Replace(sFomula, "ROW()", ChrW(34) & CType(r, String) & ChrW(34))
        sFomula = Replace(sFomula, "COLUMN()", ChrW(34) & CType(c, String) & ChrW(34))
        sFomula = Replace(sFomula, "row()", ChrW(34) & CType(r, String) & ChrW(34))
        sFomula = Replace(sFomula, "column()", ChrW(34) & CType(c, String) & ChrW(34))

        ' The Calculator evaluates the substituted formula with the target cell's type.
        Temp = oCal.Calculate(sFomula, CType(bt, Short), False)
        oCal = Nothing

        ' txt returns the formula as sent to the Calculator, and v returns the result after
        ' Util.ClearDblMarks.
        txt = sFomula
        v = Util.ClearDblMarks(CStr(Temp), "cal")
        Calculate = v

        ' The result is written back into arrV at the zero-based sheet, so formulas computed later
        ' in CalculateFormulas read it.
        Sheet = CType(CDbl(Sheet) - 1, String)
        arrV(CInt(Sheet))(r)(c) = v

    End Function

    'Returns the data type (bt) of the template cell at the specified position, or 0 if there is none
    Private Function GetCellBt(ByVal index As Integer, ByVal r As Long, ByVal c As Long, ByVal tpRoot As XmlElement) As Integer
        If tpRoot Is Nothing Then
            Return 0
        End If
        Dim oNode As XmlElement
        ' index is the one-based sheet number and is compared unquoted with sh; the first covering
        ' template cell decides the type.
        oNode = DirectCast(tpRoot.SelectSingleNode("ts/t/f[@sh=" & index & " and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]"), XmlElement)
        If oNode Is Nothing Then
            Return 0
        Else
            Return CInt(oNode.GetAttribute("bt"))
        End If
    End Function

    ''' <summary>
    ''' Starts from pc's own r1, c1, r2 and c2. When rc covers more than one row, a pc row bound
    ''' smaller than its matching _n attribute moves with the target row: r1 by r minus rc's r1, and
    ''' r2 by r minus rc's r2. Columns follow the same rule when rc covers more than one column. For
    ''' rc rows 5 to 9, pc rows 5 to 9 (both below their _n values) and target row 7, the range
    ''' becomes rows 7 to 7. Finally r2 is kept from falling below r1, and c2 from falling below c1.
    ''' </summary>
    Private Sub GetParamsRng(ByVal rcNode As XmlElement, ByVal pcNode As XmlElement, ByVal paNode As XmlElement, ByVal r As Long, ByVal c As Long, ByRef r1 As Long, ByRef c1 As Long, ByRef r2 As Long, ByRef c2 As Long)
        Dim switch As Boolean = False
        Dim temp1, temp0, temp3, temp2 As String
        temp0 = paNode.GetAttribute("r1")
        temp1 = paNode.GetAttribute("c1")
        temp2 = paNode.GetAttribute("r2")
        temp3 = paNode.GetAttribute("c2")

        r1 = CLng(pcNode.GetAttribute("r1"))
        c1 = CLng(pcNode.GetAttribute("c1"))
        r2 = CLng(pcNode.GetAttribute("r2"))
        c2 = CLng(pcNode.GetAttribute("c2"))
        'Here, r2 should >=r1
        If CLng(rcNode.GetAttribute("r2")) > CLng(rcNode.GetAttribute("r1")) Then
            If CLng(pcNode.GetAttribute("r1")) < CLng(pcNode.GetAttribute("r1_n")) Then
                r1 = CLng(CDbl(pcNode.GetAttribute("r1")) + r - CDbl(rcNode.GetAttribute("r1")))
            End If
            If CLng(pcNode.GetAttribute("r2")) < CLng(pcNode.GetAttribute("r2_n")) Then
                r2 = CLng(CDbl(pcNode.GetAttribute("r2")) + r - CDbl(rcNode.GetAttribute("r2")))
            End If
        End If
        'Here, c2 should >=c1
        If CLng(rcNode.GetAttribute("c2")) > CLng(rcNode.GetAttribute("c1")) Then
            If CLng(pcNode.GetAttribute("c1")) < CLng(pcNode.GetAttribute("c1_n")) Then
                c1 = CLng(CDbl(pcNode.GetAttribute("c1")) + c - CDbl(rcNode.GetAttribute("c1")))
            End If
            If CLng(pcNode.GetAttribute("c2")) < CLng(pcNode.GetAttribute("c2_n")) Then
                c2 = CLng(CDbl(pcNode.GetAttribute("c2")) + c - CDbl(rcNode.GetAttribute("c2")))
            End If
        End If
        'just protect
        If r2 < r1 Then r2 = r1
        If c2 < c1 Then c2 = c1
    End Sub

    ''' <summary>
    ''' Returns the index text for the i element and sets IndexFlag from the template. Flags 0 and
    ''' 1, and flag 2 when the template has no tables, give the template name, today's date,
    ''' oUser.orgName and oUser.Name joined by commas. Otherwise flag 2 gives the comma-joined fldId
    ''' of every index field in simple-style tables, for example 11,12, which SetRcSpec later
    ''' replaces with those fields' values. Any other flag gives an empty string.
    ''' </summary>
    Private Function GetTmpIndex(ByRef oUser As User, ByRef IndexFlag As Short) As String
        Dim retstr As String
        Dim userDept As String = oUser.orgName
        Dim userName As String = oUser.Name

        If Not Me.GetOne.GetIndexFlag(IndexFlag) Then
            Throw New AutoFillingException(Me.GetOne.errNumber.ToString + Me.GetOne.ErrDescription)
        End If

        If IndexFlag = 0 Or IndexFlag = 1 Then
            retstr = Me.GetOne.Name + "," + Now.ToShortDateString + "," + userDept + "," + userName
            Return retstr

        ElseIf IndexFlag = 2 Then
            Dim tables As Integer
            Dim es As ESTables
            Dim et As ESTable
            Dim ef As ESField
            Dim i As Integer
            Dim j As Integer
            Dim flds As Integer

            ' moTmp is read directly here; it is set because GetOne was called above. Tables and
            ' fields are numbered from 1.
            es = moTmp.GetTables("", 1)
            If es Is Nothing Then
                Throw New AutoFillingException(Me.GetOne.errNumber.ToString + Me.GetOne.ErrDescription)
            End If

            tables = es.Count
            If tables = 0 Then
                retstr = Me.GetOne.Name + "," + Now.ToShortDateString + "," + userDept + "," + userName
                Return retstr
            End If
            For i = 1 To tables
                et = es.Item(i)

                If et.style = esStyleSimple Then

                    flds = et.Fields.Count
                    For j = 1 To flds
                        ef = et.Fields.Item(j)
                        If ef.isIndex Then
                            retstr = retstr & IIf(retstr = "", "", ",") & ef.fldId
                        End If
                        ef = Nothing
                    Next
                End If
            Next
            Return retstr
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Asks ESBook for the next case of the work item, passing the template and content XML; a
    ''' blank or whitespace-only answer is returned as an empty string, and a failed call throws.
    ''' </summary>
    Private Function GetNextTask() As String
        '从数据库中获取下一个要填报的报表实例

        Dim tried As Integer
        Dim oTmp As New Book.ESBook
        oTmp.init(CType(moConn.UserId, Integer), , moConn.Server, moConn.DBName)
        Dim NextCase As String = ""
        tried = -1

        If Not oTmp.getNextTask(NextCase, msWiId, moTpXml.OuterXml, moRcRoot.OuterXml, tried) Then
            Throw New AutoFillingException(oTmp.ErrNumber.ToString + oTmp.ErrDescription)
        End If
        If NextCase.Trim = "" Then
            GetNextTask = ""
        Else
            GetNextTask = NextCase
        End If
    End Function

    ''' <summary>
    ''' Writes ArrV into the content XML first, so the rules server receives current values, then
    ''' runs every loaded rule with an empty allInputVars element. The root arguments are passed
    ''' ByRef as the fields themselves, so AppRules replaces moTpRoot and moRcRoot.
    ''' </summary>
    Private Function ApplyRules()
        Dim hasOps As Boolean
        Dim arrResult As New ArrayList
        Dim InputRoot As XmlElement = moRcXml.CreateElement("allInputVars")
        Dim expanded As Boolean, fldLst As String = ""
        hasOps = False

        MakeRcXml(moReportDataArray.ArrV, moRcRoot, moTpRoot)

        Call AppRules(msRules, InputRoot, moTpRoot, moRcRoot, moReportDataArray.ArrV, arrResult, hasOps, expanded, fldLst)
    End Function

    'if expandThenReturn=true then need expand and return
    'if errNum<>0 then /*error でExpandする必要はない。ExpandだけしてReturn
    '/***expand case:
    '/***	check variable
    '/*    modify expandThenReturn by the reult of check variable
    '/***	expand files and fields vars
    '/*    if it needs Expand input var then return
    '/***	prepare files and fields vars
    '/***	Calculate formulas
    Private Function AppRules(ByVal rules As String, ByVal inputRoot As XmlElement, ByRef tpRoot As XmlElement, _
    ByRef rcRoot As XmlElement, ByRef arrV As ArrayList, ByRef arrResult As ArrayList, ByRef hasOps As Boolean, _
    ByRef expanded As Boolean, ByRef fldLst As String, Optional ByVal expandThenReturn As Boolean = False, _
    Optional ByRef errNum As Long = 0, Optional ByRef errDesc As String = "") As Boolean
        ' Sends the template and content XML to the ESMgr rules server, reloads both documents
        ' from the returned buffers, refreshes the data array, and recalculates the formulas that
        ' depend on the fields the rules changed. Because tpRoot and rcRoot are ByRef, the
        ' reloaded roots reach the caller's variables.
        Dim hCells As Hashtable
        'Application Server Manager
        Dim oMgr As ESSvr.ESMgr
        Dim doc As XmlDocument
        Dim strFBuf As String
        Dim strRBuf As String
        Dim strErrBuf As String
        Dim strVarBuf As String
        Dim errOption As String = ""
        Dim inVarsStyle As Integer, outVarsStyle As Integer

        Dim thisOp As OP
        thisOp.ServerName = moConn.Server
        thisOp.DBName = moConn.DBName
        ' RcId is the content root's i attribute.
        thisOp.RcId = rcRoot.GetAttribute("i")
        thisOp.UserId = CType(moConn.UserId, Integer)

        oMgr = New ESMgr
        If Not oMgr.connect(thisOp.ServerName, thisOp.DBName, "") Then
            Throw New AutoFillingException(oMgr.errNumber.ToString + oMgr.ErrDescription)
        End If
        strFBuf = tpRoot.OuterXml
        strRBuf = rcRoot.OuterXml

        strVarBuf = ""
        strErrBuf = ""
        inVarsStyle = 1
        outVarsStyle = 1
        ' A False result throws only when ESMgr reports a nonzero error number; with errNumber 0
        ' the buffers are used as they are.
        If Not oMgr.AppRules1(thisOp.UserId, rules, strFBuf, strRBuf, strErrBuf, _
        errOption, inputRoot.OuterXml, inVarsStyle, outVarsStyle, _
        expanded, fldLst, ".", strVarBuf, expandThenReturn, 0, 0, 0) Then
            If oMgr.errNumber <> 0 Then
                Throw New AutoFillingException(oMgr.errNumber.ToString + oMgr.ErrDescription)
            End If
        End If
        oMgr = Nothing

        ' hasOps is True when the server returned any variable data in strVarBuf.
        hasOps = Len(strVarBuf) > 0
        doc = tpRoot.OwnerDocument()
        ' Both documents are reloaded in place, which detaches the old roots, so each root is
        ' reassigned from the reloaded document.
        doc.LoadXml(strFBuf)
        tpRoot = doc.DocumentElement

        doc = rcRoot.OwnerDocument()
        doc.LoadXml(strRBuf)
        rcRoot = doc.DocumentElement

        ' Runs after the ByRef assignment has updated moTpRoot, which it reads, so moFsRoot and
        ' the other cached elements point into the new tree.
        Call SplitXMLRoots()

        'if not expanded then modify data array, otherwise, clear it
        If Not expanded Then
            ' Unless the server expanded the report, only the fields in fldLst are refreshed from
            ' strVarBuf; an expanded report is rebuilt from scratch.
            moReportDataArray.UpdateByFieldList(fldLst, strVarBuf)
        Else
            moReportDataArray.Clear()
            moReportDataArray.Update()
        End If

        'calculate formulas for affected cells
        hCells = moReportFormula.FormulasAfterAppRules(fldLst)
        ' Formulas that depend on the changed fields are recalculated only when there are any, and
        ' their results are then written into the content XML again.
        If hCells.Count > 0 Then
            Call CalculateFormulas(hCells, tpRoot, rcRoot.GetAttribute("i"), moFsRoot, arrV, arrResult)
            MakeRcXml(moReportDataArray.ArrV, moRcRoot, moTpRoot)
        End If

        Return True
    End Function

    'This function calculates formulas for cells in hCells and returns all formula entities to arrResult
    'arrResult entities are Hashtable that contains r,c,v,txt, t (sheet index starting from 0)
    Private Sub CalculateFormulas(ByVal hCells As Hashtable, ByVal tpRoot As XmlElement, ByVal rcId As String, _
    ByVal fsRoot As XmlElement, ByRef arrV As ArrayList, ByRef arrResult As ArrayList)

        '--------------------------------------------------------------------------------------
        'Following codes take the responsibility to sort formulas by cell indexes

        Dim sheet, r, c As Integer
        ' Runs the formulas of hCells in ascending order of their Hashtable values; the keys are
        ' cell ids that Util.ParseId splits into sheet, row and column. Order matters because
        ' Calculate writes each result into arrV, where later formulas read it.
        Dim keyList() As String
        Dim tagList() As Integer
        Dim item As Object
        Dim k, v As String

        Dim op As New ReportToFill.OP
        op.ServerName = Me.moConn.Server
        op.DBName = Me.moConn.DBName
        op.RcId = rcId

        '1. Build a list of cell indexes
        '2. Build a list of cells
        ReDim tagList(hCells.Count - 1)
        ' The arrays are sized to hCells, so an empty hCells gives empty arrays and nothing is
        ' calculated.
        ReDim keyList(hCells.Count - 1)
        Dim ienum As IEnumerator
        ienum = hCells.GetEnumerator

        Dim i As Integer
        i = 0
        While ienum.MoveNext
            item = ienum.Current
            ' Values must convert to Integer, since they are the sort tags.
            tagList(i) = CType(item.value, Integer)
            keyList(i) = CType(item.key, String)
            i = i + 1
        End While

        '3. Sort cell indexes
        '4. Use sorted cell indexes to re-arrange the cell list
        Array.Sort(tagList, keyList)

        ' Array.Sort(tagList, keyList) sorted the tags and moved each key with its tag, so keys
        ' tagged 3 and 1 run in the order 1, 3. Array.Sort is not stable, so keys with equal tags
        ' run in no fixed order.
        ienum = keyList.GetEnumerator
        While ienum.MoveNext
            item = ienum.Current
            Util.ParseId(CStr(item), sheet, r, c)

            ' Calculate takes the one-based sheet parsed from the id and fills v and k; k becomes
            ' the entry's txt.
            Calculate(op, CStr(sheet), r, c, tpRoot, fsRoot, arrV, v, k)
            Dim formulaItem As New Hashtable
            With formulaItem
                .Add("t", sheet - 1)
                .Add("r", r)
                .Add("c", c)
                .Add("v", v)
                .Add("txt", k)
            End With
            arrResult.Add(formulaItem)
        End While

    End Sub

End Class
