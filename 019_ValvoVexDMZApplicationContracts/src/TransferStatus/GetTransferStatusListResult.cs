/*
 * Result of a transfer status list query: the page of transfers, a per-status count breakdown, and
 * paging and sorting data.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.Application.Contracts.TransferStatus
{
    public class GetTransferStatusListResult : HasErrorResult, IPagedResult, ISortedResult
    {
        public IEnumerable<TransferStatusDto> TransferStatuses { get; set; } = new List<TransferStatusDto>();
        /// <summary>
        /// Every collection and the distribution start non-null, so readers get empty values rather
        /// than null even on an error result.
        /// </summary>
        public TransferStatusDistribution StatusDistribution { get; set; } = new();
        public long TotalItems { get; set; }
        public IList<SortFieldDto> SortedFields { get; set; } = new List<SortFieldDto>();
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
    }
}
