using System.Globalization;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILReportEngine
    {
        /// <summary>The report's definition as XML (DownloadReport.aspx reportexport), or "" with the engine error.</summary>
        public string ReportMakeExport(string reportId)
        {
            if (!int.TryParse(reportId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int id))
            {
                Engine.ClearError();
                Fail(ErrUserNotFound, "Report " + reportId + " was not found");
                return string.Empty;
            }
            return ReportGetDetails(id)?.XMLIdentity(true) ?? string.Empty;
        }
    }
}
