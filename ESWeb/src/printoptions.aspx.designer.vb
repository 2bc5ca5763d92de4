Option Strict On
Option Explicit On

Partial Public Class prePrintOptions
End Class
