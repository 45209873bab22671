/*
 * Request naming one entity's ACL entries on a folder for deletion. EntityId must be a GUID, and
 * EntityType is nullable.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Validation;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Acls
{
    public class DeleteFolderAclsRequest : IRequest
    {
        public int FolderId { get; set; }

        [RequiredValidator(Message = Messages.IncorrectFields)]
        [GuidValidator(Message = Messages.IncorrectFields)]
        public string EntityId { get; set; }

        /// <summary>
        /// Stays null when the parameterless constructor is used.
        /// </summary>
        public FolderAclEntryTypeEnum? EntityType { get; set; }

        public DeleteFolderAclsRequest()
        {
        }

        /// <summary>
        /// Sets all three fields; the chained empty constructor does no work.
        /// </summary>
        public DeleteFolderAclsRequest(int folderId, string id, FolderAclEntryTypeEnum folderAclEntryType)
            : this()
        {
            this.EntityId = id;
            this.FolderId = folderId;
            this.EntityType = folderAclEntryType;
        }
    }
}
