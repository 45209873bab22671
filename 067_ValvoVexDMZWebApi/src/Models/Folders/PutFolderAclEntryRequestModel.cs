using ValvoVex.DMZ.Application.Contracts.Folders.Acls;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    ///     Defines the <see cref="PutFolderAclEntryRequestModel" />
    /// </summary>
    public class PutFolderAclEntryRequestModel : BaseUpdateFolderAclEntryRequestModel
    {
        /// <summary>
        ///     Gets or sets the OverrideBehaviour
        /// </summary>
        public OverrideBehaviourType OverrideBehaviourType { get; set; } = OverrideBehaviourType.Overwrite;
    }
}
