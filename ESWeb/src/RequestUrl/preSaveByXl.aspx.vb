Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports ESWeb.inc

Namespace RequestUrl
    Public Class preSaveByXl
        Inherits System.Web.UI.Page
        ''' <summary>
        ''' String table taken from application state; Page_Load reads message 00272 from it for the
        ''' missing-session reply.
        ''' </summary>
        Public mRm As System.Resources.ResourceManager
        ''' <summary>
        ''' Book entry picked from the session table bookDatas by the k query value;
        ''' applyRulesAtPreSave decrypts its template XML, and Page_Load stores the new record XML
        ''' back into it.
        ''' </summary>
        Private thisBookData As ESWeb.inc.bookData
#Region " Web 窗体设计器生成的代码 "

        '该调用是 Web 窗体设计器所必需的。
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub
        Private designerPlaceholderDeclaration As System.Object

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            '如果设计器需要，则将以下行之前的代码放入对 InitializeComponent 的修改
            '中。不要使用代码编辑器修改它。
            InitializeComponent()
            mRm = CType(Application("RM"), System.Resources.ResourceManager)
            If mRm Is Nothing Then
                errWindow.errDebug(Me, -32, "Localized resources were not available.<p>Please contact the administrator.")
            Else

            End If

        End Sub

#End Region
        ''' <summary>
        ''' Receives the encrypted record XML of one book in the form field data, runs the pre-save
        ''' rules over it and keeps it, encrypted again, in the session. The client always gets a
        ''' JSON object whose isOk tells the outcome, with errNum 60 when there is no session
        ''' connection or no book key.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim output As New Hashtable()
            If Session("conn") Is Nothing OrElse Request.QueryString("k") Is Nothing OrElse Request.QueryString("k") = "" Then
                output.Add("isOk", False)
                output.Add("errNum", 60)
                output.Add("errMsg", mRm.GetString("00272"))
                Dim retContent As String = publicCls.toJson(output)

                Response.Write(retContent)
                Response.Flush()
                ' Close ends the connection right after the flush, so the client sees only the
                ' JSON written here.
                Response.Close()
                Exit Sub
            Else

            End If

            Dim bookKey As String = Request.QueryString("k")
            Dim bookDatas As Hashtable = Session("bookDatas")
            thisBookData = bookDatas.Item(bookKey)
            Dim sNewRc As String
            Dim oCalculator As New ESCalculator.Calculator()

            ' The calculator component decrypts the posted text with a fixed key; the plain record
            ' XML is what the rules step loads.
            sNewRc = oCalculator.DecryptMessage(Request.Form("data"), "CHANGEME")
            oCalculator = Nothing

            applyRulesAtPreSave(sNewRc)
            '放到session中。
            thisBookData.RcXml = publicCls.Encrypt(sNewRc, publicCls.esSec_op.RcXml)
            ' The entry and the whole table are assigned back so the session holds the updated
            ' record under the same key.
            bookDatas(bookKey) = thisBookData
            Session("bookDatas") = bookDatas
            output.Add("isOk", True)
            Response.Write(publicCls.toJson(output))
            Response.Flush()
            Response.Close()

        End Sub
        ''' <summary>
        ''' Loads the rules selected by the record's ti and wi attributes and the value 5, joins
        ''' their ids into a comma list and applies them through ESMgr.AppRules1 with the decrypted
        ''' template. rc is ByRef, so any assignment made to it reaches Page_Load before it is
        ''' encrypted.
        ''' </summary>
        Private Sub applyRulesAtPreSave(ByRef rc As String)

            '08.08.08放开 preCheck 规则
            Dim oConn As connInfo = Session("conn")

            Dim bCancel As Boolean
            '(1)
            '取报表xml
            Dim oTp As New XmlDocument
            oTp.LoadXml(rc)
            Dim oRoot As XmlElement = oTp.DocumentElement

            '(2)取所有入库前的规则 ruleInfo
            Dim oRuleList As New ESCompiler.Rules
            Dim sRuleIds As String = ""

            oRuleList.Connect(oConn.Server, oConn.DBName)
            If oRuleList.GetAll(oRoot.GetAttribute("ti"), 5, oRoot.GetAttribute("wi")) Then
                ' With no rules the method returns at once and the record is stored as it was
                ' posted.
                If oRuleList.Count = 0 Then
                    Return
                End If
                Dim i As Integer
                ' The rule list is indexed from 1; for rules with ids 7 and 9 the list becomes
                ' "7,9".
                For i = 1 To oRuleList.Count
                    If i = 1 Then
                        sRuleIds = oRuleList.Item(i).Id
                    Else
                        sRuleIds &= "," & oRuleList.Item(i).Id
                    End If
                Next
            Else
                ' failPreSave ends the response, so the steps below do not run after a failed rule
                ' load.
                failPreSave("Failed to load the pre-save rules.")
            End If
            '(3)应用规则
            Dim sRes As String = ""
            Dim sTp As String = publicCls.Decrypt(thisBookData.TpXml, publicCls.esSec_op.Tpxml)
            Dim oESMgr As New ESSvr.ESMgr
            If Not oESMgr.connect(oConn.Server, oConn.DBName, "") Then
                failPreSave("Failed to connect to the rule service.")
            End If
            If Not oESMgr.AppRules1(oConn.UserId, sRuleIds, sTp, rc, sRes, sRes, _
            "<allInputVars/>", 1, 1, bCancel, sRes, _
            Me.Page.Server.MapPath("..") + "\chart", sRes, False) Then
                failPreSave("Failed to apply the pre-save rules.")
            End If
            oESMgr = Nothing
        End Sub

        ''' <summary>
        ''' Writes a JSON failure object that carries errMsg but no errNum, then calls Response.End,
        ''' which stops the page by raising a thread abort, so no caller code runs after it.
        ''' </summary>
        Private Sub failPreSave(ByVal sMsg As String)
            Dim output As New Hashtable()
            output.Add("isOk", False)
            output.Add("errMsg", sMsg)
            Response.Write(publicCls.toJson(output))
            Response.Flush()
            Response.End()
        End Sub

    End Class

End Namespace
