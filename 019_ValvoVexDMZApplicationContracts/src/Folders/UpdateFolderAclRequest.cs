/*
 * Carries replacement permissions for one entity on one folder, with no type, overwrite flag or
 * message.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class UpdateFolderAclRequest : IRequest
    {
        public string FolderId { get; set; }
        public string EntityId { get; set; }
        public IFolderAclPermissions Permissions { get; set; }
    }
}
