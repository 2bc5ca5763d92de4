' Wires server-side automatic recalculation for the grid tables on the page. getAutoChgByFs walks
' the pc ranges in moFsRoot and, through setParaServer, marks each reachable cell in
' mServerFsHash, following ranges recursively. getAutoChgByRule adds the template's rule ids to
' the cells its fields cover. AddHandlerForAutoChg then reads that hash, so the two fillers must
' run before it: for each marked cell it makes the text box or drop-down post back on change,
' hooks refresh, and gives tree or date buttons a popup script. copyVal separately repeats a
' merged cell's value into the cells it spans.
Imports System.Data.SqlClient
Imports System
Imports System.Web.UI.WebControls

Namespace Appfunc

    Partial Public Class main1
        Inherits System.Web.UI.Page


        ''' <summary>
        ''' Copies the value of the merged cell at 1-based row r and column c into the Text of each
        ''' other cell it covers, so spanned positions show the same value.
        ''' </summary>
        Public Sub copyVal(ByVal Grid As Table, ByVal r As Long, ByVal c As Long)

            '合并单元格的拷值方法
            Dim i, lrowspan, lcolspan, ii, j, jj As Integer
            Dim sid As String
            Dim cc As System.Web.UI.Control
            Dim sval As String
            Dim ctl As TableCell
            ctl = Grid.Rows(r - 1).Cells(c - 1)
            ' A cell that spans only one row and one column has nothing to copy.
            If ctl.RowSpan <= 1 And ctl.ColumnSpan <= 1 Then
                Return
            End If
            ' The sheet number is the fifth character of the grid ID plus one, so Grid0 maps to
            ' sheet 1. Only a single digit is read.
            sid = getId(Mid(Grid.ID, 5, 1) + 1, r, c)
            ' A cell with its own ID holds the value as its text. Otherwise the value comes from
            ' the text box or drop-down placed inside it. For any other control type, sval stays
            ' Nothing.
            If ctl.ID <> "" Then
                sval = ctl.Text
            Else
                cc = ctl.FindControl(sid)
                Select Case cc.GetType.Name.ToLower
                    Case "textbox"
                        sval = CType(cc, TextBox).Text
                    Case "dropdownlist"
                        If CType(cc, DropDownList).SelectedIndex < 0 Then
                            sval = ""
                        Else
                            sval = CType(cc, DropDownList).SelectedItem.Text
                        End If
                End Select
            End If
            ' Spans of 0 are taken as 1 so each loop runs at least once.
            lrowspan = Math.Max(1, ctl.RowSpan)
            lcolspan = Math.Max(1, ctl.ColumnSpan)
            For ii = 0 To lrowspan - 1
                For jj = 0 To lcolspan - 1
                    ' Skips the anchor cell itself. For example, a cell at r=2, c=3 with RowSpan 2
                    ' and ColumnSpan 2 writes to zero-based rows 1 to 2 and columns 2 to 3, except
                    ' (1,2).
                    If ii > 0 Or jj > 0 Then
                        ctl = Grid.Rows(r - 1 + ii).Cells(c - 1 + jj)
                        ctl.Text = sval
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Returns False for every input and leaves sErr unchanged.
        ''' </summary>
        Public Function chkDateValid(ByVal s As String, ByVal style As Integer, ByRef sErr As String) As Boolean


            Dim vRtn As Boolean
            vRtn = False
            Return vRtn
        End Function

        ''' <summary>
        ''' Does nothing when no formula document is loaded. Errors are reported through errWindow,
        ''' and the save button is then removed.
        ''' </summary>
        Sub getAutoChgByFs()
            If Me.moFsRoot Is Nothing Then
                Exit Sub
            End If
            Dim nodes As System.Xml.XmlNodeList
            Dim node As System.Xml.XmlElement
            Dim r, c, r1, c1, r2, c2 As Long
            Dim sSheet As String
            Try
                '处理计算
                nodes = Me.moFsRoot.SelectNodes("fm/rcs/rc/pc[../../../@t='1']")
                ' Takes each pc range whose fm ancestor has t='1' and marks every cell of its
                ' r1..r2 by c1..c2 rectangle on sheet sh. For example, r1=2, r2=3, c1=4, c2=4
                ' marks (2,4) and (3,4).
                For Each node In nodes
                    With node
                        r1 = CLng(.GetAttribute("r1"))
                        c1 = CLng(.GetAttribute("c1"))
                        r2 = CLng(.GetAttribute("r2"))
                        c2 = CLng(.GetAttribute("c2"))
                        sSheet = .GetAttribute("sh")
                    End With
                    For r = r1 To r2
                        For c = c1 To c2
                            setParaServer(sSheet, r, c)
                        Next
                    Next
                Next
            Catch ex As System.Xml.XmlException
                ' XML errors report their line number, and other errors use the code -1987. In
                ' both cases delBtnSave runs.
                errWindow.errDebug(Me, CStr(ex.LineNumber), ex.Message, True)
                Me.delBtnSave()
            Catch ex As Exception
                errWindow.errDebug(Me, "-1987", ex.Message, True)
                Me.delBtnSave()
            End Try
        End Sub
        ''' <summary>
        ''' Records cell (sSheet, r, c) in mServerFsHash. With boundType 0 it stores the marker -1
        ''' and follows dependent ranges. With boundType 1 it stores or appends the comma-separated
        ''' rule ids. Any other boundType, or boundType 1 with an empty ruleId, does nothing. sSheet
        ''' must be numeric text because it goes through CInt.
        ''' </summary>
        Sub setParaServer(ByVal sSheet As String, ByVal r As Long, ByVal c As Long, Optional ByVal boundType As Integer = 0, Optional ByVal ruleId As String = "")
            Dim nodes As System.Xml.XmlNodeList
            Dim node As System.Xml.XmlElement
            Dim r1, c1, r2, c2 As Long
            Dim sSheet1 As String
            Dim sRuleIds As String
            Dim r11, c11, r21 As Long
            If boundType = 0 Then
                ' This check avoids duplicate keys and also stops the recursion when ranges lead
                ' back to a cell already seen. If a rule pass recorded the cell first, a boundType
                ' 0 call ends here without adding -1 or following its ranges.
                If Me.mServerFsHash.ContainsKey(getId(CInt(sSheet), r, c)) = True Then
                    Exit Sub
                End If
                ' The key is added before recursing, so a cycle returns at the check above.
                Me.mServerFsHash.Add(getId(CInt(sSheet), r, c), "-1")
                If Not Me.moFsRoot Is Nothing Then
                    '添加服务器端的自动计算
                    nodes = Me.moFsRoot.SelectNodes("fm/rcs/rc/pc[../@sh='" & sSheet & "' and ../@r1=" & CStr(r) & "  and ../@c1=" & CStr(c) & "]")
                    ' Follows each pc range listed under the rc entry anchored at this sheet, row
                    ' and column, and marks its cells in turn. This carries the marking through
                    ' chains of ranges.
                    For Each node In nodes
                        With node
                            r1 = CLng(.GetAttribute("r1"))
                            c1 = CLng(.GetAttribute("c1"))
                            r2 = CLng(.GetAttribute("r2"))
                            c2 = CLng(.GetAttribute("c2"))
                            sSheet1 = .GetAttribute("sh")
                        End With
                        For r11 = r1 To r2
                            For c11 = c1 To c2
                                setParaServer(sSheet1, r11, c11)
                            Next
                        Next
                    Next
                End If
            ElseIf boundType = 1 And ruleId <> "" Then
                '添加客户端的自动计算
                If Me.mServerFsHash.ContainsKey(getId(CInt(sSheet), r, c)) = True Then
                    ' Wraps the stored list in commas so only a whole id matches. A stored value
                    ' of -1,7 becomes ,-1,7, which contains ,7, but not ,1,.
                    sRuleIds = "," & CStr(Me.mServerFsHash(getId(CInt(sSheet), r, c))) & ","
                    If sRuleIds.IndexOf("," & ruleId & ",") < 0 Then
                        ' Appends rather than replaces, so a cell marked -1 by the formula pass
                        ' becomes, for example, -1,7.
                        Me.mServerFsHash(getId(CInt(sSheet), r, c)) = Me.mServerFsHash(getId(CInt(sSheet), r, c)) & "," & ruleId
                    End If
                Else
                    Me.mServerFsHash.Add(getId(CInt(sSheet), r, c), ruleId)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Adds the rule ids of every template field with a non-empty rules attribute to the cells
        ''' that field covers. The parent t element's s attribute gives the layout, and for free
        ''' layout 3 the field's hm attribute picks the direction. Layout or hm values other than
        ''' those handled add nothing.
        ''' </summary>
        Sub getAutoChgByRule()
            Dim nodes As System.Xml.XmlNodeList
            Dim node As System.Xml.XmlElement
            Dim ruleIds As String
            Dim r1, c1, r2, c2, cx, rx As Long
            Dim sheet As Integer
            Dim sGrd As String
            Dim r, c As Long
            Dim sHm As String
            nodes = Me.moTpRoot.SelectNodes("ts/t/f[@rules!='']")
            For Each node In nodes
                sheet = CInt(node.GetAttribute("sh"))
                ruleIds = node.GetAttribute("rules")
                ' The s values are: 0 is a fixed single cell at r1,c1; 1 expands down rows r1..r2
                ' in column c1; 2 expands right over columns c1..c2 in row r1; 3 is free layout.
                sGrd = CType(node.ParentNode, System.Xml.XmlElement).GetAttribute("s")
                If sGrd = "0" Then
                    '固定式的方式加入对计算的处理
                    r1 = CLng(node.GetAttribute("r1"))
                    c1 = CLng(node.GetAttribute("c1"))
                    Me.setParaServer(CStr(sheet), r1, c1, 1, ruleIds)
                ElseIf sGrd = "1" Then
                    '向下扩展式
                    c1 = CLng(node.GetAttribute("c1"))
                    r1 = CLng(node.GetAttribute("r1"))
                    r2 = CLng(node.GetAttribute("r2"))
                    For r = r1 To r2
                        ' VB evaluates For bounds once, so overwriting r1 here does not change the
                        ' loop range.
                        r1 = r
                        Me.setParaServer(CStr(sheet), r1, c1, 1, ruleIds)
                    Next
                ElseIf sGrd = "2" Then
                    '向右扩展式
                    r1 = CLng(node.GetAttribute("r1"))
                    c1 = CLng(node.GetAttribute("c1"))
                    c2 = CLng(node.GetAttribute("c2"))
                    For c = c1 To c2
                        c1 = c
                        Me.setParaServer(CStr(sheet), r1, c1, 1, ruleIds)
                    Next
                ElseIf sGrd = "3" Then
                    '完全自由式
                    sHm = node.GetAttribute("hm")
                    ' hm 0 covers the full r1..r2 by c1..c2 rectangle; 1 is column c1 over rows
                    ' r1..r2; 2 is row r1 over columns c1..c2.
                    If sHm = "0" Then
                        '自左上至右下
                        r1 = CLng(node.GetAttribute("r1"))
                        r2 = CLng(node.GetAttribute("r2"))
                        For r = r1 To r2
                            r1 = r
                            c1 = CLng(node.GetAttribute("c1"))
                            c2 = CLng(node.GetAttribute("c2"))
                            For c = c1 To c2
                                c1 = c
                                Me.setParaServer(CStr(sheet), r1, c1, 1, ruleIds)
                            Next
                        Next
                    ElseIf sHm = "1" Then
                        '自上而下
                        c1 = CLng(node.GetAttribute("c1"))
                        r1 = CLng(node.GetAttribute("r1"))
                        rx = CLng(node.GetAttribute("r2"))
                        For r = r1 To rx
                            r1 = r
                            Me.setParaServer(CStr(sheet), r1, c1, 1, ruleIds)
                        Next
                    ElseIf sHm = "2" Then
                        '自左而右
                        r1 = CLng(node.GetAttribute("r1"))
                        c1 = CLng(node.GetAttribute("c1"))
                        cx = CLng(node.GetAttribute("c2"))
                        For c = c1 To cx
                            c1 = c
                            Me.setParaServer(CStr(sheet), r1, c1, 1, ruleIds)
                        Next
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' For every cell key in mServerFsHash, finds the cell's input control and makes edits post
        ''' back to refresh. Text boxes also get popup scripts on their tree and date buttons. Cells
        ''' with no control of the expected ID are skipped.
        ''' </summary>
        Sub AddHandlerForAutoChg()
            Dim sTmp As String
            Dim aryTmp As Object
            Dim s As Object
            Dim r, c As Long
            Dim ctlId As String
            Dim sha As String
            Dim ctl As System.Web.UI.WebControls.TableCell
            Dim ctl2, ctl3 As Object
            Dim grd As Table
            Dim node, node1, node2 As System.Xml.XmlElement
            Dim idbeRela As String
            Dim rel As String
            Dim rs As String
            Dim re As Object
            Dim ss As Object
            Dim rr As Long
            Dim r1, c1, r2, c2 As Long
            Dim hm As Integer
            Dim cc As Integer
            Dim vs() As String
            Dim sViewState As Object
            Dim tbx As TextBox
            Dim ddl As DropDownList
            Dim ii As Integer
            Dim vsType As String
            Dim ival As Double


            Dim n As System.Collections.IDictionaryEnumerator = Me.mServerFsHash.GetEnumerator
            While n.MoveNext
                sha = CType(n.Key, String)
                ' Keys are split on "-" into sheet, row and column. Sheet numbers are 1-based, so
                ' sheet 2 is looked up as Panel1/Grid1, and row and column index the table from 1.
                s = Split(sha, "-")
                sha = s(0)
                r = s(1)
                c = s(2)
                ctlId = getId(sha, r, c)
                ctl2 = PanelMain.FindControl("Panel" & (CDbl(sha) - 1).ToString).FindControl("Grid" & (CDbl(sha) - 1).ToString)
                ctl = CType(ctl2, Table).Rows(r - 1).Cells(c - 1)
                ctl3 = ctl.FindControl(ctlId)
                If ctl3 Is Nothing Then
                    Continue While
                End If
                vsType = ctl3.GetType.Name.ToLower
                ' A table cell found under the ID needs no wiring.
                If vsType = "tablecell" Then
                    '不处理
                ElseIf vsType = "textbox" Then
                    tbx = CType(ctl3, TextBox)
                    With tbx
                        ' Replaces any onchange with a client postback for this control, so the
                        ' server-side TextChanged handler fires when the value changes.
                        .Attributes.Remove("onchange")
                        .Attributes.Add("onchange", "__doPostBack('" & .ClientID & "','')")
                    End With
                    AddHandler CType(ctl3, TextBox).TextChanged, AddressOf Me.refresh
                    tbx = Nothing
                    ' Looks for an optional button whose ID is the control ID plus _tree.
                    ctl2 = ctl.FindControl(ctlId & "_tree")
                    If ctl2 Is Nothing Then
                    Else
                        '检查是不是属于树型的那种.将根据返回来的数据中的值判断
                        node1 = moTpRoot.SelectSingleNode("ts/t/f[@sh='" & sha & "' and @r1<=" & CStr(r) & " and @r2>=" & CStr(r) & " and @c1<=" & CStr(c) & " and @c2>=" & CStr(c) & "]")
                        ' Uses the template field whose sh matches and whose r1..r2, c1..c2 range
                        ' contains this cell. The button is wired only when that field names a
                        ' tree.
                        If node1 Is Nothing = False AndAlso Not node1.Attributes("tree") Is Nothing AndAlso node1.Attributes("tree").Value <> "" Then
                            '只有在设置了树的模板及文件中有此控件的信息才继续进行
                            rel = ""
                            ' tpara lists related field ids (@i). Each is turned into the control
                            ' ID of that field at the matching position, and rel becomes the
                            ' comma-joined list passed to the popup.
                            If Not node1.Attributes.GetNamedItem("tpara") Is Nothing Then
                                sTmp = node1.GetAttribute("tpara")
                                aryTmp = Split(sTmp, ",")

                                For ii = 0 To UBound(aryTmp)
                                    idbeRela = ""
                                    rs = aryTmp(ii)
                                    node2 = moTpRoot.SelectSingleNode("ts/t/f[@i='" & rs & "']")
                                    If node2 Is Nothing = False Then
                                        ' The related field's layout decides which position to
                                        ' use. Fixed takes its own r1,c1. Down-expanding takes the
                                        ' current row r with its c1. Right-expanding takes its r1
                                        ' with the current column c. Free layout makes the same
                                        ' choice by its hm.
                                        hm = CType(node2.ParentNode, System.Xml.XmlElement).GetAttribute("s")
                                        If hm = 0 Then '一是全范围界定  
                                            idbeRela = getId(node2.GetAttribute("sh"), node2.GetAttribute("r1"), node2.GetAttribute("c1"))
                                        ElseIf hm = 1 Then '二是向下扩展  
                                            idbeRela = getId(node2.GetAttribute("sh"), r, node2.GetAttribute("c1"))
                                        ElseIf hm = 2 Then '三是向右扩展  
                                            idbeRela = getId(node2.GetAttribute("sh"), node2.GetAttribute("r1"), c)
                                        ElseIf hm = 3 Then '0是全范围界定 1是向下扩展 2是向右扩展
                                            cc = node2.GetAttribute("hm")
                                            If cc = 0 Then
                                                idbeRela = getId(node2.GetAttribute("sh"), node2.GetAttribute("r1"), node2.GetAttribute("c1"))
                                            ElseIf cc = 1 Then
                                                idbeRela = getId(node2.GetAttribute("sh"), r, node2.GetAttribute("c1"))
                                            ElseIf cc = 2 Then
                                                idbeRela = getId(node2.GetAttribute("sh"), node2.GetAttribute("r1"), c)
                                            End If
                                        End If
                                    End If
                                    ' An id with no matching field still adds an empty entry, so
                                    ' positions in rel follow tpara. For example, tpara "5,9" with
                                    ' no field 9 gives the ID for field 5 followed by a trailing
                                    ' comma once the leading comma is dropped.
                                    rel &= "," & idbeRela
                                Next
                                If rel <> "" Then
                                    rel = Mid(rel, 2)
                                End If
                            End If
                            CType(ctl2, System.Web.UI.HtmlControls.HtmlButton).Attributes.Remove("onclick")
                            ' The script opens the tree popup with the tree name, the current
                            ' value, the field id, the related IDs and taskName from ViewState. It
                            ' writes the result back and posts back only when the returned value
                            ' differs.
                            ctl2.Attributes.Add("onclick", "javascript:var a=popUp(""" & node1.Attributes("tree").Value & """,document.all(""" & ctl3.ClientID & """).value," & node1.GetAttribute("i") & ",'" & rel & "','" & Me.ViewState("taskName") & "');if(a!=document.all(""" & ctl3.ClientID & """).value){document.all(""" & ctl3.ClientID & """).value=a;__doPostBack('" & ctl3.ClientID & "','')};")
                        End If
                    End If

                    '增加日期控件
                    ctl2 = ctl.FindControl(ctlId & "_date")
                    ' An optional _date button gets a date popup that, like the tree button,
                    ' writes back and posts back only when the value changes.
                    If ctl2 Is Nothing Then
                    Else
                        CType(ctl2, System.Web.UI.HtmlControls.HtmlButton).Attributes.Remove("onclick")
                        ctl2.Attributes.Add("onclick", "javascript:var a=popUpDate(document.all(""" & ctl3.ClientID & """).value );if(a!=document.all(""" & ctl3.ClientID & """).value){document.all(""" & ctl3.ClientID & """).value=a;__doPostBack('" & ctl3.ClientID & "','')};")
                    End If
                    '以上为增加日期控件代码
                ElseIf vsType = "dropdownlist" Then
                    ' Drop-downs post back on change and run refresh on SelectedIndexChanged.
                    ddl = CType(ctl3, DropDownList)
                    With ddl
                        .Attributes.Remove("onchange")
                        .Attributes.Add("onchange", "__doPostBack('" & .ClientID & "','')")
                    End With
                    AddHandler CType(ctl3, DropDownList).SelectedIndexChanged, AddressOf Me.refresh
                    ddl = Nothing
                End If
            End While
        End Sub

    End Class
End Namespace
