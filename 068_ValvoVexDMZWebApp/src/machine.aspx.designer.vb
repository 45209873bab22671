Option Strict On
Option Explicit On

Partial Public Class machine 
End Class
