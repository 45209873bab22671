/*
 * Input for adding a folder: a name, an inheritance mode, and the folder id held by the base
 * request.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderAddRequest : FolderRequest
    {
        public FolderAddRequest()
        {
        }

        public FolderAddRequest(int id) : base(id)
        {
        }

        public string Name { get; set; }

        /// <summary>
        /// Callers that omit this value get Always.
        /// </summary>
        public FolderInheritPermissionsEnum InheritPermissions { get; set; } = FolderInheritPermissionsEnum.Always;
    }
}
