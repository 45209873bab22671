/*
 * Full report definition that adds ownership stamps, output format, CSV settings, schedule,
 * auto-save target, run options and custom query parts to the id, title and category from
 * SimpleReportModel.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.Reports;

namespace ValvoVex.DMZ.WebApi.Models.Reports
{
    public class ReportDetailedModel: SimpleReportModel
    {
        #region Properties
        public int OrgId { get; set; }
        public DateTime CreateStamp { get; set; }
        public string CreateUsername { get; set; }
        public DateTime LastChangeStamp { get; set; }
        public ReportTypes Type { get; set; }
        public ReportOutputFormats OutputFormat { get; set; }
        public bool ShowQuery { get; set; }
        /// <summary>
        /// The CSV delimiter and quote mark are held as strings, not single characters.
        /// </summary>
        public string CSVDelimiter { get; set; }
        public string CSVQuoteMark { get; set; }
        public int CSVEscapeFormulaPrefix { get; set; }

        // Scheduling
        public string Schedule { get; set; }

        // Auto-Saving
        public string SaveInFolder { get; set; }
        /// <summary>
        /// Used together with SaveInFolder to give the auto-save target.
        /// </summary>
        public string SaveAsFile { get; set; }
        public bool OverwriteExistingFile { get; set; }

        // Options
        public DateTime? OptionStartDate { get; set; }
        /// <summary>
        /// The option dates and thresholds are nullable, so each one can be left unset.
        /// </summary>
        public DateTime? OptionEndDate { get; set; }
        public ReportSizeUnits OptionSizeUnits { get; set; }
        public int? OptionAttemptThreshold { get; set; }
        public int? OptionIPThreshold { get; set; }
        public int? OptionUsernameThreshold { get; set; }

        // Custom Queries
        public string CustomFields { get; set; }
        public string CustomTables { get; set; }
        public string CustomCriteria { get; set; }
        public string CustomGrouping { get; set; }
        public string CustomOrder { get; set; }
        public string CustomLimit { get; set; }
        #endregion Properties
    }
}
