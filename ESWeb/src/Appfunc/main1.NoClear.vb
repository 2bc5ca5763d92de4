' Copies the fields flagged nc=1 in the template tree from the record XML kept encrypted in
' session under lastRcXml into the d section of the current record tree. noClear walks each
' flagged f element and reads its parent t element's i and s attributes. It finds matching f
' elements under d/t/r in the decrypted record, then creates the matching t, r and f elements
' under moRcRoot's d node as needed, or replaces f elements that already exist. moTpRoot and
' moRcRoot must be set before the call.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Web.Mail
Imports System.Web
Imports System.Web.UI.Page

Namespace Appfunc

    Partial Public Class main1
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Template tree; its ts/t/f elements say which fields to copy and how their positions are
        ''' counted.
        ''' </summary>
        Dim moTpRoot As XmlElement
        ''' <summary>
        ''' Destination record root; its d child receives the copied t, r and f elements.
        ''' </summary>
        Dim moRcRoot As XmlElement

Function noClear() As Boolean
    Dim TpRec As XmlElement
    Dim TpDestRec As XmlElement
    Dim RcFldList As XmlNodeList
    Dim RcFld As XmlElement
    Dim SrcVal As String
    Dim TpGrp As XmlElement
    Dim s As Short
    Dim v As Short
    Dim vTpVNum As Long
    Dim vFieldNum As Long
    Dim vRowNum As Short
    Dim vRowCur As Short
    Dim FmlCell As XmlElement
    Dim RcCc As XmlElement
    Dim RcRoot As XmlElement
    Dim objCalc As ESCalculator.calculateFsClass
    Dim TpDest As XmlElement

    ' If either root is missing, the function exits before touching anything and returns the
    ' default False.
    If moRcRoot Is Nothing Or moTpRoot Is Nothing Then
        Exit Function
    End If

    objCalc = New ESCalculator.calculateFsClass
    ' The session entry must exist; if it is missing, the exception raised here is not caught by
    ' the COMException handler below.
    moRcXml.loadXML(objCalc.DecryptMessage(Session.Item("lastRcXml").ToString(), System.Configuration.ConfigurationSettings.AppSettings.Item("MessageKey")))
    RcRoot = moRcXml.documentElement


    ' The d node is created once, so every later lookup and append in the loop uses the same
    ' container.
    TpDest = moRcRoot.selectSingleNode("d")
    If TpDest Is Nothing Then
        TpDest = moRcRoot.ownerDocument.createElement("d")
        moRcRoot.appendChild(TpDest)
    End If


    Try
        RcFldList = moTpRoot.selectNodes("ts/t/f[@nc=1]")
        For Each RcFld In RcFldList
            FmlCell = CType(RcFld.parentNode, XmlElement)
            ' The parent t's i picks the destination t element, and its s picks the layout: 0 is a
            ' single field, 1 and 2 are a run of rows or columns, and 3 is a grid.
            vTpVNum = CType(FmlCell.getAttribute("i"), Long)
            s = CType(FmlCell.getAttribute("s"), Short)
            If s = 0 Then
                vFieldNum = CType(RcFld.getAttribute("i"), Long)
                ' Takes the first f with this i anywhere under d/t/r, whatever the n of its r.
                RcCc = CType(RcRoot.selectSingleNode("d/t/r/f[@i=" & vFieldNum & "]"), XmlElement)
                If Not RcCc Is Nothing Then
                    SrcVal = RcCc.getAttribute("v")
                    ' Empty source values are skipped, so a blank value never overwrites a
                    ' destination field.
                    If SrcVal <> "" Then
                        TpDestRec = CType(TpDest.selectSingleNode("t[@i='" & vTpVNum & "']"), XmlElement)
                        If TpDestRec Is Nothing Then
                            ' A shallow clone copies the source t's name and attributes but none
                            ' of its children, so the new destination t starts empty.
                            TpDestRec = CType(RcCc.parentNode.parentNode.cloneNode(False), XmlElement)
                            TpDest.appendChild(TpDestRec)
                        End If

                        ' For single fields, the first r is reused whatever its n.
                        TpGrp = CType(TpDestRec.selectSingleNode("r"), XmlElement)
                        If TpGrp Is Nothing Then
                            TpGrp = CType(RcCc.parentNode.cloneNode(False), XmlElement)
                            TpDestRec.appendChild(TpGrp)
                        End If

                        TpRec = CType(TpGrp.selectSingleNode("f[@i=" & vFieldNum & "]"), XmlElement)
                        If TpRec Is Nothing Then
                            ' A new field gets a shallow clone, attributes including v. An
                            ' existing one is replaced below by a deep Clone of the source.
                            TpRec = CType(RcCc.cloneNode(False), XmlElement)
                            TpGrp.appendChild(TpRec)
                        Else
                            TpGrp.replaceChild(RcCc.Clone, TpRec)
                        End If
                    End If
                End If

            ElseIf s = 1 Or s = 2 Then
                If s = 1 Then
                    ' Example: r1=2 and r2=5 give 4, so the loop looks for source rows n=1 to 4.
                    ' Source rows are numbered from 1, not from r1.
                    vRowNum = CShort(CType(FmlCell.getAttribute("r2"), Double) - CType(FmlCell.getAttribute("r1"), Double) + 1)
                Else
                    vRowNum = CShort(CType(FmlCell.getAttribute("c2"), Double) - CType(FmlCell.getAttribute("c1"), Double) + 1)
                End If

                For vRowCur = 1 To vRowNum
                    vFieldNum = CType(RcFld.getAttribute("i"), Long)
                    ' Matches the field whose parent r has n equal to the loop counter, so each
                    ' position is read from its own row.
                    RcCc = CType(RcRoot.selectSingleNode("d/t/r/f[@i='" & vFieldNum & "' and ../@n='" & vRowCur & "']"), XmlElement)
                    If Not RcCc Is Nothing Then
                        SrcVal = RcCc.getAttribute("v")
                        If SrcVal <> "" Then
                            TpDestRec = CType(TpDest.selectSingleNode("t[@i='" & vTpVNum & "']"), XmlElement)
                            If TpDestRec Is Nothing Then
                                TpDestRec = CType(RcCc.parentNode.parentNode.cloneNode(False), XmlElement)
                                TpDest.appendChild(TpDestRec)
                            End If

                            ' Destination rows are also matched by n, so each position lands in a
                            ' separate r element.
                            TpGrp = CType(TpDestRec.selectSingleNode("r[@n='" & vRowCur & "']"), XmlElement)
                            If TpGrp Is Nothing Then
                                TpGrp = CType(RcCc.parentNode.cloneNode(False), XmlElement)
                                TpDestRec.appendChild(TpGrp)
                            End If

                            TpRec = CType(TpGrp.selectSingleNode("f[@i=" & vFieldNum & "]"), XmlElement)
                            If TpRec Is Nothing Then
                                TpRec = CType(RcCc.cloneNode(False), XmlElement)
                                TpGrp.appendChild(TpRec)
                            Else
                                TpGrp.replaceChild(RcCc.Clone, TpRec)
                            End If
                        End If
                    End If
                Next
            ElseIf s = 3 Then
                ' Example: r1=1, r2=3, c1=1 and c2=2 give 3*2=6 positions, so the loop runs n=1 to
                ' 6.
                v = CShort((CType(FmlCell.getAttribute("r2"), Double) - CType(FmlCell.getAttribute("r1"), Double) + 1) * (CType(FmlCell.getAttribute("c2"), Double) - CType(FmlCell.getAttribute("c1"), Double) + 1))
                For vRowCur = 1 To v
                    vFieldNum = CType(RcFld.getAttribute("i"), Long)
                    RcCc = CType(RcRoot.selectSingleNode("d/t/r/f[@i='" & vFieldNum & "' and ../@n='" & vRowCur & "']"), XmlElement)
                    ' Unlike s 0 to 2, there is no empty-value check here, so blank source values
                    ' are copied as well.
                    If Not RcCc Is Nothing Then
                        TpDestRec = CType(TpDest.selectSingleNode("t[@i='" & vTpVNum & "']"), XmlElement)
                        If TpDestRec Is Nothing Then
                            TpDestRec = CType(RcCc.parentNode.parentNode.cloneNode(False), XmlElement)
                            TpDest.appendChild(TpDestRec)
                        End If

                        TpGrp = CType(TpDestRec.selectSingleNode("r[@n='" & vRowCur & "']"), XmlElement)
                        If TpGrp Is Nothing Then
                            ' A deep clone brings the row's other fields too. Their v is cleared
                            ' next, so only the flagged field carries a value.
                            TpGrp = CType(RcCc.parentNode.cloneNode(True), XmlElement)
                            TpDestRec.appendChild(TpGrp)

                            For Each TpRec In TpGrp
                                TpRec.setAttribute("v", "")
                            Next
                        End If

                        TpRec = CType(TpGrp.selectSingleNode("f[@i=" & vFieldNum & "]"), XmlElement)
                        If TpRec Is Nothing Then
                            TpRec = CType(RcCc.cloneNode(False), XmlElement)
                            TpGrp.appendChild(TpRec)
                        Else
                            TpGrp.replaceChild(RcCc.Clone, TpRec)
                        End If
                    End If
                Next
            End If
        Next RcFld
    Catch ex As System.Runtime.InteropServices.COMException
        ' Only COM errors are reported, through errWindow.errDebug with the code, the message and
        ' the failing method's name. Other exceptions pass to the caller.
        errWindow.errDebug(Me, CStr(ex.ErrorCode), ex.Message & ex.TargetSite.Name, True)
    End Try
    ' True is returned even after a COM error has been reported.
    Return True
End Function

    End Class

End Namespace
