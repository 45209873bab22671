Option Strict On
Option Explicit On


Partial Public Class guestaccess

End Class
