using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.PublicLink
{
    /// <summary>
    /// Carries one page of a file's public links together with the paging and sorting the server
    /// actually applied, which may differ from what was requested.
    /// </summary>
    public class GetFilePublicLinkListResult : HasErrorResult, IPagedResult, ISortedResult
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

        // The list of public links for a file
        public List<FilePublicLinkDto> FilePublicLinks { get; set; } = new List<FilePublicLinkDto>();
    }
}
