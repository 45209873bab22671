Option Strict On
Option Explicit On

Partial Public Class ViewFile
End Class
