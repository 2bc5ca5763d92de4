Imports System.IO
Imports System.Xml

Public Class FileUpload
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Resource manager taken from application state in Page_Init; its strings become the text of
    ''' client-side feedback messages.
    ''' </summary>
    Public mRm As System.Resources.ResourceManager
    ''' <summary>
    ''' Entry of the session book table chosen by the book key; its RcXml and TpXml hold encrypted
    ''' XML that the insert and delete methods decrypt, change, re-encrypt and store back.
    ''' </summary>
    Private thisBookData As inc.bookData
    ''' <summary>
    ''' Session hashtable of book data keyed by the "k" query value; it is reassigned to Session
    ''' after every change so the update stays in session state.
    ''' </summary>
    Private mhBookDatas As Hashtable
    Private msUrl As String
    Private designerPlaceholderDeclaration As System.Object
    ''' <summary>
    ''' Posted OpType value; it selects the operation in Page_Load and also decides whether
    ''' removePicFromXMl and the other methods work on "pic" or "link" elements.
    ''' </summary>
    Private msOpType As String

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs before Page_Load, so the resource manager and book table are ready when the operation
    ''' methods use them.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此方法调用
        InitializeComponent()
        mRm = Application("RM")
        mhBookDatas = Session("bookDatas")
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码
        If IsPostBack = False Then
            If Not (mRm Is Nothing) Then
                Page.DataBind()
            End If
        End If

        ' Without a connection in session, the client is told to hide the upload dialog and show a
        ' message, and no operation runs.
        If Session("conn") Is Nothing Then
            errWindow.innerScript(Me, "uploadDialog.hide();feedback(""" & mRm.GetString("00272") & """);", "JavaScript", "showMsgClientScript", True, 0)
        Else
            ' On the first request the book key must come from the query string; it is kept in
            ' ViewState because postbacks from the dialog form carry no query string.
            If IsPostBack = False Then
                If Request.QueryString("k") Is Nothing OrElse Request.QueryString("k") = "" Then
                    errWindow.innerScript(Me, "uploadDialog.hide();feedback(""" & mRm.GetString("00272") & """);", "JavaScript", "showMsgClientScript", True, 0)
                    Exit Sub
                Else
                    ViewState("thisBookKey") = Request.QueryString("k")
                End If
            End If
            ' Runs on every request, so each operation works on the book chosen by the key kept in
            ' ViewState.
            thisBookData = mhBookDatas(ViewState("thisBookKey"))
            msOpType = Request.Form("OpType")
            ' Without an OpType the request only renders the dialog.
            If msOpType Is Nothing Then
                Exit Sub
            Else
                If msOpType = "InsertFile" Or msOpType = "InsertImage" Then
                    insertFile()
                ElseIf msOpType = "DeleteFile" Or msOpType = "DeleteImage" Or msOpType = "DeleteLink" Then
                    ' For deletes, the raw form field, when present, replaces the control value
                    ' before deleteFile reads it.
                    If Not Request.Form("ExtraParas") Is Nothing Then ExtraParas.Value = Request.Form("ExtraParas")
                    deleteFile()
                ElseIf msOpType = "InsertLink" Then
                    msUrl = Request.Form("hidUrl")
                    insertLink()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads ExtraParas as "id|sheet-row-col", sends the id, operation and URL back to the client
    ''' through a startup script, then appends a link element to the RC XML. Unlike insertFile, it
    ''' removes no earlier link at the same cell, so each call adds one more element.
    ''' </summary>
    Private Function insertLink() As Boolean
        Dim sToken As String = ExtraParas.Value
        Dim aToken() As String = sToken.Split("|"c)
        Dim clickHandler As String
        Dim sRngAddress As String
        Dim sColPre As String
        Dim rng() As String
        Dim sSheetNo As String
        Dim lCol As Long
        Dim lRow As Long
        Dim sUrl As String
        Dim fldNode As XmlElement
        Dim linksNode As XmlElement
        Dim linkNode As XmlElement
        Dim Err As Boolean
        Dim sTp As String
        Dim thisRoot As XmlElement
        Dim docRCxml As XmlDocument
        Dim docTPxml As XmlDocument
        Dim i As Object
        Dim sFldId As String

        i = aToken(0)
        rng = aToken(1).Split("-"c)
        sSheetNo = rng(0)
        lRow = CLng(rng(1))
        lCol = CLng(rng(2))
        ' The address joins ColCombiner's result for the column with the row; for "L1|0-3-2" the
        ' id is "L1", sheet "0", row 3, column 2.
        sRngAddress = ColCombiner(lCol) & lRow.ToString
        clickHandler = "<script language=""javascript"">"
        sUrl = msUrl
        ' The values pass through jsEncode so that quotes, backslashes or angle brackets cannot
        ' end the string literal or the script block.
        clickHandler += "feedback("""", """ & jsEncode(CStr(i)) & """, """ & jsEncode(msOpType) & """, """ & jsEncode(sUrl) & """);"
        clickHandler += "</script>"
        RegisterStartupScript("upload_notifier", clickHandler)
        Dim sTmp As String
        sTmp = Decrypt(thisBookData.RcXml, esSec_op.RcXml)
        Dim docRC As New XmlDocument
        docRC.LoadXml(sTmp)
        Dim rcRoot As XmlElement = docRC.DocumentElement
        ' The links container is created when missing so that the append below always has a
        ' parent.
        linksNode = CType(rcRoot.SelectSingleNode("links"), XmlElement)
        If linksNode Is Nothing Then
            linksNode = docRC.CreateElement("links")
            rcRoot.AppendChild(linksNode)
        End If
        sTp = Decrypt(thisBookData.TpXml, esSec_op.Tpxml)
        docTPxml = New Xml.XmlDocument
        docTPxml.LoadXml(sTp)
        thisRoot = docTPxml.DocumentElement
        With thisRoot
            ' Finds the field whose sheet is the 1-based sheet and whose r1..r2 and c1..c2 ranges
            ' contain the cell; row 3, column 2 matches r1=1, r2=5, c1=2, c2=2. With no match, fId
            ' gets no value.
            fldNode = CType(.SelectSingleNode("ts/t/f[@sh=" & (CDbl(sSheetNo) + 1) & " and @r1<=" & lRow & " and @r2>=" & lRow & " and @c1<=" & lCol & " and @c2>=" & lCol & "]"), XmlElement)
        End With
        If Not fldNode Is Nothing Then
            sFldId = fldNode.GetAttribute("i")
        End If
        linkNode = docRC.CreateElement("link")
        linksNode.AppendChild(linkNode)
        With linkNode
            .SetAttribute("i", i)
            ' Sheet numbers arrive 0-based and are stored 1-based, so sheet "0" becomes sh="1".
            .SetAttribute("sh", (CDbl(sSheetNo) + 1))
            .SetAttribute("name", i)
            .SetAttribute("rng", sRngAddress)
            .SetAttribute("path", sUrl)
            .SetAttribute("type", "@URL")
            .SetAttribute("fId", sFldId)
            .SetAttribute("display", sUrl)
        End With
        thisBookData.RcXml = Encrypt(rcRoot.OuterXml, esSec_op.RcXml)
        mhBookDatas(ViewState("thisBookKey")) = thisBookData
        Session("bookDatas") = mhBookDatas
    End Function

    ''' <summary>
    ''' Works on "pics" for DeleteImage and on "links" otherwise, removes the entries at the posted
    ''' cell, and saves the RC XML only when something was removed.
    ''' </summary>
    Private Function deleteFile() As Boolean
        Dim ret As Boolean
        Dim feeback As String = "{isOk:false,errNum:-29,errMsg:'error'}"
        Dim sTmp As String
        sTmp = Decrypt(thisBookData.RcXml, esSec_op.RcXml)
        Dim docRC As New XmlDocument
        docRC.LoadXml(sTmp)
        Dim rcRoot As XmlElement = docRC.DocumentElement
        Dim picNode As XmlElement
        If msOpType = "DeleteImage" Then
            picNode = CType(rcRoot.SelectSingleNode("pics"), XmlElement)
        ElseIf msOpType = "DeleteLink" Or msOpType = "DeleteFile" Then
            picNode = CType(rcRoot.SelectSingleNode("links"), XmlElement)
        End If
        If Not (picNode Is Nothing) Then
            Dim sToken As String = ExtraParas.Value
            Dim aToken() As String = sToken.Split("|"c)
            ' The second token holds "sheet-row-col"; the first token is not needed to find the
            ' entry.
            Dim i As String = aToken(1)
            Dim rng() As String
            Dim sRngAddress As String
            Dim sColPre As String
            Dim sSheetNo As String
            Dim lCol As Long
            Dim lRow As Long

            rng = i.Split("-"c)
            sSheetNo = rng(0)
            lRow = CLng(rng(1))
            lCol = CLng(rng(2))
            sColPre = ColCombiner(lCol)
            sRngAddress = sColPre & lRow.ToString

            If Me.removePicFromXMl(picNode, sSheetNo, sRngAddress) Then
                thisBookData.RcXml = Encrypt(rcRoot.OuterXml, esSec_op.RcXml)
                mhBookDatas(ViewState("thisBookKey")) = thisBookData
                Session("bookDatas") = mhBookDatas
            End If
        End If

        ' The reply is {isOk:true} even when no container or match was found. Closing the response
        ' after the flush means the client receives only this JSON.
        Dim bRet As Hashtable = New Hashtable
        bRet.Add("isOk", True)
        feeback = publicCls.toJson(bRet, False)
        Response.Write(feeback)
        Response.Flush()
        Response.Close()
    End Function

    ''' <summary>
    ''' Saves the upload under the chart folder as "&lt;id&gt;_&lt;name&gt;", reports the result
    ''' through a startup script, and returns False before touching any XML if the upload failed. On
    ''' success it replaces any entry at the same cell in pics or links.
    ''' </summary>
    Private Function insertFile() As Boolean
        Dim sToken As String = ExtraParas.Value
        Dim clickHandler As String
        Dim sRngAddress As String
        Dim sColPre As String
        Dim rng() As String
        Dim sSheetNo As String
        Dim lCol As Long
        Dim lRow As Long
        Dim sTmp As String
        Dim sFilePath As String
        Dim fldNode As XmlElement
        Dim picNode As XmlElement
        Dim picr As XmlElement
        Dim Err As Boolean
        Dim sTp As String
        Dim thisRoot As XmlElement
        Dim docRCxml As XmlDocument
        Dim docTPxml As XmlDocument
        Dim i As Object
        Dim sFldId As String
        Dim fileName As String
        Dim filePath As String
        Dim fileExt As String

        i = sToken.Split("|"c)(0)
        rng = ExtraParas.Value.Split("|"c)(1).Split("-"c)
        sSheetNo = rng(0)
        lRow = CLng(rng(1))
        lCol = CLng(rng(2))
        sRngAddress = ColCombiner(lCol) & lRow.ToString

        Err = False
        clickHandler = "<script language=""javascript"">"
        If Not File1.PostedFile Is Nothing AndAlso File1.PostedFile.ContentLength > 0 Then
            Try
                ' The client path is cut at its last backslash, so "C:\docs\a.png" gives "a.png"
                ' and the extension "png". With no dot, InStrRev returns 0 and the whole name
                ' becomes the extension.
                Dim A() As String = Split(File1.PostedFile.FileName, "\")
                fileName = A(A.Length - 1)
                fileExt = Mid(fileName, InStrRev(fileName, ".") + 1)
                ' Prefixing the id keeps names from different cells apart; id "P7" with "a.png"
                ' gives "P7_a.png".
                filePath = i & "_" & fileName
                sFilePath = Server.MapPath("..") & "\chart\" & filePath
                Dim chartDir As String = Path.GetFullPath(Server.MapPath("..") & "\chart\")
                Dim fullFilePath As String = Path.GetFullPath(sFilePath)
                ' The resolved parent folder must equal the chart folder, compared without case,
                ' so names that resolve to another folder are refused before anything is written.
                If String.Compare(Path.GetDirectoryName(fullFilePath) & Path.DirectorySeparatorChar, chartDir, True) <> 0 Then
                    clickHandler += "feedback(""" & mRm.GetString("00270") & """);"
                    Err = True
                ElseIf isServerScriptExt(fullFilePath) Then
                    clickHandler += "feedback(""" & mRm.GetString("00270") & """);"
                    Err = True
                Else
                    File1.PostedFile.SaveAs(fullFilePath)
                    If System.IO.File.Exists(fullFilePath) Then
                        ' When LinkURLEncode is absent or "1", the client receives the
                        ' path-encoded name; any other value sends it unchanged.
                        If System.Configuration.ConfigurationSettings.AppSettings("LinkURLEncode") Is Nothing OrElse System.Configuration.ConfigurationSettings.AppSettings("LinkURLEncode") = "1" Then
                            clickHandler += "feedback("""", """ & jsEncode(Server.UrlPathEncode(filePath)) & """, """ & jsEncode(msOpType) & """,""" & jsEncode(fileName) & """);"
                        Else
                            clickHandler += "feedback("""", """ & jsEncode(filePath) & """, """ & jsEncode(msOpType) & """,""" & jsEncode(fileName) & """);"
                        End If
                    Else
                        clickHandler += "feedback(""" & mRm.GetString("00270") & """);"
                        Err = True
                    End If
                End If
            Catch ex As Exception
                ' Any exception during the save is reported together with its message, and the XML
                ' stays unchanged.
                clickHandler += "feedback(""" & mRm.GetString("00270") & ": " & ex.Message & """);"
                Err = True
            End Try
        Else
            clickHandler += "feedback(""" & mRm.GetString("00270") & """);"
            Err = True
        End If
        clickHandler += "</script>"
        ' insertLink uses the same script key, and only one of them runs per request, so one
        ' feedback script is emitted.
        RegisterStartupScript("upload_notifier", clickHandler)
        If Err Then
            Return False
        End If

        sTmp = Decrypt(thisBookData.RcXml, esSec_op.RcXml)
        Dim docRC As New XmlDocument
        docRC.LoadXml(sTmp)
        Dim rcRoot As XmlElement = docRC.DocumentElement
        If msOpType = "InsertImage" Then
            picNode = CType(rcRoot.SelectSingleNode("pics"), XmlElement)
            If picNode Is Nothing Then
                picNode = docRC.CreateElement("pics")
                rcRoot.AppendChild(picNode)
            End If
        ElseIf msOpType = "InsertFile" Then
            picNode = CType(rcRoot.SelectSingleNode("links"), XmlElement)
            If picNode Is Nothing Then
                picNode = docRC.CreateElement("links")
                rcRoot.AppendChild(picNode)
            End If
        End If

        sTp = Decrypt(thisBookData.TpXml, esSec_op.Tpxml)
        docTPxml = New Xml.XmlDocument
        docTPxml.LoadXml(sTp)
        thisRoot = docTPxml.DocumentElement
        With thisRoot
            fldNode = CType(.SelectSingleNode("ts/t/f[@sh=" & (CDbl(sSheetNo) + 1) & " and @r1<=" & lRow & " and @r2>=" & lRow & " and @c1<=" & lCol & " and @c2>=" & lCol & "]"), XmlElement)
        End With
        If Not fldNode Is Nothing Then
            sFldId = fldNode.GetAttribute("i")
        End If

        If msOpType = "InsertImage" Then
            ' Removing first keeps at most one entry per sheet and cell, so a new upload replaces
            ' the old one.
            Me.removePicFromXMl(picNode, sSheetNo, sRngAddress)
            picr = docRC.CreateElement("pic")
            picNode.AppendChild(picr)
            With picr
                .SetAttribute("i", i)
                .SetAttribute("sh", (CDbl(sSheetNo) + 1))
                .SetAttribute("name", i)
                .SetAttribute("rng", sRngAddress)
                ' The stored path is the one built from MapPath, while the client receives only
                ' the relative name.
                .SetAttribute("path", sFilePath)
                .SetAttribute("type", "." & fileExt)
                .SetAttribute("state", 1)
                .SetAttribute("fId", sFldId)
            End With
        ElseIf msOpType = "InsertFile" Then
            Me.removePicFromXMl(picNode, sSheetNo, sRngAddress)
            picr = docRC.CreateElement("link")
            picNode.AppendChild(picr)
            With picr
                .SetAttribute("i", i)
                .SetAttribute("sh", (CDbl(sSheetNo) + 1))
                .SetAttribute("name", i)
                .SetAttribute("rng", sRngAddress)
                .SetAttribute("path", sFilePath)
                .SetAttribute("type", "." & fileExt)
                .SetAttribute("fId", sFldId)
                .SetAttribute("display", fileName)
            End With
        End If
        thisBookData.RcXml = Encrypt(rcRoot.OuterXml, esSec_op.RcXml)
        mhBookDatas(ViewState("thisBookKey")) = thisBookData
        Session("bookDatas") = mhBookDatas
        Return True
    End Function

    ''' <summary>
    ''' Selects the "pic" children for image operations and the "link" children otherwise, matching
    ''' the 1-based sheet and the address. Sheet "0" with "B3" matches sh='1' and rng='B3'. It
    ''' removes each match and returns True when at least one was found.
    ''' </summary>
    Private Function removePicFromXMl(ByRef Root As XmlElement, ByVal sheetNo As String, ByVal rngAddress As String) As Boolean
        Dim picNodes As XmlNodeList = Root.SelectNodes(IIf(msOpType = "InsertImage" Or msOpType = "DeleteImage", "pic", "link") & "[@sh='" & (CDbl(sheetNo) + 1) & "' and @rng='" & rngAddress & "']")
        Dim pic As XmlElement
        For Each pic In picNodes
            Root.RemoveChild(pic)
        Next
        Return picNodes.Count > 0
    End Function

    ''' <summary>
    ''' Escapes text for a JavaScript string literal inside a script block, and returns "" for
    ''' Nothing. Backslashes are replaced first so later escapes are not doubled; a"b becomes a\"b
    ''' and "&lt;/script&gt;" becomes "\x3c/script\x3e".
    ''' </summary>
    Private Function jsEncode(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return s.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'").Replace("<", "\x3c").Replace(">", "\x3e").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

    Private Function isServerScriptExt(ByVal filePath As String) As Boolean
        ' Trailing dots and spaces are trimmed and the extension is lowercased, so "x.ASPX. " is
        ' checked as ".aspx". Only the last extension counts, so "a.aspx.png" is checked as
        ' ".png".
        Dim ext As String = Path.GetExtension(filePath.TrimEnd("."c, " "c)).ToLower()
        Dim blocked() As String = {".asp", ".aspx", ".asa", ".asax", ".ascx", ".ashx", ".asmx", ".axd", ".cer", ".cdx", ".config", ".cs", ".vb", ".svc", ".soap", ".rem", ".shtml", ".shtm", ".stm", ".cshtml", ".vbhtml", ".xamlx", ".php", ".exe", ".dll", ".bat", ".cmd", ".cgi", ".pl", ".idc", ".htr"}
        Return Array.IndexOf(blocked, ext) >= 0
    End Function
End Class
