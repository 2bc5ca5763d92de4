' Builds the server controls for a single report cell from its XML node and wires the client-side
' scripts that drive editing. A lock value is worked out first, from the session read-only flag,
' the node's "s" attribute, the lock-area list and the cell's emptiness. That value then selects
' one layout: a read-only textbox with a popup button, a dropdown, HTML-encoded text in the cell,
' or a textbox that may get a formatted twin box and a date button. After styling, data-field
' nodes get focus, change and blur handlers that carry frozen row and column flags. The handler
' pass finds controls by their index and type in td.Controls, so it relies on the order in which
' the layouts add them.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml

Namespace Appfunc
Partial Public Class main1
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Empties td and fills it again for the cell at sheetNo/r/c, reading the shared roots
    ''' moLockAreaRoot, moTpRoot and moFsRoot plus mbUseDateControl, Session and ViewState. The id
    ''' from getId names the main control, prefixes the "_tree", "_a" and "_date" controls, and is
    ''' written literally into the generated client script.
    ''' </summary>
    Public Sub insertObject(FNode As XmlElement, ByRef td As TableCell, sheetNo As Integer, r As Long, c As Long)
        Dim minf As Integer, mfs As Integer, mfw As Integer
        Dim mev As Integer, meh As Integer, ffs As Integer, mt As Integer, ift As Integer, tt As Integer
        Dim tpn As XmlElement, tstn As XmlElement, fstn As XmlElement
        Dim ffg As Integer
        Dim ff As String, fff As String

        Dim id As String = getId(sheetNo, r, c)
        ' The cell's own ID is cleared because only the plain-text layouts give it the id; every
        ' other layout puts the id on a child control.
        td.ID = ""
        td.Controls.Clear()

        Dim fv As String = ""
        Dim fsize As String


        Dim txts As TextBox
        '*****弹出窗口菜单***/

        Dim tree As HtmlControls.HtmlButton
        Dim ta1 As TextBox, textName As String, textp() As String
        Dim tpsht1 As XmlElement, tp1 As XmlElement, tpExist As Boolean, thm As Integer
        Dim params1 As String, param1 As String

        Dim tls As DropDownList
        Dim oli As ListItem
        Dim dv As TextBox
        Dim dv2 As TextBox
        Dim abc As HtmlControls.HtmlButton
        Dim k As Integer
        Dim objControl, objControl1, objControl2 As Control
        Dim str1, str2 As String
        Dim mybtn As HtmlControls.HtmlButton
        Dim IsDate As Boolean
        Dim txta, txtb, txtc As TextBox
        Dim textcontrol As TextBox
        Dim objBtn As HtmlControls.HtmlButton
        Dim txtObj As TextBox
        Dim BorderStyleNum As Integer

        Dim str3 As String
        Dim txtChild As TextBox
        Dim lock As Integer
        Dim sLock As Integer
        Dim lockTb As XmlElement

        ''查看是否属于锁定区域
        If CBool(Session("isReadOnly")) Then
            lock = -1
        Else
            ' A node with no "s" attribute is treated as an ordinary editable textbox.
            If FNode.Attributes("s") Is Nothing Then
                lock = 0
            Else
                lock = CInt(FNode.GetAttribute("s"))
            End If
            ' Only cells that are not already read-only are checked against lock areas, and a
            ' match forces -1 even for dropdown or tree cells.
            If lock > -1 Then '如果此单元格允许修改
                If Not moLockAreaRoot Is Nothing Then
                    ' A lock area matches when this cell lies inside r1..r2/c1..c2; a missing r2 or c2 means the single row or column r1 or c1.
                    lockTb = moLockAreaRoot.SelectSingleNode("sh/cell[../@i=" & sheetNo.ToString & " and @r1<=" & r.ToString & _
                                                " and (@r2>=" & r.ToString & " or (not(@r2) and @r1=" & r.ToString & ")) and @c1<=" & c.ToString & _
                                                " and (@c2>=" & c.ToString & " or (not(@c2) and @c1=" & c.ToString & "))]")
                    If Not IsNothing(lockTb) Then
                        lock = -1 '只读
                    End If
                End If
            End If
        End If

        ' Nodes named "c" carry their value and style inline, while other nodes take their style
        ' from the template's st1 entry keyed by the node's "i".
        If FNode.Name = "c" Then
            If Not (FNode.SelectSingleNode("val") Is Nothing) Then
                fv = FNode.SelectSingleNode("val").InnerText
            End If

            fstn = FNode.SelectSingleNode("st")
            ' An empty "c" cell whose inf and fs are both zero becomes read-only, and the next
            ' check then turns it into -2, so it renders as plain text.
            If fv = "" And CDbl(FNode.GetAttribute("inf")) = 0 And CDbl(FNode.GetAttribute("fs")) = 0 And lock <> -1 Then
                lock = -1
            End If
            If lock = -1 Then
                ' This also catches a read-only "c" cell that has a value: with inf and fs both
                ' zero it renders as text rather than as a disabled box.
                If CDbl(FNode.GetAttribute("inf")) = 0 And CDbl(FNode.GetAttribute("fs")) = 0 Then
                    lock = -2
                End If
            End If
        Else
            fstn = moTpRoot.SelectSingleNode("sts/t1/f1/st1[../@i=" & FNode.GetAttribute("i") & "]")
        End If
        ' Tree mode shows a read-only box next to a "..." button; the value is changed only
        ' through the popup, whose result is written back into the box.
        If lock = 2 Then '如果是tree型，生成页面代码
            txts = New TextBox
            With txts
                .ID = id
                .ReadOnly = True
                .Text = fv
            End With
            td.Controls.Add(txts)

            '生成弹出菜单按钮
            tree = New HtmlControls.HtmlButton
            With tree
                .InnerHtml = "..."
                .Style.Add("width", "21px")
                .ID = id & "_tree"
                params1 = ""
                ' Each comma-separated name in tpara is resolved to the client id of that field's
                ' cell. Under parent mode 0 (or hm 0 when the mode is 3) the field's fixed r1/c1
                ' are used. Mode 1 takes the current row, and mode 2 takes the current column. A
                ' name that is not found still adds an empty slot, so positions are kept: "x,y"
                ' with only y resolving gives ",Y".
                If Not FNode.Attributes.GetNamedItem("tpara") Is Nothing Then '将父格的值串也传入进去，扩大弹出菜单值
                    param1 = FNode.GetAttribute("tpara")
                    textp = Split(param1, ",")
                    For k = 0 To UBound(textp)
                        fff = ""
                        textName = textp(k)
                        tp1 = moTpRoot.SelectSingleNode("ts/t/f[@i='" & textName & "']")
                        If Not tp1 Is Nothing Then
                            thm = CInt(CType(tp1.ParentNode, XmlElement).GetAttribute("s")) '行列模式，
                            If thm = 0 Then
                                fff = getId(CInt(tp1.GetAttribute("sh")), CLng(tp1.GetAttribute("r1")), CLng(tp1.GetAttribute("c1")))
                            ElseIf thm = 1 Then
                                fff = getId(CInt(tp1.GetAttribute("sh")), r, CLng(tp1.GetAttribute("c1")))
                            ElseIf thm = 2 Then
                                fff = getId(CInt(tp1.GetAttribute("sh")), CLng(tp1.GetAttribute("r1")), c)
                            ElseIf thm = 3 Then
                                ift = CInt(tp1.GetAttribute("hm"))
                                If ift = 0 Then
                                    fff = getId(CInt(tp1.GetAttribute("sh")), CLng(tp1.GetAttribute("r1")), CLng(tp1.GetAttribute("c1")))
                                ElseIf ift = 1 Then
                                    fff = getId(CInt(tp1.GetAttribute("sh")), r, CLng(tp1.GetAttribute("c1")))
                                ElseIf ift = 2 Then
                                    fff = getId(CInt(tp1.GetAttribute("sh")), CLng(tp1.GetAttribute("r1")), c)
                                End If
                            End If
                        End If
                        params1 = params1 & "," & fff
                    Next
                    If Not params1 = "" Then
                        ' Removes the comma that the loop put in front of the first entry.
                        params1 = Mid(params1, 2)
                    End If
                End If

                ' The popup receives the tree key, the box's current value, the field "i", the
                ' resolved parameter ids and the task name from ViewState. Its return value is
                ' written into the box without any condition.
                .Attributes.Add("onclick", "javascript:var a=popUp(""" & FNode.Attributes.Item("tree").Value & """,document.all(""" & txts.ClientID & _
                """).value," & FNode.GetAttribute("i") & ",'" & params1 & _
                "','" & ViewState("taskName") & "');document.all(""" & txts.ClientID & _
                """).value=a;")
                '判断该格是否有宏触发，如果有宏触发那么久需要编写相应的代码
                If Not moFsRoot Is Nothing Then
                    ' A pc entry on this sheet whose r1..r2/c1..c2 range covers the cell, and
                    ' whose great-grandparent has t=0, marks the cell as triggering recalculation.
                    ' The handler is then replaced by a VBScript one that writes the result and
                    ' calls chg(sheet,r,c) only when the value actually changed.
                    tpsht1 = moFsRoot.SelectSingleNode("fm/rcs/rc/pc[../../../@t=0 and @sh='" & sheetNo & "' and @r1<=" & r.ToString & " and @r2>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & "]")
                    If Not IsNothing(tpsht1) Then

                        .Attributes.Remove("onclick")
                        .Attributes.Add("onclick", "dim a:a=popUp(""" & FNode.Attributes.Item("tree").Value & """,document.all(""" & txts.ClientID & _
                        """).value," & FNode.GetAttribute("i") & ",'" & params1 & _
                        "','" & ViewState("taskName") & "'):if a<>document.all(""" & txts.ClientID & _
                        """).value then:document.all(""" & txts.ClientID & """).value=a:call chg(" & sheetNo.ToString & "," _
                        & r.ToString & "," & c.ToString & "):end if: ")
                        .Attributes.Add("language", "vbscript")
                    End If
                End If
                .Attributes.Add("onmouseover", "javascript:msover();")
                .Attributes.Add("onmouseout", "javascript:msout();")

            End With
            td.Controls.Add(tree)
        ElseIf lock = 1 Then  '如果是huall型，则生成下拉列表，无需在此生成下拉的内容，在客户端处理
            tls = New DropDownList
            With tls
                .ID = id

                oli = New ListItem
                .Items.Add(oli)

            End With
            Try
                td.Controls.Add(tls)
            Catch
            End Try
        ElseIf lock = -2 Then
            ' Text is HTML-encoded because the value goes straight into the cell's markup.
            td.ID = id
            td.Text = Server.HtmlEncode(fv)
        Else '生成普通格
            ff = ""
            ' Codes 0 and -1 share the textbox layout, and -1 only adds ReadOnly; any other code
            ' falls through to the plain-text branch.
            If lock = 0 Or lock = -1 Then '除去锁定状态，没有日期子类控件
                IsDate = False
                dv = New TextBox
                With dv
                    .ID = id
                    .BorderStyle = BorderStyle.None
                    .Text = fv
                    If lock = -1 Then
                        .ReadOnly = True
                    End If

                End With
                Try
                    td.Controls.Add(dv)
                Catch
                End Try
                If Not FNode.Name = "c" Then
                    ' When the field has a display style whose t is not '0', a second box with the
                    ' id plus "_a" is shown in its place and the real box is hidden. The field id
                    ' is kept in ff for setvalbystyle.
                    If moTpRoot.SelectNodes("sts/ss/t2/f2/st2[../@i=" & FNode.GetAttribute("i") & " and @t!='0']").Count > 0 Then
                        ff = FNode.GetAttribute("i")
                        IsDate = True
                        dv2 = New TextBox
                        With dv2
                            .ID = id & "_a"
                            .BorderStyle = BorderStyle.None
                            If lock = -1 Then
                                .ReadOnly = True
                            End If

                        End With
                        Try
                            td.Controls.Add(dv2)
                        Catch
                        End Try
                        dv.Style.Add("display", "none")
                        dv2.Style.Add("display", "inline")
                    End If
                    ' The date button appears only on editable cells of type bt=3 when
                    ' mbUseDateControl is set. With a styled twin box, the chosen date is
                    ' re-formatted via setvalbystyle, and only when it changed.
                    If lock = 0 And CDbl(FNode.GetAttribute("bt")) = 3 And mbUseDateControl Then '如果单元格的类型是date，需要添加相应的日期控件
                        abc = New HtmlControls.HtmlButton
                        With abc
                            .InnerHtml = "..."
                            .Style.Add("width", "22px")
                            .ID = id & "_date"

                            If IsDate = False Then '先不用考虑
                                .Attributes.Add("onclick", "javascript:var a=popUpDate(document.all(""" & dv.ClientID & _
                                """).value);" & _
                                "document.all(""" & dv.ClientID & """).value=a;")
                            Else  '如果有数字样式，
                                .Attributes.Add("onclick", "vbscript:dim a:a=popUpDate(document.all(""" & dv.ClientID & _
                                """).value):if a<>document.all(""" & dv.ClientID & """).value then:document.all(""" _
                                 & dv.ClientID & """).value=a:call setvalbystyle(" & ff & ",'" & id & "'):end if: ")
                            End If

                            If Not moFsRoot Is Nothing Then
                                ' The same trigger lookup as in tree mode adds a chg(sheet,r,c)
                                ' call after any formatting.
                                tpsht1 = moFsRoot.SelectSingleNode("fm/rcs/rc/pc[../../../@t=0 and @sh='" & sheetNo & "' and @r1<=" & r.ToString & " and @r2>=" & r.ToString & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & "]")
                                If Not IsNothing(tpsht1) Then

                                    .Attributes.Remove("onclick")
                                    If IsDate = False Then
                                        .Attributes.Add("onclick", "vbscript:dim a:a=popUpDate(document.all(""" & dv.ClientID & _
                                        """).value):if a<>document.all(""" & dv.ClientID & """).value then:document.all(""" _
                                         & dv.ClientID & """).value=a:call chg(" & sheetNo.ToString & "," & r.ToString & "," & c.ToString & "):end if: ")
                                    Else
                                        .Attributes.Add("onclick", "vbscript:dim a:a=popUpDate(document.all(""" & dv.ClientID & _
                                        """).value):if a<>document.all(""" & dv.ClientID & """).value then:document.all(""" _
                                         & dv.ClientID & """).value=a:call setvalbystyle(" & ff & ",'" & id & "'):call chg(" & sheetNo.ToString & "," & r.ToString & "," & c.ToString & "):end if: ")
                                    End If

                                    .Attributes.Add("language", "vbscript")
                                End If
                            End If
                            .Attributes.Add("onmouseover", "javascript:msover();")
                            .Attributes.Add("onmouseout", "javascript:msout();")

                        End With


                        td.Controls.Add(abc)
                        ' Three controls means the real box, the "_a" twin and the button, so the
                        ' twin gets the inset border too; index 0 is always the real box.
                        If td.Controls.Count = 3 Then '数字样式控件+日期控件+原控件
                            CType(td.Controls(1), TextBox).BorderStyle = BorderStyle.Inset
                        End If

                        CType(td.Controls(0), TextBox).BorderStyle = BorderStyle.Inset
                        '刚区分了一下是日期型的数字
                    End If
                End If

            Else
                ' Reached for lock codes outside 0 and -1 (for example 3), which show as encoded
                ' text with the id on the cell.
                td.ID = id
                td.Text = Server.HtmlEncode(fv)
            End If

        End If

        '生成高密度填报边框
        procStyle(td, fstn)

        ' The remaining steps compute flags and attach handlers for non-"c" nodes only.
        If FNode.Name = "c" Then '对于普通单元格，到此就完成了
            Exit Sub
        End If
        mt = 0
        meh = 0
        mfw = 0
        mfs = 0
        fsize = ""
        ' The flags come from the parent's "s": 1 marks frozen rows, 2 frozen columns and 3 both.
        ' ev and eh make those frozen rows or columns editable. For example, s=3, ev=1, eh=0 gives
        ' mfw=1, mt=1, mfs=1, meh=0. fsize holds the parent's "i", and ffg and ffs flag bt 6 and
        ' bt 7.
        If FNode.Name = "f" Then '如果是数据型的单元格
            ff = FNode.GetAttribute("i")
            tstn = FNode.ParentNode
            fsize = tstn.GetAttribute("i")
            tt = CInt(tstn.GetAttribute("s"))
            If tt = 1 Or tt = 3 Then '行模式，冻结行
                mfw = 1
                If CDbl(tstn.GetAttribute("ev")) = 1 Then  '冻结行是否可编辑
                    mt = 1
                End If
            End If
            If tt = 2 Or tt = 3 Then '列模式，冻结列
                mfs = 1
                If CDbl(tstn.GetAttribute("eh")) = 1 Then '冻结列是否可编辑
                    meh = 1
                End If
            End If

            If CDbl(FNode.GetAttribute("bt")) = 6 Then
                ffg = 1
            Else
                ffg = 0
            End If

            If CDbl(FNode.GetAttribute("bt")) = 7 Then
                ffs = 1
            Else
                ffs = 0
            End If

        End If

        ' With one control, a writable textbox or a dropdown gets obj_onfocus; read-only boxes get
        ' no handler, and text-only cells have no controls to reach.
        If td.Controls.Count = 1 Then '对单元格附加相关事件
            objControl = td.Controls(0)
            textName = objControl.GetType.Name.ToLower
            If textName = "textbox" Then
                txta = CType(objControl, TextBox)
                If txta.ReadOnly = False Then
                    txta.Attributes.Add("onfocus", "vbscript:call obj_onfocus(" & fsize & "," & ff & ",'" & id & "'," & mt & "," & meh & "," & mfw & "," & mfs & "," & ffg & "," & ffs & ")")
                End If

                '标记可编辑格子

            ElseIf textName = "dropdownlist" Then
                CType(objControl, DropDownList).Attributes.Add("onfocus", "vbscript:call obj_onfocus(" & fsize & "," & ff & ",'" & id & "'," & mt & "," & meh & "," & mfw & "," & mfs & "," & ffg & "," & ffs & ")")
            End If
        ElseIf td.Controls.Count > 1 Then
            ' The button sits at index 1 (tree, or date without a twin) or at index 2 (real box,
            ' twin, date button), and it receives the same obj_onfocus call.
            objControl1 = td.Controls(1)
            str1 = objControl1.GetType.Name.ToLower
            If Not str1 = "htmlbutton" Then
                If td.Controls.Count > 2 Then
                    objControl1 = td.Controls(2)
                    str1 = objControl1.GetType.Name.ToLower

                End If
            End If
            If str1 = "htmlbutton" Then
                mybtn = CType(objControl1, HtmlControls.HtmlButton)

                mybtn.Attributes.Add("onfocus", "vbscript:call obj_onfocus(" & fsize & "," & ff & ",'" & id & "'," & mt & "," & meh & "," & mfw & "," & mfs & "," & ffg & "," & ffs & ")")
                '链接tree型数据弹出触发事印

            End If

            ' A textbox at index 1 is the "_a" twin. Focusing it hides the twin, shows and focuses
            ' the real box, and calls obj_a_onfocus.
            objControl1 = td.Controls(1)
            str1 = objControl1.GetType.Name.ToLower
            If str1 = "textbox" Then
                txtb = CType(objControl1, TextBox)
                If txtb.ReadOnly = False Then
                    txtb.Attributes.Add("onfocus", "javascript:document.all('" & id & "_a').style.display='none';document.all('" & id & "').style.display='inline';" & _
                    "document.all('" & id & "').focus();" & "obj_a_onfocus(" & fsize & "," & ff & ",'" & id & "'," & mt & "," & meh & "," & mfw & "," & mfs & "," & ffg & "," & ffs & ")")
                    objControl1 = td.Controls(0)
                    textcontrol = CType(objControl1, TextBox)
                    IsDate = False
                    ' The style is looked up again here because the earlier result was not kept; a
                    ' non-'0' t makes the real box re-format through setvalbystyle on change.
                    fstn = moTpRoot.SelectSingleNode("sts/ss/t2/f2/st2[../@i=" & ff & "]")
                    If Not fstn Is Nothing AndAlso Not fstn.GetAttribute("t") = "0" Then

                        IsDate = True '判断是否需要onchanged事件
                    End If
                    If IsDate Then
                        textcontrol.Attributes.Add("onchange", "vbscript:call setvalbystyle(" & ff & ",'" & id & "')")
                    Else
                        ' Without such a style, a change copies the raw value into the twin and
                        ' swaps the two boxes back.
                        textcontrol.Attributes.Add("onchange", "javascript:document.all('" & id & "_a').value=document.all('" & id & "').value;" & "document.all('" & id & "_a').style.display='inline';document.all('" & id & "').style.display='none';")
                    End If

                    ' Leaving the real box always restores the twin as the visible control.
                    textcontrol.Attributes.Add("onfocusout", "javascript:document.all('" & id & "_a').style.display='inline';document.all('" & id & "').style.display='none';")
                End If
            End If
        End If


    End Sub

End Class
End Namespace
