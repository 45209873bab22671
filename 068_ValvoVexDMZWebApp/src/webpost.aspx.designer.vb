Option Strict On
Option Explicit On

Partial Public Class webpost
End Class
