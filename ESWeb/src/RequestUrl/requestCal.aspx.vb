Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports ESWeb.inc

Namespace RequestUrl
    Public Class requestCal
        Inherits System.Web.UI.Page
        Dim msT As String
        ''' <summary>
        ''' Sheet, row and column of the cell that sent the request; the sheet index is one more
        ''' than the client's t value because the book has an extra summary first sheet.
        ''' </summary>
        Dim miSh, miR, miC As Integer     '发出指令 的单元格位置
        ''' <summary>
        ''' Cell values rebuilt from the posted data; calculation and rules work on this list, and
        ''' after a full calculation it is saved back into the book entry.
        ''' </summary>
        Dim mArrV As ArrayList
        Dim moTpXml As New XmlDocument
        Dim moTpRoot As XmlElement
        Dim moTsNode As XmlElement
        Dim moFsRoot As XmlElement
        Dim moRcRoot As XmlElement
        Dim msPrintProp As String
        ''' <summary>
        ''' Cells to recalculate, filled by getNeedCalCellsByParam and then handed to doCalculate.
        ''' </summary>
        Dim mhFormulaCells As New Hashtable
        ''' <summary>
        ''' Changed cells gathered by calculation, rules and format conditions; each entry is read
        ''' through the keys t, r and c and is returned to the client as res.
        ''' </summary>
        Dim mArrResult As New ArrayList
        ''' <summary>
        ''' Error state set by any failing step and copied into errNum and errMsg of the final JSON
        ''' reply.
        ''' </summary>
        Dim mbHasError As Boolean = False
        Dim miErrNum As Integer = -1
        Dim msErrMsg As String = "error"
        ''' <summary>
        ''' Set to False for a second pass (useBy = second) and handed to the rule engine.
        ''' </summary>
        Dim mbFirst As Boolean = True

        Public mRm As System.Resources.ResourceManager
        Private thisBookData As ESWeb.inc.bookData
        Private thisBookKey As String
        Private mhBookDatas As Hashtable
        Private thisConn As ESWeb.inc.connInfo
#Region " Web 窗体设计器生成的代码 "

        '该调用是 Web 窗体设计器所必需的。
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub
        Private designerPlaceholderDeclaration As System.Object

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            '如果设计器需要，则将以下行之前的代码放入对 InitializeComponent 的修改
            '中。不要使用代码编辑器修改它。
            InitializeComponent()
            mRm = CType(Application("RM"), System.Resources.ResourceManager)
            If mRm Is Nothing Then
                errWindow.errDebug(Me, -32, "Localized resources were not available.<p>Please contact the administrator.")
            Else
                If Session("bookDatas") IsNot Nothing Then
                    mhBookDatas = Session("bookDatas")
                Else
                    mhBookDatas = New Hashtable
                End If
                thisConn = Session("conn")
            End If

        End Sub

#End Region
        ''' <summary>
        ''' Handles a request sent by one cell. It loads the book's template and record XML from the
        ''' session and, depending on the flags, recalculates formulas, runs the cell's rules,
        ''' redraws the charts that cover changed cells and evaluates conditional formats. It always
        ''' ends by writing one JSON reply.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim hasOps As Boolean, expanded As Boolean
            Dim mArrChartImg As ArrayList
            Dim mhOps As Hashtable
            Dim mSReponseContent As String
            Dim useBy As String
            ' A missing session connection or book key, like an unknown key below, gives errNum
            ' 64; Exit Try then jumps straight to the reply.
            If Session("conn") Is Nothing OrElse Request.QueryString("k") Is Nothing OrElse Request.QueryString("k") = "" Then
                mbHasError = True
                miErrNum = 64
                msErrMsg = mRm.GetString("00272")
            Else
                hasOps = False
                expanded = False

                mArrChartImg = New ArrayList
                useBy = ""
                Try
                    thisBookKey = Request.QueryString("k")
                    If mhBookDatas.ContainsKey(thisBookKey) = False Then
                        mbHasError = True
                        miErrNum = 64
                        msErrMsg = mRm.GetString("00272")
                        Exit Try
                    Else
                        thisBookData = mhBookDatas.Item(thisBookKey)
                    End If

                    useBy = Request.Form("useBy")
                    Dim bCalAll As Boolean = False
                    Dim bCalThis As Boolean = False
                    Dim bPrtAll As Boolean = False
                    Dim bPrtThis As Boolean = False

                    '取参数(文本化后的mArrV)
                    mArrV = mainfunc.joinParamsToArrV(Request.Form("data"), Me.Page, thisBookKey)
                    ' A second pass only runs the cell's rules. Otherwise auto is a bit mask: 1
                    ' full calculation, 2 the cell's rules, 4 charts over the sending cell, 8
                    ' format conditions of the sending cell. For example, auto = 5 recalculates
                    ' and redraws charts without running rules.
                    If useBy = "second" Then
                        mbFirst = False
                        bCalAll = False
                        bCalThis = True
                    Else
                        Dim iAuto As Integer = CInt(Request.Form("auto"))
                        bCalAll = ((iAuto And 1) = 1)
                        bCalThis = ((iAuto And 2) = 2)
                        bPrtAll = ((iAuto And 4) = 4)
                        bPrtThis = ((iAuto And 8) = 8)
                    End If

                    ' For example, t = 0 from the client becomes sheet 1 here.
                    miSh = CDbl(Request.Form("t")) + 1      '指令发出的位置(多一个总表首页)
                    miR = CInt(Request.Form("r"))
                    miC = CInt(Request.Form("c"))

                    moTpXml.LoadXml(publicCls.Decrypt(thisBookData.TpXml, publicCls.esSec_op.Tpxml)) '取模板xml
                    moTpRoot = moTpXml.DocumentElement
                    ' The ts node holds cell definitions that the rule lookup and the
                    ' format-condition step read.
                    moTsNode = moTpRoot.SelectSingleNode("ts")         '某些取值 需要
                    '取报表xml
                    Dim oTp As New XmlDocument
                    oTp.LoadXml(publicCls.Decrypt(thisBookData.RcXml, publicCls.esSec_op.RcXml))
                    moRcRoot = oTp.DocumentElement

                    msPrintProp = publicCls.Decrypt(thisBookData.printProp, publicCls.esSec_op.printXml)

                    ' mArrV is passed into doCalculate and then stored in the book entry, so later
                    ' requests for this key start from the recalculated values.
                    If bCalAll Then
                        moFsRoot = moTpRoot.SelectSingleNode("WebContent/fs")

                        calculator.calculator.getNeedCalCellsByParam(miSh, miR, miC, moFsRoot, mhFormulaCells)
                        calculator.calculator.doCalculate(mhFormulaCells, Me, moTpRoot, moRcRoot.GetAttribute("i"), moFsRoot, mArrV, mArrResult)

                        thisBookData.ArrV = mArrV

                        mhBookDatas(thisBookKey) = thisBookData
                        Session("bookDatas") = mhBookDatas
                    End If
                    If bCalThis Then
                        Dim sRules As String = ""
                        ' Finds the f element on this sheet whose r1..r2 and c1..c2 ranges contain
                        ' the cell; for example, row 5, column 3 matches r1=2, r2=8, c1=1, c2=4.
                        Dim oRoot As XmlElement = moTsNode.SelectSingleNode("t/f[@sh='" & miSh & "' and @r1<=" & miR & " and @r2>=" & miR & " and @c1<=" & miC & " and @c2>=" & miC & "]")
                        If oRoot Is Nothing Then
                            Exit Try
                        Else
                            If Not oRoot.Attributes.GetNamedItem("rules") Is Nothing Then sRules = oRoot.GetAttribute("rules")
                            ' A cell without rules skips the rest and gets a plain reply.
                            If sRules = "" Then Exit Try
                            Dim iErrSheetNo As Integer
                            Dim arrErrSpec As Object
                            ' The record XML is rebuilt from the current mArrV before the rules
                            ' read it.
                            publicCls.makeRcXml(mArrV, moRcRoot, moTpRoot, , , mbHasError, iErrSheetNo, arrErrSpec)
                            Dim fldLst As String = ""
                            Dim oCalRc As XmlDocument
                            Dim oLockRoot As XmlElement
                            oCalRc = New XmlDocument
                            ' The lock area is loaded only when stored and not empty; otherwise
                            ' oLockRoot stays Nothing for rule_apply.
                            If thisBookData.LockArea IsNot Nothing Then
                                Dim sLockArea As String = publicCls.Decrypt(thisBookData.LockArea, publicCls.esSec_op.LockAreaXml)
                                If sLockArea.Length > 0 Then
                                    oCalRc.LoadXml(sLockArea)
                                    oLockRoot = oCalRc.DocumentElement
                                End If
                            End If
                            Dim inputVars As XmlElement = oTp.CreateElement("allInputVars")

                            If Not Rules.Rules.rule_apply(useBy, Session("conn").user, sRules, inputVars, Me, thisBookKey, moTpRoot, moRcRoot, oLockRoot, msPrintProp, mArrV, mArrResult, hasOps, expanded, fldLst, mbFirst, miErrNum, msErrMsg) Then
                                mbHasError = True
                                Exit Try
                            End If
                            ' Ops are collected only when the rules reported ops and did not
                            ' expand the book.
                            If expanded = False And hasOps = True Then
                                mhOps = mainfunc.getOpsHash(moRcRoot)
                            End If

                        End If
                    End If

                    ' After an expansion, charts and formats are skipped; the reply only carries
                    ' the expand flag.
                    If expanded Then Exit Try
                    Dim oCharts As XmlElement = moTpRoot.GetElementsByTagName("charts").Item(0)
                    'sheetind,itemIndex, 不同sheet 可能有相同
                    Dim hItems As New Hashtable
                    Dim iTotalItem As Integer = 0
                    If Not oCharts Is Nothing Then iTotalItem = oCharts.ChildNodes.Count
                    ' hItems keeps each chart number from being drawn twice, and the loops stop
                    ' once every chart in the template is handled. When the template has no
                    ' charts, iTotalItem is 0 and both chart blocks are skipped.
                    If mArrResult.Count > 0 And hItems.Count < iTotalItem Then
                        Dim i As Integer, j As Integer, k As Integer, s As String
                        For Each v As Object In mArrResult
                            i = v("t") + 1
                            k = v("r")
                            j = v("c")

                            ' Chart items store a zero-based sheet, so i - 1 is compared here.
                            Dim xnkView As XmlNodeList = oCharts.SelectNodes("chart[descendant::item[@type=0 and @sheet=" & (i - 1) & " and @r1<=" & k & " and @r2>=" & k & " and @c1<=" & j & " and @c2>=" & j & "]]")
                            Dim xnDominChart As XmlElement
                            For Each xnDominChart In xnkView
                                s = xnDominChart.GetAttribute("no")
                                If hItems.ContainsKey(s) Then Continue For
                                hItems.Add(s, s)
                                If chartCLs.setChart(xnDominChart, mArrV) Then
                                    ' Image ids take the form chartImg + sheet + _ + no; sheet 1,
                                    ' chart 3 gives chartImg1_3.
                                    mArrChartImg.Add("chartImg" & xnDominChart.GetAttribute("sheet") & "_" & xnDominChart.GetAttribute("no"))
                                End If
                                If hItems.Count >= iTotalItem Then Exit For
                            Next
                            If hItems.Count >= iTotalItem Then Exit For
                        Next
                    End If
                    ' With bit 4, the charts that cover the sending cell itself are also drawn,
                    ' unless all charts were already handled.
                    If bPrtAll And hItems.Count < iTotalItem Then
                        Dim xnkView As XmlNodeList = oCharts.SelectNodes("chart[descendant::item[@type=0 and @sheet=" & (miSh - 1) & " and @r1<=" & miR & " and @r2>=" & miR & " and @c1<=" & miC & " and @c2>=" & miC & "]]")
                        Dim xnDominChart As XmlElement
                        For Each xnDominChart In xnkView
                            Dim s As String = xnDominChart.GetAttribute("no")
                            If hItems.ContainsKey(s) Then Continue For
                            hItems.Add(s, s)
                            If chartCLs.setChart(xnDominChart, mArrV) Then
                                mArrChartImg.Add("chartImg" & xnDominChart.GetAttribute("sheet") & "_" & xnDominChart.GetAttribute("no"))
                            End If
                        Next
                    End If

                    Dim hFms As New Hashtable
                    Dim oFms As XmlElement = moTpRoot.SelectSingleNode("WebContent/fcsall")
                    ' Without any condition formats in fcsall, the page goes straight to the
                    ' reply.
                    If oFms Is Nothing OrElse oFms.ChildNodes.Count = 0 Then Exit Try
                    If mArrResult.Count > 0 Then
                        Dim iSh, iR, iC As Integer
                        For Each v As Object In mArrResult
                            iSh = v("t") + 1 : iR = v("r") : iC = v("c")
                            ' Collects into hFms, keyed by cell id, the format conditions that
                            ' apply to each changed cell.
                            calculator.calculator.getFmtConditionByParam(oFms, iSh, iR, iC, hFms)
                        Next
                    End If
                    If bPrtThis Then calculator.calculator.getFmtConditionByParam(oFms, miSh, miR, miC, hFms)
                    If hFms.Count > 0 Then appFmtCondition(hFms, mArrResult)
                Catch ex As Exception
                    mbHasError = True
                    miErrNum = 239
                    msErrMsg = ex.Message
                End Try
            End If
            mSReponseContent = "{isOk:false,errNum:-29,errMsg:'error'}"
            Dim hRet As New Hashtable
            hRet.Add("isOk", Not mbHasError)
            If mbHasError Then
                hRet.Add("errNum", miErrNum)
                hRet.Add("errMsg", msErrMsg)
            Else
                ' An expansion or a second pass returns expand (plus postback for a second pass)
                ' and no res; otherwise the reply holds res, and ops and charts when present.
                If expanded OrElse useBy = "second" Then
                    hRet.Add("expand", True)
                    If useBy = "second" Then
                        hRet.Add("postback", True)
                    End If
                Else
                    hRet.Add("res", mArrResult)
                    If hasOps Then hRet.Add("ops", mhOps)
                    If mArrChartImg.Count > 0 Then hRet.Add("charts", mArrChartImg)
                End If
            End If
            mSReponseContent = publicCls.toJson(hRet)
            Response.Write(mSReponseContent)
            Response.Flush()
            Response.Close()
        End Sub

        ''' <summary>
        ''' Each key of hCellAppFmtCondition is a cell id, parsed into sheet, row and column, and
        ''' each value is its condition element; calFormatConditions receives arrResult for every
        ''' cell.
        ''' </summary>
        Sub appFmtCondition(ByVal hCellAppFmtCondition As Hashtable, ByRef arrResult As ArrayList)
            Dim iRowNo, iColNo, iSheetNo As Integer, cellID As String, xn As XmlElement

            Dim hator As IDictionaryEnumerator = hCellAppFmtCondition.GetEnumerator()
            While hator.MoveNext()
                cellID = hator.Key
                calculator.calculator.parseId(cellID, iSheetNo, iRowNo, iColNo)
                xn = hator.Value
                calculator.calculator.calFormatConditions(xn, arrResult, mArrV, moTsNode, thisConn, moRcRoot.GetAttribute("i"), iRowNo, iColNo)
            End While
        End Sub

    End Class

End Namespace
