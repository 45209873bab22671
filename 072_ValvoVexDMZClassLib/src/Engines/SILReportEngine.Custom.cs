using System;
using System.Data;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Reports;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILReportEngine
    {
        /// <summary>
        /// Runs a custom report of the user's organization that is not saved (its fields, tables,
        /// criteria, grouping, order and limit as a saved custom report has them) and formats it in
        /// the given output format (HTML, CSV or XML); "" with the engine error when it fails.
        /// </summary>
        public string ReportRunCustom(string fields, string tables, string criteria, string grouping, string order, string limit, string outputFormat)
        {
            Engine.ClearError();
            if (!MayRun())
                return string.Empty;
            if (!Enum.TryParse((outputFormat ?? string.Empty).Trim(), true, out ReportOutputFormats format) || !Enum.IsDefined(typeof(ReportOutputFormats), format))
            {
                Fail(ErrBadValue, "Unknown report output format " + outputFormat);
                return string.Empty;
            }
            var report = new ReportBase
            {
                OrgID = User.InstID,
                ReportTitle = "Custom",
                OutputFormat = format,
                Custom_Fields = fields ?? string.Empty,
                Custom_Tables = tables ?? string.Empty,
                Custom_Criteria = criteria ?? string.Empty,
                Custom_Grouping = grouping ?? string.Empty,
                Custom_Order = order ?? string.Empty,
                Custom_Limit = limit ?? string.Empty,
            };
            report.AttachValvoVexTech(Conn);
            DataTable t = report.CreateReportAsDataTable(string.Empty, true);
            if (t == null || !report.FormatReport(t, out string content))
            {
                Fail(ErrBadValue, "The custom report could not be run: " + report.Error);
                return string.Empty;
            }
            return content;
        }
    }
}
