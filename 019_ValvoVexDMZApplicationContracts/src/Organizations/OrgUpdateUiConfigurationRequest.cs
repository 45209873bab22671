namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Request to modify the UI configuration for an Organization.
    /// </summary>
    public class OrgUpdateUiConfigurationRequest : OrgRequest
    {
        /// <summary>
        /// Show the file &amp; folder view in the main UI header.
        /// </summary>
        public bool ShowFileAndFolder { get; set; }
        /// <summary>
        /// Show ad hoc packages in the main UI header.
        /// </summary>
        public bool ShowAdHocPackage { get; set; }
        /// <summary>
        /// Show secure folder sharing in the main UI header.
        /// </summary>
        public bool ShowSecureFolderSharing { get; set; }
    }
}
