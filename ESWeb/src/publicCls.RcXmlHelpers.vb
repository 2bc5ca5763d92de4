' Shared helpers of publicCls that work on the template (tp) and record (rc) XML trees and on a
' nested value array indexed by sheet, row and column. print_cutSheet prunes sheets and their t
' entries from both trees before printing. makeRcXml_getCellNotInFld copies array values into
' matching template cells. getVal reads one value, optionally reformats small numbers and checks
' its type, recording failures in errSpec.
Option Strict Off
Imports System.Xml

Partial Public Class publicCls

    Enum SortType
        Asc
        Desc
        NoSort
    End Enum

    'in makeTpXml方法から移動
    Private Shared Sub print_cutSheet(ByRef tpRoot As XmlElement, ByRef rcRoot As XmlElement, ByVal sh As Integer)
        Dim ns As XmlNodeList
        Dim n0 As XmlElement
        Dim n1 As XmlElement
        Dim sXpath As String
        Dim no As String

        ''cut unprinted sheet and its referrd
        If sh > -1 Then
            ns = tpRoot.SelectNodes("WebContent/bk/sh[@i!=" & sh & "]")
            If ns.Count > 0 Then
                For Each n0 In ns
                    f_appItemToList(n0.GetAttribute("i"), no, ",")
                Next
            End If
        End If

        ns = tpRoot.SelectNodes("WebContent/bk/sh[@hide=1]")
        If ns.Count > 0 Then
            For Each n0 In ns
                f_appItemToList(n0.GetAttribute("i"), no, ",")
            Next
        End If

        ' If no sheet was collected, no stays Nothing, which VB string comparison treats as equal
        ' to "", so no node is cut.
        If no <> "" Then

            ' Both the list and the attribute are wrapped in commas so that only whole numbers
            ' match: with no = 1,3 the test asks whether ',1,3,' contains ',3,', which holds,
            ' while ',13,' would not match.
            sXpath = "[contains('," & no & ",',concat(',',@sh,','))]"
            ns = tpRoot.SelectNodes("ts/t" & sXpath)
            For Each n0 In ns
                n0.ParentNode.RemoveChild(n0)
                ' Each template t entry that is cut takes the record d/t with the same i along
                ' with it.
                n1 = rcRoot.SelectSingleNode("d/t[@i=" & n0.GetAttribute("i") & "]")
                If Not n1 Is Nothing Then n1.ParentNode.RemoveChild(n1)
            Next

            sXpath = "[contains('," & no & ",',concat(',',@i,','))]"
            ns = tpRoot.SelectNodes("WebContent/bk/sh" & sXpath)
            For Each n0 In ns
                n0.ParentNode.RemoveChild(n0)
            Next

            '2011/08/10 目標シート 2次側の対象シートの汎用帳票項目の制御のため、移動
            ns = tpRoot.SelectNodes("WebContent/cs/cssh" & sXpath)
            For Each n0 In ns
                n0.ParentNode.RemoveChild(n0)
            Next
        End If

        '''''ops are unnessary when printing
        ns = rcRoot.SelectNodes("d/ops")
        ' Record ops nodes are removed whether or not any sheet was cut.
        For Each n0 In ns
            n0.ParentNode.RemoveChild(n0)
        Next
    End Sub


    Public Enum esSec_op
        Tpxml
        RcXml
        LockAreaXml
        printXml
    End Enum

    'in makeTp2Xml方法から移動
    Private Shared Sub makeRcXml_getCellNotInFld(ByRef tpRoot As XmlElement, ByVal arrV As ArrayList, ByVal sh As Integer)
        Dim shNo As Integer
        Dim ns As XmlNodeList
        Dim n As XmlElement
        Dim r As Long
        Dim c As Long
        Dim str As String

        ns = tpRoot.SelectNodes("WebContent/cs/cssh/c[(not(@inf) or @inf=0) and @fs=1 ]")
        For Each n In ns
            ' Sheet i attributes are 1-based while arrV is 0-based, so cssh i=1 reads arrV(0).
            shNo = CDbl(n.ParentNode.Attributes.GetNamedItem("i").InnerText) - 1
            r = n.GetAttribute("r1")
            c = n.GetAttribute("c1")
            str = arrV(shNo)(r)(c) '2013/09/06 Alter CStr→要素数が500より大きい場合に発生するバグを修正。
            n.SetAttribute("v", str)
            n.SetAttribute("txt", str)
        Next

    End Sub

    '2009/07/07 Add Start
    '（DB直読み時の追加時）CachedListの値を直接参照する。
    Private Shared Function getVal(ByVal arrV As ArrayList, ByVal sheetNo As Integer, ByVal r As Long, ByVal c As Long, ByRef hasError As Boolean, ByRef errSheetno As Integer, ByRef errSpec As ArrayList, Optional ByVal needChkDataType As Boolean = False, Optional ByVal bt As Integer = False) As String

        Dim retStr As String
        Dim err As String
        Dim errFlg As Boolean
        Dim hs As Hashtable
        Dim ex As Exception

        '2013/09/06 Alter CStr→要素数が500より大きい場合に発生するバグを修正。
        retStr = arrV(sheetNo)(r)(c)

        ' 2015/06/09 自動計算フラグが0の場合は書式設定の小数点表示された値を取得する処理
        If bt = 1 Then
            If IsNumeric(retStr) Then
                If CDbl(retStr) > 0 And CDbl(retStr) < 1 Then
                    ' This applies only to numeric type 1 and to values strictly between 0 and 1;
                    ' the format keeps up to nine decimals without an exponent, so 1.5E-05 becomes
                    ' 0.000015.
                    retStr = Format(CDbl(retStr), "0.#########")
                End If
            End If
        End If

        If needChkDataType Then
            err = ""
            errFlg = True
            If retStr.Trim <> "" Then
                Select Case bt
                    Case 1 '数値
                        If Not IsNumeric(retStr) Then err = "#"
                    Case 3 '日付
                        If Not IsDate(retStr) Then
                            Try
                                ' A number that is not a date string is accepted as an OLE
                                ' Automation date serial; FromOADate throws for serials out of its
                                ' range, and that is caught and flagged as d, just like
                                ' non-numeric text.
                                If Not (IsNumeric(retStr) AndAlso IsDate(DateTime.FromOADate(CDbl(retStr)))) Then err = "d"
                            Catch ex
                                err = "d"
                            End Try
                        End If
                End Select
                If err <> "" Then
                    ' hasError and errSheetno keep only the first failing sheet, while every
                    ' failure adds a table of sheet, row, column and code to errSpec.
                    If Not hasError Then
                        hasError = True
                        errSheetno = sheetNo
                    End If
                    hs = New Hashtable
                    hs.Add("t", sheetNo)
                    hs.Add("r", r)
                    hs.Add("c", c)
                    hs.Add("err", err)
                    errSpec.Add(hs)
                End If
            End If
        End If
        Return retStr
    End Function

End Class
