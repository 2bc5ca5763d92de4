Namespace Global.PridaLio

    ''' <summary>Error numbers the pages report; 3859: the session (its connection) is lost.</summary>
    Public Enum errCode
        DbConNotFound = 3859
    End Enum
End Namespace
