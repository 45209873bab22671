/*
 * Request to set the ACL permissions one entity holds on one folder, with an overwrite flag and a
 * notification message.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class SetFolderAclsRequest : IRequest
    {
        public string FolderId { get; set; }
        public string EntityId { get; set; }

        public bool NeedOverwritePermissions { get; set; }

        public FolderAclEntryTypeEnum? EntityType { get; set; }

        public IFolderAclPermissions Permissions { get; set; }

        public string NotificationMessage { get; set; }

        public SetFolderAclsRequest()
        {
        }

        /// <summary>
        /// Sets only the folder and entity. EntityType, Permissions and NotificationMessage stay
        /// null, and NeedOverwritePermissions stays false.
        /// </summary>
        public SetFolderAclsRequest(string folderId, string id) : this()
        {
            this.EntityId = id;
            this.FolderId = folderId;
        }
    }
}
