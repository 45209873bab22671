Option Strict On
Option Explicit On

Partial Public Class ViewGraph

End Class
