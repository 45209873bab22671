Option Strict On
Option Explicit On

Partial Public Class DownloadReport
End Class
