' Stand-in for the application server's ESSvr library, the reading of its log: a page of the entries
' that ESMgr.addLog stored (ESSvr.vb), for the log page (Appfunc/log.aspx); written from that page's
' paged list, shaped like the other paged lists (workItems.GetList); and the template kinds the log
' section's template list (main/left_log.aspx) asks for.
Imports System.Data

Namespace ESSvr

    ''' <summary>A template's type, as the log section asks ACMgr.GetUserRTs for report templates.</summary>
    Public Enum esTemplateType
        esTT_REPORT = 1
    End Enum

    ''' <summary>A template's flag; none narrows nothing.</summary>
    Public Enum esTemplateFlag
        esTF_NONE = 0
    End Enum

    Partial Public Class ESMgr

        ''' <summary>
        ''' One page of the log entries of user userId logged from startDate to endDate (whole days; a
        ''' date before 1900 sets no bound), whose description holds desc and, when rtId is not "",
        ''' whose op names template rtId; sorted by column fld (dir 1 descending). recordNum gets the
        ''' count of all. A failure gives a closed recordset.
        ''' </summary>
        Public Function GetLogList(ByVal userId As Long, ByVal startDate As Date, ByVal endDate As Date, ByVal desc As String, ByVal rtId As String,
                                   ByVal fld As String, ByVal dir As Integer, ByVal pageSize As Integer, ByVal page As Integer, ByRef recordNum As Long) As ADODB.Recordset
            ClearErr()
            Dim t As New DataTable
            t.Columns.Add("logtime", GetType(Date))
            t.Columns.Add("operator")
            t.Columns.Add("title")
            t.Columns.Add("description")
            t.Columns.Add("ip")
            For Each r As DataRow In Find("logs", "userId", userId)
                Dim time As Date = CDate(Txt(r, "time"))
                Dim op As New Xml.XmlDocument
                op.LoadXml(Txt(r, "op"))
                If (startDate.Year >= 1900 AndAlso time < startDate.Date) OrElse (endDate.Year >= 1900 AndAlso time >= endDate.Date.AddDays(1)) Then Continue For
                If Txt(r, "desc").IndexOf(CStr(IIf(desc Is Nothing, "", desc)), StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                If rtId <> "" AndAlso op.DocumentElement.GetAttribute("ri") <> rtId Then Continue For
                t.Rows.Add(time, Txt(FindOne("users", "id", userId), "name"), Txt(r, "title"), Txt(r, "desc"), op.DocumentElement.GetAttribute("ip"))
            Next
            Dim sorter As New workItems
            t = sorter.Sorted(t, fld, dir)
            If t Is Nothing Then
                Fail(sorter.errNumber, sorter.errDescription)
                Return New ADODB.Recordset
            End If
            Return New ADODB.Recordset(workItems.Paged(t, pageSize, page, recordNum))
        End Function
    End Class
End Namespace
