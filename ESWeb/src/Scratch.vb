' Shows a popup tree picker that fills one cell of a book and lets the user pick a value or, if
' allowed, type one. Page_Load reads the query string and loads the tree definition with
' ESData.ESTree. For a filtered SQL source, it rewrites the SQL through getParasD, GetVar and
' Apply2, then fetches the tree XML. buildTree turns the flat key/parent rows into a hashtable of
' nodeValue, and showTree renders it from the "" root. moTpRoot and the cell position r, c must be
' set before getParasD and getSpecAttForPopupTree read them.
Option Strict Off
Option Explicit On
Imports adodb
Imports System.Xml
Imports Microsoft.VisualBasic.DateAndTime

Public Class Scratch
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Taken from Application("RM") in Page_Init; Page_Load only data-binds when it was found.
    ''' </summary>
    Public mRm As Resources.ResourceManager

    Protected WithEvents txtOldValue As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnOK As System.Web.UI.WebControls.Button
    Protected WithEvents tvTreeView As Microsoft.Web.UI.WebControls.TreeView

    ''' <summary>
    ''' Connection info from the session; Page_Init substitutes a new connInfo when the session has
    ''' none.
    ''' </summary>
    Dim thisConn As ESWeb.inc.connInfo
    ''' <summary>
    ''' Book data looked up in the session's bookDatas table by the key kept in ViewState; it
    ''' supplies the encrypted template XML.
    ''' </summary>
    Dim thisBookData As ESWeb.inc.bookData
    Dim mhBookDatas As System.Collections.Hashtable
    Dim msValue As String

    ''' <summary>
    ''' Tree XML returned by GetTree; each child of its root carries key and fkey attributes and its
    ''' display text.
    ''' </summary>
    Dim msTreeXML As String
    Dim msTreeName As String
    Dim msRtfId As String = ""
    Dim msParas As String = ""
    Dim msTaskName As String = ""
    ''' <summary>
    ''' Copied from the tree definition; they decide which nodes get checkboxes in showTree and are
    ''' passed to the client initTree call.
    ''' </summary>
    Dim bIsMultiSel As Boolean = False
    Dim bIsLeafOnly As Boolean = True

    ''' <summary>
    ''' Decrypted book template; moTpRoot is set in Page_Load before getParasD and
    ''' getSpecAttForPopupTree query it.
    ''' </summary>
    Dim moTpXml As New XmlDocument()
    Dim moTpRoot As XmlElement

    ''' <summary>
    ''' Used only as the element factory for the parameter XML built by getParasD.
    ''' </summary>
    Dim moRcXml As New XmlDocument
    ''' <summary>
    ''' Row and column of the cell being filled, read from the query string; getSpecAttForPopupTree
    ''' subtracts them from the range end.
    ''' </summary>
    Dim r As Long, c As Long

    ''' <summary>
    ''' One tree node: parent key, child keys in the order they were added, and display text. Being
    ''' a structure, it comes out of a Hashtable as a copy, so changes must be stored back.
    ''' </summary>
    Structure nodeValue
        Dim parent As String
        Dim children() As String
        Dim text As String
    End Structure

    Protected WithEvents TextBox1 As System.Web.UI.WebControls.TextBox

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面这行。
        InitializeComponent()
        mRm = Application("RM")
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If
        thisConn = IIf(Session("conn") Is Nothing, New inc.connInfo(), Session("conn"))

        mhBookDatas = Session("bookDatas")

        btnOK.Text = mRm.GetString("00098")
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not mRm Is Nothing Then
            Page.DataBind()
        End If

        ' Page_Init falls back to an empty connInfo, but Page_Load still stops here when the
        ' session has no connection.
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
            Exit Sub
        End If

        If Not IsPostBack Then
            If Request.QueryString("k") Is Nothing OrElse Request.QueryString("k") = "" Then
                errWindow.errDebug(Me, PridaLio.errCode.DbConNotFound, mRm.GetString("00272"), True)
                Exit Sub
            End If
            ' Postbacks read the book key from ViewState instead of the query string.
            ViewState("thisBookKey") = Request.QueryString("k")
        End If
        thisBookData = IIf(mhBookDatas(ViewState("thisBookKey")) Is Nothing, New inc.bookData, mhBookDatas(ViewState("thisBookKey")))

        msValue = Request.QueryString("value")
        ' The text box is filled only on the first request so that user edits survive postbacks;
        ' txtOldValue is refreshed every time with the passed value.
        If Not IsPostBack Then
            TextBox1.Text = msValue
        End If
        txtOldValue.Value = msValue

        msTreeName = Request.QueryString("treename")
        msRtfId = Request.QueryString("id")
        msParas = Request.QueryString("paras")
        msTaskName = Request.QueryString("taskname")
        r = CLng(Request.QueryString("r"))
        c = CLng(Request.QueryString("c"))

        ' ohash maps key to nodeValue; cHash records every key seen as a row; chashUL and alUL
        ' record each parent key once, with alUL keeping first-seen order.
        Dim ohash As New System.Collections.Hashtable()
        Dim cHash As New System.Collections.Hashtable()
        Dim chashUL As New System.Collections.Hashtable()
        Dim alUL As New ArrayList()

        Dim oTree As ESData.ESTree
        Dim lTreeRight As Integer
        Dim lFillStyle As Integer = 0
        Dim iIsSeparateFill As Integer = 0
        Dim lMaxSelNum As Long = 0
        Dim sDescFilter As String = ""

        Dim sKey As String
        Dim sFKey As String
        Dim sChildren() As String
        Dim sText As String
        Dim sXML As String
        oTree = New ESData.ESTree
        oTree.Connect(thisConn.Server, thisConn.DBName)
        ' GetOne loads the definition of the named tree for this cell id; failure shows the error
        ' and runs client-side doCancel.
        If Not oTree.GetOne(msTreeName, msRtfId) Then
            ' Subtracting vbObjectError turns a COM-style error number into the component's own code,
            ' e.g. &H80040005 becomes 5.
            errWindow.errDebug(Me, oTree.errNumber - vbObjectError, oTree.errDescription, True)
            oTree = Nothing
            doCancel()
            Exit Sub
        End If
        sXML = publicCls.Decrypt(thisBookData.TpXml, publicCls.esSec_op.Tpxml)
        moTpXml.LoadXml(sXML)
        moTpRoot = moTpXml.DocumentElement

        ' A tree that allows input makes the text box editable.
        lTreeRight = IIf(oTree.inputallowed, 1, 0)
        bIsMultiSel = oTree.multiSelect
        bIsLeafOnly = oTree.leafOnly

        Dim mySql As String
        ' Only an SQL source with a dynamic filter is rewritten; for other source types mySql is
        ' still Nothing when GetTree is called.
        If oTree.dsType = 1 Then 'sql
            mySql = oTree.mySql            '树的数据源
            If oTree.hasFilter Then      '是否有动态数据源（tfilter）
                Dim sParaXML As String = getParasD()
                Dim oXMLDoc As New MSXML2.DOMDocument26
                Dim oElem As MSXML2.IXMLDOMElement
                ' getParasD returns at least an empty d element, so oElem is normally set here.
                If sParaXML.Length > 0 Then
                    oXMLDoc.loadXML(sParaXML)
                    oElem = oXMLDoc.documentElement
                End If
                oXMLDoc = Nothing
                Dim oPubFunc As New ESCompiler.RulePubFunc()
                oPubFunc.Connect(thisConn.Server, thisConn.DBName)
                Dim sVarXML As String
                If Not oPubFunc.GetVar(thisConn.UserId, oTree.bookVars, oElem, sVarXML, Nothing, _
                        msTaskName, 0, 0, 0, Nothing) Then
                    errWindow.errDebug(Me, oPubFunc.errNumber - vbObjectError, oPubFunc.errDescription, True)
                    oTree = Nothing
                    doCancel()
                    Exit Sub
                End If
                Dim ru As New ESCompiler.Rule()
                ru.Connect(thisConn.Server, thisConn.DBName)
                ' Apply2 gets the resolved variable XML and the tree SQL; any error it reports
                ' stops the page.
                ru.Apply2(sVarXML, mySql, oTree.bookVars, Nothing, 6)

                If ru.errNumber <> 0 Then
                    errWindow.errDebug(Me, ru.errNumber - vbObjectError, ru.errDescription, True)
                    oTree = Nothing
                    doCancel()
                    Exit Sub
                End If
            End If
        End If

        If Not oTree.GetTree(mySql, msTreeXML) Then
            errWindow.errDebug(Me, oTree.errNumber - vbObjectError, oTree.errDescription, True)
            oTree = Nothing
            doCancel()
            Exit Sub
        End If

        TextBox1.ReadOnly = (lTreeRight = 0)

        ' When the tree is not multi-select, the ByRef outputs keep their defaults of 0 and "".
        getSpecAttForPopupTree(oTree, lFillStyle, iIsSeparateFill, lMaxSelNum, sDescFilter)

        Dim sSpecAttScript As String = ""
        ' With leaf-only single-select and default settings the script is
        ' initTree(true,false,0,0,0,'').
        sSpecAttScript = "<SCRIPT LANGUAGE=javascript>"
        sSpecAttScript &= " initTree(" & bIsLeafOnly.ToString.ToLower & "," & bIsMultiSel.ToString.ToLower
        sSpecAttScript &= "," & lFillStyle.ToString
        sSpecAttScript &= "," & iIsSeparateFill
        sSpecAttScript &= "," & lMaxSelNum.ToString
        sSpecAttScript &= ",'" & sDescFilter.ToString & "'"
        sSpecAttScript &= ");"
        sSpecAttScript &= "</SCRIPT>"
        Page.RegisterStartupScript("initScript", sSpecAttScript)

        ' An empty tree result clears the text box and disables OK, and nothing is rendered.
        If msTreeXML = "" Then
            TextBox1.Text = ""
            btnOK.Enabled = False
            Exit Sub
        End If

        Dim oDoc As New XmlDocument
        oDoc.LoadXml(msTreeXML)
        Dim oRoot As XmlElement
        oRoot = oDoc.DocumentElement

        Dim oNodel As XmlElement

        ' Rows with an empty key, or whose key equals its parent key, are skipped because they
        ' cannot be placed in the tree.
        For Each oNodel In oRoot.ChildNodes
            sKey = oNodel.GetAttribute("key").Trim
            sFKey = oNodel.GetAttribute("fkey").Trim
            sText = oNodel.InnerText.Trim
            If sKey Is Nothing Or sKey.Equals("") Then
                Continue For
            End If

            If sKey.Equals(sFKey) Then
                Continue For
            End If

            buildTree(ohash, sKey, sFKey, sText)
            ' If a key repeats, cHash keeps the parent from its first row.
            If Not cHash.ContainsKey(sKey) Then
                cHash.Add(sKey, sFKey)
            End If
            If sFKey <> "" And Not chashUL.ContainsKey(sFKey) Then
                chashUL.Add(sFKey, sKey)
                alUL.Add(sFKey)
            End If
        Next

        ' Parents that never appear as a row become top-level nodes under "" with the key as their
        ' text. Example: rows A(fkey X) and B(fkey A) give X, which is not in cHash, so
        ' buildTree(X, "", X) is called.
        For Each Key As String In alUL.ToArray
            sFKey = Key
            If Not cHash.ContainsKey(sFKey) Then
                buildTree(ohash, sFKey, "", sFKey)
            End If
        Next

        Dim oNodeV As nodeValue
        ' The "" entry is the synthetic root; its children are the top-level nodes.
        oNodeV = IIf(ohash("") Is Nothing, New nodeValue, ohash(""))
        sChildren = oNodeV.children
        If Not sChildren Is Nothing Then
            For Each sChild As String In sChildren
                showTree(tvTreeView.Nodes, ohash, sChild)
            Next
        End If
    End Sub

    '获取特殊属性
    Private Sub getSpecAttForPopupTree(ByVal oTree As ESData.ESTree, ByRef fillStyle As Integer, _
            ByRef isSeparateFill As Integer, ByRef maxSelNum As Long, ByRef desc As String)

        If Not oTree.multiSelect Then
            Exit Sub
        End If
        Dim oNode As XmlElement
        ' Finds the template field whose i attribute is this cell id.
        oNode = moTpRoot.SelectSingleNode("ts/t/f[@i=" & xpathLiteral(msRtfId) & "]")
        If oNode Is Nothing Then
            Exit Sub
        End If
        If Not oNode.Attributes("sf") Is Nothing Then
            ' sf marks a separate fill; when it is absent or 0 the fill settings stay 0.
            isSeparateFill = CInt(oNode.GetAttribute("sf"))
        End If
        If isSeparateFill = 0 Then
            Exit Sub
        End If
        ' Fill style comes from the parent table's s attribute; style 3 takes its value from the
        ' field's hm attribute, and an hm of 0 means no fill.
        fillStyle = CInt(oNode.ParentNode.Attributes.GetNamedItem("s").Value)
        If fillStyle = 3 Then
            If CDbl(oNode.GetAttribute("hm")) = 0 Then
                fillStyle = 0
            Else
                fillStyle = oNode.GetAttribute("hm")
            End If
        End If

        Select Case fillStyle
            Case 1 '纵向
                ' Vertical fill counts rows left in the range: r2=10 and r=4 give 10-4+1 = 7
                ' selectable items.
                maxSelNum = CLng(CDbl(oNode.GetAttribute("r2")) - r + 1)
            Case 2 '横向
                maxSelNum = CLng(CDbl(oNode.GetAttribute("c2")) - c + 1)
            Case Else
                maxSelNum = 0
        End Select

        ' Localized description built from message 00424 and the count; it becomes the last
        ' initTree argument.
        desc = publicCls.rmFunc(mRm.GetString("00424"), maxSelNum.ToString)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Builds the filter parameter XML: d holds one t element per template table, r elements
    ''' numbered by n, and f elements with the field id, s, bt and value. Ids in tpara are paired by
    ''' position with the comma-separated paras values, and a colon splits a value across rows.
    ''' Example: tpara "p1,p2" with paras "a:b,c" gives a, then b in row 2, plus c in row 1.
    ''' </summary>
    Private Function getParasD() As String
        Dim aF

        Dim [iF] As Integer
        Dim ARPara As XmlElement

        Dim uR

        Dim [oR] As XmlElement
        Dim oRc As XmlElement = moRcXml.CreateElement("d")
        Dim sTp As String
        Dim sSetc As String
        Dim sValue As String
        Dim oNode As XmlElement
        Dim oRowX As XmlElement
        Dim oCellAddr As XmlElement
        oNode = moTpRoot.SelectSingleNode("ts/t/f[@i=" & xpathLiteral(msRtfId) & "]")
        ' Without a tpara attribute the cell has no parameters and the empty d element is
        ' returned.
        If oNode.Attributes("tpara") Is Nothing Then
            getParasD = oRc.OuterXml
            Exit Function
            '参数设置
        End If

        sTp = oNode.GetAttribute("tpara")
        If sTp.Trim = "" Then
            getParasD = oRc.OuterXml
            Exit Function
            '无参数设置
        End If
        aF = Split(sTp, ",")
        uR = Split(msParas, ",")
        For [iF] = 0 To UBound(aF)
            sSetc = aF([iF])
            ARPara = moTpRoot.SelectSingleNode("ts/t/f[@i=" & xpathLiteral(sSetc) & "]")

            oNode = ARPara.ParentNode
            sTp = oNode.GetAttribute("i")
            oRowX = oRc.SelectSingleNode("t[@i=" & xpathLiteral(sTp) & "]")
            ' Each table gets one t element, created the first time with one row r n=1. Later
            ' parameters of the same table start again at that first row.
            If oRowX Is Nothing Then
                oRowX = moRcXml.CreateElement("t")
                oRc.AppendChild(oRowX)
                oRowX.SetAttribute("i", sTp)

                oRowX.SetAttribute("rn", 1)
                oRowX.SetAttribute("rn1", 1)
                oRowX.SetAttribute("rn2", 1)

                [oR] = moRcXml.CreateElement("r")
                oRowX.AppendChild([oR])
                [oR].SetAttribute("n", 1)
            Else
                [oR] = oRowX.ChildNodes(0)
            End If

            ' Missing trailing values in paras become empty strings.
            If IsArray(uR) AndAlso [iF] <= UBound(uR) Then
                sValue = uR([iF])
            Else
                sValue = ""
            End If
            If sValue.IndexOf(":") > 0 Then
                Dim ArrF As String()
                ArrF = sValue.Split(":")
                Dim i As Long
                For i = 0 To UBound(ArrF)
                    If i > 0 Then
                        ' Rows are created only when a multi-value parameter needs more than
                        ' already exist, so parameters of one table share rows by index.
                        If i + 1 > oRowX.ChildNodes.Count Then
                            [oR] = moRcXml.CreateElement("r")
                            oRowX.AppendChild([oR])
                            [oR].SetAttribute("n", i + 1)
                        Else
                            [oR] = oRowX.ChildNodes(i)
                        End If
                    End If
                    oCellAddr = moRcXml.CreateElement("f")
                    [oR].AppendChild(oCellAddr)
                    With oCellAddr
                        .SetAttribute("i", ARPara.GetAttribute("i"))
                        ' A style of -1 is written as 0.
                        .SetAttribute("s", IIf(ARPara.GetAttribute("s") = -1, 0, ARPara.GetAttribute("s")))
                        .SetAttribute("bt", ARPara.GetAttribute("bt"))
                        .SetAttribute("v", ArrF(i))
                    End With
                Next
                ' rn records the row count of the last multi-value parameter for that table.
                oRowX.SetAttribute("rn", ArrF.Length)
            Else
                oCellAddr = moRcXml.CreateElement("f")
                [oR].AppendChild(oCellAddr)
                With oCellAddr
                    .SetAttribute("i", ARPara.GetAttribute("i"))
                    .SetAttribute("s", IIf(ARPara.GetAttribute("s") = -1, 0, ARPara.GetAttribute("s")))
                    .SetAttribute("bt", ARPara.GetAttribute("bt"))
                    .SetAttribute("v", sValue)
                End With
            End If
        Next
        getParasD = oRc.OuterXml
    End Function

    ''' <summary>
    ''' Quotes a value for XPath using whichever quote it lacks. A value with both quotes, such as
    ''' a'b"c, becomes concat('a',"'",'b"c').
    ''' </summary>
    Friend Shared Function xpathLiteral(ByVal sValue As String) As String
        If sValue Is Nothing Then Return "''"
        If sValue.IndexOf("'"c) < 0 Then Return "'" & sValue & "'"
        If sValue.IndexOf(""""c) < 0 Then Return """" & sValue & """"
        Return "concat('" & sValue.Replace("'", "',""'"",'") & "')"
    End Function


    ''' <summary>
    ''' Adds one row to the hashtable: both keys get an entry if missing, the child gets its parent
    ''' and text, and its key is appended to the parent's children.
    ''' </summary>
    Private Sub buildTree(ByRef oHash As System.Collections.Hashtable, ByVal sKey As String, ByVal sFKey As String, ByVal sText As String)
        Dim oNodeV As nodeValue
        Dim sNodeV As nodeValue
        Dim snode As nodeValue
        If sKey.Equals(sFKey) Then
            Exit Sub
        End If
        If Not oHash.ContainsKey(sKey) Then
            oHash.Add(sKey, oNodeV)
        End If
        If Not oHash.ContainsKey(sFKey) Then
            oHash.Add(sFKey, oNodeV)
        End If

        sNodeV = oHash(sKey)
        sNodeV.parent = sFKey
        sNodeV.text = sText

        ' Both structures are copies; the changes take effect only when they are stored back into
        ' the hashtable at the end.
        snode = IIf(oHash(sFKey) Is Nothing, New nodeValue, oHash(sFKey))
        If snode.children Is Nothing Then
            snode.children = New String(0) {}
        Else
            ' Grows the children array by one so the new key is placed in the last slot.
            ReDim Preserve snode.children(UBound(snode.children) + 1)
        End If
        snode.children(UBound(snode.children)) = sKey

        oHash(sKey) = sNodeV
        oHash(sFKey) = snode


    End Sub

    ''' <summary>
    ''' Recursively adds the node for oRootKey and its subtree to the given collection, using the
    ''' key as node ID. In multi-select mode every node gets a checkbox when leaf-only is off, and
    ''' only leaves get one when it is on.
    ''' </summary>
    Sub showTree(ByVal nodes As Microsoft.Web.UI.WebControls.TreeNodeCollection, ByRef oNodes As System.Collections.Hashtable, ByVal oRootKey As String)
        If Not oNodes.ContainsKey(oRootKey) Then
            Exit Sub
        End If
        Dim oTreeNode As New Microsoft.Web.UI.WebControls.TreeNode()
        Dim oNode As nodeValue
        oNode = IIf(oNodes(oRootKey) Is Nothing, New nodeValue, oNodes(oRootKey))
        oTreeNode.Text = oNode.text
        oTreeNode.ID = oRootKey
        nodes.Add(oTreeNode)
        If Not bIsLeafOnly And bIsMultiSel Then
            oTreeNode.CheckBox = True
        End If
        If oNode.children Is Nothing Then
            oTreeNode.Type = "leaf"
            If bIsMultiSel Then
                oTreeNode.CheckBox = True
            End If
        Else
            oTreeNode.Type = "nonleaf"
            For Each sleaf As String In oNode.children
                showTree(oTreeNode.Nodes, oNodes, sleaf)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs the client-side doCancel function through errWindow.innerScript; Page_Load calls it
    ''' after every load failure it reports.
    ''' </summary>
    Public Sub doCancel()
        errWindow.innerScript(Me, "doCancel();", "JavaScript", "doCancel", False, 1)
    End Sub

End Class
