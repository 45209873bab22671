' Declares one lookup that takes a user ID and returns a list of FolderDto for writable folders.
Imports System.Collections.Generic

Public Interface IFoldersDAO
    Function GetWritableFolders(userId As String) As List(Of FolderDto)
End Interface
