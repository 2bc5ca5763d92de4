' Four code-behind pages for report screens, each loading the shared resource manager from
' Application("RM") in Page_Init and binding resources on first load. rcFrame copies the
' query-string values repref, flag, fldId and fldV into Session, and rcHead reads repref and flag
' back to check access rights, choose the opening client tab and look up the template name.
' rptCond fills the department and user lists, restores earlier conditions from the XML in
' Session("RptCond") and, on query, rebuilds that XML from the form and redirects to
' rptQuery.aspx. ProcStateTree_ only binds resources.
Imports ESWeb.inc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xml = System.Xml

Namespace Appfunc
#Region " rptCond"
Public Class rptCond
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents btnQry As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents tCond As System.Web.UI.WebControls.Table
    Protected WithEvents btnBack As System.Web.UI.HtmlControls.HtmlInputButton

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        ' The resource manager is shared application-wide; when it is missing the error is shown
        ' and Exit Sub also skips the connection lookup below, so thisConn stays unset.
        mRm = Application("RM")
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If

        ' If() returns Session("conn") when present, otherwise a new connInfo, whose Server and
        ' DBName are then what cboBandList connects with.
        thisConn = If(Session("conn"), New connInfo)
    End Sub

#End Region

    Public mRm As Resources.ResourceManager     'create a new RM (for localization)
    Dim thisConn As connInfo

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            If Not mRm Is Nothing Then Page.DataBind()  'bind resource first

            ' Each list gets a leading item built inside cboBandList from resource 00107 (value ""
            ' for departments, -1 for users); the second argument passed here is not read by that
            ' method.
            cboBandList(tCond.FindControl("cbofillDept"), "" & ": " & mRm.GetString("00107"))
            cboBandList(tCond.FindControl("cbofiller"), -1 & ": " & mRm.GetString("00107"))


            ' Saved conditions are applied only after both lists are filled, so the stored
            ' department and user values can be matched against existing items; a null or empty
            ' session value skips the restore.
            If (Not Session("RptCond") Is Nothing) Then
                If (Not Session("RptCond") = "") Then
                    setObjectByXML(Session("RptCond"))
                End If
            End If

        End If
        ' Added on every request, postbacks included, since it sits outside the IsPostBack block.
        tCond.Attributes.Add("style", "margin-top: 20px;border:1px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
    End Sub
    ''' <summary>
    ''' Picks the data source by the control's ID, adds one leading item, then appends one item per
    ''' record with Name as text and Id as value; on a load failure the error is shown and the list
    ''' keeps only the leading item.
    ''' </summary>
    Sub cboBandList(ByRef cbo As WebControls.DropDownList, _
                    Optional ByVal strBlank As String = "", _
                    Optional ByVal val As String = "", _
                    Optional ByVal text As String = "")
        Dim cboItem As ListItem, i As Integer, lCnt As Integer
        Dim objDepts As ESSa.Departments
        Dim objUsers As ESSa.Users
        Select Case cbo.ID
            Case "cbofillDept"
                objDepts = New ESSa.Departments
                objDepts.connect(thisConn.Server, thisConn.DBName)
                cboItem = New ListItem(mRm.GetString("00107"), "")
                cbo.Items.Add(cboItem)
                If Not objDepts.GetAll(-1, "") Then
                    ' The component's error number is offset by vbObjectError before being passed
                    ' as text to errDebug.
                    errWindow.errDebug(Me, CStr(objDepts.errNumber + vbObjectError), objDepts.errDescription, True)
                    objDepts = Nothing
                    Exit Sub
                End If
                i = 0
                lCnt = objDepts.Count
                If lCnt > 0 Then
                    ' The collection is read 1-based, from 1 through Count; when Count is 0 only
                    ' the leading item remains.
                    For i = 1 To lCnt
                        cboItem = New ListItem(objDepts.Item(i).Name, objDepts.Item(i).Id)
                        cbo.Items.Add(cboItem)
                    Next
                End If
                objDepts = Nothing
            Case "cbofiller"
                objUsers = New ESSa.Users
                objUsers.connect(thisConn.Server, thisConn.DBName)
                ' A leading value of -1 means that when nothing else is chosen, newXML saves
                ' <filler>-1</filler>.
                cboItem = New ListItem(mRm.GetString("00107"), -1)
                cbo.Items.Add(cboItem)
                If Not objUsers.GetAll("", 0, False, -1, -1) Then
                    errWindow.errDebug(Me, CStr(objUsers.errNumber + vbObjectError), objUsers.errDescription, True)
                    objUsers = Nothing
                    Exit Sub
                End If
                Dim idx As Integer = 0
                lCnt = objUsers.Count
                If lCnt > 0 Then
                    For i = 1 To lCnt
                        cboItem = New ListItem(objUsers.Item(i).Name, objUsers.Item(i).Id)
                        cbo.Items.Add(cboItem)
                    Next
                End If
                objUsers = Nothing

            Case Else
                ' Any other ID is reported with resource 00108 formatted around the ID, and no
                ' items are added.
                errWindow.errDebug(Me, "-3000", publicCls.rmFunc(mRm.GetString("00108"), cbo.ID), True)

        End Select

    End Sub
    ''' <summary>
    ''' Expects a root element whose children are named after controls: each child's name gets a
    ''' "txt" or "cbo" prefix to find its control, e.g. &lt;repName&gt;abc&lt;/repName&gt; sets
    ''' txtrepName to "abc". Children with other names are ignored, and only XmlException is caught.
    ''' </summary>
    Sub setObjectByXML(ByVal strXML As String)
        Dim xmlDoc As New Xml.XmlDocument
        Dim itm As Xml.XmlNode
        Dim root As Xml.XmlElement
        Dim nodeLength As Integer
        Try
            ' With no resolver, the parser does not fetch DTDs or external entities that the XML
            ' refers to.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.loadXml(strXML)
            root = xmlDoc.documentElement
            nodeLength = root.childNodes.count

            For i As Integer = 0 To nodeLength - 1
                itm = root.childNodes(i)
                With itm
                    Select Case itm.localname
                        Case "repName"
                            CType(tCond.FindControl("txt" & itm.name), System.Web.UI.WebControls.TextBox).text = itm.innerText
                        Case "filler"
                            publicCls.SetDropListValue(tCond.FindControl("cbo" & itm.name), itm.innerText(), "[noText]")
                        Case "fillDept"
                            publicCls.SetDropListValue(tCond.FindControl("cbo" & itm.name), itm.innerText(), "[noText]")
                        Case "fillTime"
                            ' Reads fixed attribute names start and end into txtfillTime1 and
                            ' txtfillTime2, so a saved fillTime restores only if newXML wrote it
                            ' with those attribute names.
                            CType(tCond.FindControl("txt" & itm.name & "1"), System.Web.UI.WebControls.TextBox).text = itm.attributes("start").value
                            CType(tCond.FindControl("txt" & itm.name & "2"), System.Web.UI.WebControls.TextBox).text = itm.attributes("end").value
                        Case "keywords"
                            CType(tCond.FindControl("txt" & itm.name), System.Web.UI.WebControls.TextBox).text = itm.innerText
                    End Select
                End With
            Next
        Catch ex As Xml.XmlException
            ' A malformed string is reported with the parser's line number as the error code.
            errWindow.errDebug(Me, ex.LineNumber, ex.Message, True)
        End Try
    End Sub

    Private Sub btnQry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQry.ServerClick
        ' The XML must be stored before the redirect, because Response.Redirect ends the response
        ' and nothing after it runs.
        newXML()
        Response.Redirect("rptQuery.aspx?ifHasCond=1")
    End Sub
    ''' <summary>
    ''' Hidden fields placed directly in the table cells describe what to save, in the form
    ''' "name.type[.attr1.attr2]", and each value needs at least two dot-separated parts. Type 1
    ''' copies txt&lt;name&gt;, type 2 copies the selected value of cbo&lt;name&gt;, and type 3
    ''' writes txt&lt;name&gt;1 and txt&lt;name&gt;2 into attributes named by parts 3 and 4. For
    ''' example "fillTime.3.start.end" gives &lt;fillTime start="…" end="…"/&gt;.
    ''' </summary>
    Sub newXML()
        Dim xmlDoc As New Xml.XmlDocument
        Dim nd, itm, root As Xml.XmlElement
        Dim arr, o As Object
        Dim objVal, name, str As String
        root = xmlDoc.createElement("Cond")
        'here implemented dynamically increasing without hard code: each control which with start tag as "txt" will be saved};
        For Each row As System.Web.UI.WebControls.TableRow In tCond.Rows
            For Each cell As System.Web.UI.WebControls.TableCell In row.Cells

                For Each o In cell.Controls
                    ' Matching on the lower-cased type name picks out HtmlInputHidden controls
                    ' only; other controls in the cell are skipped, and controls nested deeper
                    ' than a cell's direct children are not visited.
                    str = o.GetType().Name.ToLower

                    Select Case str

                        Case "htmlinputhidden"
                            objVal = CType(o, System.Web.UI.HtmlControls.HtmlInputHidden).Value

                            arr = objVal.split(".")
                            ' Any type code other than 1, 2 or 3 adds nothing to the XML.
                            Select Case arr(1)

                                Case "1"
                                    '  'form objects are text
                                    nd = xmlDoc.createElement(arr(0))
                                    nd.InnerText = CType(tCond.FindControl("txt" & arr(0)), _
                                                        System.Web.UI.WebControls.TextBox).text
                                    root.appendchild(nd)

                                Case "2"
                                    '    'form objects are combo
                                    nd = xmlDoc.createElement(arr(0))
                                    nd.InnerText = CType(tCond.FindControl("cbo" & arr(0)), _
                                                        System.Web.UI.WebControls.DropDownList).selecteditem.value
                                    root.appendchild(nd)

                                Case "3"
                                    '   'form objects are date
                                    nd = xmlDoc.createElement(arr(0))
                                    nd.setAttribute(arr(2), CType(tCond.FindControl("txt" & arr(0) & "1"), _
                                                        System.Web.UI.WebControls.TextBox).text)
                                    nd.setAttribute(arr(3), CType(tCond.FindControl("txt" & arr(0) & "2"), _
                                                        System.Web.UI.WebControls.TextBox).text)
                                    root.appendchild(nd)

                            End Select
                    End Select
                Next
            Next
        Next

        ' root is never appended to xmlDoc, but its OuterXml still gives the whole tree, e.g.
        ' "<Cond><repName>abc</repName><filler>-1</filler></Cond>", which replaces any earlier
        ' conditions.
        Session("RptCond") = root.OuterXml
    End Sub
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.ServerClick
        ' Leaves Session("RptCond") unchanged, so earlier conditions are kept while ifHasCond=0 is
        ' passed on.
        Response.Redirect("rptQuery.aspx?ifHasCond=0")
    End Sub


End Class
#End Region

#Region " rcHead"
Public Class rcHead
    Inherits System.Web.UI.Page
    'add flag var, which is from outer attached url's 'flag' field
    Protected WithEvents btnAdd As System.Web.UI.HtmlControls.HtmlInputButton
    Public mRm As Resources.ResourceManager     'create a new RM (for localization)
    Dim thisConn As connInfo
    Protected WithEvents hidFlag As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidRepRef As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Holds the template name after a successful lookup; it stays "" otherwise and is set before
    ''' the final DataBind.
    ''' </summary>
    Public msRptName As String = ""
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        mRm = Application("RM")
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If

        thisConn = If(Session("conn"), New connInfo)
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim svrACMgr As ESSvr.ACMgr
        Dim svrTemplate As ESSvr.Template
        Dim readAcl, canUpd, canDel As Integer
        Dim str As String
        If Not IsPostBack Then
            ' Without a stored connection the page shows the error, binds resources, hides the add
            ' button and stops before any access or template lookup.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Page.DataBind()     'bind resource
                btnAdd.Visible = False : Exit Sub
            End If
            ' Reset on each first load, so for flag "R" or a failed rights lookup both stay 0.
            Session("canUpd") = 0 : Session("canDel") = 0
            If Session("flag") = "R" Then
                btnAdd.Visible = False
            Else
                ' Hidden by default; shown only when the rights call reports readAcl = 1. The
                ' three Integers start at 0, so if the call leaves them unchanged the button stays
                ' hidden.
                btnAdd.Visible = False
                svrACMgr = New ESSvr.ACMgrClass


                svrACMgr.connect(thisConn.Server, thisConn.DBName)
                If Not svrACMgr.GetUserAclAdv(Session("repref"), thisConn.UserId, readAcl, canUpd, canDel) Then
                    ' A failed rights lookup is reported but processing continues with the current
                    ' values of the three variables.
                    errWindow.errDebug(Me, CStr(svrACMgr.errNumber + vbObjectError), svrACMgr.ErrDescription, True)
                End If
                svrACMgr = Nothing
                If readAcl = 1 Then
                    btnAdd.Visible = True
                End If
                Session("canUpd") = canUpd
                Session("canDel") = canDel
            End If
            'hidden values for client side object
            hidRepRef.value = Session("repref")
            ' Session values are copied into hidden inputs so the client-side script can read
            ' repref and flag.
            hidFlag.Value = Session("flag")


            'if outer access is 'Q', return Query Tab
            str = ""
            ' Only flag "Q" opens tab 2; every other flag, "R" included, opens tab 4.
            If Session("flag") = "Q" Then
                str = "clkMenu(2)"  'query tab..., markup and set focus to cbo
                errWindow.innerScript(Me, str, "JavaScript", "showMsgClientScript", True, 0)
            Else
                'if not 'R' or 'Q', which means other outer access,  set reportContent Tab as initial page
                str = "clkMenu(4)"  'content tab  markup and set focus to cbo
                errWindow.innerScript(Me, str, "JavaScript", "showMsgClientScript", True, 0)
            End If


            svrTemplate = New ESSvr.Template
            svrTemplate.connect(thisConn.Server, thisConn.DBName)
            ' A connect error is shown, but GetOne is still attempted afterwards.
            If svrTemplate.ErrNumber <> 0 Then
                errWindow.errDebug(Me, svrTemplate.ErrNumber, svrTemplate.ErrDescription, True)
            End If
            If Not svrTemplate.GetOne(1, Session("repref")) Then
                'if error occurred,show alert and show the initial page
                errWindow.errDebug(Me, svrTemplate.ErrNumber, svrTemplate.ErrDescription, True)
            Else
                msRptName = svrTemplate.name
            End If
            svrTemplate = Nothing
            ' Keeps msRptName from binding as Nothing when GetOne supplied no name.
            If IsNothing(msRptName) Then msRptName = ""
            Page.DataBind()     'bind resource
        End If
    End Sub
End Class
#End Region

#Region " rcFrame"
Public Class rcFrame
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        mRm = Application("RM")
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If
    End Sub

#End Region

    Public mRm As Resources.ResourceManager     'create a new RM (for localization)

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            ' Missing query values default to repref = "" and flag = "R"; rcHead reads both later.
            If Not Request.QueryString("repref") Is Nothing Then
                Session("repref") = Request.QueryString("repref")
            Else
                Session("repref") = ""
            End If
            If Not Request.QueryString("flag") Is Nothing Then
                Session("flag") = Request.QueryString("flag")
            Else
                Session("flag") = "R"
            End If
            If Not Request.UrlReferrer Is Nothing Then
                If Not Request.UrlReferrer.LocalPath Is Nothing Then
                    ' IndexOf > 0 excludes a match at index 0, but LocalPath starts with "/", so a
                    ' path such as "/ESWeb/left_begin.aspx" returns a positive index and clears
                    ' the stored group field values.
                    If Request.UrlReferrer.LocalPath.IndexOf("left_begin.aspx") > 0 Then
                        Session("grpFldId") = ""
                        Session("grpFldV") = ""
                    End If
                End If
            End If
            ' Runs after the clearing above, so fldId and fldV given in the query string still
            ' take effect even when the referrer is left_begin.aspx.
            If Not Request.QueryString("fldId") Is Nothing Then Session("grpFldId") = Request.QueryString("fldId")
            If Not Request.QueryString("fldV") Is Nothing Then Session("grpFldV") = Request.QueryString("fldV")
            If Not mRm Is Nothing Then Page.DataBind()  'bind resource
        End If
    End Sub
End Class
#End Region

End Namespace

#Region "ProcStateTree"
Public Class ProcStateTree_
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        'Put user code to initialize the page here
        mRm = Application("RM")
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If
    End Sub

#End Region
    Public mRm As Resources.ResourceManager     'create a new RM (for localization)
    ''' <summary>
    ''' Binds only on first load and only when the resource manager was found in Page_Init.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            If Not mRm Is Nothing Then Page.DataBind()  'bind resource first
        End If

    End Sub
End Class

#End Region
