Option Strict On
Option Explicit On


Partial Public Class AS2Receiver

End Class
