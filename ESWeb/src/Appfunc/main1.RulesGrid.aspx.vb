' Prepares the server side of a report form page from several XML trees: a template (moTpRoot),
' filled-in record data (moRcRoot), a sheet list (moBkRoot) and a lock area. appExpand grows
' template tables so they have room for all the record's rows or columns. makeForm then rebuilds
' one tab and one grid per sheet, and post-processes hidden rows and merged cells.
' bindAppRulesGrid loads rules from ESCompiler.Rules several times with different filter codes. It
' fills the open/update rule id lists, the rule grid, and a hidden field of per-rule input
' variables cached in Session("inputVars"). delBtnSave hides the editing and workflow controls for
' a view-only page.
Imports System.Xml
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports ESUtil

Namespace Appfunc
    Partial Public Class main1
        Inherits System.Web.UI.Page


        '删除保存按钮，隐藏添加链接，隐藏扩展函数
        Public Sub delBtnSave()
            ' Only hides the controls, so they still exist server-side; any code that shows them
            ' again undoes this.
            btnSave.Visible = False
            PanelFomu.Visible = False
            btnQry.Visible = False
            tdAddLink.Visible = False
            tdOk.Visible = False
            btnAddR.Visible = False
            btnAddC.Visible = False
            btnDelR.Visible = False
            btnDelC.Visible = False
            btnSaveTempWi.Visible = False
            btnUntreadWi.Visible = False
        End Sub

        '根据数据自动扩展表格（包括input区域）
        Public Sub appExpand()
            Dim lInputRows, lInputCols As Long
            Dim lRowsCount, lColsCount, lTCount As Long
            Dim curtNode, expandTNode As XmlElement
            Dim stype As String
            Dim iExpandCount As Integer
            Dim tNodes As XmlNodeList

            ' Nothing is expanded without record data; a new, empty record keeps the template's
            ' default size.
            If Not moRcRoot Is Nothing Then
                ' Only template tables whose s attribute is not 0 can grow: s=1 by rows, s=2 by
                ' columns, s=3 both ways. Any other value is skipped.
                tNodes = moTpRoot.SelectNodes("ts/t[@s!=0]")
                For Each curtNode In tNodes
                    stype = curtNode.GetAttribute("s")
                    '扩展行
                    If stype = "1" Then
                        expandTNode = moRcRoot.SelectSingleNode("d/t[@i='" & curtNode.GetAttribute("i") & "']")
                        If Not expandTNode Is Nothing Then
                            ' The first call caches the data row count in the data node's rn
                            ' attribute. Later calls read that cached value rather than recounting
                            ' the children.
                            If expandTNode.Attributes("rn") Is Nothing Then
                                lRowsCount = expandTNode.ChildNodes.Count
                                expandTNode.SetAttribute("rn", lRowsCount)
                            Else
                                lRowsCount = expandTNode.GetAttribute("rn")
                            End If
                        Else
                            lRowsCount = 0
                        End If

                        ' Template capacity is inclusive, e.g. r1=3, r2=5 gives 3 rows. With 7
                        ' data rows, iExpandCount is 7-3=4 rows appended. With 3 or fewer, nothing
                        ' changes.
                        lTCount = CLng(curtNode.GetAttribute("r2")) - CLng(curtNode.GetAttribute("r1")) + 1

                        iExpandCount = CInt(lRowsCount - lTCount)
                        If iExpandCount > 0 Then
                            publicCls.appandTable(moTpRoot, moLockAreaRoot, curtNode, "r", iExpandCount)
                        End If
                    ElseIf stype = "2" Then
                        '扩展列
                        expandTNode = moRcRoot.SelectSingleNode("d/t[@i='" & curtNode.GetAttribute("i") & "']")
                        If Not expandTNode Is Nothing Then
                            If expandTNode.Attributes("rn") Is Nothing Then
                                lColsCount = expandTNode.ChildNodes.Count
                                expandTNode.SetAttribute("rn", lColsCount)
                            Else
                                lColsCount = expandTNode.GetAttribute("rn")
                            End If
                        Else
                            lColsCount = 0
                        End If

                        ' Same capacity check as the row case, using the c1..c2 column span and
                        ' appending with "c".
                        lTCount = CLng(curtNode.GetAttribute("c2")) - CLng(curtNode.GetAttribute("c1")) + 1

                        iExpandCount = CInt(lColsCount - lTCount)
                        If iExpandCount > 0 Then
                            publicCls.appandTable(moTpRoot, moLockAreaRoot, curtNode, "c", iExpandCount)
                        End If
                    ElseIf stype = "3" Then
                        '行列都扩展
                        expandTNode = moRcRoot.SelectSingleNode("d/t[@i='" & curtNode.GetAttribute("i") & "']")
                        If Not expandTNode Is Nothing Then
                            With expandTNode
                                ' For two-way tables the data node gives the row and column totals
                                ' directly in rn1 and rn2, with no child count.
                                lInputRows = CLng(.GetAttribute("rn1"))
                                lInputCols = CLng(.GetAttribute("rn2"))
                            End With

                        Else
                            lInputRows = 0
                            lInputCols = 0
                        End If

                        ' Template rows flagged hm=2 on this table's f children are subtracted, so
                        ' they do not count toward data capacity. For example, r1=1, r2=6 with one
                        ' hm=2 field gives 5 usable rows.
                        lTCount = CLng(curtNode.GetAttribute("r2")) - CLng(curtNode.GetAttribute("r1")) - moTpRoot.SelectNodes("ts/t/f[../@i='" & curtNode.GetAttribute("i") & "' and @hm=2]").Count + 1

                        iExpandCount = CInt(lInputRows - lTCount)
                        If iExpandCount > 0 Then
                            publicCls.appandTable(moTpRoot, moLockAreaRoot, curtNode, "r", iExpandCount)
                        End If

                        ' Columns are done the same way, excluding fields flagged hm=1.
                        lTCount = CLng(curtNode.GetAttribute("c2")) - CLng(curtNode.GetAttribute("c1")) - moTpRoot.SelectNodes("ts/t/f[../@i='" & curtNode.GetAttribute("i") & "' and @hm=1]").Count + 1

                        iExpandCount = CInt(lInputCols - lTCount)
                        If iExpandCount > 0 Then
                            publicCls.appandTable(moTpRoot, moLockAreaRoot, curtNode, "c", iExpandCount)
                        End If

                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' Both ByRef strings come back as comma-separated rule ids, e.g. "12,15", or as "" when no
        ''' branch applies. On any load error the sub exits early, leaving the outputs as filled so
        ''' far.
        ''' </summary>
        Sub bindAppRulesGrid(ByRef sOpenDoRule As String, ByRef sUpdDoRule As String)
            Dim objArr As String
            Dim dt As New DataTable
            Dim dc As DataColumn
            Dim dr As DataRow
            sOpenDoRule = ""
            sUpdDoRule = ""
            ' Reset first, so an early error exit leaves the page reporting zero rules.
            Session("rulesCount") = 0
            '创建列
            dc = New DataColumn("Id")
            dt.Columns.Add(dc)
            dc = New DataColumn("Name")
            dt.Columns.Add(dc)

            '执行vb代码
            Dim objRules As ESCompiler.Rules
            ' Only one of the three id lists is built. A new case gets filter 2 (open rules). An
            ' existing record gets filter 3 when editable or filter 4 when read-only, and both of
            ' these go into sUpdDoRule.
            If mbNewCase Then
                objRules = New ESCompiler.Rules
                If Not objRules.Connect(Session("ServerName"), Session("DBName")) Then
                    errWindow.errDebug(Me, CStr(objRules.errNumber + vbObjectError), objRules.errDescription, True)
                    Exit Sub
                End If
                If Not objRules.GetAll(ViewState("repref"), 2, ViewState("wiId")) Then
                    errWindow.errDebug(Me, CStr(objRules.errNumber + vbObjectError), objRules.errDescription, True)
                    Exit Sub
                End If
                Dim m As Integer
                For m = 1 To objRules.Count
                    If sOpenDoRule = "" Then
                        sOpenDoRule = objRules.Item(m).Id
                    Else
                        sOpenDoRule = sOpenDoRule & "," & objRules.Item(m).Id
                    End If
                Next
            ElseIf ViewState("rcId") <> "" And Not Session("isReadOnly") Then
                objRules = New ESCompiler.Rules
                If Not objRules.Connect(Session("ServerName"), Session("DBName")) Then
                    errWindow.errDebug(Me, CStr(objRules.errNumber + vbObjectError), objRules.errDescription, True)
                    Exit Sub
                End If
                If Not objRules.GetAll(ViewState("repref"), 3, ViewState("wiId")) Then
                    errWindow.errDebug(Me, CStr(objRules.errNumber + vbObjectError), objRules.errDescription, True)
                    Exit Sub
                End If
                Dim m As Integer
                For m = 1 To objRules.Count
                    If sUpdDoRule = "" Then
                        sUpdDoRule = objRules.Item(m).Id
                    Else
                        sUpdDoRule = sUpdDoRule & "," & objRules.Item(m).Id
                    End If
                Next
            ElseIf ViewState("rcId") <> "" And Session("isReadOnly") Then
                objRules = New ESCompiler.Rules
                If Not objRules.Connect(Session("ServerName"), Session("DBName")) Then
                    errWindow.errDebug(Me, CStr(objRules.errNumber + vbObjectError), objRules.errDescription, True)
                    Exit Sub
                End If
                If Not objRules.GetAll(ViewState("repref"), 4, ViewState("wiId")) Then
                    errWindow.errDebug(Me, CStr(objRules.errNumber + vbObjectError), objRules.errDescription, True)
                    Exit Sub
                End If
                Dim m As Integer
                For m = 1 To objRules.Count
                    If sUpdDoRule = "" Then
                        sUpdDoRule = objRules.Item(m).Id
                    Else
                        sUpdDoRule = sUpdDoRule & "," & objRules.Item(m).Id
                    End If
                Next
            End If

            ' Filter 0 selects the rules shown in the grid, separately from the id lists above.
            objRules = New ESCompiler.Rules
            If Not objRules.Connect(Session("ServerName"), Session("DBName")) Then
                errWindow.errDebug(Me, CStr(objRules.errNumber + vbObjectError), objRules.errDescription, True)
                Exit Sub
            End If
            If Not objRules.GetAll(ViewState("repref"), 0, ViewState("wiId")) Then
                errWindow.errDebug(Me, CStr(objRules.errNumber + vbObjectError), objRules.errDescription, True)
                Exit Sub
            End If
            Session("rulesCount") = objRules.Count
            If objRules.Count <> 0 Then '如果有数据
                Dim l As Integer
                For l = 1 To objRules.Count
                    dr = dt.NewRow()
                    With objRules.Item(l)
                        dr("Id") = .Id
                        dr("Name") = .Name
                    End With
                    dt.Rows.Add(dr)
                Next
                'grid部分需要放在末尾
                With GridFomu
                    .HeaderStyle.BackColor = Color.FromName(Application("thBgColor"))
                    .DataSource = dt
                    Try
                        .DataBind()
                        ' If binding throws, the error is shown and DataBind is called once more
                        ' without the style attribute.
                        .Attributes.Add("style", "margin-left:15px;border:1px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;width:96%;")
                    Catch e As HttpException
                        errWindow.errDebug(Me, e.ErrorCode, e.Message, True)
                        .DataBind()
                    End Try
                    Dim objSelect As HtmlAnchor
                    ' The grid's first child row is its header item, which holds the aSelect
                    ' anchor wired to the client selectAll script.
                    objSelect = CType(CType(.Controls(0).Controls(0), DataGridItem).FindControl("aSelect"), HtmlAnchor)
                    If Not objSelect Is Nothing Then
                        objSelect.Attributes.Add("href", "javascript:selectAll('" & GridFomu.ID & "');")
                    End If
                    ' The current item count is baked into the client-side ask() calls. The same
                    ' ask() is used for both buttons, with the last argument 1 for apply-formula
                    ' and 0 for query.
                    btnAppFormula.Attributes.Add("onclick", "if (!ask('GridFomu'," & .Items.Count & ",1)){return false};")
                    btnQry.Attributes.Add("onclick", "if (!ask('GridFomu'," & .Items.Count & ",0)){return false};")
                End With
            End If


            ' Uses the cached XML when present. Since the cache stores the full element even when
            ' it has no variables, every call after the first takes this path for the rest of the
            ' session.
            If Not Session("inputVars") Is Nothing AndAlso Session("inputVars") <> "" Then
                '从session中获取所有Inputvars
                hidInputVars.Value = Session("inputVars")

                ''++++++++++++解决 input 数据中中文问题+++++++++++++
                hidInputVars.Value = Replace(hidInputVars.Value, "<", "&lt;")
                hidInputVars.Value = Replace(hidInputVars.Value, ">", "&gt;")
                ' Angle brackets are escaped so the XML text survives as a hidden-field value.
                Exit Sub
            End If
            '生成inputvars的xml
            Dim xmlAllVars As New XmlDocument
            Dim xmlElem, childElem As XmlElement
            Dim part() As String
            Dim indexNumber As Integer
            Dim sName As String
            Dim sType As String
            Dim i, lCount As Integer

            xmlElem = xmlAllVars.CreateElement("allInputVars")
            objRules = New ESCompiler.Rules
            If Not objRules.Connect(Session("ServerName"), Session("DBName")) Then
                errWindow.errDebug(Me, CStr(objRules.errNumber + vbObjectError), objRules.errDescription, True)
                Exit Sub
            End If
            ' An empty filter is passed here, unlike the numeric filters used above.
            If Not objRules.GetAll(ViewState("repref"), "", ViewState("wiId")) Then
                errWindow.errDebug(Me, CStr(objRules.errNumber + vbObjectError), objRules.errDescription, True)
                Exit Sub
            End If
            For lCount = 1 To objRules.Count
                With objRules.Item(lCount)
                    objArr = .InputVars
                    ' Rules without input variables get no InputVars element at all.
                    If objArr <> "" Then
                        childElem = xmlAllVars.CreateElement("InputVars")
                        xmlElem.AppendChild(childElem)
                        childElem.SetAttribute("id", .Id)
                        childElem.SetAttribute("rulename", .Name)
                        '循环添加inputvars节点
                        part = Split(objArr, ",")
                        For i = 0 To UBound(part)
                            Dim varElem As XmlElement = xmlAllVars.CreateElement("InputVar")
                            ' Each comma-separated entry is name[type...]. For "qty[N]", "[" is at
                            ' 4, so name is "qty" and datatype is "N", the single character after
                            ' the bracket. Without "[", the whole entry is the name and the
                            ' datatype is "".
                            indexNumber = InStr(1, part(i), "[")
                            If indexNumber = 0 Then
                                indexNumber = Len(part(i)) + 1
                            End If
                            sName = Mid(part(i), 1, indexNumber - 1)
                            sType = Mid(part(i), indexNumber + 1, 1)
                            varElem.SetAttribute("name", sName)
                            varElem.SetAttribute("datatype", sType)
                            childElem.AppendChild(varElem)
                        Next
                    End If
                End With
            Next
            ' The hidden field is filled only when at least one variable exists, but the session
            ' cache below is written in both cases.
            If xmlElem.GetElementsByTagName("InputVar").Count > 0 Then
                hidInputVars.Value = xmlElem.OuterXml

                ''+++++++++++解决 input 数据中中文问题+++++++++++++
                hidInputVars.Value = Replace(hidInputVars.Value, "<", "&lt;")
                hidInputVars.Value = Replace(hidInputVars.Value, ">", "&gt;")

            End If
            Session("inputVars") = xmlElem.OuterXml
        End Sub
        ''' <summary>
        ''' Safe to call on every postback: the containers are emptied first, so sheets and grids
        ''' are not added twice.
        ''' </summary>
        Sub makeForm()
            If moTpRoot Is Nothing Then
                Exit Sub
            End If
            '清除控件，避免重复添加
            PanelMain.Controls.Clear()
            trSheets.Controls.Clear()
            '添加控件
            Dim l As Integer
            Dim lSheet As Integer
            Dim shNode As XmlElement
            Try
                ' Sheets are looked up by their 1-based i attribute (l+1), while the tab index
                ' passed on is 0-based. The last argument is the index of the final sheet.
                For l = 0 To moBkRoot.ChildNodes.Count - 1
                    lSheet = l
                    shNode = moBkRoot.SelectSingleNode("sh[@i=" & (l + 1) & "]")
                    ' The first sheet (index 0) becomes current only when no sheet was selected
                    ' before.
                    If txtCurSheet.Value = "" Then txtCurSheet.Value = lSheet
                    newSheetsBtn(shNode, Application("waBgColor"), trSheets, lSheet, moBkRoot.ChildNodes.Count - 1)
                    newGrid(shNode, lSheet)
                Next

                '隐藏sheet
                hideRow()
                '合并单元格
                procTable()
                ' hideRow, procTable and procCell run only after every sheet's grid has been
                ' created, since they work on the finished grids.
                procCell()
            Catch e As XmlException
                ' Malformed sheet XML aborts the build after reporting the error, leaving whatever
                ' sheets were already added.
                errWindow.errDebug(Me, e.LineNumber, e.Message, True)
                Exit Sub
            End Try

            ' With more than one tab cell, the trailing cell is emptied and its width removed so
            ' it only fills the remaining space.
            If trSheets.Cells.Count > 1 Then
                CType(trSheets.Cells(trSheets.Cells.Count - 1), HtmlControls.HtmlContainerControl).InnerText = ""
                CType(trSheets.Cells(trSheets.Cells.Count - 1), HtmlControls.HtmlControl).Attributes.Remove("width")
            End If
        End Sub


    End Class
End Namespace
