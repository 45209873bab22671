using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    public class GetOrgListResult : HasErrorResult, IPagedResult, ISortedResult
    {
        /// <summary>
        /// Gets or sets the total items.
        /// </summary>
        /// <value>
        /// The total items.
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
        /// Starts as an empty list, so a failed or empty query returns no organizations rather than
        /// null.
        /// </summary>
        public List<OrgInfoDto> Orgs { get; set; } = new List<OrgInfoDto>();
    }
}
