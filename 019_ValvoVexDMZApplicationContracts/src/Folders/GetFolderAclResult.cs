/*
 * Result for one folder ACL entry, with errors held by HasErrorResult.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class GetFolderAclResult : HasErrorResult
    {
        /// <summary>
        /// Starts as an empty entry, never null.
        /// </summary>
        public FolderAclEntry FolderAcl { get; set; } = new FolderAclEntry();
    }
}
