Option Strict On
Option Explicit On


Partial Public Class certtouser

End Class
