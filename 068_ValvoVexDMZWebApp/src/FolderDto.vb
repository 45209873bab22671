''' <summary>
''' Carries one folder's numeric ID, display name and path.
''' </summary>
Public Class FolderDto
    Public Property Id As Long
    Public Property Name As String
    Public Property FolderPath As String
End Class
