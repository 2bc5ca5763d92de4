''' <summary>
''' Report-filling exception type that Fill catches and logs separately.
''' </summary>
Public Class AutoFillingException
    Inherits ApplicationException
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class
