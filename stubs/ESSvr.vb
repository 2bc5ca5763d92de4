' Stand-in for the application server's ESSvr library (server log, rules, work items, cases),
' written from the project's own calls and working over the store (Store.vb).
Imports System.Data

Namespace ESSvr

    Public Module ESSvrPublic
        ''' <summary>The kind of a server log entry, as addLog takes it.</summary>
        Public Enum ESServerLogType
            Normal = 1
        End Enum
    End Module

    ''' <summary>The server's manager: its log, rules and work-item actions.</summary>
    Partial Public Class ESMgr
        Inherits ServerObject

        ''' <summary>Writes one entry of the server log; op is the caller's op element.</summary>
        Public Function addLog(ByVal op As String, ByVal logType As Integer, ByVal title As String, ByVal desc As String) As Boolean
            ClearErr()
            Dim user As String = ""
            Try
                Dim x As New Xml.XmlDocument
                x.LoadXml(op)
                user = x.DocumentElement.GetAttribute("ui")
            Catch ex As Exception
                Return Fail(-10, "The log entry is not an op element.")
            End Try
            Store.Add("logs", "time", Now.ToString("yyyy-MM-ddTHH:mm:ss.fffffff"), "type", logType, "userId", user, "title", title, "desc", desc, "op", op)
            Return True
        End Function

        ''' <summary>
        ''' Applies the rules (a comma list of rule ids of the store) to the record rc, with the
        ''' input variables input (see ESCompiler.Apply.vb). fldLst gets the fields they set,
        ''' expandedFieldDesc those whose drop-down options they gave; no rule inserts rows.
        ''' </summary>
        Public Function AppRules1(ByVal userId As Long, ByVal rules As String, ByRef tp As String, ByRef rc As String, ByRef lockArea As String,
                                  ByRef printProp As String, ByVal input As String, ByVal a As Integer, ByVal b As Integer, ByRef expanded As Boolean,
                                  ByRef fldLst As String, ByVal chartDir As String, ByRef expandedFieldDesc As String,
                                  Optional ByVal expandThenReturn As Boolean = False, Optional ByVal curSh As Long = 0,
                                  Optional ByVal curR As Long = 0, Optional ByVal curC As Long = 0) As Boolean
            ClearErr()
            Dim tpDoc As New Xml.XmlDocument, rcDoc As New Xml.XmlDocument, inDoc As New Xml.XmlDocument
            tpDoc.LoadXml(tp)
            rcDoc.LoadXml(rc)
            inDoc.LoadXml(CStr(IIf(String.IsNullOrEmpty(input), "<allInputVars/>", input)))
            fldLst = ""
            expandedFieldDesc = ""
            For Each id As String In Split(CStr(IIf(rules Is Nothing, "", rules)), ",")
                If id.Trim() = "" Then Continue For
                Dim r As DataRow = FindOne("rules", "id", id.Trim())
                If r Is Nothing Then Return Fail(-11, "No rule " & id)
                ESCompiler.RuleEngine.Apply(r, tpDoc, rcDoc, inDoc, fldLst, expandedFieldDesc)
            Next
            rc = rcDoc.OuterXml
            expanded = False
            Return True
        End Function
    End Class

    ''' <summary>One work item of the workflow.</summary>
    Partial Public Class workItem
        Inherits ServerObject

        ''' <summary>Releases the items (comma list of ids) that opening them had checked out.</summary>
        Public Function checkIn(ByVal ids As String, ByVal done As Boolean) As Boolean
            ClearErr()
            SyncLock Store.Lock
                For Each id As String In Split(ids, ",")
                    For Each r As DataRow In Find("workitems", "id", id.Trim())
                        Store.Table("workitems", "openBy")
                        r("openBy") = ""
                    Next
                Next
            End SyncLock
            Return True
        End Function
    End Class

    Public Class workItemClass
        Inherits workItem
    End Class

    ''' <summary>A saved case of a template.</summary>
    Partial Public Class RepCase
        Inherits ServerObject

        ''' <summary>Whether the case is open (state 1) and by whom, and whether it is locked.</summary>
        Public Function getOpenState(ByRef state As Integer, ByRef userId As Long, ByRef userName As String, ByRef locked As Boolean, ByVal rcId As String) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("cases", "id", rcId)
            If r Is Nothing Then Return Fail(-20, "No case " & rcId)
            userId = Num(r, "openBy")
            locked = Num(r, "lockstate") <> 0
            state = CInt(IIf(userId <> 0, 1, 0))
            userName = Txt(FindOne("users", "id", userId), "name")
            Return True
        End Function

        Public Function checkIn(ByVal rcId As String) As Boolean
            ClearErr()
            Dim r As DataRow = FindOne("cases", "id", rcId)
            If r Is Nothing Then Return Fail(-20, "No case " & rcId)
            SyncLock Store.Lock
                Store.Table("cases", "openBy")
                r("openBy") = ""
            End SyncLock
            Return True
        End Function
    End Class

    Public Class RepCaseClass
        Inherits RepCase
    End Class
End Namespace
