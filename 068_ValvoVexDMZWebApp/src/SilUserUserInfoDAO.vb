' Reports the home folder of the SILUser given at construction as a FolderDto; the userId argument
' plays no part.
Imports ValvoVex.DMZ.ClassLib

Public Class SilUserUserInfoDAO
    Implements IUserInfoDAO

    Private ReadOnly _objUser As SILUser

    Public Sub New(objUser As SILUser)
        _objUser = objUser
    End Sub

    Public Function GetHomeFolder(ByVal userId As String) As FolderDto Implements IUserInfoDAO.GetHomeFolder
        ' The user object is cast to UserDto to reach HomeFolderID, so it must be one at runtime.
        Return New FolderDto With {
                    .Id = CType(_objUser, ValvoVex.DMZ.Application.Contracts.Users.UserDto).HomeFolderID,
                    .Name = _objUser.HomeFolderName,
                    .FolderPath = _objUser.HomeFolderPath
                }
    End Function
End Class
