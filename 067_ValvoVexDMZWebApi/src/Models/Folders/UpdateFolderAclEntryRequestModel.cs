using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    ///     Defines the <see cref="UpdateFolderAclEntryRequestModel" />
    /// </summary>
    public class UpdateFolderAclEntryRequestModel : PatchModelBase
    {
        /// <summary>
        ///     Gets or sets the OverrideBehaviour
        /// </summary>
        public OverrideBehaviourType OverrideBehaviourType { get; set; }

        /// <summary>
        ///     Gets or sets the Permissions
        /// </summary>
        public FolderAclPermissionsModel Permissions { get; set; }
    }
}
