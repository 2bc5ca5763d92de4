Option Strict On
Option Explicit On


Partial Public Class frmSelectUserS
End Class
