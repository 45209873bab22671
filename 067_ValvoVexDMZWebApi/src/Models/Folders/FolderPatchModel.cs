namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    ///     Defines the <see cref="FolderPatchModel" />
    /// </summary>
    public class FolderPatchModel : PatchModelBase
    {
        /// <summary>
        ///     Gets or sets the Name
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        ///     Gets or sets the Description
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        ///     Gets or sets value indicating whether inherit access on patch.
        /// </summary>
        public bool? InheritAccess { get; set; }
    }
}
