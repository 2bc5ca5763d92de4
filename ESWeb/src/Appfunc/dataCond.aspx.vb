' Builds a query-condition form from the tables and fields of the report named in
' Session("repref"), and turns the user's choices into an XML string kept in Session("DataCond").
' setTConds rebuilds one header row per table and one condition row per field on every request,
' through newTCond, newTCondRow and insertValidatorObj. setTCondValue refills that grid from the
' saved XML, and newXML serializes it back. Control IDs carry the table row index, so both readers
' can find each row's controls by the loop index alone. Both buttons redirect to the "aepUrl"
' address after localUrl has checked it, passing ifHasCond=1 after a query or 0 for back.
Imports ESSvr
Imports ESData
Imports System.Xml
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Namespace Appfunc
Public Class dataCond
    Inherits System.Web.UI.Page
    Protected WithEvents btnQry As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnBack As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents tCond As System.Web.UI.WebControls.Table
    Protected WithEvents ValidationSummary1 As System.Web.UI.WebControls.ValidationSummary
    ''' <summary>
    ''' Next suffix for control IDs. The header row takes index 0 and each row adds one, so each
    ''' suffix equals that row's position in tCond.Rows. For a first table with 2 fields: header is
    ''' row 0, fields use _1 and _2, and the next header is row 3 with its first field at _4.
    ''' </summary>
    Private mRowIndex As Integer = 0
    Public mRm As Resources.ResourceManager
    Private thisConn As inc.connInfo
    Public msBrowserLang As String = ""

#Region " Web ¹Eýì¥Nºb°úª© Designer ²£¥Íªº§@·~ "

    '³o­Ó Web ¹Eýì¥Nºb»Ý­n Web ¹Eýì¥Nºb°úª© Designer ©Ò­n¨D¡C
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '½s½X¿W¥H³]©wªì©l­¶­±
        InitializeComponent()
        ' Without the resource manager no captions can be built, so Init stops before reading the
        ' connection or labelling the buttons.
        mRm = CType(Application("RM"), Resources.ResourceManager)
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available." & _
                "<p>Please contact the administrator.", True)
            Exit Sub
        End If
        ' The browser language comes from the request thread's UI culture, lower-cased, for
        ' example "zh-tw".
        msBrowserLang = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower()

        '01. connect database
        thisConn = Session("conn")

        btnQry.Value = mRm.GetString("00071")   '¬d¸ß
        btnBack.Value = mRm.GetString("00072")  '¦^¤W¤@­¶
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The grid is rebuilt on every request, postbacks included, so posted values and
        ' validators can bind to controls with the same IDs. This relies on thisConn having been
        ' set in Page_Init.
        Call setTConds(Session("repref"))
        ' Saved conditions are restored only on the first GET; on a postback the user's posted
        ' entries are kept instead.
        If Not IsPostBack Then
            '¦ì¸Ë¹w³]­È¡B³]¸mÄÝ©Ê¡B½Õ¥Î¨Æ¥ó
            If Session("DataCond") IsNot Nothing Then
                If Session("DataCond") <> "" Then
                    setTCondValue(Session("DataCond"))
                End If
            End If
            ' The return address is held in ViewState so it survives the postbacks of btnQry and
            ' btnBack.
            ViewState("aepUrl") = Request.QueryString("aepUrl")
            Me.DataBind()
        End If
    End Sub

    Sub setTConds(ByVal repref As String)
        Dim I As Integer

        ' Clearing first keeps row positions in step with mRowIndex, which starts at 0 for each
        ' new page instance.
        tCond.Controls.Clear()

        Dim aTemp1 As New ESSvr.Template
        If Not aTemp1.connect(thisConn.Server, thisConn.DBName) Then
            ' On a failed connect the error number is offset by the constant and sent as text, and
            ' the grid stays empty.
            errWindow.errDebug(Me, CStr(aTemp1.errNumber + 2147221504), aTemp1.ErrDescription, True)
            aTemp1 = Nothing
            Exit Sub
        End If

        Dim mTabs As New ESData.ESTables, aTab As ESData.ESTable
        mTabs = aTemp1.GetTables(repref, 1, -1, -1)
        If mTabs Is Nothing Then
            errWindow.errDebug(Me, CStr(aTemp1.errNumber + 2147221504), aTemp1.ErrDescription, True)
            aTemp1 = Nothing : mTabs = Nothing
            Exit Sub
        End If
        ' A report with no tables leaves an empty grid. Both buttons still work, and a query then
        ' saves an empty conds element.
        If mTabs.Count = 0 Then
            aTemp1 = Nothing : mTabs = Nothing
            Exit Sub
        End If
        ' ESTables and ESFields are indexed from 1, so the loops run from 1 to Count.
        For I = 1 To mTabs.Count
            aTab = mTabs.Item(I)
            Call newTCond(aTab)
        Next

        mTabs = Nothing
        aTemp1 = Nothing
    End Sub

    Sub newTCond(ByVal Tab As ESData.ESTable)
        Dim I As Integer
        'insert the first row, mainly for tablename
        Dim newTR As New TableRow, newTD As New TableCell
        ' A header row has exactly one cell. setTCondValue and newXML use Cells.Count = 1 to tell
        ' header rows from field rows and to pick up the current table name.
        With newTD
            .Text = Tab.Name
            .BackColor = System.Drawing.Color.FromName(Application("thBgColor"))
            .ColumnSpan = 4
            .HorizontalAlign = HorizontalAlign.Center
            .Height = Unit.Pixel(20)
        End With
        newTR.Cells.Add(newTD)
        tCond.Rows.Add(newTR)
        mRowIndex += 1
        For I = 1 To Tab.Fields.Count
            ' mRowIndex is incremented after each row is built, so newTCondRow and
            ' insertValidatorObj read the index of the row being created.
            Call newTCondRow(Tab, CType(Tab.Fields, ESData.ESFields).Item(I))
            mRowIndex += 1
        Next
        tCond.Attributes.Add("style", "margin-top: 20px;" & _
            "border:1px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
    End Sub
    '³]¸mªF¦è¦C(¬d¸ß±ø¥ó³]©w)
    Sub newTCondRow(ByVal Tab As ESData.ESTable, ByVal Fld As ESData.ESField)
        Dim newTR As New TableRow, newTD As New TableCell
        Dim newChk As New CheckBox, newDDL As DropDownList, newTB As TextBox
        Dim newIMG As HtmlImage, newLBL As Label
        Dim newText, tid As String
        '0.chk col
        With newChk
            ' The prefix of each control ID becomes an XML attribute name in newXML, taken from
            ' character 3 up to the underscore. "chkAlias_5" gives "Alias", "cboop_5" gives "op",
            ' "txtv1_5" gives "v1", and the hidden labels give "id", "style", "baseType" and
            ' "fldName".
            .ID = "chkAlias_" & mRowIndex
            newText = Fld.alias
            ' An empty alias falls back to the field name for the checkbox caption.
            If newText = "" Then newText = Fld.fldName
            .Text = newText
        End With
        newTD.Controls.Add(newChk)
        newTD.Wrap = False
        newTR.Cells.Add(newTD)
        '1.cbo col
        newTD = New TableCell
        newDDL = New DropDownList
        newDDL.ID = "cboop_" & mRowIndex
        newDDL.Page = Me
        ' The comma-separated definition lists the comparison operators. The between, like,
        ' notnull and isnull operators are paired with localized captions after a colon.
        newText = "=,<>,>,>=,<,<=,between:" & mRm.GetString("00287") & ",like:" & mRm.GetString("00073") _
            & ",notnull:" & mRm.GetString("00285") & ",isnull:" & mRm.GetString("00286")
        Call publicCls.CreateDropListBydef(newDDL, newText, "")
        newTD.Controls.Add(newDDL)
        newTR.Cells.Add(newTD)
        '2.t1 col
        newTD = New TableCell
        newTB = New TextBox
        tid = "txtv1_" & mRowIndex
        With newTB
            .ID = tid
            .BorderStyle = BorderStyle.None
        End With
        newTD.Controls.Add(newTB)
        '·s¼W validator by datatype
        Call insertValidatorObj(newTD, 1, Fld.BaseType, Tab.Name, Fld.fldName, tid)
        ' BaseType 3 marks a date field. Its value box gets a calendar icon and a hidden "_a"
        ' companion. The client onchange writes chkDateType's result into "_a", and the date
        ' validator checks that result.
        If Fld.BaseType = 3 Then
            newTB.Attributes.Add("onchange", "vbscript:document.all(""" & tid & "_a"").value=chkDateType(document.all(""" & tid & """).value)")
            newIMG = New HtmlImage
            With newIMG
                .ID = "calIcon1_" & mRowIndex
                .Src = "../images/date.ico"
                .Border = 0
                .Style.Add("cursor", "hand")
                .Attributes.Add("onmouseover", "javascript:calendarInit(""" & tid & """, ""calIcon1_" & mRowIndex & """)")
            End With
            newTD.Controls.Add(newIMG)
            newTB = New TextBox
            With newTB
                .ID = tid & "_a"
                .Style.Add("display", "none")
                ' The hidden flag starts at 1, so an untouched or empty date box passes
                ' validation.
                .Text = CStr(1)
            End With
            newTD.Controls.Add(newTB)
        End If
        newTR.Cells.Add(newTD)
        '3.t2 col
        newTD = New TableCell
        newTB = New TextBox
        tid = "txtv2_" & mRowIndex
        With newTB
            .ID = tid
            .BorderStyle = BorderStyle.None
        End With
        newTD.Controls.Add(newTB)
        '·s¼W validator by datatype
        Call insertValidatorObj(newTD, 2, Fld.BaseType, Tab.Name, Fld.fldName, tid)
        If Fld.BaseType = 3 Then
            newTB.Attributes.Add("onchange", "vbscript:document.all(""" & tid & "_a"").value=chkDateType(document.all(""" & tid & """).value)")
            newIMG = New HtmlImage
            With newIMG
                .ID = "calIcon2_" & mRowIndex
                .Src = "../images/date.ico"
                .Border = 0
                .Style.Add("cursor", "hand")
                .Attributes.Add("onmouseover", "javascript:calendarInit(""" & tid & """, ""calIcon2_" & mRowIndex & """)")
            End With
            newTD.Controls.Add(newIMG)
            newTB = New TextBox
            With newTB
                .ID = tid & "_a"
                .Style.Add("display", "none")
                .Text = CStr(1)
            End With
            newTD.Controls.Add(newTB)
        End If
        newTR.Cells.Add(newTD)
        '4.lblid col
        newTD = New TableCell
        newLBL = New Label
        tid = "lblid_" & mRowIndex
        With newLBL
            .ID = tid
            .Text = Fld.fldId
        End With
        newTD.Controls.Add(newLBL)
        ' Cells 4 to 7 are hidden but their labels stay server-side, so newXML still emits id,
        ' style, baseType and fldName, and setTCondValue matches rows on fldName.
        newTD.Visible = False
        newTR.Cells.Add(newTD)
        '5.lblstyle col
        newTD = New TableCell
        newLBL = New Label
        tid = "lblstyle_" & mRowIndex
        With newLBL
            .ID = tid
            .Text = CStr(Tab.style)
        End With
        newTD.Controls.Add(newLBL)
        newTD.Visible = False
        newTR.Cells.Add(newTD)
        '6.lblbaseType col
        newTD = New TableCell
        newLBL = New Label
        tid = "lblbaseType_" & mRowIndex
        With newLBL
            .ID = tid
            .Text = CStr(Fld.BaseType)
        End With
        newTD.Controls.Add(newLBL)
        newTD.Visible = False
        newTR.Cells.Add(newTD)
        '7.lblfldName col
        newTD = New TableCell
        newLBL = New Label
        tid = "lblfldName_" & mRowIndex
        With newLBL
            .ID = tid
            .Text = Fld.fldName
        End With
        newTD.Controls.Add(newLBL)
        newTD.Visible = False
        newTR.Cells.Add(newTD)

        '¥[¤J¦C
        tCond.Rows.Add(newTR)
    End Sub

    Sub insertValidatorObj(ByVal td As TableCell, ByVal cellIdx As Integer, ByVal baseType As Integer, ByVal tabName As String, ByVal fldName As String, ByVal strId As String)
        ' Only two base types get a validator: 1 (numeric) and 3 (date). All other types accept
        ' any text. cellIdx selects the "from" or "to" error message and keeps the two validator
        ' IDs in a row distinct.
        Select Case baseType
            Case 1
                Dim newICV As New CompareValidator
                With newICV
                    .ID = "cpv" & cellIdx & "_" & mRowIndex
                    .Text = "*"                             '¼Ð¥Ü¦bform
                    .Display = ValidatorDisplay.Dynamic     'Ä~¤W¨Óªºµù§i
                    If cellIdx = 1 Then                     '¿ù»~®ÉªºÂàz
                        .ErrorMessage = "[" & tabName & "] - [" & fldName & "] " & mRm.GetString("00074")
                    Else
                        .ErrorMessage = "[" & tabName & "] - [" & fldName & "] " & mRm.GetString("00076")
                    End If
                    .ControlToValidate = strId              ' =="txtv" & cellIdx & "_" & mRowIndex
                    .Operator = ValidationCompareOperator.DataTypeCheck
                    ' DataTypeCheck with Double accepts anything that parses as a number, for
                    ' example "12.5", and rejects "abc". An empty box is not checked by a
                    ' CompareValidator.
                    .Type = ValidationDataType.Double
                    .Enabled = True
                    .Visible = True
                End With
                td.Controls.Add(newICV)
            Case 3
                Dim newDCV As New CompareValidator
                With newDCV
                    .ID = "cpv" & cellIdx & "_" & mRowIndex
                    .Text = "*"                             '¼Ð¥Ü¦bform
                    .Display = ValidatorDisplay.Dynamic     'Ä~¤W¨Óªºµù§i
                    If cellIdx = 1 Then                     '¿ù»~®ÉªºÂàz
                        ' The date message gets today's short date through rmFunc, so the user
                        ' sees the date format that is expected.
                        .ErrorMessage = "[" & tabName & "] - [" & fldName & "] " & publicCls.rmFunc(mRm.GetString("00075"), New String() {Today.ToShortDateString})
                    Else
                        .ErrorMessage = "[" & tabName & "] - [" & fldName & "] " & publicCls.rmFunc(mRm.GetString("00077"), New String() {Today.ToShortDateString})
                    End If
                    ' The date check validates the hidden "_a" flag, not the visible text. It
                    ' fails unless the client script has left the flag at 1.
                    .ControlToValidate = strId & "_a"       ' =="txtv" & cellIdx & "_" & mRowIndex & "_a"
                    .Operator = ValidationCompareOperator.Equal
                    .Type = ValidationDataType.Double
                    .ValueToCompare = 1
                    .Enabled = True
                    .Visible = True
                End With
                td.Controls.Add(newDCV)
            Case Else
        End Select
    End Sub

    Sub setTCondValue(ByVal strXML As String)
        Dim I, J As Integer, anObj As Object
        Dim xm As New XmlDocument, xn As XmlNode, xe As XmlElement
        Dim baseTabName As String = ""
        ' The XML is expected to have a root with "cond" children carrying tabName, fldName, op,
        ' v1 and v2 attributes, as newXML writes them. Invalid XML throws here.
        xm.LoadXml(strXML)
        xe = xm.DocumentElement
        For I = 0 To tCond.Rows.Count - 1
            Dim tr As TableRow = tCond.Rows(I)
            If tr.Cells.Count = 1 Then
                ' Cell 0 of a header row holds the table name, which scopes the following field
                ' rows in the XPath lookup.
                baseTabName = tr.Cells(0).Text
            Else
                ' A field is matched on both table and field name, so the same field name in two
                ' tables is restored separately.
                xn = xe.SelectSingleNode("cond[@tabName='" & baseTabName & "'][@fldName='" & CType(tr.FindControl("lblfldName_" & I), Label).Text & "']")
                If xn IsNot Nothing Then
                    CType(tr.FindControl("chkAlias_" & I), CheckBox).Checked = True
                    For J = 0 To xn.Attributes.Count - 1
                        ' Only op, v1 and v2 are restored, with names compared case-insensitively.
                        ' The other stored attributes are rebuilt from the database in setTConds.
                        Select Case xn.Attributes.Item(J).Name.ToLower
                            Case "op"
                                publicCls.SetDropListValue(CType(tr.FindControl("cboop_" & I), DropDownList), _
                                    xn.Attributes.Item(J).Value, "[noText]")
                            Case "v1"
                                CType(tr.FindControl("txtv1_" & I), TextBox).Text = xn.Attributes.Item(J).Value
                            Case "v2"
                                CType(tr.FindControl("txtv2_" & I), TextBox).Text = xn.Attributes.Item(J).Value
                            Case Else
                        End Select
                    Next
                End If
            End If
        Next
    End Sub

    Private Sub btnQry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQry.ServerClick
        ' Validate runs explicitly before building the XML, so invalid numbers or dates leave the
        ' user on the page with the summary shown.
        Me.Validate()
        If Not Me.IsValid Then Exit Sub
        Call newXML()
        ' If localUrl rejects the address, the redirect target is just the query string, which
        ' resolves against the current page.
        Response.Redirect(localUrl(CStr(ViewState("aepUrl"))) & "?ifHasCond=1")
    End Sub

    Private Function localUrl(ByVal url As String) As String
        ' Only relative addresses or addresses on the current scheme, host and port are returned
        ' unchanged. For anything else the result is an empty string.
        If String.IsNullOrEmpty(url) Then Return ""
        ' Addresses starting with "//" or a backslash would resolve to another host, so they are
        ' refused before parsing.
        If url.StartsWith("//") OrElse url.StartsWith("/\") OrElse url.StartsWith("\") Then Return ""
        Dim target As Uri = Nothing
        If Not Uri.TryCreate(Request.Url, url, target) Then Return ""
        If String.Compare(target.GetLeftPart(UriPartial.Authority), Request.Url.GetLeftPart(UriPartial.Authority), True) <> 0 Then Return ""
        Return url
    End Function

    Sub newXML()
        Dim I As Integer, anObj As Object, str As String
        Dim xm As New XmlDocument, xe As XmlElement, xe1 As XmlElement, baseTabName As String = ""
        xe1 = xm.CreateElement("conds")
        For I = 0 To tCond.Rows.Count - 1
            Dim tr As TableRow = tCond.Rows(I)
            If tr.Cells.Count = 1 Then
                baseTabName = tr.Cells(0).Text
            Else
                ' Only ticked rows are written. Unticked rows drop out of the saved conditions,
                ' even if they hold values.
                If CType(tr.FindControl("chkAlias_" & I), CheckBox).Checked = True Then
                    xe = xm.CreateElement("cond")
                    xe.SetAttribute("tabName", baseTabName)
                    For Each td As TableCell In tr.Cells
                        For Each anObj In td.Controls
                            ' Dispatch is by lower-cased runtime type name. Validators and
                            ' calendar images fall under Case Else and add no attribute.
                            Select Case anObj.GetType.Name.ToLower
                                Case "checkbox"
                                    str = CType(anObj, CheckBox).Text
                                Case "dropdownlist"
                                    ' The stored op is the item value, not its caption, so
                                    ' setTCondValue can select it again whatever the display
                                    ' language.
                                    str = CType(anObj, DropDownList).SelectedItem.Value()
                                Case "textbox"
                                    ' Hidden "_a" date flags are skipped, so only v1 and v2 carry
                                    ' the date text.
                                    If Right(CType(anObj, TextBox).ID, 2) <> "_a" Then
                                        str = CType(anObj, TextBox).Text
                                    Else
                                        str = Nothing
                                    End If
                                Case "label"
                                    str = CType(anObj, Label).Text
                                Case Else
                                    str = Nothing
                            End Select
                            'attribute name from control id, e.g. txtv1_1 => v1
                            If str IsNot Nothing Then
                                xe.SetAttribute(anObj.id.ToString.Substring(3, anObj.id.ToString.IndexOf("_") - 3), str)
                            End If
                        Next
                    Next
                    xe1.AppendChild(xe)
                End If
            End If
        Next
        ' The conds element is never appended to xm. OuterXml of the detached element is stored,
        ' and setTCondValue later parses it as its own document.
        Session("DataCond") = xe1.OuterXml
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.ServerClick
        ' Back saves nothing and leaves Session("DataCond") as it was.
        Response.Redirect(localUrl(CStr(ViewState("aepUrl"))) & "?ifHasCond=0")
    End Sub
End Class
End Namespace
