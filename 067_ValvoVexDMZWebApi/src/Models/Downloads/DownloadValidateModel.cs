/*
 * Result of checking a download, stating only whether the hash matched.
 */
namespace ValvoVex.DMZ.WebApi.Models.Downloads
{
    public class DownloadValidateModel
    {
        public bool IsHashMatched { get; set; }
    }
}
