Option Strict On
Option Explicit On


Partial Public Class ThinPoll
End Class
