' Opens a case for this page and turns its template and case XML into the state the page uses. A
' COM book object is first initialised, either for the connected user or for a notice kept in
' session. It then opens an existing work item or case, or creates a new case from the template.
' ESBook_new loads both XML specs, then ESBook_getModualRoot caches template and case nodes that
' the later steps edit in place: area marks, style ids and chart sheet positions. canOpenCase runs
' before an existing case is opened and may switch the book to read-only. canDelRC checks a row or
' column deletion against the same cached "ts" node.
Imports System.Math
Imports Microsoft.Web.UI
Imports Microsoft.Office.Interop
Imports Microsoft.Web.UI.WebControls
Imports System.Web.Mail
Imports System.Text
Imports System.io
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Web.UI.HtmlControls
Imports PridaLio
Imports System.Security.Principal
Imports System.Data.SqlClient

Partial Public Class Main1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Save button caption: the case's "caption" attribute, or resource 00402 when that is empty;
    ''' it is also kept in Session("saveTitle").
    ''' </summary>
    Public msBtnSaveTitle As String

    ''' <summary>
    ''' Set by ESBook_getModualRoot from the template's WebContent node; each may be Nothing when
    ''' the template lacks that child, and setFldFormat and setSheetToNo test for that.
    ''' </summary>
    Private moFsRoot As Xml.XmlElement
    Private moStsRoot As Xml.XmlElement
    Private moChartsRoot As Xml.XmlElement

    ''' <summary>
    ''' Children of the case XML. ESBook_getModualRoot creates and appends them when the case has
    ''' none, so they are never Nothing once a case spec has been loaded.
    ''' </summary>
    Private moPicRoot As Xml.XmlElement
    Private moLinkRoot As Xml.XmlElement

    Private Function canDelRC(ByVal insertAt As String, _
            ByVal baseRC As Long, ByVal delNum As Long, ByRef errMsg As String) As Boolean
        ' The end is inclusive, so delNum 1 makes start and end the same index.
        Dim baseStart As Long = baseRC
        Dim baseEnd As Long = baseRC + delNum - 1
        Dim sXT As String
        Dim oCf As Xml.XmlElement
        ' txtCurSheet holds a zero-based sheet index, while @sh in the template counts from 1.
        sXT = "t[@sh=" & CDbl(txtCurSheet.Value) + 1 & " and @s=" & IIf(insertAt = "r", 2, 1) _
            & " and ((@" & insertAt & "1<=" & baseStart _
            & " and " & baseStart & "<=@" & insertAt & "2)" _
            & " or (@" & insertAt & "1<=" & baseEnd _
            & " and " & baseEnd & "<=@" & insertAt & "2)) ]"
        ' moTsNode is only set after ESBook_getModualRoot has run, so this needs a book that is
        ' already open.
        oCf = moTsNode.SelectSingleNode(sXT)

        If Not oCf Is Nothing Then
            If insertAt = "r" Then
                ' Rows and columns use different resource messages. Each is filled with the
                ' table's "n" attribute.
                errMsg = publicCls.rmFunc(mRm.GetString("00505"), oCf.GetAttribute("n"))
            Else
                errMsg = publicCls.rmFunc(mRm.GetString("00506"), oCf.GetAttribute("n"))
            End If
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Opens the work item, case or new case named by thisBook. Returns False after showing an
    ''' error, and True once the template and case XML are loaded and prepared for the page.
    ''' </summary>
    Private Function ESBook_new() As Boolean
        Dim sTpSpec As String = ""
        Dim sRcSpec As String = ""
        Dim sActArea As String = ""
        Dim sLockedArea As String = ""
        Dim sHiddenArea As String = ""
        Dim oESBook As Book.ESBook = New Book.ESBookClass
        Dim bSuccess As Boolean
        Dim iState As Integer
        Dim sHolderName As String

        Try
            ' A session notice replaces the user connection data and switches init to mode 3. It
            ' is cleared at once, so it applies to a single open only.
            If Session("notice") Is Nothing Then
                oESBook.init(thisConn.UserId, thisConn.ConnId, thisConn.Server, thisConn.DBName, 2, "", "", 2, CShort(IIf(thisConn.workByReplacer, 1, 0)), CInt(thisConn.replacerId), thisConn.replacerName)
            Else
                oESBook.init(0, "", CType(Session("notice"), String), "", 2, "", "", 3, 0, 0, "")
                Session("notice") = Nothing
            End If

            ' A work item id takes precedence over a case id. With neither, a new case is created
            ' from the template in RtId.
            If thisBook.WiId <> "" Then
                If Not thisBook.IsReadOnly Then
                    Dim oWi As New ESSvr.workItem
                    oWi.connect(thisConn.Server, thisConn.DBName)
                    ' State 2 refuses the open whoever holds the item. State 1 refuses only when
                    ' the holder is another user, comparing names without regard to case.
                    If Not oWi.getOpenState(iState, sHolderName, thisBook.WiId) Then
                        errWindow.errDebug(Me, oWi.errNumber - vbObjectError, oWi.ErrDescription, True)
                        oWi = Nothing
                        oESBook = Nothing
                        Return False
                    End If
                    If iState = 2 Then
                        errWindow.errDebug(Me, "-509", publicCls.rmFunc(mRm.GetString("00612"), sHolderName), True)
                        oWi = Nothing
                        oESBook = Nothing
                        Return False
                    ElseIf iState = 1 And LCase(thisConn.UserName) <> LCase(sHolderName) Then
                        errWindow.errDebug(Me, "-514", publicCls.rmFunc(mRm.GetString("00613"), sHolderName), True)
                        oWi = Nothing
                        oESBook = Nothing
                        Return False
                    End If
                End If
                ' Charts are given a "chart" folder under the application's parent directory. The
                ' work item values the book returns replace those in thisBook.
                bSuccess = oESBook.OpenCase("", thisBook.WiId, thisBook.IsReadOnly, Server.MapPath("..") & "\chart", Nothing)
                If bSuccess Then
                    thisBook.WiId = oESBook.wiId
                    thisBook.WiNo = oESBook.wiNo
                    thisBook.RtId = oESBook.rtId
                End If
            ElseIf thisBook.RcId <> "" Then
                If Not thisBook.IsReadOnly Then
                    ' canOpenCase may turn IsReadOnly on and still return True. In that case the
                    ' OpenCase call below passes the new read-only flag.
                    If Not canOpenCase() Then
                        oESBook = Nothing
                        Return False
                    End If
                End If
                ' The work item id comes from the query string here, and is empty when "openWiId"
                ' is absent.
                thisBook.WiId = IIf(Request.QueryString("openWiId") Is Nothing, "", Request.QueryString("openWiId"))
                bSuccess = oESBook.OpenCase(thisBook.RcId, "", thisBook.IsReadOnly, Server.MapPath("..") & "\chart", Nothing)
            Else
                bSuccess = oESBook.NewOne(thisBook.RtId, "C", "")
                If bSuccess Then
                    thisBook.WiId = oESBook.wiId  '第一个流程序列号
                    thisBook.WiNo = oESBook.wiNo
                    thisBook.IsNewCase = True
                    thisBook.QryOnly = oESBook.qryOnly
                End If
            End If
            If bSuccess Then
                ' canOpenCase may already have set RtId from the case. The value from the book
                ' fills it only when it is empty.
                If thisBook.RtId = "" Then
                    thisBook.RtId = oESBook.rtId
                End If
                sTpSpec = oESBook.tpSpec  '模板
                sRcSpec = oESBook.rcSpec  '案卷
                thisBook.TaskName = oESBook.taskName
                sActArea = oESBook.actArea
                sLockedArea = oESBook.lockedArea
                sHiddenArea = oESBook.hiddenArea
                thisBook.canPrintCase = oESBook.canPrintCase
                Session("canPrintCase") = thisBook.canPrintCase
                msBtnSaveTitle = oESBook.getRepCaseAtt("caption")
                If msBtnSaveTitle = "" Then
                    msBtnSaveTitle = mRm.GetString("00402")
                End If
                Session("saveTitle") = msBtnSaveTitle
            End If
        Catch ex As Runtime.InteropServices.COMException

            errWindow.errDebug(Me, ex.ErrorCode, ex.Message & ex.TargetSite.Name, True)
            oESBook = Nothing
            Return False
        End Try
        If Not bSuccess Then
            ' The book reports COM-style error numbers; subtracting vbObjectError gives the page's
            ' own error number.
            errWindow.errDebug(Me, oESBook.ErrNumber - vbObjectError, oESBook.ErrDescription, True)
            oESBook = Nothing
            Return False
        Else
            oESBook = Nothing
            ' The template spec must be valid XML. The case spec is loaded only when non-empty;
            ' otherwise moRcRoot keeps its previous value.
            moTpXml.LoadXml(sTpSpec)
            moTpRoot = moTpXml.DocumentElement
            If sRcSpec <> "" Then
                moRcXml.LoadXml(sRcSpec)
                moRcRoot = moRcXml.DocumentElement
            End If
            If thisBook.IsNewCase And moTpRoot.GetAttribute("nsnp") = "1" Then '当是新案卷时，在模板不允许再发布时，就不能打印
                maMenus.Add("tbtn_print", "disable")
                maMenus.Add("tbtn_print_preview", "disable")
                maMenus.Add("tbtn_print_custom", "disable")
            End If
            ' The template needs a WebContent node whose mw attribute is missing or equal to 1;
            ' otherwise opening stops with error -496.
            If moTpRoot.SelectSingleNode("WebContent[not(@mw) or @mw=1]") Is Nothing Then
                errWindow.errDebug(Me, "-496", mRm.GetString("00641"), True)
                Return False
            End If
            ESBook_getModualRoot()
            thisBook.fn = moTpRoot.GetAttribute("fn")
            thisBook.version = getTmpVer_(thisBook.fn, "")
            If thisBook.version < 0 Then
                errWindow.errDebug(Me, "-630", mRm.GetString("00642"), True)
                Return False
            End If
            Try
                ' The seed keeps only the low 31 bits of the tick count, so it is never negative.
                ' The resulting value is seconds since midnight plus a random number.
                Dim ranGen As New Random(CInt(Date.Now.Ticks And Integer.MaxValue))
                hidCssFile.Value = Timer() & "." & ranGen.Next().ToString
            Catch
                Randomize()
                hidCssFile.Value = Timer() & Rnd()

            End Try
            If thisBook.WiId <> "" And Not thisBook.IsReadOnly Then
                ' Task flags come from the template task whose id equals the case's "tki". Type 1
                ' marks a start task, flag 1 forbids temporary saves, and a missing canUntread
                ' counts as False.
                Dim iTkId As Integer = CInt(moRcRoot.GetAttribute("tki"))
                Dim oTk As Xml.XmlElement = moTpRoot.SelectSingleNode("process").SelectSingleNode("tasks/task[./@id='" & iTkId & "']")
                thisBook.IsWiStart = CDbl(oTk.GetAttribute("type")) = 1
                thisBook.CanSaveTempWi = CDbl(oTk.GetAttribute("flag")) <> 1
                If oTk.Attributes.GetNamedItem("canUntread") Is Nothing Then
                    thisBook.CanUntreadWi = False
                Else
                    thisBook.CanUntreadWi = CDbl(oTk.GetAttribute("canUntread")) = 1
                End If
                oTk = Nothing
                ' IsNewWi is true only when wis1 is 0 and newwi is 1. Once wis1 is present, newwi
                ' must be numeric as well, or CDbl throws.
                If (Not thisBook.IsNewCase) AndAlso moRcRoot.Attributes.GetNamedItem("wis1") IsNot Nothing Then
                    thisBook.IsNewWi = CDbl(moRcRoot.GetAttribute("wis1")) = 0 And CDbl(moRcRoot.GetAttribute("newwi")) = 1
                    thisBook.wiState1 = CInt(moRcRoot.GetAttribute("wis1"))
                End If
            End If

            Dim oPrn As New ESSvr.RTSheetProps
            oPrn.connect(thisConn.Server, thisConn.DBName)
            ' Print properties are loaded for the template id, and only their XML text is kept in
            ' msPrintProp.
            oPrn.Init(thisBook.RtId, "")
            oPrn.Load()
            If Not oPrn.Prop Is Nothing Then
                msPrintProp = oPrn.Prop.xml
            End If
            oPrn = Nothing

            ' Areas are applied before setFldFormat, and both edit the same "f" nodes under
            ' moTsNode.
            case_setArea(sActArea, sLockedArea, sHiddenArea)
            If Not thisBook.IsReadOnly Then
                testPopupPresaveWindow()
            End If
            If Not moCssNode Is Nothing Then
                setFldCss()
            End If
            If Not thisBook.IsNewCase Then
                appExpand() '用于处理旧案卷浏览时全展开
            End If
            ' Chart sheet ids become zero-based positions here, after the bk node was chosen by
            ' ESBook_getModualRoot.
            If Not moChartsRoot Is Nothing Then setSheetToNo(moChartsRoot, moBkRoot)
            If Not thisBook.IsReadOnly Then
                setFldFormat()
            End If

            If Not thisBook.IsLink And thisBook.IsNewCase Then
                ' Both session entries are cleared whether or not the template matches. The stored
                ' case therefore affects only the next new case.
                If Not Session("lastRcXml") Is Nothing And Not Session("lastRepref") Is Nothing Then
                    If Session("lastRepref").ToString = thisBook.RtId Then
                        noClear() '清空案卷发布的自动清空
                    End If
                    Session("lastRcXml") = Nothing
                    Session("lastRepref") = Nothing
                End If
            End If
            Return True
        End If
    End Function


    ''' <summary>
    ''' Caches template nodes into fields. The bk node is taken from WebContent first and from the
    ''' template root when WebContent has none.
    ''' </summary>
    Private Sub ESBook_getModualRoot()
        Dim oWcRoot As Xml.XmlNode
        moTsNode = moTpRoot.SelectSingleNode("ts")

        oWcRoot = moTpRoot.SelectSingleNode("WebContent")
        moFsRoot = oWcRoot.SelectSingleNode("fs")
        moChartsRoot = oWcRoot.SelectSingleNode("charts")
        moCssNode = oWcRoot.SelectSingleNode("css")
        moStsRoot = oWcRoot.SelectSingleNode("sts")

        moBkRoot = oWcRoot.SelectSingleNode("bk")
        If moBkRoot Is Nothing Then moBkRoot = moTpRoot.SelectSingleNode("bk")

        oWcRoot = Nothing
        ' Missing pics and links elements are appended to the case document itself, so they become
        ' part of the case XML.
        If Not moRcRoot Is Nothing Then
            moPicRoot = moRcRoot.SelectSingleNode("pics")
            If moPicRoot Is Nothing Then
                moPicRoot = moRcXml.CreateElement("pics")
                moRcRoot.AppendChild(moPicRoot)

            End If
            moLinkRoot = moRcRoot.SelectSingleNode("links")
            If moLinkRoot Is Nothing Then
                moLinkRoot = moRcXml.CreateElement("links")
                moRcRoot.AppendChild(moLinkRoot)
            End If
        End If
    End Sub
    Private Sub case_setArea(ByVal sActArea As String, ByVal sLockArea As String, ByVal sHiddenArea As String)
        Dim oCf As Xml.XmlElement
        Dim oCfs As Xml.XmlNodeList
        If Not thisBook.IsReadOnly Then
            If sActArea = "*" Then
                '全部列都可编辑，不处理
            ElseIf sActArea = "" Then  '所有列都不可编辑,将所有列的S属性设为-1，对应的单元格显示为只读
                oCfs = moTsNode.GetElementsByTagName("f")
                For Each oCf In oCfs
                    oCf.SetAttribute("s", -1)

                Next
            Else
                Dim oLockAreaXml As New Xml.XmlDocument
                oLockAreaXml.LoadXml(sActArea)
                Dim oLockAreaRoot As Xml.XmlElement = oLockAreaXml.DocumentElement
                oCfs = moTsNode.GetElementsByTagName("f")
                For Each oCf In oCfs
                    If oLockAreaRoot.SelectSingleNode("sh/f[@i='" & oCf.GetAttribute("i") & "']") Is Nothing Then
                        oCf.SetAttribute("s", -1)
                    End If
                Next
            End If
        End If


        ' Hidden areas apply even to read-only books. They run after the editable pass, so -3
        ' overrides -1.
        If sHiddenArea <> "" Then
            Dim oHiddenAreaXml As New Xml.XmlDocument
            oHiddenAreaXml.LoadXml(sHiddenArea)
            Dim oHiddenAreaRoot As Xml.XmlElement = oHiddenAreaXml.DocumentElement
            oCfs = moTsNode.GetElementsByTagName("f")
            For Each oCf In oCfs
                If Not oHiddenAreaRoot.SelectSingleNode("sh/f[@i='" & oCf.GetAttribute("i") & "']") Is Nothing Then
                    oCf.SetAttribute("s", -3)
                End If
            Next
        End If

        ' The lock area is only parsed into moLockAreaXml here, for use elsewhere in the page.
        If sLockArea <> "" Then
            moLockAreaXml.LoadXml(sLockArea)
            moLockAreaRoot = moLockAreaXml.DocumentElement
        End If
    End Sub
    ''' <summary>
    ''' Sets PopupPresaveWindow when any route leaving the current task, found by task name, leads
    ''' to a task with a taskRole of type 0.
    ''' </summary>
    Private Sub testPopupPresaveWindow()
        Dim oNextTasks As Xml.XmlNodeList
        Dim oNextTask As Xml.XmlElement
        Dim oToTask As Xml.XmlElement
        Dim sTaskName As String
        Dim sToTaskName As String
        Dim iTkId As Integer
        If thisBook.WiId <> "" Then
            iTkId = CInt(moRcRoot.GetAttribute("tki"))
            Dim oProcNode As Xml.XmlElement = moTpRoot.SelectSingleNode("process")
            oToTask = oProcNode.SelectSingleNode("tasks/task[./@id='" & iTkId & "']")
            sTaskName = oToTask.GetAttribute("name")
            '检查本环节是否可流溯到人工环节
            oNextTasks = oProcNode.SelectNodes("routes/route/toTask[../fromTask[text()='" & sTaskName & "']]")
            For Each oNextTask In oNextTasks
                sToTaskName = oNextTask.InnerText

                oToTask = oProcNode.SelectSingleNode("tasks/task/taskRole[../@name='" & sToTaskName & "' and @type=0]")

                If Not oToTask Is Nothing Then
                    thisBook.PopupPresaveWindow = True
                    Exit For
                End If
            Next
        End If
        ' Without a route match, only a case with no work item, an empty WiNo or a WiNo of "0"
        ' goes on. A template with updidx or ifpop equal to "1" still suppresses the popup.
        If Not thisBook.PopupPresaveWindow Then
            If thisBook.WiId = "" Then
            ElseIf thisBook.WiNo = "" Then
            ElseIf thisBook.WiNo = "0" Then
            Else
                Exit Sub
            End If
            If moTpRoot.GetAttribute("updidx") <> "1" AndAlso moTpRoot.GetAttribute("ifpop") <> "1" Then
                thisBook.PopupPresaveWindow = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True when the page may go on opening the case (it may have just switched the book to
    ''' read-only) and False when opening must stop after an error was shown.
    ''' </summary>
    Private Function canOpenCase() As Boolean
        Dim flag As Boolean
        Dim utState As Integer
        Dim u As Integer
        Dim iAclFlag As Integer
        Dim m As Integer
        Dim modlog As Integer

        Dim lState As Integer
        Dim lLockerId As Integer
        Dim sUserName As String

        ''检查案卷的多人编辑状态
        If thisBook.IsReadOnly Then
            Return True
        End If
        Dim oRepCase As New ESSvr.RepCase
        If Not oRepCase.connect(thisConn.Server, thisConn.DBName) Then
            errWindow.errDebug(Me, oRepCase.errNumber - vbObjectError, oRepCase.ErrDescription, True)
            oRepCase = Nothing
            Return False
        End If

        If Not oRepCase.GetOne(1, thisBook.RcId) Then
            errWindow.errDebug(Me, oRepCase.errNumber - vbObjectError, oRepCase.ErrDescription, True)
            oRepCase = Nothing
            Return False
        End If
        ' The last filler is read now, because oRepCase is released before the read-only check
        ' below.
        Dim sFiller As String = oRepCase.lstFiller

        '如果案卷来自填报或复制，则只读
        thisBook.RtId = oRepCase.rtId
        ' A non-empty piId makes the case read-only, and the lock checks are skipped.
        If Not oRepCase.piId = "" Then
            thisBook.IsReadOnly = True
            oRepCase = Nothing
            Return True
        End If

        If Not oRepCase.getOpenState(lState, lLockerId, sUserName, flag, thisBook.RcId) Then
            errWindow.errDebug(Me, oRepCase.errNumber - vbObjectError, oRepCase.ErrDescription, True)
            oRepCase = Nothing
            Return False
        End If
        oRepCase = Nothing
        ' When flag is set, RcId is cleared and the open fails with -703.
        If flag Then
            thisBook.RcId = ""
            errWindow.errDebug(Me, "-703", mRm.GetString("00309"), True) '案卷已锁定，不能修改方式打开
            Return False
        End If

        '计算是否只读：
        Dim oTpl As New ESSvr.Template
        If Not oTpl.connect(thisConn.Server, thisConn.DBName) Then
            errWindow.errDebug(Me, oTpl.errNumber - vbObjectError, oTpl.ErrDescription, True)
            oTpl = Nothing
            Return False
        End If
        If Not oTpl.GetOne(1, thisBook.RtId) Then
            errWindow.errDebug(Me, oTpl.errNumber - vbObjectError, oTpl.ErrDescription, True)
            oTpl = Nothing
            Return False
        End If
        ' multiUpd 0 limits editing to the last filler. fillMode 1 adds the check on who holds the
        ' case lock.
        m = oTpl.multiUpd
        modlog = oTpl.fillMode
        oTpl = Nothing
        Dim oAcT As New ESSvr.ACMgr
        oAcT.connect(thisConn.Server, thisConn.DBName)
        If Not oAcT.GetUserAclAdv(thisBook.RtId, thisConn.UserId, utState, u, iAclFlag) Then
            errWindow.errDebug(Me, oAcT.errNumber - vbObjectError, oAcT.ErrDescription, True)
            oAcT = Nothing
            Return False
        End If
        oAcT = Nothing
        ' u = 0 from the ACL check, or a single-editor template opened by someone other than the
        ' last filler, gives read-only rather than an error.
        If u = 0 OrElse (m = 0 AndAlso sFiller <> thisConn.UserName) Then
            thisBook.IsReadOnly = True
            Return True
        Else
            If modlog = 1 Then
                ' With fillMode 1 and state 1, a lock held by another user id refuses the open and
                ' names that user.
                If lState = 1 And Not (lLockerId = thisConn.UserId) Then
                    errWindow.errDebug(Me, "397", publicCls.rmFunc(mRm.GetString("00232"), sUserName), True)
                    Return False
                End If
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Stamps each style's id onto the fields that style lists. Example: a style with id "s2" and
    ''' flds "3,7" sets st="s2" on fields i=3 and i=7. A later style overwrites an earlier one for
    ''' the same field.
    ''' </summary>
    Private Sub setFldFormat()
        Dim sStId As String = ""
        Dim i As Long
        Dim u As Long
        Dim oCfs As Xml.XmlNodeList
        Dim oCf As Xml.XmlElement, oStyleNode As Xml.XmlElement
        Dim sFlds As String, aTmp As String()

        If moStsRoot Is Nothing Then
            Exit Sub  '没定义显示格式
        End If
        oCfs = moStsRoot.SelectNodes("st[@flds!='']")
        For Each oStyleNode In oCfs
            sStId = oStyleNode.Attributes("id").Value
            sFlds = oStyleNode.GetAttribute("flds")
            aTmp = sFlds.Split(",")
            u = UBound(aTmp)
            For i = 0 To u
                ' Every id in flds must match a "t/f" node. An unknown id makes oCf Nothing and
                ' throws on SetAttribute.
                oCf = moTsNode.SelectSingleNode("t/f[@i='" & aTmp(i) & "']")
                oCf.SetAttribute("st", sStId)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Rewrites each chart caption's and item's "sheet" attribute from a sheet id to the sheet's
    ''' zero-based position. Example: a bk child with id "A" and i=3 turns sheet="A" into "2".
    ''' </summary>
    Private Sub setSheetToNo(ByVal chartsNode As Xml.XmlElement, ByVal bkNode As Xml.XmlElement)
        Dim oNodeList As Xml.XmlNodeList
        Dim oNode As Xml.XmlElement
        Dim oNameIndexHash As New Collections.Hashtable
        Dim sTmp As String

        ' Every child of bk must be an element with a unique id, because Hashtable.Add throws on a
        ' duplicate key.
        For Each oNode In bkNode.ChildNodes
            oNameIndexHash.Add(oNode.GetAttribute("id"), CDbl(oNode.GetAttribute("i")) - 1)
        Next
        oNodeList = chartsNode.GetElementsByTagName("caption")
        For Each oNode In oNodeList
            sTmp = oNode.GetAttribute("sheet")
            oNode.SetAttribute("sheet", oNameIndexHash(sTmp))
        Next
        oNodeList = chartsNode.GetElementsByTagName("item")
        For Each oNode In oNodeList
            sTmp = oNode.GetAttribute("sheet")
            oNode.SetAttribute("sheet", oNameIndexHash(sTmp))
        Next
        oNode = Nothing
        oNodeList = Nothing
        oNameIndexHash = Nothing
    End Sub

End Class
