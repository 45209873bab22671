' Adapts the folder engine's list of upload-allowed folders to FolderDto objects for IFoldersDAO
' callers.
Imports System.Collections.Generic
Imports System.Linq
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core

Public Class SilEngineFoldersDAO
    Implements IFoldersDAO

    Private _objEngine As SILEngine

    Sub New(objEngine As SILEngine)
        Me._objEngine = objEngine
    End Sub

    Public Function GetWritableFolders(ByVal userId As String) As List(Of FolderDto) Implements IFoldersDAO.GetWritableFolders
        ' The userId argument is not passed on; the result depends only on the engine given at
        ' construction.
        Dim folders As List(Of SILDictionary(Of String, String)) = _objEngine.folderEngine.FolderListUploadAllowedQuick("Name", "", "", "")
        If folders Is Nothing Then Return Nothing
        Return folders.Select(Function(folder) MapFolderToDto(folder)).ToList()
    End Function

    Private Function MapFolderToDto(folderData As SILDictionary(Of String, String)) As FolderDto
        ' Each row must hold "ID", "Name" and "FolderPath" keys, and CType throws if ID is not
        ' numeric.
        Return New FolderDto With {
            .Id = CType(folderData("ID"), Long),
            .Name = folderData("Name"),
            .FolderPath = folderData("FolderPath")
        }
    End Function
End Class
