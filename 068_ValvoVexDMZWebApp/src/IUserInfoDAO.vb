''' <summary>
''' Declares one lookup that takes a user ID and returns that user's home folder as a FolderDto.
''' </summary>
Public Interface IUserInfoDAO
    Function GetHomeFolder(userId As String) As FolderDto
End Interface
