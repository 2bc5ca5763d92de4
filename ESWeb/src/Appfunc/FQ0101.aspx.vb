' Declares the control fields and per-request state of a web page class. The XML documents,
' hashtables and flags are created empty or set to defaults when the page object is built. The
' constructor only chains to the base page. The designer's initialization routine does nothing.
Imports System.Xml

Namespace Appfunc
Partial Public Class main1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each WithEvents field is filled by the page framework from the control with the same ID,
    ''' which lets handlers bind to it with Handles clauses.
    ''' </summary>
    Protected WithEvents PanelFomu As System.Web.UI.WebControls.Panel

    Protected WithEvents trSheets As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents PanelMain As System.Web.UI.WebControls.Panel
    Protected WithEvents divFew As System.Web.UI.WebControls.Panel
    Protected WithEvents divMany As System.Web.UI.WebControls.Panel
    Protected WithEvents txtQryType As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCurSheet As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents GridFomu As System.Web.UI.WebControls.DataGrid

    Protected WithEvents hidInputVars As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidInputs As System.Web.UI.HtmlControls.HtmlInputHidden '金格文本框
    Protected WithEvents hidSelRules As System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents hidHasComma As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents myFileOld As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnLeave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents myFile As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents aSelect As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents lblErrDesc As System.Web.UI.WebControls.Label
    Protected WithEvents tdAdd As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents tdDel As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents txtPath As System.Web.UI.HtmlControls.HtmlInputHidden '模板文件在服务器上的物理路径（Server.MapPath）

    Protected WithEvents btnLink As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnPic As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtCurFldId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCurCellId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCurTableId As System.Web.UI.HtmlControls.HtmlInputHidden

    '**模板文件及记录文件（Schema为FileCabinetDefine.xml）
    Private moTpXml As New XmlDocument '模板文件（Schema为CONSERVEDEFINE.xml）
    ''' <summary>
    ''' Each XmlDocument starts empty. It holds nothing until a document is loaded into it.
    ''' </summary>
    Private moRcXml As New XmlDocument '记录文件（Schema为CONSERVEDEFINE.xml）
    Private moLockAreaXml As New XmlDocument '锁定localxml
    ''' <summary>
    ''' These element references start as Nothing. Any use before assignment fails with a null
    ''' reference.
    ''' </summary>
    Private moPicRoot As XmlElement    '记录增加图片的节点
    Private moLinkRoot As XmlElement  '记录增加链接的节点

    ''' <summary>
    ''' Both hashtables belong to this page instance. A new instance is made for each request, so
    ''' their entries do not carry over between postbacks.
    ''' </summary>
    Private mServerFsHash As New Hashtable() '保存服务器端处理过的表单的hashTable
    Private mClientHash As New Hashtable() '保存客户端赋值的单元格的hashTable

    Private mCellVal As New Hashtable() '用于在显示层时保存给单元格赋值的值
    Private mbHasError As Boolean = False '用于记录当前的日志是否有错误发生
    Private miErrorSheetNo As Integer '用于记录处理出错的表单编号
    ''' <summary>
    ''' Unlike the other state fields, this one is Public, so code outside the class can read and
    ''' set it.
    ''' </summary>
    Public miIfHasComma As Integer       '是否有逗号  是母模板还是子模板
    Private msFldLst As String = ""
    Private msHideRow As String '隐藏的行
    Private msHideCol As String '隐藏的列
    Private mbRendered As Boolean = False

    Private mbNewCase As Boolean = False
    Private mbIsWiStart As Boolean = False '是否从工作项开始
    Private miNoCopy As Integer = 0
    Private mbInitData As Boolean = False
    ''' <summary>
    ''' Date control use is on by default. The other flags start False, and the copy counter starts
    ''' at zero.
    ''' </summary>
    Private mbUseDateControl As Boolean = True

    Public Sub New()
        ' In VB, the field initializers above run right after this base call, so every New field
        ' exists before any page event fires.
        MyBase.New()
    End Sub


#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

End Class
End Namespace
