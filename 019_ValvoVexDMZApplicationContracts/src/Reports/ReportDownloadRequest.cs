/*
 * Download request for report Id; Format is optional and may be null.
 */
namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    public class ReportDownloadRequest : ReportRequest
    {
        public ReportOutputFormats? Format { get; set; }
    }
}
