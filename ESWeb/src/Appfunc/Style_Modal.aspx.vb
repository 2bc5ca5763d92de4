Imports System

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.XPath
Imports Microsoft.VisualBasic
Imports ESWeb.errWindow
Imports System.Resources


Namespace Appfunc
Partial Public Class main1
	Inherits System.Web.UI.Page

	''' <summary>
	''' Drops the first five characters of the sender's parent control id to get the sheet key s, so
	''' a parent id such as "abcde2" gives "2". Each chart element whose sheet attribute equals s
	''' then takes the selected value of the "cboChartType" + s dropdown in that same parent.
	''' </summary>
	Public Sub refreshChart(ByVal sender As System.Object, ByVal e As System.EventArgs)
		' for each chart that uses this sheet, replace chart type with the current
		
		If Session("UserId") Is Nothing Then
			' Without a user id in the session, the error is reported and no chart XML is changed.
			errDebug(Me, 3859, mRm.GetString("00272"), True)
			Exit Sub
		End If
		
		Dim moChart As XmlElement			
		Dim nodesChart As XmlNodeList
        Dim s As String = sender.parent.id.ToString().Substring(5)
        nodesChart = moChartsRoot.SelectNodes("chart[@sheet=" + s + "]")
        For Each moChart In nodesChart
            moChart.SelectSingleNode("chartType").InnerText = CType(CType(sender.parent.findcontrol("cboChartType" + s), DropDownList).SelectedItem.Value, String)
        Next
    End Sub
	
	''' <summary>
	''' Returns the bt attribute of the first ts/t/f element for sheet index whose r1..r2 and c1..c2
	''' ranges hold the cell. For example, r=5, c=3 falls inside r1=1, r2=10, c1=2, c2=4. It returns
	''' 0 when there is no template root or no range matches.
	''' </summary>
	Function isString(ByVal index As Integer, ByVal r As Long, ByVal c As Long) As Integer
		If moTpRoot Is Nothing Then Return 0
		
		Dim strSel As String
		
		Dim moCell As XmlElement
        strSel = "ts/t/f[@sh=" + CStr(index) + " and @r1<=" + CStr(r) + " and @r2>=" + CStr(r) + " and @c1<=" + CStr(c) + " and @c2>=" + CStr(c) + "]"
		moCell = moTpRoot.SelectSingleNode(strSel)
		If Not (moCell Is Nothing) Then
			Return CInt(moCell.GetAttribute("bt"))
		Else
			Return 0
		End If
	End Function
	
	Public Sub getValByStyle(ByVal sFldId As String, ByRef sV As String, ByRef sTxt As String)
		' sTxt starts as a copy of sV, so when no style matches, both come back exactly as passed
		' in.
		sTxt = sV
		' sFldId goes into the XPath unquoted, so the i attribute is compared as a number.
		Dim moSt As XmlElement = moTpRoot.SelectSingleNode("sts/ss/t2/f2/st2[../@i=" + sFldId + "]")
		If moSt Is Nothing Then
			Exit Sub
		End If
		publicCls.getVal(mRm, moSt, sV, sTxt)
		
	End Sub
    ''' <summary>
    ''' Uses the same range test as isString, but on the f2 parent of the style node. Here sh is
    ''' quoted, so it is compared as a string.
    ''' </summary>
    Public Sub getValByStyle(ByVal sh As Integer, ByVal r As Long, ByVal c As Long, ByRef sV As String, ByRef sTxt As String)
        sTxt = sV
        Dim moSt As XmlElement = moTpRoot.SelectSingleNode("sts/ss/t2/f2/st2[../@sh='" + CStr(sh) + "' and ../@r1<=" + CStr(r) + " and ../@r2>=" + CStr(r) + " and ../@c1<=" + CStr(c) + " and ../@c2>=" + CStr(c) + "]")
        If moSt Is Nothing Then
            Exit Sub
        End If
        publicCls.getVal(mRm, moSt, sV, sTxt)

    End Sub

End Class
End Namespace
