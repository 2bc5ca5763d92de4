' Normalises numeric cell text, splits a sort clause into a field and a direction, and expands a
' table inside a template document. expandForm serialises the template and the optional lock area
' to strings and passes them, with any source data, to ESCompiler.Rule.ExpandTableForWeb. It then
' reloads both documents from those strings and finds the table node again. When expandRc is set,
' it first checks whether rows are being inserted at the table's last row, and afterwards adds a
' row to rcRoot through AddRow.
Imports System.Xml


Partial Public Class publicCls

    Public Shared Function RemoveComma(ByRef bookRoot As XmlElement) As Boolean
        Dim nodeCell As XmlElement
        Dim sValue, svl As String
        Dim nodeList As XmlNodeList
            ' Only the text of cells whose field has baseType 1 is changed; if nothing matches,
            ' the function returns False and the document is left as it was.
            nodeList = bookRoot.SelectNodes("sheet/table/cell/text[../fld/@baseType='" & CStr(1) & "']")
        If nodeList.Count = 0 Then Return False
            For Each nodeCell In nodeList
                sValue = nodeCell.InnerText
                If IsNumeric(sValue) Then
                    ' Passing the text through CDbl and back gives its plain form, so under comma
                    ' grouping "1,234.50" becomes "1234.5", which is written to both the value
                    ' attribute and the text.
                    svl = CStr(CDbl(sValue))
                    If Not nodeCell.Attributes("value") Is Nothing Then
                        nodeCell.Attributes("value").Value = svl
                    Else
                        nodeCell.SetAttribute("value", svl)
                    End If
                    nodeCell.InnerText = svl
                End If
            Next
            Return True
    End Function

    Public Shared Function getOrderInfo(ByVal sSort As String, ByRef sOrdByFLd As String, ByRef iOrdBy As Integer) As Boolean
        If sSort = "" Then
            sOrdByFLd = ""
            iOrdBy = 0
            Exit Function
        Else
            ' The field is everything before the first space, so "Name DESC" gives "Name" and 1.
            ' Desc is checked before asc, and text with neither keyword leaves both outputs
            ' unchanged.
            If Not (sSort.ToLower.IndexOf(" desc") = -1 And sSort.ToLower.IndexOf(" asc") = -1) Then
                sOrdByFLd = sSort.Substring(0, sSort.IndexOf(" "))
                If sSort.ToLower.IndexOf(" desc") > -1 Then
                    iOrdBy = 1
                ElseIf sSort.ToLower.IndexOf(" asc") > -1 Then
                    iOrdBy = 0
                End If
            End If
        End If

    End Function
    Public Shared Sub expandForm(ByRef tpRoot As XmlElement, ByRef lockAreaRoot As XmlElement, ByRef tNode As XmlElement, ByVal insertAt As String, _
            ByVal insertRowNum As Integer, ByRef printProp As String, Optional ByVal baseRc As Long = 0, _
            Optional ByVal expandRc As Boolean = False, Optional ByRef rcRoot As System.Xml.XmlElement = Nothing)
        Dim sTp, sLkAr, sRuleData, pUID As String
        Dim lc As Integer
        Dim rule As ESCompiler.Rule
        Dim tNodeRowNum As Integer
        rule = New ESCompiler.Rule
        pUID = tNode.GetAttribute("i")
        sTp = tpRoot.OuterXml
        sLkAr = ""
        If lockAreaRoot IsNot Nothing Then sLkAr = lockAreaRoot.OuterXml
        lc = baseRc
        Dim dataRowAdded As Boolean = False
        Dim oldRowCount, sourceRowCount As Integer
        If expandRc Then
            tNode = tpRoot.SelectSingleNode("ts/t[@i=" & pUID & "]")
            ' When s equals 1, the row range comes from the table node itself; otherwise it comes
            ' from its header row f with hm 0. A range from 3 to 5 gives an oldRowCount of 3.
            If (CType(tNode.GetAttribute("s"), Double) = 1) Or _
                   CType(tNode.GetAttribute("s"), Double) = 1 Then
                tNodeRowNum = tNode.GetAttribute(insertAt & "2")
                oldRowCount = CType(tNode.GetAttribute(insertAt & "2"), Double) - CType(tNode.GetAttribute(insertAt & "1"), Double) + 1
            Else
                Dim dataHeaderRow As XmlElement = tNode.SelectSingleNode("f[@hm=" & "0" & "]")
                tNodeRowNum = dataHeaderRow.GetAttribute(insertAt & "2")
                oldRowCount = CType(dataHeaderRow.GetAttribute(insertAt & "2"), Double) - CType(dataHeaderRow.GetAttribute(insertAt & "1"), Double) + 1
                dataHeaderRow = Nothing
            End If
            ' Source rows are counted only when baseRc is that last row, and rows whose nu is
            ' anything but 0 are skipped; matching counts set dataRowAdded.
            If baseRc = tNodeRowNum Then
                sourceRowCount = rcRoot.SelectNodes("d/t/r[../@i=" & pUID & " and (@nu=0 or not(@nu)) ]").Count
                dataRowAdded = (sourceRowCount = oldRowCount)
            End If
        End If
        sRuleData = ""
        If rcRoot IsNot Nothing Then sRuleData = rcRoot.SelectSingleNode("d").OuterXml
        If Not rule.ExpandTableForWeb(sTp, CType(pUID, Integer), sLkAr, printProp, insertRowNum, insertAt, baseRc, dataRowAdded, sRuleData) Then
        End If
        rule = Nothing
        ' LoadXml replaces the whole document, which detaches every element reference taken
        ' earlier, so tpRoot and tNode must be fetched again.
        tpRoot.OwnerDocument.LoadXml(sTp)
        tpRoot = tpRoot.OwnerDocument.DocumentElement
        tNode = tpRoot.SelectSingleNode("ts/t[@i=" & pUID & "]")
        If sLkAr <> "" Then
            lockAreaRoot.OwnerDocument.LoadXml(sLkAr)
            lockAreaRoot = lockAreaRoot.OwnerDocument.DocumentElement
        End If
        If expandRc Then
            ' baseRc moves past the added data row before AddRow runs.
            If dataRowAdded Then baseRc = baseRc + 1
            AddRow(rcRoot, tNode, pUID, insertAt, baseRc, insertRowNum)
        End If
    End Sub
End Class
