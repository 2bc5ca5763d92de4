' Shows the department hierarchy as a checkbox tree for picking departments, pre-checking any
' passed in the query string. Page_Init loads the shared ResourceManager and the session's
' connection info. On the first load only, Page_Load copies the incoming selections into hidden
' fields, builds the tree and registers client scripts. TreeDBind fetches every department,
' addMenu nests them into an in-memory XML menu keyed by department ID, and ShowTree turns that
' XML into TreeView nodes. The oXml and oMenuRoot fields carry the XML between these calls within
' one request.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Xml
Imports System.Xml.XPath
Imports Xml = System.Xml
Imports System.Drawing
Imports System.Threading
Imports Microsoft.Web.UI.WebControls

Public Class ShowDeptRjobs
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

		' A missing ResourceManager returns before connection info is read, so thisConn stays
		' Nothing for the rest of the request.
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

		If Not (Page.IsPostBack) Then
			' All three parameters must be non-empty, and neither list may be a lone ",";
			' otherwise nothing is pre-checked.
			If Not (Request.QueryString("sSeledDepartsID") = "") And Not (Request.QueryString("sSeledRjobs") = "") And Not (Request.QueryString("sDepType") = "") Then
				If Not (Request.QueryString("sSeledDepartsID") = ",") And Not (Request.QueryString("sSeledRjobs") = ",") Then
					Me.hidMoreSeledDepsID.Value = Server.UrlDecode(Request.Item("sSeledDepartsID").Trim())
					Me.hidSendDRjobs.Value = Server.UrlDecode(Request.Item("sSeledRjobs").Trim())
					Me.hidSelDepType.Value = Request.Item("sDepType").Trim()

					sJScript = ""
					sJScript = "<SCRIPT LANGUAGE=javascript>"
					sJScript = sJScript + " setcheck('root','" + HttpUtility.JavaScriptStringEncode(Server.UrlDecode(Request.Item("sSeledDepartsID").Trim())) + "');"
					sJScript = sJScript + "</SCRIPT>"
					RegisterStartupScript("initDRjobsScript", sJScript)
				End If
			End If

			TreeDBind(Me.tvTreeView)
			Page.DataBind()
		End If

		' initTree is registered on every request, postbacks included, while the tree itself is
		' built only on the first load.
		sJScript = ""
		sJScript = "<SCRIPT LANGUAGE=javascript>"
		sJScript = sJScript + " initTree();"
		sJScript = sJScript + "</SCRIPT>"
		RegisterStartupScript("initScript", sJScript)
	End Sub

	Dim oXml As Xml.XmlDocument = New Xml.XmlDocument
	Dim oMenuRoot As Xml.XmlElement
	Public mRm As Resources.ResourceManager
	Public mName As String
	Dim thisConn As inc.connInfo
	Dim thisBookData As inc.bookData
	Private mhBookDatas As Hashtable

	Public Sub TreeDBind(ByRef Ctrv As Microsoft.Web.UI.WebControls.TreeView)
		' These settings and the clearing always apply to tvTreeView, whichever control is passed;
		' only the Select below looks at Ctrv.
		With tvTreeView
			.SystemImagesPath = "../Tree/treeimages"
			.Target = "main"
			.BorderColor = Color.Blue
			.Nodes.Clear()
		End With

		Select Case Ctrv.Id.ToLower()
			Case "tvTreeView".ToLower()
				Ctrv.Nodes.Clear()
				Dim oDepartments As New ESSa.Departments
				If Not oDepartments.connect(thisConn.Server, thisConn.DBName) Then
					errWindow.errDebug(Me, oDepartments.errNumber, oDepartments.errDescription, True)
					oDepartments = Nothing
					Exit Sub
				End If
				Dim sResult As String = oDepartments.GetAll(-1, "")
				' GetAll's string result goes through CBool, so it must be text Visual Basic can
				' read as a Boolean.
				If CBool(sResult) Then
					' 取得结果
					Dim sDepartID As String
					Dim sDepartName As String
					Dim sSuperID As String
					If oDepartments.Count() > 0 Then
						oMenuRoot = oXml.CreateElement("menus")
						Dim oDepartment2 As ESSa.Department
						Dim i As Integer
						' Department items are indexed from 1 to Count.
						For i = 1 To oDepartments.Count()
							oDepartment2 = oDepartments.Item(i)
							sDepartID = oDepartment2.ID()
							sDepartName = oDepartment2.Name()
							sSuperID = oDepartment2.Super()
							Call Me.addMenu(sDepartName, sDepartID, sSuperID)
						Next

						oDepartments = Nothing
						Call Me.ShowTree(Me.tvTreeView.Nodes, Me.oMenuRoot, "")
					End If
				Else
					' 处理错误信息
					errWindow.errDebug(Me, oDepartments.errNumber - vbObjectError, oDepartments.errDescription, True)
					oDepartments = Nothing
				End If
			Case Else
				errWindow.errDebug(Me, "-3000", publicCls.rmFunc(mRm.GetString("00108"), Ctrv.Id), True)
		End Select

	End Sub

	''' <summary>
	''' Adds one department under its parent, found by searching all depths for a menu whose ID
	''' equals sSuper. Parents must arrive before their children. Given A (ID 1, no super) then B
	''' (ID 2, super 1), A goes under the root and B under A. If B comes first, no menu with ID 1
	''' exists yet, so B is not added. A second department with the same ID under the same parent is
	''' not added again.
	''' </summary>
	Sub addMenu(ByVal sMenuName As String, ByVal sMenuID As String, ByVal sSuper As String)
		Dim oElem As Xml.XmlElement
		Dim nElem As Xml.XmlElement
		oElem = oMenuRoot.SelectSingleNode("descendant::menu[@ID='" & sSuper & "']")
		If oElem Is Nothing Then
			If (sSuper = "" Or sSuper = Nothing) Then
				nElem = oXml.CreateElement("menu")
				oMenuRoot.AppendChild(nElem)
				nElem.SetAttribute("text", sMenuName)
				nElem.SetAttribute("ID", sMenuID)
				oElem = nElem
			End If
		Else
			nElem = oElem.SelectSingleNode("menu[@ID='" & sMenuID & "']")
			If (nElem Is Nothing) Then
				nElem = oXml.CreateElement("menu")
				oElem.AppendChild(nElem)
				nElem.SetAttribute("text", sMenuName)
				nElem.SetAttribute("ID", sMenuID)
			End If
			oElem = nElem
		End If
	End Sub

	''' <summary>
	''' Walks the XML menu depth first, creating one checkbox TreeNode per menu element with its
	''' text and, when present, its ID, so node IDs are department IDs.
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
