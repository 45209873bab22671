using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Logs
{
    /// <summary>
    /// Starts with an empty Logs list, so a failed or empty query returns no logs rather than null.
    /// SortedFields may be null.
    /// </summary>
    public class GetLogsListResult : HasErrorResult, IPagedResult, ISortedResult
    {
        /// <summary>
        /// Gets or sets the total logs.
        /// </summary>
        /// <value>
        /// The total logs.
        /// </value>
        public long TotalItems { get; set; }
        /// <summary>
        /// Gets or sets the actual page number.
        /// </summary>
        /// <value>
        /// The actual page number.
        /// </value>
        public int ActualPageNumber { get; set; }
        /// <summary>
        /// Gets or sets the size of the calculated page.
        /// </summary>
        /// <value>
        /// The size of the calculated page.
        /// </value>
        public int CalculatedPageSize { get; set; }
        /// <summary>
        /// Gets or sets the sorted fields.
        /// </summary>
        /// <value>
        /// The sorted fields.
        /// </value>
        public IList<SortFieldDto> SortedFields { get; set; }
        /// <summary>
        /// Gets or sets the logs.
        /// </summary>
        /// <value>
        /// The logs.
        /// </value>
        public List<LogDto> Logs { get; set; } = new List<LogDto>();
    }
}
