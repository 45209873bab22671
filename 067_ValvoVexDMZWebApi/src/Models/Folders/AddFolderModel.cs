using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    ///     Defines the <see cref="AddFolderModel" />
    /// </summary>
    public class AddFolderModel
    {
        /// <summary>
        ///     Gets or sets the Name
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        ///     Gets or sets whether folder should inherit permissions
        /// </summary>
        public FolderInheritPermissionsEnum InheritPermissions { get; set; } = FolderInheritPermissionsEnum.InPlace;
    }
}
