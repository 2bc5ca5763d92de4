' Applies a posted rule to a workbook kept in session and writes the outcome back as a JSON text
' reply. Page_Init reads the shared resource manager, the session's book table and its connection.
' Page_Load then finds the book by the query key "k" and loads its decrypted template,
' changing-region, lock-area and print data. It builds the region XML from the posted data, fills
' in input variable values and calls Rules.rule_apply. When no expansion is reported, it refreshes
' the charts and conditional formats that touch result cells; appFmtCondition relies on mArrV,
' moTsNode, moRcRoot and thisConn being set first by Page_Load.
Imports System.Xml
Imports System.Resources
Imports ESWeb.calculator
Imports ESWeb.Rules
Imports ESWeb.inc

Namespace RequestUrl
    Public Class applyRules
        Inherits System.Web.UI.Page

#Region "全局变量"

        ':公式所在单元格t
        Private msT As String
        ':公式所在单元格sheet
        Private miSh As Integer
        ':公式所在单元格r
        Private miR As Integer
        ':公式所在单元格c
        Private miC As Integer
        ':前台传来的公式数组，格式(o,v,..,o,v)
        Private mArrV As ArrayList
        ':模板xml对象
        Private moTpXml As New System.Xml.XmlDocument
        ':模板xml的root
        Private moTpRoot As System.Xml.XmlElement
        ':实例xml的root
        Private moFsRoot As System.Xml.XmlElement
        ':变动区域xml的root
        Private moRcRoot As System.Xml.XmlElement
        ':ts节点
        Private moTsNode As XmlElement
        ':打印属性
        Private msPrintProp As String
        ':完成‘=’初始化的公式单元格，这些单元格需要进行重新计算
        Dim mhFormulaCells As New Hashtable()
        '从新计算的区域，计算服务返回的结果
        Dim mArrResult As New ArrayList()
        '是否有错
        Dim mbHasError As Boolean = False
        ''' <summary>
        ''' Error number and message put in the reply whenever mbHasError is set; Page_Load
        ''' overwrites them for the missing-key case (60) and for any caught exception (239), and
        ''' both are also handed to rule_apply.
        ''' </summary>
        Dim miErrNum As Integer = -1
        Dim msErrMsg As String = "error"
        '多语支持对象,提供读取资源文件的对象
        Public mRm As ResourceManager
        ''' <summary>
        ''' The book entry for this request's "k" key, looked up in mhBookDatas; an empty bookData
        ''' stands in when the key has no entry.
        ''' </summary>
        Dim thisBookData As inc.bookData
        Dim thisBookKey As String
        Dim mhBookDatas As Hashtable
        ''' <summary>
        ''' Session connection, or a new connInfo when the session holds none; it is passed on to
        ''' calFormatConditions.
        ''' </summary>
        Dim thisConn As inc.connInfo

#End Region


#Region " Web 窗体设计器生成的代码 "

        '该调用是 Web 窗体设计器所必需的。
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        'NOTE: 以下占位符声明是 Web 窗体设计器所必需的。
        '不要删除或移动它。
        Private designerPlaceholderDeclaration As System.Object

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: Web 窗体设计器要求此方法调用
            InitializeComponent()
            ' If the application has no resource manager, errDebug is called and the rest of init
            ' is skipped, so mhBookDatas and thisConn stay Nothing.
            mRm = Application("RM")
            If mRm Is Nothing Then
                errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
                Exit Sub
            End If
            mhBookDatas = Session("bookDatas")
            thisConn = If(Session("conn"), New inc.connInfo)
        End Sub

#End Region


        ''' <summary>
        ''' Runs the request only when the session has a connection and "k" is non-empty, otherwise
        ''' it replies with error 60. The reply is {isOk:false, errNum, errMsg} on error,
        ''' {isOk:true, expand:true} when the rule asks for expansion, or {isOk:true, res} with
        ''' "ops" and "charts" added when present.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim resultJSON As String
            Dim hOpsByTypes As Hashtable
            Dim hasOps As Boolean
            Dim bExpand As Boolean
            Dim fldLst As String
            Dim arrCharts As ArrayList
            If Not Session("conn") Is Nothing AndAlso Not Request.QueryString("k") Is Nothing AndAlso Request.QueryString("k") <> "" Then
                resultJSON = "{isOk:false,errNum:-29,errMsg:'error'}"
                hasOps = False
                bExpand = False
                fldLst = ""
                arrCharts = New ArrayList
                Try
                    thisBookKey = Request.QueryString("k")
                    thisBookData = If(mhBookDatas(thisBookKey), New inc.bookData)
                    '注意:前台传到后台会urlencode，js会自动decode，所以jsn会服务器收到的是decode后的数据
                    'xmlDoc.loadxml(jsn)会报错，因为字符串有转义符%,该字符会导致xmlDoc认为这些是,源码中出现%2F是合法的，运行时出现%是不合法的
                    Dim jsn As String = Request.Form("data")
                    ' mArrV is built from the posted "data" and reused by makeRcXml, rule_apply,
                    ' setChart and calFormatConditions.
                    mArrV = mainfunc.joinParamsToArrV(jsn, Me.Page, thisBookKey)
                    Dim useBy As String = Request.Form("useBy")
                    Dim tpUserDoc As New XmlDocument
                    ' Each stored XML part is decrypted with its own esSec_op selector before it
                    ' is loaded.
                    tpUserDoc.LoadXml(Decrypt(thisBookData.TpXml, esSec_op.Tpxml))
                    moTpRoot = tpUserDoc.DocumentElement
                    moTsNode = moTpRoot.SelectSingleNode("ts")
                    Dim rcuserDoc As New XmlDocument
                    rcuserDoc.LoadXml(Decrypt(thisBookData.RcXml, esSec_op.RcXml))
                    moRcRoot = rcuserDoc.DocumentElement
                    Dim lockAreaDoc As New XmlDocument
                    Dim lockAreaElement As XmlElement
                    ' The lock area is optional: lockAreaElement stays Nothing when LockArea is
                    ' Nothing or decrypts to an empty string, and is passed on as Nothing.
                    If thisBookData.LockArea IsNot Nothing Then
                        Dim lockAr As String = Decrypt(thisBookData.LockArea, esSec_op.LockAreaXml)
                        If lockAr.Length > 0 Then
                            lockAreaDoc.LoadXml(lockAr)
                            lockAreaElement = lockAreaDoc.DocumentElement
                        End If
                    End If
                    msPrintProp = Decrypt(thisBookData.printProp, esSec_op.printXml)
                    ' Called on both roots with the posted array before the rule runs, so
                    ' rule_apply receives them in the state this call leaves.
                    makeRcXml(mArrV, moRcRoot, moTpRoot, False, False, False, -1, Nothing, False, -1, Nothing)
                    msT = Request.Form("t")
                    '获取客户端t
                    miSh = CInt(CDbl(msT.Substring(4, msT.Length - 4)) + 1)
                    ' Non-numeric row or column values throw and are reported as error 239.
                    miR = CInt(Request.Form("r")) ' get the row
                    miC = CInt(Request.Form("c")) ' get the column
                    '格式如rule=046CC89E-0813-4D49-8D20-1525316C9764;是公式的id，如果是空："",表示套用数据没有套用规则
                    Dim rule_id As String = Request.Form("rules")
                    '''格式：<input>03EE2880-51DB-462C-8679-D211F1048573,var1,5;14DCEA01-2098-4622-B9D1-B709FCB8C01F,var2,6</input>
                    '''也就是id_name_value
                    Dim strInput As String = Request.Form("input")
                    '''设置xmlDoc
                    Dim xmlDoc As New XmlDocument
                    Dim xmlAllInputVarsElement As XmlElement
                    Try
                        ' When no input variables are stored, or the stored text is empty, an
                        ' empty allInputVars element is used instead; a parse failure calls
                        ' errDebug with -1922 and leaves the Sub without writing the JSON reply.
                        If thisBookData.InputVars Is Nothing Then
                            xmlAllInputVarsElement = xmlDoc.CreateElement("allInputVars")
                        Else
                            If thisBookData.InputVars <> "" Then
                                xmlDoc.LoadXml(thisBookData.InputVars)
                                xmlAllInputVarsElement = xmlDoc.DocumentElement
                            Else
                                xmlAllInputVarsElement = xmlDoc.CreateElement("allInputVars")
                            End If
                        End If
                    Catch ex As Exception
                        errWindow.errDebug(Me, -1922, ex.Message, True)
                        Exit Sub
                    End Try
                    Dim arrInput As String() 'array like[id,name,value]
                    Dim oInputVar As XmlElement
                    Dim inputArr As Object
                    Dim inputVarId As String
                    Dim inputName As String
                    Dim inputValue As String
                    Dim iInput As Integer
                    ' Each ';' entry is split into id, name and value. E.g. "A,var1,5;B,var2,6"
                    ' sets var1 under id A to 5 and var2 under id B to 6. Entries with an empty
                    ' value are skipped, only existing InputVar nodes are changed, and an entry
                    ' with fewer than three fields throws into error 239.
                    If strInput <> "" Then
                        inputArr = Split(strInput, ";")
                        For iInput = 0 To UBound(inputArr)
                            arrInput = Split(inputArr(iInput), ",")
                            inputVarId = arrInput(0)
                            inputName = arrInput(1)
                            inputValue = arrInput(2)
                            If inputValue <> "" Then
                                oInputVar = findInputVar(xmlAllInputVarsElement, inputVarId, inputName)
                                If Not oInputVar Is Nothing Then
                                    oInputVar.InnerText = inputValue
                                End If
                            End If
                        Next
                    End If
                    '' end
                    Dim success As Boolean
                    ' After this call the code reads mArrResult, hasOps and bExpand. On failure,
                    ' Exit Try skips the chart and format steps, and the reply carries miErrNum
                    ' and msErrMsg.
                    success = Rules.rule_apply(useBy, Session("conn").user, rule_id, xmlAllInputVarsElement, Me, thisBookKey, moTpRoot, moRcRoot, _
                                               lockAreaElement, msPrintProp, mArrV, mArrResult, hasOps, bExpand, fldLst, False, miErrNum, msErrMsg, 0, 0, 0)
                    If Not success Then
                        mbHasError = True
                        Exit Try
                    End If
                    ' The ops table is built only when rule_apply reports ops (hasOps) without
                    ' expansion, the same case in which it is sent back.
                    If Not bExpand And hasOps Then
                        hOpsByTypes = mainfunc.getOpsHash(moRcRoot)
                    End If
                    If Not bExpand Then
                        ' Uses the first "charts" element anywhere in the template. hasChartIds
                        ' records the chart numbers already handled so each chart is set at most
                        ' once, and both loops stop once that count reaches the charts' child
                        ' count.
                        Dim oChartsElement As XmlElement = CType(moTpRoot.GetElementsByTagName("charts").Item(0), XmlElement)
                        If Not oChartsElement Is Nothing Then
                            Dim hasChartIds As New Hashtable 'all included chart Ids
                            Dim chartCount As Integer = 0
                            Dim thisChartId As String
                            Dim oChartElement As XmlElement
                            If Not oChartsElement Is Nothing Then
                                chartCount = oChartsElement.ChildNodes.Count
                            End If
                            '''加入套用IDS跟计算结果
                            If mArrResult.Count > 0 And hasChartIds.Count < chartCount Then
                                Dim curItem As Object
                                Dim t As Integer
                                Dim r As Integer
                                Dim c As Integer
                                Dim nodeList As XmlNodeList
                                For Each curItem In mArrResult
                                    ' Result sheet numbers are zero-based: t is raised by one and
                                    ' the XPath compares sheet with t - 1. E.g. cell t=0, r=5, c=3
                                    ' selects any chart holding a type-0 item with sheet=0,
                                    ' r1<=5<=r2 and c1<=3<=c2.
                                    t = curItem("t") + 1
                                    r = curItem("r")
                                    c = curItem("c")
                                    nodeList = oChartsElement.SelectNodes("chart[descendant::item[@type=0 and @sheet=" & (t - 1) & " and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]]")
                                    For Each oChartElement In nodeList
                                        thisChartId = oChartElement.GetAttribute("no")
                                        If Not hasChartIds.ContainsKey(thisChartId) Then
                                            hasChartIds.Add(thisChartId, thisChartId)
                                            ' The image id "chartImg<sheet>_<no>" is returned only
                                            ' when setChart reports true; a chart that returns
                                            ' false still counts as handled.
                                            If inc.chartCLs.setChart(oChartElement, mArrV) Then
                                                arrCharts.Add("chartImg" & oChartElement.GetAttribute("sheet") & "_" & oChartElement.GetAttribute("no"))
                                            End If
                                            If hasChartIds.Count >= chartCount Then
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    If hasChartIds.Count >= chartCount Then
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                        Dim hCellAppFmtCondition As New Hashtable
                        ' Conditional formats come from WebContent/fcsall. Each result cell is
                        ' checked with its one-based sheet number, matches are gathered in
                        ' hCellAppFmtCondition, and they are applied only when at least one was
                        ' found.
                        Dim oFcElement As XmlElement = CType(moTpRoot.SelectSingleNode("WebContent/fcsall"), XmlElement)
                        If Not oFcElement Is Nothing AndAlso oFcElement.ChildNodes.Count <> 0 Then
                            If mArrResult.Count > 0 Then
                                Dim curItem As Object
                                Dim t As Integer
                                Dim r As Integer
                                Dim c As Integer
                                For Each curItem In mArrResult
                                    t = curItem("t") + 1
                                    r = curItem("r")
                                    c = curItem("c")
                                    calculator.getFmtConditionByParam(oFcElement, t, r, c, hCellAppFmtCondition)
                                Next
                            End If
                            If hCellAppFmtCondition.Count > 0 Then '如果符合加载图表的单元格
                                appFmtCondition(hCellAppFmtCondition, mArrResult)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception inside the block, including bad form values, becomes error 239
                    ' with the exception's message.
                    mbHasError = True
                    miErrNum = 239
                    msErrMsg = ex.Message
                End Try
            Else
                mbHasError = True
                miErrNum = 60
                msErrMsg = mRm.GetString("00272")
            End If
            ' "ops" is added under the same condition (hasOps and not bExpand) in which
            ' hOpsByTypes was built above.
            Dim fResult As New Hashtable
            fResult.Add("isOk", Not mbHasError)
            If mbHasError Then
                fResult.Add("errNum", miErrNum)
                fResult.Add("errMsg", msErrMsg)
            Else
                If bExpand Then
                    fResult.Add("expand", True)
                Else
                    fResult.Add("res", mArrResult)
                    If hasOps Then
                        fResult.Add("ops", hOpsByTypes)
                    End If
                    If arrCharts.Count > 0 Then
                        fResult.Add("charts", arrCharts)
                    End If
                End If
            End If
            resultJSON = publicCls.toJson(fResult, False)
            ' The reply is written, flushed and the connection closed, so nothing more can be sent
            ' after this.
            Response.Write(resultJSON)
            Response.Flush()
            Response.Close()
        End Sub
        '将条件格式应用
        '参数：Hashtable单元格位置、格式编号
        '返回：ArrayList result
        '算法：
        '1、遍历单元格位置，调用名称parseId写到tsn，r，c
        '2、调用格式服务calFormatConditions获取格式体
        '3、执行格式体
        Sub appFmtCondition(ByVal hCellAppFmtCondition As Hashtable, ByRef arrResult As ArrayList)
            ' Each table entry's key is parsed by parseId into sheet, row and column, and its
            ' value is the format condition element. calFormatConditions appends its output
            ' straight into arrResult, using the row and column together with mArrV, moTsNode,
            ' thisConn and the "i" attribute of moRcRoot set by Page_Load.
            Dim tsn As Integer
            Dim row As Integer
            Dim col As Integer
            Dim ite As IEnumerator = hCellAppFmtCondition.GetEnumerator
            While ite.MoveNext
                Dim fmt As Object = ite.Current
                Dim idArr As String = fmt.key 'tsn[@r1:r2,@c1:c2]
                parseId(idArr, tsn, row, col) ''解析idArr.返回tsn,r,c
                Dim xmlFmtCond As XmlElement = fmt.value
                '''<format condID="13" name="rule1" r1="1" c1="1" r2="10" c2="10"/>
                '''返回值直接放到arrResult
                Call calFormatConditions(xmlFmtCond, arrResult, mArrV, moTsNode, thisConn, moRcRoot.GetAttribute("i"), row, col)
            End While
        End Sub

        ''' <summary>
        ''' Searches the InputVar children of root's InputVars elements and returns the first whose
        ''' "name" equals varName and whose parent's "id" equals varId, both compared ordinally, so
        ''' case matters. Returns Nothing when none match.
        ''' </summary>
        Private Function findInputVar(ByVal root As XmlElement, ByVal varId As String, ByVal varName As String) As XmlElement
            For Each oNode As XmlNode In root.SelectNodes("InputVars/InputVar")
                Dim oVar As XmlElement = TryCast(oNode, XmlElement)
                ' The parent is the InputVars element that carries the id; a node that is not an
                ' element, or one without an element parent, is skipped.
                Dim oParent As XmlElement = If(oVar Is Nothing, Nothing, TryCast(oVar.ParentNode, XmlElement))
                If oVar IsNot Nothing AndAlso oParent IsNot Nothing _
                    AndAlso oVar.HasAttribute("name") AndAlso String.Equals(oVar.GetAttribute("name"), varName, StringComparison.Ordinal) _
                    AndAlso oParent.HasAttribute("id") AndAlso String.Equals(oParent.GetAttribute("id"), varId, StringComparison.Ordinal) Then
                    Return oVar
                End If
            Next
            Return Nothing
        End Function
    End Class
End Namespace
