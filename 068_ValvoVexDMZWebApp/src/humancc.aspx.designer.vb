Option Strict On
Option Explicit On

Partial Public Class humancc
End Class
