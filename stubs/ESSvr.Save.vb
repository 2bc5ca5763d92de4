' Stand-in for the application server's ESSvr library, the part the save dialog (preSave) reads: a
' template's save settings (store table templates: popMsgOnSave, ifPopUp, ifUpdIndex, cycle,
' monthBegin, idxType, idxFlds), a saved case's filler and period (table cases), and sending a work
' item back (workitems: prevWi, the item that sent it on); written from the project's own calls.
Imports System.Data

Namespace ESSvr

    Partial Public Class Template

        Private ReadOnly Property Row As DataRow
            Get
                Return FindOne("templates", "id", Id)
            End Get
        End Property

        ''' <summary>Whether the form page asks "enter another record?" after a new case is saved.</summary>
        Public ReadOnly Property popMsgOnSave As Boolean
            Get
                Return Flag(Row, "popMsgOnSave")
            End Get
        End Property

        ''' <summary>Whether the save dialog shows even without a next task to choose participants for.</summary>
        Public ReadOnly Property ifPopUp As Boolean
            Get
                Return Flag(Row, "ifPopUp")
            End Get
        End Property

        ''' <summary>Whether the filler may change how a case is indexed.</summary>
        Public ReadOnly Property ifUpdIndex As Boolean
            Get
                Return Flag(Row, "ifUpdIndex")
            End Get
        End Property

        ''' <summary>The report period: 0 none, 1 year ... 9 day part (see inc.pubfunc.TimeCombiner).</summary>
        Public ReadOnly Property cycle As Integer
            Get
                Return CInt(Num(Row, "cycle"))
            End Get
        End Property

        ''' <summary>The first month of the template's year.</summary>
        Public ReadOnly Property monthBegin As Integer
            Get
                Return CInt(Num(Row, "monthBegin"))
            End Get
        End Property

        ''' <summary>How cases are indexed (0 by default, 1 by a text, 2 by the fields flds, a comma list).</summary>
        Public Function GetIndexFlag(ByRef type As Short, ByRef flds As String, Optional ByVal x As String = "") As Boolean
            ClearErr()
            If Row Is Nothing Then Return Fail(-46, "No template " & Id)
            type = CShort(Num(Row, "idxType"))
            flds = Txt(Row, "idxFlds")
            Return True
        End Function
    End Class

    Partial Public Class RepCase
        Private mRow As DataRow

        ''' <summary>The case's period as the save dialog wrote it: the tm element (yy, hy, ..., starttime, endtime).</summary>
        Public ReadOnly Property tm As String
            Get
                Return Txt(mRow, "tm")
            End Get
        End Property

        Private ReadOnly Property TmAttr(ByVal name As String) As String
            Get
                Dim x As New Xml.XmlDocument
                If tm = "" Then Return ""
                x.LoadXml(tm)
                Return x.DocumentElement.GetAttribute(name)
            End Get
        End Property

        Public ReadOnly Property StartTime As String
            Get
                Return TmAttr("starttime")
            End Get
        End Property

        Public ReadOnly Property EndTime As String
            Get
                Return TmAttr("endtime")
            End Get
        End Property

        Public ReadOnly Property timeDesc As String
            Get
                Return Txt(mRow, "timeDesc")
            End Get
        End Property

        Public ReadOnly Property FillTime As Date
            Get
                Return CDate(IIf(IsDate(Txt(mRow, "fillTime")), Txt(mRow, "fillTime"), Today))
            End Get
        End Property

        ''' <summary>The name of the user who filled the case.</summary>
        Public ReadOnly Property filler As String
            Get
                Return Txt(FindOne("users", "id", Txt(mRow, "filler")), "name")
            End Get
        End Property

        ''' <summary>The department (its id) the case was filled for.</summary>
        Public ReadOnly Property fillDept As String
            Get
                Return Txt(mRow, "fillDept")
            End Get
        End Property
    End Class

    Partial Public Class workItem

        ''' <summary>The work item that sent this one on ("" for the first of a case).</summary>
        Public ReadOnly Property prevWi As String
            Get
                Return Txt(FindOne("workitems", "id", Id), "prevWi")
            End Get
        End Property

        ''' <summary>
        ''' Whether work item wiId (the one before) can be made to do again: it is handled, and none of
        ''' the items it sent on has been handled. canDo is set to that, userCanDo to 1 when it can.
        ''' </summary>
        Public Function canReDo(ByVal wiId As String, ByVal repo As ADODB.Connection, ByVal a As Boolean, ByRef canDo As Boolean, ByRef userCanDo As Integer) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("workitems", "id", wiId)
            If r Is Nothing Then Return Fail(-41, "No work item to send it back to.")
            canDo = Txt(r, "state") = "2" AndAlso Not Find("workitems", "prevWi", wiId).Any(Function(x) Txt(x, "state") = "2")
            userCanDo = CInt(IIf(canDo, 1, 0))
            If Not canDo Then Return Fail(-44, "The work item " & wiId & " cannot be done again.")
            Return True
        End Function

        ''' <summary>Checks work item wiId out to userId again (it is open for that user).</summary>
        Public Function CheckOut(ByVal userId As Long, ByVal wiId As String) As Boolean
            ClearErr()
            SyncLock Store.Lock
                Dim r As DataRow = FindOne("workitems", "id", wiId)
                If r Is Nothing Then Return Fail(-41, "No work item " & wiId)
                Store.Table("workitems", "openBy")
                r("openBy") = CStr(userId)
            End SyncLock
            Return True
        End Function
    End Class
End Namespace

Namespace ADODB
    ''' <summary>A connection to the server's repository: the pages only pass it on (ESSvr.workItem.canReDo).</summary>
    Public Class Connection
    End Class
End Namespace
