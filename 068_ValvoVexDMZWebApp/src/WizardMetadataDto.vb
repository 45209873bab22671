' Pairs a user's home folder with the folders they may upload to.
Imports System.Collections.Generic
Public Class WizardMetadataDto
    Public Property HomeFolder As FolderDto
    Public Property FolderList As List(Of FolderDto)
End Class
