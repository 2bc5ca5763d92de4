' Shows, in a data grid, the input variables of the rules a user selected for one book, read from
' an XML string in that book's session data. Page_Init loads the resource manager from application
' state and the session hashtable of book data. On the first request only, Page_Load checks for a
' session connection and the "k" key, picks the book data and the selected rule ids, then calls
' bindGrid. bindGrid builds table rows from the matching XML elements. A parse failure or an empty
' result goes through doCancel, which sends VBScript that shows a message and calls a client-side
' doCancel.
Option Strict Off
Option Explicit On
Imports System
Imports System.Collections
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml


Namespace Appfunc
    Public Class InputVar
        Inherits System.Web.UI.Page

        Protected WithEvents hidRecordCount As System.Web.UI.HtmlControls.HtmlInputHidden
        Protected WithEvents Label1 As System.Web.UI.WebControls.Label
        Protected WithEvents Grid As System.Web.UI.WebControls.DataGrid

        Private msInputVars As String
        ''' <summary>
        ''' Selected rule ids wrapped in leading and trailing commas; when empty, no rule id matches
        ''' and the grid gets no rows.
        ''' </summary>
        Private msSelInputs As String
        Public mRm As System.Resources.ResourceManager
        Private thisBookData As inc.bookData
        ''' <summary>
        ''' Session hashtable of book data, looked up by the "k" query value.
        ''' </summary>
        Private mhBookDatas As Hashtable

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            '此调用是 ASP.NET Web 窗体设计器所必需的。
            '不要使用代码编辑器修改它。
            InitializeComponent()
            '语言资源装入
            mRm = CType(Application("RM"), System.Resources.ResourceManager)
            ' Without resources, the session book data is not read.
            If mRm Is Nothing Then
                errWindow.errDebug(Me, -32, "Localized resources were not available.<p>Please contact the administrator.", True)
            Else
                mhBookDatas = CType(Session("bookDatas"), Hashtable)
            End If
        End Sub

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            If Me.IsPostBack = False Then
                If Session("conn") Is Nothing Then
                    Call errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                    Exit Sub
                End If
                If Request.QueryString("k") Is Nothing OrElse Request.QueryString("k") = "" Then
                    Call errWindow.errDebug(Me, 3859, mRm.GetString("00272"), True)
                    Exit Sub
                Else
                    ' The key is kept in ViewState rather than in a field, because fields do not
                    ' survive between requests.
                    ViewState("thisBookKey") = Request.QueryString("k")
                    thisBookData = CType(mhBookDatas(ViewState("thisBookKey")), inc.bookData)
                    ' When no entry exists for the key, a newly created bookData is used instead.
                    If mhBookDatas(ViewState("thisBookKey")) Is Nothing Then thisBookData = New inc.bookData
                End If
                msInputVars = thisBookData.InputVars
                If Request.QueryString("sSelRules") <> "" Then
                    ' For example, "3,7" becomes ",3,7,", so id 3 matches ",3," while id 37 does
                    ' not.
                    msSelInputs = "," & Request.QueryString("sSelRules") & ","
                Else
                    msSelInputs = ""
                End If
                bindGrid()
            End If
        End Sub

        Public Sub bindGrid()
            Dim xmlDoc As XmlDocument = New XmlDocument
            Try
                ' Any parse error cancels with the parser's message, and no grid is bound.
                xmlDoc.LoadXml(msInputVars)
            Catch err As Exception
                doCancel(err.Message)
                Exit Sub
            End Try
            Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
            Dim xmlEle As XmlElement, xmlEle2 As XmlElement
            Dim dt As DataTable = New DataTable
            Dim col As DataColumn
            col = New DataColumn("Id")
            dt.Columns.Add(col)
            col = New DataColumn("RuleName")
            dt.Columns.Add(col)
            col = New DataColumn("Name")
            dt.Columns.Add(col)
            col = New DataColumn("dataType")
            dt.Columns.Add(col)
            col = New DataColumn("val")
            dt.Columns.Add(col)
            Dim dr As DataRow
            Dim thisId As String, ruleName As String
            ' Each child of the root is a rule with id and rulename attributes. Each child of a
            ' rule is a variable whose name attribute, bt attribute and text fill one row.
            For Each xmlEle In xmlRoot.ChildNodes
                thisId = xmlEle.GetAttribute("id")
                If msSelInputs.IndexOf("," & thisId & ",") < 0 Then Continue For
                ruleName = xmlEle.GetAttribute("rulename")
                For Each xmlEle2 In xmlEle.ChildNodes
                    dr = dt.NewRow
                    With dr
                        ' Lookups such as "id" find the "Id" column because DataTable column
                        ' lookup falls back to a case-insensitive match.
                        .Item("id") = thisId
                        .Item("ruleName") = ruleName
                        .Item("name") = xmlEle2.GetAttribute("name")
                        .Item("dataType") = xmlEle2.GetAttribute("bt")
                        .Item("val") = xmlEle2.InnerText
                    End With
                    dt.Rows.Add(dr)
                Next
            Next
            ' No rows means that no selected rule had any variables.
            If dt.Rows.Count = 0 Then
                doCancel(mRm.GetString("00189"))
                Exit Sub
            End If
            ' The row count is passed to the client in a hidden field.
            hidRecordCount.Value = dt.Rows.Count
            With Grid
                ' The header colour is a colour name taken from application state.
                .HeaderStyle.BackColor = Drawing.Color.FromName(CType(Application("thBgColor"), String))
                .DataSource = dt
                Try
                    .DataBind()
                Catch err As HttpException
                    errWindow.errDebug(Me, err.ErrorCode, err.Message, True)
                    ' After the error is reported, binding is tried once more, and a second
                    ' failure is not caught here.
                    .DataBind()
                End Try
            End With


        End Sub

        Public Sub doCancel(ByVal err As String)
            err = publicCls.instead(err, 2)
            Dim script As String = ""
            ' The generated VBScript shows a message box only for a non-empty message, then always
            ' calls the client's doCancel.
            script &= "if """"<>""" & err & """ then msgbox """ & err & """" & vbCrLf
            script &= "call doCancel " & vbCrLf
            errWindow.innerScript(Me, script, "vbscript", "doCancel", False, 1)
        End Sub

    End Class
End Namespace
