Option Strict Off
Option Explicit On 

Imports System.Data.SqlClient
Imports System.Xml
Imports ESWeb.inc.chartCLs
Imports System.Web.UI.WebControls
Imports ESWeb.publicCls
Imports System.Text
Imports ESWeb.basobjCls
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls


Namespace Appfunc

    Partial Public Class main1
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' One handler serves three buttons, told apart by the sender's id. If the session has no
        ''' user, a message is written and the response ends before any XML work.
        ''' </summary>
        Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.ServerClick, btnSaveTempWi.ServerClick, btnUntreadWi.ServerClick
            If Session("UserId") Is Nothing Then
                Response.Write(mRm.GetString("00272"))
                Response.End()
            End If
            ' Without a template root there is nothing to save, so the response simply ends.
            If moTpRoot Is Nothing Then Response.End()

            ' sender is late-bound here, because Option Strict is Off. The temporary-save and
            ' untread buttons pass False as the first makeRcXml argument, and the main save button
            ' passes True.
            If sender.id = "btnSaveTempWi" Or sender.id = "btnUntreadWi" Then
                makeRcXml(False, True)
            Else
                makeRcXml(True, True)
            End If

            ' On error the page is not left. A label names the failing sheet, and the handler
            ' returns with no redirect.
            If mbHasError Then
                Dim myHasFile As Boolean

                '由于 表样中可以插入任意数量的图片，故 迭代到已插入的sheet进行提示，不用alert提示
                Dim lngArrayNo As Integer
                Dim stSheetName As String
                ' miErrorSheetNo is 1-based, and sheet names sit in every second header cell
                ' starting at index 1. For example, sheet 3 gives lngArrayNo 2 and reads cell 5.
                lngArrayNo = miErrorSheetNo - 1
                stSheetName = trSheets.Cells(lngArrayNo * 2 + 1).InnerText
                lblErrDesc.Text = rmFunc(mRm.GetString("00181"), stSheetName, DateAndTime.Today().ToShortDateString)
                lblErrDesc.Visible = True

                myHasFile = False

                ' Pictures or links in the record only add the eval=1 flag on the record root. In
                ' both cases the page stays where it is.
                If Not moPicRoot Is Nothing Then
                    If moPicRoot.ChildNodes.Count > 0 Then
                        myHasFile = True
                    End If
                End If

                If Not moLinkRoot Is Nothing Then
                    If moLinkRoot.ChildNodes.Count > 0 Then
                        myHasFile = True
                    End If
                End If

                If myHasFile = True Then
                    moRcRoot.SetAttribute("eval", 1)
                    Exit Sub
                End If
            Else
                Dim mycls As ESCalculator.calculateFsClass
                ' In the success path the record is adjusted first (dates, and commas when
                ' miIfHasComma is 1). It is then stored encrypted in session state for the save
                ' page.
                setValueByDate(moRcRoot)

                If miIfHasComma = 1 Then
                    RemoveComma(moRcRoot)
                End If

                mycls = New ESCalculator.calculateFsClass
                ' Each XML body is encrypted with the MessageKey app setting. The template, the
                ' record and the lock areas go into separate session keys, each only when its root
                ' exists.
                Dim sMsgKey As String = System.Configuration.ConfigurationSettings.AppSettings.Item("MessageKey")

                If Not moTpRoot Is Nothing Then
                    Session("TpXml") = mycls.EncryptMessage(moTpRoot.OuterXml, sMsgKey)
                End If

                If Not moRcRoot Is Nothing Then
                    Session("rcXml") = mycls.EncryptMessage(moRcRoot.OuterXml, sMsgKey)
                    ' lastRcXml receives the same encrypted string just stored under rcXml.
                    ' lastRepref pairs it with the current repref view-state value.
                    Session("lastRcXml") = Session("rcXml")
                    Session("lastRepref") = ViewState("repref")
                End If

                If Not moLockAreaRoot Is Nothing Then
                    Session("LockArea") = mycls.EncryptMessage(moLockAreaRoot.OuterXml, sMsgKey)
                End If
                mycls = Nothing

                Dim strPara As String
                Dim strUrl As String
                strPara = ViewState("para")

                ' wiId and wiNo are appended only when the stored parameter string lacks them. For
                ' example, "x=1" becomes "x=1&wiId=<id>&wiNo=<no>&submit=btnSave".
                If strPara.IndexOf("&wiId=") < 0 Then
                    strPara = strPara & "&wiId=" & ViewState("wiId")
                End If
                If strPara.IndexOf("&wiNo=") < 0 Then
                    strPara = strPara & "&wiNo=" & ViewState("wino")
                End If

                ' The clicked button's id travels as the submit parameter, so the target page
                ' receives which of the three buttons fired.
                strPara = strPara & "&submit=" & sender.id

                strUrl = "save.aspx?" & strPara

                ' Response.Redirect ends the current response by default, so nothing after it in
                ' this request runs.
                Response.Redirect(strUrl)
            End If
        End Sub

        ''' <summary>
        ''' Adds one row to the table whose id is in txtCurTableId. The form and every client-side
        ''' handler are then rebuilt, the row is added to the record data, and formulas are
        ''' recalculated.
        ''' </summary>
        Private Sub btnAddR_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddR.ServerClick
            Dim strTbId As String
            Dim moTable As XmlElement = Nothing
            strTbId = txtCurTableId.Value
            ' The table element is looked up again after makeRcXml. The element handed to
            ' appandTable and AddRow is therefore the one present in moTpRoot at that point.
            moTable = moTpRoot.SelectSingleNode("ts/t[@i='" & strTbId & "']")

            makeRcXml(False, False)

            moTable = moTpRoot.SelectSingleNode("ts/t[@i='" & strTbId & "']")

            ' The template is extended before makeForm. The grid controls, auto-change handlers
            ' and client formulas are then regenerated from the enlarged template, in this order.
            appandTable(moTpRoot, moLockAreaRoot, moTable, "r", 1)
            makeForm()
            getAutoChgByFs()
            getAutoChgByRule()
            AddHandlerForAutoChg()
            setClientFsByXML()
            AddRow(moRcRoot, moTable, strTbId, "r", 1, 1)
            eValGrid(True, True, False)

            ' Formulas are recalculated over the rebuilt grid so the new row shows computed
            ' values.
            calFsOnPageLoad(False)

            ' Charts are re-bound only when the record has a charts root, with refreshChart as the
            ' callback.
            If Not moChartsRoot Is Nothing Then
                Call setChartsObj(Me, moChartsRoot, moBkRoot, AddressOf Me.refreshChart)
            End If

        End Sub

        ''' <summary>
        ''' This is the column counterpart of btnAddR_Click. It passes "c" to appandTable and
        ''' AddRow, and refuses to run without a logged-in user.
        ''' </summary>
        Private Sub btnAddC_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddC.ServerClick
            If Session("UserId") Is Nothing Then
                Call errWindow.errDebug(Me, 3859, mRm.GetString("00272"), True)
                Exit Sub
            End If
            Dim strTbId As String
            Dim moTable As XmlElement = Nothing
            strTbId = txtCurTableId.Value
            moTable = moTpRoot.SelectSingleNode("ts/t[@i='" & strTbId & "']")

            makeRcXml(False, False)

            appandTable(moTpRoot, moLockAreaRoot, moTable, "c", 1)
            makeForm()
            getAutoChgByFs()
            getAutoChgByRule()
            AddHandlerForAutoChg()
            setClientFsByXML()
            AddRow(moRcRoot, moTable, strTbId, "c", 1, 1)
            eValGrid(True, True, False)

            calFsOnPageLoad(False)

            If Not moChartsRoot Is Nothing Then
                Call setChartsObj(Me, moChartsRoot, moBkRoot, AddressOf Me.refreshChart)
            End If

        End Sub

        Private Sub btnDelR_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelR.ServerClick
            If Session("UserId") Is Nothing Then
                Call errWindow.errDebug(Me, 3859, mRm.GetString("00272"), True)
                Exit Sub
            End If
            delrc("r")
        End Sub

        Private Sub btnDelC_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelC.ServerClick
            If Session("UserId") Is Nothing Then
                Call errWindow.errDebug(Me, 3859, mRm.GetString("00272"), True)
                Exit Sub
            End If
            delrc("c")
        End Sub

        ''' <summary>
        ''' Clears the values of the whole row ("r") or column ("c") through the current cell,
        ''' inside the current table's span. It does not remove the row or column from the template.
        ''' </summary>
        Public Sub delrc(ByVal rc As String)
            Dim strTbId As String
            Dim moTable As XmlElement = Nothing
            strTbId = txtCurTableId.Value
            moTable = moTpRoot.SelectSingleNode("ts/t[@i='" & strTbId & "']")

            Dim strCurCellId As String
            Dim iCurSheet As Integer

            Dim lngR1 As Long
            Dim lngR2 As Long

            Dim lngRow As Long
            Dim lngCol As Long

            Dim myPnGrid As Table


            strCurCellId = txtCurCellId.Value
            ' txtCurCellId has the form "sheet-row-col". For example, "2-5-3" means sheet 2, row
            ' 5, column 3.
            iCurSheet = CInt(Split(strCurCellId, "-")(0))

            ' For a row, the row stays fixed and the loop walks the table's column span c1..c2.
            ' For a column, the loop walks r1..r2 instead.
            If rc = "r" Then
                lngRow = CLng(Split(strCurCellId, "-")(1))
                lngR1 = moTable.GetAttribute("c1")
                lngR2 = moTable.GetAttribute("c2")
            Else
                lngCol = CLng(Split(strCurCellId, "-")(2))
                lngR1 = moTable.GetAttribute("r1")
                lngR2 = moTable.GetAttribute("r2")
            End If

            ' Panels and grids are named by zero-based sheet index, so sheet 2 is found as
            ' Panel1/Grid1.
            If Not PanelMain.FindControl("Panel" & (iCurSheet - 1).ToString) Is Nothing Then
                myPnGrid = PanelMain.FindControl("Panel" & (iCurSheet - 1).ToString).FindControl("Grid" & (iCurSheet - 1).ToString)
            End If

            Dim moCell As TableCell
            Dim moCtl As Control
            Dim moText As TextBox
            Dim moDdl As DropDownList
            Dim myType As String
            Dim lngR As Long
            Dim objItem As ListItem
            Dim strId As String

            ' Example: rc "r", cell "2-5-3", c1=2 and c2=4 clear grid cells (5,2), (5,3) and
            ' (5,4).
            For lngR = lngR1 To lngR2
                If rc = "r" Then
                    lngCol = lngR
                Else
                    lngRow = lngR
                End If

                ' Grid rows and cells are zero-based while row and column numbers are 1-based,
                ' hence the minus one.
                moCell = myPnGrid.Rows(lngRow - 1).Cells(lngCol - 1)
                ' A cell carrying its own ID shows plain text, as insertObject builds for lock -2.
                ' Only that text is blanked, and no recalculation runs.
                If moCell.ID <> "" Then
                    moCell.Text = ""
                Else
                    strId = getId(iCurSheet, lngRow, lngCol)
                    moCtl = moCell.Controls(0)

                    myType = moCtl.GetType.Name.ToLower

                    Select Case myType
                        Case "textbox"
                            moText = moCtl
                            ' Only a non-empty value is cleared, so server formulas are
                            ' recalculated only for cells that actually changed.
                            If moText.Text <> "" Then
                                moText.Text = ""
                                calServerFs(iCurSheet, lngRow, lngCol)
                            End If


                            moText = Nothing
                        Case "dropdownlist"
                            moDdl = moCtl

                            ' The selection is reset, and then the empty-text item is chosen if
                            ' one exists; otherwise the first item is chosen. Either way,
                            ' calServerFs runs for the cell.
                            If moDdl.SelectedItem.Text <> "" Then

                                moDdl.SelectedIndex = -1

                                objItem = moDdl.Items.FindByText("")
                                If Not objItem Is Nothing Then
                                    objItem.Selected = True
                                Else
                                    moDdl.SelectedIndex = 0
                                End If


                                calServerFs(iCurSheet, lngRow, lngCol)
                            End If

                            moDdl = Nothing
                        ' Other control types in a cell are left as they are.
                        Case Else

                    End Select
                End If
            Next
        End Sub

        ''' <summary>
        ''' Handles both the picture upload and the picture delete buttons. An empty posted file
        ''' name is treated as a delete for the current cell.
        ''' </summary>
        Public Sub btnPic_add(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPic.ServerClick, btnDelPic.ServerClick
            If Session("UserId") Is Nothing Then
                Call errWindow.errDebug(Me, 3859, mRm.GetString("00272"), True)
                Exit Sub
            End If

            Dim strFileName As String
            Dim strPicType As String
            Dim isDelPic As Boolean
            isDelPic = False

            If myFile.PostedFile.FileName = "" Then
                isDelPic = True
            End If

            Try
                If isDelPic = False Then
                    strFileName = myFile.PostedFile.FileName
                    Dim arr() As String
                    ' Only the part after the last backslash is kept, since a client may post its
                    ' full local path.
                    arr = Split(strFileName, "\")
                    Dim strFlN As String
                    strFlN = arr(arr.Length - 1)
                    ' The extension runs from the last dot and includes it. For example, "a.b.png"
                    ' gives ".png". A name with no dot makes Mid throw, and the Catch reports it.
                    strPicType = Mid(strFlN, InStrRev(strFlN, "."))
                    If IsBlockedUploadExt(strPicType) Then Throw New ArgumentException("File type not allowed.")

                    Randomize()
                    ' The file is stored in the chart folder beside the application root, named
                    ' from Timer and Rnd plus the original extension.
                    strFileName = Server.MapPath("..") & "\chart\" & Timer & Rnd() & strPicType

                    myFile.PostedFile.SaveAs(strFileName)

                    CleanUpGIF(Server.MapPath("../chart"))
                End If
            Catch ex As Exception
                ' Any failure, including a blocked extension, is reported through errDebug. The
                ' handler returns before the picture XML or the cell is touched.
                Call errWindow.errDebug(Me, -3865, ex.Message, True)

                Exit Sub
            End Try

            Dim strPicId As String
            strPicId = ""

            Dim strCurCellId As String
            strCurCellId = txtCurCellId.Value


            Dim strCurSheet As String
            Dim lngRow As Long
            Dim lngCol As Long
            Dim strCellRng As String

            Dim moXmlPic As XmlElement
            strCurSheet = Split(strCurCellId, "-")(0)
            lngRow = CLng(Split(strCurCellId, "-")(1))
            lngCol = CLng(Split(strCurCellId, "-")(2))

            strCellRng = ColCombiner(lngCol) & lngRow.ToString

            ' A picture is keyed by sheet and cell range, so each cell maps to at most one pic
            ' element.
            moXmlPic = moPicRoot.SelectSingleNode("pic[@sh='" & strCurSheet & "' and @rng='" & strCellRng & "']")
            If isDelPic Then
                If Not moXmlPic Is Nothing Then
                    ' Deleting lowers picNo and removes the element. Nothing is removed when the
                    ' cell had no picture.
                    ViewState("picNo") = ViewState("picNo") - 1
                    moPicRoot.RemoveChild(moXmlPic)
                End If
            Else
                If moXmlPic Is Nothing Then
                    moXmlPic = moRcXml.CreateElement("pic")
                    moPicRoot.AppendChild(moXmlPic)
                    moXmlPic.SetAttribute("i", "")
                End If

                ' Every upload raises picNo, even one that replaces an existing picture. For
                ' example, picNo 2 yields the name "picture3".
                ViewState("picNo") = ViewState("picNo") + 1
                strPicId = "picture" & ViewState("picNo")

                With moXmlPic
                    .SetAttribute("sh", strCurSheet)
                    .SetAttribute("name", strPicId)
                    .SetAttribute("rng", strCellRng)
                    .SetAttribute("path", strFileName)
                    .SetAttribute("type", strPicType)
                    .SetAttribute("state", 1)
                    .SetAttribute("fId", txtCurFldId.Value)
                End With
            End If

            Dim myCell As TableCell
            Dim myTable As Table
            ' The sheet string is converted to a number and reduced by one to reach the zero-based
            ' panel and grid.
            myTable = PanelMain.FindControl("Panel" & (CDbl(strCurSheet) - 1).ToString).FindControl("Grid" & (CDbl(strCurSheet) - 1).ToString)
            myCell = myTable.Rows(lngRow - 1).Cells(lngCol - 1)
            ' A second control is the previous anchor for this cell, so it is removed before a new
            ' one is added.
            If myCell.Controls.Count = 2 Then
                myCell.Controls.Remove(myCell.Controls(1))
            End If
            Dim moCtl As Object
            Dim moText As TextBox
            Dim moAtag As HtmlAnchor
            If myCell.Controls.Count > 0 Then
                moCtl = myCell.Controls(0)
            End If

            ' A cell without controls gets a new text box that takes the cell id, so the picture
            ' name has somewhere to live.
            If moCtl Is Nothing Then
                moText = New TextBox
                With moText
                    .ID = strCurCellId
                End With
                myCell.Controls.Add(moText)
                moCtl = moText
            End If
            moText = moCtl
            With moText
                ' The text box holds the picture name. After a delete, strPicId is still empty, so
                ' the box is cleared.
                .Text = strPicId
            End With

            ' Both branches flag the record root with eval=1 and rebuild the record through
            ' makeRcXml(False, False).
            If isDelPic Then
                If Not moRcRoot Is Nothing Then
                    moRcRoot.SetAttribute("eval", 1)
                End If
                makeRcXml(False, False)
            Else
                Dim strShowPic As String
                Dim strTdAttri As String
                Dim strPicName As String
                moAtag = New HtmlAnchor
                strShowPic = ""
                strTdAttri = ""
                strPicName = Mid(strFileName, InStrRev(strFileName, "\") + 1)
                strShowPic = "<img src='../chart/" & strPicName & "'"

                strTdAttri = "style='border:0;"

                ' The image copies any width and height from the cell control's inline style, and
                ' is drawn without a border.
                If CStr(moCtl.style.item("width")) <> "" Then
                    strTdAttri = strTdAttri & "width:" & moCtl.style.item("width").ToString & ";"
                End If

                If CStr(moCtl.style.item("height")) <> "" Then
                    strTdAttri = strTdAttri & "height:" & moCtl.style.item("height").ToString & ";"
                End If
                strShowPic = strShowPic & strTdAttri & "'></img>"

                With moAtag
                    .ID = strPicId
                    .HRef = "../chart/" & strPicName
                    .Target = "_blank"
                    .InnerHtml = strShowPic
                    .Title = mRm.GetString("00273")
                End With
                myCell.Controls.Add(moAtag)
                ' An editable box with an onfocus script passes that script to the anchor's and
                ' the cell's onclick, replacing any earlier cell onclick.
                If CType(myCell.Controls(0), TextBox).Attributes.Item("onfocus") <> "" And Not CType(myCell.Controls(0), TextBox).ReadOnly Then
                    moAtag.Attributes.Add("onclick", CType(myCell.Controls(0), TextBox).Attributes.Item("onfocus"))
                    myCell.Attributes.Remove("onclick")
                    myCell.Attributes.Add("onclick", CType(myCell.Controls(0), TextBox).Attributes.Item("onfocus"))
                End If
                If Not moRcRoot Is Nothing Then
                    moRcRoot.SetAttribute("eval", 1)
                End If
                makeRcXml(False, False)
            End If
        End Sub

        ''' <summary>
        ''' Mirrors btnPic_add for attachments and link elements. It also accepts a web address,
        ''' which is stored as given and not uploaded.
        ''' </summary>
        Public Sub btnLink_add(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLink.ServerClick, btnDelLink.ServerClick
            If Session("UserId") Is Nothing Then
                Call errWindow.errDebug(Me, 3859, mRm.GetString("00272"), True)
                Exit Sub
            End If

            Dim strFileName As String
            Dim strFlN As String
            Dim strLinkType As String
            Dim isDelLink As Boolean
            Dim isNetAddress As Boolean
            isDelLink = False
            isNetAddress = False

            If myFile.PostedFile.FileName = "" Then
                isDelLink = True
            End If

            Try
                If isDelLink = False Then
                    strFileName = myFile.PostedFile.FileName
                    '判断地址是否为网络地址
                    If strFileName.Length > 4 Then
                        If Left(strFileName, 5).ToLower = "http:" Or Left(strFileName, 6).ToLower = "https:" Then
                            isNetAddress = True
                        End If
                    End If
                    ' A web address keeps its full text as both path and display name, with an
                    ' empty type.
                    If isNetAddress = True Then
                        strFlN = strFileName
                        strLinkType = ""
                    Else
                        Dim arr() As String
                        arr = Split(strFileName, "\")
                        strFlN = arr(arr.Length - 1)
                        strLinkType = Mid(strFlN, InStrRev(strFlN, "."))
                        If IsBlockedUploadExt(strLinkType) Then Throw New ArgumentException("File type not allowed.")

                        Randomize()
                        strFileName = Server.MapPath("..") & "\chart\" & Timer & Rnd() & strLinkType

                        myFile.PostedFile.SaveAs(strFileName)
                        CleanUpGIF(Server.MapPath("../chart"))
                    End If
                End If
            Catch ex As Exception
                Call errWindow.errDebug(Me, -3479, ex.Message, True)
                Exit Sub
            End Try

            Dim strLinkId As String
            strLinkId = ""

            Dim strCurCellId As String
            strCurCellId = txtCurCellId.Value


            Dim strCurSheet As String
            Dim lngRow As Long
            Dim lngCol As Long
            Dim strCellRng As String

            Dim moXmlAttachment As XmlElement
            strCurSheet = Split(strCurCellId, "-")(0)
            lngRow = CLng(Split(strCurCellId, "-")(1))
            lngCol = CLng(Split(strCurCellId, "-")(2))

            strCellRng = ColCombiner(lngCol) & lngRow.ToString

            moXmlAttachment = moLinkRoot.SelectSingleNode("link[@sh='" & strCurSheet & "' and @rng='" & strCellRng & "']")
            If isDelLink Then
                If Not moXmlAttachment Is Nothing Then
                    ' Deleting lowers linkNo. Each add raises it and names the element "link" plus
                    ' the counter.
                    ViewState("linkNo") = ViewState("linkNo") - 1
                    moLinkRoot.RemoveChild(moXmlAttachment)
                End If
            Else
                If moXmlAttachment Is Nothing Then
                    moXmlAttachment = moRcXml.CreateElement("link")
                    moLinkRoot.AppendChild(moXmlAttachment)
                    moXmlAttachment.SetAttribute("i", "")
                End If

                ViewState("linkNo") = ViewState("linkNo") + 1
                strLinkId = "link" & ViewState("linkNo")

                With moXmlAttachment
                    .SetAttribute("sh", strCurSheet)
                    .SetAttribute("name", strLinkId)
                    .SetAttribute("rng", strCellRng)
                    .SetAttribute("path", strFileName)
                    .SetAttribute("type", strLinkType)
                    .SetAttribute("fId", txtCurFldId.Value)
                    ' display holds the text shown in the cell: the original file name without its
                    ' folder, or the full web address.
                    .SetAttribute("display", strFlN)
                End With
            End If

            Dim myCell As TableCell
            Dim myTable As Table
            myTable = PanelMain.FindControl("Panel" & (CDbl(strCurSheet) - 1).ToString).FindControl("Grid" & (CDbl(strCurSheet) - 1).ToString)
            myCell = myTable.Rows(lngRow - 1).Cells(lngCol - 1)
            If myCell.Controls.Count = 2 Then
                myCell.Controls.Remove(myCell.Controls(1))
            End If
            Dim moCtl As Object
            Dim moText As TextBox
            Dim moAtag As HtmlAnchor
            If myCell.Controls.Count > 0 Then
                moCtl = myCell.Controls(0)
            End If

            If moCtl Is Nothing Then
                moText = New TextBox
                With moText
                    .ID = strCurCellId
                End With
                myCell.Controls.Add(moText)
                moCtl = moText
            End If
            moText = moCtl
            With moText
                .Text = strLinkId
            End With

            If isDelLink Then
                If Not moRcRoot Is Nothing Then
                    moRcRoot.SetAttribute("eval", 1)
                End If
                makeRcXml(False, False)
            Else
                moAtag = New HtmlAnchor
                With moAtag
                    .ID = strLinkId
                    ' The anchor points either at the web address or at the stored copy in the
                    ' chart folder. Its text is the display name, not the stored file name.
                    If isNetAddress Then
                        .HRef = strFileName
                    Else
                        .HRef = "../chart/" & Mid(strFileName, InStrRev(strFileName, "\") + 1)
                    End If
                    .Target = "_blank"
                    .InnerText = strFlN
                End With
                myCell.Controls.Add(moAtag)
                If Not moRcRoot Is Nothing Then
                    moRcRoot.SetAttribute("eval", 1)
                End If
                makeRcXml(False, False)
            End If
        End Sub

        ''' <summary>
        ''' Lower-cases the extension and trims trailing dots and spaces, so ".ASPX. " is tested as
        ''' ".aspx". Any colon, or a listed extension, returns True.
        ''' </summary>
        Private Function IsBlockedUploadExt(ByVal strExt As String) As Boolean
            Dim strTest As String
            strTest = strExt.ToLower().TrimEnd("."c, " "c)
            If strTest.IndexOf(":") >= 0 Then Return True
            Select Case strTest
                Case ".aspx", ".asp", ".ashx", ".asmx", ".ascx", ".asax", ".axd", ".config", ".cs", ".vb", _
                     ".svc", ".soap", ".rem", ".master", ".cshtml", ".vbhtml", ".shtml", ".shtm", ".stm", _
                     ".cer", ".cdx", ".idc", ".htr", ".php", ".jsp", ".pl", ".cgi", ".exe", ".dll", ".com", _
                     ".bat", ".cmd", ".js", ".vbs", ".wsf", ".hta", ".ps1"
                    Return True
            End Select
            Return False
        End Function
    End Class

End Namespace
