' Formats values for display from the attributes of an XML node, builds client-side print
' settings, and checks in items held in session when a user leaves a book. getVal_old picks a
' number, percent or date format from the node and uses getDbnum1 to spell dates and times with
' resource-string numerals. setPrintProp turns per-sheet page properties into a global `printing`
' object through toJson. setPrintSet1 adds assignments to that object as a startup script, and it
' is skipped once setPrintProp has registered the "setPrint" block. checkInAtLeave reads the
' connection and book data from session and hands them to checkInBook. f_appItemToList and
' makeGrpFilter build separator-joined lists and chained group filters.
Imports System.Web.UI
Imports System.Web
Imports System.Xml
Imports System.Text
Imports ESWeb.inc.chart
Imports standard_report
Imports System.Drawing

Partial Public Class publicCls

    ''' <summary>
    ''' The type attribute t picks the format. sTxt is assigned only when sV parses as that type, so
    ''' otherwise the caller's sTxt is kept. For t=1, sV itself is replaced by the rounded value. A
    ''' missing t yields an empty string, which CInt rejects.
    ''' </summary>
    Public Shared Sub getVal_old(ByVal rm As System.Resources.ResourceManager, ByVal oNode As xmlElement, ByRef sV As String, ByRef sTxt As String)
        Dim d As Integer
        Dim c As Integer = 0
        Dim sf As Integer = 0
        Dim ns() As String
        Dim nfl, f, mark As String
        Dim t As Integer
        'display point = |
        mark = ""
        f = sV
        t = CInt(oNode.GetAttribute("t"))
        ' A t of 0 means no formatting, so sV and sTxt come back unchanged.
        If t = 0 Then GoTo getvale

        '1: number
        If t = 1 Then
            '1.1 = decimal place

            If IsNumeric(sV) Then
                If Not oNode.Attributes.GetNamedItem("d") Is Nothing Then
                    c = CInt(oNode.GetAttribute("d"))
                End If
                '2000.6.7 : added to support store/view format use same format
                If Not oNode.Attributes.GetNamedItem("c") Is Nothing Then
                    sf = CInt(oNode.GetAttribute("c"))
                End If
                If Not oNode.Attributes.GetNamedItem("m") Is Nothing Then
                    mark = oNode.GetAttribute("m")
                End If
                ' Math.Round rounds half to even, so with d=0 a value of 2.5 gives 2. For
                ' "1234.567" with d=2, c=1 gives "N2" and "1,234.57" with culture grouping, while
                ' the default "F2" gives "1234.57". Any m attribute is prefixed to the text.
                sV = Math.Round(CDbl(sV), c)
                If sf = 1 Then
                    sTxt = CDbl(sV).ToString("N" & CStr(c))
                Else
                    sTxt = CDbl(sV).ToString("F" & CStr(c))
                End If
                If mark <> "" Then
                    sTxt = mark + "" + sTxt
                End If
            End If
        ElseIf t = 2 Then
            If IsNumeric(sV) Then
                If Not oNode.Attributes.GetNamedItem("d") Is Nothing Then
                    c = CInt(oNode.GetAttribute("d"))
                End If
                ' The "p" format multiplies by 100, so 0.125 with d=1 shows about 12.5 with the
                ' culture's percent sign.
                sTxt = CDbl(sV).ToString("p" & CStr(c))
            End If
        ElseIf t = 3 Then
            If IsDate(sV) Then
                ' Attribute s holds the style code and attribute nfl holds the pattern. For d
                ' styles, every m becomes M because .NET reads m as minutes; d10 and d11 then turn
                ' "h:MM" back into minutes.
                nfl = oNode.GetAttribute("s")
                f = oNode.GetAttribute("nfl")
                If Left(nfl, 1) = "d" Then f = Replace(f, "m", "M")

                ' d1 to d3, t9 and t10 are assembled from spelled numerals and resource
                ' separators. d7 gives the weekday name and d8 the last character of the
                ' abbreviated name. The other styles apply the adjusted pattern, and any unknown
                ' code falls back to the short date.
                Select Case nfl
                    Case "d1"
                        ' The year is passed with hasUnit False, so 2024 becomes four digit
                        ' numerals with no place units. Month and day keep their units.
                        sTxt = getDbnum1(rm, Year(CDate(sV)), False) + rm.GetString("00248") + getDbnum1(rm, Month(CDate(sV)), True) + rm.GetString("00249") + getDbnum1(rm, Day(CDate(sV)), True) + rm.GetString("00250")
                    Case "d2"
                        sTxt = getDbnum1(rm, Year(CDate(sV)), False) + rm.GetString("00248") + getDbnum1(rm, Month(CDate(sV)), True) + rm.GetString("00249")
                    Case "d3"
                        sTxt = getDbnum1(rm, Month(CDate(sV)), True) + rm.GetString("00249") + getDbnum1(rm, Day(CDate(sV)), True) + rm.GetString("00250")
                    Case "d4"
                        sTxt = Format(CDate(sV), f)
                    Case "d5"
                        sTxt = Format(CDate(sV), f)
                    Case "d6"
                        sTxt = Format(CDate(sV), f)
                    Case "d7"
                        sTxt = Weekday(CDate(sV), vbSunday)
                        sTxt = WeekdayName(CInt(sTxt))
                    Case "d8"
                        sTxt = Weekday(CDate(sV), vbSunday)
                        sTxt = Right(WeekdayName(CInt(sTxt), True), 1)
                    Case "d9"
                        sTxt = Format(CDate(sV), f)
                    Case "d10"
                        f = Replace(f, "h:MM AM/PM", "h:mm tt")
                        sTxt = Format(CDate(sV), f)
                    Case "d11"
                        f = Replace(f, "h:MM", "H:mm")
                        sTxt = Format(CDate(sV), f)
                    Case "d12"
                        sTxt = Format(CDate(sV), f)
                    Case "d13"
                        sTxt = Format(CDate(sV), f)
                    Case "d14"
                        sTxt = Format(CDate(sV), f)
                    Case "d15"
                        sTxt = Format(CDate(sV), f)
                    Case "d16"
                        sTxt = Format(CDate(sV), f)
                    Case "d17"
                        sTxt = Format(CDate(sV), f)
                    Case "d18"
                        sTxt = Format(CDate(sV), f)
                    Case "d19"
                        sTxt = Format(CDate(sV), f)
                    Case "d20"
                        sTxt = Format(CDate(sV), f)
                    Case "d21"
                        sTxt = Format(CDate(sV), f)
                    Case "d22"
                        sTxt = Format(CDate(sV), f)
                    Case "t1"
                        ' Replacing h with H switches the pattern to a 24-hour clock. The t2 and
                        ' t4 styles instead swap the stored "AM/PM" marker for the .NET designator
                        ' tt.
                        f = Replace(f, "h", "H")
                        sTxt = Format(CDate(sV), f)
                    Case "t2"
                        f = Replace(f, "AM/PM", "tt")
                        sTxt = Format(CDate(sV), f)
                    Case "t3"
                        f = Replace(f, "h", "H")
                        sTxt = Format(CDate(sV), f)
                    Case "t4"
                        f = Replace(f, "AM/PM", "tt")
                        sTxt = Format(CDate(sV), f)
                    Case "t5"
                        f = Replace(f, "h", "H")
                        sTxt = Format(CDate(sV), f)
                    Case "t6"
                        f = Replace(f, "h", "H")
                        sTxt = Format(CDate(sV), f)
                    Case "t7"
                        f = Replace(f, rm.GetString("00269"), "tt")
                        sTxt = Format(CDate(sV), f)
                    Case "t8"
                        f = Replace(f, rm.GetString("00269"), "tt")
                        sTxt = Format(CDate(sV), f)
                    Case "t9"
                        sTxt = getDbnum1(rm, Hour(CDate(sV)), True) + rm.GetString("00251") + getDbnum1(rm, Minute(CDate(sV)), True) + rm.GetString("00252")
                    Case "t10"
                        ' The "%h" format yields the 12-hour value on its own; the % lets a
                        ' single-character custom pattern be used. The AM/PM designator comes
                        ' first, then the spelled hour and minute.
                        sTxt = Format(CDate(sV), "tt") + getDbnum1(rm, CInt(Format(CDate(sV), "%h")), True) + rm.GetString("00251") + getDbnum1(rm, Minute(CDate(sV)), True) + rm.GetString("00252")
                    Case Else
                        sTxt = FormatDateTime(CDate(sV), DateFormat.ShortDate)
                End Select
            End If
        End If

getvale:
    End Sub

    ''' <summary>
    ''' Digits 0 to 9 map to resources 00254 to 00263, and u holds units for the tens, hundreds and
    ''' thousands positions. Negative input is made positive, zero returns the zero numeral, and
    ''' values above four digits come back as plain decimals.
    ''' </summary>
    Private Shared Function getDbnum1(ByVal rm As System.Resources.ResourceManager, ByVal v As Integer, ByVal hasUnit As Boolean) As String
        Dim i As Integer, l As Integer, j As Integer, k As Integer
        Dim sV As String

        Dim ns(9) As String
        Dim u(3) As String
        Dim d(3, 4) As String

        For i = 0 To 9
            ns(i) = rm.GetString("00" + CStr(254 + i))
        Next
        u(0) = "" : u(1) = rm.GetString("00264") : u(2) = rm.GetString("00265")
        u(3) = rm.GetString("00266")
        v = Math.Abs(v)
        If v = 0 Then Return ns(0)
        sV = CStr(v) : l = Len(sV)
        If l > 4 Then Return CStr(v)
        j = -1
        ' Digits are stored from the right, so column j is the place value and picks unit u(j).
        For i = l To 1 Step -1
            sV = Mid(v, i, 1)
            j += 1
            d(0, j) = sV
            d(1, j) = ns(CInt(sV))
            d(2, j) = u(j)
        Next
        k = j : sV = ""
        ' Columns are read back from the highest place. With units, zero digits are dropped: 105
        ' gives ns(1)+u(2)+ns(5), and the tens zero is skipped. Without units every digit is
        ' written, zeros included.
        For i = k To 0 Step -1
            If hasUnit Then
                If d(0, i) <> "0" OrElse u(1) = "" Then sV += d(1, i) + d(2, i)
            Else
                sV += d(1, i)
            End If
        Next
        ' A leading "one" before the tens unit is dropped when both resource strings are single
        ' characters, so 12 becomes u(1)+ns(2) rather than ns(1)+u(1)+ns(2).
        If sV.Length >= 2 AndAlso Left(sV, 2) = rm.GetString("00255") + rm.GetString("00264") Then sV = Mid(sV, 2)
        Return sV
    End Function

    ''' <summary>
    ''' An empty s registers nothing. The first child of the document element holds one node per
    ''' sheet, keyed by its sh attribute, and a duplicate sh makes Hashtable.Add throw. Portrait is
    ''' true only when the Orientation value is "1". Margin must have four "|"-separated point
    ''' values in left, top, right, bottom order.
    ''' </summary>
    Public Shared Sub setPrintProp(ByRef page As System.Web.UI.Page, ByVal s As String)
        Dim i As Integer
        Dim vT As Object
        Dim stKey() As String

        Dim doc As New XmlDocument
        If s.Length = 0 Then Exit Sub
        doc.LoadXml(s)
        If doc.DocumentElement.ChildNodes.Count = 0 Then Exit Sub
        Dim prt As Hashtable = New Hashtable
        Dim prt1 As Hashtable
        Dim oNode, node As XmlElement
        stKey = New String() {"leftMargin", "topMargin", "rightMargin", "bottomMargin"}

        Dim stScript As String

        '''''''''''''  page props
        For Each oNode In doc.DocumentElement.FirstChild.ChildNodes
            prt1 = New Hashtable
            node = CType(oNode.SelectSingleNode("Prop[@PropName='WebPageHeader']"), XmlElement)

            If Not node Is Nothing Then
                s = node.GetAttribute("PropValue1")
            Else
                s = ""
            End If
            prt1.Add("header", s)

            node = CType(oNode.SelectSingleNode("Prop[@PropName='WebPageFooter']"), XmlElement)

            If Not node Is Nothing Then
                s = node.GetAttribute("PropValue1")
            Else
                s = ""
            End If
            prt1.Add("footer", s)

            node = CType(oNode.SelectSingleNode("Prop[@PropName='Orientation']"), XmlElement)

            If Not node Is Nothing Then
                s = node.GetAttribute("PropValue1")
            Else
                s = ""
            End If
            prt1.Add("portrait", IIf(s = "1", True, False))

            node = CType(oNode.SelectSingleNode("Prop[@PropName='Margin']"), XmlElement)

            If Not node Is Nothing Then
                s = node.GetAttribute("PropValue1")
                vT = s.Split(CChar("|"))
                For i = 0 To 3
                    ' Each margin string is converted to Double implicitly, so a non-numeric part
                    ' throws here.
                    prt1.Add(stKey(i), PointsToCentimeters(vT(i)))
                Next
            End If
            prt.Add(oNode.GetAttribute("sh"), prt1)
        Next

        stScript = "<SCRIPT LANGUAGE=javascript>"
        ' The JSON is wrapped in parentheses and evaluated as an expression, which sets a
        ' page-global `printing` object keyed by sheet name.
        stScript = stScript + "printing=eval(" + Chr(34) + "(" + toJson(prt, True) + ")" + Chr(34) + ");"
        stScript = stScript + "</SCRIPT>"
        ' Only one client script block per key is emitted on a page, and setPrintSet1 checks this
        ' key.
        page.RegisterClientScriptBlock("setPrint", stScript)
    End Sub
    Private Shared Function PointsToCentimeters(v As Double) As Double
        ' There are about 0.035 cm per point, so a 72-point margin gives 2.52, which rounds to
        ' 2.5.
        If IsNumeric(v) Then PointsToCentimeters = Math.Round((v * 0.035), 1)
    End Function

    Private Shared Function jsStr(ByVal v As String) As String
        ' Backslashes are escaped first so the backslashes added for quotes and line breaks are
        ' not doubled again. For example, a"b becomes a\"b.
        Return v.Replace("\", "\\").Replace(Chr(34), "\" + Chr(34)).Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

    ''' <summary>
    ''' Nothing is emitted when the node is missing or when set is absent or 0. Here way=0 means
    ''' portrait, the opposite sense to setPrintProp's Orientation. Margin attributes are inserted
    ''' as raw JavaScript, so they must be numeric text.
    ''' </summary>
    Public Shared Sub setPrintSet1(ByRef page As System.Web.UI.Page, ByVal node As XmlElement)
        If node Is Nothing Then Exit Sub
        If node.Attributes.GetNamedItem("set") Is Nothing Then Exit Sub
        If CDbl(node.GetAttribute("set")) = 0 Then Exit Sub
        Dim stScript As StringBuilder = New StringBuilder
        With stScript
            .Append("<script language=javascript>" + vbCrLf)
            .Append("printing.header = " + Chr(34) + jsStr(node.GetAttribute("head")) + Chr(34) + ";" + vbCrLf)
            .Append("printing.footer = " + Chr(34) + jsStr(node.GetAttribute("foot")) + Chr(34) + ";" + vbCrLf)
            If CDbl(node.GetAttribute("way")) = 0 Then
                .Append("printing.portrait = true" + ";" + vbCrLf)
            Else
                .Append("printing.portrait = false" + ";" + vbCrLf)
            End If
            .Append("printing.leftMargin = " + node.GetAttribute("l") + ";" + vbCrLf)
            .Append("printing.rightMargin = " + node.GetAttribute("r") + ";" + vbCrLf)
            .Append("printing.topMargin = " + node.GetAttribute("t") + ";" + vbCrLf)
            .Append("printing.bottomMargin = " + node.GetAttribute("b") + ";" + vbCrLf)
            .Append(vbCrLf + "<")
            .Append("/script>" + vbCrLf)
        End With
        Dim stR As String = stScript.ToString
        stScript = Nothing
        ' When setPrintProp has already run, its registered block wins and these values are not
        ' emitted.
        If Not page.IsClientScriptBlockRegistered("setPrint") Then
            page.RegisterStartupScript("setPrint", stR)
        End If
    End Sub

    ''' <summary>
    ''' The "dowi" entry is cleared on every call, before any of the early exits.
    ''' </summary>
    Public Shared Sub checkInAtLeave(ByVal page As Page, ByVal bookKey As String, Optional ByVal remove As Boolean = True)
        If Not page.Session("dowi") Is Nothing Then page.Session("dowi") = Nothing
        If page.Session("conn") Is Nothing Then Exit Sub

        If page.Session("bookDatas") Is Nothing Then Exit Sub
        Dim bookDatas As Hashtable = page.Session("bookDatas")
        If bookDatas.Count = 0 Then Exit Sub
        If bookKey Is Nothing Then Exit Sub
        If Not bookDatas.ContainsKey(bookKey) Then Exit Sub
        Dim thisBookData As inc.bookData

        Dim thisConn As inc.connInfo
        thisConn = page.Session("conn")
        thisBookData = bookDatas(bookKey)
        checkInBook(thisConn, thisBookData)

        ' Removing the key changes the Hashtable held in session. When it becomes empty, that same
        ' empty table stays in session, because it is only stored again while entries remain.
        If remove Then
            bookDatas.Remove(bookKey)
            If bookDatas.Count <> 0 Then
                page.Session("bookDatas") = bookDatas
            End If
        End If
    End Sub

    ''' <summary>
    ''' The three steps run in order, and each blanks its field after acting so that a repeated call
    ''' does not redo it. If the report case fails to connect or its state cannot be read, the
    ''' method exits with RcIdNeedCheckIn and RcIdNeedClearId still set.
    ''' </summary>
    Public Shared Sub checkInBook(ByVal thisConn As inc.connInfo, ByVal thisBookData As inc.bookData)
        Dim thisWorkItem As ESSvr.workItem
        Dim thisRepCase As ESSvr.RepCase
        Dim thisOutAutoId As ESData.AutoId

        If Not thisBookData.WiIdNeedCheckIn Is Nothing AndAlso thisBookData.WiIdNeedCheckIn <> "" Then
            thisWorkItem = New ESSvr.workItemClass
            thisWorkItem.connect(thisConn.Server, thisConn.DBName)
            thisWorkItem.checkIn(thisBookData.WiIdNeedCheckIn, False)
            thisWorkItem = Nothing
            thisBookData.WiIdNeedCheckIn = ""
        End If


        If Not thisBookData.RcIdNeedCheckIn Is Nothing AndAlso thisBookData.RcIdNeedCheckIn <> "" Then
            thisRepCase = New ESSvr.RepCaseClass
            If Not thisRepCase.connect(thisConn.Server, thisConn.DBName) Then
                thisRepCase = Nothing
                Exit Sub
            End If
            Dim opened As Boolean, userId As Long
            Dim userName As String
            Dim state As Integer
            If Not thisRepCase.getOpenState(state, userId, userName, opened, thisBookData.RcIdNeedCheckIn) Then
                thisRepCase = Nothing
                Exit Sub
            End If
            ' The case is checked in only when state is 1 and it belongs to this connection's
            ' user. In every other case the field is still blanked.
            If state = 1 And userId = thisConn.UserId Then
                thisRepCase.checkIn(thisBookData.RcIdNeedCheckIn)
            End If
            thisRepCase = Nothing
            thisBookData.RcIdNeedCheckIn = ""
        End If



        If Not thisBookData.RcIdNeedClearId Is Nothing AndAlso thisBookData.RcIdNeedClearId <> "" Then
            thisOutAutoId = New ESData.AutoIdClass
            thisOutAutoId.Connect(thisConn.Server, thisConn.DBName)
            thisOutAutoId.clearId("", thisBookData.RcIdNeedClearId)
            thisOutAutoId = Nothing
            thisBookData.RcIdNeedClearId = ""
        End If
    End Sub


    ''' <summary>
    ''' The list and the item are both wrapped in separators, so only whole items match. With
    ''' "a,bc", adding "b" searches ",a,bc," for ",b,", finds nothing and gives "a,bc,b", while
    ''' adding "bc" leaves the list unchanged. The result is False only when an error is raised.
    ''' </summary>
    Public Shared Function f_appItemToList(ByVal itemName As String, ByRef itemList As String, Optional ByVal splitChar As String = ",") As Boolean
        On Error GoTo L1
        If itemList = "" Then
            itemList = itemName
        Else
            Dim n As Integer
            n = InStr(1, splitChar + itemList + splitChar, splitChar + itemName + splitChar)
            If n = 0 Then
                itemList = itemList + splitChar + itemName
            End If
        End If
        f_appItemToList = True
L0:     Exit Function
L1:     f_appItemToList = False
        Resume L0
    End Function

    Public Shared Function makeGrpFilter(ByVal filter As String, ByVal fldIds As String, ByVal fldVs As String, ByVal server As String, ByVal dbName As String) As String
        Dim i As Integer
        Dim thisGrpFilter As Object, fldIdAry As Object
        Dim fldValueAry As Object, thisESTable As ESData.ESTable

        thisESTable = New ESData.ESTableClass
        thisESTable.Connect(server, dbName)

        fldIdAry = Split(fldIds, "_$")
        fldValueAry = Split(fldVs, "_$")
        ' The smaller upper bound is used, so extra ids or values beyond the other list are
        ' ignored.
        i = UBound(fldIdAry)
        If i > UBound(fldValueAry) Then
            i = UBound(fldValueAry)
        End If
        ' The loop's end is evaluated once, so reusing i as the counter is harmless. It covers
        ' indexes 0 to the bound minus one: "3_$5_$" splits into three parts and yields two pairs.
        For i = 0 To i - 1
            ' Each call receives the accumulated filter, so group conditions chain in id order. An
            ' id that is not numeric makes CInt throw.
            filter = thisESTable.getGrpFilter(CInt(fldIdAry(i)), CStr(fldValueAry(i)), filter)
        Next
        thisESTable = Nothing
        makeGrpFilter = filter
    End Function
End Class
