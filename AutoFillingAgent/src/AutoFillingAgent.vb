' Works out which report cells need their formulas recalculated, and exposes a COM entry point
' that fills a report. ReportFormula reads XML held by a ReportToFill: template cells, table
' fields, record data and the formula map of "rc" ranges with "pc" children. It builds one shared
' Hashtable that maps "sheet-row-col" keys to a depth number. Each public property clears that
' table and refills it. GetCellsToCalByParam then recursively adds every rc cell whose pc range
' covers a changed cell. ComClass_AutoFillingAgent.Fill builds a ReportToFill and calls FillMe. It
' logs any exception to a file and returns False.
Imports System.Data
Imports System.Data.SqlClient
Imports ADODB
Imports System.IO
Imports System.Text

Public Class ReportFormula
    Private moReport As ReportToFill
    ''' <summary>
    ''' Keys come from JoinId and values from GetFormulaDeep. Every insertion is guarded by
    ''' ContainsKey, so each cell is stored once, with the depth of the first path that reached it.
    ''' </summary>
    Private mhFormulaCells As New Collections.Hashtable
    ''' <summary>
    ''' Every query reads moTpRoot, moFsRoot, moTsNode, moRcRoot and DataArray through this
    ''' reference at call time, so those must be populated before either property is read.
    ''' </summary>
    Public Sub New(ByRef Report As ReportToFill)
        moReport = Report
    End Sub

    ''' <summary>
    ''' Returns the same Hashtable instance as FormulasAfterAppRules, so a table returned earlier is
    ''' emptied and refilled by the next read of either property.
    ''' </summary>
    Public ReadOnly Property FormulasOnLoad() As Collections.Hashtable
        Get
            Clear()
            GetFomulaCellsOnPageLoad()
            Return mhFormulaCells
        End Get
    End Property

    Public ReadOnly Property FormulasAfterAppRules(ByVal fldIds As String) As Collections.Hashtable
        Get
            Clear()
            GetFomulaCellsAfterAppRules(fldIds)
            Return mhFormulaCells
        End Get
    End Property

    Public Sub Clear()
        mhFormulaCells.Clear()
    End Sub

    Private Sub GetFomulaCellsAfterAppRules(ByVal fldIds As String)
        Dim xNode As Xml.XmlElement
        Dim oTsNode As Xml.XmlElement = moReport.moTpRoot.SelectSingleNode("ts")
        Dim oFsNode As Xml.XmlElement = moReport.moTpRoot.SelectSingleNode("WebContent/fs")
        ' Both the list and each @i are wrapped in commas so ids match whole. With fldIds "3,12",
        ' field 2 tests ",2," against ",3,12," and does not match, though "2" occurs inside "12".
        Dim xNodeList As Xml.XmlNodeList = oTsNode.SelectNodes("t/f[contains('," & fldIds & ",',concat(',',@i,','))]")
        Dim sh As Integer
        Dim c1, c2, _
            r1, r2, i, j As Long
        ' Every cell in the field's rectangle counts as changed. Dependents are looked up in the
        ' WebContent/fs formula map, not in moFsRoot.
        For Each xNode In xNodeList
            sh = CInt(xNode.GetAttribute("sh"))
            r1 = CLng(xNode.GetAttribute("r1"))
            c1 = CLng(xNode.GetAttribute("c1"))
            r2 = CLng(xNode.GetAttribute("r2"))
            c2 = CLng(xNode.GetAttribute("c2"))
            For i = r1 To r2
                For j = c1 To c2
                    GetCellsToCalByParam(sh, i, j, oFsNode, mhFormulaCells)
                Next
            Next
        Next
    End Sub

    Private Sub GetFomulaCellsOnPageLoad()
        mhFormulaCells.Clear()
        Dim sh As Integer
        Dim r, c As Long
        Dim xNode As Xml.XmlElement
        Dim xNodeList As Xml.XmlNodeList
        Dim rcNode As Xml.XmlElement
        ' First pass covers template cells flagged fs=1 without inf. Each cell takes its depth
        ' from the rc range whose rectangle contains it.
        xNodeList = moReport.moTpRoot.SelectNodes("WebContent/cs/cssh/c[@fs=1 and not(@inf)]")
        For Each xNode In xNodeList

            With xNode
                ' The sheet number comes from the parent cssh element's i attribute.
                sh = CInt(CType(.ParentNode, Xml.XmlElement).GetAttribute("i"))
                r = CLng(.GetAttribute("r1"))
                c = CLng(.GetAttribute("c1"))
                Dim sCellID As String = JoinId(sh, r, c)
                If Not mhFormulaCells.ContainsKey(sCellID) Then
                    rcNode = moReport.moFsRoot.SelectSingleNode("fm/rcs/rc[@sh='" & sh.ToString _
                        & "' and  @r1<=" & r.ToString _
                        & " and @r2>=" & r.ToString _
                        & " and @c1<=" & c.ToString _
                        & " and @c2>=" & c.ToString & "]")
                    mhFormulaCells.Add(sCellID, GetFormulaDeep(r, c, rcNode))
                End If
            End With
        Next

        ' Second pass covers rc ranges that have no pc children.
        xNodeList = moReport.moFsRoot.SelectNodes("fm/rcs/rc[count(pc)=0]")
        For Each rcNode In xNodeList
            GetFormulaCellsInRC(rcNode)
        Next

        Dim oTNode As Xml.XmlElement
        Dim fNode As Xml.XmlElement
        Dim ri As String
        Dim di As Integer
        Dim oReportDataNodeList As Xml.XmlNodeList
        ' Third pass maps each non-empty record field of tables whose s is not 3 to its cell, then
        ' collects that cell's dependents.
        xNodeList = moReport.moTsNode.SelectNodes("t[@s!=3]")
        For Each oTNode In xNodeList
            ri = oTNode.GetAttribute("i")
            di = CInt(oTNode.GetAttribute("s"))
            oReportDataNodeList = moReport.moRcRoot.SelectNodes("d/t/r/f[../../@i=" & ri & " and @v!='']")
            Dim oReportDataNode As Xml.XmlElement
            Dim fi As String
            For Each oReportDataNode In oReportDataNodeList
                fi = oReportDataNode.GetAttribute("i")
                fNode = CType(oTNode.SelectSingleNode("f[@i=" & fi & "]"), Xml.XmlElement)
                sh = CInt(fNode.GetAttribute("sh"))
                r = CLng(fNode.GetAttribute("r1"))
                c = CLng(fNode.GetAttribute("c1"))
                ' Row-wise tables shift down by the record number n, and column-wise tables shift
                ' right. For example, a field at r1=5 in record n=3 lands on row 7. Any other
                ' style keeps the field's own cell.
                Select Case di
                    Case ReportToFill.esStyleByRow
                        r = r + CLng(oReportDataNode.ParentNode.Attributes("n").Value) - 1
                    Case ReportToFill.esStyleByCol
                        c = c + CLng(oReportDataNode.ParentNode.Attributes("n").Value) - 1
                End Select
                GetCellsToCalByParam(sh, r, c, moReport.moFsRoot, mhFormulaCells)
            Next
        Next

        ' Fourth pass treats template cells holding a value other than empty or "0" as sources and
        ' collects what depends on them.
        xNodeList = moReport.moTpRoot.SelectNodes("WebContent/cs/cssh/c[not(@inf) and ./val[@v!='' and @v!='0']]")
        For Each xNode In xNodeList

            With xNode
                sh = CInt(CType(.ParentNode, Xml.XmlElement).GetAttribute("i"))
                r = CLng(.GetAttribute("r1"))
                c = CLng(.GetAttribute("c1"))
                GetCellsToCalByParam(sh, r, c, moReport.moFsRoot, mhFormulaCells)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Adds only those cells of the rc rectangle whose current value in DataArray is "" or "0",
    ''' then follows their dependents. ArrV is indexed by sh - 1, so sheet numbers in the XML start
    ''' at 1.
    ''' </summary>
    Private Sub GetFormulaCellsInRC(ByVal oRcNode As Xml.XmlElement)
        With oRcNode
            Dim sh As Integer = CInt(.GetAttribute("sh"))
            Dim r1, c1, r2, c2, r, c As Long
            r1 = CLng(.GetAttribute("r1"))
            c1 = CLng(.GetAttribute("c1"))
            r2 = CLng(.GetAttribute("r2"))
            c2 = CLng(.GetAttribute("c2"))
            Dim id As String
            For r = r1 To r2
                For c = c1 To c2
                    id = JoinId(sh, r, c)
                    If Not mhFormulaCells.ContainsKey(id) Then
                        If moReport.DataArray.ArrV(sh - 1)(r)(c) = "" Or moReport.DataArray.ArrV(sh - 1)(r)(c) = "0" _
                            Then
                            mhFormulaCells.Add(id, GetFormulaDeep(r, c, oRcNode))

                            GetCellsToCalByParam(sh, r, c, moReport.moFsRoot, mhFormulaCells)
                        End If
                    End If
                Next
            Next
        End With
    End Sub

    ''' <summary>
    ''' Sheet 2, row 10, column 3 gives "2-10-3".
    ''' </summary>
    Private Function JoinId(ByVal sh As Integer, ByVal r As Long, ByVal c As Long) As String
        Return sh.ToString & "-" & r.ToString & "-" & c.ToString
    End Function

    ''' <summary>
    ''' Starts from the rc node's deep value and adds the cell's offset times step along rows when
    ''' the range spans several rows, and likewise along columns. A missing step counts as 0. For
    ''' example, deep 4, r1 10, step 1 and r 13 give 7.
    ''' </summary>
    Private Function GetFormulaDeep(ByVal r As Long, ByVal c As Long, _
        ByVal rcNode As Xml.XmlElement) As Integer
        Dim deep As Integer = CInt(rcNode.GetAttribute("deep"))
        Dim i As Integer = 0
        If CLng(rcNode.GetAttribute("r2")) > CLng(rcNode.GetAttribute("r1")) Then
            If Not rcNode.Attributes.GetNamedItem("step") Is Nothing Then
                i = CInt(rcNode.GetAttribute("step"))
            Else
                i = 0
            End If
            deep = CInt(deep + (r - CDbl(rcNode.GetAttribute("r1"))) * i)
        End If
        If CLng(rcNode.GetAttribute("c2")) > CLng(rcNode.GetAttribute("c1")) Then
            If Not rcNode.Attributes.GetNamedItem("step") Is Nothing Then
                i = CInt(rcNode.GetAttribute("step"))
            Else
                i = 0
            End If
            deep = CInt(deep + (c - CDbl(rcNode.GetAttribute("c1"))) * i)
        End If
        Return deep
    End Function

    ''' <summary>
    ''' Finds pc ranges on sheet sh that contain the cell, either in their own rectangle or with
    ''' r2_n or c2_n as the extended upper bound. The matching parent rc cells are the ones to
    ''' recalculate. Each cell is added before recursing and skipped once present, so cyclic
    ''' references end.
    ''' </summary>
    Private Sub GetCellsToCalByParam(ByVal sh As Integer, ByVal r As Long, ByVal c As Long, _
        ByVal fsRoot As Xml.XmlElement, ByRef hFormulaCells As Collections.Hashtable)
        Dim iR1, iR2, i, j As Long
        Dim iC1, iC2 As Long
        Dim sXpathExp As String = ""

        Dim rcSh As Integer
        sXpathExp = "fm/rcs/rc/pc[@sh='" & sh & "' and ("
        sXpathExp = sXpathExp & "(@r1<=" & r.ToString & " and @r2>=" & r.ToString _
                        & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & ")"
        sXpathExp = sXpathExp & " or (@r1<=" & r.ToString & " and @r2_n>=" & r.ToString _
                        & " and @c1<=" & c.ToString & " and @c2>=" & c.ToString & ")"
        sXpathExp = sXpathExp & " or (@r1<=" & r.ToString & " and @r2>=" & r.ToString _
                        & " and @c1<=" & c.ToString & " and @c2_n>=" & c.ToString & ")"
        sXpathExp = sXpathExp & ")]"
        Dim xNodeList As Xml.XmlNodeList = fsRoot.SelectNodes(sXpathExp)
        Dim oPcNode, oRcNode As Xml.XmlElement
        Dim sId As String
        For Each oPcNode In xNodeList

            oRcNode = CType(oPcNode.ParentNode, Xml.XmlElement)
            rcSh = CInt(oRcNode.GetAttribute("sh"))
            ' For a multi-cell rc, GetResultRng narrows the rectangle to the cells fed by this
            ' particular cell.
            If CLng(oRcNode.GetAttribute("r2")) > CLng(oRcNode.GetAttribute("r1")) _
                Or CLng(oRcNode.GetAttribute("c2")) > CLng(oRcNode.GetAttribute("c1")) Then
                GetResultRng(oPcNode, oRcNode, r, c, iR1, iC1, iR2, iC2)

                For i = iR1 To iR2
                    For j = iC1 To iC2
                        sId = JoinId(rcSh, i, j)
                        If Not hFormulaCells.ContainsKey(sId) Then
                            hFormulaCells.Add(sId, GetFormulaDeep(i, j, oRcNode))
                            GetCellsToCalByParam(rcSh, i, j, fsRoot, hFormulaCells)
                        End If
                    Next
                Next
            Else
                ' For a single-cell rc, its top-left cell is the only dependent.
                iR1 = CLng(oRcNode.GetAttribute("r1"))
                iC1 = CLng(oRcNode.GetAttribute("c1"))
                sId = JoinId(rcSh, iR1, iC1)
                If Not hFormulaCells.ContainsKey(sId) Then
                    hFormulaCells.Add(sId, GetFormulaDeep(iR1, iC1, oRcNode))
                    GetCellsToCalByParam(rcSh, iR1, iC1, fsRoot, hFormulaCells)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Starts from the whole rc rectangle. When the pc window slides (r1 &lt; r1_n and r2 &lt;
    ''' r2_n), it tries offsets k from 0 to r1_n - r1 and keeps the first (i) and last (j) k whose
    ''' window r1+k..r2+k covers r. Rows become rc.r1+i to rc.r1+j. For example, with pc 2..4, r1_n
    ''' 5, r 4 and rc.r1 10, k values 0, 1 and 2 cover the cell, giving rows 10 to 12.
    ''' </summary>
    Private Sub GetResultRng(ByVal pcNode As Xml.XmlElement, ByVal rcNode As Xml.XmlElement, ByVal r As Long, _
        ByVal c As Long, ByRef r1 As Long, ByRef c1 As Long, ByRef r2 As Long, ByRef c2 As Long)
        r1 = CLng(rcNode.GetAttribute("r1"))
        r2 = CLng(rcNode.GetAttribute("r2"))
        c1 = CLng(rcNode.GetAttribute("c1"))
        c2 = CLng(rcNode.GetAttribute("c2"))

        Dim i, j, k As Long
        If CLng(rcNode.GetAttribute("r2")) > CLng(rcNode.GetAttribute("r1")) Then
            If CLng(pcNode.GetAttribute("r1")) < CLng(pcNode.GetAttribute("r1_n")) _
                And CLng(pcNode.GetAttribute("r2")) < CLng(pcNode.GetAttribute("r2_n")) Then
                i = -1
                j = -1
                For k = 0 To CLng(CDbl(pcNode.GetAttribute("r1_n")) - CDbl(pcNode.GetAttribute("r1")))
                    If CDbl(pcNode.GetAttribute("r1")) + k <= r And _
                        r <= CDbl(pcNode.GetAttribute("r2")) + k Then
                        If i = -1 Then
                            i = k
                        End If
                    Else
                        If i <> -1 Then
                            j = k - 1
                            Exit For
                        End If
                    End If
                Next
                ' When the loop runs to its end without Exit For, k sits one past the bound, so k
                ' - 1 is the last covering offset.
                If i <> -1 And j = -1 Then j = k - 1
                ' If no offset covers the cell, both i and j are 0 and only the first row or
                ' column is used.
                If i = -1 Then i = 0
                If j = -1 Then j = 0
                r1 = CLng(CDbl(rcNode.GetAttribute("r1")) + i)
                r2 = CLng(CDbl(rcNode.GetAttribute("r1")) + j)

            End If
        End If
        If CLng(rcNode.GetAttribute("c2")) > CLng(rcNode.GetAttribute("c1")) Then

            If CLng(pcNode.GetAttribute("c1")) < CLng(pcNode.GetAttribute("c1_n")) _
                And CLng(pcNode.GetAttribute("c2")) < CLng(pcNode.GetAttribute("c2_n")) Then
                i = -1
                j = -1
                For k = 0 To CLng(CDbl(pcNode.GetAttribute("c1_n")) - CDbl(pcNode.GetAttribute("c1")))
                    If CDbl(pcNode.GetAttribute("c1")) + k <= c And _
                        c <= CDbl(pcNode.GetAttribute("c2")) + k Then
                        If i = -1 Then
                            i = k
                        End If
                    Else
                        If i <> -1 Then
                            j = k - 1
                            Exit For
                        End If
                    End If
                Next
                If i <> -1 And j = -1 Then j = k - 1
                If i = -1 Then i = 0
                If j = -1 Then j = 0
                c1 = CLng(CDbl(rcNode.GetAttribute("c1")) + i)
                c2 = CLng(CDbl(rcNode.GetAttribute("c1")) + j)
            End If

        End If
        ' Clamping keeps the caller's loops running at least once.
        If r2 < r1 Then r2 = r1
        If c2 < c1 Then c2 = c1
    End Sub


End Class

<ComClass(ComClass_AutoFillingAgent.ClassId, ComClass_AutoFillingAgent.InterfaceId, ComClass_AutoFillingAgent.EventsId)> _
Public Class ComClass_AutoFillingAgent

    ''' <summary>
    ''' These fixed identities are what COM registration records for the class, interface and
    ''' events, so changing them breaks clients that are already registered.
    ''' </summary>
    Public Const ClassId As String = "5CCE5B72-A327-4B17-9F42-D03D32696C91"
    Public Const InterfaceId As String = "68421EEC-37E1-4979-A929-6C95A6A77316"
    Public Const EventsId As String = "81EB29BE-C218-4B05-AE39-076B8D6863D1"

    Private Report As ReportToFill
    Public UserId As Integer
    Private msAppPath As String = ""
    ' default implementation
    Public Function Test(ByVal RtId As String, ByVal UserId As String, _
        ByVal Server As String, ByVal DBName As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Replaces Report on every call. A non-numeric UserId makes CLng throw, which the general
    ''' handler logs before returning False. Both handlers behave the same way.
    ''' </summary>
    Public Function Fill(ByVal RtId As String, ByVal UserId As String, _
        ByVal Server As String, ByVal DBName As String, _
        Optional ByVal initData As String = "") As Boolean
        Dim oConn As ConnInfo

        Try
            oConn.UserId = CLng(UserId)
            oConn.Server = Server
            oConn.DBName = DBName
            Report = New ReportToFill(RtId, oConn, initData)
            Me.UserId = CInt(CLng(UserId))
            Report.FillMe()


        Catch oEx As AutoFillingException
            LoggingError(oEx)
            Return False
        Catch generalEx As Exception
            LoggingError(generalEx)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Appends one tab-separated line holding the date, the time, the component name, "-1" and the
    ''' message. It does nothing when AppPath is empty.
    ''' </summary>
    Private Function LoggingError(ByRef Ex As Exception)
        Dim oFile As FileStream
        Dim oStream As StreamWriter
        If AppPath = "" Then Exit Function
        oFile = New FileStream(AppPath & "\\ESLog.txt", FileMode.OpenOrCreate, FileAccess.Write)
        oStream = New StreamWriter(oFile, System.Text.ASCIIEncoding.Default)
        ' OpenOrCreate positions the stream at the start, so seeking to the end makes the write
        ' append instead of overwriting.
        oStream.BaseStream.Seek(0, SeekOrigin.End)
        oStream.WriteLine(Now.ToShortDateString & vbTab & Now.ToLongTimeString _
                & vbTab & "AutoFillingAgent" & vbTab & "-1" _
                & vbTab & Ex.Message)
        oStream.Close()
        oFile.Close()
    End Function
    ''' <summary>
    ''' Reads the AppPath value from HKLM once and caches it. If the key is absent the value stays
    ''' "" and the lookup is retried on each call.
    ''' </summary>
    Private ReadOnly Property AppPath() As String
        Get
            If msAppPath = "" Then
                Dim key As Microsoft.Win32.RegistryKey
                key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Cynoren\\Excel Server", _
                    False)
                If Not key Is Nothing Then
                    msAppPath = CStr(key.GetValue("AppPath"))
                    key.Close()
                End If

            End If
            Return msAppPath
        End Get
    End Property
End Class
