Imports System.Xml
Imports System.Web.mail.SmtpMail
Imports System.Web.mail.MailMessage
Imports System.Web.UI.WebControls
Imports ESWeb.inc.publicCls
Imports ESWeb.inc.chartCLs

Namespace Appfunc
Partial Public Class main1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the page for one report case. On the first request it works out whether the user may
    ''' edit, then opens the case by work item or case id, or creates a new one. It loads the
    ''' template and case XML into the module fields that calCell and calFsOnPageLoad read. On a
    ''' postback it restores those fields from the session instead. After that it applies the rules,
    ''' builds and evaluates the grid, runs the formulas and sets which buttons are shown.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim rcPrivateId, rcPrivateRule, rcPrivateReason As String
        Dim rcPrivateOpenBy As Integer
        Dim rcPrivateFlag As Boolean
        rcPrivateId = ""
        rcPrivateRule = ""
        ' clearDblMarks groups digits only when this field is 1. The value is also copied to a
        ' hidden field so the page's client side sees the same setting.
        miIfHasComma = CInt(System.Configuration.ConfigurationSettings.AppSettings("IfHasComma"))
        hidHasComma.Value = CStr(miIfHasComma)
        ' The two optional settings are read only when present. Otherwise miNoCopy and
        ' mbUseDateControl keep their values. useDateControl is on only when its value equals 1.
        If Not System.Configuration.ConfigurationSettings.AppSettings("noCopy") Is Nothing Then
            miNoCopy = CInt(System.Configuration.ConfigurationSettings.AppSettings("noCopy"))
        End If
        If Not System.Configuration.ConfigurationSettings.AppSettings("useDateControl") Is Nothing Then
            mbUseDateControl = CDbl(System.Configuration.ConfigurationSettings.AppSettings("useDateControl")) = 1
        End If

        If Not IsPostBack Then
            ' checkInWi is skipped when ifBack=1. The same test guards the read-only decision and
            ' the case opening below, so a return to the page does not reopen the case.
            If Request.QueryString("ifBack") <> "1" Then
                Call checkInWi(Me)
            End If
            ViewState("picNo") = 0
            ViewState("linkNo") = 0
            If Not mRm Is Nothing Then
                Page.DataBind()
            End If
            ' The query parameters are kept in ViewState because the query string is not read
            ' again on postbacks. A missing wiId is stored as "" so the later comparisons with ""
            ' hold.
            ViewState("repref") = Request.QueryString("repref")
            ViewState("rcId") = Request.QueryString("rcId")
            ViewState("wiId") = Request.QueryString("wiId")
            If ViewState("wiId") Is Nothing Then
                ViewState("wiId") = ""
            End If
            ViewState("flag") = Request.QueryString("flag")
            ViewState("wiNo") = ""
            ViewState("taskName") = ""
            ViewState("para") = Request.ServerVariables("QUERY_STRING")
            If Not Request.QueryString("aepUrl") Is Nothing Then
                ViewState("aepUrl") = Request.QueryString("aepUrl")
            End If
            If Request.QueryString("ifBack") <> "1" Then
                ' With a work item, the case is read-only unless Session("dowi") is True. Clearing
                ' dowi right after means that permission is used by one opening only.
                If ViewState("wiId").ToString <> "" Then
                    Session("isReadOnly") = True
                    If Not Session("dowi") Is Nothing AndAlso CBool(Session("dowi")) Then
                        Session("isReadOnly") = False
                    End If
                    Session("dowi") = Nothing
                Else
                    ' Without a work item, the case is editable only when the isReadOnly parameter
                    ' is given and is not 1. For example, isReadOnly=0 makes it editable, while no
                    ' parameter at all makes it read-only.
                    If Not Request.QueryString("isReadOnly") Is Nothing Then
                        Session("isReadOnly") = CDbl(Request.QueryString("isReadOnly")) = 1
                    Else
                        Session("isReadOnly") = True
                    End If
                End If

                ' Flag R forces read-only even when the steps above allowed editing.
                If Not Session("isReadOnly") AndAlso Not ViewState("flag") Is Nothing Then
                    If ViewState("flag") = "R" Then
                        Session("isReadOnly") = True
                    End If
                End If
                ' These session entries are blanked when they exist, so the postback branch, which
                ' tests TpXml, RcXml and LockArea against "", does not load data left from an
                ' earlier case.
                If Not Session("TpXml") Is Nothing Then Session("TpXml") = ""
                If Not Session("RcXml") Is Nothing Then Session("RcXml") = ""
                If Not Session("charts") Is Nothing Then Session("charts") = ""
                If Not Session("inputVars") Is Nothing Then Session("inputVars") = ""
                If Not Session("LockArea") Is Nothing Then Session("LockArea") = ""
                If Not Session("rulesCount") Is Nothing Then Session("rulesCount") = 0

                ' openBy records the editing user. It is compared with UserId further down before
                ' Session("rcid") is set.
                If Not Session("isReadOnly") Then
                    Session("openBy") = Session("UserId")
                Else
                    Session("openBy") = Nothing
                End If
                Session("CanSaveTempWi") = False
                Session("CanUntreadWi") = False

                Dim book As New Book.ESBook
                Dim caseOpened As Boolean
                Dim TpSpec As String = ""
                Dim ActArea As String = ""
                Dim rcSpec As String = ""
                Dim lockedArea As String = ""

                Try
                    ' The book is opened with the session's user, connection, server and database.
                    ' Exactly one of three paths runs: open by work item when wiId is set, open by
                    ' case id after permission checks, or create a new case from template repref.
                    book.init(CInt(Session("UserId")), CStr(Session("connId")), CStr(Session("serverName")), CStr(Session("DBName")), 2, "", "", 2)
                    If ViewState("wiId") <> "" Then
                        caseOpened = book.OpenCase("", CStr(ViewState("wiId")), CBool(Session("isReadOnly")), Server.MapPath("..") + "\chart")
                        ViewState("wiId") = book.wiId
                        ViewState("wino") = book.wiNo
                        ' A work item whose task has type 1 counts as a start, and calFsOnPageLoad
                        ' then treats the case as new.
                        mbIsWiStart = (book.myTask.getAttribute("type") = 1)
                    ElseIf ViewState("rcId") <> "" Then
                        Dim rcPrivateState As Integer
                        ' The permission checks run only when the case is editable, opened by case
                        ' id and has no work item. Each failure reports the error, removes saving
                        ' and ends the load.
                        If (Not Session("isReadOnly")) And (ViewState("rcId") <> "") And (ViewState("wiId") = "") Then
                            Dim objesT As New ESSvr.Template
                            If Not objesT.Connect(CStr(Session("ServerName")), CStr(Session("DBName"))) Then
                                errWindow.errDebug(Me, objesT.errNumber - vbObjectError, objesT.errDescription, True)
                                Call delBtnSave()
                                Exit Sub
                            End If
                            ' The template is loaded by repref only to read multiUpd and fillMode,
                            ' which decide below who may edit and how concurrent opening is
                            ' handled.
                            If Not objesT.getOne(1, ViewState("repref")) Then
                                errWindow.errDebug(Me, objesT.errNumber - vbObjectError, objesT.errDescription, True)
                                Call delBtnSave()
                                Exit Sub
                            End If
                            Dim objRc As New ESSvr.RepCase
                            If Not objRc.Connect(CStr(Session("ServerName")), CStr(Session("DBName"))) Then
                                errWindow.errDebug(Me, objRc.errNumber - vbObjectError, objRc.errDescription, True)
                                Call delBtnSave()
                                Exit Sub
                            End If

                            Dim iTempUpd As Integer = -1
                            iTempUpd = objesT.multiUpd
                            If (Not Session("isReadOnly")) AndAlso ((ViewState("wiId") = "") And (ViewState("rcId") <> "")) Then
                                If Not objRc.getOne(1, ViewState("rcId")) Then
                                    errWindow.errDebug(Me, objRc.errNumber - vbObjectError, objRc.errDescription, True)
                                    Call delBtnSave()
                                    Exit Sub
                                End If
                                ' Edit rights narrow step by step. A case with a non-empty piId is
                                ' read-only. Otherwise Session("canUpd") must be 1, and then
                                ' multiUpd 0 lets only the last filler edit, multiUpd 1 lets
                                ' anyone edit, and any other value makes the case read-only. A
                                ' missing canUpd makes it read-only.
                                If (objRc.piId <> "") Then
                                    Session("isReadOnly") = True
                                ElseIf Not Session("canUpd") Is Nothing Then
                                    Select Case Session("canUpd")
                                        Case 1
                                            Select Case iTempUpd
                                                Case 0
                                                    If objRc.lstFiller = Session("userName") Then
                                                        'the filler can update his own report case
                                                    Else
                                                        Session("isReadOnly") = True
                                                    End If
                                                Case 1
                                                    'every one can update
                                                Case Else
                                                    Session("isReadOnly") = True
                                            End Select
                                        Case Else
                                            Session("isReadOnly") = True
                                    End Select
                                Else
                                    Session("isReadOnly") = True
                                End If
                                If Not Session("isReadOnly") Then
                                    ' A lockState of 1 or 2 makes the case read-only even for a
                                    ' user who passed the checks above.
                                    If objRc.lockState = 1 Or objRc.lockState = 2 Then
                                        Session("isReadOnly") = True
                                    End If
                                End If
                            End If

                            Dim fillModeTp As Integer
                            fillModeTp = objesT.fillMode
                            objesT = Nothing
                            ' rcPrivateState, rcPrivateOpenBy, rcPrivateReason and rcPrivateFlag
                            ' are read right after this call, so their values come from it.
                            If Not objRc.getOpenState(rcPrivateState, rcPrivateOpenBy, rcPrivateReason, rcPrivateFlag, ViewState("rcId")) Then
                                errWindow.errDebug(Me, objRc.errNumber - vbObjectError, objRc.errDescription, True)
                                Call delBtnSave()
                                mbNewCase = False
                                Exit Sub
                            End If
                            ' With the flag set, the case id is cleared and message 390 is shown,
                            ' so the case is not opened.
                            If rcPrivateFlag = True Then
                                ViewState("rcId") = ""
                                '该表正在被填报、您不能修改或上报！
                                errWindow.errDebug(Me, 390, mRm.GetString("00309"), True)
                                Call delBtnSave()
                                Exit Sub
                            Else
                                ' Only templates with fillMode 1 refuse a case in state 1 that
                                ' another user opened. That user is kept in openBy, and message
                                ' 397 includes rcPrivateReason.
                                If fillModeTp = 1 Then
                                    If rcPrivateState = 1 And rcPrivateOpenBy <> Session("UserId") Then
                                        ViewState("rcId") = ""
                                        '该表已被 用户  调入修改！如要继续修改请通知该用户退回或上报此工作任务，如您调入修改，则原填报人员的修改将被放弃！是否调入修改?
                                        Session("openBy") = rcPrivateOpenBy
                                        errWindow.errDebug(Me, 397, publicCls.rmFunc(mRm.GetString("00232"), rcPrivateReason), True)
                                        Call delBtnSave()
                                        Exit Sub
                                    End If
                                    objRc = Nothing
                                End If
                            End If
                        End If
                        ' Opens the case by id with the read-only state decided above. The chart
                        ' folder sits under the application's parent path.
                        caseOpened = book.OpenCase(CStr(ViewState("rcId")), "", CBool(Session("isReadOnly")), Server.MapPath("..") + "\chart")
                    Else
                        ' A new case is created from the template. mbNewCase later makes
                        ' calFsOnPageLoad evaluate the parameterless and record-fed formulas, and
                        ' it also skips appExpand.
                        caseOpened = book.NewOne(CStr(ViewState("repref")), "C", "")
                        ViewState("wiId") = book.wiId
                        ViewState("wino") = book.wiNo
                        mbNewCase = True
                        Session("clearRcId") = book.rcId
                    End If
                    ' Session("nowRcId") is what calCell and Calculate hand to the calculator as
                    ' RcId, so it must be set before any formula runs.
                    If caseOpened Then
                        TpSpec = book.tpSpec
                        rcSpec = book.rcSpec
                        ActArea = book.actArea
                        lockedArea = book.lockedArea
                        ViewState("taskName") = book.taskName
                        Session("nowRcId") = book.rcId
                        'canUntread And CanSaveTemp
                        If ViewState("wiId") <> "" And Not book.readOnly And Not book.qryOnly Then
                            Dim objXmlTask As MSXML2.IXMLDOMElement
                            objXmlTask = book.myTask
                            Session("CanSaveTempWi") = Not (objXmlTask.getAttribute("flag") = 1)
                            If objXmlTask.attributes.getNamedItem("canUntread") Is Nothing Then
                                Session("CanUntreadWi") = False
                            Else
                                Session("CanUntreadWi") = (objXmlTask.getAttribute("canUntread") = 1)
                            End If
                            objXmlTask = Nothing
                        End If
                    End If
                Catch ex As System.Runtime.InteropServices.COMException
                    errWindow.errDebug(Me, ex.ErrorCode(), ex.Message() + ex.TargetSite.Name(), True)
                    Call delBtnSave()
                    Exit Sub
                End Try
                ' A False result with no exception is reported with the book's own error number
                ' and description.
                If Not caseOpened Then
                    errWindow.errDebug(Me, book.errNumber - vbObjectError, book.ErrDescription, True)
                    Call delBtnSave()
                    Exit Sub
                End If
                ' moFsRoot holds the formulas. When the template has no fs node it is Nothing, and
                ' calCell and Calculate then do nothing.
                moTpXml.LoadXml(TpSpec)
                moTpRoot = moTpXml.DocumentElement()
                moFsRoot = moTpRoot.SelectSingleNode("fs")
                moChartsRoot = moTpRoot.SelectSingleNode("charts")
                moBkRoot = moTpRoot.SelectSingleNode("bk")
                ' Empty pics and links nodes are added when the case lacks them, so later code can
                ' append to moPicRoot and moLinkRoot without checking for Nothing.
                If rcSpec <> "" Then
                    moRcXml.LoadXml((rcSpec))
                    moRcRoot = moRcXml.DocumentElement()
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
                End If
                ' The active area limits the fields. "*" keeps all of them, "" marks every f
                ' element with s=-1, and an XML area marks only the fields whose i has no sh/f
                ' entry under its root. For example, an area listing only i="3" leaves field 3 as
                ' it is and sets s=-1 on all others.
                If ActArea <> "*" Then
                    If ActArea = "" Then
                        Dim xnlF As XmlNodeList = moTpRoot.GetElementsByTagName("f")
                        Dim elmF As XmlElement
                        For Each elmF In xnlF
                            elmF.SetAttribute("s", -1)
                        Next
                    Else
                        Dim actXml As New XmlDocument
                        actXml.LoadXml(ActArea)
                        Dim actRoot As XmlElement = actXml.DocumentElement
                        Dim xnlF As XmlNodeList = moTpRoot.GetElementsByTagName("f")
                        Dim elmF As XmlElement
                        For Each elmF In xnlF
                            If actRoot.SelectNodes("sh/f[@i='" + elmF.GetAttribute("i") + "']").Count = 0 Then elmF.SetAttribute("s", -1)
                        Next
                    End If
                End If
                If lockedArea <> "" Then
                    moLockAreaXml.LoadXml(lockedArea)
                    moLockAreaRoot = moLockAreaXml.DocumentElement
                End If

                ' appExpand runs only for existing cases.
                If Not mbNewCase Then
                    appExpand()
                End If
            End If
            ' The print buttons run client script, and return false stops them from posting back.
            [btnPrint].Attributes.Add("onclick", "javascript:printit();return false;")
            [btnPrintPre].Attributes.Add("onclick", "javascript:printpre();return false;")
            ' When a new case is opened for the same template that lastRepref names, noClear runs
            ' once. Blanking both entries keeps it from running again.
            If Not Session("lastRcXml") Is Nothing And Not Session("lastRepref") Is Nothing AndAlso Not ViewState("repref") Is Nothing Then
                If Session("lastRepref").ToString = ViewState("repref").ToString And mbNewCase Then
                    Call noClear()
                    Session("lastRcXml") = ""
                    Session("lastRepref") = ""
                End If
            End If
            ' Session("rcid") is set only for templates with fm=1, when the case is editable and
            ' opened by the current user.
            If Not moTpRoot Is Nothing Then
                If moTpRoot.GetAttribute("fm") = 1 Then
                    If Not Session("isReadOnly") Then
                        If (Not Session("openBy") Is Nothing) AndAlso Session("openBy") = Session("UserId") Then
                            Session("rcid") = ViewState("rcId")
                        End If
                    End If
                End If
            End If
            If ViewState("wiId") <> "" And Not Session("isReadOnly") Then
                Session("wiId") = ViewState("wiId")
            End If
        End If
        ' Both postbacks and ifBack returns rebuild state from the session. Without a UserId the
        ' page writes a message and Response.End stops the request.
        If IsPostBack Or Request.QueryString("ifBack") = "1" Then
            Session("lastRcXml") = ""
            Session("lastRepref") = ""
            If Session("UserId") Is Nothing Then
                Response.Write(mRm.GetString("00272"))
                Call delBtnSave()
                Response.End()
            End If
            Dim objCalFs As New ESCalculator.calculateFsClass
            Dim sMsgKey As String = System.Configuration.ConfigurationSettings.AppSettings.Item("MessageKey")
            ' The template, case and locked-area XML are restored from the session after
            ' decryption with the MessageKey setting. The same module fields are then set as on
            ' the first load, so the code below does not depend on which path ran.
            If Session("TpXml") <> "" Then
                moTpXml.LoadXml(objCalFs.DecryptMessage(Session("TpXml").ToString(), sMsgKey))
                moTpRoot = moTpXml.DocumentElement()

                moFsRoot = moTpRoot.SelectSingleNode("fs")
                moChartsRoot = moTpRoot.SelectSingleNode("charts")
                moBkRoot = moTpRoot.SelectSingleNode("bk")
                If Session("RcXml") <> "" Then
                    moRcXml.LoadXml(objCalFs.DecryptMessage(Session("RcXml").ToString(), sMsgKey))
                    moRcRoot = moRcXml.DocumentElement()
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
                End If
            End If
            If Session("LockArea") <> "" Then
                moLockAreaXml.LoadXml(objCalFs.DecryptMessage(Session("LockArea").ToString(), sMsgKey))
                moLockAreaRoot = moLockAreaXml.DocumentElement
            End If
        End If

        If Not IsPostBack Then
            ' bindAppRulesGrid receives both variables. The rule steps below run only when either
            ' one is non-empty afterwards.
            bindAppRulesGrid(rcPrivateId, rcPrivateRule)
            If Request.QueryString("ifBack") <> "1" Then
                ' Before rules are applied, the form is built, evaluated and written back to the
                ' case XML. mbRendered then stops makeForm from running a second time below.
                If rcPrivateId <> "" Or rcPrivateRule <> "" Then
                    makeForm()
                    eValGrid(True, False, True)
                    makeRcXml(False, False)
                    mbRendered = True
                End If
                If rcPrivateId <> "" Then
                    AppRules(rcPrivateId, mbRendered)
                End If
                If rcPrivateRule <> "" Then
                    AppRules(rcPrivateRule, mbRendered)
                End If

            End If
            ' The formula panel is shown only when at least one rule is counted in the session.
            If Session("rulesCount") > 0 Then
                PanelFomu.Visible = True
            End If
        End If

        If Not moTpRoot Is Nothing Then
            ' The three eValGrid calls differ only by request kind: first load (True, True, True),
            ' ifBack return (True, True, False) and postback (False, True, False).
            If Not mbRendered Then
                makeForm()

                If Not IsPostBack Then
                    If Request.QueryString("ifBack") <> "1" Then
                        eValGrid(True, True, True)
                    Else
                        eValGrid(True, True, False)
                    End If
                Else
                    eValGrid(False, True, False)
                End If

            End If
            ' Formulas are run only on a real first load, so postbacks and ifBack returns keep the
            ' values already shown. calFsInFld handles msFldLst first, and the case root's eval
            ' attribute is then set to 0.
            If Not IsPostBack And Not Request.QueryString("ifBack") = "1" Then
                If msFldLst <> "" Then
                    calFsInFld(msFldLst)
                    msFldLst = ""
                    moRcRoot.SetAttribute("eval", 0)
                End If
                calFsOnPageLoad(mbNewCase Or mbIsWiStart)
            End If
            ' These steps run on every request once the template is loaded, postbacks included.
            ' Charts are set up only when the template has a charts node.
            getAutoChgByFs()
            getAutoChgByRule()
            AddHandlerForAutoChg()
            setClientFsByXML()
            If Not moChartsRoot Is Nothing Then
                Call setChartsObj(Me, moChartsRoot, moBkRoot, AddressOf refreshChart)
            End If
        End If
        ' A read-only case has its save controls removed. The remaining button setup applies to
        ' editable cases on the first load only.
        If CBool(Session("isReadOnly")) Then
            'readonly
            Call delBtnSave()
        Else
            If Not IsPostBack Then
                If Not ViewState("flag") Is Nothing Then
                    ' Flag Q switches the page to query mode. Save is swapped for Query, every
                    ' item checkbox named C in GridFomu is ticked, and the link, OK and row/column
                    ' add and delete controls are hidden.
                    If ViewState("flag").ToString.Trim() = "Q" Then
                        btnSave.Visible = False
                        btnQry.Visible = True
                        'checked port list
                        If GridFomu.Items.Count > 0 Then
                            Dim GridItem As DataGridItem
                            For Each GridItem In GridFomu.Items
                                If Not GridItem.FindControl("C") Is Nothing Then
                                    CType(GridItem.FindControl("C"), System.Web.UI.HtmlControls.HtmlInputCheckBox).Checked = True
                                End If
                            Next
                        End If
                        'hide port list
                        tdAddLink.Visible = False
                        tdOk.Visible = False
                        btnAddR.Visible = False
                        btnAddC.Visible = False
                        btnDelR.Visible = False
                        btnDelC.Visible = False

                    Else
                        btnQry.Visible = False
                    End If
                Else
                    btnQry.Visible = False
                End If

                ' Temporary save and untread appear only for work items whose save button is still
                ' visible. Each one asks for confirmation, hides itself when confirmed and cancels
                ' the postback when declined.
                If btnSave.Visible And ViewState("wiId") <> "" Then
                    btnSaveTempWi.Visible = Session("CanSaveTempWi")
                    btnUntreadWi.Visible = Session("CanUntreadWi")
                    btnSaveTempWi.Attributes.Add("onclick", "javascript:if(confirm('" + mRm.GetString("00314") + "')){this.style.display = 'none'}else{return false};")
                    btnUntreadWi.Attributes.Add("onclick", "javascript:if(confirm('" + mRm.GetString("00315") + "')){this.style.display = 'none'}else{return false};")
                Else
                    btnSaveTempWi.Visible = False
                    btnUntreadWi.Visible = False
                End If
            End If
        End If
        ' A txtQryType of "0" shows divFew. Any other value shows divMany.
        If txtQryType.Value = "0" Then
            divFew.Style("DISPLAY") = "block"
            divMany.Style("DISPLAY") = "none"
        Else
            divFew.Style("DISPLAY") = "none"
            divMany.Style("DISPLAY") = "block"
        End If
        lblErrDesc.Visible = False
        If Not IsPostBack Then
            If Not moTpRoot Is Nothing Then
                ' Print settings come from the template root on the first load only.
                Call setPrintSet(Me, (moTpRoot))
            End If
        End If
        ' With noCopy=1 and a read-only case, the form blocks the context menu, selection,
        ' copying, cutting and keys. Me.Controls(2) is cast to HtmlForm, so the cast throws when
        ' the page's third control is not the form.
        If miNoCopy = 1 And Session("isReadOnly") Then
            With CType(Me.Controls(2), System.Web.UI.HtmlControls.HtmlForm).Attributes
                .Add("oncontextmenu", "window.event.returnValue=false")
                .Add("onselectstart", "return false")
                .Add("oncopy", "return false")
                .Add("oncut", "return false")
                .Add("onkeydown", "return false")
            End With

            ' Focus moves to the print preview button because keydown is blocked on the form.
            Dim scriptStr As String = "document.all(""btnPrintPre"").focus();"
            Call errWindow.innerScript(Me, scriptStr, "JavaScript", "nocopy", False, 1)
        End If
    End Sub

End Class
End Namespace
