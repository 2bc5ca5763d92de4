' Handles a posted worksheet check for one open workbook, chosen by the query key k, and answers
' with a JSON object written straight to the response. Page_Init takes the resource manager from
' application state and the workbook table from session. Page_Load decrypts the book's stored
' record and template XML, runs makeRcXml over the posted data with flags taken from the form,
' then re-encrypts the record XML and stores it back in session. When errors are found, makeErrMsg
' turns the error list into HTML text grouped by sheet. makeErrMsg reads moTpRoot, so Page_Load
' must set it first.
Imports System.Web

Namespace Appfunc
Public Class verify
    Inherits System.Web.UI.Page

    Dim msReturn As String = ""
    ''' <summary>
    ''' Root of the decrypted template XML, set in Page_Load and read by makeErrMsg for sheet names.
    ''' </summary>
    Dim moTpRoot As Xml.XmlElement
    Public mRm As Resources.ResourceManager
    Dim thisBookData As inc.bookData    '有关某打开EXCEL的信息
    Dim thisBookKey As String          '当前打开的key
    Dim mhBookDatas As Hashtable        '所有打开的工作簿的信息

#Region " Web 窗体设计器生成的代码 "
    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 该方法调用是 Web 窗体设计器所必需的。
        '不要使用代码编辑器修改它。
        InitializeComponent()
        '当地语言处理
        mRm = Application("RM")
        If mRm Is Nothing Then
            errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If
        mhBookDatas = Session("bookDatas")
    End Sub
#End Region
    Dim designerPlaceholderDeclaration As Object

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ht As New Hashtable
        Dim Str As String = "{isOk:false,errNum:-2,errMsg:'error'}"

        ' Without a session connection or a non-empty k, the page answers at once with isOk false
        ' and errNum -2 and skips all XML work.
        If Session("conn") Is Nothing OrElse Request.QueryString("k") Is Nothing OrElse Request.QueryString("k") = "" Then
            ht.Add("isOk", False)
            ht.Add("errNum", -2)
            ht.Add("errMsg", mRm.GetString("00272"))            '不能确定当前是在操作哪一本工作簿。
            Str = toJson(ht, False)
            Response.Write(Str)
            Response.Flush()
            Response.Close()
        Else
            thisBookKey = Request.QueryString("k")
            ' An unknown key gets a fresh bookData. IIf evaluates both branches, so a new instance
            ' is built on every call even when the key exists.
            thisBookData = IIf(mhBookDatas(thisBookKey) Is Nothing, New inc.bookData, mhBookDatas(thisBookKey))
            Dim hasError As Boolean = False
            Dim iSheetNo, nErrNum As Integer
            Dim sErrSpec As String = "error"
            Dim arrErrSpec As New ArrayList        '返回的错误信息
            Dim isVerify As Boolean = True      '是否校对
            Dim isFmtVerify As Boolean = True
            Dim arrParams As ArrayList
            iSheetNo = -1
            nErrNum = -1
            Try
                arrParams = inc.mainfunc.joinParamsToArrV(Request.Form("data"), Page, thisBookKey)

                '装入相关XML，并校验是否通过
                Dim oRc As New Xml.XmlDocument
                ' With no resolver, external DTDs and entities in the decrypted XML are not
                ' fetched; the same holds for oTp below.
                oRc.XmlResolver = Nothing
                Dim oRo As Xml.XmlElement
                oRc.LoadXml(decrypt(thisBookData.RcXml, esSec_op.RcXml))
                oRo = oRc.DocumentElement
                Dim oTp As New Xml.XmlDocument
                oTp.XmlResolver = Nothing
                oTp.LoadXml(decrypt(thisBookData.TpXml, esSec_op.Tpxml))
                moTpRoot = oTp.DocumentElement
                ' verify=false turns off both checks. Only when verify is absent does
                ' verifynull=false turn off isVerify alone, so any verify value makes verifynull
                ' ignored.
                If Not Request.Form("verify") Is Nothing Then
                    If Request.Form("verify") = "false" Then isVerify = False : isFmtVerify = False
                ElseIf Not Request.Form("verifynull") Is Nothing Then
                    If Request.Form("verifynull") = "false" Then isVerify = False
                End If
                makeRcXml(arrParams, oRo, moTpRoot, isVerify, isFmtVerify, hasError, iSheetNo, arrErrSpec, False, -1, Nothing)
                ' The record XML left by makeRcXml is encrypted and written back into the session
                ' table, so later requests for the same key see it.
                thisBookData.RcXml = encrypt(oRo.OuterXml, esSec_op.RcXml)
                mhBookDatas(thisBookKey) = thisBookData
                Session("bookDatas") = mhBookDatas
                ' makeRcXml sets hasError when the check finds errors, so isOk is its negation.
                ht.Add("isOk", Not hasError)
                If hasError Then
                    ht.Add("errSheetNo", iSheetNo)
                    ht.Add("errSpec", arrErrSpec)
                    ht.Add("errNum", nErrNum)
                    sErrSpec = makeErrMsg(arrErrSpec)
                    ht.Add("errMsg", sErrSpec)
                End If
                Str = toJson(ht, False)
            Catch ex As Exception
                Dim eht As New Hashtable
                eht.Add("isOk", False)
                eht.Add("errNum", -2)
                eht.Add("errMsg", ex.Message)
                Str = toJson(eht, False)
            Finally
                Response.Write(Str)
                Response.Flush()
                Response.Close()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Builds the error text. Items with a pp entry are global messages; the rest are cell
    ''' references grouped by sheet number t and by their err type. For t=0 with err "*" at two
    ''' cells, the bucket becomes ",a,b" (a and b being CellCombiner results). It then prints as
    ''' "a,b" followed by resource 00415, under the name of the template sheet with i=1.
    ''' </summary>
    Private Function makeErrMsg(ByVal arrErrSpec) As String
        If arrErrSpec Is Nothing Then Return ("error")
        Dim errItem As Hashtable
        Dim thisSheet As Hashtable
        Dim hte As IEnumerator
        Dim en As Object
        Dim st As String = ""
        Dim errsheet As Xml.XmlElement
        ' A non-ArrayList input yields an empty string rather than "error".
        If arrErrSpec.GetType.Name.ToLower <> "arraylist" Then Return (st)

        '生成提示信息
        '全局
        Dim globalmsg As String = ""
        Dim sheetnos As New Hashtable
        Dim preSheetNo As Integer
        Dim err1 As String = ""
        hte = arrErrSpec.GetEnumerator
        While hte.MoveNext
            errItem = hte.Current
            preSheetNo = errItem.Item("t")
            If errItem.ContainsKey("pp") Then
                err1 = errItem.Item("pp")
                ' IndexOf skips a message already contained in the text, including one that is
                ' only a substring of an earlier message.
                If globalmsg.IndexOf(err1) < 0 Then globalmsg = globalmsg & err1 & vbCrLf
            Else
                If sheetnos.ContainsKey(preSheetNo.ToString) Then
                    thisSheet = sheetnos.Item(preSheetNo.ToString)
                Else
                    ' Each new sheet starts with empty buckets for the three err types printed
                    ' below; an err value outside them adds a key that is never printed.
                    thisSheet = New Hashtable
                    'message
                    thisSheet.Add("*", "")
                    'warning
                    thisSheet.Add("#", "")
                    'order
                    thisSheet.Add("d", "")
                    sheetnos.Add(preSheetNo.ToString, thisSheet)
                End If
                ' Each cell is prefixed with a comma; the Substring(1) calls below drop the
                ' leading one.
                thisSheet.Item(errItem.Item("err")) &= "," & CellCombiner(errItem.Item("r"), errItem.Item("c"))
            End If
        End While
        ' Global messages come first, then one block per sheet; Hashtable enumeration gives the
        ' sheets no fixed order.
        If globalmsg <> "" Then st = vbCrLf & Space(2) & globalmsg & vbCrLf
        hte = sheetnos.GetEnumerator
        Dim bk As Xml.XmlElement = moTpRoot.SelectSingleNode("WebContent/bk")
        While hte.MoveNext
            en = hte.Current
            ' Sheet numbers in the error items are zero-based while the template's i attribute is
            ' one-based, hence the +1.
            errsheet = bk.SelectSingleNode("sh[@i=" & CInt(en.key) + 1 & "]")
            st &= vbCrLf & Space(2) & rmFunc1(mRm.GetString("00414"), errsheet.GetAttribute("n")) & vbCrLf
            thisSheet = en.value
            If thisSheet("*") <> "" Then
                st &= Space(6) & thisSheet("*").Substring(1) & Space(1) & mRm.GetString("00415") & vbCrLf
            End If
            If thisSheet("#") <> "" Then
                st &= Space(6) & thisSheet("#").Substring(1) & Space(1) & mRm.GetString("00416") & vbCrLf
            End If
            If thisSheet("d") <> "" Then
                st &= Space(6) & thisSheet("d").Substring(1) & Space(1) & mRm.GetString("00417") & vbCrLf
            End If
        End While
        ' Encoding comes first so the added <br> and &nbsp; stay markup; &nbsp; keeps the two- and
        ' six-space indents.
        Return (HttpUtility.HtmlEncode(st).Replace(vbCrLf, "<br>").Replace(" ", "&nbsp;"))
    End Function
End Class
End Namespace
