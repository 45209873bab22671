using System.Collections.Generic;
using System.Globalization;
using ValvoVex.DMZ.Application.Contracts.Reports;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Report transactions of the machine interface.</summary>
    public partial class SILReportEngine
    {
        /// <summary>The ID of the organization's report with that title, or "0".</summary>
        public string ReportNameToId(string title)
        {
            Engine.ClearError();
            if (!MayRun())
                return "0";
            string id = Value("SELECT ID FROM reports WHERE ReportTitle=@t AND InstID=@i ORDER BY ID", P("@t", title ?? string.Empty, "@i", User.InstID));
            return id == string.Empty ? "0" : id;
        }

        /// <summary>The report run and formatted in its own output format, or "" (with the engine error) when it fails.</summary>
        public string ReportRun(string reportId)
        {
            ReportOutputFormats? format = null;
            string name = string.Empty, fileName = string.Empty, contentType = string.Empty, query = string.Empty;
            int count = 0;
            bool more = false;
            IEnumerable<IEnumerable<ReportRunColumnResultDto>> rows = null;
            return ReportRun(int.Parse(reportId, CultureInfo.InvariantCulture), ref format, ref name, ref fileName, ref count, ref contentType, false,
                ref more, ref query, null, 1, 0, string.Empty, true, ref rows) ?? string.Empty;
        }
    }
}
