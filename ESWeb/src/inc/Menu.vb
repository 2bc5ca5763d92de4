Imports System
Imports System.Web
Imports System.Web.UI.WebControls

Namespace inc
	Public Class Menu
		''' <summary>
		''' Builds a collapsible two-level menu as one HTML string from the 2-D arrMenu, where row 0
		''' of each column is the group label, row 1 the link text and row 2 the link URL. Columns
		''' are read in order, and a new group starts only when the label differs from the previous
		''' column's label, so the same label in non-adjacent columns produces two separate groups.
		''' </summary>
		Function ShowTree(ByRef myPage As System.Web.UI.Page, ByVal arrMenu As System.Array, ByVal startnum As Int16)

			Dim i, j, num, k As Integer
			Dim noLast, lastStr As String
			Dim strb As System.Text.StringBuilder = New System.Text.StringBuilder()

			noLast = "../images/plus.gif"
			lastStr = ""
			Dim tmpStr As String
			tmpStr = ""
			' Group numbers start at startnum, because num is incremented before first use. With
			' startnum=1 and labels A,A,B, group A gets Img1/item1/Aux1/Content1 and B gets Img2,
			' item2, Aux2 and Content2; these ids are what the client-side turnit(n) call
			' receives.
			num = startnum - 1

			With strb
				.Append("<table width=100% height=100% border=0 cellpadding=0 cellspacing=0 id='left' >")
				.Append("<tr>")
				.Append("<td valign=top>")
				.Append("<table width='170' border='0' cellspacing='0' cellpadding='0' style='margin-left:5px;margin-top:10px'>")

				k = UBound(arrMenu, 2)
				For j = 0 To k
					lastStr = arrMenu(0, j)
					If lastStr <> tmpStr Then
						num = num + 1
						tmpStr = lastStr
						' Closes the inner table and row of the previous group before a new group
						' header is written; the first group has nothing to close.
						If j > 0 Then
							.Append("</table></td></tr>")
						End If

						.Append("<tr height=18>")
						.Append("<td width='9' background='../images/plus_bg.gif' STYLE=cursor:'hand'; onmouseup=turnit(" & CStr(num) & ");>")
						.Append("<img src=" & noLast & " id= Img" & CStr(num) & ">")
						.Append("</td>")
						.Append("<td id=item" & CStr(num) & " onmouseup=turnit(" & CStr(num) & "); style=cursor:'hand'; align='left' nowrap=nowrap>")
						.Append("<img src='../images/i03.gif' width='18' height='18' border='0' align='left'>&nbsp;&nbsp;")
						.Append(arrMenu(0, j))
						.Append("</td>")
						.Append("</tr>")
						.Append("<tr>")
						' j = k only for the very last column, so only a group that starts on the
						' final column gets an Aux cell without the connector background.
						If j = k Then
							.Append("<td width='9' id=Aux" & CStr(num) & " style='display:none'></td>")
						Else
							.Append("<td width='9' background='../images/plus_bg.gif' id=Aux" & CStr(num) & " style='display:none'></td>")
						End If

						.Append("<td id=Content" & CStr(num) & " style='display:none'>")
						.Append( _
								vbTab + "<table width='100%' border=0 cellpadding=0 cellspacing=0>" _
								)

					End If

					.Append("<tr height=18>")
					' Only the final item of the whole menu gets the i04c image; every other item,
					' including the last item of an earlier group, gets i04b.
					If j = k Then
						.Append("<td height=16 nowrap=nowrap><img src='../images/i04c.gif' border='0' align='left'><img src='../images/i05.gif' width='17' height='17' border='0' align='left'>")
					Else
						.Append("<td height=16 nowrap=nowrap><img src='../images/i04b.gif' border='0' align='left'><img src='../images/i05.gif' width='17' height='17' border='0' align='left'>")
					End If
					' The link target frame comes from the session value "target" and is inserted
					' unquoted, as are the URL and text.
					.Append("<a href=" & Trim(arrMenu(2, j)) & " target=" & myPage.Session("target") & ">" & arrMenu(1, j) & "</a>")
					.Append("</td>" _
							)
					.Append("</tr>")


				Next
				' After a loop that ran, j is k+1 and so above zero; with no columns, k is -1, the
				' loop is skipped, j stays 0 and no group is closed.
				If j > 0 Then
					.Append("</table></td></tr>")
				End If

				.Append("</table>")
				.Append("</td></tr></table>")


			End With
			' The markup is emitted through the startup-script block under the key "aaa";
			' RegisterStartupScript ignores a second registration with the same key on the same
			' page, so only the first ShowTree call per request is output.
			myPage.RegisterStartupScript("aaa", strb.ToString())

		End Function

		''' <summary>
		''' Writes a title band straight to the response at the current position, using the
		''' application-wide "focusColor" for both the text and the rule row beneath it.
		''' </summary>
		Public Function showMenuTitle(ByRef myPage As System.Web.UI.Page, ByVal menuTitle As String)
			myPage.Response.Write("<table border=0 width=100% cellspacing=0 >")
			myPage.Response.Write("  <tr>")
			myPage.Response.Write("    <td width=100% height=10>&nbsp;</td>")
			myPage.Response.Write("  </tr>")
			myPage.Response.Write("  <tr>")
			myPage.Response.Write("    <td width=100% ><font color=" & myPage.Application("focusColor") & ">&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & Trim(menuTitle) & "</font></td>")
			myPage.Response.Write("  </tr>")
			myPage.Response.Write("  <tr>")
			myPage.Response.Write("    <td width=100% bgcolor=#FFFFFF></td>")
			myPage.Response.Write("  </tr>")
			myPage.Response.Write("  <tr>")
			myPage.Response.Write("    <td width=100% bgcolor=" & myPage.Application("focusColor") & "></td>")
			myPage.Response.Write("  </tr>")
			myPage.Response.Write("  <tr>")
			myPage.Response.Write("    <td width=100% >&nbsp; </td>")
			myPage.Response.Write("  </tr>")
			myPage.Response.Write("</table>")
		End Function

	End Class
End Namespace
