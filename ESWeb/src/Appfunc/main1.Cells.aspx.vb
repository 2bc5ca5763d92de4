' Builds the merged cells of a form laid out as ASP.NET tables, using the template XML held in
' moTpRoot. procCell treats each child of the "cs" node as one region. For each region it finds
' the anchor cell in the Grid table of the matching Panel and fills it, either through
' insertObject or with a field value formatted by getValByStyle. It then spans the anchor over the
' region and hides the cells it covers. procStyle, which procCell calls for field cells, turns the
' region's "st" node into CSS on the cell and on the text boxes or drop-down list inside it. The
' tables must already contain every row and cell the regions refer to, because cells are found by
' index and never created here.
Imports System
Imports System.Web
Imports System.Xml
Imports System.Web.UI
Imports System.Math
Imports ESSvr
Imports ExtractCls
Imports ESCompiler
Imports System.Web.UI.WebControls
Imports ESDATA

Imports Microsoft.Web.UI.WebControls
Namespace Appfunc
Partial Public Class main1
    Inherits System.Web.UI.Page

#Region " Web 窗体设计器生成的代码 "

#End Region


#Region " 读标页面构建及维护 "

#Region " 页面分解加入Cell "

    ''' <summary>
    ''' Handles each child of "cs" as a rectangular region, where r1,c1 to r2,c2 are 1-based and
    ''' inclusive and sh is a 1-based page number. Covered cells are hidden but never removed, so
    ''' row and column indexes stay valid for regions handled later in the loop.
    ''' </summary>
    Public Sub procCell()

        Dim _objTpN As System.Xml.XmlElement
        Dim _objTpN1 As System.Xml.XmlElement

        Dim _row1 As Long, _col1 As Long, _row2 As Long, _col2 As Long

        Dim _objTb As System.Web.UI.WebControls.Table
        dim _nRow As Integer, _nCol As Integer, _nShowId As Integer

        Dim _objTd As System.Web.UI.WebControls.TableCell
        Dim _objTr As System.Web.UI.WebControls.TableRow
        Dim _objTdn As System.Web.UI.WebControls.TableCell
        Dim _objStN As System.Xml.XmlElement
        dim _strId as string

        Dim _iRow As Integer, _iCol As Integer
        dim _objTe as system.web.ui.control
        Dim _ControlTypeName As String

        Dim _strOut As String

        Dim _objXmlN As XmlElement
        Dim _strInfId as string, _strVal as string

        Dim _objItem As System.Web.UI.WebControls.ListItem

        ' With no "cs" node there is nothing to lay out and the tables are left as they are.
        _objTpN = moTpRoot.SelectSingleNode("cs")
        If _objTpN Is Nothing Then
            Exit Sub
        End If

        For Each _objTpN1 In _objTpN.ChildNodes
            '----裂分---
            _row2 = CLng(_objTpN1.GetAttribute("r2"))
            ' A missing or non-numeric coordinate makes these conversions throw, because there is
            ' no default value.
            _col2 = CLng(_objTpN1.GetAttribute("c2"))
            _row1 = CLng(_objTpN1.GetAttribute("r1"))
            _col1 = CLng(_objTpN1.GetAttribute("c1"))
            _nShowId = CInt(_objTpN1.GetAttribute("sh"))

            ' Page sh maps to controls Panel(sh-1) and Grid(sh-1), so sh=2 looks up Grid1 inside
            ' Panel1. The anchor cell sits at zero-based row r1-1 and column c1-1.
            _objTb = PanelMain.FindControl("Panel" & _nShowId - 1).FindControl("Grid" & _nShowId - 1)
            _objTd = _objTb.Rows(_row1 - 1).Cells(_col1 - 1)

            ' An inf of 0 marks a region that holds an object rather than a bound field; any other
            ' value is the field id used below. A non-numeric inf makes CDbl throw.
            If CDbl(_objTpN1.GetAttribute("inf")) = 0 Then
                Call insertObject(_objTpN1, _objTd, _nShowId, _row1, _col1)
            Else
                _strInfId = _objTpN1.GetAttribute("inf")

                _strVal = ""
                If Not _objTpN1.SelectSingleNode("val") Is Nothing Then
                    _strVal = CType(_objTpN1.SelectSingleNode("val"), XmlElement).GetAttribute("v")
                End If

                ' The field definition is found by its i attribute. When its bt is 3 and the
                ' stored value is numeric, the number is turned into a date with
                ' publicCls.numToDate before formatting.
                _objXmlN = moTpRoot.SelectSingleNode("ts/t/f[@i='" & _strInfId & "']")
                If (Not _objXmlN Is Nothing) AndAlso CDbl(_objXmlN.GetAttribute("bt")) = 3 And IsNumeric(_strVal) Then
                    _strVal = publicCls.numToDate(CDbl(_strVal))
                End If

                ' 把字段值加入单元格
                call getValByStyle(_strInfId, _strVal, _strOut)

                ' An empty formatted value leaves the cell's existing content untouched, but
                ' styling below still runs.
                If _strOut <> "" Then
                    If Not _objTd.Controls.Count = 0 Then
                        _objTe = _objTd.Controls(0)
                        _ControlTypeName = LCase(_objTe.GetType().Name)
                        ' A text box in first position gets the unformatted value _strVal, while a
                        ' second text box, handled below, gets the formatted _strOut.
                        If _ControlTypeName = "textbox" Then
                            CType(_objTe, System.Web.UI.WebControls.TextBox).Text = _strVal
                        ElseIf _ControlTypeName = "dropdownlist" Then
                            ' Items are matched by display text against the formatted value. The
                            ' selection is cleared first so that only one item ends up selected. A
                            ' value missing from the list is appended as a new item so it can
                            ' still be shown.
                            _objItem = CType(_objTe, System.Web.UI.WebControls.DropDownList).Items.FindByText(_strOut)
                            CType(_objTe, System.Web.UI.WebControls.DropDownList).SelectedIndex = -1
                            If Not _objItem Is Nothing Then
                                CType(_objItem, System.Web.UI.WebControls.ListItem).Selected = True
                            Else
                                _objItem = New System.Web.UI.WebControls.ListItem(_strOut)
                                CType(_objTe, System.Web.UI.WebControls.DropDownList).Items.Add(_objItem)
                                CType(_objTe, System.Web.UI.WebControls.DropDownList).SelectedIndex = -1
                                _objItem.Selected = True
                            End If
                        End If
                        If _objTd.Controls.Count > 1 Then
                            _objTe = _objTd.Controls(1)
                            If LCase(_objTe.GetType().Name) = "textbox" Then
                                CType(_objTe, System.Web.UI.WebControls.TextBox).Text = _strOut
                            End If
                        End If
                    Else
                        ' A cell with no controls shows the formatted value as plain text.
                        _objTd.Text = _strOut
                    End If
                End If

                _objStN = _objTpN1.SelectSingleNode("st")
                ' Styling comes from the region's "st" child, and procStyle returns at once when
                ' that child is absent.
                call procStyle(_objTd, _objStN)

            End If

            ' Example: r1=2, c1=3, r2=3, c2=4 gives RowSpan 2 and ColumnSpan 2 on
            ' Rows(1).Cells(2).
            _objTd.RowSpan = CInt(_row2 - _row1 + 1)
            _objTd.ColumnSpan = CInt(_col2 - _col1 + 1)

            ' Hides each cell the span covers except the anchor; in the example above these are
            ' Rows(1).Cells(3), Rows(2).Cells(2) and Rows(2).Cells(3). Each hidden cell loses its
            ' controls and gets an ID from getId, built from page, row and column.
            For _iRow = 0 To _row2 - _row1
                _objTr = _objTb.Rows(CInt(_row1 - 1 + _iRow))
                For _iCol = 0 To _col2 - _col1
                    If _iRow = 0 Then
                        ' On the anchor row only the columns after the first are hidden, since
                        ' column 0 is the anchor itself.
                        If Not _iCol = 0 And (_col2 - _col1) > 0 Then
                            _strId = getId(_nShowId, _row1 + _iRow, _col1 + _iCol)
                            _objTdn = _objTr.Cells(CInt(_col1 - 1 + _iCol))
                            _objTdn.Visible = false
                            _objTdn.Controls.Clear()
                            _objTdn.ID = _strId
                            _objTdn = Nothing
                        End If
                    Else
                        _strId = getId(_nShowId, _row1 + _iRow, _col1 + _iCol)
                        ' _objTd is reused here for covered cells. The anchor has already received
                        ' its spans, so its reference is no longer needed.
                        _objTd = _objTr.Cells(CInt(_col1 - 1 + _iCol))
                        _objTd.Visible = false
                        _objTd.Controls.Clear()
                        _objTd.ID = _strId
                        _objTd = Nothing
                    End If
                Next _iCol
            Next _iRow
            '---裂分END---
        Next _objTpN1

    End Sub

#End Region

#Region " 加入Cell-格式处理 "

    ''' <summary>
    ''' Applies a region's "st" settings. w and h size the cell's controls or the bare cell, a sets
    ''' text alignment, v sets vertical alignment (default bottom), bg sets the background (default
    ''' #FFFFFF), bd sets the CSS class (default td0000), and a nonzero aw makes text boxes
    ''' multi-line.
    ''' </summary>
    Public Sub procStyle(ByRef td As System.web.UI.WebControls.TableCell, ByVal stNode As System.Xml.xmlElement)

        Dim _iStyle As Integer, _bBtn as boolean
        Dim _ctlAdj as system.web.ui.control
        Dim _ctlAdj1 as system.web.ui.control
        Dim _objXmlN As XmlElement
        Dim _strBgColor As String = "#FFFFFF", _strAlign As String = ""
        Dim _strWidth as string
        Dim _strHeight as string, _strVertical As String = ""
        Dim _strBdClass As String = "td0000"
        Dim _imaxwidth as integer = 0

        If stNode Is Nothing Then Exit Sub

        ' Cells already hidden with display:none are not styled.
        If Not td.Style("display") Is Nothing Then
            If td.Style("display").ToLower = "none" Then
                Exit Sub
            End If
        End If

        If Not stNode.Attributes("w") Is Nothing Then
            _strWidth = stNode.GetAttribute("w")
        End If
        If Not stNode.Attributes("h") Is Nothing Then
            _strHeight = stNode.GetAttribute("h")
        End If

        If Not stNode.Attributes("a") Is Nothing Then
            _strAlign = stNode.GetAttribute("a")
        End If
        If Not stNode.Attributes("v") Is Nothing Then
            _strVertical = stNode.GetAttribute("v")
        Else
            _strVertical = "bottom"
        End If
        If Not stNode.Attributes("bg") Is Nothing Then
            _strBgColor = stNode.GetAttribute("bg")
        End If

        If Not stNode.Attributes("bd") Is Nothing Then
            _strBdClass = stNode.GetAttribute("bd")
        End If
        If Not stNode.Attributes("aw") Is Nothing Then
            _imaxwidth = CInt(stNode.GetAttribute("aw"))
        End If

        td.Attributes.Add("class", _strBdClass)

        _bBtn = False
        ' When a button follows the input (second of two controls, or third of three), the last
        ' two characters of the width are stripped as a unit and 20 is taken off to leave room for
        ' the button: "80pt" becomes "60pt". Widths below 20 are not reduced. The flag also stops
        ' text boxes from taking the application background colour.
        If td.Controls.Count = 2 Then
            if lcase(td.controls(1).gettype().name)="htmlbutton" then
                _strWidth = left(_strWidth, len(_strWidth) - 2)
                if cint(_strWidth) >= 20 then
                    _strWidth = cstr(cdbl(_strWidth) - 20) & "pt"
                end if
                _bBtn = True
            end if
        elseif td.Controls.Count = 3 then
            if lcase(td.controls(2).gettype().name)="htmlbutton" then
                _strWidth = left(_strWidth, len(_strWidth) - 2)
                if cint(_strWidth) >= 20 then
                    _strWidth = cstr(cdbl(_strWidth) - 20) & "pt"
                end if
                _bBtn = True
            end if
        end if


        If td.Controls.Count > 0 Then
            _ctlAdj=td.Controls(0)
            Select Case LCase(_ctlAdj.GetType().Name)
                Case "textbox"
                    With CType(_ctlAdj, System.Web.UI.WebControls.TextBox).Style
                        ' Only an editable text box with no button beside it, still at the default
                        ' white, takes the colour in Application("txtbgcolor"). The replaced
                        ' _strBgColor is also what the cell itself receives at the end.
                        If _strBgColor = "#FFFFFF" And Not CType(_ctlAdj, System.Web.UI.WebControls.TextBox).ReadOnly And Not _bBtn Then
                            _strBgColor = Application("txtbgcolor")
                        End If
                        If _strBgColor <> "" Then
                            .Remove("BACKGROUND-COLOR")
                            .Add("BACKGROUND-COLOR", _strBgColor)
                        End If
                        .Remove("width")
                        .Add("width", _strWidth)
                        .Remove("height")
                        .Add("height", _strHeight)
                        If _strAlign <> "" Then
                            .Remove("text-align")
                            .Add("text-align", _strAlign)
                        End If
                        ' For the first text box, top adds no vertical-align, bottom becomes
                        ' text-bottom, and any other value is rendered as middle.
                        If _strVertical <> "" And _strVertical <> "top" Then
                            .Remove("vertical-align")
                            If _strVertical = "bottom" Then
                                .Add("vertical-align", "text-bottom")
                            Else
                                .Add("vertical-align", "middle")
                            End If
                        End If
                        ' A nonzero aw turns the box into a multi-line text area that scrolls
                        ' rather than grows.
                        If _imaxwidth <> 0 Then
                            CType(_ctlAdj, System.Web.UI.WebControls.TextBox).TextMode = TextBoxMode.MultiLine
                            CType(_ctlAdj, System.Web.UI.WebControls.TextBox).Style.Add("overflow", "auto")
                        End If
                        ' fn takes precedence over fn1. Each attribute of the chosen node is
                        ' written as a CSS property of the same name and value, so the template
                        ' can add any style.
                        _objXmlN = stNode.SelectSingleNode("fn")
                        If _objXmlN Is Nothing Then
                            _objXmlN = stNode.SelectSingleNode("fn1")
                        End If

                        If Not _objXmlN Is Nothing Then
                            For _iStyle = 0 To _objXmlN.Attributes.Count - 1
                                .Add(_objXmlN.Attributes.Item(_iStyle).Name, _objXmlN.Attributes.Item(_iStyle).Value)
                            Next
                        End If
                    End With

                    ' A second text box gets the same sizing plus word wrapping. Its vertical
                    ' alignment is passed through unchanged, except that bottom becomes
                    ' text-bottom.
                    If td.Controls.Count > 1 Then
                        _ctlAdj1 = td.Controls(1)
                        If LCase(_ctlAdj1.GetType().Name) = "textbox" Then
                            With CType(_ctlAdj1, System.Web.UI.WebControls.TextBox).Style
                                ' By now _strBgColor may already hold the application colour
                                ' chosen for the first box; in that case this test fails and that
                                ' colour is reused.
                                If _strBgColor = "#FFFFFF" And Not CType(_ctlAdj1, System.Web.UI.WebControls.TextBox).ReadOnly And Not _bBtn Then
                                    _strBgColor = Application("txtbgcolor")
                                End If
                                If _strBgColor <> "" Then
                                    .Remove("BACKGROUND-COLOR")
                                    .Add("BACKGROUND-COLOR", _strBgColor)
                                End If
                                .Remove("width")
                                .Add("width", _strWidth)
                                .Remove("height")
                                .Add("height", _strHeight)
                                If _strAlign <> "" Then
                                    .Remove("text-align")
                                    .Add("text-align", _strAlign)
                                End If
                                .Add("word-wrap", "break-word")

                                If _strVertical <> "" Then
                                    .Remove("vertical-align")
                                    If _strVertical = "bottom" Then
                                        .Add("vertical-align", "text-bottom")
                                    Else
                                        .Add("vertical-align", _strVertical)
                                    End If
                                End If
                                If _imaxwidth <> 0 Then
                                    CType(_ctlAdj1, System.Web.UI.WebControls.TextBox).TextMode = TextBoxMode.MultiLine
                                    CType(_ctlAdj1, System.Web.UI.WebControls.TextBox).Style.Add("overflow", "auto")
                                End If

                                _objXmlN = stNode.SelectSingleNode("fn")
                                If _objXmlN Is Nothing Then
                                    _objXmlN = stNode.SelectSingleNode("fn1")
                                End If

                                If Not _objXmlN Is Nothing Then
                                    For _iStyle = 0 To _objXmlN.Attributes.Count - 1
                                        .Add(_objXmlN.Attributes.Item(_iStyle).Name, _objXmlN.Attributes.Item(_iStyle).Value)
                                    Next
                                End If

                            End With
                        End If
                    End If
                ' A drop-down list takes only the background colour and the fn/fn1 properties;
                ' width, height and alignment are not applied to it.
                Case "dropdownlist"
                    With CType(_ctlAdj, System.Web.UI.WebControls.DropDownList).Style
                        If _strBgColor <> "" Then
                            .Remove("BACKGROUND-COLOR")
                            .Add("BACKGROUND-COLOR", _strBgColor)
                        End If
                        _objXmlN = stNode.SelectSingleNode("fn")
                        If _objXmlN Is Nothing Then
                            _objXmlN = stNode.SelectSingleNode("fn1")
                        End If
                        If Not _objXmlN Is Nothing Then
                            For _iStyle = 0 To _objXmlN.Attributes.Count - 1
                                .Add(_objXmlN.Attributes.Item(_iStyle).Name, _objXmlN.Attributes.Item(_iStyle).Value)
                            Next
                        End If
                    End With
            End Select
        Else
            ' A cell without controls takes the width and height itself.
            With td.Style
                .Remove("width")
                .Add("width", _strWidth)
                .Remove("height")
                .Add("height", _strHeight)

                _objXmlN = stNode.SelectSingleNode("fn")
                If _objXmlN Is Nothing Then
                    _objXmlN = stNode.SelectSingleNode("fn1")
                End If
                If Not _objXmlN Is Nothing Then
                    For _iStyle = 0 To _objXmlN.Attributes.Count - 1
                        .Add(_objXmlN.Attributes.Item(_iStyle).Name, _objXmlN.Attributes.Item(_iStyle).Value)
                    Next
                End If
                ' Plain-text cells without aw are kept on one line with nowrap. The attribute is
                ' removed first so that it is never added twice.
                If _imaxwidth = 0 And td.Text <> "" Then
                    td.Attributes.Remove("nowrap")
                    td.Attributes.Add("nowrap", "nowrap")
                End If

            End With

        End If

        ' Every cell that reaches this point gets the background, alignment and vertical alignment
        ' on the cell itself. Here v is used as given, so the default bottom stays bottom.
        With td.Style
            If _strBgColor <> "" Then
                .Remove("BACKGROUND-COLOR")
                .Add("BACKGROUND-COLOR", _strBgColor)
            End If
            If _strAlign <> "" Then
                .Remove("text-align")
                .Add("text-align", _strAlign)
            End If
            If _strVertical <> "" Then
                .Remove("vertical-align")
                .Add("vertical-align", _strVertical)
            End If
        End With

    End Sub


#End Region

#End Region

End Class
End Namespace
