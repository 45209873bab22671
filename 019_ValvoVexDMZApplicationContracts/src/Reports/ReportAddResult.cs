/*
 * Result of adding a report: the stored ReportDto, or an Error.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    public class ReportAddResult : HasErrorResult
    {
        public ReportDto Report { get; set; }
    }
}
