' Stand-in for the application server's workbook component (namespace Book, ESBook): it opens a
' template's workbook as a new case, a saved case or a work item, and hands the form page the
' template (tpSpec) and the record (rcSpec) as XML, both built here from the store (Store.vb):
' - the template <rt i fn="<rtId>.<ver>" ...>: ts/t/f from the template's tables and fields (every
'   column of a table row but id, rtId, seq, name and alias is an attribute of its t, every column
'   of a field row but id, tableId, name and baseType (its bt) one of its f; f takes sh from its
'   table, r2 and c2 by the table's layout s (0 one cell, 1 rows r1..r2, 2 columns c1..c2), and s,
'   hm, nn 0 when not given); WebContent (sheets bk, cells cs, formulas fs, formats sts, css,
'   conditional formats fcsall), the text of the column content of the template's row in the table
'   workbooks (rtId, ver, content, locked: the lock area, caption: the save button's; any other
'   column is an attribute of rt); process/tasks and the routes from one task to the next.
' - the record <rc i ti wi tki wis1 newwi>: d/t/r/f of the case's saved rows (table tabledata, a
'   column F<field id> a field; empty values left out), the case's pictures and links (pics, links:
'   as the form page last saved them, kept in the case's columns pics and links), and ops (the drop-down lists: table
'   droplists, sn and v).
' SaveCase stores a record back (with the work items of the next task); getNextTask names the tasks
' that follow a work item's.
Imports System.Data
Imports System.Xml

Namespace Book

    Public Class ESBook
        Inherits ServerObject
        Public wiId As String = ""
        Public wiNo As String = ""
        Public rtId As String = ""
        Public qryOnly As Boolean
        Public tpSpec As String = ""
        Public rcSpec As String = ""
        Public taskName As String = ""
        ''' <summary>The fields that may be edited: "*" all of them.</summary>
        Public actArea As String = "*"
        Public lockedArea As String = ""
        Public hiddenArea As String = ""
        Public canPrintCase As Boolean = True
        Private mUserId As Long
        Private mRow As DataRow

        ''' <summary>Connects the book for a user; the other arguments of the server are not kept.</summary>
        Public Function init(ByVal userId As Long, Optional ByVal connId As String = "", Optional ByVal server As String = "", Optional ByVal db As String = "",
                             Optional ByVal a As Short = 2, Optional ByVal b As String = "", Optional ByVal c As String = "", Optional ByVal mode As Short = 2,
                             Optional ByVal byReplacer As Short = 0, Optional ByVal replacerId As Integer = 0, Optional ByVal replacerName As String = "") As Boolean
            mUserId = userId
            Return connect(server, db)
        End Function

        ''' <summary>
        ''' A new case of template rtId: no record yet. For a template with tasks, wiId is the number its
        ''' work item at the first task will have; the item is stored when the case is saved.
        ''' </summary>
        Public Function NewOne(ByVal rtId As String, ByVal kind As String, Optional ByVal x As String = "") As Boolean
            ClearErr()
            If Not Load(rtId) Then Return False
            Dim first As DataRow = Find("tasks", "rtId", rtId).OrderBy(Function(t) Num(t, "no")).FirstOrDefault()
            Dim wi As DataRow = Nothing
            If first IsNot Nothing Then
                wi = Store.Table("workitems", "tid", "state1").NewRow()
                wi("id") = CStr(NextId("workitems"))
                wi("tid") = Txt(first, "id")
            End If
            wiId = Txt(wi, "id")
            wiNo = CStr(IIf(first Is Nothing, "", "0"))
            taskName = Txt(first, "name")
            qryOnly = Flag(FindOne("templates", "id", rtId), "qryOnly")
            rcSpec = Workbooks.Record(rtId, "", wi)
            Return True
        End Function

        ''' <summary>
        ''' The tasks that follow the work item's (of the record's task tki when the item is not stored
        ''' yet): &lt;tks&gt;&lt;tk n tid tr="0" me="0"/&gt;…, "" after the last task. method is 0:
        ''' the participants are chosen.
        ''' </summary>
        Public Function getNextTask(ByRef nextTask As String, ByVal wiId As String, ByVal tp As String, ByVal rc As String, ByRef method As Integer) As Boolean
            ClearErr()
            Dim x As New XmlDocument
            x.LoadXml(rc)
            Dim tid As String = Txt(FindOne("workitems", "id", wiId), "tid")
            If tid = "" Then tid = x.DocumentElement.GetAttribute("tki")
            Dim task As DataRow = FindOne("tasks", "id", tid)
            If task Is Nothing Then Return Fail(vbObjectError + 45, "No task " & tid)
            method = 0
            nextTask = ""
            Dim nexts() As DataRow = Find("tasks", "rtId", Txt(task, "rtId")).Where(Function(t) Num(t, "no") = Num(task, "no") + 1).ToArray()
            If nexts.Length = 0 Then Return True
            Dim doc As New XmlDocument
            Dim root As XmlElement = doc.AppendChild(doc.CreateElement("tks"))
            For Each t As DataRow In nexts
                Dim tk As XmlElement = root.AppendChild(doc.CreateElement("tk"))
                tk.SetAttribute("n", Txt(t, "name"))
                tk.SetAttribute("tid", Txt(t, "id"))
                tk.SetAttribute("tr", "0")
                tk.SetAttribute("me", "0")
                ' The participants the process names for the task (column uid), which an unattended
                ' save keeps and the save dialog's choice replaces.
                If Txt(t, "uid") <> "" Then tk.SetAttribute("uid", Txt(t, "uid"))
            Next
            nextTask = doc.OuterXml
            Return True
        End Function

        ''' <summary>
        ''' Stores the record rc of template tp: its case (created when rc's i is "", which then gets
        ''' the new id), description (the index i/idx), period (i/tm) and department (i/@fd), and its
        ''' rows d/t/r/f (a date as yyyy-MM-dd). With a work item (rc's wi), the item is stored when it
        ''' is new; unless saveTemp (a draft), it is handled and each next task i//tk gets a work item
        ''' for every user of its uid (a comma list), which must not be empty. The save is logged.
        ''' </summary>
        Public Function SaveCase(ByVal tp As String, ByRef rc As String, Optional ByVal x As String = "", Optional ByVal saveTemp As Boolean = False,
                                 Optional ByRef updId As String = "", Optional ByRef savePrompt As String = "") As Boolean
            ClearErr()
            Dim tpDoc As New XmlDocument, rcDoc As New XmlDocument
            tpDoc.LoadXml(tp)
            rcDoc.LoadXml(rc)
            Dim root As XmlElement = rcDoc.DocumentElement
            Dim info As XmlElement = root.SelectSingleNode("i")
            Dim tks As XmlNodeList = root.SelectNodes("i//tk")
            If Not saveTemp Then
                For Each tk As XmlElement In tks
                    If tk.GetAttribute("uid").Trim() = "" Then Return Fail(vbObjectError + 48, "Choose the participants of " & tk.GetAttribute("n") & ".")
                Next
            End If
            SyncLock Store.Lock
                Dim rcId As String = root.GetAttribute("i")
                Dim cs As DataRow
                If rcId = "" Then
                    Dim rtId As String = tpDoc.DocumentElement.GetAttribute("i")
                    cs = Store.Add("cases", "rtId", rtId, "filler", mUserId, "fillTime", Now.ToString("s"))
                    rcId = Txt(cs, "id")
                    If Find("tasks", "rtId", rtId).Length > 0 Then Store.Table("cases", "piId") : cs("piId") = rcId
                Else
                    cs = FindOne("cases", "id", rcId)
                    If cs Is Nothing Then Return Fail(vbObjectError + 20, "No case " & rcId)
                End If
                Store.Table("cases", "description", "timeDesc", "tm", "fillDept", "pics", "links")
                For Each n As String In New String() {"pics", "links"}
                    cs(n) = If(root.SelectSingleNode(n) Is Nothing, "", root.SelectSingleNode(n).OuterXml)
                Next
                If info IsNot Nothing Then
                    If info.SelectSingleNode("idx") IsNot Nothing AndAlso info.SelectSingleNode("idx").InnerText <> "" Then cs("description") = info.SelectSingleNode("idx").InnerText
                    If info.SelectSingleNode("tm") IsNot Nothing Then cs("timeDesc") = info.SelectSingleNode("tm").InnerText : cs("tm") = info.SelectSingleNode("tm").OuterXml
                    cs("fillDept") = info.GetAttribute("fd")
                End If
                For Each old As DataRow In Find("tabledata", "rcId", rcId)
                    old.Delete()
                Next
                Store.Table("tabledata").AcceptChanges()
                For Each r As XmlElement In root.SelectNodes("d/t/r")
                    Dim row As DataRow = Store.Add("tabledata", "tableId", CType(r.ParentNode, XmlElement).GetAttribute("i"), "rcId", rcId)
                    For Each f As XmlElement In r.SelectNodes("f")
                        Dim v As String = f.GetAttribute("v")
                        If f.GetAttribute("bt") = "3" AndAlso IsNumeric(v) Then v = Date.FromOADate(CDbl(v)).ToString("yyyy-MM-dd")
                        Store.Table("tabledata", "F" & f.GetAttribute("i"))
                        row("F" & f.GetAttribute("i")) = v
                    Next
                Next
                Dim wiId As String = root.GetAttribute("wi")
                If wiId <> "" Then
                    Dim wi As DataRow = FindOne("workitems", "id", wiId)
                    If wi Is Nothing OrElse Txt(wi, "rcId") <> rcId Then
                        wi = Store.Add("workitems", "id", CStr(IIf(wi Is Nothing, wiId, NextId("workitems"))), "tid", root.GetAttribute("tki"), "rcId", rcId, "userId", mUserId,
                                       "state", "0", "state1", "0", "sendBy", mUserId, "sendTime", Now.ToString("s"))
                    End If
                    Store.Table("workitems", "description", "completeTime", "prevWi")
                    wi("description") = Txt(cs, "description")
                    If Not saveTemp Then
                        wi("state") = "2"
                        wi("completeTime") = Now.ToString("s")
                        For Each tk As XmlElement In tks
                            For Each uid As String In tk.GetAttribute("uid").Split(","c)
                                Store.Add("workitems", "tid", tk.GetAttribute("tid"), "rcId", rcId, "userId", uid.Trim(), "state", "0", "state1", "0",
                                          "sendBy", mUserId, "sendTime", Now.ToString("s"), "description", Txt(cs, "description"), "prevWi", Txt(wi, "id"))
                            Next
                        Next
                    End If
                End If
                Store.Add("logs", "time", Now.ToString("yyyy-MM-ddTHH:mm:ss.fffffff"), "type", 1, "userId", mUserId, "title", "Web - Save",
                          "desc", Txt(cs, "description"), "op", "<op ui=""" & mUserId & """ ri=""" & Txt(cs, "rtId") & """ />")
                root.SetAttribute("i", rcId)
            End SyncLock
            rc = rcDoc.OuterXml
            Return True
        End Function

        ''' <summary>
        ''' Saved case rcId, or the case of work item wiId at its task. Opened for editing, the work
        ''' item is checked out to the user (and the case too, for a template shared with fm=1).
        ''' </summary>
        Public Function OpenCase(ByVal rcId As String, ByVal wiId As String, ByVal [readOnly] As Boolean, ByVal chartDir As String, ByVal x As Object) As Boolean
            ClearErr()
            Dim wi As DataRow = Nothing
            If wiId <> "" Then
                wi = FindOne("workitems", "id", wiId)
                If wi Is Nothing Then Return Fail(vbObjectError + 41, "No work item " & wiId)
                rcId = Txt(wi, "rcId")
            End If
            Dim rc As DataRow = FindOne("cases", "id", rcId)
            If rc Is Nothing Then Return Fail(vbObjectError + 20, "No case " & rcId)
            If Not Load(Txt(rc, "rtId")) Then Return False
            Me.wiId = wiId
            If wi IsNot Nothing Then
                Dim task As DataRow = FindOne("tasks", "id", Txt(wi, "tid"))
                wiNo = Txt(task, "no")
                taskName = Txt(task, "name")
            End If
            rcSpec = Workbooks.Record(rtId, rcId, wi)
            If Not [readOnly] Then
                SyncLock Store.Lock
                    If wi IsNot Nothing Then
                        Store.Table("workitems", "openBy")
                        wi("openBy") = CStr(mUserId)
                    End If
                    If Txt(mRow, "fm") = "1" Then
                        Store.Table("cases", "openBy")
                        rc("openBy") = CStr(mUserId)
                    End If
                End SyncLock
            End If
            Return True
        End Function

        ''' <summary>An attribute of the template's workbook row, such as its save button's caption.</summary>
        Public Function getRepCaseAtt(ByVal name As String) As String
            Return Txt(mRow, name)
        End Function

        Private Function Load(ByVal id As String) As Boolean
            If String.IsNullOrEmpty(mServer) Then Return Fail(vbObjectError + 1, "The book is not connected to a server.")
            If FindOne("templates", "id", id) Is Nothing Then Return Fail(vbObjectError + 46, "No template " & id)
            mRow = FindOne("workbooks", "rtId", id)
            If mRow Is Nothing Then Return Fail(vbObjectError + 47, "Template " & id & " has no workbook")
            rtId = id
            tpSpec = Workbooks.Template(id)
            lockedArea = Txt(mRow, "locked")
            Return True
        End Function
    End Class

    Public Class ESBookClass
        Inherits ESBook
    End Class

    ''' <summary>The template and record XML of the store's workbooks (see the top of this file).</summary>
    Friend Module Workbooks

        Private Sub SetAttributes(ByVal e As XmlElement, ByVal r As DataRow, ByVal ParamArray skip() As String)
            For Each c As DataColumn In r.Table.Columns
                If Not skip.Contains(c.ColumnName) AndAlso Txt(r, c.ColumnName) <> "" Then e.SetAttribute(c.ColumnName, Txt(r, c.ColumnName))
            Next
        End Sub

        Private Function Attr(ByVal e As XmlElement, ByVal name As String, ByVal dflt As String) As String
            If e.HasAttribute(name) Then Return e.GetAttribute(name)
            e.SetAttribute(name, dflt)
            Return dflt
        End Function

        ''' <summary>A field's base type (bt): its column baseType, 1 number, 3 date, 0 (the default) text.</summary>
        Private Function BaseType(ByVal field As DataRow) As String
            Return CStr(IIf(Txt(field, "baseType") = "", "0", Txt(field, "baseType")))
        End Function

        Friend Function Template(ByVal rtId As String) As String
            Dim doc As New XmlDocument
            Dim book As DataRow = FindOne("workbooks", "rtId", rtId)
            Dim root As XmlElement = doc.AppendChild(doc.CreateElement("rt"))
            root.SetAttribute("i", rtId)
            root.SetAttribute("n", Txt(FindOne("templates", "id", rtId), "name"))
            root.SetAttribute("fn", rtId & "." & Txt(book, "ver"))
            root.SetAttribute("fm", "0")
            SetAttributes(root, book, "rtId", "ver", "content", "locked", "caption")
            Dim ts As XmlElement = root.AppendChild(doc.CreateElement("ts"))
            For Each tr As DataRow In Find("tables", "rtId", rtId).OrderBy(Function(x) Num(x, "seq"))
                Dim t As XmlElement = ts.AppendChild(doc.CreateElement("t"))
                t.SetAttribute("i", Txt(tr, "id"))
                t.SetAttribute("n", Txt(tr, "name"))
                SetAttributes(t, tr, "id", "rtId", "seq", "name", "alias")
                Dim s As String = Attr(t, "s", "0")
                For Each fr As DataRow In Find("fields", "tableId", Txt(tr, "id"))
                    Dim f As XmlElement = t.AppendChild(doc.CreateElement("f"))
                    f.SetAttribute("i", Txt(fr, "id"))
                    f.SetAttribute("sh", t.GetAttribute("sh"))
                    SetAttributes(f, fr, "id", "tableId", "name", "baseType")
                    If s = "1" Then Attr(f, "r1", t.GetAttribute("r1"))
                    If s = "2" Then Attr(f, "c1", t.GetAttribute("c1"))
                    Attr(f, "r2", CStr(IIf(s = "1", t.GetAttribute("r2"), f.GetAttribute("r1"))))
                    Attr(f, "c2", CStr(IIf(s = "2", t.GetAttribute("c2"), f.GetAttribute("c1"))))
                    f.SetAttribute("bt", BaseType(fr))
                    Attr(f, "s", "0")
                    Attr(f, "hm", "0")
                    Attr(f, "nn", "0")
                Next
            Next
            Dim wc As New XmlDocument
            wc.LoadXml(Txt(book, "content"))
            root.AppendChild(doc.ImportNode(wc.DocumentElement, True))
            Dim process As XmlElement = root.AppendChild(doc.CreateElement("process"))
            Dim tasks As XmlElement = process.AppendChild(doc.CreateElement("tasks"))
            Dim routes As XmlElement = process.AppendChild(doc.CreateElement("routes"))
            Dim before As String = ""
            For Each kr As DataRow In Find("tasks", "rtId", rtId).OrderBy(Function(x) Num(x, "no"))
                Dim task As XmlElement = tasks.AppendChild(doc.CreateElement("task"))
                task.SetAttribute("id", Txt(kr, "id"))
                task.SetAttribute("name", Txt(kr, "name"))
                task.SetAttribute("type", CStr(IIf(before = "", 1, 0)))
                task.SetAttribute("flag", "0")
                If Txt(kr, "canUntread") <> "" Then task.SetAttribute("canUntread", Txt(kr, "canUntread"))
                If before <> "" Then
                    Dim route As XmlElement = routes.AppendChild(doc.CreateElement("route"))
                    route.AppendChild(doc.CreateElement("fromTask")).InnerText = before
                    route.AppendChild(doc.CreateElement("toTask")).InnerText = Txt(kr, "name")
                End If
                before = Txt(kr, "name")
            Next
            Return doc.OuterXml
        End Function

        ''' <summary>The record of case rcId ("" for a new case), at work item wi when it is given.</summary>
        Friend Function Record(ByVal rtId As String, ByVal rcId As String, ByVal wi As DataRow) As String
            Dim doc As New XmlDocument
            Dim root As XmlElement = doc.AppendChild(doc.CreateElement("rc"))
            root.SetAttribute("i", rcId)
            root.SetAttribute("ti", rtId)
            If wi IsNot Nothing Then
                root.SetAttribute("wi", Txt(wi, "id"))
                root.SetAttribute("tki", Txt(wi, "tid"))
                root.SetAttribute("wis1", CStr(Num(wi, "state1")))
                root.SetAttribute("newwi", CStr(IIf(wi.RowState = DataRowState.Detached, 1, 0)))
            End If
            Dim d As XmlElement = root.AppendChild(doc.CreateElement("d"))
            For Each n As String In New String() {"pics", "links"}
                If Txt(FindOne("cases", "id", rcId), n) = "" Then Continue For
                Dim x As New XmlDocument
                x.LoadXml(Txt(FindOne("cases", "id", rcId), n))
                root.AppendChild(doc.ImportNode(x.DocumentElement, True))
            Next
            Dim lists As New List(Of String)
            For Each tr As DataRow In Find("tables", "rtId", rtId)
                Dim flds() As DataRow = Find("fields", "tableId", Txt(tr, "id"))
                For Each fr As DataRow In flds
                    If Txt(fr, "sn") <> "" AndAlso Not lists.Contains(Txt(fr, "sn")) Then lists.Add(Txt(fr, "sn"))
                Next
                If rcId = "" Then Continue For
                Dim rows() As DataRow = Find("tabledata", "tableId", Txt(tr, "id")).Where(Function(x) Txt(x, "rcId") = rcId).ToArray()
                If rows.Length = 0 Then Continue For
                Dim t As XmlElement = d.AppendChild(doc.CreateElement("t"))
                t.SetAttribute("i", Txt(tr, "id"))
                t.SetAttribute("rn", CStr(rows.Length))
                For n As Integer = 1 To rows.Length
                    Dim r As XmlElement = t.AppendChild(doc.CreateElement("r"))
                    r.SetAttribute("n", CStr(n))
                    For Each fr As DataRow In flds
                        Dim v As String = Txt(rows(n - 1), "F" & Txt(fr, "id"))
                        If v = "" Then Continue For
                        Dim f As XmlElement = r.AppendChild(doc.CreateElement("f"))
                        f.SetAttribute("i", Txt(fr, "id"))
                        f.SetAttribute("v", v)
                        f.SetAttribute("bt", BaseType(fr))
                    Next
                Next
            Next
            For Each sn As String In lists
                Dim ops As XmlElement = root.AppendChild(doc.CreateElement("ops"))
                ops.SetAttribute("sn", sn)
                For Each o As DataRow In Find("droplists", "sn", sn)
                    ops.AppendChild(doc.CreateElement("op")).InnerText = Txt(o, "v")
                Next
            Next
            Return doc.OuterXml
        End Function
    End Module
End Namespace
