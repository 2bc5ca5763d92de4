Option Strict On
Option Explicit On


Partial Public Class currentMsg
End Class
