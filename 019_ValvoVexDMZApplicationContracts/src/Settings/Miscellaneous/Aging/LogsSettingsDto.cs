/*
 * Log retention setting and a flag for archiving logs.
 */
namespace ValvoVex.DMZ.Application.Contracts.Settings.Miscellaneous.Aging
{
    public class LogsSettingsDto
    {
        public int LogRetention { get; set; }
        public bool ArchiveLogs { get; set; }
    }

}
