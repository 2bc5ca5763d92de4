' Shows the directory hierarchy as a checkbox tree for choosing one directory, checking the one
' named in the query string. Page_Init loads the shared ResourceManager and the session's
' connection info. On the first load, Page_Load keeps the incoming value in hidRtCls, registers
' the script that checks it, binds the page and then builds the tree. TreeDBind reads all
' directories as XML, addMenu turns each comma-separated full path into nested menu elements, and
' ShowTree converts them into TreeView nodes whose IDs are those paths.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Xml
Imports System.Xml.XPath
Imports Xml = System.Xml
Imports System.Drawing
Imports System.Threading
Imports Microsoft.Web.UI.WebControls

Public Class ShowRtClass
	Inherits System.Web.UI.Page

#Region " Web 窗体设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	'注意: 下列占位符声明是 Web 窗体设计器所必需的。
	'请不要删除或移动它。
	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求使用此方法调用
		'不要使用代码编辑器修改它。
		InitializeComponent()

		mRm = CType(Application("RM"), Resources.ResourceManager)
		mName = Thread.CurrentThread.CurrentUICulture.Name.ToLower()
		If (mRm Is Nothing) Then
			errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
			Return
		End If

		thisConn = CType(Session("conn"), inc.connInfo)
		If Not (Session("bookDatas") Is Nothing) Then mhBookDatas = CType(Session("bookDatas"), Hashtable)
	End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Dim sJScript As String
		If (Session("conn") Is Nothing) Then
			errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
			Me.Page.DataBind()
			Exit Sub
		End If
		If Not Page.IsPostBack Then
			If Not (Request.QueryString("sRtClass") = "") Then
				Me.hidRtCls.Text = Server.UrlDecode(Request.Item("sRtClass").ToString())
			End If

			If Not (Me.hidRtCls.Text.Trim() = "") Then
				sJScript = ""
				sJScript = "<SCRIPT LANGUAGE=javascript>"
				' This is registered before the tree is built; startup scripts run in the browser
				' once the page has loaded, so the nodes exist by then.
				sJScript = sJScript + " setTreeNodeSingleChked('tvTreeView','root','" + HttpUtility.JavaScriptStringEncode(Me.hidRtCls.Text.Trim()) + "',true);"
				sJScript = sJScript + "</SCRIPT>"
				RegisterStartupScript("sJScript", sJScript)
			End If

			Page.DataBind()
			TreeDBind(Me.tvTreeView)

			sJScript = ""
			sJScript = "<SCRIPT LANGUAGE=javascript>"
			sJScript = sJScript + " initTree();"
			sJScript = sJScript + "</SCRIPT>"
			' initTree is registered only on the first load here, not on postbacks.
			RegisterStartupScript("initScript", sJScript)
		End If
	End Sub

	Dim oXml As Xml.XmlDocument = New Xml.XmlDocument
	Dim oMenuRoot As Xml.XmlElement
	Public mRm As Resources.ResourceManager
	Public mName As String
	Dim thisConn As inc.connInfo
	Dim thisBookData As inc.bookData
	Private mhBookDatas As Hashtable

	Public Sub TreeDBind(ByRef Ctrv As Microsoft.Web.UI.WebControls.TreeView)
		With tvTreeView
			.SystemImagesPath = "../Tree/treeimages"
			.Target = "main"
			.BorderColor = Color.Blue
			.Nodes.Clear()
		End With

		Select Case Ctrv.Id.ToLower()
			Case "tvTreeView".ToLower()
				Ctrv.Nodes.Clear()
				Dim oDir As New ESSa.Directory
				If Not (oDir.connect(thisConn.Server, thisConn.DBName)) Then
					errWindow.errDebug(Me, oDir.errNumber, oDir.errDescription, True)
					oDir = Nothing
					Exit Sub
				End If
				Dim sDirectoryes As String = oDir.GetAll("")
				' A Nothing or blank result leaves the tree empty and shows no error.
				If (sDirectoryes Is Nothing) OrElse (sDirectoryes.Trim().Equals("")) Then
					oDir = Nothing
					Exit Sub
				End If
				Dim oXmlDom As New XmlDocument
				oXmlDom.LoadXml(sDirectoryes)
				Dim oRoot As XmlNode = oXmlDom.DocumentElement
				Dim oNode As Xml.XmlNode
				Dim oEle As Xml.XmlElement
				Dim oEnum As IEnumerator = oRoot.GetEnumerator()
				oMenuRoot = oXml.CreateElement("menus")
				' Every child of the returned root is cast to XmlElement, so the XML must contain
				' only element children. Each element's "full" attribute serves as both the text
				' and the path.
				While (oEnum.MoveNext())
					oNode = oEnum.Current
					oEle = CType(oNode, Xml.XmlElement)
					Dim sText As String = oEle.GetAttribute("full")
					Dim sID As String = oEle.GetAttribute("full")
					Call Me.addMenu(sText, sID)
				End While
				oDir = Nothing
				Call Me.ShowTree(Me.tvTreeView.Nodes, Me.oMenuRoot, Me.hidRtCls.Text.Trim())
			Case Else
				errWindow.errDebug(Me, "-3000", publicCls.rmFunc(mRm.GetString("00108"), Ctrv.Id), True)
		End Select

	End Sub

	''' <summary>
	''' Adds one directory path to the XML menu. An empty path is replaced by resource string 00003,
	''' used as both text and path. If a menu at any depth already has the whole path as its text,
	''' nothing is added. A path without commas becomes a top-level menu.
	''' </summary>
	Sub addMenu(ByVal sMenu As String, ByVal sFullDirectory As String)
		Dim oElem As Xml.XmlElement
		If sMenu = "" Then
			sMenu = mRm.GetString("00003")
			sFullDirectory = sMenu
		End If

		Dim i As Integer
		Dim arr As Object
		Dim count As Integer
		Dim sText As String

		oElem = oMenuRoot.SelectSingleNode("descendant::menu[@text=" & Scratch.xpathLiteral(sMenu) & "]")
		If oElem Is Nothing Then
			If (sFullDirectory.IndexOf(",") < 0) Then
				Dim nElem As Xml.XmlElement
				nElem = oXml.CreateElement("menu")
				oMenuRoot.AppendChild(nElem)
				nElem.SetAttribute("text", sMenu)
				nElem.SetAttribute("ID", sFullDirectory)
				oElem = nElem
			Else
				' Splitting "A,B,C" gives UBound 2, so the loop visits indexes 0 to 2: A is found
				' or created under the root, B under A, and C under B. Each newly created node
				' gets the full path as its ID, so an intermediate node keeps the path of
				' whichever entry created it first, such as "A,B" when that entry came before "A".
				arr = sFullDirectory.Split(",")
				count = UBound(arr)
				For i = 0 To count
					sText = arr(i)
					Dim nElem As Xml.XmlElement
					If (i = 0) Then
						nElem = oMenuRoot.SelectSingleNode("menu[@text=" & Scratch.xpathLiteral(sText) & "]")
						If (nElem Is Nothing) Then
							nElem = oXml.CreateElement("menu")
							oMenuRoot.AppendChild(nElem)
							nElem.SetAttribute("text", sText)
							nElem.SetAttribute("ID", sFullDirectory)
						End If
						oElem = nElem
					Else
						nElem = oElem.SelectSingleNode("menu[@text=" & Scratch.xpathLiteral(sText) & "]")
						If (nElem Is Nothing) Then
							nElem = oXml.CreateElement("menu")
							oElem.AppendChild(nElem)
							nElem.SetAttribute("text", sText)
							nElem.SetAttribute("ID", sFullDirectory)
						End If
						oElem = nElem
					End If
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Recursively turns each menu element into a checkbox TreeNode with its text and, when
	''' present, its ID, so node IDs are the directory paths.
	''' </summary>
	Public Sub ShowTree(ByVal nodes As Microsoft.Web.UI.WebControls.TreeNodeCollection, ByVal oMenuRoot As XmlElement, ByVal sTid As String)
		If oMenuRoot.ChildNodes.Count = 0 Then Exit Sub
		Dim oNode As Microsoft.Web.UI.WebControls.TreeNode
		Dim oEle As XmlElement
		For Each oEle In oMenuRoot.ChildNodes
			oNode = New Microsoft.Web.UI.WebControls.TreeNode
			oNode.Text = oEle.GetAttribute("text")
			oNode.CheckBox = True
			If Not (oEle.Attributes.GetNamedItem("ID") Is Nothing) Then
				oNode.ID = oEle.GetAttribute("ID")
			End If
			nodes.Add(oNode)
			If (oEle.ChildNodes.Count > 0) Then
				ShowTree(oNode.Nodes, oEle, sTid)
			End If
		Next
	End Sub
	Public Sub doCancel()
		errWindow.innerScript(Me, "doCancel();", "JavaScript", "doCancel", False, 1)
	End Sub

End Class
