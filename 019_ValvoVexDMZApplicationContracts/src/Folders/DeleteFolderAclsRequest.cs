/*
 * Request naming the folder, the entity and, optionally, the entity type whose ACL entries are to
 * be deleted.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class DeleteFolderAclsRequest : IRequest
    {
        public string FolderId { get; set; }
        public string EntityId { get; set; }
        /// <summary>
        /// Nullable: it stays null when the empty constructor is used, while the second constructor
        /// always sets it.
        /// </summary>
        public FolderAclEntryTypeEnum? EntityType { get; set; }

        public DeleteFolderAclsRequest()
        {
        }

        public DeleteFolderAclsRequest(string folderId, string id, FolderAclEntryTypeEnum folderAclEntryType) : this()
        {
            this.EntityId = id;
            this.FolderId = folderId;
            this.EntityType = folderAclEntryType;
        }
    }
}
