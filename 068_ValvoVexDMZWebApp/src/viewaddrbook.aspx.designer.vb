Option Strict On
Option Explicit On

Partial Public Class viewaddrbook
End Class
