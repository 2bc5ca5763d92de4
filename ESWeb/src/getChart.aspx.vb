Imports System.Web.UI

''' <summary>
''' Changes the type of one chart in the book's encrypted template XML held in session, then applies
''' the posted data to that chart through chartCLs.setChart.
''' </summary>
Public Class getChart
    Inherits System.Web.UI.Page

    Public mRm As System.Resources.ResourceManager '資源檔物件 
    ''' <summary>
    ''' Parameter list built from the posted data; updateChart hands it to setChart.
    ''' </summary>
    Private mArrv As ArrayList
    Private mbHasError As Boolean = False
    ''' <summary>
    ''' Error code sent back; updateChart presets -84 so that its early exits report a failed
    ''' operation.
    ''' </summary>
    Private miErrNum As Integer = 0
    Private msErrMsg As String = ""
    Private thisBookData As inc.bookData
    Private thisBookKey As String
    ''' <summary>
    ''' Table of bookData entries from Session("bookDatas"), keyed by the query key "k".
    ''' </summary>
    Private mhBookDatas As Hashtable

#Region " Windows 表單設計工具產生的程式碼 "

    '此為 Web Form 設計工具所需的呼叫。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 下列預留位置宣告是 Web Form 設計工具需要的項目。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '將使用者控制項安置在此使用以初始化網頁
        'CODEGEN: 此為 Web Form 設計工具所需的程式碼
        InitializeComponent()
        mRm = CType(Application("RM"), System.Resources.ResourceManager)
        mhBookDatas = CType(Session("bookDatas"), Hashtable)
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim StyleName As String
        Dim sR As String = "{" & "isOk:false,errNum:-51,errMsg:'error'}"
        Dim rtn As New System.Collections.Hashtable
        ' A missing session, or a missing or empty key, is answered with errNum -2 before anything
        ' is read.
        If Session("conn") Is Nothing OrElse Request.QueryString("k") Is Nothing OrElse Request.QueryString("k") = "" Then
            rtn.Add("isOk", False)
            rtn.Add("errNum", -2)
            rtn.Add("errMsg", mRm.GetString("00272"))   '-2 會話丟失,請重新登入
            sR = publicCls.toJson(rtn, False)
            Response.Write(sR)
            Response.Flush()
            Response.Close()
            Exit Sub
        End If

        Try
            thisBookKey = Request.QueryString("k")
            thisBookData = CType(mhBookDatas.Item(thisBookKey), inc.bookData)
            Dim sP As String = Request.Form("p")    '需要加上的特征代码
            Dim sT As String = Request.Form("t")    '图表类型
            mArrv = inc.mainfunc.joinParamsToArrV(Request.Form("data"), Me.Page, thisBookKey)
            ' A missing path or chart type gives error -69 without touching the template.
            If sP = "" Or sT = "" Then
                mbHasError = True
                miErrNum = -69  '-69 未指定图表类型或路径。
                msErrMsg = "未指定图表类型或路径。"
            Else
                ' Only the part after the last "/" is kept, then joined to the chart folder, and a
                ' trailing "?1" is removed. For example, "/x/chart/c1.png?1" becomes "<chart
                ' folder>\c1.png".
                sP = Server.MapPath("../chart") & "\" & sP.Substring(sP.LastIndexOf("/") + 1)
                If Right(sP, 2) = "?1" Then sP = Left(sP, sP.Length - 2)
                ' Integer.Parse throws on non-numeric t, which the Catch below reports as -84.
                If Not updateChart(sP, Integer.Parse(sT), StyleName) Then   '修改图表
                    mbHasError = True
                Else
                    mbHasError = False
                End If
            End If
        Catch ex As Exception
            mbHasError = True
            miErrNum = -84
            msErrMsg = ex.Message
        End Try

        rtn.Add("isOk", Not mbHasError) '-84 操作失败
        If mbHasError Then
            rtn.Add("errNum", miErrNum)
            rtn.Add("errMsg", msErrMsg)
        End If
        sR = publicCls.toJson(rtn, False)
        Response.Write(sR)
        Response.Flush()
        Response.Close()
    End Sub


    ''' <summary>
    ''' Decrypts the template, finds the first "charts" element, and picks its chart child whose
    ''' fileName attribute equals the full mapped path. It sets chartType, re-encrypts the template
    ''' into session, and returns the result of setChart. Every early exit returns False with -84
    ''' already set.
    ''' </summary>
    Private Function updateChart(ByVal filePath As String, ByVal chartType As Integer, ByVal s As String) As Boolean

        Dim XmlDoc As Xml.XmlDocument = New Xml.XmlDocument
        XmlDoc.LoadXml(publicCls.Decrypt(thisBookData.tpXml, publicCls.esSec_op.tpxml))
        Dim xndTp As Xml.XmlElement = XmlDoc.DocumentElement
        ' Item(0) is Nothing when the template has no "charts" element, which the next check turns
        ' into a failure.
        Dim xdePall As Xml.XmlElement = xndTp.GetElementsByTagName("charts").Item(0)
        miErrNum = -84  '-84 操作失败
        msErrMsg = "操作失败"
        If xdePall Is Nothing Then Exit Function
        Dim xdeP As Xml.XmlElement
        If xdePall.ChildNodes.Count = 0 Then Exit Function
        ' The match is exact text, so filePath must equal the stored fileName attribute character
        ' for character.
        xdeP = xdePall.SelectSingleNode("chart[@fileName='" & filePath & "']")
        If xdeP Is Nothing Then Exit Function
        xdeP.SelectSingleNode("chartType").InnerText = chartType
        thisBookData = mhBookDatas.Item(thisBookKey)
        ' The session copy is updated before setChart runs, so the new chart type stays even if
        ' setChart fails or throws.
        thisBookData.TpXml = publicCls.Encrypt(XmlDoc.OuterXml, publicCls.esSec_op.Tpxml)
        mhBookDatas.Item(thisBookKey) = thisBookData
        ' Writes the updated entry back into the table, and the table back into Session.
        Session("bookDatas") = mhBookDatas

        Try
            updateChart = inc.chartCLs.setChart(xdeP, mArrv)
        Catch ex As Exception
            mbHasError = True
            ' A setChart exception is reported as -89 with its message.
            miErrNum = -89
            msErrMsg = ex.Message
            updateChart = False
        End Try
    End Function
End Class
