/*
 * Carries the paging, sorting and filter settings for a log listing query. Paging starts at page 1
 * with 25 per page, and sorting by log time ascending comes from property initializers. No
 * constructor calls SetSorting.
 */
using ValvoVex.DMZ.Application.Contracts.Logs.Enum;
using ValvoVex.DMZ.Application.Contracts.Request;
using System;

namespace ValvoVex.DMZ.Application.Contracts.Logs
{
    public class GetLogsListRequest : IPagingRequest, ISortingRequest
    {
        private const string DEFAULT_SORT_FIELD = "logtime";
        private const string DEFAULT_SORT_DIRECTION = "asc";
        public GetLogsListRequest()
        {
            this.SetPaging(1, 25);
        }

        /// <summary>
        /// Chains to the parameterless constructor first, so its SetPaging(1, 25) runs before this
        /// SetPaging, and the caller's values are applied last.
        /// </summary>
        public GetLogsListRequest(
            int page = 1,
            int perPage = 25) : this()
        {
            this.SetPaging(page, perPage);
        }

        public int Page { get; set; }
        public int PerPage { get; set; }
        public string SortField { get; set; } = DEFAULT_SORT_FIELD;
        public string SortDirection { get; set; } = DEFAULT_SORT_DIRECTION;
        public DateTime? StartDateTime { get; set; }
        public DateTime? EndDateTime { get; set; }
        /// <summary>
        /// Text filters start as empty strings rather than null, so readers can test them for
        /// emptiness without a null check.
        /// </summary>
        public string UserNameContains { get; set; } = "";
        public string UserId { get; set; } = "";
        public string FileIdContains { get; set; } = "";
        public string FileNameContains { get; set; } = "";
        public string Size { get; set; } = "";

        /// <summary>
        /// DefaultValue is metadata only and assigns nothing, so until it is set this property
        /// holds the enum's zero value.
        /// </summary>
        [System.ComponentModel.DefaultValue(LogActionFilter.Default)]
        public LogActionFilter Action { get; set; }

        [System.ComponentModel.DefaultValue(LogSizeComparisonFilter.Default)]
        public LogSizeComparisonFilter SizeComparison { get; set; }

        [System.ComponentModel.DefaultValue(LogSuccessFailureFilter.Default)]
        public LogSuccessFailureFilter SuccessFailure { get; set; }
        public string FolderId { get; set; } = "";
        public string FolderPathContains { get; set; } = "";
        public string IpContains { get; set; } = "";
        public string AgentBrandContains { get; set; } = "";
        /// <summary>
        /// All three suppress flags start true.
        /// </summary>
        public bool SuppressSigns { get; set; } = true;
        public bool SuppressEmailNotes { get; set; } = true;
        public bool SuppressLogViews { get; set; } = true;
    }
}
