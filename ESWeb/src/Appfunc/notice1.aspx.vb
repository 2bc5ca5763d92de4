Namespace Appfunc
''' <summary>One notice of the home page: index.aspx links each notice here by its id.</summary>
Public Class notice1
    Inherits System.Web.UI.Page
    Public mRm As System.Resources.ResourceManager
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblTime As System.Web.UI.WebControls.Label
    Protected WithEvents lblContent As System.Web.UI.WebControls.Label

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        mRm = CType(Application("RM"), System.Resources.ResourceManager)
        Dim objNotices As New ESSvr.Notices
        objNotices.connect(getDbPwd(System.Configuration.ConfigurationSettings.AppSettings("DBServer"), mRm, Me), "")
        ' When GetAll fails, the page returns early and all three labels stay empty.
        If Not objNotices.GetAll(1) Then Return
        ' The collection is read 1-based, from 1 to Count.
        For i As Integer = 1 To objNotices.Count
            Dim objNotice As ESSvr.Notice = objNotices.Item(i)
            ' Ids are compared as strings against the query value, so a missing or unmatched id
            ' leaves the labels blank, and if several notices match, the last one wins.
            If CStr(objNotice.Id) = Request.QueryString("id") Then
                ' Title and content are HTML-encoded before display.
                lblTitle.Text = Server.HtmlEncode(objNotice.Title)
                lblTime.Text = objNotice.CreateTime.ToString()
                lblContent.Text = Server.HtmlEncode(objNotice.Content)
            End If
        Next
    End Sub
End Class
End Namespace
