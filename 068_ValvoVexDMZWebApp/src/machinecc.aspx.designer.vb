Option Strict On
Option Explicit On

Partial Public Class machinecc
End Class
