Option Strict On
Option Explicit On

Partial Public Class human
End Class
