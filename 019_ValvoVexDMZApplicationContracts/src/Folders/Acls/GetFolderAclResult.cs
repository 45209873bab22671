/*
 * Result holding one ACL entry; FolderAcl starts as an empty entry rather than null.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Acls
{
    public class GetFolderAclResult : HasErrorResult
    {
        public FolderAclEntry FolderAcl { get; set; } = new FolderAclEntry();
    }
}
