/*
 * Full stored report definition as returned to callers. Beyond what a ReportAddRequest supplies,
 * it adds the numeric Id, the owning OrgId, the creating username, and creation and last-change
 * stamps. CreateStamp and LastChangeStamp are non-nullable DateTime, so an unfilled instance
 * reports DateTime.MinValue, while the option dates and thresholds are nullable.
 * CSVEscapeFormulaPrefix is an int. Schedule, save and custom query settings are plain strings
 * with no validation here.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    public class ReportDto
    {
        public int Id { get; set; }
        public int OrgId { get; set; }
        public DateTime CreateStamp { get; set; }
        public string CreateUsername { get; set; }
        public DateTime LastChangeStamp { get; set; }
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

        // Save Options
        public string SaveInFolder { get; set; }
        public string SaveAsFile { get; set; }
        public bool OverwriteExistingFile { get; set; }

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
    }
}
