' Lets the signed-in user, identified by the session connection info, view, edit, save and revoke
' their current agent delegation. A delegation is a list of agent users, each with a scope choice
' and a set of templates, plus a begin date, an optional end date and a style flag. On first load
' the stored setting is read, its XML of agent users becomes grid rows, and the row data is copied
' into hidden comma-separated text boxes (department names and IDs, agent names and IDs) and a
' pipe-separated template box. Later postbacks rebuild the grid from those text boxes rather than
' the database, so adding templates or deleting rows only edits the boxes until btn_save turns the
' grid back into XML and saves it. Two calendar popups fill the begin and end date boxes.
Imports System.Diagnostics
Imports System.Collections
Imports System.ComponentModel
Imports System.Drawing
Imports System.Data
Imports System.Data.SqlClient

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Text

Imports System.Xml
Imports System.Resources


Public Class Agentset
    Inherits System.Web.UI.Page

    ' Localized resource manager value have been declared here. 
    Public mRm As ResourceManager
    ''' <summary>
    ''' Data-access object for the current user's agent setting. It must be connected before each
    ''' use, so every method here calls connect first.
    ''' </summary>
    Private Agentstyle As New ESSvr.AgentSet
    Private thisConn As inc.connInfo
    Private thisstyle As inc.styleInfo
    Private Uuser As New ESSa.User
    Private turnflag As String = ""
    ''' <summary>
    ''' Template lookup object, used to turn template IDs into names and names back into IDs.
    ''' </summary>
    Private AgentTemplate As New ESSvr.Template
    ''' <summary>
    ''' Department lookup, used only to resolve department names to IDs while building the first
    ''' grid.
    ''' </summary>
    Private depart As New ESSa.Department
    Private KeyNameStyle As inc.esKeyNameForGet
    Private TmpsName As New ArrayList
    ''' <summary>
    ''' Comma-joined strings filled by CreateDataSource(0) during the first load. Page_Load then
    ''' copies them into the hidden text boxes, which carry the list from one postback to the next.
    ''' TmpsNamestr is instead built from the grid's template column.
    ''' </summary>
    Private deptIDstr, agentIDstr, deptNamestr, agentNamestr, TmpsNamestr As String
    Private Tmps As New ArrayList

    'This node is required by the Web Form Designer.
    'Don't modify it using code editor.
    Private designerPlaceholderDeclaration As System.Object

    'This line is required by Web Forms Designer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents dbGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btn_save As System.Web.UI.WebControls.Button
    Protected WithEvents btnAdd As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents Ndate As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents tb_beginDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_endDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents cld_Edate As System.Web.UI.WebControls.Calendar
    Protected WithEvents cld_Ndate As System.Web.UI.WebControls.Calendar
    Protected WithEvents Edate As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents rdo_Yes As System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdo_No As System.Web.UI.WebControls.RadioButton
    Protected WithEvents OK1 As System.Web.UI.WebControls.Button
    Protected WithEvents OK2 As System.Web.UI.WebControls.Button
    Protected WithEvents tb_Tmps As System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_deptId As System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_agentId As System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_deptN As System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_agentN As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddUser As System.Web.UI.WebControls.LinkButton
    Protected WithEvents tb_set As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tb_TmpsId As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddTmps As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Cancel1 As System.Web.UI.WebControls.Button
    Protected WithEvents Cancel2 As System.Web.UI.WebControls.Button
    Protected WithEvents tbn_revoke As System.Web.UI.WebControls.Button
    Protected WithEvents bt_Tmps As System.Web.UI.WebControls.Button

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ' The resource manager is shared through application state. Every user-visible string on
        ' the page comes from it by numeric key, so a missing one stops the page here.
        mRm = Application("RM")

        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If

        ' Connection info holds Server, DBName and UserId. Every data call on this page depends on
        ' it.
        thisConn = Session("conn")
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            If Not (mRm Is Nothing) Then
                ' Binds page-level data expressions only when resources exist, because bound
                ' expressions may read mRm.
                Page.DataBind()
            End If

            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Exit Sub
            End If

            ' Order matters: LoadDisp fills dates and radios from the stored setting, then
            ' showGrid(0) fills the shared string fields that the next lines copy into the hidden
            ' boxes.
            LoadDisp()
            showGrid(0)
            tb_deptId.Text = deptIDstr
            tb_agentId.Text = agentIDstr
            tb_deptN.Text = deptNamestr
            tb_agentN.Text = agentNamestr
            ' Joins each row's template-name label (cell 4, control 1) with "|". Each entry is
            ' itself a comma list. For example, two rows "T1,T2" and "" give "T1,T2|".
            For i As Integer = 0 To dbGrid1.Items.Count - 1
                TmpsNamestr += CType(dbGrid1.Items(i).Cells(4).Controls(1), Label).Text.Trim
                If i < dbGrid1.Items.Count - 1 Then
                    TmpsNamestr += "|"
                End If
            Next
            tb_Tmps.Text = TmpsNamestr
            ' Once agents exist the begin date is locked. It is unlocked again only when the grid
            ' is empty or the setting is revoked.
            If dbGrid1.Items.Count > 0 Then
                tb_beginDate.Enabled = False
            Else
                tb_beginDate.Enabled = True
            End If
            If dbGrid1.Items.Count <= 0 Then
                tbn_revoke.Enabled = False
            End If
        Else
            ' Postbacks only check that the session connection is still there. Grid content then
            ' comes from the hidden boxes through showGrid(1).
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Exit Sub
            Else

            End If
        End If
    End Sub

    ''' <summary>
    ''' flg selects the row source in CreateDataSource: 0 reads the stored setting, 1 rebuilds from
    ''' the hidden text boxes, and any other value (2 is used) gives an empty table.
    ''' </summary>
    Private Sub showGrid(ByVal flg As Integer)
        With dbGrid1
            DataStyleSet(Me.dbGrid1)
            .DataSource = CreateDataSource(flg)
            .CellPadding = 3
            .CellSpacing = 0
            ' Column 5 is the delete button column, and its caption uses the same resource key as
            ' the sixth data column.
            CType(.Columns(5), ButtonColumn).Text = mRm.GetString("00087")
            ' The row handler is attached before DataBind so that it runs for each item, including
            ' the header and footer, as they are created.
            AddHandler .ItemDataBound, AddressOf grid_itemDataBound
            .DataBind()
        End With
        ' The revoke button is enabled only while the grid shows at least one agent.
        If dbGrid1.Items.Count <= 0 Then
            tbn_revoke.Enabled = False
        Else
            tbn_revoke.Enabled = True
        End If
    End Sub




    ''' <summary>
    ''' Returns the comma-joined names of the templates assigned to AgentID in the current setting.
    ''' It returns an empty string when AgentID is not among the setting's agents, and Nothing if
    ''' any connection fails, because Exit Function leaves the result unset.
    ''' </summary>
    Public Function AgentTmps(ByVal AgentID As String) As String
        Dim Tmps, UsersName, TmpNames As String
        Dim TmpSphere As Integer
        Dim ChangeUser As New ArrayList
        Dim TmpIdArr() As String
        If Not Agentstyle.connect(thisConn.Server, thisConn.DBName) Then
            Exit Function
        End If
        If Not AgentTemplate.connect(thisConn.Server, thisConn.DBName) Then
            Exit Function
        End If
        If Not Uuser.connect(thisConn.Server, thisConn.DBName) Then
            Exit Function
        End If
        '以下代码将代理人ID号转换成姓名
        If Agentstyle.GetCurrent(thisConn.UserId) Then
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(Agentstyle.AgentUsers)
            Dim xmlEle As XmlElement
            xmlEle = xmlDoc.DocumentElement
            ' Each child element's first attribute is read as a numeric user ID (Val yields 0 for
            ' non-numeric text). Users that cannot be found are skipped, not added as blanks.
            For i As Integer = 0 To xmlEle.ChildNodes.Count - 1
                If Uuser.connect(thisConn.Server, thisConn.DBName) Then
                    If Uuser.GetOne(1, Val(xmlEle.ChildNodes(i).Attributes(0).InnerText.ToString.Trim), False, "") Then
                        ChangeUser.Add(Uuser.Name)

                    End If
                End If
            Next
        End If
        '将代理人姓名转换成Id号保存
        For k As Integer = 0 To ChangeUser.Count - 1
            If Uuser.GetOne(2, ChangeUser(k)) Then
                UsersName += Uuser.Id.ToString
                If k < ChangeUser.Count - 1 Then
                    UsersName += ","
                End If
            End If
        Next
        '查询填充所选人员的模板设置
        If InStr(UsersName, AgentID) <> 0 Then
            ' GetAllTmps fills TmpSphere and Tmps through ByRef arguments. Tmps is a comma list of
            ' template IDs that are converted to names one at a time.
            If Agentstyle.GetAllTmps(AgentID, thisConn.UserId, TmpSphere, Tmps) Then
                If Not Tmps = "" Then
                    TmpIdArr = Split(Tmps, ",")
                    For j As Integer = 0 To TmpIdArr.Length - 1
                        ' Only templates that resolve are appended. The separator depends on the
                        ' array position, not on the count of successful lookups.
                        If AgentTemplate.GetOne(1, TmpIdArr(j)) Then
                            TmpNames += AgentTemplate.Name
                            If j < TmpIdArr.Length - 1 Then
                                TmpNames += ","
                            End If
                        End If
                    Next
                End If
            End If
        Else
            TmpNames = ""
        End If


        Return TmpNames
    End Function

    ''' <summary>
    ''' Builds the grid's six-column table and returns it as a DataView. Column headers are
    ''' localized strings, and the row order matches the grid columns: department, user, scope,
    ''' template picker, template names, delete.
    ''' </summary>
    Public Function CreateDataSource(ByVal flag As Integer) As ICollection
        Dim i As Integer
        Dim users As New ArrayList
        Dim deparments As New ArrayList
        Dim useIDs As New ArrayList
        Dim dt As New DataTable
        Dim zipcode As DataColumn
        Dim dr As DataRow
        dt.Columns.Add(New DataColumn(mRm.GetString("00328"), GetType(System.String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("00321"), GetType(System.String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("00578"), GetType(System.String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("00579"), GetType(System.String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("00589"), GetType(System.String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("00087"), GetType(System.String)))
        ' If the connection fails, the function exits with no return value, so the grid gets a
        ' null data source.
        If Not Agentstyle.connect(thisConn.Server, thisConn.DBName) Then
            Exit Function
        End If
        If Agentstyle.GetCurrent(thisConn.UserId) Then
            Dim xmlDoc As New XmlDocument
            ' Parse or lookup errors are swallowed, so departments and users keep whatever entries
            ' were added before the failure. The two lists stay the same length because they are
            ' added to together.
            Try
                xmlDoc.LoadXml(Agentstyle.AgentUsers)
                Dim xEle As XmlElement
                xEle = xmlDoc.DocumentElement
                For i = 0 To xEle.ChildNodes.Count - 1
                    If Uuser.connect(thisConn.Server, thisConn.DBName) Then
                        If Uuser.GetOne(1, Val(xEle.ChildNodes(i).Attributes(0).InnerText.ToString.Trim)) Then
                            deparments.Add(Uuser.deptName)
                            users.Add(Uuser.Name)

                        End If
                    End If
                Next
            Catch ex As Exception

            End Try
            For i = 0 To deparments.Count - 1
                deptNamestr += deparments(i)
                agentNamestr += users(i)
                If i < deparments.Count - 1 Then
                    deptNamestr += ","
                    agentNamestr += ","
                End If
            Next
            If Not Uuser.connect(thisConn.Server, thisConn.DBName) Then
                Exit Function
            End If
            ' Each name is looked up again to get its ID. useIDs is filled only on a successful
            ' lookup, so it lines up with users only when every lookup succeeds.
            For i = 0 To users.Count - 1
                If Uuser.GetOne(2, users(i)) Then
                    useIDs.Add(Uuser.Id)
                    agentIDstr += Uuser.Id.ToString
                    If i < users.Count - 1 Then
                        agentIDstr += ","
                    End If
                End If
            Next

        End If
        ' VB Split on an empty string returns one empty element, so these arrays always have at
        ' least one entry. Because of that, flag 1 with empty boxes still yields one blank row.
        Dim deptStr() As String = Split(tb_deptN.Text.Trim, ",")
        Dim useDStr() As String = Split(tb_agentN.Text.Trim, ",")
        If Not depart.connect(thisConn.Server, thisConn.DBName) Then
            Exit Function
        End If
        If flag = 0 Then
            Dim k As Integer
            If users.Count > 0 Then
                For j As Integer = 0 To users.Count - 1
                    dr = dt.NewRow
                    dr(0) = deparments(j)
                    dr(1) = users(j)
                    ' Template names come from AgentTmps for each agent, so this mode makes one
                    ' more round of database lookups per row.
                    dr(4) = AgentTmps(useIDs(j))
                    dt.Rows.Add(dr)
                    If depart.GetOne(2, deparments(j)) Then
                        deptIDstr += depart.Id.ToString
                        If j < users.Count - 1 Then
                            deptIDstr += ","
                        End If
                    End If
                Next
            End If
        ElseIf flag = 1 Then
            Dim j As Integer
            Dim tmpsNames() As String
            ' Rows are rebuilt by position: department i pairs with agent name i and with template
            ' entry i of the "|" list in tb_Tmps. The agent list must have at least as many
            ' entries as the department list, or indexing fails.
            If deptStr.Length > 0 Then
                For i = 0 To deptStr.Length - 1
                    dr = dt.NewRow
                    dr(0) = deptStr(i)
                    dr(1) = useDStr(i)
                    If Not tb_Tmps.Text = "" Then
                        tmpsNames = Split(tb_Tmps.Text.Trim, "|")
                        ' tb_Tmps may hold fewer entries than there are agents. For example, "T1"
                        ' with three agents gives row 0 "T1" and rows 1 and 2 empty.
                        If i < tmpsNames.Length Then
                            dr(4) = tmpsNames(i)
                        Else
                            dr(4) = ""
                        End If
                    End If
                    dt.Rows.Add(dr)

                Next
            End If
        End If

        Dim dv As New DataView(dt)

        Return dv
    End Function

    Public Sub DataStyleSet(ByVal g As DataGrid)
        With g
            ' Only the header colour is styled here. Padding and spacing are set in showGrid.
            .HeaderStyle.BackColor = Color.FromName("#c9d7e4")
        End With

    End Sub
    ''' <summary>
    ''' Revokes the user's stored setting. On success it clears every hidden list box and resets the
    ''' form to its no-setting defaults, with an empty grid and the begin date editable.
    ''' </summary>
    Private Sub tbn_revoke_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbn_revoke.Click
        If Agentstyle.connect(thisConn.Server, thisConn.DBName) Then
            Agentstyle.ClientID = thisConn.UserId
            If Agentstyle.Revoke Then
                tb_TmpsId.Text = ""
                tb_Tmps.Text = ""
                tb_deptId.Text = ""
                tb_agentId.Text = ""
                tb_deptN.Text = ""
                tb_agentN.Text = ""
                tb_beginDate.Enabled = True
                rdo_Yes.Checked = True
                rdo_No.Checked = False
                ' showGrid(2) binds an empty table, which also disables the revoke button.
                showGrid(2)
                Response.Write("<Script>alert('" & mRm.GetString("00590") & "')</script>")
            Else
                Response.Write("<Script>alert('" & mRm.GetString("00591") & "')</script>")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the grid as the user's agent setting. Each row becomes an AgentUser element with
    ''' AgentUserID, AgentSphere and TmpIDs attributes under an AgentUsers root. Any failed lookup
    ''' alerts and exits before Save, so nothing partial is written.
    ''' </summary>
    Private Sub btn_save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_save.Click
        If Agentstyle.connect(thisConn.Server, thisConn.DBName) Then
            Agentstyle.ClientID = thisConn.UserId
            ' When a setting already exists, its Id stays on the object, so Save applies to that
            ' record.
            If Agentstyle.GetCurrent(thisConn.UserId) Then
                Dim Id As String = Agentstyle.Id
                Agentstyle.Id = Id
            End If
            ' Style 0 (yes) means no end date is used, and style 1 (no) enables the end date.
            ' LoadDisp reads the same mapping back.
            If rdo_Yes.Checked Then
                Agentstyle.style = 0
            End If
            If rdo_No.Checked Then
                Agentstyle.style = 1
            End If
            ' Dates are passed as the trimmed text of the boxes. No parsing is done here.
            Agentstyle.BeginTime = tb_beginDate.Text.Trim
            Agentstyle.DueTime = tb_endDate.Text.Trim
            Agentstyle.CreateTime = Today()
            Agentstyle.State = 0
            Dim xmldoc As New XmlDocument
            Dim xmlEle1 As XmlElement
            xmlEle1 = xmldoc.CreateElement("AgentUsers")
            If dbGrid1.Items.Count > 0 Then
                For i As Integer = 0 To dbGrid1.Items.Count - 1
                    Dim j As Integer
                    Dim xmlEle2 As XmlElement
                    xmlEle2 = xmldoc.CreateElement("AgentUser")
                    If Uuser.connect(thisConn.Server, thisConn.DBName) Then
                        If Uuser.GetOne(2, CType(dbGrid1.Items(i).Cells(1).Controls(1), Label).Text.Trim) Then
                            ' AgentUserID is set first because readers take Attributes(0) as the
                            ' user ID, so it must stay the first attribute.
                            xmlEle2.SetAttribute("AgentUserID", Uuser.Id.ToString.Trim)
                        Else
                            Response.Write("<Script>alert('" & mRm.GetString("00555") & "')</script>")
                            Exit Sub
                        End If
                    Else
                        Response.Write("<Script>alert('" & mRm.GetString("00555") & "')</script>")
                        Exit Sub
                    End If
                    ' Scope is "1" when the row's dropdown shows the text for key 00580, otherwise
                    ' "0".
                    If CType(dbGrid1.Items(i).Cells(2).Controls(1), DropDownList).SelectedValue.Trim = mRm.GetString("00580") Then
                        xmlEle2.SetAttribute("AgentSphere", "1")

                    Else
                        xmlEle2.SetAttribute("AgentSphere", "0")
                    End If
                    If AgentTemplate.connect(thisConn.Server, thisConn.DBName) Then
                        If CType(dbGrid1.Items(i).Cells(4).Controls(1), Label).Text.Trim = "" Then
                            xmlEle2.SetAttribute("TmpIDs", "")
                        Else

                            ' Template names in the row label are turned back into IDs. One
                            ' unknown name aborts the whole save.
                            Dim TmpNames() As String = Split(CType(dbGrid1.Items(i).Cells(4).Controls(1), Label).Text.Trim, ",")
                            Dim TmpId As String = ""
                            For j = 0 To TmpNames.Length - 1
                                If AgentTemplate.GetOne(5, TmpNames(j)) Then
                                    TmpId += AgentTemplate.Id.ToString.Trim
                                    If j < TmpNames.Length - 1 Then
                                        TmpId += ","
                                    End If
                                Else
                                    Response.Write("<Script>alert('" & mRm.GetString("00555") & "')</script>")
                                    Exit Sub
                                End If
                            Next
                            xmlEle2.SetAttribute("TmpIDs", TmpId)
                        End If
                    Else
                        Response.Write("<Script>alert('" & mRm.GetString("00555") & "')</script>")
                        Exit Sub
                    End If
                    xmlEle1.AppendChild(xmlEle2)
                Next
                Agentstyle.AgentUsers = xmlEle1.OuterXml
                If Agentstyle.Save Then
                    Response.Write("<Script>alert('" & mRm.GetString("00554") & "')</script>")
                Else
                    Response.Write("<Script>alert('" & mRm.GetString("00555") & "')</script>")

                End If
            Else
                ' An empty grid is not saved; the user is only alerted.
                Response.Write("<Script>alert('" & mRm.GetString("00595") & "')</script>")
            End If
        End If

    End Sub


    ''' <summary>
    ''' Keeps the begin-date popup visible after the postback that the calendar click causes. The
    ''' date itself is copied only by OK1.
    ''' </summary>
    Private Sub cld_Ndate_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cld_Ndate.SelectionChanged
        Ndate.Style("display") = ""
        Ndate.Style("position") = "absolute;"
    End Sub

    Private Sub cld_Edate_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cld_Edate.SelectionChanged
        ' An end date before the begin date is rejected with an alert, and the popup is not shown
        ' again. CDate throws if the begin-date text is not a valid date.
        If cld_Edate.SelectedDate.Date < CDate(tb_beginDate.Text.Trim).Date Then
            Response.Write("<Script>alert('" & mRm.GetString("00592") & "')</script>")
        Else
            Edate.Style("display") = ""
            Edate.Style("position") = "absolute;"
        End If
    End Sub

    ''' <summary>
    ''' Month navigation also posts back, so the popup is shown again to stay open.
    ''' </summary>
    Private Sub cld_Edate_VisibleMonthChanged(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MonthChangedEventArgs) Handles cld_Edate.VisibleMonthChanged
        Edate.Style("display") = ""
        Edate.Style("position") = "absolute;"
    End Sub

    Private Sub cld_Ndate_VisibleMonthChanged(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MonthChangedEventArgs) Handles cld_Ndate.VisibleMonthChanged
        Ndate.Style("display") = ""
        Ndate.Style("position") = "absolute;"
    End Sub

    Private Sub OK1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK1.Click
        ' The selected Date is converted to text in the current culture's short date format.
        tb_beginDate.Text = cld_Ndate.SelectedDate
        Ndate.Style("display") = "none"

    End Sub

    Private Sub OK2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK2.Click
        tb_endDate.Text = cld_Edate.SelectedDate
        Edate.Style("display") = "none"

    End Sub

    Private Sub Cancel1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel1.Click
        Ndate.Style("display") = "none"
    End Sub

    Private Sub Cancel2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel2.Click
        Edate.Style("display") = "none"
    End Sub

    ''' <summary>
    ''' Sets the first-load display state: both calendar popups hidden, both calendars on today, and
    ''' the date boxes and radios filled from the stored setting, or from today with style yes when
    ''' there is none. Nothing changes if the connection fails.
    ''' </summary>
    Public Sub LoadDisp()
        tb_set.Attributes("style") = "border-collapse:collapse;"
        Ndate.Style("display") = "none" : Edate.Style("display") = "none"
        cld_Ndate.PrevMonthText = "<<" : cld_Ndate.NextMonthText = ">>"
        cld_Edate.PrevMonthText = "<<" : cld_Edate.NextMonthText = ">>"
        cld_Ndate.SelectedDate = Today : cld_Edate.SelectedDate = Today
        If Agentstyle.connect(thisConn.Server, thisConn.DBName) Then
            If Agentstyle.GetCurrent(thisConn.UserId) Then
                tb_beginDate.Text = Agentstyle.BeginTime
                tb_endDate.Text = Agentstyle.DueTime
                ' Style values other than 0 and 1 leave the radios and end-date box as they were.
                If Agentstyle.style = 0 Then
                    rdo_Yes.Checked = True
                    rdo_No.Checked = False
                    tb_endDate.Enabled = False
                ElseIf Agentstyle.style = 1 Then
                    rdo_Yes.Checked = False
                    rdo_No.Checked = True
                    tb_endDate.Enabled = True
                End If
            Else
                tb_beginDate.Text = Today
                tb_endDate.Text = Today
                rdo_Yes.Checked = True
                rdo_No.Checked = False
                tb_beginDate.Enabled = True
                tb_endDate.Enabled = False
            End If
        End If
    End Sub

    Private Sub rdo_Yes_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdo_Yes.CheckedChanged
        rdo_Yes.Checked = True
        rdo_No.Checked = False
        tb_endDate.Enabled = False
    End Sub

    ''' <summary>
    ''' Choosing "no" enables the end date and fills it from the stored due time, or from today when
    ''' there is no stored setting.
    ''' </summary>
    Private Sub rdo_No_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdo_No.CheckedChanged
        rdo_Yes.Checked = False
        rdo_No.Checked = True
        tb_endDate.Enabled = True
        If Not Agentstyle.connect(thisConn.Server, thisConn.DBName) Then
            Exit Sub
        End If
        If Agentstyle.GetCurrent(thisConn.UserId) Then
            tb_endDate.Text = Agentstyle.DueTime
        Else
            tb_endDate.Text = Today()
        End If
    End Sub


    Private Sub cld_Ndate_DayRender(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DayRenderEventArgs) Handles cld_Ndate.DayRender

        ' Removing the cell's controls leaves days from the neighbouring months blank and not
        ' clickable.
        If e.Day.IsOtherMonth Then
            e.Cell.Controls.Clear()
        End If

    End Sub

    Private Sub cld_Edate_DayRender(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DayRenderEventArgs) Handles cld_Edate.DayRender

        If e.Day.IsOtherMonth Then
            e.Cell.Controls.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Runs for every grid item. It sets the column widths, then, for data rows only, wires the
    ''' template picker and fills the scope dropdown.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        With e
            .Item.Cells(0).Width = Unit.Parse("10%")
            .Item.Cells(1).Width = Unit.Parse("10%")
            .Item.Cells(2).Width = Unit.Parse("10%")
            .Item.Cells(3).Width = Unit.Parse("10%")
            .Item.Cells(4).Width = Unit.Parse("50%")
            .Item.Cells(5).Width = Unit.Parse("10%")
            If .Item.ItemType = ListItemType.Header Then
                .Item.Cells(5).Text = mRm.GetString("00087")
            End If

            ' Header and footer items have no label controls, so only data rows reach the
            ' Controls(1) casts below.
            If Not .Item.ItemType = ListItemType.Header And Not .Item.ItemType = ListItemType.Footer Then
                Dim Username As String = CType(.Item.Cells(1).Controls(1), Label).Text
                If Not Uuser.connect(thisConn.Server, thisConn.DBName) Then
                    Exit Sub
                End If
                If Uuser.GetOne(2, Username) Then

                    Dim UserID As String = Uuser.Id
                End If
                Dim TmpNames As String = CType(.Item.Cells(4).Controls(1), Label).Text
                If Not AgentTemplate.connect(thisConn.Server, thisConn.DBName) Then
                    Exit Sub
                End If
                Dim TmpIDs As String
                ' Template names are resolved back to IDs so that the client-side OpenTmps call
                ' opens with the row's current selection. Names that do not resolve are dropped.
                If TmpNames = "" Then
                    TmpIDs = ""
                Else
                    Dim TmpName() As String = Split(TmpNames, ",")
                    For i As Long = 0 To TmpName.Length - 1
                        If AgentTemplate.GetOne(5, TmpName(i).Trim) Then
                            TmpIDs &= AgentTemplate.Id
                            If i < TmpName.Length - 1 Then
                                TmpIDs += ","
                            End If
                        End If
                    Next
                End If
                ' The picker receives the row's zero-based DataSetIndex. btnAddTmps reads its
                ' first "|" field minus one as the row index, so the value posted back in
                ' tb_TmpsId must be one-based.
                .Item.Cells(3).Attributes.Add("onclick", "OpenTmps(" & .Item.DataSetIndex.ToString & ",'" & TmpIDs & "')")
                CType(.Item.Cells(2).Controls(1), DropDownList).Items.Add(mRm.GetString("00580"))
                CType(.Item.Cells(2).Controls(1), DropDownList).Items.Add(mRm.GetString("00581"))
                ' The scope is derived from the templates: rows without templates show the 00580
                ' option, and rows with templates show 00581.
                If CType(.Item.Cells(4).Controls(1), Label).Text = "" Then
                    CType(.Item.Cells(2).Controls(1), DropDownList).SelectedValue = mRm.GetString("00580")
                Else
                    CType(.Item.Cells(2).Controls(1), DropDownList).SelectedValue = mRm.GetString("00581")
                End If

            End If

        End With

    End Sub

    ''' <summary>
    ''' Rebinds from the hidden boxes, which the client side is expected to have extended with the
    ''' new agent.
    ''' </summary>
    Private Sub btnAddUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddUser.Click
        showGrid(1)
    End Sub

    ''' <summary>
    ''' Applies a template choice to one row. tb_TmpsId is read as "row|id,id,..."; the IDs become
    ''' names and replace that row's entry in the "|" list in tb_Tmps, and the grid is then rebuilt.
    ''' Input without a "|" is ignored.
    ''' </summary>
    Private Sub btnAddTmps_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddTmps.Click
        Dim Tmps() As String = Split(tb_TmpsId.Text.Trim, "|")
        If Tmps.Length > 1 Then
            Dim number As Integer = Val(Tmps(0) - 1)
            Dim TmpId() As String = Split(Tmps(1), ",")
            If Not AgentTemplate.connect(thisConn.Server, thisConn.DBName) Then
                ' A connection failure raises an error with the template object's own number and
                ' description.
                Err.Raise(AgentTemplate.errNumber, , AgentTemplate.ErrDescription)
            End If
            Dim UserTmp, AllTmps, userTmpsStr As String
            For i As Integer = 0 To TmpId.Length - 1
                If AgentTemplate.GetOne(1, TmpId(i)) Then
                    UserTmp += AgentTemplate.Name
                    If i < TmpId.Length - 1 Then
                        UserTmp += ","
                    End If
                End If
            Next

            AllTmps = tb_Tmps.Text.Trim

            Dim TmpsNames() As String = Split(tb_Tmps.Text.Trim, "|")
            Dim AgentsN() As String = Split(tb_agentN.Text.Trim, ",")

            ' Pads the template list with empty entries until there is one per agent. For example,
            ' agents "A,B,C" and tb_Tmps "T1" give "T1||", which splits into three entries, so any
            ' row index up to 2 can be set.
            If TmpsNames.Length < AgentsN.Length Then
                For i As Integer = 0 To AgentsN.Length - TmpsNames.Length - 1
                    AllTmps += "|"
                Next
            End If
            Dim TmpsNamess() As String = Split(AllTmps, "|")

            TmpsNamess(number) = UserTmp
            For i As Integer = 0 To TmpsNamess.Length - 1
                userTmpsStr += TmpsNamess(i)

                If i < TmpsNamess.Length - 1 Then
                    userTmpsStr += "|"
                End If
            Next

            tb_Tmps.Text = userTmpsStr
            showGrid(1)
        End If
    End Sub

    ''' <summary>
    ''' Deletes one grid row by removing the element at the row's DataSetIndex from each of the four
    ''' comma lists and from the "|" template list. The order of rows stays the same in all of them.
    ''' For example, with agents "A,B,C", deleting row 1 leaves "A,C".
    ''' </summary>
    Private Sub dbGrid1_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid1.DeleteCommand
        With e
            Dim i, time As Integer
            Dim delUser As String = CType(.Item.Cells(1).Controls(1), Label).Text.Trim
            Dim delDept As String
            Dim delSpere As String = CType(.Item.Cells(0).Controls(1), Label).Text.Trim
            Dim delTmp As String
            Dim delTmp1 As String = CType(.Item.Cells(4).Controls(1), Label).Text.Trim
            Dim agentname() As String = Split(tb_agentN.Text.Trim, ",")
            Dim agentnames As New ArrayList
            ' These locals shadow the class fields of the same names, so the fields are not
            ' changed here.
            Dim agentchangename, deptchangename, agentIDstr, deptIDstr, tmpchangename As String
            If agentname.Length > 0 Then
                For i = 0 To agentname.Length - 1
                    If i = .Item.DataSetIndex Then

                    Else
                        agentnames.Add(agentname(i))
                    End If
                Next
                For i = 0 To agentnames.Count - 1
                    agentchangename += agentnames(i)
                    If i < agentnames.Count - 1 Then
                        agentchangename += ","
                    End If
                Next
            End If
            tb_agentN.Text = agentchangename
            Dim agentIDs() As String = Split(tb_agentId.Text.Trim, ",")
            Dim agentsIDs As New ArrayList
            If agentIDs.Length > 0 Then
                For i = 0 To agentIDs.Length - 1
                    If i = .Item.DataSetIndex Then

                    Else
                        agentsIDs.Add(agentIDs(i))
                    End If
                Next
                For i = 0 To agentsIDs.Count - 1
                    agentIDstr += agentsIDs(i)
                    If i < agentsIDs.Count - 1 Then
                        agentIDstr += ","
                    End If
                Next
            End If
            tb_agentId.Text = agentIDstr
            Dim deptname() As String = Split(tb_deptN.Text.Trim, ",")
            Dim deptnames As New ArrayList
            If deptname.Length > 0 Then
                For i = 0 To deptname.Length - 1
                    If i = .Item.DataSetIndex Then

                    Else
                        deptnames.Add(deptname(i))
                    End If
                Next
                For i = 0 To deptnames.Count - 1
                    deptchangename += deptnames(i)
                    If i < deptnames.Count - 1 Then
                        deptchangename += ","
                    End If
                Next
            End If
            tb_deptN.Text = deptchangename
            Dim deptIDs() As String = Split(tb_deptId.Text.Trim, ",")
            Dim deptsIDs As New ArrayList

            If deptIDs.Length > 0 Then
                For i = 0 To deptIDs.Length - 1
                    If i = .Item.DataSetIndex Then

                    Else
                        deptsIDs.Add(deptIDs(i))
                    End If
                Next
                For i = 0 To deptsIDs.Count - 1
                    deptIDstr += deptsIDs(i)
                    If i < deptsIDs.Count - 1 Then
                        deptIDstr += ","
                    End If
                Next
            End If
            tb_deptId.Text = deptIDstr
            delTmp = tb_Tmps.Text.Trim
            Dim Tmps() As String = Split(tb_Tmps.Text.Trim, "|")
            Dim Userss() As String = Split(tb_agentN.Text.Trim, ",")

            ' As in btnAddTmps, the template list is padded to one entry per agent so that row
            ' positions still line up before one is removed. It is measured against the already
            ' shortened agent list.
            If Tmps.Length < Userss.Length Then
                For i = 0 To Userss.Length - Tmps.Length - 1
                    delTmp += "|"
                Next
            End If
            Dim Tmpnames() As String = Split(delTmp, "|")
            Dim Tmpnamess As New ArrayList
            If Tmpnames.Length > 0 Then
                For i = 0 To Tmpnames.Length - 1
                    If i = .Item.DataSetIndex Then

                    Else
                        Tmpnamess.Add(Tmpnames(i))
                    End If
                Next
                For i = 0 To Tmpnamess.Count - 1
                    tmpchangename += Tmpnamess(i)
                    If i < Tmpnamess.Count - 1 Then
                        tmpchangename += "|"
                    End If
                Next
            End If
            tb_Tmps.Text = tmpchangename
            ' When every box is empty, showGrid(2) shows an empty grid. showGrid(1) would instead
            ' make the single blank row that Split returns for an empty string.
            If tb_agentN.Text = "" And tb_deptN.Text = "" And tb_Tmps.Text = "" Then
                showGrid(2)
            Else
                showGrid(1)
            End If
        End With
    End Sub
End Class
