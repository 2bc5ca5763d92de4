' Stand-in for the application server's ESSvr library, the workflow part: a user's work items
' (to do, open, handled), taking work back, the tables of a template and whether a task saved data
' in them, and the count of new work; written from the project's own calls and working over the
' store (Store.vb, data/workflow.xml).
Imports System.Data

Namespace ESSvr

    ''' <summary>A user's work items: all of a kind (GetAll, then Count and Item) or a page of them (GetList).</summary>
    Partial Public Class workItems
        Inherits ServerObject
        Private mItems As New List(Of workItem)

        ''' <summary>
        ''' The store's work items of the user: kind 0 to do, 1 open (checked out by the user and not
        ''' handled yet), 2 handled; of task tid when it is not "".
        ''' </summary>
        Friend Shared Function Rows(ByVal userId As Long, ByVal kind As Integer, ByVal tid As String) As DataRow()
            Return Find("workitems", "userId", userId).Where(Function(r) Txt(r, "state") = CStr(IIf(kind = 2, "2", "0")) AndAlso
                (kind <> 1 OrElse Txt(r, "openBy") = CStr(userId)) AndAlso (tid = "" OrElse Txt(r, "tid") = tid)).ToArray()
        End Function

        ''' <summary>The items as a table: what the lists show, then the columns they hide (_wiId and on).</summary>
        Private Shared Function ItemTable(ByVal items() As DataRow, ByVal kind As Integer) As DataTable
            Dim t As New DataTable
            t.Columns.Add("description")
            t.Columns.Add("taskName")
            t.Columns.Add("sendBy")
            t.Columns.Add("sendTime", GetType(Date))
            t.Columns.Add(CStr(IIf(kind = 2, "completeTime", "deadline")), GetType(Date))
            If kind = 2 Then t.Columns.Add("template")
            t.Columns.Add("_wiId")
            t.Columns.Add("_rcId")
            t.Columns.Add("rtUid")
            If kind <> 2 Then t.Columns.Add("_state1")
            If kind <> 2 Then t.Columns.Add("_wino")
            t.Columns.Add("_tid")
            For Each r As DataRow In items
                Dim w As New workItem
                w.Load(r)
                Dim row As DataRow = t.NewRow()
                row("description") = w.description
                row("taskName") = w.taskName
                row("sendBy") = w.sendBy
                row("sendTime") = w.sendTime
                row(4) = IIf(kind = 2, w.completeTime, DateOrNull(Txt(r, "deadline")))
                If kind = 2 Then row("template") = Txt(FindOne("templates", "id", w.rtId), "name")
                row("_wiId") = w.Id
                row("_rcId") = w.rcId
                row("rtUid") = w.rtId
                row("_tid") = Txt(r, "tid")
                If kind <> 2 Then
                    row("_state1") = Num(r, "state1")
                    row("_wino") = w.no
                End If
                t.Rows.Add(row)
            Next
            Return t
        End Function

        Friend Shared Function DateOrNull(ByVal s As String) As Object
            If IsDate(s) Then Return CDate(s)
            Return DBNull.Value
        End Function

        ''' <summary>Sorts by column fld (dir 1 descending); an unknown column fails.</summary>
        Friend Function Sorted(ByVal t As DataTable, ByVal fld As String, ByVal dir As Integer) As DataTable
            If fld = "" Then Return t
            If Not t.Columns.Contains(fld) Then
                Fail(-40, "No column " & fld)
                Return Nothing
            End If
            Dim v As New DataView(t)
            v.Sort = "[" & fld & "] " & CStr(IIf(dir = 1, "DESC", "ASC"))
            Return v.ToTable()
        End Function

        ''' <summary>Keeps page page (from 1) of pageSize rows; recordNum gets the count of all.</summary>
        Friend Shared Function Paged(ByVal t As DataTable, ByVal pageSize As Integer, ByVal page As Integer, ByRef recordNum As Long) As DataTable
            recordNum = t.Rows.Count
            Dim p As DataTable = t.Clone()
            For i As Integer = Math.Max(0, (page - 1) * pageSize) To t.Rows.Count - 1
                If pageSize > 0 AndAlso i >= page * pageSize Then Exit For
                p.ImportRow(t.Rows(i))
            Next
            Return p
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        ''' <summary>Items count from 1.</summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As workItem
            Get
                Return mItems(index - 1)
            End Get
        End Property

        Public Function GetAll(ByVal userId As Long, ByVal kind As Integer, ByVal fld As String, ByVal dir As Integer, ByVal tid As String, ByVal cols As String) As Boolean
            ClearErr()
            mItems.Clear()
            Dim t As DataTable = Sorted(ItemTable(Rows(userId, kind, tid), kind), fld, dir)
            If t Is Nothing Then Return False
            For Each r As DataRow In t.Rows
                Dim w As New workItem
                w.Load(FindOne("workitems", "id", r("_wiId")))
                mItems.Add(w)
            Next
            Return True
        End Function

        ''' <summary>
        ''' One page of the user's work items of a kind (0 to do, 2 handled), or of the user acted for
        ''' when byReplacer is 1; recordNum gets the count of all. A failure gives a closed recordset.
        ''' </summary>
        Public Function GetList(ByVal userId As Long, ByVal kind As Integer, ByVal fld As String, ByVal dir As Integer, ByVal tid As String, ByVal cols As String,
                                ByVal pageSize As Integer, ByVal page As Integer, ByRef recordNum As Long, ByVal byReplacer As Short, ByVal replacerId As Long) As ADODB.Recordset
            ClearErr()
            If byReplacer = 1 Then userId = replacerId
            Dim t As DataTable = Sorted(ItemTable(Rows(userId, kind, tid), kind), fld, dir)
            If t Is Nothing Then Return New ADODB.Recordset
            Return New ADODB.Recordset(Paged(t, pageSize, page, recordNum))
        End Function

        ''' <summary>The template (its id as text) of task tid.</summary>
        Public Function getRtId(ByVal tid As Integer) As String
            ClearErr()
            Dim r As DataRow = FindOne("tasks", "id", tid)
            If r Is Nothing Then Fail(-45, "No task " & tid)
            Return Txt(r, "rtId")
        End Function
    End Class

    Partial Public Class workItem
        Public Id As Long
        Public taskName As String = ""
        Public sendBy As String = ""
        Public sendTime As Date
        ''' <summary>DBNull until the item is handled.</summary>
        Public completeTime As Object = DBNull.Value
        Public description As String = ""
        ''' <summary>The step of the task in its template's flow; 0 is the first.</summary>
        Public no As Integer
        Public rcId As Long
        Public rtId As Long

        Friend Sub Load(ByVal r As DataRow)
            Dim task As DataRow = FindOne("tasks", "id", Txt(r, "tid"))
            Id = Num(r, "id")
            taskName = Txt(task, "name")
            no = CInt(Num(task, "no"))
            rtId = Num(task, "rtId")
            sendBy = Txt(FindOne("users", "id", Txt(r, "sendBy")), "name")
            sendTime = CDate(workItems.DateOrNull(Txt(r, "sendTime")))
            completeTime = workItems.DateOrNull(Txt(r, "completeTime"))
            description = Txt(r, "description")
            rcId = Num(r, "rcId")
        End Sub

        Public Function GetOne(ByVal wiId As String, Optional ByVal a As Object = Nothing) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("workitems", "id", wiId)
            If r Is Nothing Then Return Fail(-41, "No work item " & wiId)
            Load(r)
            Return True
        End Function
    End Class

    Partial Public Class ESMgr

        ''' <summary>
        ''' Takes back the work item named by op's wi. One to do is taken off the lists when undo is
        ''' set (redo fails: it is not handled yet). A handled one is the user's to do again, sent now,
        ''' and the items it sent on are withdrawn, unless one of them has been handled; when they are
        ''' sent back (sentBack, the form's Send back), they count as handled instead.
        ''' </summary>
        Public Function reDoWorkItem(ByVal op As String, ByVal undo As Boolean, ByVal sentBack As Boolean, ByVal b As Boolean, ByVal data As String, ByVal c As String) As Boolean
            ClearErr()
            Dim x As New Xml.XmlDocument
            x.LoadXml(op)
            Dim wi As DataRow = FindOne("workitems", "id", x.DocumentElement.GetAttribute("wi"))
            If wi Is Nothing Then Return Fail(-41, "No work item " & x.DocumentElement.GetAttribute("wi"))
            SyncLock Store.Lock
                Dim nexts() As DataRow = Find("workitems", "prevWi", Txt(wi, "id")).Where(Function(r) Txt(r, "state") <> "3").ToArray()
                If Txt(wi, "state") = "0" Then
                    If Not undo Then Return Fail(-43, "The work item has not been handled yet.")
                    wi("state") = "3"
                ElseIf nexts.Any(Function(r) Txt(r, "state") = "2") Then
                    Return Fail(-44, "The next step has been handled already.")
                Else
                    For Each r As DataRow In nexts
                        r("state") = CStr(IIf(sentBack, "2", "3"))
                        If sentBack Then r("completeTime") = Now.ToString("s")
                    Next
                    wi("state") = "0"
                    wi("completeTime") = ""
                    wi("sendTime") = Now.ToString("s")
                End If
            End SyncLock
            Return True
        End Function

        ''' <summary>Deletes the processing record (work item) wiId.</summary>
        Public Function deleProc(ByVal wiId As String, ByVal a As String, ByVal b As Integer, ByVal c As Object) As Boolean
            ClearErr()
            SyncLock Store.Lock
                Dim r As DataRow = FindOne("workitems", "id", wiId)
                If r Is Nothing Then Return Fail(-41, "No work item " & wiId)
                r.Delete()
                Store.Table("workitems").AcceptChanges()
            End SyncLock
            Return True
        End Function

        ''' <summary>How many work items came to the user since lastTime; msg lists them, a line each.</summary>
        Public Function GetCurrentMsgNum(ByVal userId As Long, ByVal lastTime As Date, ByRef msg As String) As Integer
            ClearErr()
            Dim lines As New List(Of String)
            For Each r As DataRow In workItems.Rows(userId, 0, "")
                If IsDate(Txt(r, "sendTime")) AndAlso CDate(Txt(r, "sendTime")) > lastTime Then
                    Dim w As New workItem
                    w.Load(r)
                    lines.Add(w.taskName & " - " & w.sendBy & " - " & w.sendTime & " - " & w.description)
                End If
            Next
            msg = String.Join(vbCr, lines)
            Return lines.Count
        End Function
    End Class

    ''' <summary>A template (report): its tables.</summary>
    Partial Public Class Template
        Inherits ServerObject

        ''' <summary>
        ''' The tables of template repref ("": the one GetOne loaded) in their order; Nothing when there
        ''' is no such template.
        ''' </summary>
        Public Function GetTables(ByVal repref As String, ByVal a As Integer, Optional ByVal b As Integer = -1, Optional ByVal c As Short = -1) As ESData.ESTables
            ClearErr()
            If repref = "" Then repref = CStr(Id)
            If FindOne("templates", "id", repref) Is Nothing Then
                Fail(-46, "No template " & repref)
                Return Nothing
            End If
            Dim tabs As New ESData.ESTables
            For Each r As DataRow In Find("tables", "rtId", repref).OrderBy(Function(t) Num(t, "seq"))
                Dim t As New ESData.ESTable
                t.connect(mServer, mDb)
                t.Id = CInt(Num(r, "id"))
                t.Name = Txt(r, "name")
                t.alias = Txt(r, "alias")
                tabs.Add(t)
            Next
            Return tabs
        End Function
    End Class

    ''' <summary>The workflow's processes.</summary>
    Partial Public Class Process
        Inherits ServerObject

        ''' <summary>
        ''' Whether table tableId holds data of a case that has a work item of task tid of the user,
        ''' to do (kind 1) or handled (kind 2); status is 1 when it does, else 0.
        ''' </summary>
        Public Function dataSaved(ByVal tid As Integer, ByVal kind As Integer, ByVal tableId As Integer, ByRef status As Integer, ByVal userId As Long, ByVal a As Object) As Boolean
            ClearErr()
            Dim cases As New HashSet(Of String)(workItems.Rows(userId, CInt(IIf(kind = 2, 2, 0)), CStr(tid)).Select(Function(r) Txt(r, "rcId")))
            status = CInt(IIf(Find("tabledata", "tableId", tableId).Any(Function(r) cases.Contains(Txt(r, "rcId"))), 1, 0))
            Return status = 1
        End Function
    End Class
End Namespace
