''' <summary>
''' Builds wizard metadata by asking the user-info DAO for the home folder and the folders DAO for
''' the writable list, passing the same userId to both; either part is Nothing when its DAO returns
''' Nothing.
''' </summary>
Public Class WizardMetadataService
    Implements IWizardMetadataService

    Private ReadOnly _userinfoDao As IUserInfoDAO
    Private ReadOnly _foldersDao As IFoldersDAO

    Sub New(userinfoDao As IUserInfoDAO, foldersDao As IFoldersDAO)
        Me._userinfoDao = userinfoDao
        Me._foldersDao = foldersDao
    End Sub

    Public Function GetWizardMetadata(ByVal userId As String) As WizardMetadataDto Implements IWizardMetadataService.GetWizardMetadata
        Return New WizardMetadataDto With {
            .HomeFolder = _userinfoDao.GetHomeFolder(userId),
            .FolderList = _foldersDao.GetWritableFolders(userId)
        }
    End Function
End Class
