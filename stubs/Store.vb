' Stand-in for the application server's database (not the real server): one in-memory DataSet,
' loaded on first use from the files data/*.xml beside this assembly and shared by every caller in
' the process. Writes change it and are lost at restart.
Imports System.Data
Imports System.IO

Friend Module Store
    Private mData As DataSet
    Private ReadOnly mLock As New Object

    ''' <summary>The whole store; every access goes through SyncLock Store.Lock.</summary>
    Friend ReadOnly Property Lock As Object
        Get
            Return mLock
        End Get
    End Property

    Friend Function Data() As DataSet
        SyncLock mLock
            If mData Is Nothing Then
                Dim ds As New DataSet("store")
                Dim dir As String = Path.GetDirectoryName(New Uri(GetType(Store).Assembly.CodeBase).LocalPath)
                For Each file As String In Directory.GetFiles(Path.Combine(dir, "data"), "*.xml")
                    Dim part As New DataSet("store")
                    part.ReadXml(file)
                    ds.Merge(part, False, MissingSchemaAction.Add)
                Next
                mData = ds
            End If
            Return mData
        End SyncLock
    End Function

    ''' <summary>The table of that name; an absent table is created with the given columns.</summary>
    Friend Function Table(ByVal name As String, ByVal ParamArray cols() As String) As DataTable
        SyncLock mLock
            Dim ds As DataSet = Data()
            Dim t As DataTable = ds.Tables(name)
            If t Is Nothing Then t = ds.Tables.Add(name)
            For Each c As String In cols
                If Not t.Columns.Contains(c) Then t.Columns.Add(c, GetType(String))
            Next
            Return t
        End SyncLock
    End Function

    ''' <summary>Rows of a table whose column equals the value (compared as text, ignoring case).</summary>
    Friend Function Find(ByVal name As String, ByVal col As String, ByVal value As Object) As DataRow()
        SyncLock mLock
            Dim t As DataTable = Table(name, col)
            Dim v As String = CStr(IIf(value Is Nothing, "", value))
            Return t.Select().Where(Function(r) String.Equals(CStr(IIf(IsDBNull(r(col)), "", r(col))), v, StringComparison.OrdinalIgnoreCase)).ToArray()
        End SyncLock
    End Function

    Friend Function FindOne(ByVal name As String, ByVal col As String, ByVal value As Object) As DataRow
        Dim rows() As DataRow = Find(name, col, value)
        If rows.Length = 0 Then Return Nothing
        Return rows(0)
    End Function

    ''' <summary>Adds a row from name/value pairs and returns it; "id" gets the next number when not given.</summary>
    Friend Function Add(ByVal name As String, ByVal ParamArray pairs() As Object) As DataRow
        SyncLock mLock
            Dim t As DataTable = Table(name, "id")
            Dim r As DataRow = t.NewRow()
            For i As Integer = 0 To pairs.Length - 2 Step 2
                Table(name, CStr(pairs(i)))
                r(CStr(pairs(i))) = CStr(pairs(i + 1))
            Next
            If IsDBNull(r("id")) Then r("id") = CStr(NextId(name))
            t.Rows.Add(r)
            Return r
        End SyncLock
    End Function

    Friend Function NextId(ByVal name As String) As Long
        SyncLock mLock
            Dim max As Long = 0
            For Each r As DataRow In Table(name, "id").Rows
                If r.RowState <> DataRowState.Deleted AndAlso IsNumeric(r("id")) AndAlso CLng(r("id")) > max Then max = CLng(r("id"))
            Next
            Return max + 1
        End SyncLock
    End Function

    ''' <summary>A column's text, "" when absent or empty.</summary>
    Friend Function Txt(ByVal r As DataRow, ByVal col As String) As String
        If r Is Nothing OrElse Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return ""
        Return CStr(r(col))
    End Function

    Friend Function Num(ByVal r As DataRow, ByVal col As String) As Long
        Dim s As String = Txt(r, col)
        If IsNumeric(s) Then Return CLng(s)
        Return 0
    End Function

    Friend Function Flag(ByVal r As DataRow, ByVal col As String) As Boolean
        Dim s As String = Txt(r, col).ToLower()
        Return s = "1" OrElse s = "true"
    End Function
End Module

''' <summary>What every server object of the stand-in shares: a connection and the last error.</summary>
Public MustInherit Class ServerObject
    Protected mServer As String
    Protected mDb As String
    Public errNumber As Long
    Public errDescription As String = ""

    ''' <summary>Succeeds for a non-empty server name.</summary>
    Public Overridable Function connect(ByVal server As String, ByVal db As String, Optional ByVal extra As String = "") As Boolean
        ClearErr()
        If server Is Nothing OrElse server.Trim() = "" Then Return Fail(-1, "No server name given.")
        mServer = server
        mDb = db
        Return True
    End Function

    Protected Sub ClearErr()
        errNumber = 0
        errDescription = ""
    End Sub

    Protected Function Fail(ByVal number As Long, ByVal desc As String) As Boolean
        errNumber = number
        errDescription = desc
        Return False
    End Function
End Class
