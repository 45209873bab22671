using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.PublicLink;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Public links as the download handler reads them, for a caller who is not signed on.</summary>
    public partial class SILPublicLinkEngine
    {
        /// <summary>
        /// The link with its file, when the link exists, has not expired, has downloads left and
        /// its file is not deleted; otherwise null (with the engine error).
        /// </summary>
        public FilePublicLinkDto GetFilePublicLinkAsAnonym(string linkId)
        {
            Engine.ClearError();
            DataRow link = Row("SELECT * FROM publiclinks WHERE ID=@id", P("@id", linkId ?? string.Empty));
            if (link == null)
            {
                Fail(ErrUserNotFound, "Public link " + linkId + " was not found");
                return null;
            }
            if (D(link, "ExpireStamp") <= DateTime.Now)
            {
                Fail(2104, "The public link has expired");
                return null;
            }
            if (!(link["DownloadLimit"] is DBNull) && I(link, "DownloadCount") >= I(link, "DownloadLimit"))
            {
                Fail(2105, "The public link's download limit is reached");
                return null;
            }
            DataRow f = Row("SELECT files.*, folders.FolderPath FROM files INNER JOIN folders ON folders.ID=files.FolderID WHERE files.ID=@f AND files.Deleted=0",
                P("@f", S(link, "FileID")));
            if (f == null)
            {
                Fail(ErrUserNotFound, "The file of public link " + linkId + " was not found");
                return null;
            }
            return new FilePublicLinkDto
            {
                Id = S(link, "ID"),
                OrgId = I(link, "InstID"),
                DownloadLimit = link["DownloadLimit"] is DBNull ? (int?)null : I(link, "DownloadLimit"),
                DownloadCount = I(link, "DownloadCount"),
                CreationDate = D(link, "CreateStamp"),
                ExpirationDate = D(link, "ExpireStamp"),
                File = AutoMapperless(SILFile.FromRow(f, S(f, "FolderPath"))),
            };
        }
    }

    public partial class SILFileEngine
    {
        /// <summary>True when two of the files have the same name (a zip of them needs other entry names).</summary>
        public bool FileListHasDuplicateFilenames(IEnumerable<string> fileIds)
        {
            var ids = fileIds.ToList();
            if (ids.Count < 2)
                return false;
            var parms = new Dictionary<string, object>();
            for (int i = 0; i < ids.Count; i++)
                parms["@f" + i] = ids[i];
            return Count("SELECT COUNT(*) FROM (SELECT OriginalFilename FROM files WHERE ID IN (" + string.Join(",", parms.Keys) +
                         ") GROUP BY OriginalFilename HAVING COUNT(*)>1) d", parms) > 0;
        }
    }

    public partial class SILFolderEngine
    {
        /// <summary>True when two files of the folder have the same name.</summary>
        public bool FolderHasDuplicateFilenames(int folderId)
        {
            return Count("SELECT COUNT(*) FROM (SELECT OriginalFilename FROM files WHERE FolderID=@f AND Deleted=0 GROUP BY OriginalFilename HAVING COUNT(*)>1) d",
                P("@f", folderId)) > 0;
        }
    }
}
