' Builds a search-condition form for one data view and turns the user's choices into an XML
' condition string kept in the session. Page_Load rebuilds the table from the view's field list on
' every request, so the dynamic controls exist again before posted values and validators are
' applied. Only on the first request does it refill the form from Session("DataCond") and keep the
' return page and query string in ViewState. Every control in a field row has an ID ending in the
' row index, and setTCondValue and newXML rely on that index being equal to the row's position in
' tCond. The query button saves the checked rows as XML and redirects with ifHasCond=1, and the
' back button redirects with ifHasCond=0.
Imports System.Xml
Imports System.Web.UI.WebControls
Imports ESDataType = ESData.ESDataType
Namespace Appfunc
Public Class viewCond
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Used as the ID suffix of every control in a row. The header row takes 0, so the first field
    ''' row gets suffix 1, which is also its index in tCond.Rows.
    ''' </summary>
    Private mRowIndex As Integer = 0 '臨時行數索引值
    Public mRm As System.Resources.ResourceManager
    ''' <summary>
    ''' Taken from the session, or a new default object when the session holds none.
    ''' </summary>
    Private thisConn As ESWeb.inc.connInfo

    Public msBrowserLang As String = ""

#Region " Web 表單設計工具產生的程式碼 "

    '此為 Web 表單設計工具所需的呼叫。
    '請勿使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents btnQry As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents ValidationSummary1 As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents tCond As System.Web.UI.WebControls.Table
    Protected WithEvents btnBack As System.Web.UI.HtmlControls.HtmlInputButton

    '注意: 下列預留位置宣告為 Web 表單設計工具所需的宣告。
    '請勿刪除或移動這個區段。
#End Region

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '設計工具所產生的程式碼
        InitializeComponent()
        '先取系統通用資源
        mRm = Application("RM")
        ' Without the resource manager no button labels or messages can be built, so setup stops
        ' here.
        If mRm Is Nothing Then
            errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If
        msBrowserLang = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower()
        thisConn = If(Session("conn"), New ESWeb.inc.connInfo)
        btnQry.Value = mRm.GetString("00071")
        btnBack.Value = mRm.GetString("00072")
    End Sub

    ''' <summary>
    ''' Rows are recreated on postbacks too, because dynamically added controls must exist again
    ''' before their posted values and validators can be read in the button handlers.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        setTConds(Session("viewId"))

        ' Restoring from the saved XML happens only on the first request, so on a postback the
        ' user's posted input is kept. A missing or empty saved string leaves the form blank.
        If Not IsPostBack Then
            If Not Session("DataCond") Is Nothing Then
                If Session("DataCond") <> "" Then
                    setTCondValue(Session("DataCond"))
                End If
            End If
            Me.ViewState("aepUrl") = "../Appfunc/view.aspx"
            ' The incoming query string is kept so both buttons can pass it on unchanged to
            ' view.aspx.
            Me.ViewState("para") = Request.ServerVariables("QUERY_STRING")
            Me.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Adds a header row with the view name, then one condition row for each child element of the
    ''' view's Fields XML, using that element's type and name attributes. mRowIndex goes up after
    ''' every row, so the ID suffixes follow the row positions.
    ''' </summary>
    Public Sub setTConds(ByVal viewId As Integer)
        tCond.Controls.Clear()
        Dim oView As New ESData.View
        oView.Connect(thisConn.Server, thisConn.DBName)
        ' If the view record cannot be loaded, the error is reported and no rows are built.
        If Not oView.GetOne(1, viewId) Then
            errDebug(Me, oView.errNumber - vbObjectError, oView.errDescription, True)
            oView = Nothing
            Exit Sub
        End If

        Dim oTr As TableRow
        Dim oCell As TableCell

        oTr = New TableRow
        oCell = New TableCell
        With oCell
            .Text = oView.Name
            .BackColor = System.Drawing.Color.FromName(Application("thBgColor"))
            ' Spans the four visible cells of a field row. The fifth, base-type cell is hidden.
            .ColumnSpan = 4
            .HorizontalAlign = HorizontalAlign.Center
            .Height = 20
        End With
        oTr.Cells.Add(oCell)
        tCond.Rows.Add(oTr)
        mRowIndex += 1
        Dim mdom As New XmlDocument
        mdom.LoadXml(oView.Fields)
        oView = Nothing

        Dim rootNode As XmlElement = mdom.DocumentElement
        Dim oItem As XmlElement
        For Each oItem In rootNode.ChildNodes
            newTCondRow(oItem.GetAttribute("type"), oItem.GetAttribute("name"))
            mRowIndex += 1
        Next
        tCond.Attributes.Add("style", "margin-top: 20px;border:1px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
    End Sub
    ''' <summary>
    ''' Builds one condition row: a checkbox labelled with the field name, an operator list, two
    ''' value textboxes and a hidden base-type label. For a date-time field, each textbox also gets
    ''' a calendar icon and a hidden companion textbox whose ID ends in "_a".
    ''' </summary>
    Public Sub newTCondRow(ByVal type As Integer, ByVal name As String)
        Dim mTr As New TableRow
        Dim mTd As TableCell
        Dim cb As CheckBox
        Dim opDdl As DropDownList
        Dim mTxt As TextBox
        Dim opStr As String, strId As String
        mTd = New TableCell
        cb = New CheckBox
        With cb
            .ID = "chkfldName_" & mRowIndex
            .Text = name
        End With
        mTd.Controls.Add(cb)
        mTd.Wrap = False
        mTr.Cells.Add(mTd)

        mTd = New TableCell
        opDdl = New DropDownList
        opDdl.ID = "cboop_" & mRowIndex
        opDdl.Page = Me
        ' Six plain comparison operators are followed by four word operators whose labels come
        ' from resources.
        opStr = "=,<>,>,>=,<,<=,between:" & mRm.GetString("00287") & _
                ",like:" & mRm.GetString("00073") & _
                ",notnull:" & mRm.GetString("00285") & _
                ",isnull:" & mRm.GetString("00286")
        CreateDropListBydef(opDdl, opStr, "")
        mTd.Controls.Add(opDdl)
        mTr.Cells.Add(mTd)

        '第一個cell 即cellIdx = 1
        mTd = New TableCell
        mTxt = New TextBox
        strId = "txtv1_" & mRowIndex
        With mTxt
            .ID = strId
            .BorderStyle = BorderStyle.None
        End With
        mTd.Controls.Add(mTxt)
        insertValidatorObj(mTd, 1, type, name, strId)
        ' For dates, the onchange script writes chkDateType's result into the hidden "<id>_a" box.
        ' The validator added just above requires that box to equal 1, and the box starts at 1, so
        ' a field the user never changes passes.
        If type = ESDataType.esTypeDateTime Then
            '如果是日期格式，在後面加一個標記用的textbox.text=1
            mTxt.Attributes.Add("onchange", "vbscript:document.all(""" & strId & "_a"").value=chkDateType(document.all(""" & strId & """).value)")
            Dim imgCal As New System.Web.UI.HtmlControls.HtmlImage
            With imgCal
                .ID = "calIcon1_" & mRowIndex
                .Src = "../images/date.ico"
                .Border = 0
                .Style.Add("cursor", "hand")
                .Attributes.Add("onmouseover", "javascript:calendarInit(""" & strId & """, ""calIcon1_" & mRowIndex & """)")
            End With
            mTd.Controls.Add(imgCal)
            mTxt = New TextBox
            With mTxt
                .ID = strId & "_a"
                .Style.Add("display", "none")
                .Text = 1
            End With
            mTd.Controls.Add(mTxt)
        End If
        mTr.Cells.Add(mTd)

        '第二個cell 即cellIdx = 2
        mTd = New TableCell
        mTxt = New TextBox
        strId = "txtv2_" & mRowIndex
        With mTxt
            .ID = strId
            .BorderStyle = BorderStyle.None
        End With
        mTd.Controls.Add(mTxt)
        insertValidatorObj(mTd, 2, type, name, strId)
        ' Mirrors the first value cell, using v2 and calIcon2 IDs. Any change to one cell has to
        ' be repeated in the other.
        If type = ESDataType.esTypeDateTime Then
            '如果是日期格式，在後面加一個標記用的textbox.text=1
            mTxt.Attributes.Add("onchange", "vbscript:document.all(""" & strId & "_a"").value=chkDateType(document.all(""" & strId & """).value)")
            Dim imgCal As New System.Web.UI.HtmlControls.HtmlImage
            With imgCal
                .ID = "calIcon2_" & mRowIndex
                .Src = "../images/date.ico"
                .Border = 0
                .Style.Add("cursor", "hand")
                .Attributes.Add("onmouseover", "javascript:calendarInit(""" & strId & """, ""calIcon2_" & mRowIndex & """)")
            End With
            mTd.Controls.Add(imgCal)
            mTxt = New TextBox
            With mTxt
                .ID = strId & "_a"
                .Style.Add("display", "none")
                .Text = 1
            End With
            mTd.Controls.Add(mTxt)
        End If
        mTr.Cells.Add(mTd)

        '放一個隱藏的cell存放baseType.
        mTd = New TableCell
        ' The label keeps the field's base type so newXML can write it as the baseType attribute.
        ' Visible=False keeps the cell out of the HTML, but the label stays in the Controls
        ' collection.
        Dim lbl As New Label
        strId = "lblbaseType_" & mRowIndex
        With lbl
            .ID = strId
            .Text = type
        End With
        mTd.Controls.Add(lbl)
        mTd.Visible = False
        mTr.Cells.Add(mTd)
        tCond.Rows.Add(mTr)

    End Sub
    ''' <summary>
    ''' Adds a CompareValidator only for integer and date-time fields, so other types get no check.
    ''' cellIdx selects the error message and the cpv1 or cpv2 ID prefix.
    ''' </summary>
    Public Sub insertValidatorObj(ByVal td As TableCell, ByVal cellIdx As Integer, ByVal baseType As Integer, ByVal fldName As String, ByVal strId As String)
        Select Case baseType
            Case ESDataType.esTypeInteger
                Dim cpv As New CompareValidator
                With cpv
                    .ID = "cpv" & cellIdx & "_" & mRowIndex
                    .Text = "*"
                    .Display = ValidatorDisplay.Dynamic
                    If cellIdx = 1 Then
                        .ErrorMessage = "[" & fldName & "] " & mRm.GetString("00074")
                    Else
                        .ErrorMessage = "[" & fldName & "] " & mRm.GetString("00076")
                    End If
                    .ControlToValidate = strId
                    ' A Double data-type check means a value such as 3.5 also passes for an
                    ' integer field. As with any CompareValidator, an empty box is not checked.
                    .Operator = ValidationCompareOperator.DataTypeCheck
                    .Type = ValidationDataType.Double
                    .Enabled = True
                    .Visible = True
                End With
                td.Controls.Add(cpv)
            Case ESDataType.esTypeDateTime
                '如果是日期格式，比這個欄位後面加的隱藏欄位
                Dim cpv As New CompareValidator
                With cpv
                    .ID = "cpv" & cellIdx & "_" & mRowIndex
                    .Text = "*"
                    .Display = ValidatorDisplay.Dynamic
                    If cellIdx = 1 Then
                        ' The message is built through rmFunc, with today's short date passed in.
                        .ErrorMessage = "[" & fldName & "] " & rmFunc(mRm.GetString("00075"), Today.ToShortDateString)
                    Else
                        .ErrorMessage = "[" & fldName & "] " & rmFunc(mRm.GetString("00077"), Today.ToShortDateString)
                    End If
                    ' The hidden "_a" box is validated instead of the visible one, so the date
                    ' check depends on the client script's result.
                    .ControlToValidate = strId & "_a"
                    .Operator = ValidationCompareOperator.Equal
                    .Type = ValidationDataType.Double
                    .ValueToCompare = 1
                    .Enabled = True
                    .Visible = True
                End With
                td.Controls.Add(cpv)
        End Select
    End Sub
    ''' <summary>
    ''' Expects the XML that newXML writes: cond elements carrying fldName, op, v1 and v2
    ''' attributes. For each field row, it finds the cond whose fldName equals the checkbox text,
    ''' ticks the box and copies op, v1 and v2 into the controls. Attribute names are compared in
    ''' lower case, and others such as baseType are ignored.
    ''' </summary>
    Public Sub setTCondValue(ByVal strXML As String)
        Dim i, j As Integer

        Dim ixNode As XmlNode, ixNodeTmp As XmlElement
        Dim xDom As New XmlDocument
        Dim strTmp As String = ""

        xDom.LoadXml(strXML)
        ixNodeTmp = xDom.DocumentElement

        For i = 0 To tCond.Rows.Count - 1
            Dim oRow As TableRow = tCond.Rows(i)

            ' The header row has a single cell and is skipped, so i is the same as the suffix of
            ' that row's control IDs.
            If oRow.Cells.Count > 1 Then

                ixNode = ixNodeTmp.SelectSingleNode("cond[@fldName='" & CType(oRow.FindControl("chkfldName_" & i), CheckBox).Text & "']")

                If Not ixNode Is Nothing Then
                    CType(oRow.FindControl("chkfldName_" & i), CheckBox).Checked = True

                    For j = 0 To ixNode.Attributes.Count - 1
                        strTmp = ixNode.Attributes.Item(j).Name.ToLower

                        '設定運算子 select
                        If strTmp = "op" Then
                            Dim opDdl As DropDownList = oRow.FindControl("cboop_" & i)
                            SetDropListValue(opDdl, ixNode.Attributes.Item(j).Value, "[noText]")
                        ElseIf strTmp = "v1" Then
                            '設定 TEXTBOX V1
                            CType(oRow.FindControl("txtv1_" & i), TextBox).Text = ixNode.Attributes.Item(j).Value
                        ElseIf strTmp = "v2" Then
                            CType(oRow.FindControl("txtv2_" & i), TextBox).Text = ixNode.Attributes.Item(j).Value
                        End If

                    Next
                End If
            End If
        Next
    End Sub

    Private Sub btnQry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQry.ServerClick
        ' Validation runs before the XML is built, so values that fail the validators never reach
        ' the session.
        Me.Validate()
        If Not Me.IsValid Then Exit Sub
        newXML()
        Response.Redirect((Me.ViewState("aepUrl") & "?ifHasCond=1&" & Me.ViewState("para")))
    End Sub
    ''' <summary>
    ''' Builds a conds root with one cond element for each checked row. Each attribute name is taken
    ''' from a control's ID, from the fourth character up to the first underscore. For example,
    ''' "chkfldName_2" gives fldName, "cboop_2" gives op, "txtv1_2" gives v1 and "lblbaseType_2"
    ''' gives baseType. The result replaces Session("DataCond").
    ''' </summary>
    Public Sub newXML()
        Dim i As Integer
        Dim oj As Object
        Dim xDom As New XmlDocument
        Dim ixNode As XmlElement
        Dim rootxNode As XmlElement
        Dim strTmp As String
        Dim oCell As TableCell, oRow As TableRow

        rootxNode = xDom.CreateElement("conds")
        For i = 0 To tCond.Rows.Count - 1
            oRow = tCond.Rows(i)
            If oRow.Cells.Count > 1 Then
                If CType(oRow.FindControl("chkfldName_" & i), CheckBox).Checked Then
                    ixNode = xDom.CreateElement("cond")
                    For Each oCell In oRow.Cells
                        For Each oj In oCell.Controls
                            ' The control's class name decides how its value is read. Validators
                            ' and calendar images fall through to the Else branch and are skipped.
                            strTmp = oj.GetType.Name.ToLower
                            If strTmp = "checkbox" Then
                                strTmp = CType(oj, CheckBox).Text
                            ElseIf strTmp = "dropdownlist" Then
                                strTmp = CType(oj, DropDownList).SelectedItem.Value
                            ElseIf strTmp = "textbox" Then
                                '判斷textbox由於需要放在dropdownlist後面所以會有兩個textbox.在取值時只要真正的那個.
                                If Right(CType(oj, TextBox).ID, 2) = "_a" Then
                                    strTmp = Nothing
                                Else
                                    strTmp = CType(oj, TextBox).Text
                                End If
                            ElseIf strTmp = "label" Then
                                strTmp = CType(oj, Label).Text
                            Else
                                strTmp = Nothing
                            End If
                            If Not strTmp Is Nothing Then
                                ixNode.SetAttribute(oj.id.ToString.Substring(3, oj.id.ToString.IndexOf("_") - 3), strTmp)
                            End If
                        Next
                    Next
                    rootxNode.AppendChild(ixNode)
                End If
            End If
        Next
        Session("DataCond") = rootxNode.OuterXml
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.ServerClick
        ' Returns to view.aspx without changing Session("DataCond"), passing ifHasCond=0.
        Response.Redirect((Me.ViewState("aepUrl") & "?ifHasCond=0&" & Me.ViewState("para")))
    End Sub
End Class
End Namespace
