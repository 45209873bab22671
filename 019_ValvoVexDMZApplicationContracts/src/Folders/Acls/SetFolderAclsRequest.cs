/*
 * Request to set an entity's permissions on a folder, with an optional notification message and an
 * override behaviour. EntityId must pass the required and GUID checks, while the int FolderId
 * carries no validator.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Validation;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Acls
{
    public class SetFolderAclsRequest : IRequest
    {
        public int FolderId { get; set; }

        [RequiredValidator(Message = Messages.IncorrectFields)]
        [GuidValidator(Message = Messages.IncorrectFields)]
        public string EntityId { get; set; }

        public bool NeedOverwritePermissions { get; set; }

        public FolderAclEntryTypeEnum? EntityType { get; set; }

        public IFolderAclPermissions Permissions { get; set; }

        public string NotificationMessage { get; set; }

        public OverrideBehaviourType OverrideBehaviourType { get; set; }

        public SetFolderAclsRequest()
        {
        }

        /// <summary>
        /// Sets only the folder and the entity; permissions, type and flags stay at their defaults
        /// until assigned.
        /// </summary>
        public SetFolderAclsRequest(int folderId, string id)
            : this()
        {
            this.EntityId = id;
            this.FolderId = folderId;
        }
    }
}
