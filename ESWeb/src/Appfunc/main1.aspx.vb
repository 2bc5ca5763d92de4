' Builds a report-editing page. Page_Init loads the application-wide ResourceManager and sets the
' localized button captions. Page_PreRender runs after the page's event handling, when the
' template, report, lock-area, formula, chart and bookmark XML elements are final. It may
' re-evaluate the report grid, then encrypts each available XML fragment with the configured
' message key. The results go into session state or into hidden fields sent to the browser. It
' then drops every DOM reference and clears the shared hashtables.
Imports System.Xml
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Resources
Imports ESSvrCls
Imports ESEXCELLib
Imports ESCalculator
Imports ESPARSERLib
Imports System.Data.SqlClient

Namespace Appfunc
    Partial Public Class main1
        Inherits System.Web.UI.Page

        '保存按钮
        Protected WithEvents btnSave As System.Web.UI.HtmlControls.HtmlInputButton
        '打印按钮
        Protected WithEvents btnPrint As System.Web.UI.HtmlControls.HtmlInputButton
        '打印预览按钮
        Protected WithEvents btnPrintPre As System.Web.UI.HtmlControls.HtmlInputButton
        '编辑函数按钮
        Protected WithEvents btnAppFormula As System.Web.UI.HtmlControls.HtmlInputButton
        '增加行按钮
        Protected WithEvents btnAddR As System.Web.UI.HtmlControls.HtmlInputButton
        '删除行按钮
        Protected WithEvents btnDelR As System.Web.UI.HtmlControls.HtmlInputButton
        '增加列按钮
        Protected WithEvents btnAddC As System.Web.UI.HtmlControls.HtmlInputButton
        '删除列按钮
        Protected WithEvents btnDelC As System.Web.UI.HtmlControls.HtmlInputButton
        '报表模板函数隐藏控件
        Protected WithEvents txtFs As System.Web.UI.HtmlControls.HtmlInputHidden
        '数据过滤对话框‘确认’按钮
        Protected WithEvents tdOk As System.Web.UI.HtmlControls.HtmlInputButton
        '链接对话框“增加”按钮
        Protected WithEvents tdAddLink As System.Web.UI.HtmlControls.HtmlInputButton
        '关系对话框“查询”按钮
        Protected WithEvents btnQry As System.Web.UI.HtmlControls.HtmlInputButton
        '图片对话框“删除”按钮
        Protected WithEvents btnDelPic As System.Web.UI.HtmlControls.HtmlInputButton
        '批注插入链接对话框“删除”按钮
        Protected WithEvents btnDelLink As System.Web.UI.HtmlControls.HtmlInputButton
        '模板中退回的批注信息确认对话框中的‘退回’按钮
        Protected WithEvents btnUntreadWi As System.Web.UI.HtmlControls.HtmlInputButton
        '模板中退回的批注信息确认对话框中的‘暂存’按钮
        Protected WithEvents btnSaveTempWi As System.Web.UI.HtmlControls.HtmlInputButton
        '隐藏控件，主要用在实现批注点击的时候，不从服务器端提交
        Protected WithEvents hidSS As System.Web.UI.HtmlControls.HtmlInputHidden

        '模板模型的DOM,declare for importing templates

        '报表模型的DOM
        '报表模型的根

        '报表模板函数集合的XmlElement对象变量
        Dim moFsRoot As XmlElement

        '图形集合的XmlElement对象变量
        Dim moChartsRoot As XmlElement
        '书签集合的XmlElement对象变量
        Dim moBkRoot As XmlElement

        '锁定区域集合的节点的DOM
        '锁定区域集合的根节点
        Dim moLockAreaRoot As XmlElement

        '报表模板函数集合的Hashtable对象变量在服务器端
        '报表模板函数集合的Hashtable对象变量在iweb上

        '单元格的值的集合

        ' Local Resource Manager
        Public mRm As Resources.ResourceManager

        ''' <summary>
        ''' write datas of xml files which used in the page to session
        ''' </summary>
        ''' <remarks>
        ''' xml elements for saving template structure ,report structure ,
        ''' formulas describe and page elements' attributes, etc.
        ''' </remarks>
        Private Sub Page_PreRender(ByVal sender As System.Object,
                ByVal e As System.EventArgs) Handles Me.PreRender

            ' Re-evaluation happens only when the report root carries eval = 1. A value such as
            ' "0", or no attribute at all, skips it. A non-numeric value makes CDbl throw.
            If Not (moRcRoot Is Nothing) Then
                If Not moRcRoot.Attributes("eval") Is Nothing AndAlso CDbl(moRcRoot.GetAttribute("eval")) = 1 Then
                    ' The grid is evaluated first, and calFsInFld runs only when msFldLst is
                    ' non-empty. Resetting eval to 0 afterwards stores the report with the flag
                    ' cleared, so the next request does not recalculate again.
                    eValGrid(True, False, False)
                    If msFldLst <> "" Then
                        calFsInFld(msFldLst)
                    End If
                    moRcRoot.SetAttribute("eval", CStr(0))
                End If
                ' The cell attribute is emptied on every render, so the value saved to session
                ' never carries it into the next request.
                moRcRoot.SetAttribute("cell", "")

            End If
            '图形集合的XMl编码传回客户端
            If Not (moChartsRoot Is Nothing) Then
                ' Charts are written out together with the bookmark root, so both must belong to
                ' the same report model.
                ESWeb.inc.chartCLs.setCharts(Me, moChartsRoot, moBkRoot)
            End If
            '写报表模型的XML到Session
            Dim oCalculator1 As ESCalculator.calculateFs
            ' One calculator instance encrypts every fragment below, and every fragment uses the
            ' same MessageKey from AppSettings.
            oCalculator1 = New ESCalculator.calculateFsClass
            Dim sMsgKey As String = System.Configuration.ConfigurationSettings.AppSettings.Item("MessageKey")

            If Not (moTpRoot Is Nothing) Then
                ' The template and report models are kept encrypted in session under TpXml and
                ' rcXml. A root that is Nothing leaves its previous session entry as it was.
                Session("TpXml") = oCalculator1.EncryptMessage(moTpRoot.OuterXml, sMsgKey)
            End If

            If Not (moRcRoot Is Nothing) Then
                Session("rcXml") = oCalculator1.EncryptMessage(moRcRoot.OuterXml, sMsgKey)
            End If

            If Not (moLockAreaRoot Is Nothing) Then
                Session("LockArea") = oCalculator1.EncryptMessage(moLockAreaRoot.OuterXml, sMsgKey)
            End If

            If Not (moFsRoot Is Nothing) Then
                '增加报表对象标记，默认为报表模板中的
                Dim moFmMm As XmlElement
                Dim moFmMms As XmlNodeList
                ' Formula nodes marked t=1 are removed before the formulas are serialized. The
                ' matches are copied into a list first, so removing children does not disturb the
                ' node enumeration.
                moFmMms = moFsRoot.SelectNodes("fm[@t=1]")
                For Each moFmMm In moFmMms.Cast(Of XmlElement)().ToList()
                    moFsRoot.RemoveChild(moFmMm)
                Next


                ' The encrypted formula XML reaches the browser in txtFs. With view state
                ' disabled, the field's value is not kept in view state between requests.
                If moFsRoot.OuterXml <> "" Then
                    txtFs.Value = oCalculator1.EncryptMessage(moFsRoot.OuterXml, sMsgKey)
                End If
                txtFs.EnableViewState = False
            End If

            If Not (moTpRoot Is Nothing) Then
                Dim moSsElement As XmlElement
                ' The sts/ss fragment of the template is encrypted into hidSS. When that fragment
                ' is absent, the field is set to empty so no value from an earlier render remains.
                moSsElement = CType(moTpRoot.SelectSingleNode("sts/ss"), XmlElement)
                If Not moSsElement Is Nothing Then
                    hidSS.Value = oCalculator1.EncryptMessage(moSsElement.OuterXml, sMsgKey)
                Else
                    hidSS.Value = ""
                End If
            End If

            ' Releasing the references must come after all serialization above, because every step
            ' above reads these elements.
            oCalculator1 = Nothing
            moTpXml = Nothing
            moTpRoot = Nothing
            moRcXml = Nothing
            moRcRoot = Nothing
            moFsRoot = Nothing
            moLockAreaXml = Nothing
            moLockAreaRoot = Nothing
            moChartsRoot = Nothing
            moBkRoot = Nothing


            ' The hashtables and the cell-value collection are emptied at the end of each request,
            ' so no entries carry over to a later one.
            mServerFsHash.Clear()
            mClientHash.Clear()

            mCellVal.Clear()
        End Sub

        ''' <summary>
        ''' initialize user interface and load localized string
        ''' </summary>
        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
            InitializeComponent()
            '
            ' Get localized string
            '
            mRm = CType(Application.Item("RM"), Resources.ResourceManager)
            ' Without the resource manager, the error window is shown and the method exits before
            ' any GetString call, which would otherwise fail on Nothing.
            If mRm Is Nothing Then errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True) : Exit Sub
            ' Each caption comes from a numbered resource key, and the trailing comment gives its
            ' Chinese text. The two delete buttons further down use different keys.
            btnSave.Value = mRm.GetString("00095") '"保存"
            btnAppFormula.Value = mRm.GetString("00200")   '"编辑函数"
            btnPrint.Value = mRm.GetString("00208")   '"打印"
            btnPrintPre.Value = mRm.GetString("00209")    '"打印预览"
            btnAddR.Value = mRm.GetString("00217")    '"增加行"
            btnAddC.Value = mRm.GetString("00218")        '"增加列"
            btnDelR.Value = mRm.GetString("00219")  '"删除行"
            btnDelC.Value = mRm.GetString("00220")     '"删除列"

            tdOk.Value = mRm.GetString("00247")   '"确认"
            tdAddLink.Value = mRm.GetString("00271")      '"增加"
            btnQry.Value = mRm.GetString("00282")  '"查询"
            btnDelPic.Value = mRm.GetString("00283") '"删除"
            btnDelLink.Value = mRm.GetString("00284") '"删除"
            btnSaveTempWi.Value = mRm.GetString("00312") '"暂存"
            btnUntreadWi.Value = mRm.GetString("00313") '"退回"
        End Sub

    End Class
End Namespace
