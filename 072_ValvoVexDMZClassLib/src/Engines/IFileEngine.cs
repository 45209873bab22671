using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Files: details, listings, copy/move/rename/delete and the "new file" marks.</summary>
    public interface IFileEngine
    {
        SILFile FileGetDetails(string fileId);

        SILFile FileGetDetailsInternal(string fileId, string publicLinkId);

        SILFile FileTempAttachmentGetDetails(string fileId);

        List<SILFile> FilesListAll(ref OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy, bool sortAscending, bool newOnly);

        int FileCopy(string fileId, int destinationFolderId, string format, string keepOrigUploader, bool audit, bool reserved, string reserved2);

        bool FileMove(string fileId, int destinationFolderId, string pathHash, string format, string keepOrigUploader);

        bool FileRename(string fileId, string folderId, string newName);

        bool FileDelete(string fileId, bool sendNotification, bool checkAcl);

        bool FileCreateNewFileTokenForCurrentUser(string fileId);

        bool FileDeleteNewFileTokenForCurrentUser(string fileId);

        bool FileCreateNewFileTokenForUser(string fileId, string userId, ref SILUser user);

        bool FileDeleteNewFileTokensForUser(string fileId, string userId, ref SILUser user);

        List<FileIsNewForUserDto> FileGetPagedRenewInfo(string fileId, ref OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy, bool sortAscending);
    }
}
