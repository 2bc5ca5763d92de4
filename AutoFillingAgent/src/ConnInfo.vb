''' <summary>
''' Carries the server, database and user id that Fill passes to ReportToFill.
''' </summary>
<Serializable()> _
Public Structure ConnInfo
    Public Server As String
    Public DBName As String
    Public UserId As Long
    Public userName As String
End Structure
