' Builds the client-side JavaScript that configures the page's active workbook, and clears out
' stale per-book CSS files. One routine writes book flags, the presave URL, the pre-save rule ids
' and the dirty-buffer size into ES.ActiveBook, registering the result under the key "activebook".
' Another walks each rendered grid and emits a circular map of its visible cells. Both read the
' shared thisBook state, so it must be filled before they run. The CSS cleanup depends on the
' "rtId.version" file-name pattern parsed by getTmpVer_, and jsString escapes server strings
' placed inside script literals.
Option Strict Off
Imports ESWeb.publicCls
Imports ESWeb.errWindow
Imports ESWeb.baseClass
Imports System.Web.UI.HtmlControls

Partial Public Class Main1
    Inherits System.Web.UI.Page

    Enum clickedBtnSave
        notClicked
        clicked
    End Enum
    ''' <summary>
    ''' Holds the current book's settings. The script builders read IsReadOnly, ForbidCopy,
    ''' TipDelay, PopupPresaveWindow, Para, WiId, WiNo, TaskName and RtId, and the CSS cleanup
    ''' compares fn, RtId and version against file names.
    ''' </summary>
    <Serializable()> Private Structure workBook
        Friend RtId As String
        Friend RcId As String
        Friend WiId As String
        Friend Flag As String
        Friend WiNo As String
        Friend IsReadOnly As Boolean
        Friend TaskName As String
        Friend Para As String
        Friend AepUrl As String
        Friend IsLink As Boolean
        Friend CanSaveTempWi As Boolean
        Friend CanUntreadWi As Boolean
        Friend IsWiStart As Boolean
        Friend IsNewCase As Boolean '是否新建案例
        Friend IsNewWi As Boolean
        Friend wiState1 As Integer
        Friend ForbidCopy As Boolean
        Friend LinkFlds As String
        Friend QryOnly As Boolean
        Friend PopupPresaveWindow As Boolean
        Friend TipDelay As Long
        Friend canPrintCase As Boolean
        Friend fn As String
        Friend version As Long
    End Structure

    Private Sub forClient_setClnActiveBookAtt()
        Dim ls_rtn As String = ""
        ' Booleans are lowercased so they become the JavaScript literals true and false rather
        ' than True and False.
        ls_rtn = "ES.ActiveBook.readonly = " & thisBook.IsReadOnly.ToString.ToLower & ";" & vbCrLf
        ls_rtn = ls_rtn & "ES.ActiveBook.forbidCopy = " & thisBook.ForbidCopy.ToString.ToLower & ";" & vbCrLf
        ls_rtn = ls_rtn & "ES.ActiveBook.tipDelay = " & thisBook.TipDelay & ";" & vbCrLf
        ' mArrHeader is serialized to JSON and wrapped in parentheses inside eval, so the client
        ' parses it as an object expression rather than as a block.
        ls_rtn = ls_rtn & "ES.ActiveBook.DisplayHeader =eval(""(" & publicCls.toJson(mArrHeader, True) & ")"");" & vbCrLf
        ls_rtn = ls_rtn & "ES.ActiveBook.BrowserLang = """ & System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower & """;" & vbCrLf
        '设置表单是否可以编辑,供客户端判断是否作数据结点的异动控制
        If thisBook.IsReadOnly Then
            ' Read-only books get no save URL, rule list or buffer size; both branches register
            ' their script under the same "activebook" key.
            errWindow.innerScript(Me, ls_rtn, "JavaScript", "activebook", False, 0)
        Else
            ls_rtn = ls_rtn & "ES.ActiveBook.PopupPresave = " & IIf(thisBook.PopupPresaveWindow, "true", "false") & ";" & vbCrLf
            Dim strUrl As String = thisBook.Para
            ' wiId and wiNo are appended only when Para lacks them, so an existing value is kept.
            ' Example: Para "a=1" with WiId 7 and WiNo 3 gives "a=1&wiId=7&wiNo=3".
            If strUrl.IndexOf("&wiId=") < 0 Then
                strUrl = strUrl & "&wiId=" & thisBook.WiId
            End If
            If strUrl.IndexOf("&wiNo=") < 0 Then
                strUrl = strUrl & "&wiNo=" & thisBook.WiNo
            End If

            ' An incoming k parameter is renamed to k1, so the k appended next, taken from the
            ' hidden CSS-file field, is the one the presave page reads as k.
            If strUrl.IndexOf("&k=") > 0 Then
                strUrl = strUrl.Replace("&k=", "&k1=")
            End If
            strUrl = strUrl & "&k=" & Me.hidCssFile.Value
            Dim strSaveUrl As String = "../Appfunc/preSave.aspx?" & strUrl

            ls_rtn = ls_rtn & "ES.ActiveBook.saveUrl = """ & jsString(strSaveUrl) & """;" & vbCrLf
            ls_rtn = ls_rtn & "ES.ActiveBook.taskName = """ & jsString(thisBook.TaskName) & """;" & vbCrLf
            Dim objRules As New ESCompiler.Rules
            Dim strRuleIds As String = ""
            objRules.Connect(thisConn.Server, thisConn.DBName)
            ' The Ids of the rules returned by GetAll for this book's RtId and WiId are joined in
            ' 1-based order into a comma list such as "12,15,20". If GetAll returns False, the
            ' list stays empty.
            If objRules.GetAll(thisBook.RtId, 5, thisBook.WiId) Then
                Dim k As Integer
                For k = 1 To objRules.Count()
                    If k = 1 Then
                        strRuleIds = CType(objRules.Item(k), ESCompiler.Rule).Id
                    Else
                        strRuleIds = strRuleIds & "," & CType(objRules.Item(k), ESCompiler.Rule).Id
                    End If
                Next
            End If
            ls_rtn = ls_rtn & "ES.ActiveBook.rulesBeforeSave = """ & jsString(strRuleIds) & """;" & vbCrLf
            objRules = Nothing
            ' The dirty-buffer size defaults to 50 and is overridden by the BufferSize app setting
            ' when present; a non-numeric setting makes CInt throw.
            Dim lngBufferSize As Integer = 50
            If System.Configuration.ConfigurationSettings.AppSettings("BufferSize") Is Nothing Then
            Else
                lngBufferSize = CInt(System.Configuration.ConfigurationSettings.AppSettings("BufferSize"))
            End If
            ls_rtn = ls_rtn & "dirtyBuffer.bufferSize = " & lngBufferSize.ToString & ";" & vbCrLf
            errWindow.innerScript(Me, ls_rtn, "JavaScript", "activebook", False, 0)
        End If
    End Sub
    Private Sub forClient_makeCellMap()
        Dim j As Integer
        ' Each child of moBkRoot that has a rendered PanelN yields a map of GridN's kept cells,
        ' keyed "row:col", whose p and n point to the previous and next kept cell in row-major
        ' order. Example: kept cells 0:0, 0:2 and 1:1 end as 0:0 p=1:1 n=0:2, 0:2 p=0:0 n=1:1, and
        ' 1:1 p=0:2 n=0:0.
        For j = 0 To moBkRoot.ChildNodes.Count - 1
            If Not (PanelTotal.FindControl("Panel" & j.ToString) Is Nothing) Then
                Dim CellMap As New Hashtable
                Dim grdTb As HtmlGenericControl = CType(PanelTotal.FindControl("Panel" & j.ToString).FindControl("Grid" & j.ToString), HtmlGenericControl)
                Dim rowsNum As Integer = grdTb.Controls.Count
                ' The column count is taken from the first row and used for every row.
                Dim colsNum As Integer = grdTb.Controls.Item(0).Controls.Count

                Dim rowIndex As Integer = 0
                Dim colIndex As Integer = 0
                Dim oldPos As String = "" '格式 x:y
                For x As Integer = 0 To rowsNum - 1
                    For y As Integer = 0 To colsNum - 1
                        Dim el As HtmlGenericControl = CType(grdTb.Controls.Item(x).Controls.Item(y), HtmlGenericControl)
                        Dim sheet_s As String = el.Attributes("s")
                        Dim p_display As String = el.Style("display")
                        ' A cell with no inline display style counts as visible.
                        If p_display Is Nothing Then p_display = "block"
                        If Not (sheet_s Is Nothing) And Not p_display.Equals("none") Then
                            ' Only cells whose "s" attribute is zero or more are kept; a
                            ' non-integer s makes Integer.Parse throw.
                            Dim p_Id As Integer = Integer.Parse(sheet_s)
                            If p_Id > -1 Then
                                Dim cellInfo As New Hashtable

                                ' p first holds the previously kept cell's position (0:0 for the
                                ' first cell, corrected after the loop), and n holds the cell
                                ' itself until the next kept cell replaces it.
                                cellInfo.Add("p", rowIndex & ":" & colIndex) '位置
                                cellInfo.Add("n", x & ":" & y) '下一个位置
                                ' rowspan and colspan are stored as rs and cs only when the
                                ' attributes are present.
                                If Not (el.Attributes("rowspan") Is Nothing) Then cellInfo.Add("rs", Integer.Parse(el.Attributes("rowspan"))) '行拉伸
                                If Not (el.Attributes("colspan") Is Nothing) Then cellInfo.Add("cs", Integer.Parse(el.Attributes("colspan"))) '列拉伸

                                CellMap.Add(x & ":" & y, cellInfo) '新增拉伸格位置
                                ' Sets the previous kept cell's "n" to this cell. The first
                                ' kept cell instead becomes oldPos, the head that is joined
                                ' to the tail below.
                                If CellMap.Count > 1 Then
                                    Dim upperCell As Hashtable = CType(CellMap.Item(rowIndex & ":" & colIndex), Hashtable)
                                    upperCell.Item("n") = x & ":" & y '更新上一位置
                                    CellMap.Item(rowIndex & ":" & colIndex) = upperCell
                                Else
                                    oldPos = x & ":" & y
                                End If
                                rowIndex = x
                                colIndex = y
                            End If

                        End If

                    Next
                Next
                ' With a single kept cell, oldPos and the last position are the same key, so that
                ' cell's p and n both point to itself. With no kept cells, oldPos is empty and
                ' nothing is linked.
                If CellMap.ContainsKey(oldPos) Then
                    If CellMap.ContainsKey(rowIndex & ":" & colIndex) Then
                        Dim temp1 As Hashtable = CType(CellMap.Item(oldPos), Hashtable)
                        temp1.Item("p") = rowIndex & ":" & colIndex
                        CellMap.Item(oldPos) = temp1

                        Dim temp2 As Hashtable = CType(CellMap.Item(rowIndex & ":" & colIndex), Hashtable)
                        temp2.Item("n") = oldPos
                        CellMap.Item(rowIndex & ":" & colIndex) = temp2
                    End If
                End If
                ' Maps with 1000 or more cells are not sent to the client.
                If CellMap.Keys.Count < 1000 Then
                    Dim blder As New System.Text.StringBuilder
                    blder.Append("<SCRIPT LANGUAGE=javascript>")
                    blder.Append("addServerProperties(""cellMap" & j & """,""" & toJson(CellMap, True) & """);")
                    blder.Append("<" & "/SCRIPT>")
                    RegisterStartupScript("clientcache_cellmap" & j, blder.ToString)
                End If
            End If
        Next
    End Sub
    '取得临时表单文件的版本号
    Private Function getTmpVer_(ByVal fn As String, Optional ByRef rtId As String = "") As Long
        ' Parses a name of the form "prefix.number". It returns -1 when there is no dot, the dot
        ' is first or last, or the suffix is not numeric; otherwise rtId receives the prefix.
        ' Example: "R1.12" returns 12 with rtId "R1", while "R1." returns -1.
        Dim i As Integer = fn.LastIndexOf(".")
        If i <= 0 Or i = fn.Length - 1 Then
            Return -1
        End If
        Dim innerV As String = fn.Substring(i + 1)
        If Not IsNumeric(innerV) Then
            Return -1
        End If
        rtId = fn.Substring(0, i)
        Return CLng(innerV)
    End Function
    Private Sub deleteOldCssFile_(ByVal dirPath As String)
        Dim objDir As New System.IO.DirectoryInfo(dirPath)
        Dim _fi As System.IO.FileInfo
        For Each _fi In objDir.GetFiles()
            ' DateDiff with "d" counts the day boundaries crossed, so a file qualifies once its
            ' last write is two or more calendar days back.
            If DateDiff("d", _fi.LastWriteTime, Now) >= 2 Then
                Dim fileName As String = _fi.Name
                ' Only .css files with a non-empty stem are considered, and the extension is
                ' stripped before parsing.
                If Len(fileName) <= 4 OrElse Not fileName.EndsWith(".css") Then
                    Continue For
                End If
                fileName = Left(fileName, fileName.Length - 4)
                ' The book's current file is always kept.
                If fileName = thisBook.fn Then
                    Continue For
                End If
                Dim rtId As String

                Dim tempVer As Long = getTmpVer_(fileName, rtId)
                ' A file is deleted only when its stem parses as rtId.version, the rtId matches
                ' this book, and its version is lower than the book's. Example: with RtId "R1" and
                ' version 5, "R1.3.css" is deleted but "R1.5.css" and "R2.3.css" are kept.
                If tempVer < 0 OrElse rtId <> thisBook.RtId OrElse tempVer >= thisBook.version Then
                    Continue For
                End If

                _fi.Delete()
            End If
        Next
    End Sub

    Private Function setMergeCells() As Object
        Return Nothing
    End Function

    Private Shared Function jsString(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(s.Length)
        For Each c As Char In s
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case """"c
                    sb.Append("\""")
                Case "'"c
                    sb.Append("\'")
                Case "<"c, ">"c, "&"c, ChrW(&H2028), ChrW(&H2029)
                    sb.Append("\u").Append(AscW(c).ToString("x4"))
                Case Else
                    If AscW(c) < 32 Then
                        sb.Append("\u").Append(AscW(c).ToString("x4"))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function
End Class
