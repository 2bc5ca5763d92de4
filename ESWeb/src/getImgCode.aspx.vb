Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Configuration

''' <summary>
''' Generates image verification codes and checks submitted ones, replying in JSON. With sType 0,
''' Page_Load configures the shared EsImgCode.ImgCode under imgLock, saves the image as a GIF in the
''' chart folder, and keeps the code and file path in session state. With sType 1, it compares
''' sSendVfCode against the session's code and, on success, clears the code and deletes the file.
''' The session is the only link between the two calls, so a check needs an earlier image request in
''' the same session. Defaults come from vfWebCfig and can be overridden by the verifyCodeAtLogin
''' app setting; most replies go through subExitPage.
''' </summary>
Public Class getImgCode
    Inherits System.Web.UI.Page

    'Request.QueryString("sType") 获取验证信息的类型，注，值定义请参考 SendOprType 枚举
    'Request.QueryString("sWidth") 宽度
    'Request.QueryString("sHeight") 高度
    'Request.QueryString("sSendVfCode") 获取验证信息的类型为验证图片验证时，待验证的字符
    '返回结果:(JSON格式)
    '{isOk:true,oImg:'chart/oImg.gif'}

    '输出参数说明:
    'isOk	一个布尔型, 表示提交的状态，true: 成功；	false: 失败
    'errNum	数值型，表示提交的状态，0: 成功；	非0: 失败
    'errMsg	字符型，描述提交失败的具体原因
    'oImg	字符型，其值为图片的url地址串,使用时加“..”，例"../"

    'SendOprType : 
    Enum SendOprType
        ''' <summary>
        ''' sType is compared against these values, so 0 asks for a new image and 1 checks a
        ''' submitted code; any other number gets errNum 485.
        ''' </summary>
        GetImg = 0          'GetImg 枚举项定义值: 0 获取验证的图片
        GetVerity = 1       'GetVerity 枚举项定义值: 1  校检验证码
    End Enum

    '错误定义:

    'GetImg 时的错误类型定义 :
    '0                   操作成功
    '-2                  程序调用、操作过程出错
    Enum vfWebCfig
        ''' <summary>
        ''' These are the defaults; each one is replaced by the matching non-empty field of the
        ''' verifyCodeAtLogin setting read in Page_Load.
        ''' </summary>
        vfShow = 1				'返回客户端页面是否显示
        vfCodeNum = 4			'返回客户端待验证字符串的字符数
        vfCodeMode = 1          '是否区分大小写，0为不区分，1（缺省)为区分
        vfMode = 0				'返回客户端验证的机制 0:登录时的行为校检 1:自定义行为的校检
    End Enum
    '《产生图片验证码》
    '此功能主要实现在登录时，产生图片的二进制流及关联验证相关的所有属性
    '输入参数: Request.QueryString("sType")   验证信息的类型
    '          Request.QueryString("sWidth")   返回图片宽度
    '          Request.QueryString("sHeight")   返回图片高度
    '返回的数据：见代码注解最上面的示例说明

    '《比较图片验证码是否一至》
    '此功能主要实现在登录时，校检图片验证码是否输入正确
    '输入参数: Request.QueryString("sSendVfCode")   待校检的验证码

    '返回的数据：{isOk:true,errNum:0,errMsg:''}


    Public mRm As System.Resources.ResourceManager
    ''' <summary>
    ''' ImgCode's settings, Code and Img are reached through the type, so all requests share them.
    ''' Holding this lock from setting them to reading the result keeps one request from getting
    ''' another's image or code.
    ''' </summary>
    Private Shared ReadOnly imgLock As New Object



#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '请勿删除或移动它。
    Private designerPlaceholderDeclaration As System.Object
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此方法调用
        '请勿使用代码编辑器修改它。
        InitializeComponent()

        ' The resource manager comes from application state under "RM" and supplies every
        ' localized error message in Page_Load.
        mRm = CType(Me.Application("RM"), System.Resources.ResourceManager)
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        Else
        End If

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs on every call, before any parameter is checked, against the folder the GIFs are
        ' saved to.
        inc.chartCLs.CleanUpGIF(Server.MapPath("../chart"))
        Dim objRtn As New Hashtable
        Dim rtnStr As String = "{isOk:false,errNum:-2,errMsg:'error'}"

        Dim intSendType As Integer
        Dim iShow As Integer = vfWebCfig.vfShow
        Dim iVerityMode As Integer = vfWebCfig.vfMode
        Dim iCharNum As Integer = vfWebCfig.vfCodeNum
        Dim iCharMode As Integer = vfWebCfig.vfCodeMode '是否区分大小写，0为不区分，1（缺省)为区分

        ' A VB string compared with Nothing is also equal when empty, so a missing or blank sType
        ' both give errNum 484.
        If Request.QueryString("sType") = Nothing Or Request.QueryString("sType") = "" Then
            subExitPage(False, 484, mRm.GetString("00484"))
            Exit Sub
        End If
        ' A code check needs sSendVfCode; if it is missing or blank, the reply is 479 before any
        ' settings are read.
        If Request.QueryString("sType") = SendOprType.GetVerity Then
            If Request.QueryString("sSendVfCode") = Nothing Or Request.QueryString("sSendVfCode") = "" Then
                subExitPage(False, 479, mRm.GetString("00479"))
                Exit Sub
            End If
        End If

        '获得从客户端传送过来的操作类型
        Try
            ' The string is converted to Integer here; a non-numeric sType throws and is answered
            ' by the Catch with -2 and the exception text.
            intSendType = Request.QueryString("sType")
            ' verifyCodeAtLogin holds four comma-separated fields: show flag, character count,
            ' case mode and verify mode. For example, "1,6,0,0" asks for six case-insensitive
            ' characters under mode 0. Fewer than four fields give 486, an empty field keeps its
            ' default, and a non-numeric field throws into the Catch.
            Dim strTmp As String = ConfigurationSettings.AppSettings("verifyCodeAtLogin")
            If Not strTmp = Nothing Then
                Dim TmpAry As Array = strTmp.Split(CType(",", Char()))
                If TmpAry.Length < 4 Then
                    subExitPage(False, 486, mRm.GetString("00486"))
                    Exit Sub
                Else
                    If Not TmpAry(0) = Nothing And Not TmpAry(0) = "" Then
                        iShow = TmpAry(0)
                    End If
                    If Not TmpAry(1) = Nothing And Not TmpAry(1) = "" Then
                        iCharNum = TmpAry(1)
                    End If
                    If Not TmpAry(2) = Nothing And Not TmpAry(2) = "" Then
                        iCharMode = TmpAry(2)
                    End If
                    If Not TmpAry(3) = Nothing And Not TmpAry(3) = "" Then
                        iVerityMode = TmpAry(3)
                    End If
                End If
            End If

        Catch ex As Exception
            subExitPage(False, -2, ex.Message)
            Exit Sub
        End Try

        Dim objImgCode As New EsImgCode.ImgCode
        If intSendType = SendOprType.GetImg Then
            ' The image file from this session's previous request is deleted before a new one is
            ' made.
            If Not Session("ImgPath") = Nothing Then
                subDelImgFile(Session("ImgPath"))
            End If
            Try
                SyncLock imgLock

                EsImgCode.ImgCode.CharNum = iCharNum
                EsImgCode.ImgCode.CharMode = iCharMode
                ' A missing or "0" width or height passes 0 to ImgCode; a non-numeric value throws
                ' inside the Try and is answered with -2.
                If Not Request.QueryString("sWidth") = Nothing And Not Request.QueryString("sWidth") = 0 Then
                    EsImgCode.ImgCode.ImgWidth = Request.QueryString("sWidth").Trim
                Else
                    EsImgCode.ImgCode.ImgWidth = 0
                End If
                If Not Request.QueryString("sHeight") = Nothing And Not Request.QueryString("sHeight") = 0 Then
                    EsImgCode.ImgCode.ImgHeight = Request.QueryString("sHeight").Trim
                Else
                    EsImgCode.ImgCode.ImgHeight = 0
                End If

                If EsImgCode.ImgCode.CreateImg Then
                    Dim strC As String = EsImgCode.ImgCode.Code
                    ' The GUID in "N" form (32 hex digits, no hyphens) after the timestamp keeps
                    ' names apart even when two images are made in the same second.
                    Dim strFName As String = DateTime.Now.ToString("yyMMddTHHmmssTZD") & Guid.NewGuid().ToString("N")
                    Dim objImg As Image = EsImgCode.ImgCode.Img
                    ' The code stays in the session for the later check, and the physical path is
                    ' kept so that the next image request or a successful check can delete the
                    ' file.
                    Session("ImgCode") = EsImgCode.ImgCode.Code
                    objImg.Save(Server.MapPath("../chart/" & strFName & ".gif"), ImageFormat.Gif)
                    Session("ImgPath") = Server.MapPath("../chart/" & strFName & ".gif")
                    objImg = Nothing
                    objImgCode = Nothing
                    objRtn.Add("isOk", True)
                    objRtn.Add("oImg", "chart/" & strFName & ".gif")
                    rtnStr = ToJson(objRtn, False)
                    Response.Write(rtnStr)
                    Response.Flush()
                    Response.Close()
                Else
                    Dim trueMsg As String


                    ' A non-zero ErrNumber counts as True, so ImgCode's own description is sent;
                    ' otherwise the generic message 00478 is used.
                    If EsImgCode.ImgCode.ErrNumber Then

                        trueMsg = EsImgCode.ImgCode.ErrDescription
                    Else
                        trueMsg = mRm.GetString("00478")

                    End If
                    objImgCode = Nothing
                    subExitPage(False, -2, trueMsg)    '程序调用、操作过程出错
                End If
                End SyncLock
            Catch ex As Exception
                objImgCode = Nothing
                subExitPage(False, -2, ex.Message)
            End Try
        ElseIf intSendType = SendOprType.GetVerity Then
            ' No stored code means none was generated in this session or it was already used by a
            ' successful check; the reply is 480.
            If Session("ImgCode") = Nothing Then
                objImgCode = Nothing
                subExitPage(False, 480, mRm.GetString("00480"))
            Else

                EsImgCode.ImgCode.VerityMode = iVerityMode

                ' The stored code is compared with the trimmed submission under the verify mode
                ' taken from the setting.
                If EsImgCode.ImgCode.GetVerity(Session("ImgCode"), Request.QueryString("sSendVfCode").Trim) = True Then
                    ' A match removes the code, so one image passes only once, and deletes its
                    ' file. A mismatch keeps the code, so the user may retry against the same
                    ' image and gets 481.
                    Session.Remove("ImgCode")
                    objImgCode = Nothing
                    If Not Session("ImgPath") = Nothing Then
                        subDelImgFile(Session("ImgPath"))
                    End If
                    subExitPage(True, 0, "") '0 操作成功
                Else
                    objImgCode = Nothing
                    subExitPage(False, 481, mRm.GetString("00481"))
                End If
            End If
        Else
            subExitPage(False, 485, mRm.GetString("00485"))

        End If

    End Sub

#Region "退出时的操作"
    ''' <summary>
    ''' Builds the {isOk, errNum, errMsg} reply; because the response is closed here, callers return
    ''' right after.
    ''' </summary>
    Private Sub subExitPage(ByVal isOK As Boolean, ByVal errNum As Integer, ByVal errMsg As String)
        Dim objRtn As New Hashtable
        Dim rtnStr As String = "{isOk:false,errNum:-2,errMsg:'error'}"

        objRtn.Add("isOk", isOK)
        objRtn.Add("errNum", errNum)
        objRtn.Add("errMsg", errMsg)
        rtnStr = ToJson(objRtn, False)
        Response.Write(rtnStr)
        Response.Flush()
        Response.Close()
    End Sub

#End Region

#Region "删除验证码图片"
    ''' <summary>
    ''' A missing file is skipped and any error while deleting is ignored, so cleanup never changes
    ''' the reply.
    ''' </summary>
    Private Sub subDelImgFile(ByVal GIFpath As String)
        Try
            Dim f As New FileInfo(GIFpath)
            If f.Exists Then
                f.Delete()
            End If
        Catch ex As Exception

        End Try

    End Sub
#End Region
End Class
