Option Strict Off
Imports Microsoft.Win32
Imports System.Resources

Imports ESSvr
Namespace Appfunc
Partial Public Class main1
    Inherits System.Web.UI.Page



    '保存了所有客户端本次所要显示在屏幕上的所有用户可输入的格子
    Public Sub setClientFsByXML()
        '一定要放入Try Catch
        If moFsRoot Is Nothing Then
            ' Without the formula XML there are no ranges to scan, so the client cell set is left
            ' as it was.
            Exit Sub
        End If
        Try
            Dim i, j, sh, r1, r2, c1, c2 As Long
            ' The set of client-entered cells is rebuilt from scratch on every call, so cells from
            ' an earlier render do not linger.
            mClientHash.Clear()
            Dim oFsList As System.Xml.XmlNodeList
            ' Each pc element gives one rectangle of cells. The predicate climbs pc, rc, rcs to
            ' fm, so only ranges under an fm whose t attribute is '0' are taken.
            oFsList = moFsRoot.SelectNodes("fm/rcs/rc/pc[../../../@t='0']")
            Dim oFsNode As System.Xml.XmlElement
            Dim oSheet As Integer
            Dim sId As String
            For Each oFsNode In oFsList
                With oFsNode
                    ' A missing or non-numeric bound makes CLng throw, which ends the whole scan
                    ' in the general Catch below.
                    r1 = CLng(.GetAttribute("r1"))
                    c1 = CLng(.GetAttribute("c1"))
                    r2 = CLng(.GetAttribute("r2"))
                    c2 = CLng(.GetAttribute("c2"))
                    oSheet = CInt(.GetAttribute("sh"))
                End With
                ' Every cell in the inclusive rectangle is visited. For example, r1=2, r2=3, c1=1,
                ' c2=2 gives four cells.
                For i = r1 To r2
                    For j = c1 To c2
                        sId = getId(oSheet, i, j)
                        ' Cells already handled on the server side are skipped. So is a cell that
                        ' an earlier overlapping range already added, so each cell gets its
                        ' handler at most once.
                        If Not mServerFsHash.ContainsKey(sId) And Not mClientHash.ContainsKey(sId) Then
                            mClientHash.Add(sId, 1)
                            Dim CD As System.Web.UI.Control
                            Dim oTable As System.Web.UI.WebControls.Table
                            Dim sCtlType As String
                            Dim arrScript(6) As String

                            ' The sheet number in the XML is 1-based, while the panel and grid
                            ' controls are numbered from 0. Sheet 2 maps to Panel1/Grid1.
                            CD = PanelMain.FindControl("Panel" + (oSheet - 1).ToString).FindControl("Grid" + (oSheet - 1).ToString)
                            oTable = CD
                            ' Table rows and cells are 0-based. Row 3, column 4 is
                            ' Rows(2).Cells(3), and the input control inside carries the same id
                            ' as the cell key.
                            CD = oTable.Rows(i - 1).Cells(j - 1).FindControl(getId(oSheet, i, j))
                            If Not IsNothing(CD) Then
                                sCtlType = CD.GetType.Name.ToLower
                                '清除TextBox控件的onchange属性事件
                                '并调用chg方法重新加入onchange事件
                                If sCtlType = "textbox" Then
                                    ' The old onchange is removed before the new one is added, so
                                    ' the control keeps a single handler.
                                    DirectCast(CD, System.Web.UI.WebControls.TextBox).Attributes.Remove("onchange")
                                    ' The seven parts join into a call such as "vbscript:call
                                    ' chg(1,3,4)" for sheet 1, row 3, column 4.
                                    arrScript.SetValue("vbscript:call chg(", 0)
                                    arrScript.SetValue(oSheet.ToString, 1)
                                    arrScript.SetValue(",", 2)
                                    arrScript.SetValue(i.ToString, 3)
                                    arrScript.SetValue(",", 4)
                                    arrScript.SetValue(j.ToString, 5)
                                    arrScript.SetValue(")", 6)
                                    DirectCast(CD, System.Web.UI.WebControls.TextBox).Attributes.Add("onchange", String.Concat(arrScript))
                                ElseIf sCtlType = "dropdownlist" Then
                                    ' Drop-down cells get the same chg(sheet,row,col) handler as
                                    ' text boxes. Other control types are left untouched.
                                    DirectCast(CD, System.Web.UI.WebControls.DropDownList).Attributes.Remove("onchange")
                                    arrScript.SetValue("vbscript:call chg(", 0)
                                    arrScript.SetValue(oSheet.ToString, 1)
                                    arrScript.SetValue(",", 2)
                                    arrScript.SetValue(i.ToString, 3)
                                    arrScript.SetValue(",", 4)
                                    arrScript.SetValue(j.ToString, 5)
                                    arrScript.SetValue(")", 6)
                                    DirectCast(CD, System.Web.UI.WebControls.DropDownList).Attributes.Add("onchange", String.Concat(arrScript))
                                End If
                            End If
                        End If
                    Next
                Next
            Next
        Catch oExcpt As System.Xml.XmlException
            ' An XML error is reported with its line number. delBtnSave then hides the save and
            ' editing controls for this render.
            errWindow.errDebug(Me, oExcpt.LineNumber, oExcpt.Message, True)
            Call delBtnSave()
        Catch Excpt As Exception
            ' Any other error also hides the save and editing controls, so the form cannot be
            ' saved after a failed setup.
            errWindow.errDebug(Me, "-1675", Excpt.Message, True)
            Call delBtnSave()
        End Try
    End Sub

    ''' <summary>
    ''' Runs when a cell posts back. The posting control's name is the cell key "sheet-row-col".
    ''' </summary>
    Public Sub refresh(ByVal sender As Object, ByVal e As System.EventArgs)
        If Session("UserId") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("00272"), True)
            Exit Sub
        End If
        Dim sChgSht As String
        Dim s As String, sSheet As Object
        Dim r, c As Long
        ' __EVENTTARGET holds the name of the control that caused the postback.
        sChgSht = Request.Form("__EVENTTARGET") ' 如果是按钮保存本次改动
        ' Button postbacks (names longer than three characters starting with "btn") are handled by
        ' their own click handlers, so no recalculation happens here.
        If sChgSht.Length > 3 AndAlso Left(sChgSht, 3) = "btn" Then Exit Sub '不进行本次循环
        '当使用F2定位时，会调用本方法，但此时坐标与主Form的this.sTargetCell一致即使为真，
        '不应该在此处助长再计算fs及规则
        If Not moRcRoot.Attributes("cell") Is Nothing Then
            If sChgSht = moRcRoot.GetAttribute("cell") Then
                Exit Sub
            End If
        End If
        ' The new target is recorded before any calculation, so a later postback from the same
        ' cell is ignored.
        moRcRoot.SetAttribute("cell", sChgSht)
        ' For example, "2-5-3" gives sheet "2", row 5 and column 3.
        sSheet = Split(sChgSht, "-")(0)
        r = CLng(Split(sChgSht, "-")(1))
        c = CLng(Split(sChgSht, "-")(2))
        ' The value is a rule list, optionally prefixed by "-1". For example, "-1,5,7" becomes
        ' "5,7" below.
        s = mServerFsHash(sChgSht)
        If s.Length >= 2 Then
            ' With the "-1" prefix, recalculation errors are reported and stop the refresh before
            ' any rules are applied.
            If Left(s, 2) = "-1" Then
                Try
                    calServerFs(sSheet, r, c)
                Catch ExcpX As System.Xml.XmlException
                    errWindow.errDebug(Me, ExcpX.LineNumber, ExcpX.Message, True)
                    Exit Sub
                Catch Excpt As Exception
                    errWindow.errDebug(Me, "-1029", Excpt.Message, True)
                    Exit Sub
                End Try
                ' The prefix and then one leading comma are dropped, leaving only the rule list
                ' that AppRules receives.
                s = Mid(s, 3)
                If s <> "" Then
                    If Left(s, 1) = "," Then s = Mid(s, 2)
                End If
            Else
                ' Without the prefix, the whole value is passed to AppRules unchanged after
                ' recalculation.
                calServerFs(sSheet, r, c)
            End If
        End If
        ' 写入了服务器端所有符合要求的Fs代码后，下面计算每个代码
        If s <> "" Then
            If Not moRcRoot Is Nothing Then
                ' Setting eval to 1 here makes AppRules skip the local calFsInFld pass when the
                ' server reports no flush.
                moRcRoot.SetAttribute("eval", 1)
            End If
            ' The rc XML is prepared before AppRules serializes moTpRoot and moRcRoot for the
            ' server.
            makeRcXml(False, False)
            AppRules(s, True)
        End If
    End Sub

    ''' <summary>
    ''' Holds the keys of cells whose recalculation is still in progress on the current call chain.
    ''' It stops circular formula references from recursing forever.
    ''' </summary>
    Private mCalFsPath As New Hashtable

    ''' <summary>
    ''' Finds every rc whose pc range covers the given cell and evaluates it at its own top-left
    ''' anchor. It then recurses from that anchor so that dependent formulas are recomputed in turn.
    ''' </summary>
    Public Sub calServerFs(ByVal Sheet As String, ByVal r As Long, ByVal c As Long)
        Dim sPathKey As String = Sheet + "-" + r.ToString + "-" + c.ToString
        ' A cell already on the call chain returns at once, which breaks dependency cycles.
        If mCalFsPath.ContainsKey(sPathKey) Then Exit Sub
        mCalFsPath.Add(sPathKey, 1)
        Try
        Dim iSheet, i, j, c1, c2, r1, r2 As Long
        Dim oFsList As System.Xml.XmlNodeList
        ' The XPath compares the range bounds numerically. The sheet value is placed inside quotes
        ' in the expression.
        oFsList = moFsRoot.SelectNodes("fm/rcs/rc[pc[@sh='" + Sheet + "' and @r1<=" + r.ToString + " and @r2>=" + _
                                       r.ToString + " and @c1<=" + c.ToString + " and @c2>=" + c.ToString + "]]")
        Dim oFsNode As System.Xml.XmlElement
        Dim sResult, sSheet As String
        For Each oFsNode In oFsList
            sSheet = oFsNode.GetAttribute("sh")
            r1 = CLng(oFsNode.GetAttribute("r1"))
            c1 = CLng(oFsNode.GetAttribute("c1"))
            ' The anchor comes from the rc element's own sh, r1 and c1, not from the pc range that
            ' matched.
            sResult = Calculate(oFsNode, sSheet, r1, c1)
            ' Recursing from the recomputed anchor picks up formulas that read that anchor's cell.
            calServerFs(sSheet, r1, c1)
        Next
        Finally
            ' The key is removed even when Calculate throws. This lets the same cell be recomputed
            ' later along another path in the same request.
            mCalFsPath.Remove(sPathKey)
        End Try
    End Sub

    ''' <summary>
    ''' Both buttons apply the rule ids held in hidSelRules.
    ''' </summary>
    Private Sub btnAppFormula_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAppFormula.ServerClick, btnQry.ServerClick
        If Session("UserId") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("00272"), True)
            Exit Sub
        End If
        ' No template is loaded, so there is nothing to send to the server.
        If moTpRoot Is Nothing Then Exit Sub
        makeRcXml(False, False)
        AppRules(Me.hidSelRules.Value, True)
    End Sub

    Private Sub AppRules(ByVal sSelRules As String, Optional ByVal reRender As Boolean = True)
        ' 对于已经选定的规则计算tp
        If sSelRules = "" Then Exit Sub
        Dim iSelRules, i, iSheet As Integer
        Dim aSelRule, aInputVar, sRuleId, aInput As Object
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oSelRules As System.Xml.XmlElement
        Dim oVarNode As System.Xml.XmlElement
        Dim bFlushed As Boolean
        Dim sId, sInputs, sLockAreas, sTp, sRc, sThisTp, sVar, sVal As String
        Try
            ' A missing or empty session cache starts a new allInputVars root. Otherwise the
            ' cached XML is parsed, and a parse failure stops the method.
            If Session("inputVars") Is Nothing Then
                oSelRules = oXmlDoc.CreateElement("allInputVars")
            ElseIf Session("inputVars") = "" Then
                oSelRules = oXmlDoc.CreateElement("allInputVars")
            Else
                oXmlDoc.LoadXml(Session("inputVars"))
                oSelRules = oXmlDoc.DocumentElement
            End If
        Catch Excpt As Exception
            errWindow.errDebug(Me, -1922, Excpt.Message, True)
            Exit Sub
        End Try
        ' hidInputs holds entries like "12,rate,0.5;12,n,". Each entry needs three comma parts.
        ' Empty values, as in the second entry, are skipped.
        sInputs = Me.hidInputs.Value
        If sInputs <> "" Then
            aInputVar = Split(sInputs, ";")
            For i = 0 To UBound(aInputVar)
                aInput = Split(aInputVar(i), ",")
                sId = CStr(aInput(0))
                sVar = CStr(aInput(1))
                sVal = CStr(aInput(2))
                If sVal <> "" Then
                    ' Only variables already present in the cached XML are updated. Unknown
                    ' id/name pairs are ignored.
                    oVarNode = findInputVar(oSelRules, sId, sVar)
                    If Not oVarNode Is Nothing Then
                        oVarNode.InnerText = sVal
                    End If
                End If
            Next
        End If
        ' The updated values are saved to the session before connecting, so they survive a failed
        ' connection.
        Session("inputVars") = oSelRules.OuterXml
        Dim oESServer As New ESMgrClass
        If Not oESServer.Connect(CStr(Session("ServerName")), CStr(Session("DBName"))) Then
            errWindow.errDebug(Me, oESServer.errNumber - vbObjectError, oESServer.errDescription, True)
            Return
        End If
        ' These strings and bFlushed are read back after the server call, which may replace them
        ' with recalculated XML.
        sTp = moTpRoot.OuterXml
        sRc = moRcRoot.OuterXml
        sLockAreas = ""
        If Not moLockAreaRoot Is Nothing Then sLockAreas = moLockAreaRoot.OuterXml
        bFlushed = False

        '1.这里所需要的信息：	
        'UserId		用户ID，Integer,已选的规则
        'TpXml		当前客户端格局全部信息，包括式子
        'RcXml		记录了当前客户端格局全部基本信息
        'LockAreaXml	记录客户端锁定操作的区域信息
        'sInputXml	记录了所有用户为了完成定义所需提交的的输入信息和产生的结果
        'iBeginRep	整数，表示你所要计算的格局顺序号开始值
        'iEndRep	整数，表示你所要计算的格局顺序号结束值
        'Flushed	布尔型，TRUE表示请求的表号以内的结果至少有一个文件被刷新

        '2.这个函数将返回在网页上要看到的最新信息,需要传递的信息如下:
        ' TpXml		重新计算后的当前格局
        ' RcXml		重新计算后的当前格局的基本信息
        ' Flushed	布尔型，表明是否真正的重新计算过了

        If oESServer.AppRules(CInt(Session("UserId")), sSelRules, sTp, sRc, sLockAreas, oSelRules.OuterXml, _
                              1, 1, bFlushed, msFldLst, Server.MapPath("..") + "\chart") Then
            ' Only a flush replaces the template. The fs and bk roots are then reselected from the
            ' new document, and lock areas are reloaded only when returned non-empty.
            If bFlushed Then
                moTpXml.LoadXml(sTp)
                moTpRoot = moTpXml.DocumentElement
                moFsRoot = moTpRoot.SelectSingleNode("fs")
                moBkRoot = moTpRoot.SelectSingleNode("bk")
                If sLockAreas <> "" Then
                    moLockAreaXml.LoadXml(sLockAreas)
                    moLockAreaRoot = moLockAreaXml.DocumentElement
                End If
                ' makeForm rebuilds the grid controls first. setClientFsByXML runs after it
                ' because it looks up those controls by panel, grid and cell.
                If reRender Then
                    makeForm()
                    getAutoChgByFs()
                    getAutoChgByRule()
                    AddHandlerForAutoChg()
                    setClientFsByXML()
                    If Not moChartsRoot Is Nothing Then
                        ESWeb.inc.chartCLs.setChartsObj(Me, moChartsRoot, moBkRoot, AddressOf refreshChart)
                    End If
                End If
            End If
            '纯属报表数据不必重算整个格局
            If sRc <> "" Then
                ' After reload, the pics and links containers are created when absent, so code
                ' that uses moPicRoot and moLinkRoot finds them.
                moRcXml.LoadXml(sRc)
                moRcRoot = moRcXml.DocumentElement
                If Not moRcRoot Is Nothing Then
                    moPicRoot = moRcRoot.SelectSingleNode("pics")
                    If moPicRoot Is Nothing Then
                        moPicRoot = moRcXml.CreateElement("pics")
                        moRcRoot.AppendChild(moPicRoot)
                    End If
                    moLinkRoot = moRcRoot.SelectSingleNode("links")
                    If moLinkRoot Is Nothing Then
                        moLinkRoot = moRcXml.CreateElement("links")
                        moRcRoot.AppendChild(moLinkRoot)
                    End If
                End If
                If reRender Then
                    eValGrid(True, True, False)
                    '运行编辑窗体及运行状态下的app（）函数重算FS的代码...不完美的实现
                    If Not bFlushed Then
                        ' Without a flush, the fields listed in msFldLst are recalculated locally
                        ' when eval is missing or 0. refresh sets eval to 1 beforehand to avoid
                        ' this.
                        If moRcRoot.Attributes("eval") Is Nothing Then
                            If msFldLst <> "" Then
                                Call calFsInFld(msFldLst)
                            End If
                        Else
                            If CDbl(moRcRoot.GetAttribute("eval")) = 0 Then
                                If msFldLst <> "" Then Call calFsInFld(msFldLst)
                            End If
                        End If
                    Else
                        ' After a server flush the results are current, so eval is marked 1.
                        moRcRoot.SetAttribute("eval", 1)
                    End If
                End If
            End If
        Else
            ' On server failure the error is shown and the grid is re-evaluated with different
            ' flags.
            errWindow.errDebug(Me, oESServer.errNumber - vbObjectError, oESServer.errDescription, True)
            Call eValGrid(True, False, False)
        End If
    End Sub
    ''' <summary>
    ''' Returns the first InputVar whose name matches sVar and whose parent InputVars id matches
    ''' sId, or Nothing if there is none.
    ''' </summary>
    Private Function findInputVar(ByVal oRoot As System.Xml.XmlElement, ByVal sId As String, ByVal sVar As String) As System.Xml.XmlElement
        Dim oNode As System.Xml.XmlNode
        For Each oNode In oRoot.SelectNodes("InputVars/InputVar")
            Dim oVar As System.Xml.XmlElement = TryCast(oNode, System.Xml.XmlElement)
            Dim oParent As System.Xml.XmlElement = TryCast(oNode.ParentNode, System.Xml.XmlElement)
            If Not oVar Is Nothing AndAlso Not oParent Is Nothing Then
                If oVar.HasAttribute("name") AndAlso oVar.GetAttribute("name") = sVar _
                   AndAlso oParent.HasAttribute("id") AndAlso oParent.GetAttribute("id") = sId Then
                    Return oVar
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' fldLst is a comma-separated list of field ids. Each id must match an f element under ts/t,
    ''' whose sh, r1, c1, r2 and c2 give the field's range.
    ''' </summary>
    Public Sub calFsInFld(ByVal fldLst As String)
        Dim i, j, iSheet, iRows, iFormNum As Integer
        Dim r1, r2, c1, c2 As Long
        Dim aSp() As Object, sId As String
        Dim htServerFs As New Hashtable
        Dim alList As New System.Collections.ArrayList
        Dim sSheet, sIdx As String
        Dim r, c As Long
        aSp = fldLst.Split(",")
        htServerFs.Clear()
        alList.Clear()
        For j = 0 To UBound(aSp)
            sId = CStr(aSp(j))
            Dim oElmt As System.Xml.XmlElement
            oElmt = CType(moTpRoot.SelectSingleNode("ts/t/f[@i='" & sId & "']"), System.Xml.XmlElement)
            iSheet = CInt(oElmt.GetAttribute("sh"))
            r1 = CLng(oElmt.GetAttribute("r1"))
            c1 = CLng(oElmt.GetAttribute("c1"))
            r2 = CLng(oElmt.GetAttribute("r2"))
            c2 = CLng(oElmt.GetAttribute("c2"))
            oElmt = Nothing
            For i = r1 To r2
                ' iFormNum walks the columns of the field's range.
                For iFormNum = c1 To c2
                    Dim oList As System.Xml.XmlNodeList
                    oList = moFsRoot.SelectNodes("fm/rcs/rc[pc[@sh='" + iSheet.ToString + "' and @r1<=" + i.ToString + " and @r2>=" + _
                                                   i.ToString + " and @c1<=" + iFormNum.ToString + " and @c2>=" + iFormNum.ToString + "]]")
                    Dim oNode As System.Xml.XmlElement

                    For Each oNode In oList
                        sSheet = oNode.GetAttribute("sh")
                        r = CLng(oNode.GetAttribute("r1"))
                        c = CLng(oNode.GetAttribute("c1"))
                        sIdx = getId(CInt(sSheet), r, c)
                        ' Formulas are keyed by their anchor, so one rc covering several cells of
                        ' the field is queued once. alList keeps the order in which anchors were
                        ' first found.
                        If Not htServerFs.ContainsKey(sIdx) Then
                            htServerFs.Add(sIdx, oNode)
                            alList.Add(sIdx)
                        End If
                    Next

                Next
            Next
        Next
        ' No formula touches the listed fields, so mCellVal is left as it was.
        If htServerFs.Count = 0 Then Exit Sub
        mCellVal.Clear()

        For Each sId In alList
            ' Keys split on "-" into sheet, row and column. For example, "1-4-2" recalculates
            ' sheet 1, row 4, column 2.
            aSp = CStr(sId).Split("-")
            sSheet = CStr(aSp(0))
            r = CLng(aSp(1))
            c = CLng(aSp(2))
            calCell(CInt(sSheet), r, c)
        Next

        Dim tElmt As IDictionaryEnumerator
        Dim tCellId As String

        iRows = 0
        i = mCellVal.Count
        ' 1、 先重算整个文件
        While i <> iRows
            iRows = i
            ' The pass enumerates a clone because calCell may change mCellVal. Changing a
            ' Hashtable while enumerating it makes MoveNext throw.
            htServerFs = mCellVal.Clone()
            tElmt = htServerFs.GetEnumerator()
            tElmt.Reset()
            While tElmt.MoveNext()
                tCellId = CStr(tElmt.Key)
                iSheet = CInt(Split(tCellId, "-")(0))
                r = CLng(Split(tCellId, "-")(1))
                c = CLng(Split(tCellId, "-")(2))
                Dim oList As System.Xml.XmlNodeList
                oList = moFsRoot.SelectNodes("fm/rcs/rc[pc[@sh='" + iSheet.ToString + "' and @r1<=" + r.ToString + " and @r2>=" + _
                                            r.ToString + " and @c1<=" + c.ToString + " and @c2>=" + c.ToString + "]]")
                Dim oNode As System.Xml.XmlElement

                ' Each formula covering a cell recorded in mCellVal is recomputed at its anchor,
                ' which spreads changes to dependent cells.
                For Each oNode In oList
                    iSheet = CInt(oNode.GetAttribute("sh"))
                    r = CLng(oNode.GetAttribute("r1"))
                    c = CLng(oNode.GetAttribute("c1"))
                    calCell(iSheet, r, c)
                Next
            End While
            i = mCellVal.Count
        End While
        ' Both tables are cleared so no cell values carry over to the next call.
        mCellVal.Clear()
        htServerFs.Clear()
    End Sub
End Class
End Namespace
