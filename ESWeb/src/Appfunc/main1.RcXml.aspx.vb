' Builds the record XML under moRcRoot from the sheet template under moTpRoot and from the values
' currently entered in the page's grid tables. It can also mark missing required values and bad
' data types on those grids. makeRcXml walks each template t element, finds the matching Grid
' table inside its Panel control, and reads each cell through getVal. getVal returns the text of a
' plain cell, text box or drop-down, and can attach its own red type markers. Records go into a
' single d element holding one t per template id, each with r rows of f fields carrying the value
' in v; existing t, r and f nodes are reused in place, so a later call updates the same document.
' Errors are reported through mbHasError and miErrorSheetNo, where only the first failing sheet
' number is kept.
Imports System.Xml
Imports Microsoft.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Appfunc
Partial Public Class main1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The layout type s on each template t selects how cells map to records: 0 is one record, 1
    ''' repeats down rows r1 to r2, 2 repeats across columns c1 to c2, and 3 crosses row headers
    ''' (hm=1) with column headers (hm=2) over data fields (hm=0). Returns True after a pass when
    ''' both roots exist; otherwise no value is returned explicitly, so the result is the default
    ''' False. needChkNull adds red asterisks to empty required (nn=1) cells, and needChkDataType is
    ''' passed through to getVal.
    ''' </summary>
    Public Function makeRcXml(Optional ByVal needChkNull As Boolean = False, Optional ByVal needChkDataType As Boolean = False) As Boolean
        Dim bSheetNeedInsert As Boolean
        Dim bLastInsert As Boolean
        Dim iCol As Long
        Dim lRow As Long
        Dim lXRepeat As Long
        Dim lYRepeat As Long
        Dim lYStart As Long
        Dim lRowStart As Long
        Dim lColStart As Long
        Dim lYCount As Long
        Dim lXCount As Long
        Dim iDataType As Integer
        Dim bRowNullAll As Boolean
        Dim iSheetNo As Integer
        Dim oSht As XmlElement
        Dim oFld As XmlElement
        Dim oRow As XmlElement
        Dim oCell As XmlElement
        Dim oGrid As System.Web.UI.WebControls.Table
        Dim sSheetId As String
        Dim sFieldId As String
        Dim oLabel As System.Web.UI.WebControls.Label


        Dim sVal As String
        Dim oRowList As System.Xml.XmlNodeList
        Dim oShtType As XmlElement
        Dim oRowType As XmlElement
        Dim oFldType As XmlElement
        Dim iType As Integer
        Dim sFieldType As String
        Dim bAllRowNullAll As Boolean
        Dim sNullAllRowNo As String
        Dim sNullAllRowNoT As String
        Dim sAllRowNullAllNo As String
        Dim iNullRowNo As Long
        Dim vRow As Object
        Dim vAllRow As Object
        Dim lIdx As Long

        If (Not moTpRoot Is Nothing) AndAlso (Not moRcRoot Is Nothing) Then
            bLastInsert = False
            sNullAllRowNo = ""
            sAllRowNullAllNo = ""
            bSheetNeedInsert = True
            bRowNullAll = True

            ' Only the first d under the record root is used; it is created and appended when
            ' absent.
            oSht = CType(moRcRoot.SelectSingleNode("d"), XmlElement)
            oRowList = moTpRoot.GetElementsByTagName("t")

            If oSht Is Nothing Then
                oSht = moRcXml.createElement("d")
                moRcRoot.appendChild(oSht)
                bLastInsert = True
            End If
            For Each oShtType In oRowList
                iSheetNo = CType(oShtType.getAttribute("sh"), Integer)
                iType = CType(oShtType.getAttribute("s"), Integer)
                sSheetId = oShtType.getAttribute("i")
                ' Panels and grids are named by zero-based index, so template sheet sh=1 reads
                ' Panel0 and Grid0.
                If Not PanelMain.FindControl("Panel" + (iSheetNo - 1).ToString) Is Nothing Then
                    oGrid = CType(PanelMain.FindControl("Panel" + (iSheetNo - 1).ToString).FindControl("Grid" + (iSheetNo - 1).ToString), System.Web.UI.WebControls.Table)
                End If

                ' The record t for this sheet is looked up by the template id i; when found it is
                ' refreshed in place rather than rebuilt.
                oFld = CType(oSht.selectSingleNode("t[@i='" & sSheetId & "']"), xmlelement)

                If oFld Is Nothing Then
                    bLastInsert = True
                Else
                    bLastInsert = False
                    ' For a cross layout the dimensions are recomputed on every pass: rn1 is the
                    ' row-header span r2-r1+1 and rn2 the column-header span c2-c1+1, e.g. r1=5,
                    ' r2=8 gives rn1=4. Both are read back further down to size the cross loops.
                    If iType = 3 Then
                        oRowType = CType(oShtType.selectSingleNode("f[@hm=1]"), xmlelement)
                        oFld.SetAttribute("rn1", CType(CType(oRowType.getAttribute("r2"), Long) - CType(oRowType.getAttribute("r1"), Long) + 1, String))
                        oRowType = CType(oShtType.selectSingleNode("f[@hm=2]"), xmlelement)
                        oFld.SetAttribute("rn2", CType(CType(oRowType.getAttribute("c2"), Long) - CType(oRowType.getAttribute("c1"), Long) + 1, String))
                    End If
                End If
                If bLastInsert Then
                    oFld = moRcXml.createElement("t")
                    oSht.appendChild(oFld)
                    oFld.SetAttribute("i", sSheetId)
                    If iType = 3 Then
                        oRowType = CType(oShtType.selectSingleNode("f[@hm=1]"), xmlelement)
                        oFld.SetAttribute("rn1", CType(CType(oRowType.getAttribute("r2"), Long) - CType(oRowType.getAttribute("r1"), Long) + 1, String))
                        oRowType = CType(oShtType.selectSingleNode("f[@hm=2]"), xmlelement)
                        oFld.SetAttribute("rn2", CType(CType(oRowType.getAttribute("c2"), Long) - CType(oRowType.getAttribute("c1"), Long) + 1, String))
                    End If
                End If

                If iType = 0 Then
                    ' A single-record sheet keeps just one r, numbered 1; an existing first child
                    ' is reused, otherwise a new row is made and bLastInsert set.
                    If Not bLastInsert And oFld.ChildNodes.Count > 0 Then
                        oRow = CType(oFld.FirstChild, XmlElement)
                    Else
                        bLastInsert = True
                        oRow = moRcXml.createElement("r")
                        oRow.SetAttribute("n", CType(1, String))
                        oFld.appendChild(oRow)
                    End If

                    For Each oFldType In oShtType.childNodes
                        sFieldId = oFldType.getAttribute("i")
                        lRow = CType(oFldType.getAttribute("r1"), Long)
                        iCol = CType(oFldType.getAttribute("c1"), Long)
                        iDataType = CType(oFldType.getAttribute("bt"), Integer)
                        sVal = getVal(oGrid, lRow, iCol, needChkDataType, iDataType)

                        ' Empty required fields in a single record are marked at once with a red
                        ' asterisk in the grid cell at the field's 1-based r1,c1 position.
                        If needChkNull And sVal = "" And CType(oFldType.getAttribute("nn"), Double) = 1 Then
                            If Not mbHasError Then mbHasError = True : miErrorSheetNo = iSheetNo
                            oLabel = New System.Web.UI.WebControls.Label()
                            oGrid.Rows(lRow - 1).Cells(iCol - 1).Controls.Add(oLabel)
                            oLabel.Text = "*"
                            oLabel.ForeColor = System.Drawing.Color.Red
                        End If

                        ' Fields are matched by id i, so a reused row updates its existing f and
                        ' only missing ones are created. A template s of -1 is stored as 0.
                        oCell = CType(oRow.selectSingleNode("f[@i='" + sFieldId + "']"), XmlElement)

                        If oCell Is Nothing Then
                            oCell = moRcXml.createElement("f")
                            oRow.appendChild(oCell)
                            With oCell
                                .setattribute("i", oFldType.getAttribute("i"))
                                .SetAttribute("s", CStr(IIf(CType(oFldType.getAttribute("s"), Double) = -1, 0, oFldType.getAttribute("s"))))
                                .setattribute("bt", CType(iDataType, String))
                            End With
                        End If
                        ' Date fields (bt=3) that parse as dates are stored as the result of
                        ' publicCls.dateToNum, and only if that result is numeric; otherwise v is
                        ' left as it was. Every other value, including text that fails to parse as
                        ' a date, is stored as read.
                        If iDataType = 3 And IsDate(sVal) Then
                            sVal = CType(publicCls.dateToNum(sVal), String)
                            If IsNumeric(sVal) Then
                                oCell.setattribute("v", sVal)
                            End If
                        Else
                            oCell.setattribute("v", sVal)
                        End If

                    Next
                    oFld.setattribute("rn", (CType(1, String)))

                ElseIf iType = 1 Or iType = 2 Then
                    ' lYStart is the span minus one, so the loop runs r2-r1+1 times (type 1) or
                    ' c2-c1+1 times (type 2); e.g. r1=3, r2=7 reads grid rows 3 to 7 as records 1
                    ' to 5.
                    lRowStart = CType(oShtType.getAttribute("r1"), Long)
                    lColStart = CType(oShtType.getAttribute("c1"), Long)
                    iNullRowNo = 0
                    bSheetNeedInsert = True
                    If iType = 1 Then
                        lYStart = CType(CType(oShtType.getAttribute("r2"), Double) - lRowStart, Long)
                    Else
                        lYStart = CType(CType(oShtType.getAttribute("c2"), Double) - lColStart, Long) '当横向重复时,该值是重复的列数.
                    End If
                    For lYRepeat = 0 To lYStart
                        bSheetNeedInsert = True
                        ' iNullRowNo counts the records kept so far and doubles as the index of
                        ' the next existing r to reuse. Past the end of the existing children, a
                        ' new row is appended.
                        If iNullRowNo > oFld.ChildNodes.Count - 1 Then
                            bLastInsert = True
                            oRow = moRcXml.createElement("r")
                            oFld.appendChild(oRow)
                            oRow.setattribute("n", CType(lYRepeat + 1, String))
                        Else
                            bLastInsert = False
                            oRow = CType(oFld.childNodes(CType(iNullRowNo, Integer)), XmlElement)
                            oRow.SetAttribute("n", CType(lYRepeat + 1, String))
                        End If
                        iNullRowNo = iNullRowNo + 1
                        ' Type 1 moves the row and takes each field's column from its c1; type 2
                        ' moves the column and takes each field's row from its r1.
                        If iType = 1 Then
                            lRow = CType(lRowStart + lYRepeat, Long)
                        Else
                            iCol = CType(lColStart + lYRepeat, Long)
                        End If
                        For Each oFldType In oShtType.childNodes
                            sFieldId = oFldType.getAttribute("i")
                            If iType = 1 Then
                                iCol = CType(oFldType.getAttribute("c1"), Long)
                            Else
                                lRow = CType(oFldType.getAttribute("r1"), Long)
                            End If
                            iDataType = CType(oFldType.getAttribute("bt"), Integer)

                            sVal = getVal(oGrid, lRow, iCol, needChkDataType, iDataType)

                            ' A record counts as filled once any field has text, except that a
                            ' numeric field (bt=1) holding "0" still counts as empty.
                            If sVal <> "" And Not (iDataType = 1 And sVal = "0") Then
                                bSheetNeedInsert = False
                            End If

                            ' Missing required cells are gathered as ",row:col" entries and
                            ' flagged only if the record turns out not to be empty, so blank
                            ' repeat rows raise no error.
                            If needChkNull And sVal = "" And CType(oFldType.getAttribute("nn"), Double) = 1 Then
                                sNullAllRowNo = sNullAllRowNo & "," & lRow.ToString & ":" & iCol.ToString
                            End If
                            copyVal(oGrid, lRow, iCol)

                            ' On a newly appended row there is nothing to find, so a fresh f is
                            ' always created; on a reused row the existing field is looked up by
                            ' id.
                            If Not bLastInsert Then
                                oCell = CType(oRow.selectSingleNode("f[@i='" + sFieldId + "']"), XmlElement)
                            End If

                            If oCell Is Nothing Or bLastInsert Then
                                oCell = moRcXml.createElement("f")
                                oRow.appendChild(oCell)
                                With oCell
                                    .setattribute("i", oFldType.getAttribute("i"))
                                    .SetAttribute("s", CStr(IIf(CType(oFldType.getAttribute("s"), Double) = -1, 0, oFldType.getAttribute("s"))))
                                    .setattribute("bt", CType(iDataType, String))
                                End With
                            End If
                            If iDataType = 3 And IsDate(sVal) Then
                                sVal = CType(publicCls.dateToNum(sVal), String)
                                If IsNumeric(sVal) Then
                                    oCell.setattribute("v", sVal)
                                End If
                            Else
                                oCell.setattribute("v", sVal)
                            End If
                        Next oFldType

                        ' nu=1 marks a record whose fields are all empty in the sense used above.
                        If bSheetNeedInsert Then
                            oRow.setattribute("nu", CType(1, String))
                        Else
                            oRow.setattribute("nu", CType(0, String))
                        End If

                        ' A new empty record is removed again and the counter stepped back, so the
                        ' next repeat appends in its place. An existing empty record stays in the
                        ' tree with nu=1.
                        If bSheetNeedInsert And bLastInsert Then
                            oFld.removeChild(oRow)
                            iNullRowNo = iNullRowNo - 1
                        End If
                        If needChkNull And (Not bSheetNeedInsert) And sNullAllRowNo <> "" Then
                            If Not mbHasError Then mbHasError = True : miErrorSheetNo = iSheetNo
                            ' The leading comma is stripped and each row:col pair is turned back
                            ' into 0-based indexes; e.g. ",4:2,4:5" puts asterisks in
                            ' Rows(3).Cells(1) and Rows(3).Cells(4).
                            sNullAllRowNo = sNullAllRowNo.Substring(1)
                            vRow = sNullAllRowNo.Split(","c)
                            For lIdx = 0 To UBound(vRow)
                                oLabel = New System.Web.UI.WebControls.Label()
                                oGrid.Rows(CType(CType(Split(CStr(vRow(lIdx)), ":")(0), Double) - 1, Integer)).Cells(CType(CType(Split(CStr(vRow(lIdx)), ":")(1), Double) - 1, Integer)).Controls.Add(oLabel)
                                oLabel.Text = "*"
                                oLabel.ForeColor = System.Drawing.Color.Red
                            Next
                        End If

                        ' The list is cleared per record, so each record's missing cells are
                        ' judged only against that record's own content.
                        sNullAllRowNo = ""
                    Next
                    ' When no records were kept, oRow still refers to the last one removed. It is
                    ' numbered 1 and attached again so the sheet holds one blank row, while rn is
                    ' set to 0.
                    If iNullRowNo = 0 Then
                        oRow.setattribute("n", CType(1, String))
                        If Not oRow Is Nothing Then oFld.appendChild(oRow)
                        oFld.setattribute("rn", (CType(0, String)))
                    Else
                        ' rn holds the number of records kept.
                        oFld.setattribute("rn", (CType(iNullRowNo, String)))
                    End If
                ElseIf iType = 3 Then
                    ' The first hm=0 field gives the data origin, and cross cell (y,x) reads data
                    ' fields at r1+y, c1+x. For example, rn1=4 and rn2=3 produce 12 records
                    ' numbered 1 to 12, going across each header row in turn.
                    oFldType = CType(oShtType.selectSingleNode("f[@hm=0]"), xmlelement)
                    lYCount = CType(oFld.getAttribute("rn1"), Long)
                    lXCount = CType(oFld.getAttribute("rn2"), Long)
                    lRowStart = CType(oFldType.getAttribute("r1"), Long)
                    lColStart = CType(oFldType.getAttribute("c1"), Long)
                    iNullRowNo = 0
                    bAllRowNullAll = False
                    For lYRepeat = 0 To lYCount - 1
                        For lXRepeat = 0 To lXCount - 1
                            bSheetNeedInsert = True
                            bRowNullAll = True

                            If iNullRowNo > oFld.ChildNodes.Count - 1 Then
                                bLastInsert = True
                                oRow = moRcXml.createElement("r")
                                oFld.appendChild(oRow)
                                oRow.setattribute("n", CType(iNullRowNo + 1, String))
                            Else
                                bLastInsert = False
                                oRow = CType(oFld.childNodes(CType(iNullRowNo, Integer)), XmlElement)
                                oRow.SetAttribute("n", CType(iNullRowNo + 1, String))
                            End If
                            iNullRowNo = iNullRowNo + 1

                            ' x holds the 1-based row-header position and y the 1-based
                            ' column-header position of the cross cell.
                            oRow.setattribute("x", CType(lYRepeat + 1, String))
                            oRow.setattribute("y", CType(lXRepeat + 1, String))

                            For Each oFldType In oShtType.childNodes
                                sFieldId = oFldType.getAttribute("i")
                                iDataType = CType(oFldType.getAttribute("bt"), Integer)
                                sFieldType = oFldType.getAttribute("hm")
                                ' Row headers (hm=1) follow the current row at their own c1, and
                                ' column headers (hm=2) follow the current column at their own r1.
                                ' Each record therefore carries its two header values alongside
                                ' the data.
                                If sFieldType = CType(0, String) Then
                                    lRow = CType(lRowStart + lYRepeat, Long)
                                    iCol = CType(lColStart + lXRepeat, Long)
                                ElseIf sFieldType = CType(1, String) Then
                                    lRow = CType(lRowStart + lYRepeat, Long)
                                    iCol = CType(oFldType.getAttribute("c1"), Long)
                                ElseIf sFieldType = CType(2, String) Then
                                    lRow = CType(oFldType.getAttribute("r1"), Long)
                                    iCol = CType(lColStart + lXRepeat, Long)
                                End If
                                sVal = getVal(oGrid, lRow, iCol, needChkDataType, iDataType)

                                ' bSheetNeedInsert tracks only the data fields, while bRowNullAll
                                ' tracks every field and is what sets nu. Empty records are never
                                ' removed in this layout.
                                If Not sVal = "" And CType(oFldType.getAttribute("hm"), Double) = 0 And Not (iDataType = 1 And sVal = "0") Then
                                    bSheetNeedInsert = False
                                End If
                                If Not sVal = "" And Not (iDataType = 1 And sVal = "0") Then
                                    bRowNullAll = False
                                End If
                                ' A header cell is shared by many records, so a position already
                                ' in sAllRowNullAllNo is skipped by searching for it wrapped in
                                ' commas; e.g. ",5:2," is found inside ",,5:2,".
                                If needChkNull And sVal = "" And CType(oFldType.getAttribute("nn"), Double) = 1 Then
                                    sNullAllRowNoT = lRow.ToString & ":" & iCol.ToString

                                    If ("," & sAllRowNullAllNo & ",").IndexOf("," & sNullAllRowNoT & ",") < 0 Then
                                        sNullAllRowNo = sNullAllRowNo & "," & sNullAllRowNoT
                                    End If
                                    ' Once an empty required data field is seen, bAllRowNullAll
                                    ' stays True for the rest of the sheet, since it is cleared
                                    ' only before the loops.
                                    If CType(oFldType.getAttribute("hm"), Double) = 0 Then bAllRowNullAll = True
                                End If
                                copyVal(oGrid, lRow, iCol)

                                If Not bLastInsert Then
                                    oCell = CType(oRow.selectSingleNode("f[@i='" + sFieldId + "']"), XmlElement)
                                End If
                                If bLastInsert Or oCell Is Nothing Then

                                    oCell = moRcXml.createElement("f")
                                    oRow.appendChild(oCell)
                                    With oCell
                                        .setattribute("i", oFldType.getAttribute("i"))
                                        .SetAttribute("s", CStr(IIf(CType(oFldType.getAttribute("s"), Double) = -1, 0, oFldType.getAttribute("s"))))
                                        .setattribute("bt", CType(iDataType, String))
                                    End With
                                End If

                                If iDataType = 3 And IsDate(sVal) Then
                                    sVal = CType(publicCls.dateToNum(sVal), String)
                                    If IsNumeric(sVal) Then
                                        oCell.setattribute("v", sVal)
                                    End If
                                Else
                                    oCell.setattribute("v", sVal)
                                End If
                            Next oFldType
                            If bRowNullAll Then
                                oRow.setattribute("nu", CType(1, String))
                            Else
                                oRow.setattribute("nu", CType(0, String))
                            End If
                            ' A record's missing cells are kept when it has any data value or
                            ' bAllRowNullAll has been set; otherwise they are dropped when the
                            ' per-record list is cleared.
                            If needChkNull And (Not bSheetNeedInsert Or bAllRowNullAll) And sNullAllRowNo <> "" Then
                                sAllRowNullAllNo = sAllRowNullAllNo & sNullAllRowNo
                            End If

                            sNullAllRowNo = ""
                        Next
                    Next

                    '在这个位置进行空行非行检查.不论sheet 成功都在
                    If sAllRowNullAllNo <> "" Then
                        ' Collected positions are flagged only after the whole cross has been
                        ' read, and the earlier de-duplication means a shared header cell gets a
                        ' single asterisk.
                        If Not mbHasError Then mbHasError = True : miErrorSheetNo = iSheetNo

                        sAllRowNullAllNo = sAllRowNullAllNo.Substring(1)
                        vAllRow = sAllRowNullAllNo.Split(","c)
                        For lIdx = 0 To UBound(vAllRow)
                            oLabel = New System.Web.UI.WebControls.Label()
                            oGrid.Rows(CType(CType(Split(CStr(vAllRow(lIdx)), ":")(0), Double) - 1, Integer)).Cells(CType(CType(Split(CStr(vAllRow(lIdx)), ":")(1), Double) - 1, Integer)).Controls.Add(oLabel)
                            oLabel.Text = "*"
                            oLabel.ForeColor = System.Drawing.Color.Red
                        Next

                    End If
                    ' Because no cross record is removed, rn here always equals rn1 times rn2.
                    oFld.setAttribute("rn", (CType(iNullRowNo, String)))
                End If

            Next


            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns the current value of the 1-based cell (r,c) of Grid as text. A cell with an ID, or
    ''' with no child controls, gives its own Text; otherwise the first control decides. A TextBox
    ''' gives its text, and a DropDownList gives the selected item's text, or "" when nothing is
    ''' selected. With needChkDataType, a non-blank value that fails the check for bt adds a red
    ''' marker label to the cell.
    ''' </summary>
    Public Function getVal(ByVal Grid As System.Web.UI.WebControls.Table, ByVal r As Long, ByVal c As Long, Optional ByVal needChkDataType As Boolean = False, Optional ByVal bt As Integer = 0) As String
        Dim iSheet As Integer
        Dim oControl As Control
        ' The sheet number is the fifth character of the ID plus one, so Grid0 gives 1, matching
        ' the naming makeRcXml uses.
        iSheet = CType(CType(Mid(Grid.ID, 5, 1), Double) + 1, Integer)

        Dim oCell As System.Web.UI.WebControls.TableCell
        Dim rid As String
        Dim vSheetType As String

        Dim sVal As String
        Dim sTextVal As String
        oCell = Grid.Rows(r - 1).Cells(c - 1)
        rid = getId(iSheet, r, c)
        If oCell.ID <> "" Or oCell.Controls.Count = 0 Then
            sVal = oCell.Text
        Else
            oControl = oCell.Controls(0)
            If oControl Is Nothing Then
                Return ""
            End If
            vSheetType = oControl.GetType().Name.ToLower
            If vSheetType = "textbox" Then
                sVal = CType(oControl, System.Web.UI.WebControls.TextBox).Text
                ' A numeric entry followed by a second TextBox whose text ends in "%" is scaled to
                ' a fraction, e.g. 25 with "%" becomes 0.25.
                If IsNumeric(sVal) Then
                    If oCell.Controls.Count > 1 Then
                        oControl = oCell.Controls(1)

                        If oControl.GetType().Name.ToLower = "textbox" Then
                            sTextVal = CType(oControl, System.Web.UI.WebControls.TextBox).Text
                            If Right(sTextVal, 1) = "%" Then
                                sVal = CType(CType(sVal, Double) / 100, String)
                            End If
                        End If
                    End If
                End If
            ElseIf vSheetType = "dropdownlist" Then


                If CType(oControl, System.Web.UI.WebControls.DropDownList).SelectedIndex < 0 Then
                    sVal = ""
                Else
                    sVal = CType(oControl, System.Web.UI.WebControls.DropDownList).SelectedItem.Text
                End If
            End If
        End If

        ' Numeric-type values strictly between 0 and 1 are reformatted through Format with an
        ' empty format string.
        If bt = 1 AndAlso IsNumeric(sVal) AndAlso (CType(sVal, Double) > 0 And CType(sVal, Double) < 1) Then
            sVal = Format(CType(sVal, Double), "")
        End If

        If needChkDataType Then
            Dim sTmp As String
            Dim oLabel As System.Web.UI.WebControls.Label
            sTmp = ""

            '数据类型检查.
            If sVal.Trim <> "" Then
                ' bt 1 must be numeric and bt 3 must be a date; other types are not checked. "# "
                ' and "d " are the marker texts.
                Select Case bt

                    Case 1
                        If Not IsNumeric(sVal) Then sTmp = "# "
                    Case 3
                        If Not IsDate(sVal) Then sTmp = "d "
                End Select

                ' No marker is added when the cell's last control is already a label, such as one
                ' from an earlier check, so repeated calls do not stack markers.
                If sTmp <> "" AndAlso oCell.Controls.Count > 0 AndAlso oCell.Controls(oCell.Controls.Count - 1).GetType().Name.ToLower = "label" Then
                    sTmp = ""
                End If

                If sTmp <> "" Then
                    ' Only the first failing sheet is recorded in miErrorSheetNo; later errors
                    ' just leave mbHasError set.
                    If Not mbHasError Then mbHasError = True : miErrorSheetNo = iSheet


                    oLabel = New System.Web.UI.WebControls.Label()
                    oLabel.Text = sTmp
                    oLabel.ForeColor = System.Drawing.Color.Red

                    oCell.Controls.Add(oLabel)
                End If
            End If
        End If
        Return sVal

    End Function

End Class
End Namespace
