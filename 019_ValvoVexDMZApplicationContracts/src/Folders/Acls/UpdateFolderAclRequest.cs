/*
 * Request to change an entity's permissions on a folder. The folder is named by an int id and the
 * entity by a required GUID string, along with the override behaviour to apply.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Validation;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Acls
{
    public class UpdateFolderAclRequest : IRequest
    {
        public int FolderId { get; set; }

        [RequiredValidator(Message = Messages.IncorrectFields)]
        [GuidValidator(Message = Messages.IncorrectFields)]
        public string EntityId { get; set; }

        public OverrideBehaviourType OverrideBehaviourType { get; set; }

        public IFolderAclPermissions Permissions { get; set; }
    }
}
