' Sets up application-wide state and the per-request culture, and releases a user's server-side
' work when their session ends. Application_Start stores the shared ResourceManager, display
' colours, page size, a session counter and the WritingCssFiles table in Application state.
' Session_Start gives each session an empty bookDatas table and updates the counter under the
' application lock. Every request takes its thread culture from the browser's first language.
' Session_End checks in the session's books, writes a log entry and terminates the remote
' connection.
Imports System.Web
Imports System.Web.SessionState

Imports System.Globalization
Imports System.Threading

Public Class [Global]
	Inherits System.Web.HttpApplication
	Public mRm As Resources.ResourceManager
	Dim thisConn As inc.connInfo
	'Note: the following procedure is required by the Web Form Designer
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		components = New System.ComponentModel.Container
	End Sub

#Region " Component Designer Generated Code "

	'Required by the Web Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Component Designer
	'It can be modified using the Component Designer.  Do not modify it
	'using the code editor.
	Public Sub New()
		MyBase.New()
		InitializeComponent()
	End Sub

#End Region

	Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
		' 在启动应用程序时引发
		Application("RM") = New Resources.ResourceManager("ESWeb.res", GetType([Global]).Assembly)
		Application("BannerBgColor") = "#607574" 'Title 的颜色
		Application("thBgColor") = "#c9d7e4" '(Table)列表头一的颜色
		Application("tdLightDesc") = "#ffffcc" '(Table)列表头二的颜色
		Application("waBgColor") = "#ffffff" '页面背景的颜色 
		Application("pageSize") = 15 '设置分页的默认每页记录数
		Application("SessionCount") = 0 '记录该网站访问的用户数
		Application("WritingCssFiles") = New Hashtable()
	End Sub

	Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
		' Session 刚聩启动时引发
		Session("bookDatas") = New Hashtable()
		Application.Lock()
		' The read, increment and write on SessionCount is atomic only because of the Lock/UnLock
		' pair; Session_End decrements it the same way.
		Application("SessionCount") += 1 '记录该网站访问的用户数
		If (Application("WritingCssFiles") Is Nothing) Then Application("WritingCssFiles") = New Hashtable()
		Application.UnLock()
	End Sub

	Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
		'本程序用于动态改变页面的语言
		Try
			' UserLanguages is Nothing when no Accept-Language header is sent, which throws here
			' and lands in the Catch that uses DefaultCulture.
			Dim language As String = Me.Request.UserLanguages(0)
			If IsNothing(language) Then language = ""
			language = language.ToLower()
			' Cultures must hold a pipe before and after every entry: browser "en-US" becomes
			' "|en-us|", which matches "|zh-cn|en-us|", while a suffixed entry such as
			' "en-us;q=0.8" never matches.
			If System.Configuration.ConfigurationSettings.AppSettings("Cultures").IndexOf("|" & language & "|") = -1 Then language = System.Configuration.ConfigurationSettings.AppSettings("DefaultCulture")
			System.Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(language)
		Catch
			System.Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(System.Configuration.ConfigurationSettings.AppSettings("DefaultCulture"))
		End Try
		' The UI culture mirrors the formatting culture, so the pages' ResourceManager lookups use
		' the same language.
		System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture
	End Sub

	Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
		' 在试图使用安全性时引发
	End Sub

	Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
		' 在初始异常时引发
	End Sub

	Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
		' Session 结束时引发
		Application.Lock()
		Application("SessionCount") -= 1 '记录该网站访问的用户数
		Application.UnLock()
		If (Session("conn") Is Nothing) Then Exit Sub
		mRm = CType(Application("RM"), Resources.ResourceManager)
		If (mRm Is Nothing) Then Exit Sub
		thisConn = CType(Session("conn"), inc.connInfo)
		If (Not (Session("bookDatas") Is Nothing)) Then
			Dim hTable As Hashtable = CType(Session("bookDatas"), Hashtable)
			Dim mhEnumerator As IEnumerator = hTable.GetEnumerator()
			' Each stored bookData is checked in with the session's connection info before that
			' connection is terminated below.
			While (mhEnumerator.MoveNext())
				Dim tempBookData As inc.bookData = CType(mhEnumerator.Current.value, inc.bookData)
				publicCls.checkInBook(thisConn, tempBookData)
			End While
		End If

		Dim oElem As Xml.XmlElement = Session("goOp")
		' The log entry and the server-side Terminate happen only while a connection ID is still
		' held, and ConnId is cleared afterwards.
		If Not (thisConn.ConnId Is Nothing) Then

			Dim oMgr As New ESSvr.ESMgr
			If Not oMgr.addLog(oElem.OuterXml, ESServerLogType.Normal, mRm.GetString("00290") + " - " + mRm.GetString("00211"), mRm.GetString("00210")) Then
			End If
			oMgr = Nothing

			'退出
			Dim oSession As New ESSa.Sessions
			oSession.connect(thisConn.Server, "")
			oSession.Terminate(thisConn.ConnId)
			oSession = Nothing
			thisConn.ConnId = Nothing
		End If


	End Sub

	Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
		' 在应用程序结束时引发
	End Sub

End Class
