' Shared helpers for Web Forms pages that build LinkButton toolbars, fill and select DropDownList
' items, mark the sorted DataGrid column, escape quotes, convert between dates and day-count
' numbers, and rewrite cells in an XML sheet document. The list helpers read the ResourceManager
' stored in Application("RM") and report failures through errWindow.errDebug, formatting the
' message with rmFunc. numToDate and dateToNum are inverses over the same day offset, and the XML
' routines use them to keep each date cell's "value" attribute and its text in step.
Imports System.Web
Imports System.Xml
Imports Microsoft
Imports System.Resources
Partial Public Class publicCls
	''' <summary>
	''' Win32 ANSI import: the caller supplies a preallocated string buffer and its size, and the
	''' size is passed by reference.
	''' </summary>
	Public Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

	Public Shared Sub funcBanner(ByVal funcList As String, ByVal bgColor As String, ByVal fontColor As String, ByVal w As Integer, ByRef tr As System.Web.UI.WebControls.TableRow, ByVal hand As System.Web.UI.WebControls.CommandEventHandler)
		tr.Controls.Clear()
		' An empty list leaves the row cleared, with no cells and no background colour set.
		If IsDBNull(funcList) Or funcList = "" Then Return
		Dim arrayList, arrayItem As Array
		' Items are comma-separated, each as "text:command[:argument[:script[:language]]]", so
		' every item needs at least one colon or arrayItem(1) fails.
		arrayList = Split(funcList, ",")
		Dim itemLen As Integer
		Dim num As Integer
		Dim lb As System.Web.UI.WebControls.LinkButton
		For num = 0 To arrayList.GetUpperBound(0)
			arrayItem = Split(arrayList(num), ":")
			itemLen = arrayItem.Length
			lb = New System.Web.UI.WebControls.LinkButton()
			'赋值
			With lb
				' The loop index is appended so two items with the same command still get distinct
				' control IDs.
				.ID = arrayItem(1) & "_" & num
				.Text = arrayItem(0)
				.ForeColor = System.Drawing.Color.FromName(fontColor)
				.CommandName = arrayItem(1)
			End With
			If itemLen >= 3 Then lb.CommandArgument = arrayItem(2)
			Dim strCommand As String = ""
			' For example, "Save:save:1:confirm('ok')" gives onclick "javascript:return
			' confirm('ok');"; adding ":vbscript" drops the "return" and gives
			' "vbscript:confirm('ok');".
			If itemLen >= 4 Then
				If arrayItem(3).ToString().Trim() <> "" Then
					strCommand = "return " & arrayItem(3) & ";"
				End If
				If itemLen >= 5 Then
					If String.Compare(arrayItem(4), "vbscript", True) = 0 And arrayItem(3).ToString().Trim() <> "" Then
						strCommand = arrayItem(3) & ";"
					End If
				End If
			End If
			If strCommand.Trim() <> "" Then
				If itemLen >= 5 Then
					' With a fifth field, the language name is placed before the script.
					lb.Attributes.Add("onclick", arrayItem(4) & ":" & strCommand)
				Else
					lb.Attributes.Add("onclick", "javascript:" + strCommand)
				End If
			End If
			' Every button shares the caller's handler, which tells them apart by CommandName and
			' CommandArgument.
			AddHandler lb.Command, hand
			Dim d As New System.Web.UI.WebControls.TableCell()
			With d
				.Width = System.Web.UI.WebControls.Unit.Pixel(w)
				.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center
				.Controls.Add(lb)
			End With
			tr.Cells.Add(d)
		Next
		' The trailing empty cell takes up whatever width the fixed-width button cells leave.
		Dim tdNull As New System.Web.UI.WebControls.TableCell()
		tr.Cells.Add(tdNull)
		tr.BackColor = System.Drawing.Color.FromName(bgColor)
	End Sub
	'生成下拉框数据
       Public Shared Sub CreateDropList(ByRef objDropDownList As System.Web.UI.WebControls.DropDownList, ByVal connString As String, ByVal selectCommandText As String, Optional ByVal defaultVal As String = "", Optional ByVal sortColumn As Integer = 1, Optional ByVal sortTypeValue As publicCls.SortType = publicCls.SortType.Asc)
           ' The resource manager must already be stored in Application("RM"); both the
           ' placeholder text and the error text come from it.
           Dim RM As System.Resources.ResourceManager = objDropDownList.Page.Application("RM")
           Dim myDataAdapter As System.Data.SqlClient.SqlDataAdapter
           Dim myDataSet As System.Data.DataSet
           Dim dataView1 As System.Data.DataView
           Try
               myDataAdapter = New System.Data.SqlClient.SqlDataAdapter(selectCommandText, connString)
               myDataSet = New System.Data.DataSet
               myDataAdapter.Fill(myDataSet, "selectTable")
               Dim bankTable As System.Data.DataTable = New System.Data.DataTable()
               bankTable = myDataSet.Tables("selectTable")
               ' An empty result gets one row with a blank value so the list is never empty; this
               ' assumes the query returns at least two columns.
               If bankTable.Rows.Count = 0 Then
                   Dim myDataRow As DataRow = bankTable.NewRow()
                   With myDataRow
                       .Item(0) = ""
                       .Item(1) = RM.GetString("00061")
                   End With
                   bankTable.Rows.Add(myDataRow)
               End If
               Dim sortExpress As String
               dataView1 = New DataView(bankTable)
               ' sortColumn is used only when the result has more than one column; a single-column
               ' result always sorts on column 0, and NoSort keeps the query's own order.
               If sortTypeValue <> SortType.NoSort Then    '排序
                   If bankTable.Columns.Count > 1 Then
                       sortExpress = bankTable.Columns.Item(sortColumn).Caption
                   Else
                       sortExpress = bankTable.Columns.Item(0).Caption
                   End If
                   If sortTypeValue = SortType.Desc Then
                       sortExpress = sortExpress & " desc"
                   ElseIf sortTypeValue = SortType.Asc Then
                       sortExpress = sortExpress & " asc"
                   End If
                   dataView1.Sort = sortExpress
               End If
               With objDropDownList
                   .DataSource = dataView1
                   ' Column 0 is the value, and column 1 becomes the text only when there are
                   ' exactly two columns; otherwise the value is shown as the text.
                   .DataValueField = bankTable.Columns.Item(0).Caption
                   .DataTextField = .DataValueField
                   If bankTable.Columns.Count = 2 Then .DataTextField = bankTable.Columns.Item(1).Caption
                   .DataBind()
               End With
               If defaultVal Is Nothing Then defaultVal = ""
               ' An empty default selects the item whose value is "", such as the placeholder row,
               ' if one exists.
               Call SetDropListValue(objDropDownList, defaultVal)
           Catch ex As Exception
               ' On any failure the list is reduced to a single blank item, so the page can still
               ' render, and the error is reported with code -518.
               objDropDownList.Items.Clear()
               Dim liNull As New System.Web.UI.WebControls.ListItem()
               With liNull
                   .Value = ""
                   .Text = RM.GetString("00062")
               End With
               objDropDownList.Items.Add(liNull)
               errWindow.errDebug(objDropDownList.Page, -518, rmFunc(RM.GetString("00063"), objDropDownList.ID.ToString, ex.Message, selectCommandText), True)
           End Try
       End Sub

	''' <summary>
	''' The bracketed defaults act as "not given" markers. The value is tried first, and the text
	''' only when no value is passed; a value that is passed but not found returns -1 without trying
	''' the text. It returns 1 when an item is selected.
	''' </summary>
	Public Shared Function SetDropListValue(ByRef objDropDownList As System.Web.UI.WebControls.DropDownList, Optional ByVal sVal As String = "[noVal]", Optional ByVal sText As String = "[noText]") As Integer
		Dim RM As System.Resources.ResourceManager = objDropDownList.Page.Application("RM")
		Try
			If sVal Is Nothing Then sVal = "[noVal]"
			If sText Is Nothing Then sText = "[noText]"
			Dim ItemFind As System.Web.UI.WebControls.ListItem
			If String.Compare(sVal.Trim, "[noVal]") <> 0 Then
				ItemFind = objDropDownList.Items.FindByValue(sVal.Trim)
				If Not ItemFind Is Nothing Then
					' The current selection is cleared first because a DropDownList cannot render
					' with two items selected.
					objDropDownList.SelectedIndex = -1
					ItemFind.Selected = True
					Return 1
				End If
			ElseIf String.Compare(sText, "[noText]") <> 0 Then
				ItemFind = objDropDownList.Items.FindByText(sText.Trim)
				If Not ItemFind Is Nothing Then
					objDropDownList.SelectedIndex = -1
					ItemFind.Selected = True
					Return 1
				End If
			End If
			Return -1
		Catch ex As Exception
			errWindow.errDebug(objDropDownList.Page, -191, rmFunc(RM.GetString("00064"), objDropDownList.ID.ToString, ex.Message), True)
			Return -1
		End Try
	End Function

	'静态下拉框绑定
	Public Shared Sub CreateDropListBydef(ByRef objDropDownList As System.Web.UI.WebControls.DropDownList, ByVal strItemList As String, Optional ByVal defaultVal As String = "")
		Dim RM As System.Resources.ResourceManager = objDropDownList.Page.Application("RM")
		Try
			objDropDownList.Items.Clear()
			Dim arrayList(), arrayItem() As String
			Dim i As Integer
			Dim defIndex As Integer = 0
			' Items look like "value:text" or just "text"; parts with more than one colon are
			' skipped.
			arrayList = Split(strItemList, ",")
			For i = 0 To arrayList.Length - 1
				arrayItem = Split(arrayList(i), ":")
				If arrayItem.Length = 2 Then
					Dim li As New System.Web.UI.WebControls.ListItem()
					With li
						.Value = arrayItem(0)
						.Text = arrayItem(1)
					End With
					objDropDownList.Items.Add(li)
				ElseIf arrayItem.Length = 1 Then
					objDropDownList.Items.Add(arrayItem(0))
				End If
				' The match is on the value part. For "1:Yes,2:No" with default "2", defIndex
				' becomes 1. defIndex counts positions in the string, so a skipped part shifts it
				' against the list, and no match leaves the first item selected.
				If String.Compare(arrayItem(0).Trim, defaultVal.Trim) = 0 Then
					defIndex = i
				End If
			Next
			objDropDownList.SelectedIndex = defIndex
		Catch ex As Exception
			objDropDownList.Items.Clear()
			Dim liNull As New System.Web.UI.WebControls.ListItem()
			With liNull
				.Value = ""
				.Text = RM.GetString("00062")
			End With
			objDropDownList.Items.Add(liNull)
			errWindow.errDebug(objDropDownList.Page, -607, rmFunc(RM.GetString("00065"), objDropDownList.ID.ToString, ex.Message, strItemList), True)
		End Try
	End Sub

	'设置表头
	Public Shared Sub setGridHeaderText(ByRef dbGrid As System.Web.UI.WebControls.DataGrid, ByVal strSortField As String)


           Try
               ' strSortField is a sort clause such as "Name desc"; the text before its first
               ' space is the field to mark with "(D)" or "(A)".
               strSortField = strSortField.Trim
               If strSortField = "" Then Exit Sub
               If Not dbGrid.AllowSorting Then Exit Sub
               If strSortField.ToLower.IndexOf(" desc") = -1 And strSortField.ToLower.IndexOf(" asc") = -1 Then Exit Sub
               Dim strT As String = strSortField.Substring(0, strSortField.IndexOf(" "))
               Dim strB As String
               If strSortField.ToLower.IndexOf(" desc") > -1 Then
                   strB = "(D)"
               ElseIf strSortField.ToLower.IndexOf(" asc") > -1 Then
                   strB = "(A)"
               Else
                   Exit Sub
               End If
               Dim i As Integer
               Dim num As Integer
               Dim headText As String

               If Not dbGrid.AutoGenerateColumns Then
                   num = dbGrid.Columns.Count
                   For i = 0 To num - 1
                       headText = dbGrid.Columns(i).HeaderText.Trim
                       If headText <> "" Then
                           ' Any old marker is stripped from every header first: for "Name(D)"
                           ' (length 7), LastIndexOf("(D)") is 4 = 7-3. The length check keeps a
                           ' header that is only "(D)".
                           If (headText.LastIndexOf("(D)") = headText.Length - 3 Or headText.LastIndexOf("(A)") = headText.Length - 3) And headText.Length > 3 Then
                               dbGrid.Columns(i).HeaderText = headText.Substring(0, headText.Length - 3)
                           End If
                           If String.Compare(dbGrid.Columns(i).SortExpression, strT, True) = 0 Then dbGrid.Columns(i).HeaderText &= strB
                       End If
                   Next
                   ' The Finally block rebinds even after a successful bind. When the caught
                   ' exception carries that error code, the page index is first moved to the last
                   ' page so the rebind has a valid page.
                   Try
                       dbGrid.DataBind()
                   Catch ex As System.Web.HttpException
                       If ex.ErrorCode = "-2147467259 " Then dbGrid.CurrentPageIndex = dbGrid.PageCount - 1
                   Finally
                       dbGrid.DataBind()
                   End Try
               Else
                   Dim tr As New System.Web.UI.WebControls.TableRow

                   Dim Cell_Cnt As Integer
                   ' With paging on, the code takes the header as the second child item, expecting
                   ' one item ahead of it.
                   If Not dbGrid.AllowPaging Then
                       tr = dbGrid.Controls(0).Controls(0)
                   Else
                       tr = dbGrid.Controls(0).Controls(1)
                   End If
                   Cell_Cnt = tr.Cells.Count
                   For i = 0 To Cell_Cnt - 1
                       If tr.Cells(i).Controls.Count > 0 Then
                           If String.Compare(tr.Cells(i).Controls(0).GetType.Name, "linkbutton", True) = 0 Or _
                              String.Compare(tr.Cells(i).Controls(0).GetType.Name, "datagridlinkbutton", True) = 0 Then
                               headText = CType(tr.Cells(i).Controls(0), System.Web.UI.WebControls.LinkButton).Text.Trim
                               If headText <> "" Then
                                   If (headText.LastIndexOf("(D)") = headText.Length - 3 Or headText.LastIndexOf("(A)") = headText.Length - 3) And headText.Length > 3 Then
                                       headText = headText.Substring(0, headText.Length - 3)
                                       CType(tr.Cells(i).Controls(0), System.Web.UI.WebControls.LinkButton).Text = headText
                                   End If

                                   If (String.Compare(headText, strT, True) = 0) Then CType(tr.Cells(i).Controls(0), System.Web.UI.WebControls.LinkButton).Text = headText & strB
                               End If

                           End If
                       End If
                   Next
               End If


           Catch ex As Exception
               errWindow.errDebug(dbGrid.Page, -4001, ex.Message, True)
               Exit Sub
           End Try


       End Sub


       Public Shared Function instead(ByVal s As String, ByVal k As Short) As String
		' Blank input is returned unchanged. Otherwise trailing spaces are trimmed, and k=1
		' doubles single quotes, k=2 doubles double quotes, and any other k doubles both: "O'Neil
		' " with k=1 gives "O''Neil".
		Instead = s
		If Trim(s) <> "" Then
			Instead = RTrim(Instead)
			If k = 1 Then
				Instead = Replace(Instead, "'", "''")
			ElseIf k = 2 Then
				Instead = Replace(Instead, """", """""")
			Else
				Instead = Replace(Instead, "'", "''")
				Instead = Replace(Instead, """", """""")
			End If
		End If
	End Function

	''' <summary>
	''' The integer part counts days, with 2 meaning 1/1/1900, and the fraction is the time of day.
	''' For example, 3.5 gives 1/2/1900 at 12:00:00.
	''' </summary>
	Public Shared Function numToDate(ByVal x As Double) As String '将浮点型转换为日期时间
		If Not IsNumeric(x) Then Return ""
		Dim li_date As Long
		Dim li_hour As Long
		Dim li_min As Long
		Dim li_sec As Long
		Dim ld_hour As Integer
		Dim ld_min As Integer
		Dim ld_sec As Integer
		Dim ds_date As String = ""
		Dim ds_time As String = ""
		Dim lr_int As Integer
		Dim lr_time As Double
		' The units are in milliseconds, so a whole day is 86,400,000. A fraction of 0.5 gives
		' 43,200,000, and integer division by 3,600,000 gives hour 12.
		li_sec = 1000
		li_min = 60 * li_sec
		li_hour = 60 * li_min
		li_date = 24 * li_hour
		lr_int = Int(x)
		lr_time = x - lr_int
		' Day numbers of 2 or less produce no date part, so such input returns only the time, with
		' a leading space, or an empty string.
		If lr_int > 2 Then
			ds_date = DateAdd("d", lr_int - 2, #1/1/1900#).ToShortDateString
		End If

		ld_hour = (lr_time * li_date) \ li_hour
		ld_min = (lr_time * li_date - ld_hour * li_hour) \ li_min
		ld_sec = (lr_time * li_date - ld_hour * li_hour - ld_min * li_min) \ li_sec
		If ld_hour <> 0 Or ld_min <> 0 Or ld_sec <> 0 Then
			ds_time = TimeSerial(ld_hour, ld_min, ld_sec)
			ds_date = ds_date & " " & ds_time
		End If
		Return ds_date
	End Function

	''' <summary>
	''' The inverse of numToDate: 1/2/1900 12:00 gives DateDiff 1, plus 2 is 3, plus 0.5 is 3.5. A
	''' non-date string returns 0.
	''' </summary>
	Public Shared Function dateToNum(ByVal s As String) As Double '将日期时间转换成浮点型
		Dim li_date As Long
		Dim li_hour As Long
		Dim li_min As Long
		Dim li_sec As Long
		li_sec = 1000
		li_min = 60 * li_sec
		li_hour = 60 * li_min
		li_date = 24 * li_hour
		Dim ld_hour As Integer
		Dim ld_min As Integer
		Dim ld_sec As Integer
		Dim dateResult As Date
		Dim lr_date As Double
		Dim lr_time As Double
		If Not IsDate(s) Then Return 0
		dateResult = CDate(s)
		lr_date = DateDiff("d", #1/1/1900#, dateResult) + 2
		' Dates before 1/1/1900 are clamped to day 2.
		If lr_date < 2 Then lr_date = 2
		ld_hour = Hour(dateResult)
		ld_min = Minute(dateResult)
		ld_sec = Second(dateResult)
		If ld_hour <> 0 Or ld_min <> 0 Or ld_sec <> 0 Then
			lr_time = CDbl(Format((ld_hour * li_hour + ld_min * li_min + ld_sec * li_sec) / li_date, "0.0000000000")) '精度保证，否则该数会变大
			lr_date = lr_date + lr_time
		End If
		Return lr_date
	End Function

	'设置div或table的disabled属性
	Public Shared Sub setPanelDisabled(ByRef pal As System.Web.UI.WebControls.Panel)
		' Type names are matched in lowercase against this pipe-delimited list, so only these
		' exact classes are affected; HtmlInputText has Disabled rather than Enabled.
		Dim validityControls As String = "|dropdownlist|textbox|radiobutton|htmlinputtext|datagrid|"
		Dim i As System.Object
		Dim tagName As String
		Dim pa As System.Web.UI.WebControls.Panel
		' Late binding on Object allows both property names. Only direct children are visited,
		' except that nested Panels are handled recursively; controls inside other containers are
		' not reached.
		For Each i In pal.Controls
			tagName = i.GetType.Name.ToLower
			If validityControls.IndexOf("|" & tagName & "|") <> -1 Then
				If tagName = "htmlinputtext" Then
					i.Disabled = True
				Else
					i.enabled = False
				End If
			End If
			If tagName = "panel" Then
				pa = CType(i, System.Web.UI.WebControls.Panel)
				setPanelDisabled(pa)
				i = pa
			End If
		Next
	End Sub


	''' <summary>
	''' Each "@" is replaced in turn by the next parameter in square brackets. rmFunc("@ failed: @",
	''' "a", "b") gives "[a] failed: [b]". Extra parameters are ignored, and leftover "@" signs stay
	''' as they are.
	''' </summary>
	Public Shared Function rmFunc(ByVal s As String, ByVal ParamArray Params() As String) As String
		If IsArray(Params) Then
			Dim c As Integer = UBound(Params)
			Dim i As Integer
			Dim n As Integer
			For i = 0 To c
				n = InStr(1, s, "@")
				If n > 0 Then
					s = Mid(s, 1, n - 1) & "[" & Params(i) & "]" & Mid(s, n + 1)
				Else
					Exit For
				End If
			Next
		End If
		Return s
	End Function


	''' <summary>
	''' The same substitution as rmFunc, but each parameter is wrapped in angle brackets.
	''' </summary>
	Public Shared Function rmFunc1(ByVal s As String, ByVal ParamArray Params() As String) As String
		If IsArray(Params) Then
			Dim c As Integer = UBound(Params)
			Dim i As Integer
			Dim n As Integer
			For i = 0 To c
				n = InStr(1, s, "@")
				If n > 0 Then
					s = Mid(s, 1, n - 1) & "<" & Params(i) & ">" & Mid(s, n + 1)
				Else
					Exit For
				End If
			Next
		End If
		Return s
	End Function

       Public Shared Function setDateByValue(ByRef bookRoot As XmlElement) As Boolean
           ' The query selects text nodes whose sibling fld has baseType '3'. Each numeric "value"
           ' attribute is turned into a readable date in the node text. It returns False only when
           ' no such node exists.
           Dim arrLst As XmlNodeList = bookRoot.SelectNodes("sheet/table/cell/text[../fld/@baseType='" & 3 & "']")
           If arrLst.Count = 0 Then Return False

           For Each nd As XmlNode In arrLst
               Dim val As String = ""
               If Not nd.Attributes("value") Is Nothing Then
                   Dim sevalue As String = nd.Attributes("value").Value
                   If IsNumeric(sevalue) Then val = numToDate(CType(sevalue, Double))
                   ' Converting through Date makes the stored text follow the current culture's
                   ' date format.
                   If IsDate(val) Then nd.InnerText = CType(val, Date)
               End If
           Next
           Return True
       End Function

       ''' <summary>
       ''' The reverse of setDateByValue: text that parses as a date is stored as its day number in
       ''' "value", and the attribute is created if it is missing. Empty or non-date text is left
       ''' alone.
       ''' </summary>
       Public Shared Function setValueByDate(ByRef bookRoot As XmlElement) As Boolean
           Dim arrLst As XmlNodeList = bookRoot.SelectNodes("sheet/table/cell/text[../fld/@baseType='" & 3 & "']")
           If arrLst.Count = 0 Then Return False

           For Each nd As XmlElement In arrLst
               Dim val As String = nd.InnerText
               Dim valNum As Double
               If val <> "" Then
                   If IsDate(val) Then
                       valNum = dateToNum(val)
                       If Not nd.Attributes("value") Is Nothing Then
                           nd.Attributes("value").Value = CType(valNum, String)
                       Else
                           nd.SetAttribute("value", CType(valNum, String))
                       End If
                   End If
               End If
           Next
           Return True
       End Function

       ''' <summary>
       ''' Numeric "value" attributes of baseType '1' cells become grouped text, so 1234567.5 gives
       ''' "1,234,567.5". Processing stops with False at the first node that has no "value"
       ''' attribute, leaving the nodes after it unchanged.
       ''' </summary>
       Public Shared Function AddComma(ByRef bookRoot As XmlElement) As Boolean
           Dim arrLst As XmlNodeList = bookRoot.SelectNodes("sheet/table/cell/text[../fld/@baseType='" & 1 & "']")
           If arrLst.Count = 0 Then Return False

		For Each nd As XmlNode In arrLst
			If nd.Attributes("value") Is Nothing Then Return False
			Dim Sevalue As String = nd.Attributes("value").Value
			If IsNumeric(Sevalue) Then
				Dim val As String = Format(CDbl(Sevalue), "###,###,###,###,##0.####")
				nd.InnerText = val
			End If
		Next
           Return True
       End Function

   End Class
