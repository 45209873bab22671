/*
 * Result of a contact list query: one page of ContactDto items, paging totals and the sort
 * applied, with error state inherited from HasErrorResult.
 */
using ValvoVex.DMZ.Application.Contracts.Result;
using System.Collections.Generic;


using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.Application.Contracts.Contacts
{
    public class ContactListResult : HasErrorResult, IPagedResult, ISortedResult
    {
        /// <summary>
        /// Starts as an empty list, so callers can enumerate it without a null check; SortedFields
        /// has no initialiser.
        /// </summary>
        public List<ContactDto> Contacts { get; set; } = new List<ContactDto>();

        public long TotalItems { get; set; }

        public int ActualPageNumber { get; set; }

        public int CalculatedPageSize { get; set; }

        public IList<SortFieldDto> SortedFields { get; set; }
    }
}
