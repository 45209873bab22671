namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// DTO containing Organization UI configuration information.
    /// </summary>
    public class OrgUiConfigurationDto
    {
        /// <summary>
        /// Show the file &amp; folder view in the main UI Header. (True = Shown, False = Hidden)
        /// </summary>
        public bool ShowFileAndFolder { get; set; }
        /// <summary>
        /// Show ad hoc packages in the main UI Header. (True = Shown, False = Hidden)
        /// </summary>
        public bool ShowAdHocPackage { get; set; }
        /// <summary>
        /// Show secure folder sharing in the main UI Header. (True = Shown, False = Hidden)
        /// </summary>
        public bool ShowSecureFolderSharing { get; set; }
    }
}
