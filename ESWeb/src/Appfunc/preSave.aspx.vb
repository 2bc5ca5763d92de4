Imports System.Xml
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Namespace Appfunc
Public Class preSave
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Working XML document for the case. case_saveBook loads the decrypted case into it, and
    ''' getRcSpec creates its new elements from this same document object so setRcSpec can later
    ''' append them to moRcRoot. After a successful SaveCase it is reloaded with the saved case
    ''' text.
    ''' </summary>
    Dim moRcXml As New XmlDocument
    ''' <summary>
    ''' Root element of moRcXml. It is set only inside case_saveBook, so case_UntreadWi and
    ''' case_saveLast read it only after a save has loaded it.
    ''' </summary>
    Dim moRcRoot As XmlElement
    ''' <summary>
    ''' Connection and user details taken from the session in Page_Init. They supply server,
    ''' database, user id, user name, department and account day to every component call on the
    ''' page.
    ''' </summary>
    Dim thisConn As inc.connInfo
    ''' <summary>
    ''' Entry of mhBookDatas picked by the key stored in ViewState thisBookKey. case_saveLast
    ''' changes its check-in fields and writes it back into the session hashtable.
    ''' </summary>
    Dim thisBookData As inc.bookData
    Dim mhBookDatas As Hashtable
    ''' <summary>
    ''' Template component. It is connected on the first load, loaded by GetOne inside cboBandList,
    ''' and then queried for index flags, tables, cycle, monthBegin, popup and pop-message settings.
    ''' </summary>
    Dim moTmp As New ESSvr.Template
    ''' <summary>
    ''' Filled by GetIndexFlag in setTmpIndex together with miIndexType. miIndexType chooses which
    ''' of optIndex0 to optIndex2 starts checked; a negative value leaves the radios untouched.
    ''' </summary>
    Dim msIndexFlds As String = ""
    Dim miIndexType As Integer
    ''' <summary>
    ''' msTimeDesc and msTimeInfo are written by the TimeCombiner call in timeScope, or read from
    ''' the stored case. Both are mirrored into hidden fields so the client and later post backs see
    ''' the same text.
    ''' </summary>
    Dim msTimeDesc As String = ""
    Dim msTimeInfo As String = ""
    Public mRm As System.Resources.ResourceManager
    ''' <summary>
    ''' Holds the template name after cboBandList loads cboRtId, or an empty string when loading the
    ''' template fails.
    ''' </summary>
    Public msRptName As String = ""
    '
    Dim yy%, hy%, qq%, mm%, hm%, td%
    Dim ww As Date
    Dim dd%, ws%
    '输出变量，待保存
    Dim msRc As String = ""
    ' Web 窗体设计器所必需的
#Region " Web 窗体设计器生成的代码 "

    Protected WithEvents PanelGen As System.Web.UI.WebControls.Panel
    Protected WithEvents PanelIndex As System.Web.UI.WebControls.Panel
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents cboRtId As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtUserName As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboDept As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents optIndex As System.Web.UI.WebControls.RadioButton
    Protected WithEvents RadioButton1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents RadioButton2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtIndex As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtIndexDefault As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkListIndex As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents Dropdownlist1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnSave As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnBack As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtStartDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEndDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents PanelTime As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel0 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel2 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel3 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel4 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel5 As System.Web.UI.WebControls.Panel
    Protected WithEvents cboHy As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtYy2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboMmExt As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtWbegin As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtWend As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtYy4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDd As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboWs As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtTimeDesc As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtYy As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboQq As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMM As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtYy0 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtYy1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboMM2 As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' goBackAtClient sets this hidden input to -1 just before it injects the doCancel client call.
    ''' </summary>
    Protected WithEvents txtOldValue As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents cboMM4 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents optIndex0 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents optIndex1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents optIndex2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents GridlvFld As System.Web.UI.WebControls.DataGrid
    Protected WithEvents GridUser As System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' The hid* inputs carry the cycle settings and every time-unit value to the client script.
    ''' getRcSpec reads the yy to ws values back from them, not from the server fields, so any
    ''' client-side edits are what get saved.
    ''' </summary>
    Protected WithEvents hidCycle As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidMonthBegin As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidAcctDay As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidYy As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidHy As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidQq As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidMm As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidHm As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidTd As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidWw As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidDd As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidWs As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidMsTimeInfo As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidMsTimeDesc As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Set to 1 only when setInterface has bound at least one workflow participant row. getRcSpec
    ''' checks for "1" before it copies chosen user ids into the task XML.
    ''' </summary>
    Protected WithEvents hidMbHasNextTask As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PanelWf As System.Web.UI.WebControls.Panel

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Runs before Page_Load on every request. It fetches the shared resource manager and the
    ''' session connection and book table, which Page_Load then checks.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器需要该方法调用
        InitializeComponent()

        '得到本地区描述语言资源
        mRm = Application("RM")
        ' Without the resource manager no localized text can be produced, so the page reports the
        ' problem and stops initializing.
        If mRm Is Nothing Then
            errWindow.errDebug(Me, -32, "Localized resources were not available." & "<p>" & "Please contact the administrator.", True)
            Exit Sub
        End If
        thisConn = Session("conn")
        '人员自定义排序序列
        mhBookDatas = CType(Session("bookDatas"), Hashtable)
    End Sub
    ''' <summary>
    ''' On the first request this validates the book key, records the query parameters in ViewState,
    ''' builds the interface and client hooks, and then either saves a draft, runs a return, or
    ''' performs an immediate save. Post backs only revalidate the key and reload thisBookData
    ''' before the save button handler runs.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
            Exit Sub
        End If

        Try
            ' The k value is read only on the first request. ViewState then keeps it so post backs
            ' need no query string.
            If Not IsPostBack Then
                ''这些信息在每个子窗体都不变
                If Request.QueryString("k") Is Nothing OrElse Request.QueryString("k") = "" Then
                    errWindow.errDebug(Me, "3859", mRm.GetString("00272"), True)
                    Exit Sub
                End If
                '

                ViewState("thisBookKey") = Request.QueryString("k")
            End If

            ' Checked on every request, post backs included. If the session book table is missing
            ' or no longer holds the key, the page stops before any control reads thisBookData.
            If mhBookDatas Is Nothing OrElse ViewState("thisBookKey") Is Nothing OrElse ViewState("thisBookKey") = "" Then
                errWindow.errDebug(Me, "3859", mRm.GetString("00272"), True)
                Exit Sub
            End If
            If Not mhBookDatas.ContainsKey(ViewState("thisBookKey")) Then
                errWindow.errDebug(Me, "3859", mRm.GetString("00272"), True)
                Exit Sub
            End If
            thisBookData = CType(mhBookDatas(ViewState("thisBookKey")), inc.bookData)
            If Not IsPostBack Then
                ' Clears any next-task XML left from an earlier case, so getRcSpec only sees task
                ' XML produced by this request's setInterface.
                Session("task") = ""
                '得到本地区描述语言资源
                If Not mRm Is Nothing Then
                    Page.DataBind()
                    '
                End If
                ViewState("repref") = Request.QueryString("repref")
                ViewState("rcId") = Request.QueryString("rcId")
                ' wiId, aepUrl and flag are normalized to "" when absent. The later checks compare
                ' against "" rather than Nothing.
                If Not Request.QueryString("wiId") Is Nothing Then
                    ViewState("wiId") = Request.QueryString("wiId")
                Else
                    ViewState("wiId") = ""
                End If
                ViewState("wiNo") = Request.QueryString("wiNo")
                ' The raw query string minus its submit pair becomes the parameter string that
                ' case_saveLast reuses. For example, "k=5&rcId=7&submit=btnSaveTempWi" becomes
                ' "k=5&rcId=7".
                ViewState("para") = Request.ServerVariables("QUERY_STRING")
                ViewState("para") = ViewState("para").replace("&submit=" & Request.QueryString("submit"), "")
                ''枚举展示窗口的保存web组件aepUrl,以便在保存后刷新,默认为空，表示不做为枚举展示窗口
                If Not Request.QueryString("aepUrl") Is Nothing Then
                    ViewState("aepUrl") = Request.QueryString("aepUrl")
                Else
                    ViewState("aepUrl") = ""
                End If
                ''保存后操作：关闭：0，新建：1
                If Not Request.QueryString("flag") Is Nothing Then
                    ViewState("flag") = Request.QueryString("flag")
                Else
                    ViewState("flag") = ""
                End If


                ' The template must be connected before setInterface, because cboBandList calls
                ' moTmp.GetOne through it.
                moTmp.connect(thisConn.Server, thisConn.DBName)
                ViewState("index") = ""
                '设置界面
                Call setInterface()

                '
                Dim i As Integer
                ' Attaches the client year-change handler to txtYy0, txtYy1, txtYy2 and txtYy4;
                ' index 3 is skipped. Each FindControl result is used directly, so every listed
                ' control must exist on the page.
                For i = 0 To 4
                    If i <> 3 Then
                        Dim ctrl As TextBox = Me.FindControl("txtYy" & i.ToString)
                        ctrl.Attributes.Add("language", "vbscript")
                        ctrl.Attributes.Add("onchange", "txtYyupd(" & i.ToString & ")")
                    End If
                Next
                '
                Dim ctrlcbo2 As DropDownList = Me.FindControl("cboMm2")
                ctrlcbo2.Attributes.Add("language", "vbscript")
                ctrlcbo2.Attributes.Add("onchange", "cboMmUpd(2)")
                Dim ctrlcbo4 As DropDownList = Me.FindControl("cboMm4")
                ctrlcbo4.Attributes.Add("language", "vbscript")
                ctrlcbo4.Attributes.Add("onchange", "cboMmUpd(4)")

                ' Each index radio calls optIndexClk with its own number. On the client this
                ' presumably switches which index input is active, matching the enabling done in
                ' setTmpIndex.
                For i = 0 To 2
                    Dim ctrl As RadioButton = Me.FindControl("optIndex" & i.ToString)
                    ctrl.Attributes.Add("language", "vbscript")
                    ctrl.Attributes.Add("onclick", "optIndexClk(" & i.ToString & ")")
                Next
                '有些保存操作需要保存后提示列表
                ViewState("popMsgOnSave") = moTmp.popMsgOnSave
                '

                If Request.QueryString("submit") = "btnSaveTempWi" Then
                    '保存草稿，不写入信息包隐藏域，因为禁用的控件不会提交，点保存按钮应是最后点的，估不必再禁用它
                    For i = 0 To 5
                        CType(PanelGen.FindControl("panel" & i), Panel).Visible = False
                    Next
                    PanelWf.Visible = False
                    hidMbHasNextTask.Value = 0
                    Call case_saveTempWi()
                ElseIf Request.QueryString("submit") = "btnUntreadWi" Then
                    '
                    For i = 0 To 5
                        CType(PanelGen.FindControl("panel" & i), Panel).Visible = False
                    Next
                    PanelWf.Visible = False

                    hidMbHasNextTask.Value = 0
                    Call case_UntreadWi()
                Else
                    ' An ordinary request saves at once only when the template does not ask for a
                    ' popup and no workflow participant panel is showing. Otherwise the user
                    ' confirms with btnSave, which posts back to btnSave_Click.
                    If Not moTmp.ifPopUp And Not PanelWf.Visible Then
                        Call case_save()
                    End If
                End If
            End If
        Catch ex As Exception
            errWindow.errDebug(Me, -852, ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Fills a dropdown according to its ID. cboRtId gets the single template name, and cboDept
    ''' gets every department with val preselected. Any other ID is reported as an error.
    ''' </summary>
    Public Sub cboBandList(ByRef cbo As System.Web.UI.WebControls.DropDownList, _
                Optional ByVal val As String = "", _
                Optional ByVal text As String = "")

        Dim i%
        Dim iCount As Integer
        Dim oNewItem As System.Web.UI.WebControls.ListItem
        Dim desc$ = ""
        '
        Select Case cbo.ID

            Case "cboRtId"
                ' Loading the template here is what later setTmpIndex and initTime rely on. On
                ' failure the list still gets one placeholder item, so dftIndex has a selected
                ' item to read.
                If moTmp.GetOne(1, ViewState("repref")) = False Then
                    msRptName = ""
                    desc = " " & mRm.GetString("00061") '[无]'
                    errWindow.errDebug(Me, moTmp.errNumber - vbObjectError, moTmp.ErrDescription, True)
                Else
                    desc = moTmp.Name
                    msRptName = moTmp.Name
                End If
                cbo.Items.Clear()
                cbo.Items.Add(desc)

            ' Department items are appended with name as text and id as value. The department
            ' collection is 1-based, while the list index is 0-based.
            Case "cboDept"
                Dim depts As ESSa.Departments
                depts = New ESSa.Departments
                depts.connect(thisConn.Server, thisConn.DBName)
                If depts.GetAll(-1, "") = False Then
                    errWindow.errDebug(Me, depts.errNumber - vbObjectError, depts.errDescription, True)
                    depts = Nothing
                    cbo.Items.Clear()
                    cbo.Items.Add(" " & mRm.GetString("00061")) '[无]'
                    Exit Sub
                End If
                '默认显示当前用户的部门
                Dim iSelectedIndex As Integer = 0

                iCount = depts.Count
                If iCount > 0 Then
                    For i = 1 To iCount
                        oNewItem = New System.Web.UI.WebControls.ListItem(depts.Item(i).Name, depts.Item(i).Id)
                        cbo.Items.Add(oNewItem)
                        ' For example, if val equals the id of the third department, then i is 3
                        ' and iSelectedIndex becomes 2. With no match the first department stays
                        ' selected.
                        If CStr(depts.Item(i).Id) = val Then iSelectedIndex = i - 1
                    Next
                    '不需要空白，从0开始，默认就是选择第0项
                    cbo.SelectedIndex = iSelectedIndex
                End If
                depts = Nothing

            ' Reports the unsupported control ID through a resource message formatted with that
            ' ID.
            Case Else
                errWindow.errDebug(Me, "-3000", publicCls.rmFunc(mRm.GetString("00108"), _
                New String() {cbo.ID}), True)
        End Select

        '
    End Sub
    ''' <summary>
    ''' Builds the whole form in a fixed order: template name, index options, department list, time
    ''' values (new or stored case), default index text, index panel state, and finally the workflow
    ''' participant grid when a work item id is present. Any failure hides btnSave and stops further
    ''' setup.
    ''' </summary>
    Public Sub setInterface()
        '设定控件的值
        '从数据库中读取相应信息，如果是新案例，不用读数据库了，用生成的信息
        '设定各控件的可用或不可用

        Call Me.cboBandList(cboRtId)
        Call setTmpIndex() 'calls moTmp.GetIndexFlag, should be after moTmp.GetOne
        Call Me.cboBandList(cboDept, thisConn.User.deptId)
        ' A new case takes its time values from today. An existing case loads them from the stored
        ' record, and if that record cannot be read the page cannot be saved.
        If thisBookData.IsNewCase Then
            Call NewRcInfo()
        Else
            If GetRcInfo() = False Then
                btnSave.Visible = False
                Exit Sub
            End If
        End If
        dftIndex()
        '设定index控件的可用性
        If moTmp.ifUpdIndex = False Then
            publicCls.setPanelDisabled(PanelIndex)
        End If
        If ViewState("wiId") = "" Or ViewState("wiId") Is Nothing Then
            '案例不存在
            PanelWf.Visible = False
        Else
            '保存操作时,如果wiNo>0,即为被退回时,禁用PanelGen
            If ViewState("wiNo") > "0" Then
                publicCls.setPanelDisabled(PanelGen)
                PanelIndex.Visible = False
            End If

            Dim strNextTaskInfo As String = ""
            Dim oBook As New Book.ESBookClass
            Dim oNode As XmlElement
            Dim oNodes As XmlNodeList
            oBook.init(thisConn.UserId, thisConn.ConnId, thisConn.Server, thisConn.DBName, 2, "", "", 2, 0, 0, "")
            Dim iMethod As Integer = -1
            ' Passes the decrypted template and case XML to the book component. It returns the
            ' next-task XML text in strNextTaskInfo and a method code in iMethod.
            If oBook.getNextTask(strNextTaskInfo, ViewState("wiId"), publicCls.Decrypt(thisBookData.TpXml, publicCls.esSec_op.Tpxml), publicCls.Decrypt(thisBookData.RcXml, publicCls.esSec_op.RcXml), iMethod) = False Then
                errWindow.errDebug(Me, oBook.ErrNumber, oBook.ErrDescription, True)
                btnSave.Visible = False
                Exit Sub
            End If
            ' With method 1 the filler is reset to the current user and the department list is
            ' bound again with that user's department.
            If iMethod = 1 Then
                txtUserName.Text = thisConn.UserName
                Call Me.cboBandList(cboDept, thisConn.User.deptId)
            End If
            If strNextTaskInfo.Trim = "" Then
                '无下一步
                PanelWf.Visible = False
            Else
                Dim oDoc As New XmlDocument
                Try
                    ' Invalid next-task XML stops setup and hides the save button, so no save can
                    ' run with a broken task description.
                    oDoc.LoadXml(strNextTaskInfo)
                Catch ex As XmlException

                    errWindow.errDebug(Me, ex.LinePosition, ex.Message, True)
                    btnSave.Visible = False
                    Exit Sub
                End Try
                Dim oRoot As XmlElement = oDoc.DocumentElement
                '按钮信息，授权提交便签页用,将全部参与者改为一次选择
                Session("task") = strNextTaskInfo
                ' Keeps tk nodes whose tr is 0, or whose tr is 1 with AssignInRoleUser equal to 1.
                ' Each kept node becomes one row of the participant grid.
                oNodes = oRoot.SelectNodes("tk[./@tr=0 or (@tr=1 and @AssignInRoleUser=1)]")
                'user grid,
                Dim iUserCount As Integer = oNodes.Count
                If iUserCount = 0 Then
                    PanelWf.Visible = False
                Else
                    ' The four columns are fld0 for the task name and JobIdForSelUser,
                    ' OrgForSelUser and me for the selection rules. GridUser_ItemDataBound reads
                    ' the last three when it builds each popUp call.
                    Dim ds As New DataTable
                    Dim newCol As DataColumn
                    newCol = New DataColumn("fld" & 0)
                    ds.Columns.Add(newCol)
                    '传过去get参与者的择人条件
                    newCol = New DataColumn("JobIdForSelUser")
                    ds.Columns.Add(newCol)
                    newCol = New DataColumn("OrgForSelUser")
                    ds.Columns.Add(newCol)
                    newCol = New DataColumn("me")
                    ds.Columns.Add(newCol)



                    If iUserCount > 0 Then
                        Dim row As DataRow
                        Dim i As Integer
                        For i = 0 To iUserCount - 1
                            row = ds.NewRow
                            oNode = oNodes.Item(i)
                            ' For tr 0 there is no job or organization filter and me comes from
                            ' the node. For other tr values the job id and isSameOrg are passed on
                            ' and me is forced to 1.
                            If oNode.GetAttribute("tr") = "0" Then
                                row("JobIdForSelUser") = ""
                                row("OrgForSelUser") = ""
                                '为了在选人窗口选择时排除自己,自己只重新选自己
                                row("me") = oNode.GetAttribute("me")
                            Else
                                row("JobIdForSelUser") = oNode.GetAttribute("jobid")
                                row("OrgForSelUser") = oNode.GetAttribute("isSameOrg")
                                '只重新选自己
                                row("me") = 1
                            End If
                            row("fld0") = oNode.Attributes("n").Value
                            ds.Rows.Add(row)
                        Next
                    End If
                    Dim grid As DataGrid = GridUser
                    ' Header texts are set for grid columns 0 and 1, so the grid markup must
                    ' define at least two columns.
                    grid.Columns(0).HeaderText = mRm.GetString("00048")
                    grid.Columns(1).HeaderText = mRm.GetString("00149")
                    grid.HeaderStyle.BackColor = System.Drawing.Color.FromName(Application("thBgColor"))
                    grid.DataSource = ds
                    grid.DataBind()
                    grid.Attributes.Add("style", "border:1px;border-top:1px #666 solid;border-right:1px #666 solid;" & _
                             "border-left:1px #666 solid;width:96%;")
                    grid = Nothing
                    ' Marks that participant rows exist. getRcSpec uses this to copy each row's
                    ' chosen user id into the task XML.
                    hidMbHasNextTask.Value = 1
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the template index settings to the index panel and, when tables exist, lists every
    ''' field of style 0 tables in GridlvFld. A failure in GetIndexFlag or GetTables reports the
    ''' error and skips the rest, including the grid.
    ''' </summary>
    Public Sub setTmpIndex()
        Dim ifUpdIndex As Boolean
        With moTmp
            If .GetIndexFlag(miIndexType, msIndexFlds, "") = False Then
                errWindow.errDebug(Me, moTmp.errNumber - vbObjectError, moTmp.ErrDescription, True)
                Exit Sub
            End If
            ' Only type 1 enables the free-text index box, and only type 2 enables the field grid.
            If miIndexType >= 0 Then
                CType(PanelIndex.FindControl("optIndex" & miIndexType), RadioButton).Checked = True
                txtIndex.Enabled = (miIndexType = 1)
                GridlvFld.Enabled = (miIndexType = 2)
            End If

            Dim oTables As ESData.ESTables
            oTables = moTmp.GetTables("", 1, -1, -1)
            ''有没有可用的表
            If oTables Is Nothing Then
                errWindow.errDebug(Me, moTmp.errNumber - vbObjectError, moTmp.ErrDescription, True)
                Exit Sub
            End If
            Dim iTableCount As Integer = oTables.Count()
            ''ODS表的个数为0
            If iTableCount = 0 Then
                CType(PanelIndex.FindControl("optIndex2"), RadioButton).Checked = False
                CType(PanelIndex.FindControl("optIndex2"), RadioButton).Enabled = False
            Else
                ' Column fld0 holds the isIndex flag, fld1 the table name, fld2 the field name and
                ' fld3 the field id. GridlvFld_ItemDataBound ticks each row's checkbox from fld0.
                Dim dsFld As New DataTable
                Dim newCol As DataColumn
                'point_of_Index_colum
                For iCol As Integer = 0 To 3
                    newCol = New DataColumn("fld" & iCol.ToString)
                    dsFld.Columns.Add(newCol)
                Next
                '
                ifUpdIndex = moTmp.ifUpdIndex
                Dim oTable As ESData.ESTable
                Dim oField As ESData.ESField
                '用户获取索引字段的值有效字符串
                Dim sIndex As String = ""
                'condition_input_index
                Dim iFieldCount, irow, iTable As Integer
                For iTable = 1 To iTableCount
                    oTable = oTables.Item(iTable)
                    ' timeTable,serialTable,collectTable
                    If oTable.style = 0 Then
                        iFieldCount = oTable.Fields.Count
                        For irow = 1 To iFieldCount
                            Dim row As DataRow = dsFld.NewRow
                            oField = oTable.Fields.Item(irow)

                            row.Item(0) = oField.isIndex
                            ' When the index cannot be changed, the ids of fields flagged as index
                            ' are joined with commas, for example 12 then 15 gives "12,15". If it
                            ' can be changed, the list stays empty and getRcSpec reads the grid
                            ' checkboxes instead.
                            If ifUpdIndex = False Then
                                If oField.isIndex Then
                                    sIndex = sIndex & IIf(sIndex = "", "", ",") & oField.fldId
                                End If
                            End If
                            row.Item(1) = oTable.Name
                            row.Item(2) = oField.fldName
                            row.Item(3) = oField.fldId
                            oField = Nothing
                            dsFld.Rows.Add(row)

                        Next
                    End If
                Next
                ViewState("index") = sIndex
                '索引信息

                Dim grid As DataGrid = GridlvFld
                ' Only the header texts of columns 1 and 2 are localized here.
                grid.Columns(1).HeaderText = mRm.GetString("00150")
                grid.Columns(2).HeaderText = mRm.GetString("00151")
                grid.HeaderStyle.BackColor = System.Drawing.Color.FromName(Application("thBgColor"))
                grid.DataSource = dsFld
                grid.DataBind()
                grid.Attributes.Add("style", "border:1px;border-top:1px #666 solid;border-right:1px #666 solid;" & _
                         "border-left:1px #666 solid;width:96%;")
                grid = Nothing
            End If
        End With
    End Sub
    ''' <summary>
    ''' Loads an existing case by rcId and fills dates, filler, department, time description and the
    ''' time-unit fields from it. It returns False only when connecting or loading fails;
    ''' setInterface then hides the save button.
    ''' </summary>
    Public Function GetRcInfo() As Boolean
        Dim i%
        Dim oRcSpec As New XmlDocument
        Dim oRcElmt As XmlElement
        Dim oRepCase As New ESSvr.RepCase
        If oRepCase.connect(thisConn.Server, thisConn.DBName) = False Then
            errWindow.errDebug(Me, oRepCase.errNumber - vbObjectError, oRepCase.ErrDescription, True)
            Return False
        End If
        If oRepCase.GetOne(1, ViewState("rcId")) = False Then
            errWindow.errDebug(Me, oRepCase.errNumber - vbObjectError, oRepCase.ErrDescription, True)
            oRepCase = Nothing
            Return False
        End If
        'hide time panel
        For i = 0 To 5
            CType(PanelGen.FindControl("panel" & i), Panel).Visible = False
        Next
        '
        If IsDate(oRepCase.StartTime) Then
            txtStartDate.Text = CDate(oRepCase.StartTime).ToShortDateString
        Else
            txtStartDate.Text = oRepCase.FillTime.ToShortDateString
        End If
        If IsDate(oRepCase.EndTime) Then
            txtEndDate.Text = CDate(oRepCase.EndTime).ToShortDateString
        Else
            txtEndDate.Text = oRepCase.FillTime.ToShortDateString
        End If

        txtUserName.Text = oRepCase.filler
        ' Selects the department the case was filled under, using the helper with the fill
        ' department id.
        publicCls.SetDropListValue(cboDept, "[noVal]", oRepCase.fillDept)
        If IsDate(oRepCase.timeDesc) Then
            msTimeDesc = CDate(oRepCase.timeDesc).ToShortDateString
        Else
            msTimeDesc = oRepCase.timeDesc
        End If
        Panel5.Visible = True
        Dim sTime As String
        Dim x As Date = oRepCase.FillTime
        ' tt is the fill time with its clock part removed. It feeds the fallback time units and
        ' the empty-field defaults below.
        Dim tt As Date = DateSerial(Year(x), Month(x), Day(x))
        sTime = oRepCase.tm
        oRepCase = Nothing
        Try
            ' Parse errors are ignored on purpose, leaving DocumentElement as Nothing. The next
            ' test then takes the fallback branch based on the fill date.
            oRcSpec.LoadXml(sTime)
        Catch ex As XmlException
        End Try


        ' The fallback derives units from the fill date. For month 8, day 23 this gives qq 3, hy
        ' 2, hm (22\15)+1 = 2 and td (22\10)+1 = 3. ws comes from the current hour, not the fill
        ' time.
        If oRcSpec Is Nothing OrElse oRcSpec.DocumentElement Is Nothing OrElse oRcSpec.DocumentElement.GetAttribute("yy") = 0 Then
            yy = tt.Year.ToString
            qq = DatePart(DateInterval.Quarter, tt)
            mm = tt.Month
            If mm <= 6 Then
                hy = 1
            Else
                hy = 2
            End If
            dd = tt.Day
            hm = (dd - 1) \ 15 + 1
            td = (dd - 1) \ 10 + 1
            ws = Today.Hour \ 8
            '周数相对于周一
            ww = ESWeb.inc.pubfunc.getMonday(tt)
        Else
            ' Otherwise every unit comes from the matching attribute of the stored tm element.
            ' Each value is converted implicitly into the typed field.
            oRcElmt = oRcSpec.DocumentElement
            yy = oRcElmt.GetAttribute("yy")
            hy = oRcElmt.GetAttribute("hy")
            qq = oRcElmt.GetAttribute("qq")
            mm = oRcElmt.GetAttribute("mm")
            hm = oRcElmt.GetAttribute("hm")
            td = oRcElmt.GetAttribute("td")
            ww = oRcElmt.GetAttribute("ww")
            dd = oRcElmt.GetAttribute("dd")
            ws = oRcElmt.GetAttribute("ws")
            oRcElmt = Nothing

        End If

        publicCls.setPanelDisabled(Panel5)

        ' Cycle 0 has no time controls, so only the hidden client values are set. Any other cycle
        ' rebuilds the controls through initTime, and its timeScope call then rewrites the start
        ' and end dates from the units.
        If moTmp.cycle = 0 Then
            '客户端脚本所需的变量
            Me.hidYy.Value = yy
            Me.hidHy.Value = hy
            Me.hidQq.Value = qq
            Me.hidMm.Value = mm
            Me.hidHm.Value = hm
            Me.hidTd.Value = td
            Me.hidWw.Value = ww
            Me.hidDd.Value = dd
            Me.hidWs.Value = ws
        Else
            initTime()
        End If
        ' If the start date is still empty after the above, both dates default to the fill date.
        ' The time description default below works the same way.
        If txtStartDate.Text = "" Then
            txtStartDate.Text = tt.ToShortDateString
            txtEndDate.Text = tt.ToShortDateString
        End If
        If msTimeDesc = "" Then msTimeDesc = tt.ToShortDateString
        txtTimeDesc.Text = msTimeDesc
        hidMsTimeDesc.Value = msTimeDesc
        Return True
    End Function
    ''' <summary>
    ''' Sets up a new case: the filler is the current user and every time unit comes from today.
    ''' initTime then builds the matching controls and dates.
    ''' </summary>
    Public Sub NewRcInfo()
        '
        txtUserName.Text = thisConn.UserName
        yy = Today.Year.ToString
        qq = DatePart(DateInterval.Quarter, Today)
        mm = Today.Month.ToString
        If mm <= 6 Then
            hy = 1
        Else
            hy = 2
        End If
        dd = Today.Day.ToString
        ' For example, day 16 gives hm (15\15)+1 = 2 and td (15\10)+1 = 2. Hour 0 to 7 gives ws 0,
        ' 8 to 15 gives 1, and 16 to 23 gives 2.
        hm = (dd - 1) \ 15 + 1
        td = (dd - 1) \ 10 + 1
        ws = Now.Hour \ 8
        ww = ESWeb.inc.pubfunc.getMonday(Today)
        initTime()

    End Sub
    ''' <summary>
    ''' Shows the input panel for the template cycle and preselects it from the time-unit fields.
    ''' Then timeScope computes the period dates and description. Cycles 1 and 2 use Panel0, 3 uses
    ''' Panel1, 4 to 6 use Panel2, 7 uses Panel3, and 8 and 9 use Panel4.
    ''' </summary>
    Public Sub initTime()

        Dim i%
        '时间单元输入：周期，年，下拉月，下拉季，下拉月，下拉2月份
        'cycle:0:none,1:year,2:half year,3:quarter,4:month,5:half month
        '6:ten days,7:week,8:day,9:day part

        For i = 0 To 5
            CType(PanelGen.FindControl("panel" & i), Panel).Visible = False
        Next
        Dim ctrlItem As ListItem
        Dim j%
        Select Case moTmp.cycle

            ' Cycle 0 shows no time input. The dates are set to today after timeScope runs, at the
            ' end of this method.
            Case 0

            Case 1      ''year
                Panel0.Visible = True
                txtYy0.Text = yy
            Case 2      ''half year
                Panel0.Visible = True
                txtYy0.Text = yy
                cboHy.Visible = True
                ctrlItem = New ListItem(mRm.GetString("00130"), 1)
                cboHy.Items.Add(ctrlItem)
                ctrlItem = New ListItem(mRm.GetString("00131"), 2)
                cboHy.Items.Add(ctrlItem)
                '0代表第一项
                cboHy.SelectedIndex = hy - 1
            Case 3      ''quarter
                Panel1.Visible = True
                txtYy1.Text = yy
                ctrlItem = New ListItem(mRm.GetString("00132"), 1)
                cboQq.Items.Add(ctrlItem)
                ctrlItem = New ListItem(mRm.GetString("00133"), 2)
                cboQq.Items.Add(ctrlItem)
                ctrlItem = New ListItem(mRm.GetString("00134"), 3)
                cboQq.Items.Add(ctrlItem)
                ctrlItem = New ListItem(mRm.GetString("00135"), 4)
                cboQq.Items.Add(ctrlItem)

                ' Quarter items carry values 1 to 4, so quarter qq is at list index qq-1.
                cboQq.SelectedIndex = qq - 1
            Case 4      ''month
                Panel2.Visible = True
                txtYy2.Text = yy
                For j = 1 To 12
                    ' Each month item shows the month number followed by a localized suffix, with
                    ' the number itself as its value. Month mm therefore sits at index mm-1.
                    ctrlItem = New ListItem(j & mRm.GetString("00136"), j)
                    cboMM2.Items.Add(ctrlItem)
                Next
                cboMM2.SelectedIndex = mm - 1
            Case 5      ''half month
                Panel2.Visible = True
                txtYy2.Text = yy
                For j = 1 To 12
                    ctrlItem = New ListItem(j & mRm.GetString("00136"), j)
                    cboMM2.Items.Add(ctrlItem)
                Next

                cboMM2.SelectedIndex = mm - 1

                cboMmExt.Visible = True
                ctrlItem = New ListItem(mRm.GetString("00137"), 1)
                cboMmExt.Items.Add(ctrlItem)
                ctrlItem = New ListItem(mRm.GetString("00138"), 2)
                cboMmExt.Items.Add(ctrlItem)
                ''0代表第一项
                cboMmExt.SelectedIndex = hm - 1
            Case 6      ''ten days
                Panel2.Visible = True
                txtYy2.Text = yy
                For j = 1 To 12
                    ctrlItem = New ListItem(j & mRm.GetString("00136"), j)
                    cboMM2.Items.Add(ctrlItem)
                Next

                cboMM2.SelectedIndex = mm - 1

                cboMmExt.Visible = True
                ctrlItem = New ListItem(mRm.GetString("00139"), 1)
                cboMmExt.Items.Add(ctrlItem)
                ctrlItem = New ListItem(mRm.GetString("00140"), 2)
                cboMmExt.Items.Add(ctrlItem)
                ctrlItem = New ListItem(mRm.GetString("00141"), 3)
                cboMmExt.Items.Add(ctrlItem)
                ''0代表第一项
                cboMmExt.SelectedIndex = td - 1

            Case 7      ''week
                Panel3.Visible = True

                txtWbegin.Text = ww
                ' The week always spans seven days, from the stored start date to six days later.
                ' The text box value is parsed back with CDate, so it follows the current
                ' culture's date format.
                txtWend.Text = DateAdd("d", 6, CDate(txtWbegin.Text))
            Case 8      ''day
                Panel4.Visible = True
                txtYy4.Text = yy

                For j = 1 To 12
                    ctrlItem = New ListItem(j & mRm.GetString("00136"), j)
                    cboMM4.Items.Add(ctrlItem)
                Next
                cboMM4.SelectedIndex = mm - 1
                txtDd.Text = dd
                '
            Case 9      ''day part
                Panel4.Visible = True
                txtYy4.Text = yy

                For j = 1 To 12
                    ctrlItem = New ListItem(j & mRm.GetString("00136"), j)
                    cboMM4.Items.Add(ctrlItem)
                Next
                cboMM4.SelectedIndex = mm - 1
                txtDd.Text = dd
                cboWs.Visible = True
                ctrlItem = New ListItem(mRm.GetString("00142"), 1)
                cboWs.Items.Add(ctrlItem)
                ctrlItem = New ListItem(mRm.GetString("00143"), 2)
                cboWs.Items.Add(ctrlItem)
                ctrlItem = New ListItem(mRm.GetString("00144"), 3)
                cboWs.Items.Add(ctrlItem)
                ' ws is already 0-based (hour\8), so it is used directly as the list index, while
                ' the item values are 1 to 3.
                cboWs.SelectedIndex = ws
        End Select
        '
        timeScope()


        ' For cycle 0 the period and description are forced to today after timeScope, replacing
        ' whatever it produced, and the hidden fields are refreshed to match.
        If moTmp.cycle = 0 Then
            txtStartDate.Text = Today.ToShortDateString
            txtEndDate.Text = Today.ToShortDateString
            msTimeDesc = Today.ToShortDateString
            hidMsTimeInfo.Value = msTimeInfo
            hidMsTimeDesc.Value = msTimeDesc
            txtTimeDesc.Text = msTimeDesc
        End If

    End Sub
    ''' <summary>
    ''' Asks TimeCombiner for the period start and end and for the info and description texts, based
    ''' on cycle, month start, account day and the time units. It then mirrors all inputs and
    ''' outputs into hidden fields and refreshes the default index.
    ''' </summary>
    Sub timeScope()
        Dim sStartDate, sEndDate As String
        Try
            Call ESWeb.inc.pubfunc.TimeCombiner(mRm, moTmp.cycle, moTmp.monthBegin, thisConn.AcctDay, yy, hy, qq, mm, hm, td, ww, dd, ws, sStartDate, sEndDate, msTimeInfo, msTimeDesc)
            ' Publishes the cycle, month start and account day so client-side recalculation uses
            ' the same settings as the server.
            hidCycle.Value = CType(moTmp.cycle, Integer)
            hidMonthBegin.Value = CType(moTmp.monthBegin, Integer)
            hidAcctDay.Value = thisConn.AcctDay
            '同步服务器的值到隐藏域，以保持Ajax动作时数据的保存
            hidYy.Value = yy
            hidHy.Value = hy
            hidQq.Value = qq
            hidMm.Value = mm
            hidHm.Value = hm
            hidTd.Value = td
            hidWw.Value = ww
            hidDd.Value = dd
            hidWs.Value = ws
            '
            Me.hidMsTimeInfo.Value = msTimeInfo
            Me.hidMsTimeDesc.Value = msTimeDesc
        Catch ex As Exception   ''exception
            ' A failure is reported, but execution continues. The date boxes then receive whatever
            ' sStartDate and sEndDate hold after the failed call.
            errWindow.errDebug(Me, -1, mRm.GetString("00145") & ex.Message, True)
        End Try

        txtStartDate.Text = sStartDate
        txtEndDate.Text = sEndDate
        ' Refreshed here because the default index text includes msTimeDesc, which the call above
        ' may have changed.
        dftIndex()
    End Sub
    ''' <summary>
    ''' Builds the default index text as template name, time description, department name and
    ''' filler, joined by commas. Both dropdowns must have a selected item when this runs.
    ''' </summary>
    Sub dftIndex()

        txtIndexDefault.Text = Me.cboRtId.SelectedItem.Text _
        & "," & msTimeDesc _
        & "," & Me.cboDept.SelectedItem.Text _
         & "," & txtUserName.Text

    End Sub

    ''' <summary>
    ''' Runs on a post back when the user confirms. It performs the same full save that Page_Load
    ''' otherwise runs directly.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.ServerClick
        Call Me.case_save()

    End Sub


    ''' <summary>
    ''' Decrypts the book's case XML, merges in the instance element via setRcSpec, and sends
    ''' template and case to SaveCase. updId and savePrompt come back ByRef from SaveCase. When the
    ''' book holds no case XML, nothing is saved and False is returned without a message.
    ''' </summary>
    Private Function case_saveBook(ByVal oInfo As XmlElement, Optional ByVal saveTempWi As Boolean = False, Optional ByRef updId As String = "", Optional ByRef savePrompt As String = "") As Boolean
        Dim oBook As Book.ESBook
        Dim bRetVal As Boolean = False
        If thisBookData.RcXml Is Nothing Then

        Else
            ''for exporting xml
            Session("lastRcXml") = thisBookData.RcXml
            Session("lastRepref") = ViewState("repref")
            moRcXml.LoadXml(publicCls.Decrypt(thisBookData.RcXml, publicCls.esSec_op.RcXml))
            moRcRoot = moRcXml.DocumentElement

            ' Must run after moRcRoot is loaded, because setRcSpec reads field values from it and
            ' inserts oInfo under it.
            Call setRcSpec(oInfo)
            oBook = New Book.ESBook
            oBook.init(thisConn.UserId, thisConn.ConnId, thisConn.Server, thisConn.DBName, 2, "", "", 2, 0, 0, "")
            msRc = moRcRoot.OuterXml
            If oBook.SaveCase(publicCls.Decrypt(thisBookData.TpXml, publicCls.esSec_op.Tpxml), msRc, "", saveTempWi, updId, savePrompt) = False Then
                errWindow.errDebug(Me, oBook.ErrNumber - vbObjectError, oBook.ErrDescription, True)
                bRetVal = False
            Else
                ' Reloading from msRc makes moRcRoot the saved state. case_saveLast reads its i
                ' attribute from there.
                moRcXml.LoadXml(msRc)
                moRcRoot = moRcXml.DocumentElement
                bRetVal = True
            End If
        End If
        Return bRetVal

    End Function

    ''' <summary>
    ''' Full save: builds the instance with workflow user choices, saves it, and passes updId and
    ''' the save prompt to case_saveLast for the client response.
    ''' </summary>
    Private Sub case_save()
        Try
            Dim oInfo As XmlElement
            Dim updId As String = ""
            Dim savePrompt As String = ""

            oInfo = (Me.getRcSpec)
            If Me.case_saveBook(oInfo, , updId, savePrompt) = False Then Exit Sub

            Call case_saveLast("", updId, savePrompt)
        Catch ex As Exception
            errWindow.errDebug(Me, -852, ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Draft save: the instance is built without task or participant data and saved with the draft
    ''' flag. Any failure sends the client back to the previous page instead of showing the save
    ''' result.
    ''' </summary>
    Private Sub case_saveTempWi()
        Try
            Dim oInfo As XmlElement
            oInfo = (Me.getRcSpec(True))
            If Me.case_saveBook(oInfo, True) = False Then
                '退回前页
                Me.goBackAtClient()
                Exit Sub
            End If

        Catch ex As Exception
            errWindow.errDebug(Me, -852, ex.Message, True)
            '退回前页
            Me.goBackAtClient()
            Exit Sub
        End Try
        Call case_saveLast(mRm.GetString("00316"))
    End Sub
    ''' <summary>
    ''' Returns a work item: load it, check it in, confirm it can be redone, save the case as a
    ''' draft, check it in again, record the operation, and ask the manager to redo the item. Any
    ''' failure jumps to exit1, which checks the item back out if it was checked in and sends the
    ''' client back.
    ''' </summary>
    Private Sub case_UntreadWi()
        '回退
        Dim bNeedCheckOutWi As Boolean = False
        Dim wi As New ESSvr.workItem
        Dim wiId As String = ViewState("wiId")
        Dim oReDoReturnInfor As String
        Dim isWiCanDo As Boolean
        Dim iUserCanDoMe As Integer
        Dim oRepo As ADODB.Connection
        Dim oInfo As XmlElement

        Try
            wi.connect(thisConn.Server, thisConn.DBName)
            If wi.GetOne(wiId, Nothing) = False Then
                errWindow.errDebug(Me, wi.errNumber, wi.ErrDescription, True)
                GoTo exit1
            End If
            ' The previous work item reference is kept as the target of the return and written
            ' into the operation XML below.
            oReDoReturnInfor = wi.prevWi

            If wi.checkIn(wiId, True) = False Then
                errWindow.errDebug(Me, wi.errNumber, wi.ErrDescription, True)
                GoTo exit1
            End If
            ' From here on, a failure must undo the check-in, so exit1 checks the item out again.
            bNeedCheckOutWi = True

            '检入该窗后就在此通过，因为如果检入失败老用户收回，哪时用户将检入当前窗口，其它操作就不用处理
            If wi.canReDo(oReDoReturnInfor, oRepo, False, isWiCanDo, iUserCanDoMe) = False Then
                errWindow.errDebug(Me, wi.errNumber, wi.ErrDescription, True)
                GoTo exit1
            End If
            ' The case is saved as a draft before the item is redone, so the returned item carries
            ' the current edits.
            oInfo = Me.getRcSpec(True)
            If Me.case_saveBook(oInfo, True) = False Then
                GoTo exit1
            End If

            If wi.checkIn(wiId, True) = False Then
                errWindow.errDebug(Me, wi.errNumber, wi.ErrDescription, True)
                GoTo exit1
            End If
            '
            'actionOpera - 用来记录到工作流系统中的用户操作信息
            Dim oGoOpera As XmlElement
            Dim oGoOperaRoot As XmlElement
            ' The session operation element is changed in place. oGoOperaRoot is only a second
            ' reference to it, so the attributes set below appear in oGoOpera.OuterXml.
            oGoOpera = Session("goOp")
            oGoOperaRoot = oGoOpera
            oGoOperaRoot.SetAttribute("t", 35)
            oGoOperaRoot.SetAttribute("wi", oReDoReturnInfor)
            oGoOperaRoot = Nothing

            Dim oESmgr As New ESSvr.ESMgr
            oESmgr.connect(thisConn.Server, thisConn.DBName, "")
            ' Sends the operation XML together with the d node of the just-saved case, which is
            ' taken from moRcRoot as reloaded by case_saveBook.
            If oESmgr.reDoWorkItem(oGoOpera.OuterXml, False, True, True, moRcRoot.SelectSingleNode("d").OuterXml, "") = False Then
                errWindow.errDebug(Me, oESmgr.errNumber, oESmgr.ErrDescription, True)
                oESmgr = Nothing
                GoTo exit1
            End If
            oESmgr = Nothing
        Catch ex As Exception
            errWindow.errDebug(Me, -852, ex.Message, True)
            GoTo exit1
        End Try

        ' Success path: show the result with its localized message and leave before the exit1
        ' clean-up.
        case_saveLast(mRm.GetString("00317"))
        wi = Nothing
        Exit Sub
exit1:

        If bNeedCheckOutWi Then wi.CheckOut(thisConn.UserId, wiId)
        goBackAtClient()
        wi = Nothing
    End Sub

    ''' <summary>
    ''' Chooses the user message, removes one-time parameters from the stored query string, injects
    ''' the client script that reports the save and navigates, then updates the book entry in the
    ''' session and checks the book in. The script branch depends on the outer login flag, updId,
    ''' new-case status, aepUrl and popMsgOnSave.
    ''' </summary>
    Private Sub case_saveLast(Optional ByVal msg As String = "", Optional ByVal updId As String = "", Optional ByVal savePrompt As String = "")

        ''close this window,refresh opener,alerm msg(if this case need _
        ' keep in future)
        Dim strPara As String = ""
        ' A prompt returned by SaveCase replaces any message. Without either, the default
        ' localized success text is used.
        If savePrompt = "" Then
            If msg = "" Then msg = mRm.GetString("00146") '"案例已保存成功，请继续编辑其它信息或者关闭窗口。"
            msg = msg
        Else
            msg = savePrompt
        End If

        Dim sScript As String = ""
        strPara = ViewState("para")

        ' work here for removing "ifBack=1" for the frist time in preSave,
        'but next preSave will again has this prompt
        strPara = strPara.Replace("&ifBack=1", "")
        strPara = strPara.Replace("ifBack=1", "")
        strPara = strPara.Replace("&wiId=" & ViewState("wiId"), "")
        strPara = strPara.Replace("&wiNo=" & ViewState("wiNo"), "")
        ''repref in being session when reporting
        If Session("repref") = "" Then
            strPara = strPara.Replace("&repref=" & ViewState("repref"), "")
            strPara = strPara.Replace("repref=" & ViewState("repref"), "")
        End If
        If Left(strPara, 1) = "&" Then strPara = Mid(strPara, 2)
        '
        If ViewState("popMsgOnSave") Is Nothing Then ViewState("popMsgOnSave") = True
        Dim ifDiredSaved As Boolean = True

        If thisBookData.IsNewCase AndAlso ViewState("popMsgOnSave") Then
            Session("lastRepref") = ViewState("repref")
            ifDiredSaved = False
        End If
        '
        Dim strLoginState As String = Session("OuterLoginState")
        Session("OuterLoginState") = Nothing
        'js not support like c# 
        msg = HttpUtility.HtmlEncode(msg).Replace(vbCrLf, "<br>"). _
        Replace(" ", "&nbsp;").Replace(vbLf, "<br>"). _
        Replace(vbCrLf, "<br>").Replace(vbCr, "<br>")

        ' Collapses any run of breaks, so "a<br><br><br>b" becomes "a<br>b".
        While InStr(msg, "<br><br>") > 0
            msg = msg.Replace("<br><br>", "<br>")
        End While

        Dim ifCloseBookOnSave As Boolean = True
        ' For an outer login, only new cases not saved from saveByXl.aspx get a script. Value 0
        ' hides save and calls handleSaveOut; value 1 adds the continue prompt and points the main
        ' frame at a new-case URL.
        If strLoginState = "1" Then
            If thisBookData.IsNewCase And (ViewState("aepUrl") <> "saveByXl.aspx") Then
                If ViewState("popMsgOnSave") = 0 Then
                    btnSave.Visible = False
                    sScript &= "parent.handleSaveOut();" & vbCrLf
                ElseIf ViewState("popMsgOnSave") = 1 Then
                    msg &= "<br>" & mRm.GetString("00148")
                    strPara &= "&op=newCase"
                    strPara &= "&repref=" & ViewState("repref")
                    sScript &= "parent.handleSaveResponse(""" _
            & "../index.aspx"",""" _
            & msg & """" _
            & ",""""" _
            & ",""" _
            & jsString("../Main/Framemain.aspx?" & strPara) & """" _
            & ");" & vbCrLf

                End If
            End If
        Else
            'from browse,editiable at user table
            If updId <> "" Then
                'viewRepSpec.aspx and wfDiag check-in the current report_case',save and continue to preSave
                sScript &= "parent.handleSaveResponse(""" & jsString(Server.UrlDecode(ViewState("aepUrl")) _
        & "?" & strPara) _
        & """,""" & msg & """" _
        & ",""" & updId _
        & """);" & vbCrLf
            Else
                'from treeview,editiable at user table
                '
                ' if popup window:fast input cases again and again
                If thisBookData.IsNewCase And ViewState("aepUrl") <> "saveByXl.aspx" And ViewState("popMsgOnSave") Then
                    Dim doc As New XmlDocument
                    doc.LoadXml(publicCls.Decrypt(thisBookData.TpXml, publicCls.esSec_op.Tpxml))
                    Dim root As XmlElement = doc.DocumentElement
                    Dim iPopPrint As Integer = root.GetAttribute("popprint")
                    Dim bCanPrint As Boolean = Session("canPrintCase")
                    If bCanPrint And iPopPrint <> 0 Then
                        ' Printing keeps the book open, so checkInAtLeave is told not to close it.
                        ifCloseBookOnSave = False
                        msg &= "<br>" & mRm.GetString("00148")
                        sScript &= "parent.OpenPrint(""" _
                & jsString(Server.UrlDecode(ViewState("aepUrl")) _
                & "?" & strPara) & """,""" & msg & """" _
                & ",""""" _
                & ",""" & jsString("main.aspx?" & strPara) & """" _
                & ",""" & iPopPrint _
                & """);" & vbCrLf
                    Else
                        msg &= "<br>" & mRm.GetString("00148")
                        sScript &= "parent.handleSaveResponse(""" _
                & jsString(Server.UrlDecode(ViewState("aepUrl")) _
                & "?" & strPara) & """,""" & msg & """" _
                & ",""""" _
                & ",""" & jsString("main.aspx?" & strPara) _
                & """" _
                & ");" & vbCrLf
                    End If

                Else
                    ' Otherwise the opener at aepUrl is simply refreshed with the message.
                    sScript &= "parent.handleSaveResponse(""" & jsString(Server.UrlDecode(ViewState("aepUrl")) _
                    & "?" & strPara) _
                    & """,""" & msg _
                    & """);" & vbCrLf

                End If
            End If
        End If

        errWindow.innerScript(Me, sScript, "javascript", "poplist", True, 0)
        ' The saved case's i attribute becomes the id to check in when the book is left. The
        ' updated entry is then written back into the session hashtable.
        thisBookData.RcIdNeedClearId = ""
        thisBookData.RcIdNeedCheckIn = moRcRoot.GetAttribute("i")
        mhBookDatas(ViewState("thisBookKey")) = thisBookData '更新session中的数据
        Session("bookDatas") = mhBookDatas

        publicCls.checkInAtLeave(Me, ViewState("thisBookKey"), ifCloseBookOnSave)

    End Sub
    ''' <summary>
    ''' Marks the form as cancelled and injects the client doCancel call, which returns to the
    ''' previous page.
    ''' </summary>
    Private Sub goBackAtClient()
        '退回前页并且在前页弹出不能操作提示
        Me.txtOldValue.Value = -1
        errWindow.innerScript(Me, "doCancel();", "JavaScript", "doCancel", False, 1)
    End Sub

    Private Function jsString(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder
        Dim c As Char
        For Each c In s
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case """"c
                    sb.Append("\""")
                Case "'"c
                    sb.Append("\'")
                Case Else
                    If AscW(c) < 32 OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c Then
                        sb.Append("\u" & AscW(c).ToString("x4"))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds the i element for the case from the form: filler, department, a tm child with the
    ''' hidden time values, dates and description, and an idx child with the index type and text.
    ''' Unless saveTemp is set, it also adds the next-task XML with the chosen user ids.
    ''' </summary>
    Private Function getRcSpec(Optional ByVal saveTemp As Boolean = False) As XmlElement
        Dim i As Integer
        ''取得时间描述，时间信息串
        Dim oTime, oNewNode, oInstnce As XmlElement
        Dim iRadio As Integer
        Dim sIndex As String = ""
        oInstnce = moRcXml.CreateElement("i")
        With oInstnce
            .SetAttribute("fu", thisConn.UserId)
            .SetAttribute("fun", thisConn.UserName)
            .SetAttribute("fd", cboDept.SelectedItem.Value)
            .SetAttribute("fn", "")

        End With
        oTime = moRcXml.CreateElement("tm")
        oInstnce.AppendChild(oTime)
        With oTime

            .SetAttribute("yy", hidYy.Value)
            .SetAttribute("hy", hidHy.Value)
            .SetAttribute("qq", hidQq.Value)
            .SetAttribute("mm", hidMm.Value)
            .SetAttribute("hm", hidHm.Value)
            .SetAttribute("td", hidTd.Value)
            .SetAttribute("ww", hidWw.Value)
            .SetAttribute("dd", hidDd.Value)
            .SetAttribute("ws", hidWs.Value)
            '写两次
            .SetAttribute("starttime", txtStartDate.Text)
            .SetAttribute("endtime", txtEndDate.Text)
            '案例提交时再向server.request取隐藏域的值
            .InnerText = hidMsTimeDesc.Value
        End With
        oNewNode = moRcXml.CreateElement("idx")
        ' The first checked radio sets the index type. If none is checked, iRadio keeps its
        ' default of 0, the default-text index.
        For i = 0 To 2
            Dim obj As RadioButton = PanelIndex.FindControl("optIndex" & i.ToString)
            If obj.Checked = True Then
                iRadio = i
                Exit For
            End If
        Next
        oNewNode.SetAttribute("t", iRadio)
        oInstnce.AppendChild(oNewNode)
        If iRadio = 0 Then
            sIndex = txtIndexDefault.Text
        ElseIf iRadio = 1 Then
            sIndex = txtIndex.Text
        Else
            ' Type 2 prefers the fixed field list from setTmpIndex. Otherwise the ids of checked
            ' grid rows are joined, so checked rows with ids 4 and 9 give "4,9". setRcSpec later
            ' turns these ids into field values.
            If Not ViewState("index") Is Nothing AndAlso ViewState("index") <> "" Then
                sIndex = ViewState("index")
            Else
                ''ViewState("index")=Nothing发生在未点击case_query,弹出窗口中添加参与者
                For i = 0 To GridlvFld.Items.Count - 1
                    If CType(GridlvFld.Items(i).FindControl("C"), HtmlInputCheckBox).Checked Then
                        If sIndex = "" Then
                            sIndex = CType(GridlvFld.Items(i).FindControl("lblFldId"), Label).Text
                        Else
                            sIndex = sIndex & "," & CType(GridlvFld.Items(i).FindControl("lblFldId"), Label).Text
                        End If
                    End If
                Next
            End If
        End If
        oNewNode.InnerText = sIndex
        oInstnce.AppendChild(oNewNode)
        ' Drafts and returns stop here, so no task or participant data is attached.
        If saveTemp Then
            Return oInstnce
        End If
        ''user's info and task info
        Dim sTask As String = ""
        Dim userNode As XmlElement

        If Not ViewState("wiId") Is Nothing AndAlso ViewState("wiId") <> "" Then
            ''handle select_user module

            sTask = Session("task")
            ''Put the oRcRoot into the initial TASK XML
            If sTask <> "" Then
                ''if no,maybe it is the redo situation
                Try
                    ' Loading the task text replaces moRcXml's content. Elements already created
                    ' from it still belong to the same document object, so they can still be
                    ' appended.
                    moRcXml.LoadXml(sTask)
                Catch ex As XmlException
                    errWindow.errDebug(Me, ex.LinePosition, ex.Message, True)

                End Try
                'if taskXml is empty,may be xml format is wrongful
                userNode = moRcXml.DocumentElement
                If Not userNode Is Nothing Then oInstnce.AppendChild(userNode)

            End If
        End If
        If hidMbHasNextTask.Value = "1" Then

            ''in task,userNode is users node.next version will put group/step node

            For i = 0 To GridUser.Items.Count - 1
                ' Each grid row's name is matched to the tk node with the same n attribute, and
                ' that node receives the user id picked in the row's hidden input.
                Dim atk As XmlElement = userNode.SelectSingleNode("tk[./@n='" & CType(GridUser.Items(i).FindControl("lblName"), Label).Text & "']")
                ''tk can be nothing ,concurrent modify,but no effect at present
                If Not atk Is Nothing Then atk.SetAttribute("uid", CType(GridUser.Items(i).FindControl("txtUser"), HtmlInputHidden).Value)
            Next
        End If

        Return oInstnce
    End Function
    ''' <summary>
    ''' Adds oInfo to the case root. When the index type is 2, the idx text is first replaced: each
    ''' field id becomes that field's value from the case data. The result is True in every case.
    ''' </summary>
    Public Function setRcSpec(ByVal oInfo As XmlElement) As Boolean
        Dim i, iCount As Integer
        Dim oNode, sUserNode As XmlElement
        Dim vFields As Object
        Dim oField As String
        Dim sIndexValue As String = ""
        sUserNode = oInfo.SelectSingleNode("idx")
        If Not sUserNode Is Nothing Then
            If sUserNode.GetAttribute("t") = 2 Then
                oField = sUserNode.InnerText
                If oField <> "" Then
                    vFields = Split(oField, ",")
                    iCount = UBound(vFields)
                    For i = 0 To iCount
                        ' The id is placed unquoted in the XPath, and the first matching field
                        ' anywhere under d/t/r is used. Ids with no matching field add nothing.
                        oNode = moRcRoot.SelectSingleNode("d/t/r/f[./@i=" & vFields(i) & "]")
                        If Not oNode Is Nothing Then
                            Dim sValue As Object = oNode.GetAttribute("v")

                            ' A numeric value of a field whose bt is 3 is turned into a date
                            ' before joining. For example, ids "4,9" with values 100 and a numeric
                            ' date give "100," followed by the date.
                            If CDbl(oNode.GetAttribute("bt")) = 3 And IsNumeric(sValue) = True Then
                                sValue = publicCls.numToDate(sValue)
                            End If
                            sIndexValue = sIndexValue & "," & sValue
                        End If
                    Next
                End If
                If sIndexValue <> "" Then sIndexValue = Mid(sIndexValue, 2)
                sUserNode.InnerText = sIndexValue
            End If
        End If
        ' An existing i element is replaced; otherwise oInfo is appended. Either way the case ends
        ' up with one instance element, the one just built.
        sUserNode = moRcRoot.SelectSingleNode("i")
        If sUserNode Is Nothing Then
            moRcRoot.AppendChild(oInfo)
        Else
            moRcRoot.ReplaceChild(oInfo, sUserNode)
        End If
        Return True
    End Function
    ''' <summary>
    ''' For each data row, wires the row's select button to the client popUp call. The call passes
    ''' the hidden user-id input, the name box and the job, organization and me values stored by
    ''' setInterface. Rows without a txtUser control, such as the header, are skipped.
    ''' </summary>
    Private Sub GridUser_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles GridUser.ItemDataBound
        'set value checkbox by ds value
        If e.Item.FindControl("txtUser") Is Nothing Then Exit Sub
        Dim hidUserId As HtmlInputHidden = CType(e.Item.FindControl("txtUser"), HtmlInputHidden)
        Dim txtUserName As TextBox = CType(e.Item.FindControl("txtUserName"), TextBox)
        Dim strCoreScript As String = "javascript:var a=popUp(document.all(""" & hidUserId.ClientID & """).value, """ _
        & hidUserId.ClientID & """, """ _
        & txtUserName.ClientID & """,""" _
        & e.Item.DataItem("JobIdForSelUser") _
        & """,""" & e.Item.DataItem("OrgForSelUser") _
        & """,""" & e.Item.DataItem("me") _
        & """);"
        '如果不return false,对于<input type="button">还可以，
        '对于<button type="button">还是会提交

        ''due to popUp can return event then the form post back,
        '  (form1.onsubmit) stops this trick ,but not always work
        CType(e.Item.FindControl("btnSelect"), System.Web.UI.HtmlControls.HtmlInputButton).Attributes.Add("onclick", strCoreScript)

    End Sub
    ''' <summary>
    ''' Ticks each data row's checkbox when its fld0 value (the field's isIndex flag) is true. Rows
    ''' without a data item are skipped.
    ''' </summary>
    Private Sub GridlvFld_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles GridlvFld.ItemDataBound
        If e.Item.DataItem Is Nothing Then Exit Sub
        ' myCheck_checkbox
        If e.Item.ItemType = ListItemType.Item _
                    Or e.Item.ItemType = ListItemType.AlternatingItem _
                Or e.Item.ItemType = ListItemType.SelectedItem Then
            If e.Item.DataItem("fld0") Then
                CType(e.Item.FindControl("C"), HtmlInputCheckBox).Checked = True
            Else
                CType(e.Item.FindControl("C"), HtmlInputCheckBox).Checked = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops the template reference at the end of every request. moTmp is recreated with the page
    ''' on the next request.
    ''' </summary>
    Private Sub Page_Unload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        moTmp = Nothing
    End Sub
End Class
End Namespace
