Option Strict On
Option Explicit On

Partial Public Class machine2
End Class
