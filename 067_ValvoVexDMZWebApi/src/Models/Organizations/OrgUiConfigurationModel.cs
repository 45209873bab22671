namespace ValvoVex.DMZ.WebApi.Models.Organizations
{
    /// <summary>
    /// Gets or sets which user interface areas are shown: files and folders, ad hoc packages, and
    /// secure folder sharing.
    /// </summary>
    public class OrgUiConfigurationModel
    {
        /// <summary>
        /// Gets or sets a value indicating whether user can access folders and files.
        /// </summary>
        public bool ShowFileAndFolder { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether user can access packages.
        /// </summary>
        public bool ShowAdHocPackage { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether user can access secure file sharing.
        /// </summary>
        public bool ShowSecureFolderSharing { get; set; }
    }
}
