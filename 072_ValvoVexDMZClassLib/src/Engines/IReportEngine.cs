using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Xml;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Reports;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Saved reports of the current organization: their definitions (reports table) and runs.</summary>
    public interface IReportEngine
    {
        int ReportAdd(ReportCategories category, string title, ReportTypes type, ReportOutputFormats outputFormat, string schedule,
            string saveInFolder, string saveAsFile, bool overwriteExistingFile, bool showQuery, string csvDelimiter, string csvQuoteMark,
            int csvEscapeFormulaPrefix, string optionStartDate, string optionEndDate, ReportSizeUnits optionSizeUnits,
            int? optionAttemptThreshold, int? optionIpThreshold, int? optionUsernameThreshold, string customFields, string customTables,
            string customCriteria, string customGrouping, string customOrder, string customLimit, int orgId, bool audit);

        ReportBase ReportGetDetails(int reportId);

        List<ReportBase> ReportList(OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy, bool sortAscending);

        IEnumerable<IEnumerable<ReportRunColumnResultDto>> ReportRun(int reportId, OutCollectionInfo collectionInfo, int pageNum, int perPage,
            string sortBy, bool sortAscending);

        string ReportRun(int reportId, ref ReportOutputFormats? outputFormat, ref string reportName, ref string fileName, ref int recordCount,
            ref string contentType, bool reserved, ref bool hasMoreRecords, ref string reportQuery, object reserved2, int pageNum, int perPage,
            string sortBy, bool sortAscending, ref IEnumerable<IEnumerable<ReportRunColumnResultDto>> runResults);

        ReportBase GetReportFromXmlDocument(XmlDocument document);
    }

    public partial class SILReportEngine : SILSubEngine, IReportEngine
    {
        private readonly SILEngine m_engine;
        private readonly SILGlobals m_globs;

        public SILReportEngine(SILEngine engine, SILGlobals globs)
        {
            m_engine = engine;
            m_globs = globs;
        }

        protected override SILEngine Engine => m_engine;
        protected override SILGlobals Globs => m_globs;

        private bool MayRun() => User.Permission >= (int)UserPermissionType.FileAdmin || Fail(ErrForbidden, "Only administrators may use reports");

        public int ReportAdd(ReportCategories category, string title, ReportTypes type, ReportOutputFormats outputFormat, string schedule,
            string saveInFolder, string saveAsFile, bool overwriteExistingFile, bool showQuery, string csvDelimiter, string csvQuoteMark,
            int csvEscapeFormulaPrefix, string optionStartDate, string optionEndDate, ReportSizeUnits optionSizeUnits,
            int? optionAttemptThreshold, int? optionIpThreshold, int? optionUsernameThreshold, string customFields, string customTables,
            string customCriteria, string customGrouping, string customOrder, string customLimit, int orgId, bool audit)
        {
            Engine.ClearError();
            if (!MayRun())
                return -1;
            if (string.IsNullOrWhiteSpace(title))
            {
                Fail(ErrBadValue, "A report needs a title");
                return -1;
            }
            var report = new ReportBase
            {
                ReportTitle = title,
                ReportCategory = category,
                OutputFormat = outputFormat,
                Schedule = schedule ?? string.Empty,
                SaveInFolder = saveInFolder ?? string.Empty,
                SaveAsFile = saveAsFile ?? string.Empty,
                OverwriteExistingFile = overwriteExistingFile ? 1 : 0,
                ShowQuery = showQuery ? 1 : 0,
                CSV_Delimiter = string.IsNullOrEmpty(csvDelimiter) ? "," : csvDelimiter,
                CSV_QuoteMark = csvQuoteMark ?? "\"",
                CSV_EscapeFormulaPrefix = csvEscapeFormulaPrefix != 0,
                Option_StartDate = optionStartDate ?? string.Empty,
                Option_EndDate = optionEndDate ?? string.Empty,
                Option_SizeUnits = optionSizeUnits,
                Custom_Fields = customFields ?? string.Empty,
                Custom_Tables = customTables ?? string.Empty,
                Custom_Criteria = customCriteria ?? string.Empty,
                Custom_Grouping = customGrouping ?? string.Empty,
                Custom_Order = customOrder ?? string.Empty,
                Custom_Limit = customLimit ?? string.Empty,
            };
            report.ReportType = type;
            if (optionAttemptThreshold.HasValue) report.Option_AttemptThreshold = optionAttemptThreshold.Value;
            if (optionIpThreshold.HasValue) report.Option_IPThreshold = optionIpThreshold.Value;
            if (optionUsernameThreshold.HasValue) report.Option_UsernameThreshold = optionUsernameThreshold.Value;
            int inst = orgId != 0 ? orgId : User.InstID;
            long id = Insert("reports", new Dictionary<string, object>
            {
                { "InstID", inst }, { "ReportCategory", (int)category }, { "ReportType", (int)type }, { "ReportTitle", title },
                { "SaveInFolder", report.SaveInFolder }, { "Schedule", report.Schedule ?? string.Empty }, { "Definition", report.XMLIdentity(true) },
                { "CreateUsername", User.Username }, { "CreateStamp", DateTime.Now }, { "LastChangeStamp", DateTime.Now },
            });
            return id > 0 ? (int)id : -1;
        }

        private ReportBase FromRow(DataRow r)
        {
            var report = new ReportBase();
            string xml = S(r, "Definition");
            if (xml.Length > 0)
                report.LoadFromXML(xml);
            report.ID = S(r, "ID");
            report.OrgID = I(r, "InstID");
            report.ReportTitle = S(r, "ReportTitle");
            report.CreateUsername = S(r, "CreateUsername");
            report.CreateStamp = S(r, "CreateStamp");
            report.LastChangeStamp = S(r, "LastChangeStamp");
            return report;
        }

        public ReportBase ReportGetDetails(int reportId)
        {
            Engine.ClearError();
            if (!MayRun())
                return null;
            DataRow r = Row("SELECT * FROM reports WHERE ID=@id AND InstID=@i", P("@id", reportId, "@i", User.InstID));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrUserNotFound, "Report " + reportId + " was not found");
                return null;
            }
            return FromRow(r);
        }

        public List<ReportBase> ReportList(OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy, bool sortAscending)
        {
            Engine.ClearError();
            if (!MayRun())
                return null;
            DataTable t = Page("SELECT *", "FROM reports WHERE InstID=@i", P("@i", User.InstID), ref collectionInfo, pageNum, perPage,
                SortColumn(sortBy, "ReportTitle", "ReportTitle", "CreateStamp", "ReportCategory"), sortAscending);
            return t?.Rows.Cast<DataRow>().Select(FromRow).ToList();
        }

        /// <summary>Runs the report on the database and returns its rows (null on failure).</summary>
        private DataTable RunToTable(int reportId, string sortBy, bool sortAscending, out ReportBase report)
        {
            report = ReportGetDetails(reportId);
            if (report == null)
                return null;
            report.AttachValvoVexTech(Conn);
            DataTable t = report.CreateReportAsDataTable(sortBy ?? string.Empty, sortAscending);
            if (t == null)
                Fail(ErrBadValue, "Report " + reportId + " could not be run: " + report.Error);
            return t;
        }

        private static List<IEnumerable<ReportRunColumnResultDto>> ToRows(DataTable t, int pageNum, int perPage)
        {
            IEnumerable<DataRow> rows = t.Rows.Cast<DataRow>();
            if (perPage > 0)
                rows = rows.Skip(Math.Max(0, pageNum - 1) * perPage).Take(perPage);
            return rows.Select(r => (IEnumerable<ReportRunColumnResultDto>)t.Columns.Cast<DataColumn>()
                .Select(c => new ReportRunColumnResultDto { Name = c.ColumnName, Value = r[c] is DBNull ? null : r[c] }).ToList()).ToList();
        }

        public IEnumerable<IEnumerable<ReportRunColumnResultDto>> ReportRun(int reportId, OutCollectionInfo collectionInfo, int pageNum, int perPage,
            string sortBy, bool sortAscending)
        {
            Engine.ClearError();
            DataTable t = RunToTable(reportId, sortBy, sortAscending, out ReportBase report);
            if (t == null)
                return null;
            if (collectionInfo != null)
            {
                collectionInfo.TotalItems = t.Rows.Count;
                collectionInfo.ActualPageNumber = Math.Max(1, pageNum);
                collectionInfo.CalculatedPageSize = perPage > 0 ? perPage : Math.Max(1, t.Rows.Count);
            }
            return ToRows(t, pageNum, perPage);
        }

        /// <summary>Runs the report and formats it in its output format (or the one asked for).</summary>
        public string ReportRun(int reportId, ref ReportOutputFormats? outputFormat, ref string reportName, ref string fileName, ref int recordCount,
            ref string contentType, bool reserved, ref bool hasMoreRecords, ref string reportQuery, object reserved2, int pageNum, int perPage,
            string sortBy, bool sortAscending, ref IEnumerable<IEnumerable<ReportRunColumnResultDto>> runResults)
        {
            Engine.ClearError();
            DataTable t = RunToTable(reportId, sortBy, sortAscending, out ReportBase report);
            if (t == null)
                return null;
            if (outputFormat.HasValue)
                report.OutputFormat = outputFormat.Value;
            outputFormat = report.OutputFormat;
            if (!report.FormatReport(t, out string content))
            {
                Fail(ErrBadValue, "Report " + reportId + " could not be formatted: " + report.Error);
                return null;
            }
            recordCount = t.Rows.Count;
            reportName = report.ReportTitle;
            reportQuery = report.LastReportSQL;
            string ext;
            switch (report.OutputFormat)
            {
                case ReportOutputFormats.XML: ext = ".xml"; contentType = "text/xml"; break;
                case ReportOutputFormats.CSV: ext = ".csv"; contentType = "text/csv"; break;
                default: ext = ".html"; contentType = "text/html"; break;
            }
            fileName = string.Concat(report.ReportTitle.Split(System.IO.Path.GetInvalidFileNameChars())) + ext;
            runResults = ToRows(t, pageNum, perPage);
            return content;
        }

        /// <summary>
        /// Runs a saved report and stores its output as a new file in the report's folder (SaveInFolder,
        /// a folder path of the organization, macros filled in). <paramref name="newFileId"/> gets the
        /// new file's ID. False with ErrorCode/ErrorDescription when the report, its folder or the
        /// storing fails.
        /// </summary>
        public bool ReportRunToFolder(string reportId, ref string newFileId)
        {
            Engine.ClearError();
            if (!int.TryParse(reportId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int id))
                return Fail(ErrInvalidId, "Invalid report ID " + reportId);
            ReportBase report = ReportGetDetails(id);
            if (report == null)
                return false;
            if (report.SaveInFolder.Length == 0)
                report.SaveInFolder = Value("SELECT SaveInFolder FROM reports WHERE ID=@id", P("@id", id));
            string path = report.SaveInFolder_Parsed.Trim().Trim('/');
            string folderId = Value("SELECT ID FROM folders WHERE InstID=@i AND TRIM(BOTH '/' FROM FolderPath)=@p", P("@i", User.InstID, "@p", path));
            if (string.IsNullOrEmpty(folderId))
                return Fail(ErrFolderNotFound, "Folder " + report.SaveInFolder + " of report " + reportId + " was not found");

            ReportOutputFormats? format = null;
            string name = string.Empty, fileName = string.Empty, contentType = string.Empty, query = string.Empty;
            int records = 0;
            bool more = false;
            IEnumerable<IEnumerable<ReportRunColumnResultDto>> rows = null;
            string content = ReportRun(id, ref format, ref name, ref fileName, ref records, ref contentType, false, ref more, ref query, null, 0, 0,
                string.Empty, true, ref rows);
            if (content == null)
                return false;
            if (m_globs.objEngine.fileEngine.FileSaveBuffer(int.Parse(folderId, CultureInfo.InvariantCulture), string.Empty, string.Empty, "0", "0",
                    fileName, content.Length, name, string.Empty, content, ref newFileId, false, false) != (int)SILConst.EXIT_SUCCESS)
                return false;
            return true;
        }

        /// <summary>The report a custom report definition (XML as written by XMLIdentity) describes.</summary>
        public ReportBase GetReportFromXmlDocument(XmlDocument document)
        {
            Engine.ClearError();
            if (document?.DocumentElement == null)
            {
                Fail(ErrBadValue, "No report definition");
                return null;
            }
            var report = new ReportBase();
            report.LoadFromXML(document.OuterXml);
            return report;
        }
    }
}
