Option Strict On
Option Explicit On


Partial Public Class DownloadFile

End Class
