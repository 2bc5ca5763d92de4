' Stand-in for the application server's ESSvr library, the part the form page asks before it opens
' a book (besides the case's settings, ESSvr.Cases.vb): whether a work item is open and by whom,
' and the template's print settings; written from the project's own calls and working over the
' store (Store.vb: workitems, sheetprops (rtId, xml)).
Imports System.Data

Namespace ESSvr

    Partial Public Class workItem

        ''' <summary>State 2 when the item is handled (holder: its user), 1 when it is open (holder: who has it), else 0.</summary>
        Public Function getOpenState(ByRef state As Integer, ByRef holder As String, ByVal wiId As String) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("workitems", "id", wiId)
            If r Is Nothing Then Return Fail(vbObjectError + 41, "No work item " & wiId)
            state = 0
            holder = ""
            If Txt(r, "state") = "2" Then
                state = 2
                holder = Txt(FindOne("users", "id", Txt(r, "userId")), "name")
            ElseIf Txt(r, "openBy") <> "" Then
                state = 1
                holder = Txt(FindOne("users", "id", Txt(r, "openBy")), "name")
            End If
            Return True
        End Function
    End Class

    ''' <summary>The print settings of a template's sheets.</summary>
    Public Class RTSheetProps
        Inherits ServerObject
        Private mRtId As String
        ''' <summary>Nothing when the template has none.</summary>
        Public Prop As RTSheetProp

        Public Sub Init(ByVal rtId As String, ByVal x As String)
            mRtId = rtId
        End Sub

        Public Sub Load()
            Dim r As DataRow = FindOne("sheetprops", "rtId", mRtId)
            Prop = CType(IIf(r Is Nothing, Nothing, New RTSheetProp With {.xml = Txt(r, "xml")}), RTSheetProp)
        End Sub
    End Class

    Public Class RTSheetProp
        Public xml As String
    End Class
End Namespace
