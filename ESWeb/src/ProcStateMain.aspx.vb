Imports System.Xml
Imports System.Data
Imports ESSvr
Imports System.Resources
''' <summary>
''' Page that lists selected work items of one process instance in dbGrid1. The item ids come from
''' the "ids" query string, and the instance state is looked up through Session "wiId", which
''' procStateFrame fills from its "wi" query string.
''' </summary>
Public Class ProcStateMain
    Inherits System.Web.UI.Page
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Holds the comma-separated ids from the query string. It is set only on the first request, so
    ''' it is empty during a postback.
    ''' </summary>
    Dim sIds As String
    Public mRm As ResourceManager

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ' Shared resource manager from application state. If it is absent, Init stops early, and
        ' Page_Load checks mRm again before using it for its own message.
        mRm = CType(Application.Item("RM"), ResourceManager)
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Return
        End If

    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents dbGrid1 As System.Web.UI.WebControls.DataGrid


#End Region

    ''' <summary>
    ''' Nothing is shown without a database connection in Session "conn". The grid is built only on
    ''' the first GET, and a missing "ids" parameter compares equal to "" in VB, so it also ends
    ''' here.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'check the session var exist
        If Session.Item("conn") Is Nothing Then
            If Not mRm Is Nothing Then errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
            Return
        End If
        If Not IsPostBack Then
            sIds = Request.QueryString.Item("ids")
            If sIds = "" Then
                Exit Sub
            End If
            showGrid()
        End If
    End Sub
    ''' <summary>
    ''' Connects, fetches the state XML for the session's work item, turns each requested "wi"
    ''' element into a DataTable row, and binds the sorted rows to dbGrid1.
    ''' </summary>
    Sub showGrid()
        If Session.Item("wiId") Is Nothing Then
            Exit Sub
        End If
        Dim wiId As String = CStr(Session.Item("wiId"))
        If wiId = "" Then
            Exit Sub
        End If

        'get all wis
        Dim pis As ESSvr.procInst = New ESSvr.procInstClass
        Dim sXvpi As String = ""
        If Not pis.Connect(Session("conn").Server, Session("conn").DBName) Then
            ' Subtracting vbObjectError turns the COM-style error number back into the component's
            ' own error code.
            errWindow.errDebug(Me, pis.errNumber - vbObjectError, pis.errDescription, True)
            Return
        End If
        ' getState fills sXvpi by reference with the process instance XML.
        If Not pis.getState(wiId, sXvpi, 1) Then
            errWindow.errDebug(Me, pis.errNumber - vbObjectError, pis.errDescription, True)
            Return
        End If
        'xml process instance definition
        Dim xd As XmlDocument = New XmlDocument
        Try
            xd.LoadXml(sXvpi)
        Catch ex As XmlException
            errWindow.errDebug(Me, ex.LineNumber, ex.Message, True)
            Return
        End Try
        ' Work items are expected as direct "wi" children of this root element, keyed by their "i"
        ' attribute.
        Dim xv As XmlElement = xd.DocumentElement 'can be the root 'process'
        Dim dtRoot As DataTable = New DataTable
        With dtRoot.Columns
            .Add("taskName", System.Type.GetType("System.String"))
            .Add("todo", System.Type.GetType("System.String"))
            .Add("sendTime", System.Type.GetType("System.DateTime"))
            .Add("state", System.Type.GetType("System.String"))
            .Add("comByName", System.Type.GetType("System.String"))
            .Add("comTime", System.Type.GetType("System.DateTime"))
            .Add("desc", System.Type.GetType("System.String"))
            .Add("wiid", System.Type.GetType("System.String"))
            .Add("wino", System.Type.GetType("System.String"))
            ' The numeric state code read back in dbGrid1_ItemDataBound to colour each row.
            .Add("s", System.Type.GetType("System.Int16"))
        End With

        ' For example, "a,b" splits into {"a","b"}. The local wiId is reused as the loop variable
        ' from here on.
        Dim aIds As Object = Split(sIds, ",")
        Dim i As Integer
        Dim tbr As DataRow

        Dim xiWi As XmlElement
        For i = 0 To UBound(aIds)
            wiId = CStr(aIds(i))
            tbr = dtRoot.NewRow
            'locate node
            xiWi = xv.SelectSingleNode("wi[@i=" & XPathLiteral(wiId) & "]")
            ' Ids with no matching "wi" element add no row, so the grid can show fewer rows than
            ' ids requested.
            If Not xiWi Is Nothing Then
            'for each node
            With xiWi
                tbr.Item("taskName") = .GetAttribute("name")
                tbr.Item("todo") = .GetAttribute("touser")
                tbr.Item("sendTime") = .GetAttribute("credate")
                tbr.Item("state") = .GetAttribute("state")
                tbr.Item("comByName") = .GetAttribute("comname")
                tbr.Item("comTime") = .GetAttribute("comdate")
                tbr.Item("desc") = .GetAttribute("desc")
                tbr.Item("wiid") = .GetAttribute("i")
                tbr.Item("wino") = .GetAttribute("no")
                tbr.Item("s") = .GetAttribute("s")
            End With
            dtRoot.Rows.Add(tbr)
            End If
        Next
        'sort it by wi no.asc
        Dim dvRoot As DataView = New DataView(dtRoot)
        ' "wino" is a string column, so the order is textual: "10" sorts before "9".
        dvRoot.Sort = "wino asc"
        With Me.dbGrid1
            Try
                ' The counter walks columns 0 to 6 in order. The grid markup must define at least
                ' seven columns, or the indexer throws and the Catch below reports it.
                Dim ii As Integer = -1
                ii += 1
                .Columns.Item(ii).HeaderText = mRm.GetString("00048")
                ii += 1
                .Columns.Item(ii).HeaderText = mRm.GetString("00275")
                ii += 1
                .Columns.Item(ii).HeaderText = mRm.GetString("00051")
                ii += 1
                .Columns.Item(ii).HeaderText = mRm.GetString("00276")
                ii += 1
                .Columns.Item(ii).HeaderText = mRm.GetString("00277")
                ii += 1
                .Columns.Item(ii).HeaderText = mRm.GetString("00092")
                ii += 1
                .Columns.Item(ii).HeaderText = mRm.GetString("00091")
                .HeaderStyle.BackColor = System.Drawing.Color.FromName(CStr(Application.Item("thBgColor")))
                .DataSource = dvRoot
                .DataBind()
                .Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;" & _
                                         "border-right:1px #666 solid;" & _
                                         "border-left:1px #666 solid;" & _
                                          "width:96%;")
            Catch ex As Exception
                errWindow.errDebug(Me, -3001, ex.Message, True)
                Return

            End Try
        End With

    End Sub
    ''' <summary>
    ''' Builds an XPath string literal for any value. "ab" gives 'ab', and "it's" gives "it's". If
    ''' the value holds both quote kinds, each apostrophe is split out, so a'b"c gives
    ''' concat('a',"'",'b"c').
    ''' </summary>
    Private Function XPathLiteral(ByVal s As String) As String
        If s.IndexOf("'") < 0 Then
            Return "'" & s & "'"
        End If
        If s.IndexOf("""") < 0 Then
            Return """" & s & """"
        End If
        Return "concat('" & s.Replace("'", "',""'"",'") & "')"
    End Function
    ''' <summary>
    ''' Header and footer items have no Label1 and are skipped. Data rows get early-dated labels
    ''' blanked and are coloured by state.
    ''' </summary>
    Private Sub dbGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dbGrid1.ItemDataBound
        If e.Item.FindControl("Label1") Is Nothing Then
            Return
        End If
        ' Under late binding, the string is converted to a date for comparison, so dates before
        ' 1901 are treated as unset and displayed empty.
        If e.Item.DataItem("comTime") < "1901-1-1" Then
            CType(e.Item.FindControl("Label6"), System.Web.UI.WebControls.Label).Text = ""
        End If
        If e.Item.DataItem("sendTime") < "1901-1-1" Then
            CType(e.Item.FindControl("Label3"), System.Web.UI.WebControls.Label).Text = ""
        End If
        Dim state As Integer
        state = e.Item.DataItem("s")
        'color for every state
        If state = 0 Then
            e.Item.BackColor = System.Drawing.Color.LemonChiffon
        ElseIf state = 1 Then
            e.Item.BackColor = System.Drawing.Color.MistyRose
        End If


    End Sub

End Class
