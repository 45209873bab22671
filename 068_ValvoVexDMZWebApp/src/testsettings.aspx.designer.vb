Option Strict On
Option Explicit On


Partial Public Class testsettings

End Class
