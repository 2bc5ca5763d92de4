Option Strict Off

Imports System.Web
Imports System.Web.UI
Imports System.Collections
Imports System.Web.UI.Page

Imports System.Xml
Imports ESEval.FunctionService
Imports EnterpriseServices
Imports System.Text
Imports System.Resources

Namespace inc
	Module mainfunc

		''' <summary>
		''' Applies cell edits, sent as a JSON list of {t,r,c,v} objects, to the value array of the
		''' book stored in session under bookKey, then writes the book back to session and returns
		''' the array.
		''' </summary>
		Public Function joinParamsToArrV(ByVal params As String, ByRef page As Page, ByVal bookKey As String) As ArrayList
			Dim arrParams, arrV As ArrayList
			Dim bookDatas As Hashtable
			If Not page.Session.Item("bookDatas") Is Nothing Then
				bookDatas = page.Session.Item("bookDatas")
			Else
				bookDatas = New Hashtable
			End If
			If Not bookDatas.ContainsKey(bookKey) Then
				Dim rm As ResourceManager
				rm = CType(page.Application("RM"), ResourceManager)
				' A bookKey that is not in the session is reported with the localized message
				' "00643" from the application ResourceManager.
				Throw New Exception(rm.GetString("00643"))
			End If
			Dim bookData As New bookData

			bookData = bookDatas(bookKey)
			arrV = bookData.ArrV

			arrParams = publicCls.JSONto(params)
			' With no edits the stored array is returned as is and session is not written again.
			If arrParams.Count = 0 Then Return arrV

			Dim iP As IEnumerator = arrParams.GetEnumerator
			Dim hsh As Hashtable
			Dim c As Long, r As Long, t1 As Integer, v As String
			While iP.MoveNext
				hsh = iP.Current
				t1 = hsh("t")
				r = hsh("r")
				c = hsh("c")
				v = hsh("v")
				' t selects the table, r the row and c the column; an index out of range throws
				' and leaves any earlier edits in place in arrV.
				arrV.Item(t1)(r)(c) = v
			End While
			bookData.ArrV = arrV

			bookDatas(bookKey) = bookData
			' Storing the hashtable back under "bookDatas" also creates that session entry when it
			' was absent.
			page.Session("bookDatas") = bookDatas
			Return arrV
		End Function

		''' <summary>获取其他控件的数据操作序列 hash</summary>
		Public Function getOpsHash(ByVal rcRoot As XmlElement) As Hashtable
			Dim h As New Hashtable
			Dim ceOps As XmlNodeList = rcRoot.GetElementsByTagName("ops")
			If IsNothing(ceOps) Then Return h
			Dim oOps, oOp As XmlElement
			Dim arrOpData As ArrayList
			Dim sSN As String
			For Each oOps In ceOps
				sSN = oOps.GetAttribute("sn")
				' Only the first ops element for each "sn" is kept; later ones with the same sn
				' are skipped, and each value is the inner texts of its children in document
				' order.
				If Not h.ContainsKey(sSN) Then
					arrOpData = New ArrayList
					For Each oOp In oOps.ChildNodes
						arrOpData.Add(oOp.InnerText)
					Next
					h.Add(sSN, arrOpData)
				End If
			Next
			Return h
		End Function

	End Module
End Namespace
