/*
 * Keeps one report definition (type, organization, date range, thresholds, units, output format,
 * destination and custom SELECT parts). It loads the definition from recordsets, dictionaries or
 * XML through a single name/value setter, and writes it back as XML. With a connection attached,
 * CreateReportAsDataTable calls CreateReportAsDataReader, which picks a private SQL builder by
 * report type; the builders share date, size-unit, period and organization helpers and end in
 * RunReport, which records the SQL that ran. FormatReport renders the rows as CSV, HTML or XML and
 * expands template macros through ParseMacros. Setting ReportType recomputes the category and
 * name, while organization and retention values are fetched lazily and cached.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Xml;
using System.Text;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.Reports
{
	/// <summary>
	/// Instances keep per-run state in fields: _Error, ReportSQLQuery, LastReportSQL, the tick
	/// counters and the action-description cache. Two report runs on one instance at the same time
	/// would overwrite each other's values.
	/// </summary>
	public class ReportBase
	{
		//////////////////////////////////////////////////////
		// Consts

		private const string DMZReportMaker_FTP_AGENT = "ValvoVex DMZ FTP";
		/// <summary>
		/// Together with the FTP brand constant above, this is compared with log.AgentBrand in the
		/// file-transfer-by-interface report. A match on either gives FTP or SSH, and any other
		/// brand, including a null one, is reported as HTTP.
		/// </summary>
		private const string DMZReportMaker_SSH_AGENT = "ValvoVex DMZ SSH";
		/// <summary>
		/// Registry value read by CustomReportRunCommandTimeout. Its number is multiplied by 60, so
		/// a stored 5 becomes a 300-second command timeout for custom reports, and 0 is passed as
		/// the fallback when the value is absent.
		/// </summary>
		private const string RegCustomReportRunCommandTimeoutValueName = "CustomReportRunCommandTimeout";

		//////////////////////////////////////////////////////
		// Private vars

		protected string ClassName = "ValvoVex.DMZ.Reports.ReportBase";
		/// <summary>
		/// Last error text. It is cleared when a definition loads successfully and at each
		/// RunReport. It is filled by the database read's out parameter, by the dispatcher for an
		/// unsupported type, by the custom report when its parts fail validation, and by
		/// FormatReport for an unsupported format.
		/// </summary>
		private string _Error = "";
		private string _MachineName = "";
		/// <summary>
		/// -1 means all organizations and 0 the system organization (see OrgName); most builders
		/// add an organization filter only when the value is above -1. TrySetNameValue writes this
		/// field directly, so loading a record does not clear the name and retention loaded from
		/// the same record.
		/// </summary>
		private int _OrgID = -1;
		/// <summary>
		/// Cache for OrgLogRetain. An empty string means not yet read, so an empty database result
		/// leads to another query on the next read.
		/// </summary>
		private string _OrgLogRetain = "";
		/// <summary>
		/// Cache for OrgName, with the same empty-means-unread rule. The instname field of a loaded
		/// record fills it without a query.
		/// </summary>
		private string _OrgName = "";
		/// <summary>
		/// Assigned here rather than through the ReportType setter. A fresh instance therefore
		/// keeps ReportName "Not defined" and category Custom until ReportType is set at least
		/// once.
		/// </summary>
		private ReportTypes _ReportType = ReportTypes.CustomCustom;
		/// <summary>
		/// Cache for SysStatRetain, holding whole days as text. It stays empty until sysstats
		/// yields a value.
		/// </summary>
		private string _SysStatRetain = "";
		public string CreateStamp = "";
		public string CreateUsername = "";
		public string CreateUserRealName = "";
		/// <summary>
		/// The delimiter, quote mark and formula-prefix flag here are passed unchanged to
		/// DbConn.DR2CSV and matter only for CSV output. XMLIdentity writes the flag as 1/0, and
		/// loading accepts only "1" as true.
		/// </summary>
		public string CSV_Delimiter = ",";
		public bool CSV_EscapeFormulaPrefix = true;
		public string CSV_QuoteMark = "\"";
		/// <summary>
		/// The six custom parts are combined and checked by DbConn.AreValidSELECTComponents
		/// together with OrgID, and only the CustomCustom report uses them. If that check returns
		/// an empty result, the run fails.
		/// </summary>
		public string Custom_Criteria = "";
		public string Custom_Fields = "";
		public string Custom_Grouping = "";
		public string Custom_Limit = "";
		public string Custom_Order = "";
		public string Custom_Tables = "";
		/// <summary>
		/// Header and footer templates for styled HTML only; empty means the built-in markup is
		/// used. They are expanded by ParseMacros. TrySetNameValue does not read them and
		/// XMLIdentity does not write them, so callers set them directly.
		/// </summary>
		public string HTML_FooterTemplate = "";
		public string HTML_HeaderTemplate = "";
		/// <summary>
		/// Identifier string copied to and from the stored definition; nothing in this class looks
		/// inside it.
		/// </summary>
		public string ID = "";
		public string LastChangeStamp = "";
		/// <summary>
		/// Set by RunReport when the SQL contains a token equal to "log" in any case, which
		/// includes column prefixes such as log.Username. Builders that bypass RunReport leave the
		/// previous value.
		/// </summary>
		public bool LastReportInvolvedLog { get; set; }
		/// <summary>
		/// The SQL string as the builder produced it. ReportSQLQuery holds the text of the command
		/// the connection actually ran.
		/// </summary>
		public string LastReportSQL { get; set; }
		/// <summary>
		/// Minimum failure count for the security reports that filter with HAVING COUNT(*) on
		/// attempts. With 10, a name or IP with 9 failures is left out and one with 10 is listed.
		/// </summary>
		public int Option_AttemptThreshold = 10;
		/// <summary>
		/// Raw end date as stored, which may hold bracketed date macros. Readers use
		/// Option_EndDate_Parsed, and an empty string means no upper bound.
		/// </summary>
		public string Option_EndDate = "";
		/// <summary>
		/// Minimum number of distinct IP addresses per username in the suspicious-usernames-by-IP
		/// report.
		/// </summary>
		public int Option_IPThreshold = 5;
		/// <summary>
		/// KB and GB select those divisors in the SizeUnitSQL helpers. MB, or any other value,
		/// falls through to the 1048576 divisor.
		/// </summary>
		public ReportSizeUnits Option_SizeUnits = ReportSizeUnits.MB;
		/// <summary>
		/// Raw start date, with the same rules as Option_EndDate; empty means no lower bound.
		/// </summary>
		public string Option_StartDate = "";
		/// <summary>
		/// Minimum number of distinct usernames per IP address in the suspicious-IPs-by-username
		/// report.
		/// </summary>
		public int Option_UsernameThreshold = 5;
		/// <summary>
		/// Chooses the FormatReport branch. Through ReportOutputFormat2Extension it also sets the
		/// extension of a file name built from the title.
		/// </summary>
		public ReportOutputFormats OutputFormat = ReportOutputFormats.HTMLSTYLED;
		/// <summary>
		/// Kept as an int and written back as a number. TrySetNameValue uses int.Parse, so an empty
		/// or non-numeric value is logged and the previous value stays.
		/// </summary>
		public int OverwriteExistingFile = 1;
		public string ReportTitle = "";
		/// <summary>
		/// Empty means SaveAsFile_Parsed derives the name from ReportTitle; any "[" sends the name
		/// through ParseMacros.
		/// </summary>
		public string SaveAsFile = "";
		public string SaveInFolder = "";
		/// <summary>
		/// Stored and serialized as plain text; nothing in this class reads its contents.
		/// </summary>
		public string Schedule = "";
		/// <summary>
		/// Parsed with int.Parse like OverwriteExistingFile, so an empty loaded value is logged and
		/// the default 1 stays.
		/// </summary>
		public int ShowQuery = 1;

		//////////////////////////////////////////////////////
		// Public properties

		/// <summary>
		/// Gets or Sets Disabled, a bool value representing whether the report is disabled
		/// </summary>
		/// <returns></returns>
		public bool Disabled { get; set; }

		/// <summary>
		/// Generates a description of the filter/parameters that resulted in this report
		/// </summary>
		/// <returns></returns>		
		public string FilterDescription => MakeFilterDescription();

		/// <summary>
		/// Returns the report type SQL
		/// </summary>
		/// <returns></returns>
		public string ReportSQLQuery { get; private set; }

		/// <summary>
		/// Returns the name of the machine we are running on
		/// </summary>
		public string MachineName
		{
			// Reads the machine name once per instance and caches it. An empty name would be
			// fetched again on each read.
			get
			{
				if (_MachineName.Length == 0)
				{
					_MachineName = TechBase.MachineName();
				}
				return _MachineName;
			}
		}

		/// <summary>
		/// Gets or Sets ReportType, a ReportTypes value giving the type of this report
		/// </summary>
		public ReportTypes ReportType
		{
			get { return _ReportType; }
			set
			{
				// If the report type changes, a the report name changes
				// because it has to be derived from the report type
				_ReportType = value;
				// Must run after the field is set, because it derives the category from
				// _ReportType. TrySetNameValue goes through this setter so that loaded definitions
				// also get a matching category and name.
				RecalcReportCategoryAndName();
			}
		}

		/// <summary>
		/// Gets or sets the OrgID, which is the ID of the organization a report is generated for
		/// </summary>
		public int OrgID
		{
			get { return _OrgID; }
			// Clearing the two caches makes the next read of OrgName or OrgLogRetain query the
			// database for the new organization instead of returning the old one's values.
			set
			{
				_OrgID = value;

				// Wipe out org name, history time
				_OrgName = "";
				_OrgLogRetain = "";
			}
		}

		/// <summary>
		/// The number of seconds before a timeout occurs on an SQL query
		/// </summary>
		private int CustomReportRunCommandTimeout => RegUtility.GetSILRegIntValue(RegCustomReportRunCommandTimeoutValueName, 0) * 60;

		/// <summary>
		/// The name of the organization this report is filtered to.  For example, for a transfer by user report, 
		/// gets the name of the organization associated with each user.
		/// </summary>
		public string OrgName
		{
			// Checks run in a fixed order: a cached name wins, then 0 and -1 map to fixed labels
			// without a query, then a missing connection gives "(Unknown)". None of these labels
			// is cached, so if a connection is attached later the real lookup still happens.
			get
			{
				if (_OrgName != "")
				{
					return _OrgName;
				}
				if (_OrgID == 0)
				{
					return "System Organization";
				}
				if (_OrgID == -1)
				{
					return ("All Organizations");
				}
				if (_MySQL == null)
				{
					return "(Unknown)";
				}
				// The integer id is concatenated into the query, and whatever ReadValue returns is
				// cached. An empty result leaves the cache empty, so the next read queries again.
				_OrgName = _MySQL.ReadValue(
					"SELECT Name FROM institutions WHERE ID = " + _OrgID,
					null);
				return _OrgName;
			}
		}

		/// <summary>
		/// Returns the date to which the log has been retained in this organization
		/// </summary>
		public string OrgLogRetain
		{
			// Unlike OrgName, the connection check comes before the -1 case, and organization 0 is
			// looked up like any other id rather than getting a fixed label.
			get
			{
				if (_OrgLogRetain != "")
				{
					return _OrgLogRetain;
				}

				if (_MySQL == null)
					return "(Unknown)";

				// For all organizations, the smallest and largest HistoryTime are read separately.
				// Equal values give that single value; otherwise they are joined with a dash, so
				// 30 and 90 become "30-90".
				if (_OrgID == -1)
				{
					string logRetain1 = _MySQL.ReadValue("SELECT Min(HistoryTime) FROM institutions;", null);
					string logRetain2 = _MySQL.ReadValue("SELECT Max(HistoryTime) FROM institutions;", null);
					if (logRetain1 == logRetain2)
					{
						_OrgLogRetain = logRetain1;
					}
					else
					{
						_OrgLogRetain = logRetain1 + "-" + logRetain2;
					}
					return _OrgLogRetain;
				}
				_OrgLogRetain = _MySQL.ReadValue(
					"SELECT HistoryTime FROM institutions WHERE ID = " + _OrgID,
					null);
				return _OrgLogRetain;
			}
		}
	
		/// <summary>
		/// Gets SysStatRetain, a string giving the retention period of the statistics table in days
		/// </summary>
		public string SysStatRetain
		{
			// Computed once: the whole days between the oldest sysstats StatTime and now. Without
			// a connection it returns "(Unknown)". When the query yields nothing it returns an
			// empty string and tries again on the next read.
			get
			{
				int val;
				if (_SysStatRetain == "")
				{
					if (_MySQL == null)
					{
						return "(Unknown)";
					}
					string msMaxDiff = _MySQL.ReadValue(
							"SELECT TIMESTAMPDIFF(DAY, MIN(StatTime), CURRENT_TIMESTAMP) FROM sysstats;", null);
					if (msMaxDiff.Length > 0)
					{
						// The text is parsed as a double and rounded up, so "12" stays 12 and a
						// fractional 12.2 would become 13.
						val = (int)Math.Ceiling(double.Parse(msMaxDiff));
						_SysStatRetain = val.ToString();
					}
				}
				return (_SysStatRetain);
			}
		}

		/// <summary>
		/// Gets SaveAsFile_Parsed, which is a version of SaveAsFile with any relevant macros parsed/replaced by the appropriate value
		/// </summary>
		public string SaveAsFile_Parsed
		{
			// An explicit name is returned as is unless it contains "[", which triggers macro
			// expansion. An empty name becomes title plus extension, so title "Weekly" with CSV
			// output gives "Weekly.csv".
			get
			{
				if (SaveAsFile.Length > 0)
				{
					if (SaveAsFile.IndexOf("[") > -1)
					{
						return (ParseMacros(SaveAsFile));
					}
					return (SaveAsFile);
				}
				return (MakeFilenameFromTitle());
			}
		}

		/// <summary>
		/// Gets SaveInFolder_Parsed, which is a version of SaveInFolder with any relevant macros parsed/replaced by the appropriate value
		/// </summary>
		public string SaveInFolder_Parsed
		{
			// Same rule as SaveAsFile_Parsed, except that an empty folder stays empty instead of
			// being derived from anything.
			get
			{
				if (SaveInFolder.Length > 0)
				{
					if (SaveInFolder.IndexOf("[") > -1)
						return ParseMacros(SaveInFolder);
					return SaveInFolder;
				}
				return SaveInFolder;
			}
		}

		/// <summary>
		/// Gets Option_StartDate_Parsed, which is a version of Option_StartDate with macros filled in
		/// </summary>
		public string Option_StartDate_Parsed => parseDateStr(Option_StartDate);

		/// <summary>
		/// Gets Option_EndDate_Parsed, which is a version of Option_EndDate with macros filled in
		/// </summary>
		public string Option_EndDate_Parsed => parseDateStr(Option_EndDate);

		/// <summary>
		/// Gets Option_StartDate_Supported, a bool representing whether Option_StartDate is supported by the report
		/// </summary>
		public bool Option_StartDate_Supported
		{
			get
			{
				// The date options apply to these six categories. Option_EndDate_Supported simply
				// returns this value, so start and end support can never differ.
				if (ReportCategory == ReportCategories.AdHocTransfer ||
				    ReportCategory == ReportCategories.CurrentUserActivity ||
				    ReportCategory == ReportCategories.FileTransfer ||
				    ReportCategory == ReportCategories.Security ||
				    ReportCategory == ReportCategories.Performance ||
				    ReportCategory == ReportCategories.UserMaintenance)
				{
					return true;
				}
				return false;
			}
		}

		/// <summary>
		/// Gets Option_EndDate_Supported, a bool representing whether Option_EndDate is supported by the report
		/// </summary>
		public bool Option_EndDate_Supported => Option_StartDate_Supported;

		/// <summary>
		/// Gets Option_SizeUnits_Supported, a bool representing whether Option_SizeUnits is supported by the report
		/// </summary>
		public bool Option_SizeUnits_Supported
		{
			get {
				// Size units apply to four whole categories plus the six quota report types of
				// UserStatus. Other UserStatus types have no size columns and report the option as
				// unsupported.
				if (ReportCategory == ReportCategories.AdHocTransfer ||
				    ReportCategory == ReportCategories.CurrentUserActivity ||
				    ReportCategory == ReportCategories.Storage ||
				    ReportCategory == ReportCategories.Performance ||
				    (ReportCategory == ReportCategories.UserStatus &&
				     (_ReportType == ReportTypes.UserStatusFolderQuotaAny ||
				      _ReportType == ReportTypes.UserStatusFolderQuotaDefined ||
				      _ReportType == ReportTypes.UserStatusFolderQuotaNearAbove ||
				      _ReportType == ReportTypes.UserStatusPackageQuotaAny ||
				      _ReportType == ReportTypes.UserStatusPackageQuotaDefined ||
				      _ReportType == ReportTypes.UserStatusPackageQuotaNearAbove)))
				{
					return true;
				}
				return false;
			}
		}

		/// <summary>
		/// Gets Option_UsernameThreshold_Supported, a bool representing whether Option_UsernameThreshold is supported by the report
		/// </summary>
		public bool Option_UsernameThreshold_Supported
		{
			get
			{
				// All three threshold flags are true for every Security report, even types whose
				// SQL uses only one threshold or none. MakeFilterDescription narrows the
				// description by report type.
				if (ReportCategory == ReportCategories.Security)
				{
					return true;
				}
				return false;
			}
		}

		/// <summary>
		/// Gets Option_AttemptThreshold_Supported, a bool representing whether Option_AttemptThreshold is supported by the report
		/// </summary>
		public bool Option_AttemptThreshold_Supported
		{
			get
			{
				if (ReportCategory == ReportCategories.Security)
				{
					return true;
				}
				return false;
			}
		}

		/// <summary>
		/// Gets Option_IPThreshold_Supported, a bool representing whether Option_IPThreshold is supported by the report
		/// </summary>
		public bool Option_IPThreshold_Supported
		{
			get
			{
				if (ReportCategory == ReportCategories.Security)
				{
					return true;
				}
				return false;
			}
		}

		/// <summary>
		/// Gets Custom_Fields_Supported, a bool representing whether Custom_Fields is supported by the report
		/// </summary>
		public bool Custom_Fields_Supported
		{
			get
			{
				// The six Custom_*_Supported flags are all true exactly when the category is
				// Custom.
				if (ReportCategory == ReportCategories.Custom)
				{
					return true;
				}
				return false;
			}
		}

		/// <summary>
		/// Gets Custom_Tables_Supported, a bool representing whether Custom_Tables is supported by the report
		/// </summary>
		public bool Custom_Tables_Supported
		{
			get
			{
				if (ReportCategory == ReportCategories.Custom)
				{
					return true;
				}
				return false;
			}
		}

		/// <summary>
		/// Gets Custom_Criteria_Supported, a bool representing whether Custom_Criteria is supported by the report
		/// </summary>
		public bool Custom_Criteria_Supported
		{
			get
			{
				if (ReportCategory == ReportCategories.Custom)
				{
					return true;
				}
				return false;
			}
		}

		/// <summary>
		/// Gets Custom_Grouping_Supported, a bool representing whether Custom_Grouping is supported by the report
		/// </summary>
		public bool Custom_Grouping_Supported => ReportCategory == ReportCategories.Custom;

		/// <summary>
		/// Gets Custom_Order_Supported, a bool representing whether Custom_Order is supported by the report
		/// </summary>
		public bool Custom_Order_Supported => ReportCategory == ReportCategories.Custom;

		/// <summary>
		/// Gets Custom_Limit_Supported, a bool representing whether Custom_Limit is supported by the report
		/// </summary>
		public bool Custom_Limit_Supported => ReportCategory == ReportCategories.Custom;

		/// <summary>
		/// Sums the twelve support flags. A Security report counts 5 (three thresholds plus start
		/// and end dates), a Performance report 3 (two dates plus size units), and a Custom report
		/// 6 (the custom parts only, since Custom has no date support).
		/// </summary>
		public int Options_Supported_Count
		{
			get
			{
				var count = 0;
				if (Custom_Criteria_Supported)
				{
					count++;
				}
				if (Custom_Fields_Supported)
				{
					count++;
				}
				if (Custom_Grouping_Supported)
				{
					count++;
				}
				if (Custom_Limit_Supported)
				{
					count++;
				}
				if (Custom_Order_Supported)
				{
					count++;
				}
				if (Custom_Tables_Supported)
				{
					count++;
				}
				if (Option_AttemptThreshold_Supported)
				{
					count++;
				}
				if (Option_EndDate_Supported)
				{
					count++;
				}
				if (Option_IPThreshold_Supported)
				{
					count++;
				}
				if (Option_SizeUnits_Supported)
				{
					count++;
				}
				if (Option_StartDate_Supported)
				{
					count++;
				}
				if (Option_UsernameThreshold_Supported)
				{
					count++;
				}
				
				return count;
			}
		}

		/// <summary>
		/// If present, an error message resulting from CreateReportAsDataReader().  NOTE: When CreateReportAsDataReader
		/// returns no dataReader, it usually fills this message in.
		/// </summary>
		public string Error => _Error;

		/// <summary>
		/// Name of the report.  The ReportName is built by concatenating the description of the
		/// ReportCategory with ' - ' followed by the description of the ReportType.
		/// </summary>
		public string ReportName { get; private set; } = "Not defined";

		/// <summary>
		/// Gets or Sets the ReportCategory
		/// </summary>
		/// <returns></returns>
		public ReportCategories ReportCategory { get; set; } = ReportCategories.Custom;

		/// <summary>
		/// Write-only. The table is passed to the XSL transform used for action descriptions, and
		/// is null when never set.
		/// </summary>
		public Hashtable XSLCache
		{
			set { xslcache = value; }
		}

		/// <summary>
		/// Returns an XML string describing all report output formats.
		/// </summary>
		/// <returns>string</returns>
		public static string ReportOutputFormatsAsXML()
		{
			// All the static XML listings go through EnumTypeAsXml, which always leaves out a
			// member named "unknown".
			return EnumTypeAsXml<ReportOutputFormats>();
		}

		/// <summary>
		/// Maps a ReportOutputFormat to its file extension; used when
		/// writing a report to a disk file.
		/// </summary>
		/// <param name="format">ReportOutputFormat</param>
		/// <returns>string</returns>
		public static string ReportOutputFormat2Extension(ReportOutputFormats format)
		{
			// HTMLNAKED and HTMLSTYLED share .html. Any other format, including one that
			// FormatReport rejects, gets .txt.
			switch (format)
			{
				case ReportOutputFormats.XML:
					return ".xml";
				case ReportOutputFormats.CSV:
					return ".csv";
				case ReportOutputFormats.HTMLNAKED:
				case ReportOutputFormats.HTMLSTYLED:
					return ".html";
				default:
					return ".txt";
			}
		}

		/// <summary>
		/// Returns an XML string describing all report size units.
		/// </summary>
		/// <returns>string</returns>
		public static string ReportSizeUnitsAsXML()
		{
			return EnumTypeAsXml<ReportSizeUnits>();
		}

		/// <summary>
		/// Returns an XML string describing all report categories (the system category only when requested).
		/// </summary>
		/// <returns>string</returns>
		public static string ReportCategoriesAsXML(bool includeSystem = false)
		{
			// The System category is left out unless includeSystem is true.
			var skippedCategories = includeSystem
				? new ReportCategories[] { }
				: new [] { ReportCategories.System };
			return EnumTypeAsXml<ReportCategories>(skipItems: skippedCategories);
		}

		/// <summary>
		/// Returns an XML string describing all report types for the indicated category.
		/// </summary>
		/// <param name="category">ReportCategories</param>
		/// <returns>string</returns>
		public static string ReportTypesAsXML(ReportCategories category)
		{
			// Selects report types by name prefix, so every type of a category must begin with the
			// category's member name; category Storage, for example, selects StorageTotal and
			// StorageByGroup.
			return EnumTypeAsXml<ReportTypes>(category.ToString());
		}

		/// <summary>
		/// Returns an XML string describing all report time periods.
		/// </summary>
		/// <returns>string</returns>
		public static string ReportTimePeriodsAsXML()
		{
			return EnumTypeAsXml<ReportTimePeriods>();
		}

		/// <summary> 
		/// Re-calculates the ReportName, and ReportCategory whenever the ReportType is changed.  This should be called any time a method changes the
		/// ReportType property of this class.
		/// </summary>
		/// 
		private void RecalcReportCategoryAndName()
		{
			// Example: type FileTransferByUser gives category FileTransfer. The name is that
			// category's description, then " - ", then the type's description.
			ReportCategory = GetReportCategoryFromType(_ReportType);
			ReportName = EnumDescConverter.GetEnumDescription(typeof(ReportCategories), ReportCategory.ToString())
			             + " - "
			             + EnumDescConverter.GetEnumDescription(typeof(ReportTypes), _ReportType.ToString());
		}

		/// <summary>
		/// Gets the ReportCategory given a ReportType.  The ReportCategory is the category whose name the name of the
		/// ReportType begins with; report types that match no category belong to the custom report category.
		/// </summary>
		/// <param name="RepType">ReportTypes</param>
		/// <returns></returns>
		public ReportCategories GetReportCategoryFromType(ReportTypes RepType)
		{
			// The table keys are category member names, and a type belongs to the first category
			// whose name starts its own name. Hashtable key order is not defined, so category
			// names must not be prefixes of one another or the chosen category could vary.
			var categoryTablelist = EnumAsHashtable("ReportCategories");
			var repTypeStr = RepType.ToString();
			foreach (string categoryName in categoryTablelist.Keys)
			{
				if (repTypeStr.IndexOf(categoryName) == 0)
				{
					return (ReportCategories)Enum.Parse(typeof(ReportCategories), categoryName);
				}
			}
			// A type whose name starts with no category name, such as Unknown, is treated as
			// Custom.
			return ReportCategories.Custom;
		}

		/// <summary>
		/// Check whether a given start and end date are valid for report options.
		/// An empty string or whitespace will count as an unset value, not an invalid value.
		/// </summary>
		/// <param name="startdatestr">The start date option.</param>
		/// <param name="enddatestr">The end date option.</param>
		/// <returns>True when the dates are valid (or unset) or false otherwise.</returns>
		public static bool IsValidDateRange(string startdatestr, string enddatestr)
		{
			// An empty or null start defaults to DateTime.MinValue, and an empty end to
			// DateTime.MaxValue. A set value must match yyyy-MM-dd exactly after macro expansion,
			// or the range is invalid.
			var startdate = DateTime.MinValue;
			if (!string.IsNullOrEmpty(startdatestr))
				if (!DateTime.TryParseExact(parseDateStr(startdatestr), "yyyy-MM-dd", null, DateTimeStyles.None, out startdate))
					return false;
			var enddate = DateTime.MaxValue;
			if (!string.IsNullOrEmpty(enddatestr))
				if (!DateTime.TryParseExact(parseDateStr(enddatestr), "yyyy-MM-dd", null, DateTimeStyles.None, out enddate))
					return false;
			// The comparison is strict, so equal start and end dates are rejected, while two unset
			// dates pass.
			return enddate > startdate;
		}

		/// <summary>
		/// Returns an empty string for null or empty input, and the input itself when it has no
		/// "[". Only bracketed text goes to TechBase.ParseDateTimeMacro.
		/// </summary>
		private static string parseDateStr(string datestr)
		{
			if (string.IsNullOrEmpty(datestr))
				return string.Empty;
			return !datestr.Contains("[") ? datestr : TechBase.ParseDateTimeMacro(datestr);
		}

		/// <summary>
		/// Attaches the database connection used to run reports.
		/// </summary>
		/// <param name="MSQL">DbConn</param>
		public void AttachValvoVexTech(DbConn MSQL)
		{
			// The connection is only stored, not opened here. OrgName, OrgLogRetain and
			// SysStatRetain fall back to "(Unknown)" without it. The report builders and the HTML
			// and XML branches of FormatReport use it directly and need it set.
			_MySQL = MSQL;
		}

		/// <summary>
		/// Disconnects and frees the database connection.
		/// </summary>
		public void FreeValvoVexTech()
		{
			// Disconnects and drops the connection. Cached names and retention values stay, so
			// they remain readable afterwards.
			if (_MySQL != null)
			{
				_MySQL.Disconnect();
			}

			_MySQL = null;
		}

		/// <summary>
		/// Loads this ReportBase with the values from an open recordset.  Typically, the
		/// recordset contains a row of report options, as read from the database.
		/// </summary>
		/// <param name="RS">IRecordset</param>
		/// <returns>True if succesful, False otherwise</returns>
		public bool LoadFromRecordset(IRecordset RS)
		{
			// Reads only the current row. Each field name is lowercased and each value passes
			// through XHTMLUnclean before TrySetNameValue; unknown names are logged and skipped. A
			// null or EOF recordset returns false and leaves _Error and all values unchanged.
			bool recordSetStatus = false;

			LogUtility.Log(LogLev.LogLevDebug, ClassName + ".LoadFromRecordset called.");
			if (RS != null && !RS.EOF)
			{
				LogUtility.Log(LogLev.LogLevDebug, ClassName + ".LoadFromRecordset continuing with valid recordset.");

				_Error = "";
				foreach (var field in RS.Fields)
				{
					TrySetNameValue(field.Name.ToLower(), TechBase.XHTMLUnclean(field.Value.ToString()));
				}
				recordSetStatus = true;
			}
			return recordSetStatus;
		}

		/// <summary>
		/// Loads this ReportBase with the values from an open dictionary.  Typically, the
		/// dictionary contains a single report definition.
		/// </summary>
		/// <param name="ht">SILDictionary</param>
		/// <returns>True if succesful, False otherwise</returns>
		public bool LoadFromHashtable(SILDictionary<string, string> ht)
		{
			// Same contract as LoadFromRecordset, but for a dictionary: keys are lowercased and
			// values unescaped. A null or empty dictionary returns false and changes nothing.
			bool htStatus = false;

			LogUtility.Log(LogLev.LogLevDebug, ClassName + ".LoadFromHashtable called.");
			if (ht != null && ht.Count > 0)
			{
				LogUtility.Log(LogLev.LogLevDebug, ClassName + ".LoadFromRecordset continuing with valid hashtable.");

				_Error = "";
				foreach (string key in ht.Keys)
				{
					TrySetNameValue(key.ToLower(), TechBase.XHTMLUnclean(ht[key]));
				}
				htStatus = true;
			}
			return htStatus;
		}

		/// <summary>
		/// Loads this ReportBase with the values from an XML string, as produced by XMLIdentity.
		/// </summary>
		/// <param name="DefinitionXML"></param>
		/// <returns>True</returns>
		public bool LoadFromXML(string DefinitionXML)
		{
			// Values are applied in document order, so a later duplicate element overwrites an
			// earlier one. The input is trimmed first. The method always returns true, so
			// malformed XML surfaces as an exception from the reader rather than as false.
			string sDefinitionXML = DefinitionXML.Trim();
			string nextElementStr = "";
			string curVal = "";
			LogUtility.Log(LogLev.LogLevDebug, ClassName + ".LoadFromXML called with " + DefinitionXML.Length + " byte XML string.");

			XmlReader reader = Core.Xml.GetSafeNonValidatingXmlReaderFromString(sDefinitionXML);
			// Positions the reader on the root element, and the first Read then steps inside it.
			// The root itself is therefore never passed to TrySetNameValue, and any root name is
			// accepted.
			reader.MoveToContent();
			_Error = "";
			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.Element)
				{
					// Element names are lowercased to match TrySetNameValue's case labels, so
					// <ReportTitle> and <reporttitle> set the same field.
					nextElementStr = reader.Name.ToLower();
                        curVal = "";
					if (reader.IsEmptyElement)
					{
						curVal = "";
					}
					else
					{
						// Collects text until the end tag with the same name, compared
						// case-insensitively. Nested elements are copied back as bare tags without
						// attributes, so <a><b>x</b></a> gives "<b>x</b>" as the value for a.
						bool gotTerminatingNode = false;
						while (reader.Read())
						{
							switch (reader.NodeType)
							{
								case XmlNodeType.Text:
									curVal = curVal + reader.Value;
									break;
								case XmlNodeType.Element:
									curVal = curVal + "<" + reader.Name + ">";
									break;
								case XmlNodeType.EndElement:
									if (reader.Name.ToLower() == nextElementStr)
									{
										gotTerminatingNode = true;
									}
									else
									{
										curVal = curVal + "</" + reader.Name + ">";
									}
									break;
							}

							if (gotTerminatingNode)
							{
								break;
							}
						}

					}

					// Convert xhtml encoded -> plain
					curVal = TechBase.XHTMLUnclean(curVal);

					// Every element, known or not, is handed on; the setter only logs names it
					// does not recognize.
					TrySetNameValue(nextElementStr, curVal);
				}
			}

			return true;
		}

		/// <summary>
		/// Internal method used to set the right proper value on a named property
		/// </summary>
		/// <param name="curName">Name of the property</param>
		/// <param name="curVal">Value to set</param>
		private void TrySetNameValue(string curName, string curVal)
		{
			// Maps a lowercase name to its field. instid and orgid are aliases, and historytime
			// and instname fill the organization caches directly. reporttype goes through the
			// ReportType property so the category and name follow. Exceptions from int.Parse or
			// Enum.Parse are caught and logged, and the field keeps its previous value.
			LogUtility.Log(LogLev.LogLevDebug, ClassName + ".TrySetNameValue " + curName + "=" + curVal);
			try
			{
				switch (curName)
				{
					case "createstamp":
						CreateStamp = curVal;
						break;
					case "createusername":
						CreateUsername = curVal;
						break;
					case "createuserrealname":
						CreateUserRealName = curVal;
						break;
					case "lastchangestamp":
						LastChangeStamp = curVal;
						break;
					case "reporttitle":
						ReportTitle = curVal;
						break;
					case "instid":
					case "orgid":
						// An empty id is skipped here. For overwriteexistingfile and showquery,
						// int.Parse of an empty string throws, and the failure is logged instead.
						if (curVal.Length > 0)
						{
							_OrgID = int.Parse(curVal);
						}
						break;
					case "historytime":
						_OrgLogRetain = curVal;
						break;
					case "id":
						ID = curVal;
						break;
					case "disabled":
						// Only the exact string "1" means disabled; "true" and "0" both give
						// false.
						Disabled = (curVal == "1");
						break;
					case "instname":
						_OrgName = curVal;
						break;
					case "saveinfolder":
						SaveInFolder = curVal;
						break;
					case "saveasfile":
						SaveAsFile = curVal;
						break;
					case "overwriteexistingfile":
						OverwriteExistingFile = int.Parse(curVal);
						break;
					case "showquery":
						ShowQuery = int.Parse(curVal);
						break;
					case "schedule":
						Schedule = curVal;
						break;
					case "reporttype":
						if (curVal.Length > 0)
						{
							// Enum.Parse is case-sensitive and also accepts numeric text, so "0"
							// is taken as whichever member has value 0.
							ReportType = (ReportTypes)Enum.Parse(typeof(ReportTypes), curVal);
						}
						break;
					case "outputformat":
						if (curVal.Length > 0)
						{
							OutputFormat = (ReportOutputFormats)Enum.Parse(typeof(ReportOutputFormats), curVal);
						}
						break;
					case "csv_delimiter":
						CSV_Delimiter = curVal;
						break;
					case "csv_quotemark":
						CSV_QuoteMark = curVal;
						break;
					case "csv_escapeformulaprefix":
						CSV_EscapeFormulaPrefix = curVal == "1";
						break;
					case "option_attemptthreshold":
						if (curVal.Length > 0)
						{
							Option_AttemptThreshold = int.Parse(curVal);
						}
						break;
					case "option_startdate":
						Option_StartDate = curVal;
						break;
					case "option_enddate":
						Option_EndDate = curVal;
						break;
					case "option_ipthreshold":
						if (curVal.Length > 0)
						{
							Option_IPThreshold = int.Parse(curVal);
						}
						break;
					case "option_usernamethreshold":
						if (curVal.Length > 0)
						{
							Option_UsernameThreshold = int.Parse(curVal);
						}
						break;
					case "option_sizeunits":
						if (curVal.Length > 0)
						{
							Option_SizeUnits = (ReportSizeUnits)Enum.Parse(typeof(ReportSizeUnits), curVal);
						}
						break;
					case "custom_fields":
						Custom_Fields = curVal;
						break;
					case "custom_tables":
						Custom_Tables = curVal;
						break;
					case "custom_criteria":
						Custom_Criteria = curVal;
						break;
					case "custom_grouping":
						Custom_Grouping = curVal;
						break;
					case "custom_order":
						Custom_Order = curVal;
						break;
					case "custom_limit":
						Custom_Limit = curVal;
						break;
					default:
						LogUtility.Log(LogLev.LogLevDebug, ClassName + ".TrySetNameValue Unknown name: '" + curName + "'");
						break;
				}
			}
			catch (Exception ex)
			{
				LogUtility.Log(LogLev.LogLevNormal,
					ClassName + ".TrySetNameValue Could not parse or set option '" + curName + "' given value '" + curVal +
					"'.  Exception caught was '" + ex + "'");
			}
		}

		/// <summary>
		/// Returns an XML string describing the current ReportBase, including the derived values
		/// and the supported options.  The definition part can be re-supplied to LoadFromXML
		/// to re-configure a report.
		/// </summary>
		/// <returns>string</returns>
		public string XMLIdentity()
		{
			// The full form, including derived values and the support flags.
			return XMLIdentity(false);
		}

		/// <summary>
		/// Returns an XML string describing this ReportBase.
		/// </summary>
		/// <param name="DefinitionOnly">Boolean, specifies whether to include only the report definition options</param>
		/// <returns>string</returns>
		public string XMLIdentity(bool DefinitionOnly)
		{
			// Free-text values pass through XHTMLClean, while ids, numbers, enum names, stamps,
			// Schedule and the raw dates are written as is. The element names match what
			// TrySetNameValue recognizes, so LoadFromXML can read the output back. Apart from
			// CreateUserRealName, the extra elements of the full form are logged there as unknown
			// and otherwise ignored.
			var sb = new StringBuilder();
			sb.Append("<DMZReport>\r\n");
			sb.Append("<ID>" + ID + "</ID>\r\n");
			sb.Append("<CreateStamp>" + CreateStamp + "</CreateStamp>\r\n");
			sb.Append("<CreateUsername>" + TechBase.XHTMLClean(CreateUsername) + "</CreateUsername>\r\n");
			sb.Append("<LastChangeStamp>" + LastChangeStamp + "</LastChangeStamp>\r\n");
			sb.Append("<SaveInFolder>" + TechBase.XHTMLClean(SaveInFolder) + "</SaveInFolder>\r\n");
			sb.Append("<SaveAsFile>" + TechBase.XHTMLClean(SaveAsFile) + "</SaveAsFile>\r\n");
			sb.Append("<OverwriteExistingFile>" + OverwriteExistingFile + "</OverwriteExistingFile>\r\n");
			sb.Append("<ShowQuery>" + ShowQuery + "</ShowQuery>\r\n");
			sb.Append("<Schedule>" + Schedule + "</Schedule>\r\n");
			sb.Append("<ReportTitle>" + TechBase.XHTMLClean(ReportTitle) + "</ReportTitle>\r\n");
			// OrgID is written through the property, so -1 for all organizations round-trips as
			// -1.
			sb.Append("<OrgID>" + OrgID + "</OrgID>\r\n");
			sb.Append("<Disabled>" + (Disabled ? "1" : "0") + "</Disabled>\r\n");
			sb.Append("<ReportType>" + ReportType + "</ReportType>\r\n");
			sb.Append("<OutputFormat>" + OutputFormat + "</OutputFormat>\r\n");
			sb.Append("<CSV_Delimiter>" + TechBase.XHTMLClean(CSV_Delimiter) + "</CSV_Delimiter>\r\n");
			sb.Append("<CSV_QuoteMark>" + TechBase.XHTMLClean(CSV_QuoteMark) + "</CSV_QuoteMark>\r\n");
			sb.Append("<CSV_EscapeFormulaPrefix>" + (CSV_EscapeFormulaPrefix ? "1" : "0") + "</CSV_EscapeFormulaPrefix>\r\n");
			sb.Append("<Option_AttemptThreshold>" + Option_AttemptThreshold + "</Option_AttemptThreshold>\r\n");
			sb.Append("<Option_StartDate>" + Option_StartDate + "</Option_StartDate>\r\n");
			sb.Append("<Option_EndDate>" + Option_EndDate + "</Option_EndDate>\r\n");
			sb.Append("<Option_IPThreshold>" + Option_IPThreshold + "</Option_IPThreshold>\r\n");
			sb.Append("<Option_UsernameThreshold>" + Option_UsernameThreshold + "</Option_UsernameThreshold>\r\n");
			sb.Append("<Option_SizeUnits>" + Option_SizeUnits + "</Option_SizeUnits>\r\n");
			sb.Append("<Custom_Fields>" + TechBase.XHTMLClean(Custom_Fields) + "</Custom_Fields>\r\n");
			sb.Append("<Custom_Tables>" + TechBase.XHTMLClean(Custom_Tables) + "</Custom_Tables>\r\n");
			sb.Append("<Custom_Criteria>" + TechBase.XHTMLClean(Custom_Criteria) + "</Custom_Criteria>\r\n");
			sb.Append("<Custom_Grouping>" + TechBase.XHTMLClean(Custom_Grouping) + "</Custom_Grouping>\r\n");
			sb.Append("<Custom_Order>" + TechBase.XHTMLClean(Custom_Order) + "</Custom_Order>\r\n");
			sb.Append("<Custom_Limit>" + TechBase.XHTMLClean(Custom_Limit) + "</Custom_Limit>\r\n");

			// If we're not doing the minimal, send the add'l info
			if (!DefinitionOnly)
			{
				sb.Append("<CreateUserRealName>" + TechBase.XHTMLClean(CreateUserRealName) + "</CreateUserRealName>\r\n");
				sb.Append("<ReportName>" + TechBase.XHTMLClean(ReportName) + "</ReportName>\r\n");
				sb.Append("<ReportCategory>" + ReportCategory + "</ReportCategory>\r\n");
				sb.Append("<Option_StartDate_Parsed>" + TechBase.XHTMLClean(Option_StartDate_Parsed) + "</Option_StartDate_Parsed>\r\n");
				sb.Append("<Option_EndDate_Parsed>" + TechBase.XHTMLClean(Option_EndDate_Parsed) + "</Option_EndDate_Parsed>\r\n");
				sb.Append("<SaveAsFile_Parsed>" + TechBase.XHTMLClean(SaveAsFile_Parsed) + "</SaveAsFile_Parsed>\r\n");
				sb.Append("<SaveInFolder_Parsed>" + TechBase.XHTMLClean(SaveInFolder_Parsed) + "</SaveInFolder_Parsed>\r\n");
				sb.Append(OptionsSupportedAsXML());
			}
			sb.Append("</DMZReport>");
			return sb.ToString();
		}

		/// <summary>
		/// Returns an XML string describing the options supported by this ReportBase.
		/// </summary>
		/// <returns>String</returns>
		public string OptionsSupportedAsXML()
		{
			// Each flag becomes an element holding 1 or 0, followed by the count of true flags.
			// These are the same twelve flags that Options_Supported_Count adds up.
			var sb = new StringBuilder();
			sb.Append(TrueFalseOptAs10XML("Option_AttemptThreshold_Supported", Option_AttemptThreshold_Supported) + "\r\n");
			sb.Append(TrueFalseOptAs10XML("Option_StartDate_Supported", Option_StartDate_Supported) + "\r\n");
			sb.Append(TrueFalseOptAs10XML("Option_EndDate_Supported", Option_EndDate_Supported) + "\r\n");
			sb.Append(TrueFalseOptAs10XML("Option_IPThreshold_Supported", Option_IPThreshold_Supported) + "\r\n");
			sb.Append(TrueFalseOptAs10XML("Option_SizeUnits_Supported", Option_SizeUnits_Supported) + "\r\n");
			sb.Append(TrueFalseOptAs10XML("Option_UsernameThreshold_Supported", Option_UsernameThreshold_Supported) + "\r\n");
			sb.Append(TrueFalseOptAs10XML("Custom_Fields_Supported", Custom_Fields_Supported) + "\r\n");
			sb.Append(TrueFalseOptAs10XML("Custom_Tables_Supported", Custom_Tables_Supported) + "\r\n");
			sb.Append(TrueFalseOptAs10XML("Custom_Criteria_Supported", Custom_Criteria_Supported) + "\r\n");
			sb.Append(TrueFalseOptAs10XML("Custom_Grouping_Supported", Custom_Grouping_Supported) + "\r\n");
			sb.Append(TrueFalseOptAs10XML("Custom_Order_Supported", Custom_Order_Supported) + "\r\n");
			sb.Append(TrueFalseOptAs10XML("Custom_Limit_Supported", Custom_Limit_Supported) + "\r\n");
			sb.Append("<Options_Supported_Count>" + Options_Supported_Count + "</Options_Supported_Count>\r\n");
			return sb.ToString();
		}

		private string TrueFalseOptAs10XML(string TagName, bool Val)
		{
			return Val ? "<" + TagName + ">1</" + TagName + ">" : "<" + TagName + ">0</" + TagName + ">";
		}

		/// <summary>
		/// Converts an SQL string for collecting a column of sizes in bytes to an SQL string collecting the size in whatever units
		/// defined by the Option_SizeUnits property
		/// </summary>
		/// <param name="sql"></param>
		/// <param name="name"></param>
		/// <returns>String</returns>
		protected string SizeUnitSQL(string sql, string name)
		{
			// Wraps a byte-valued SQL expression in a rounded division and gives it an alias with
			// the unit as suffix. Example with MB: sql "SUM(log.XferSize)" and name "Sum" give
			// ROUND((SUM(log.XferSize))/1048576,0) AS Sum_MB, so 5242880 bytes show as 5. The
			// column name changes with the unit, so consumers cannot rely on a fixed name.
			switch (Option_SizeUnits)
			{
				case ReportSizeUnits.KB:
					return "ROUND((" + sql + ")/1024,0) AS " + name + "_KB";
				case ReportSizeUnits.GB:
					return "ROUND((" + sql + ")/1073741824,0) AS " + name + "_GB";
				default:
					return "ROUND((" + sql + ")/1048576,0) AS " + name + "_MB";
			}
		}

		/// <summary>
		/// Converts an SQL string for collecting a column of sizes in bytes to an SQL string collecting the size in whatever units
		/// defined by the Option_SizeUnits property (without name).
		/// </summary>
		/// <param name="sql"></param>
		/// <returns>String</returns>
		protected string SizeUnitSQL_OnlyValue(string sql)
		{
			// The same division without an alias, for use inside CASE or CAST expressions. Pair it
			// with SizeUnitSQL_OnlyName when the column name is built separately.
			switch (Option_SizeUnits)
			{
				case ReportSizeUnits.KB:
					return "ROUND((" + sql + ")/1024,0)";
				case ReportSizeUnits.GB:
					return "ROUND((" + sql + ")/1073741824,0)";
				default:
					return "ROUND((" + sql + ")/1048576,0)";
			}
		}

		/// <summary>
		/// Converts an SQL column name to an SQL column name for a column of sizes in whatever units
		/// defined by the Option_SizeUnits property
		/// </summary>
		/// <param name="name"></param>
		/// <returns>String</returns>
		protected string SizeUnitSQL_OnlyName(string name)
		{
			// Returns only the unit-suffixed name, so "Quota" becomes "Quota_GB" for GB. The
			// suffix matches the one SizeUnitSQL appends.
			switch (Option_SizeUnits)
			{
				case ReportSizeUnits.KB:
					return name + "_KB";
				case ReportSizeUnits.GB:
					return name + "_GB";
				default:
					return name + "_MB";
			}

		}

		/// <summary>
		/// Converts a Date Range SQL into the appropriate WHERE statement, i.e. without the SQL 'AND'.
		/// </summary>
		/// <param name="fieldname">
		/// The field name that will be used in the resultant WHERE clause; e.g. for a fieldname of 'LogTime'
		/// the result would read "LogTime BETWEEN 'DateStart' AND 'DateEnd'".
		/// </param>
		/// <returns>String</returns>
		protected string DateRangeSQL2(string fieldname)
		{
			// Drops the first three characters, the "AND" that DateRangeSQL always starts with
			// when it returns anything, and leaves a leading space. An empty range stays empty.
			var dateRange = DateRangeSQL(fieldname);
			if (dateRange.Length > 3)
			{
				dateRange = dateRange.Substring(3);
			}
			return dateRange;
		}
		
		/// <summary>
		/// Converts a Date Range SQL into the appropriate WHERE statement, including the SQL 'AND'.
		/// </summary>
		/// <param name="fieldname">
		/// The field name that will be used in the resultant WHERE clause; e.g. for a fieldname of 'LogTime'
		/// the result would read "AND LogTime BETWEEN 'DateStart' AND 'DateEnd'".
		/// </param>
		/// <returns>String</returns>
		protected string DateRangeSQL(string fieldname)
		{
			// Whether a bound exists is decided from the raw option text, but the parsed text goes
			// into the SQL. Both set gives a BETWEEN; one set gives >= or <=; neither gives an
			// empty string, which leaves the caller's WHERE clause unchanged.
			if (Option_StartDate != "" && Option_EndDate != "")
			{
				// Example: start S and end E give "AND LogTime BETWEEN 'ST00:00:00' AND
				// 'ET23:59:59' ". The trailing space separates it from the next clause.
				return "AND " + fieldname + " BETWEEN '" + SafeDateSQL(Option_StartDate_Parsed) + "T00:00:00' AND '" + SafeDateSQL(Option_EndDate_Parsed) + "T23:59:59' ";
			}
			if (Option_StartDate != "")
			{
				return "AND " + fieldname + " >= '" + SafeDateSQL(Option_StartDate_Parsed) + "T00:00:00' ";
			}
			if (Option_EndDate != "")
			{
				return "AND " + fieldname + " <= '" + SafeDateSQL(Option_EndDate_Parsed) + "T23:59:59' ";
			}
			return "";
		}

		/// <summary>
		/// Removes the characters that could end an SQL string literal from a date value.
		/// </summary>
		private static string SafeDateSQL(string date)
		{
			// Removes every backslash and single quote from the date text before it is placed
			// between quotes; other characters pass through unchanged.
			return date.Replace("\\", "").Replace("'", "");
		}

		/// <summary>
		/// Returns an XML string describing the members of an enum type, with their descriptions.
		/// </summary>
		/// <returns>String</returns>
		private static string EnumTypeAsXml<TEnum>(string startsWith = "", params TEnum[] skipItems)
			where TEnum : Enum
		{
			// Builds
			// <TypeName><Item><Enum>member</Enum><Name>description</Name></Item>...</TypeName> for
			// the members that pass the filters. Members appear in the order GetEnumValues returns
			// them, which is sorted by value.
			var enumType = typeof(TEnum);
			var name = enumType.Name;
			var contentName = name;
			// Item element name: ReportCategories becomes ReportCategory, and any other type name
			// loses its last character. ReportTypes gives ReportType and ReportSizeUnits gives
			// ReportSizeUnit.
			var itemNodeName = (name == "ReportCategories") ? "ReportCategory" : name.Substring(0, name.Length - 1);
			var xmlDoc = Core.Xml.GetSafeXmlDocument();
			var entriesXml = xmlDoc.CreateElement(contentName);
			xmlDoc.AppendChild(entriesXml);

			// Select the enum values to include and build their elements
			var entries = enumType.GetEnumValues()
				.Cast<TEnum>()
				.Where(value =>
				{
					// An empty prefix means no prefix filter. Otherwise the member name must start
					// with it, which is how ReportTypesAsXML limits the list to one category.
					if (!string.IsNullOrEmpty(startsWith))
					{
						if (!value.ToString().StartsWith(startsWith))
						{
							return false;
						}
					}
					// A member named "unknown" in any letter case is never listed.
					if (value.ToString().Equals("unknown", StringComparison.CurrentCultureIgnoreCase))
					{
						return false;
					}
					// skipItems lets a caller drop members by value, as ReportCategoriesAsXML does
					// for System.
					if (skipItems.Contains(value))
					{
						return false;
					}
					return true;
				}).Select(value =>
				{
					var itemXml = xmlDoc.CreateElement(itemNodeName);
					var ele = xmlDoc.CreateElement("Enum");
					// Set through InnerXml, so the text is parsed as XML. Member names are plain
					// identifiers; descriptions go through the same parsing.
					ele.InnerXml = value.ToString();
					var nameEle = xmlDoc.CreateElement("Name");
					nameEle.InnerXml = EnumDescConverter.GetEnumDescription(value);
					itemXml.AppendChild(ele);
					itemXml.AppendChild(nameEle);
					return itemXml;
				});

			// The Where/Select chain is lazy, so each element is created here as the loop
			// enumerates it and appended in the same order.
			foreach (var entry in entries)
			{
				entriesXml.AppendChild(entry);
			}

			return Core.Xml.ToXmlString(xmlDoc);
		}

		#region Hashtable stuff

		/// <summary>
		/// Builds a Hashtable of key-paired value from an enum
		/// </summary>
		/// <param name="EnumType">Enum Type to convert</param>
		/// <param name="MustBeginWith">Enum type must begin with (when empty a filter is not used)</param>
		/// <returns>Hashtable</returns>		
		/// 
		private static Hashtable EnumAsHashtable(string EnumType, string MustBeginWith = "")
		{
			// Maps member names to their descriptions for the five enum types named in the switch;
			// any other type name returns an empty table. With a non-empty MustBeginWith, only
			// names starting with it are kept.
			var returnVal = new Hashtable();

			Type enumType = null;
			var checkFilter = false;
			var gotFilter = true;

			// Check for filter
			if (MustBeginWith != "")
			{
				checkFilter = true;
			}

			switch (EnumType)
			{
				case "ReportOutputFormats":
					enumType = typeof(ReportOutputFormats);
					break;
				case "ReportSizeUnits":
					enumType = typeof(ReportSizeUnits);
					break;
				case "ReportTimePeriods":
					enumType = typeof(ReportTimePeriods);
					break;
				case "ReportCategories":
					enumType = typeof(ReportCategories);
					break;
				case "ReportTypes":
					enumType = typeof(ReportTypes);
					break;
				default:
					return returnVal;
			}

			// Get fields
			var FlArray = enumType.GetFields();

			// Check for MustBeginWith
			string MBfield;
			// GetFields also returns the enum's instance backing field; for an int-based enum its
			// text starts with "Int32" and it is skipped. A member field prints as its type name,
			// a space and its own name, so the part after the first space is the member name.
			for (var i = 0; i < FlArray.Length; i++)
			{
				MBfield = FlArray[i].ToString();

				if (MBfield.IndexOf("Int32") != 0)
				{
					// Pull out field name
					MBfield = MBfield.Substring(MBfield.IndexOf(" ") + 1);

					// Do we have a filter
					if (checkFilter)
					{
						// When filtering, each field starts out excluded and is kept only if its
						// name begins with MustBeginWith.
						gotFilter = false;
						if (MBfield.IndexOf(MustBeginWith) == 0)
						{
							gotFilter = true;
						}
					}

					// Do we have it
					if (gotFilter)
					{
						// Hashtable.Add would throw on a repeated key, but member names are unique
						// within an enum type.
						returnVal.Add(MBfield, EnumDescConverter.GetEnumDescription(enumType, MBfield));
					}
				}
			}

			return returnVal;
		}

		#endregion


		/// <summary>
		/// Creates the report's recordset as a DataTable, optionally sorted on the given field.
		/// Sorting is evaluated on our side instead of the database's.
		/// </summary>
		public DataTable CreateReportAsDataTable(string sortField, bool isAscending)
		{
			// Starts the timer that the [ReportCreateMS] macro reads later through ParseMacros.
			startTicks = Environment.TickCount;
			var dt = new DataTable();
			IDataReader dataReader;

			// On failure the table is dropped and null is returned. Error usually explains why,
			// but the Unknown type and some builders return no reader without setting it.
			if (CreateReportAsDataReader(out dataReader))
			{
				// Load reads every row into memory, so the sorting and formatting that follow work
				// on this copy.
				dt.Load(dataReader);

				// Sort data (as a datatable) by comparing the rows on an arbitrarty field.

				if (dt.Columns.Contains(sortField) && dt.Rows.Count > 0)
				{
					// Sorting happens only when the named column exists and there are rows;
					// otherwise rows keep the order the SQL returned. LINQ ordering is stable, so
					// rows with equal sort values also keep that order.
					var dataRows = dt.Select();

					// CopyToDataTable throws on an empty row sequence, which is why sorting is
					// done only when rows exist. Sorting uses the column's values as objects, so a
					// column must hold comparable values of one type; database nulls compare with no
					// value, so they go first (last when descending) and only the others are compared.
					dt = isAscending 
						? dataRows.OrderBy(x => x[sortField] != DBNull.Value).ThenBy(x => x[sortField]).CopyToDataTable() 
						: dataRows.OrderByDescending(x => x[sortField] != DBNull.Value).ThenByDescending(x => x[sortField]).CopyToDataTable();
				}
				
				// The reader is closed once its rows are loaded; a table replaced by sorting no
				// longer depends on it.
				dataReader.Close();
			}
			else
			{
				dt = null;
			}

			// Elapsed milliseconds based on TickCount. The int subtraction still gives the correct
			// difference across a TickCount wrap, as long as the run takes less than about 24.8
			// days.
			endTicks = Environment.TickCount - startTicks;

			return dt;
		}

		/// <summary>
		/// Turns a loaded table into output text. A null table returns false with an empty string
		/// and leaves Error untouched; this is the null that CreateReportAsDataTable returns on
		/// failure.
		/// </summary>
		public bool FormatReport(DataTable dataTable, out string reportString)
		{
			if (dataTable == null)
			{
				reportString = "";
				return false;
			}

			// CSV formatting is a static call. The HTML and XML branches use the attached
			// connection, so those formats need AttachValvoVexTech to have been called.
			var dataReader = dataTable.CreateDataReader() as IDataReader;

			// FINALLY, convert datareader to output type
			switch (OutputFormat)
			{
				case ReportOutputFormats.CSV:
					// Uses only the three CSV settings and needs no connection.
					reportString = DbConn.DR2CSV(dataReader, true, CSV_Delimiter, CSV_QuoteMark, CSV_EscapeFormulaPrefix);
					break;
				case ReportOutputFormats.HTMLNAKED:
					reportString = _MySQL.DR2HTML(ref dataReader);
					// Naked HTML ignores the templates: the header is a minimal page titled with
					// the organization name.
					reportString = ReportHTMLHeader(false) + reportString + ReportHTMLFooter(false);
					break;
				case ReportOutputFormats.HTMLSTYLED:
					// Styled output gets table attributes and the alternating row classes listrow1
					// and listrow2. The header and footer come from the templates when they are
					// set.
					reportString = _MySQL.DR2HTML(
						ref dataReader,
						true,
						"border='1' cellspacing='0' cellpadding='1'",
						"valign='top' align='left' class='texttiny'",
						"class='listrow1'",
						"class='listrow2'",
						true);
					// The header is built after the body, so an elapsed-time macro in the template
					// includes the HTML rendering time.
					reportString = ReportHTMLHeader(true) + reportString + ReportHTMLFooter(true);
					break;
				case ReportOutputFormats.XML:
					// Rows go inside a DMZReport root element, each as a ReportRow element
					// produced by DR2XML.
					reportString = "<DMZReport>" + _MySQL.DR2XML(ref dataReader, "ReportRow") + "</DMZReport>";
					break;
				default:
					// Any other format fails, and the error message is logged at critical level.
					_Error = ClassName + ".CreateReportAsString() ERROR: Unsupported report type '" + OutputFormat + "'";
					LogUtility.Log(LogLev.LogLevCritical, Error);
					reportString = "";
					return false;
			}

			// SUCCESS!
			return true;
		}

		/// <summary>
		/// Creates the report's recordset as a datareader.
		/// </summary>
        public bool CreateReportAsDataReader(out IDataReader dataReader)
		{
			// Maps each report type to its builder and arguments; success means a non-null reader.
			// The Unknown type returns false without an error message, while a type with no case
			// sets Error and logs it.
			dataReader = null;
			switch (_ReportType)
			{
				// One row per non-deleted user with activity totals, not split by period.
				case ReportTypes.AdHocTransferUserSnapshot:
					dataReader = CreateReport_AdHocTransferUserSnapshot_AsDataReader();
					break;
				case ReportTypes.AdHocTransferTotal:
					// The report types without a period pass ReportTimePeriods.NONE, so no period column
					// or grouping is added. Rows are totals over the whole date range.
					dataReader = CreateReport_AdHocTransferActivityByPeriodByUser_AsDataReader(ReportTimePeriods.NONE, false);
					break;
				case ReportTypes.AdHocTransferByMonth:
					dataReader = CreateReport_AdHocTransferActivityByPeriodByUser_AsDataReader(ReportTimePeriods.ByMonth, false);
					break;
				case ReportTypes.AdHocTransferByWeek:
					dataReader = CreateReport_AdHocTransferActivityByPeriodByUser_AsDataReader(ReportTimePeriods.ByWeek, false);
					break;
				case ReportTypes.AdHocTransferByDay:
					dataReader = CreateReport_AdHocTransferActivityByPeriodByUser_AsDataReader(ReportTimePeriods.ByDay, false);
					break;
				case ReportTypes.AdHocTransferByUser:
					// The boolean adds per-user columns and grouping. The period argument adds a
					// leading period column, so ByMonthByUser yields one row per month,
					// organization, user and action.
					dataReader = CreateReport_AdHocTransferActivityByPeriodByUser_AsDataReader(ReportTimePeriods.NONE, true);
					break;
				case ReportTypes.AdHocTransferByMonthByUser:
					dataReader = CreateReport_AdHocTransferActivityByPeriodByUser_AsDataReader(ReportTimePeriods.ByMonth, true);
					break;
				case ReportTypes.AdHocTransferByWeekByUser:
					dataReader = CreateReport_AdHocTransferActivityByPeriodByUser_AsDataReader(ReportTimePeriods.ByWeek, true);
					break;
				case ReportTypes.AdHocTransferByDayByUser:
					dataReader = CreateReport_AdHocTransferActivityByPeriodByUser_AsDataReader(ReportTimePeriods.ByDay, true);
					break;
				case ReportTypes.AdHocTransferByGroup:
					// Group reports start from the groups table and count the activity of each
					// group's members.
					dataReader = CreateReport_AdHocTransferActivityByGroupByPeriod_AsDataReader(ReportTimePeriods.NONE);
					break;
				case ReportTypes.AdHocTransferByMonthByGroup:
					dataReader = CreateReport_AdHocTransferActivityByGroupByPeriod_AsDataReader(ReportTimePeriods.ByMonth);
					break;
				case ReportTypes.AdHocTransferByWeekByGroup:
					dataReader = CreateReport_AdHocTransferActivityByGroupByPeriod_AsDataReader(ReportTimePeriods.ByWeek);
					break;
				case ReportTypes.AdHocTransferByDayByGroup:
					dataReader = CreateReport_AdHocTransferActivityByGroupByPeriod_AsDataReader(ReportTimePeriods.ByDay);
					break;
				case ReportTypes.FileTransferTotal:
					// Arguments: period, group by user, an extra column to group by ("" for none),
					// and group by interface. Interface grouping cannot be combined with the other
					// two; that combination throws.
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.NONE, false, "", false);
					break;
				case ReportTypes.FileTransferByMonth:
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.ByMonth, false, "", false);
					break;
				case ReportTypes.FileTransferByWeek:
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.ByWeek, false, "", false);
					break;
				case ReportTypes.FileTransferByDay:
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.ByDay, false, "", false);
					break;
				case ReportTypes.FileTransferByUser:
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.NONE, true, "", false);
					break;
				case ReportTypes.FileTransferByUserByMonth:
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.ByMonth, true, "", false);
					break;
				case ReportTypes.FileTransferByUserByWeek:
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.ByWeek, true, "", false);
					break;
				case ReportTypes.FileTransferByUserByDay:
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.ByDay, true, "", false);
					break;
				case ReportTypes.FileTransferByGroup:
					dataReader = CreateReport_FileTransferByGroupByPeriod_AsDataReader(ReportTimePeriods.NONE);
					break;
				case ReportTypes.FileTransferByGroupByMonth:
					dataReader = CreateReport_FileTransferByGroupByPeriod_AsDataReader(ReportTimePeriods.ByMonth);
					break;
				case ReportTypes.FileTransferByGroupByWeek:
					dataReader = CreateReport_FileTransferByGroupByPeriod_AsDataReader(ReportTimePeriods.ByWeek);
					break;
				case ReportTypes.FileTransferByGroupByDay:
					dataReader = CreateReport_FileTransferByGroupByPeriod_AsDataReader(ReportTimePeriods.ByDay);
					break;
				case ReportTypes.FileTransferByIP:
					// Passing log.IPAddress as the extra column groups and orders the rows by
					// client address.
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.NONE, false, "log.IPAddress", false);
					break;
				case ReportTypes.FileTransferByIPByMonth:
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.ByMonth, false, "log.IPAddress", false);
					break;
				case ReportTypes.FileTransferByIPByWeek:
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.ByWeek, false, "log.IPAddress", false);
					break;
				case ReportTypes.FileTransferByIPByDay:
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.ByDay, false, "log.IPAddress", false);
					break;
				case ReportTypes.FileTransferByInterface:
					// Interface reports group by the FTP/SSH/HTTP label derived from
					// log.AgentBrand.
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.NONE, false, "", true);
					break;
				case ReportTypes.FileTransferByInterfaceByMonth:
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.ByMonth, false, "", true);
					break;
				case ReportTypes.FileTransferByInterfaceByWeek:
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.ByWeek, false, "", true);
					break;
				case ReportTypes.FileTransferByInterfaceByDay:
					dataReader = CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods.ByDay, false, "", true);
					break;
				case ReportTypes.UserMaintenanceTotal:
					// Here the activity flag comes before the period, the reverse of the argument
					// order used by the transfer builders.
					dataReader = CreateReport_UserMaintenanceByActivityByPeriod_AsDataReader(false, ReportTimePeriods.NONE);
					break;
				case ReportTypes.UserMaintenanceByMonth:
					dataReader = CreateReport_UserMaintenanceByActivityByPeriod_AsDataReader(false, ReportTimePeriods.ByMonth);
					break;
				case ReportTypes.UserMaintenanceByWeek:
					dataReader = CreateReport_UserMaintenanceByActivityByPeriod_AsDataReader(false, ReportTimePeriods.ByWeek);
					break;
				case ReportTypes.UserMaintenanceByDay:
					dataReader = CreateReport_UserMaintenanceByActivityByPeriod_AsDataReader(false, ReportTimePeriods.ByDay);
					break;
				case ReportTypes.UserMaintenanceByActivity:
					dataReader = CreateReport_UserMaintenanceByActivityByPeriod_AsDataReader(true, ReportTimePeriods.NONE);
					break;
				case ReportTypes.UserMaintenanceByActivityByMonth:
					dataReader = CreateReport_UserMaintenanceByActivityByPeriod_AsDataReader(true, ReportTimePeriods.ByMonth);
					break;
				case ReportTypes.UserMaintenanceByActivityByWeek:
					dataReader = CreateReport_UserMaintenanceByActivityByPeriod_AsDataReader(true, ReportTimePeriods.ByWeek);
					break;
				case ReportTypes.UserMaintenanceByActivityByDay:
					dataReader = CreateReport_UserMaintenanceByActivityByPeriod_AsDataReader(true, ReportTimePeriods.ByDay);
					break;
				case ReportTypes.UserStatusFolderQuotaAny:
					// The first flag keeps only users with a quota set; the second keeps only rows
					// whose status is Over or Near.
					dataReader = CreateReport_UserStatusFolderQuota_AsDataReader(false, false);
					break;
				case ReportTypes.UserStatusFolderQuotaDefined:
					dataReader = CreateReport_UserStatusFolderQuota_AsDataReader(true, false);
					break;
				case ReportTypes.UserStatusFolderQuotaNearAbove:
					dataReader = CreateReport_UserStatusFolderQuota_AsDataReader(true, true);
					break;
				case ReportTypes.UserStatusPackageQuotaAny:
					dataReader = CreateReport_UserStatusPackageQuota_AsDataReader(false, false);
					break;
				case ReportTypes.UserStatusPackageQuotaDefined:
					dataReader = CreateReport_UserStatusPackageQuota_AsDataReader(true, false);
					break;
				case ReportTypes.UserStatusPackageQuotaNearAbove:
					dataReader = CreateReport_UserStatusPackageQuota_AsDataReader(true, true);
					break;
				// These user-status reports take no options other than the organization.
				case ReportTypes.UserStatusActiveUsers:
					dataReader = CreateReport_UserStatusActiveUsers_AsDataReader();
					break;
				case ReportTypes.UserStatusInactiveUsers:
					dataReader = CreateReport_UserStatusInactiveUsers_AsDataReader();
					break;
				case ReportTypes.UserStatusPasswordAboutToExpire:
					dataReader = CreateReport_UserStatusPasswordAboutToExpire_AsDataReader();
					break;
				case ReportTypes.UserStatusSignOnNoticeAccepted:
					dataReader = CreateReport_UserStatusSignOnNoticeAccepted_AsDataReader();
					break;
				case ReportTypes.UserStatusGroupSummary:
					dataReader = CreateReport_UserStatusGroupSummary_AsDataReader();
					break;
				case ReportTypes.UserStatusGroupMembership:
					dataReader = CreateReport_UserStatusGroupMembership_AsDataReader();
					break;
				case ReportTypes.UserStatusUserListForAuditors:
					dataReader = CreateReport_UserStatusUserListForAuditors_AsDataReader();
					break;
				case ReportTypes.UserStatusDefaultHomeFolderPermissions:
					dataReader = CreateReport_UserStatusDefaultHomeFolderPermissions_AsDataReader();
					break;
				case ReportTypes.UserStatusFolderPermissions:
					dataReader = CreateReport_UserStatusFolderPermissions_AsDataReader();
					break;
				case ReportTypes.UserStatusAddressBooks:
					dataReader = CreateReport_UserStatusAddressBooks_AsDataReader();
					break;
				// The four suspicious-activity reports apply their threshold options in HAVING or
				// WHERE clauses; the four lockout reports list current or logged lockouts.
				case ReportTypes.SecuritySuspiciousUsernamesManyAttempts:
					dataReader = CreateReport_SecuritySuspiciousUsernamesManyAttempts_AsDataReader();
					break;
				case ReportTypes.SecuritySuspiciousUsernamesManyIPs:
					dataReader = CreateReport_SecuritySuspiciousUsernamesManyIPs_AsDataReader();
					break;
				case ReportTypes.SecuritySuspiciousIPsManyAttempts:
					dataReader = CreateReport_SecuritySuspiciousIPsManyAttempts_AsDataReader();
					break;
				case ReportTypes.SecuritySuspiciousIPsManyUsernames:
					dataReader = CreateReport_SecuritySuspiciousIPsManyUsernames_AsDataReader();
					break;
				case ReportTypes.SecurityLockedOutIPsCurrent:
					dataReader = CreateReport_SecurityLockedOutIPsCurrent_AsDataReader();
					break;
				case ReportTypes.SecurityLockedOutIPsHistorical:
					dataReader = CreateReport_SecurityLockedOutIPsHistorical_AsDataReader();
					break;
				case ReportTypes.SecurityLockedOutUsersCurrent:
					dataReader = CreateReport_SecurityLockedOutUsersCurrent_AsDataReader();
					break;
				case ReportTypes.SecurityLockedOutUsersHistorical:
					dataReader = CreateReport_SecurityLockedOutUsersHistorical_AsDataReader();
					break;
				case ReportTypes.StorageTotal:
					// The flags are group by folder and group by user; with both false, rows are
					// totals per organization and file type.
					dataReader = CreateReport_StorageByFolderByUser_AsDataReader(false, false);
					break;
				case ReportTypes.StorageByFolder:
					dataReader = CreateReport_StorageByFolderByUser_AsDataReader(true, false);
					break;
				case ReportTypes.StorageByFolderIncludingSubFolders:
					// The only report with separate SQL per database engine. On an engine other
					// than the two it handles, it returns null without setting Error.
					dataReader = CreateReport_StorageByFolderIncludingSubfolders_AsDataReader();
					break;
				case ReportTypes.StorageByUser:
					dataReader = CreateReport_StorageByFolderByUser_AsDataReader(false, true);
					break;
				case ReportTypes.StorageByGroup:
					dataReader = CreateReport_StorageByGroup_AsDataReader();
					break;
				case ReportTypes.PerformanceCPUAll:
					// The string is a column prefix. The builder appends suffixes such as Total,
					// DMZ and Sched, so CPUUsagePercent reads CPUUsagePercentTotal and so on.
					dataReader = CreateReport_Performance_AsDataReader("CPUUsagePercent", ReportTimePeriods.NONE);
					break;
				case ReportTypes.PerformanceCPUByDay:
					dataReader = CreateReport_Performance_AsDataReader("CPUUsagePercent", ReportTimePeriods.ByDay);
					break;
				case ReportTypes.PerformanceCPUByHour:
					dataReader = CreateReport_Performance_AsDataReader("CPUUsagePercent", ReportTimePeriods.ByHour);
					break;
				case ReportTypes.PerformanceDiskAll:
					// Disk statistics have their own builder because the database and log drive
					// columns are added only when those drives differ from the files drive.
					dataReader = CreateReport_PerformanceDisk_AsDataReader(ReportTimePeriods.NONE);
					break;
				case ReportTypes.PerformanceDiskByDay:
					dataReader = CreateReport_PerformanceDisk_AsDataReader(ReportTimePeriods.ByDay);
					break;
				case ReportTypes.PerformanceDiskByHour:
					dataReader = CreateReport_PerformanceDisk_AsDataReader(ReportTimePeriods.ByHour);
					break;
				case ReportTypes.PerformanceHandlesAll:
					dataReader = CreateReport_Performance_AsDataReader("Handles", ReportTimePeriods.NONE);
					break;
				case ReportTypes.PerformanceHandlesByDay:
					dataReader = CreateReport_Performance_AsDataReader("Handles", ReportTimePeriods.ByDay);
					break;
				case ReportTypes.PerformanceHandlesByHour:
					dataReader = CreateReport_Performance_AsDataReader("Handles", ReportTimePeriods.ByHour);
					break;
				case ReportTypes.PerformanceMemUsageAll:
					// Memory values go through the size-unit helpers. With the VMSize prefix the
					// Total columns are left out of this report.
					dataReader = CreateReport_PerformanceMemory_AsDataReader("MemUsed", ReportTimePeriods.NONE);
					break;
				case ReportTypes.PerformanceMemUsageByDay:
					dataReader = CreateReport_PerformanceMemory_AsDataReader("MemUsed", ReportTimePeriods.ByDay);
					break;
				case ReportTypes.PerformanceMemUsageByHour:
					dataReader = CreateReport_PerformanceMemory_AsDataReader("MemUsed", ReportTimePeriods.ByHour);
					break;
				case ReportTypes.PerformanceVMSizeAll:
					dataReader = CreateReport_PerformanceMemory_AsDataReader("VMSize", ReportTimePeriods.NONE);
					break;
				case ReportTypes.PerformanceVMSizeByDay:
					dataReader = CreateReport_PerformanceMemory_AsDataReader("VMSize", ReportTimePeriods.ByDay);
					break;
				case ReportTypes.PerformanceVMSizeByHour:
					dataReader = CreateReport_PerformanceMemory_AsDataReader("VMSize", ReportTimePeriods.ByHour);
					break;
				case ReportTypes.PerformanceProcessesAll:
					dataReader = CreateReport_PerformanceProcesses_AsDataReader(ReportTimePeriods.NONE);
					break;
				case ReportTypes.PerformanceProcessesByDay:
					dataReader = CreateReport_PerformanceProcesses_AsDataReader(ReportTimePeriods.ByDay);
					break;
				case ReportTypes.PerformanceProcessesByHour:
					dataReader = CreateReport_PerformanceProcesses_AsDataReader(ReportTimePeriods.ByHour);
					break;
				case ReportTypes.PerformanceSessionsAll:
					dataReader = CreateReport_PerformanceSessions_AsDataReader(ReportTimePeriods.NONE);
					break;
				case ReportTypes.PerformanceSessionsByDay:
					dataReader = CreateReport_PerformanceSessions_AsDataReader(ReportTimePeriods.ByDay);
					break;
				case ReportTypes.PerformanceSessionsByHour:
					dataReader = CreateReport_PerformanceSessions_AsDataReader(ReportTimePeriods.ByHour);
					break;
				case ReportTypes.PerformanceThreadsAll:
					dataReader = CreateReport_Performance_AsDataReader("Threads", ReportTimePeriods.NONE);
					break;
				case ReportTypes.PerformanceThreadsByDay:
					dataReader = CreateReport_Performance_AsDataReader("Threads", ReportTimePeriods.ByDay);
					break;
				case ReportTypes.PerformanceThreadsByHour:
					dataReader = CreateReport_Performance_AsDataReader("Threads", ReportTimePeriods.ByHour);
					break;
				// The summary combines sessions, CPU, memory, free disk and handles in one row per
				// period.
				case ReportTypes.PerformanceSummaryAll:
					dataReader = CreateReport_PerformanceSummary_AsDataReader(ReportTimePeriods.NONE);
					break;
				case ReportTypes.PerformanceSummaryByDay:
					dataReader = CreateReport_PerformanceSummary_AsDataReader(ReportTimePeriods.ByDay);
					break;
				case ReportTypes.PerformanceSummaryByHour:
					dataReader = CreateReport_PerformanceSummary_AsDataReader(ReportTimePeriods.ByHour);
					break;
				case ReportTypes.CustomCustom:
					// Built from the Custom_* parts; fails when they do not validate.
					dataReader = CreateReport_Custom_AsDataReader();
					break;
				case ReportTypes.ContentScanningViolations:
					// The violation reports list individual log rows rather than counts.
					dataReader = CreateReport_ContentScanningViolations_AsDataReader();
					break;
				case ReportTypes.ContentScanningDLPViolations:
					dataReader = CreateReport_ContentScanningDLPViolations_AsDataReader();
					break;
				case ReportTypes.ContentScanningMaintenanceTotal:
					// Same flag and period layout as the user maintenance reports, but counting a
					// fixed list of actions taken from AuditLogActions.
					dataReader = CreateReport_ContentScanningMaintenanceByActivityByPeriod_AsDataReader(false, ReportTimePeriods.NONE);
					break;
				case ReportTypes.ContentScanningMaintenanceByMonth:
					dataReader = CreateReport_ContentScanningMaintenanceByActivityByPeriod_AsDataReader(false, ReportTimePeriods.ByMonth);
					break;
				case ReportTypes.ContentScanningMaintenanceByWeek:
					dataReader = CreateReport_ContentScanningMaintenanceByActivityByPeriod_AsDataReader(false, ReportTimePeriods.ByWeek);
					break;
				case ReportTypes.ContentScanningMaintenanceByDay:
					dataReader = CreateReport_ContentScanningMaintenanceByActivityByPeriod_AsDataReader(false, ReportTimePeriods.ByDay);
					break;
				case ReportTypes.ContentScanningMaintenanceByActivity:
					dataReader = CreateReport_ContentScanningMaintenanceByActivityByPeriod_AsDataReader(true, ReportTimePeriods.NONE);
					break;
				case ReportTypes.ContentScanningMaintenanceByActivityByMonth:
					dataReader = CreateReport_ContentScanningMaintenanceByActivityByPeriod_AsDataReader(true, ReportTimePeriods.ByMonth);
					break;
				case ReportTypes.ContentScanningMaintenanceByActivityByWeek:
					dataReader = CreateReport_ContentScanningMaintenanceByActivityByPeriod_AsDataReader(true, ReportTimePeriods.ByWeek);
					break;
				case ReportTypes.ContentScanningMaintenanceByActivityByDay:
					dataReader = CreateReport_ContentScanningMaintenanceByActivityByPeriod_AsDataReader(true, ReportTimePeriods.ByDay);
					break;
				case ReportTypes.SystemOrgKeys:
					// The two System reports build their rows in memory instead of going through
					// RunReport.
					dataReader = CreateReport_System_OrgKeys();
					break;
				case ReportTypes.SystemOrgKeyRotations:
					dataReader = CreateReport_System_OrgKeyRotationStatus();
					break;
				// Leaves the reader null and Error unchanged, so the method returns false
				// silently.
				case ReportTypes.Unknown:
					break;
				default:
					_Error = ClassName + ".CreateReportAsDataReader() ERROR: Unsupported report type '" + _ReportType + "'";
					LogUtility.Log(LogLev.LogLevCritical, Error);
					break;
			}

			return (dataReader != null);
		}

		/// <summary>
		/// Styled: the macro-expanded template if one is set, otherwise a page whose title and
		/// heading read "organization - report name". Unstyled: a page titled with the organization
		/// name only. Reading OrgName may run a query the first time.
		/// </summary>
		private string ReportHTMLHeader(bool Styled)
		{
			if (Styled)
			{
				if (HTML_HeaderTemplate == "")
				{
					return "<html>\r\n<head>\r\n<title>" + TechBase.XHTMLClean(OrgName) + " - " + ReportName + "</title>\r\n<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\"/>\r\n</head>\r\n<body>\r\n<h1>" + TechBase.XHTMLClean(OrgName) + " - " + ReportName + "</h1>\r\n";
				}
				return ParseMacros(HTML_HeaderTemplate);
			}
			return "<html>\r\n<head>\r\n<title>" + TechBase.XHTMLClean(OrgName) + "</title>\r\n<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\"/>\r\n</head>\r\n<body>\r\n<h1>" + TechBase.XHTMLClean(OrgName) + "</h1>\r\n";
		}

		/// <summary>
		/// The built-in footer closes the body and html elements opened by the built-in header.
		/// With a styled footer template, the expanded template alone is returned.
		/// </summary>
		private string ReportHTMLFooter(bool Styled)
		{
			if (Styled)
			{
				if (HTML_FooterTemplate == "")
				{
					return "</body>\r\n</html>";
				}
				return ParseMacros(HTML_FooterTemplate);
			}
			return "</body>\r\n</html>";
		}

		/// <summary>
		/// Parses and substitutes macros in a string value using the current report definition:
		/// 
		/// [ReportSQL]		- The SQL of the report
		/// [ReportName]		- Current Report Name
		/// [ReportTitle]		- Current Report Title
		/// [MachineName]		- Machine Name
		/// [OrgName]		- Organization Name
		/// [Filter]			- FilterDescription
		/// [OrgLogRetain]		- Organization Log Retention
		/// [SysStatRetain]	- Statistic Log Retention (number of days for which statistical data is retained)
		/// [ReportCreateMS]	- The number of milliseconds it took to run the report
		/// 
		/// Date/time macros are then parsed as well.
		/// </summary>
		/// <param name="OrigText">string</param>
		/// <param name="SQLParameters">Given for SQL, where OrigText is one string literal: a macro in it
		/// becomes a parameter, added here, that holds the plain value, and the pieces are joined by CONCAT</param>
		/// <returns>String</returns>
		public string ParseMacros(string OrigText, Dictionary<string, object> SQLParameters = null)
		{
			// Two modes. Without SQLParameters, each macro value is XHTML-encoded into the text,
			// as for HTML templates and file names. With SQLParameters, OrigText must be one
			// quoted SQL literal: each macro found is cut out, its raw value stored as a
			// parameter, and the pieces wrapped in CONCAT(...). Example: 'Report [OrgName]'
			// becomes CONCAT('Report ', P, ''), where P is the parameter placeholder and
			// SQLParameters["OrgName"] holds the name.
			var NewText = OrigText;
			// Set once any macro becomes a parameter; only then is the result wrapped in CONCAT.
			var joinPieces = false;
			// Every macro's value is computed as an argument before CIReplace runs, even when its
			// token is absent. Reading OrgName or OrgLogRetain may therefore query the database
			// even when only a file name is being parsed.
			string MacroValue(string name, string value)
			{
				if (SQLParameters == null)
				{
					return TechBase.XHTMLClean(value);
				}
				// The parameter is added only when the token is present, in any letter case. A
				// null value is stored as an empty string, so the parameter itself is never null.
				if (NewText.IndexOf("[" + name + "]", StringComparison.OrdinalIgnoreCase) > -1)
				{
					SQLParameters[name] = value ?? string.Empty;
					joinPieces = true;
				}
				// The literal's own quote closes it before the parameter and opens it again after.
				return OrigText[0] + ", " + _MySQL.FormatParameterName(name) + ", " + OrigText[0];
			}


			// Replace ReportSQL
			NewText = TechBase.CIReplace(NewText, "[ReportSQL]", MacroValue("ReportSQL", ReportSQLQuery));

			// Name - Report Name
			NewText = TechBase.CIReplace(NewText, "[ReportName]", MacroValue("ReportName", ReportName));
			// Title - Report Title
			NewText = TechBase.CIReplace(NewText, "[ReportTitle]", MacroValue("ReportTitle", ReportTitle));
			// Machine Name - Name of machine report is running on
			NewText = TechBase.CIReplace(NewText, "[MachineName]", MacroValue("MachineName", MachineName));
			// OrgName - Name of organization
			NewText = TechBase.CIReplace(NewText, "[OrgName]", MacroValue("OrgName", OrgName));
			// Filter - Report filter
			NewText = TechBase.CIReplace(NewText, "[Filter]", MacroValue("Filter", FilterDescription));
			// OrgLogRetain - Date to which log of organization is retained
			NewText = TechBase.CIReplace(NewText, "[OrgLogRetain]", MacroValue("OrgLogRetain", OrgLogRetain));
			// SysStatRetain - Days to which statistics are retained 
			if (NewText.IndexOf("[SysStatRetain]") > -1)
			{
				// Statistics retention is read only when its token appears in this exact case, so
				// the sysstats query runs only for texts that use it.
				NewText = TechBase.CIReplace(NewText, "[SysStatRetain]", MacroValue("SysStatRetain", SysStatRetain));
			}
			// ReportCreateMS - The number of millseconds it took the elapsed time from request to result to execute
			endTicks = (Environment.TickCount - startTicks) + 1;
			// The elapsed milliseconds plus one go in as plain digits in both modes, so this macro
			// never becomes a parameter. Example: 250 ms after CreateReportAsDataTable set
			// startTicks gives 251.
			NewText = TechBase.CIReplace(NewText, "[ReportCreateMS]", endTicks.ToString());

			// Parse date/time macros
			NewText = TechBase.ParseDateTimeMacro(NewText);

			// Date/time macros are expanded inline after the named macros, in SQL mode too. In SQL
			// mode with no named macro, the literal comes back unwrapped.
			return joinPieces ? "CONCAT(" + NewText + ")" : NewText;
		}

		#region SQL Parsing

		/// <summary>
		/// Tokenizer states: between tokens, inside a word, inside a quoted string, and just after
		/// a quote inside a string, where a second quote means an escaped quote.
		/// </summary>
		enum enum_state { ST_BEG, ST_IN_TOKEN, ST_IN_STR, ST_STR_QUOTE };

		/// <summary>
		/// Everything except letters, digits, "_" and "$" separates tokens. "log.Username" splits
		/// into "log" and "Username", and "*" or "=" disappear.
		/// </summary>
		bool isDelimiter(char ch)
		{
			return !char.IsLetterOrDigit(ch) && '_' != ch && '$' != ch;
		}

		/*-----------------------------------------------------------------------
		Returns a List of token.
		A token is either:
		 'string' - a ' enclosed string (with '' -> '), returned as {string}
		 $xxx     - a variable
		 nnn      - a number
		 xxx      - a keyword or function
		Delimiters are skipped.
		-----------------------------------------------------------------------*/
		private List<string> ParseSQLCommandSimple(string sql)
		{
			// Example: SELECT * FROM log WHERE a='x''y' AND b gives SELECT, FROM, log, WHERE, a,
			// {string}, AND, b.
			enum_state state = enum_state.ST_BEG;
			var token = new StringBuilder();
			List<string> tokens = new List<string>();

			foreach (char ch in sql)
			{
				switch (state)
				{
					case enum_state.ST_BEG:		// general state
						if ('\'' == ch)
						{							// string start
							state = enum_state.ST_IN_STR;
						}
						else if (isDelimiter(ch))
						{
						}
						else
						{							// start of token
							token.Length = 0;
							token.Append(ch);
							state = enum_state.ST_IN_TOKEN;
						}
						break;

					case enum_state.ST_IN_TOKEN:		// token-reading
						if (!isDelimiter(ch))
						{
							token.Append(ch);
						}
						else
						{
							tokens.Add(token.ToString());
							token.Length = 0;
							state = enum_state.ST_BEG;
						}
						break;

					case enum_state.ST_IN_STR:		// string-reading
						if ('\'' == ch)
						{
							state = enum_state.ST_STR_QUOTE;
						}
						break;

					// A string token is emitted only when the character after the closing quote
					// arrives. That character is consumed by the state change, and a literal that
					// ends the input adds no token.
					case enum_state.ST_STR_QUOTE:
						if ('\'' == ch)
						{							// '' in string
							state = enum_state.ST_IN_STR;
						}
						else
						{							// out string, go to beginning
							tokens.Add("{string}");
							state = enum_state.ST_BEG;
						}
						break;
				}
			}

			// Flushes a word that runs to the end of the input.
			if (enum_state.ST_IN_TOKEN == state)
			{
				tokens.Add(token.ToString());
			}

			return tokens;
		}

		/// <summary>
		/// Returns true if the given SQL string appears to refer to the given table.
		/// Note: this is a conservative (i.e. might return true when in fact the SQL
		/// doesn't mention the table), but probably accurate for SQL commands.
		/// This function understands that SQL tends to be case-insensitive.
		/// </summary>
		private bool SQLInvolvesTable(string sSQL, string tableName)
		{
			// Compares every token with the table name ignoring case, so "LOG", a column prefix
			// such as log.x, or an alias named log all count. The same word inside a quoted string
			// does not, because strings become {string}.
			bool isInvolved = false;
			List<string> ls = ParseSQLCommandSimple(sSQL);
			string tname = tableName.ToLower();
			foreach (string s in ls)
			{
				if (s.ToLower() == tname)
				{
					isInvolved = true;
					break;
				}
			}
			return isInvolved;
		}

		/// <summary>
		/// Nearly every SQL-based builder ends here. It logs the SQL, records it and whether it
		/// touches the log table, and clears Error. It then runs the query read-only with the
		/// optional parameters and timeout (0 when none is given). It may return null, with Error
		/// set by the database layer.
		/// </summary>
		private IDataReader RunReport(string sSQL, int commandTimeout = 0, Dictionary<string, object> parameters = null)
		{
			LogUtility.Log(LogLev.LogLevDebug, "RunReport: Query: {0}", sSQL);
			// record facts for possible later use by report scheduler
			LastReportInvolvedLog = SQLInvolvesTable(sSQL, "log");
			LastReportSQL = sSQL;

			_Error = string.Empty;
			var dr = _MySQL.DoRead_DR_ReadOnly(sSQL, parameters, out _Error, commandTimeout);
			// Prefers the text of the command the connection last ran, so parameterized custom SQL
			// is recorded as executed; falls back to the built string.
			ReportSQLQuery = _MySQL.LastCommand != null ? _MySQL.LastCommand.CommandText : sSQL;
			return dr;
		}

		/// <summary>
		/// Fill out the Action_Description for any log items in the result set.
		/// Creates a new result set and copies everything into it.
		/// </summary>
		/// <param name="sql">SQL to run</param>
		/// <returns>Datareader with results</returns>
		private IDataReader RunReportWithActionDescriptions(string sql)
		{
			// Loads the whole result so a column can be added. When an Action column exists, an
			// ActionDescription column is inserted right after it and filled row by row, so
			// OrgName, Action, Changes becomes OrgName, Action, ActionDescription, Changes.
			// Without an Action column the rows pass through unchanged.
			IDataReader origReader = RunReport(sql);
			DataTable outputTable = new DataTable();
			outputTable.Load(origReader);
			int actionColIndex = outputTable.Columns.IndexOf("Action");
			if (actionColIndex >= 0)
			{
				DataColumn actionColumn = outputTable.Columns[actionColIndex];
				DataColumn actionDescColumn = new DataColumn("ActionDescription", typeof(string));
				outputTable.Columns.Add(actionDescColumn);
				// SetOrdinal moves the new column from the end of the table to just after Action.
				actionDescColumn.SetOrdinal(actionColumn.Ordinal + 1);
				for (int i = 0; i < outputTable.Rows.Count; i++)
				{
					DataRow row = outputTable.Rows[i];
					// Action values are read as text, so a DBNull becomes an empty string and is
					// described like any other value.
					row[actionDescColumn.Ordinal] = GetActionStringFriendlyDescription(row[actionColumn.Ordinal].ToString());
				}
			}
			return outputTable.CreateDataReader();
		}

		/// <summary>
		/// Looks up a readable description for an action and caches it by lowercased action, so
		/// each distinct action is transformed once per instance. The cache key does not include
		/// the organization, so a description fetched under one OrgID is reused after OrgID
		/// changes.
		/// </summary>
		private string GetActionStringFriendlyDescription(string actionstr)
		{
			if (ActionStringDescriptionCache == null)
			{
				ActionStringDescriptionCache = new Dictionary<string, string>();
			}
			if (ActionStringDescriptionCache.ContainsKey(actionstr.ToLower()))
			{
				return ActionStringDescriptionCache[actionstr.ToLower()];
			}
			// Builds <root><Action>action</Action><Error>0</Error></root> for the XSL transform.
			// The transform gets language "en" and the organization id, with any negative id
			// passed as "0". Its result text is the description.
			XmlDocument xdoc = new XmlDocument();
			var rootEl = xdoc.CreateElement("root");
			xdoc.AppendChild(rootEl);
			var actionEl = xdoc.CreateElement("Action");
			actionEl.InnerText = actionstr;
			rootEl.AppendChild(actionEl);
			var errorEl = xdoc.CreateElement("Error");
			errorEl.InnerText = "0";
			rootEl.AppendChild(errorEl);
			string dummy = null;
			string friendlyName = TechBase.XslTransformWithFile(new XmlNodeReader(xdoc), "logniceaction25.xsl", "en", OrgID < 0 ? "0" : OrgID.ToString(), xslcache, ref dummy);
			ActionStringDescriptionCache.Add(actionstr.ToLower(), friendlyName);
			return friendlyName;
		}

		#endregion


		////////////////////////////////////////////////////////////////
		// Report Runners for the DataReaders

		private IDataReader CreateReport_AdHocTransferUserSnapshot_AsDataReader()
		{
			// One row per non-deleted user: users is the base table, and each total comes from a
			// LEFT JOIN subquery keyed by username, with CASE ... IS NULL THEN 0 turning a missing
			// match into zero. The log subqueries repeat the organization and date filters.
			// Attachments and downloads are tied to the posting user through Parm4 or Parm2
			// matching the post's FileID, and reads or downloads by the poster are excluded. Reads
			// count distinct readers per poster; the files subqueries ignore dates and show
			// current state.
			var sSQL =
				$"SELECT\r\n\t\t\t\t\tinstitutions.Name AS OrgName,\r\n\t\t\t\t\tusers.LoginName AS Username, users.RealName,\r\n" +
				$"\t\t\t\t\tCASE WHEN sentpckgs.Num IS NULL THEN 0 ELSE sentpckgs.Num END AS SentPacks,\r\n" +
				$"\t\t\t\t\tCASE WHEN sentattchs.Num IS NULL THEN 0 ELSE sentattchs.Num END AS SentAttchs," +
				SizeUnitSQL("CASE WHEN sentpckgs.Size IS NULL THEN 0 ELSE sentpckgs.Size END + CASE WHEN sentattchs.Size IS NULL THEN 0 ELSE sentattchs.Size END", "SizeSent") + ",\r\n" +
				$"\t\t\t\t\tCASE WHEN readpckgs.Num IS NULL THEN 0 ELSE readpckgs.Num END AS SentPacksRead,\r\n" +
				$"\t\t\t\t\tCASE WHEN dwnldattchs.Num IS NULL THEN 0 ELSE dwnldattchs.Num END AS SentAttchsDwnlded," +
				SizeUnitSQL("CASE WHEN dwnldattchs.Size IS NULL THEN 0 ELSE dwnldattchs.Size END", "SizeDwnlded") + ",\r\n" +
				$"\t\t\t\t\tCASE WHEN quotaerr.Num IS NULL THEN 0 ELSE quotaerr.Num END AS QuotaErrors,\r\n" +
				$"\t\t\t\t\tCASE WHEN actvpckgs.Num IS NULL THEN 0 ELSE actvpckgs.Num END AS ActvPacks," +
				SizeUnitSQL("CASE WHEN actvpckgs.Size IS NULL THEN 0 ELSE actvpckgs.Size END + CASE WHEN actvattchs.Size IS NULL THEN 0 ELSE actvattchs.Size END", "SizeActv") + ",\r\n" +
				$"\t\t\t\t\tCASE WHEN maxdwnlderr.Num IS NULL THEN 0 ELSE maxdwnlderr.Num END AS ActvAtMaxDwnlds\r\n" +
				$"\t\t\t\tFROM users\r\n" +
				$"\t\t\t\t\tLEFT JOIN\r\n" +
				$"\t\t\t\t\t(\r\n" +
				$"\t\t\t\t\t\tSELECT\r\n" +
				$"\t\t\t\t\t\t\tlog.Username,\r\n" +
				$"\t\t\t\t\t\t\tCOUNT(*) AS Num,\r\n" +
				$"\t\t\t\t\t\t\tSUM(log.XFerSize) AS Size\r\n" +
				$"\t\t\t\t\t\tFROM\r\n" +
				$"\t\t\t\t\t\t\tlog\r\n" +
				$"\t\t\t\t\t\tWHERE\r\n" +
				$"\t\t\t\t\t\t\tlog.Action = 'msg_post' AND log.Error = 0\r\n" +
				$"\t\t\t\t\t\t\t" + (OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty) + "\r\n" +
				$"\t\t\t\t\t\t\t" + DateRangeSQL("log.LogTime") + "\r\n" +
				$"\t\t\t\t\t\tGROUP BY\r\n" +
				$"\t\t\t\t\t\t\tlog.Username\r\n" +
				$"\t\t\t\t\t) AS sentpckgs ON users.Username = sentpckgs.Username\r\n" +
				$"\r\n" +
				$"\t\t\t\t\tLEFT JOIN\r\n" +
				$"\t\t\t\t\t(\r\n" +
				$"\t\t\t\t\t\tSELECT\r\n" +
				$"\t\t\t\t\t\t\tpckgposts.Username,\r\n" +
				$"\t\t\t\t\t\t\tCOUNT(*) AS Num,\r\n" +
				$"\t\t\t\t\t\t\tSUM(log.XFerSize) AS Size\r\n" +
				$"\t\t\t\t\t\tFROM\r\n" +
				$"\t\t\t\t\t\t\tlog LEFT JOIN\r\n" +
				$"\t\t\t\t\t\t\t\t(\r\n" +
				$"\t\t\t\t\t\t\t\t\tSELECT\r\n" +
				$"\t\t\t\t\t\t\t\t\t\tlog.Username, log.FileID\r\n" +
				$"\t\t\t\t\t\t\t\t\tFROM\r\n" +
				$"\t\t\t\t\t\t\t\t\t\tlog\r\n" +
				$"\t\t\t\t\t\t\t\t\tWHERE\r\n" +
				$"\t\t\t\t\t\t\t\t\t\tlog.Action = 'msg_post' AND log.Error = 0\r\n" +
				$"\t\t\t\t\t\t\t\t\t\t" + (OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty) + "\r\n" +
				$"\t\t\t\t\t\t\t\t\t\t" + DateRangeSQL("log.LogTime") + "\r\n" +
				$"\t\t\t\t\t\t\t\t) AS pckgposts ON log.Parm4 = pckgposts.FileID\r\n" +
				$"\t\t\t\t\t\tWHERE\r\n" +
				$"\t\t\t\t\t\t\tlog.Action = 'msg_attchfile' AND log.Error = 0\r\n" +
				$"\t\t\t\t\t\t\t" + (OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty) + "\r\n" +
				$"\t\t\t\t\t\t\t" + DateRangeSQL("log.LogTime") + "\r\n" +
				$"\t\t\t\t\t\tGROUP BY\r\n" +
				$"\t\t\t\t\t\t\tpckgposts.Username\r\n" +
				$"\t\t\t\t\t) AS sentattchs ON users.Username = sentattchs.Username\r\n" +
				$"\r\n" +
				$"\t\t\t\t\tLEFT JOIN\r\n" +
				$"\t\t\t\t\t(\r\n" +
				$"\t\t\t\t\t\tSELECT \r\n" +
				$"\t\t\t\t\t\t\tuniquereads.Username,\r\n" +
				$"\t\t\t\t\t\t\tCOUNT(*) AS Num\r\n" +
				$"\t\t\t\t\t\tFROM\r\n" +
				$"\t\t\t\t\t\t(\r\n" +
				$"\t\t\t\t\t\t\tSELECT\r\n" +
				$"\t\t\t\t\t\t\t\tpckgposts.Username\r\n" +
				$"\t\t\t\t\t\t\tFROM\r\n" +
				$"\t\t\t\t\t\t\t\tlog LEFT JOIN\r\n" +
				$"\t\t\t\t\t\t\t\t\t(\r\n" +
				$"\t\t\t\t\t\t\t\t\t\tSELECT\r\n" +
				$"\t\t\t\t\t\t\t\t\t\t\tlog.Username, log.FileID\r\n" +
				$"\t\t\t\t\t\t\t\t\t\tFROM\r\n" +
				$"\t\t\t\t\t\t\t\t\t\t\tlog\r\n" +
				$"\t\t\t\t\t\t\t\t\t\tWHERE\r\n" +
				$"\t\t\t\t\t\t\t\t\t\t\tlog.Action = 'msg_post' AND log.Error = 0\r\n" +
				$"\t\t\t\t\t\t\t\t\t\t\t" + (OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty) + "\r\n" +
				$"\t\t\t\t\t\t\t\t\t\t\t" + DateRangeSQL("log.LogTime") + "\r\n" +
				$"\t\t\t\t\t\t\t\t\t) AS pckgposts ON log.FileID = pckgposts.FileID\r\n" +
				$"\t\t\t\t\t\t\tWHERE\r\n" +
				$"\t\t\t\t\t\t\t\tlog.Action = 'msg_read' AND log.Error = 0 AND\r\n" +
				$"\t\t\t\t\t\t\t\tlog.Username <> pckgposts.Username\r\n" +
				$"\t\t\t\t\t\t\t\t" + (OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty) + "\r\n" +
				$"\t\t\t\t\t\t\t\t" + DateRangeSQL("log.LogTime") + "\r\n" +
				$"\t\t\t\t\t\t\tGROUP BY\r\n" +
				$"\t\t\t\t\t\t\t\tpckgposts.Username, log.Username\r\n" +
				$"\t\t\t\t\t\t) AS uniquereads \r\n" +
				$"\t\t\t\t\t\tGROUP BY \r\n" +
				$"\t\t\t\t\t\t\tuniquereads.Username\r\n" +
				$"\t\t\t\t\t) AS readpckgs ON users.Username = readpckgs.Username\r\n" +
				$"\r\n" +
				$"\t\t\t\t\tLEFT JOIN\r\n" +
				$"\t\t\t\t\t(\r\n" +
				$"\t\t\t\t\t\tSELECT\r\n" +
				$"\t\t\t\t\t\t\tpckgposts.Username,\r\n" +
				$"\t\t\t\t\t\t\tCOUNT(*) AS Num,\r\n" +
				$"\t\t\t\t\t\t\tSUM(log.XFerSize) AS Size\r\n" +
				$"\t\t\t\t\t\tFROM\r\n" +
				$"\t\t\t\t\t\t\tlog LEFT JOIN\r\n" +
				$"\t\t\t\t\t\t\t\t(\r\n" +
				$"\t\t\t\t\t\t\t\t\tSELECT\r\n" +
				$"\t\t\t\t\t\t\t\t\t\tlog.Username, log.FileID\r\n" +
				$"\t\t\t\t\t\t\t\t\tFROM\r\n" +
				$"\t\t\t\t\t\t\t\t\t\tlog\r\n" +
				$"\t\t\t\t\t\t\t\t\tWHERE\r\n" +
				$"\t\t\t\t\t\t\t\t\t\tlog.Action = 'msg_post' AND log.Error = 0\r\n" +
				$"\t\t\t\t\t\t\t\t\t\t" + (OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty) + "\r\n" +
				$"\t\t\t\t\t\t\t\t\t\t" + DateRangeSQL("log.LogTime") + "\r\n" +
				$"\t\t\t\t\t\t\t\t) AS pckgposts ON log.Parm2 = pckgposts.FileID\r\n" +
				$"\t\t\t\t\t\tWHERE\r\n" +
				$"\t\t\t\t\t\t\tlog.Action = 'file_download' AND log.Error = 0 AND\r\n" +
				$"\t\t\t\t\t\t\tlog.Username <> pckgposts.Username\r\n" +
				$"\t\t\t\t\t\t\t" + (OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty) + "\r\n" +
				$"\t\t\t\t\t\t\t" + DateRangeSQL("log.LogTime") + "\r\n" +
				$"\t\t\t\t\t\tGROUP BY\r\n" +
				$"\t\t\t\t\t\t\tpckgposts.Username\r\n" +
				$"\t\t\t\t\t) AS dwnldattchs ON users.Username = dwnldattchs.Username\r\n" +
				$"\r\n" +
				$"\t\t\t\t\tLEFT JOIN\r\n" +
				$"\t\t\t\t\t(\r\n" +
				$"\t\t\t\t\t\tSELECT\r\n" +
				$"\t\t\t\t\t\t\tlog.Username,\r\n" +
				$"\t\t\t\t\t\t\tCOUNT(*) AS Num\r\n" +
				$"\t\t\t\t\t\tFROM\r\n" +
				$"\t\t\t\t\t\t\tlog\r\n" +
				$"\t\t\t\t\t\tWHERE\r\n" +
				$"\t\t\t\t\t\t\t(log.Action = 'msg_attchfile' OR \r\n" +
				$"\t\t\t\t\t\t\t(log.Action = 'file_upload' AND log.Parm2 = 'attachment') OR\r\n" +
				$"\t\t\t\t\t\t\tlog.Action = 'msg_post') AND log.Error = 2982\r\n" +
				$"\t\t\t\t\t\t\t" + (OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty) + "\r\n" +
				$"\t\t\t\t\t\t\t" + DateRangeSQL("log.LogTime") + "\r\n" +
				$"\t\t\t\t\t\tGROUP BY\r\n" +
				$"\t\t\t\t\t\t\tlog.Username\r\n" +
				$"\t\t\t\t\t) AS quotaerr ON users.Username = quotaerr.Username\r\n" +
				$"\r\n" +
				$"\t\t\t\t\tLEFT JOIN\r\n" +
				$"\t\t\t\t\t(\r\n" +
				$"\t\t\t\t\t\tSELECT\r\n" +
				$"\t\t\t\t\t\t\tfiles.UploadUsername AS Username,\r\n" +
				$"\t\t\t\t\t\t\tCOUNT(*) AS Num,\r\n" +
				$"\t\t\t\t\t\t\tSUM(files.FileSize) AS Size\r\n" +
				$"\t\t\t\t\t\tFROM\r\n" +
				$"\t\t\t\t\t\t\tfiles\r\n" +
				$"\t\t\t\t\t\tWHERE\r\n" +
				$"\t\t\t\t\t\t\tfiles.OriginalFileTypeID = 7 AND files.Deleted = 0\r\n" +
				$"\t\t\t\t\t\t\t" + (OrgID > -1 ? " AND files.InstID = " + OrgID : string.Empty) + "\r\n" +
				$"\t\t\t\t\t\tGROUP BY\r\n" +
				$"\t\t\t\t\t\t\tfiles.UploadUsername\r\n" +
				$"\t\t\t\t\t) AS actvpckgs ON users.Username = actvpckgs.Username\r\n" +
				$"\r\n" +
				$"\t\t\t\t\tLEFT JOIN\r\n" +
				$"\t\t\t\t\t(\r\n" +
				$"\t\t\t\t\t\tSELECT\r\n" +
				$"\t\t\t\t\t\t\tfiles.UploadUsername AS Username,\r\n" +
				$"\t\t\t\t\t\t\tSUM(files.FileSize) AS Size\r\n" +
				$"\t\t\t\t\t\tFROM\r\n" +
				$"\t\t\t\t\t\t\tfiles\r\n" +
				$"\t\t\t\t\t\tWHERE\r\n" +
				$"\t\t\t\t\t\t\tfiles.OriginalFileTypeID = 31 AND files.ParentID > 0 AND files.Deleted = 0 AND files.FolderID > 0\r\n" +
				$"\t\t\t\t\t\t\t" + (OrgID > -1 ? " AND files.InstID = " + OrgID : string.Empty) + "\r\n" +
				$"\t\t\t\t\t\tGROUP BY\r\n" +
				$"\t\t\t\t\t\t\tfiles.UploadUsername\r\n" +
				$"\t\t\t\t\t) AS actvattchs ON users.Username = actvattchs.Username\r\n" +
				$"\r\n" +
				$"\t\t\t\t\tLEFT JOIN\r\n" +
				$"\t\t\t\t\t(\r\n" +
				$"\t\t\t\t\t\tSELECT\r\n" +
				$"\t\t\t\t\t\t\tfiles.UploadUsername AS Username,\r\n" +
				$"\t\t\t\t\t\t\tCOUNT(*) AS Num\r\n" +
				$"\t\t\t\t\t\tFROM\r\n" +
				$"\t\t\t\t\t\t\tfiles\r\n" +
				$"\t\t\t\t\t\tWHERE\r\n" +
				$"\t\t\t\t\t\t\tfiles.OriginalFileTypeID = 31 AND files.ParentID > 0 AND files.Deleted = 0 AND files.FolderID > 0 AND\r\n" +
				$"\t\t\t\t\t\t\tfiles.MaxDownloads <> 0 AND files.DownloadCount >= files.MaxDownloads \r\n" +
				$"\t\t\t\t\t\t\t" + (OrgID > -1 ? " AND files.InstID = " + OrgID : string.Empty) + "\r\n" +
				$"\t\t\t\t\t\tGROUP BY\r\n" +
				$"\t\t\t\t\t\t\tfiles.UploadUsername\r\n" +
				$"\t\t\t\t\t) AS maxdwnlderr ON users.Username = maxdwnlderr.Username\r\n" +
				$"\r\n" +
				$"\t\t\t\t\tLEFT JOIN institutions ON users.InstID = institutions.ID\r\n" +
				$"\t\t\t\tWHERE\r\n" +
				$"\t\t\t\t\tusers.Deleted = 0\r\n" +
				$"\t\t\t\t\t" + (OrgID > -1 ? " AND institutions.ID = " + OrgID : string.Empty) + "\r\n" +
				$"\t\t\t\tORDER BY\r\n" +
				$"\t\t\t\t\tOrgName, Username";

			// Size columns go through SizeUnitSQL, so their names end in the chosen unit. Rows are
			// ordered by organization name, then username.
			return RunReport(sSQL);
		}

		/// <summary>
		/// Counts successful package posts and reads, labelled Post and Read, with their summed
		/// transfer sizes. The period column, when there is one, comes first. The same period goes
		/// into GROUP BY and ORDER BY through MakeGroupBySQL, so it matches the alias or expression
		/// the engine accepts.
		/// </summary>
		private IDataReader CreateReport_AdHocTransferActivityByPeriodByUser_AsDataReader(ReportTimePeriods RTP, bool GroupByUser)
		{
			// Guest usernames keep the logged name, since they have no users row; other rows show
			// the login and real name from users.
			var userFields = GroupByUser
				? "CASE WHEN log.Username like 'Guest%' THEN log.Username ELSE users.LoginName END AS Username,CASE WHEN log.Username like 'Guest%' THEN log.Username ELSE users.Realname END AS Realname,"
				: string.Empty;
			// Starts with a comma because it follows institutions.Name at the end of ORDER BY.
			var userCriteria = GroupByUser ? ", Username" : string.Empty;
			// Ends with a comma because log.Action follows in GROUP BY. log.Username is included
			// so guests with different names stay on separate rows.
			var userFields2 = GroupByUser ? "log.Username, users.LoginName, Realname," : string.Empty;
			var sSQL =
				$"SELECT \r\n" +
				$"\t\t\t\t{MakePeriodSQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"\t\t\t\tinstitutions.Name AS OrgName,\r\n" +
				$"\t\t\t\t{userFields}\r\n" +
				$"\t\t\t\tCASE log.Action WHEN 'msg_post' THEN 'Post' WHEN 'msg_read' THEN 'Read' ELSE log.Action END AS Action,\r\n" +
				$"\t\t\t\tCount(*) AS Packages,\r\n" +
				$"\t\t\t\t{SizeUnitSQL("SUM(log.XferSize)", "Sum")}\r\n" +
				$"\t\t\t\tFROM \r\n" +
				$"\t\t\t\tlog \r\n" +
				$"\t\t\t\tLEFT JOIN institutions ON log.InstID=institutions.ID \r\n" +
				$"\t\t\t\tLEFT JOIN users ON log.Username=users.Username\r\n" +
				$"\t\t\tWHERE \r\n" +
				$"\t\t\t\tlog.Action IN ('msg_post','msg_read') \r\n" +
				$"\t\t\t\tAND \r\n" +
				$"\t\t\t\tlog.Error = 0\r\n" +
				$"\t\t\t\t{(OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty)}\r\n" +
				$"\t\t\t\t{DateRangeSQL("log.LogTime")}\r\n" +
				$"\t\t\tGROUP BY\r\n" +
				$"\t\t\t\t{MakeGroupBySQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"\t                institutions.Name,\r\n\t                {userFields2}\r\n\t                log.Action\r\n" +
				$"\t\t\t\tORDER BY \r\n" +
				$"\t\t\t\t{MakeGroupBySQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"\t                institutions.Name\r\n" +
				$"\t                {userCriteria}";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Starts from the groups table joined to members and their log rows. The WHERE tests on
		/// log columns drop groups with no matching activity, and a user in two groups counts in
		/// both. The groups name goes through EscapeName for the engine.
		/// </summary>
		private IDataReader CreateReport_AdHocTransferActivityByGroupByPeriod_AsDataReader(ReportTimePeriods RTP)
		{
			var sSQL =
				$"SELECT \r\n" +
				$"\t\t\t\t{MakePeriodSQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"\t\t\t\tinstitutions.Name AS OrgName,\r\n" +
				$"\t\t\t\tgroups.Name,\r\n" +
				$"\t\t\t\tCASE log.Action WHEN 'msg_post' THEN 'Post' WHEN 'msg_read' THEN 'Read' ELSE log.Action END AS Action,\r\n" +
				$"\t\t\t\tCount(*) AS Packages,\r\n" +
				$"\t\t\t\t{SizeUnitSQL("SUM(log.XferSize)", "Sum")}\r\n" +
				$"\t\t\t\tFROM \r\n" +
				$"\t\t\t\t{_MySQL.EscapeName("groups")} \r\n" +
				$"\t\t\t\t    LEFT JOIN groupuser ON groups.ID = groupuser.GroupID \r\n" +
				$"\t                LEFT JOIN log ON groupuser.Username = log.Username \r\n" +
				$"\t                LEFT JOIN institutions ON groups.InstID = institutions.ID \r\n" +
				$"\t            WHERE \r\n" +
				$"\t                log.Action IN ('msg_post','msg_read') \r\n" +
				$"\t                AND \r\n" +
				$"\t                log.Error = 0\r\n" +
				$"\t                {(OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty)}\r\n" +
				$"\t                {DateRangeSQL("log.LogTime")}\r\n" +
				$"\t            GROUP BY\r\n" +
				$"\t                {MakeGroupBySQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"\t\t\t\tinstitutions.Name,\r\n\t                groups.Name,\r\n\t                log.Action\r\n" +
				$"\t\t\t\tORDER BY \r\n" +
				$"\t                {MakeGroupBySQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"\t                institutions.Name,\r\n\t                groups.Name";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Returns the select-list period column with its alias, surrounded by the leading and
		/// trailing text and spaces; NONE or any unlisted period gives an empty string. Example:
		/// ByHour with field f and trailing "," gives "  RTRIM(CAST(LPAD(HOUR(f), 2, '0') AS CHAR))
		/// AS Hour , ". ips_Concat3 is a database-side function called by name.
		/// </summary>
		private string MakePeriodSQL(ReportTimePeriods RTP, string LeadingText, string FieldPeriod, string TrailingText)
		{
			var periodSQL = string.Empty;

			switch (RTP)
			{
				case ReportTimePeriods.ByMonth:
					periodSQL =
						$"ips_Concat3(YEAR({FieldPeriod}),'-',LPAD(MONTH({FieldPeriod}), 2, '0')) AS Month";
					break;
				// The week number comes from the engine's WEEK function in its default mode,
				// padded to two digits.
				case ReportTimePeriods.ByWeek:
					periodSQL =
						$"ips_Concat3(YEAR({FieldPeriod}),'-',LPAD(WEEK({FieldPeriod}), 2, '0')) AS Week";
					break;
				case ReportTimePeriods.ByDay:
					// Day values read year-month-day with a two-digit month and day; the extra
					// empty strings add nothing to the result.
					periodSQL =
						$"RTRIM(CAST(CONCAT(YEAR({FieldPeriod}),'-',LPAD(MONTH({FieldPeriod}), 2, '0'),'-',LPAD(DAY({FieldPeriod}), 2, '0'),'','','','') AS char)) AS Day";
					break;
				case ReportTimePeriods.ByHour:
					periodSQL =
						$"RTRIM(CAST(LPAD(HOUR({FieldPeriod}), 2, '0') AS CHAR)) AS Hour";
					break;
			}

			if (periodSQL.Length > 0)
				return $" {LeadingText} {periodSQL} {TrailingText} ";
			
			return string.Empty;
		}
	
		/// <summary>
		/// Gives the GROUP BY/ORDER BY counterpart of MakePeriodSQL. On SQL Server it lists the
		/// date-part expressions, since that engine does not accept select-list aliases in GROUP
		/// BY. Other engines use the aliases Month, Week, Day and Hour, which must stay equal to
		/// those MakePeriodSQL writes. Example ByDay on SQL Server: "  YEAR(f),MONTH(f),DAY(f) , ".
		/// </summary>
		private string MakeGroupBySQL(ReportTimePeriods RTP, string LeadingText, string FieldPeriod,
			string TrailingText)
		{
			var periodSQL = string.Empty;
			if (_MySQL.Engine == SIDBEngine.SQLServer)
			{
				switch (RTP)
				{
					case ReportTimePeriods.ByMonth:
						periodSQL = "YEAR(" + FieldPeriod + "),MONTH(" + FieldPeriod + ")";
						break;
					case ReportTimePeriods.ByWeek:
						periodSQL = "YEAR(" + FieldPeriod + "),WEEK(" + FieldPeriod + ")";
						break;
					case ReportTimePeriods.ByDay:
						periodSQL = "YEAR(" + FieldPeriod + "),MONTH(" + FieldPeriod + "),DAY(" + FieldPeriod + ")";
						break;
					case ReportTimePeriods.ByHour:
						periodSQL = "HOUR(" + FieldPeriod + ")";
						break;
				}
			}
			else
			{
				switch (RTP)
				{
					case ReportTimePeriods.ByMonth:
						periodSQL = "Month";
						break;
					case ReportTimePeriods.ByWeek:
						periodSQL = "Week";
						break;
					case ReportTimePeriods.ByDay:
						periodSQL = "Day";
						break;
					case ReportTimePeriods.ByHour:
						periodSQL = "Hour";
						break;
				}
			}

			if (periodSQL.Length > 0)
			{
				return " " + LeadingText + " " + periodSQL + " " + TrailingText + " ";
			}
			return string.Empty;
		}

		/// <summary>
		/// Adds a quoted equality test on the given column unless OrgID is -1. For organization 5
		/// it gives " AND log.InstID='5'  ".
		/// </summary>
		private string MakeWhereForOrgID(string LeadingText, string FieldMatch, string TrailingText)
		{
			if (OrgID != -1)
			{
				return " " + LeadingText + " " + FieldMatch + "='" + OrgID + "' " + TrailingText + " ";
			}
			return string.Empty;
		}

		/// <summary>
		/// Builds file upload and download counts with summed sizes. The first check makes sure
		/// interface grouping is used on its own.
		/// </summary>
		private IDataReader CreateReport_FileTransferByPeriodByUserByPartyByInterface_AsDataReader(ReportTimePeriods RTP,
			bool GroupByUser, string GroupByPartyField, bool GroupByInterface)
		{
			if (GroupByInterface == true)
			{
				if (GroupByUser == true || GroupByPartyField.Length > 0)
				{
					throw new Exception("This combination of parameters is not supported, and currently not called.");
				}
			}

			var sSQL = string.Empty;
			if (GroupByInterface)
			{
				// The interface branch derives Interface in a subquery aliased log. The outer
				// joins and GROUP BY keep using log.* names while grouping on the derived label,
				// and the filters are applied inside the subquery.
				sSQL =
					$"SELECT \r\n" +
					$"\t\t\t\t{MakePeriodSQL(RTP, "", "log.LogTime", ",")}\r\n" +
					$"\t\t\t\tinstitutions.Name AS OrgName,\r\n" +
					$"\t\t\t\tInterface,\r\n" +
					$"\t\t\t\tCASE log.Action WHEN 'file_upload' THEN 'Upload' WHEN 'file_download' THEN 'Download' ELSE log.Action END AS Action,\r\n" +
					$"\t\t\t\tCount(*) AS Transfers,\r\n" +
					$"\t\t\t\t{SizeUnitSQL("SUM(log.XferSize)", "Sum")}\r\n" +
					$"\t\t\t\t  FROM \r\n" +
					$"\t\t\t\t  (\r\n" +
					$"\t\t\t\t\tSELECT\r\n" +
					$"\t\t\t\t\t\tID,\r\n" +
					$"\t\t\t\t\t\tInstID,\r\n" +
					$"\t\t\t\t\t\tUsername,\r\n" +
					$"\t\t\t\t\t\tLogtime,\r\n" +
					$"\t\t\t\t\t\tAction,\r\n" +
					$"\t\t\t\t\t\tXferSize,\r\n" +
					$"\t\t\t\t\t\tCASE WHEN log.AgentBrand='{DMZReportMaker_FTP_AGENT}' THEN 'FTP' WHEN log.AgentBrand='{DMZReportMaker_SSH_AGENT}' THEN 'SSH' ELSE 'HTTP' END AS Interface\r\n" +
					$"\t\t\t\t\tFROM\r\n" +
					$"\t\t\t\t\t\tlog\r\n" +
					$"\t\t\t\t\tWHERE\r\n" +
					$"\t\t\t\t\t\tlog.Action IN ('file_upload','file_download')\r\n" +
					$"\t  AND\r\n" +
					$"\t  log.Error = 0\r\n" +
					$"\t\t\t\t\t" + (OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty) + "\r\n" +
					$"\t\t\t\t\t" + DateRangeSQL("log.LogTime") + "\r\n" +
					$"\t\t\t\t\t ) AS log\r\n" +
					$"\t\t\t\t\tLEFT JOIN institutions ON log.InstID = institutions.ID \r\n" +
					$"\t\t\t\t\tLEFT JOIN users ON log.Username = users.Username\r\n" +
					$"\t\t\tGROUP BY\r\n" +
					$"\t\t\t\t{MakeGroupBySQL(RTP, "", "log.LogTime", ",")}\r\n" +
					$"\t                institutions.Name,\r\n" +
					$"\t\t\t\t\tlog.Interface,\r\n" +
					$"\t                log.Action\r\n" +
					$"\t\t\tORDER BY \r\n" +
					$"\t\t\t\t{MakeGroupBySQL(RTP, "", "log.LogTime", ",")}\r\n" +
					$"\t                institutions.Name,\r\n\t\t\t\t\tlog.Interface";
			}
			else
			{
				var sBrandExp = $"CASE \r\n\t\t\t\t\t\tWHEN log.AgentBrand='{DMZReportMaker_FTP_AGENT}' THEN 'FTP' \r\n\t\t\t\t\t\tWHEN log.AgentBrand='{DMZReportMaker_SSH_AGENT}' THEN 'SSH' \r\n\t\t\t\t\t\tELSE 'HTTP' \r\n\t\t\t\t\tEND AS Interface,";
				// The non-interface branch inserts the optional user and extra-column pieces, each
				// ending in a comma, into SELECT and GROUP BY, and the same pieces with leading
				// commas after OrgName in ORDER BY. Usernames without a users row fall back to the
				// logged name.
				sSQL =
					$"SELECT \r\n" +
					$"\t\t\t\t{MakePeriodSQL(RTP, "", "log.LogTime", ",")}\r\n" +
					$"\t\t\t\tinstitutions.Name AS OrgName,\r\n" +
					$"\t\t\t\t{(GroupByUser ? "CASE WHEN users.LoginName IS NULL THEN log.Username ELSE users.LoginName END AS Username,users.Realname," : String.Empty)}\r\n" +
					$"\t\t\t\t{(GroupByPartyField.Length > 0 ? GroupByPartyField + "," : String.Empty)}\r\n" +
					$"\t\t\t\t{(GroupByInterface ? sBrandExp : String.Empty)}\r\n" +
					$"\t\t\t\tCASE log.Action WHEN 'file_upload' THEN 'Upload' WHEN 'file_download' THEN 'Download' ELSE log.Action END AS Action,\r\n" +
					$"\t\t\t\tCount(*) AS Transfers,\r\n" +
					$"\t\t\t\t{SizeUnitSQL("SUM(log.XferSize)", "Sum")}\r\n" +
					$"\t\t\t\tFROM \r\n" +
					$"\t\t\t\tlog \r\n" +
					$"\t\t\t\tLEFT JOIN institutions ON log.InstID = institutions.ID \r\n" +
					$"\t\t\t\tLEFT JOIN users ON log.Username = users.Username\r\n" +
					$"\t\t\tWHERE \r\n" +
					$"\t\t\t\tlog.Action IN ('file_upload','file_download') \r\n" +
					$"\t\t\t\tAND \r\n" +
					$"\t\t\t\tlog.Error = 0\r\n" +
					$"\t\t\t\t{(OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty)}\r\n" +
					$"\t\t\t\t{DateRangeSQL("log.LogTime")}\r\n" +
					$"\t\t\tGROUP BY\r\n" +
					$"\t\t\t\t{MakeGroupBySQL(RTP, "", "log.LogTime", ",")}\r\n" +
					$"\t                institutions.Name,\r\n" +
					$"\t\t\t\t\t{(GroupByUser ? "log.Username,users.LoginName,users.Realname," : string.Empty)}\r\n" +
					$"\t                {(GroupByPartyField.Length > 0 ? GroupByPartyField + "," : string.Empty)}\r\n" +
					$"\t                {(GroupByInterface ? $"log.AgentBrand," : String.Empty)}\r\n" +
					$"\t                log.Action\r\n" +
					$"\t\t\tORDER BY \r\n" +
					$"\t\t\t\t{MakeGroupBySQL(RTP, "", "log.LogTime", ",")}\r\n" +
					$"\t                OrgName\r\n"
					+ $"\t                {(GroupByUser ? $",Username" : string.Empty)}\r\n" +
					$"\t                {(GroupByPartyField.Length > 0 ? "," + GroupByPartyField : string.Empty)}\r\n" +
					$"\t                {(GroupByInterface ? ",log.AgentBrand" : string.Empty)}\r\n";
			}

			return RunReport(sSQL);
		}

		/// <summary>
		/// Group version of the file-transfer counts. As in the ad hoc group report, only groups
		/// with matching transfers appear, and a user in several groups counts in each.
		/// </summary>
		private IDataReader CreateReport_FileTransferByGroupByPeriod_AsDataReader(ReportTimePeriods RTP)
		{
			var sSQL =
				$"SELECT \r\n" +
				$"\t\t\t\t{MakePeriodSQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"\t\t\t\tinstitutions.Name AS OrgName,\r\n" +
				$"\t\t\t\tgroups.Name,\r\n" +
				$"\t\t\t\tCASE log.Action WHEN 'file_upload' THEN 'Upload' WHEN 'file_download' THEN 'Download' ELSE log.Action END AS Action,\r\n" +
				$"\t\t\t\tCount(*) AS Transfers,\r\n" +
				$"\t\t\t\t{SizeUnitSQL("SUM(log.XferSize)", "Sum")}\r\n" +
				$"\t\t\t\tFROM \r\n" +
				$"\t\t\t\t{_MySQL.EscapeName("groups")} \r\n" +
				$"\t                LEFT JOIN groupuser ON groups.ID = groupuser.GroupID \r\n" +
				$"\t            \t\t    LEFT JOIN log ON groupuser.Username = log.Username \r\n" +
				$"\t            \t\t    LEFT JOIN institutions ON groups.InstID = institutions.ID\r\n" +
				$"\t            WHERE \r\n" +
				$"\t                log.Action IN ('file_upload','file_download') \r\n" +
				$"\t                AND \r\n" +
				$"\t                log.Error = 0\r\n" +
				$"\t                {(OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty)}\r\n" +
				$"\t                {DateRangeSQL("log.LogTime")}\r\n" +
				$"\t            GROUP BY\r\n" +
				$"\t\t\t\t    {MakeGroupBySQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"\t                institutions.Name,\r\n\t                groups.Name,\r\n\t                log.Action\r\n" +
				$"\t\t\t\tORDER BY \r\n" +
				$"\t                {MakeGroupBySQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"\t                institutions.Name,\r\n\t                groups.Name";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Counts successful log rows whose action starts with "user_" or "usrgrp_", per
		/// organization and optionally per action and period.
		/// </summary>
		private IDataReader CreateReport_UserMaintenanceByActivityByPeriod_AsDataReader(bool GroupByActivity,
			ReportTimePeriods RTP)
		{
			var sGroup = $" log.Action, ";
			// The pattern escapes "_" with a backslash so it matches a literal underscore rather
			// than any single character. SQL Server needs the ESCAPE clause to treat the backslash
			// that way; MySQL uses backslash as its default LIKE escape.
			var likeEscapeClause = _MySQL.Engine == SIDBEngine.SQLServer ? " ESCAPE '\\'" : string.Empty;
			var sSQL = $"SELECT \r\n" +
				$"\t\t\t\t{MakePeriodSQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"\t\t\t\tinstitutions.Name AS OrgName,\r\n" +
				$"\t\t\t\t{(GroupByActivity ? sGroup : string.Empty)}\r\n" +
				$"\t\t\t\tCount(*) AS Changes\r\n" +
				$"\t\t\t\tFROM \r\n" +
				$"\t\t\t\tlog \r\n" +
				$"\t   \t\tLEFT JOIN institutions ON log.InstID = institutions.ID \r\n" +
				$"\t\tWHERE \r\n" +
				$"\t (log.Action LIKE 'user\\_%'{likeEscapeClause} OR log.Action LIKE 'usrgrp\\_%'{likeEscapeClause})\r\n" +
				$"\t\t\t\tAND \r\n" +
				$"\t\t\t\tlog.Error = 0\r\n" +
				$"\t\t\t\t{(OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty)}\r\n" +
				$"\t\t\t\t{DateRangeSQL("log.LogTime")}\r\n" +
				$"\t\t\tGROUP BY\r\n" +
				$"\t\t\t\t{MakeGroupBySQL(RTP, "", "log.LogTime", ",")}"
				+ $"{(GroupByActivity ? " log.Action, " : string.Empty)}\r\n" +
				$"\t                institutions.Name\r\n" +
				$"\t\t\tORDER BY \r\n" +
				$"\t\t\t\t{MakeGroupBySQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"                {(GroupByActivity ? " log.Action, " : string.Empty)}\r\n" +
				$"\t                institutions.Name";

			// Goes through RunReportWithActionDescriptions, so when grouped by activity each
			// action gets a description column.
			return RunReportWithActionDescriptions(sSQL);
		}

		/// <summary>
		/// Lists each user's folder usage against quota. The inner userlist sums file sizes by
		/// uploader; because the file conditions sit in WHERE, only users with at least one
		/// matching file get a row. The middle query computes display columns and a status. The
		/// outer SELECT * lets the Over/Near filter test the QuotaStatus alias.
		/// </summary>
		private IDataReader CreateReport_UserStatusFolderQuota_AsDataReader(bool JustUsersWithQuotas,
			bool JustNearOrAbove)
		{
			// _Error and ReportSQLQuery are reset first, so an early failure does not show an
			// earlier report's error or SQL; RunReport fills them again.
			_Error = "";
			ReportSQLQuery = "";
			// Status: quota 0 gives (N/A), and usage at or over quota gives Over. Otherwise
			// warning type 0 is OK, type 1 compares percent used with QuotaWarningValue, and types
			// 2 and 3 compare usage with quota minus the value after dividing both by 1024 or
			// 1048576; any other type gives (Unknown). Example: type 1, value 80, quota 1000, used
			// 850 gives 85 ≥ 80, so Near, and QuotaUsed_Percent is ROUND(850000/1000/10) = 85.
			var sSQL =
				$"SELECT * FROM (\r\n " +
				$"\t\t\t\t\tSELECT \r\n" +
				$"\t                    institutions.Name AS OrgName, \r\n" +
				$"\t                    userlist.Username,\r\n" +
				$"\t                    userlist.RealName,\r\n" +
				$"\t                    CASE WHEN userlist.Quota=0 THEN '(none)' ELSE RTRIM(CAST({SizeUnitSQL_OnlyValue("userlist.Quota")} AS CHAR)) END AS {SizeUnitSQL_OnlyName("Quota")}," +
				$"{SizeUnitSQL("userlist.SpaceUsed", "SpaceUsed")}, \r\n" +
				$"\t                    CASE WHEN userlist.Quota=0 THEN '(N/A)' ELSE RTRIM(CAST(ROUND(((userlist.SpaceUsed*1000)/userlist.Quota)/10,0) AS CHAR)) END AS QuotaUsed_Percent,\r\n" +
				$"\t                    CASE WHEN userlist.Quota=0 THEN \r\n" +
				$"\t\t                    '(N/A)' \r\n" +
				$"\t                    ELSE  \r\n" +
				$"\t\t                    CASE WHEN userlist.SpaceUsed >= userlist.Quota THEN \r\n" +
				$"\t\t\t                    'Over' \r\n" +
				$"\t\t                    ELSE \r\n" +
				$"\t\t\t                    CASE WHEN QuotaWarningType = 0 THEN \r\n" +
				$"\t\t\t\t                    'OK' \r\n" +
				$"\t\t\t                    ELSE \r\n" +
				$"\t\t\t\t                    CASE WHEN QuotaWarningType = 1 THEN \r\n" +
				$"\t\t\t\t\t                    CASE WHEN (userlist.SpaceUsed/userlist.Quota*100) >= QuotaWarningValue THEN 'Near' ELSE 'OK' END \r\n" +
				$"\t\t\t\t                    ELSE \r\n" +
				$"\t\t\t\t\t                    CASE WHEN QuotaWarningType = 2 THEN \r\n" +
				$"\t\t\t\t\t\t                    CASE WHEN (userlist.SpaceUsed/1024) >= userlist.Quota/1024-QuotaWarningValue THEN 'Near' ELSE 'OK' END \r\n" +
				$"\t\t\t\t\t                    ELSE\r\n" +
				$"\t\t\t\t\t\t                    CASE WHEN QuotaWarningType = 3 THEN \r\n" +
				$"\t\t\t\t\t\t\t                    CASE WHEN (userlist.SpaceUsed/1048576) >= userlist.Quota/1048576-QuotaWarningValue THEN 'Near' ELSE 'OK' END \r\n" +
				$"\t\t\t\t\t\t                    ELSE \r\n" +
				$"\t\t\t\t\t\t\t                    '(Unknown)'  \r\n" +
				$"\t\t\t\t\t\t                    END \r\n" +
				$"\t\t\t\t\t                    END \r\n" +
				$"\t\t\t\t                    END \r\n" +
				$"\t\t\t                    END \r\n" +
				$"\t\t                    END  \r\n" +
				$"\t                    END AS QuotaStatus \r\n" +
				$"\t                    FROM\r\n" +
				$"\t                    (\r\n" +
				$"\t\t                    SELECT \r\n" +
				$"\t\t\t                    users.LoginName AS Username,\r\n" +
				$"\t\t\t                    users.RealName,\r\n" +
				$"\t\t\t                    users.InstID,\r\n" +
				$"\t\t\t                    users.Quota,\r\n" +
				$"\t\t\t                    SUM(CASE WHEN folders.ID IS NULL THEN 0 ELSE files.FileSize END) AS SpaceUsed\r\n" +
				$"\t\t                    FROM \r\n" +
				$"\t\t\t                    users \r\n" +
				$"\t\t\t                    LEFT JOIN files ON users.Username = files.UploadUsername \r\n" +
				$"\t\t\t                    LEFT JOIN folders ON files.FolderID = folders.ID \r\n" +
				$"\t\t                    WHERE \r\n" +
				$"\t\t\t                    users.Deleted = 0 \r\n" +
				$"\t                        {(OrgID >= 0 ? " AND users.InstID = " + OrgID : string.Empty)} \r\n" +
				$"\t                        {(JustUsersWithQuotas ? " AND users.Quota > 0 " : string.Empty)} \r\n" +
				$"\t                        AND files.OriginalFileTypeID = '31' AND files.ParentID = '0' AND files.Deleted = '0'\r\n" +
				$"\t\t\t                    AND (folders.FolderType IN ('4','7') OR folders.ID IS NULL ) \r\n" +
				$"\t\t                    GROUP BY users.LoginName,users.RealName,users.Quota,users.InstID\r\n" +
				$"\t                    ) AS userlist\r\n" +
				$"\t                    LEFT JOIN institutions ON userlist.InstID=institutions.ID \r\n" +
				$"\t                ) AS u \r\n" +
				$"                    {(JustNearOrAbove ? " WHERE QuotaStatus IN ('Over','Near') " : string.Empty)}\r\n" +
				$"                    ORDER BY \r\n" +
				$"\t                    OrgName, Username";

			// Rows are ordered by organization name, then username, and the quota column's name
			// carries the size unit.
			return RunReport(sSQL);
		}

		/// <summary>
		/// Same layout as the folder quota report, with the Msg* warning settings. Usage is the sum
		/// of message post sizes uploaded within the user's MsgQuotaTime window of days before now.
		/// Users without a post in that window drop out, because the condition is in WHERE.
		/// </summary>
		private IDataReader CreateReport_UserStatusPackageQuota_AsDataReader(bool JustUsersWithQuotas,
			bool JustNearOrAbove)
		{
			_Error = "";
			ReportSQLQuery = "";
			// Example: MsgQuotaTime 7 counts posts whose UploadStamp is no older than seven days
			// before the current timestamp. QuotaTime_Days then shows 7, or (N/A) when no quota is
			// set.
			var sSQL =
				$"SELECT * FROM (\r\n" +
				$"\t\t\t\t\tSELECT\r\n" +
				$"\t                    institutions.Name AS OrgName,\r\n" +
				$"\t                    userlist.Username,\r\n" +
				$"\t                    userlist.RealName,\r\n" +
				$"\t                    CASE WHEN userlist.Quota=0 THEN '(none)' ELSE RTRIM(CAST({SizeUnitSQL_OnlyValue("userlist.Quota")} AS CHAR)) END AS {SizeUnitSQL_OnlyName("Quota")},\r\n" +
				$"\t                    CASE WHEN userlist.Quota=0 THEN '(N/A)' ELSE RTRIM(CAST(userlist.QuotaTime AS CHAR)) END AS QuotaTime_Days,{SizeUnitSQL("userlist.SpaceUsed", "SpaceUsed")},\r\n" +
				$"\t                    CASE WHEN userlist.Quota=0 THEN '(N/A)' ELSE RTRIM(CAST(ROUND(((userlist.SpaceUsed*1000)/userlist.Quota)/10,0) AS CHAR)) END AS QuotaUsed_Percent,\r\n" +
				$"\t                    CASE WHEN userlist.Quota=0 THEN \r\n" +
				$"\t\t                    '(N/A)' \r\n" +
				$"\t                    ELSE  \r\n" +
				$"\t\t                    CASE WHEN userlist.SpaceUsed >= userlist.Quota THEN \r\n" +
				$"\t\t\t                    'Over' \r\n" +
				$"\t\t                    ELSE \r\n" +
				$"\t\t\t                    CASE WHEN MsgQuotaWarningType = 0 THEN \r\n" +
				$"\t\t\t\t                    'OK' \r\n" +
				$"\t\t\t                    ELSE \r\n" +
				$"\t\t\t\t                    CASE WHEN MsgQuotaWarningType = 1 THEN \r\n" +
				$"\t\t\t\t\t                    CASE WHEN (userlist.SpaceUsed/userlist.Quota*100) >= MsgQuotaWarningValue THEN 'Near' ELSE 'OK' END \r\n" +
				$"\t\t\t\t                    ELSE \r\n" +
				$"\t\t\t\t\t                    CASE WHEN MsgQuotaWarningType = 2 THEN \r\n" +
				$"\t\t\t\t\t\t                    CASE WHEN (userlist.SpaceUsed/1024) >= userlist.Quota/1024-MsgQuotaWarningValue THEN 'Near' ELSE 'OK' END \r\n" +
				$"\t\t\t\t\t                    ELSE\r\n" +
				$"\t\t\t\t\t\t                    CASE WHEN MsgQuotaWarningType = 3 THEN \r\n" +
				$"\t\t\t\t\t\t\t                    CASE WHEN (userlist.SpaceUsed/1048576) >= userlist.Quota/1048576-MsgQuotaWarningValue THEN 'Near' ELSE 'OK' END \r\n" +
				$"\t\t\t\t\t\t                    ELSE \r\n" +
				$"\t\t\t\t\t\t\t                    '(Unknown)'  \r\n" +
				$"\t\t\t\t\t\t                    END \r\n" +
				$"\t\t\t\t\t                    END \r\n" +
				$"\t\t\t\t                    END \r\n" +
				$"\t\t\t                    END \r\n" +
				$"\t\t                    END  \r\n" +
				$"\t                    END AS QuotaStatus \r\n" +
				$"\t                    FROM\r\n" +
				$"\t                        (\r\n" +
				$"\t\t                    SELECT \r\n" +
				$"\t\t\t                    users.LoginName AS Username,\r\n" +
				$"\t\t\t                    users.RealName,\r\n" +
				$"\t\t\t                    users.InstID,\r\n" +
				$"\t\t\t                    users.MsgQuotaSize As Quota,\r\n" +
				$"\t                        users.MsgQuotaTime As QuotaTime,\r\n" +
				$"\t\t\t                    CASE WHEN SUM(msgposts.FileSize) IS NULL THEN 0 ELSE SUM(msgposts.FileSize) END AS SpaceUsed\r\n" +
				$"\t\t                    FROM \r\n" +
				$"\t\t\t                    users LEFT JOIN msgposts ON users.Username = msgposts.UploadUsername\r\n" +
				$"\t\t                    WHERE \r\n" +
				$"\t\t\t                    users.Deleted = 0 AND msgposts.UploadStamp >= TIMESTAMPADD(DAY, -users.MsgQuotaTime, CURRENT_TIMESTAMP)\r\n" +
				$"\t                        {(OrgID >= 0 ? " AND users.InstID = " + OrgID : string.Empty)} \r\n" +
				$"\t                        {(JustUsersWithQuotas ? " AND users.MsgQuotaSize > 0 " : string.Empty)} \r\n" +
				$"\t\t                    GROUP BY users.LoginName,users.RealName,users.MsgQuotaSize,users.MsgQuotaTime,users.InstID\r\n" +
				$"\t                    ) AS userlist\r\n" +
				$"\t                    LEFT JOIN institutions ON userlist.InstID=institutions.ID   \r\n" +
				$"\t                ) AS u\r\n" +
				$"                    {(JustNearOrAbove ? " WHERE QuotaStatus IN ('Over','Near') " : string.Empty)}\r\n" +
				$"                    ORDER BY \r\n" +
				$"\t                    OrgName, Username";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Counts active, non-deleted users per organization and permission code. The listed codes
		/// get labels and any other code shows as User; the highest permission comes first within
		/// each organization.
		/// </summary>
		private IDataReader CreateReport_UserStatusActiveUsers_AsDataReader()
		{
			// Each user-status builder filters on the organization only when one is chosen, that
			// is, when OrgID is above -1.
			var sOrgCheck = OrgID > -1 ? " AND users.InstID = " + OrgID : string.Empty;
			var sSQL =
				$"SELECT \r\n\t                institutions.Name AS OrgName,\r\n\t                CASE users.Permission \r\n\t\t                WHEN '6' THEN 'TempUser' \r\n\t\t                WHEN '20' THEN 'FileAdmin' \r\n\t\t                WHEN '30' THEN 'Admin' \r\n\t\t                WHEN '40' THEN 'SysAdmin' \r\n\t\t                ELSE 'User' \r\n\t                END AS Permission, \r\n\t                Count(*) AS Users \r\n                FROM \r\n\t                users \r\n\t                LEFT JOIN institutions ON users.InstID=institutions.ID \r\n                WHERE \r\n\t                users.Status = 'active' \r\n\t                AND \r\n\t                users.Deleted = 0\r\n\t                {sOrgCheck}\r\n                GROUP BY \r\n\t                institutions.ID, \r\n\t                institutions.Name, \r\n\t                users.Permission \r\n                ORDER BY \r\n\t                institutions.Name, \r\n\t                users.Permission DESC";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Lists every non-deleted user whose status is neither active nor template, with the
		/// status note, ordered by organization, permission, status and login.
		/// </summary>
		private IDataReader CreateReport_UserStatusInactiveUsers_AsDataReader()
		{
			var sOrgCheck = OrgID > -1 ? " AND users.InstID = " + OrgID : string.Empty;
			var sSQL =
				$"SELECT \r\n\t                institutions.Name AS OrgName,\r\n\t                users.LoginName AS Username, \r\n\t                users.Realname, \r\n\t                CASE users.Permission \r\n\t\t                WHEN 6 THEN 'TempUser' \r\n\t\t                WHEN 20 THEN 'FileAdmin' \r\n\t\t                WHEN 30 THEN 'Admin' \r\n\t\t                WHEN 40 THEN 'SysAdmin' \r\n\t\t                ELSE 'User' \r\n\t                END AS Permission, \r\n\t                users.Status, \r\n\t                users.StatusNote \r\n                FROM \r\n\t                users \r\n\t                LEFT JOIN institutions ON users.InstID=institutions.ID \r\n                WHERE \r\n\t                users.Status NOT IN ('active','template') \r\n\t                AND \r\n\t                users.Deleted = 0\r\n\t                {sOrgCheck}\r\n                ORDER BY \r\n\t                institutions.Name, \r\n\t                users.Permission, \r\n\t                users.Status, \r\n\t                users.LoginName";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Lists active users with a password policy whose warning point (expiration minus
		/// PasswordAgeWarn days) is before today; expiration is PasswordChangeStamp plus
		/// PasswordAgeTime days. Example: age 90 and warn 14 list a user from day 77 after the
		/// change onward, including passwords already expired. The auth-method test keeps only the
		/// combinations in the OR.
		/// </summary>
		private IDataReader CreateReport_UserStatusPasswordAboutToExpire_AsDataReader()
		{
			var sOrgCheck = OrgID > -1 ? " AND users.InstID = " + OrgID : string.Empty;
			var sSQL =
				$"SELECT \r\n\t                institutions.Name AS OrgName,\r\n\t                users.LoginName AS Username,\r\n\t                users.Realname,\r\n\t                users.PasswordChangeStamp AS LastChange,\r\n\t                TIMESTAMPADD(DAY,PasswordPolicies.PasswordAgeTime,users.PasswordChangeStamp) AS Expiration\r\n                FROM \r\n\t                users \r\n\t                LEFT JOIN institutions ON users.InstID=institutions.ID \r\n                    LEFT JOIN PasswordPolicies on users.PasswordPolicy=PasswordPolicies.ID\r\n                WHERE \r\n\t                users.Status = 'Active' \r\n\t                AND \r\n\t                users.PasswordPolicy != 0\r\n\t                AND \r\n\t                TIMESTAMPADD(DAY, -PasswordPolicies.PasswordAgeWarn,TIMESTAMPADD(DAY,PasswordPolicies.PasswordAgeTime,users.PasswordChangeStamp)) < CURDATE() \r\n\t                AND \r\n\t                (\r\n\t\t                ( \r\n\t\t\t                users.AuthMethod = 20 \r\n\t\t\t                AND \r\n\t\t\t                institutions.AuthMethod > 0\r\n\t\t                ) \r\n\t\t                OR \r\n\t\t                (\r\n\t\t\t                institutions.AuthMethod = 0\r\n\t\t                )\t\r\n\t                ) \r\n\t                AND \r\n\t                users.Deleted = 0\r\n\t                {sOrgCheck}\r\n                ORDER BY \r\n\t                institutions.Name, \r\n\t                users.LoginName";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Lists banner changes and notice acceptances, newest log id first. The organization test
		/// is on the joined users row, so with an organization chosen, log rows whose username has
		/// no users row are left out. No date range is applied.
		/// </summary>
		private IDataReader CreateReport_UserStatusSignOnNoticeAccepted_AsDataReader()
		{
			var sOrgCheck = OrgID > -1 ? " AND users.InstID = " + OrgID : string.Empty;
			var sSQL =
				$"SELECT\r\n\t                log.LogTime AS LogTime,   \r\n\t                CASE log.Action     \r\n\t\t                WHEN 'inst_xsecnotice' THEN 'Change Banner'\r\n\t\t                WHEN 'sec_noticeaccept' THEN 'Notice Accepted'\r\n\t\t                ELSE 'Unknown'       \r\n\t                END  AS Action,   \r\n\t                users.RealName AS UserFullName,   \r\n\t                log.Parm1 as Banner, \r\n                    log.Parm2 as Notice,\r\n                    log.Parm4 as Acknowledgement\r\n                FROM\r\n\t                log \r\n\t                LEFT JOIN users ON log.Username = users.Username\r\n                WHERE\r\n\t                log.Action IN ('inst_xsecnotice', 'sec_noticeaccept')   \r\n\t                AND log.Error = 0\r\n\t                {sOrgCheck}\r\n                ORDER BY\r\n\t                log.ID DESC";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Counts members per group with a correlated subquery. Grouping includes groups.ID so two
		/// groups with the same name stay separate, and groups without members show 0.
		/// </summary>
		private IDataReader CreateReport_UserStatusGroupSummary_AsDataReader()
		{
			var sOrgCheck = OrgID > -1 ? " WHERE groups.InstID = " + OrgID : string.Empty;
			var sSQL =
				$"SELECT\r\n\t                institutions.Name AS OrgName,\r\n\t                groups.Name,\r\n\t                ( SELECT COUNT(*) FROM groupuser WHERE groups.ID = groupuser.GroupID )  AS Members \r\n                FROM {_MySQL.EscapeName("groups")} \r\n\t                LEFT JOIN institutions ON groups.InstID=institutions.ID \r\n                {sOrgCheck}\r\n                GROUP BY \r\n\t                institutions.Name,\r\n\t                groups.ID,\r\n\t                groups.Name\r\n                ORDER BY \r\n\t                institutions.Name, \r\n\t                groups.Name ";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Lists each membership. A group without members still appears once, with a null
		/// relationship labelled No Members. Higher relationship codes sort first within a group.
		/// </summary>
		private IDataReader CreateReport_UserStatusGroupMembership_AsDataReader()
		{
			var sOrgCheck = OrgID > -1 ? " WHERE groups.InstID = " + OrgID : string.Empty;
			var sSQL =
				$"SELECT \r\n\t                institutions.Name AS OrgName,\r\n\t                groups.Name,\r\n\t                users.LoginName AS Username,\r\n\t                users.Realname, \r\n\t                CASE \r\n\t\t                WHEN groupuser.Relationship = 0 THEN 'Limited' \r\n                        WHEN groupuser.Relationship = 1 THEN 'Member'\r\n\t\t                WHEN groupuser.Relationship = 2 THEN 'GroupAdmin' \r\n                        WHEN groupuser.Relationship IS NULL THEN 'No Members'\r\n\t\t                ELSE 'Unknown' \r\n\t                END AS Membership \r\n                FROM \r\n\t                {_MySQL.EscapeName("groups")} \r\n\t                LEFT JOIN groupuser ON groups.ID=groupuser.GroupID \r\n                    LEFT JOIN users ON groupuser.Username=users.Username \r\n                    LEFT JOIN institutions ON groups.InstID=institutions.ID \r\n                {sOrgCheck} \r\n                ORDER BY \r\n\t                institutions.Name, \r\n\t                groups.Name, \r\n\t                groupuser.Relationship DESC, \r\n\t                users.LoginName ";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Audit listing of every non-deleted user. users is joined to itself as createuser, so
		/// Created can add the creator's real name after the timestamp. The auth label depends
		/// first on the organization's method and then on the user's, and the source name is
		/// blanked in the listed cases.
		/// </summary>
		private IDataReader CreateReport_UserStatusUserListForAuditors_AsDataReader()
		{
			var sOrgCheck = OrgID > -1 ? " AND users.InstID = " + OrgID : string.Empty;
			var sSQL =
				$"SELECT \r\n\t                institutions.Name AS OrgName,\r\n\t                users.LoginName AS Username,users.Realname, \r\n\t                CASE users.Permission \r\n\t\t                WHEN 6 THEN 'TempUser' \r\n\t\t                WHEN 20 THEN 'FileAdmin' \r\n\t\t                WHEN 30 THEN 'Admin' \r\n\t\t                WHEN 40 THEN 'SysAdmin' \r\n\t\t                ELSE 'User' \r\n\t                END AS Permission, \r\n\t                users.Email,\r\n\t                users.Notes,\r\n\t                CASE WHEN createuser.Realname IS NULL THEN \r\n\t\t                RTRIM(DATE_FORMAT(users.CreateStamp, '%Y-%m-%d %H:%m:%s'))\r\n\t                ELSE\r\n\t\t                CONCAT(RTRIM(DATE_FORMAT(users.CreateStamp, '%Y-%m-%d %H:%m:%s')),' (by ',createuser.Realname,')','','','','','')\r\n                    END AS Created, \r\n\t                users.LastChangeStamp AS LastEdited,\r\n\t                users.LastLoginStamp AS LastLogin, \r\n\t                users.PasswordChangeStamp AS LastPassChange,\r\n\t                users.Status,\r\n\t                users.StatusNote,\r\n\t                CASE WHEN users.UseCustomHostPermits = 1 THEN 'Yes' ELSE 'No' END AS CustomIPAccess,\r\n\t                CASE WHEN users.PasswordPolicy = 0 THEN 'No' ELSE 'Yes' END AS PasswordAged,\r\n\t                users.Quota,\r\n\t                CASE institutions.AuthMethod \r\n\t\t                WHEN 0 THEN 'ValvoVex Only' \r\n\t\t                WHEN 20 THEN 'External Only' \r\n\t\t                ELSE \r\n\t\t\t                CASE users.AuthMethod \r\n\t\t\t\t                WHEN 0 THEN 'External Then ValvoVex' \r\n\t\t\t\t                WHEN 10 THEN 'External Only' \r\n\t\t\t\t                ELSE 'ValvoVex Only' \r\n\t\t\t                END \r\n\t                END AS AuthMethod,\r\n\t                CASE WHEN users.AuthSourceID = 0 OR institutions.AuthMethod = 0 OR users.AuthMethod = 20 THEN '' ELSE authsources.Name END AS AuthSource \r\n                FROM \r\n\t                users \r\n                    LEFT JOIN users AS createuser ON users.CreateUsername=createuser.Username\r\n\t                LEFT JOIN institutions ON users.InstID=institutions.ID \r\n\t                LEFT JOIN authsources ON users.AuthSourceID=authsources.ID \r\n                WHERE \r\n\t                users.Deleted = 0 \r\n\t                {sOrgCheck}\r\n                ORDER BY \r\n\t                institutions.Name,\r\n\t                users.InstID,\r\n\t                users.LoginName\r\n                ";

			return RunReport(sSQL);
		}

		/// <summary>
		/// One row per organization; the permission text comes from the database function
		/// ips_RelationAttributes applied to HomeFolderRelationship.
		/// </summary>
		private IDataReader CreateReport_UserStatusDefaultHomeFolderPermissions_AsDataReader()
		{
			var sOrgCheck = OrgID > -1 ? " WHERE institutions.ID = " + OrgID : string.Empty;
			var sSQL =
				$"SELECT \r\n\t                institutions.Name AS OrgName,\r\n\t                ips_RelationAttributes(HomeFolderRelationship) as DefaultPermission \r\n                FROM \r\n\t                institutions \r\n                {sOrgCheck}\r\n                ORDER \r\n\t                BY Name";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Rows come from folderuser, each resolved to a user and/or a group through the LEFT
		/// JOINs. The organization filter uses the organization joined through folderuser.InstID.
		/// </summary>
		private IDataReader CreateReport_UserStatusFolderPermissions_AsDataReader()
		{
			var sOrgCheck = OrgID > -1 ? " WHERE institutions.ID = " + OrgID : string.Empty;
			var sSQL =
				$"SELECT \r\n\t                institutions.Name AS OrgName,\r\n\t                folders.FolderPath, \r\n\t                users.LoginName AS Username, \r\n\t                users.Realname, \r\n\t                groups.Name As GroupName,\r\n\t                ips_RelationAttributes(folderuser.Relationship) as Permission \r\n                FROM \r\n\t                folderuser \r\n\t                LEFT JOIN folders on folderuser.FolderID=folders.ID \r\n\t                LEFT JOIN users on folderuser.Username=users.Username \r\n\t                LEFT JOIN {_MySQL.EscapeName("groups")} on folderuser.GroupID=groups.ID \r\n\t                LEFT JOIN institutions ON folderuser.InstID=institutions.ID \r\n                {sOrgCheck}\r\n                ORDER BY \r\n\t                institutions.Name,\r\n\t                folderuser.InstID,\r\n\t                folders.FolderPath,\r\n\t                users.LoginName,\r\n\t                groups.Name";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Address book entries are useruser rows with PermType "address". users and groups are
		/// each joined twice, once for the owner side and once for the other side.
		/// </summary>
		private IDataReader CreateReport_UserStatusAddressBooks_AsDataReader()
		{
			var sOrgCheck = OrgID > -1 ? " AND institutions.ID = " + OrgID : string.Empty;
			var sSQL =
				$"SELECT \r\n                    institutions.Name AS OrgName,\r\n\t\t\t\t    users1.LoginName AS Username,\r\n\t\t\t\t    users1.Realname as Name,\r\n\t\t\t\t    groups1.Name AS GroupName,\r\n\t\t\t\t    users2.LoginName AS OtherUsername,\r\n\t\t\t\t    users2.Realname AS OtherName,\r\n\t\t\t\t    groups2.Name AS OtherGroupName, \r\n\t\t\t\t    CASE WHEN AllowGroupExpansion = 1 THEN 'Yes' ELSE 'No' END AS MayAddressGroupMembers \r\n\t\t\t\tFROM \r\n                    useruser \r\n\t\t\t\t    LEFT JOIN users AS users1 ON useruser.Username=users1.Username \r\n\t\t\t\t    LEFT JOIN users AS users2 ON useruser.OtherUsername=users2.Username \r\n\t\t\t\t    LEFT JOIN {_MySQL.EscapeName("groups")} AS groups1 ON useruser.GroupID=groups1.ID \r\n\t\t\t\t    LEFT JOIN {_MySQL.EscapeName("groups")} AS groups2 ON useruser.OtherGroupID=groups2.ID \r\n\t\t\t\t    LEFT JOIN institutions ON useruser.InstID=institutions.ID \r\n\t\t\t\tWHERE \r\n                    useruser.PermType='address' \r\n                    {sOrgCheck}\r\n                ORDER BY \r\n                    institutions.Name,\r\n                    users1.LoginName,\r\n                    groups1.Name,\r\n                    users2.LoginName,\r\n                    groups2.Name\r\n                ";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Counts failed actions starting with "sec_" per username and keeps names with at least
		/// Option_AttemptThreshold failures in the date range; names with no users row show the
		/// logged name. The organization column and grouping are added only when all organizations
		/// are selected.
		/// </summary>
		private IDataReader CreateReport_SecuritySuspiciousUsernamesManyAttempts_AsDataReader()
		{
			var likeEscapeClause = _MySQL.Engine == SIDBEngine.SQLServer ? " ESCAPE '\\'" : string.Empty;
			// Cleared first so a failed run leaves no SQL from an earlier report; RunReport sets
			// it again.
			ReportSQLQuery = "";
			var sSQL =
				$"SELECT\r\n                    {(OrgID == -1 ? "institutions.Name AS OrgName," : string.Empty)}\r\n                    CASE WHEN users.LoginName IS NULL THEN log.Username ELSE users.LoginName END AS Username,\r\n                    COUNT(*) AS Attempts,\r\n                    MIN(LogTime) AS TriedFrom,\r\n                    MAX(LogTime) AS TriedUntil\r\n                FROM\r\n                    log\r\n                    LEFT JOIN institutions ON log.InstID=institutions.ID\r\n                    LEFT JOIN users ON log.Username = users.Username\r\n                WHERE\r\n                    log.Error > 0\r\n                    AND log.Action LIKE 'sec\\_%'{likeEscapeClause}\r\n                    {(OrgID > -1 ? "AND log.InstID = " + OrgID : String.Empty)}\r\n                    {DateRangeSQL("LogTime")}\r\n                GROUP BY\r\n                    {(OrgID == -1 ? "institutions.Name," : string.Empty)}\r\n                    log.Username, users.LoginName\r\n                HAVING\r\n                    COUNT(*) >= {Option_AttemptThreshold}\r\n                ORDER BY\r\n                    {(OrgID == -1 ? "OrgName," : string.Empty)}\r\n                    Username";

			return RunReport(sSQL);
		}

		/// <summary>
		/// The inner query yields one row per organization, username and IP, with first and last
		/// failure times. The outer query counts those rows per user and keeps users seen from at
		/// least Option_IPThreshold addresses, such as five distinct IPs with threshold 5. With no
		/// ORDER BY, the database decides row order.
		/// </summary>
		private IDataReader CreateReport_SecuritySuspiciousUsernamesManyIPs_AsDataReader()
		{
			var likeEscapeClause = _MySQL.Engine == SIDBEngine.SQLServer ? " ESCAPE '\\'" : string.Empty;
			var sSQL =
				$"SELECT \r\n                    {(OrgID > -1 ? " OrgName, " : string.Empty)}\r\n                    Username,\r\n                    Count(*) AS UniqueIPs,\r\n                    MIN(MinLog) AS TriedFrom,\r\n                    MAX(MaxLog) AS TriedUntil \r\n                FROM \r\n                    (\r\n\t                    SELECT \r\n\t\t                    institutions.Name AS OrgName,\r\n\t\t                    CASE WHEN users.LoginName IS NULL THEN log.Username ELSE users.LoginName END AS Username,\r\n\t\t                    IPAddress,\r\n\t\t                    MIN(LogTime) AS MinLog,\r\n\t\t                    MAX(LogTime) AS MaxLog \r\n\t                    FROM \r\n\t\t                    log \r\n\t\t                    LEFT JOIN institutions ON log.InstID = institutions.ID \r\n                            LEFT JOIN users ON log.Username = users.Username\r\n\t                    WHERE \r\n                            {(OrgID > -1 ? $" log.InstID = {OrgID} AND " : string.Empty)}\r\n\t\t                    Error > 0 \r\n\t\t                    AND \r\n\t\t                    Action LIKE 'sec\\_%'{likeEscapeClause}\r\n                            {DateRangeSQL("LogTime")}\r\n\t                    GROUP BY \r\n\t\t                    institutions.Name,\r\n\t\t                    log.Username, users.LoginName,\r\n\t\t                    IPAddress \r\n                    ) AS MinMaxLog\r\n                GROUP BY \r\n                    OrgName,\r\n                    Username\r\n                HAVING\r\n                    Count(*) >= {Option_IPThreshold}";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Counts failed sec_ actions per IP and client brand across all organizations. The same IP
		/// seen with two brands forms two rows, each tested against Option_AttemptThreshold on its
		/// own.
		/// </summary>
		private IDataReader CreateReport_SecuritySuspiciousIPsManyAttempts_AsDataReader()
		{
			var likeEscapeClause = _MySQL.Engine == SIDBEngine.SQLServer ? " ESCAPE '\\'" : string.Empty;
			var sSQL =
				$"SELECT \r\n\t\t\t        AgentBrand,\r\n\t\t\t        IPAddress,\r\n\t\t\t        COUNT(*) AS Attempts,\r\n\t\t\t        MIN(LogTime) AS TriedFrom,\r\n\t\t\t        MAX(LogTime) AS TriedUntil \r\n\t\t        FROM \r\n\t\t\t        log \r\n\t\t        WHERE \r\n\t\t\t        Error > 0 \r\n\t\t\t        AND Action LIKE 'sec\\_%'{likeEscapeClause} \r\n                    {DateRangeSQL("LogTime")}\r\n\t\t        GROUP BY \r\n\t\t\t        IPAddress,\r\n\t\t\t        AgentBrand\r\n                HAVING\r\n                    COUNT(*) >= {Option_AttemptThreshold}\r\n                ORDER BY \r\n\t                AgentBrand,\r\n\t                IPAddress";

			return RunReport(sSQL);
		}

		/// <summary>
		/// The inner query has one row per IP and username, and the outer query counts usernames
		/// per IP. The threshold is applied in a WHERE on the derived table rather than in HAVING.
		/// Rows are ordered by IP address.
		/// </summary>
		private IDataReader CreateReport_SecuritySuspiciousIPsManyUsernames_AsDataReader()
		{
			var likeEscapeClause = _MySQL.Engine == SIDBEngine.SQLServer ? " ESCAPE '\\'" : string.Empty;
			var sSQL =
				$"SELECT \r\n\t                *\r\n                FROM\r\n\t                (\r\n\t\t                SELECT \r\n\t\t\t                IPAddress,\r\n\t\t\t                Count(*) AS UniqueUsernames,\r\n\t\t\t                MIN(MinLog) AS TriedFrom,\r\n\t\t\t                MAX(MaxLog) AS TriedUntil\r\n\t\t                FROM \r\n\t\t\t                (\r\n\t\t\t\t                SELECT \r\n\t\t\t\t\t                IPAddress,\r\n\t\t\t\t\t                CASE WHEN users.LoginName IS NULL THEN log.Username ELSE users.LoginName END AS Username,\r\n\t\t\t\t\t                Count(*) AS N,\r\n\t\t\t\t\t                MIN(LogTime) AS MinLog,\r\n\t\t\t\t\t                MAX(LogTime) AS MaxLog \r\n\t\t\t\t                FROM \r\n\t\t\t\t\t                log \r\n                                    LEFT JOIN users ON log.Username = users.Username\r\n\t\t\t\t                WHERE \r\n\t\t\t\t\t                Error > 0 \r\n\t\t\t\t\t                AND \r\n\t\t\t\t\t                Action LIKE 'sec\\_%'{likeEscapeClause}\r\n                                    {MakeWhereForOrgID("AND", "log.InstID", "")}\r\n                                    {DateRangeSQL("LogTime")}\r\n\t\t\t\t                GROUP BY \r\n\t\t\t\t\t                IPAddress,log.Username,users.LoginName\r\n\t\t\t                ) AS loglist\r\n\t\t                GROUP BY \r\n\t\t\t                IPAddress\r\n\t                ) AS sumlist\r\n                WHERE\r\n\t                sumlist.UniqueUsernames >= {Option_UsernameThreshold}\r\n                ORDER BY \r\n\t                sumlist.IPAddress ";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Reads the current host permit rows that match the fixed InstID, Rule and PermitID
		/// values. The Rule column goes through EscapeName like the groups table. No organization
		/// or date filter applies.
		/// </summary>
		private IDataReader CreateReport_SecurityLockedOutIPsCurrent_AsDataReader()
		{
			var sSQL =
				$"SELECT \r\n                    Host,\r\n                    Comment \r\n                FROM \r\n                    hostpermits \r\n                WHERE \r\n                    InstID='10' \r\n                    AND \r\n                    {_MySQL.EscapeName("Rule")}='0' \r\n                    AND \r\n                    PermitID='16' \r\n                ORDER BY \r\n                    Host,\r\n                    ID";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Lists logged IP lockouts (inst_iplock rows with Parm2 "lockedout") in time order,
		/// filtered by date only.
		/// </summary>
		private IDataReader CreateReport_SecurityLockedOutIPsHistorical_AsDataReader()
		{
			var sSQL =
				$"SELECT \r\n                    IPAddress,\r\n                    LogTime,\r\n                    CASE WHEN users.LoginName IS NULL THEN log.Username ELSE users.LoginName END as Locker \r\n                FROM \r\n                    log \r\n                    LEFT JOIN users ON log.Username = users.Username\r\n                WHERE \r\n                    Action='inst_iplock' \r\n                    AND \r\n                    Parm2='lockedout' \r\n                    {DateRangeSQL("LogTime")} \r\n                ORDER BY \r\n                    LogTime";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Lists users whose status is lockedout. The OrgName column is added when OrgID is above
		/// -1, and the organization filter comes from MakeWhereForOrgID.
		/// </summary>
		private IDataReader CreateReport_SecurityLockedOutUsersCurrent_AsDataReader()
		{
			var sShowOrgName = OrgID > -1 ? " institutions.Name AS OrgName, " : string.Empty;
			var sSQL =
				$"SELECT \r\n                    {sShowOrgName}\r\n                    users.LoginName AS Username,\r\n                    users.Realname,\r\n                    users.Status,\r\n                    users.StatusNote \r\n                FROM \r\n                    users \r\n                    LEFT JOIN institutions ON users.InstID=institutions.ID \r\n                WHERE \r\n                    users.Status='lockedout' \r\n                    {MakeWhereForOrgID("AND", "users.InstID", "")}\r\n                ORDER BY \r\n                    institutions.Name,\r\n                    users.LoginName";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Lockout events are log rows with action user_xsecurity and Parm2 "lockedout". The
		/// affected user is found through log.TargetID, not through the acting username.
		/// </summary>
		private IDataReader CreateReport_SecurityLockedOutUsersHistorical_AsDataReader()
		{
			var sShowOrgName = (OrgID > -1 ? " institutions.Name AS OrgName, " : string.Empty);
			var sSQL =
				$"SELECT \r\n                    {sShowOrgName}\r\n\t\t\t\t    users.LoginName as Username,\r\n                    users.Realname,\r\n                    log.LogTime \r\n                FROM \r\n                    log \r\n\t\t\t\t    LEFT JOIN institutions ON log.InstID=institutions.ID \r\n                    LEFT JOIN users ON log.TargetID=users.Username \r\n                WHERE \r\n                    log.Action='user_xsecurity' \r\n                    AND \r\n                    log.Parm2='lockedout' \r\n                    {(MakeWhereForOrgID("AND", "log.InstID", ""))}\r\n                    {DateRangeSQL("LogTime")}\r\n\t\t\t\tORDER BY \r\n                    institutions.Name,\r\n                    users.LoginName,\r\n                    log.LogTime";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Sums files uploaded by each group's members, per group and file type. A user in several
		/// groups counts in each, and groups without stored files drop out through the FolderID
		/// test. The listed type ids get labels; others appear as their number.
		/// </summary>
		private IDataReader CreateReport_StorageByGroup_AsDataReader()
		{
			var sShowOrgName = (OrgID > -1 ? " institutions.Name AS OrgName, " : string.Empty);
			var sSQL =
				$"SELECT \r\n                    {sShowOrgName}\r\n                    groups.Name,\r\n\t\t\t        CASE \r\n                        WHEN files.OriginalFileTypeID = 5 THEN 'WebPost' \r\n\t\t\t\t        WHEN files.OriginalFileTypeID = 6 THEN 'LogArchive' \r\n\t\t\t\t        WHEN files.OriginalFileTypeID = 7 THEN 'Package' \r\n\t\t\t\t        WHEN files.OriginalFileTypeID = 8 THEN 'PackageArchive' \r\n\t\t\t\t        WHEN files.OriginalFileTypeID = 31 THEN 'File' \r\n\t\t\t\t        ELSE RTRIM(CAST(files.OriginalFileTypeID AS char))\r\n\t\t\t\t    END as FileType,\r\n                    {SizeUnitSQL("SUM(files.FileSize)", "Size")},\r\n                    COUNT(*) AS Files \r\n\t\t\t    FROM {_MySQL.EscapeName("groups")} \r\n\t\t\t\t    LEFT JOIN groupuser ON groups.ID = groupuser.GroupID \r\n\t\t\t\t    LEFT JOIN files ON groupuser.Username = files.UploadUsername \r\n\t\t\t\t    LEFT JOIN institutions ON groups.InstID = institutions.ID \r\n\t\t\t\tWHERE \r\n                    files.FolderID > 0 \r\n\t\t\t\t    {MakeWhereForOrgID("AND", "files.InstID", "")} \r\n\t\t\t\tGROUP BY \r\n                    groups.InstID, \r\n                    institutions.Name,\r\n\t\t\t\t    groups.ID, \r\n                    groups.Name,\r\n\t\t\t\t    files.OriginalFileTypeID \r\n                ORDER BY \r\n                    institutions.Name,\r\n                    groups.Name,\r\n                    files.OriginalFileTypeID";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Totals files and sizes per folder, including everything beneath it. MySQL builds a
		/// temporary table with repeated INSERTs and then sums it; SQL Server does the whole job in
		/// one batch; any other engine gets null.
		/// </summary>
		private IDataReader CreateReport_StorageByFolderIncludingSubfolders_AsDataReader()
		{
			if (_MySQL.Engine == SIDBEngine.MySQL)
			{
				// Depth is counted in slashes. 3 is the minimum number of descendant joins and 16
				// is the cap.
				var maxDepth = 3;
				var maxAllowed = 16;
				var curDepth = 0;
				var sSQL =
					"SELECT FolderPath FROM Folders WHERE ";
				if (OrgID > -1) sSQL += " InstID='" + OrgID + "' AND ";
				// Only paths with at least four slashes can raise the depth above the starting 3,
				// so shallower folders are not read at all.
				sSQL += " FolderPath LIKE '%/%/%/%/%'; ";
				LogUtility.Log(LogLev.LogLevDebug, "sSQL=" + sSQL);

				string notused;
				var drf = _MySQL.DoRead_DR_ReadOnly(sSQL, null,
					out notused, 0);
				while (drf.Read())
				{
					// Example: "/a/b/c/d/e" has five slashes, so maxDepth becomes 5.
					curDepth = TechBase.CountOccurancesOf(drf["FolderPath"].ToString(), "/");
					if (curDepth > maxDepth)
					{
						maxDepth = curDepth;
					}
				}
				drf.Close();

				LogUtility.Log(LogLev.LogLevVeryVerbose, "MaxDepth=" + maxDepth);

				// SQL_A totals files per top folder folders0. SQL_B joins the files of folder
				// alias foldersXXX, where XXX is replaced by the depth being counted, and limits
				// folders0 to the listed types and the organization.
				var SQL_A = " SELECT folders0.FolderPath, folders0.InstID, SUM(IF(files.FileSize IS NULL,0,1)) AS FilN, SUM(IF(files.FileSize IS NULL,0,files.FileSize)) AS FilS FROM folders AS folders0  ";
				var SQL_B = " LEFT JOIN files ON foldersXXX.ID=files.FolderID WHERE folders0.FolderType IN (4,7,10,19,22,28) AND files.FileSize IS NOT NULL " + MakeWhereForOrgID("AND", "folders0.InstID", "") +
							   "GROUP BY folders0.InstID,folders0.ID ";
				// Drops and recreates the temporary table, so totals from a previous run on the
				// same connection never carry over.
				_MySQL.DropTemporaryTable("subinfo");
				_MySQL.CreateTemporaryTable("subinfo",
					"(FolderPath varchar(256), InstID int, FilN bigint, FilS bigint)", "");
				// Depth 0: files stored directly in each folder.
				sSQL = "INSERT INTO " + _MySQL.FormatTempTableName("subinfo")
					   + SQL_A + SQL_B.Replace("XXX", "0");
				LogUtility.Log(LogLev.LogLevDebug, "sSQL=" + sSQL);
				_MySQL.DoExec(sSQL, null);

				// Deeper trees are capped and the loss is logged; files below the cap are not
				// counted.
				if (maxDepth > maxAllowed)
				{
					LogUtility.Log(LogLev.LogLevNormal,
						"Files in folders more than " + maxAllowed +
						" subfolders deep will not be counted! (It appears that up to " + maxDepth +
						" levels of subfolders may be present.)");
					maxDepth = maxAllowed;
				}

				// For depth i, a chain of i ParentID joins reaches descendants i levels down, and
				// their files are credited to folders0's path. Example: maxDepth 5 runs five
				// INSERTs here after the depth-0 one, each joining one level further.
				for (var i = 1; i <= maxDepth; i++)
				{
					sSQL = "INSERT INTO " + _MySQL.FormatTempTableName("subinfo")
						   + SQL_A;
					for (var j = 1; j <= i; j++)
					{
						sSQL = sSQL + " LEFT JOIN folders as folders" + j + " ON folders" + (j - 1) + ".ID=folders" + j +
							   ".ParentID ";
					}
					sSQL = sSQL + SQL_B.Replace("XXX", i.ToString());
					LogUtility.Log(LogLev.LogLevDebug, "sSQL=" + sSQL);
					_MySQL.DoExec(sSQL, null);
				}

				// Each type-104 folder receives the files of every type-4 folder in its
				// organization. The LEFT JOIN plus the IS NULL test still gives it a zero row when
				// no such folder exists. The Replace steps below reuse this statement for further
				// type pairs.
				sSQL =
					"INSERT INTO " + _MySQL.FormatTempTableName("subinfo") +
					" SELECT folders.FolderPath, folders.InstID, SUM(IF(files.FileSize IS NULL,0,1)) AS FilN, SUM(IF(files.FileSize IS NULL,0,files.FileSize)) AS FilS FROM folders LEFT JOIN folders AS folders0 ON folders.InstID=folders0.InstID LEFT JOIN files ON folders0.ID=files.FolderID WHERE folders.FolderType='" +
					104 + "' AND (folders0.FolderType IS NULL OR folders0.FolderType='" +
					4 + "') ";
				if (OrgID > -1)
					sSQL += " AND folders.InstID=" + OrgID + " ";
				sSQL += " GROUP BY folders.InstID,folders.ID";
				LogUtility.Log(LogLev.LogLevDebug, "sSQL=" + sSQL);
				_MySQL.DoExec(sSQL, null);

				// Each Replace includes the surrounding quotes, so '4' cannot touch '104' and '10'
				// cannot touch '110'. The pairs must move in this order: 4/104, then 7/107,
				// 10/110, 19/119, 28/128. Each step rewrites the values the previous step
				// produced, so changing the order or dropping the quotes would make two statements
				// run with the same type pair. The organization id above goes in unquoted, so no
				// Replace can turn it into another organization's.
				sSQL = sSQL.Replace("'4'", "'7'");
				sSQL = sSQL.Replace("'104'", "'107'");
				LogUtility.Log(LogLev.LogLevDebug, "sSQL=" + sSQL);
				_MySQL.DoExec(sSQL, null);
				sSQL = sSQL.Replace("'7'", "'10'");
				sSQL = sSQL.Replace("'107'", "'110'");
				LogUtility.Log(LogLev.LogLevDebug, "sSQL=" + sSQL);
				_MySQL.DoExec(sSQL, null);
				sSQL = sSQL.Replace("'10'", "'19'");
				sSQL = sSQL.Replace("'110'", "'119'");
				LogUtility.Log(LogLev.LogLevDebug, "sSQL=" + sSQL);
				_MySQL.DoExec(sSQL, null);
				sSQL = sSQL.Replace("'19'", "'28'");
				sSQL = sSQL.Replace("'119'", "'128'");
				LogUtility.Log(LogLev.LogLevDebug, "sSQL=" + sSQL);
				_MySQL.DoExec(sSQL, null);

				// The final read sums all depth rows per organization and path. It bypasses
				// RunReport, so LastReportSQL and LastReportInvolvedLog keep their earlier values.
				sSQL = "SELECT institutions.Name AS OrgName, subinfo.FolderPath,  SUM(IF(subinfo.FilN IS NULL,0,subinfo.FilN)) AS Files, " + SizeUnitSQL("SUM(IF(subinfo.FilS IS NULL,0,subinfo.FilS))", "Size") +
					   " FROM subinfo  LEFT JOIN institutions on subinfo.InstID=institutions.ID  GROUP BY InstID,FolderPath ORDER BY institutions.Name, FolderPath";
				LogUtility.Log(LogLev.LogLevDebug, "sSQL=" + sSQL);

				_Error = "";
				// A fixed note stands in for the SQL, since several statements ran before this
				// one.
				ReportSQLQuery = "(SQL suppressed - too many temporary tables to list.)";
				return _MySQL.DoRead_DR_ReadOnly(sSQL, null, out _Error, 0);
			}
			if (_MySQL.Engine == SIDBEngine.SQLServer)
			{
				// Ends with AND so the folder-type condition can follow in both WHERE clauses.
				var sOrgCheck = OrgID > -1 ? $" folders.InstID = {OrgID} AND " : string.Empty;
				// Creates #subinfo empty with the folders column types (SELECT INTO ... WHERE 1=2)
				// and fills it with per-folder totals for paths short enough for the VARCHAR(896)
				// cast. Then, for each listed folder, it sums rows with the same path or a path
				// beneath it. The LIKE pattern escapes _, %, [ and ] in the path and appends "/%",
				// so "/a" collects "/a" and "/a/b" but not "/ab". Folders with no files are left
				// out.
				var sSQL =
					$@"IF (OBJECT_ID('tempdb..#subinfo') IS NOT NULL) DROP TABLE #subinfo;
					
					SELECT
						folders.InstID,
						CAST(folders.FolderPath AS VARCHAR(896)) AS FolderPath,
						CAST(0 AS BIGINT) AS TotalFiles,
						CAST(0 AS BIGINT) AS TotalSize 
					INTO 
						#subinfo 
					FROM
						folders 
					WHERE 
						1=2;
					
					ALTER TABLE #subinfo ADD UNIQUE (InstID, FolderPath);
					
                    INSERT INTO #subinfo SELECT 
	                    folders.InstID,
	                    folders.FolderPath, 
	                    TotalTable.TotalFiles,
	                    TotalTable.TotalSize 
                    FROM 
	                    folders 
	                    INNER JOIN (
		                    SELECT 
			                    COUNT(*) AS TotalFiles, 
			                    SUM(fil0.FileSize) AS TotalSize, 
			                    fil0.FolderID 
		                    FROM 
			                    files AS fil0 
		                    GROUP BY fil0.FolderID 
	                    ) AS TotalTable ON folders.ID = TotalTable.FolderID
                    WHERE 
                        {sOrgCheck}
	                    folders.FolderType IN (4,7,10,19,22,28)
	                    AND
	                    LEN(folders.FolderPath) < 897;

                    WITH SubInfo AS
                    (
	                    SELECT 
		                    folders.InstID,
		                    folders.FolderPath,
		                    ( 
			                    SELECT SUM(fol0.TotalFiles) 
			                    FROM 
				                    #subinfo AS fol0
			                    WHERE 
				                    fol0.InstID = folders.InstID 
				                    AND
				                    (
					                    ( fol0.FolderPath = folders.FolderPath )
					                    OR
					                    ( fol0.FolderPath LIKE REPLACE(REPLACE(REPLACE(REPLACE(folders.FolderPath,'_','\_'),'%','\%'),'[','\['),']','\]') + '/%' ESCAPE '\' )
				                    )
		                    ) AS CompN,
		                    ( 
			                    SELECT SUM(fol0.TotalSize) 
			                    FROM 
				                    #subinfo AS fol0
			                    WHERE 
				                    fol0.InstID = folders.InstID 
				                    AND
				                    (
					                    ( fol0.FolderPath = folders.FolderPath )
					                    OR
					                    ( fol0.FolderPath LIKE REPLACE(REPLACE(REPLACE(REPLACE(folders.FolderPath,'_','\_'),'%','\%'),'[','\['),']','\]') + '/%' ESCAPE '\' )
				                    )
		                    ) AS CompS
	                    FROM
		                    folders 
	                    WHERE
                            {sOrgCheck}
		                    folders.FolderType IN (4,104,7,107,10,110,19,119,22,28,128)
	                    GROUP BY 
		                    folders.InstID,
		                    folders.FolderPath
                    )
                    SELECT
	                    (SELECT Name FROM institutions WHERE ID = SubInfo.InstID) AS OrgName,
	                    SubInfo.FolderPath,
	                    SubInfo.CompN AS [Files],
                        {SizeUnitSQL("SubInfo.CompS", "Size")}
                    FROM
	                    SubInfo
                    WHERE
	                    SubInfo.CompN IS NOT NULL
                    ORDER BY 
	                    OrgName,
	                    SubInfo.FolderPath;";

				// Runs as one batch through RunReport, with the organization filter applied to
				// both the fill and the summary.
				return RunReport(sSQL);
			}
			
			return null;
		}

		/// <summary>
		/// Sums stored files per organization and file type, optionally also per folder path and
		/// per uploader; user grouping leaves out files uploaded by the username "Automation". Each
		/// optional piece ends in a comma, so files.OriginalFileTypeID closes the select, group and
		/// order lists.
		/// </summary>
		private IDataReader CreateReport_StorageByFolderByUser_AsDataReader(bool GroupByFolder, bool GroupByUser)
		{
			var sOrgClause = OrgID > -1 ? " AND files.InstID = " + OrgID : string.Empty;
			var sUserName = GroupByUser ? "users.LoginName AS Username,users.RealName," : string.Empty;
			var sUserGroupBy = GroupByUser ? "users.LoginName,users.RealName," : string.Empty;
			var sFolderPath = GroupByFolder ? "folders.FolderPath," : string.Empty;
			var sLogonAutomationWorkaround = GroupByUser ? " AND files.UploadUsername <> 'Automation'" : string.Empty;
			// The OrgName column appears only when all organizations are selected, while grouping
			// and ordering always use institutions.Name.
			var sOrgName = OrgID == -1 ? " institutions.Name AS OrgName, " : string.Empty;

			var sSQL =
				$"SELECT \r\n\t                {sOrgName}\r\n                    {sFolderPath}\r\n                    {sUserName}\r\n\t                CASE files.OriginalFileTypeID\r\n\t\t                WHEN 5 THEN 'WebPost' \r\n\t\t                WHEN 6 THEN 'LogArchive' \r\n\t\t                WHEN 7 THEN 'Package' \r\n\t\t                WHEN 8 THEN 'PackageArchive'\r\n\t\t                WHEN 31 THEN 'File' \r\n\t\t                ELSE RTRIM(CAST(files.OriginalFileTypeID AS char))\r\n\t                END AS FileType,\r\n\t                {SizeUnitSQL("SUM(files.FileSize)", "Size")},\r\n\t                COUNT(*) AS Files \r\n                FROM \r\n\t                files \r\n\t                LEFT JOIN folders ON files.FolderID=folders.ID \r\n\t                LEFT JOIN users ON files.UploadUsername=users.Username \r\n\t                LEFT JOIN institutions ON files.InstID=institutions.ID \r\n                WHERE \r\n\t                files.FolderID > 0 \r\n\t                {sOrgClause}\r\n                    {sLogonAutomationWorkaround}\r\n                GROUP BY \r\n\t                institutions.Name, \r\n                    {sFolderPath}\r\n                    {sUserGroupBy}\r\n\t                files.OriginalFileTypeID \r\n                ORDER BY \r\n\t                institutions.Name,\r\n                    {sFolderPath}\r\n                    {sUserGroupBy}\r\n\t                files.OriginalFileTypeID";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Builds the max, min and one-decimal average of each component column (FieldPre plus a
		/// suffix) over sysstats. The result is one row per period, or a single row for NONE.
		/// Columns for the DB suffix come out named MySQL_*.
		/// </summary>
		private IDataReader CreateReport_Performance_AsDataReader(string FieldPre, ReportTimePeriods RTP)
		{
			var fldGroup = MakePeriodSQL(RTP, "", "sysstats.StatTime", ",");
			// Trailing text is empty because in the GROUP BY and ORDER BY lists the period is the
			// last item.
			var sGroup = MakeGroupBySQL(RTP, "", "sysstats.StatTime", "");
			var sGroupBySQL = (sGroup.Length > 0) ? " GROUP BY " + sGroup : string.Empty;
			var sOrderBySQL = (sGroup.Length > 0) ? " ORDER BY " + sGroup : string.Empty;
			// The optional component columns are included only when their highest recorded value
			// is above 0.
			var bHasResil = _MySQL.ReadValueAsInt("SELECT MAX(" + FieldPre + "Resil) FROM sysstats;", null) > 0;
			var bHasCentral = _MySQL.ReadValueAsInt("SELECT MAX(" + FieldPre + "Central) FROM sysstats;", null) > 0;

			var sSQL = "SELECT " + fldGroup;
			sSQL = sSQL +
				   "MAX(" + FieldPre + "Total) AS Total_Max, MIN(" + FieldPre + "Total) AS Total_Min, ROUND(AVG(" + FieldPre +
				   "Total),1) AS Total_Avg, ";
			sSQL = sSQL +
				   "MAX(" + FieldPre + "DMZ) AS DMZ_Max, MIN(" + FieldPre + "DMZ) AS DMZ_Min, ROUND(AVG(" + FieldPre +
				   "DMZ),1) AS DMZ_Avg, ";
			sSQL = sSQL +
				   "MAX(" + FieldPre + "ISAPI) AS ISAPI_Max, MIN(" + FieldPre + "ISAPI) AS ISAPI_Min, ROUND(AVG(" + FieldPre +
				   "ISAPI),1) AS ISAPI_Avg, ";
			sSQL = sSQL +
				   "MAX(" + FieldPre + "IIS) AS IIS_Max, MIN(" + FieldPre + "IIS) AS IIS_Min, ROUND(AVG(" + FieldPre +
				   "IIS),1) AS IIS_Avg, ";
			sSQL = sSQL +
				   "MAX(" + FieldPre + "DB) AS MySQL_Max, MIN(" + FieldPre + "DB) AS MySQL_Min, ROUND(AVG(" + FieldPre +
				   "DB),1) AS MySQL_Avg, ";
			sSQL = sSQL +
				   "MAX(" + FieldPre + "DMZFTP) AS FTP_Max, MIN(" + FieldPre + "DMZFTP) AS FTP_Min, ROUND(AVG(" + FieldPre +
				   "DMZFTP),1) AS FTP_Avg, ";
			sSQL = sSQL +
				   "MAX(" + FieldPre + "DMZSSH) AS SSH_Max, MIN(" + FieldPre + "DMZSSH) AS SSH_Min, ROUND(AVG(" + FieldPre +
				   "DMZSSH),1) AS SSH_Avg, ";
			sSQL = sSQL +
				   "MAX(" + FieldPre + "Sched) AS Scheduler_Max, MIN(" + FieldPre + "Sched) AS Scheduler_Min, ROUND(AVG(" +
				   FieldPre + "Sched),1) AS Scheduler_Avg ";
			if (bHasResil)
			{
				sSQL = sSQL +
					   " , MAX(" + FieldPre + "Resil) AS Resiliency_Max, MIN(" + FieldPre + "Resil) AS Resiliency_Min, ROUND(AVG(" +
					   FieldPre + "Resil),1) AS Resiliency_Avg ";
			}
			if (bHasCentral)
			{
				sSQL = sSQL +
					   " , MAX(" + FieldPre + "Central) AS Central_Max,MIN(" + FieldPre + "Central) AS Central_Min,ROUND(AVG(" +
					   FieldPre + "Central),1) AS Central_Avg ";
			}
			// WHERE 1=1 lets DateRangeSQL's leading AND attach. GROUP BY and ORDER BY follow only
			// when a period is chosen.
			sSQL = sSQL +
				   "FROM sysstats WHERE 1=1 " + DateRangeSQL("StatTime") + sGroupBySQL + sOrderBySQL;

			return RunReport(sSQL);
		}

		/// <summary>
		/// Same structure for byte-valued memory columns, each wrapped in SizeUnitSQL so its alias
		/// carries the unit; Total_Max becomes Total_Max_MB, for example. VMSize leaves out the
		/// Total block, and MemUsed adds the free-memory columns.
		/// </summary>
		private IDataReader CreateReport_PerformanceMemory_AsDataReader(string FieldPre, ReportTimePeriods RTP)
		{
			var fldGroup = MakePeriodSQL(RTP, "", "sysstats.StatTime", ",");
			var sGroup = MakeGroupBySQL(RTP, "", "sysstats.StatTime", "");
			var sGroupBySQL = (sGroup.Length > 0) ? " GROUP BY " + sGroup : string.Empty;
			var sOrderBySQL = (sGroup.Length > 0) ? " ORDER BY " + sGroup : string.Empty;
			var bHasResil = _MySQL.ReadValueAsInt("SELECT MAX(" + FieldPre + "Resil) FROM sysstats", null) > 0;
			var bHasCentral = _MySQL.ReadValueAsInt("SELECT MAX(" + FieldPre + "Central) FROM sysstats;", null) > 0;

			var sSQL = "SELECT " + fldGroup;
			if (FieldPre != "VMSize")
			{
				sSQL = sSQL +
					   SizeUnitSQL("MAX(" + FieldPre + "Total)", "Total_Max") +
					   " , " + SizeUnitSQL("MIN(" + FieldPre + "Total)", "Total_Min") +
					   " , " + SizeUnitSQL("AVG(" + FieldPre + "Total)", "Total_Avg") +
					   " , ";
			}
			if (FieldPre == "MemUsed")
			{
				sSQL = sSQL +
					   SizeUnitSQL("MAX(MemFreeTotal)", "Free_Max") +
					   " , " + SizeUnitSQL("MIN(MemFreeTotal)", "Free_Min") +
					   " , " + SizeUnitSQL("AVG(MemFreeTotal)", "Free_Avg") +
					   " , ";
			}
			sSQL = sSQL +
				   SizeUnitSQL("MAX(" + FieldPre + "DMZ)", "DMZ_Max") +
				   " , " + SizeUnitSQL("MIN(" + FieldPre + "DMZ)", "DMZ_Min") +
				   " , " + SizeUnitSQL("AVG(" + FieldPre + "DMZ)", "DMZ_Avg") +
				   " , " + SizeUnitSQL("MAX(" + FieldPre + "ISAPI)", "ISAPI_Max") +
				   " , " + SizeUnitSQL("MIN(" + FieldPre + "ISAPI)", "ISAPI_Min") +
				   " , " + SizeUnitSQL("AVG(" + FieldPre + "ISAPI)", "ISAPI_Avg") +
				   " , " + SizeUnitSQL("MAX(" + FieldPre + "IIS)", "IIS_Max") +
				   " , " + SizeUnitSQL("MIN(" + FieldPre + "IIS)", "IIS_Min") +
				   " , " + SizeUnitSQL("AVG(" + FieldPre + "IIS)", "IIS_Avg") +
				   " , " + SizeUnitSQL("MAX(" + FieldPre + "DB)", "MySQL_Max") +
				   " , " + SizeUnitSQL("MIN(" + FieldPre + "DB)", "MySQL_Min") +
				   " , " + SizeUnitSQL("AVG(" + FieldPre + "DB)", "MySQL_Avg") +
				   " , " + SizeUnitSQL("MAX(" + FieldPre + "DMZFTP)", "FTP_Max") +
				   " , " + SizeUnitSQL("MIN(" + FieldPre + "DMZFTP)", "FTP_Min") +
				   " , " + SizeUnitSQL("AVG(" + FieldPre + "DMZFTP)", "FTP_Avg") +
				   " , " + SizeUnitSQL("MAX(" + FieldPre + "DMZSSH)", "SSH_Max") +
				   " , " + SizeUnitSQL("MIN(" + FieldPre + "DMZSSH)", "SSH_Min") +
				   " , " + SizeUnitSQL("AVG(" + FieldPre + "DMZSSH)", "SSH_Avg") +
				   " , " + SizeUnitSQL("MAX(" + FieldPre + "Sched)", "Scheduler_Max") +
				   " , " + SizeUnitSQL("MIN(" + FieldPre + "Sched)", "Scheduler_Min") +
				   " , " + SizeUnitSQL("AVG(" + FieldPre + "Sched)", "Scheduler_Avg") + " ";
			if (bHasResil)
			{
				sSQL = sSQL +
					   " , " + SizeUnitSQL("MAX(" + FieldPre + "Resil)", "Resiliency_Max") +
					   " , " + SizeUnitSQL("MIN(" + FieldPre + "Resil)", "Resiliency_Min") +
					   " , " + SizeUnitSQL("AVG(" + FieldPre + "Resil)", "Resiliency_Avg") + " ";
			}
			if (bHasCentral)
			{
				sSQL = sSQL +
					   " , " + SizeUnitSQL("MAX(" + FieldPre + "Central)", "Central_Max") +
					   " , " + SizeUnitSQL("MIN(" + FieldPre + "Central)", "Central_Min") +
					   " , " + SizeUnitSQL("AVG(" + FieldPre + "Central)", "Central_Avg") + " ";
			}
			sSQL = sSQL +
				   "FROM sysstats WHERE 1=1 " + DateRangeSQL("StatTime") + sGroupBySQL + sOrderBySQL;

			return RunReport(sSQL);
		}

		/// <summary>
		/// Disk and storage sizes per period. Zero readings are turned into NULL so MIN and AVG
		/// ignore them: readings 0, 10 and 20 give MIN 10 and AVG 15 instead of 0 and 10.
		/// </summary>
		private IDataReader CreateReport_PerformanceDisk_AsDataReader(ReportTimePeriods RTP)
		{
			var fldGroup = MakePeriodSQL(RTP, "", "sysstats.StatTime", ",");
			var sGroup = MakeGroupBySQL(RTP, "", "sysstats.StatTime", "");
			var sGroupBySQL = (sGroup.Length > 0) ? " GROUP BY " + sGroup : string.Empty;
			var sOrderBySQL = (sGroup.Length > 0) ? " ORDER BY " + sGroup : string.Empty;
			// Separate database or log drive columns are added only when that drive's highest
			// recorded root path differs from the files drive's, compared as strings.
			var bDBSeparate =
				_MySQL.ReadValue("SELECT MAX(FilesDriveRootPath) FROM sysstats;", null) !=
				_MySQL.ReadValue("SELECT MAX(DBDriveRootPath) FROM sysstats;", null);
			var bLogsSeparate =
				_MySQL.ReadValue("SELECT MAX(FilesDriveRootPath) FROM sysstats;", null) !=
				_MySQL.ReadValue("SELECT MAX(LogsDriveRootPath) FROM sysstats;", null);

			var sSQL = "SELECT " + fldGroup;
			sSQL = sSQL +
				   SizeUnitSQL("MAX(" + SkipZeroes("FilesDriveSpaceFree") + ")", "DiskFree_Max") +
				   " , " +
				   SizeUnitSQL("MIN(" + SkipZeroes("FilesDriveSpaceFree") + ")", "DiskFree_Min") +
				   " , " +
				   SizeUnitSQL("AVG(" + SkipZeroes("FilesDriveSpaceFree") + ")", "DiskFree_Avg") +
				   " , ";
			sSQL = sSQL +
				   SizeUnitSQL("MAX(" + SkipZeroes("FilesDriveSpaceUsed") + ")", "DiskUsed_Max") +
				   " , " +
				   SizeUnitSQL("MIN(" + SkipZeroes("FilesDriveSpaceUsed") + ")", "DiskUsed_Min") +
				   " , " +
				   SizeUnitSQL("AVG(" + SkipZeroes("FilesDriveSpaceUsed") + ")", "DiskUsed_Avg") +
				   " , ";
			sSQL = sSQL +
				   SizeUnitSQL("MAX(" + SkipZeroes("FilesSpaceUsed") + ")", "FilesSize_Max") +
				   " , " +
				   SizeUnitSQL("MIN(" + SkipZeroes("FilesSpaceUsed") + ")", "FilesSize_Min") +
				   " , " +
				   SizeUnitSQL("AVG(" + SkipZeroes("FilesSpaceUsed") + ")", "FilesSize_Avg") +
				   " , ";
			// File counts are not zero-skipped and are rounded to whole numbers.
			sSQL = sSQL +
				   " MAX(FilesTotalDB) AS FilesCount_Max , " +
				   " MIN(FilesTotalDB) AS FilesCount_Min , " +
				   " ROUND(AVG(FilesTotalDB),0) AS FilesCount_Avg , ";
			sSQL = sSQL +
				   SizeUnitSQL("MAX(" + SkipZeroes("DBSpaceUsed") + ")", "MySQLSize_Max") +
				   " , " +
				   SizeUnitSQL("MIN(" + SkipZeroes("DBSpaceUsed") + ")", "MySQLSize_Min") +
				   " , " +
				   SizeUnitSQL("AVG(" + SkipZeroes("DBSpaceUsed") + ")", "MySQLSize_Avg") +
				   " , ";
			sSQL = sSQL +
				   SizeUnitSQL("MAX(" + SkipZeroes("LogsSpaceUsed") + ")", "LogSize_Max") +
				   " , " +
				   SizeUnitSQL("MIN(" + SkipZeroes("LogsSpaceUsed") + ")", "LogSize_Min") +
				   " , " +
				   SizeUnitSQL("AVG(" + SkipZeroes("LogsSpaceUsed") + ")", "LogSize_Avg");
			if (bDBSeparate)
			{
				sSQL = sSQL +
					   " , " +
					   SizeUnitSQL("MAX(" + SkipZeroes("DBDriveSpaceFree") + ")", "MySQLDiskFree_Max") +
					   " , " +
					   SizeUnitSQL("MIN(" + SkipZeroes("DBDriveSpaceFree") + ")", "MySQLDiskFree_Min") +
					   " , " +
					   SizeUnitSQL("AVG(" + SkipZeroes("DBDriveSpaceFree") + ")", "MySQLDiskFree_Avg");
				sSQL = sSQL +
					   " , " +
					   SizeUnitSQL("MAX(" + SkipZeroes("DBDriveSpaceUsed") + ")", "MySQLDiskUsed_Max") +
					   " , " +
					   SizeUnitSQL("MIN(" + SkipZeroes("DBDriveSpaceUsed") + ")", "MySQLDiskUsed_Min") +
					   " , " +
					   SizeUnitSQL("AVG(" + SkipZeroes("DBDriveSpaceUsed") + ")", "MySQLDiskUsed_Avg");
			}
			if (bLogsSeparate)
			{
				sSQL = sSQL +
					   " , " +
					   SizeUnitSQL("MAX(" + SkipZeroes("LogsDriveSpaceFree") + ")", "LogDiskFree_Max") +
					   " , " +
					   SizeUnitSQL("MIN(" + SkipZeroes("LogsDriveSpaceFree") + ")", "LogDiskFree_Min") +
					   " , " +
					   SizeUnitSQL("AVG(" + SkipZeroes("LogsDriveSpaceFree") + ")", "LogDiskFree_Avg");
				sSQL = sSQL +
					   " , " +
					   SizeUnitSQL("MAX(" + SkipZeroes("LogsDriveSpaceUsed") + ")", "LogDiskUsed_Max") +
					   " , " +
					   SizeUnitSQL("MIN(" + SkipZeroes("LogsDriveSpaceUsed") + ")", "LogDiskUsed_Min") +
					   " , " +
					   SizeUnitSQL("AVG(" + SkipZeroes("LogsDriveSpaceUsed") + ")", "LogDiskUsed_Avg");
			}
			sSQL = sSQL + " FROM sysstats WHERE 1=1 " + DateRangeSQL("StatTime") + sGroupBySQL + sOrderBySQL;

			return RunReport(sSQL);
		}

		/// <summary>
		/// Turns 0 and negative readings into NULL, which aggregate functions skip.
		/// </summary>
		private string SkipZeroes(string fieldname)
		{
			return "CASE WHEN " + fieldname + " > 0 THEN " + fieldname + " ELSE NULL END";
		}

		/// <summary>
		/// Process counts per period, with the same period and date handling as the other sysstats
		/// reports.
		/// </summary>
		private IDataReader CreateReport_PerformanceProcesses_AsDataReader(ReportTimePeriods RTP)
		{
			var fldGroup = MakePeriodSQL(RTP, "", "sysstats.StatTime", ",");
			var sGroup = MakeGroupBySQL(RTP, "", "sysstats.StatTime", "");
			var sGroupBySQL = (sGroup.Length > 0) ? " GROUP BY " + sGroup : string.Empty;
			var sOrderBySQL = (sGroup.Length > 0) ? " ORDER BY " + sGroup : string.Empty;
			var sSQL = "SELECT " + fldGroup
					   + "MAX(ProcessesTotal) AS Total_Max, MIN(ProcessesTotal) AS Total_Min, ROUND(AVG(ProcessesTotal),1) AS Total_Avg ";
			sSQL = sSQL + "FROM sysstats WHERE 1=1 " + DateRangeSQL("StatTime") + sGroupBySQL + sOrderBySQL;

			return RunReport(sSQL);
		}

		/// <summary>
		/// Total and active session counts per period.
		/// </summary>
		private IDataReader CreateReport_PerformanceSessions_AsDataReader(ReportTimePeriods RTP)
		{
			var fldGroup = MakePeriodSQL(RTP, "", "sysstats.StatTime", ",");
			var sGroup = MakeGroupBySQL(RTP, "", "sysstats.StatTime", "");
			var sGroupBySQL = (sGroup.Length > 0) ? " GROUP BY " + sGroup : string.Empty;
			var sOrderBySQL = (sGroup.Length > 0) ? " ORDER BY " + sGroup : string.Empty;
			var sSQL = "SELECT " + fldGroup;
			sSQL = sSQL + "MAX(SessionsTotal) AS Total_Max, MIN(SessionsTotal) AS Total_Min, ROUND(AVG(SessionsTotal),1) AS Total_Avg, ";
			sSQL = sSQL + "MAX(SessionsActive) AS Active_Max, MIN(SessionsActive) AS Active_Min, ROUND(AVG(SessionsActive),1) AS Active_Avg ";
			sSQL = sSQL + "FROM sysstats WHERE 1=1 " + DateRangeSQL("StatTime") + sGroupBySQL + sOrderBySQL;

			return RunReport(sSQL);
		}

		/// <summary>
		/// One row per period combining active sessions, total CPU, total memory in the chosen
		/// unit, free disk with zeros skipped, and handles.
		/// </summary>
		private IDataReader CreateReport_PerformanceSummary_AsDataReader(ReportTimePeriods RTP)
		{
			var fldGroup = MakePeriodSQL(RTP, "", "sysstats.StatTime", ",");
			var sGroup = MakeGroupBySQL(RTP, "", "sysstats.StatTime", "");
			var sGroupBySQL = (sGroup.Length > 0) ? " GROUP BY " + sGroup : string.Empty;
			var sOrderBySQL = (sGroup.Length > 0) ? " ORDER BY " + sGroup : string.Empty;
			var sSQL = "SELECT " + fldGroup;
			sSQL = sSQL + " MAX(SessionsActive) AS ActiveSessions_Max, "
						+ " MIN(SessionsActive) AS ActiveSessions_Min, "
						+ " ROUND(AVG(SessionsActive),1) AS ActiveSessions_Avg, ";
			sSQL = sSQL + " MAX(CPUUsagePercentTotal) AS CPU_Max, "
						+ " MIN(CPUUsagePercentTotal) AS CPU_Min, "
						+ " ROUND(AVG(CPUUsagePercentTotal),1) AS CPU_Avg, ";
			sSQL = sSQL +
				   SizeUnitSQL("MAX(MemUsedTotal)", "Memory_Max") + " , " +
				   SizeUnitSQL("MIN(MemUsedTotal)", "Memory_Min") + " , " +
				   SizeUnitSQL("AVG(MemUsedTotal)", "Memory_Avg") + " , ";
			sSQL = sSQL +
				   SizeUnitSQL("MAX(" + SkipZeroes("FilesDriveSpaceFree") + ")", "DiskFree_Max") +
				   " , " +
				   SizeUnitSQL("MIN(" + SkipZeroes("FilesDriveSpaceFree") + ")", "DiskFree_Min") +
				   " , " +
				   SizeUnitSQL("AVG(" + SkipZeroes("FilesDriveSpaceFree") + ")", "DiskFree_Avg") +
				   " , ";
			sSQL = sSQL + " MAX(HandlesTotal) AS Handles_Max, "
						+ " MIN(HandlesTotal) AS Handles_Min, "
						+ " ROUND(AVG(HandlesTotal),1) AS Handles_Avg ";
			sSQL = sSQL + "FROM sysstats WHERE 1=1 " + DateRangeSQL("StatTime") + sGroupBySQL + sOrderBySQL;

			return RunReport(sSQL);
		}

		/// <summary>
		/// Lists upload and message-post log rows with error 6100 or 6150, one row each. Posts show
		/// an empty folder path and type Package; uploads show Attachment when Parm2 is
		/// "attachment", else File. The action strings come from AuditLogActions, so the SQL
		/// follows their values.
		/// </summary>
		private IDataReader CreateReport_ContentScanningViolations_AsDataReader()
		{
			// Cleared first; RunReport sets it again.
			ReportSQLQuery = "";
			var sSQL = $"SELECT\r\n" +
				$"\t\t\t\t\t{(OrgID == -1 ? "institutions.Name AS OrgName," : string.Empty)}\r\n" +
				$"\t\t\t\t\tCASE WHEN users.LoginName IS NULL THEN log.Username ELSE users.LoginName END AS Username,\r\n" +
				$"                    log.FileID,\r\n" +
				$"\t\t\t\t\tCASE WHEN log.Action='{ValvoVex.DMZ.Core.AuditLogActions.GetActionString(ValvoVex.DMZ.Core.AuditLogActions.Message.Post)}' THEN '' ELSE log.FolderPath END AS FolderPath,\r\n" +
				$"\t\t\t\t\tlog.FileName,\r\n" +
				$"                    CASE WHEN log.Action='{ValvoVex.DMZ.Core.AuditLogActions.GetActionString(ValvoVex.DMZ.Core.AuditLogActions.Message.Post)}' THEN 'Package' WHEN log.Parm2='attachment' THEN 'Attachment' ELSE 'File' END AS Type,\r\n" +
				$"\t\t\t\t\tlog.CScanName AS Scanner, \r\n" +
				$"\t\t\t\t\tlog.Message,\r\n" +
				$"\t\t\t\t\tlog.LogTime,\r\n" +
				$"\t\t\t\t\tlog.IPAddress\r\n" +
				$"\t\t\t\tFROM \r\n" +
				$"\t\t\t\t\tlog \r\n" +
				$"\t\t\t\t\tLEFT JOIN institutions ON log.InstID=institutions.ID \r\n" +
				$"\t\t\t\t\tLEFT JOIN users ON log.Username = users.Username \r\n" +
				$"\t\t\t\tWHERE\r\n" +
				$"\t\t\t\t\tlog.Error IN (6100,6150)\r\n" +
				$"\t\t\t\t\tAND log.action IN ({ValvoVex.DMZ.Core.AuditLogActions.GetActionsDelimString(",", "'", ValvoVex.DMZ.Core.AuditLogActions.File.Upload, ValvoVex.DMZ.Core.AuditLogActions.Message.Post)})\r\n" +
				$"\t\t\t\t\t{(OrgID > -1 ? "AND log.InstID = " + OrgID : String.Empty)}\r\n" +
				$"\t\t\t\t\t{DateRangeSQL("LogTime")}\r\n" +
				$"\t\t\t\tORDER BY \r\n" +
				$"\t\t\t\t\t{(OrgID == -1 ? "OrgName," : String.Empty)}\r\n" +
				$"\t\t\t\t\tUsername,\r\n" +
				$"\t\t\t\t\tlog.LogTime,\r\n" +
				$"\t\t\t\t\tlog.IPAddress";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Lists successful uploads or posts with a non-empty Parm4, shown as ALLOWED, and rows
		/// with error 6150, shown as BLOCKED. Parm4 is shown as the Violations column.
		/// </summary>
		private IDataReader CreateReport_ContentScanningDLPViolations_AsDataReader()
		{
			ReportSQLQuery = "";
			var sSQL = $"SELECT\r\n" +
				$"                {(OrgID == -1 ? "institutions.Name AS OrgName," : string.Empty)}\r\n" +
				$"                CASE WHEN users.LoginName IS NULL THEN log.Username ELSE users.LoginName END AS Username,\r\n" +
				$"                log.FileID,\r\n" +
				$"                CASE WHEN log.Action='{ValvoVex.DMZ.Core.AuditLogActions.GetActionString(ValvoVex.DMZ.Core.AuditLogActions.Message.Post)}' THEN '' ELSE log.FolderPath END AS FolderPath,\r\n" +
				$"                log.FileName,\r\n" +
				$"                CASE WHEN log.Action='{ValvoVex.DMZ.Core.AuditLogActions.GetActionString(ValvoVex.DMZ.Core.AuditLogActions.Message.Post)}' THEN 'Package' WHEN log.Parm2='attachment' THEN 'Attachment' ELSE 'File' END AS Type,\r\n" +
				$"                CASE WHEN log.Error=0 THEN 'ALLOWED' ELSE 'BLOCKED' END AS Result,\r\n" +
				$"                log.Parm4 AS Violations,\r\n" +
				$"                log.LogTime,\r\n" +
				$"                log.IPAddress\r\n" +
				$"            FROM \r\n" +
				$"                log \r\n" +
				$"                LEFT JOIN institutions ON log.InstID=institutions.ID \r\n" +
				$"                LEFT JOIN users ON log.Username = users.Username \r\n" +
				$"            WHERE\r\n" +
				$"                ((log.Error=0 AND log.Parm4 IS NOT NULL AND log.Parm4 <> '') OR\r\n" +
				$"                 (log.Error=6150))\r\n" +
				$"                AND log.action IN ({ValvoVex.DMZ.Core.AuditLogActions.GetActionsDelimString(",", "'", ValvoVex.DMZ.Core.AuditLogActions.File.Upload, ValvoVex.DMZ.Core.AuditLogActions.Message.Post)})\r\n" +
				$"                {(OrgID > -1 ? "AND log.InstID = " + OrgID : String.Empty)}\r\n" +
				$"                {DateRangeSQL("LogTime")}\r\n" +
				$"            ORDER BY \r\n" +
				$"                {(OrgID == -1 ? "OrgName," : String.Empty)}\r\n" +
				$"                Username,\r\n" +
				$"                log.LogTime,\r\n" +
				$"                log.IPAddress";

			return RunReport(sSQL);
		}

		/// <summary>
		/// Counts successful log rows whose action is in the fixed AuditLogActions list, per
		/// organization and optionally per period and action. It adds action descriptions the same
		/// way as the user maintenance report.
		/// </summary>
		private IDataReader CreateReport_ContentScanningMaintenanceByActivityByPeriod_AsDataReader(bool GroupByActivity, ReportTimePeriods RTP)
		{
			var sSQL = $"SELECT \r\n" +
				$"                    {(OrgID == -1 ? "institutions.Name AS OrgName," : string.Empty)}\r\n" +
				$"                    {MakePeriodSQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"                    {(GroupByActivity ? " log.Action, " : string.Empty)}\r\n" +
				$"                    Count(*) AS Changes\r\n" +
				$"                FROM \r\n" +
				$"                    log \r\n" +
				$"                    LEFT JOIN institutions ON log.InstID = institutions.ID \r\n" +
				$"                WHERE \r\n" +
				$"                    log.Action IN ({ValvoVex.DMZ.Core.AuditLogActions.GetActionsDelimString(",", "'", ValvoVex.DMZ.Core.AuditLogActions.Org.CreateKey, ValvoVex.DMZ.Core.AuditLogActions.Org.UpdateCScanIgnore, ValvoVex.DMZ.Core.AuditLogActions.Org.UpdateCScanNames, ValvoVex.DMZ.Core.AuditLogActions.Org.UpdateCScanNamesAllOrgs, ValvoVex.DMZ.Core.AuditLogActions.Org.UpdateCScanSpec, ValvoVex.DMZ.Core.AuditLogActions.Org.UpdateCScanTimeout, ValvoVex.DMZ.Core.AuditLogActions.Org.UpdateCScanTreatmentsSet, ValvoVex.DMZ.Core.AuditLogActions.File.TokenStore, ValvoVex.DMZ.Core.AuditLogActions.Message.UpdateCScanNames, ValvoVex.DMZ.Core.AuditLogActions.Message.UpdateCScanTreatmentsSet)})\r\n" +
				$"                    AND \r\n" +
				$"                    log.Error = 0\r\n" +
				$"                    {(OrgID > -1 ? " AND log.InstID = " + OrgID : string.Empty)}\r\n" +
				$"                    {DateRangeSQL("log.LogTime")}\r\n" +
				$"                GROUP BY\r\n" +
				$"                    {MakeGroupBySQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"                    {(GroupByActivity ? " log.Action, " : string.Empty)}\r\n" +
				$"                    institutions.Name\r\n" +
				$"                ORDER BY \r\n" +
				$"                    {MakeGroupBySQL(RTP, "", "log.LogTime", ",")}\r\n" +
				$"                    {(GroupByActivity ? " log.Action, " : string.Empty)}\r\n" +
				$"                    institutions.Name";

			return RunReportWithActionDescriptions(sSQL);
		}

		/// <summary>
		/// Builds the rows in memory: for each organization, in descending name order, the key
		/// registry supplies the key id and creation time. RunReport is not used, so
		/// ReportSQLQuery, LastReportSQL and LastReportInvolvedLog keep the previous run's values.
		/// </summary>
		private IDataReader CreateReport_System_OrgKeys()
		{
			// Captured once, so every row's key age is measured from the same moment.
			var subs = DateTime.Now;
			DataTable dt = new DataTable();
			dt.Columns.Add("Org Name", typeof(string));
			dt.Columns.Add("Org ID", typeof(int));
			dt.Columns.Add("Primary Key ID", typeof(string));
			dt.Columns.Add(new DataColumn("Key Creation Timestamp", typeof(string)) { AllowDBNull = true });
			dt.Columns.Add(new DataColumn("Key Age", typeof(string)) { AllowDBNull = true });
			ValvoVex.DMZ.Core.OrgKeyRegistryProvider loOkrp = new ValvoVex.DMZ.Core.OrgKeyRegistryProvider(new ValvoVex.DMZ.Core.RegUtilityServiceWrapper());
			using (IRecordset rs = new Core.Data.RecordSetFactory(_MySQL).GetRecordset("SELECT ID,Name FROM institutions ORDER BY Name DESC", null, false, out var notused, false))
			{
				while (!rs.EOF)
				{
					int orgId = System.Convert.ToInt32(rs["ID"].Value);
					var loOrgKey = loOkrp.GetOrgKey(orgId);

					DataRow dr = dt.NewRow();
					dr[0] = rs["Name"].Value;
					dr[1] = orgId;
					dr[2] = loOrgKey.IdString;
					// DateTime.MinValue means there is no timestamp; both time columns are then
					// null.
					if (loOrgKey.Timestamp == DateTime.MinValue)
					{
						dr[3] = DBNull.Value;
						dr[4] = DBNull.Value;
					}
					else
					{
						dr[3] = loOrgKey.Timestamp;
						// The age is the TimeSpan from key creation to the captured time, stored
						// in a text column.
						dr[4] = subs - loOrgKey.Timestamp;
					}
					dt.Rows.Add(dr);

					rs.MoveNext();
				}
			}
			return dt.CreateDataReader();
		}

		/// <summary>
		/// Lists the organizations whose key rotation state is not None, asking the key management
		/// client about each one.
		/// </summary>
		private IDataReader CreateReport_System_OrgKeyRotationStatus()
		{
			// These four states count as started; only started rotations get a start time and a
			// progress value.
			bool IsRotationStarted(ValvoVex.DMZ.Application.Contracts.KeyManagement.KeyRotationStatusResult status) =>
				status.State == ValvoVex.DMZ.Application.Contracts.KeyManagement.KeyRotationState.RotationInProgress ||
				status.State == ValvoVex.DMZ.Application.Contracts.KeyManagement.KeyRotationState.RotationPaused ||
				status.State == ValvoVex.DMZ.Application.Contracts.KeyManagement.KeyRotationState.RotationOffSchedule ||
				status.State == ValvoVex.DMZ.Application.Contracts.KeyManagement.KeyRotationState.RotationComplete;
			string FormatRotationPercentComplete(ValvoVex.DMZ.Application.Contracts.KeyManagement.KeyRotationStatusResult status)
			{
				if (IsRotationStarted(status))
				{
					// Files and database fields are added together. Example: 30 of 40 files and 15
					// of 20 fields give 45/60, formatted with P1 as 75.0% in the current culture.
					// A total of 0 gives "100%".
					double complete = status.RotationDetails.CompletedEncryptedFiles + status.RotationDetails.CompletedEncryptedDatabaseFields;
					double total = status.RotationDetails.TotalEncryptedFiles + status.RotationDetails.TotalEncryptedDatabaseFields;
					return total != 0d ? $"{(complete / total):P1}" : "100%";
				}
				return string.Empty;
			}
			DataTable dt = new DataTable();
			dt.Columns.Add("Org Name", typeof(string));
			dt.Columns.Add("Org ID", typeof(int));
			dt.Columns.Add("Rotation State", typeof(string));
			dt.Columns.Add(new DataColumn("Rotation Start Timestamp", typeof(DateTime)) { AllowDBNull = true });
			dt.Columns.Add("Rotation Progress", typeof(string));
			// A new client is created for each run, with the shared logger and the default
			// configuration.
			var client = new ValvoVex.DMZ.KeyManagementServiceClient.KeyManagementServiceClient(ValvoVex.DMZ.Core.LogUtility.Logger, new ValvoVex.DMZ.Core.DefaultConfigurationProvider());
			using (IRecordset rs = new Core.Data.RecordSetFactory(_MySQL).GetRecordset("SELECT ID,Name FROM institutions ORDER BY Name DESC", null, false, out var notused, false))
			{
				while (!rs.EOF)
				{
					int orgId = System.Convert.ToInt32(rs["ID"].Value);
					var status = client.GetStatus(new ValvoVex.DMZ.Application.Contracts.KeyManagement.GetKeyRotationStatusRequest { OrgId = orgId });
					if (status.State != ValvoVex.DMZ.Application.Contracts.KeyManagement.KeyRotationState.None)
					{
						DataRow dr = dt.NewRow();
						dr[0] = rs["Name"].Value;
						dr[1] = orgId;
						dr[2] = status.State.ToString();
						dr[3] = IsRotationStarted(status) ? (object)status.RotationDetails.TimeStarted : DBNull.Value;
						dr[4] = FormatRotationPercentComplete(status);
						dt.Rows.Add(dr);
					}
					rs.MoveNext();
				}
			}
			return dt.CreateDataReader();
		}

		/// <summary>
		/// Validates the custom parts into one SELECT and rewrites the macros in its string
		/// literals as parameters. It then escapes the groups table name outside literals and runs
		/// the query with the registry timeout and the collected parameters.
		/// </summary>
		private IDataReader CreateReport_Custom_AsDataReader()
		{
			var sErr = "";
			// Returns the combined SQL built with OrgID, or an empty string with the reason in
			// sErr.
			var csql = DbConn.AreValidSELECTComponents(Custom_Fields, Custom_Tables, Custom_Criteria, Custom_Grouping, Custom_Order, Custom_Limit, OrgID, ref sErr);
			// Macros stand only inside string literals (the check allows no brackets outside them),
			// so each literal is parsed alone and a macro's value is passed as a parameter.
			var macroParameters = new Dictionary<string, object>();
			// The pattern matches one single- or double-quoted literal, allowing backslash escapes
			// and doubled quotes, so 'it''s' is a single match. Example: WHERE a = 'For [OrgName]'
			// becomes WHERE a = CONCAT('For ', P, ''), with macroParameters["OrgName"] set.
			csql = Regex.Replace(csql, "'(?:[^'\\\\]|\\\\.|'')*'|\"(?:[^\"\\\\]|\\\\.|\"\")*\"", literal => ParseMacros(literal.Value, macroParameters), RegexOptions.Singleline);
			// The lookahead only accepts a match when an even number of quote characters follows
			// it, so the word groups is escaped only outside string literals. In SELECT
			// groups.Name FROM groups WHERE x='groups', the two unquoted occurrences are replaced
			// and the one inside the literal is kept.
			csql = Regex.Replace(csql, "\\bgroups\\b(?=([^\"']*[\"'][^\"']*[\"'])*[^\"']*$)", _MySQL.EscapeName("groups"), RegexOptions.IgnoreCase);
			// An empty result means validation failed; the message below lists every part plus the
			// reason and is logged.
			if (csql.Length > 0)
			{
				return RunReport(csql, CustomReportRunCommandTimeout, macroParameters);
			}
			_Error =
				"CreateReport_Custom_AsDataReader cannot create valid SQL statement given: Custom_Fields='" +
				Custom_Fields +
				"', Custom_Tables='" + Custom_Tables + "', Custom_Criteria='" + Custom_Criteria +
				"', Custom_Grouping='" +
				Custom_Grouping + "', Custom_Order='" + Custom_Order + "', Custom_Limit='" + Custom_Limit +
				"', OrgID='" + OrgID + "'  because '" + sErr + "'";

			LogUtility.Log(LogLev.LogLevNormal, Error);
			return null;
		}

		#region Report Description

		/// <summary>
		/// Uses "(No Filter)" when no option applies.
		/// </summary>
		private string MakeFilterDescription()
		{
			return MakeFilterDescription("(No Filter)");
		}

		/// <summary>
		/// Joins phrases for the options that apply to this report type with " and ". Example:
		/// SecuritySuspiciousUsernamesManyAttempts with threshold 10 and start date S gives "10 or
		/// More Failed Attempts and On or After S". Dates appear only for supported categories, and
		/// never for the two current-lockout types.
		/// </summary>
		private string MakeFilterDescription(string TextIfNoFilter)
		{
			var OutStr = "";

			// Option_AttemptThreshold - does report support this?
			if (Option_AttemptThreshold_Supported)
			{
				if (_ReportType == ReportTypes.SecuritySuspiciousIPsManyAttempts ||
					_ReportType == ReportTypes.SecuritySuspiciousIPsManyUsernames ||
					_ReportType == ReportTypes.SecuritySuspiciousUsernamesManyAttempts ||
					_ReportType == ReportTypes.SecuritySuspiciousUsernamesManyIPs)
				{
					OutStr = TechBase.DelimitAppend(OutStr, Option_AttemptThreshold + " or More Failed Attempts", " and ");
				}
			}

			// Option_UsernameThreshold - does report support this?
			if (Option_UsernameThreshold_Supported)
			{
				if (_ReportType == ReportTypes.SecuritySuspiciousIPsManyUsernames)
				{
					OutStr = TechBase.DelimitAppend(OutStr, Option_UsernameThreshold + " or More Unique Usernames", " and ");
				}
			}

			// Option_IPThreshold - does report support this?
			if (Option_IPThreshold_Supported)
			{
				if (_ReportType == ReportTypes.SecuritySuspiciousUsernamesManyIPs)
				{
					OutStr = TechBase.DelimitAppend(OutStr, Option_IPThreshold + " or More Unique IP Addresses", " and ");
				}
			}

			// Option_StartDate - does report support this?
			// Option_StartDate - is an option setting present?
			// Option_StartDate - not for lockout reports
			if (Option_StartDate_Supported &&
				Option_StartDate.Length > 0 &&
				_ReportType != ReportTypes.SecurityLockedOutIPsCurrent &&
				_ReportType != ReportTypes.SecurityLockedOutUsersCurrent)
			{
				OutStr = TechBase.DelimitAppend(OutStr, "On or After " + Option_StartDate_Parsed, " and ");
			}

			// Option_EndDate - does report support this?
			// Option_EndDate - is an option setting present?
			// Option_EndDate - not for lockout reports
			if (Option_EndDate_Supported &&
				Option_EndDate.Length > 0 &&
				_ReportType != ReportTypes.SecurityLockedOutIPsCurrent &&
				_ReportType != ReportTypes.SecurityLockedOutUsersCurrent)
			{
				OutStr = TechBase.DelimitAppend(OutStr, "On or Before " + Option_EndDate_Parsed, " and ");
			}

			// Custom - Custom is just a straight report override, so these deserve special explanation
			if (_ReportType == ReportTypes.CustomCustom)
			{
				// This is an assignment, not an append: for the custom report, everything built
				// above is replaced by the custom parts, and empty optional parts are left out.
				OutStr = "Fields='" + Custom_Fields + "', Tables='" + Custom_Tables + "'";
				if (Custom_Criteria.Length > 0)
				{
					OutStr = TechBase.DelimitAppend(OutStr, "Criteria='" + Custom_Criteria + "'", ", ");
				}
				if (Custom_Grouping.Length > 0)
				{
					OutStr = TechBase.DelimitAppend(OutStr, "Grouping='" + Custom_Grouping + "'", ", ");
				}
				if (Custom_Order.Length > 0)
				{
					OutStr = TechBase.DelimitAppend(OutStr, "Order='" + Custom_Order + "'", ", ");
				}
				if (Custom_Limit.Length > 0)
				{
					OutStr = TechBase.DelimitAppend(OutStr, "Limit='" + Custom_Limit + "'", ", ");
				}

			}

			// Default Text 
			if (OutStr == "" && TextIfNoFilter.Length > 0)
			{
				// An empty result falls back to the given text unless that text is empty too.
				OutStr = TextIfNoFilter;
			}

			// Return the value
			return OutStr;
		}

		#endregion

		#region SaveAs

		/// <summary>
		/// The title is used as given, so an empty title with styled HTML output yields just
		/// ".html".
		/// </summary>
		private string MakeFilenameFromTitle()
		{
			return ReportTitle + ReportOutputFormat2Extension(OutputFormat);
		}

		#endregion

		#region "Dictionary cached name-pairs"
		/// <summary>
		/// Created on first use by GetActionStringFriendlyDescription and kept for the life of the
		/// instance.
		/// </summary>
		private Dictionary<string, string> ActionStringDescriptionCache;
		#endregion


		/// <summary>
		/// Null until a connection is attached, and null again after it is freed.
		/// </summary>
		private DbConn _MySQL;
		/// <summary>
		/// Elapsed milliseconds; written by CreateReportAsDataTable and overwritten by ParseMacros.
		/// </summary>
		int endTicks;
		/// <summary>
		/// TickCount at the start of CreateReportAsDataTable; nothing else sets it.
		/// </summary>
		int startTicks;
		/// <summary>
		/// Set only through XSLCache and passed to the XSL transform for action descriptions.
		/// </summary>
		Hashtable xslcache;
	}
}
