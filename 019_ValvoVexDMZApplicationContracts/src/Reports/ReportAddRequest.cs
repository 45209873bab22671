/*
 * Input for creating a report. It carries the same editable settings as ReportDto, but not the id,
 * organisation and audit stamp fields that ReportDto adds. The fields fall into groups: base
 * settings (title, category, type, output format, query display), CSV formatting, a schedule
 * string, a file save target with an overwrite flag, default date-range, size-unit and threshold
 * options, and free-text custom query clauses. The date range and threshold values are nullable,
 * so an unset option stays null rather than becoming zero or a default date.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    public class ReportAddRequest : IRequest
    {
        #region Base
        public string Title { get; set; }
        public ReportCategories Category { get; set; }
        public ReportTypes Type { get; set; }
        public ReportOutputFormats OutputFormat { get; set; }
        public bool ShowQuery { get; set; }

        // CSV Options
        public string CSVDelimiter { get; set; }
        public string CSVQuoteMark { get; set; }
        public int CSVEscapeFormulaPrefix { get; set; }

        // Schedule Options
        public string Schedule { get; set; }
        #endregion
        #region Output to File
        // Save Options
        public string SaveInFolder { get; set; }
        public string SaveAsFile { get; set; }
        public bool OverwriteExistingFile { get; set; }
        #endregion
        #region Options
        // Default Report Options
        public DateTime? OptionStartDate { get; set; }
        public DateTime? OptionEndDate { get; set; }
        public ReportSizeUnits OptionSizeUnits { get; set; }
        public int? OptionAttemptThreshold { get; set; }
        public int? OptionIPThreshold { get; set; }
        public int? OptionUsernameThreshold { get; set; }

        // Custom Query Options
        public string CustomFields { get; set; }
        public string CustomTables { get; set; }
        public string CustomCriteria { get; set; }
        public string CustomGrouping { get; set; }
        public string CustomOrder { get; set; }
        public string CustomLimit { get; set; }
        #endregion
    }
}
