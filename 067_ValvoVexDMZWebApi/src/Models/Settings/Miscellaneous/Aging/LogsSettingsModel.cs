namespace ValvoVex.DMZ.WebApi.Models.Settings.Miscellaneous.Aging
{
    /// <summary>
    /// Represents the log section of the Aging api
    /// </summary>
    public class LogsSettingsModel
    {
        /// <summary>
        /// Number of days to retain log details.
        /// </summary>
        public int LogRetention { get; set; }

        /// <summary>
        /// Archive the logs to separate files, formatted to be easily searchable and
        /// exportable. (.csv)
        /// </summary>
        public bool ArchiveLogs { get; set; }
    }
}
